''' <summary>
''' Layout of busForm: one form serves every settings and input dialog. reDrawBusForm lays it out
''' for busFormDialogName (and, for the tabbed "settings" and "filter" dialogs, for the selected
''' tab), fills the controls with the current values and sets subDialog, which tells the button
''' and change handlers which dialog they serve.
''' </summary>
Partial Public Class busForm

    ' Operators of the filter conditions (filterOperator) and fields they look at (filterField),
    ' as passFilter reads them.
    Private ReadOnly busFilterOperators() As String = {"contains", "does not contain", "begins with", "ends with", "is exactly", "matches wildcards", "matches regex"}
    ''' <summary>
    ''' Each combo box of a filter row is filled from these arrays, joined by "|" with a trailing
    ''' "|", and its selected index is set straight from the stored filterField or filterOperator
    ''' value. Position n in an array therefore always shows stored value n, so inserting or
    ''' reordering entries changes what values already stored display as.
    ''' </summary>
    Private ReadOnly busFilterFields() As String = {"Source", "Target", "Source or target", "Anywhere in the entry"}

    ''' <summary>
    ''' Lays out the form for busFormDialogName: tabs for "settings" and "filter", then the
    ''' controls of the dialog or tab, filled with the current values, the buttons, and the focus
    ''' on the first box (busSetFocusToControl). It is run
    ''' when the form is shown, when a tab is selected and when an option changes the layout.
    ''' </summary>
    Public Sub reDrawBusForm()
        ' The caller's blockEvents is kept and put back at the end instead of being cleared. A
        ' redraw started while events are already blocked then leaves them blocked on return.
        Dim savedBlockEvents As Boolean = blockEvents
        Dim y As Integer
        Dim fullWidth As Integer
        Dim halfWidth As Integer
        Dim tempText As String
        ' The value 5 in fnPtr(fileChannel, 3) picks the CAT tab set and the CAT layouts below.
        ' The find case also tests the same value to map CAT fields.
        Dim isCAT As Boolean = fnPtr(fileChannel, 3) = 5

        ' This exit comes before blockEvents is changed, so there is nothing to restore.
        If applicationIsClosing Then Exit Sub
        ' Events stay blocked while values are written into the controls. Handlers that test
        ' blockEvents, as ListView1_KeyDown does, then ignore Checked, Text and SelectedIndex
        ' changes made here.
        blockEvents = True
        resetControls(Me, True)
        ' A layout may disable a control (the second filter row, a text box behind a checkbox),
        ' make a text box multi-line, size a label to its text or colour a checkbox: the next
        ' layout starts without them.
        For Each theControl As Control In Controls
            theControl.Enabled = True
            ' The stop words, abbreviations, anonymize, http and document layouts turn boxes
            ' multi-line with scroll bars. This line turns them back to single-line.
            If TypeOf theControl Is TextBox Then DirectCast(theControl, TextBox).Multiline = False : DirectCast(theControl, TextBox).ScrollBars = ScrollBars.None
            ' The catGlo layout colours its checkboxes from webSourceTerminology1 and
            ' webSourceTerminology2. The colour is reset to the form's colour here, before
            ' Me.BackColor is set on the next line.
            If TypeOf theControl Is CheckBox Then theControl.BackColor = Me.BackColor
            ' Labels go back to fixed size, so the height that setCtrl gives a label is the one it
            ' keeps.
            If TypeOf theControl Is Label Then DirectCast(theControl, Label).AutoSize = False
        Next
        Me.BackColor = dialogFormBackColor(0)
        ' Every layout starts at this size and computes its heights from it. The cases that set a
        ' smaller ClientSize do so after placing their controls. OK and Cancel are placed at the
        ' very end, so they follow the final size.
        Me.ClientSize = New Size(reZoom(560), reZoom(400))
        fullWidth = ClientSize.Width - reZoom(20)
        ' Two columns with a 10-unit gap. If reZoom returns its argument, a width of 560 gives
        ' fullWidth 540 and halfWidth CInt(530 / 2) = 265. An odd difference such as 531 / 2 =
        ' 265.5 rounds to the even 266.
        halfWidth = CInt((fullWidth - reZoom(10)) / 2)
        ' This is the top of the first row for untabbed dialogs. Tabbed dialogs move y below the
        ' tab strip.
        y = reZoom(12)

        ' The tabbed dialogs take subDialog from the selected tab.
        Select Case busFormDialogName
            Case "settings"
                If isCAT Then
                    ' The CAT settings have eight tabs. The index-to-name array on the next line
                    ' must keep the same length and order as these tab names.
                    showBusTabs(New String() {"General", "View", "MT", "TM", "Glossaries", "QA", "Dictation", "Agents"})
                    ' showBusTabs has already clamped busFormDialogTab into range and selected it,
                    ' so SelectedIndex is a valid index into this array.
                    subDialog = New String() {"settings", "view", "catMT", "catTM", "catGlo", "catQA", "dictate", "catAgents"}(TabControl1.SelectedIndex)
                Else
                    ' The non-CAT settings have five tabs, paired by position with the five
                    ' subDialog names on the next line.
                    showBusTabs(New String() {"General", "View", "Stop words", "Abbreviations", "Anonymize"})
                    subDialog = New String() {"settings", "view", "stopwords", "abbreviations", "anonymize"}(TabControl1.SelectedIndex)
                End If
                ' The tab shown is the one whose entries the next tab change saves.
                lastBusFormTab = TabControl1.SelectedIndex
                Me.Text = "Settings"
                ' showBusTabs places the strip at the top with a height of reZoom(30). With reZoom
                ' returning its argument, the first row then starts at 0 + 30 + 12 = 42.
                y = TabControl1.Top + TabControl1.Height + reZoom(12)
            Case "filter"
                ' A remote file can only be filtered by concordance.
                If fileName(fileChannel, 0).IndexOf("://") > -1 Then busFormDialogTab = 1
                showBusTabs(New String() {"Filter", "Concordance", "Suspicious TUs", "Redundant TUs"})
                ' The four filter tabs map by position to the filter, concordance, suspicious and
                ' redundants layouts.
                subDialog = New String() {"filter", "concordance", "suspicious", "redundants"}(TabControl1.SelectedIndex)
                Me.Text = "Filtering"
                y = TabControl1.Top + TabControl1.Height + reZoom(12)
            Case Else
                ' Untabbed dialogs hide the strip. The raw dialog name becomes subDialog and the
                ' provisional title, and most cases below replace the title.
                TabControl1.Visible = False
                subDialog = busFormDialogName
                Me.Text = busFormDialogName
        End Select

        Select Case subDialog

            Case "settings"
                If isCAT Then
                    ' In CAT mode, ticking the minimal setup switches the lower block to usage
                    ' checkboxes (MT, TM, glossary, QA, tags). Unticked, it shows the fuzzy
                    ' threshold and segmentation fields.
                    setCtrl(CheckBox1, y, -10, fullWidth, -23, "No-hassle / minimalist setup", "Free MT, one TM and one glossary, set up for you")
                    CheckBox1.Checked = catMinimalSetup
                    y += reZoom(34)
                    setCtrl(Label2, y + reZoom(3), -10, -140, -19, "E-mail:")
                    setCtrl(TextBox1, y, reZoom(150), fullWidth - reZoom(140), -23, fileUserEmail)
                    y += reZoom(30)
                    setCtrl(Label3, y + reZoom(3), -10, -140, -19, "Initials:")
                    setCtrl(TextBox4, y, reZoom(150), -60, -23, fileUserInitials)
                    y += reZoom(34)
                    If catMinimalSetup Then
                        setCtrl(CheckBox2, y, -10, fullWidth, -23, "Machine translation")
                        CheckBox2.Checked = catMinimalUsesMT
                        setCtrl(CheckBox3, y + reZoom(26), -10, fullWidth, -23, "Translation memory")
                        CheckBox3.Checked = catMinimalUsesTM
                        setCtrl(CheckBox4, y + reZoom(52), -10, fullWidth, -23, "Glossary")
                        CheckBox4.Checked = catMinimalUsesGlo
                        setCtrl(CheckBox5, y + reZoom(78), -10, fullWidth, -23, "QA messages in the tape")
                        CheckBox5.Checked = catMinimalQAinTape
                        setCtrl(CheckBox6, y + reZoom(104), -10, fullWidth, -23, "Place tags automatically")
                        CheckBox6.Checked = autoTags
                    Else
                        ' Only the label text states the 50 to 100 range; this layout does not
                        ' check the value.
                        setCtrl(Label4, y + reZoom(3), -10, -140, -19, "Fuzzy threshold:", "50 to 100")
                        setCtrl(TextBox3, y, reZoom(150), -60, -23, CStr(catFuzzyThreshold))
                        setCtrl(CheckBox2, y + reZoom(30), -10, fullWidth, -23, "Segment at paragraphs only")
                        CheckBox2.Checked = segmentAtParagraphs
                        ' The sentence-end box is placed only when segmentation is not at
                        ' paragraphs. A redraw after the option changes adds or removes it.
                        If Not segmentAtParagraphs Then
                            setCtrl(Label5, y + reZoom(60), -10, -140, -19, "Sentence ends:")
                            setCtrl(TextBox2, y + reZoom(57), reZoom(150), -120, -23, ListOfSegmentBreaks)
                        End If
                        ' Place tags automatically appears in both CAT branches and is bound to
                        ' autoTags each time. It sits at a different height in the minimal branch.
                        setCtrl(CheckBox6, y + reZoom(90), -10, fullWidth, -23, "Place tags automatically")
                        CheckBox6.Checked = autoTags
                    End If
                Else
                    setCtrl(Label2, y + reZoom(3), -10, -140, -19, "E-mail:")
                    setCtrl(TextBox1, y, reZoom(150), fullWidth - reZoom(140), -23, fileUserEmail)
                    y += reZoom(30)
                    setCtrl(Label3, y + reZoom(3), -10, -140, -19, "Initials:", "Up to 3 letters, stamped as the ID of new TUs")
                    setCtrl(TextBox4, y, reZoom(150), -60, -23, fileUserInitials)
                    y += reZoom(34)
                    setCtrl(CheckBox2, y, -10, fullWidth, -23, "Compare whole language codes (en-US is not en-GB)")
                    ' The box is ticked for any languageTolerance above 2. Values of 2 and below
                    ' show it unticked.
                    CheckBox2.Checked = languageTolerance > 2
                    y += reZoom(34)
                    ' The OS choice is offered only under the debugger. osType indexes the list
                    ' Windows, macOS, Linux, as 0, 1 and 2, the same order as the OS dialog's
                    ' radio buttons.
                    If isDebugger Then
                        setCtrl(ComboBox1, y, -10, -160, -23)
                        populateComboBox(ComboBox1, "Windows|macOS|Linux|")
                        ' An osType outside the list leaves the combo box with no item set here.
                        If osType >= 0 And osType < ComboBox1.Items.Count Then ComboBox1.SelectedIndex = osType
                    End If
                End If
                ' Button3 and Button4 share the bottom row at the left. OK and Cancel are added at
                ' the right after the Select.
                setCtrl(Button3, ClientSize.Height - reZoom(42), -10, -110, -30, "Load setup...", "Open another +Tools setup (.ini)")
                setCtrl(Button4, ClientSize.Height - reZoom(42), reZoom(130), -110, -30, "Save setup as...", "Save these settings in a setup file (.ini)")

            Case "view"
                If isCAT Then
                    setCtrl(CheckBox1, y, -10, fullWidth, -23, "Show segment numbers")
                    CheckBox1.Checked = catShowNumbers
                    setCtrl(CheckBox2, y + reZoom(26), -10, fullWidth, -23, "Show tags")
                    CheckBox2.Checked = catShowTags
                    setCtrl(CheckBox3, y + reZoom(52), -10, fullWidth, -23, "Show the translation progress")
                    CheckBox3.Checked = catProgress
                    setCtrl(CheckBox4, y + reZoom(78), -10, fullWidth, -23, "Prefill the target with the best match")
                    CheckBox4.Checked = catPrefill
                    setCtrl(RadioButton1, y + reZoom(110), -10, fullWidth, -23, "Source above target")
                    setCtrl(RadioButton2, y + reZoom(136), -10, fullWidth, -23, "Source left, target right (table view)")
                    ' Only RadioButton2 is set from fnPtr(fileChannel, 10) = 1. RadioButton1 takes
                    ' its negation, so exactly one of the two is ticked.
                    RadioButton2.Checked = fnPtr(fileChannel, 10) = 1
                    RadioButton1.Checked = Not RadioButton2.Checked
                    y += reZoom(170)
                Else
                    setCtrl(CheckBox1, y, -10, fullWidth, -23, "No icons on the tabs")
                    CheckBox1.Checked = noIconsOnTabs
                    y += reZoom(34)
                End If
                setCtrl(Label2, y + reZoom(3), -10, -100, -19, "Theme:")
                setCtrl(ComboBox2, y, reZoom(120), -160, -23)
                populateComboBox(ComboBox2, "Solitaire|Dark blue|Sand dunes|")
                ' A theme index outside the three names leaves the combo box without a selection
                ' set here.
                If currentTheme >= 0 And currentTheme < ComboBox2.Items.Count Then ComboBox2.SelectedIndex = currentTheme
                ' The font-size choice appears only when osType is 1 or 2, macOS or Linux in the
                ' OS list.
                If osType = 1 Or osType = 2 Then
                    setCtrl(Label3, y + reZoom(33), -10, -100, -19, "Font size:")
                    setCtrl(ComboBox1, y + reZoom(30), reZoom(120), -160, -23)
                    populateComboBox(ComboBox1, "Smallest|Small|Normal|Large|Largest|")
                    If ptFontSize >= 0 And ptFontSize < ComboBox1.Items.Count Then ComboBox1.SelectedIndex = ptFontSize
                End If

            Case "stopwords", "abbreviations"
                ' tempText supplies the shared wording of both column labels.
                If subDialog = "stopwords" Then tempText = "stop words" Else tempText = "abbreviations"
                ' The labels carry the current source and target language codes of the channel.
                setCtrl(Label2, y, -10, halfWidth, -19, "Source " & tempText & " (" & flObject(fileChannel).bSourceLang & ")", "Double-click a box to restore the defaults")
                setCtrl(Label3, y, halfWidth + reZoom(20), halfWidth, -19, "Target " & tempText & " (" & flObject(fileChannel).bTargetLang & ")", "Double-click a box to restore the defaults")
                y += reZoom(22)
                ' The height leaves room for the button row placed at Height - 42. With a height
                ' of 400 and y = 42 + 22 = 64, the boxes get 400 - 64 - 56 = 280.
                setCtrl(TextBox1, y, -10, halfWidth, ClientSize.Height - y - reZoom(56))
                setCtrl(TextBox2, y, halfWidth + reZoom(20), halfWidth, ClientSize.Height - y - reZoom(56))
                For Each theBox As TextBox In New TextBox() {TextBox1, TextBox2}
                    theBox.Multiline = True
                    theBox.ScrollBars = ScrollBars.Vertical
                Next
                If subDialog = "stopwords" Then
                    TextBox1.Text = iniSourceStopWords
                    TextBox2.Text = iniTargetStopWords
                Else
                    ' The abbreviations are kept as a pair: index 0 for the source, index 1 for
                    ' the target.
                    TextBox1.Text = iniAbbreviations(0)
                    TextBox2.Text = iniAbbreviations(1)
                End If

            Case "anonymize"
                setCtrl(CheckBox1, y, -10, fullWidth, -23, "Figures")
                CheckBox1.Checked = anonymousFigures
                setCtrl(CheckBox2, y + reZoom(26), -10, fullWidth, -23, "E-mail addresses")
                CheckBox2.Checked = anonymousEmails
                setCtrl(CheckBox3, y + reZoom(52), -10, fullWidth, -23, "The names listed below (one a line)")
                CheckBox3.Checked = anonymousInList
                y += reZoom(82)
                ' The list is stored comma-separated. Each comma becomes w1310 so each name shows
                ' on its own line, and a comma inside a name also breaks it over two lines.
                setCtrl(TextBox1, y, -10, fullWidth, ClientSize.Height - y - reZoom(56), listOfAnonymous.Replace(",", w1310))
                TextBox1.Multiline = True
                TextBox1.ScrollBars = ScrollBars.Vertical
                setCtrl(Button3, ClientSize.Height - reZoom(42), -10, -110, -30, "Load list...", "Read the names from a file")

            Case "catMT"
                ' This layout always lists all 20 engine slots in slot order, so the index of a
                ' list line equals the slot number in mtProperties.
                setCtrl(CheckBox1, y, -10, fullWidth, -23, "Use machine translation")
                CheckBox1.Checked = catUsesMT
                y += reZoom(30)
                setCtrl(ListView1, y, -10, fullWidth, ClientSize.Height - y - reZoom(56))
                With ListView1
                    .Items.Clear()
                    .Columns.Clear()
                    .View = View.Details
                    .CheckBoxes = True
                    .FullRowSelect = True
                    .MultiSelect = False
                    .HeaderStyle = ColumnHeaderStyle.None
                    .Columns.Add("", .ClientSize.Width - 4)
                    For i As Integer = 0 To 19
                        ' The name shown is the text between "[id=" and "]" in the engine
                        ' definition. A slot with no id gets a numbered placeholder, counted from
                        ' 1.
                        tempText = findIniParam(mtProperties(i).mtDef, "[id=", "]")
                        If tempText.Length = 0 Then tempText = "(engine " & (i + 1) & ": not defined)"
                        ' The tick reflects whether the definition contains "[active=yes".
                        .Items.Add(tempText).Checked = mtProperties(i).mtDef.IndexOf("[active=yes") > -1
                    Next
                    ' With machine translation off, the engine list is shown but disabled.
                    .Enabled = catUsesMT
                End With
                setCtrl(Button3, ClientSize.Height - reZoom(42), -10, -110, -30, "Customize...", "Set up the selected engine")
                setCtrl(Button4, ClientSize.Height - reZoom(42), reZoom(130), -110, -30, "Reset all", "Reset all engine definitions (the API keys are kept)")

            Case "catTM"
                setCtrl(CheckBox1, y, -10, fullWidth, -23, "Use the translation memory:")
                CheckBox1.Checked = userUsesTM
                setCtrl(Label2, y + reZoom(26), -30, fullWidth - reZoom(20), -19, shortPathFile(catTMfile, 70))
                y += reZoom(60)
                setCtrl(CheckBox2, y, -10, fullWidth, -23, "Use a remote TM (server):")
                CheckBox2.Checked = catRemoteTMactive
                tempText = catRemoteTM
                ' An empty server address is replaced by the format hint as the box's actual text,
                ' not as a cue shown beside it.
                If tempText.Length = 0 Then tempText = "user@URL:PORT"
                setCtrl(TextBox1, y + reZoom(26), -30, fullWidth - reZoom(20), -23, tempText)
                setCtrl(CheckBox3, y + reZoom(60), -10, fullWidth, -23, "Use the remote glossary too")
                CheckBox3.Checked = userUsesRemoteGlossary
                setCtrl(Button3, ClientSize.Height - reZoom(42), -10, -110, -30, "Browse TM...", "Choose the translation memory")
                setCtrl(Button4, ClientSize.Height - reZoom(42), reZoom(130), -110, -30, "New TM...", "Create a translation memory")

            Case "catGlo"
                setCtrl(CheckBox1, y, -10, fullWidth, -23, "Critical glossary")
                CheckBox1.Checked = userUsesGlo1
                setCtrl(Label2, y + reZoom(26), -30, fullWidth - reZoom(20), -19, shortPathFile(catGlossaryFile(0), 70))
                setCtrl(CheckBox2, y + reZoom(56), -10, fullWidth, -23, "Auxiliary glossary")
                CheckBox2.Checked = userUsesGlo2
                setCtrl(Label3, y + reZoom(82), -30, fullWidth - reZoom(20), -19, shortPathFile(catGlossaryFile(1), 70))
                ' A glossary checkbox is coloured only when it is ticked and a colour string is
                ' set. The loop at the top of this method clears the colour on the next layout.
                If webSourceTerminology1.Length > 0 And CheckBox1.Checked Then CheckBox1.BackColor = ColorTranslator.FromHtml(webSourceTerminology1)
                If webSourceTerminology2.Length > 0 And CheckBox2.Checked Then CheckBox2.BackColor = ColorTranslator.FromHtml(webSourceTerminology2)
                setCtrl(Button4, ClientSize.Height - reZoom(42), -10, -110, -30, "New glossary...", "Create a glossary")

            Case "catQA"
                setCtrl(ListView1, y, -10, halfWidth, ClientSize.Height - y - reZoom(56))
                With ListView1
                    .Items.Clear()
                    .Columns.Clear()
                    .View = View.Details
                    .CheckBoxes = True
                    .HeaderStyle = ColumnHeaderStyle.None
                    .Columns.Add("", .ClientSize.Width - 4)
                    ' Nine fixed lines. The position of each line is the only link between it and
                    ' its flag, so anything reading the ticks back must use this same order.
                    .Items.Add("Spelling").Checked = catSpellcheck
                    .Items.Add("Tags").Checked = qaVerifyTags
                    .Items.Add("Placeables (numbers, codes)").Checked = qaVerifyPlaceables
                    .Items.Add("Punctuation").Checked = qaVerifyPunctuation
                    .Items.Add("Lengths").Checked = qaVerifyLengths
                    .Items.Add("Proper names").Checked = qaVerifyProperNames
                    .Items.Add("First letter").Checked = qaVerifyFirstLetter
                    .Items.Add("Terminology").Checked = qaVerifyTerminology
                    .Items.Add("Block list").Checked = qaVerifyBlockList
                End With
                setCtrl(Label4, y, halfWidth + reZoom(20), halfWidth, -19, "QA display:")
                setCtrl(ComboBox1, y + reZoom(22), halfWidth + reZoom(20), halfWidth, -23)
                populateComboBox(ComboBox1, "Bottom of target segment|Bottom of source segment too|Sticky note|Pop-up warnings|Reports only|")
                ' The display flags are tested in this order and the first match wins.
                ' qaFullInTape together with qaMinimalInTapeBottom gives 1 even if later flags are
                ' also set, and no match sets no index here.
                If qaFullInTape And qaMinimalInTapeBottom Then
                    ComboBox1.SelectedIndex = 1
                ElseIf qaFullInTape Then
                    ComboBox1.SelectedIndex = 0
                ElseIf qaFullIPostIt Then
                    ComboBox1.SelectedIndex = 2
                ElseIf qaFullPopupWarnings Then
                    ComboBox1.SelectedIndex = 3
                ElseIf qaFullOnlyReports Then
                    ComboBox1.SelectedIndex = 4
                End If
                ' Label2 fills the right column between the combo box and Label6. With a height of
                ' 400 and y = 42, it gets 400 - 42 - 150 = 208.
                setCtrl(Label2, y + reZoom(56), halfWidth + reZoom(20), halfWidth, ClientSize.Height - y - reZoom(150))
                setCtrl(Label6, ClientSize.Height - reZoom(86), halfWidth + reZoom(20), halfWidth, -19)

            Case "dictate"
                setCtrl(CheckBox1, y, -10, fullWidth, -23, "Dictation (speak commands and text)")
                CheckBox1.Checked = dictationMode
                tempText = ""
                ' The wake word is the first entry when allCommands starts with "Prompt=". For
                ' "Prompt=hey|Next=next|", Substring(7, 10 - 7) gives "hey". With no "|", IndexOf
                ' returns -1, the length becomes Max(0, -8) = 0, and the word is empty.
                If allCommands.IndexOf("Prompt=") = 0 Then tempText = allCommands.Substring(7, Math.Max(0, allCommands.IndexOf("|") - 7))
                setCtrl(Label2, y + reZoom(33), -10, -120, -19, "Wake word:", "Said before a command")
                setCtrl(TextBox1, y + reZoom(30), reZoom(140), -160, -23, tempText)
                y += reZoom(64)
                setCtrl(ListView1, y, -10, fullWidth, ClientSize.Height - y - reZoom(56))
                With ListView1
                    .Items.Clear()
                    .Columns.Clear()
                    .View = View.Details
                    .CheckBoxes = False
                    .FullRowSelect = True
                    .HeaderStyle = ColumnHeaderStyle.Nonclickable
                    ' The columns take 40% and 60% of the list width, less 4 on the second so no
                    ' horizontal scroll bar appears.
                    .Columns.Add("Command", CInt(.ClientSize.Width * 0.4))
                    .Columns.Add("Spoken as", CInt(.ClientSize.Width * 0.6) - 4)
                    For Each theCommand As String In allCommands.Split("|"c)
                        ' An entry needs "=" after at least one character and must not be the wake
                        ' word. The empty piece after a trailing "|" has no "=" and is skipped.
                        ' "CloseSegment=close,closed" splits at its first "=" into the command and
                        ' its words.
                        If theCommand.IndexOf("=") > 0 And theCommand.IndexOf("Prompt=") <> 0 Then
                            .Items.Add(theCommand.Substring(0, theCommand.IndexOf("="))).SubItems.Add(theCommand.Substring(theCommand.IndexOf("=") + 1))
                        End If
                    Next
                End With
                setCtrl(Button3, ClientSize.Height - reZoom(42), -10, -110, -30, "Sample", "Fill the list with a sample set of commands")

            Case "catAgents"
                setCtrl(Label2, y, -10, fullWidth, -19, "AI agents (engines answering prompts):")
                y += reZoom(24)
                setCtrl(ListView1, y, -10, fullWidth, ClientSize.Height - y - reZoom(56))
                With ListView1
                    .Items.Clear()
                    .Columns.Clear()
                    .View = View.Details
                    .CheckBoxes = False
                    .FullRowSelect = True
                    .MultiSelect = False
                    .HeaderStyle = ColumnHeaderStyle.None
                    .Columns.Add("", .ClientSize.Width - 4)
                    For i As Integer = 0 To 19
                        ' A slot is listed when its definition contains "openai" or "anthropic" in
                        ' that exact case, or "deepseek" in any case.
                        If mtProperties(i).mtDef.IndexOf("openai") > -1 Or mtProperties(i).mtDef.IndexOf("anthropic") > -1 Or mtProperties(i).mtDef.IndexOf("deepseek", StringComparison.OrdinalIgnoreCase) > -1 Then
                            ' Only some slots are listed, so the line index is not the slot
                            ' number. Each line carries its slot in Tag.
                            .Items.Add(findIniParam(mtProperties(i).mtDef, "[id=", "]")).Tag = i
                        End If
                    Next
                End With
                setCtrl(Button3, ClientSize.Height - reZoom(42), -10, -110, -30, "Set up...", "Set up the AI agents")

            Case "filter"
                ' Filter 1: field, operator, operand (slot fileChannel); filter 2 the same in the
                ' slot fileChannel + 10, joined by AND (CheckBox4) or OR (CheckBox5).
                setCtrl(Label2, y, -10, fullWidth, -19, "Show the units where:")
                y += reZoom(22)
                setCtrl(ComboBox1, y, -10, -150, -23)
                populateComboBox(ComboBox1, String.Join("|", busFilterFields) & "|")
                setCtrl(ComboBox2, y, reZoom(170), -140, -23)
                populateComboBox(ComboBox2, String.Join("|", busFilterOperators) & "|")
                setCtrl(TextBox1, y, reZoom(320), fullWidth - reZoom(310), -23, filterOperande(fileChannel))
                ' The stored field is clamped to the list. A stored 7 with four fields shows 3,
                ' "Anywhere in the entry", and -1 shows 0.
                ComboBox1.SelectedIndex = Math.Max(0, Math.Min(filterField(fileChannel), ComboBox1.Items.Count - 1))
                ' Operators are clamped the same way. A value beyond "matches regex" shows as that
                ' last operator.
                ComboBox2.SelectedIndex = Math.Max(0, Math.Min(filterOperator(fileChannel), ComboBox2.Items.Count - 1))
                y += reZoom(56)
                setCtrl(CheckBox4, y, -10, -80, -23, "AND")
                setCtrl(CheckBox5, y, reZoom(100), -80, -23, "OR")
                ' Neither ticked: one condition only, and the second row is disabled (errorInFilter
                ' asks for an operand in an enabled second row).
                CheckBox5.Checked = findFilter(fileChannel, 1) = "OR"
                ' The two strings cannot both match, so at most one box is ticked. Any other
                ' findFilter value leaves both unticked.
                CheckBox4.Checked = findFilter(fileChannel, 1) = "AND"
                y += reZoom(30)
                setCtrl(ComboBox3, y, -10, -150, -23)
                populateComboBox(ComboBox3, String.Join("|", busFilterFields) & "|")
                setCtrl(ComboBox4, y, reZoom(170), -140, -23)
                populateComboBox(ComboBox4, String.Join("|", busFilterOperators) & "|")
                setCtrl(TextBox2, y, reZoom(320), fullWidth - reZoom(310), -23, filterOperande(fileChannel + 10))
                ComboBox3.SelectedIndex = Math.Max(0, Math.Min(filterField(fileChannel + 10), ComboBox3.Items.Count - 1))
                ComboBox4.SelectedIndex = Math.Max(0, Math.Min(filterOperator(fileChannel + 10), ComboBox4.Items.Count - 1))
                ' The whole second row is enabled when either joiner is ticked and greyed out
                ' otherwise.
                ComboBox3.Enabled = CheckBox4.Checked Or CheckBox5.Checked
                ComboBox4.Enabled = ComboBox3.Enabled
                TextBox2.Enabled = ComboBox3.Enabled
                setCtrl(Label3, y + reZoom(30), -10, fullWidth, -19, "Tick AND or OR to add a second condition.")
                ' The "Test" boxes and the sample text are shown for wildcards and regex.
                showTestFilter()

            Case "concordance", "CATconcordance"
                setCtrl(Label2, y, -10, fullWidth, -19, "Keywords (a few common words):")
                setCtrl(TextBox1, y + reZoom(22), -10, fullWidth, -23, findConc(fileChannel))
                y += reZoom(56)
                setCtrl(CheckBox1, y, -10, fullWidth, -23, "Exact phrase")
                CheckBox1.Checked = findConcExact(fileChannel)
                setCtrl(CheckBox2, y + reZoom(26), -10, halfWidth, -23, "Search the source")
                setCtrl(CheckBox3, y + reZoom(26), halfWidth + reZoom(20), halfWidth, -23, "Search the target")
                ' concordanceIndex 0 ticks the source, 1 the target and 2 both. Any other value
                ' leaves both unticked.
                CheckBox2.Checked = concordanceIndex(fileChannel) = 0 Or concordanceIndex(fileChannel) = 2
                CheckBox3.Checked = concordanceIndex(fileChannel) = 1 Or concordanceIndex(fileChannel) = 2
                If subDialog = "CATconcordance" Then
                    y += reZoom(60)
                    setCtrl(ComboBox1, y, -10, -220, -23)
                    populateComboBox(ComboBox1, "Translation memory|AI deep search|")
                    ' concordanceChoice is clamped to 0 or 1 for display. The prompt controls
                    ' appear only when it is exactly 1.
                    ComboBox1.SelectedIndex = Math.Max(0, Math.Min(concordanceChoice, 1))
                    If concordanceChoice = 1 Then
                        ' The AI search sends a prompt: the general part can be edited.
                        setThisPrompt(False)
                        setCtrl(Label3, y + reZoom(30), -10, fullWidth, -19, "Prompt:")
                        ' The prompt box is given room for about three lines, and the next line
                        ' makes it multi-line.
                        setCtrl(TextBox2, y + reZoom(52), -10, fullWidth, -59, theGeneralPrompt)
                        TextBox2.Multiline = True
                        setCtrl(Button4, ClientSize.Height - reZoom(42), -10, -110, -30, "Reset prompt", "Back to the default prompt")
                    End If
                End If

            Case "suspicious"
                ' The default is written into suspiciousMinimax itself. It stays there whichever
                ' button then closes the dialog.
                If suspiciousMinimax Is Nothing OrElse suspiciousMinimax.Length = 0 Then suspiciousMinimax = "5,2000"
                setCtrl(CheckBox1, y, -10, -330, -23, "Length outside (min,max characters):")
                CheckBox1.Checked = suspiciousLength
                setCtrl(TextBox1, y, reZoom(360), -120, -23, suspiciousMinimax)
                setCtrl(CheckBox2, y + reZoom(30), -10, -330, -23, "Source/target length difference over (%):")
                CheckBox2.Checked = suspiciousLengthRatio
                ' The numeric thresholds are shown as text through CStr.
                setCtrl(TextBox4, y + reZoom(30), reZoom(360), -60, -23, CStr(suspiciousLengthRatioValue))
                setCtrl(CheckBox3, y + reZoom(60), -10, -330, -23, "Stop words of the other language over (%):")
                CheckBox3.Checked = suspiciousStopWords
                setCtrl(TextBox5, y + reZoom(60), reZoom(360), -60, -23, CStr(suspiciousStopWordRatio))
                setCtrl(CheckBox4, y + reZoom(90), -10, -330, -23, "Symbols and figures over (%):")
                CheckBox4.Checked = suspiciousSymbolRatio
                setCtrl(TextBox3, y + reZoom(90), reZoom(360), -60, -23, CStr(suspiciousSymbolRatioValue))
                setCtrl(CheckBox5, y + reZoom(120), -10, fullWidth, -23, "Units that match the pattern filter")
                CheckBox5.Checked = suspiciousRunFilter
                setCtrl(CheckBox6, y + reZoom(150), -10, fullWidth, -23, "Target identical to the source")
                CheckBox6.Checked = suspiciousIdentical
                setCtrl(Button3, ClientSize.Height - reZoom(42), -10, -110, -30, "Defaults", "Restore the default values")

            Case "redundants"
                setCtrl(CheckBox2, y, -10, fullWidth, -23, "Compare source and target (else the source only)")
                ' Unticked, only the source is compared, as the checkbox text says.
                CheckBox2.Checked = redSourceTarget
                setCtrl(CheckBox3, y + reZoom(26), -10, fullWidth, -23, "Ignore figures")
                CheckBox3.Checked = redNumbers
                setCtrl(CheckBox4, y + reZoom(52), -10, fullWidth, -23, "Ignore case")
                CheckBox4.Checked = redCase
                setCtrl(CheckBox6, y + reZoom(78), -10, fullWidth, -23, "Only TUs that pass the current filter")
                CheckBox6.Checked = redPassFilter
                setCtrl(RadioButton1, y + reZoom(112), -10, fullWidth, -23, "Keep the youngest TU, select the others")
                setCtrl(RadioButton2, y + reZoom(138), -10, fullWidth, -23, "Keep the oldest TU, select the others")
                ' redYoungest alone drives both buttons, so exactly one is ticked.
                RadioButton1.Checked = redYoungest
                RadioButton2.Checked = Not redYoungest

            Case "find"
                ' The test state is read from CheckBox4 as it stands when this case starts, before
                ' this layout places it, so a redraw keeps the test mode that was on.
                Dim isTesting As Boolean = CheckBox4.Checked
                Dim fieldIdx As Integer
                setCtrl(Label2, y + reZoom(3), -10, -90, -19, "Find:")
                setCtrl(TextBox1, y, reZoom(100), fullWidth - reZoom(90), -23, FR_FindText(fileChannel))
                setCtrl(Label3, y + reZoom(33), -10, -90, -19, "Replace:")
                setCtrl(TextBox2, y + reZoom(30), reZoom(100), fullWidth - reZoom(90), -23, FR_ReplaceText(fileChannel))
                y += reZoom(64)
                ' The field list gives doReplaceIdx = index - 1 (0 is the whole unit, stored as 99),
                ' the index of the field in tuFields: a TM (TXT, TMX) lists its fields up to the
                ' target (source 4, target 6, language codes 3 and 5), a glossary has source 0 and
                ' target 1, and a CAT document is mapped by buildFindReplace.
                setCtrl(Label4, y + reZoom(3), -10, -90, -19, "In:")
                setCtrl(ComboBox1, y, reZoom(100), -180, -23)
                ' Types 1, 3 and 6 get the eight-field list. Every other type, CAT included, gets
                ' Whole unit, Source and Target.
                If fnPtr(fileChannel, 3) = 1 Or fnPtr(fileChannel, 3) = 3 Or fnPtr(fileChannel, 3) = 6 Then
                    populateComboBox(ComboBox1, "Whole unit|Date|User|Usage count|Source language|Source|Target language|Target|")
                Else
                    populateComboBox(ComboBox1, "Whole unit|Source|Target|")
                End If
                fieldIdx = doReplaceIdx(fileChannel)
                If fieldIdx = 99 Then
                    fieldIdx = 0
                ElseIf fnPtr(fileChannel, 3) = 5 Then
                    If fieldIdx = tuSourceIdx Then fieldIdx = 1 Else If fieldIdx = tuTargetIdx Then fieldIdx = 2 Else fieldIdx = 0
                Else
                    fieldIdx += 1
                End If
                ' A stored index with no line, such as 9 in the three-line list, falls back to the
                ' whole unit.
                If fieldIdx < 0 Or fieldIdx > ComboBox1.Items.Count - 1 Then fieldIdx = 0
                ComboBox1.SelectedIndex = fieldIdx
                y += reZoom(34)
                setCtrl(CheckBox1, y, -10, halfWidth, -23, "Match case")
                ' Match case is ticked only when the stored comparison is Ordinal.
                CheckBox1.Checked = findCase(fileChannel) = StringComparison.Ordinal
                setCtrl(CheckBox2, y, halfWidth + reZoom(20), halfWidth, -23, "Whole words")
                CheckBox2.Checked = findWW(fileChannel)
                setCtrl(CheckBox3, y + reZoom(26), -10, halfWidth, -23, "Regular expression")
                CheckBox3.Checked = replaceRegex(fileChannel)
                ' Whole words cannot be combined with a regular expression, so the box is disabled
                ' while regex is ticked.
                CheckBox2.Enabled = Not CheckBox3.Checked
                If CheckBox3.Checked Then
                    ' Testing a regex shows a sample sentence; OK then runs the test.
                    setCtrl(CheckBox4, y + reZoom(26), halfWidth + reZoom(20), halfWidth, -23, "Test the expression")
                    CheckBox4.Checked = isTesting
                    ' In test mode the field choice is hidden and the sample box takes the space
                    ' below. Its height follows the form height, less 116.
                    If isTesting Then
                        ComboBox1.Visible = False
                        Label4.Visible = False
                        setCtrl(TextBox3, y + reZoom(60), -10, fullWidth, ClientSize.Height - y - reZoom(116), regexSample, "Sample sentence for the test")
                        TextBox3.Multiline = True
                    End If
                End If
                setCtrl(Button3, ClientSize.Height - reZoom(42), -10, -110, -30, "Help...", "Wildcards and regular expressions")

            Case "getFuzzyThreshold"
                Me.Text = "Pretranslation"
                setCtrl(Label2, y + reZoom(3), -10, -220, -19, "Fuzzy match threshold (50-100):")
                ' The threshold is shown from mtThreshold. The label states the 50 to 100 range,
                ' and this layout does not check it.
                setCtrl(TextBox1, y, reZoom(240), -60, -23, CStr(mtThreshold))
                setCtrl(CheckBox1, y + reZoom(34), -10, fullWidth, -23, "Copy the source where there is no match")
                CheckBox1.Checked = catCopySource
                setCtrl(CheckBox2, y + reZoom(60), -10, fullWidth, -23, "Use machine translation where there is no match")
                CheckBox2.Checked = catPretranslateToolWithMT
                ' The form shrinks to fit the few rows, and OK and Cancel then sit at the bottom
                ' of the new size.
                Me.ClientSize = New Size(reZoom(460), reZoom(160))

            Case "OS"
                Me.Text = "Welcome to +Tools"
                setCtrl(Label2, y, -10, fullWidth, -19, "Your computer runs:")
                setCtrl(RadioButton1, y + reZoom(26), -20, fullWidth, -23, "Windows")
                setCtrl(RadioButton2, y + reZoom(52), -20, fullWidth, -23, "macOS")
                setCtrl(RadioButton3, y + reZoom(78), -20, fullWidth, -23, "Linux")
                ' osType 0, 1 and 2 tick Windows, macOS and Linux. Any other value leaves none
                ' ticked, and Cancel is hidden for this dialog further down.
                RadioButton1.Checked = osType = 0
                RadioButton2.Checked = osType = 1
                RadioButton3.Checked = osType = 2
                Me.ClientSize = New Size(reZoom(360), reZoom(170))

            Case "http"
                Me.Text = "Edit the unit"
                ' The unit is shown in one box with each w09 replaced by "⭾", so its field
                ' separators stay visible.
                setCtrl(TextBox1, y, -10, fullWidth, ClientSize.Height - y - reZoom(56), wReplace(thisEntry, w09, "⭾", 0, 0, 0))
                TextBox1.Multiline = True
                TextBox1.ScrollBars = ScrollBars.Both

            Case "document"
                Me.Text = "Paste or type the text"
                setCtrl(TextBox1, y, -10, fullWidth, ClientSize.Height - y - reZoom(56), "")
                TextBox1.Multiline = True
                TextBox1.ScrollBars = ScrollBars.Both

            Case "preTranslate"
                Me.Text = "Document languages"
                ' The language combos are emptied before ShowLanguageCodes fills them.
                ' languagesTMX instead adds the file's own languages first.
                ComboBox1.Items.Clear()
                ComboBox2.Items.Clear()
                ShowLanguageCodes(y, fullWidth)
                y += reZoom(60)
                setCtrl(Label4, y + reZoom(3), -10, -80, -19, "Context:", "A few words on the subject, used by AI")
                ' The context combo starts from theContext.
                setCtrl(ComboBox3, y, reZoom(100), fullWidth - reZoom(90), -23, theContext)
                setCtrl(CheckBox2, y + reZoom(34), -10, fullWidth, -23, "Pretranslate the document when it opens")
                CheckBox2.Checked = catPretranslateOnOpen
                Me.ClientSize = New Size(reZoom(560), reZoom(190))

            Case "languages"
                Me.Text = "Languages"
                setCtrl(Label2, y + reZoom(3), -10, -100, -19, "Source:")
                setCtrl(TextBox1, y, reZoom(120), -100, -23, flObject(fileChannel).bSourceLang)
                setCtrl(Label3, y + reZoom(33), -10, -100, -19, "Target:")
                setCtrl(TextBox2, y + reZoom(30), reZoom(120), -100, -23, flObject(fileChannel).bTargetLang)
                Me.ClientSize = New Size(reZoom(360), reZoom(150))

            Case "languagesTMX"
                Me.Text = "Languages of the file"
                ' The languages proposed by the caller (fileAllLanguages, "|"-separated) come first.
                ComboBox1.Items.Clear()
                ComboBox2.Items.Clear()
                ' Only pieces longer than one character after trimming are added, so the empty
                ' piece after a trailing "|" is dropped. Each language goes into both the source
                ' and the target combo.
                For Each theItem As String In fileAllLanguages.Split("|"c)
                    If theItem.Trim.Length > 1 Then
                        ComboBox1.Items.Add(theItem.Trim)
                        ComboBox2.Items.Add(theItem.Trim)
                    End If
                Next
                ShowLanguageCodes(y, fullWidth)
                y += reZoom(60)
                ' The author field is left out for type 4.
                If fnPtr(fileChannel, 3) <> 4 Then
                    setCtrl(Label4, y + reZoom(3), -10, -120, -19, "Author (ID):")
                    setCtrl(TextBox1, y, reZoom(140), -80, -23, fileName(fileChannel, 5))
                    y += reZoom(34)
                End If
                If fnPtr(fileChannel, 3) = 2 Then
                    setCtrl(RadioButton1, y, -10, fullWidth, -23, "TBX-like glossary (termEntry)")
                    y += reZoom(30)
                End If
                If fnPtr(fileChannel, 3) = 3 Or fnPtr(fileChannel, 3) = 4 Then
                    setCtrl(Label5, y, -10, fullWidth, -19, "Show these properties (up to 4):")
                    setCtrl(ListView1, y + reZoom(22), -10, fullWidth, ClientSize.Height - y - reZoom(80))
                    With ListView1
                        .Items.Clear()
                        .Columns.Clear()
                        .View = View.Details
                        .CheckBoxes = True
                        .HeaderStyle = ColumnHeaderStyle.None
                        .Columns.Add("", .ClientSize.Width - 4)
                        If fnPtr(fileChannel, 3) = 3 Then tempText = propSelected(fileChannel) Else tempText = descSelected(fileChannel)
                        ' The list is the known names (propSel for type 3, descSel otherwise)
                        ' followed by the current selection. A name already in the list is not
                        ' added twice.
                        For Each theItem As String In (If(fnPtr(fileChannel, 3) = 3, String.Join(w09, propSel), String.Join(w09, descSel)) & w09 & tempText).Split(cTab)
                            If theItem.Length > 0 And theItem <> "!EMPTY!" Then
                                ' A name is ticked when the selection contains it followed by w09,
                                ' so the stored selection is expected with w09 after every name,
                                ' the last included.
                                If .FindItemWithText(theItem) Is Nothing Then .Items.Add(theItem).Checked = tempText.IndexOf(theItem & w09) > -1
                            End If
                        Next
                    End With
                End If

            Case "createTM", "createGLO"
                If subDialog = "createTM" Then Me.Text = "New translation memory" Else Me.Text = "New glossary"
                ' Cancel goes back to the settings of the channel that opened this dialog.
                fnPtr(22, 8) = fileChannel
                If subDialog = "createTM" Then
                    ComboBox1.Items.Clear()
                    ComboBox2.Items.Clear()
                    ShowLanguageCodes(y, fullWidth)
                    y += reZoom(60)
                End If
                setCtrl(RadioButton1, y, -10, fullWidth, -23, "Tab-delimited text (TXT)")
                setCtrl(RadioButton2, y + reZoom(26), -10, fullWidth, -23, "XML (TMX or TBX)")
                ' fnPtr(22, 5) 0 ticks TXT and 1 ticks XML. Any other value ticks neither.
                RadioButton1.Checked = fnPtr(22, 5) = 0
                RadioButton2.Checked = fnPtr(22, 5) = 1
                Me.ClientSize = New Size(reZoom(560), reZoom(200))

            Case "password"
                Me.Text = "Remote file"
                setCtrl(CheckBox1, y, -10, fullWidth, -23, "Administrator")
                setCtrl(Label2, y + reZoom(33), -10, -100, -19, "Password:")
                setCtrl(TextBox1, y + reZoom(30), reZoom(120), -200, -23, adminPassword)
                ' ChrW(8226) is the bullet character, so the password is masked.
                TextBox1.PasswordChar = ChrW(8226)
                setCtrl(RadioButton1, y + reZoom(64), -10, fullWidth, -23, "Translation memory server")
                setCtrl(RadioButton2, y + reZoom(90), -10, fullWidth, -23, "Other server")
                ' Type 7 ticks Other server. Every other type ticks the TM server.
                RadioButton2.Checked = fnPtr(fileChannel, 3) = 7
                RadioButton1.Checked = Not RadioButton2.Checked
                Me.ClientSize = New Size(reZoom(420), reZoom(190))

            Case "customExport"
                Me.Text = "Custom export"
                setCtrl(CheckBox1, y, -10, fullWidth, -23, "Export the source")
                CheckBox1.Checked = exportSource
                setCtrl(CheckBox2, y + reZoom(26), -10, fullWidth, -23, "Export the target")
                CheckBox2.Checked = exportTarget
                setCtrl(CheckBox3, y + reZoom(52), -10, fullWidth, -23, "Remove the tags")
                CheckBox3.Checked = exportRemoveTags
                setCtrl(RadioButton1, y + reZoom(86), -10, fullWidth, -23, "Text, one segment a line")
                setCtrl(RadioButton2, y + reZoom(112), -10, fullWidth, -23, "CSV")
                ' The export format hangs on exportCSV alone, so exactly one button is ticked.
                RadioButton2.Checked = exportCSV
                RadioButton1.Checked = Not exportCSV
                Me.ClientSize = New Size(reZoom(400), reZoom(210))

            Case "reorganize"
                Me.Text = "Reorganize"
                setCtrl(CheckBox1, y, -10, fullWidth, -23, "Anonymize")
                CheckBox1.Checked = anonymizeFile
                setCtrl(CheckBox2, y + reZoom(26), -10, fullWidth, -23, "Remove the tags")
                CheckBox2.Checked = reorganizeRemoveTags
                setCtrl(CheckBox3, y + reZoom(52), -10, fullWidth, -23, "Swap source and target")
                CheckBox3.Checked = reorganizeReverseFile
                ' The escape option is offered only when fnPtr(fileChannel, 5) is 1.
                If fnPtr(fileChannel, 5) = 1 Then
                    setCtrl(CheckBox4, y + reZoom(78), -10, fullWidth, -23, "Escape unescaped characters (&, <, >)")
                    CheckBox4.Checked = askFixUnescaped
                End If
                Me.ClientSize = New Size(reZoom(400), reZoom(170))

            Case "AIterminology"
                Me.Text = "AI deep search"
                setThisPrompt(False)
                setCtrl(Label2, y, -10, fullWidth, -19, "Text to search:")
                setCtrl(TextBox1, y + reZoom(22), -10, fullWidth, -23, catClipText)
                setCtrl(Label3, y + reZoom(56), -10, fullWidth, -19, "General prompt:")
                setCtrl(TextBox2, y + reZoom(78), -10, fullWidth, -45, theGeneralPrompt)
                TextBox2.Multiline = True
                setCtrl(Label4, y + reZoom(130), -10, fullWidth, -19, "Prompt sent:")
                ' The prompt that will be sent is shown read-only, below the editable general
                ' prompt.
                setCtrl(TextBox3, y + reZoom(152), -10, fullWidth, ClientSize.Height - y - reZoom(210), thisPrompt)
                TextBox3.Multiline = True
                TextBox3.ReadOnly = True
                setCtrl(CheckBox1, ClientSize.Height - reZoom(76), -10, fullWidth, -23, "Do not show this dialog next time")
                CheckBox1.Checked = skipAIform
                setCtrl(Button4, ClientSize.Height - reZoom(42), -10, -110, -30, "Reset...", "Reset the prompt and the context")

            Case "wfserver"
                Me.Text = "Server command"
                setCtrl(Label2, y + reZoom(3), -10, -100, -19, "Command:")
                setCtrl(TextBox1, y, reZoom(120), -60, -23, "")
                setCtrl(Label3, y + reZoom(33), -10, -100, -19, "Parameter:", "<TAB> stands for a tab")
                setCtrl(TextBox2, y + reZoom(30), reZoom(120), fullWidth - reZoom(110), -23, "")
                ' Send sits just under the two fields rather than in the bottom button row.
                setCtrl(Button3, y + reZoom(64), -10, -110, -30, "Send")

            Case "WfMessageBox"
                Me.Text = msgBoxTitle
                ' Each "~" in the text becomes a line break, so a "~~" in a message, as
                ' WFSreorganize writes, leaves a blank line between paragraphs.
                setCtrl(Label2, y, -10, fullWidth, ClientSize.Height - y - reZoom(56), msgBoxText.Replace("~", w1310))
                ' The Help button is added only when a help link is set.
                If msgBoxHelpLink.Length > 0 Then setCtrl(Button4, ClientSize.Height - reZoom(42), -10, -90, -30, "Help", msgBoxHelpLink)

            Case "fixtags"
                Me.Text = "Tags"
                ' The tag warnings use the same "~" line breaks as the message box.
                setCtrl(Label2, y, -10, fullWidth, ClientSize.Height - y - reZoom(56), qaTotalWarnings.Replace("~", w1310))
                setCtrl(Button3, ClientSize.Height - reZoom(42), -10, -110, -30, "Fix the tags")

            Case Else
                ' A dialog with nothing to set only confirms its title.
                setCtrl(Label2, y, -10, fullWidth, -40, busFormDialogName)
                ' The fallback form is small: one label with the dialog name plus OK and Cancel.
                Me.ClientSize = New Size(reZoom(400), reZoom(130))

        End Select

        ' OK and Cancel at the bottom right.
        setCtrl(Button2, ClientSize.Height - reZoom(42), ClientSize.Width - reZoom(100), -90, -30, "Cancel")
        setCtrl(Button1, ClientSize.Height - reZoom(42), ClientSize.Width - reZoom(200), -90, -30, "OK")
        ' The ampersand makes T the access key of the Test button.
        If subDialog = "filter" AndAlso (CheckBox1.Checked Or CheckBox2.Checked) AndAlso TextBox3.Visible Then Button1.Text = "&Test"
        ' In regex test mode, OK runs the test instead of closing.
        If subDialog = "find" AndAlso CheckBox3.Checked AndAlso CheckBox4.Checked Then Button1.Text = "Test regex"
        ' The OS dialog has no Cancel, so a system must be chosen.
        If subDialog = "OS" Then Button2.Visible = False
        ' Both buttons are brought to the front, so a large multi-line box or label cannot cover
        ' them.
        Button1.BringToFront()
        Button2.BringToFront()
        ' With no AcceptButton, Enter does not press OK. It stays with the focused control: a new
        ' line in multi-line boxes, and opening a line in ListView1_KeyDown.
        AcceptButton = Nothing
        ' Label1 is emptied on each layout.
        Label1.Text = ""
        busSetFocusToControl()
        ' Events are unblocked only now, after the focus has moved, so focus and value changes
        ' during layout reach no handler.
        blockEvents = savedBlockEvents
    End Sub

    ' Shows the tab headers of a tabbed dialog across the top of the form and selects
    ' busFormDialogTab. The controls of the selected tab are placed on the form below them.
    Private Sub showBusTabs(ByVal tabNames() As String)
        ' The tab pages are rebuilt only when the names differ. Redrawing for a tab change within
        ' the same dialog keeps the existing pages and their selection.
        Dim sameTabs As Boolean = TabControl1.TabPages.Count = tabNames.Length
        If sameTabs Then
            For i As Integer = 0 To tabNames.Length - 1
                If TabControl1.TabPages(i).Text <> tabNames(i) Then sameTabs = False
            Next
        End If
        If Not sameTabs Then
            ' Clearing and re-adding pages happens when switching between the settings and filter
            ' dialogs, or between the CAT and non-CAT settings.
            TabControl1.TabPages.Clear()
            For Each theName As String In tabNames
                TabControl1.TabPages.Add(theName)
            Next
        End If
        ' The strip is only reZoom(30) high, just the headers. The controls of the selected tab
        ' sit on the form below it, not inside the pages.
        TabControl1.SetBounds(0, 0, ClientSize.Width, reZoom(30))
        TabControl1.Visible = True
        ' Out-of-range tabs are reset in the shared variable itself. A tab 6 asked for with the
        ' five non-CAT tabs becomes 0 there.
        If busFormDialogTab < 0 Or busFormDialogTab > tabNames.Length - 1 Then busFormDialogTab = 0
        ' Setting SelectedIndex raises the TabControl's SelectedIndexChanged event. The test
        ' avoids raising it when the tab is already selected.
        If TabControl1.SelectedIndex <> busFormDialogTab Then TabControl1.SelectedIndex = busFormDialogTab
        ' The strip is kept above the controls that the layout places on the form.
        TabControl1.BringToFront()
    End Sub

End Class
