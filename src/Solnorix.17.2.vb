' Applies filters to the open file and runs forward and backward text searches over it, moving the
' grid DGV to each hit. For names containing "://", filtering and searching send commands through
' postCommandWFR and use the text or position it returns. Other files are searched in dataBlock, a
' window of the file that starts at flObject(fileChannel).bBlockPointer and is re-read block by
' block when the hit is not on the displayed page. searchInFile and searchBack save state with
' pushFileVariables(5), and searchFailed restores it with popFileVariables(5). Shared fields carry
' the search between calls: findPosInFile is where the next search continues, fnPtr(fileChannel,
' 0)/(…, 1) hold the selected row and column, and thisLine/thisCol hold the last row and column
' examined.
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Office.Interop
Imports System.Text
Imports System.Runtime.InteropServices.Marshal
Imports System.IO.Compression

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Trims the concordance text in place before it is used; explainFilter runs only for filter
    ''' type 1 with a nonempty operand.
    ''' </summary>
    Sub checkFilterConcordance()
        findConc(fileChannel) = findConc(fileChannel).Trim
        If typeOfFilter(fileChannel) = 1 And filterOperande(fileChannel).Length > 0 Then
            explainFilter()
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the grid under the current filter. The "://" branch reformats the returned text
    ''' into the filter file and sets FilterIsApplied to 1, or to 0 when the reply has 10 characters
    ''' or fewer. Local files get state 2 and search words instead. After the redraw, an empty grid,
    ''' state 0 or filter type 0 resets all filter state with a message; otherwise a one-time help
    ''' note is shown and the page is redisplayed from the block start.
    ''' </summary>
    Sub applyFilterOnFile()
        Dim addedString As String = ""
        Dim filterDescr As String = ""
        Dim LocalPointer As Integer
        Dim lineNbr As Integer
        ' Read before the grid is cleared so the failure message can name the filter; for types 2,
        ' 3 and 7 getFilterNote also stores the note in findFilter(fileChannel, 2).
        filterDescr = getFilterNote()
        blockEvents = True
        DGV.Rows.Clear()
        dgvRowCount = 0
        blockEvents = True
        ' Pointers go back to the block start so the redraw begins at the first line.
        flObject(fileChannel).bBlockPointer = 0
        fnPtr(fileChannel, 2) = 1
        showSearchBar(False)
        resetsingleBlock()

        ' A name containing "://" marks a file handled through postCommandWFR rather than read
        ' locally.
        If fileName(fileChannel, 0).IndexOf("://") > -1 Then
            checkFilterConcordance()
            dataBlock = postCommandWFR(15, findConc(fileChannel))
            If dataBlock.Length > 10 Then
                ' Line ends are reduced to w13 and doubled w13 pairs are replaced by one. Each w13
                ' then becomes w03 & w04 followed by a marker of six w02 characters and w1310,
                ' giving writeToString a fixed slot at every line.
                ReplaceIfFound(dataBlock, w10, w13, 0)
                ReplaceIfFound(dataBlock, w13 & w13, w13, 0)
                addedString = w02 & w02 & w02 & w02 & w02 & w02 & w1310
                ReplaceIfFound(dataBlock, w13, w03 & w04 & addedString, 0)
                LocalPointer = dataBlock.IndexOf(addedString) + 1
                lineNbr = -1
                linesInsingleBlock = 0
                ' Each marker gets a negative line number (-1, -2, …), counted in
                ' linesInsingleBlock. The next IndexOf starts five characters past the start of
                ' the current marker, so the same marker is not found twice.
                While LocalPointer > 0
                    writeToString(dataBlock, LocalPointer, 6, lineNbr)
                    lineNbr -= 1
                    LocalPointer = dataBlock.IndexOf(addedString, LocalPointer + 4) + 1
                    linesInsingleBlock += 1
                End While
                ' The w02 padding is removed once writeToString has filled its slots.
                dataBlock = dataBlock.Replace(w02, "")
                ' Called for its side effect of refreshing findFilter(fileChannel, 2), which the
                ' header line reads.
                getFilterNote()
                ' Header line put before the block: character count, filter note, and a line count
                ' with thousands separators (1234 lines gives "1,234 lines"), then w09 and %S=00.
                addedString = "  FileCharacters=" & savedEOF & "; Filter=" & findFilter(fileChannel, 2)
                addedString &= "    (" & String.Format("{0:#,##0}", linesInsingleBlock) & " lines);" & w09 & "%S=00" & w1310
                dataBlock = addedString & dataBlock
                singleBlock = dataBlock
                ' The same block becomes singleBlock and is written to the file name made by
                ' makeFltFileName.
                writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
                FilterIsApplied(fileChannel) = 1
            Else
                FilterIsApplied(fileChannel) = 0
            End If
        Else
            ' Local files: state 2 and search words are prepared, and redrawEditor below fills the
            ' grid.
            FilterIsApplied(fileChannel) = 2
            createSearchWords()
        End If

        flObject(fileChannel).bBlockPointer = 1
        fnPtr(fileChannel, 2) = 1
        allowGoToLastLine = False
        setGridColor()
        redrawEditor()

        ' Failure path: no rows, no filter state, or filter type 0. The message is skipped when
        ' processFailedOrCancelled is set, and the filter builder is reset to four w02 characters.
        If dgvRowCount < 1 Or FilterIsApplied(fileChannel) = 0 Or typeOfFilter(fileChannel) = 0 Then
            If Not processFailedOrCancelled Then WfMessageBox("¯\_(ツ)_/¯    Sorry,~~" & filterDescr & "~~did not find any qualifying data. It has been cancelled.~~Try again!", , "Filtering")
            blockEvents = False
            typeOfFilter(fileChannel) = 0
            singleBlockPtr = ""
            strBuildFilter = New System.Text.StringBuilder(w02 & w02 & w02 & w02)
            FilterIsApplied(fileChannel) = 0
            setGridColor()
            redrawEditor()
        Else
            FilterIsApplied(fileChannel) = 1
            ' The redundancy note from getFilterNote gets its own help text. Each help text
            ' appears only while its userEducation flag is 0.
            If filterDescr.IndexOf("redundan", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                Me.Refresh()
                ' Searching from index 99 looks for a w03 & w04 line marker past the start of the
                ' block before showing the grouping help.
                If singleBlock.Length >= 99 AndAlso singleBlock.IndexOf(w03 & w04, 99) > -1 And userEducation(6) = 0 Then
                    Dim helpText As String = "Redundant TUs are now grouped, and ""selected"" (they have a blue background).~~"
                    helpText &= "In every group, the first TU, which passes the conditions you set, is not selected, to preserve it.~~"
                    helpText &= "You can select or unselect TUs with the spacebar (caution: " & ctrlKey & "+A selects all, " & ctrlKey & "+B unselects all).~~"
                    helpText &= "When done, " & ctrlKey & "+Delete deletes all the selected (redundant) TUs.~~"
                    showHelp(6, "Redundant TU filter", helpText)
                End If
            Else
                If userEducation(2) = 0 Then
                    addedString = "The blue background on selected lines means that a filter is currently applied.~~Press F8 to disengage the filter."
                    showHelp(2, "A filter is now applied", addedString)
                End If
            End If

            ' Pointers are set back to the first line before displayEditorPage, so the filtered
            ' view opens at its top.
            flObject(fileChannel).bBlockPointer = 1
            fnPtr(fileChannel, 2) = 1
            allowGoToLastLine = False
            displayEditorPage()
        End If
        setScroll()
    End Sub
    ''' <summary>
    ''' Returns the note for the active filter type. For types 2, 3 and 7 it also writes that note
    ''' into findFilter(fileChannel, 2). Type 1 returns the note already stored there, and any other
    ''' type returns an empty string.
    ''' </summary>
    Function getFilterNote() As String
        Select Case typeOfFilter(fileChannel)
            Case 1 : Return "FILTER:  " & findFilter(fileChannel, 2)
            Case 2
                If findConcExact(fileChannel) Then
                    findFilter(fileChannel, 2) = "CONCORDANCE:   " & findConc(fileChannel) & "  (exact)"
                    Return "CONCORDANCE:   " & findConc(fileChannel) & "  (exact)"
                Else
                    findFilter(fileChannel, 2) = "CONCORDANCE:   " & findConc(fileChannel)
                    Return "CONCORDANCE:   " & findConc(fileChannel)
                End If
            Case 3 : findFilter(fileChannel, 2) = "REDUNDANCY FILTER" : Return "REDUNDANCY FILTER"
            Case 7 : findFilter(fileChannel, 2) = "SUSPICIOUS TU FILTER" : Return "SUSPICIOUS TU FILTER"
            Case Else : Return ""
        End Select
    End Function
#Region "Search"
    ''' <summary>
    ''' Searches backward from the selected cell. "://" files try the page, then ask postCommandWFR
    ''' for the previous hit. Local files try the page, then the current block, then earlier blocks,
    ''' each time displaying the page that holds the hit and confirming it with revFoundInPage. On
    ''' failure, searchFailed restores the saved state.
    ''' </summary>
    Sub searchBack(ByVal againText As String)
        Dim i As Integer
        Dim loopStart As Integer
        Dim prtr As Long
        Dim t As String = ""
        ' Hides any hidden-column notice left by a previous search.
        gridLabelTestSize.Visible = False
        If dgvRowCount < 2 Then Exit Sub
        If flObject(fileChannel).bStatus = 0 Then Exit Sub
        pushFileVariables(5)
        If fileName(fileChannel, 0).IndexOf("://") > -1 Then
            If revFoundInPage() Then Exit Sub

            ' Command 81 or 80 is chosen by fnPtr(fileChannel, 6). The argument is the flags
            ' (-idr; when case is ignored, -r; otherwise), a start 20 characters before the
            ' selected line clamped to at least 1, and the search text. A line at 15 gives start
            ' 1; a line at 500 gives 480.
            If fnPtr(fileChannel, 6) <> 0 Then
                loopStart = 81
            Else
                loopStart = 80
            End If

            If findCase(fileChannel) = StringComparison.OrdinalIgnoreCase Then
                t = "-idr;"
            Else
                t = "-r;"
            End If

            prtr = linePtr(fnPtr(fileChannel, 0), 0) - 20
            If prtr < 1 Then prtr = 1
            t &= prtr & ";" & findText(fileChannel)
            t = postCommandWFR(loopStart, t)
            ' The reply's number after its first w13 is a file position, and the block is placed
            ' 20 characters before it.
            loopStart = t.IndexOf(w13) + 1
            If loopStart > 0 Then
                flObject(fileChannel).bBlockPointer = wVal(t.Substring(loopStart + 1)) - 20
                fnPtr(fileChannel, 2) = 1
                displayEditorPage()
                ' Column offsets are zeroed and findPosInFile is set past the file length, so
                ' revFoundInPage accepts any row of the new page.
                For i = 0 To dgvColumnCount(fileChannel) - 1
                    xCol(10, i) = 0
                Next
                findPosInFile = flObject(fileChannel).bFileLenChars + 10
                If Not revFoundInPage() Then loopStart = 0
            End If
            If loopStart = 0 Then searchFailed(againText)
            Exit Sub
        End If

        ' After a forward search findPosInFile lies past the hit; moving it back 2 keeps the
        ' reversed search from returning the same hit.
        If lastSearchDirection = 1 Then findPosInFile = findPosInFile - 2
        lastSearchDirection = -1
        ' The search starts 2 characters before the selected column's offset, or at the line start
        ' when fnPtr(fileChannel, 5) is nonzero.
        If fnPtr(fileChannel, 5) = 0 Then
            findPosInFile = linePtr(fnPtr(fileChannel, 0), 0) + xCol(10, fnPtr(fileChannel, 1)) - 2
        Else
            findPosInFile = linePtr(fnPtr(fileChannel, 0), 0)
        End If

        ' A non-empty againText marks a repeated search. It continues from the column before the
        ' selected one, or from the previous row when the selection is in column 0. A first search
        ' scans the page from its last cell.
        If againText.Length > 0 Then
            If fnPtr(fileChannel, 1) > 0 Then
                If revFoundInPage(fnPtr(fileChannel, 0), fnPtr(fileChannel, 1) - 1) Then Exit Sub
            ElseIf fnPtr(fileChannel, 0) > 0 Then
                If revFoundInPage(fnPtr(fileChannel, 0) - 1) Then Exit Sub
            End If
        Else
            If revFoundInPage() Then Exit Sub
        End If

        ' Near the start of the file (block pointer below 3, offset below 10) there is nothing
        ' earlier to scan.
        If flObject(fileChannel).bBlockPointer < 3 And fnPtr(fileChannel, 2) < 10 Then
            searchFailed(againText)
            Exit Sub
        End If

        ' loopStart is still 0 on this path, so the block scan starts at row 0's block offset plus
        ' the column offset, minus 2.
        fnPtr(fileChannel, 0) -= 1
        If fnPtr(fileChannel, 0) < 0 Then
            loopStart = 0
            fnPtr(fileChannel, 1) = 0
            fnPtr(fileChannel, 0) = 0
        End If
        loopStart = linePtr(loopStart, 1) + xCol(10, fnPtr(fileChannel, 1)) - 2

        ' Each pass scans dataBlock backward from loopStart. A hit moves the view 4 lines above
        ' it, aligns it to the entry start with posStartTag, and is confirmed on the displayed
        ' page. An unconfirmed hit moves the block back half a block.
        Do
            loopStart = revFoundText(dataBlock, loopStart)
            If loopStart > 0 Then
                ' The hit offset moves back 4 characters only when it is above 5.
                If loopStart > 5 Then loopStart -= 4
                fnPtr(fileChannel, 2) = loopStart
                fnPtr(fileChannel, 9) = loopStart
                moveBackInFileNbrOfLines(4)
                fnPtr(fileChannel, 9) = posStartTag(dataBlock, fnPtr(fileChannel, 2))
                allowGoToLastLine = False
                prtr = flObject(fileChannel).bBlockPointer + loopStart
                displayEditorPage()
                ' A position beyond any block makes revFoundInPage accept every row of the page.
                findPosInFile = 9999999999
                If dgvRowCount < 2 Then Exit Sub
                If revFoundInPage() Then Exit Do
                flObject(fileChannel).bBlockPointer -= CInt(fileBlockSize / 2)
                fnPtr(fileChannel, 9) = 1
                fnPtr(fileChannel, 2) = 1
            End If
            ' Below 100 the block is at the start of the file, and the scan stops.
            If flObject(fileChannel).bBlockPointer < 100 Then Exit Do
            prtr = flObject(fileChannel).bBlockPointer
            ' The previous block is read with a 4096-character overlap. The old block's first 2048
            ' characters are looked up in the new one, and the new block is cut where they start
            ' (when found past position 2), so overlapping text is not scanned twice.
            flObject(fileChannel).bBlockPointer -= (fileBlockSize - 4096)
            t = wMid(dataBlock, 1, 2048)
            readBinaryText(flObject(fileChannel).bBlockPointer)
            loopStart = dataBlock.LastIndexOf(t) + 1
            If loopStart > 2 Then dataBlock = wMid(dataBlock, 1, loopStart - 1)
            ' At the start of the file, a block with no hit at all ends the search as failed
            ' (findPosInFile 0).
            If flObject(fileChannel).bBlockPointer < 1 Then
                If revFoundText(dataBlock, -2) = 0 Then
                    findPosInFile = 0
                    Exit Do
                End If
            End If
            ' A block pointer that did not move back means no progress, so the loop stops.
            If flObject(fileChannel).bBlockPointer >= prtr Then Exit Do
            ' loopStart -2 makes the next revFoundText scan the whole new block from its end.
            fnPtr(fileChannel, 0) = 99
            findPosInFile = 9999999999
            linePtr(fnPtr(fileChannel, 0), 1) = 9999999999
            loopStart = -2
            ' The status text refreshes after 10 passes and then after every 9 more, because i is
            ' reset to 1, not 0.
            i += 1
            If i Mod 10 = 0 Then
                ToolStripStatusLabel1.Text = "Searching for " & findText(fileChannel) & " at block " & flObject(fileChannel).bBlockPointer & ". Press Escape to cancel"
                ToolStripStatusLabel1.Refresh()
                waitMilliSeconds(1)
                i = 1
            End If
            ' A bStatus of 0 or below -1, or Escape, cancels the scan.
            If flObject(fileChannel).bStatus = 0 Or flObject(fileChannel).bStatus < -1 Or isEscape Then Exit Do
        Loop

        ' A findPosInFile not past the block pointer counts as failure. Otherwise a hit in a
        ' hidden column is reported, unless fnPtr(fileChannel, 3) is 5.
        If CLng(findPosInFile - flObject(fileChannel).bBlockPointer) < 1 Or isEscape Then
            searchFailed(againText)
        Else
            If warnIfHitHidden Then
                If Not fnPtr(fileChannel, 3) = 5 Then warnIfSearchHitNotDisplayed()
            End If
        End If
        isEscape = False
    End Sub
    ''' <summary>
    ''' Restores the variables saved by pushFileVariables(5) and redisplays that page. The not-found
    ''' message is skipped after Escape, and the Escape flag is cleared in both cases.
    ''' </summary>
    Sub searchFailed(ByVal againText As String)
        popFileVariables(5)
        displayEditorPage()
        If Not isEscape Then
            With ToolStripStatusLabel1
                .Text = "[" & findText(fileChannel) & "] was not found" & againText & "."
                .Refresh()
            End With
        End If
        isEscape = False
    End Sub
    ''' <summary>
    ''' Searches forward from the cell after the selection. "://" files try the page, then ask
    ''' postCommandWFR for the next hit. Local files scan the page, then the rest of the current
    ''' block, then later blocks through showFoundCell. Each block is cut at its last end tag, and
    ''' the scan stops when a block brings no new text.
    ''' </summary>
    Sub searchInFile(ByVal againText As String)
        Dim i As Integer
        Dim loopStart As Integer
        Dim maxPointer As Long
        Dim prtr As Long
        Dim t As String = ""
        Dim foundOnPage As Boolean

        If dgvRowCount < 2 Then Exit Sub
        If flObject(fileChannel).bStatus = 0 Then Exit Sub
        pushFileVariables(5)
        gridLabelTestSize.Visible = False

        If fileName(fileChannel, 0).IndexOf("://") > -1 Then
            'cloud
            If FoundInPage() Then Exit Sub
            ' Same command choice as searchBack, with flags -id; or none, starting at the next
            ' row's position.
            If fnPtr(fileChannel, 6) <> 0 Then
                loopStart = 81
            Else
                loopStart = 80
            End If

            If findCase(fileChannel) = StringComparison.OrdinalIgnoreCase Then
                t = "-id;"
            Else
                t = ""
            End If

            t &= linePtr(fnPtr(fileChannel, 0) + 1, 0) & ";" & findText(fileChannel)
            t = postCommandWFR(loopStart, t)
            ' IndexOf + 2 gives 1 only when the reply has no w13, which takes the failure branch.
            loopStart = t.IndexOf(w13) + 2
            If loopStart > 1 Then
                flObject(fileChannel).bBlockPointer = wVal(wMid(t, loopStart)) - 20
                fnPtr(fileChannel, 2) = 1
                displayEditorPage()
                ' findPosInFile one past the block start lets FoundInPage accept the first row.
                findPosInFile = flObject(fileChannel).bBlockPointer + 1
                FoundInPage()
            Else
                searchFailed(againText)
            End If
            Exit Sub
        End If

        ' The selected row is split before xCol(10, …) is read for it. The search starts at the
        ' offset of the column after the selected one.
        t = DGV.Rows(fnPtr(fileChannel, 0)).Tag.ToString
        loopStart = 0
        splitTMXGetColsAndWfcTxt(t, loopStart)
        findPosInFile = linePtr(fnPtr(fileChannel, 0), 0) + xCol(10, fnPtr(fileChannel, 1) + 1)

        If againText.Length > 0 Then
            foundOnPage = FoundInPage(fnPtr(fileChannel, 0), fnPtr(fileChannel, 1) + 1)
        Else
            foundOnPage = FoundInPage()
        End If

        If Not foundOnPage Then
            ' After a backward search findPosInFile moves forward 2 to step over the previous hit.
            If lastSearchDirection = -1 Then findPosInFile = findPosInFile + 2
            lastSearchDirection = 1

            ' maxPointer is the file position of the last character in dataBlock; the block scan
            ' starts at the next row's offset.
            maxPointer = flObject(fileChannel).bBlockPointer + dataBlock.Length - 1
            loopStart = linePtr(fnPtr(fileChannel, 0) + 1, 1)

            Do
                ' showFoundCell returns True only when the hit is displayed. On the last block, or
                ' whenever a filter is applied, the scan ends after a final check of the last
                ' page.
                If showFoundCell(loopStart) Then Exit Do
                If thisIsTheLastBlock() Or FilterIsApplied(fileChannel) > 0 Then
                    If Not lastPageDisplayed Then
                        scrollLargeDown()
                        fnPtr(fileChannel, 0) = 0
                        If FoundInPage(fnPtr(fileChannel, 0), fnPtr(fileChannel, 1) + 1) Then Exit Do
                    End If
                    ' Setting findPosInFile equal to the block pointer makes the final check
                    ' (difference 0) report failure.
                    findPosInFile = flObject(fileChannel).bBlockPointer
                    Exit Do
                End If
                ' The next block starts at the previous block's last character, and the scan state
                ' is reset to its first row.
                flObject(fileChannel).bBlockPointer = maxPointer
                readBinaryText(flObject(fileChannel).bBlockPointer, True)
                findPosInFile = flObject(fileChannel).bBlockPointer
                fnPtr(fileChannel, 0) = 0
                fnPtr(fileChannel, 9) = 1
                linePtr(fnPtr(fileChannel, 0) + 1, 1) = 1
                prtr = maxPointer

                ' The block is cut after its last end tag so only complete entries are scanned. An
                ' end tag at 900 in a 1000-character block keeps the first 900 +
                ' endEntryTag.Length characters.
                loopStart = posRevEndTag(dataBlock, 0)
                If loopStart > 0 And loopStart < dataBlock.Length - endEntryTag.Length Then
                    dataBlock = wMid(dataBlock, 1, loopStart + endEntryTag.Length)
                End If
                maxPointer = flObject(fileChannel).bBlockPointer + dataBlock.Length - 1
                ' A new block that ends no more than 10 characters past the old end means the file
                ' is exhausted.
                If maxPointer <= prtr + 10 Then Exit Do
                findPosInFile = flObject(fileChannel).bBlockPointer + 1
                i += 1
                If i Mod 10 = 0 Then
                    ToolStripStatusLabel1.Text = "Searching for " & findText(fileChannel) & " at block " & flObject(fileChannel).bBlockPointer & ". Press Escape to cancel"
                    ToolStripStatusLabel1.Refresh()
                    waitMilliSeconds(1)
                    i = 1
                End If
                If flObject(fileChannel).bStatus = 0 Or flObject(fileChannel).bStatus < -1 Or isEscape Then Exit Do
                ' Later blocks are scanned from their first character.
                loopStart = 1
            Loop
        End If

        ' A findPosInFile equal to the block pointer means nothing was found.
        If CLng(findPosInFile - flObject(fileChannel).bBlockPointer) = 0 Or isEscape Then
            searchFailed(againText)
        Else
            If warnIfHitHidden Then
                If Not fnPtr(fileChannel, 3) = 5 Then warnIfSearchHitNotDisplayed()
            End If
        End If
        isEscape = False
    End Sub
    ''' <summary>
    ''' Searches dataBlock forward from offset i. On a hit it displays a page starting 4 lines above
    ''' the hit at an entry start, then confirms the hit with FoundInPage. If the page does not show
    ''' it, the block pointer and offsets are restored so the caller can continue in the same block.
    ''' With no hit, findPosInFile equals the block pointer, which callers treat as failure.
    ''' </summary>
    Function showFoundCell(ByVal i As Integer) As Boolean
        Dim localEditorPtr As Long
        showFoundCell = False
        i = FoundText(dataBlock, i)
        findPosInFile = flObject(fileChannel).bBlockPointer + i
        If i > 0 Then
            localEditorPtr = flObject(fileChannel).bBlockPointer
            fnPtr(fileChannel, 2) = findPosInFile - flObject(fileChannel).bBlockPointer
            i = fnPtr(fileChannel, 2)
            fnPtr(fileChannel, 9) = i
            moveBackInFileNbrOfLines(4)
            fnPtr(fileChannel, 2) = posStartTag(dataBlock, fnPtr(fileChannel, 2))
            displayEditorPage(False)
            If dgvRowCount > 0 Then showFoundCell = FoundInPage()
            If Not showFoundCell Then
                flObject(fileChannel).bBlockPointer = localEditorPtr
                fnPtr(fileChannel, 9) = i
                fnPtr(fileChannel, 2) = i
                fnPtr(fileChannel, 0) = 0
            End If
        End If
        Return showFoundCell
    End Function
    ''' <summary>
    ''' Shows a label over the top of the grid naming the hidden column thisCol that holds the hit.
    ''' Search texts over 16 characters are cut to 16 plus "...". The label is at most 80% of the
    ''' grid width and is hidden again at the next search.
    ''' </summary>
    Sub warnIfSearchHitNotDisplayed()
        Dim t As String
        If dgvRowCount < 1 Then Exit Sub
        If findText(fileChannel).Length > 16 Then
            t = "[" & wMid(findText(fileChannel), 1, 16) & "..."
        Else
            t = "[" & findText(fileChannel)
        End If
        t &= "] found in hidden column " & DGV.Columns(thisCol).HeaderText
        isGridKeyDown = True
        With gridLabelTestSize
            .MaximumSize = New Size(DGV.Width * 0.8, 100)
            .BorderStyle = BorderStyle.None
            .Height = gridColumnHeaderHeight - 2
            .Text = t
            .Refresh()
            .BackColor = highlightedTextBackground
            .ForeColor = UItextColor
            .Top = DGV.Top + 1
            .Left = DGV.Left + 6
            .Visible = True
            .BringToFront()
        End With
        isGridKeyDown = False
    End Sub
    ''' <summary>
    ''' Selects the first displayed row whose start is greater than thePointer minus 4; pointer 1000
    ''' selects the first row starting after 996. thisLine stays on that row, or ends at dgvRowCount
    ''' when none matches.
    ''' </summary>
    Function FindInPageByPointer(ByVal thePointer As Long) As Boolean
        Dim lastLine As Integer = dgvRowCount - 1
        thisLine = 0
        While thisLine <= lastLine
            If linePtr(thisLine, 0) > thePointer - 4 Then
                fnPtr(fileChannel, 0) = thisLine
                selectCell()
                Return True
            End If
            thisLine += 1
        End While
        Return False
    End Function
    ''' <summary>
    ''' Scans displayed rows from fromLine for the first cell at or after findPosInFile that holds
    ''' the search text; fromColumn applies only to that first row. Each row's Tag is tested as a
    ''' whole before its columns are split, and columns above 10 are skipped. thisLine and thisCol
    ''' are fields, so they stay on the hit, and warnIfHitHidden is set when that column is hidden.
    ''' </summary>
    Function FoundInPage(Optional ByVal fromLine As Integer = 0, Optional ByVal fromColumn As Integer = 0) As Boolean
        Dim found0 As Boolean
        Dim lastLine As Integer
        Dim savedBlockEvents As Boolean = blockEvents
        warnIfHitHidden = False
        lastLine = dgvRowCount - 1

        For thisLine = fromLine To lastLine
            If FoundText(DGV.Rows(thisLine).Tag.ToString()) > 0 Then
                ' Rows ending before findPosInFile are skipped; linePtr(row + 1, 1) is the next
                ' row's block offset, which is this row's end.
                If flObject(fileChannel).bBlockPointer + linePtr(thisLine + 1, 1) >= findPosInFile Then
                    splitTMXGetColsAndWfcTxt(DGV.Rows(thisLine).Tag.ToString(), 0)
                    For thisCol = fromColumn To dgvColumnCount(fileChannel) - 1
                        If thisCol > 10 Then Exit For

                        ' With a negative bStatus, the column must also start after findPosInFile.
                        If flObject(fileChannel).bStatus < 0 Then
                            If flObject(fileChannel).bBlockPointer + linePtr(thisLine, 1) + xCol(10, thisCol + 1) > findPosInFile Then
                                If revFoundText(tuFields(thisCol)) > 0 Then
                                    found0 = True
                                    If Not DGV.Columns(thisCol).Visible Then warnIfHitHidden = True
                                    Exit For
                                End If
                            End If
                        Else
                            If revFoundText(tuFields(thisCol)) > 0 Then
                                found0 = True
                                If Not DGV.Columns(thisCol).Visible Then warnIfHitHidden = True
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
            fromColumn = 0
            If found0 Then Exit For
        Next

        ' Clamps the loop counters, which run one past the end when nothing matched.
        If thisLine > dgvRowCount Then thisLine = 0
        If thisCol >= tuFields.Length Then thisCol = 0

        If found0 Then
            ' The next search starts 4 characters into the following column, so this cell is not
            ' found again. A hit in a hidden column puts the cursor on the tuSourceIdx column
            ' instead.
            findPosInFile = linePtr(thisLine, 0) + xCol(10, thisCol + 1) + 4
            fnPtr(fileChannel, 0) = thisLine
            fnPtr(fileChannel, 1) = thisCol
            If Not DGV.Columns(thisCol).Visible Then fnPtr(fileChannel, 1) = tuSourceIdx
            ' blockEvents is held True while selectCell runs, then restored to its value on entry.
            blockEvents = True
            selectCell()
            blockEvents = savedBlockEvents
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Backward version of FoundInPage. fromLine and fromCol default to the last row and column,
    ''' and the column is clamped to the last one. It returns the last cell at or before
    ''' findPosInFile holding the search text, and later rows restart from the last column. A hit
    ''' sets findPosInFile 4 characters before the cell so the next backward search moves past it,
    ''' then selects the cell and updates the status bar.
    ''' </summary>
    Function revFoundInPage(Optional ByVal fromLine As Integer = -1, Optional ByVal fromCol As Integer = -1) As Boolean
        Dim found0 As Boolean
        If fromLine < 0 Then fromLine = dgvRowCount - 1
        If fromCol < 0 Then fromCol = dgvColumnCount(fileChannel) - 1
        If fromCol > dgvColumnCount(fileChannel) - 1 Then fromCol = dgvColumnCount(fileChannel) - 1
        For thisLine = fromLine To 0 Step -1
            If FoundText(DGV.Rows(thisLine).Tag.ToString()) > 0 Then
                If linePtr(thisLine, 0) <= findPosInFile Then
                    splitTMXGetColsAndWfcTxt(DGV.Rows(thisLine).Tag.ToString(), 0)
                    For thisCol = fromCol To 0 Step -1
                        If flObject(fileChannel).bStatus < 0 Then
                            If linePtr(thisLine, 0) + xCol(10, thisCol) <= findPosInFile Then
                                If revFoundText(tuFields(thisCol)) > 0 Then
                                    found0 = True
                                    Exit For
                                End If
                            End If
                        Else
                            If FoundText(tuFields(thisCol)) > 0 Then
                                found0 = True
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
            If found0 Then Exit For
            fromCol = dgvColumnCount(fileChannel) - 1
        Next

        If found0 Then
            findPosInFile = linePtr(thisLine, 0) + xCol(10, thisCol) - 4
            fnPtr(fileChannel, 0) = thisLine
            fnPtr(fileChannel, 1) = thisCol
            selectCell()
            updateStatusBar()
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the 1-based position of the last match before iOffset, or 0. An iOffset of -2 means
    ''' the end of theText. Any other value below 1, or beyond theText.Length minus the search-text
    ''' length, gives 0.
    ''' </summary>
    Function revFoundText(ByRef theText As String, Optional ByVal iOffset As Integer = -2, Optional ByVal adjustUTF8 As Boolean = False) As Integer
        If theText.Length < 1 Then Return 0
        If iOffset = -2 Then
            iOffset = theText.Length
        Else
            If iOffset < 1 Or iOffset > theText.Length - findText(fileChannel).Length Then Return 0
        End If

        ' Search text containing w09 takes a separate path: it returns the first occurrence,
        ' ignores iOffset, and skips the word and line checks.
        If findText(fileChannel).IndexOf(w09) > -1 Then
            iOffset = theText.IndexOf(findText(fileChannel)) + 1
            If iOffset > 1 Then
                If theText.IndexOf(findText(fileChannel), iOffset - 2, StringComparison.OrdinalIgnoreCase) + 1 < iOffset - 1 Then iOffset = 0
                If theText.IndexOf(findText(fileChannel), iOffset - 2, StringComparison.OrdinalIgnoreCase) = -1 Then iOffset = 0
            End If
            Return iOffset
        End If

        ' Rejected hits are kept as negative positions, and the loop searches again before them. A
        ' match at 50 that fails the whole-word test becomes -50, and the next LastIndexOf starts
        ' at index 48.
        Do
            iOffset = theText.LastIndexOf(findText(fileChannel), iOffset - 1, findCase(fileChannel)) + 1

            If iOffset < 1 Then Exit Do
            If findWW(fileChannel) Then
                If iOffset > 1 Then
                    If LeftWordBorder.IndexOf(wMid(theText, iOffset - 1, 1)) = -1 Then iOffset = -iOffset
                End If
                If iOffset > 0 And iOffset < theText.Length Then
                    If RightWordBorder.IndexOf(wMid(theText, iOffset + findText(fileChannel).Length, 1)) = -1 Then iOffset = -iOffset
                End If
            End If
            ' When fnPtr(fileChannel, 5) > 0, a hit on an invalid line jumps to an earlier
            ' occurrence. Storing it as minus (position + search length) makes the next pass start
            ' at that occurrence's last character, so it is found and tested again.
            If iOffset > 0 And fnPtr(fileChannel, 5) > 0 Then
                If Not lineAtPointerIsValid(theText, iOffset) Then
                    If iOffset > 4 Then
                        iOffset = theText.LastIndexOf(findText(fileChannel), iOffset - 5, findCase(fileChannel)) + 1
                        If iOffset > 0 Then iOffset = -(iOffset + findText(fileChannel).Length)
                    Else
                        iOffset = 0
                    End If
                End If
            End If
            If iOffset > 0 Then
                ' With bUnicode 3 and adjustUTF8 set, the position is shifted by diffUTF16toUTF8
                ' of the text before it.
                If flObject(fileChannel).bUnicode = 3 And adjustUTF8 Then iOffset += diffUTF16toUTF8(wMid(theText, 1, iOffset))
                Exit Do
            End If
            If iOffset > -1 Then Exit Do
            iOffset = Math.Abs(iOffset) - 1
            If iOffset < 1 Then Exit Do
        Loop
        Return iOffset
    End Function
    ''' <summary>
    ''' Forward counterpart of revFoundText: returns the 1-based position of the first match at or
    ''' after iOffset, or 0. Text shorter than the search text, or an iOffset outside 1 to
    ''' theText.Length minus search length plus 1, gives 0; for 10 characters and a 3-character
    ''' search that range is 1 to 8.
    ''' </summary>
    Function FoundText(ByRef theText As String, Optional ByVal iOffset As Integer = 1, Optional ByVal adjustUTF8 As Boolean = False) As Integer

        If theText.Length < findText(fileChannel).Length Then Return 0

        If iOffset < 1 Or iOffset > theText.Length - findText(fileChannel).Length + 1 Then Return 0

        ' The w09 path returns the first occurrence, ignores iOffset and skips the word and line
        ' checks.
        If findText(fileChannel).IndexOf(w09) > -1 Then
            iOffset = theText.IndexOf(findText(fileChannel))
            If iOffset > 0 Then
                If theText.IndexOf(findText(fileChannel), iOffset - 1, findCase(fileChannel)) + 1 < iOffset - 1 Then iOffset = 0
                If theText.IndexOf(findText(fileChannel), iOffset - 1, findCase(fileChannel)) = -1 Then iOffset = 0
            End If
            Return iOffset + 1
        End If

        ' A rejected hit becomes negative, and the search resumes one character after its start;
        ' -20 resumes at 0-based index 20.
        Do While iOffset > 0
            iOffset = theText.IndexOf(findText(fileChannel), iOffset - 1, findCase(fileChannel)) + 1
            If iOffset = 0 Then Exit Do

            If findWW(fileChannel) Then
                If iOffset > 1 Then
                    If LeftWordBorder.IndexOf(wMid(theText, iOffset - 1, 1)) = -1 Then iOffset = -iOffset
                End If
                If iOffset > 0 And iOffset < theText.Length Then
                    If RightWordBorder.IndexOf(wMid(theText, iOffset + findText(fileChannel).Length, 1)) = -1 Then iOffset = -iOffset
                End If
            End If
            If iOffset > 0 And fnPtr(fileChannel, 5) > 0 Then
                If Not lineAtPointerIsValid(theText, iOffset) Then
                    iOffset = -iOffset
                End If
            End If
            If iOffset > 0 Then
                If flObject(fileChannel).bUnicode = 3 And adjustUTF8 Then iOffset += diffUTF16toUTF8(wMid(dataBlock, 1, iOffset))
                Exit Do
            End If
            If iOffset > -1 Then Exit Do
            iOffset = Math.Abs(iOffset) + 1
        Loop
        Return iOffset
    End Function
#End Region 'Search routines
End Class
