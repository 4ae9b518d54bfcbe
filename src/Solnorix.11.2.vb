' Inserts new entries into the open file and keeps the paged grid view of that file in step with
' the file. insertNewLine builds an entry with createNewEntry and writes it through
' insertLineAtPointer. For names containing "://" it instead posts a command, reopens the file and
' re-reads its details. It then redisplays the page and selects the source text. The grid routines
' share the linePtr table with the DGV rows: column 0 advances by UTF-8 length, column 1 by
' character length, and column 2 holds each row's pixel offset, with gridHeight as the running
' total. fnPtr(fileChannel, n) is the shared cursor state, where 0 and 1 are the current row and
' column, 2 is a page start pointer and 9 an entry pointer.
Imports System.IO
Partial Public Class Solnorix
    Inherits Form

#Region " Windows Form Designer generated code "
#End Region

    ''' <summary>
    ''' Takes one of two paths. If fnPtr(fileChannel, 5) is 1, it rewrites the file's last block: it
    ''' cuts that block at its last &lt;/body&gt;, then appends newEntry and the footer. Otherwise
    ''' it either appends at the end or moves the file tail so that newEntry can be written at
    ''' thePtr. thePtr is ByRef, so the caller gets back the position where the entry went.
    ''' </summary>
    Public Sub insertLineAtPointer(ByVal newEntry As String, ByRef thePtr As Long)
        Dim utf8diff As Integer
        Dim newPtr As Long
        Dim oldPtr As Integer
        Dim savEntry As String = ""
        Dim savEntryTag As String
        '   In Line Editing, insert the new entry at the pointer location.
        If fnPtr(fileChannel, 5) = 1 Then   '   Binary file
            ' Rereads at most the last 4096 characters. For a 3000-character file this gives
            ' -1096, which the next line raises to 2.
            newPtr = flObject(fileChannel).bFileLenChars - 4096
            If newPtr < 2 Then newPtr = 2
            ' endEntryTag is swapped for w10 (LF-only files) or w13 only for the duration of
            ' readBinaryText, then restored from savEntryTag.
            savEntryTag = endEntryTag
            If isOnlyLF(fileChannel) Then
                endEntryTag = w10
            Else
                endEntryTag = w13
            End If
            ' All six cache slots, 0 to 5, are emptied before the read at newPtr.
            For oldPtr = 0 To 5
                dataBlockCache(oldPtr) = ""
            Next
            readBinaryText(newPtr, True)
            endEntryTag = savEntryTag
            '   the first entry of the dataBlock may be an incomplete partial entry ending on a </body> tag.
            '   Find and remove the partial...
            oldPtr = dataBlock.LastIndexOf("</body>", StringComparison.OrdinalIgnoreCase) + 1
            ' The +1 above turns a missing </body> into 0, so the > 2 test leaves dataBlock whole.
            ' When </body> is found, only the text before it is kept.
            If oldPtr > 2 Then dataBlock = wMid(dataBlock, 1, oldPtr - 1)
            thisEntry = dataBlock & newEntry & addFooter()
            ' The doubled end-of-line is handed to ReplaceIfFound with a single end-of-line as the
            ' replacement, before the write.
            ReplaceIfFound(thisEntry, fileEOL(fileChannel) & fileEOL(fileChannel), fileEOL(fileChannel), 0)
            ' The write goes to the same offset the block was read from, so the rebuilt text
            ' replaces the old tail.
            writeBinaryText(newPtr, thisEntry, False)
        Else
            '           flush out this new entry file.
            ReplaceIfFound(newEntry, fileEOL(fileChannel) & fileEOL(fileChannel), fileEOL(fileChannel), 0)
            ' The entry is appended when the file exceeds 20,000,000 characters or when thePtr is
            ' below 10, which the code treats as unset. Both tests are always evaluated, because
            ' the operator is Or.
            If flObject(fileChannel).bFileLenChars > 20000000 Or thePtr < 10 Then
                '   If the ptr has not been set, or the file is large, just append the new entry to the end.
                thePtr = flObject(fileChannel).bFileLenChars + 1
                newPtr = thePtr
                writeBinaryText(newPtr, newEntry, False)
            Else
                '   If the file is small, insert it at the ptr location and save the rest of the file
                oldPtr = flObject(fileChannel).bFileLenChars - thePtr
                readBinaryTextRaw(thePtr, oldPtr, savEntry)
                ' The tail moves by newEntry's UTF-8 size. For example, "né" plus LF has Length 3,
                ' and diffUTF16toUTF8 adds 1 for é, so the tail starts at thePtr + 4.
                newPtr = thePtr + ((newEntry).Length) + diffUTF16toUTF8(newEntry)
                ' The tail is written at its shifted position before the new entry is written at
                ' thePtr (as far on as newEntry takes in the file: its UTF-8 bytes in a UTF-8 file).
                ' Swapping these two writes would overwrite the start of the old tail before it was moved.
                writeBinaryText(newPtr, savEntry, False)
                newPtr = thePtr
                writeBinaryText(thePtr, newEntry, False)
                ' thePtr ends at the insertion point, which is the start of the new entry.
                thePtr = newPtr
                ' When a filter is applied, the current dataBlock is kept.
                If FilterIsApplied(fileChannel) < 1 Then dataBlock = ""  '''   Normally, clear the cache.
            End If
        End If
    End Sub

    ''' <summary>
    ''' Makes a placeholder entry for srcTxt and writes it into the file. The target is "Target text
    ''' here " followed by asterisks. The text-buffer case (fnPtr(fileChannel, 6) = 0) and the
    ''' line-edit case are handled in separate blocks, and each block has a remote branch and a
    ''' local branch.
    ''' </summary>
    Public Sub insertNewLine(ByVal srcTxt As String)
        Dim haveRes As Integer
        Dim oldPtr As Long
        Dim Status As Integer
        Dim savEntry As String
        Dim newTuUserInitials As String
        savEntry = ""
        newTuUserInitials = ""
        ' Nothing is inserted when fnPtr(fileChannel, 3) is 5, when vbBusy is set, when no cell is
        ' current, or when the file status is 0.
        If fnPtr(fileChannel, 3) = 5 Or vbBusy Or DGV.CurrentCell Is Nothing Or flObject(fileChannel).bStatus = 0 Then Exit Sub
        oldPtr = linePtr(fnPtr(fileChannel, 0), 0)
        '   Check that the file pointer is within bounds.
        If oldPtr = 0 Or oldPtr > flObject(fileChannel).bFileLenChars - 5 Then oldPtr = flObject(fileChannel).bFileLenChars
        If dgvRowCount < 1 Then
            ' Splitting ten dashes yields eleven empty strings, which become a blank row so the
            ' grid has one row to read.
            DGV.Rows.Add("----------".Split("-"c))
            dgvRowCount = DGV.Rows.Count
        End If
        newTuUserInitials = fileUserInitials.Trim
        ' haveRes is still 0 here, so the fallback initials come from row 0, cell 1.
        If newTuUserInitials.Length < 1 Then newTuUserInitials = DGV.Rows(haveRes).Cells(1).Value.ToString
        If newTuUserInitials.Trim.Length < 1 Then newTuUserInitials = "XX"
        '   Get the extra lengths of foreign (supra-ASCII) characters, in utf-8
        Status = srcTxt.Length + diffUTF16toUTF8(srcTxt)
        If Status < 4 Then Status = 4
        savEntry = createNewEntry(newTuUserInitials, srcTxt, "Target text here " & "*".PadRight(Status, "*"c))
        If fnPtr(fileChannel, 6) = 0 Then
            '   Text file handled with an edit buffer.
            haveRes = dgvRowCount
            ' For any row count of 1 or more, haveRes ends at 0.
            If haveRes > 1 Then haveRes = 1
            If haveRes = 1 Then haveRes = 0
            ' The leading end-of-line makes the entry start on a line of its own.
            savEntry = fileEOL(fileChannel) & savEntry
            If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                ' Remote files are changed through postCommandWFR, and the code then waits 500 ms.
                ' The file is reopened with startEntryTag cleared and its type and details
                ' detected again, before findShowWFSunit looks for the new entry.
                postCommandWFR(10, savEntry)
                waitMilliSeconds(500, False)
                closeBinaryFile()
                openBinaryFile(False)
                startEntryTag = ""
                guessFileType()
                grabFileDetails()
                findShowWFSunit(savEntry, -1)
            Else
                Status = savEntry.Length + diffUTF16toUTF8(savEntry)
                If fnPtr(fileChannel, 5) = 0 Then
                    '   Insert new line into the written buffer.
                    savEntry = savEntry & " ".PadRight(Status, " "c) & w09.PadRight(6, cTab) & fileEOL(fileChannel)
                Else
                    savEntry = savEntry & fileEOL(fileChannel)
                End If
                '   Insert the line at the pointer location.
                insertLineAtPointer(savEntry, oldPtr)
                ' The block pointer is set 100 characters before the insertion point, and the page
                ' pointer is set to 0. fnPtr(fileChannel, 7) is incremented, and the page is then
                ' redrawn from there.
                flObject(fileChannel).bBlockPointer = oldPtr - 100
                fnPtr(fileChannel, 2) = 0
                '   flag to not check the next date block for a completion tag.
                isLastBlock = False
                dataBlock = ""
                fnPtr(fileChannel, 7) += 1
                displayEditorPage(True, False)
                findSelectTextInScreen(srcTxt)
            End If
        End If
        ' Runs when fnPtr(fileChannel, 6) is nonzero, which is the case the block above skipped.
        ' In this case savEntry has no end-of-line in front of it.
        If fnPtr(fileChannel, 6) Then
            ''   If we are in Line Edit mode, save the current new entry to file now.
            If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                ' Remote line-edit entries use command 52 where the text-buffer branch uses
                ' command 10.
                postCommandWFR(52, savEntry)
                waitMilliSeconds(500, False)
                openBinaryFile(False)
                startEntryTag = ""
                guessFileType()
                grabFileDetails()
                findShowWFSunit(savEntry, -1)
            Else
                insertLineAtPointer(savEntry, oldPtr)
                waitMilliSeconds(100, False)
                dataBlock = ""
                flObject(fileChannel).bBlockPointer = oldPtr - 100
                fnPtr(fileChannel, 2) = 0
                fnPtr(fileChannel, 7) += 1
                displayEditorPage(True, False)
                findSelectTextInScreen(srcTxt)
            End If
        End If
        ' On both local paths, dataBlock was emptied before the page was redrawn.
        updateXlfCounters(dataBlock)
    End Sub

    ' Make a new entry, inserting the user initials and date stamp, source & target text with the required prefix & postfix tags.
    Public Function createNewEntry(ByVal userID As String, ByVal srcTxt As String, ByVal trgTxt As String) As String
        ' fnPtr(fileChannel, 5) and fnPtr(fileChannel, 3) are saved and then overwritten. As a
        ' result, simpleSplitAnyLineToFields runs with 5 set to 0 and 3 set to 2 or 1. Both values
        ' are put back afterwards.
        Dim uFormat As Integer = fnPtr(fileChannel, 5)
        Dim pFormat As Integer = fnPtr(fileChannel, 3)
        fnPtr(fileChannel, 5) = 0
        If fileUserInitials.Trim.Length < 1 Then fileUserInitials = ""
        ' Initials of 17 or more characters are cut to their first 3. Lengths from 1 to 16 are
        ' kept whole.
        If fileUserInitials.Length > 16 Then fileUserInitials = fileUserInitials.Substring(0, 3)
        If fnPtr(fileChannel, 6) Then
            ' The line-edit layout is source, tab, target, five tabs, then the file's end-of-line.
            createNewEntry = srcTxt & w09 & trgTxt & w09 & w09 & w09 & w09 & w09 & fileEOL(fileChannel)
            fnPtr(fileChannel, 3) = 2
        Else
            ' The timestamp uses 12-hour "hh", and initials are padded to at least two characters
            ' with X, so "J" becomes "JX". The fields are stamp, initials, "0", source language,
            ' source, target language and target, ending in five tabs.
            createNewEntry = DateTime.Now.ToString("yyyyMMdd~hhmmss") & w09 & fileUserInitials.PadRight(2, "X"c) & w09 & "0" & w09
            createNewEntry = createNewEntry & flObject(fileChannel).bSourceLang & w09 & srcTxt & w09
            createNewEntry = createNewEntry & flObject(fileChannel).bTargetLang & w09 & trgTxt & w09 & w09 & w09 & w09 & w09 & fileEOL(fileChannel)
            fnPtr(fileChannel, 3) = 1
        End If
        simpleSplitAnyLineToFields(createNewEntry)
        fnPtr(fileChannel, 5) = uFormat
        fnPtr(fileChannel, 3) = pFormat
        ' With the original format restored, format 1 rebuilds the line as a TMX unit or a TBX
        ' entry, depending on fnPtr(fileChannel, 6). fnPtr(fileChannel, 3) is then left at 3 or 4.
        If fnPtr(fileChannel, 5) = 1 Then
            If fnPtr(fileChannel, 6) = 0 Then
                fnPtr(fileChannel, 3) = 3
                createNewEntry = makeTMXtuFromWFC(createNewEntry, False, 0)
            Else
                fnPtr(fileChannel, 3) = 4
                createNewEntry = makeTBXentry(createNewEntry, False, 0)
            End If
        Else
            If createNewEntry.IndexOf(";") > -1 Then
                ' &amp; is listed last, so "&amp;lt;" becomes "&lt;" and not "<".
                ListReplace(createNewEntry, "&quot;:"",&gt;:>,&lt;:<,&amp;:&", 0)
            End If
        End If
    End Function

    ''' <summary>
    ''' Tries to make DGV.CurrentCell agree with fnPtr(fileChannel, 0) and fnPtr(fileChannel, 1),
    ''' clamps both to the grid, and returns whether a cell is current. In autoMode, any value other
    ''' than 2 or 3 returns True without any checks.
    ''' </summary>
    Public Function dgvVerifySelectedLineColumn(Optional ByVal setThem As Boolean = False) As Boolean
        If dgvRowCount < 1 Then Return False
        If autoMode Then
            If autoMode <> 2 And autoMode <> 3 Then Return True
        End If
        '   Sanity check only valid current cell data.  (this has been happening a lot lately!)
        If DGV.CurrentCell IsNot Nothing Then
            If DGV.CurrentCell.RowIndex < 0 Or DGV.CurrentCell.ColumnIndex < 0 Then Return False
        End If
        Try
            If DGV.CurrentCell Is Nothing Then
                If fnPtr(fileChannel, 0) > -1 And fnPtr(fileChannel, 0) < dgvRowCount Then
                    If fnPtr(fileChannel, 1) > -1 And fnPtr(fileChannel, 1) < DGV.Columns.Count Then
                        If DGV.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1)).Visible Then
                            Dim sav As Boolean = blockEvents
                            ' Setting CurrentCell raises grid events. blockEvents is held True
                            ' during the assignment and then returned to its saved value.
                            blockEvents = True
                            DGV.CurrentCell = DGV.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1))
                            blockEvents = sav
                        End If
                    End If
                End If
            End If
            If setThem Then
                ' If no cell is current, this raises an exception that the Catch turns into False.
                fnPtr(fileChannel, 0) = DGV.CurrentCell.RowIndex
                fnPtr(fileChannel, 1) = DGV.CurrentCell.ColumnIndex
            End If
            If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
            ' Clamps to the last row. For example, with 5 rows, a row pointer of 7 becomes 4.
            If fnPtr(fileChannel, 0) > dgvRowCount - 1 Then fnPtr(fileChannel, 0) = dgvRowCount - 1
            If fnPtr(fileChannel, 1) < 0 Then fnPtr(fileChannel, 1) = 0
            If fnPtr(fileChannel, 1) > DGV.Columns.Count - 1 Then fnPtr(fileChannel, 1) = DGV.Columns.Count - 1
        Catch ex As Exception
            Return False
        End Try
        If DGV.CurrentCell Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Advances one entry. The new entry's taller text field is measured, top rows are dropped
    ''' until it fits, and it is added at the bottom. If the page then looks underfilled, it is
    ''' rebuilt from the top row's pointer.
    ''' </summary>
    Public Sub scrollPageOneLineDown()
        If autoMode Then scrollLargeDown() : Exit Sub
        If dgvRowCount < 1 Then Exit Sub
        Dim gridScrolling As Integer
        Dim newGridHeight As Integer
        Dim heightOfRowsToScroll As Integer
        Dim linesDown As String
        ' The last row's column-1 pointer is where moveInBlockForward starts.
        fnPtr(fileChannel, 9) = CInt(linePtr(dgvRowCount - 1, 1))
        utf8Delta = 0
        If Not moveInBlockForward(1) Then Exit Sub
        gridScrolling = 0
        If tuFields(1).Length > tuFields(2).Length Then
            linesDown = convertHTML2Text(tuFields(1))
            ' Measured at the column width minus 4, with 600 as the size limit.
            heightOfRowsToScroll = getTestSize(linesDown, DGV.Columns(1).Width - 4, 600).Height
        Else
            linesDown = convertHTML2Text(tuFields(2))
            heightOfRowsToScroll = getTestSize(linesDown, DGV.Columns(2).Width - 4, 600).Height
        End If
        newGridHeight = gridHeight + heightOfRowsToScroll
        ' Rows are dropped from the top while the grid plus the new row reaches gridMaxHeight - 2.
        ' At most 50 rows are dropped, and at least one row is always left.
        Do While newGridHeight >= gridMaxHeight - 2 And DGV.Rows.Count > 1 And gridScrolling < 50
            removeOneRowFromDGV(0)
            newGridHeight = gridHeight + heightOfRowsToScroll
            gridScrolling += 1
        Loop
        ' The view shifts by one entry even when the new row already fits.
        If gridScrolling = 0 Then removeOneRowFromDGV(0)
        addOneRowToDGV()
        ' Fewer than 10 rows, and under two thirds of the maximum height, triggers a full
        ' redisplay starting 10 characters before the top row's pointer.
        If dgvRowCount < 10 And gridHeight < CInt(gridMaxHeight * 0.66) Then
            allowGoToLastLine = False
            fnPtr(fileChannel, 2) = CInt(linePtr(0, 1)) - 10
            fnPtr(fileChannel, 9) = CInt(linePtr(0, 1))
            ' gridScrolling is reused to hold the selected row before the redisplay, so the code
            ' can detect whether the redisplay changed the selection.
            gridScrolling = fnPtr(fileChannel, 0)
            displayEditorPage(True, False)
            If gridScrolling = fnPtr(fileChannel, 0) Then Exit Sub
            If FindInPageByPointer(linePtr(gridScrolling, 0)) Then Exit Sub
            If fnPtr(fileChannel, 0) > dgvRowCount - 1 Then fnPtr(fileChannel, 0) = dgvRowCount - 1
            selectCell(False)
        Else
            fnPtr(fileChannel, 0) = dgvRowCount - 1
            If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
        End If
    End Sub

    ''' <summary>
    ''' Removes a grid row and shifts linePtr up one slot from iIdx, subtracting the removed row's
    ''' height from the pixel offsets. For example, with 20-pixel rows, offsets 40 and 60 become 20
    ''' and 40. dgvRowCount is not changed here, and addOneRowToDGV recounts it.
    ''' </summary>
    Public Sub removeOneRowFromDGV(ByVal iIdx As Integer)
        gridHeight = gridHeight - DGV.Rows(iIdx).Height
        Dim index As Integer
        Dim iRH As Integer = DGV.Rows(iIdx).Height
        DGV.Rows.Remove(DGV.Rows(iIdx))
        ' Using the row count from before the removal, the loop also pulls in the slot past the
        ' last row, which holds the next entry's pointers.
        For index = iIdx To dgvRowCount - 1
            linePtr(index, 0) = linePtr(index + 1, 0)
            linePtr(index, 1) = linePtr(index + 1, 1)
            linePtr(index, 2) = linePtr(index + 1, 2) - iRH
        Next
        linePtr(index, 2) = linePtr(index + 1, 2) - iRH
        ' The page start follows the new top row's character pointer.
        fnPtr(fileChannel, 2) = CInt(linePtr(0, 1))
    End Sub

    ''' <summary>
    ''' Appends thisEntry as a grid row and extends linePtr. The new row takes the pointers left in
    ''' its slot by the previous call and writes the next slot. Column 0 advances by UTF-8 size and
    ''' column 1 by characters. For example, with 1000 in column 0 and "été" plus LF (Length 4, 2
    ''' extra bytes), the next slot is 1006, and column 1 advances by 4.
    ''' </summary>
    Public Sub addOneRowToDGV()
        If tuFields.Length < 12 Then
            ' getTUfieldsReadyForDisplay and Rows.Add read at least 12 fields.
            ReDim Preserve tuFields(11)
        End If
        getTUfieldsReadyForDisplay()
        DGV.Rows.Add(tuFields)
        If fnPtr(fileChannel, 4) = 1 Then
            DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        Else
            DGV.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        End If
        DGV.AutoResizeRows()
        dgvRowCount = DGV.Rows.Count
        ' With a single row, linePtr is left as it is.
        If dgvRowCount < 2 Then Exit Sub
        Dim haveRes As Integer = dgvRowCount - 1
        linePtr(haveRes, 0) = linePtr(haveRes + 1, 0)
        If haveRes > 0 Then
            ' The row's top offset is the grid height before the row, and the slot after it gets
            ' the height after the row.
            linePtr(haveRes, 2) = gridHeight
            gridHeight = gridHeight + DGV.Rows(haveRes).Height
            linePtr(haveRes + 1, 2) = gridHeight
        End If
        linePtr(haveRes, 1) = fnPtr(fileChannel, 9)
        fnPtr(fileChannel, 0) = haveRes
        linePtr(haveRes + 1, 0) = linePtr(haveRes, 0) + thisEntry.Length + diffUTF16toUTF8(thisEntry)
        linePtr(haveRes + 1, 1) = linePtr(haveRes, 1) + thisEntry.Length
        DGV.Rows(haveRes).Tag = thisEntry
        If fnPtr(fileChannel, 3) = 5 And catShowNumbers Then
            colorNumberInDgv(haveRes)
        Else
            ' Rows whose entry contains w03 followed by w04 get gridSelectedBackground.
            If thisEntry.IndexOf(w03 & w04) > -1 Then
                DGV.Rows(haveRes).DefaultCellStyle.BackColor = gridSelectedBackground
            Else
                DGV.Rows(haveRes).DefaultCellStyle.BackColor = gridBackColor
            End If
        End If
    End Sub

    Public Sub grabPageBackward(thisPercent As Integer)
        'fnPtr(fileChannel, 2) is the pointer that is used to fill in the previous page and it must be the 
        'return value on bottomPtr.  It must also be less than the selected entry ptr fnPtr(fileChannel, 9).
        'restore fnPtr(fileChannel, 9) to the top of the dgv screen.
        Dim thisPtr As Long
        ' Walks backward from fnPtr(fileChannel, 9) one entry at a time and sums display heights.
        ' It stops at gridMaxVisibleLines entries, at thisPercent of gridMaxHeight, after 256
        ' passes, or near the start of the file.
        Dim nbrRows As Integer = 0
        Dim nbrLines As Integer = 0
        Dim i As Integer
        Dim srcWidth As Integer
        Dim atLeast As Integer
        Dim chLoop As Integer
        gridLabelTestSize.MaximumSize = New Size(DGV.Columns(1).Width, 1000)
        gridHeight = gridColumnHeaderHeight
        fnPtr(fileChannel, 2) = fnPtr(fileChannel, 9)
        srcWidth = DGV.Columns(gridSourceIdx).Width
        atLeast = DGV.Columns(gridTargetIdx).Width
        Do While nbrLines < gridMaxVisibleLines And chLoop < 256
            If chLoop > 0 Then
                thisPtr = fnPtr(fileChannel, 9)
                moveBackInFileNbrOfLines(1)
                ' If moving back one line did not lower the pointer, the start tag search is
                ' repeated from 10 characters earlier and 10 more are subtracted.
                If fnPtr(fileChannel, 9) >= thisPtr Then
                    fnPtr(fileChannel, 9) = posRevStartTag(dataBlock, fnPtr(fileChannel, 9) - 10) - 10
                End If
                If fnPtr(fileChannel, 9) < 1 Then
                    Exit Do
                End If
            End If
            setStartEndOfEntry(i, thisEntry)
            If i < fnPtr(fileChannel, 9) And fnPtr(fileChannel, 9) > 10 And chLoop < 2 Then
                fnPtr(fileChannel, 9) = posRevStartTag(dataBlock, fnPtr(fileChannel, 9))
                If fnPtr(fileChannel, 9) > 0 Then fnPtr(fileChannel, 9) = posRevStartTag(dataBlock, fnPtr(fileChannel, 9) - 4)
                setStartEndOfEntry(i, thisEntry)
                fnPtr(fileChannel, 2) = fnPtr(fileChannel, 9)
            End If
            ' The first pass keeps the starting pointer in linePtr(321, 1) and sets linePtr(321,
            ' 0) to 0.
            If chLoop = 0 Then linePtr(321, 1) = fnPtr(fileChannel, 9) : linePtr(321, 0) = 0
            If nbrRows = 0 Then nbrRows = fnPtr(fileChannel, 9)
            If fnPtr(fileChannel, 9) < 3 Or i < fnPtr(fileChannel, 9) Then
                ' When the block is at the start of the file, the page start becomes 1.
                If flObject(fileChannel).bBlockPointer < 10 Then fnPtr(fileChannel, 2) = 1
                Exit Do
            End If
            If lineStatusAndSplit(thisEntry, True) = 1 Then
                If fnPtr(fileChannel, 4) = 1 Then
                    getTUfieldsReadyForDisplay()
                    If tuFields(tuSourceIdx).Length > tuFields(tuTargetIdx).Length Then
                        gridLabelTestSize.Text = tuFields(tuSourceIdx)
                    Else
                        gridLabelTestSize.Text = tuFields(tuTargetIdx)
                    End If
                    gridHeight += gridLabelTestSize.Height
                Else
                    gridHeight += dgvRowHeight
                End If
                ' For example, with gridMaxHeight 600 and thisPercent 50, the walk stops past 300
                ' pixels. fnPtr(fileChannel, 9) then goes back to the last entry that still
                ' fitted, which is held in nbrRows.
                If gridHeight > gridMaxHeight * (thisPercent / 100) Then
                    fnPtr(fileChannel, 9) = nbrRows
                    Exit Do
                End If
                nbrRows = fnPtr(fileChannel, 9)
                nbrLines += 1
            End If
            i = fnPtr(fileChannel, 9)
            chLoop += 1
        Loop
        ' Keeps the page start at or below the entry pointer, as the rule at the top of this
        ' routine requires.
        If fnPtr(fileChannel, 2) > fnPtr(fileChannel, 9) Then fnPtr(fileChannel, 2) = fnPtr(fileChannel, 9)
    End Sub

    '   Center an entry on the datagrid screen
    Public Sub centerLine()
        Dim i, doFor As Integer
        Dim thePtr As Integer
        Dim thePtrRow As Integer
        Dim thisEntry As String
        Dim guessNbrRows As Long
        Dim thePtrTU As Long
        Dim revPtr As Integer
        Dim lastPtr As Integer
        Dim presentPtr As Long
        Dim entryPtr As Long
        ' Saves the page, block and row pointers first, so they can be restored if the entry is
        ' lost after the redisplay.
        If autoMode Then Exit Sub
        thisEntry = ""
        lastPtr = fnPtr(fileChannel, 2)
        revPtr = fnPtr(fileChannel, 9)
        presentPtr = flObject(fileChannel).bBlockPointer
        thePtrRow = fnPtr(fileChannel, 0)
        thePtrTU = CInt(linePtr(fnPtr(fileChannel, 0), 1))
        entryPtr = CInt(linePtr(fnPtr(fileChannel, 0), 0))
        thisEntry = DGV.Rows(fnPtr(fileChannel, 0)).Tag.ToString
        ' With the selection in the top three rows and a page pointer above 500, the code scrolls
        ' up as many as four times. After each scroll it picks the first of the top five rows
        ' whose offset passes 30% of the maximum height.
        If fnPtr(fileChannel, 0) < 3 And fnPtr(fileChannel, 2) > 500 Then
            For doFor = 0 To 3
                suspendDisplay = False
                guessNbrRows = linePtr(0, 0)
                thePtr = fnPtr(fileChannel, 0)
                scrollSmallUp(True)
                ' Scrolling stops once the top row reaches the entry or stops moving.
                If linePtr(0, 1) = thePtrTU Or linePtr(0, 0) = guessNbrRows Then fnPtr(fileChannel, 0) = thePtr : Exit For
                i = gridColumnHeaderHeight
                For thePtr = 0 To DGV.Rows.Count - 1
                    If thePtr > 4 Then Exit For
                    i += DGV.Rows(thePtr).Height
                    If linePtr(thePtr, 2) > gridMaxHeight * 0.3 Then
                        fnPtr(fileChannel, 0) = thePtr
                        Exit For
                    End If
                Next
                suspendDisplay = True
            Next
        End If
        suspendDisplay = True
        For thePtr = 0 To DGV.Rows.Count - 1
            ' The entry is found again by its Tag text or by its column-0 pointer.
            If Convert.ToString(DGV.Rows(thePtr).Tag) = thisEntry Or linePtr(thePtr, 0) = entryPtr Then
                fnPtr(fileChannel, 0) = thePtr
                selectCell(False)
                If statusPrefix.IndexOf("Beginning ") > -1 And singleBlock.Length > 10 Then
                    i = CInt(linePtr(thePtr, 1))
                    ' While the status reads "Beginning " and singleBlock holds more than 10
                    ' characters, finding an earlier unit clears the status and resets fileLastTU.
                    If findPreviousTransUnit(i) > 0 Then statusPrefix = "" : fileLastTU = 0
                End If
                Exit For
            End If
        Next
        thePtrTU = CInt(linePtr(fnPtr(fileChannel, 0), 1))
        thisEntry = DGV.Rows(fnPtr(fileChannel, 0)).Tag.ToString
        If thisEntry Is Nothing Then thisEntry = ""
        '            Now find the real display screen first line by filling the screen backwards.
        gridHeight = gridColumnHeaderHeight
        For i = fnPtr(fileChannel, 0) To 0 Step -1
            gridHeight += DGV.Rows(i).Height
            ' Rows are summed upward from the selection until they pass 40% of the height, which
            ' is 320 pixels for an 800-pixel grid. That row's pointer becomes the page start,
            ' which leaves the selection near the middle.
            If gridHeight > gridMaxHeight * 0.4 Then
                fnPtr(fileChannel, 2) = CInt(linePtr(i, 1))
                fnPtr(fileChannel, 9) = 1
                suspendDisplay = False
                allowGoToLastLine = False
                displayEditorPage(False, False)
                suspendDisplay = True
                Exit For
            End If
        Next
        '            Now re-select the same entry on the screen.
        i = 0
        For thePtr = 0 To dgvRowCount - 1
            If DGV.Rows(thePtr).Tag Is Nothing Then Continue For
            If DGV.Rows(thePtr).Tag.ToString = thisEntry Then
                fnPtr(fileChannel, 0) = thePtr
                selectCell(True)
                i = 1
                Exit For
            End If
        Next
        ' If the entry is not found after the redisplay, the saved pointers are restored and the
        ' old page is shown again.
        If i = 0 Then
            flObject(fileChannel).bBlockPointer = presentPtr
            fnPtr(fileChannel, 2) = lastPtr
            fnPtr(fileChannel, 9) = revPtr
            fnPtr(fileChannel, 0) = thePtrRow
            displayEditorPage(False, False)
            If dgvRowCount < 2 Then
                If isDebugger Then WfMessageBox("Error in centerLine()", 0, "+Tools")
            End If
            fnPtr(fileChannel, 0) = thePtrRow
            selectCell(True)
        End If
        goGetOneTU()
    End Sub

    Public Sub compressRedundantIndex()
        Dim backCount, i, j, thisStop As Integer
        Dim idx As Integer = 0
        Dim statusJunk As String = ""

        j = redundantIndex.Length
        If j < 10 Then Exit Sub
        thisStop = 1
        Do While thisStop < j
            idx += 1
            If idx = 300 Then
                ' Progress is reported every 300 records. For example, with 4501 of 9000
                ' characters, CInt rounds 50.01 to 50%.
                idx = CInt(thisStop / j * 100)
                statusJunk = "Pointer: " & String.Format("{0:###,##0}", thisStop) & "       " & idx & "%"
                refreshProgressBar(idx, statusJunk)
                If processFailedOrCancelled Then
                    Exit Do
                End If
                idx = 0
            End If
            If redundantIndex.IndexOf(wMid(redundantIndex, thisStop, 9), thisStop + 7) = 0 Then
                If thisStop < j - 7 Then
                    For backCount = thisStop - 1 To thisStop + 7
                        strBuild1(backCount) = " "c
                    Next
                End If
            End If
            ' Records are 9 characters long, starting at 1-based positions 1, 10, 19 and so on.
            thisStop += 9
        Loop
        ' The result is taken from strBuild1, not from redundantIndex, with every run of nine
        ' spaces removed.
        redundantIndex = wReplace(strBuild1.ToString, "         ", "", 0, 0, 0)

    End Sub

    ''' <summary>
    ''' Makes the fields ready for the grid. For XLIFF (format 5), tags are stripped when
    ''' catShowTags is off, or converted for display, with showXMLasTags at -1 when off and 0 when
    ''' on. In XLIFF, w160 becomes ⚬ and entities are decoded with &amp;amp; last. Every non-empty
    ''' field is then passed through encodeUnprintables and capped at 16000 characters plus an
    ''' ellipsis.
    ''' </summary>
    Public Sub getTUfieldsReadyForDisplay()
        Dim fieldPtr As Integer
        Dim showXMLasTags As Integer
        showXMLasTags = -1
        ' Returns early unless the target index is below the last field.
        If tuTargetIdx >= tuFields.Length - 1 Then Exit Sub
        If catShowTags Then
            showXMLasTags = 0
        End If
        If tuFields(tuTargetIdx).IndexOf("  ") > -1 Then
            trimWhiteSpaces(tuFields(tuTargetIdx), "", 0)
        End If
        If fnPtr(fileChannel, 3) = 5 Then   'XLIFF
            If showXMLasTags = -1 Then
                If tuFields(tuSourceIdx).IndexOf(lessThan) > -1 Then
                    tuFields(tuSourceIdx) = removePlusToolsTags(tuFields(tuSourceIdx))
                End If
                If tuFields(tuTargetIdx).IndexOf(lessThan) > -1 Then
                    tuFields(tuTargetIdx) = removePlusToolsTags(tuFields(tuTargetIdx))
                End If
            End If
            If tuFields(tuSourceIdx).IndexOf("<") > -1 Then
                tuFields(tuSourceIdx) = tagXLIFFSegment_To_Display(tuFields(tuSourceIdx), 0, showXMLasTags, False)    ''  0 is IN text editor window (or DGV); 1 is for Import and Saved XLIFF files.
            End If
            If tuFields(tuTargetIdx).IndexOf("<") > -1 Then
                tuFields(tuTargetIdx) = tagXLIFFSegment_To_Display(tuFields(tuTargetIdx), 0, showXMLasTags, False)
            End If
            If tuFields(tuSourceIdx).IndexOf(w160) > -1 Then
                tuFields(tuSourceIdx) = wReplace(tuFields(tuSourceIdx), w160, "⚬", 0, 0, 0)
            End If
            If tuFields(tuTargetIdx).IndexOf(w160) > -1 Then
                tuFields(tuTargetIdx) = wReplace(tuFields(tuTargetIdx), w160, "⚬", 0, 0, 0)
            End If
            If tuFields(tuSourceIdx).IndexOf("&") > -1 Or tuFields(tuTargetIdx).IndexOf("&") > -1 Then
                ListReplace(tuFields(tuSourceIdx), "&nbsp;: ,&lt;:<,&gt;:>,&amp;:&", 0)
                ListReplace(tuFields(tuTargetIdx), "&nbsp;: ,&lt;:<,&gt;:>,&amp;:&", 0)
            End If
        End If
        For fieldPtr = 0 To tuFields.Length - 1
            ' Fields that are Nothing are left as Nothing.
            If tuFields(fieldPtr) IsNot Nothing Then
                If tuFields(fieldPtr).Length > 0 Then
                    encodeUnprintables(tuFields(fieldPtr))
                    If tuFields(fieldPtr).Length > 16000 Then
                        tuFields(fieldPtr) = wMid(tuFields(fieldPtr), 1, 16000) & "…"
                    End If
                Else
                    tuFields(fieldPtr) = ""
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends the next file block to dataBlock, unless dataBlock already holds more than 2,000,000
    ''' characters. fnPtr(fileChannel, 9) is set to the old length, which is where the new text
    ''' starts.
    ''' </summary>
    Public Sub addOneBlock()
        If dataBlock.Length > 2000000 Then Exit Sub
        fnPtr(fileChannel, 9) = dataBlock.Length
        Dim dataPtr As Integer = dataBlock.LastIndexOf(endEntryTag) + 1
        ' When the block goes past its last endEntryTag, it is cut to the tag's 1-based start plus
        ' the tag length. For example, a 5-character tag at index 2990 keeps 2996 characters.
        If dataPtr > 0 And dataPtr + endEntryTag.Length < dataBlock.Length - 1 Then
            dataBlock = wMid(dataBlock, 1, dataPtr + endEntryTag.Length)
        End If
        ' The next read starts after the kept text in the file, with utf8Delta covering its extra
        ' UTF-8 bytes. For example, 5000 + 3000 + 12 = 8012.
        Dim dataLen As Long = flObject(fileChannel).bBlockPointer + dataBlock.Length + utf8Delta
        utf8Delta = 0
        Dim tempString As String = dataBlock
        Dim savBlockPtr As Long = flObject(fileChannel).bBlockPointer
        If fileName(fileChannel, 0).IndexOf("://") > -1 Then DGV.Refresh()
        readBinaryText(dataLen, True)
        ' bBlockPointer is restored after the read, so it still marks the start of the combined
        ' text.
        flObject(fileChannel).bBlockPointer = savBlockPtr
        dataBlock = tempString & dataBlock
    End Sub

End Class
