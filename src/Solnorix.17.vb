' Routes keystrokes on the results grid to editing, navigation, filtering, QA, saving, translation
' and export actions, then offers helpers for the tag check before saving, finding a row, showing
' or hiding the header controls, prefilling a target segment from a TM or MT match, reading a unit
' id and showing a preview. Most actions depend on the shared state fnPtr(fileChannel, n),
' autoMode, blockEvents, vbBusy and busformReturn. Batch passes work in a fixed order: set
' autoMode, call loopAllSegments, then set autoMode back to 0. warnBeforeSaving runs the tag check
' by calling DGV_KeyDown again with a synthetic Ctrl+Q while qaOnlyTags is set.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Dispatches on the modifier state first: with neither Ctrl nor Alt held it handles function
    ''' keys and plain navigation, otherwise a long nested If/Else chain. Handled paths end at
    ''' doneKeydown, which clears blockEvents and vbBusy. The Exit Sub paths (confirmed Escape, busy
    ''' guard, browser editor visible, Enter while editing) return without that reset.
    ''' </summary>
    Public Sub DGV_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles ResultsGrid.KeyDown

        '===== ESCAP OUT OF UNSWERRABLE MODAL STATE IF NEEDED
        If e.KeyCode = Keys.Escape AndAlso (autoMode = 1 Or theJob > 0) AndAlso (Not e.Control And Not e.Alt) AndAlso WfMessageBox("Cancel the operation?", 1, "+Tools") = 1 Then
            ' A busformReturn of 2 is the value the later branches treat as cancelled (they check
            ' busformReturn <> 2 after showBusForm). isEscape marks the cancel for the running
            ' job, so this path returns without running any other handler.
            busformReturn = 2
            isEscape = True
            Exit Sub
        End If


        '===== CHECK BUSY STATE
        If vbBusy And blockEvents And isPcom Then
            ' Leaves all flags exactly as they were, so a keystroke during a busy operation has no
            ' effect at all.
            Exit Sub
        End If


        '2012 allow ctrl+s to save regardless of editing mode
        '    but discard all other key comands
        If WebBrowserTarget.Visible AndAlso Not (e.KeyCode = Keys.S And e.Control) Then
            ' While the browser-based segment editor is showing, every key is swallowed here
            ' except Ctrl+S, which goes on to the save branch further down.
            e.Handled = True
            setActiveControl(False)
            Exit Sub
        End If


        ' ix is the raw Keys value, so later tests use plain numbers: 13 Enter, 33/34
        ' PageUp/PageDown, 35/36 End/Home, 38/40 Up/Down, 46 Delete, 65 and up for letters,
        ' 114-116 for F3-F5.
        Dim ix As Integer = e.KeyCode
        Dim y As Integer
        Dim r As String = ""
        If gridLabelTestSize.Visible Then gridLabelTestSize.Visible = False


        '===== NO CTRL and NO ALT return functions
        If Not e.Control And Not e.Alt Then
            ' fnPtr(fileChannel, 3) = 5 marks the translation-run mode, so the same function key
            ' does different things there. F2 and F5 jump to doneKeydown. The other keys fall
            ' through to the navigation checks below.
            Select Case ix
                Case Keys.F9
                    If fnPtr(fileChannel, 3) = 5 Then
                        ' loopAllSegments is called with autoMode 1, 2, 3 or 6 in this method, so
                        ' the value set just before each call picks the pass. Resetting it to 0
                        ' afterwards matters because catShowHideUI and preFillTarget do nothing
                        ' while autoMode is nonzero.
                        autoMode = 1
                        loopAllSegments()
                        autoMode = 0
                    End If
                Case Keys.F2
                    If fnPtr(fileChannel, 3) <> 5 Then
                        changeColumns()
                        e.SuppressKeyPress = True
                        GoTo doneKeydown
                    End If
                Case Keys.F5
                    If fnPtr(fileChannel, 3) <> 5 Then
                        ' With a filter active the count already in linesInsingleBlock is shown.
                        ' Otherwise a full pass (job 1) counts the units into fnPtr(fileChannel,
                        ' 7), and the count is formatted with "#,##0", e.g. 12345 shows as
                        ' "12,345".
                        If FilterIsApplied(fileChannel) Then
                            WfMessageBox(String.Format("{0:#,##0}", linesInsingleBlock) & " lines.", 0, "+Tools")
                        Else
                            theJob = 1 'command
                            processEntireFile("Counting units")
                            r = " lines found.~~Note: Some lines may be left uncounted (malformed, or with a different language pair)."
                            r &= "~~For a more thorough line count, run a ""blank"" Settings > Reorganization, without checking any option."
                            ' The file is reopened and the page redrawn after the counting pass
                            ' and before the message is shown.
                            MachineTranslation.openBinaryFile(False)
                            displayEditorPage(False, False)
                            WfMessageBox("Approximately " & String.Format("{0:#,##0}", fnPtr(fileChannel, 7)) & r, 0, "+Tools")
                        End If
                    Else
                        ' In a document, F5 is "Analyze document" of the menu.
                        analyseOneFile()
                    End If
                    e.SuppressKeyPress = True
                    GoTo doneKeydown
                Case Keys.F4
                    openSettingsDialog()
                Case Keys.F8
                    '21010 last hope: to checkpoint filterization of segmented file
                    e.SuppressKeyPress = True
                    ' blockEvents is cleared before Button1_MouseUp is called directly with a
                    ' synthetic left-button event at 0,0, as if Button1 had been clicked.
                    blockEvents = False
                    Button1_MouseUp(ResultsGrid, New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
                Case Keys.F1
                    showFilterTest("about")
                    e.SuppressKeyPress = True
            End Select

            ' Membership test by padding with spaces: for ix = 38 the string " 38 " is found,
            ' while a code such as 3 fails because " 3 " does not occur in the list.
            If " 33 34 38 40 ".IndexOf(" " & ix & " ") > -1 Then 'Page up, page down, arrow up, arrow down
                Select Case ix
                    Case 33 'page up
                        scrollLargeUp()
                    Case 34 'page down
                        scrollLargeDown()
                    Case 38 'up
                        scrollSmallUp(False)
                    Case 40 'down
                        scrollSmallDown()
                End Select

                ' The key press is suppressed so the grid's own row movement does not add to the
                ' scroll just done.
                isGridKeyDown = True
                blockEvents = False
                e.SuppressKeyPress = True

            ElseIf (FilterIsApplied(fileChannel) = 1) AndAlso ix = 32 Then
                selectLine()
                e.SuppressKeyPress = True

            ElseIf ix = Keys.Insert Then
                ' inputBoxDefault is cleared first because a WfMessageBox whose title starts with
                ' "INPUT" returns the typed text through it. An empty result means the prompt was
                ' cancelled, and no row is inserted.
                inputBoxDefault = ""
                WfMessageBox("Source content" & w1310 & "Other fields will be editable after entry creation", 1, "INPUTNew entry")

                r = inputBoxDefault 'isEscape cancels the new entry request
                If r.Length > 0 Then
                    insertNewLine(r)
                End If
                e.SuppressKeyPress = True

            ElseIf ix = Keys.Delete Then
                deleteLine()
                e.SuppressKeyPress = True

            ElseIf ix = Keys.Escape Then
                ' Plain Escape reaches this point unless it was already consumed as a confirmed
                ' cancel at the top. It closes the search bar and repaints the grid.
                e.SuppressKeyPress = True
                blockEvents = False
                showSearchBar(False)
                searchBox.Visible = False
                Me.ResultsGrid.Refresh()


            ElseIf flObject(fileChannel).bStatus Then 'Grid is editing and active: Insert, remove or edit an entry
                If ix = 46 Then deleteLine()

                ' Enter starts or ends a cell edit only when the grid is in editing state
                ' (bStatus).
                If ix = Keys.Return Then ' enter
                    ' If an edit is already open, the handler returns at once and leaves Enter to
                    ' the editing control.
                    If dgvCellEditing Then
                        Exit Sub '2012
                    End If
                    e.SuppressKeyPress = True
                    blockEvents = False
                    ' After a 10 ms wait dgvCellEditing is read again, since it may have changed
                    ' during the wait. If it is now set it is just cleared; otherwise a new edit
                    ' begins.
                    MachineTranslation.waitMilliSeconds(10, False)
                    If dgvCellEditing Then
                        dgvCellEditing = False
                    Else
                        enterCellEdit() 'Will fire CellBeginEdit -- that's the one that will open the keyboard if required
                    End If
                    blockEvents = True
                    dgvKeyPressed = True

                ElseIf dgvRowCount < 1 Then
                    '=== MUST CHECK BECAUSE OF ALLOW USER TO ADD ROWS -- MUST SIGNAL A ROW EVENT
                    'No row functionality has been coded (deleting rows as functions)
                End If
            End If


            '===== CTRL KEY DEPRESSED
        Else

            ' Ctrl+W (87) closes the current tab. This is a plain If, so the checks below still
            ' run for the same key.
            If ix = 87 And e.Control And Not e.Alt And Not e.Shift Then closeTab(fileChannel, "")


            '=== CTRL+F3 RUNS QA COMMIT
            If ix = 114 And e.Control And Not e.Alt And Not e.Shift Then
                ' Ctrl+F3 (114) asks first and then runs the commit pass under autoMode 3.
                If WfMessageBox("Commit all segments to the current TM, if they don't exist there yet?", 1, "+Tools") = 1 Then
                    autoMode = 3
                    loopAllSegments()
                    autoMode = 0
                End If
            End If


            '=== CTRL + T ADD A TAB
            If ix = 84 And e.Control And Not e.Alt Then
                ' At most 5 tabs. The new tab's number becomes the active channel, so this path
                ' never sets fileChannel above 4.
                If nbrTabs < 5 Then
                    ' The new tab's index is the old tab count, e.g. with tabs 0 and 1 open the
                    ' new tab becomes channel 2 and nbrTabs becomes 3.
                    fileChannel = nbrTabs
                    nbrTabs += 1
                    drawTabs()
                    redrawEditor()
                Else
                    WfMessageBox("Impossible to create more tabs.", 0, "+Tools")
                End If
            End If

            '==== GO TO LAST SEGMENTED TRANSLATED 
            If ix = 40 And e.Control And e.Alt AndAlso fnPtr(fileChannel, 3) = 5 Then 'ctrl+alt+down
                ' Ctrl+Alt+Down in translation mode runs the autoMode 1 pass, the same one as F9.
                e.SuppressKeyPress = True
                autoMode = 1
                blockEvents = False
                loopAllSegments()
                autoMode = 0
            ElseIf " 35 36 ".IndexOf(" " & ix & " ") > -1 And e.Control Then
                Select Case ix  '35=ctrl+end  36=ctrl+home
                    Case 35 'ctrl+end
                        scrollToEnd(False)

                    Case 36 'ctrl+home
                        scrollToStart()
                End Select
                e.SuppressKeyPress = True
            Else
                ' The debug mute toggle does not end the handler, so later branches for key 68 can
                ' still act on the same keystroke.
                If isDebugger AndAlso ix = 68 And (e.Control Or e.Alt) Then ' ctl+alt+d
                    muteDebug = Not muteDebug
                    WfMessageBox("Muting debug " & muteDebug.ToString(), 0, "+Tools")
                End If

                ' Ctrl+Alt+C: in translation mode it runs the CAT concordance directly. Otherwise
                ' the concordance form must not be cancelled and must leave a non-empty findConc
                ' before filter type 2 (concordance) is applied.
                If ix = 67 And e.Control And e.Alt Then
                    e.SuppressKeyPress = True
                    blockEvents = False
                    If fnPtr(fileChannel, 3) = 5 Then
                        runCatConcordance() 'Runs all the concordance for CAT files
                    Else
                        showBusForm("concordance")
                        If busformReturn <> 2 And findConc(fileChannel).Length >= 1 Then
                            typeOfFilter(fileChannel) = 2
                            applyFilterOnFile()
                        End If
                    End If
                Else
                    '2004 allow merge segment from CAT to delete current "echo" segment
                    If ix = 46 And e.Alt And Not e.Control And Not e.Shift AndAlso WfMessageBox("Delete this cell, replace it with the cell in the next line, shifting all next (lower) cells one position up?", 4, "+Tools") = 6 Then
                        ' A mode-4 prompt answers 6 for Yes here, as in warnBeforeSaving. The
                        ' second argument tells shiftCellUpDown whether the current column
                        ' fnPtr(fileChannel, 1) is the source column.
                        shiftCellUpDown(1, (fnPtr(fileChannel, 1) = gridSourceIdx))
                    End If

                    ' Quit uses Alt+Q when osType is 1 and Alt+F4 (115) on any other osType.
                    If ix = 81 And e.Alt And Not e.Control AndAlso osType = 1 Then quitApplication() 'alt+q
                    If ix = 115 And e.Alt And Not e.Control AndAlso osType <> 1 Then quitApplication() 'alt+f4

                    If ix = 79 And e.Control And Not WebBrowserTarget.Visible Then 'ctrl+o
                        iconBrowse_Click(ResultsGrid, EventArgs.Empty)
                        e.SuppressKeyPress = True
                    ElseIf ix = 70 And e.Control Then ' ctrl+f
                        showSearchBar(True)
                        Me.ActiveControl = searchBox
                        e.SuppressKeyPress = True
                    Else

                        If ix = 72 And e.Control Then 'Ctrl+H
                            ' The dialog name is set before the click handler runs, because the
                            ' handler is called with no other argument that would select replace
                            ' mode.
                            busFormDialogName = "REPLACE"
                            searchReplaceIcon_Click(ResultsGrid, EventArgs.Empty)
                        End If


                        'Ctrl+up, Ctrl+down, Ctrl+p, Ctrl+r
                        'Arrow up, arrow down, P, R (Ctrl+R on a filter is Reverse select, below)
                        If " 38 40 80 82 ".IndexOf(" " & ix & " ") > -1 And e.Control And Not e.Alt And Not (ix = 82 And FilterIsApplied(fileChannel) = 1) Then
                            e.SuppressKeyPress = True 'Stop the grid from moving focus away further to next line

                            ' Passes this same event to the search box's key-up handler, so these
                            ' shortcuts act as they do in the search box while focus stays on the
                            ' grid.
                            searchBox_KeyUp(ResultsGrid, e)
                        Else

                            ' Ctrl+E is a separate If and runs before the translation-mode
                            ' branches. On confirmation it hands the file path
                            ' fileName(fileChannel, 0) to the OS.
                            If e.KeyCode = Keys.E And e.Control AndAlso WfMessageBox("Open this file in the OS' default text editor?~~" + "You must know what you are doing.~~In the editor, close +Tools *before* saving this file.", 1, "Caution: Expert mode! (" & ctrlKey & "+E)") = 1 Then
                                MachineTranslation.openProcess(fileName(fileChannel, 0))
                            End If

                            '==== IF A TRANSLATION RUN IS ACTIVE
                            If fnPtr(fileChannel, 3) = 5 Then

                                '==== MUST ALLOW UP AND DOWN ARROWS TO START CELL EDIT !!!
                                If ix = 40 And e.Alt And Not e.Control Then

                                    ' Alt+Down either closes an edit in progress (only the flag is
                                    ' cleared) or stops Timer1 and opens a cell edit.
                                    If dgvCellEditing Then
                                        dgvCellEditing = False
                                        GoTo doneKeydown
                                    ElseIf fnPtr(fileChannel, 3) = 5 Then 'must be done here for the navigation to take place!!
                                        ' timerIsStarted is cleared together with Timer1.Stop() so
                                        ' the flag matches the timer's real state.
                                        Timer1.Stop()
                                        timerIsStarted = False

                                        e.SuppressKeyPress = True 'Stop the grid from moving focus away further to next line
                                        blockEvents = False
                                        enterCellEdit()
                                        GoTo doneKeydown
                                    End If
                                End If


                                '20011 Bypass QA and retranslation in single cell edit environment
                                ' alt+cursorUp
                                If ix = 38 And e.Alt And Not e.Control AndAlso fnPtr(fileChannel, 3) = 5 Then 'must be done here for the navigation to take place!!

                                    e.SuppressKeyPress = True 'Stop the grid from moving focus away further to next line
                                    blockEvents = False
                                    Timer1.Stop()
                                    timerIsStarted = False

                                    ' Alt+Up moves one row up, then resets every MTstatus slot
                                    ' from 0 to 19 that holds 4 to 2 before opening the edit.
                                    scrollSmallUp(False)
                                    For y = 0 To 19 'Erases all background color queries
                                        If MTstatus(y) = 4 Then MTstatus(y) = 2
                                    Next y

                                    enterCellEdit()

                                ElseIf ix = 81 And e.Control And Not e.Alt Then 'ctrl+q
                                    'Open the form running the QA checks

                                    '20011 better ctrl+Q concept
                                    If QAform.IsHandleCreated Then
                                        ' A QA form left over from an earlier run is closed and
                                        ' disposed before the new pass fills fresh results.
                                        QAform.Close() : QAform.Dispose()
                                    End If

                                    ' qaID counts the QA findings, and ReDim without Preserve
                                    ' discards any previous QAreturns, leaving 5001 empty slots (0
                                    ' to 5000).
                                    qaID = 0
                                    ReDim QAreturns(5000)
                                    autoMode = 6
                                    loopAllSegments()

                                    ' qaID > 0 means the pass found errors and the QA form is
                                    ' refreshed to list them. When there are none, the message
                                    ' depends on qaOnlyTags, which only warnBeforeSaving sets.
                                    If qaID > 0 Then
                                        autoMode = 6
                                        catTool.QAformRefresh()
                                        blockEvents = False
                                    ElseIf Not qaOnlyTags Then
                                        WfMessageBox("There were no QA errors.", 0, "+Tools") 'nothing changed
                                    Else
                                        WfMessageBox("There were no QA errors.~~The document will be saved as translated.", 0, "+Tools")
                                    End If
                                    autoMode = 0


                                ElseIf ix = 83 And e.Control Then 'ctrl+s


                                    ' Pending block edits are written first so the saved file
                                    ' includes them.
                                    If catBlockIsDirty > 0 Then
                                        saveBlockIfneeded(True)
                                    End If

                                    '====== Convert the current translated project into the target language file
                                    '   APPLICABLE FOR CAT XLG FILES

                                    If propList(257) <> "X" Then justPreview = True

                                    HideModeless() 'close all non-modal forms

                                    '  ONLY FOR WRITEABLE FILE FORMAT
                                    If thisEntryXlfIdx Like "*[1-9]-*" Then
                                        ' An entry index matching the pattern (a digit 1-9
                                        ' followed by a hyphen, e.g. "a2-x" but not "a0-x") stops
                                        ' the save with this message.
                                        WfMessageBox("This is not possible: the original DOCX file cannot be found.", 0, "+Tools")
                                        GoTo doneKeydown
                                    ElseIf Not warnBeforeSaving() Then 'runs a tag check

                                        ' warnBeforeSaving returns False when the user skips the
                                        ' check or the check finds no errors, so the save only
                                        ' runs in those cases.
                                        modelessFormRunning = 1025
                                        showProgressBar("Saving translated file")
                                        If osType = 0 Then
                                            statusPrefix = "The document has been saved as translated file. Click here to open it in Ms-Word. "
                                        End If
                                        updateStatusBar()
                                        flashMessage(statusPrefix)
                                    End If
                                    ' justPreview and propList(257) are reset once the save branch
                                    ' has run.
                                    justPreview = False
                                    propList(257) = ""

                                ElseIf ix = 116 And e.Control Then 'ctrl+f5
                                    'runtime retranslation of selected segments

                                    HideModeless()
                                    ' Ctrl+F5 retranslates with autoMode 2 unless the threshold
                                    ' form is cancelled.
                                    showBusForm("getFuzzyThreshold")
                                    If busformReturn <> 2 Then
                                        autoMode = 2
                                        ' Out-of-range thresholds fall back to 100: for example 30
                                        ' becomes 100, while 75 is kept.
                                        If mtThreshold < 50 Or mtThreshold > 100 Then mtThreshold = 100
                                        loopAllSegments()
                                        autoMode = 0

                                    End If
                                End If

                            Else ' Normal cell editing transition run

                                '=== COMPANION INSERT ENTRY AND DELETE
                                If fnPtr(fileChannel, 5) = 0 Then
                                    If ix = 73 And e.Control Then 'ctrl+I
                                        inputBoxDefault = ""
                                        WfMessageBox("Source content" & w1310 & "Other fields will be editable after entry creation", 1, "INPUTNew entry")

                                        r = inputBoxDefault 'isEscape cancels the new entry request
                                        If r.Length > 0 Then
                                            insertNewLine(r)
                                        End If
                                        e.SuppressKeyPress = True
                                        GoTo doneKeydown
                                    End If

                                    '2104  ctrl+d
                                    If ix = 68 And e.Control Then
                                        deleteLine()
                                        e.SuppressKeyPress = True
                                        GoTo doneKeydown
                                    End If
                                End If


                                ' Ctrl+Enter free-hand editing is skipped for remote files, i.e.
                                ' any fileName that contains "://".
                                If ix = 13 And e.Control AndAlso fileName(fileChannel, 0).IndexOf("://") = -1 Then
                                    If fnPtr(fileChannel, 3) <> 5 Then editCellFreehand()
                                    e.SuppressKeyPress = True
                                    blockEvents = False
                                End If


                                '2004 Temporary new filtering event
                                If ix = 76 And e.Control Then 'ctrl+L

                                    ' Ctrl+L refuses to stack filters: an active filter must be
                                    ' cancelled first.
                                    HideModeless()
                                    If FilterIsApplied(fileChannel) = 1 Then
                                        WfMessageBox("A filter is aready applied. Cancel it before applying a new one.", 0, "+Tools")
                                        GoTo doneKeydown
                                    End If
                                    showBusForm("filter")
                                    e.SuppressKeyPress = True

                                    ' Only returns 1 or 6 from the filter form take the chosen
                                    ' tab. Any other return gives -1, which matches no case, so
                                    ' nothing is applied.
                                    If busformReturn = 1 Or busformReturn = 6 Then y = busFormDialogTab Else y = -1
                                    Select Case y
                                        Case 0 'Pattern
                                            ' A pattern filter is applied only if both
                                            ' findFilter(fileChannel, 0) and the operand set by
                                            ' explainFilter are non-empty. The type codes used
                                            ' here are 1 pattern, 2 concordance, 7 comments and 3
                                            ' return all.
                                            explainFilter() 'sets filterOperande(fileChannel)
                                            If findFilter(fileChannel, 0).Length > 0 And filterOperande(fileChannel).Length > 0 Then
                                                theJob = 6
                                                typeOfFilter(fileChannel) = 1
                                                applyFilterOnFile()
                                            End If

                                        Case 1 'Concordance
                                            checkFilterConcordance()
                                            If findConc(fileChannel).Length > 0 Then
                                                theJob = 6 'Operation name
                                                typeOfFilter(fileChannel) = 2
                                                applyFilterOnFile()
                                            End If

                                        Case 2  'Filter on comments
                                            theJob = 6 'Operation name
                                            typeOfFilter(fileChannel) = 7
                                            applyFilterOnFile()


                                        Case 3  'Return all
                                            theJob = 6 'Operation name
                                            typeOfFilter(fileChannel) = 3
                                            applyFilterOnFile()
                                    End Select

                                    GoTo doneKeydown
                                End If

                                'ctrl+key on the selected rows of a filtered file
                                If FilterIsApplied(fileChannel) = 1 And e.Control Then

                                    If ix = 65 Then 'ctrl+a
                                        ' w04 and w05 serve as the two selection states of a
                                        ' filtered line. Ctrl+A turns each w03 w05 pair in
                                        ' dataBlock into w03 w04 and changes the pointer string to
                                        ' match. Ctrl+B does the reverse. strBuildFilter is
                                        ' rebuilt each time so it matches singleBlockPtr.
                                        dataBlock = dataBlock.Replace(w03 & w05, w03 & w04)
                                        singleBlock = dataBlock
                                        singleBlockPtr = singleBlockPtr.Replace(w05, w04)
                                        strBuildFilter = New System.Text.StringBuilder(singleBlockPtr)
                                        displayEditorPage(True, False) : e.SuppressKeyPress = True : GoTo doneKeydown
                                    ElseIf ix = 66 Then 'ctrl+b
                                        dataBlock = dataBlock.Replace(w03 & w04, w03 & w05)
                                        singleBlock = dataBlock
                                        singleBlockPtr = singleBlockPtr.Replace(w04, w05)
                                        strBuildFilter = New System.Text.StringBuilder(singleBlockPtr)
                                        displayEditorPage(True, False) : e.SuppressKeyPress = True : GoTo doneKeydown
                                    ElseIf ix = 82 Then 'ctrl+r
                                        singleBlock = dataBlock
                                        ' The swap goes through w06 in three steps (w04 to w06,
                                        ' w05 to w04, w06 to w05), so every line's state is
                                        ' inverted. This only works if w06 does not already occur
                                        ' in the text.
                                        singleBlockPtr = singleBlockPtr.Replace(w04, w06)
                                        singleBlockPtr = singleBlockPtr.Replace(w05, w04)
                                        singleBlockPtr = singleBlockPtr.Replace(w06, w05)

                                        singleBlock = singleBlock.Replace(w04, w06)
                                        singleBlock = singleBlock.Replace(w05, w04)
                                        singleBlock = singleBlock.Replace(w06, w05)
                                        strBuildFilter = New System.Text.StringBuilder(singleBlockPtr)
                                        dataBlock = singleBlock
                                        displayEditorPage(True, False) : e.SuppressKeyPress = True : GoTo doneKeydown

                                    ElseIf ix = 67 And FilterIsApplied(fileChannel) = 1 Then 'ctrl+c
                                        ' Ctrl+C copies the selected lines to the clipboard with a
                                        ' full pass (job 5).
                                        theJob = 5 'function
                                        processEntireFile("Copying to clipboard")
                                        e.SuppressKeyPress = True : GoTo doneKeydown

                                    ElseIf ix = 46 And FilterIsApplied(fileChannel) = 1 Then 'ctrl+del
                                        ' Ctrl+Del deletes the selected lines with job 4.
                                        ' Afterwards every filter buffer is emptied, the text is
                                        ' read again from position 0, and the block pointer and
                                        ' fnPtr 2 and 9 are reset so the unfiltered view starts
                                        ' over.
                                        HideModeless()
                                        If WfMessageBox("Delete all selected (""blue"") lines?", 1, "+Tools") = 1 Then
                                            theJob = 4
                                            processEntireFile("Deleting lines")

                                            'Resets the filter
                                            resetsingleBlock()
                                            singleBlock = ""
                                            singleBlockPtr = ""
                                            strBuildFilter = New System.Text.StringBuilder("")
                                            dataBlock = ""
                                            Dim readPos As Long = 0
                                            MachineTranslation.readBinaryText(readPos, True)
                                            isFilteredFile(True)
                                            Button1.Visible = False
                                            flObject(fileChannel).bBlockPointer = 0
                                            fnPtr(fileChannel, 2) = 1
                                            fnPtr(fileChannel, 9) = 1
                                            displayEditorPage(True, False) 'without filter
                                        End If
                                        e.SuppressKeyPress = True : GoTo doneKeydown
                                    End If
                                End If

                                ' After pasting through appendTM, a nonzero typeOfFilter is
                                ' re-applied so the pasted lines are filtered too; otherwise
                                ' Button1 is hidden.
                                If ix = 86 And e.Control Then 'ctrl+v
                                    If WfMessageBox("Paste all lines from the clipboard?", 1, "+Tools") = 1 Then
                                        appendTM(True)
                                        isFilteredFile(True)
                                        If typeOfFilter(fileChannel) Then 'apply Concordance filter
                                            applyFilterOnFile()
                                        Else
                                            Button1.Visible = False
                                        End If
                                    End If
                                    e.SuppressKeyPress = True

                                ElseIf ix = 84 And e.Control And e.Alt Then ' t = table
                                    e.SuppressKeyPress = True
                                    blockEvents = False
                                    ' Ctrl+Alt+T opens the server form for remote files. For local
                                    ' files it converts, first asking for languages when
                                    ' fnPtr(fileChannel, 3) is 2.
                                    If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                                        showBusForm("wfserver")
                                    Else
                                        y = 1
                                        If fnPtr(fileChannel, 3) = 2 Then
                                            r = flObject(fileChannel).bSourceLang
                                            ' Each language defaults to the file's own value, then
                                            ' the user's. A code shorter than 2 or longer than 6
                                            ' characters (e.g. "e" or "english-us") sets y to 0
                                            ' and cancels the conversion.
                                            If r.Length < 1 Then r = userSourceLang
                                            inputBoxDefault = r
                                            WfMessageBox("Source language", 1, "INPUTExporting to TBX")

                                            flObject(fileChannel).bSourceLang = inputBoxDefault
                                            If flObject(fileChannel).bSourceLang.Length < 2 Or flObject(fileChannel).bSourceLang.Length > 6 Then
                                                y = 0
                                            End If

                                            r = flObject(fileChannel).bTargetLang
                                            If r.Length < 1 Then r = userTargetLang
                                            inputBoxDefault = r
                                            WfMessageBox("Taret language", 1, "INPUTExporting to TBX")
                                            flObject(fileChannel).bTargetLang = inputBoxDefault

                                            If flObject(fileChannel).bTargetLang.Length < 2 Or flObject(fileChannel).bTargetLang.Length > 6 Then
                                                y = 0
                                            End If
                                        End If

                                        If y = 1 Then
                                            theJob = 9
                                            processEntireFile("Converting to TXT")
                                            OpenAnyFile()
                                        End If
                                    End If


                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If


' Every GoTo above lands here, as do all branches that run to the end, so the busy and event-block
' flags are cleared once for the keystroke.
doneKeydown:
        blockEvents = False
        vbBusy = False

    End Sub

    ''' <summary>
    ''' Asks whether to run a tag check before saving. On Yes (6), vbBusy and blockEvents are
    ''' cleared so the busy guard lets the call through, and DGV_KeyDown is called with Ctrl+Q
    ''' (KeyCode Q, Control set) while qaOnlyTags is True. The result is True only when qaID &gt; 0,
    ''' i.e. errors were found, and the caller then skips the save.
    ''' </summary>
    Public Function warnBeforeSaving() As Boolean

        If WfMessageBox("To ensure success, tags must be consistent in all segments.~~" & "If that's not the case, the translated file may be corrupted.~~" & "Run a tag check right now?", 4, "Saving the translated document") = 6 Then
            vbBusy = False
            blockEvents = False
            qaOnlyTags = True
            DGV_KeyDown(searchReplaceIcon, New KeyEventArgs(Keys.Control Or Keys.Q))
            qaOnlyTags = False
            If qaID > 0 Then
                Return True
            End If
        End If

        Return False
    End Function


    ''' <summary>
    ''' Selects the first visible row whose source cell starts with strT, ignoring case: IndexOf + 1
    ''' = 1 only for a match at position 0. For example "Hello world" matches "hello" but "Say
    ''' hello" does not. An empty strT matches row 0.
    ''' </summary>
    Public Sub findSelectTextInScreen(strT As String)
        Dim y As Integer
        For y = 0 To dgvRowCount - 1
            If ResultsGrid.Rows(y).Cells(gridSourceIdx).Value.ToString.IndexOf(strT, 0, StringComparison.OrdinalIgnoreCase) + 1 = 1 Then
                fnPtr(fileChannel, 0) = y
                selectCell(False)
                Exit For
            End If
        Next y
    End Sub

    ''' <summary>
    ''' Does nothing during automatic passes. shw is True when neither the browser editor nor the
    ''' edit box is showing, or when fnPtr(fileChannel, 3) is 8. Window buttons follow shw only when
    ''' osType is 0. BringToFront is called in order, so the last call ends up on top.
    ''' </summary>
    Public Sub catShowHideUI()

        If autoMode Then Exit Sub

        Dim shw As Boolean = (Not WebBrowserTarget.Visible And Not gridEditBox.Visible) Or (fnPtr(fileChannel, 3) = 8)
        'Using the top bar
        TrackBar1.Visible = False

        If osType = 0 Then
            iconMin.Visible = shw
            iconMax.Visible = shw
            iconClose.Visible = shw

        Else
            iconMin.Visible = False
            iconMax.Visible = False
            iconClose.Visible = False

        End If

        If WebBrowserTarget.Visible Then
            'Keep current maximize state which the buttons cannot show
            If windowIsMaximized Then
                CheckBox3.Visible = False
            Else
                CheckBox3.Visible = Not shw
            End If
        End If

        If CheckBox1.Visible Then CheckBox1.BringToFront()
        If CheckBox2.Visible Then CheckBox2.BringToFront()
        If CheckBox3.Visible Then CheckBox3.BringToFront()

        ' The progress bar appears only when catProgress is set and a translation run is active.
        ProgressBar1.Visible = catProgress And (fnPtr(fileChannel, 3) = 5)
        LabelProgress.Visible = ProgressBar1.Visible


        'Using the search box (search mode)
        searchBox.Visible = shw
        iconBrowse.Visible = shw

        addressBox.Visible = shw
        addressBox.Enabled = shw
        iconHamburger.Visible = shw

        If shw Then
            addressBox.BringToFront()
            searchBox.BringToFront()
            iconBrowse.BringToFront()
            iconHamburger.BringToFront()
        End If

        ' The search bar needs at least two non-blank characters. " a " trims to "a" and keeps it
        ' hidden, even though searchBox itself was made visible above.
        If searchBox.Text.Trim.Length < 2 Then shw = False
        showSearchBar(shw)
    End Sub

    ''' <summary>
    ''' Fills the target editor at most once per segment, because catWasPrefilled blocks later
    ''' calls. The TM hit tmTUs(0) wins when its score is at least catFuzzyThreshold, e.g. 80
    ''' against 75. Otherwise the MT text of theMtChannel is used unless the channel is 50 or the
    ''' text is still the waiting placeholder. targetToFill is passed by value, so if neither source
    ''' applies, the caller's own text is used.
    ''' </summary>
    Public Sub preFillTarget(targetToFill As String, theMtChannel As Integer)
        ' Before a FUZZY HIT has arrived, draws MT or TM into the target

        If autoMode <> 0 Or catWasPrefilled Or Not catPrefill Or manualMTquery Then Exit Sub

        ' The score is read as three characters starting at position 4 of the TM unit string.
        Dim fVal As Integer = wIntVal(wMid(tmTUs(0), 4, 3))
        If fVal >= catFuzzyThreshold Then
            thisCurrentPasteTU = tmTUs(0)

            targetToFill = makeTargetSegment(tmTUs(0))
        End If

        If fVal < catFuzzyThreshold And (theMtChannel <> 50) Then
            If mtTUs(theMtChannel).IndexOf("Waiting for server…" & ChrW(8198) & "  ") = -1 Then
                thisCurrentPasteTU = mtTUs(theMtChannel)
                targetToFill = makeTargetSegment(mtTUs(theMtChannel))
            End If
        End If

        ' Text that still contains the ChrW(8198) plus two spaces marker, as the waiting
        ' placeholder does, is never written into the browser.
        If targetToFill.Length > 0 AndAlso targetToFill.IndexOf(ChrW(8198) & "  ") = -1 AndAlso autoMode = 0 Then

            catTool.SetSegmentColor(thisCurrentPasteTU)

            targetSegmentInnerHTML = tagXLIFFSegment_To_HTML(targetToFill, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
            catTool.writeIntoWebBrowser(targetSegmentInnerHTML, WebBrowserTarget)

            '21019 Memorize that the XLF segment has been pre-filled
            catWasPrefilled = True
        End If
    End Sub

    ''' <summary>
    ''' Builds the prefill text in XLIFF tag form. When w03 is present, the text after it, cut at
    ''' w02, is split on tabs into the shared array zh. Otherwise zh gets 8 slots with only slot 6
    ''' filled from the MT unit. The result is "" when there are fewer than 7 fields or field 6 is
    ''' shorter than 2 characters.
    ''' </summary>
    Public Function makeTargetSegment(theSeg As String) As String
        '2008 moved from within 'preFillTarget'
        'Returns a pure XLF segment for prefill

        Dim i, p As Integer
        Dim s, x As String
        s = ""
        p = theSeg.IndexOf(w03) 'xliff translated segment
        If p > -1 Then 'Translated entry
            s = wMid(theSeg, p + 2, -1)
        End If
        i = s.IndexOf(w02)
        If i > -1 Then s = wMid(s, 1, i)

        If p > -1 Then
            zh = s.Split(cTab)
        Else 'Since v20021693 remove use of shortFormSegment -- use new file format
            ReDim zh(7)
            zh(6) = catTool.getTargetFromMtedTU(theSeg)
        End If

        If zh.Length < 7 Then
            x = ""
        Else

            If zh(6) Is Nothing Then
                zh(6) = ""
            End If

            If zh(6).Length < 2 Then
                x = ""
            Else
                'Put the translation as XLF string into the data array
                zh(6) = catTool.convertWFCtagsToXLIFF(zh(6))
                p = theSeg.IndexOf(w03)

                ' When w03 lies beyond position 6, the text returned is the p-6 characters of
                ' theSeg starting at position 7, converted, rather than field 6.
                If p > 6 Then
                    x = catTool.convertWFCtagsToXLIFF(wMid(theSeg, 7, p - 6))
                Else
                    x = zh(6)
                End If
            End If
        End If

        Return x
    End Function

    ''' <summary>
    ''' Returns the unit's id attribute value, or "ABC" when neither " id=" nor " id =" occurs.
    ''' Positions are IndexOf + 1, so 0 means not found. When both forms appear, the earlier one is
    ''' used.
    ''' </summary>
    Public Function getCATidx(theEntry As String) As String
        'CAT files
        'Extract the XLIFFCAT tid attribute's value
        '20005 SDLXLIFF (sdlxliff) may have id with spaces, and their order may be idnum id="" After version 20004, we want to get the value of the ID, not the order number
        Dim t As String
        Dim i As Integer = theEntry.IndexOf(" id=") + 1
        Dim ii As Integer = theEntry.IndexOf(" id =") + 1

        If (ii > 0 AndAlso ii < i) OrElse i = 0 Then i = ii
        If i > 0 Then
            ' Skips the matched pattern's own length, 4 or 5 characters, so t starts at the value.
            ' Cutting at ">" and at the first space, then removing the listed characters, turns
            ' text such as ' id="u12" translate="yes">' into u12.
            t = wMid(theEntry, If(i = ii, i + 5, i + 4), -1)
            If t.IndexOf(">") > -1 Then MachineTranslation.truncateStr(t, ">", 0, 0)
            MachineTranslation.truncateStr(t, " ", 0, 0)
            MachineTranslation.ListReplace(t, w34 & ":,':, :,<:,>:,", 0)
            getCATidx = t
        Else
            getCATidx = "ABC"
        End If
    End Function

    Public Sub showPreview()

        ' The target's current HTML is captured first so both preview modes show the latest edit.
        targetSegmentInnerHTML = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)

        If catShowPreviewInSegment Then
            MachineTranslation.showPreviewInSegment()
        ElseIf catShowPreviewCompanion Then
            If Not catShowPreviewInSegment Then
                WebSrcWYSIWYG.Visible = False
                WebTrgWYSIWYG.Visible = False

                MachineTranslation.XLIFF2HTML(1, targetSegmentInnerHTML) '1=bottom window
            End If
            catTool.openCompanion(previewCompanion, "previewCompanion")

            oldPreviewTargetBrowser = targetAsSeenInBrowser
        End If

    End Sub

End Class
