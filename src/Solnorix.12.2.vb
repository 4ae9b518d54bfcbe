' Builds and pages the filtered or plain view of the open file into the grid, and keeps the form
' size within the screens. runFilterOnFile makes two passes over the file through
' processEntireFile and leaves the result in singleBlock, dataBlock and singleBlockPtr.
' displayEditorPage then writes that result to a filter file and fills DGV entry by entry from
' dataBlock, using fnPtr(fileChannel, 9) as the shared scan pointer. weHitTheLastLine and
' getNextValidTransUnit scan ahead from that pointer and restore it afterwards. findShowWFSunit
' positions the file, redraws the page and calls findTextInPage to select the matching row.
Imports System.Math
Imports System.IO
Imports System.Text

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the whole-file filter pass with FilterIsApplied at 2, then resets the block and scan
    ''' pointers and sets FilterIsApplied back to 0 before returning. fnPtr(fileChannel, 7) is saved
    ''' and zeroed for the duration of the pass.
    ''' </summary>
    Public Sub runFilterOnFile()
        Dim iln, itemLen, i As Integer
        singleBlock = "" : singleBlockPtr = "" : lastFilterInspectedBlock = -1 : FilterIsApplied(fileChannel) = 2
        linesInsingleBlock = 0 : fnPtr(fileChannel, 2) = 1
        savedGridCntLines = fnPtr(fileChannel, 7)
        fnPtr(fileChannel, 7) = 0
        ' With filter type 3, an indexing pass (job 14) runs first with the filter switched off,
        ' and the type-3 state is restored before the fetch pass.
        If typeOfFilter(fileChannel) = 3 Then
            typeOfFilter(fileChannel) = 0 : FilterIsApplied(fileChannel) = 0
            theJob = 14 : processEntireFile("Indexing the TM") : busFormClose()
            typeOfFilter(fileChannel) = 3 : FilterIsApplied(fileChannel) = 2
        End If
        flObject(fileChannel).bBlockPointer = 0 : fnPtr(fileChannel, 2) = 1
        fnPtr(fileChannel, 9) = 1 : FilterIsApplied(fileChannel) = 2
        filterPointerBlock = -1

        theJob = 6 : processEntireFile("Fetching data") : theJob = 0
        fnPtr(fileChannel, 7) = savedGridCntLines
        flObject(fileChannel).bBlockPointer = 0 : fnPtr(fileChannel, 2) = 1
        fnPtr(fileChannel, 9) = 1 : FilterIsApplied(fileChannel) = 0
        If strBuild1 Is Nothing Then strBuild1 = New System.Text.StringBuilder("")
        If strBuildFilter Is Nothing Then strBuildFilter = New System.Text.StringBuilder(w02 & w02 & w02 & w02)
        ' singleBlock takes whatever strBuild1 holds after the fetch pass, or empty if nothing was
        ' collected.
        singleBlock = strBuild1.ToString
        If typeOfFilter(fileChannel) = 3 Then
            strBuildFilter = New System.Text.StringBuilder(w02 & w02 & w02 & w02)
            busformReturn = 5 : modelessFormRunning = 811
            showProgressBar("Sorting redundant entries")
            ' Appends three characters from position itemLen-2 of each zh item longer than 4
            ' characters. i grows by 3 for every item, appended or not, so a w1310 break goes in
            ' once i passes &H3F2 (1010), that is on the 338th item and then every 337 items.
            For iln = 1 To zh.Length - 1
                itemLen = zh(iln).Length
                If itemLen > 4 Then strBuildFilter.Append(wMid(zh(iln), itemLen - 2, 3))
                If i > &H3F2 Then strBuildFilter.Append(w1310) : i = 0
                i += 3
            Next
            strBuildFilter.Append(w1310)
        End If
        ' dataBlock is set to the filter result here, before displayEditorPage adds its header
        ' line.
        singleBlockPtr = strBuildFilter.ToString : dataBlock = singleBlock
    End Sub

    Public Sub displayEditorPage(selectThatCell As Boolean, Optional ByVal keepDataBlock As Boolean = False)
        ' The page is not redrawn while the grid is busy, display is suspended or the form is
        ' quitting.
        If vbBusy And blockEvents And isPcom Then Exit Sub
        If suspendDisplay Or isGridBusy Or isQuit Then Exit Sub
        Dim iCaret1, idxRow, adder, idx, blockRetries, gridSpace As Integer, LineBeginPtrCache As Long
        Dim filterTxt As String
        LineAfterEndText = ""

        If fnPtr(fileChannel, 5) > 0 Then
            If tagList(0, 0).Length > 0 Then
                resetTwoDimStringArray(tagList, 0)
                resetTwoDimStringArray(tagList, 100)
            End If
            ' A warning is shown when either language code is still outside 2 to 5 characters
            ' after getLanguages runs.
            If (flObject(fileChannel).bSourceLang.Length < 2) Or (flObject(fileChannel).bTargetLang.Length < 2) Then
                getLanguages()
                idx = 1
                If (flObject(fileChannel).bSourceLang.Length < 2) Or (flObject(fileChannel).bSourceLang.Length > 5) Then idx = 0
                If (flObject(fileChannel).bTargetLang.Length < 2) Or (flObject(fileChannel).bTargetLang.Length > 5) Then idx = 0
                If idx = 0 Then WfMessageBox("Two languages are needed to open this file! Results may be random.", 0, "+Tools")
            End If
        End If

        lastPageDisplayed = False : If dgvRowHeight < 20 Then dgvRowHeight = 24
        If flObject(fileChannel).bStatus = 0 Then
            ' With no open file, the grid is emptied and blockEvents stays True.
            blockEvents = True : DGV.Rows.Clear() : dgvRowCount = 0 : Exit Sub
        End If
        If fileName(fileChannel, 0).IndexOf("://") > -1 Or typeOfFilter(fileChannel) <> 0 Then _
            ToolStripStatusLabel1.Text = "Fetching data"

        ' The filter is built only when it is pending (state 2), no filter text is held yet, and
        ' the file is local.
        If singleBlock.Length < 10 And Not keepDataBlock And _
            FilterIsApplied(fileChannel) = 2 And fileName(fileChannel, 0).IndexOf("://") = -1 Then
            If theJob = 0 Or theJob = 6 Then
                resetsingleBlock() : runFilterOnFile()
                ' "Suspicious TUs" is a temporary label for type 7. It goes into the header line
                ' and is then cleared from findFilter.
                If findFilter(fileChannel, 2).Length < 1 And typeOfFilter(fileChannel) = 7 Then findFilter(fileChannel, 2) = "Suspicious TUs"
                filterTxt = "  FileCharacters=" & flObject(fileChannel).bFileLenChars & "; Filter=" & findFilter(fileChannel, 2)
                If findFilter(fileChannel, 2).IndexOf("Suspicious TUs") > -1 Then findFilter(fileChannel, 2) = ""
                filterTxt += "    (" & String.Format("{0:#,##0}", linesInsingleBlock) & " lines);" & w09 & "%S=00" & w1310
                If singleBlock.Length > 10 Then singleBlock = filterTxt & singleBlock
                strBuild1 = New System.Text.StringBuilder("")
                If singleBlock.Length > 10 Then
                    ' bFileLenChars takes the length of the filter result before the header and
                    ' end marker are added, because dataBlock still holds the value set at the end
                    ' of runFilterOnFile.
                    flObject(fileChannel).bFileLenChars = dataBlock.Length
                    ' The filter text, the end marker and the singleBlockPtr data are saved
                    ' together in the filter file, and FilterIsApplied becomes 1.
                    singleBlock = singleBlock & w1310 & "§END!OF!FLT§" & w1310 & singleBlockPtr & w1310
                    dataBlock = singleBlock
                    filterTxt = makeFltFileName(fileName(fileChannel, 0))
                    If filterTxt.Length > 2 Then writeStringIntoFile(filterTxt, dataBlock)
                    Button1.Visible = True : FilterIsApplied(fileChannel) = 1
                Else
                    Button1.Visible = False : FilterIsApplied(fileChannel) = 0 : dataBlock = ""
                End If
            End If
        End If

        idx = 0 : iCaret1 = 0
        If flObject(fileChannel).bBlockPointer < 0 Then flObject(fileChannel).bBlockPointer = 0
        ' Near the end of the file (within 100 characters), the block is always reread, and
        ' jumping to the last line is cancelled unless autoMode is set.
        If fnPtr(fileChannel, 2) + flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - 100 Then
            If autoMode = 0 Then allowGoToLastLine = False
            keepDataBlock = False
        End If
        ' Retries after an empty page compute their block pointer from this starting value.
        LineBeginPtrCache = flObject(fileChannel).bBlockPointer
        Do
            If Not keepDataBlock Or dataBlock.Length < 10 Then
                readBinaryText(flObject(fileChannel).bBlockPointer, True)
                If allowGoToLastLine And thisIsTheLastBlock() Then _
                       fnPtr(fileChannel, 9) = dataBlock.Length : moveBackInFileNbrOfLines(1) : grabPageBackward(60)
                If fnPtr(fileChannel, 2) < 1 Then fnPtr(fileChannel, 2) = 1
            End If

            If fnPtr(fileChannel, 2) > dataBlock.Length - 100 Then fnPtr(fileChannel, 2) = 1
            adder = 0
            If fnPtr(fileChannel, 2) > 2 Then
                ' Steps back over a run of line-break characters, then forward one, so the pointer
                ' ends one past the last non-break character before the run.
                Do While w1310.IndexOf(wMid(dataBlock, fnPtr(fileChannel, 2), 1)) > -1 And fnPtr(fileChannel, 2) > 2
                    fnPtr(fileChannel, 2) -= 1 : adder = 1
                Loop
                If adder = 1 Then fnPtr(fileChannel, 2) += 1
            End If
            fnPtr(fileChannel, 9) = fnPtr(fileChannel, 2)
            If fnPtr(fileChannel, 9) < 1 Then fnPtr(fileChannel, 9) = 1 : fnPtr(fileChannel, 2) = 1

            blockEvents = True : DGV.Rows.Clear() : dgvRowCount = 0
            If dataBlock.Length < 10 Then updateStatusBar() : Exit Sub

            gridHeight = gridColumnHeaderHeight : isDisplaying = True
            ' Snaps the scan pointer to the start of the entry at or near it. Finding none far
            ' into the block moves the view back four lines.
            idxRow = posStartTag(dataBlock, fnPtr(fileChannel, 9) - 2)
            If idxRow = 0 And fnPtr(fileChannel, 9) > 100 Then moveBackInFileNbrOfLines(4)
            If idxRow > 1 Then fnPtr(fileChannel, 9) = idxRow
            utf8Delta = 0
            If fnPtr(fileChannel, 3) <> 5 Then
                If flObject(fileChannel).bUnicode = 3 And fnPtr(fileChannel, 9) > 2 Then
                    filterTxt = wMid(dataBlock, 1, fnPtr(fileChannel, 9) - 1)
                    utf8Delta = diffUTF16toUTF8(filterTxt)
                End If
            End If
            Do
                setStartEndOfEntry(iCaret1, thisEntry)
                If thisEntryXlfIdx.Length < 2 Then thisEntryXlfIdx = catTool.getCatIdxMarker(thisEntry)
                If fnPtr(fileChannel, 9) < 1 Or fnPtr(fileChannel, 9) > dataBlock.Length - 4 Then iCaret1 = 0 : thisEntry = ""
                Do While fnPtr(fileChannel, 9) < 1 Or iCaret1 < 1 Or iCaret1 < fnPtr(fileChannel, 9)
                    If fileName(fileChannel, 0).IndexOf("://") > -1 And idx > 2 Then Exit Do
                    If isLastBlock Or lastPageDisplayed Or (flObject(fileChannel).bBlockPointer + dataBlock.Length + utf8Delta > flObject(fileChannel).bFileLenChars - 9) Then Exit Do ' probably reached end of file
                    If dataBlock.Length < 10 Or idx > 16 Then Exit Do
                    addOneBlock() : If dataBlock.Length > 2000000 Then fnPtr(fileChannel, 9) = 0 : Exit Do
                    recordCache() : idx += 1
                    setStartEndOfEntry(iCaret1, thisEntry)
                    If iCaret1 > fnPtr(fileChannel, 9) Or dataBlock.Length < 10 Or dgvRowCount > 99 Then Exit Do
                Loop
                blockEvents = True
                If fnPtr(fileChannel, 9) < 1 Or iCaret1 < 1 Or iCaret1 < fnPtr(fileChannel, 9) Or dgvRowCount > 99 Then Exit Do
                idxRow = gridHeight
                ' lineStatusAndSplit returning 1 means the entry gets a grid row. The height added
                ' is that of the previous row, so an overflow is only seen after one row too many
                ' is in; that row is removed and its text is kept in LineAfterEndText.
                If lineStatusAndSplit(thisEntry, True) = 1 Then
                    If dgvRowCount > 0 Then
                        If fnPtr(fileChannel, 4) = 1 Then
                            gridHeight += DGV.Rows(dgvRowCount - 1).Height
                        Else
                            gridHeight += dgvRowHeight
                        End If
                        If gridHeight > gridMaxHeight Then
                            gridHeight = idxRow : idxRow = -16
                            If Not DGV.Rows(dgvRowCount - 1).Tag Is Nothing Then LineAfterEndText = DGV.Rows(dgvRowCount - 1).Tag.ToString
                            DGV.Rows.Remove(DGV.Rows(dgvRowCount - 1)) : Exit Do
                        End If
                    End If

                    linePtr(dgvRowCount, 0) = thisLinePtr
                    linePtr(dgvRowCount, 1) = fnPtr(fileChannel, 9)

                    If tuFields.Length < dgvColumnCount(fileChannel) - 1 Then resetStringArray(tuFields, dgvColumnCount(fileChannel) - 1, True)
                    getTUfieldsReadyForDisplay()
                    ' The grid takes at most 14 fields per row.
                    If tuFields.Length > 13 Then ReDim Preserve tuFields(13)
                    DGV.Rows.Add(tuFields)
                    If fnPtr(fileChannel, 3) = 5 And catShowNumbers And autoMode = 0 Then colorNumberInDgv(dgvRowCount)
                    If thisLineIsSelected Then DGV.Rows(dgvRowCount).DefaultCellStyle.BackColor = gridSelectedBackground
                    DGV.Rows(dgvRowCount).Tag = thisEntry
                    dgvRowCount += 1

                    If dgvRowCount = 1 Then
                        If fnPtr(fileChannel, 4) = 1 Then
                            DGV.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
                            DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                        Else
                            DGV.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False
                            DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
                            ' Without wrapping, the real first-row height sets the page size. For
                            ' example, a 500-pixel grid with a 24-pixel header and 22-pixel rows
                            ' gives CInt(476/22) = 22 visible lines and gridMaxHeight 484.
                            If dgvRowHeight <> DGV.Rows(0).Height Then
                                dgvRowHeight = DGV.Rows(0).Height : gridSpace = DGV.Height - DGV.ColumnHeadersHeight
                                If dgvRowHeight > 0 Then gridMaxVisibleLines = CInt(gridSpace / dgvRowHeight)
                                gridMaxHeight = dgvRowHeight * gridMaxVisibleLines
                            End If
                        End If
                    End If
                End If

                If dgvRowCount > 0 Then linePtr(dgvRowCount - 1, 2) = gridHeight
                ' Moves past the entry just shown, or by one character if its end was not past the
                ' pointer, then skips up to 16 whitespace characters.
                If iCaret1 > 0 Then
                    If iCaret1 >= fnPtr(fileChannel, 9) Then fnPtr(fileChannel, 9) = iCaret1 + 1 Else fnPtr(fileChannel, 9) += 1
                Else
                    fnPtr(fileChannel, 9) += 1
                End If
                idxRow = 0
                Do While fnPtr(fileChannel, 9) < dataBlock.Length - 1 And listOfWhiteSpaces.IndexOf(wMid(dataBlock, fnPtr(fileChannel, 9), 1)) > -1 And idxRow < 16
                    fnPtr(fileChannel, 9) += 1 : idxRow += 1
                Loop
            Loop
            hasUnprintables = False
            If idxRow <> -16 And dgvRowCount > 0 Then gridHeight += DGV.Rows(dgvRowCount - 1).Height
            dgvRowCount = DGV.Rows.Count
            If dgvRowCount > 0 Then
                ' Stores a closing position after the last row, as its tag length plus the
                ' diffUTF16toUTF8 correction, so the end of the page can be found the same way as
                ' row starts.
                filterTxt = DGV.Rows(dgvRowCount - 1).Tag.ToString : idxRow = filterTxt.Length + diffUTF16toUTF8(filterTxt)
                linePtr(dgvRowCount, 0) = linePtr(dgvRowCount - 1, 0) + idxRow
                linePtr(dgvRowCount, 1) = linePtr(dgvRowCount - 1, 1) + idxRow
                If fnPtr(fileChannel, 4) = 1 Then DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells _
                    Else DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            Else
                If fnPtr(fileChannel, 3) <> 5 Then
                    keepDataBlock = False : dataBlock = "" : allowGoToLastLine = True : isLastBlock = True
                    ' An empty page starts a reread earlier in the file. The new pointer is always
                    ' taken from LineBeginPtrCache: half a block back on the first two tries, then
                    ' one block minus 1024. The outer loop repeats while the pointer is above 10
                    ' and fewer than 256 tries have been made.
                    If blockRetries < 2 Then flObject(fileChannel).bBlockPointer = LineBeginPtrCache - CInt(fileBlockSize / 2) _
                    Else flObject(fileChannel).bBlockPointer = LineBeginPtrCache - (fileBlockSize - 1024)
                    fnPtr(fileChannel, 2) = 0 : fnPtr(fileChannel, 9) = 1
                    blockRetries += 1
                    If flObject(fileChannel).bBlockPointer > 10 And blockRetries < 256 Then Continue Do
                End If
                If isLastBlock Then If Not lastPageDisplayed Then lastPageDisplayed = weHitTheLastLine()
            End If
            blockEvents = False : vbBusy = False : idx = 0
            If dgvRowCount > 0 Then
                DGV.FirstDisplayedScrollingRowIndex = 0
                If Not isGridKeyDown And Not keepDataBlock Then
                    If selectThatCell Then
                        selectCell(False) : idx = 1
                    Else
                        dgvVerifySelectedLineColumn(False) : setScroll()
                    End If
                End If
            End If

            ' When a cell was selected, the status bar and active control are not updated here.
            If Not isGridKeyDown And Not keepDataBlock And idx = 0 Then updateStatusBar() : setActiveControl(False)
            If securityWarning.Length > 2 Then WfMessageBox(securityWarning, 0, "+Tools")
            If fileName(fileChannel, 0).IndexOf("://") > -1 Then ToolStripStatusLabel1.Text = ""
            allowGoToLastLine = False : wasDisplayed = True
            If DGV.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True Then _
                DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            isDisplaying = False
            Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Colours the first cell from the entry just built, so it must run while tuFields and
    ''' thisEntry still hold that row. An empty target, an approved entry and anything else each get
    ''' their own back colour.
    ''' </summary>
    Public Sub colorNumberInDgv(gridRow As Integer)
        If gridRow < 0 Or gridRow > DGV.Rows.Count - 1 Then Exit Sub
        If tuFields(tuTargetIdx).Length < 2 Then
            DGV(0, gridRow).Style.BackColor = editorTarget0ColorBack
        ElseIf thisEntry.IndexOf("approved=""yes") > -1 Then
            DGV(0, gridRow).Style.BackColor = editorTarget100ColorBack
        Else
            DGV(0, gridRow).Style.BackColor = editorTargetFuzzyColorBack
        End If
        If currentTheme = 1 Then DGV(0, gridRow).Style.ForeColor = Color.Black
    End Sub

    ''' <summary>
    ''' Returns the start of the next entry beginning more than 10 characters after iPos whose first
    ''' 100 characters do not contain "untranslatable", or 0 if there is none. Each skipped entry
    ''' restarts the search 10 characters past its own start.
    ''' </summary>
    Public Function getNextValidTransUnit(iPos As Integer) As Integer
        Dim idx As Integer
Bck:    idx = posStartTag(dataBlock, iPos + 10)
        If idx > 0 Then
            If wMid(dataBlock, idx, 100).IndexOf("untranslatable") = -1 Then Return idx
            iPos = idx : GoTo Bck
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Reports whether nothing displayable follows the current page. Every exit puts the scan
    ''' pointer back to its value on entry.
    ''' </summary>
    Public Function weHitTheLastLine() As Boolean
        Dim iPtr, loops, lenToDgv, idxRow As Integer
        Dim txt As String
        iPtr = fnPtr(fileChannel, 9) : fnPtr(fileChannel, 9) += 10 ' + exempt last record if before an untranslatable
        Do While fnPtr(fileChannel, 9) > 0 And loops < 256
            txt = ""
            setStartEndOfEntry(lenToDgv, txt)
            If lenToDgv = 0 Or fnPtr(fileChannel, 9) = 0 Then
                ' True only when no further usable entry exists in the block and this is the
                ' file's last block.
                If getNextValidTransUnit(iPtr + 10) = 0 Then If thisIsTheLastBlock() Then _
                    fnPtr(fileChannel, 9) = iPtr : Return True
                fnPtr(fileChannel, 9) = iPtr : Return False
            End If
            ' A displayable entry found after the first two steps means more of the file remains
            ' to show.
            If lineStatusAndSplit(txt, True) = 1 And loops > 1 Then fnPtr(fileChannel, 9) = iPtr : Return False
            If idxRow = 1 Then fnPtr(fileChannel, 9) = iPtr : Return False
            loops += 1 : If lenToDgv > fnPtr(fileChannel, 9) Then fnPtr(fileChannel, 9) = lenToDgv + 4 _
                Else fnPtr(fileChannel, 9) += 4
            lenToDgv = fnPtr(fileChannel, 9)
        Loop
        fnPtr(fileChannel, 9) = iPtr : Return False
    End Function

    ''' <summary>
    ''' The TU is a tab-separated row, and w09x12 is appended so the source and target indexes stay
    ''' within zh. A negative thePtr is replaced by a number read from the postCommandWFR reply
    ''' after its first w13.
    ''' </summary>
    Public Sub findShowWFSunit(theTU As String, thePtr As Integer)
        Dim result As String = "", searchText As String, idx As Integer
        If FilterIsApplied(fileChannel) > 0 Then WfMessageBox("This is not available in filtered mode.", 0, "+Tools") : Exit Sub
        zh = (theTU & w09x12).Split(cTab)
        searchText = zh(tuSourceIdx) : If searchText.Length < 2 Then searchText = zh(tuTargetIdx)
        If thePtr < 0 Then
            If fnPtr(fileChannel, 6) <> 0 Then result = postCommandWFR(8, theTU) Else result = postCommandWFR(8, theTU)
            idx = result.IndexOf(w13) + 1 : If idx > 4 Then thePtr = wIntVal(wMid(result, idx + 1, -1))
        End If
        If thePtr < 0 Then
            scrollToEnd(False)
        Else
            ' Opens the page 100 characters before the found position, then four lines further
            ' back, so the unit has context above it.
            flObject(fileChannel).bBlockPointer = thePtr - 100 : fnPtr(fileChannel, 2) = 1
            moveBackInFileNbrOfLines(4)
            displayEditorPage(False, False)
            findTextInPage(searchText)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the find settings with a case-insensitive, non-whole-word search for cellToFind,
    ''' and restores them after the scan. The first row whose tag matches becomes current. Its
    ''' column is the first cell that matches, or 0 when only the tag does. If no row matches, the
    ''' current row is left as it was.
    ''' </summary>
    Public Sub findTextInPage(cellToFind As String)
        Dim idxRow, idxCol As Integer
        Dim rVal As System.StringComparison, txt1 As String
        Dim bolLastLineOnly, rV As Boolean, rVal1 As String
        rVal = findCase(fileChannel) : rV = findWW(fileChannel) : rVal1 = findText(fileChannel)
        bolLastLineOnly = findNextIcon.Visible
        findCase(fileChannel) = StringComparison.OrdinalIgnoreCase
        findWW(fileChannel) = False : findText(fileChannel) = cellToFind
        blockEvents = False
        For idxRow = 0 To dgvRowCount - 1
            txt1 = DGV.Rows(idxRow).Tag.ToString
            If FoundText(txt1, 1, False) > 0 Then
                For idxCol = 0 To DGV.ColumnCount - 1
                    txt1 = DGV.Rows(idxRow).Cells(idxCol).Value.ToString
                    If FoundText(txt1, 1, False) > 0 Then fnPtr(fileChannel, 1) = idxCol : Exit For
                Next
                If idxCol > DGV.ColumnCount - 1 Then fnPtr(fileChannel, 1) = 0
                Exit For
            End If
        Next
        If idxRow < dgvRowCount Then fnPtr(fileChannel, 0) = idxRow
        findText(fileChannel) = rVal1 : findWW(fileChannel) = rV
        findNextIcon.Visible = bolLastLineOnly : findCase(fileChannel) = rVal : selectCell(False)
    End Sub

    Public Sub sanityMainWidthHeight()
        Dim i As Integer
        If windowIsMaximized Then Exit Sub
        i = Screen.AllScreens.Count ' sanity check main form size vs current screen size
        screenMaxWidth = 0
        screenMaxHeight = 0
        ' Widths and heights of all screens' working areas are summed, then raised to at least
        ' 1000 by 700.
        For i = 0 To Screen.AllScreens.Count - 1
            screenMaxWidth += Screen.AllScreens(i).WorkingArea.Width
            screenMaxHeight += Screen.AllScreens(i).WorkingArea.Height
        Next
        If screenMaxWidth < 1000 Then screenMaxWidth = 1000
        If screenMaxHeight < 700 Then screenMaxHeight = 700
        ' With no stored size, the form opens at 80% of the primary screen, 25 pixels from the
        ' top-left corner.
        If formWidth = 0 And formHeight = 0 Then
            formWidth = CInt(Screen.PrimaryScreen.Bounds.Width * 0.8)
            formHeight = CInt(Screen.PrimaryScreen.Bounds.Height * 0.8)
            formLeft = 25 : formTop = 25
        End If
        sanitizeSizes(formLeft, formTop, formWidth, formHeight, "Main")
    End Sub

End Class
