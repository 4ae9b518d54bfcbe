' Handles the keys that move through and pick from DataGridView2, a candidate list laid out in
' columns of ten rows, and drives the batch runs that step through every segment of the main grid
' DGV, with the kind of run chosen by autoMode. All methods share form-level flags (blockEvents,
' vbBusy, isGridBusy, suspendDisplay), which are raised around changes the code makes to a grid
' and lowered afterward; several methods save these flags and put them back when done. The file
' position is read and written through fnPtr(fileChannel, n). End of file is detected through
' fileLastTU, the "End of file!" text in statusPrefix, or a segment pointer that does not move
' forward after a Down step. loopAllSegments only checks MT and shows the progress bar;
' loopSegments does the work for each segment, then saves the block and rewrites the binary file.
Partial Public Class Solnorix
    Inherits Form

    Public Function processMutedKeys(ByVal theKey As Integer) As Boolean
        Dim thisHotLink As Integer = 0
        Dim thisHotTU As Integer
        Dim dgv2Rtn As String = ""
        Dim returnSelectedText As String = ""
        ' Reads the selected row first so that the Up/Down and Left/Right steps below move from
        ' where the selection really is.
        If DataGridView2.Visible Then dgv2RowIdx = getSelectedCellRowIndex(DataGridView2)

        Select Case theKey
            Case Keys.Enter
                If DataGridView2.Visible Then
                    blockEvents = False
                    ' With no current cell, dgvCell keeps whatever coordinates it held from an
                    ' earlier call.
                    If Not DataGridView2.CurrentCell Is Nothing Then
                        dgvCell.Y = DataGridView2.CurrentCell.RowIndex
                        dgvCell.X = DataGridView2.CurrentCell.ColumnIndex
                    End If
                    thisCurrentPasteTU = getDgv2Tag(dgvCell.Y, dgvCell.X)
                    ' For list type 1 the cell tag holds a whole TU and only its target is pasted;
                    ' any other type pastes the tag text as it is.
                    If acListType = 1 Then    ' get from mouse click dgv2 AutoComplete
                        returnSelectedText = getTargetFromMtedTU(thisCurrentPasteTU)
                    Else
                        returnSelectedText = thisCurrentPasteTU
                    End If
                    ' Keeps only the text after gloArrow; for example, if gloArrow starts at index
                    ' 5, the pasted text begins at index 5 + gloArrow.Length.
                    thisHotLink = returnSelectedText.IndexOf(gloArrow)
                    If thisHotLink > -1 Then returnSelectedText = returnSelectedText.Substring(thisHotLink + gloArrow.Length)
                    ' autoCompleteRootWord is cleared again after the paste, so the "<" value is
                    ' in effect only during pasteTextAtCursor.
                    If returnSelectedText.IndexOf(lessThan) > -1 Then autoCompleteRootWord = "<"
                    CatTool.pasteTextAtCursor(returnSelectedText)
                    blockEvents = True
                    ' A type 2 list closes after a pick; other lists stay open and reselect the
                    ' same row, clamped to the last row, while an empty grid gives -1 and nothing
                    ' is selected.
                    If acListType = 2 Then
                        makeGridView2Visible(False, False)
                    Else
                        thisHotLink = dgv2RowIdx
                        If thisHotLink > DataGridView2.Rows.Count - 1 Then thisHotLink = DataGridView2.Rows.Count - 1
                        If thisHotLink > -1 Then
                            dgv2RowIdx = thisHotLink
                            DataGridView2.Rows(dgv2RowIdx).Selected = True
                        End If
                    End If
                    autoCompleteRootWord = ""
                    processMutedKeys = True
                End If

            Case Keys.Down, Keys.Up
                ' Columns are 1-based here, and 0 means not yet set; a list of fewer than 10 items
                ' fits in one column, so column 1 is forced.
                If dgv2Column = 0 Or dgv2ItemCount < 10 Then dgv2Column = 1
                If theKey = Keys.Down Then
                    dgv2RowIdx += 1
                Else
                    dgv2RowIdx -= 1
                End If
                ' The row index wraps: Up from row 0 goes to the last row, and Down past the last
                ' row goes back to 0.
                If dgv2RowIdx < 0 Then dgv2RowIdx = DataGridView2.Rows.Count - 1
                If dgv2RowIdx > DataGridView2.Rows.Count - 1 Then dgv2RowIdx = 0
                thisHotLink = dgv2Column - 1
                ' Item number is (column - 1) * 10 + row; with 23 items, column 3 and row 5 give
                ' 25 >= 23, so the row becomes 23 Mod 10 - 1 = 2, the last item of the short
                ' column.
                thisHotTU = thisHotLink * 10 + dgv2RowIdx
                If thisHotTU >= dgv2ItemCount And dgv2ItemCount > 0 Then
                    dgv2RowIdx = dgv2ItemCount Mod 10 - 1
                    ' A count that is a multiple of ten gives Mod 0, so the -1 result is clamped
                    ' to row 0.
                    If dgv2RowIdx < 0 Then dgv2RowIdx = 0
                End If

                ' Type 1 lists always read and select column 0, after the bounds check above has
                ' used the 1-based column.
                If acListType = 1 Then dgv2Column = 0
                isGridBusy = True
                blockEvents = True
                vbBusy = True
                If dgv2RowIdx < DataGridView2.Rows.Count Then
                    ' A grid with only one row is hidden instead of moved through.
                    If DataGridView2.Rows.Count = 1 Then   ' 3/3/10
                        makeGridView2Visible(False, False)
                    Else
                        selectDGV2cell()
                        dgv2Rtn = getDgv2Tag(dgv2RowIdx, dgv2Column)

                        ' w03 and w02 are found as 1-based positions, with 0 meaning absent; when
                        ' w03 lies past position 7, start is the position after w03 and count
                        ' stops before w02, so positions 10 and 25 give start 11 and count 14.
                        thisHotLink = dgv2Rtn.IndexOf(w03) + 1
                        thisHotTU = 0     ' get to 'thisHotTU'
                        If thisHotLink > 0 Then
                            thisHotTU = dgv2Rtn.IndexOf(w02) + 1
                            ' When w02 is missing, the end is taken as one past the last
                            ' character, so the slice runs to the end of the tag.
                            If thisHotTU = 0 Then thisHotTU = dgv2Rtn.Length + 1
                            If thisHotLink > 7 Then dgv2Rtn = wMid(dgv2Rtn, thisHotLink + 1, thisHotTU - thisHotLink - 1)
                            dgv2Rtn = getTUparams(dgv2Rtn, False)
                            ToolStripStatusLabel1.Text = dgv2Rtn
                        End If
                    End If
                End If
                ' Up and Down report True even when the grid is hidden, so the caller treats these
                ' keys as handled.
                processMutedKeys = True

            Case Keys.Left, Keys.Right
                ' Sideways moves apply only to type 2 lists of 10 or more items, the only case
                ' with more than one column; dgv2ColIdx serves as the highest column number.
                If acListType = 2 And dgv2ItemCount > 9 Then ' otherwise frm.semicolon is not active
                    If dgv2Column = 0 Then dgv2Column = 1
                    If theKey = Keys.Right Then
                        dgv2Column += 1
                    Else
                        dgv2Column -= 1
                    End If
                    ' Columns wrap in the same way as rows: left of column 1 goes to dgv2ColIdx,
                    ' and right of it goes back to 1.
                    If dgv2Column < 1 Then dgv2Column = dgv2ColIdx
                    If dgv2Column > dgv2ColIdx Then dgv2Column = 1
                    thisHotLink = dgv2Column - 1
                    thisHotTU = thisHotLink * 10 + dgv2RowIdx
                    ' Moving into a short last column lands on its last item, as in the Up/Down
                    ' case.
                    If thisHotTU >= dgv2ItemCount Then
                        dgv2RowIdx = dgv2ItemCount Mod 10 - 1
                        If dgv2RowIdx < 0 Then dgv2RowIdx = 0
                    End If

                    isGridBusy = True
                    blockEvents = True
                    vbBusy = True
                    dgv2Rtn = getDgv2Tag(dgv2RowIdx, dgv2Column)
                    ' An empty tag leaves both the selection and the status label unchanged.
                    If dgv2Rtn.Length > 0 Then
                        thisHotLink = dgv2Rtn.IndexOf(w03) + 1
                        thisHotTU = 0
                        If thisHotLink > 0 Then thisHotTU = dgv2Rtn.IndexOf(w02) + 1
                        If thisHotTU = 0 Then thisHotTU = dgv2Rtn.Length + 1
                        If thisHotLink > 7 Then
                            dgv2Rtn = wMid(dgv2Rtn, thisHotLink + 1, thisHotTU - thisHotLink - 1)
                            dgv2Rtn = getTUparams(dgv2Rtn, False)
                            ToolStripStatusLabel1.Text = dgv2Rtn
                        End If
                        selectDGV2cell()
                    End If
                End If
                processMutedKeys = True
        End Select

        ' These flags are cleared on every exit, including keys this method does not handle, so no
        ' caller gets back a raised flag.
        isGridBusy = False
        blockEvents = False
        vbBusy = False
        isPcom = False
    End Function
    ''' <summary>
    ''' Selects the cell at dgv2RowIdx and dgv2Column; in CellSelect mode only that cell is
    ''' selected, and in other modes its row is selected as well.
    ''' </summary>
    Public Sub selectDGV2cell()
        ' red OR blue
        Dim tempEventBlock As Boolean = blockEvents
        ' Raising blockEvents keeps the selection changes below from being handled as user input;
        ' the caller's value is put back at the end.
        blockEvents = True ' false allows mouse click to cause DGV keypress, 4/17/13
        ' A row index past the last row leaves the current selection as it is.
        If dgv2RowIdx > DataGridView2.Rows.Count - 1 Then Exit Sub
        If DataGridView2.SelectionMode = DataGridViewSelectionMode.CellSelect Then
            If DataGridView2.Rows(dgv2RowIdx).Cells(dgv2Column).Visible Then DataGridView2.Rows(dgv2RowIdx).Cells(dgv2Column).Selected = True
        Else
            If DataGridView2.Rows(dgv2RowIdx).Visible Then
                DataGridView2.Rows(dgv2RowIdx).Selected = True
                DataGridView2.Rows(dgv2RowIdx).Cells(dgv2Column).Selected = True
            End If
        End If
        blockEvents = tempEventBlock
    End Sub
    ''' <summary>
    ''' Sends keystrokes through SendKeys, which delivers them to whichever control has focus, so
    ''' the focus is set first by setActiveControl.
    ''' </summary>
    Public Sub mySendKeys(ByVal theKeys As String, Optional ByVal cursorInTarget As Boolean = False)
        ' handles cells set to MultiLine to control autosizing cells
        timedKeyCode = 0
        Dim tempDGVbusy As Boolean = vbBusy
        Dim tempEventBlock As Boolean = blockEvents
        Dim tempKeyBlock As Boolean = dgvKeyPressed
        ' The busy and block flags are lowered so the form's handlers process the keys sent here;
        ' their saved values are restored after the send.
        isSendKeys = True
        vbBusy = False
        blockEvents = False
        dgvKeyPressed = False
        setActiveControl(cursorInTarget)
        waitMilliSeconds(2, False)
        SendKeys.Send(theKeys)
        waitMilliSeconds(2, False)
        ' A string holding several braced keys, such as "{DOWN}{DOWN}", gets an extra 10 ms wait
        ' after sending.
        If theKeys.IndexOf("}{") > -1 Then waitMilliSeconds(10, False)
        vbBusy = tempDGVbusy
        blockEvents = tempEventBlock
        dgvKeyPressed = tempKeyBlock
        isSendKeys = False
    End Sub
    ''' <summary>
    ''' Walks forward through the remaining segments by sending Down through processSpecialKeys,
    ''' which saves each segment to the TM, until the last TU is reached; it then ends translation
    ''' and hides both browsers.
    ''' </summary>
    Public Sub CleanupToTM()
        Dim tuCount As Integer = 0
        blockEvents = False
        vbBusy = False
        ' An open target editor is finalized first, so the segment being edited is included.
        If WebBrowserTarget.Visible Then finalizeCell(True) ' full on goes to tier 2; for Debug.Print
        scrollToStart()
        docSourceXLIFF = ""
        ' Sends the same Back+Space+Alt key combination that loopSegments sends when it finishes
        ' an autoMode 1 run.
        DGV_KeyDown(DGV, New KeyEventArgs(Keys.Back Or Keys.Space Or Keys.Alt))
        Do
            ' The loop ends only here: the row pointer must be within two rows of dgvRowCount, for
            ' example row 48 or later when dgvRowCount is 50, and fileLastTU must be 2.
            If Not (fnPtr(fileChannel, 0) < dgvRowCount - 2) AndAlso fileLastTU = 2 Then
                endTranslation()
                fileLastTU = 0
                Exit Do
            End If
            ' After the first segment each pass sends Down twice, and the grid is refreshed only on
            ' every tenth segment.
            If tuCount > 0 Then
                suspendDisplay = True
                vbBusy = False
                processSpecialKeys(Keys.Down, True, False, False)
                suspendDisplay = True
                ' When tuCount is 10, 20, 30 and so on, the form is repainted once and given a 1
                ' ms wait.
                If tuCount Mod 10 = 0 Then     ' Refresh DGV 7/5/10
                    Me.Refresh()         ' refresh only every 10
                    waitMilliSeconds(1, True)
                End If
                suspendDisplay = False
            End If
            processSpecialKeys(Keys.Down, True, False, False) ' trigger save-to-TM
            tuCount += 1
        Loop
        statusPrefix = ""
        WebBrowserSource.Visible = False
        WebBrowserTarget.Visible = False
        catShowHideUI()
        autoMode = 0
    End Sub
    ''' <summary>
    ''' Prepares a batch run for the current autoMode by checking MT and showing a progress bar; it
    ''' does not step through any segments itself.
    ''' </summary>
    Public Sub loopAllSegments()
        If autoMode = 2 Then        ' "pretranslate" the file 
            setCatMinimalMT()
            If catPretranslateToolWithMT Then
                ' And binds more tightly than Or, so this reads (minimal setup without MT) or
                ' (full setup without MT); either case stops the pretranslation before it starts.
                If catMinimalSetup And Not catMinimalUsesMT Or Not catMinimalSetup And Not catUsesMT Then
                    WfMessageBox("Machine Translation is not active. See Settings > Setup > MT.", 0, "+Tools")
                    Exit Sub
                End If
            End If
            showProgressBar("Translation in progress")
        Else
            ' Modes 3, 6 and 1 each get their own caption; other modes show no progress bar.
            If autoMode = 3 Then showProgressBar("Committing all segments to TM")
            If autoMode = 6 Then showProgressBar("QA check in progress")
            If autoMode = 1 Then showProgressBar("Translate to fuzzy")
        End If
        modelessFormRunning = 0         ' 3/18/09 we have removed modeless calls
        theJob = 0
    End Sub
    ''' <summary>
    ''' Runs the batch loop for the current autoMode: 1 fills empty targets from good fuzzy matches,
    ''' 2, 3 and 4 step through segments with Down, 6 runs QA on each row, and 99 clears the lookup
    ''' arrays for each pass. When the target tier is open, modes 2, 3 and 6 only finalize the cell
    ''' and return. Otherwise the loop runs until end of file or cancel, then restores grid layout
    ''' and flags and forces a save of the block.
    ''' </summary>
    Public Sub loopSegments()         ' we get here both in source (1st Time) and target tiers (autoMode=2 2nd Time)
        Dim origSegID As Integer
        Dim i As Integer
        Dim v As Integer
        Dim fuzzyScore As Integer
        Dim linesExecuted As Integer = 0
        Dim WM5timer As Integer
        blockEvents = False         ' ??is blockEvents now always false
        vbBusy = False
        dgvCellEditing = 0
        busformReturn = 5
        ' Opens the binary file when bStatus is 0.
        If flObject(fileChannel).bStatus = 0 Then openBinaryFile(False)
        docSourceXLIFF = ""
        statusPrefix = ""
        fileLastTU = 0
        ProgressBar1.Visible = False
        LabelProgress.Visible = False

        ' Resets all 20 MT channels; the results in mtTUs and tmTUs are cleared for every channel,
        ' whether it is active or not.
        For mtChannel = 0 To 19
            If isMTactive(mtChannel) Then
                MTtimer(mtChannel) = 0
                flObject(mtChannel).bDataReturn = Nothing
                MTstatus(mtChannel) = 1         '  ??post2002
            End If
            mtTUs(mtChannel) = ""
            tmTUs(mtChannel) = ""
        Next
        sourceAsSeenInBrowser = "" : targetAsSeenInBrowser = "" ' 10/19/09
        If WebBrowserTarget.Visible Then   'NOTE:  Target Tier
            makeGridView2Visible(False, False)
            If autoMode = 2 Or autoMode = 3 Or autoMode = 6 Then
                finalizeCell(True)   ' full on goes to tier 2, arg1=True
                autoMode = 0
                Exit Sub
            End If

        Else     '                                         'NOTE:  Source tier
            ' Column pointer 4 stays 0 for the whole run and is set back to 1 after the loop.
            fnPtr(fileChannel, 4) = 0                ' 4/23/10 when pretranslating set cursor to column zero
            ' Row height is the font size times 2.7, so a 10 point font gives rows 27 high;
            ' wrapping is turned off so every row stays one line high during the run.
            DGV.RowTemplate.Height = uiFont.Size * 2.7        ' font size=10 => 27points (A4)
            DGV.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False    ' All cells single height
            ' suspendDisplay used only with autoMode = 1
            suspendDisplay = False
            If autoMode <> 1 Then displayEditorPage(False, False)     ' had slao set editPageNumber = 0 in there, 3/7/12 handled in sub

            ' v records whether scrollToStart has already run, so mode 6 does not scroll to the
            ' start a second time.
            v = 0
            If autoMode = 2 Or autoMode = 3 Or autoMode = 6 Then         ' process all Source Tier files or targetTransIssue
                blockEvents = False
                vbBusy = False
                scrollToStart()
                v = 1
            End If
            ' Modes 6 and 1 do not enter cell edit here; mode 6 only scrolls to the start if that
            ' has not happened yet, and mode 1 does neither.
            If autoMode <> 6 And autoMode <> 1 Then
                enterCellEdit()
            Else
                If v = 0 And autoMode <> 1 Then scrollToStart()   ' (do once) if we did not move to the first TU in the 'if' above in processing next 4 lines
            End If
            Me.Refresh()
        End If
        If autoMode = 1 Then
            DGV.Select()
            DGV.Focus()
            waitMilliSeconds(1, True)
        End If

        ' An endless loop; it ends only through the Exit Do branches for end of file, low fuzzy
        ' score, tag failure or cancel.
        Do While 1
            suspendDisplay = True           ' FlashIt, changeFont, vbBusy and blockEvents set to False here
            vbBusy = False
            ' Keeps the segment pointer from before this pass, so the code can tell whether the
            ' Down step below moved forward.
            origSegID = fnPtr(fileChannel, 9)
            If autoMode = 99 Then       'rebuilding a TU
                resetTwoDimStringArray(tagList, 0)
                resetTwoDimStringArray(regularTags, 0)
                resetTwoDimStringArray(tagList, 100)
                resetStringArray(tmTUs, -1, False)
                resetStringArray(mtTUs, -1, False)
                tmTUs(21) = "" : mtTUs(21) = ""
                tmTUs(22) = "" : mtTUs(22) = ""
                resetStringArray(foundEntries, -1, False)
            End If
            ' Clears the glossary, TM and candidate state for each segment, so values from the
            ' previous segment do not carry over.
            gloCandidates(0) = w04              ' 2/3/17
            gloCandidates(1) = w04
            qagloCandidates = ""
            catListOfTMmatches = ""             ' reset on next line
            catListOfTargets = w05
            catFoundTUs = 0
            acDoubleHeight = 0
            catTopRatedTU = 0
            Dim cellText As String
            If autoMode = 6 Then        ' QA verify terminology and names
                ' QA reads the ID, source and target directly from the grid row at the current row
                ' pointer.
                currentSegmentID = DGV.Rows(fnPtr(fileChannel, 0)).Cells(0).Value.ToString
                sourceAsSeenInBrowser = DGV.Rows(fnPtr(fileChannel, 0)).Cells(gridSourceIdx).Value.ToString
                targetAsSeenInBrowser = DGV.Rows(fnPtr(fileChannel, 0)).Cells(gridTargetIdx).Value.ToString
                If sourceAsSeenInBrowser.IndexOf(w13) > -1 Or targetAsSeenInBrowser.IndexOf(w13) > -1 Then           ' if !!!Lxxx! replace tag for QA BEFORE purge
                    ListReplace(sourceAsSeenInBrowser, w13 & "," & w10 & ":", 0)  ' restore any plusTools tags for QA 
                    ListReplace(targetAsSeenInBrowser, w13 & "," & w10 & ":", 0)  ' restore any plusTools tags for QA 
                End If
                sourceAsSeenInBrowser = sourceAsSeenInBrowser.Trim
                targetAsSeenInBrowser = targetAsSeenInBrowser.Trim
                oldQAtarget = targetAsSeenInBrowser
                qagloCandidates = ""            ' 1/1/15
                If qaVerifyTerminology Or qaVerifyProperNames Then getWordsFromString(sourceAsSeenInBrowser)
                If qaVerifyTerminology Then
                    ' Minimal setup searches only glossary 0, and only when catMinimalUsesGlo is
                    ' set; a full setup skips glossary 0 by jumping to 1 when userUsesGlo1 is off,
                    ' and stops when glossary 2 is not in use.
                    For whichGlo = 0 To 1   ' search in both glossaries
                        If catMinimalSetup Then
                            If Not catMinimalUsesGlo And whichGlo = 0 Then Exit For
                            If whichGlo = 1 Then Exit For ' no second glossary in catMinimal
                        Else
                            If Not userUsesGlo1 And whichGlo = 0 Then whichGlo = 1
                            If Not userUsesGlo2 And whichGlo = 1 Then Exit For
                        End If
                        For i = 0 To srcWords.Length - 1
                            ' Words of two characters or fewer are not looked up.
                            If srcWords(i).Length > 2 Then findWordInGlossary(i)    ' 'catToolGlo.vb
                        Next
                    Next
                End If
                runAllQA(False)
                ' autoMode is set to 6 again after runAllQA, so the next pass still takes the QA
                ' branch.
                autoMode = 6
                ' The segment pointer is taken from linePtr for the current row before moving down
                ' one row.
                fnPtr(fileChannel, 9) = linePtr(fnPtr(fileChannel, 0), 1)
                scrollSmallDown()
            End If
            If autoMode = 4 Or autoMode = 2 Or autoMode = 3 Or autoMode = 1 Then    ' 12/21/08 autoMode=4 TopMatch Analysis Mode
                processSpecialKeys(Keys.Down, True, False, False)
                ' A pointer that did not change after Down ends the loop only if an end-of-file
                ' marker is also present.
                If fnPtr(fileChannel, 9) = origSegID Then   ' check for EOF  ' dGridInfoHasChanged() not needed here
                    If statusPrefix.IndexOf("End of file!  ") > -1 Or fileLastTU = 2 Then Exit Do 'reached the last line
                End If
                ' A pointer that moved backward means the file wrapped around; mode 1 does not use
                ' this test and ends through its own end-of-file check further below.
                If fnPtr(fileChannel, 9) < origSegID And autoMode <> 1 Then Exit Do    ' EOF detected
            End If
            If autoMode = 1 Then     '  translate to fuzzy match only
                vbBusy = False
                DGV.Select()
                DGV.Focus()
                waitMilliSeconds(1, True)         ' ?! if the DGV doesn't have the focus, the progress bar won't either ??
                ' The score is the three characters at position 4 of tmTUs(0); a score below
                ' autoFuzzyThreshold, or a cancel (busformReturn = 2), ends the run.
                fuzzyScore = wIntVal(wMid(tmTUs(0), 4, 3))        ' tmTUs(0) is highest rated TU
                If fuzzyScore < autoFuzzyThreshold Or busformReturn = 2 Then Exit Do     ' we break out here and below
                ' Only empty target cells are filled; for a filled cell WM5timer stays 0 and the
                ' fill below is skipped.
                cellText = DGV.Rows(fnPtr(fileChannel, 0)).Cells(2).Value.ToString
                WM5timer = 0
                If cellText.Length < 1 Then
                    ' WM5timer is used here to hold the position of w03 in the top TU; the text
                    ' after it is split on tabs into zh.
                    WM5timer = tmTUs(0).IndexOf(w03) + 1        ' NOTE: this code must be duplicated in sub enterCellEdit for autoMode = 0
                    zh = wMid(tmTUs(0), WM5timer + 1, -1).Split(New Char() {cTab})
                End If

                ' zh(6) is read below, so at least seven fields are required.
                If WM5timer > 0 And zh.Length > 6 Then
                    If zh.Length < 6 Then thisEntry = ""
                    If thisEntry Is Nothing Then thisEntry = ""
                    If thisEntry.Length < 2 Then WM5timer = 0   ' 9/11/09 removed unused code
                    thisEntryBeforeEdit = thisEntry
                    newTargetAsSeenInBrowser = convertWFCtagsToXLIFF(zh(6))
                    ' A True result from verifyTags ends the whole run, not just this segment.
                    If verifyTags(False) Then Exit Do         ' 5/21/12 cancel loop
                    insertTargetIntoThisEntry()
                    newTargetAsSeenInBrowser = removePlusToolsTags(newTargetAsSeenInBrowser)        ' 11/20/10 13.11.20
                    ' With catShowNumbers on, the target sits in column 2; otherwise it sits in
                    ' column 1.
                    If catShowNumbers Then WM5timer = 2 Else WM5timer = 1
                    setDGVcellValue(fnPtr(fileChannel, 0), WM5timer, newTargetAsSeenInBrowser)     ' 1 = target
                    updateLineInBlockAndDisk()         ' 1/8/14
                End If     ' 7/10/13 cursor is in the source tier - but is the source tier displayed
                suspendDisplay = True
                blockEvents = True
                vbBusy = True
                ' busformReturn is saved in v around the scroll and the cell edit, and restored
                ' afterward, so its value survives both calls.
                v = busformReturn
                scrollSmallDown()       ' 12/30/09 LEAVES vbBusy = True
                blockEvents = False
                vbBusy = False
                ' The next cell is edited only when no end-of-file marker is set; otherwise the
                ' run ends.
                If statusPrefix.IndexOf("End of file!  ") = -1 And fileLastTU = 0 Then
                    enterCellEdit()
                    busformReturn = v
                Else
                    Exit Do         '4/17/13 need to leave loop; 
                End If
            End If
            suspendDisplay = False
            blockEvents = False        '??
            vbBusy = False          '??  !! if vbBusy = False then blockEvents never true

            ' The grid is repainted on passes 0, 11, 22 and so on.
            If linesExecuted Mod 11 = 0 Then DGV.Refresh()
            suspendDisplay = False
            blockEvents = False
            vbBusy = False
            ' The progress bar is updated only when the current minutes-seconds text is not found
            ' in timeStpProgress; the percent is (block pointer + segment pointer) / file length *
            ' 100, so 1000 + 500 over 3000 gives 50%.
            If progressBarShown And timeStpProgress.IndexOf(DateTime.Now.ToString("mmss")) + 1 = 0 Then
                If flObject(fileChannel).bFileLenChars > 0 Then
                    v = ((flObject(fileChannel).bBlockPointer + fnPtr(fileChannel, 9)) / flObject(fileChannel).bFileLenChars * 100)
                Else
                    v = 0
                End If
                cellText = "Line " & linesExecuted & "       " & v & "%"
                refreshProgressBar(v, cellText)
            End If
            waitMilliSeconds(1, True)		' giv the compiler a coffee break (seems to help w/ crashing with user input)
            ' Cancel codes 2 and 7 set linesExecuted to -15; this value later stops the completion
            ' message from showing.
            If busformReturn = 2 Or busformReturn = 7 Then
                If autoMode <> 1 Then WfMessageBox("The operation was cancelled, but changes made before cancellation remain.", 0, "+Tools")
                linesExecuted = -15
                Exit Do
            End If
            ' At the last line the translation is ended and the grid is scrolled to its end.
            If weHitTheLastLine() Then     ' now in target tier,(before 12 Apr) 15 July
                endTranslation()    '  got to last TU and clean up
                fileLastTU = 0
                scrollToEnd(False)
                DGV.Refresh()
                linesExecuted = -16
                Exit Do
            End If
            linesExecuted += 1
        Loop

        If progressBarShown Then
            closeForm(My.Forms.progressBar)
            progressBarShown = False
        End If
        fnPtr(fileChannel, 4) = 1       ' 4/23/10 only permited for autoMode = 2
        DGV.RowTemplate.Height = uiFont.Size * 2.7        ' font size=10 => 27points (A4)
        ' Wrapping is turned back on, so rows can grow in height again after the single-line
        ' layout used during the run.
        DGV.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True ' 4/9/15 True       ' 4/28/2008 all cells can autoHeight
        displayEditorPage(True, False)     ' set to tier 2 and editPageNumber = 0
        statusPrefix = ""
        WebBrowserTarget.Visible = False
        WebBrowserSource.Visible = False
        dgvCellEditing = 0
        catShowHideUI()
        catSourceChars = 0   ' 9/14/12
        If autoMode = 1 Then
            autoMode = 0    ' 12/31/08
            If busformReturn <> 2 Then DGV_KeyDown(DGV, New KeyEventArgs(Keys.Back Or Keys.Space Or Keys.Alt))
            busformReturn = 1
        End If
        ' autoMode still holds the run's mode at this point, because it is reset only after these
        ' messages.
        If linesExecuted <> -15 Then
            If autoMode = 2 Then WfMessageBox("""Pretranslation"" has been completed", 0, "+Tools")
            If autoMode = 3 Then WfMessageBox("""Commit all"" has been completed", 0, "+Tools")
        End If
        autoMode = 0                     '2/19/13
        ' Setting catBlockIsDirty to 20 forces saveBlockIfneeded to write the block; the flag is
        ' cleared after the binary file is rewritten.
        catBlockIsDirty = 20             ' force a save 2/19/13 saveBlockIfNeeded() will reset to zero
        saveBlockIfneeded(True)
        reWriteBinaryFile()              '2/19/13
        catBlockIsDirty = 0              '2/19/13
        suspendDisplay = False
        blockEvents = False
        vbBusy = False
    End Sub
    ''' <summary>
    ''' Writes one cell of DGV. A row or column out of range is ignored, and an exception from the
    ''' write is caught, with a message shown only when isDebugger is set.
    ''' </summary>
    Public Sub setDGVcellValue(ByVal iRow As Integer, ByVal iCol As Integer, ByVal theValue As String)
        If iRow > -1 And iRow < dgvRowCount Then
            If iCol > -1 And iCol < DGV.Columns.Count Then
                Try
                    DGV.Rows(iRow).Cells(iCol).Value = theValue
                Catch er As Exception
                    If isDebugger Then WfMessageBox("Error setting cell value", 0, "+Tools")
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills tuFields through getTUfieldsReadyForDisplay, then copies the source and target into
    ''' the current row and stores thisEntry in the row's Tag.
    ''' </summary>
    Public Sub updateOneRow()
        getTUfieldsReadyForDisplay()     '9/7/13
        Try
            DGV.Rows(fnPtr(fileChannel, 0)).Cells(gridSourceIdx).Value = tuFields(tuSourceIdx)    ' 1 based
            DGV.Rows(fnPtr(fileChannel, 0)).Cells(gridTargetIdx).Value = tuFields(tuTargetIdx)     ' 1 based
            DGV.Rows(fnPtr(fileChannel, 0)).Tag = thisEntry  ' 1 based (used for non-unicode files,such as XML, DOC, PDF)
        Catch ex As Exception
            If isDebugger Then WfMessageBox("Error cell value", 0, "+Tools")
        End Try
    End Sub
    ''' <summary>
    ''' theKey is passed ByRef; when a move would go past the end of the file (Down with fileLastTU
    ''' = 2) or past the start (Up with fileLastTU = 1), the key is set to 0 so the caller drops it.
    ''' </summary>
    Public Sub warnIfStartEndOfDocument(ByRef theKey As Integer)
        If (statusPrefix.IndexOf("of file!  ") > -1 Or fileLastTU <> 0) And (theKey = Keys.Down Or theKey = Keys.Up) Then
            Dim i As Integer = 0
            If fileLastTU = 2 And theKey = Keys.Down Then i = 1
            If fileLastTU = 1 And theKey = Keys.Up Then i = 1
            If i = 1 Then
                endTranslation()
                ' The save hint is shown only in autoMode 0, when moving Down past the last TU,
                ' and when currentSegmentID does not contain the quoted text "1".
                If autoMode = 0 And currentSegmentID.IndexOf("""1""") + 1 = 0 And fileLastTU = 2 And Not theKey = Keys.Up Then statusPrefix = "If translation is complete, review your document; use " & ctrlKey & "+S to save the translated file. "        'no DGV2, not into LB2 selection mode
                theKey = 0
                fileLastTU = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Grows the label from 1 to 3 times its size in steps of 0.2 and shrinks it back, then
    ''' restores its exact size and colour, because the scaled values need not land back on the
    ''' originals.
    ''' </summary>
    Public Sub flashButton(ByVal theButton As Label)        '10/10/13 removed Timer1 from code (but not from this comment)
        Dim bColor As Color = theButton.BackColor
        Dim origWidth As Integer = theButton.Width
        Dim origHeight As Integer = theButton.Height
        theButton.BringToFront()
        For animation As Single = 1 To 3 Step 0.2
            theButton.Width = origWidth * animation
            theButton.Height = origHeight * animation
            waitMilliSeconds(1, True)
            theButton.Refresh()

        Next
        For animation As Single = 3 To 1 Step -0.2
            theButton.Width = origWidth * animation
            theButton.Height = origHeight * animation
            waitMilliSeconds(1, True)
            theButton.Refresh()
        Next
        theButton.Width = origWidth
        theButton.Height = origHeight
        theButton.BackColor = bColor
    End Sub
    '____________________________________end of frmRtfForWf,1 of 4____________________________________________________________
    Public Sub addTermsToGlossaries()
        ' Adds a glossary term when field 0 is longer than one character and field 1 is not empty.
        If tuFields(0).Length > 1 And tuFields(1).Length > 0 Then addTermsToGlossary()        ' make entry in Terminology Glossary
        Dim tempCatPrefill As Integer
        If WebBrowserTarget.Visible And tempCatPrefill = 0 Then
            ' The target HTML is captured before the cell is closed and written back after edit is
            ' re-entered, so the text being edited is kept.
            Dim s As String = getBrowserSegmentInnerHTML(WebBrowserTarget)
            ' timedKeyCode 27 is the Escape key code, set only while endTranslation runs.
            timedKeyCode = 27          ' 10/16/09
            busformReturn = 5
            endTranslation()
            timedKeyCode = 0        ' 10/16/09
            ' Prefill is turned off while the cell is reopened, so it does not replace the saved
            ' HTML; the earlier setting is restored right after.
            If catPrefill Then tempCatPrefill = 1 Else tempCatPrefill = 0
            catPrefill = False
            enterCellEdit()               ' 10/25/13 no argument is correct, if target Then maxLength = maxTargetLength
            catPrefill = (tempCatPrefill = 1)
            writeElementInnerHTML(WebBrowserTarget, s)             '10/10/13 from addNotePadInnerHTML(theBrowser)
            setActiveControl(True)
        End If
    End Sub
End Class
