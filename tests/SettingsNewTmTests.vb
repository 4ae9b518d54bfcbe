Imports System.Windows.Forms

''' <summary>Issue 15: the settings dialog keeps the General values typed before a tab switch; a TM
''' made with "New TM..." and made active is the TM the concordance searches; the headers of a new
''' TM and a new glossary carry their own counters.</summary>
<Collection("Program")>
Public Class SettingsNewTmTests
    Private ReadOnly fx As ProgramFixture

    Public Sub New(fx As ProgramFixture)
        Me.fx = fx
        fx.Messages.Clear()
    End Sub

    ''' <summary>A control of a form as the form's code sees it (its designer field).</summary>
    Private Shared Function findControl(Of T As Control)(ByVal f As Form, ByVal theName As String) As T
        Return DirectCast(f.GetType().GetProperty(theName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).GetValue(f), T)
    End Function

    Private Shared Function allControls(ByVal theParent As Control) As List(Of Control)
        Dim found As New List(Of Control)
        For Each c As Control In theParent.Controls
            found.Add(c)
            found.AddRange(allControls(c))
        Next
        Return found
    End Function

    ''' <summary>Answers Mono's "Save As" dialog (or another file dialog, by its title and button) as a
    ''' user: the file name typed, then Save.</summary>
    Friend Shared Function answerSaveAs(ByVal f As Form, ByVal thePath As String, Optional ByVal title As String = "Save As", Optional ByVal button As String = "Save") As Boolean
        If f.Text <> title Then Return False
        Dim all As List(Of Control) = allControls(f)
        Dim nameLabel As Control = all.First(Function(c) TypeOf c Is Label AndAlso c.Text = "File name:")
        all.OfType(Of ComboBox).OrderBy(Function(c) Math.Abs(c.Top - nameLabel.Top)).First.Text = thePath
        all.OfType(Of Button).First(Function(b) b.Text = button).PerformClick()
        Return True
    End Function

    Private Sub stopMainTimer()
        fx.Run(Sub() DirectCast(GetType(Solnorix).GetProperty("Timer1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).GetValue(fx.Main), Timer).Stop())
    End Sub

    ''' <summary>F4, General tab: the e-mail and initials typed, a switch to View and back shows
    ''' them again, and OK (on View) stores them and writes them into the settings file read at the
    ''' next start.</summary>
    <Fact>
    Public Sub GeneralValuesTypedBeforeATabSwitchAreKeptAndSaved()
        Dim savedEmail As String = fileUserEmail, savedInitials As String = fileUserInitials
        Dim savedType As Integer = fnPtr(fileChannel, 3)
        Dim shownBack As String = ""
        Try
            fx.Answer = Function(f)
                            If Not TypeOf f Is busForm Then Return False
                            Dim tabs As TabControl = findControl(Of TabControl)(f, "TabControl1")
                            findControl(Of TextBox)(f, "TextBox1").Text = "typed@example.org"
                            findControl(Of TextBox)(f, "TextBox4").Text = "TY"
                            tabs.SelectedIndex = 1
                            tabs.SelectedIndex = 0
                            shownBack = findControl(Of TextBox)(f, "TextBox1").Text & "," & findControl(Of TextBox)(f, "TextBox4").Text
                            tabs.SelectedIndex = 1
                            findControl(Of Button)(f, "Button1").PerformClick()
                            Return True
                        End Function
            fx.Run(Sub()
                       fnPtr(fileChannel, 3) = 1
                       fx.Main.openSettingsDialog()
                   End Sub)
            Assert.Equal("typed@example.org,TY", shownBack)
            Assert.Equal("typed@example.org", fileUserEmail)
            Assert.Equal("TY", fileUserInitials)
            Assert.Contains("UserInitials,Email=TY,typed@example.org", File.ReadAllText(Path.Combine(fx.AppDir, "PlusTools.ini")))
        Finally
            fnPtr(fileChannel, 3) = savedType
            fileUserEmail = savedEmail
            fileUserInitials = savedInitials
            fx.Run(Sub() fx.Main.saveConfig())
        End Try
    End Sub

    ''' <summary>F4, a word added to the source list on the Stop words tab and on the Abbreviations
    ''' tab, OK: the lists are written into the settings file and read back by the next start
    ''' (loadConfig), which begins with them empty.</summary>
    <Fact>
    Public Sub StopWordsAndAbbreviationsComeBackAtTheNextStart()
        Dim saved As String() = {iniSourceStopWords, iniTargetStopWords, iniAbbreviations(0), iniAbbreviations(1)}
        Dim savedType As Integer = fnPtr(fileChannel, 3)
        Try
            fx.Answer = Function(f)
                            If Not TypeOf f Is busForm Then Return False
                            Dim tabs As TabControl = findControl(Of TabControl)(f, "TabControl1")
                            tabs.SelectedIndex = 2
                            findControl(Of TextBox)(f, "TextBox1").Text &= ",zzstop"
                            tabs.SelectedIndex = 3
                            findControl(Of TextBox)(f, "TextBox1").Text &= ",Zzabbr."
                            findControl(Of Button)(f, "Button1").PerformClick()
                            Return True
                        End Function
            fx.Run(Sub()
                       fnPtr(fileChannel, 3) = 1
                       fx.Main.openSettingsDialog()
                       iniSourceStopWords = ""
                       iniAbbreviations(0) = ""
                       fx.Main.loadConfig()
                   End Sub)
            Assert.EndsWith(",zzstop", iniSourceStopWords)
            Assert.EndsWith(",Zzabbr.", iniAbbreviations(0))
        Finally
            fnPtr(fileChannel, 3) = savedType
            iniSourceStopWords = saved(0) : iniTargetStopWords = saved(1)
            iniAbbreviations(0) = saved(2) : iniAbbreviations(1) = saved(3)
            fx.Run(Sub() fx.Main.saveConfig())
        End Try
    End Sub

    ''' <summary>A CAT document (the current channel, en-fr) using oldTm as its TM, loaded as when
    ''' the document opens; restoreCat gives the state back.</summary>
    Private Function useCatWithTm(ByVal oldTm As String) As Object()
        Dim ch As Integer = fileChannel
        Dim saved As Object() = {ch, fnPtr(ch, 3), fnPtr(ch, 6), flObject(ch).bSourceLang, flObject(ch).bTargetLang, catTMfile, userUsesTM, catMinimalSetup, findConc(ch)}
        File.WriteAllText(oldTm, "%20240101~120000" & vbTab & "%AB" & vbTab & "%S=0000000000" & vbTab & "%en" & vbTab & "%L=0000000001" & vbTab & "%fr" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & vbCrLf &
                          "20240101~120000" & vbTab & "AB" & vbTab & "1" & vbTab & "en" & vbTab & "The dog runs." & vbTab & "fr" & vbTab & "Le chien court." & vbCrLf)
        stopMainTimer()
        fx.Run(Sub()
                   fnPtr(ch, 3) = 5
                   flObject(ch).bSourceLang = "en" : flObject(ch).bTargetLang = "fr"
                   catMinimalSetup = False
                   catTMfile = oldTm : userUsesTM = True
                   thisTMindex(0) = ""
                   openTMloadIndex()
               End Sub)
        Return saved
    End Function

    Private Sub restoreCat(ByVal saved As Object(), ByVal files As String())
        fx.Run(Sub()
                   For Each c As Concordance In Application.OpenForms.OfType(Of Concordance).ToList
                       c.Close()
                   Next
                   MachineTranslation.closeBinaryFile()
               End Sub)
        Dim ch As Integer = CInt(saved(0))
        fileChannel = ch
        fnPtr(ch, 3) = CInt(saved(1)) : fnPtr(ch, 6) = CInt(saved(2))
        flObject(ch).bSourceLang = CStr(saved(3)) : flObject(ch).bTargetLang = CStr(saved(4))
        catTMfile = CStr(saved(5)) : userUsesTM = CBool(saved(6)) : catMinimalSetup = CBool(saved(7)) : findConc(ch) = CStr(saved(8))
        thisTMindex(0) = "" : fileName(mtFnnb, 0) = ""
        For Each f As String In files
            File.Delete(f)
            File.Delete(Path.ChangeExtension(f, ".ltx"))
        Next
    End Sub

    ''' <summary>F4 on a settings tab (3 TM, 4 Glossaries), "New TM..." or "New glossary...", TXT
    ''' or XML, OK, the file saved as thePath; Yes to the question ending with yesTo, No to the others.</summary>
    Friend Sub newFileAsUser(ByVal theTab As Integer, ByVal thePath As String, ByVal yesTo As String, Optional ByVal asXml As Boolean = False)
        Dim settingsSeen As Integer = 0
        fx.Answer = Function(f)
                        If answerSaveAs(f, thePath) Then Return True
                        If TypeOf f Is WfDialog Then
                            fx.Reply(f, If(msgBoxText.EndsWith(yesTo), 6, 7))
                            Return True
                        End If
                        If Not TypeOf f Is busForm OrElse busFormDialogName <> "settings" Then Return False
                        settingsSeen += 1
                        If settingsSeen > 1 Then Return False
                        findControl(Of Button)(f, "Button4").PerformClick()
                        findControl(Of RadioButton)(f, If(asXml, "RadioButton2", "RadioButton1")).Checked = True
                        findControl(Of Button)(f, "Button1").PerformClick()
                        Return True
                    End Function
        fx.Run(Sub()
                   busFormDialogTab = theTab
                   showBusForm("settings")
                   If timerFunctionNumber = -27 Then fx.Main.processTimerFunctionNumber()
               End Sub)
        Assert.True(File.Exists(thePath), String.Join(" | ", fx.Messages))
    End Sub

    ''' <summary>Ctrl+Alt+C with the keywords typed in its dialog: True when the concordance window
    ''' shows results ("Sorry, nothing found" otherwise).</summary>
    Private Function concordanceFinds(ByVal keywords As String) As Boolean
        fx.Messages.Clear()
        fx.Answer = Function(f)
                        If Not TypeOf f Is busForm OrElse busFormDialogName <> "CATconcordance" Then Return False
                        findControl(Of TextBox)(f, "TextBox1").Text = keywords
                        findControl(Of Button)(f, "Button1").PerformClick()
                        Return True
                    End Function
        fx.Run(Sub() fx.Main.DGV_KeyDown(fx.Grid, New KeyEventArgs(Keys.C Or Keys.Control Or Keys.Alt)))
        Assert.Equal("busForm: CATconcordance: CATconcordance", fx.Messages(0))
        Return fx.Messages.Count = 1 And fx.Run(Function() Application.OpenForms.OfType(Of Concordance).Any(Function(c) c.Visible))
    End Function

    ''' <summary>CAT settings, TM tab, "New TM...", Yes to "the active TM?": the new TM is loaded at
    ''' once, so Ctrl+Alt+C finds its entry (and no longer searches the TM used before).</summary>
    <Fact>
    Public Sub NewTmMadeActiveIsSearchedByTheConcordance()
        Dim oldTm As String = Path.Combine(fx.AppDir, "old-" & Guid.NewGuid.ToString("N").Substring(0, 6) & ".txt")
        Dim newTm As String = Path.Combine(fx.AppDir, "new-" & Guid.NewGuid.ToString("N").Substring(0, 6) & ".txt")
        Dim saved As Object() = useCatWithTm(oldTm)
        Try
            newFileAsUser(3, newTm, "the active TM?")
            Assert.Equal(newTm, catTMfile)
            Assert.True(concordanceFinds("source text"), String.Join(" | ", fx.Messages))
        Finally
            restoreCat(saved, {oldTm, newTm})
        End Try
    End Sub

    ''' <summary>A new TM and then a new glossary (neither made active): each header carries the
    ''' file's own counters (its size in bytes, one entry, none marked); a new XML glossary made
    ''' after them starts with its XML declaration, not with the TXT files' BOM room; and the TM
    ''' in use is still searched by Ctrl+Alt+C afterwards.</summary>
    <Fact>
    Public Sub NewTmAndGlossaryHeadersAreTheirOwnAndTheTmInUseStaysSearched()
        Dim tag As String = Guid.NewGuid.ToString("N").Substring(0, 6)
        Dim oldTm As String = Path.Combine(fx.AppDir, "old-" & tag & ".txt")
        Dim newTm As String = Path.Combine(fx.AppDir, "tm-" & tag & ".txt")
        Dim newGlo As String = Path.Combine(fx.AppDir, "glo-" & tag & ".txt")
        Dim newTbx As String = Path.ChangeExtension(newGlo, ".tbx")
        Dim saved As Object() = useCatWithTm(oldTm)
        Try
            newFileAsUser(3, newTm, "no question is answered yes")
            newFileAsUser(4, newGlo, "no question is answered yes")
            newFileAsUser(4, newTbx, "no question is answered yes", True)
            Assert.Equal("<?xml", Text.Encoding.ASCII.GetString(File.ReadAllBytes(newTbx), 0, 5))
            For Each made In {(newTm, "%"), (newGlo, "!")}
                Dim header As String = File.ReadAllLines(made.Item1)(0)
                Dim size As String = New FileInfo(made.Item1).Length.ToString.PadLeft(10, "0"c)
                Assert.Contains(made.Item2 & "S=" & size & vbTab, header)
                Assert.Contains(made.Item2 & "L=0000000001" & vbTab, header)
                Assert.Contains(made.Item2 & "M=0000000000", header)
            Next
            Assert.Equal(oldTm, catTMfile)
            Assert.True(concordanceFinds("dog"), String.Join(" | ", fx.Messages))
        Finally
            restoreCat(saved, {oldTm, newTm, newGlo, newTbx})
        End Try
    End Sub

    ''' <summary>"New TM..." in the settings, Yes to "the active TM?", then "New glossary..."
    ''' in the settings that open again: both files are made, from F4 with the timer stopped (a
    ''' click on a cell of the document), and when the TM is made by the tick's last round.</summary>
    <Fact>
    Public Sub NewTmThenNewGlossaryInTheReopenedSettingsAreMade()
        Dim tag As String = Guid.NewGuid.ToString("N").Substring(0, 6)
        Dim oldTm As String = Path.Combine(fx.AppDir, "old-" & tag & ".txt")
        Dim newTm As String = Path.Combine(fx.AppDir, "tm-" & tag & ".txt")
        Dim newGlo As String = Path.Combine(fx.AppDir, "glo-" & tag & ".txt")
        Dim saved As Object() = useCatWithTm(oldTm)
        Dim answer As Func(Of Form, Boolean) = Function(f)
                                                   If answerSaveAs(f, If(fnPtr(22, 6) = 1, newGlo, newTm)) Then Return True
                                                   If TypeOf f Is WfDialog Then
                                                       fx.Reply(f, If(msgBoxText.EndsWith("the active TM?"), 6, 7))
                                                       Return True
                                                   End If
                                                   If Not TypeOf f Is busForm OrElse busFormDialogName <> "settings" Then Return False
                                                   findControl(Of TabControl)(f, "TabControl1").SelectedIndex = If(File.Exists(newTm), 4, 3)
                                                   findControl(Of Button)(f, "Button4").PerformClick()
                                                   findControl(Of Button)(f, "Button1").PerformClick()
                                                   Return True
                                               End Function
        Try
            fx.Answer = answer
            fx.Run(Sub()
                       fx.Main.openSettingsDialog()
                       Dim waitUntil As Date = Date.Now.AddSeconds(20)
                       Do Until File.Exists(newGlo) Or Date.Now > waitUntil : Application.DoEvents() : Loop
                   End Sub)
            Assert.True(File.Exists(newTm) And File.Exists(newGlo), "F4: " & String.Join(" | ", fx.Messages))
            File.Delete(newTm) : File.Delete(newGlo)
            stopMainTimer()
            fx.Answer = answer
            fx.Run(Sub()
                       busFormDialogTab = 3
                       showBusForm("settings")
                       fx.Main.processTimerFunctionNumber()
                   End Sub)
            Assert.True(File.Exists(newTm) And File.Exists(newGlo), "Last round: " & String.Join(" | ", fx.Messages))
        Finally
            stopMainTimer()
            restoreCat(saved, {oldTm, newTm, newGlo})
        End Try
    End Sub

    ''' <summary>Found when running the program's own handlers: Cancel in the "New TM..." dialog
    ''' went back to channel -1 and failed (IndexOutOfRange); it goes back to the TM tab.</summary>
    <Fact>
    Public Sub CancelInTheNewTmDialogGoesBackToTheTmTab()
        Dim ch As Integer = fileChannel
        Dim savedType As Integer = fnPtr(ch, 3)
        Dim failure As Exception = Nothing
        Dim backTo As String = ""
        fx.Answer = Function(f)
                        If Not TypeOf f Is busForm Then Return False
                        findControl(Of Button)(f, "Button4").PerformClick()
                        Try
                            findControl(Of Button)(f, "Button2").PerformClick()
                        Catch ex As Exception
                            failure = ex
                        End Try
                        backTo = busFormDialogName & " " & findControl(Of TabControl)(f, "TabControl1").SelectedIndex & " " & findControl(Of CheckBox)(f, "CheckBox1").Text
                        Return False
                    End Function
        Try
            fx.Run(Sub()
                       fnPtr(ch, 3) = 5
                       busFormDialogTab = 3
                       showBusForm("settings")
                   End Sub)
            Assert.Null(failure)
            Assert.Equal(ch, fileChannel)
            Assert.Equal("settings 3 Use the translation memory:", backTo)
        Finally
            fileChannel = ch
            fnPtr(ch, 3) = savedType
        End Try
    End Sub
End Class
