' Applies a filter to the open file and runs forward and backward text searches through it; it
' also reacts to grid column resizes. The file is read in blocks into dataBlock and shown a page
' at a time in ResultsGrid. For names containing "://" the filter and the search are sent through
' postCommandWFR, and its reply sets the block pointer. Local files are scanned block by block
' with FoundText and revFoundText. FoundInPage and revFoundInPage select a hit and move
' findPosInFile just past or just before it, so a repeated search continues from there. searchBack
' and searchInFile save state with pushFileVariables(5, False), and searchFailed restores it with
' popFileVariables.
Imports System.Text

Partial Public Class Solnorix
    Inherits Form

    Private Sub DGV_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles ResultsGrid.ColumnWidthChanged

        ' Resizes made while blockEvents is set, or while the grid is hidden, are ignored so that
        ' equalizeColumns only reacts to changes the user makes.
        If blockEvents Or Not ResultsGrid.Visible Then
            Exit Sub
        End If
        If ResultsGrid.ColumnCount < 1 Then
            Exit Sub
        End If

        ' Shows help topic 2 before redistributing the widths; equalizeColumns receives the new
        ' width and the index of the column that changed.
        showHelp(2, "Column resizing", "To reset column widths, right-click a column header.", 0, "")

        equalizeColumns(e.Column.Width, e.Column.Index)

    End Sub
    Sub checkFilterConcordance()

        ' Trims the concordance text in place, so applyFilterOnFile sends the trimmed value to the
        ' remote side.
        findConc(fileChannel) = findConc(fileChannel).Trim

        ' Only filter type 1 with a non-empty operand gets an explanation.
        If typeOfFilter(fileChannel) = 1 And filterOperande(fileChannel).Length > 0 Then
            explainFilter()
        End If

    End Sub

    Sub applyFilterOnFile()

        Dim thisFilterNote As String
        Dim iPtr As Integer
        Dim i As Integer
        Dim thisNote As String = ""

        ' put filter in "findFilter"
        thisNote = getFilterNote()

        ' Clears the grid and resets the block pointer and the in-block pointer while events are
        ' blocked, so the grid handlers do not fire on a half-reset page.
        blockEvents = True
        ResultsGrid.Rows.Clear()
        dgvRowCount = 0
        blockEvents = True
        flObject(fileChannel).bBlockPointer = 0
        fnPtr(fileChannel, 2) = 1

        showSearchBar(False)

        resetsingleBlock()

        ' A name containing "://" is filtered remotely with command 15. Any other file only gets
        ' search words prepared here, and FilterIsApplied is set to 2.
        If fileName(fileChannel, 0).IndexOf("://") > -1 Then

            checkFilterConcordance()

            dataBlock = postCommandWFR(15, findConc(fileChannel))
            ' The filter job (6) is done, as runFilterOnFile ends it for a local file.
            theJob = 0

            ' A reply of 10 characters or fewer is treated as no result, and FilterIsApplied
            ' becomes 0.
            If dataBlock.Length > 10 Then

                ' Normalises line ends to single w13 characters. w10 becomes w13, then each
                ' doubled w13 is collapsed, so every line ends with exactly one w13 before the
                ' markers are inserted.
                ReplaceIfFound(dataBlock, w10, w13, 0)
                ReplaceIfFound(dataBlock, w13 + w13, w13, 0)
                ' The marker is six w02 characters plus w1310. After each w13 it is preceded by
                ' w03 and w04, so each line break gets one numbered marker.
                thisFilterNote = w02 + w02 + w02 + w02 + w02 + w02 + w1310

                ReplaceIfFound(dataBlock, w13, w03 + w04 + thisFilterNote, 0)

                ' iPtr is the 1-based position of the marker, and 0 when none is left. Each marker
                ' gets a descending counter of -1, -2, -3 and so on, written over it with a width
                ' of 6. For example, a marker at index 10 gives iPtr 11, and the next search
                ' starts at index 15, past the part just written.
                iPtr = dataBlock.IndexOf(thisFilterNote) + 1
                i = -1
                linesInsingleBlock = 0
                Do While iPtr > 0
                    writeToString(dataBlock, iPtr, 6, CStr(i))
                    i -= 1
                    iPtr = dataBlock.IndexOf(thisFilterNote, iPtr + 5 - 1) + 1
                    linesInsingleBlock += 1
                Loop
                ' Removes whatever is left of the w02 placeholders after the counters have been
                ' written.
                dataBlock = dataBlock.Replace(w02, "")

                ' note that "thisNote" is for messages; "thisFilterNote" and "dataBlock" are for being inserted in the file
                getFilterNote()
                ' The header line holds savedEOF, the filter label, the line count with thousands
                ' separators (for example "1,234"), then w09 and "%S=00". It is put before the
                ' data written to the filter file.
                thisFilterNote = "  FileCharacters=" & savedEOF & "; Filter=" & findFilter(fileChannel, 2)
                thisFilterNote &= "    (" & String.Format("{0:#,##0}", linesInsingleBlock) & " lines);" & w09 & "%S=00" & w1310
                dataBlock = thisFilterNote & dataBlock

                singleBlock = dataBlock

                writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
                FilterIsApplied(fileChannel) = 1
            Else
                FilterIsApplied(fileChannel) = 0
            End If

        Else

            ' A local file keeps FilterIsApplied at 2 here; the success branch below sets it to 1.
            FilterIsApplied(fileChannel) = 2
            createSearchWords()

        End If

        ' Points the view back at the start of the file or filtered block before the editor is
        ' redrawn.
        flObject(fileChannel).bBlockPointer = 1
        fnPtr(fileChannel, 2) = 1

        allowGoToLastLine = False
        setGridColor()
        redrawEditor()

        ' no filtered data was found
        If dgvRowCount < 1 Or FilterIsApplied(fileChannel) = 0 Or typeOfFilter(fileChannel) = 0 Then
            If Not processFailedOrCancelled Then
                WfMessageBox("¯\_(ツ)_/¯    Sorry,~~" & thisNote & "~~did not find any qualifying data. It has been cancelled.~~Try again!", 0, "Filtering")
            End If
            blockEvents = False
            typeOfFilter(fileChannel) = 0
            singleBlockPtr = ""
            ' Resets the filter builder to four w02 characters.
            strBuildFilter = New StringBuilder(w02 + w02 + w02 + w02)
            FilterIsApplied(fileChannel) = 0
            setGridColor()
            redrawEditor()
        ' filtered data found
        Else
            FilterIsApplied(fileChannel) = 1
            ' Only the redundancy filter note contains "redundan". Its help is shown only when
            ' singleBlock has a w03 + w04 marker at index 99 or later, and only while
            ' userEducation(6) is 0.
            If thisNote.IndexOf("redundan", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                Me.Refresh()
                If singleBlock.Length >= 99 AndAlso singleBlock.IndexOf(w03 + w04, 99) > -1 And userEducation(6) = 0 Then
                    thisFilterNote = "Redundant TUs are now grouped, and ""selected"" (they have a blue background).~~"
                    thisFilterNote &= "In every group, the first TU, which passes the conditions you set, is not selected, to preserve it.~~"
                    thisFilterNote = thisFilterNote & "You can select or unselect TUs with the spacebar (caution: " & ctrlKey & "+A selects all, " & ctrlKey & "+B unselects all).~~"
                    thisFilterNote = thisFilterNote & "When done, " & ctrlKey & "+Delete deletes all the selected (redundant) TUs.~~"

                    showHelp(6, "Redundant TU filter", thisFilterNote, 0, "")
                End If
            Else
                If userEducation(2) = 0 Then
                    thisFilterNote = "The blue background on selected lines means that a filter is currently applied.~~Press F8 to disengage the filter."
                    showHelp(2, "A filter is now applied", thisFilterNote, 0, "")
                End If
            End If
            ' Resets the pointers to the start again before displayEditorPage shows the first
            ' filtered page.
            flObject(fileChannel).bBlockPointer = 1
            fnPtr(fileChannel, 2) = 1

            allowGoToLastLine = False

            displayEditorPage(True, False)
        End If

        setScroll()

    End Sub
    ''' <summary>
    ''' Returns the message label for the current filter type. Types 2, 3 and 7 also store that
    ''' label in findFilter(fileChannel, 2). Type 1 reuses the label already stored there, and any
    ''' other type gives an empty string.
    ''' </summary>
    Function getFilterNote() As String

        Select Case typeOfFilter(fileChannel)
            Case 1
                getFilterNote = "FILTER:  " & findFilter(fileChannel, 2)
            Case 2
                If findConcExact(fileChannel) = True Then
                    findFilter(fileChannel, 2) = "CONCORDANCE:   " & findConc(fileChannel) & "  (exact)"
                    getFilterNote = "CONCORDANCE:   " & findConc(fileChannel) & "  (exact)"
                Else
                    findFilter(fileChannel, 2) = "CONCORDANCE:   " & findConc(fileChannel)
                    getFilterNote = "CONCORDANCE:   " & findConc(fileChannel)
                End If
            Case 3
                findFilter(fileChannel, 2) = "REDUNDANCY FILTER"
                getFilterNote = "REDUNDANCY FILTER"
            Case 7
                findFilter(fileChannel, 2) = "SUSPICIOUS TU FILTER"
                getFilterNote = "SUSPICIOUS TU FILTER"
            Case Else
                getFilterNote = ""
        End Select

    End Function
    ''' <summary>
    ''' Searches backward for findText. It tries the current page first, and for a local file it
    ''' then reads earlier blocks. The state saved by pushFileVariables is restored by searchFailed
    ''' when nothing is found.
    ''' </summary>
    Sub searchBack(ByVal againText As String)

        Dim i As Integer
        Dim picturePage As Integer
        Dim k As Integer
        Dim keepPosInFile As Long
        Dim dummy As String = ""
        Dim command As String = ""
        Dim commandVal As Integer
        Dim connectedSearchBase As String = "-"

        gridLabelTestSize.Visible = False
        ' prevents a crash
        If dgvRowCount < 2 Or flObject(fileChannel).bStatus = 0 Then
            Exit Sub
        End If

        pushFileVariables(5, False)

        If fileName(fileChannel, 0).IndexOf("://") > -1 Then

            If Not revFoundInPage() Then

                ' A non-zero fnPtr(fileChannel, 6) selects command 81 instead of 80. The "-idr;"
                ' prefix is used for a case-insensitive search and "-r;" for a case-sensitive one.
                If fnPtr(fileChannel, 6) <> 0 Then
                    commandVal = 81
                Else
                    commandVal = 80
                End If

                If findCase(fileChannel) = StringComparison.OrdinalIgnoreCase Then
                    connectedSearchBase = "-idr;"
                Else
                    connectedSearchBase = "-r;"
                End If

                ' The remote search starts 20 characters before the current row's file position,
                ' but never before 1. For example, a row at 15 starts the search at 1.
                Dim connectedSearchStart As Long = linePtr(fnPtr(fileChannel, 0), 0) - 20
                If connectedSearchStart < 1 Then
                    connectedSearchStart = 1
                End If
                command = connectedSearchBase & connectedSearchStart & ";" & findText(fileChannel)
                command = postCommandWFR(commandVal, command)

                ' i is the 1-based position of w13 in the reply. Substring(i + 1) parses the
                ' number that starts two indices past where w13 begins, and subtracting 20 gives
                ' the new block pointer.
                i = command.IndexOf(w13) + 1
                If i > 0 Then
                    flObject(fileChannel).bBlockPointer = wVal(command.Substring(i + 1), False) - 20
                    fnPtr(fileChannel, 2) = 1
                    displayEditorPage(True, False)
                    ' Clears the column offsets in xCol(10, k). It also sets findPosInFile beyond
                    ' the file length, so revFoundInPage accepts every row of the new page.
                    For k = 0 To dgvColumnCount(fileChannel) - 1
                        xCol(10, k) = 0
                    Next
                    findPosInFile = flObject(fileChannel).bFileLenChars + 10
                    If Not revFoundInPage() Then
                        i = 0
                    End If
                End If

                If i = 0 Then
                    searchFailed(againText)
                    Exit Sub
                End If
            End If

        Else

            ' because lastSearchDirection was opposite, we have to go back a little in the file
            ' and deduct the 2 characters that were added to the position inFile
            ' ... we will let it go to -2 in revStringAt... so do not fix it to -1
            If lastSearchDirection = 1 Then
                ' A forward search left findPosInFile 2 characters ahead, so switching to a
                ' backward search takes those 2 back. It may reach -2 on purpose.
                findPosInFile -= 2
            End If
            lastSearchDirection = -1
            ' In the editor view the start position adds the current column's offset minus 2. In
            ' the table view only the row's start position is used.
            If fnPtr(fileChannel, 5) = 0 Then
                findPosInFile = linePtr(fnPtr(fileChannel, 0), 0) + xCol(10, fnPtr(fileChannel, 1)) - 2
            Else ' in table view
                findPosInFile = linePtr(fnPtr(fileChannel, 0), 0)
            End If

            ' On a repeated search, the page search starts one column to the left, or on the
            ' previous row when already in column 0, so the hit just shown is not found again.
            If againText.Length > 0 Then
                If fnPtr(fileChannel, 1) > 0 Then
                    If revFoundInPage(fnPtr(fileChannel, 0), fnPtr(fileChannel, 1) - 1) Then
                        Exit Sub
                    End If
                ElseIf fnPtr(fileChannel, 0) > 0 Then
                    If revFoundInPage(fnPtr(fileChannel, 0) - 1) Then
                        Exit Sub
                    End If
                End If
            Else
                If revFoundInPage() Then
                    GoTo exitHere
                End If
            End If

            ' Near the start of the file (block pointer below 3 and in-block pointer below 10)
            ' nothing earlier exists, so the search fails at once.
            If flObject(fileChannel).bBlockPointer < 3 And fnPtr(fileChannel, 2) < 10 Then
                searchFailed(againText)
                Exit Sub
            End If

            fnPtr(fileChannel, 0) -= 1
            If fnPtr(fileChannel, 0) < 0 Then
                i = 0
                fnPtr(fileChannel, 1) = 0
                ' do not touch "fnPtr(fileChannel, 2)"
                fnPtr(fileChannel, 0) = 0
            End If
            ' i becomes the in-block offset where the reverse scan of dataBlock starts.
            i = linePtr(i, 1) + xCol(10, fnPtr(fileChannel, 1)) - 2

            Do
                ' revFoundText returns the 1-based offset of the nearest earlier match in
                ' dataBlock, or 0.
                i = revFoundText(dataBlock, i)
                ' success
                If i > 0 Then

                    ' go back 4 chars in the file to avoid choking on "<" at the end of a block
                    If i > 5 Then
                        ' Steps back 4 characters so a "<" at the end of a block is not split. The
                        ' page is then moved back 4 lines, and the start tag before the hit is
                        ' used, so the hit shows with some context.
                        i -= 4
                    End If
                    ' store the current "official" pointer in the file
                    fnPtr(fileChannel, 2) = i

                    fnPtr(fileChannel, 9) = i
                    moveBackInFileNbrOfLines(4)
                    fnPtr(fileChannel, 9) = posStartTag(dataBlock, fnPtr(fileChannel, 2))

                    allowGoToLastLine = False
                    keepPosInFile = flObject(fileChannel).bBlockPointer + i
                    displayEditorPage(True, False)

                    ' A very large findPosInFile lets revFoundInPage accept every row of the newly
                    ' shown page.
                    findPosInFile = 9999999999.0#
                    If dgvRowCount < 2 Then
                        GoTo exitHere
                    End If

                    If revFoundInPage() Then
                        Exit Do
                    End If

                    ' go back by 50%
                    flObject(fileChannel).bBlockPointer -= CInt(fileBlockSize / 2)
                    fnPtr(fileChannel, 9) = 1
                    fnPtr(fileChannel, 2) = 1
                End If
                If flObject(fileChannel).bBlockPointer < 100 Then
                    Exit Do
                End If
                keepPosInFile = flObject(fileChannel).bBlockPointer

                ' Steps back one block less 4096 characters, so blocks overlap. The first 2048
                ' characters of the old block are then found in the new block, and dataBlock is
                ' cut before them so the overlap is not searched twice.
                flObject(fileChannel).bBlockPointer -= (fileBlockSize - 4096)
                dummy = wMid(dataBlock, 1, 2048)
                readBinaryText(flObject(fileChannel).bBlockPointer, False)
                i = dataBlock.LastIndexOf(dummy) + 1
                If i > 2 Then
                    dataBlock = wMid(dataBlock, 1, i - 1)
                End If
                ' Once the start of the file is reached and the whole block holds no match,
                ' findPosInFile is set to 0, which makes the check after the loop report failure.
                If flObject(fileChannel).bBlockPointer < 1 Then
                    ' file start reached, but nothing found
                    If revFoundText(dataBlock) = 0 Then
                        findPosInFile = 0
                        Exit Do
                    End If
                End If
                ' loop failsafe, e.g. lost nl/eol in large file size
                If flObject(fileChannel).bBlockPointer >= keepPosInFile Then
                    Exit Do
                End If
                ' Sets findPosInFile and linePtr(99, 1) to the same very large value, and sets i
                ' to -2 so the next revFoundText call scans the new block from its end.
                fnPtr(fileChannel, 0) = 99
                findPosInFile = 9999999999.0#
                linePtr(fnPtr(fileChannel, 0), 1) = 9999999999.0#
                i = -2

                ' The status text is updated and a short wait given on the 10th block, then every
                ' 9 blocks, since the counter restarts at 1. The loop ends on Escape or on a block
                ' status of 0 or below -1.
                picturePage += 1
                If picturePage Mod 10 = 0 Then
                    ToolStripStatusLabel1.Text = "Searching for " &
                                                 findText(fileChannel) & " at block " &
                                                 flObject(fileChannel).bBlockPointer & ". Press Escape to cancel"
                    ToolStripStatusLabel1.Refresh()
                    waitMilliSeconds(1, True)
                    picturePage = 1
                End If
            Loop Until flObject(fileChannel).bStatus = 0 Or flObject(fileChannel).bStatus < -1 Or isEscape

            ' findPosInFile at or before the block pointer means no hit, and so does Escape.
            ' Otherwise a hit in a hidden column raises the warning label, except when
            ' fnPtr(fileChannel, 3) is 5.
            If findPosInFile - flObject(fileChannel).bBlockPointer < 1 Or isEscape Then
                searchFailed(againText)
            Else
                If warnIfHitHidden And Not fnPtr(fileChannel, 3) = 5 Then
                    warnIfSearchHitNotDisplayed()
                End If
            End If
            isEscape = False

        End If
exitHere:
    End Sub
    ''' <summary>
    ''' Undoes a failed search by restoring the variables saved with pushFileVariables(5, False) and
    ''' redrawing. It reports failure in the status bar unless the search was ended with Escape, and
    ''' it always clears isEscape.
    ''' </summary>
    Sub searchFailed(ByVal againText As String)

        popFileVariables(5, False)
        displayEditorPage(True, False)

        If Not isEscape Then
            With ToolStripStatusLabel1
                ' statusPrefix keeps the same message as the status label.
                statusPrefix = "[" & findText(fileChannel) & "] was not found" & againText & "."
                .Text = "[" & findText(fileChannel) & "] was not found" & againText & "."
                .Refresh()
            End With
        End If
        isEscape = False

    End Sub
    ''' <summary>
    ''' Searches forward for findText. For a local file it tries the rest of the current page, then
    ''' reads following blocks until a hit, the last block, Escape or no progress.
    ''' </summary>
    Sub searchInFile(ByVal againText As String)

        Dim i As Integer
        Dim picturePage As Integer = 0
        Dim commandVal As Integer
        Dim iPtr As Long
        Dim keepPtr As Long
        Dim command As String = ""
        Dim connectedSearchBase As String = "-"

        ' happens when table is empty or not solid
        If dgvRowCount < 2 Then
            Exit Sub
        End If

        ' prevents a crash
        If flObject(fileChannel).bStatus = 0 Then
            Exit Sub
        End If

        pushFileVariables(5, False)

        gridLabelTestSize.Visible = False

        If fileName(fileChannel, 0).IndexOf("://") > -1 Then

            If Not FoundInPage() Then

                If fnPtr(fileChannel, 6) <> 0 Then
                    commandVal = 81
                Else
                    commandVal = 80
                End If

                ' Remote forward searches use "-id;" for a case-insensitive search, or no prefix
                ' for a case-sensitive one. They start at the file position of the row after the
                ' current one.
                If findCase(fileChannel) = StringComparison.OrdinalIgnoreCase Then
                    connectedSearchBase = "-id;"
                Else
                    connectedSearchBase = ""
                End If

                command = connectedSearchBase & linePtr(fnPtr(fileChannel, 0) + 1, 0) & ";" & findText(fileChannel)
                command = postCommandWFR(commandVal, command)

                ' IndexOf plus 2 turns a missing w13 (-1) into 1, so i > 1 means the reply held a
                ' position. For example, w13 at index 5 gives i = 7, the 1-based position just
                ' after it.
                i = command.IndexOf(w13) + 2
                If i > 1 Then
                    flObject(fileChannel).bBlockPointer = wVal(wMid(command, i, -1), False) - 20
                    fnPtr(fileChannel, 2) = 1
                    displayEditorPage(True, False)
                    ' findPosInFile one past the new block pointer makes FoundInPage accept any
                    ' row of the new page, and FoundInPage selects the hit.
                    findPosInFile = flObject(fileChannel).bBlockPointer + 1

                    FoundInPage()
                    Exit Sub
                Else
                    searchFailed(againText)
                    Exit Sub
                End If

            End If
        Else

            ' Splits the current row into tuFields, so the start position can use the column
            ' offsets in xCol(10, ...).
            command = ResultsGrid.Rows(fnPtr(fileChannel, 0)).Tag.ToString
            splitTMXGetColsAndWfcTxt(command, 0)

            ' The start is the offset of the next column in the current row. A repeated search
            ' also begins its page search at that next column.
            findPosInFile = linePtr(fnPtr(fileChannel, 0), 0) + xCol(10, fnPtr(fileChannel, 1) + 1)
            If againText.Length > 0 Then
                If FoundInPage(fnPtr(fileChannel, 0), fnPtr(fileChannel, 1) + 1) Then
                    GoTo showResult
                End If
            Else
                If FoundInPage() Then
                    GoTo showResult
                End If
            End If

            ' because lastSearchDirection was opposite, we have to advance a little in the file and re-adjust the deducted 2 characters that were applied to the position in file
            If lastSearchDirection = -1 Then
                ' Mirrors searchBack: the 2 characters it took off are added back when the
                ' direction changes.
                findPosInFile += 2
            End If
            lastSearchDirection = 1

            ' iPtr is the file position of the last character of the current block, where the next
            ' block is read. i is the in-block offset of the next row, where the text scan starts.
            iPtr = flObject(fileChannel).bBlockPointer + dataBlock.Length - 1
            i = linePtr(fnPtr(fileChannel, 0) + 1, 1)

            Do

                If showFoundCell(i) Then
                    Exit Do
                End If

                ' On the last block, or while a filter is applied, no further block is read. Only
                ' the last page is tried. If it fails, findPosInFile is set equal to the block
                ' pointer, which showResult treats as failure.
                If thisIsTheLastBlock() Or FilterIsApplied(fileChannel) > 0 Then
                    If lastPageDisplayed = False Then
                        scrollLargeDown()
                        fnPtr(fileChannel, 0) = 0
                        If FoundInPage(fnPtr(fileChannel, 0), fnPtr(fileChannel, 1) + 1) Then
                            Exit Do
                        End If
                    End If
                    ' ensures that "findpos" is ALWAYS smaller than the length of the file
                    findPosInFile = flObject(fileChannel).bBlockPointer
                    Exit Do
                End If

                flObject(fileChannel).bBlockPointer = iPtr
                readBinaryText(flObject(fileChannel).bBlockPointer, True)
                findPosInFile = flObject(fileChannel).bBlockPointer
                fnPtr(fileChannel, 0) = 0
                fnPtr(fileChannel, 9) = 1
                linePtr(fnPtr(fileChannel, 0) + 1, 1) = 1
                keepPtr = iPtr
                ' Cuts the new block after its last end tag, so a partly read entry is left for
                ' the next block. iPtr then marks the new block end.
                i = posRevEndTag(dataBlock, 0)
                If i > 0 And i < dataBlock.Length - endEntryTag.Length Then
                    dataBlock = wMid(dataBlock, 1, i + endEntryTag.Length)
                End If

                iPtr = flObject(fileChannel).bBlockPointer + dataBlock.Length - 1
                ' prevents an infinite loop
                If iPtr <= keepPtr + 10 Then
                    Exit Do
                End If

                ' current pointer
                findPosInFile = flObject(fileChannel).bBlockPointer + 1

                picturePage += 1
                If picturePage Mod 10 = 0 Then
                    ToolStripStatusLabel1.Text = "Searching for " &
                                                 findText(fileChannel) & " at block " &
                                                 flObject(fileChannel).bBlockPointer & ". Press Escape to cancel"
                    ToolStripStatusLabel1.Refresh()
                    waitMilliSeconds(1, True)
                    picturePage = 1
                End If

                If (flObject(fileChannel).bStatus = 0 Or flObject(fileChannel).bStatus < -1 _
                    Or isEscape) Then
                    Exit Do
                End If

                ' Each later block is scanned from its first character.
                i = 1

            Loop

showResult:
            ' findPosInFile equal to the block pointer is the failure marker set above. Escape
            ' also counts as failure.
            If findPosInFile - flObject(fileChannel).bBlockPointer = 0 Or isEscape Then
                searchFailed(againText)
            Else
                If warnIfHitHidden And Not fnPtr(fileChannel, 3) = 5 Then
                    warnIfSearchHitNotDisplayed()
                End If
            End If
            isEscape = False

        End If

    End Sub
    ''' <summary>
    ''' Scans dataBlock for findText from offset i and sets findPosInFile to the file position of
    ''' the hit. On a hit it redraws the page from a few lines earlier and asks FoundInPage to
    ''' select the cell. It returns False when there is no text hit, or when the page search misses.
    ''' </summary>
    Function showFoundCell(ByVal i As Integer) As Boolean

        ' position in page
        showFoundCell = False

        i = FoundText(dataBlock, i)
        ' in file
        findPosInFile = flObject(fileChannel).bBlockPointer + i
        If i > 0 Then
            Dim keepBlockAddress As Long = flObject(fileChannel).bBlockPointer
            ' This equals i, the 1-based offset in the block. It is moved back 4 lines and then to
            ' the start tag before the hit, so the hit is shown with context.
            fnPtr(fileChannel, 2) = findPosInFile - flObject(fileChannel).bBlockPointer
            i = fnPtr(fileChannel, 2)
            fnPtr(fileChannel, 9) = i
            moveBackInFileNbrOfLines(4)

            fnPtr(fileChannel, 2) = posStartTag(dataBlock, fnPtr(fileChannel, 2))
            displayEditorPage(False, False)
            If dgvRowCount > 0 Then
                showFoundCell = FoundInPage()
            End If
            ' If the hit is not a selectable cell, the block pointer and in-block pointers are
            ' restored, so the caller can go on to the next block from the same place.
            If Not showFoundCell Then
                ' test whether search string could be in overlap between two blocks
                flObject(fileChannel).bBlockPointer = keepBlockAddress
                fnPtr(fileChannel, 9) = i
                fnPtr(fileChannel, 2) = i
                fnPtr(fileChannel, 0) = 0
            End If
        End If
        showFoundCell = showFoundCell

    End Function
    ''' <summary>
    ''' Shows a label over the top-left of the grid naming the hidden column that holds the hit. The
    ''' column is thisCol, left by the last page search, and search text longer than 16 characters
    ''' is cut to 16 plus "...".
    ''' </summary>
    Sub warnIfSearchHitNotDisplayed()

        Dim showWarning As String

        If dgvRowCount < 1 Then
            Exit Sub
        End If

        If findText(fileChannel).Length > 16 Then
            showWarning = "[" & wMid(findText(fileChannel), 1, 16) & "..."
        Else
            showWarning = "[" & findText(fileChannel)
        End If
        showWarning = showWarning & "] found in hidden column " & ResultsGrid.Columns(thisCol).HeaderText

        ' isGridKeyDown is set while the label is changed and cleared after it is shown.
        isGridKeyDown = True
        With gridLabelTestSize
            ' The label may be at most 80% of the grid width and 100 pixels high, and its height
            ' matches the column header.
            .MaximumSize = New System.Drawing.Size(ResultsGrid.Width * 0.8, 100)
            .BorderStyle = BorderStyle.None
            .Height = gridColumnHeaderHeight - 2
            .Text = showWarning
            .Refresh()
            .BackColor = highlightedTextBackground
            .ForeColor = UItextColor
            .Top = ResultsGrid.Top + 1
            .Left = ResultsGrid.Left + 6
            .Visible = True
            .BringToFront()
        End With
        isGridKeyDown = False

    End Sub
    ''' <summary>
    ''' Selects the first row whose start position is beyond thePointer minus 4. For example,
    ''' pointer 1000 selects the first row that starts at 997 or later. It returns False when no row
    ''' on the page qualifies.
    ''' </summary>
    Function FindInPageByPointer(ByVal thePointer As Long) As Boolean

        For thisLine = 0 To dgvRowCount - 1
            If linePtr(thisLine, 0) > thePointer - 4 Then
                fnPtr(fileChannel, 0) = thisLine
                selectCell(False)
                Return True
            End If
        Next

        Return False

    End Function
    ''' <summary>
    ''' Searches the page forward from fromLine and fromColumn, using the globals thisLine and
    ''' thisCol as loop counters so they stay on the hit. A row is first checked whole by FoundText
    ''' on its Tag, then field by field. The fromColumn limit applies only to the first row. On a
    ''' hit it selects the cell and moves findPosInFile 4 characters past it.
    ''' </summary>
    Public Function FoundInPage(Optional ByVal fromLine As Integer = 0, Optional ByVal fromColumn As Integer = 0) As Boolean

        ' Keeps the caller's blockEvents value so it can be restored after selectCell.
        Dim currentValue As Boolean = blockEvents

        warnIfHitHidden = False

        ' thisLine is a VERIFIED global
        For thisLine = fromLine To dgvRowCount - 1

            Dim str As String = ResultsGrid.Rows(thisLine).Tag.ToString
            If FoundText(str, 1, False) > 0 Then
                ' Only rows whose end (block pointer plus the next row's offset) reaches
                ' findPosInFile are searched, so hits before the current position are skipped.
                If flObject(fileChannel).bBlockPointer + linePtr(thisLine + 1, 1) >= findPosInFile Then

                    str = ResultsGrid.Rows(thisLine).Tag.ToString
                    splitTMXGetColsAndWfcTxt(str, 0)

                    For thisCol = fromColumn To dgvColumnCount(fileChannel) - 1
                        ' Only field indexes 0 to 10 are searched.
                        If thisCol > 10 Then
                            Exit For
                        End If
                        ' this is needed in untagged CSV format
                        If fnPtr(fileChannel, 5) = 1 Then
                            ' When fnPtr(fileChannel, 5) is 1, fields containing "<" are converted
                            ' from HTML to text before matching.
                            If tuFields(thisCol).IndexOf("<") > -1 Then
                                tuFields(thisCol) = convertHTML2Text(tuFields(thisCol))
                            End If
                        End If
                        ' With a negative block status, a field counts only if its file position
                        ' lies beyond findPosInFile. Otherwise any field containing the text
                        ' counts. Both cases match with revFoundText.
                        If flObject(fileChannel).bStatus < 0 Then
                            If flObject(fileChannel).bBlockPointer + linePtr(thisLine, 1) + xCol(10, thisCol + 1) > findPosInFile Then
                                If revFoundText(tuFields(thisCol)) > 0 Then
                                    FoundInPage = True
                                    If Not ResultsGrid.Columns(thisCol).Visible Then
                                        warnIfHitHidden = True
                                    End If
                                    Exit For
                                End If
                            End If
                        Else
                            If revFoundText(tuFields(thisCol)) > 0 Then
                                FoundInPage = True
                                If Not ResultsGrid.Columns(thisCol).Visible Then
                                    warnIfHitHidden = True
                                End If
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
            fromColumn = 0
            If FoundInPage Then
                Exit For
            End If
        Next

        ' Puts thisLine and thisCol back in range, so the later uses of them do not index past the
        ' grid or tuFields.
        If thisLine > dgvRowCount Then
            thisLine = 0
        End If
        If thisCol >= tuFields.Length Then
            thisCol = 0
        End If

        If FoundInPage Then
            ' Adding 4 puts the start of the next forward search past this hit. If the hit column
            ' is hidden, the source column tuSourceIdx is selected instead, and warnIfHitHidden
            ' has already been set.
            findPosInFile = linePtr(thisLine, 0) + xCol(10, thisCol + 1) + 4
            fnPtr(fileChannel, 0) = thisLine
            fnPtr(fileChannel, 1) = thisCol
            If Not ResultsGrid.Columns(thisCol).Visible Then
                fnPtr(fileChannel, 1) = tuSourceIdx
            End If
            blockEvents = True
            selectCell(False)
            blockEvents = currentValue
            FoundInPage = True
        Else
            FoundInPage = False
        End If

    End Function
    ''' <summary>
    ''' Mirrors FoundInPage backward. Missing arguments mean the last row and last column, and
    ''' fromCol is clamped to the last column. Rows must start at or before findPosInFile. The
    ''' column limit applies only to the first row searched. On a hit it selects the cell, updates
    ''' the status bar and moves findPosInFile 4 characters before the hit.
    ''' </summary>
    Function revFoundInPage(Optional ByVal fromLine As Integer = -1, Optional ByVal fromCol As Integer = -1) As Boolean

        ' thisLine is a VERIFIED global
        If fromLine < 0 Then
            fromLine = dgvRowCount - 1
        End If
        If fromCol < 0 Then
            fromCol = dgvColumnCount(fileChannel) - 1
        End If
        If fromCol > dgvColumnCount(fileChannel) - 1 Then
            fromCol = dgvColumnCount(fileChannel) - 1
        End If

        For thisLine = fromLine To 0 Step -1
            Dim str As String = ResultsGrid.Rows(thisLine).Tag.ToString
            If FoundText(str, 1, False) > 0 Then
                If linePtr(thisLine, 0) <= findPosInFile Then

                    str = ResultsGrid.Rows(thisLine).Tag.ToString
                    splitTMXGetColsAndWfcTxt(str, 0)

                    For thisCol = fromCol To 0 Step -1
                        ' With a negative block status, a field counts only if its position is at
                        ' or before findPosInFile. Otherwise a forward FoundText test of the field
                        ' is enough.
                        If flObject(fileChannel).bStatus < 0 Then
                            If linePtr(thisLine, 0) + xCol(10, thisCol) <= findPosInFile Then
                                If revFoundText(tuFields(thisCol)) > 0 Then
                                    revFoundInPage = True
                                    Exit For
                                End If
                            End If
                        Else
                            If FoundText(tuFields(thisCol), 1, False) > 0 Then
                                revFoundInPage = True
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
            If revFoundInPage Then
                Exit For
            End If
            fromCol = dgvColumnCount(fileChannel) - 1
        Next

        If revFoundInPage Then
            findPosInFile = linePtr(thisLine, 0) + xCol(10, thisCol) - 4
            fnPtr(fileChannel, 0) = thisLine
            fnPtr(fileChannel, 1) = thisCol
            selectCell(False)
            updateStatusBar()
            revFoundInPage = True
        Else
            revFoundInPage = False
        End If

    End Function
    ''' <summary>
    ''' Returns the 1-based position of the last match of findText at or before iOffset, or 0 for no
    ''' match. The default of -2 means the end of the text. Rejected matches are made negative, and
    ''' the scan goes on just before them.
    ''' </summary>
    Function revFoundText(ByRef theText As String, Optional ByVal iOffset As Integer = -2, Optional adjustUTF8 As Boolean = False) As Integer

        If theText.Length < 1 Then
            Return 0
        End If

        If iOffset = -2 Then
            iOffset = theText.Length
        Else
            ' An explicit iOffset must be at least 1 and leave room for the search text. For
            ' example, text of length 100 with a search text of length 5 allows offsets 1 to 95.
            If iOffset < 1 Or iOffset > theText.Length - findText(fileChannel).Length Then
                Return 0
            End If
        End If

        ' special field search criterion
        If findText(fileChannel).IndexOf(w09) > -1 Then
            iOffset = theText.IndexOf(findText(fileChannel)) + 1
            If iOffset > 1 Then
                If theText.IndexOf(findText(fileChannel), iOffset - 2, StringComparison.OrdinalIgnoreCase) + 1 < iOffset - 1 Then
                    iOffset = 0
                End If
                If theText.IndexOf(findText(fileChannel), iOffset - 2, StringComparison.OrdinalIgnoreCase) = -1 Then
                    iOffset = 0
                End If
            End If
            Return iOffset
        Else
            Do

                ' Searches backward from the zero-based index iOffset - 1 with the file's case
                ' setting, and adds 1 to make the result 1-based, with 0 for no match.
                iOffset = theText.LastIndexOf(findText(fileChannel), iOffset - 1, findCase(fileChannel)) + 1

                If iOffset < 1 Then
                    Exit Do
                End If

                ' For a whole-word search, a match whose neighbouring characters are not in
                ' LeftWordBorder or RightWordBorder is made negative. For example, a rejected
                ' match at 8 gives -8, and the next scan starts at index 6.
                If findWW(fileChannel) Then
                    If iOffset > 1 Then
                        If LeftWordBorder.IndexOf(wMid(theText, iOffset - 1, 1)) = -1 Then
                            iOffset = iOffset * -1
                        End If
                    End If
                    If iOffset > 0 And iOffset < theText.Length Then
                        If RightWordBorder.IndexOf(wMid(theText, iOffset + findText(fileChannel).Length, 1)) = -1 Then
                            iOffset = iOffset * -1
                        End If
                    End If
                End If

                ' When fnPtr(fileChannel, 5) is greater than 0, a match that fails
                ' lineAtPointerIsValid is replaced by the previous match, which starts at least 5
                ' characters earlier, as -(position + length). For example, a match at 20 with
                ' length 3 gives -23, so the next scan starts at index 21 and can find that match
                ' again for checking.
                If iOffset > 0 And (fnPtr(fileChannel, 5) > 0) Then
                    If Not lineAtPointerIsValid(theText, iOffset) Then
                        If iOffset > 4 Then
                            ' "4" = allows catching "<" in HTML stuff
                            iOffset = theText.LastIndexOf(findText(fileChannel), iOffset - 5, findCase(fileChannel)) + 1
                            If iOffset > 0 Then iOffset = -(iOffset + findText(fileChannel).Length)
                        Else
                            iOffset = 0
                        End If
                    End If
                End If
                If iOffset > 0 Then
                    ' Std character offset and UTF8 character offset differ: adjust the position found
                    If flObject(fileChannel).bUnicode = 3 And adjustUTF8 Then
                        Dim tmp As Integer = iOffset
                        iOffset = tmp + diffUTF16toUTF8(wMid(theText, 1, iOffset))
                    End If
                    Exit Do
                End If
                ' Zero means nothing was found, so the loop stops. A negative value restarts the
                ' scan just before the rejected match, and -1 ends the loop with 0.
                If iOffset > -1 Then
                    Exit Do
                End If
                iOffset = Math.Abs(iOffset) - 1

            Loop While iOffset >= 1

            revFoundText = iOffset
        End If

    End Function

End Class
