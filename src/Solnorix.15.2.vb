' Handles keyboard commands for the grid editor and a few helpers for segment filling, preview and
' UI visibility. DGV_KeyDown first checks Escape as a request to cancel a running operation, then
' sends unmodified keys and Ctrl/Alt combinations down separate branches. Inside each branch,
' behaviour depends on whether fnPtr(fileChannel, 3) is 5 and whether a filter is applied. Long
' runs are set up by setting autoMode or theJob before calling loopAllSegments or
' processEntireFile, and most loop runs reset autoMode to 0 afterwards. warnBeforeSaving reuses
' DGV_KeyDown by sending it a synthetic Ctrl+Q, and preFillTarget picks TM or MT text through
' makeTargetSegment.
Imports System.Threading
Imports System.IO
Imports System.Text
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Called by the grid and also directly with a synthetic KeyEventArgs, so every decision reads
    ''' e.KeyCode and the e.Control/e.Alt/e.Shift flags. Paths that jump to exitKeyDown or fall
    ''' through clear blockEvents and vbBusy, but the Exit Sub paths leave both flags as they were.
    ''' </summary>
    Public Sub DGV_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles DGV.KeyDown
        Dim tSize As Integer
        ' Escape first acts as a cancel request, but only while autoMode is 1 or theJob is above 0
        ' and neither Ctrl nor Alt is held. If the user declines, the key falls through to the
        ' ordinary Escape case further down.
        If e.KeyCode = Keys.Escape Then
            If autoMode = 1 Or theJob > 0 Then
                If Not e.Control And Not e.Alt Then
                    If WfMessageBox("Cancel the operation?", vbOKCancel, "+Tools") = vbOK Then
                        ' busformReturn and isEscape are the only signals left for the running
                        ' operation; the handler returns at once without touching any other state.
                        busformReturn = vbCancel
                        isEscape = True
                        Exit Sub
                    End If
                End If
            End If
        End If
        ' All three flags must be true to drop the key, and exiting here bypasses exitKeyDown, so
        ' vbBusy and blockEvents stay set.
        If vbBusy And blockEvents And isPcom Then Exit Sub
        ' While the web target is visible, the grid swallows every key except Ctrl+S and moves
        ' focus with setActiveControl(False), so saving still works from the browser.
        If WebBrowserTarget.Visible Then
            If Not (e.KeyCode = Keys.S And e.Control) Then
                e.Handled = True
                setActiveControl(False)
                Exit Sub
            End If
        End If
        Dim theValue As String = ""
        ' Several checks below look t up in space-padded lists; the padding stops a partial match,
        ' e.g. t = 38 finds " 38 " in " 33 34 38 40 ", while 3 would not match " 33 ".
        Dim t As Integer = e.KeyCode
        If gridLabelTestSize.Visible Then gridLabelTestSize.Visible = False
        ' Shift alone still counts as unmodified here; the Else branch takes any key pressed with
        ' Ctrl or Alt.
        If Not e.Control And Not e.Alt Then
            Select Case t
                ' autoMode 1 during loopAllSegments is also the state that lets Escape offer
                ' cancellation at the top of this handler.
                Case Keys.F9 '120 F9 QA
                    If fnPtr(fileChannel, 3) = 5 Then
                        autoMode = 1
                        loopAllSegments()
                        autoMode = 0
                    Else
                    End If
                ' When fnPtr(fileChannel, 3) is 5, F2 does nothing in this Select and goes on to
                ' the checks below.
                Case Keys.F2 '113 F2 inline edit
                    If fnPtr(fileChannel, 3) = 5 Then
                    Else
                        changeColumns()
                        e.SuppressKeyPress = True
                        GoTo exitKeyDown
                    End If
                ' With a filter applied, the count comes from linesInsingleBlock. Otherwise theJob
                ' 1 runs a full pass, the file is reopened and redrawn, and fnPtr(fileChannel, 7)
                ' is reported; "{0:#,##0}" shows 12345 as "12,345".
                Case Keys.F5 '116 F5 count lines
                    If fnPtr(fileChannel, 3) = 5 Then
                    Else
                        If FilterIsApplied(fileChannel) Then
                            WfMessageBox(String.Format("{0:#,##0}", linesInsingleBlock) & " lines.", vbOKOnly, "+Tools")
                        Else
                            theJob = 1
                            processEntireFile("Counting units")
                            theValue = " lines found.~~Note: Some lines may be left uncounted (malformed, or with a different language pair)."
                            theValue &= "~~For a more thorough line count, run a ""blank"" Settings > Reorganization, without checking any option."
                            openBinaryFile(False)
                            displayEditorPage(False, False)
                            WfMessageBox("Approximately " & String.Format("{0:#,##0}", fnPtr(fileChannel, 7)) & theValue, vbOKOnly, "+Tools")
                        End If
                    End If
                    ' Both F5 outcomes suppress the key and leave, so the grid never handles F5
                    ' itself.
                    e.SuppressKeyPress = True
                    GoTo exitKeyDown
                ' F4, F8 and F1 have no GoTo, so after their action they still pass through the
                ' navigation and Select checks below.
                Case Keys.F4 '115 F4
                    openSettingsDialog()
                Case Keys.F8 'F8 119 Settings > tab
                    e.SuppressKeyPress = True
                    ' blockEvents is cleared before the button's mouse-up handler is called with a
                    ' synthetic left-button event at position 0,0.
                    blockEvents = False
                    Button1_MouseUp(DGV, New System.Windows.Forms.MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
                Case Keys.F1
                    showFilterTest("about")
                    e.SuppressKeyPress = True
            End Select
            ' Page and arrow keys scroll through this program's own routines instead of the
            ' grid's, and SuppressKeyPress keeps the key from being handled again.
            If " 33 34 38 40 ".IndexOf(" " & t & " ") > -1 Then
                Select Case t
                    Case Keys.PageUp '33 Page/up
                        scrollLargeUp()
                    Case Keys.PageDown '34 Page/down
                        scrollLargeDown()
                    Case Keys.Up '38 arrow up
                        scrollSmallUp(False)
                    Case Keys.Down '40 arrow down
                        scrollSmallDown()
                End Select
                isGridKeyDown = True
                blockEvents = False
                e.SuppressKeyPress = True
            Else
                ' Space selects a line only while a filter is applied; otherwise it reaches the
                ' Select below.
                If FilterIsApplied(fileChannel) = 1 Then
                    If t = Keys.Space Then ' 32 Select
                        selectLine()
                        e.SuppressKeyPress = True
                        GoTo exitKeyDown
                    End If
                End If
                Select Case t
                    Case Keys.Insert '45 insert
                        ' A dialog whose title starts with "INPUT" returns its answer through
                        ' inputBoxDefault. Clearing it first means a cancelled or empty answer
                        ' inserts nothing.
                        inputBoxDefault = ""
                        WfMessageBox("Source content" & w1310 & "Other fields will be editable after entry creation", vbOKCancel, "INPUTNew entry")
                        theValue = inputBoxDefault
                        If theValue.Length > 0 Then insertNewLine(theValue)
                        e.SuppressKeyPress = True
                    Case Keys.Delete '46 del
                        deleteLine()
                        e.SuppressKeyPress = True
                    ' Reached when no operation was running, or the user declined to cancel it in
                    ' the prompt at the top.
                    Case Keys.Escape '27 esc
                        e.SuppressKeyPress = True
                        blockEvents = False
                        showSearchBar(False)
                        searchBox.Visible = False
                        DGV.Refresh()
                    Case Else
                        ' Other keys do nothing while the tab's bStatus is 0, and t = 13 is the
                        ' Enter key.
                        If flObject(fileChannel).bStatus = 0 Then GoTo exitKeyDown
                        If t = Keys.Delete Then deleteLine()
                        If t = 13 Then
                            ' Enter during a cell edit returns at once and skips exitKeyDown.
                            If dgvCellEditing Then Exit Sub
                            e.SuppressKeyPress = True
                            blockEvents = False
                            ' After a 10 ms wait, dgvCellEditing is checked again: if it became
                            ' set meanwhile, the flag is cleared instead of opening a second edit.
                            waitMilliSeconds(10, False)
                            If dgvCellEditing Then
                                dgvCellEditing = 0
                            Else
                                enterCellEdit()
                            End If
                            blockEvents = True
                            dgvKeyPressed = True
                            GoTo exitKeyDown
                        End If
                        If dgvRowCount < 1 Then GoTo exitKeyDown
                End Select
            End If
        Else
            ' From here each combination is tested by its own If, so one key event can trigger
            ' more than one of these blocks when the tests overlap.
            If t = Keys.W And e.Control And Not e.Alt And Not e.Shift Then
                closeTab(fileChannel, "")
            End If
            If t = Keys.F3 And e.Control And Not e.Alt And Not e.Shift Then
                If WfMessageBox("Commit all segments to the current TM, if they don't exist there yet?", vbOKCancel, "+Tools") = vbOK Then
                    autoMode = 3
                    loopAllSegments()
                    autoMode = 0
                End If
            End If
            If t = Keys.T And e.Control And Not e.Alt Then
                ' At most five tabs exist; e.g. with nbrTabs 4, the count becomes 5 and
                ' fileChannel switches to the new tab before it is drawn; at 5 the request is
                ' refused.
                If nbrTabs < 5 Then
                    nbrTabs += 1
                    fileChannel = nbrTabs
                    drawTabs()
                    redrawEditor()
                Else
                    WfMessageBox("Impossible to create more tabs.", vbOKOnly, "+Tools")
                End If
            End If
            ' Runs the same autoMode 1 pass as F9, only when fnPtr(fileChannel, 3) is 5.
            If t = Keys.Down And e.Control And e.Alt Then
                If fnPtr(fileChannel, 3) = 5 Then
                    e.SuppressKeyPress = True
                    autoMode = 1
                    blockEvents = False
                    loopAllSegments()
                    autoMode = 0
                    GoTo exitKeyDown
                End If
            End If
            If " 35 36 ".IndexOf(" " & t & " ") > -1 And e.Control Then
                Select Case t
                    Case Keys.End '35 end
                        scrollToEnd(False)
                    Case Keys.Home '36 home
                        scrollToStart()
                End Select
                e.SuppressKeyPress = True
                GoTo exitKeyDown
            End If
            If isDebugger Then
                If t = Keys.D And (e.Control Or e.Alt) Then
                    muteDebug = Not muteDebug
                    WfMessageBox("Muting debug " & muteDebug.ToString, vbOKOnly, "+Tools")
                End If
            End If
            ' In the non-5 case, a cancelled dialog or an empty findConc stops before typeOfFilter
            ' is set to 2, so the current filter type is kept.
            If t = Keys.C And e.Control And e.Alt Then
                e.SuppressKeyPress = True
                blockEvents = False
                If fnPtr(fileChannel, 3) = 5 Then
                    runCatConcordance()
                Else
                    showBusForm("concordance")
                    If busformReturn = vbCancel Or findConc(fileChannel).Length < 1 Then GoTo exitKeyDown
                    typeOfFilter(fileChannel) = 2
                    applyFilterOnFile()
                End If
                GoTo exitKeyDown
            End If
            If t = Keys.Delete Then
                If e.Alt And Not e.Control And Not e.Shift Then
                    If WfMessageBox("Delete this cell, replace it with the cell in the next line, shifting all next (lower) cells one position up?", vbYesNo, "+Tools") = vbYes Then
                        ' The second argument tells shiftCellUpDown whether the current column,
                        ' fnPtr(fileChannel, 1), is the source column.
                        shiftCellUpDown(1, fnPtr(fileChannel, 1) = gridSourceIdx)
                    End If
                End If
            End If
            ' Quitting is tied to osType: Alt+Q works only when osType is 1, and Alt+F4 only when
            ' it is not.
            If t = Keys.Q And e.Alt And Not e.Control Then
                If osType = 1 Then quitApplication()
            End If
            If t = Keys.F4 And e.Alt And Not e.Control Then
                If Not osType = 1 Then quitApplication()
            End If
            If t = Keys.O And e.Control And Not WebBrowserTarget.Visible Then
                iconBrowse_Click(DGV, EventArgs.Empty)
                e.SuppressKeyPress = True
                GoTo exitKeyDown
            End If
            If t = Keys.F And e.Control Then
                Call showSearchBar(True)
                Me.ActiveControl = searchBox
                e.SuppressKeyPress = True
                GoTo exitKeyDown
            End If
            If t = Keys.H And e.Control Then
                ' busFormDialogName is set before the icon handler runs so that handler opens the
                ' replace dialog.
                busFormDialogName = "REPLACE"
                Call searchReplaceIcon_Click(DGV, EventArgs.Empty)
            End If
            ' Ctrl+Up, Ctrl+Down, Ctrl+P and Ctrl+R are passed on unchanged to the search box
            ' handler, except Ctrl+R while a filter is applied outside mode 5.
            If " 38 40 80 82 ".IndexOf(" " & t & " ") > -1 And e.Control And Not e.Alt And Not (t = Keys.R And FilterIsApplied(fileChannel) = 1 And Not fnPtr(fileChannel, 3) = 5) Then
                e.SuppressKeyPress = True
                searchBox_KeyUp(DGV, e)
                GoTo exitKeyDown
            End If
            If e.KeyCode = Keys.E And e.Control Then
                If WfMessageBox("Open this file in the OS' default text editor?~~Once in the editor, to unlock the file on disk, close +Tools, or select another tab", vbOKCancel, "You pressed " & ctrlKey & "+E") = vbOK Then
                    openProcess(fileName(fileChannel, 0))
                End If
            End If
            ' These commands run only when fnPtr(fileChannel, 3) is 5; the Else branch holds the
            ' other modes' Ctrl commands.
            If fnPtr(fileChannel, 3) = 5 Then
                ' Alt+Down toggles editing: it clears dgvCellEditing if it is set, otherwise it
                ' stops Timer1 and opens the cell editor.
                If t = Keys.Down And e.Alt And Not e.Control Then
                    If dgvCellEditing Then
                        dgvCellEditing = 0
                    Else
                        If fnPtr(fileChannel, 3) = 5 Then
                            Timer1.Stop()
                            timerIsStarted = False
                            e.SuppressKeyPress = True
                            blockEvents = False
                            enterCellEdit()
                            GoTo exitKeyDown
                        End If
                    End If
                End If
                ' Alt+Up moves one row up, stops Timer1, and turns every MTstatus entry among
                ' indexes 0 to 19 that equals 4 into 2 before opening the editor.
                If t = Keys.Up And e.Alt And Not e.Control Then
                    If fnPtr(fileChannel, 3) = 5 Then
                        e.SuppressKeyPress = True
                        blockEvents = False
                        Timer1.Stop()
                        timerIsStarted = False
                        scrollSmallUp(False)
                        Dim ii As Integer
                        For ii = 0 To 19
                            If MTstatus(ii) = 4 Then MTstatus(ii) = 2
                        Next
                        enterCellEdit()
                        GoTo exitKeyDown
                    End If
                End If
                ' Ctrl+Q closes any open QAform and clears the results: qaID becomes 0 and ReDim
                ' gives QAreturns 5001 empty slots. warnBeforeSaving calls this block and reads
                ' qaID afterwards.
                If t = Keys.Q And e.Control And Not e.Alt Then
                    If QAform.IsHandleCreated Then
                        QAform.Close()
                        QAform.Dispose()
                    End If
                    qaID = 0
                    ReDim QAreturns(5000)
                    autoMode = 6
                    loopAllSegments()
                    If qaID > 0 Then
                        autoMode = 6
                        QAformRefresh()
                        blockEvents = False
                    Else
                        ' The message depends on qaOnlyTags, which warnBeforeSaving sets to True
                        ' only around its synthetic Ctrl+Q.
                        If Not qaOnlyTags Then _
                            WfMessageBox("There were no QA errors.", vbOKOnly, "+Tools") _
                        Else _
                            WfMessageBox("There were no QA errors.~~The document will be saved as translated.", vbOKOnly, "+Tools")
                    End If
                    autoMode = 0
                Else
                    ' Ctrl+S first saves a dirty block, and justPreview becomes True unless
                    ' propList(257) is "X".
                    If t = Keys.S And e.Control Then
                        If catBlockIsDirty > 0 Then saveBlockIfneeded(True)
                        If Not propList(257) = "X" Then justPreview = True
                        HideModeless()
                        ' The Like pattern matches any text with a digit 1 to 9 followed by a
                        ' hyphen, e.g. "a3-b" matches but "a0-b" does not, and saving is refused.
                        If thisEntryXlfIdx Like "*[1-9]-*" Then
                            WfMessageBox("This is not possible: the original DOCX file cannot be found.", vbOKOnly, "+Tools")
                            GoTo exitKeyDown
                        Else
                            ' warnBeforeSaving returns False when the user skips the tag check or
                            ' the check finds no errors, and only then does the save run.
                            If Not warnBeforeSaving() Then
                                modelessFormRunning = 1025
                                showProgressBar("Saving translated file")

                                If osType = 0 Then
                                    statusPrefix = "The document has been saved as translated file. Click here to open it in Ms-Word. "
                                End If
                                updateStatusBar()
                                flashMessage(statusPrefix)
                            End If
                        End If
                        ' Both flags are reset on every Ctrl+S path so the next save starts from
                        ' the defaults.
                        justPreview = False
                        propList(257) = ""
                        GoTo exitKeyDown
                    Else
                        If t = Keys.F5 And e.Control Then
                            HideModeless()
                            showBusForm("getFuzzyThreshold")
                            If Not busformReturn = vbCancel Then
                                autoMode = 2
                                ' A threshold outside 50 to 100 is replaced by 100, e.g. 30
                                ' becomes 100 while 75 is kept.
                                If mtThreshold < 50 Or mtThreshold > 100 Then mtThreshold = 100
                                loopAllSegments()
                                autoMode = 0
                            End If
                        End If

                    End If
                End If
            Else
                If fnPtr(fileChannel, 5) = 0 Then
                    If t = Keys.I And e.Control Then
                        inputBoxDefault = ""
                        WfMessageBox("Source content" & w1310 & "Other fields will be editable after entry creation", vbOKCancel, "INPUTNew entry")
                        theValue = inputBoxDefault
                        If theValue.Length > 0 Then insertNewLine(theValue)
                        e.SuppressKeyPress = True
                        GoTo exitKeyDown
                    End If
                    If t = Keys.D And e.Control Then
                        deleteLine()
                        e.SuppressKeyPress = True
                        GoTo exitKeyDown
                    End If
                End If
                If t = Keys.Enter And e.Control Then
                    ' Free editing is skipped for file names containing "://".
                    If fileName(fileChannel, 0).IndexOf("://") = -1 Then
                        If Not fnPtr(fileChannel, 3) = 5 Then editCellFreehand()
                        e.SuppressKeyPress = True
                        blockEvents = False
                    End If
                End If

                If t = Keys.L And e.Control Then
                    HideModeless()
                    Dim curtab As Integer
                    If FilterIsApplied(fileChannel) = 1 Then
                        WfMessageBox("A filter is aready applied. Cancel it before applying a new one.", vbOKOnly, "+Tools")
                    Else
                        showBusForm("filter")
                        e.SuppressKeyPress = True
                        ' Any dialog result other than OK or Yes sets curtab to -1, which matches
                        ' no Case, so no filter is applied.
                        If Not busformReturn = vbOK And Not busformReturn = vbYes Then
                            curtab = -1
                        Else
                            curtab = busFormDialogTab
                        End If
                        ' Dialog tabs 0 to 3 map to typeOfFilter 1, 2, 7 and 3. Tabs 0 and 1 apply
                        ' a filter only when their criteria are non-empty, and all four use theJob
                        ' 6.
                        Select Case curtab
                            Case 0
                                explainFilter()
                                If findFilter(fileChannel, 0).Length > 0 And filterOperande(fileChannel).Length > 0 Then
                                    theJob = 6
                                    typeOfFilter(fileChannel) = 1
                                    applyFilterOnFile()
                                End If
                            Case 1
                                checkFilterConcordance()
                                If findConc(fileChannel).Length > 0 Then
                                    theJob = 6
                                    typeOfFilter(fileChannel) = 2
                                    applyFilterOnFile()
                                End If
                            Case 2
                                theJob = 6
                                typeOfFilter(fileChannel) = 7
                                applyFilterOnFile()
                            Case 3
                                theJob = 6
                                typeOfFilter(fileChannel) = 3
                                applyFilterOnFile()
                        End Select
                    End If
                    GoTo exitKeyDown
                End If

                If FilterIsApplied(fileChannel) = 1 Then
                    If e.Control Then
                        If t = Keys.A Then ' CTRL+A
                            ' Ctrl+A rewrites the w03 & w05 pair to w03 & w04 in dataBlock and
                            ' every w05 to w04 in singleBlockPtr, then rebuilds strBuildFilter
                            ' from singleBlockPtr before redrawing.
                            dataBlock = dataBlock.Replace(w03 & w05, w03 & w04)
                            singleBlock = dataBlock
                            singleBlockPtr = singleBlockPtr.Replace(w05, w04)
                            strBuildFilter = New System.Text.StringBuilder(singleBlockPtr)
                            displayEditorPage(True, False)
                            e.SuppressKeyPress = True
                            GoTo exitKeyDown
                        End If
                        If t = Keys.B Then ' CTRL+B
                            ' Ctrl+B is the reverse of Ctrl+A, turning w04 markers back into w05
                            ' in both buffers.
                            dataBlock = dataBlock.Replace(w03 & w04, w03 & w05)
                            singleBlock = dataBlock
                            singleBlockPtr = singleBlockPtr.Replace(w04, w05)
                            strBuildFilter = New System.Text.StringBuilder(singleBlockPtr)
                            displayEditorPage(True, False)
                            e.SuppressKeyPress = True
                            GoTo exitKeyDown
                        End If
                        ' Ctrl+R swaps w04 and w05 through w06 in three passes: "w04…w05" becomes
                        ' "w06…w05", then "w06…w04", then "w05…w04". Any w06 already present would
                        ' also end up as w05.
                        If t = Keys.R Then ' CTRL+R
                            singleBlock = dataBlock
                            singleBlockPtr = singleBlockPtr.Replace(w04, w06)
                            singleBlockPtr = singleBlockPtr.Replace(w05, w04)
                            singleBlockPtr = singleBlockPtr.Replace(w06, w05)
                            singleBlock = singleBlock.Replace(w04, w06)
                            singleBlock = singleBlock.Replace(w05, w04)
                            singleBlock = singleBlock.Replace(w06, w05)
                            strBuildFilter = New System.Text.StringBuilder(singleBlockPtr)
                            dataBlock = singleBlock
                            displayEditorPage(True, False)
                            e.SuppressKeyPress = True
                            GoTo exitKeyDown
                        End If
                        If t = Keys.C And FilterIsApplied(fileChannel) = 1 Then
                            theJob = 5
                            processEntireFile("Copying to clipboard")
                            e.SuppressKeyPress = True
                            GoTo exitKeyDown
                        End If
                        ' After theJob 4 deletes the selected lines, every buffer is emptied
                        ' before readBinaryText rereads the file, and the block pointer and fnPtr
                        ' entries 2 and 9 are reset.
                        If t = Keys.Delete Then
                            If FilterIsApplied(fileChannel) = 1 Then

                                HideModeless()
                                If WfMessageBox("Delete all selected (""blue"") lines?", vbOKCancel, "+Tools") = vbOK Then
                                    theJob = 4
                                    processEntireFile("Deleting lines")
                                    Dim suppressMessage As Long
                                    resetsingleBlock()
                                    singleBlock = ""
                                    singleBlockPtr = ""
                                    strBuildFilter = New System.Text.StringBuilder("")
                                    dataBlock = ""
                                    suppressMessage = 0
                                    readBinaryText(suppressMessage, True)
                                    isFilteredFile(True)
                                    Button1.Visible = False
                                    flObject(fileChannel).bBlockPointer = 0
                                    fnPtr(fileChannel, 2) = 1
                                    fnPtr(fileChannel, 9) = 1
                                    displayEditorPage(True, False)
                                End If
                                e.SuppressKeyPress = True
                                GoTo exitKeyDown
                            End If
                        End If
                    End If
                End If
                If t = Keys.V And e.Control Then
                    If WfMessageBox("Paste all lines from the clipboard?", vbOKCancel, "+Tools") = vbOK Then
                        appendTM(True)
                        isFilteredFile(True)
                        ' typeOfFilter is tested as a Boolean, so any non-zero filter type is
                        ' applied again after pasting.
                        If typeOfFilter(fileChannel) Then
                            applyFilterOnFile()
                        Else
                            Button1.Visible = False
                        End If
                    End If
                    e.SuppressKeyPress = True
                    GoTo exitKeyDown
                End If
                If t = Keys.T And e.Control And e.Alt Then 'Save lines as TXT
                    e.SuppressKeyPress = True
                    blockEvents = False
                    If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                        showBusForm("wfserver")
                    Else
                        ' tSize serves only as a go/no-go flag for the export.
                        tSize = 1
                        ' When fnPtr(fileChannel, 3) is 2, both language codes are prompted for,
                        ' defaulting to the file's codes or else the user's. Each must be 2 to 6
                        ' characters, e.g. "en" passes but "e" cancels the export.
                        If fnPtr(fileChannel, 3) = 2 Then
                            theValue = flObject(fileChannel).bSourceLang
                            If theValue.Length < 1 Then theValue = userSourceLang
                            inputBoxDefault = theValue
                            WfMessageBox("Source language", vbOKCancel, "INPUTExporting to TBX")
                            flObject(fileChannel).bSourceLang = inputBoxDefault
                            If flObject(fileChannel).bSourceLang.Length < 2 Or flObject(fileChannel).bSourceLang.Length > 6 Then tSize = 0
                            theValue = flObject(fileChannel).bTargetLang
                            If theValue.Length < 1 Then theValue = userTargetLang
                            inputBoxDefault = theValue
                            WfMessageBox("Taret language", vbOKCancel, "INPUTExporting to TBX")
                            flObject(fileChannel).bTargetLang = inputBoxDefault
                            If flObject(fileChannel).bTargetLang.Length < 2 Or flObject(fileChannel).bTargetLang.Length > 6 Then tSize = 0
                        End If
                        If tSize = 1 Then
                            theJob = 9
                            processEntireFile("Converting to TXT")
                            OpenAnyFile()
                        End If

                    End If
                    GoTo exitKeyDown
                End If
            End If
        End If

' Shared exit for the GoTo jumps and for paths that fall through.
exitKeyDown:
        blockEvents = False
        vbBusy = False
    End Sub
    ''' <summary>
    ''' Returns True only when the user accepts the tag check and it finds errors (qaID &gt; 0);
    ''' declining or a clean run returns False. It is reached from the mode-5 Ctrl+S block, so the
    ''' synthetic Ctrl+Q lands in that same mode-5 branch.
    ''' </summary>
    Public Function warnBeforeSaving() As Boolean
        warnBeforeSaving = False
        Dim saveQuestion As String = "To ensure success, tags must be consistent in all segments.~~If that's not the case, the translated file may be corrupted.~~Run a tag check right now?"
        Dim yesNoCancel As Integer = WfMessageBox(saveQuestion, vbYesNo, "Saving the translated document")
        If yesNoCancel = vbYes Then
            ' Both flags are cleared first so the nested DGV_KeyDown call is not dropped by its
            ' busy check.
            vbBusy = False
            blockEvents = False
            qaOnlyTags = True
            Call DGV_KeyDown(searchReplaceIcon, New System.Windows.Forms.KeyEventArgs(Keys.Q Or Keys.Control))
            qaOnlyTags = False
            If qaID > 0 Then Return True Else Exit Function
        End If
    End Function

    ''' <summary>
    ''' Selects the first visible row whose source cell starts with strT, ignoring case. "ABCdef"
    ''' matches "abc", but "xabc" does not because IndexOf returns 1. An empty strT matches the
    ''' first row.
    ''' </summary>
    Public Sub findSelectTextInScreen(ByVal strT As String)
        Dim i As Integer
        For i = 0 To dgvRowCount - 1
            If DGV.Rows(i).Cells(gridSourceIdx).Value.ToString.IndexOf(strT, 0, StringComparison.OrdinalIgnoreCase) + 1 = 1 Then
                fnPtr(fileChannel, 0) = i
                selectCell(False)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Does nothing while autoMode is non-zero. r is True when neither the web target nor the edit
    ''' box is shown, or when fnPtr(fileChannel, 3) is 8.
    ''' </summary>
    Public Sub catShowHideUI()
        If autoMode Then Exit Sub
        Dim r As Boolean = (Not WebBrowserTarget.Visible And Not gridEditBox.Visible) Or fnPtr(fileChannel, 3) = 8
        TrackBar1.Visible = False
        If osType = 0 Then
            iconMin.Visible = r
            iconMax.Visible = r
            iconClose.Visible = r
        Else
            iconMin.Visible = False
            iconMax.Visible = False
            iconClose.Visible = False
        End If
        If WebBrowserTarget.Visible Then
            If windowIsMaximized Then
                CheckBox3.Visible = False
            Else
                CheckBox3.Visible = Not r
            End If
        End If
        If CheckBox1.Visible Then CheckBox1.BringToFront()
        If CheckBox2.Visible Then CheckBox2.BringToFront()
        If CheckBox3.Visible Then CheckBox3.BringToFront()
        ' The progress controls appear only when catProgress is set and fnPtr(fileChannel, 3) is
        ' 5.
        ProgressBar1.Visible = catProgress And fnPtr(fileChannel, 3) = 5
        LabelProgress.Visible = ProgressBar1.Visible
        searchBox.Visible = r
        iconBrowse.Visible = r
        addressBox.Visible = r
        addressBox.Enabled = r
        iconHamburger.Visible = r
        If r Then
            addressBox.BringToFront()
            searchBox.BringToFront()
            iconBrowse.BringToFront()
            iconHamburger.BringToFront()
        End If
        ' The search bar stays hidden unless r holds and the trimmed search text has at least 2
        ' characters.
        If searchBox.Text.Trim.Length < 2 Then r = False
        showSearchBar(r)
    End Sub

    Public Sub preFillTarget(targetToFill As String, theMtChannel As Integer)
        ' Prefilling happens once per segment and only when catPrefill is set, outside automatic
        ' runs and manual MT queries.
        If autoMode <> 0 Or catWasPrefilled Or Not catPrefill Or manualMTquery Then Exit Sub
        ' The match score is the three characters wMid returns from position 4 of tmTUs(0).
        Dim fuzzy As Integer = wIntVal(wMid(tmTUs(0), 4, 3))
        ' TM text wins at or above the threshold; e.g. with catFuzzyThreshold 75, a score of 80
        ' uses the TM entry and 60 falls back to MT.
        If fuzzy >= catFuzzyThreshold Then
            thisCurrentPasteTU = tmTUs(0)
            targetToFill = makeTargetSegment(tmTUs(0))
        End If

        ' MT is skipped when theMtChannel is 50 or when that channel's entry still holds the
        ' waiting text.
        If fuzzy < catFuzzyThreshold And Not theMtChannel = 50 Then
            If Not mtTUs(theMtChannel).IndexOf("Waiting for server…" & ChrW(&H2006) & "  ") > -1 Then
                thisCurrentPasteTU = mtTUs(theMtChannel)
                targetToFill = makeTargetSegment(mtTUs(theMtChannel))
            End If
        End If

        ' targetToFill is passed ByVal, so the chosen text is used only here. Text that is empty
        ' or contains the ChrW(&H2006) marker is never written to the browser.
        If targetToFill.Length > 0 And Not targetToFill.IndexOf(ChrW(&H2006) & "  ") > -1 Then
            If autoMode = 0 Then
                setSegmentColor(thisCurrentPasteTU)
                targetSegmentInnerHTML = tagXLIFFSegment_To_HTML(targetToFill, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
                Call writeIntoWebBrowser(targetSegmentInnerHTML, WebBrowserTarget)
                catWasPrefilled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns "" unless a non-empty result is found. With w03 present, the text after it up to w02
    ''' is split on cTab into zh; without w03, zh gets 8 slots and only index 6 is filled, from
    ''' getTargetFromMtedTU.
    ''' </summary>
    Public Function makeTargetSegment(theSeg As String) As String
        makeTargetSegment = ""
        Dim r, rr As Integer
        Dim s As String = ""
        rr = theSeg.IndexOf(w03)
        If rr > -1 Then s = wMid(theSeg, rr + 2, -1)
        r = s.IndexOf(w02)
        If r > -1 Then s = wMid(s, 1, r)
        If rr > -1 Then
            zh = s.Split(cTab)
        Else
            ReDim zh(7)
            zh(6) = getTargetFromMtedTU(theSeg)
        End If

        ' At least 7 fields and a field 6 of 2 or more characters are needed.
        If zh.Length < 7 Then Exit Function
        If zh(6) Is Nothing Then zh(6) = ""
        If zh(6).Length < 2 Then Exit Function
        zh(6) = convertWFCtagsToXLIFF(zh(6))
        rr = theSeg.IndexOf(w03)
        ' When w03 lies beyond index 6, the text from position 7 up to w03 is returned instead of
        ' field 6.
        If rr > 6 Then Return convertWFCtagsToXLIFF(wMid(theSeg, 7, rr - 6)) Else Return zh(6)
    End Function
    ''' <summary>
    ''' Looks for " id=" and " id ="; r and rr are 1-based, and 0 means not found.
    ''' </summary>
    Public Function getCATidx(theEntry As String) As String
        Dim r, rr As Integer
        r = theEntry.IndexOf(" id=") + 1
        rr = theEntry.IndexOf(" id =") + 1
        ' And binds tighter than Or, so this reads (rr > 0 And rr < r) Or r = 0: the earlier match
        ' wins, and " id =" is used whenever " id=" is missing.
        If rr > 0 And rr < r Or r = 0 Then r = rr
        If r > 0 Then
            ' TrimStart removes the "=" left over when the spaced form was found; the value is
            ' then cut at ">" and at the first space.
            getCATidx = wMid(theEntry, r + 4, -1).TrimStart("="c)
            If getCATidx.IndexOf(">") > -1 Then truncateStr(getCATidx, ">", 0, 0)
            truncateStr(getCATidx, " ", 0, 0)
            ListReplace(getCATidx, w34 & ":,':, :,<:,>:,", 0)
            Exit Function
        End If
        ' Returned when no id attribute is found.
        Return "ABC"
    End Function
    Public Sub showPreview()
        ' The browser's current HTML is captured first so both preview paths use what is on
        ' screen.
        targetSegmentInnerHTML = getBrowserSegmentInnerHTML(WebBrowserTarget)
        ' The in-segment preview takes precedence; the companion opens only when that option is
        ' off and catShowPreviewCompanion is on.
        If catShowPreviewInSegment Then
            showPreviewInSegment()
        Else
            If catShowPreviewCompanion Then
                If Not catShowPreviewInSegment Then
                    WebSrcWYSIWYG.Visible = False
                    WebTrgWYSIWYG.Visible = False
                    XLIFF2HTML(1, targetSegmentInnerHTML)
                End If
                openCompanion(previewCompanion, "previewCompanion")
                ' oldPreviewTargetBrowser keeps the target as shown when the companion opened.
                oldPreviewTargetBrowser = targetAsSeenInBrowser
            End If
        End If
    End Sub
End Class
