' Drives a multi-purpose dialog whose meaning changes with the string in subDialog, and with
' busFormDialogName at the tab level, so the same buttons, boxes and lists serve filters,
' settings, TM, glossary, MT and other screens. When the user leaves a tab, the matching build
' routine copies that tab's controls into shared globals. Only then is subDialog switched and
' reDrawBusForm called to lay out the new screen. The shared blockEvents flag is raised whenever
' code writes to controls, so that their change handlers ignore those writes. Closing the form is
' vetoed while doNotCloseForm is True, and each button handler clears it first and sets it again
' where the form must stay open.
Imports System.Windows.Forms

Partial Public Class busForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Button3 As Button
    Friend WithEvents ComboBox4 As ComboBox

    ''' <summary>
    ''' Latch for ListView1_MouseMove, so the "only 4 items" warning shows once, and not on every
    ''' mouse move, until the checked count drops back below 5.
    ''' </summary>
    Dim wasResized As Boolean
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents Label6 As Label

    ''' <summary>
    ''' Saves the tab being left (lastBusFormTab) before its controls are rebuilt, maps the new tab
    ''' index to a subDialog name, and redraws; lastBusFormTab is only updated at the very end, so
    ''' the save step always sees the old tab.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControl1.SelectedIndexChanged
        ' Prevent a crash when the program tries to access disposed forms (typically after the application is closed)
        If Not TabControl1.Visible OrElse
           Not busFormShown OrElse
           blockEvents Then Exit Sub

        ' Setting controls during the redraw would otherwise fire this and other change handlers
        ' again.
        blockEvents = True

        ' The redraw reads this to know which tab to lay out.
        busFormDialogTab = TabControl1.SelectedIndex

        ' Do this only if needed, if some information entry was changed
        If busFormDialogName = "filter" Then
            ' When the current channel's file name holds "://", the filter dialog is pinned to tab
            ' 1; setting SelectedIndex re-enters this handler, which exits at once because
            ' blockEvents is True, and lastBusFormTab = -1 matches no Case below, so the next
            ' switch saves nothing.
            If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                busFormDialogTab = 1
                lastBusFormTab = -1
                blockEvents = True
                TabControl1.SelectedIndex = 1
                blockEvents = False
                Exit Sub
            End If

            ' Tabs 0 to 3 each have their own build routine that reads the controls of the tab
            ' being left into globals; any other value saves nothing.
            Select Case lastBusFormTab
                Case 0
                    buildFilterSetup()
                Case 1
                    buildConcordanceSetup()
                Case 2
                    buildSuspicious()
                Case 3
                    buildRedundants()
            End Select
        End If

        If busFormDialogName = "filter" Then
            Select Case TabControl1.SelectedIndex
                Case 0
                    subDialog = "filter"
                Case 1
                    subDialog = "concordance"
                Case 2
                    subDialog = "suspicious"
                Case 3
                    subDialog = "redundants"
            End Select
        End If

        If busFormDialogName = "settings" Then
            ' The settings dialog has two tab sets: when slot 3 of this channel's fnPtr row is 5
            ' there are up to eight tabs (0 to 7), otherwise five. Tab 7 has no entry in the save
            ' Select, so leaving it calls no build routine.
            If fnPtr(fileChannel, 3) = 5 Then
                Select Case lastBusFormTab
                    Case 0
                        buildCATgeneral()
                    Case 1
                        buildView()
                    Case 2
                        buildCATMT()
                    Case 3
                        buildCATTM()
                    Case 4
                        buildCATglo()
                    Case 5
                        buildCATqa()
                    Case 6
                        buildCatDictate()
                End Select

                Select Case TabControl1.SelectedIndex
                    Case 0
                        subDialog = "settings"
                    Case 1
                        subDialog = "view"
                    Case 2
                        subDialog = "catMT"
                    Case 3
                        subDialog = "catTM"
                    Case 4
                        subDialog = "catGlo"
                    Case 5
                        subDialog = "catQA"
                    Case 6
                        subDialog = "dictate"
                    Case 7
                        subDialog = "catAgents"
                End Select
            Else
                ' Second tab set: leaving tabs 2 to 4 stores the stopword, abbreviation or
                ' anonymize entries.
                Select Case lastBusFormTab
                    Case 0
                        buildSettings()
                    Case 1
                        buildView()
                    Case 2
                        buildStopWords()
                    Case 3
                        buildAbbreviations()
                    Case 4
                        buildAnonyms()
                End Select

                Select Case TabControl1.SelectedIndex
                    Case 0
                        subDialog = "settings"
                    Case 1
                        subDialog = "view"
                    Case 2
                        subDialog = "stopwords"
                    Case 3
                        subDialog = "abbreviations"
                    Case 4
                        subDialog = "anonymize"
                End Select
            End If
        End If

        blockEvents = False

        ' Lays out the controls for the subDialog chosen above; the form content depends entirely
        ' on that string.
        reDrawBusForm()

        blockEvents = False

        ' Kept for the next switch, so that the tab now shown is the one saved when the user
        ' leaves it.
        lastBusFormTab = TabControl1.SelectedIndex
    End Sub

    ''' <summary>
    ''' In "AIterminology", only an edit in a box whose name contains "1" (TextBox1) rebuilds the
    ''' prompt from TextBox1 and TextBox2 and shows it in TextBox3. For "view", "concordance" and
    ''' "filter", every keystroke stores the entries, so a later redraw keeps them.
    ''' </summary>
    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged, TextBox2.TextChanged, TextBox3.TextChanged
        If blockEvents Then Exit Sub

        Select Case subDialog
            Case "AIterminology"
                If CType(sender, TextBox).Name.IndexOf("1") > -1 Then
                    catClipText = TextBox1.Text
                    theGeneralPrompt = TextBox2.Text

                    setThisPrompt(False)

                    ' Writing TextBox3 would fire this handler again; the flag makes that call
                    ' exit at once.
                    blockEvents = True
                    TextBox3.Text = thisPrompt
                    blockEvents = False
                End If
            Case "view"
                buildView()
                Exit Sub
            Case "concordance"
                buildConcordanceSetup()
            Case "filter"
                buildFilterSetup()
        End Select
    End Sub

    ''' <summary>
    ''' TextBox1 holds the source-language list and TextBox2 the target-language one, matching the
    ''' languages used by the double-click resets.
    ''' </summary>
    Sub buildStopWords()
        iniSourceStopWords = TextBox1.Text
        iniTargetStopWords = TextBox2.Text
    End Sub

    ''' <summary>
    ''' Slot 0 holds the source abbreviations and slot 1 the target ones, from TextBox1 and
    ''' TextBox2.
    ''' </summary>
    Sub buildAbbreviations()
        iniAbbreviations(0) = TextBox1.Text
        iniAbbreviations(1) = TextBox2.Text
    End Sub

    ''' <summary>
    ''' Double-clicking TextBox1 offers to refill it with the defaults for the current file's source
    ''' language. langResources gets tempString in its second argument for stopwords, or in its
    ''' third for abbreviations, and whatever tempString holds afterwards is shown; a return of 1
    ''' from the message box means the user went ahead.
    ''' </summary>
    Private Sub TextBox1_DoubleClick(sender As Object, e As EventArgs) Handles TextBox1.DoubleClick
        Dim tempString As String = ""
        Dim tempLang As String

        If subDialog = "stopwords" Then
            If WfMessageBox("Reset to default stopwords?", 1, "+Tools") = 1 Then
                tempLang = flObject(fileChannel).bSourceLang
                langResources(tempLang, tempString, "")
                TextBox1.Text = tempString
            End If
        End If

        If subDialog = "abbreviations" Then
            If WfMessageBox("Reset to default abbreviations?", 1, "+Tools") = 1 Then
                tempLang = flObject(fileChannel).bSourceLang
                langResources(tempLang, "", tempString)
                TextBox1.Text = tempString
            End If
        End If

    End Sub

    ''' <summary>
    ''' Mirror of the TextBox1 reset, using the target language and TextBox2.
    ''' </summary>
    Private Sub TextBox2_DoubleClick(sender As Object, e As EventArgs) Handles TextBox2.DoubleClick
        Dim tempString As String = ""
        Dim tempLang As String

        If subDialog = "stopwords" Then
            If WfMessageBox("Reset stopwords to default?", 1, "+Tools") = 1 Then
                tempLang = flObject(fileChannel).bTargetLang
                langResources(tempLang, tempString, "")
                TextBox2.Text = tempString
            End If
        End If

        If subDialog = "abbreviations" Then
            If WfMessageBox("Reset abbreviations to default?", 1, "+Tools") = 1 Then
                tempLang = flObject(fileChannel).bTargetLang
                langResources(tempLang, "", tempString)
                TextBox2.Text = tempString
            End If
        End If

    End Sub

    ''' <summary>
    ''' Return or Escape, which close a list, are kept from the list's edit box: there Mono empties
    ''' the list's SelectedIndex and leaves its text, so a pick made from the keyboard was lost.
    ''' </summary>
    Private Sub ComboBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles ComboBox1.KeyPress, ComboBox2.KeyPress,
                                                                                   ComboBox3.KeyPress, ComboBox4.KeyPress, ComboBox5.KeyPress
        If e.KeyChar = ChrW(13) Or e.KeyChar = ChrW(27) Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Combo changes act by subDialog. In "catQA" they describe the chosen ComboBox1 option in
    ''' Label2. In "filter" and "concordance" they save the row and redraw it. In "view" they close
    ''' the form for a full UI reload.
    ''' </summary>
    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged, ComboBox2.SelectedIndexChanged,
                                                                                       ComboBox3.SelectedIndexChanged, ComboBox4.SelectedIndexChanged,
                                                                                       ComboBox5.SelectedIndexChanged
        If blockEvents Then Exit Sub

        Select Case subDialog
            Case "catQA"
                Select Case ComboBox1.SelectedIndex
                    Case 0
                        ' wReplace turns each "~" into w1310, so one string gives several lines in
                        ' the label.
                        Label2.Text = wReplace("Displays QA messages as they appear/disappear, when you edit the target segment.~" &
                                   "~This option is not available with the *unrecommended* Left/Right ""Table"" view. ""Bottom of target segment"" is used instead.", "~", w1310, 0, 0, 0)

                    Case 1
                        Label2.Text = wReplace("Similar to ""bottom of source segment"".", "~", w1310, 0, 0, 0)
                    Case 2
                        Label2.Text = "The sticky note requires you to pay attention to it, but is less obtrusive than warnings sent when committing a segment."
                    Case 3
                        Label2.Text = "With this option, you need to click ""OK"" to acknowledge QA messages. This can slow you down, but it's the safest way to apply QA."
                    Case 4
                        Label2.Text = "The cool approach for low-pressure jobs!"
                        ' Only option 4 dresses Label6 as an underlined blue link; the next block
                        ' undoes this for any other option.
                        Label6.Text = "More info on eye health for translators"
                        Label6.ForeColor = Color.Blue
                        Label6.Font = New Font(gridFontName, uiFont.Size, FontStyle.Underline)
                    Case Else
                        Label2.Text = ""
                End Select
                ' Restores Label6 to plain text, so the link look never outlasts option 4.
                If ComboBox1.SelectedIndex <> 4 Then
                    Label6.Text = ""
                    Label6.ForeColor = UItextColor
                    Label6.Font = gridFont
                End If

                Label2.TextAlign = ContentAlignment.BottomLeft

            Case "filter"
                buildFilterSetup()
                showTestFilter()
                reDrawBusForm()
                ' The list just picked keeps the focus, so its row can be finished from the keyboard.
                DirectCast(sender, Control).Focus()

            Case "view"
                ' A theme change, or on osType 1 or 2 a font size change, needs the whole UI
                ' rebuilt, so the view is stored, reLoadUI raised and the form closed;
                ' doNotCloseForm is cleared first, so Closing does not veto it.
                If ComboBox2.SelectedIndex <> currentTheme Then
                    buildView()
                    reLoadUI = True
                    doNotCloseForm = False
                    Close()
                End If
                If osType = 1 Or osType = 2 Then
                    If ComboBox1.SelectedIndex <> ptFontSize Then
                        buildView()
                        reLoadUI = True
                        doNotCloseForm = False
                        Close()
                    End If
                End If
            Case "CATconcordance"
                concordanceChoice = ComboBox1.SelectedIndex
                ' The keywords and options typed so far outlast the new layout, as in the filter.
                buildConcordanceSetup()
                reDrawBusForm()
        End Select
    End Sub

    ''' <summary>
    ''' Button3 does one job per subDialog. doNotCloseForm is cleared before the blockEvents check,
    ''' so any Close below succeeds unless a case sets it again.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim filterIndex As Integer
        Dim tempText As String = ""
        Dim tempString As String = ""

        doNotCloseForm = False

        If blockEvents Then Exit Sub

        Select Case subDialog

            Case "fixtags"

                ' The form closes with busformReturn at 5 so the caller can tell this exit apart
                ' from the others (1 for create, 6 for confirm).
                busformReturn = 5
                Close()


            Case "dictate"
                ' filterIndex starts at 0. IndexOf + 1 is 1 only when "en" starts the target
                ' language code: "en-US" gives 0 + 1 = 1 and keeps the English sample, while
                ' "fr-FR" gives -1 + 1 = 0 and picks the French one (filterIndex 1).
                If flObject(fileChannel).bTargetLang.IndexOf("en", 0, StringComparison.OrdinalIgnoreCase) + 1 <> 1 Then
                    WfMessageBox("A sample is given for French. You may need to adapt it to your language.", 0, "+Tools")
                    filterIndex = 1
                End If
                Select Case filterIndex
                    Case 0
                        ' Each "|"-separated entry is Key=word list, with commas between alternate
                        ' spoken forms that map to the same key.
                        allCommands = "Prompt=stop|NextSegment=next|PreviousSegment=previous|CloseSegment=close,closed|DeleteTarget=delete,deletes|CopySource=copy|Placeable=place,plaice|Tag=tag,tagged|"
                        allCommands &= "0=zero|1=one|2=two,to|3=three,tree|4=four,for|5=five|6=six,sex|7=seven|8=eight,height,ate,hate|9=nine|"
                        allCommands &= "comma=,|semicolon=;|"
                    Case 1
                        allCommands = "Prompt=stop|NextSegment=suivant|PreviousSegment=précédent|CloseSegment=fermer,fermé|DeleteTarget=supprimer,supprimé,supprimait|CopySource=source,sources|Placeable=place|Tag=tag,tague|"
                        allCommands &= "virgule=,|point-virgule=;|"
                        allCommands &= "0=zéro|1=un,hein|2=deux,d'eux|3=trois|4=quatre|5=cinq|6=six|7=sept,set,Sète|8=huit|9=neuf|A=alpha,alfa|B=beta|C=charlie,charly|D=delta,|" &
                            "E=echo|F=foxtrot,fox-trot|G=golf,golfe|I=India|J=Juliet,juliette|K=kilo|l=lima|M=mike|N=november|O=Oscar|P=papa|Q=quebec|R=romeo|S=sierra|T=tango|" &
                            "U=uniform|V=victor|W=whisky|X=x-ray,xray|Z=zulu,zoulou"
                End Select
                reDrawBusForm()

            Case "settings"
                ' Switching to another setup file drops everything tied to the open file: the
                ' binary file is closed, block strings, the filter builder and cache slots 0 to 5
                ' are cleared, and channel and tab go back to 0 before loadConfig reads the new
                ' file.
                tempText = My.Forms.Solnorix.browseOpenFile("All +Tools setup|*.ini;|All files|*.*", "txt", "")

                If fileExists(tempText, False) Then
                    iniPathFile = tempText

                    closeBinaryFile()
                    My.Forms.Solnorix.resetsingleBlock()

                    singleBlock = ""
                    singleBlockPtr = ""

                    strBuildFilter = New Text.StringBuilder("")

                    For filterIndex = 0 To 5
                        dataBlockCache(filterIndex) = ""
                    Next

                    dataBlock = ""

                    fileChannel = 0
                    currentTab = 0

                    My.Forms.Solnorix.loadConfig()
                    Close()

                End If

            Case "createTM", "createGLO"

                buildCreate()

                doNotCloseForm = False
                ' Set before closing so the create work can run after the form is gone;
                ' busformReturn 1 marks this exit.
                timerFunctionNumber = -17

                busformReturn = 1
                Close()

            Case "catMT"
                doNotCloseForm = True

                ' A row must be selected; its index becomes mtChannel, and any index outside 0 to
                ' 20 falls back to 0.
                If ListView1.SelectedItems.Count < 1 Then
                    WfMessageBox("Please select a line to customize.", 0, "+Tools")
                    Exit Sub
                End If

                mtChannel = ListView1.SelectedItems(0).Index
                If mtChannel < 0 Or mtChannel > 20 Then mtChannel = 0

                ' showFilterTest and the redraw rebuild the list, so the row is kept in
                ' thisListLine and selected again afterwards, with blockEvents up so the
                ' reselection fires no handler.
                thisListLine = mtChannel
                showFilterTest("setupMT")
                filterDialog = ""
                reDrawBusForm()

                blockEvents = True
                mtChannel = thisListLine
                If thisListLine > -1 And thisListLine < ListView1.Items.Count Then ListView1.Items(thisListLine).Selected = True
                ListView1.Select()
                doNotCloseForm = True
                blockEvents = False

            Case "catAgents"
                doNotCloseForm = True

                If ListView1.SelectedItems.Count < 1 Then
                    WfMessageBox("Please select a line to customize.", 0, "+Tools")
                    Exit Sub
                End If

                agChannel = ListView1.SelectedItems(0).Index
                thisListLine = agChannel
                ' The agent is its engine line (the row's Tag), set up as Customize... in catMT does.
                mtChannel = CInt(ListView1.SelectedItems(0).Tag)
                showFilterTest("setupMT")
                filterDialog = ""
                blockEvents = False
                reDrawBusForm()

                blockEvents = True
                agChannel = thisListLine
                If thisListLine > -1 And thisListLine < ListView1.Items.Count Then ListView1.Items(thisListLine).Selected = True
                ListView1.Select()
                doNotCloseForm = True
                blockEvents = False

            Case "anonymize"
                tempText = My.Forms.Solnorix.browseOpenFile("TM files|*.txt;*.tmx|All files|*.*", "txt", "")
                ' A path of three or more characters counts as a choice; only the first 4096
                ' characters of the file are shown (wMid starts at 1).
                If tempText.Length > 2 Then
                    fileOfAnonymous = tempText
                    readFileIntoString(fileOfAnonymous, tempString, "")
                    TextBox1.Text = wMid(tempString, 1, 4096)
                End If

            Case "find"
                buildFindReplace()
                busFormDialogName = "find"

                showFilterTest("find")

                ' Find and replace text are stored per file channel, so each open file keeps its
                ' own.
                TextBox1.Text = FR_FindText(fileChannel)
                TextBox2.Text = FR_ReplaceText(fileChannel)

            Case "suspicious"
                ' Restores the suspicious-segment thresholds to these fixed values; the redraw
                ' shows them in the controls.
                suspiciousMinimax = "5,2000"
                suspiciousSymbolRatioValue = 50
                suspiciousStopWordRatio = 15
                suspiciousLengthRatioValue = 50

                reDrawBusForm()


            Case "confirm"
                busformReturn = 6
                Close()


            Case "wfserver"
                ' The command number comes from TextBox1 and must be 1 to 99; in TextBox2, each
                ' "<TAB>" is replaced by w09 before posting.
                filterIndex = wIntVal(TextBox1.Text)
                tempString = wReplace(TextBox2.Text, "<TAB>", w09, 0, 0, 0)
                If filterIndex < 1 Or filterIndex > 99 Then
                    WfMessageBox("Please provide a valid command number", 0, "+Tools")
                    Exit Sub
                End If

                tempText = postCommandWFR(filterIndex, tempString)

                filterIndex = ClientSize.Width - 20
                ' The results area starts 6 zoomed pixels below Button3: Label2 gets the status
                ' line, and TextBox3 starts 30 zoomed pixels lower and stretches to 58 zoomed
                ' pixels above the bottom.
                filterIndex = Button3.Top + Button3.Height + reZoom(6)
                If tempText.Length > 0 Then tempText = wReplace(tempText, w13, w1310, 0, 0, 0)

                tempString = "Command status (error code): " & cmdStatus
                If tempText.Length > 0 Then tempString &= "     Returned data: " & tempText.Length & " characters"

                setCtrl(Label2, filterIndex + 2, -10, ClientSize.Width - reZoom(20), -19,
                        tempString, "", -1)
                filterIndex = filterIndex + reZoom(30)
                setCtrl(TextBox3, filterIndex + 2, -10, ClientSize.Width - reZoom(20), ClientSize.Height - filterIndex - reZoom(58),
                        tempText, "", -1)
                TextBox3.Multiline = True
                TextBox3.WordWrap = False
                TextBox3.ScrollBars = ScrollBars.Both
                TextBox3.BackColor = Color.LightYellow
                TextBox3.Font = New Font(gridFontName, uiFont.Size * 0.9)

                ' Line breaks in slot 21 become a " ⮠  " marker, so the text fits one label line,
                ' cut to 120 characters.
                tmTUs(21) = wReplace(tmTUs(21), w13, " ⮠  ", 0, 0, 0)
                tmTUs(21) = wReplace(tmTUs(21), w10, "", 0, 0, 0)

                setCtrl(Label3, Button1.Top + 2, -10, ClientSize.Width - reZoom(120), -19,
                        wMid(tmTUs(21), 1, 120), "", -1)

                ' The form stays open so the results can be read; Exit Sub skips the rest.
                doNotCloseForm = True
                Label3.ForeColor = BackColor
                Exit Sub

            Case "catTM"
                tempString = My.Forms.Solnorix.browseOpenFile("WFC TM files|*.txt;*.tmx|All files|*.*", "txt", catTMfile)

                ' browseOpenFile can return Nothing here; it is turned into "" so the Length tests
                ' below work.
                If tempString Is Nothing Then tempString = ""

                blockEvents = False

                If tempString.Length > 0 Then
                    ' A file whose type is not 2 gets a warning; answering 6 cancels, any other
                    ' answer goes on.
                    If thisFileType(tempString) <> 2 Then
                        If WfMessageBox("This does not look like a Solnorix TM file.~~Cancel this operation?", 4, "+Tools") = 6 Then
                            Exit Sub
                        End If
                    End If

                    filterIndex = tempString.IndexOf(".tmx", 0, StringComparison.OrdinalIgnoreCase)
                    Dim savedChannel As Integer = fileChannel
                    ' Taken as TMX only when ".tmx" lies in the last five characters: "a.tmx"
                    ' (length 5) has index 1, which is more than -1, while "x.tmx.txt" (length 9)
                    ' has index 1, which is not more than 3. The converted TXT path is then read
                    ' from fileName(9, 0).
                    If filterIndex > -1 And filterIndex > tempString.Length - 6 Then
                        flObject(22).bSourceLang = flObject(fileChannel).bSourceLang
                        flObject(22).bTargetLang = flObject(fileChannel).bTargetLang
                        ' Conversion runs on channel 22 with the current file's languages; the
                        ' original channel is saved and restored afterwards, on both paths.
                        fileChannel = 22
                        makeShortLang()
                        fileName(fileChannel, 0) = makeFileName(tempString)
                        fnPtr(fileChannel, 5) = 1
                        fnPtr(fileChannel, 6) = 0
                        fnPtr(fileChannel, 3) = 3

                        openBinaryFile(False)
                        theJob = 9
                        My.Forms.Solnorix.processFile("Converting TMX to TXT")
                        tempString = fileName(9, 0)
                    End If
                    fileChannel = savedChannel

                    If tempString.Length > 0 Then
                        catTMfile = tempString
                        userUsesTM = True
                    End If

                    blockEvents = False
                    ' Clearing the first index slot before openTMloadIndex makes the new TM's
                    ' index load afresh.
                    thisTMindex(0) = ""
                    openTMloadIndex()
                Else
                    ' Choosing no file while a TM is set offers to turn the TM off instead.
                    If fileExists(catTMfile, False) Then
                        If WfMessageBox("Disable this TM?", 4, "+Tools") = 6 Then
                            catTMfile = ""
                            userUsesTM = False
                        End If
                    End If
                End If

                ' Comes back to the TM tab (3) of settings, whatever path was taken above.
                busFormDialogName = "settings"
                busFormDialogTab = 3
                reDrawBusForm()
                doNotCloseForm = True
                BringToFront()

            Case "AIterminology"
                catClipText = TextBox1.Text

                ' Each reset is asked about separately, and a 6 answer empties that part before
                ' setThisPrompt(True) rebuilds the prompt.
                If WfMessageBox("Reset the generic prompt?", 4, "+Tools") = 6 Then theGeneralPrompt = ""
                If WfMessageBox("Reset the context?", 4, "+Tools") = 6 Then theContext = ""

                setThisPrompt(True)

                ' Both boxes are written with events blocked, so TextBox_TextChanged does not
                ' rebuild the prompt again.
                blockEvents = True
                TextBox2.Text = theGeneralPrompt
                TextBox3.Text = thisPrompt
                blockEvents = False

                Exit Sub

        End Select
    End Sub

    ''' <summary>
    ''' Button4, like Button3, acts by subDialog and clears doNotCloseForm before checking
    ''' blockEvents.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Dim tempInt As Integer
        Dim tempString As String = ""

        doNotCloseForm = False

        If blockEvents Then Exit Sub

        Select Case subDialog

            Case "WfMessageBox"
                ' Any failure to open the help link is swallowed, so the message box stays usable.
                Try
                    openProcess(msgBoxHelpLink)
                Catch ex As Exception

                End Try

            Case "catTM"
                ' Turns this form into the "createTM" screen with the tabs hidden; catGlo below
                ' does the same with slot 6 of channel 22 set to 1.
                fnPtr(22, 5) = 0
                busFormDialogName = "createTM"
                subDialog = ""
                TabControl1.Visible = False
                reDrawBusForm()
            Case "settings"
                tempString = My.Forms.Solnorix.saveFileAs(applicationDir, "+Tools settings file|*.ini")
                If tempString.Length > 0 Then
                    ' ".ini" is added only when it appears nowhere in the name, in any case: "my"
                    ' becomes "my.ini", while "my.INI" is left as it is.
                    If tempString.IndexOf(".ini", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then tempString &= ".ini"
                    iniPathFile = tempString

                    ' buildSettings and saveConfig run with fileChannel put back afterwards, so
                    ' the open file's channel survives the save.
                    tempInt = fileChannel
                    buildSettings()
                    My.Forms.Solnorix.saveConfig()
                    fileChannel = tempInt
                    reDrawBusForm()
                End If

            Case "CATconcordance"
                theGeneralPrompt = ""
                setThisPrompt(False)
                reDrawBusForm()

            Case "???settings"
                If fnPtr(fileChannel, 3) = 5 Then
                    showFilterTest("setupGlo")
                    reDrawBusForm()
                    blockEvents = False
                End If

            Case "catGlo"
                fnPtr(22, 5) = 0
                fnPtr(22, 6) = 1
                busFormDialogName = "createGLO"
                subDialog = ""
                TabControl1.Visible = False
                reDrawBusForm()

            Case "catMT"
                ' A return of 1 confirms; resetMT("") resets the engine list and saveConfig stores
                ' it at once. The form stays open.
                If WfMessageBox("Reset all TM engines definitions?~~The API keys are preserved.", 1, "+Tools") = 1 Then
                    resetMT("")
                    My.Forms.Solnorix.saveConfig()
                End If
                reDrawBusForm()
                blockEvents = False
                doNotCloseForm = True
                Exit Sub

            ' Slot 10 holds the expression under test. The tooltip appears when slot 12 differs
            ' from TextBox2, pointing the user to the right-click swap.
            Case "filter"
                ' The operator and the operand under test go into slot 10 before
                ' showFilterTest("test") runs them.
                filterOffset = 10
                filterOperator(filterOffset) = ComboBox4.SelectedIndex
                filterOperande(filterOffset) = TextBox2.Text

                showFilterTest("test")

                If filterOperande(filterOffset + 2) <> TextBox2.Text Then
                    busTool.SetToolTip(TextBox2, "Right-Click to paste the last expression you tested.")
                    Refresh()
                End If

        End Select
    End Sub

    ''' <summary>
    ''' A right-click in the filter dialog swaps the box between two stored expressions: TextBox1
    ''' uses slots 0 and 2, and TextBox2 slots 10 and 12. When the box shows slot 12 it gets slot
    ''' 10, otherwise slot 12, so repeated clicks toggle.
    ''' </summary>
    Private Sub TextBox_MouseDown(sender As Object, e As MouseEventArgs) Handles TextBox1.MouseDown, TextBox2.MouseDown
        Dim tBox As TextBox = CType(sender, TextBox)
        Dim offSet As Integer = 0

        Select Case subDialog
            Case "filter"
                If e.Button = MouseButtons.Right Then
                    If tBox.Name.IndexOf("2") > -1 Then offSet = 10
                    ' Blocks TextBox_TextChanged, so the swap is not stored back through
                    ' buildFilterSetup while it happens.
                    blockEvents = True
                    If tBox.Text = filterOperande(offSet + 2) Then
                        tBox.Text = filterOperande(offSet)
                    Else
                        tBox.Text = filterOperande(offSet + 2)
                    End If

                    ' Don't show the "cut, copy...paste" menu
                    tBox.ContextMenu = New ContextMenu
                    blockEvents = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs on mouse move over the list rather than on checking, in "languagesTMX" only. Five or
    ''' more checked items warn once and set the latch; the latch clears when the count drops below
    ''' 5.
    ''' </summary>
    Private Sub ListView1_MouseMove(sender As Object, e As MouseEventArgs) Handles ListView1.MouseMove
        If subDialog = "languagesTMX" Then
            If wasResized Then
                If ListView1.CheckedItems.Count < 5 Then wasResized = False
            Else
                If ListView1.CheckedItems.Count > 4 Then
                    WfMessageBox("Please check only 4 (four) items", 0, "+Tools")
                    wasResized = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The position is kept in busFormX and busFormY even when the close is then vetoed by
    ''' doNotCloseForm.
    ''' </summary>
    Private Sub busForm_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        currentFormFocus = ""
        busFormX = Me.Left
        busFormY = Me.Top

        If doNotCloseForm Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' In "catGlo", hovering Button3, Button4 or Button5 explains that button in Label2, and
    ''' Button_MouseLeave clears it again.
    ''' </summary>
    Private Sub Button3_MouseEnter(sender As Object, e As EventArgs) Handles Button3.MouseEnter
        Select Case subDialog
            Case "catGlo"
                Label2.Text = "This mission-critical glossary can be imposed by the client, as highly specialized jargon. It's usually sent as a terminology list, a few hundred terms at most. " &
                              "Right-click the button to simply copy-paste terms, or click to open a file on disk."
        End Select
    End Sub

    Private Sub Button4_MouseEnter(sender As Object, e As EventArgs) Handles Button4.MouseEnter
        Select Case subDialog
            Case "catGlo"
                Label2.Text = "Create a new, empty glossary as a file on your disk."
        End Select
    End Sub


    Private Sub Button5_MouseEnter(sender As Object, e As EventArgs) Handles Button5.MouseEnter
        Select Case subDialog
            Case "catGlo"
                Label2.Text = "This glossary is owned and managed by the translator. It's not used for QA. It can be large in size, although one should remember that a glossary " &
                              "is not a dictionary, and if considered as such, can clog the tool and exhaust resources."
        End Select
    End Sub

    ''' <summary>
    ''' Clears the hover text only in "catGlo", the one subDialog where the MouseEnter handlers
    ''' write it.
    ''' </summary>
    Private Sub Button_MouseLeave(sender As Object, e As EventArgs) Handles _
        Button1.MouseLeave, Button2.MouseLeave, Button3.MouseLeave, Button4.MouseLeave, Button5.MouseLeave

        Select Case subDialog
            Case "catGlo" : Label2.Text = ""
        End Select
    End Sub

End Class
