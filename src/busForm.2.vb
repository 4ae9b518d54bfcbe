' This form hosts many small dialogs, chosen by the shared subDialog string, in one window. The
' build routines copy control states into shared settings, ShowLanguageCodes and showTestFilter
' adjust layout, and errorInFilter and errorInSuspicious check input before it is used. Load
' scales and places the form and raises blockEvents and doNotCloseForm; Shown redraws once through
' reDrawBusForm, then lowers both. The shared blockEvents flag keeps the CheckBox handler quiet
' while code changes controls. Pressing in the top 30 pixels lets the three mouse handlers drag
' the form through isFormMouseDown and mouseOffset.
Partial Public Class busForm
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Set by MouseDown only for a press in the top 30 client pixels and cleared by any MouseUp;
    ''' MouseMove moves the form only while it is set.
    ''' </summary>
    Private isFormMouseDown As Boolean
    ''' <summary>
    ''' Cursor position minus form location at press time, in screen coordinates, so the same point
    ''' of the form stays under the cursor while dragging.
    ''' </summary>
    Private mouseOffset As Point
    Friend WithEvents Label1 As Label
    Friend WithEvents Button2 As Button
    Friend WithEvents CheckBox5 As CheckBox
    Friend WithEvents TextBox5 As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents ToolTip1 As ToolTip


    ''' <summary>
    ''' Lays out one row of Source and Target labels with their combos at iTop, fills both combos
    ''' from the comma-separated language list and preselects the entries for the current pair.
    ''' iWidth is only tested for being positive, which adds a heading and moves the row down by
    ''' reZoom(23).
    ''' </summary>
    Sub ShowLanguageCodes(iTop As Integer, iWidth As Integer)
        Dim iHeight, qt1, qt2, q1, ct1, ct2 As Integer
        qt1 = -1 : qt2 = -1
        Dim codeLbl, b2SrcLng, b2TrgLng As String
        ' Fallback chain for each side: the user setting cut to 6 characters, then the file
        ' object's bSourceLang/bTargetLang, then its b2SrcLng/b2TrgLng, then "en" or "fr". Any
        ' value shorter than 2 characters counts as unset.
        b2SrcLng = userSourceLang
        b2TrgLng = userTargetLang
        b2SrcLng = wMid(b2SrcLng, 1, 6)
        b2TrgLng = wMid(b2TrgLng, 1, 6)
        If b2SrcLng.Length < 2 Then b2SrcLng = flObject(fileChannel).bSourceLang
        If b2TrgLng.Length < 2 Then b2TrgLng = flObject(fileChannel).bTargetLang
        If b2SrcLng.Length < 2 Then b2SrcLng = flObject(fileChannel).b2SrcLng
        If b2TrgLng.Length < 2 Then b2TrgLng = flObject(fileChannel).b2TrgLng
        If b2SrcLng.Length < 2 Then b2SrcLng = "en"
        If b2TrgLng.Length < 2 Then b2TrgLng = "fr"
        codeLbl = MachineTranslation.getLanguageList()
        If iWidth > 0 Then
            setCtrl(Label4, iTop - 2, reZoom(10), -140, -19, "Language codes:")
            iTop += reZoom(23)
        End If
        setCtrl(Label2, iTop + reZoom(3), reZoom(10), -140, -19, "Source")
        Label2.AutoSize = True
        ' Twice the Source label width is reserved for both labels; each combo gets half of what
        ' remains after reZoom(44) for gaps. Example with no zoom: client width 600 and label
        ' width 50 give q1 = (600 - 100 - 44) / 2 = 228.
        iHeight = Label2.Width * 2
        q1 = ClientSize.Width - iHeight - reZoom(44)
        q1 /= 2
        setCtrl(ComboBox1, iTop, Label2.Left + Label2.Width + 8, q1, -23, userSourceLang)
        setCtrl(Label3, iTop + reZoom(3), ComboBox1.Left + ComboBox1.Width + 10, -140, -19, "Target")
        Label3.AutoSize = True
        setCtrl(ComboBox2, iTop, Label3.Left + Label3.Width + 8, q1, -23, userTargetLang)
        ' Each entry is taken as a code, a space, then text; both combos receive identical items,
        ' so their indexes line up.
        zh = codeLbl.Split(",")
        For ct1 = 0 To zh.Length - 1
            ct2 = zh(ct1).Length
            ' q1 is the position after the first space, or the whole length when there is none,
            ' and such entries fail the length test and are skipped. Example: "de German!" has
            ' length 10 and q1 = 3; since 10 > 5 it is added as "de " plus the 6 characters
            ' "German", dropping the last character.
            q1 = zh(ct1).IndexOf(" ") + 1
            If q1 = 0 Then q1 = zh(ct1).Length
            If ct2 > (q1 + 2) Then
                ComboBox1.Items.Add(zh(ct1).Substring(0, q1) & zh(ct1).Substring(q1, (ct2 - q1 - 1)))
                ' IndexOf(...) = 0 is a prefix test, so "en" also matches "en-US". -1 means
                ' "not found" here, so the first matching item is kept and later ones do not
                ' replace it.
                If zh(ct1).IndexOf(b2SrcLng) = 0 And qt1 = -1 Then qt1 = ComboBox1.Items.Count - 1
                ComboBox2.Items.Add(zh(ct1).Substring(0, q1) & zh(ct1).Substring(q1, (ct2 - q1 - 1)))
                If zh(ct1).IndexOf(b2TrgLng) = 0 And qt2 = -1 Then qt2 = ComboBox2.Items.Count - 1
            End If
        Next
        ' When no entry starts with the wanted code, qt1 or qt2 stays -1 and that combo's
        ' selection is not set here.
        If qt1 > -1 And qt1 < ComboBox1.Items.Count Then ComboBox1.SelectedIndex = qt1
        If qt2 > -1 And qt2 < ComboBox2.Items.Count Then ComboBox2.SelectedIndex = qt2
    End Sub

    ''' <summary>
    ''' Brings the form forward and moves focus to a control chosen by subDialog; dialogs without
    ''' their own case fall to a fixed order of preference.
    ''' </summary>
    Sub busSetFocusToControl()
        BringToFront()
        Activate()
        Select Case subDialog
            Case "preTranslate"
                Button1.Focus()
            Case "progessBar"
                Button2.Focus()
            Case "catTM"
                Button3.Focus()
            Case "catMT"
                ' thisListLine is -1 after Load, so a list row is reselected only once one has
                ' been remembered; blockEvents is raised while the row is selected.
                If thisListLine > -1 And thisListLine < ListView1.Items.Count Then
                    blockEvents = True
                    ListView1.Items(thisListLine).Selected = True
                End If
                ListView1.Focus()
                blockEvents = False
            Case "settings"
                Button1.Focus()
            Case Else
                ' The first control that is both visible and enabled becomes active; any exception
                ' thrown while doing so is swallowed.
                Try
                    If TextBox1.Visible And TextBox1.Enabled Then
                        selectTextBox(TextBox1)
                        ActiveControl = TextBox1
                    ElseIf TextBox2.Visible And TextBox2.Enabled Then
                        selectTextBox(TextBox2)
                        ActiveControl = TextBox2
                    ElseIf TextBox2.Visible And TextBox2.Enabled Then
                        selectTextBox(TextBox2)
                        ActiveControl = TextBox1
                    ElseIf CheckBox1.Visible And CheckBox1.Enabled() Then
                        ActiveControl = CheckBox1
                    ElseIf Button1.Visible And Button1.Enabled() Then
                        ActiveControl = Button1
                    End If
                Catch ex As Exception

                End Try
        End Select

    End Sub

    ''' <summary>
    ''' When a filter combo selects an operator above index 4, a Test checkbox appears under it. Its
    ''' checked state is saved before setCtrl runs and restored afterwards. After each block, iChk
    ''' only records that a test box is present.
    ''' </summary>
    Sub showTestFilter()
        Dim iChk As Boolean = False
        If ComboBox2.SelectedIndex > 4 And ComboBox2.Visible Then
            iChk = CheckBox1.Checked
            If Not CheckBox1.Visible Then setCtrl(CheckBox1, ComboBox1.Top + ComboBox1.Height + 1, TextBox1.Left + TextBox1.Width - 120, 60, 29, "Test", "Recommended: Test wildcards / regex!")
            CheckBox1.Checked = iChk
            iChk = True
        End If
        If ComboBox4.SelectedIndex > 4 And ComboBox4.Visible Then
            iChk = CheckBox2.Checked
            If Not CheckBox2.Visible Then setCtrl(CheckBox2, ComboBox4.Top + ComboBox4.Height + 1, TextBox2.Left + TextBox2.Width - 120, 60, 29, "Test", "Recommended: Test wildcards / regex!")
            CheckBox2.Checked = iChk
            iChk = True
        End If
        ' The sample box and the Test caption need a test box to be present and either checkbox
        ' checked; otherwise the sample is hidden and the button reads Apply.
        If iChk And (CheckBox1.Checked Or CheckBox2.Checked) Then
            setCtrl(TextBox3, Button1.Top - reZoom(55), reZoom(12), ClientSize.Width - reZoom(24), -45, regexSample)
            TextBox3.Multiline = True
            Button1.Text = "&Test"
        Else
            TextBox3.Visible = False
            Button1.Text = "&Apply"
        End If
    End Sub

    ''' <summary>
    ''' Copies the general settings tab into shared settings. In minimal setup it stores only the
    ''' minimal-mode flags and returns early, skipping TM, glossary and segmentation handling.
    ''' </summary>
    Sub buildCATgeneral()
        catMinimalSetup = CheckBox1.Checked
        If TextBox1.Visible Then
            fileUserEmail = TextBox1.Text
            ' isDebugger reads fileUserInitials before TextBox4 updates it, so it reflects the
            ' initials as they stood before this call.
            isDebugger = fileUserInitials.IndexOf("debuggeR") > -1
        End If
        If TextBox4.Visible Then fileUserInitials = TextBox4.Text.Trim
        If TextBox3.Visible And Not catMinimalSetup Then
            catFuzzyThreshold = wIntVal(TextBox3.Text)
            ' The valid range is 50 to 100; anything else becomes 75. Example: "40" gives 75 with
            ' a note, while an empty box is reset without a message.
            If catFuzzyThreshold < 50 Or catFuzzyThreshold > 100 Then
                If TextBox3.Text.Length > 0 Then WfMessageBox("Note: The fuzzy match threshold should be no less than 50, and no more than 100.~~It was reset to 75.")
                catFuzzyThreshold = 75
            End If
        End If
        If catMinimalSetup Then
            catMinimalUsesMT = CheckBox2.Checked
            autoTags = CheckBox6.Checked
            If catMinimalUsesMT Then Solnorix.setCatMinimalMT()
            catMinimalUsesTM = CheckBox3.Checked
            catMinimalUsesGlo = CheckBox4.Checked
            catMinimalQAinTape = CheckBox5.Checked
            Exit Sub
        End If
        ' Reached only in advanced mode; a TM flag left over from minimal mode with no TM file
        ' (shorter than 2 characters) gets one from getMinimalTM.
        If catTMfile.Length < 2 And catMinimalUsesTM Then
            catTMfile = getMinimalTM()
            userUsesTM = True
        End If
        whichGlo = 0
        If catGlossaryFile(0).Length < 2 And catMinimalUsesGlo Then
            userUsesGlo1 = True
            ' catMinimalSetup is raised only for the duration of getGlossaryFileName and then
            ' lowered again, because this branch runs only when it was False.
            catMinimalSetup = True
            catGlossaryFile(0) = getGlossaryFileName()
            catMinimalSetup = False
        End If
        segmentAtParagraphs = CheckBox2.Checked
        ' Spaces are stripped from the segment-break list before it is stored.
        If TextBox2.Visible Then ListOfSegmentBreaks = wReplace(TextBox2.Text, " ", "")
        autoTags = CheckBox6.Checked
    End Sub

    Sub buildCATTM()
        userUsesTM = CheckBox1.Checked
        catRemoteTMactive = CheckBox2.Checked
        userUsesRemoteGlossary = CheckBox3.Checked
        catRemoteTM = TextBox1.Text
        ' Text containing "@URL:PORT" is treated as no remote TM and stored as empty.
        If catRemoteTM.IndexOf("@URL:PORT") > -1 Then catRemoteTM = ""
    End Sub

    ''' <summary>
    ''' Serialises the dictation commands as "Prompt=&lt;text&gt;|" followed by "name=value|" for
    ''' each list row, taken from its first subitem. Example: prompt "go" and one row "next"/"n"
    ''' give "Prompt=go|next=n|".
    ''' </summary>
    Sub buildCatDictate()
        dictationMode = CheckBox1.Checked
        allCommands = "Prompt=" & TextBox1.Text & "|"
        For line1 = 0 To ListView1.Items.Count - 1
            allCommands &= ListView1.Items(line1).Text & "=" & ListView1.Items(line1).SubItems(1).Text & "|"
        Next
    End Sub

    ''' <summary>
    ''' List rows map to mtProperties by index, for rows 0 to 19 only. A row is toggled only when
    ''' its definition lacks the matching "[active=yes" or "[active=no" text, so repeated calls do
    ''' not toggle it again.
    ''' </summary>
    Sub buildCATMT()
        Dim xt As Integer
        For line1 = 0 To ListView1.Items.Count - 1
            If line1 > 19 Then Exit For
            If ListView1.Items(line1).Checked Then
                xt = mtProperties(line1).mtDef.IndexOf("[active=yes") + 1
                If xt = 0 Then toggleActiveMT(line1, True)
            Else
                xt = mtProperties(line1).mtDef.IndexOf("[active=no") + 1
                If xt = 0 Then toggleActiveMT(line1, False)
            End If
        Next
        catUsesMT = CheckBox1.Checked
        mtIsActive = catUsesMT
        ' In advanced mode the result of nextUsableMT(0) replaces the checkbox value in
        ' mtIsActive.
        If Not catMinimalSetup And catUsesMT Then mtIsActive = nextUsableMT(0)


    End Sub

    Sub buildCATglo()
        userUsesGlo1 = CheckBox1.Checked
        userUsesGlo2 = CheckBox2.Checked
    End Sub

    ''' <summary>
    ''' List rows are read by fixed position: spellcheck, tags, placeables, punctuation, lengths,
    ''' proper names, first letter, terminology and block list, rows 0 to 8.
    ''' </summary>
    Sub buildCATqa()
        If ListView1.Items.Count > 5 Then
            catSpellcheck = ListView1.Items(0).Checked
            qaVerifyTags = ListView1.Items(1).Checked
            qaVerifyPlaceables = ListView1.Items(2).Checked
            qaVerifyPunctuation = ListView1.Items(3).Checked
            qaVerifyLengths = ListView1.Items(4).Checked
            qaVerifyProperNames = ListView1.Items(5).Checked
            qaVerifyFirstLetter = ListView1.Items(6).Checked
            qaVerifyTerminology = ListView1.Items(7).Checked
            qaVerifyBlockList = ListView1.Items(8).Checked
        End If
        ' ComboBox1 index 0 or 1 means full QA in the tape, 1 also sets the minimal-at-bottom
        ' flag, 2 post-it, 3 popup warnings and 4 reports only. With no selection (-1) every flag
        ' is False.
        qaFullInTape = ComboBox1.SelectedIndex = 0 Or ComboBox1.SelectedIndex = 1

        qaMinimalInTapeBottom = ComboBox1.SelectedIndex = 1
        qaFullIPostIt = ComboBox1.SelectedIndex = 2
        qaFullPopupWarnings = ComboBox1.SelectedIndex = 3

        qaFullOnlyReports = ComboBox1.SelectedIndex = 4
    End Sub

    ''' <summary>
    ''' Runs the first redraw after each Load, because Load resets busFormShown. lastBusFormTab -2
    ''' is set for this redraw, and blockEvents, raised by Load, is lowered after it. Clearing
    ''' doNotCloseForm lets the form close from here on.
    ''' </summary>
    Private Sub busForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If applicationIsClosing Then Exit Sub
        doNotCloseForm = False
        If Not busFormShown Then
            blockEvents = True
            lastBusFormTab = -2
            reDrawBusForm()
            blockEvents = False
            busFormShown = True
        End If
    End Sub

    ''' <summary>
    ''' Builds the components if needed, scales the size by reZoom and restores the last position.
    ''' </summary>
    Private Sub busForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Label1 Is Nothing Then InitializeComponent()
        Application.EnableVisualStyles()
        ToolTip1.AutoPopDelay = 10000
        thisListLine = -1
        fnPtr(22, 8) = -1
        Width = reZoom(Width)
        Height = reZoom(Height)

        ' A saved position is used only when it is non-zero. X must lie from 300 pixels left of
        ' the main form to 100 pixels past its right edge, or it becomes formLeft + 200; Y follows
        ' the same rule with 100 pixels each side and formTop + 100. Example: formLeft 100,
        ' formWidth 800 and busFormX 1200 give 300.
        If busFormX <> 0 Or busFormY <> 0 Then
            If busFormX < formLeft - 300 Or busFormX > formLeft + formWidth + 100 Then busFormX = formLeft + 200
            If busFormY < formTop - 100 Or busFormY > formTop + formHeight + 100 Then busFormY = formTop + 100
            Left = busFormX
            Top = busFormY
        End If
        ' Opening a different dialog resets lastBusFormTab to -1; reopening the same one keeps it.
        If lastBusFormDialog <> busFormDialogName Then
            lastBusFormDialog = busFormDialogName
            lastBusFormTab = -1
        End If
        If applicationIsClosing Then Exit Sub
        ' Both flags stay raised until Shown lowers them, so checkbox events are ignored and
        ' closing is refused while the form is being built.
        blockEvents = True
        busFormShown = False
        doNotCloseForm = True
        Label1.Text = ""
    End Sub

    Private Sub busForm_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If isFormMouseDown AndAlso e.Y <= 30 Then
            Me.Left = Windows.Forms.Cursor.Position.X - mouseOffset.X
            Me.Top = Windows.Forms.Cursor.Position.Y - mouseOffset.Y
        End If
    End Sub

    Private Sub busForm_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If e.Y <= 30 Then
            mouseOffset.X = Windows.Forms.Cursor.Position.X - Me.Location.X
            mouseOffset.Y = Windows.Forms.Cursor.Position.Y - Me.Location.Y
            isFormMouseDown = True
        End If
    End Sub

    Private Sub busForm_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        isFormMouseDown = False
    End Sub

    ''' <summary>
    ''' Shared handler for all six checkboxes. The number after the "CheckBox" prefix, read from the
    ''' ninth character on, picks the behaviour within the current subDialog; for example
    ''' "CheckBox5" gives 5.
    ''' </summary>
    Private Sub CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged, CheckBox2.CheckedChanged, CheckBox3.CheckedChanged, CheckBox4.CheckedChanged, CheckBox5.CheckedChanged, CheckBox6.CheckedChanged
        Dim thisControl As CheckBox = sender
        ' blockEvents guards against re-entry: checkboxes changed further down in this handler
        ' return at once instead of running it again.
        If blockEvents Then
            Exit Sub
        End If
        blockEvents = True
        Dim line1 As Integer
        Dim myStr As String
        myStr = wMid(thisControl.Name, 9)
        line1 = wVal(myStr)
        Select Case subDialog
            Case "catMT"
                If line1 = 1 Then
                    buildCATMT()
                    ' Several branches lower blockEvents before reDrawBusForm, so the redraw runs
                    ' with events enabled.
                    blockEvents = False
                    reDrawBusForm()
                    ' The hint appears only when MT is on, no engine row is checked, and both file
                    ' language codes are in the list. The appended comma forces a whole-code
                    ' match; for example "pt" matches, "pt-BR" does not.
                    If CheckBox1.Checked And ListView1.CheckedItems.Count = 0 Then
                        Dim allowed As String = "de,en,es,fr,it,pt,ru,ja,zh,zh-tw,ko,el,nl,ar,sv,"
                        If allowed.IndexOf(flObject(fileChannel).b2SrcLng + ",", 0, StringComparison.OrdinalIgnoreCase) > -1 And
                                allowed.IndexOf(flObject(fileChannel).b2TrgLng + ",", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                            WfMessageBox("No API key, no subscription, no paying account?~~Check ""WorldLingo"", it's free, no setup required!")
                        End If
                    End If
                End If
            Case "dictate"
                If line1 = 1 And CheckBox1.Checked Then
                    WfMessageBox("Dictation support works when a target segment is opened for translation.~~The purpose is to recognize commands from dictated text, remove them from the target segment, then execute them.~~Disable this option if you are not dictating!")
                End If
            Case "catQA"
                If line1 = 1 Then
                    buildCATqa()
                    blockEvents = False
                    reDrawBusForm()
                End If
            Case "catGlo"
                If line1 = 1 Then
                    If CheckBox1.Checked Then CheckBox1.BackColor = ColorTranslator.FromHtml(webSourceTerminology1) _
                            Else CheckBox1.BackColor = Me.BackColor
                End If
                If line1 = 2 Then
                    If CheckBox2.Checked Then CheckBox2.BackColor = ColorTranslator.FromHtml(webSourceTerminology2) _
                            Else CheckBox2.BackColor = Me.BackColor
                End If

            ' In fnPtr(fileChannel, 3) mode 5 the view is rebuilt and fnPtr(fileChannel, 4) is set
            ' to 1; otherwise checkboxes 2 and 3 exclude each other first. Checkboxes 1 to 3 close
            ' the form with reLoadUI set.
            Case "view"
                If fnPtr(fileChannel, 3) = 5 Then
                    buildView()
                    fnPtr(fileChannel, 4) = 1
                    If line1 = 1 Or line1 = 2 Or line1 = 3 Then
                        reLoadUI = True
                        Me.Close()
                    End If
                Else
                    If line1 = 2 Then
                        If CheckBox2.Checked Then CheckBox3.Checked = False
                    End If
                    If line1 = 3 Then
                        If CheckBox3.Checked Then CheckBox2.Checked = False
                    End If
                    buildView()

                    If line1 = 1 Or line1 = 2 Or line1 = 3 Then
                        reLoadUI = True
                        Me.Close()
                    End If
                End If


            Case "preTranslate"
                If line1 = 1 And catMinimalSetup Then
                    Dim dispMsg As String
                    dispMsg = "Beta users on the ""No-hassle/minimalist"" setup get "
                    dispMsg &= "Machine Translation for free within reasonable limits (50,000 words/month).~~"
                    dispMsg &= "Your feedback to feedback@translation-tools.example is appreciated.~"
                    dispMsg &= "You can set up +Tools with the advanced setup, to use your preferred MT engine(s), TM, glossary, remote TM, QA, and all the gear."
                    If Not CheckBox1.Checked Then WfMessageBox(dispMsg)
                End If
            Case "settings"
                If fnPtr(fileChannel, 3) = 5 Then
                    If line1 = 1 Then
                        catMinimalSetup = CheckBox1.Checked
                        buildCATgeneral()
                        blockEvents = False
                        reDrawBusForm()
                    End If
                    If line1 = 2 Then
                        If Not catMinimalSetup Then
                            segmentAtParagraphs = CheckBox2.Checked
                            If segmentAtParagraphs Then WfMessageBox("Are you sure? This is not the usual setting.")
                            blockEvents = False
                            reDrawBusForm()
                        Else
                            If CheckBox2.Checked Then WfMessageBox("This feature uses the internet.")
                        End If
                    End If
                    If line1 = 6 Then
                        If CheckBox6.Checked Then WfMessageBox("This feature uses the internet on source and target segments.~~" &
                                "Tip: when in the opened segment, turn ""Preview"" on to~" &
                                                    "see the impact of tags on formatting.", , "AutoTags")
                    End If
                    ' In minimal setup, turning on checkbox 4 runs showFilterTest("glossary") and
                    ' loads the glossary index unless busformReturn is 2.
                    If catMinimalSetup Then
                        If line1 = 4 Then
                            catMinimalUsesGlo = CheckBox4.Checked
                            If catMinimalUsesGlo Then
                                showFilterTest("glossary")
                                If busformReturn <> 2 Then openGlossaryLoadIndex(-1)
                            End If
                        End If
                    End If
                    Exit Select
                End If
                ' Outside mode 5, only checking CheckBox2 does anything: it explains strict
                ' language-code matching.
                If Not (line1 = 2 And CheckBox2.Checked) Then Exit Select
                Dim tx As String
                tx = "When comparing language codes, ""Strict"" means both language and locale must match. Non-strict only compares the first two-character language code, not the locale.~~All comparisons are case-insensitive.~~" &
                    "For example, non-strict means that ""fr"" and/or ""fr-FR"" match ""fr-FR"", ""FR-ca"", ""fr-BE"", ""fr"", ""FR"", etc."
                WfMessageBox(tx)
            Case "customExport"
                ' The two radio buttons are enabled only when both source and target are exported;
                ' otherwise RadioButton1 is forced on.
                If line1 = 1 Or line1 = 2 Then
                    exportSource = CheckBox1.Checked
                    exportTarget = CheckBox2.Checked
                    RadioButton1.Enabled = exportSource And exportTarget
                    RadioButton2.Enabled = exportSource And exportTarget
                    If Not RadioButton1.Enabled Then RadioButton1.Checked = True
                End If

            Case "password"
                If line1 = 1 Then
                    If CheckBox1.Checked Then
                        ' Checked shows the password as plain text; unchecked masks it with a
                        ' bullet character.
                        TextBox1.PasswordChar = ""
                    Else
                        TextBox1.PasswordChar = ChrW(8226)
                    End If

                End If
            ' Checkboxes 1 and 5 exclude each other; the settings are read before the other box is
            ' cleared.
            Case "redundants"
                buildRedundants()
                If line1 = 1 And CheckBox1.Checked Then
                    CheckBox5.Checked = Not CheckBox1.Checked
                End If
                If line1 = 5 And CheckBox5.Checked Then
                    CheckBox1.Checked = Not CheckBox5.Checked
                End If
            Case "filter"
                ' Checkboxes 4 and 5 exclude each other, and checkbox 1 also refreshes the Test
                ' controls.
                If line1 = 4 And CheckBox4.Checked And CheckBox5.Checked Then CheckBox5.Checked = False
                If line1 = 5 And CheckBox4.Checked And CheckBox5.Checked Then CheckBox4.Checked = False
                buildFilterSetup()
                If line1 = 1 Then showTestFilter()
                blockEvents = False
                reDrawBusForm()

            Case "suspicious"
                buildSuspicious()
            Case "find"
                buildFindReplace()
                CheckBox2.Enabled = Not CheckBox3.Checked
                ComboBox1.Visible = Not CheckBox4.Checked
                blockEvents = False
                reDrawBusForm()
            Case "reorganize"
                If line1 = 2 Then reorganizeRemoveTags = CheckBox2.Checked
                If line1 = 3 Then reorganizeReverseFile = CheckBox3.Checked
                If line1 = 1 Then anonymizeFile = CheckBox1.Checked
                Exit Select
            ' Checkboxes 1 and 2 exclude each other.
            Case "getFuzzyThreshold"
                If line1 = 1 And CheckBox1.Checked Then CheckBox2.Checked = False
                If line1 = 2 And CheckBox2.Checked Then CheckBox1.Checked = False
        End Select
        ' Lowered at the end on every path, including branches that closed the form.
        blockEvents = False
    End Sub

    Public Sub buildRedundants()
        redPassFilter = CheckBox6.Checked
        redSourceTarget = CheckBox2.Checked
        redNumbers = CheckBox3.Checked
        redCase = CheckBox4.Checked
        redYoungest = RadioButton1.Checked
    End Sub

    ''' <summary>
    ''' Returns True when at least one check is both selected and usable, and False when none is.
    ''' The box-5 and box-6 checks count just by being ticked. Example: only CheckBox2 ticked with
    ''' TextBox4 "0" returns False.
    ''' </summary>
    Function errorInSuspicious() As Boolean
        errorInSuspicious = False
        ' IndexOf(",") + 1 > 1 needs a comma somewhere after the first character.
        If CheckBox1.Checked AndAlso (TextBox1.Text.IndexOf(",") + 1) > 1 Then errorInSuspicious = True
        If CheckBox2.Checked AndAlso wIntVal(TextBox4.Text) > 0 Then errorInSuspicious = True
        If CheckBox3.Checked AndAlso wIntVal(TextBox5.Text) > 0 Then errorInSuspicious = True
        If CheckBox4.Checked AndAlso wIntVal(TextBox3.Text) > 0 Then errorInSuspicious = True
        If CheckBox5.Checked Then errorInSuspicious = True
        If CheckBox6.Checked Then errorInSuspicious = True
        errorInSuspicious = Not errorInSuspicious
    End Function

    ''' <summary>
    ''' Returns True only when a visible or enabled filter lacks an operand, after flashing it in
    ''' salmon and showing a message. Otherwise it runs each regex-type condition on a fixed sample
    ''' sentence, reports any filterError in a message, and returns False.
    ''' </summary>
    Function errorInFilter() As Boolean
        Dim qs, testLine As String, ctr, iOp As Integer
        qs = "" : ctr = 0 : iOp = 5
        Solnorix.explainFilter()
        If (ComboBox2.Enabled Or ComboBox2.Visible) And TextBox1.Text.Trim.Length < 1 Then
            TextBox1.BackColor = Color.Salmon : TextBox1.Refresh()
            WfMessageBox("Filter #1 must have an operand!" & qs)
            ' Restores the normal colour by copying it from the other text box.
            TextBox1.BackColor = TextBox2.BackColor
            Return True
        End If
        ' qs is empty for the first message, so only filter #2's message gets this hint.
        qs = w1310 & w1310 & "Uncheck the filter section, or provide an operand (argument)"
        If ComboBox4.Visible And ComboBox4.Enabled And TextBox2.Text.Trim.Length < 1 Then
            TextBox2.BackColor = Color.Salmon : TextBox2.Refresh()
            WfMessageBox("Filter #2 must have an operand!" & qs)
            TextBox2.BackColor = TextBox1.BackColor
            Return True
        End If
        ' Testing runs only when filter 1 is active with an operator index of 5 or more and a
        ' non-empty operand.
        If Not ComboBox2.Enabled Or Not ComboBox2.Visible Or ComboBox2.SelectedIndex < 5 Or TextBox1.Text.Trim.Length < 1 Then Return False
        ' The outer loop covers operators 5 and 6; the inner loop covers conditions 1 and 2. A
        ' condition is tested only on the pass whose iOp equals its combo index. Example:
        ' ComboBox2 at 6 and ComboBox4 at 5 test condition 2 on the first pass and condition 1 on
        ' the second.
        Do
            ctr = 1
            Do
                filterOffset = 0
                If ctr = 1 Then testLine = TextBox1.Text.Trim
                If ctr = 1 And (ComboBox2.SelectedIndex <> iOp Or testLine.Length < 1) Then ctr = 2
                If ctr = 2 Then
                    testLine = TextBox2.Text.Trim
                    If Not ComboBox4.Enabled Or Not ComboBox4.Visible Or Not ComboBox4.SelectedIndex = iOp Or testLine.Length < 1 Then Exit Do
                End If
                filterError = False
                If ctr = 2 Then
                    ' The second condition is run with filterOffset 10 and arguments 10 and 100;
                    ' the first uses 0 and 0.
                    filterOffset = 10
                    passFilter("12 cats, but not a single" & w160 & "DOG!", 10, 100, False, 1)
                Else
                    passFilter("12 cats, but not a single" & w160 & "DOG!", 0, 0, False, 1)
                End If
                If filterError Then WfMessageBox(testLine & w1310 & w1310 & " raises an error!", , "Testing condition # " & ctr)
                ctr += 1
            Loop While ctr < 3
            iOp += 1
        Loop While iOp < 7
        Return False
    End Function

    ''' <summary>
    ''' Closing is refused while doNotCloseForm is set, which lasts from Load until Shown. Resetting
    ''' busFormShown makes the next Shown redraw again.
    ''' </summary>
    Private Sub busForm_Closing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If doNotCloseForm Then
            e.Cancel = True
            Exit Sub
        End If
        busFormShown = False
    End Sub

    ''' <summary>
    ''' Owner-draws one tab header and takes the tab control as a parameter, so one routine serves
    ''' any tab control. The selected tab is filled with the form's back colour and labelled in its
    ''' ForeColor; the others use WhiteSmoke with black text. The fill is inset 4 pixels on the
    ''' left, and the centred text is moved down 5 pixels.
    ''' </summary>
    Sub TabHeader(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DrawItemEventArgs, ByVal TabControl1 As TabControl)
        Dim Label As String
        Dim TextColor As Brush
        Dim g As Graphics = e.Graphics
        Dim CurrentTab As TabPage = TabControl1.TabPages(e.Index)
        Dim sf As New StringFormat
        Dim rc As New RectangleF(e.Bounds.X, e.Bounds.Y + 5, e.Bounds.Width, e.Bounds.Height - 2)
        Dim Rect As Rectangle = e.Bounds
        sf.Alignment = StringAlignment.Center
        Rect.Location = New Point(Rect.X + 4, Rect.Y)
        Rect.Size = New System.Drawing.Size(Rect.Width - 4, Rect.Height)
        Label = CurrentTab.Text
        If TabControl1.SelectedIndex = e.Index Then
            TextColor = New SolidBrush(Me.BackColor)
            g.FillRectangle(TextColor, Rect)
            ' Each brush is disposed before the variable is reused for the text brush, which is
            ' disposed after drawing.
            TextColor.Dispose()
            TextColor = New SolidBrush(CurrentTab.ForeColor)
            g.DrawString(Label, TabControl1.Font, TextColor, rc, sf)
        Else
            TextColor = New SolidBrush(System.Drawing.Color.WhiteSmoke)
            g.FillRectangle(TextColor, Rect)
            TextColor.Dispose()
            TextColor = New SolidBrush(Color.Black)
            g.DrawString(Label, TabControl1.Font, TextColor, rc, sf)
        End If
        TextColor.Dispose()
        sf.Dispose()
    End Sub

End Class
