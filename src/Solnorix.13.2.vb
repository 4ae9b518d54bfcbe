Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Text


Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form


#Region " row utilities "

    ''' <summary>
    ''' Rescales every visible column so the widths fill ResultsGrid.Width, and records the results
    ''' in xCol for the current channel. When forceSize is above zero, the column at colIdx keeps
    ''' its width. Worked example: a grid 1000 wide, forceSize 200 on column 2, and columns 0, 1 and
    ''' 3 at 100, 300 and 400 give a factor of (1000 - 200 - 2) / 800 = 0.9975. The scaled widths
    ''' 99.75, 299.25 and 399 are stored as 100, 299 and 399. With column 2 at 200 the sum is 998,
    ''' so column 0 gains the missing 1.
    ''' </summary>
    Sub equalizeColumns(forceSize As Integer, colIdx As Integer)
        If AppState.isQuit Or ResultsGrid.Columns.Count < 1 Then Exit Sub
        Dim gridFactor As Single
        ' colWidth holds up to 21 column widths in slots 0 to 20; slot 21 is the running total, so
        ' dgvColumnCount must stay at 21 or fewer.
        Dim colWidth(21), tWidth, i, availSpace As Integer
        ' The entry values of blockEvents and isGridBusy are kept in vis and gW and put back on
        ' both exits, so a caller that had already set them finds them still set.
        Dim vis As Boolean = AppState.blockEvents
        Dim wasEmpty As Boolean
        Dim gW As Boolean = AppState.isGridBusy
        AppState.blockEvents = True
        AppState.isGridBusy = True
        If AppState.dgvRowCount < 1 Then
            wasEmpty = True
            ' A grid with no rows gets one placeholder row while widths are measured; it is
            ' removed again at the end, and before the two-column exit, with events still blocked.
            ResultsGrid.Rows.Add("AA,AA".Split(","))
        End If

        availSpace = ResultsGrid.Width
        ' When fnPtr(fileChannel, 4) is 1 outside mode 5, only the source and target columns are
        ' sized, to 49.9% and 50% of the grid width. The scaling below is skipped and xCol is not
        ' updated on this path.
        If AppState.fnPtr(AppState.fileChannel, 4) = 1 And AppState.fnPtr(AppState.fileChannel, 3) <> 5 Then
            tWidth = ResultsGrid.Width
            ResultsGrid.Columns(AppState.gridSourceIdx).Width = tWidth * 0.499
            ResultsGrid.Columns(AppState.gridTargetIdx).Width = tWidth * 0.5
            If wasEmpty Then ResultsGrid.Rows.Clear()
            AppState.blockEvents = vis
            AppState.isGridBusy = gW
            Exit Sub
        End If

        ' In mode 3, the headers of columns 7 to 10 take the non-empty names in propSel(0) to
        ' propSel(3); i is 0 here because it has not been assigned yet.
        If AppState.fnPtr(AppState.fileChannel, 3) = 3 Then
            While i <= 3
                If AppState.propSel(i).Length > 0 Then ResultsGrid.Columns(7 + i).HeaderText = AppState.propSel(i)
                i += 1
            End While
        End If
        colWidth(21) = 0  ' width after last column
        ' Every column adds to the sum, visible or not, except the kept column, whose space is
        ' taken out through forceSize instead.
        For i = 0 To AppState.dgvColumnCount(AppState.fileChannel) - 1
            colWidth(i) = ResultsGrid.Columns(i).Width
            If forceSize > 0 And i = colIdx Then
            Else
                gridFactor += colWidth(i)
            End If
        Next i
        ' If the other columns add up to 0, the factor is left at 0.
        If gridFactor > 0 Then gridFactor = (availSpace - forceSize - 2) / gridFactor
        For i = 0 To AppState.dgvColumnCount(AppState.fileChannel) - 1
            If forceSize > 0 And i = colIdx Then
                ' do not adjust
            Else
                If ResultsGrid.Columns(i).Visible Then ResultsGrid.Columns(i).Width = colWidth(i) * gridFactor
            End If
            ' Hidden and kept columns are recorded at their current width, and no width below 1 is
            ' stored in xCol by this method.
            AppState.xCol(AppState.fileChannel, i) = ResultsGrid.Columns(i).Width
            If AppState.xCol(AppState.fileChannel, i) < 1 Then AppState.xCol(AppState.fileChannel, i) = 1
            colWidth(21) += AppState.xCol(AppState.fileChannel, i)
        Next
        ' The rounding remainder, positive or negative, goes to column 0, so the recorded widths
        ' add up to one less than the grid width.
        i = availSpace - colWidth(21) - 1
        If i Then
            AppState.xCol(AppState.fileChannel, 0) += i
            ResultsGrid.Columns(0).Width = AppState.xCol(AppState.fileChannel, 0)
        End If
        If wasEmpty Then
            AppState.blockEvents = True
            ResultsGrid.Rows.Clear()
            AppState.dgvRowCount = 0
        End If
        AppState.blockEvents = vis
        AppState.isGridBusy = gW
    End Sub


    ''' <summary>
    ''' Encodes a number as two characters: the quotient and the remainder by 65501, each offset by
    ''' 33. For example, 70000 gives 1 and 4499, i.e. character codes 34 and 4532, and selectLine
    ''' finds a row's marker in the block text by this pair. Convert.ToChar throws an
    ''' OverflowException when a code passes 65535, which for the first character means a decPtr
    ''' above roughly 4.29 billion.
    ''' </summary>
    Function linePtrFromDecimal(decPtr As Long) As String
        Dim i, j As Integer
        i = (decPtr \ 65501) + 33
        j = (decPtr Mod 65501) + 33
        Return Convert.ToChar(i).ToString & Convert.ToChar(j).ToString
    End Function


    ''' <summary>
    ''' Toggles the selection of one row. Its key is the encoded linePtr(row, 0) followed by w13. A
    ''' w04 in front of the key is replaced by w05 and the row painted with gridBackColor; otherwise
    ''' a w05 is replaced by w04 and the row painted with gridSelectedBackground. The same flip is
    ''' written to the first matching pair in singleBlockPtr, keyed by the two encoded characters
    ''' without w13. If neither form of the key is found, only the redraw happens.
    ''' </summary>
    Sub selectLine()
        If AppState.fnPtr(AppState.fileChannel, 3) = 5 Or AppState.fnPtr(AppState.fileChannel, 3) = 6 Or AppState.fnPtr(AppState.fileChannel, 3) = 7 Then Exit Sub
        If AppState.vbBusy Then Exit Sub
        If ResultsGrid.CurrentCell Is Nothing Then Exit Sub
        Dim rowN, pos, linePtrColor As Integer
        Dim linePtr As String = ""
        Dim linePtrText As String = ""
        ' The row acted on is fnPtr(fileChannel, 0), not the current cell, though a missing
        ' current cell still ends the call.
        rowN = AppState.fnPtr(AppState.fileChannel, 0)
        linePtr = linePtrFromDecimal(AppState.linePtr(rowN, 0)) & AppState.w13
        ' IndexOf is 0-based, so the +1 turns a hit into wMid's 1-based position and a miss into
        ' 0.
        pos = AppState.dataBlock.IndexOf(AppState.w04 & linePtr, StringComparison.Ordinal) + 1
        If pos > 0 Then
            ' Replace changes every copy of the key in dataBlock, while writeToString changes the
            ' single marker character at pos in singleBlockPtr.
            AppState.dataBlock = AppState.dataBlock.Replace(AppState.w04 & linePtr, AppState.w05 & linePtr)
            ResultsGrid.Rows(rowN).DefaultCellStyle.BackColor = AppState.gridBackColor
            pos = AppState.singleBlockPtr.IndexOf(AppState.w04 & AppState.wMid(linePtr, 1, 2), StringComparison.Ordinal) + 1
            If pos > 0 Then AppState.writeToString(AppState.singleBlockPtr, pos, 1, AppState.w05)
        Else
            pos = AppState.dataBlock.IndexOf(AppState.w05 & linePtr, StringComparison.Ordinal) + 1
            If pos > 0 Then
                AppState.dataBlock = AppState.dataBlock.Replace(AppState.w05 & linePtr, AppState.w04 & linePtr)
                ResultsGrid.Rows(rowN).DefaultCellStyle.BackColor = AppState.gridSelectedBackground
                pos = AppState.singleBlockPtr.IndexOf(AppState.w05 & AppState.wMid(linePtr, 1, 2), StringComparison.Ordinal) + 1
                If pos > 0 Then AppState.writeToString(AppState.singleBlockPtr, pos, 1, AppState.w04)
            End If
        End If
        ' The row is drawn again in its new colour (Mono does not redraw it for a changed row style).
        ResultsGrid.InvalidateRow(rowN)
        ' singleBlock becomes a copy of the changed dataBlock and strBuildFilter is rebuilt from
        ' singleBlockPtr, so all three carry the same flip.
        AppState.singleBlock = AppState.dataBlock
        AppState.strBuildFilter = New StringBuilder(AppState.singleBlockPtr)
    End Sub


    ''' <summary>
    ''' Tells whether the current block reaches the end of the file. The block pointer plus the
    ''' block length, counted as at least fileBlockSize, must pass the file length less a margin of
    ''' 250 characters, or 50 when fnPtr(fileChannel, 6) is 1. For example, a file of 100000 with
    ''' pointer 60000 and block 40000 gives 100000 &gt; 99750, so True.
    ''' </summary>
    Function thisIsTheLastBlock() As Boolean
        Dim chunk As Integer = 250
        If AppState.fnPtr(AppState.fileChannel, 6) = 1 Then chunk = 50
        Dim lBlk As Integer = AppState.dataBlock.Length
        If lBlk < AppState.fileBlockSize Then lBlk = AppState.fileBlockSize
        If AppState.flObject(AppState.fileChannel).bBlockPointer + lBlk > AppState.flObject(AppState.fileChannel).bFileLenChars - chunk Then Return True
        Return False
    End Function


    ''' <summary>
    ''' Pages down. On the last page outside auto mode it only selects the last row; otherwise it
    ''' draws the next page and, in auto mode, finds the selection again among the first five rows.
    ''' </summary>
    Sub scrollLargeDown()
        If AppState.isPcom Or AppState.flObject(AppState.fileChannel).bStatus = 0 Then Exit Sub
        AppState.suspendDisplay = False
        If Not dgvVerifySelectedLineColumn(False) Then Exit Sub
        If Not WebBrowserTarget.Visible Then AppState.fileLastTU = 0
        Dim i As Integer
        If AppState.lastPageDisplayed And AppState.autoMode = 0 Then
            AppState.fnPtr(AppState.fileChannel, 0) = AppState.dgvRowCount - 1
            selectCell(False)
        Else
            ' The next page is drawn from the last row's linePtr(row, 1), copied into both
            ' positions.
            AppState.fnPtr(AppState.fileChannel, 2) = AppState.linePtr(AppState.dgvRowCount - 1, 1)
            AppState.fnPtr(AppState.fileChannel, 9) = AppState.fnPtr(AppState.fileChannel, 2)
            ' LineAfterEndText is saved before displayEditorPage runs; the saved value is what the
            ' new rows' tags are searched for.
            Dim tempOldTag As String = AppState.LineAfterEndText
            If AppState.autoMode Then AppState.allowGoToLastLine = False
            displayEditorPage(True, False)
            If AppState.autoMode Then
                ' The loop ends with i at the matching row, at dgvRowCount when the page has fewer
                ' rows, or at 5 when nothing matched, and only the first case passes the test
                ' below. For example, a match in row 2 selects row 2, while a 3-row page with no
                ' match leaves i = 3 and falls back to row 0.
                For i = 0 To 4 ' give it a bit of wiggle room
                    If i > AppState.dgvRowCount - 1 Then Exit For
                    AppState.fnPtr(AppState.fileChannel, 0) = 0
                    If ResultsGrid.Rows(i).Tag.ToString.IndexOf(tempOldTag) > -1 Then Exit For
                Next
                If i < 5 And i < AppState.dgvRowCount Then
                    AppState.fnPtr(AppState.fileChannel, 0) = i
                Else
                    If AppState.isDebugger Then AppState.WfMessageBox("Sync problem after a ScrollLargeDown", 0, "+Tools")
                    AppState.fnPtr(AppState.fileChannel, 0) = 0
                End If
                selectCell(False)
                ResultsGrid.Refresh()
                waitMilliSeconds(1, True)
            End If
            ' When this block ends the file and auto mode is off, the last row is selected
            ' instead.
            If thisIsTheLastBlock() And AppState.autoMode = 0 Then
                AppState.fnPtr(AppState.fileChannel, 0) = AppState.dgvRowCount - 1
                selectCell(False)
            End If
            ' fnPtr(fileChannel, 9) ends on linePtr(row, 0) of the selected row.
            AppState.fnPtr(AppState.fileChannel, 9) = AppState.linePtr(AppState.fnPtr(AppState.fileChannel, 0), 0)
        End If
    End Sub


    ''' <summary>
    ''' Pages up. It first tries to walk back a page's worth of rows inside the current block,
    ''' starting from the first row's position. It falls back to rewinding through earlier file
    ''' blocks when that walk does not land before fnPtr(fileChannel, 2), when nothing was tried, or
    ''' near the end of a file whose last line was reached.
    ''' </summary>
    Sub scrollLargeUp()
        Dim i, j As Integer
        If AppState.isPcom Or AppState.flObject(AppState.fileChannel).bStatus = 0 Then Exit Sub
        AppState.suspendDisplay = False
        If Not WebBrowserTarget.Visible Then AppState.fileLastTU = 0
        If Not dgvVerifySelectedLineColumn(False) Then Exit Sub
        AppState.fnPtr(AppState.fileChannel, 9) = AppState.linePtr(AppState.fnPtr(AppState.fileChannel, 0), 1)
        If AppState.fnPtr(AppState.fileChannel, 2) > AppState.fnPtr(AppState.fileChannel, 9) Then AppState.fnPtr(AppState.fileChannel, 2) = AppState.fnPtr(AppState.fileChannel, 9)
        AppState.blockEvents = True
        j = -2
        If AppState.fnPtr(AppState.fileChannel, 2) > 100 Then
            ' dgvRowCount - 1 is passed as an expression, so the ByRef count is not written back
            ' here. A result of 0 is below any position above 100, so it is taken and sets
            ' fnPtr(fileChannel, 2) to 0, which then leads to scrollToStart or, with no filter, to
            ' the file rewind.
            j = moveLinesBackInBlock(AppState.dgvRowCount - 1, AppState.linePtr(0, 1))
            If j < AppState.fnPtr(AppState.fileChannel, 2) Then
                AppState.fnPtr(AppState.fileChannel, 2) = j
            Else
                j = -2 ' could not scroll back as requested
            End If
        End If
        ' Near the file start, with both the block pointer and the start position under 100, the
        ' view jumps to the start.
        If AppState.flObject(AppState.fileChannel).bBlockPointer < 100 And AppState.fnPtr(AppState.fileChannel, 2) < 100 Then
            scrollToStart()
            Exit Sub
        End If
        ' Within the last 12000 characters of the file, weHitTheLastLine decides whether the
        ' in-block result is dropped in favour of the file rewind.
        If AppState.fnPtr(AppState.fileChannel, 2) > AppState.flObject(AppState.fileChannel).bFileLenChars - 12000 Then
            If weHitTheLastLine() Then j = -2  ' flagging Else we go to the end of file
        End If
        ' VB evaluates And before Or, so this reads j = -2 Or (position below 10 And no filter).
        If j = -2 Or AppState.fnPtr(AppState.fileChannel, 2) < 10 And AppState.FilterIsApplied(AppState.fileChannel) = 0 Then
            ' The page's rows are counted back from its first row, as in the block above, not from
            ' the row selected.
            AppState.fnPtr(AppState.fileChannel, 9) = AppState.linePtr(0, 1)
            ' Rewind one page; a remote block read from the file's start before a page's lines were
            ' found ends at the first page, as a local block does above.
            If Not moveBackInFileNbrOfLines(AppState.dgvRowCount - 1) And AppState.flObject(AppState.fileChannel).bBlockPointer < 10 Then scrollToStart() : Exit Sub
            displayEditorPage(True, True)
            AppState.isGridBusy = False
            AppState.blockEvents = False
        Else
            ' Otherwise the page is redrawn from fnPtr(fileChannel, 2), with row 0 selected when
            ' near the start of the file.
            If AppState.flObject(AppState.fileChannel).bBlockPointer < 100 And AppState.fnPtr(AppState.fileChannel, 2) < 100 Then AppState.fnPtr(AppState.fileChannel, 0) = 0
            displayEditorPage(False, True)
            AppState.allowGoToLastLine = False
            AppState.blockEvents = False
            selectCell(False)
        End If
    End Sub


    ''' <summary>
    ''' Walks forward howManyLines counted lines from fnPtr(fileChannel, 9), beginning with the
    ''' selected row's entry. It returns False with an "End of file!" status when the walk cannot
    ''' advance. Only entries for which lineStatusAndSplit returns 1 are counted, and the walk stops
    ''' after 257 entries whatever was counted, still returning True.
    ''' </summary>
    Function moveInBlockForward(howManyLines As Integer) As Boolean
        Dim i, ok, entryPtr, j, z As Integer
        Dim linePtr As String = ""
        Dim prevEntryPtr As Integer
        z = 0
        If AppState.dataBlock.Length < 1 Then Return False  ' occur when last line in readonly file is blank
        If Not WebBrowserTarget.Visible Then AppState.fileLastTU = 0
        ' utf8Delta is reset on each call and, for files with bUnicode 3 outside mode 5, set from
        ' the UTF-16 to UTF-8 difference of the first fnPtr(fileChannel, 9) characters.
        AppState.utf8Delta = 0
        If AppState.fnPtr(AppState.fileChannel, 3) <> 5 Then
            If AppState.flObject(AppState.fileChannel).bUnicode = 3 And AppState.fnPtr(AppState.fileChannel, 9) > 1 Then
                Dim c As String = AppState.wMid(AppState.dataBlock, 1, AppState.fnPtr(AppState.fileChannel, 9))
                AppState.utf8Delta = diffUTF16toUTF8(c)
            End If
        End If
        entryPtr = AppState.linePtr(AppState.fnPtr(AppState.fileChannel, 0), 1)
        setStartEndOfEntry(entryPtr, linePtr)
        i = AppState.fnPtr(AppState.fileChannel, 9)
        For j = 1 To howManyLines
            ok = 0
            prevEntryPtr = entryPtr
            ' Up to 20 reads: while the entry read equals the previous one, fnPtr(fileChannel, 9)
            ' is pushed 4 further and the read is repeated.
            While ok < 20
                setStartEndOfEntry(entryPtr, AppState.thisEntry)
                ok += 1
                If linePtr <> AppState.thisEntry Or AppState.fnPtr(AppState.fileChannel, 9) = 0 Then Exit While
                AppState.fnPtr(AppState.fileChannel, 9) += 4
            End While
            linePtr = AppState.thisEntry
            ' At the end of the loaded text, one more block is added when singleBlock is empty and
            ' the file runs more than 20 characters past the current block. Otherwise both
            ' positions are zeroed, which ends the walk below.
            If AppState.fnPtr(AppState.fileChannel, 9) < 1 Or entryPtr < 1 Then
                If AppState.singleBlock.Length = 0 And AppState.flObject(AppState.fileChannel).bBlockPointer + AppState.dataBlock.Length < AppState.flObject(AppState.fileChannel).bFileLenChars - 20 Then
                    addOneBlock()
                    prevEntryPtr = entryPtr
                    setStartEndOfEntry(entryPtr, AppState.thisEntry)
                    linePtr = AppState.thisEntry
                Else
                    AppState.fnPtr(AppState.fileChannel, 9) = 0
                    entryPtr = 0
                End If
            End If
            ' The end of file is reported when the entry position did not grow, a position is
            ' zero, or fnPtr(fileChannel, 9) is not past where the walk began; fileLastTU 2 marks
            ' that end.
            If prevEntryPtr >= entryPtr Or AppState.fnPtr(AppState.fileChannel, 9) < 1 Or entryPtr < 1 Or AppState.fnPtr(AppState.fileChannel, 9) <= i Then
                AppState.statusPrefix = "End of file!  "
                AppState.fileLastTU = 2
                Return False
            End If
            ' Entries for which lineStatusAndSplit does not return 1 are not counted: decrementing
            ' j repeats this step.
            If lineStatusAndSplit(AppState.thisEntry, True) <> 1 Then j -= 1
            z += 1
            If j >= howManyLines Then Exit For
            ' z caps the walk at 257 entries, so uncounted entries cannot keep it going.
            If z > 256 Then Exit For
            AppState.fnPtr(AppState.fileChannel, 9) = entryPtr
        Next j
        Return True
    End Function


    ''' <summary>
    ''' Walks backward through dataBlock's entries from startFrom, or from the block's end when
    ''' startFrom is 0 or past it. It lowers the ByRef howManyLines for each entry for which
    ''' lineStatusAndSplit returns 1, and returns the 1-based start of the entry where the count
    ''' reached 0. It returns 0 when dataBlock is empty, no start tag is found, stepping back over
    ''' w1310 or white-space characters reaches the block's start, or after 100000 entries. A caller
    ''' that passes a variable sees how many lines were still left.
    ''' </summary>
    Function moveLinesBackInBlock(ByRef howManyLines As Integer, Optional startFrom As Integer = 0) As Integer
        Dim centerCell, lastPtr, cellEnd, cellStart, pos As Integer
        If AppState.dataBlock.Length < 1 Then Return 0  ' occur when last line in readonly file is blank
        pos = 0
        If startFrom > 0 And startFrom <= AppState.dataBlock.Length Then centerCell = startFrom Else centerCell = AppState.dataBlock.Length
        If centerCell < 1 Then Return 0
        centerCell = AppState.posRevEndTag(AppState.dataBlock, centerCell)
        centerCell -= 16   '  length of any end tag is 16
        If centerCell < 1 Then Return 0

        ' Characters found in w1310 are stepped over backward before the first start tag is
        ' searched for.
        While AppState.w1310.IndexOf(AppState.wMid(AppState.dataBlock, centerCell, 1)) > -1
            centerCell -= 1
            If centerCell < 1 Then Return 0
        End While
        Do Until centerCell <= 0

            ' now move back to the start of the previous cell entry
            lastPtr = AppState.posRevStartTag(AppState.dataBlock, centerCell)
            If lastPtr < 1 Then Return 0
            ' When fnPtr(fileChannel, 5) is 0 the entry starts one past the start tag position;
            ' otherwise it starts at it, and the end tag is then included in the entry text.
            If AppState.fnPtr(AppState.fileChannel, 5) = 0 Then
                cellStart = lastPtr + 1
            Else
                cellStart = lastPtr
            End If

            ' find the end of this cell
            If centerCell > cellStart + AppState.endEntryTag.Length Then
                cellEnd = AppState.posEndTag(AppState.dataBlock, cellStart + 1)
                If cellEnd > 0 Then
                    If AppState.fnPtr(AppState.fileChannel, 5) <> 0 Then cellEnd += AppState.endEntryTag.Length + 1
                    AppState.thisEntry = AppState.wMid(AppState.dataBlock, cellStart, cellEnd - cellStart + 1)
                    If lineStatusAndSplit(AppState.thisEntry, False) = 1 Then howManyLines -= 1
                End If
            End If
            While AppState.w1310.IndexOf(AppState.wMid(AppState.dataBlock, cellStart, 1)) > -1
                cellStart -= 1
                If cellStart < 1 Then Return 0
            End While
            pos += 1
            If pos > 99999 Then Return 0
            centerCell = cellStart - 1
            If howManyLines < 1 Then Exit Do
            ' Between entries white space is stepped over, and the walk gives up with 0 if that
            ' reaches the block's first character.
            If centerCell > 2 Then
                While AppState.listOfWhiteSpaces.IndexOf(AppState.wMid(AppState.dataBlock, centerCell, 1)) > -1
                    centerCell -= 1
                    If centerCell < 2 Then Return 0
                End While
            End If
        Loop
        Return cellStart
    End Function


    ''' <summary>
    ''' Moves the selection down one row. On the last row it either reports the end of the file,
    ''' when the last page is shown, or lets scrollPageOneLineDown shift the page. suspendDisplay is
    ''' forced False for the move and given back its entry value at the end.
    ''' </summary>
    Sub scrollSmallDown()
        Dim toggleAllowDisplay As Boolean = AppState.suspendDisplay
        If AppState.isPcom Or AppState.flObject(AppState.fileChannel).bStatus = 0 Then Exit Sub
        AppState.suspendDisplay = False
        If Not WebBrowserTarget.Visible And AppState.autoMode = 0 Then AppState.fileLastTU = 0
        If AppState.fnPtr(AppState.fileChannel, 0) >= AppState.dgvRowCount - 1 Then
            ' in theory, we should be at the last line
            If AppState.lastPageDisplayed Then
                AppState.fnPtr(AppState.fileChannel, 9) = AppState.linePtr(AppState.fnPtr(AppState.fileChannel, 0), 1)
                AppState.statusPrefix = "End of file!  "
                AppState.fileLastTU = 2
            Else
                scrollPageOneLineDown()
            End If
        Else
            AppState.fnPtr(AppState.fileChannel, 0) += 1
        End If
        AppState.blockEvents = True
        AppState.isGridBusy = True
        Try
            ' The row index is checked against dgvRowCount before use, and any exception from
            ' setting CurrentCell or from setToolStrip is caught and dropped.
            If AppState.fnPtr(AppState.fileChannel, 0) > -1 And AppState.fnPtr(AppState.fileChannel, 0) < AppState.dgvRowCount Then
                ' The cell becomes the grid's current cell, from which enterCellEdit opens the segment.
                ResultsGrid.CurrentCell = ResultsGrid.Rows(AppState.fnPtr(AppState.fileChannel, 0)).Cells(AppState.fnPtr(AppState.fileChannel, 1))
            End If
            If Not WebBrowserTarget.Visible And AppState.autoMode = 0 Then setToolStrip()
        Catch ex As Exception
        End Try

        AppState.blockEvents = False
        AppState.isGridBusy = False
        AppState.suspendDisplay = toggleAllowDisplay
    End Sub


    ''' <summary>
    ''' Moves fnPtr(fileChannel, 9) back howManyLines counted lines. It tries inside the current
    ''' block first, then steps the block pointer back and rereads up to 32 times, finding the old
    ''' position in each earlier block by a text sample. Because howManyLines goes ByRef to
    ''' moveLinesBackInBlock, each retry needs only the lines still missing; for example, asking for
    ''' 20 and finding 8 in the current block leaves 12.
    ''' </summary>
    Function moveBackInFileNbrOfLines(howManyLines As Integer) As Boolean
        Dim k, l, oldL As Integer
        Dim c0 As String
        ' A zero fnPtr(fileChannel, 9) is replaced by fnPtr(fileChannel, 2), and the entry value
        ' is kept in oldL to test that the walk moved back.
        If AppState.fnPtr(AppState.fileChannel, 9) < 1 Then AppState.fnPtr(AppState.fileChannel, 9) = AppState.fnPtr(AppState.fileChannel, 2)
        oldL = AppState.fnPtr(AppState.fileChannel, 9)
        k = 0
        If AppState.fnPtr(AppState.fileChannel, 9) > 1 Then k = moveLinesBackInBlock(howManyLines, AppState.fnPtr(AppState.fileChannel, 9))

        If k = 0 Then
            ' Nothing was found and the block already starts the file, so there is nothing earlier
            ' to read and False is returned.
            If AppState.flObject(AppState.fileChannel).bBlockPointer < 10 Then Return False
        End If
        ' A result between 1 and oldL means the lines were found in this block. fnPtr(fileChannel,
        ' 2) is then pulled to 2 before the new start if it lay beyond it, and kept at least 1.
        If k < oldL And k > 0 Then
            AppState.fnPtr(AppState.fileChannel, 9) = k
            If AppState.fnPtr(AppState.fileChannel, 2) > AppState.fnPtr(AppState.fileChannel, 9) Then AppState.fnPtr(AppState.fileChannel, 2) = AppState.fnPtr(AppState.fileChannel, 9) - 2
            If AppState.fnPtr(AppState.fileChannel, 2) < 1 Then AppState.fnPtr(AppState.fileChannel, 2) = 1
            Return True
        End If
        If AppState.fnPtr(AppState.fileChannel, 2) > AppState.fnPtr(AppState.fileChannel, 9) Then AppState.fnPtr(AppState.fileChannel, 2) = AppState.fnPtr(AppState.fileChannel, 9) - 2
        If AppState.fnPtr(AppState.fileChannel, 2) < 1 Then AppState.fnPtr(AppState.fileChannel, 2) = 1
        k = 0
        While k < 32 And howManyLines > 0
            l = AppState.fnPtr(AppState.fileChannel, 2)
            If l < 1 Then l = 1
            ' c0 is up to 4096 characters of the current block from fnPtr(fileChannel, 2), less
            ' its last 10 characters when longer than 10, and is looked up in the block read next.
            c0 = AppState.wMid(AppState.dataBlock, l, 4096)
            If c0.Length > 10 Then c0 = AppState.wMid(c0, 1, c0.Length - 10)
            ' Each retry steps back half a block, and at least 16000 characters in a local file
            ' (a remote block is 10001, so it steps back 5000); e.g. a 50000 block steps back 25000.
            l = AppState.fileBlockSize / 2
            If l < 16000 And AppState.fileName(AppState.fileChannel, 0).IndexOf("://") = -1 Then l = 16000
            AppState.flObject(AppState.fileChannel).bBlockPointer -= l
            ' If the pointer still lies within 100 characters of the file's end after stepping
            ' back, the rewind gives up.
            If AppState.flObject(AppState.fileChannel).bBlockPointer > AppState.flObject(AppState.fileChannel).bFileLenChars - 100 Then Return False

            If AppState.flObject(AppState.fileChannel).bBlockPointer < 0 Then AppState.flObject(AppState.fileChannel).bBlockPointer = 0
            readBinaryText(AppState.flObject(AppState.fileChannel).bBlockPointer, False)
            If AppState.dataBlock.Length < 10 Then Return False
            ' LastIndexOf + 1 gives a 1-based position, or 0 when the sample is not in the new
            ' block; in that case the block's end is used instead.
            AppState.fnPtr(AppState.fileChannel, 2) = AppState.dataBlock.LastIndexOf(c0) + 1
            If AppState.fnPtr(AppState.fileChannel, 2) < 1 Then AppState.fnPtr(AppState.fileChannel, 2) = AppState.dataBlock.Length
            ' The walk goes on from the earlier block's start: the lines walked in it are counted.
            AppState.fnPtr(AppState.fileChannel, 9) = AppState.fnPtr(AppState.fileChannel, 2)
            If AppState.fnPtr(AppState.fileChannel, 9) > 1 Then
                l = AppState.fnPtr(AppState.fileChannel, 9)
                l = moveLinesBackInBlock(howManyLines, AppState.fnPtr(AppState.fileChannel, 9))
            End If
            If l < AppState.fnPtr(AppState.fileChannel, 9) And l > 1 Then
                AppState.fnPtr(AppState.fileChannel, 9) = l
                If AppState.fnPtr(AppState.fileChannel, 2) > AppState.fnPtr(AppState.fileChannel, 9) Then AppState.fnPtr(AppState.fileChannel, 2) = AppState.fnPtr(AppState.fileChannel, 9)
                Return True
            End If
            If AppState.flObject(AppState.fileChannel).bBlockPointer < 10 Then Return False

            k += 1
        End While
        Return False
    End Function


    ''' <summary>
    ''' Returns the 1-based position of the nearest "&lt;trans-unit" at or before fromPos - 1, the
    ''' 0-based form of fromPos, or 0 when there is none.
    ''' </summary>
    Function findPreviousTransUnit(fromPos As Integer) As Integer
        Dim startIdx, tuIdx As Integer
        startIdx = AppState.dataBlock.LastIndexOf("<trans-unit", fromPos - 1) + 1
        While startIdx > 0
            ' special case: segment was set as untranslatable so we exit if that's the case
            tuIdx = AppState.dataBlock.IndexOf("untranslatable", startIdx - 1) + 1
            If tuIdx = 0 Or tuIdx > startIdx Then Return startIdx
            startIdx = AppState.dataBlock.LastIndexOf("<trans-unit", startIdx - 3) + 1
        End While
        Return 0
    End Function


    ''' <summary>
    ''' Moves the selection up one row. On the top row it rewinds one line with
    ''' moveBackInFileNbrOfLines and redraws the page from row 0, setting a "Beginning of file!"
    ''' status when no earlier line exists. With noRefresh, the grid's current cell is left as it
    ''' is.
    ''' </summary>
    Sub scrollSmallUp(Optional noRefresh As Boolean = False)
        Dim i As Integer
        If AppState.isPcom Or AppState.flObject(AppState.fileChannel).bStatus = 0 Then Exit Sub

        ' Outside cell editing, the grid's current row replaces fnPtr(fileChannel, 0), so the move
        ' starts from the row the grid shows as current.
        If Not ResultsGrid.CurrentCell Is Nothing And AppState.dgvCellEditing = 0 Then
            AppState.fnPtr(AppState.fileChannel, 0) = ResultsGrid.CurrentCell.RowIndex
        End If
        AppState.blockEvents = True
        If AppState.fnPtr(AppState.fileChannel, 0) < 1 Then
            AppState.fnPtr(AppState.fileChannel, 2) = AppState.linePtr(0, 1)
            ' The start position is kept inside dataBlock: a value at or past its length becomes
            ' length - 1000, then at least 1. For example, a 600-character block gives -400, which
            ' is raised to 1.
            If Not AppState.fnPtr(AppState.fileChannel, 2) < AppState.dataBlock.Length Then AppState.fnPtr(AppState.fileChannel, 2) = AppState.dataBlock.Length - 1000
            If AppState.fnPtr(AppState.fileChannel, 2) < 1 Then AppState.fnPtr(AppState.fileChannel, 2) = 1
            AppState.fnPtr(AppState.fileChannel, 9) = AppState.fnPtr(AppState.fileChannel, 2)
            If Not moveBackInFileNbrOfLines(1) Then
                If AppState.singleBlock.Length > 10 Then ' we are stuck in a huge block if of only one line...we need to break out and create smaller blocks
                    ' With more than 10 characters in singleBlock, the start-of-file status is set
                    ' only when findPreviousTransUnit finds no earlier trans-unit.
                    i = findPreviousTransUnit(AppState.fnPtr(AppState.fileChannel, 2))
                    If i = 0 Then
                        AppState.statusPrefix = "Beginning of file!  "
                        AppState.fileLastTU = 1
                    End If
                Else
                    AppState.statusPrefix = "Beginning of file!  "
                    AppState.fileLastTU = 1
                End If
            End If
            AppState.fnPtr(AppState.fileChannel, 0) = 0
            AppState.blockEvents = False  ' display would not get called otherwise
            AppState.allowGoToLastLine = False
            displayEditorPage(False, True)
            ' While a grid key is held down, the page is refreshed with vbBusy set, so a
            ' selectLine call during that refresh returns at once.
            If AppState.isGridKeyDown Then
                AppState.vbBusy = True
                ResultsGrid.Refresh()
                AppState.vbBusy = False
            End If
        Else
            AppState.fnPtr(AppState.fileChannel, 0) -= 1
            If AppState.fnPtr(AppState.fileChannel, 0) < 0 Then AppState.fnPtr(AppState.fileChannel, 0) = 0
        End If
        If Not noRefresh Then
            AppState.blockEvents = True
            AppState.isGridBusy = True
            ' The current cell is moved only when the target cell is visible, and any exception
            ' from that or from setToolStrip is caught and dropped.
            If ResultsGrid.Rows(AppState.fnPtr(AppState.fileChannel, 0)).Cells(AppState.fnPtr(AppState.fileChannel, 1)).Visible Then
                Try
                    ResultsGrid.CurrentCell = ResultsGrid.Rows(AppState.fnPtr(AppState.fileChannel, 0)).Cells(AppState.fnPtr(AppState.fileChannel, 1))
                    If Not WebBrowserTarget.Visible Then setToolStrip()
                Catch ex As Exception
                End Try
            End If
        End If
        AppState.blockEvents = False
        AppState.isGridBusy = False
        AppState.allowGoToLastLine = False
    End Sub


    ''' <summary>
    ''' Names of up to theWidth characters come back unchanged; longer ones come back theWidth + 7
    ''' characters long, e.g. 47 for width 40, the 7 being the " (...) " marker.
    ''' </summary>
    Function abbreviatedFile(theFile As String, theWidth As Integer) As String
        Dim i As Integer
        If theFile.Length > theWidth Then
            ' Keeps the first quarter of theWidth and, for the rest of theWidth, the end of the name;
            ' e.g. width 40 keeps the first 10 characters, " (...) ", then the last 30.
            ' Assigning to an Integer rounds halves to even, so width 10 keeps 2.
            i = theWidth * 0.25
            Return AppState.wMid(theFile, 1, i) & " (...) " & AppState.wRight(theFile, theWidth - i)
        End If
        Return theFile
    End Function


    ''' <summary>
    ''' Hides the search bar, progress indicators, test-size label, track bar, Button1 and
    ''' scrollers; updateStatusBar calls it when a named file shows no rows.
    ''' </summary>
    Sub minimalDisplay()
        showSearchBar(False)
        ProgressBar1.Visible = False
        LabelProgress.Visible = False
        gridLabelTestSize.Visible = False
        TrackBar1.Visible = False
        Button1.Visible = False
        setScrollersVisible(False)
    End Sub


    ''' <summary>
    ''' Writes the status line. For a named file with no rows, it shows an error about missing data,
    ''' a busy file or a failed connection, once in a message box as well, and resets the channel's
    ''' pointers. Otherwise it shows hints for the current filter or mode, statusPrefix and a line
    ''' count. Nothing is written while isGridBusy is set or when the channel has no file name.
    ''' </summary>
    Sub updateStatusBar()
        Dim txt, cell1, cell2, addOn As String
        Dim w, c As Integer

        ' A flashed state is undone first: tButton5 gets tButton4's colour, and the label gets its
        ' normal font and colour.
        If AppState.wasFlashed Then
            tButton5.BackColor = tButton4.BackColor
            ToolStripStatusLabel1.Font = AppState.uiFont
            ToolStripStatusLabel1.ForeColor = AppState.UItextColor
            AppState.wasFlashed = False
        End If
        w = 0
        c = 0
        cell1 = ""
        cell2 = ""
        addOn = ""
        If AppState.fileName(AppState.fileChannel, 0).Length < 1 Then Exit Sub
        If AppState.fnPtr(AppState.fileChannel, 0) < 0 Then AppState.fnPtr(AppState.fileChannel, 0) = 0
        If ToolStripStatusLabel1.ForeColor <> ToolStripStatusLabel2.ForeColor Then
            ToolStripStatusLabel1.ForeColor = ToolStripStatusLabel2.ForeColor
            ToolStripStatusLabel1.Font = ToolStripStatusLabel2.Font
        End If

        If AppState.isGridBusy Then Exit Sub
        If AppState.dgvRowCount < 1 And AppState.fileName(AppState.fileChannel, 0).Length > 0 Then
            minimalDisplay()
            ' bStatus -2 selects the in-use or failed-connection text; any other status gives the
            ' no-data text, naming the language pair when fnPtr(fileChannel, 5) is non-zero. A
            ' "://" in the name marks a remote file.
            If AppState.flObject(AppState.fileChannel).bStatus <> -2 Then
                cell1 = "Sorry, no data to display"
                cell2 = ""
                If AppState.fnPtr(AppState.fileChannel, 5) <> 0 Then
                    cell1 &= " for " & AppState.flObject(AppState.fileChannel).bSourceLang & " > " & AppState.flObject(AppState.fileChannel).bTargetLang & ". "
                    cell2 = " with other languages"
                Else
                    cell1 &= ". "
                End If
                If AppState.fileName(AppState.fileChannel, 0).IndexOf("://") > -1 Then
                    cell1 &= "Verify the connection. " & AppState.w1310
                End If
            Else
                If AppState.fileName(AppState.fileChannel, 0).IndexOf("://") = -1 Then
                    cell1 = "This file is already used by another process. "
                Else
                    cell1 = "This connection failed. "
                End If
            End If
            cell1 &= "To retry" & cell2 & ", click in the address bar, then press Enter."
            ToolStripStatusLabel1.Text = cell1
            AppState.fnPtr(AppState.fileChannel, 3) = 0
            ' Setting the label's Tag to "!" keeps the message box from coming up again for the
            ' same failure; the Tag is cleared once rows exist.
            If ToolStripStatusLabel1.Tag.ToString <> "!" Then
                cell1 = AppState.wReplace(cell1, ". ", ".~~", 0, 0, 0)
                AppState.WfMessageBox(cell1, 0, "+Tools")
                ToolStripStatusLabel1.Tag = "!"
            End If
            isFilteredFile(True)
            AppState.flObject(AppState.fileChannel).bBlockPointer = 0
            AppState.fnPtr(AppState.fileChannel, 0) = 0
            AppState.fnPtr(AppState.fileChannel, 1) = 0
            AppState.isEscape = False
            setGridColor()
            setAddressBar(True)
        Else
            ToolStripStatusLabel1.Tag = ""
            If AppState.FilterIsApplied(AppState.fileChannel) = 1 Then
                addOn = "     " & AppState.ctrlKey & "+C: Copy selected    " & AppState.ctrlKey & "+Del: Delete selected."
                ' Filter types 1 and 2 show the filter note on one line, type 3 a fixed label, and
                ' type 7 the result of isSuspiciousTU for the selected row's tag; other types
                ' leave cell1 empty.
                Select Case AppState.typeOfFilter(AppState.fileChannel)
                    Case 1, 2
                        cell1 = AppState.wReplace(getFilterNote(), AppState.w1310, New String(" "c, 3), 0, 0, 0) & addOn
                    Case 3
                        cell1 = "Redundant filter" & addOn
                    Case 7
                        lineStatusAndSplit(ResultsGrid.Rows(AppState.fnPtr(AppState.fileChannel, 0)).Tag.ToString, True)
                        cell1 = " " : cell2 = " "
                        isSuspiciousTU(cell1, cell2)
                        cell1 &= "  ~  " & cell2
                End Select
            Else    ' not filtered line or no file loaded yet
                ' In mode 5, editing keys are shown while WebBrowserTarget is visible, with the
                ' tag hint only when sourceAsSeenInBrowser contains moreThan. Otherwise start
                ' hints are shown and also kept in the label's Tag.
                If AppState.fnPtr(AppState.fileChannel, 3) = 5 Then
                    If WebBrowserTarget.Visible Then
                        If AppState.sourceAsSeenInBrowser.IndexOf(AppState.moreThan) > -1 Then
                            cell1 = "To place a tag, press < or / or *    " & AppState.w1310
                        Else
                            cell1 = ""
                        End If
                        cell1 &= "Escape: Cancel+Close segment    F3: Toggle case    F6: Query MT"
                    Else
                        cell1 = "Start translating: " & AppState.altKey & "+Down"
                        If AppState.catTMfile.Length > 0 Then cell1 &= "    Concordance: " & AppState.ctrlKey & "+" & AppState.altKey & "+C"
                        ToolStripStatusLabel1.Tag = cell1
                    End If
                Else
                    cell1 = ""
                End If
            End If
            ' A statusPrefix over 10 characters replaces the hint text. Such a prefix gets w160
            ' appended on its first pass, and the next pass finds w160 and clears it unless
            ' autoMode is on. So "End of file!  " (14 characters) takes part in two updates in a
            ' row and is then cleared.
            If AppState.statusPrefix.Length > 10 Then cell1 = ""
            ToolStripStatusLabel1.Text = AppState.statusPrefix & cell1
            If AppState.statusPrefix.IndexOf(AppState.w160) > -1 Then
                If AppState.autoMode = 0 Then AppState.statusPrefix = ""
            Else
                If AppState.statusPrefix.Length > 10 Then AppState.statusPrefix &= AppState.w160
            End If

            ' Mode 5 stops here and keeps the text set above; the other modes go on to add a line
            ' count or key hints and set the label again.
            If AppState.fnPtr(AppState.fileChannel, 3) = 5 Then Exit Sub
            ' With a filter, the count is linesInsingleBlock; without one, it is
            ' fnPtr(fileChannel, 7), the counter getDocumentProgress reads. With neither, key
            ' hints are added when cell1 is under 4 characters. Counts are grouped, e.g. 12345 as
            ' 12,345 under an English culture.
            If AppState.linesInsingleBlock > 0 And AppState.FilterIsApplied(AppState.fileChannel) > 0 Then
                cell1 &= "  ~  " & String.Format("{0:#,##0}", AppState.linesInsingleBlock) & " lines "
            Else
                If AppState.fnPtr(AppState.fileChannel, 7) > 0 Then
                    cell1 &= "  " & String.Format("{0:#,##0}", AppState.fnPtr(AppState.fileChannel, 7)) & " lines "
                Else
                    If cell1.Length < 4 Then
                        cell1 &= "    Enter: edit cell  ~  Insert: add line  ~  Del: delete line  ~  F5: count lines"
                    End If
                End If
            End If

            ToolStripStatusLabel1.Text = cell1.Trim
        End If
    End Sub


    ''' <summary>
    ''' Reads four counters from the first "&lt;!--WFN" marker in dataBlock when the marker's first
    ''' 100 characters contain "-00000000B-". The counters are translated characters, source
    ''' characters, empty targets and the line count in fnPtr(fileChannel, 7), taken from
    ''' 8-character fields 10 characters apart. Without the marker, the counters keep their values.
    ''' </summary>
    Sub getDocumentProgress()
        Dim wPos As Integer = AppState.dataBlock.IndexOf("<!--WFN")
        If wPos > -1 Then
            Dim c As String = AppState.wMid(AppState.dataBlock, wPos + 1, 100)
            If c.IndexOf("-00000000B-") > -1 Then
                AppState.catTranslatedChars = AppState.wIntVal(AppState.wMid(AppState.dataBlock, wPos + 7, 8))
                AppState.catSourceChars = AppState.wIntVal(AppState.wMid(AppState.dataBlock, wPos + 17, 8))
                AppState.catEmptyTargets = AppState.wIntVal(AppState.wMid(AppState.dataBlock, wPos + 27, 8))
                AppState.fnPtr(AppState.fileChannel, 7) = AppState.wIntVal(AppState.wMid(AppState.dataBlock, wPos + 37, 8))
            End If
        End If
    End Sub


    ''' <summary>
    ''' Switches the open file to tab thisIndex. The open segment or cell is closed, companion
    ''' windows shut, the current file's variables pushed, a dirty block saved and the header
    ''' rewritten, all while fileChannel still names the old file. Only then are file handles closed
    ''' and the new channel opened. Nothing changes when checkPreMT or finalizeCell returns True.
    ''' </summary>
    Sub tabIndexChange(thisIndex As Integer)
        Dim wasFileNumber As Integer = 11
        ' The call is skipped only when vbBusy, blockEvents and isPcom are all set.
        If AppState.vbBusy And AppState.blockEvents And AppState.isPcom Then Exit Sub
        If checkPreMT() Then Exit Sub
        If AppState.fnPtr(AppState.fileChannel, 3) = 5 Then
            If WebBrowserTarget.Visible Then
                pushOpenSegment()
            End If
        Else
            If finalizeCell(False) Then Exit Sub
        End If
        closeForm(tmCompanion)
        closeForm(gloCompanion)
        closeForm(previewCompanion)
        ' Save file info as we push the current file further down the stack
        pushFileVariables(AppState.fileChannel, False)
        If AppState.catBlockIsDirty > 0 Then saveBlockIfneeded(True)
        ' rewrite the Header info

        If AppState.fnPtr(AppState.fileChannel, 5) <> 0 Then
            If AppState.fnPtr(AppState.fileChannel, 3) <> 5 Then
                updateXMLheader()
            End If
        Else
            updateTxtHeader()
        End If

        ' CHANGE FILE
        ' all close file handles in case the path or name has changed and make sure the new file is not already open

        closeBinaryFile()
        ' When the mtFnnb channel has a status, fileChannel is pointed at it for a second
        ' closeBinaryFile call, and it stays there until thisIndex replaces it.
        If AppState.flObject(AppState.mtFnnb).bStatus Then
            AppState.fileChannel = AppState.mtFnnb
            closeBinaryFile()
        End If

        ' now open the new file
        AppState.fileChannel = thisIndex
        countReorganizeTabs()
        OpenAnyFile()

        ' complete message or blank if nothing
        If AppState.fileName(wasFileNumber, 0).Length > 0 Then AppState.WfMessageBox(AppState.fileName(wasFileNumber, 0), 0, "+Tools")

    End Sub


#End Region



End Class
