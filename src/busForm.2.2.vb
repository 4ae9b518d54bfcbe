' Builds and reads back a multi-purpose settings dialog whose content is chosen by the shared
' subDialog string, such as "catMT", "settings" or "filter". Layout routines place controls with
' setCtrl and reZoom. Build routines copy checkbox, textbox, combo and list states into shared
' settings fields. One CheckedChanged handler dispatches on subDialog and on the checkbox number
' parsed from the control name. The shared blockEvents flag is raised around programmatic changes
' so the events they fire return at once. Load sets doNotCloseForm and clears busFormShown, Shown
' clears doNotCloseForm and does the first redraw, and Closing cancels while doNotCloseForm is
' still set.
Imports System.Net.WebRequestMethods
Imports PlusTools.File

Partial Public Class busForm
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Lays out the source and target language pickers at iTop and fills both from getLanguageList,
    ''' preselecting the entry that starts with the preferred code for each side.
    ''' </summary>
    Public Sub ShowLanguageCodes(ByVal iTop As Integer, ByVal iWidth As Integer)
        Dim maxWidth As Integer
        Dim i1 As Integer, j As Integer
        Dim curIndex As Integer = -1
        Dim curIndex2 As Integer = -1
        Dim languages As String
        Dim myCodes As String
        Dim myCode As String
        Dim tabIdx As Integer
        languages = ""

        myCodes = userSourceLang
        myCode = userTargetLang
        myCodes = wMid(myCodes, 1, 6)
        myCode = wMid(myCode, 1, 6)
        ' A code shorter than two characters counts as missing, so each fallback is tried only
        ' while the value is still too short and the first usable one wins. For example, an empty
        ' user source and a file bSourceLang of "de" give "de"; if every source is empty the
        ' defaults "en" and "fr" apply.
        If myCodes.Length < 2 Then myCodes = flObject(fileChannel).bSourceLang
        If myCode.Length < 2 Then myCode = flObject(fileChannel).bTargetLang
        If myCodes.Length < 2 Then myCodes = flObject(fileChannel).b2SrcLng
        If myCode.Length < 2 Then myCode = flObject(fileChannel).b2TrgLng
        If myCodes.Length < 2 Then myCodes = "en"
        If myCode.Length < 2 Then myCode = "fr"

        languages = getLanguageList()

        ' A positive iWidth only adds the heading label and pushes the picker row down by
        ' reZoom(23); its value is otherwise unused here.
        If iWidth > 0 Then
            setCtrl(Label4, iTop - 2, reZoom(10), -140, -19, "Language codes:", "", -1)
            iTop += reZoom(23)
        End If

        setCtrl(Label2, iTop + reZoom(3), reZoom(10), -140, -19, "Source", "", -1)
        Label2.AutoSize = True
        ' Each combo gets half of what remains after twice the Source label width and a reZoom(44)
        ' margin. For example, a client width of 600, a label width of 50 and a margin of 44 give
        ' (600 - 100 - 44) / 2 = 228. Assigning the division result to the Integer rounds it.
        j = Label2.Width * 2
        maxWidth = Me.ClientSize.Width - j - reZoom(44)
        maxWidth = maxWidth / 2
        setCtrl(ComboBox1, iTop, Label2.Left + Label2.Width + 8, maxWidth, -23,
                   userSourceLang, "", -1)

        setCtrl(Label3, iTop + reZoom(3), ComboBox1.Left + ComboBox1.Width + 10, -140, -19, "Target", "", -1)
        Label3.AutoSize = True
        setCtrl(ComboBox2, iTop, Label3.Left + Label3.Width + 8, maxWidth, -23,
                   userTargetLang, "", -1)

        ' zh is a shared field, not a local. Entries with no space get tabIdx equal to their
        ' length and are skipped by the length test. Kept entries lose their last character: "ab
        ' cdef!" has length 8 and tabIdx 3, so it is added as "ab " & "cdef" = "ab cdef".
        zh = languages.Split(","c)
        For i1 = 0 To zh.Length - 1
            j = zh(i1).Length
            tabIdx = zh(i1).IndexOf(" ") + 1
            If tabIdx = 0 Then tabIdx = zh(i1).Length

            If j > tabIdx + 2 Then
                ComboBox1.Items.Add(zh(i1).Substring(0, tabIdx) & zh(i1).Substring(tabIdx, j - tabIdx - 1))
                ' Both combos receive identical items in the same order, so their indices line up.
                ' A match means the entry starts with the code, and only the first matching entry
                ' is kept.
                If zh(i1).IndexOf(myCodes) = 0 And curIndex = -1 Then
                    curIndex = ComboBox1.Items.Count - 1
                End If
                ComboBox2.Items.Add(zh(i1).Substring(0, tabIdx) & zh(i1).Substring(tabIdx, j - tabIdx - 1))
                If zh(i1).IndexOf(myCode) = 0 And curIndex2 = -1 Then
                    curIndex2 = ComboBox2.Items.Count - 1
                End If
            End If
        Next
        ' A selection is set only when a match was found; otherwise each combo keeps the text
        ' setCtrl gave it.
        If curIndex > -1 And curIndex < ComboBox1.Items.Count Then ComboBox1.SelectedIndex = curIndex
        If curIndex2 > -1 And curIndex2 < ComboBox2.Items.Count Then ComboBox2.SelectedIndex = curIndex2
    End Sub

    ''' <summary>
    ''' Brings the form forward and gives focus to a default control for the current subDialog.
    ''' </summary>
    Public Sub busSetFocusToControl()
        Me.BringToFront()
        Me.Activate()
        Select Case subDialog
            Case "preTranslate"
                Button1.Focus()
            Case "progessBar"
                Button2.Focus()
            Case "catTM"
                Button3.Focus()
            Case "catMT"
                ' thisListLine is -1 after Load, so the bounds test skips reselection. blockEvents
                ' is raised so selecting the row does not run selection handlers.
                If thisListLine > -1 And thisListLine < ListView1.Items.Count Then
                    blockEvents = True
                    ListView1.Items(thisListLine).Selected = True
                End If
                ListView1.Focus()
                blockEvents = False
            Case "settings"
                Button1.Focus()
            Case Else
                ' Focus goes to the first control that is both visible and enabled, in order
                ' TextBox1, TextBox2, CheckBox1, Button1. Any exception is swallowed.
                Try
                    If TextBox1.Visible And TextBox1.Enabled Then
                        selectTextBox(TextBox1, False)
                        Me.ActiveControl = TextBox1
                    ElseIf TextBox2.Visible And TextBox2.Enabled Then
                        selectTextBox(TextBox2, False)
                        Me.ActiveControl = TextBox2
                    ElseIf TextBox2.Visible And TextBox2.Enabled Then
                        selectTextBox(TextBox2, False)
                        Me.ActiveControl = TextBox1
                    ElseIf CheckBox1.Visible And CheckBox1.Enabled Then
                        Me.ActiveControl = CheckBox1
                    ElseIf Button1.Visible And Button1.Enabled Then
                        Me.ActiveControl = Button1
                    End If

                Catch ex As Exception

                End Try


        End Select
    End Sub

    ''' <summary>
    ''' Shows a "Test" checkbox beside each filter whose operator index is above 4, which are the
    ''' indices errorInFilter runs through passFilter. If any shown test box is checked, it also
    ''' shows the regex sample and renames Button1 to Test; otherwise Button1 reads Apply.
    ''' </summary>
    Public Sub showTestFilter()
        Dim boolValue As Boolean
        boolValue = False

        If ComboBox2.SelectedIndex > 4 And ComboBox2.Visible Then
            ' boolValue first saves the checkbox state so placing it with setCtrl cannot change
            ' it. It is then set True to mean at least one filter qualifies.
            boolValue = CheckBox1.Checked
            If Not CheckBox1.Visible Then
                setCtrl(CheckBox1, ComboBox1.Top + ComboBox1.Height + 1, _
                    TextBox1.Left + TextBox1.Width - 120, 60, 29, "Test", "Recommended: Test wildcards / regex!", -1)
            End If
            CheckBox1.Checked = boolValue

            boolValue = True
        End If
        If ComboBox4.SelectedIndex > 4 And ComboBox4.Visible Then
            boolValue = CheckBox2.Checked
            If Not CheckBox2.Visible Then
                setCtrl(CheckBox2, ComboBox4.Top + ComboBox4.Height + 1, _
                    TextBox2.Left + TextBox2.Width - 120, 60, 29, "Test", "Recommended: Test wildcards / regex!", -1)
            End If
            CheckBox2.Checked = boolValue
            boolValue = True
        End If

        ' A checked box only counts while its filter qualifies. With ComboBox2 at index 3 and
        ' CheckBox1 still checked, boolValue stays False and the button reads Apply.
        If boolValue And (CheckBox1.Checked Or CheckBox2.Checked) Then
            setCtrl(TextBox3, Button1.Top - reZoom(55), reZoom(12), Me.ClientSize.Width - reZoom(24), -45, regexSample, "", -1)
            TextBox3.Multiline = True
            Button1.Text = "&Test"
        Else
            TextBox3.Visible = False
            Button1.Text = "&Apply"
        End If

    End Sub

    ''' <summary>
    ''' Copies the general settings page into the shared fields. Minimal setup reads its own
    ''' checkbox set, while the advanced setup reads the threshold, segmentation and break list.
    ''' </summary>
    Public Sub buildCATgeneral()
        Dim intValue As Integer

        catMinimalSetup = CheckBox1.Checked
        If TextBox1.Visible Then
            fileUserEmail = TextBox1.Text
            isDebugger = fileUserInitials.IndexOf("debuggeR") > -1
        End If

        If TextBox4.Visible Then fileUserInitials = TextBox4.Text.Trim

        ' The fuzzy threshold must be between 50 and 100. Text "40" shows the note and stores 75.
        ' An out-of-range value from empty text is also reset to 75, but without the note.
        If TextBox3.Visible And Not catMinimalSetup Then
            intValue = wIntVal(TextBox3.Text)
            catFuzzyThreshold = intValue
            If catFuzzyThreshold < 50 Or catFuzzyThreshold > 100 Then
                If TextBox3.Text.Length > 0 Then
                    WfMessageBox("Note: The fuzzy match threshold should be no less than 50, and no more than 100." & w126 & _
                        w126 & "It was reset to 75.", 0, "+Tools")
                End If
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
        Else
            ' In the advanced setup, a TM left empty while the minimal TM option is still on is
            ' replaced with getMinimalTM, and TM use is switched on.
            If catTMfile.Length < 2 And catMinimalUsesTM Then
                catTMfile = getMinimalTM()
                userUsesTM = True
            End If
            whichGlo = 0
            If catGlossaryFile(0).Length < 2 And catMinimalUsesGlo Then
                userUsesGlo1 = True
                ' catMinimalSetup is raised only for the getGlossaryFileName call and then
                ' restored to False, its value in this branch.
                catMinimalSetup = True
                catGlossaryFile(0) = getGlossaryFileName()
                catMinimalSetup = False
            End If
            segmentAtParagraphs = CheckBox2.Checked
            If TextBox2.Visible Then
                ' All spaces are removed from the segment break list before it is stored.
                ListOfSegmentBreaks = wReplace(TextBox2.Text, " ", "", 0, 0, 0)
            End If
            autoTags = CheckBox6.Checked
        End If

    End Sub

    Public Sub buildCATTM()
        userUsesTM = CheckBox1.Checked
        catRemoteTMactive = CheckBox2.Checked
        userUsesRemoteGlossary = CheckBox3.Checked
        catRemoteTM = TextBox1.Text
        ' The placeholder text "@URL:PORT" means no remote TM was entered, so it is stored as
        ' empty.
        If catRemoteTM.IndexOf("@URL:PORT") > -1 Then catRemoteTM = ""
    End Sub

    Public Sub buildCatDictate()
        dictationMode = CheckBox1.Checked
        ' Stores the prompt and each list row as key=value pairs ended by "|". A prompt "ok" and
        ' one row "stop"/"end" give "Prompt=ok|stop=end|".
        allCommands = "Prompt=" & TextBox1.Text & "|"
        For i1 As Integer = 0 To ListView1.Items.Count - 1
            allCommands += ListView1.Items(i1).Text & "=" & ListView1.Items(i1).SubItems(1).Text & "|"
        Next
    End Sub

    ''' <summary>
    ''' Syncs each list row's check state with the active marker in mtProperties, for rows 0 to 19
    ''' only. toggleActiveMT runs only when the definition does not already carry the matching
    ''' "[active=" text.
    ''' </summary>
    Public Sub buildCATMT()
        Dim i, j As Integer
        j = ListView1.Items.Count - 1
        For i = 0 To j
            If i > 19 Then Exit For
            If ListView1.Items(i).Checked Then
                If mtProperties(i).mtDef.IndexOf("[active=yes") + 1 = 0 Then
                    toggleActiveMT(i, True)
                End If
            Else
                If mtProperties(i).mtDef.IndexOf("[active=no") + 1 = 0 Then
                    toggleActiveMT(i, False)
                End If
            End If
        Next

        catUsesMT = CheckBox1.Checked
        mtIsActive = catUsesMT
        ' In the advanced setup the MT stays active only if nextUsableMT finds a usable engine,
        ' searching from index 0.
        If Not catMinimalSetup And catUsesMT Then
            i = 0
            mtIsActive = catTool.nextUsableMT(i)
        End If
    End Sub

    Public Sub buildCATglo()
        userUsesGlo1 = CheckBox1.Checked
        userUsesGlo2 = CheckBox2.Checked
    End Sub

    ''' <summary>
    ''' The QA list order fixes the mapping: row 0 is spellcheck, then tags, placeables,
    ''' punctuation, lengths, proper names, first letter, terminology and block list.
    ''' </summary>
    Public Sub buildCATqa()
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

        ' Combo index 0 means full QA in the tape and index 1 adds the minimal bottom display.
        ' Index 2 means post-it, 3 popup warnings and 4 reports only. Any other index leaves all
        ' five flags False.
        qaFullInTape = ComboBox1.SelectedIndex = 0 Or ComboBox1.SelectedIndex = 1
        qaMinimalInTapeBottom = ComboBox1.SelectedIndex = 1
        qaFullIPostIt = ComboBox1.SelectedIndex = 2
        qaFullPopupWarnings = ComboBox1.SelectedIndex = 3
        qaFullOnlyReports = ComboBox1.SelectedIndex = 4
    End Sub

    ''' <summary>
    ''' Only the first Shown after Load redraws. It sets lastBusFormTab to -2, redraws under
    ''' blockEvents, and then sets busFormShown so later Shown events skip the redraw.
    ''' </summary>
    Private Sub busForm_Shown(sender As Object, e As EventArgs)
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
    ''' Creates the controls if they do not exist yet and scales the form size with reZoom.
    ''' </summary>
    Private Sub busForm_Load(sender As System.Object, e As System.EventArgs)
        If Label1 Is Nothing Then InitializeComponent()
        System.Windows.Forms.Application.EnableVisualStyles()
        ToolTip1.AutoPopDelay = 10000
        thisListLine = -1

        fnPtr(22, 8) = -1
        Me.Width = reZoom(Me.Width)
        Me.Height = reZoom(Me.Height)
        ' A saved position is kept only near the main form. For example, with formLeft 100 and
        ' formWidth 800 the allowed X range is -200 to 1000, so a saved X of 1500 becomes 300.
        If busFormX <> 0 Or busFormY <> 0 Then
            If busFormX < formLeft - 300 Or busFormX > formLeft + formWidth + 100 Then busFormX = formLeft + 200
            If busFormY < formTop - 100 Or busFormY > formTop + formHeight + 100 Then busFormY = formTop + 100
            Me.Left = busFormX
            Me.Top = busFormY
        End If

        ' Switching to a different dialog resets the remembered tab to -1.
        If lastBusFormDialog <> busFormDialogName Then
            lastBusFormDialog = busFormDialogName
            lastBusFormTab = -1
        End If
        If applicationIsClosing Then Exit Sub
        ' Events stay blocked and closing stays refused until busForm_Shown clears both.
        blockEvents = True
        busFormShown = False 'To force redraw in shown.
        doNotCloseForm = True
        Label1.Text = ""

    End Sub

    ''' <summary>
    ''' While the mouse is held, the form follows the cursor at the offset recorded in MouseDown.
    ''' Moves with the pointer lower than 30 pixels are ignored.
    ''' </summary>
    Private Sub busForm_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If isFormMouseDown Then
            If e.Y > 30 Then Exit Sub
            Me.Left = System.Windows.Forms.Cursor.Position.X - mouseOffset.X
            Me.Top = System.Windows.Forms.Cursor.Position.Y - mouseOffset.Y
        End If
    End Sub

    ''' <summary>
    ''' Only a press within the top 30 pixels starts a drag. It records the cursor offset from the
    ''' form's corner.
    ''' </summary>
    Private Sub busForm_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Y > 30 Then Exit Sub
        mouseOffset.X = System.Windows.Forms.Cursor.Position.X - Me.Location.X
        mouseOffset.Y = System.Windows.Forms.Cursor.Position.Y - Me.Location.Y
        isFormMouseDown = True
    End Sub

    ''' <summary>
    ''' Handles all six checkboxes. The number after "CheckBox" in the control name, such as 6 for
    ''' CheckBox6, picks the action within the current subDialog.
    ''' </summary>
    Private Sub CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged, CheckBox2.CheckedChanged, CheckBox3.CheckedChanged, CheckBox4.CheckedChanged, CheckBox5.CheckedChanged, CheckBox6.CheckedChanged
        Dim cb = CType(sender, CheckBox)
        If blockEvents = True Then Exit Sub

        ' Raising blockEvents here makes the nested CheckedChanged events return at once, since
        ' the mutual-exclusion lines below set other checkboxes. Branches that redraw clear it
        ' first so reDrawBusForm runs unblocked.
        blockEvents = True
        Dim tmpInt As Integer
        Dim tmpString As String

        tmpInt = wVal(wMid(cb.Name, 9, -1), False)

        Select Case subDialog
            Case "catMT"
                If tmpInt = 1 Then
                    buildCATMT()
                    blockEvents = False
                    reDrawBusForm()
                    If CheckBox1.Checked And ListView1.CheckedItems.Count() = 0 Then
                        ' Each file language code plus a comma is searched case-insensitively in
                        ' this list. For example, "FR" matches "fr,". The hint appears only when
                        ' MT is on, no engine is checked, and both codes are found.
                        tmpString = "de,en,es,fr,it,pt,ru,ja,zh,zh-tw,ko,el,nl,ar,sv,"
                        If tmpString.IndexOf(flObject(fileChannel).b2SrcLng & ",", 0, StringComparison.OrdinalIgnoreCase) > -1 And tmpString.IndexOf(flObject(fileChannel).b2TrgLng & ",", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                            WfMessageBox("No API key, no subscription, no paying account?" & w126 & w126 & _
                           "Check ""WorldLingo"", it's free, no setup required!", 0, "+Tools")
                        End If
                    End If
                End If

            Case "dictate"
                If tmpInt = 1 And CheckBox1.Checked Then
                    WfMessageBox("Dictation support works when a target segment is opened for translation." & _
                                 w126 & w126 & "The purpose is to recognize commands from dictated text, " & _
                                 "remove them from the target segment, then execute them." & w126 & w126 & _
                    "Disable this option if you are not dictating!", 0, "+Tools")
                End If
            Case "catQA"
                If tmpInt = 1 Then
                    buildCATqa()
                    blockEvents = False
                    reDrawBusForm()
                End If
            Case "catGlo"
                If tmpInt = 1 Then
                    If CheckBox1.Checked Then
                        CheckBox1.BackColor = Drawing.ColorTranslator.FromHtml(webSourceTerminology1)
                    Else
                        CheckBox1.BackColor = Me.BackColor
                    End If
                End If
                If tmpInt = 2 Then
                    If CheckBox2.Checked Then
                        CheckBox2.BackColor = Drawing.ColorTranslator.FromHtml(webSourceTerminology2)
                    Else
                        CheckBox2.BackColor = Me.BackColor
                    End If
                End If
            Case "view"
                ' CheckBox2 and CheckBox3 exclude each other. Toggling any of boxes 1 to 3 sets
                ' reLoadUI and closes the dialog. When fnPtr(fileChannel, 3) is 5,
                ' fnPtr(fileChannel, 4) is also set to 1.
                If fnPtr(fileChannel, 3) <> 5 Then
                    If tmpInt = 2 Then
                        If CheckBox2.Checked Then CheckBox3.Checked = False
                    End If
                    If tmpInt = 3 Then
                        If CheckBox3.Checked Then CheckBox2.Checked = False
                    End If
                    buildView()
                    If tmpInt = 1 Or tmpInt = 2 Or tmpInt = 3 Then
                        reLoadUI = True
                        Me.Close()
                    End If
                Else
                    buildView()
                    fnPtr(fileChannel, 4) = 1
                    If tmpInt = 1 Or tmpInt = 2 Or tmpInt = 3 Then
                        reLoadUI = True
                        Me.Close()
                    End If
                End If
            Case "preTranslate"
                If tmpInt = 1 And catMinimalSetup Then
                    tmpString = "Beta users on the ""No-hassle/minimalist"" setup get "
                    tmpString += "Machine Translation for free within reasonable limits (50,000 words/month).~~"
                    tmpString += "Your feedback to feedback@plustools.example is appreciated.~"
                    tmpString += "You can set up +Tools with the advanced setup, to use your preferred MT engine(s), TM, glossary, remote TM, QA, and all the gear."

                    If Not CheckBox1.Checked Then
                        WfMessageBox(tmpString, 0, "+Tools")
                    End If
                End If
            Case "settings"
                ' When fnPtr(fileChannel, 3) is 5, the checkboxes drive the CAT settings page.
                ' Otherwise only box 2 does anything, showing the note on strict language-code
                ' matching.
                If fnPtr(fileChannel, 3) = 5 Then

                    If tmpInt = 1 Then
                        ' Toggling minimal setup rebuilds the general settings and redraws,
                        ' because the two setups show different controls.
                        catMinimalSetup = CheckBox1.Checked
                        buildCATgeneral()
                        blockEvents = False
                        reDrawBusForm()
                    End If
                    If tmpInt = 2 Then
                        If Not catMinimalSetup Then
                            segmentAtParagraphs = CheckBox2.Checked
                            If segmentAtParagraphs Then
                                WfMessageBox("Are you sure? This is not the usual setting.", 0, "+Tools")
                            End If
                            blockEvents = False
                            reDrawBusForm()
                        Else
                            If CheckBox2.Checked Then WfMessageBox("This feature uses the internet.", 0, "+Tools")
                        End If
                    End If
                    If tmpInt = 6 Then
                        If CheckBox6.Checked Then WfMessageBox("This feature uses the internet on source and target segments." & w126 & w126 & _
                            "Tip: when in the opened segment, turn ""Preview"" on to" & w126 & _
                            "see the impact of tags on formatting.", 0, "AutoTags")
                    End If
                    If catMinimalSetup Then
                        If tmpInt = 4 Then
                            catMinimalUsesGlo = CheckBox4.Checked
                            If catMinimalUsesGlo Then
                                showFilterTest("glossary")
                                ' The glossary index is loaded unless showFilterTest left
                                ' busformReturn at 2.
                                If busformReturn <> 2 Then
                                    catTool.openGlossaryLoadIndex(-1)
                                End If
                            End If
                        End If
                    End If
                Else
                    If tmpInt = 2 And CheckBox2.Checked Then
                        tmpString = "When comparing language codes, ""Strict"" means" & _
                               " both language and locale must match. Non-strict only compares the first" & _
                               " two-character language code, not the locale." & w126 & w126 & _
                               "All comparisons are case-insensitive." & w126 & w126 & _
                               "For example, non-strict means that ""fr"" and/or ""fr-FR"" match ""fr-FR"", " & _
                               """FR-ca"", ""fr-BE"", ""fr"", ""FR"", etc."

                        WfMessageBox(tmpString, 0, "+Tools")
                    End If
                End If

            Case "customExport"
                If tmpInt = 1 Or tmpInt = 2 Then
                    exportSource = CheckBox1.Checked
                    exportTarget = CheckBox2.Checked

                    ' The two radio choices only make sense when both source and target are
                    ' exported. Otherwise they are disabled and RadioButton1 is forced on.
                    RadioButton1.Enabled = exportSource And exportTarget
                    RadioButton2.Enabled = exportSource And exportTarget
                    If Not RadioButton1.Enabled Then RadioButton1.Checked = True
                End If

            Case "password"
                If tmpInt = 1 Then
                    If CheckBox1.Checked Then
                        TextBox1.PasswordChar = ""
                    Else
                        TextBox1.PasswordChar = "•"
                    End If
                End If

            Case "redundants"
                buildRedundants()
                ' CheckBox1 and CheckBox5 exclude each other. Checking either one unchecks the
                ' other.
                If tmpInt = 1 And CheckBox1.Checked Then CheckBox5.Checked = Not CheckBox1.Checked
                If tmpInt = 5 And CheckBox5.Checked Then CheckBox1.Checked = Not CheckBox5.Checked
            Case "filter"
                ' CheckBox4 and CheckBox5 exclude each other. This is settled before
                ' buildFilterSetup so it reads the corrected states.
                If tmpInt = 4 Then
                    If CheckBox4.Checked And CheckBox5.Checked Then CheckBox5.Checked = False
                End If
                If tmpInt = 5 Then
                    If CheckBox4.Checked And CheckBox5.Checked Then CheckBox4.Checked = False
                End If
                buildFilterSetup()
                If tmpInt = 1 Then showTestFilter()
                blockEvents = False
                reDrawBusForm()
            Case "suspicious"
                buildSuspicious()

            Case "find"
                buildFindReplace()
                ' CheckBox3 disables CheckBox2, and CheckBox4 hides ComboBox1.
                CheckBox2.Enabled = Not CheckBox3.Checked
                ComboBox1.Visible = Not CheckBox4.Checked
                blockEvents = False
                reDrawBusForm()
            Case "reorganize"
                If tmpInt = 2 Then reorganizeRemoveTags = CheckBox2.Checked
                If tmpInt = 3 Then reorganizeReverseFile = CheckBox3.Checked
                If tmpInt = 1 Then anonymizeFile = CheckBox1.Checked
            Case "getFuzzyThreshold"
                If tmpInt = 1 Then
                    If CheckBox1.Checked Then CheckBox2.Checked = False
                End If
                If tmpInt = 2 Then
                    If CheckBox2.Checked Then CheckBox1.Checked = False
                End If

        End Select
        ' Cleared here as well, since only some branches clear it before redrawing.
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
    ''' Returns True when no criterion is usable. CheckBox1 needs a comma after the first character
    ''' of TextBox1. CheckBox2 to CheckBox4 each need a positive number in their text box. CheckBox5
    ''' or CheckBox6 alone is enough. For example, only CheckBox2 checked with "0" returns True.
    ''' </summary>
    Public Function errorInSuspicious() As Boolean
        Dim b0 As Boolean = False
        If CheckBox1.Checked Then
            If TextBox1.Text.IndexOf(",") + 1 > 1 Then
                b0 = True
            End If
        End If
        If CheckBox2.Checked Then
            If wIntVal(TextBox4.Text) > 0 Then

                b0 = True
            End If
        End If
        If CheckBox3.Checked Then
            If wIntVal(TextBox5.Text) > 0 Then
                b0 = True
            End If
        End If
        If CheckBox4.Checked Then
            If wIntVal(TextBox3.Text) > 0 Then
                b0 = True
            End If
        End If
        If CheckBox5.Checked Then b0 = True
        If CheckBox6.Checked Then b0 = True
        If b0 = False Then Return True
        Return False

    End Function
    ''' <summary>
    ''' Returns True only when a shown filter has no operand, flashing that text box salmon while
    ''' the message is up. It then runs filters with operator index 5 or 6 through passFilter on a
    ''' fixed sample and reports any error, but returns False either way.
    ''' </summary>
    Public Function errorInFilter() As Boolean
        Dim b0 As Boolean
        Dim s As String
        Dim i, j As Integer
        Dim b1 As Boolean = True
        j = 5

        Solnorix.explainFilter()
        s = ""
        If (ComboBox2.Enabled Or ComboBox2.Visible) And TextBox1.Text.Trim().Length < 1 Then
            TextBox1.BackColor = Color.Salmon
            TextBox1.Refresh()
            WfMessageBox("Filter #1 must have an operand!" & s, 0, "+Tools")
            TextBox1.BackColor = TextBox2.BackColor
            Return True
        End If

        s = w1310 & w1310 & "Uncheck the filter section, or provide an operand (argument)"
        If ComboBox4.Visible And ComboBox4.Enabled And TextBox2.Text.Trim().Length < 1 Then
            TextBox2.BackColor = Color.Salmon
            TextBox2.Refresh()
            WfMessageBox("Filter #2 must have an operand!" & s, 0, "+Tools")
            TextBox2.BackColor = TextBox1.BackColor
            Return True
        End If


        ' The passFilter tests run only when filter 1 is enabled, visible, uses index 5 or above,
        ' and has an operand. Otherwise filter 2 is not tested either.
        If ComboBox2.Enabled = False Or ComboBox2.Visible = False Then Return False
        If ComboBox2.SelectedIndex < 5 Then Return False
        If TextBox1.Text.Trim().Length < 1 Then Return False

        ' j selects the operator index under test. For filter 1, when it does not use index j, the
        ' loop variable is set to 2 so the same pass moves on to filter 2. Filter 2 leaves the
        ' inner loop when its combo is hidden, disabled, not at j, or its operand is empty.
        For j = 5 To 6
            For i = 1 To 2
                filterOffset = 0
                If i = 1 Then s = TextBox1.Text.Trim()
                If i = 1 And (ComboBox2.SelectedIndex <> j Or s.Length < 1) Then
                    i = 2
                End If
                If i = 2 Then
                    s = TextBox2.Text.Trim()
                    If Not ComboBox4.Enabled Or Not ComboBox4.Visible Then Exit For
                    If ComboBox4.SelectedIndex <> j OrElse s.Length < 1 Then Exit For
                End If
                ' b0 is cleared before each passFilter call and read afterwards as its error flag.
                ' Filter 2 is tested with filterOffset 10 and the arguments 10 and 100.
                b0 = False
                If i = 2 Then
                    filterOffset = 10
                    b1 = passFilter("12 cats, but not a single" & w160 & "DOG!",
                                    10, 100, b0, 1)
                Else
                    b1 = passFilter("12 cats, but not a single" & w160 & "DOG!",
                                    0, 0, b0, 1)
                End If

                If b0 Then WfMessageBox(s & w1310 & w1310 & " raises an error!", 0, "Testing condition # " & i)


            Next
        Next
        Return False
    End Function
    ''' <summary>
    ''' Closing is refused while doNotCloseForm is set. Otherwise busFormShown is reset so the next
    ''' Shown redraws the form.
    ''' </summary>
    Private Sub busForm_Closing(sender As Object, e As FormClosingEventArgs)
        If doNotCloseForm Then
            e.Cancel = True
        Else
            busFormShown = False
        End If

    End Sub

    ''' <summary>
    ''' Owner-draws one tab header. The selected tab is filled with the form's BackColor and drawn
    ''' in the tab's ForeColor; other tabs are WhiteSmoke with black text. The fill starts 4 pixels
    ''' in from the left edge, and the text is centered and drawn 6 pixels lower.
    ''' </summary>
    Public Sub TabHeader(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs, ByVal TabControl1 As System.Windows.Forms.TabControl)
        Dim g As Graphics = e.Graphics
        Dim thisTab As TabPage = TabControl1.TabPages(e.Index)
        Dim b As Brush
        Dim sFormat As New StringFormat()
        Dim r As New RectangleF(e.Bounds.X, e.Bounds.Y + 6, e.Bounds.Width, e.Bounds.Height - 2)
        Dim r2 As Rectangle = e.Bounds
        Dim s As String = thisTab.Text
        Dim a As Rectangle = e.Bounds
        sFormat.Alignment = StringAlignment.Center
        r2.Location = New Point(r2.X + 4, r2.Y)
        r2.Size = New System.Drawing.Size(r2.Width - 4, r2.Height)

        If TabControl1.SelectedIndex = e.Index Then

            b = New SolidBrush(BackColor)
            g.FillRectangle(b, r2)
            b.Dispose()
            b = New SolidBrush(thisTab.ForeColor)

            g.DrawString(s, TabControl1.Font, b, r, sFormat)

        Else ' not selected
            b = New SolidBrush(Color.WhiteSmoke)
            g.FillRectangle(b, r2)
            b.Dispose()
            b = New SolidBrush(Color.Black)
            g.DrawString(s, TabControl1.Font, b, r, sFormat)

        End If
        ' Disposes the text brush from whichever branch ran, since each fill brush was already
        ' disposed after its use.
        b.Dispose()
        sFormat.Dispose()

    End Sub

End Class
