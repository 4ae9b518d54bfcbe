Imports System.Text
Imports System.Windows.Forms

''' <summary>The program's dialogs and companion forms open under Mono as the program opens them
''' (Load ran, controls laid out, designer resources loaded), and the align dialog turns two
''' parallel texts into a TM that opens in the grid.</summary>
<Collection("Program")>
Public Class DialogsTests
    Private ReadOnly fx As ProgramFixture

    Public Sub New(fx As ProgramFixture)
        Me.fx = fx
        fx.Messages.Clear()
    End Sub

    ''' <summary>"name=text" of every visible control of a form, nested ones included.</summary>
    Private Shared Function visibleTexts(ByVal theParent As Control) As List(Of String)
        Dim texts As New List(Of String)
        For Each c As Control In theParent.Controls
            If Not c.Visible Then Continue For
            If TypeOf c Is TabControl Then
                texts.Add(c.Name & "=" & DirectCast(c, TabControl).SelectedTab.Text)
            Else
                texts.Add(c.Name & "=" & c.Text)
            End If
            texts.AddRange(visibleTexts(c))
        Next
        Return texts
    End Function

    ''' <summary>A control of a form as the form's code sees it: its designer field (Friend, read
    ''' by reflection). filterTest runs InitializeComponent at each Load, so older copies linger.</summary>
    Friend Shared Function findControl(Of T As Control)(ByVal f As Form, ByVal theName As String) As T
        Return DirectCast(f.GetType().GetProperty(theName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).GetValue(f), T)
    End Function

    ''' <summary>Clicks a button of an open dialog; a message box it opens is read and answered OK
    ''' (recorded in fx.Messages as the guard records it).</summary>
    Private Sub clickAnsweringMessages(ByVal theButton As Button)
        Dim helper As New Timer With {.Interval = 50}
        AddHandler helper.Tick, Sub()
                                    For Each d As Form In Application.OpenForms.OfType(Of WfDialog).Where(Function(w) w.Visible).ToList
                                        If Not fx.Messages.Contains("WfDialog: " & msgBoxTitle & ": " & msgBoxText) Then fx.Messages.Add("WfDialog: " & msgBoxTitle & ": " & msgBoxText)
                                        findControl(Of Button)(d, "ButtonOK").PerformClick()
                                    Next
                                End Sub
        helper.Start()
        Try
            theButton.PerformClick()
        Finally
            helper.Stop()
            helper.Dispose()
        End Try
    End Sub

    ''' <summary>Message, confirm and input boxes (WfMessageBox): the text and buttons shown, and
    ''' the answer of the button clicked (OK 1, Yes 6, No 7, Cancel 2; the input typed comes back in
    ''' inputBoxDefault, Cancel empties it). An HTML message opens too.</summary>
    <Fact>
    Public Sub MessageBoxesShowTheirTextAndGiveTheAnswer()
        Dim seen As New Dictionary(Of String, List(Of String))
        ' Each case: text, buttons, title, button clicked, text typed (input box), answer expected.
        Dim cases = {
            ("The TM is saved.~Close it?", 0, "Saved", "ButtonOK", "", 1),
            ("Delete 3 units?", 4, "Confirm", "ButtonNO", "", 7),
            ("Replace all?", 3, "Replace", "ButtonOK", "", 6),
            ("Name of the new TM:", 1, "INPUTNew TM", "ButtonOK", "legal.txt", 1),
            ("Name of the new TM:", 1, "INPUTOther TM", "ButtonCancel", "ignored.txt", 2),
            ("A <b>bold</b> word.", 0, "Help", "ButtonOK", "", 1)}
        For Each c In cases
            Dim theCase = c
            inputBoxDefault = "draft.txt"
            fx.Answer = Function(f)
                            If Not TypeOf f Is WfDialog Then Return False
                            seen(theCase.Item3) = visibleTexts(f)
                            If theCase.Item5.Length > 0 Then findControl(Of TextBox)(f, "TextBox1").Text = theCase.Item5
                            findControl(Of Button)(f, theCase.Item4).PerformClick()
                            Return True
                        End Function
            Assert.Equal(theCase.Item6, fx.Run(Function() WfMessageBox(theCase.Item1, theCase.Item2, theCase.Item3)))
            If theCase.Item3 = "INPUTNew TM" Then Assert.Equal("legal.txt", inputBoxDefault)
            If theCase.Item3 = "INPUTOther TM" Then Assert.Equal("", inputBoxDefault)
        Next
        Assert.Equal({"WfDialog: Saved: The TM is saved.~Close it?", "WfDialog: Confirm: Delete 3 units?", "WfDialog: Replace: Replace all?",
                      "WfDialog: New TM: Name of the new TM:", "WfDialog: Other TM: Name of the new TM:"}, fx.Messages.Take(5))
        Assert.Equal(6, fx.Messages.Count)
        Assert.Contains("Label1=The TM is saved." & vbCrLf & "Close it?", seen("Saved"))
        Assert.Contains("ButtonOK=&OK", seen("Saved"))
        Assert.DoesNotContain(seen("Saved"), Function(t) t.StartsWith("ButtonNO") Or t.StartsWith("ButtonCancel") Or t.StartsWith("TextBox1"))
        Assert.Contains("ButtonOK=&Yes", seen("Confirm"))
        Assert.Contains("ButtonNO=&No", seen("Confirm"))
        Assert.DoesNotContain(seen("Confirm"), Function(t) t.StartsWith("ButtonCancel"))
        Assert.Contains("ButtonCancel=&Cancel", seen("Replace"))
        Assert.Contains("TextBox1=draft.txt", seen("INPUTNew TM"))
        Assert.Contains("LabelTitle= New TM", seen("INPUTNew TM"))
        Assert.Contains("ButtonCancel=&Cancel", seen("INPUTNew TM"))
        Assert.Contains("LabelTitle= Help", seen("Help"))
    End Sub

    ''' <summary>busForm opens laid out for each of its dialogs and tabs (as showBusForm opens them
    ''' from the menus, settings in TM and in CAT mode): its title, the tab chosen, a control of
    ''' that dialog, OK and Cancel; the guard's Cancel gives busformReturn 2.</summary>
    <Fact>
    Public Sub BusFormOpensEachDialog()
        ' dialog, tab, CAT mode, title expected, a visible control expected.
        Dim cases = {
            ("settings", 0, False, "Settings", "CheckBox2=Compare whole language codes (en-US is not en-GB)"),
            ("settings", 1, False, "Settings", "CheckBox1=No icons on the tabs"),
            ("settings", 2, False, "Settings", "TextBox1=" & iniSourceStopWords),
            ("settings", 3, False, "Settings", "TextBox2=" & iniAbbreviations(1)),
            ("settings", 4, False, "Settings", "CheckBox2=E-mail addresses"),
            ("settings", 0, True, "Settings", "CheckBox1=No-hassle / minimalist setup"),
            ("settings", 1, True, "Settings", "CheckBox1=Show segment numbers"),
            ("settings", 2, True, "Settings", "CheckBox1=Use machine translation"),
            ("settings", 3, True, "Settings", "CheckBox1=Use the translation memory:"),
            ("settings", 4, True, "Settings", "CheckBox1=Critical glossary"),
            ("settings", 5, True, "Settings", "Label4=QA display:"),
            ("settings", 6, True, "Settings", "CheckBox1=Dictation (speak commands and text)"),
            ("settings", 7, True, "Settings", "Label2=AI agents (engines answering prompts):"),
            ("filter", 0, False, "Filtering", "Label2=Show the units where:"),
            ("filter", 1, False, "Filtering", "Label2=Keywords (a few common words):"),
            ("filter", 2, False, "Filtering", "CheckBox4=Symbols and figures over (%):"),
            ("filter", 3, False, "Filtering", "CheckBox3=Ignore figures"),
            ("find", 0, False, "find", "CheckBox3=Regular expression"),
            ("reorganize", 0, False, "Reorganize", "CheckBox3=Swap source and target"),
            ("customExport", 0, False, "Custom export", "CheckBox2=Export the target"),
            ("languagesTMX", 0, False, "Languages of the file", "Label4=Author (ID):"),
            ("preTranslate", 0, True, "Document languages", "CheckBox2=Pretranslate the document when it opens"),
            ("getFuzzyThreshold", 0, True, "Pretranslation", "Label2=Fuzzy match threshold (50-100):"),
            ("CATconcordance", 0, True, "CATconcordance", "CheckBox1=Exact phrase"),
            ("AIterminology", 0, True, "AI deep search", "Label4=Prompt sent:"),
            ("password", 0, False, "Remote file", "CheckBox1=Administrator"),
            ("wfserver", 0, False, "Server command", "Label2=Command:"),
            ("document", 0, False, "Paste or type the text", "TextBox1="),
            ("Search-replace in a remote WFS file", 0, False, "Search-replace in a remote WFS file", "Label2=Search-replace in a remote WFS file")}
        Dim savedType As Integer = fnPtr(fileChannel, 3)
        Try
            For Each c In cases
                Dim theCase = c
                Dim shown As List(Of String) = Nothing
                fx.Messages.Clear()
                fx.Answer = Function(f)
                                If TypeOf f Is busForm Then shown = visibleTexts(f)
                                Return False
                            End Function
                fx.Run(Sub()
                           fnPtr(fileChannel, 3) = If(theCase.Item3, 5, 1)
                           busFormDialogTab = theCase.Item2
                           dataBlock = ""
                           showBusForm(theCase.Item1)
                       End Sub)
                Dim what As String = theCase.Item1 & " tab " & theCase.Item2
                Assert.True({"busForm: " & theCase.Item4 & ": " & theCase.Item1}.SequenceEqual(fx.Messages), what & ": " & String.Join(" | ", fx.Messages))
                Assert.True(shown.Contains(theCase.Item5), what & ": " & String.Join(" | ", shown))
                Assert.True(shown.Contains("Button1=OK") And shown.Contains("Button2=Cancel"), what & ": " & String.Join(" | ", shown))
                If theCase.Item1 = "settings" Or theCase.Item1 = "filter" Then
                    Assert.Equal(theCase.Item2, busFormDialogTab)
                    Assert.Contains(shown, Function(t) t.StartsWith("TabControl1="))
                End If
                Assert.Equal(2, busformReturn)
            Next
        Finally
            fnPtr(fileChannel, 3) = savedType
        End Try
    End Sub

    ''' <summary>Only the "Remote file" form's password box hides its text (Administrator ticked and
    ''' unticked there): the next dialog laid out on the same text box, the pretranslation
    ''' threshold, shows it.</summary>
    <Fact>
    Public Sub PasswordDotsStayInThePasswordDialog()
        Dim hidden As New List(Of Boolean)
        fx.Answer = Function(f)
                        If Not TypeOf f Is busForm Then Return False
                        If busFormDialogName = "password" Then
                            findControl(Of CheckBox)(f, "CheckBox1").Checked = True
                            findControl(Of CheckBox)(f, "CheckBox1").Checked = False
                        End If
                        Dim box As TextBox = findControl(Of TextBox)(f, "TextBox1")
                        hidden.Add(box.UseSystemPasswordChar Or box.PasswordChar <> Nothing)
                        Return False
                    End Function
        fx.Run(Sub()
                   showBusForm("password")
                   showBusForm("getFuzzyThreshold")
               End Sub)
        Assert.Equal({True, False}, hidden)
    End Sub

    ''' <summary>Settings › QA after the Document languages dialog (which sizes Label2 to its
    ''' text): the description of "Pop-up warnings" wraps inside the dialog.</summary>
    <Fact>
    Public Sub QaDescriptionWrapsAfterTheLanguagesDialog()
        Dim seen As (autoSize As Boolean, right As Integer, width As Integer)
        fx.Answer = Function(f)
                        If Not TypeOf f Is busForm OrElse busFormDialogName <> "settings" Then Return False
                        findControl(Of ComboBox)(f, "ComboBox1").SelectedIndex = 3
                        Dim description As Label = findControl(Of Label)(f, "Label2")
                        seen = (description.AutoSize, description.Right, f.ClientSize.Width)
                        Return False
                    End Function
        Dim savedType As Integer = fnPtr(fileChannel, 3)
        Try
            fx.Run(Sub()
                       fnPtr(fileChannel, 3) = 5
                       showBusForm("preTranslate")
                       busFormDialogTab = 5
                       showBusForm("settings")
                   End Sub)
        Finally
            fnPtr(fileChannel, 3) = savedType
        End Try
        Assert.False(seen.autoSize)
        Assert.True(seen.right <= seen.width, seen.right & " > " & seen.width)
    End Sub

    ''' <summary>A press and release in a dialog's top strip, then the pointer moved over the strip
    ''' with no button held: the dialog stays where it is.</summary>
    <Fact>
    Public Sub DialogStaysPutAfterAClickInItsTopStrip()
        Dim moved As Drawing.Point
        fx.Answer = Function(f)
                        If Not TypeOf f Is busForm Then Return False
                        Dim raise = Sub(theName As String, theButton As MouseButtons) GetType(Control).GetMethod(theName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {New MouseEventArgs(theButton, 1, 5, 5, 0)})
                        Dim before As Drawing.Point = f.Location
                        raise("OnMouseDown", MouseButtons.Left)
                        raise("OnMouseUp", MouseButtons.Left)
                        Cursor.Position = New Drawing.Point(Cursor.Position.X + 60, Cursor.Position.Y + 40)
                        raise("OnMouseMove", MouseButtons.None)
                        moved = New Drawing.Point(f.Left - before.X, f.Top - before.Y)
                        Return False
                    End Function
        fx.Run(Sub() showBusForm("getFuzzyThreshold"))
        Assert.Equal(Drawing.Point.Empty, moved)
    End Sub

    ''' <summary>The "Remote file" form: the password box takes the password typed, masked, shows
    ''' it while Administrator is ticked, and OK stores it.</summary>
    <Fact>
    Public Sub RemoteFileFormTakesThePassword()
        Dim seen As New List(Of String)
        Dim savedType As Integer = fnPtr(fileChannel, 3)
        fx.Answer = Function(f)
                        If Not TypeOf f Is busForm Then Return False
                        Dim box As TextBox = findControl(Of TextBox)(f, "TextBox1")
                        Dim admin As CheckBox = findControl(Of CheckBox)(f, "CheckBox1")
                        box.Text = "s3cret"
                        For Each ticked As Boolean In {False, True, False}
                            admin.Checked = ticked
                            seen.Add(box.Enabled & " " & (box.UseSystemPasswordChar Or box.PasswordChar <> Nothing))
                        Next
                        findControl(Of Button)(f, "Button1").PerformClick()
                        Return True
                    End Function
        Try
            fx.Run(Sub() showBusForm("password"))
            Assert.Equal({"True True", "True False", "True True"}, seen)
            Assert.Equal("s3cret", adminPassword)
        Finally
            adminPassword = ""
            fnPtr(fileChannel, 3) = savedType
        End Try
    End Sub

    ''' <summary>A dialog's boxes are as its own layout sets them: the Find box after "Paste or type
    ''' the text" is one line, and "Exact phrase" after the Glossaries tab has the form's colour.</summary>
    <Fact>
    Public Sub EachDialogLaysOutItsOwnBoxes()
        Dim seen As New List(Of String)
        Dim savedType As Integer = fnPtr(fileChannel, 3)
        Dim savedColour As String = webSourceTerminology1
        Dim savedGlo As Boolean = userUsesGlo1
        fx.Answer = Function(f)
                        If Not TypeOf f Is busForm Then Return False
                        seen.Add(busFormDialogName & " " & findControl(Of TextBox)(f, "TextBox1").Multiline & " " & (findControl(Of CheckBox)(f, "CheckBox1").BackColor = f.BackColor))
                        Return False
                    End Function
        Try
            fx.Run(Sub()
                       showBusForm("document")
                       showBusForm("find")
                       fnPtr(fileChannel, 3) = 5
                       webSourceTerminology1 = "#40E0D0"
                       userUsesGlo1 = True
                       busFormDialogTab = 4
                       showBusForm("settings")
                       showBusForm("CATconcordance")
                   End Sub)
            Assert.Equal({"document True True", "find False True", "settings False False", "CATconcordance False True"}, seen)
        Finally
            fnPtr(fileChannel, 3) = savedType
            webSourceTerminology1 = savedColour
            userUsesGlo1 = savedGlo
        End Try
    End Sub

    ''' <summary>The Find dialog (Ctrl+H) opens with the keys in its Find box, as each busForm dialog
    ''' gets the focus on its first box.</summary>
    <Fact>
    Public Sub FindDialogTakesTheKeysInItsFindBox()
        Dim focused As String = ""
        fx.Answer = Function(f)
                        If TypeOf f Is busForm AndAlso f.ActiveControl IsNot Nothing Then focused = f.ActiveControl.Name
                        Return False
                    End Function
        fx.Run(Sub() showBusForm("find"))
        Assert.Equal("TextBox1", focused)
    End Sub

    ''' <summary>filterTest opens laid out for its dialogs (about with the program's image, confirm
    ''' with the found and replaced texts, glossary, new entry, AI terminology, align, an MT
    ''' engine's setup),
    ''' with its designer icon.</summary>
    <Fact>
    Public Sub FilterTestOpensEachDialog()
        ' dialog, title expected, a visible control expected.
        Dim cases = {
            ("confirm", "Confirm replacement", "TextBox2=The dog sleeps."),
            ("glossary", "(Copy, then) Paste terminology from the clipboard", "Label1=Paste terminology content here. Edit as needed."),
            ("newEntry", "Adding an entry to the glossary", "Label3=Note"),
            ("AIterminology", "AI-driven terminology", "Label3=Target (select above or type)"),
            ("align", "+Tools Aligner", "CheckBox2=Content is parallel"),
            ("about", "About +Tools", "Label4=Solnorix +Tools"),
            ("setupMT", "", "Label9=Tag handling      🛈")}
        For Each c In cases
            Dim theCase = c
            Dim shown As List(Of String) = Nothing
            Dim hasIcon As Boolean
            Dim hasImage As Boolean
            Dim title As String = ""
            fx.Messages.Clear()
            fx.Answer = Function(f)
                            If Not TypeOf f Is filterTest Then Return False
                            shown = visibleTexts(f)
                            title = f.Text
                            hasIcon = f.Icon IsNot Nothing AndAlso f.Icon.Width > 0
                            hasImage = findControl(Of Label)(f, "Label8").Image IsNot Nothing
                            Return False
                        End Function
            fx.Run(Sub()
                       foundFindText = "The cat sleeps."
                       foundReplacedText = "The dog sleeps."
                       ' The new entry dialog shows the terms its caller leaves in tuFields.
                       tuFields = {"cat", "chat", "", "", "", "", ""}
                       showFilterTest(theCase.Item1)
                   End Sub)
            Dim what As String = theCase.Item1 & ": " & String.Join(" | ", If(shown, New List(Of String)))
            Assert.True(shown IsNot Nothing, what & String.Join(" | ", fx.Messages))
            Assert.True(fx.Messages(0).StartsWith("filterTest: "), what)
            If theCase.Item2.Length > 0 Then Assert.True(title.StartsWith(theCase.Item2), what & " title " & title)
            Assert.True(shown.Contains(theCase.Item3), what)
            Assert.True(hasIcon, what & " has no icon")
            If theCase.Item1 = "about" Then Assert.True(hasImage, "about: no image")
            If theCase.Item1 = "confirm" Then Assert.Contains("TextBox1=The cat sleeps.", shown)
        Next
    End Sub

    ''' <summary>The glossary paste dialog: two lines of columned text pasted with the mouse (which
    ''' shows Preview), Preview, make two terms; the text deleted down to two characters, Preview
    ''' asks for two lines of columned text.</summary>
    <Fact>
    Public Sub GlossaryPreviewOfAShortTextAsksForColumnedLines()
        Dim terms As New List(Of String)
        fx.Messages.Clear()
        fx.Answer = Function(f)
                        If Not TypeOf f Is filterTest Then Return False
                        For Each pasted As String In {"cat" & vbTab & "chat" & vbCrLf & "dog" & vbTab & "chien" & vbCrLf, "ab"}
                            findControl(Of TextBox)(f, "TextBox1").Text = pasted
                            f.GetType().GetMethod("TextBox1_MouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {findControl(Of TextBox)(f, "TextBox1"), New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
                            clickAnsweringMessages(findControl(Of Button)(f, "Button5"))
                            If terms.Count = 0 Then terms.AddRange(findControl(Of ListView)(f, "ListViewGlo").Items.Cast(Of ListViewItem).Select(Function(i) i.Text & "=" & i.SubItems(1).Text))
                        Next
                        findControl(Of Button)(f, "Button2").PerformClick()
                        Return True
                    End Function
        fx.Run(Sub() showFilterTest("glossary"))
        Assert.Contains(fx.Messages, Function(m) m.Contains("Please paste at least two lines of columned text!"))
        Assert.Equal({"cat=chat", "dog=chien"}, terms)
    End Sub

    ''' <summary>The setup of a custom MT engine (its id XX:Custom) keeps an https address typed
    ''' in it, OK; a line that is no address gets the placeholder back.</summary>
    <Fact>
    Public Sub CustomEngineSetupKeepsAnHttpsUrl()
        Dim saved As String = fx.Run(Function() mtProperties(1).mtDef)
        Dim urls As New List(Of String)
        Try
            For Each typed As String In {"https://mt.example.com/translate?q={ss}", "no address"}
                fx.Answer = Function(f)
                                If Not TypeOf f Is filterTest Then Return False
                                findControl(Of TextBox)(f, "TextBox1").Text = "XX:Custom engine"
                                findControl(Of TextBox)(f, "TextBox3").Text = typed
                                findControl(Of Button)(f, "Button1").PerformClick()
                                Return True
                            End Function
                urls.Add(fx.Run(Function()
                                    mtChannel = 1
                                    showFilterTest("setupMT")
                                    Return wMid(mtProperties(1).mtDef, mtProperties(1).mtDef.IndexOf("[url=") + 6, -1).Split("]"c)(0)
                                End Function))
            Next
        Finally
            fx.Run(Sub() mtProperties(1).mtDef = saved)
        End Try
        Assert.Equal({"https://mt.example.com/translate?q={ss}", "Use this line to set up a new custom MT engine"}, urls)
    End Sub

    ''' <summary>The program's default instance of a form (My.Forms, Friend: read by reflection);
    ''' call on the form's thread.</summary>
    Private Shared Function defaultForm(ByVal formName As String) As Form
        Dim myProject As Type = GetType(Solnorix).Assembly.GetType("PlusTools.My.MyProject")
        Dim forms As Object = myProject.GetProperty("Forms", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Return DirectCast(forms.GetType().GetProperty(formName).GetValue(forms), Form)
    End Function

    ''' <summary>The modeless forms open as the program opens them: the glossary
    ''' companion (catTool.openCompanion), the QA report (catTool.QAformRefresh, its rows shown) and
    ''' the concordance window; each is shown with its icon and designer images, and no message.</summary>
    <Fact>
    Public Sub CompanionFormsOpen()
        Dim savedPostIt As Boolean = qaFullIPostIt
        Dim savedTape As Boolean = qaFullInTape
        Dim savedMinimal As Boolean = catMinimalSetup
        Dim savedReturns() As String = QAreturns
        Try
            For Each companion As String In {"gloCompanion", "previewCompanion"}
                Dim theName As String = companion
                fx.Run(Sub()
                           Assert.NotEqual(FormWindowState.Maximized, fx.Main.WindowState)
                           Dim f As Form = defaultForm(theName)
                           Try
                               catTool.openCompanion(f, theName)
                               Application.DoEvents()
                               Assert.True(f.Visible And f.IsHandleCreated, theName & " is not shown")
                               Assert.True(f.Icon IsNot Nothing AndAlso f.Icon.Width > 0, theName & " has no icon")
                               If theName = "previewCompanion" Then Assert.NotNull(findControl(Of Label)(f, "Label1").Image)
                           Finally
                               MachineTranslation.closeForm(f)
                           End Try
                       End Sub)
            Next
            fx.Run(Sub()
                       qaFullIPostIt = True
                       qaFullInTape = False
                       catMinimalSetup = False
                       autoMode = 0
                       QAreturns = {"3" & vbTab & "tags" & vbTab & "Tags: <b> is missing" & vbTab & "A <b>bold</b> cat" & vbTab & "Un chat gras", ""}
                       catTool.QAformRefresh()
                       Dim f As Form = defaultForm("QAform")
                       Try
                           Assert.True(f.Visible, "QAform is not shown")
                           Assert.Equal("QA report.       Click a segment number to reach it.", f.Text)
                           Assert.Equal("Tags: <b> is missing", findControl(Of DataGridView)(f, "dgvGlo").Rows(0).Cells(1).Value)
                           Assert.NotNull(findControl(Of Label)(f, "Label1").Image)
                           Assert.True(f.Icon IsNot Nothing AndAlso f.Icon.Width > 0, "QAform has no icon")
                       Finally
                           MachineTranslation.closeForm(f)
                       End Try
                   End Sub)
            fx.Run(Sub()
                       findConc(fileChannel) = "cat"
                       thisEntry = "<html><body><table><tr><td>The cat sleeps.</td></tr></table></body></html>"
                       Dim f As Form = defaultForm("Concordance")
                       Try
                           f.Show()
                           Assert.True(f.Visible, "Concordance is not shown")
                           Assert.Equal("Concordance for ""cat""", f.Text)
                           Assert.True(f.Icon IsNot Nothing AndAlso f.Icon.Width > 0, "Concordance has no icon")
                       Finally
                           MachineTranslation.closeForm(f)
                       End Try
                   End Sub)
            Assert.Empty(fx.Messages)
        Finally
            qaFullIPostIt = savedPostIt
            qaFullInTape = savedTape
            catMinimalSetup = savedMinimal
            QAreturns = savedReturns
        End Try
    End Sub

    ''' <summary>Two texts of over 1,000 characters, each line a translation of the other's.</summary>
    Private Shared Function parallelTexts() As String()()
        Dim src As New List(Of String)
        Dim trg As New List(Of String)
        For i As Integer = 1 To 12
            src.Add("Paragraph " & i & " of the report describes how the cat sleeps on the warm windowsill all day long.")
            trg.Add("Le paragraphe " & i & " du rapport décrit comment le chat dort toute la journée sur le rebord chaud.")
        Next
        Return {src.ToArray, trg.ToArray}
    End Function

    ''' <summary>Runs the align job as the program does (timer function -17: the align dialog, then
    ''' afterAlign). fill gets the open dialog, fills it as a user would and clicks Align; the
    ''' dialog's close attempts are logged in closes ("kept" when the dialog refused to close).</summary>
    Private Sub alignAsUser(ByVal fill As Action(Of Form), ByVal closes As List(Of String))
        fx.Answer = Function(f)
                        If Not TypeOf f Is filterTest Then Return False
                        AddHandler f.Closing, Sub(sender, e) closes.Add(If(e.Cancel, "kept", "closed"))
                        closes.Add("align clicked")
                        fill(f)
                        closes.Add("align done")
                        Return True
                    End Function
        fx.Run(Sub()
                   timerFunctionNumber = -17
                   fx.Main.processTimerFunctionNumber()
               End Sub)
    End Sub

    Private Sub fillAlign(ByVal f As Form, ByVal sourceLang As String, ByVal targetLang As String, ByVal sourceText As String, ByVal targetText As String, ByVal tmName As String)
        findControl(Of TextBox)(f, "TextBox1").Text = sourceLang
        findControl(Of TextBox)(f, "TextBox2").Text = targetLang
        findControl(Of TextBox)(f, "TextBox3").Text = sourceText
        findControl(Of TextBox)(f, "TextBox4").Text = targetText
        findControl(Of TextBox)(f, "TextBox6").Text = tmName
        findControl(Of CheckBox)(f, "CheckBox2").Checked = True
        clickAnsweringMessages(findControl(Of Button)(f, "Button1"))
    End Sub

    ''' <summary>Closes the filterTest left by the align dialog as showFilterTest does before its
    ''' next dialog, and lets the pending messages run. An unhandled exception dialog that comes up
    ''' is recorded by the guard and answered Continue, so that the program goes on.</summary>
    Private Sub closeAlignDialog()
        fx.Answer = Function(f)
                        If f.GetType().Name <> "ThreadExceptionDialog" Then Return False
                        f.DialogResult = DialogResult.Ignore
                        Return True
                    End Function
        fx.Run(Sub()
                   Dim f As Form = defaultForm("filterTest")
                   findControl(Of TextBox)(f, "TextBox3").Text = ""
                   findControl(Of TextBox)(f, "TextBox4").Text = ""
                   Application.DoEvents()
                   If f.IsHandleCreated Then f.Close()
                   Dim clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew
                   Do While clock.ElapsedMilliseconds < 600
                       Application.DoEvents()
                       Threading.Thread.Sleep(10)
                   Loop
               End Sub)
    End Sub

    ''' <summary>Stops the main form's timer that the align job (timer function -17) starts.</summary>
    Private Sub stopMainTimer()
        fx.Run(Sub() DirectCast(GetType(Solnorix).GetProperty("Timer1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).GetValue(fx.Main), Timer).Stop())
    End Sub

    ''' <summary>Issue 7: aligning two small parallel texts in the align dialog writes the TM into
    ''' the settings folder and opens it in the grid, pair by pair in order.</summary>
    <Fact>
    Public Sub AlignDialogWritesATmThatOpensPairByPair()
        Dim texts()() As String = parallelTexts()
        Dim tmName As String = "aligned-en-fr-" & Guid.NewGuid.ToString("N").Substring(0, 6) & ".txt"
        Dim tmPath As String = Path.Combine(fx.AppDir, tmName)
        Dim closes As New List(Of String)
        Dim savedChannel As Integer = fileChannel
        Dim dialogClosed As Boolean
        Try
            alignAsUser(Sub(f) fillAlign(f, "en", "fr", String.Join(vbCrLf, texts(0)), String.Join(vbCrLf & vbCrLf, texts(1)), tmName), closes)
            Assert.True(File.Exists(tmPath), "no TM: " & String.Join(" | ", fx.Messages))
            Assert.Equal(1, fx.Messages.Count)
            Assert.StartsWith("filterTest: +Tools Aligner", fx.Messages(0))
            ' The dialog closes during the click on Align.
            Assert.True(closes.IndexOf("closed") > -1 And closes.IndexOf("closed") < closes.IndexOf("align done"), String.Join(",", closes))
            Assert.Equal(tmPath, fileName(fileChannel, 0))
            Assert.Equal("en", flObject(fileChannel).bSourceLang)
            Assert.Equal("fr", flObject(fileChannel).bTargetLang)
            Assert.Equal(12, fx.Run(Function() fx.Grid.RowCount))
            For Each i As Integer In {0, 6, 11}
                Assert.Equal(texts(0)(i), fx.RowText(i)(gridSourceIdx))
                Assert.Equal(texts(1)(i), fx.RowText(i)(gridTargetIdx))
            Next
            ' The next filterTest dialog first closes this one (showFilterTest): that must not fail.
            dialogClosed = True
            closeAlignDialog()
            Assert.DoesNotContain(fx.Messages, Function(m) m.StartsWith("ThreadExceptionDialog"))
        Finally
            fx.Run(Sub() MachineTranslation.closeBinaryFile())
            If Not dialogClosed Then closeAlignDialog()
            stopMainTimer()
            fileName(fileChannel, 0) = ""
            fileChannel = savedChannel
            File.Delete(tmPath)
        End Try
    End Sub

    ''' <summary>The align dialog's checks: texts under 1,000 characters, or language codes that
    ''' are not valid (empty target, source starting with the target), give a message and the
    ''' dialog refuses to close; no TM is written.</summary>
    <Fact>
    Public Sub AlignDialogRefusesShortTextsAndBadLanguageCodes()
        Dim texts()() As String = parallelTexts()
        Dim longSource As String = String.Join(vbCrLf, texts(0))
        Dim longTarget As String = String.Join(vbCrLf, texts(1))
        Dim cases = {
            ("en", "fr", "A short text.", longTarget, "WfDialog: +Tools: One of the texts has less than 1,000 characters."),
            ("en", "", longSource, longTarget, "WfDialog: +Tools: Please enter valid language codes!"),
            ("en-US", "en", longSource, longTarget, "WfDialog: +Tools: Please enter valid language codes!")}
        For Each c In cases
            Dim theCase = c
            Dim tmName As String = "refused-" & Guid.NewGuid.ToString("N").Substring(0, 6) & ".txt"
            Dim closes As New List(Of String)
            Dim savedChannel As Integer = fileChannel
            fx.Messages.Clear()
            Try
                alignAsUser(Sub(f) fillAlign(f, theCase.Item1, theCase.Item2, theCase.Item3, theCase.Item4, tmName), closes)
                Dim what As String = theCase.Item5 & " / " & String.Join(" | ", fx.Messages) & " / " & String.Join(",", closes)
                Assert.True(fx.Messages.Count = 2 AndAlso fx.Messages(1) = theCase.Item5, what)
                ' It stays open after the click on Align, until Cancel closes it.
                Assert.True(closes.IndexOf("closed") > closes.IndexOf("align done"), what)
                Assert.False(File.Exists(Path.Combine(fx.AppDir, tmName)), what)
                Assert.Equal(savedChannel, fileChannel)
            Finally
                stopMainTimer()
                fileChannel = savedChannel
                File.Delete(Path.Combine(fx.AppDir, tmName))
            End Try
        Next
    End Sub

End Class
