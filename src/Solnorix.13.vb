Imports System.Text
Partial Public Class Solnorix
	Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Repages so the selected entry stays at the same place after a filter. The entry is found again
  ''' by its row Tag or start pointer. If it is not found, the view saved at entry is restored. Does
  ''' nothing unless autoMode is 0.
  ''' </summary>
  Public Sub centerLine()
    'the highlighted row wanders away after a Filter with Edited Segments. Make it jump back to same entry
    If autoMode <> 0 Then Exit Sub
    Dim topHeight As Integer
    Dim viewTopIdx As Integer
    Dim RowIdx As Integer
    ' Snapshot used at the end to restore the view if the entry cannot be found again.
    Dim view% = fnPtr(fileChannel, 2)
    Dim blockNbr% = fnPtr(fileChannel, 9)
    Dim blockPtr& = flObject(fileChannel).bBlockPointer
    Dim fileLineNbr% = fnPtr(fileChannel, 0)
    Dim endLinePtr% = lineptr(fnPtr(fileChannel, 0), 1)
    Dim startLinePtr& = CInt(lineptr(fnPtr(fileChannel, 0), 0))
    Dim TagID$ = ResultsGrid.Rows(fnPtr(fileChannel, 0)).Tag.ToString
    'save previous settings to be able to restore them when selecting another line in the file
    Dim sameLine As Integer
    ' Selection in the top three rows of a page that starts past offset 500: scroll up at most
    ' four times to bring earlier entries into view.
    If fnPtr(fileChannel, 0) < 3 And fnPtr(fileChannel, 2) > 500 Then
      For sameLine = 0 To 3
        suspendDisplay = False
        Dim saveStartLinePtr = lineptr(0, 0)
        Dim firstLineNbr = fnPtr(fileChannel, 0)
        scrollSmallUp(True)
        ' Scrolling did not change the first row, so the file top is reached; restore the row
        ' number and stop.
        If lineptr(0, 1) = endLinePtr Or lineptr(0, 0) = saveStartLinePtr Then
          'line up 0 not found
          fnPtr(fileChannel, 0) = firstLineNbr
          Exit For
        Else
          topHeight = gridColumnHeaderHeight
          For RowIdx = 0 To ResultsGrid.Rows.Count - 1 Step 1
            If RowIdx > 4 Then Exit For
            topHeight += ResultsGrid.Rows(RowIdx).Height
            ' Column 2 holds cumulative height, so this picks the first of the first five rows
            ' lying past 30% of gridMaxHeight.
            If lineptr(RowIdx, 2) > gridMaxHeight * 0.3 Then
              fnPtr(fileChannel, 0) = RowIdx
              Exit For
            End If
          Next
          suspendDisplay = True
        End If
      Next
    End If
    suspendDisplay = True
    For RowIdx = 0 To ResultsGrid.Rows.Count - 1 Step 1
      ' Row indexes change after scrolling, so match on Tag text or on the start pointer.
      If Convert.ToString(ResultsGrid.Rows(RowIdx).Tag) = TagID$ Or lineptr(RowIdx, 0) = startLinePtr Then
        fnPtr(fileChannel, 0) = RowIdx
        selectCell(False)
        If statusPrefix.IndexOf("Beginning ") > -1 And singleBlock.Length > 10 Then
          'the first entry in grid after scaning filter result
          viewTopIdx = lineptr(RowIdx, 1)
          If findPreviousTransUnit(viewTopIdx) > 0 Then
            statusPrefix = ""
            fileLastTU = 0
          End If
        End If
        Exit For
      End If
    Next
    endLinePtr = lineptr(fnPtr(fileChannel, 0), 1)
    TagID$ = ResultsGrid.Rows(fnPtr(fileChannel, 0)).Tag.ToString
    If TagID$ Is Nothing Then TagID$ = ""
    gridHeight = gridColumnHeaderHeight
    ' Walk upward from the selected row, adding row heights, until they pass 40% of gridMaxHeight;
    ' the row reached becomes the top of the page, so the selection sits about 40% down. Example:
    ' header 24, rows 24, gridMaxHeight 480: the limit is 192, and 24+8*24=216 first passes it, so
    ' the row seven above the selection becomes the top.
    For RowIdx = fnPtr(fileChannel, 0) To 0 Step -1
      gridHeight += ResultsGrid.Rows(RowIdx).Height
      If gridHeight > gridMaxHeight * 0.4 Then
        fnPtr(fileChannel, 2) = lineptr(RowIdx, 1)
        fnPtr(fileChannel, 9) = 1
        suspendDisplay = False
        allowGoToLastLine = False
        displayEditorPage(False)
        suspendDisplay = True
        Exit For
      End If
    Next
    Dim LineFound = 0
    ' Rows without a Tag are skipped; a match is needed to select the row.
    For RowIdx = 0 To dgvRowCount - 1 Step 1
      If ResultsGrid.Rows(RowIdx).Tag Is Nothing Then GoTo NextLine
      If ResultsGrid.Rows(RowIdx).Tag.ToString = TagID$ Then
        fnPtr(fileChannel, 0) = RowIdx
        selectCell(True)
        LineFound = 1
        Exit For
      End If
NextLine:   Next
    If LineFound = 0 Then
      'restore the view, the line was not found!
      flObject(fileChannel).bBlockPointer = blockPtr
      fnPtr(fileChannel, 2) = view
      fnPtr(fileChannel, 9) = blockNbr
      fnPtr(fileChannel, 0) = fileLineNbr
      displayEditorPage(False)
      If dgvRowCount < 2 And isDebugger Then WfMessageBox("Error in centerLine()", 0, "+Tools")
      fnPtr(fileChannel, 0) = fileLineNbr
      selectCell(True)
    End If
    goGetOneTU()
  End Sub
  ''' <summary>
  ''' redundantIndex is scanned in 9-character records. Marked records are blanked in strBuild1 and
  ''' then removed.
  ''' </summary>
  Sub compressRedundantIndex()
    'removes zzzzzz+4-code which terminates an index-entry if redundant
    Dim idx%
    Dim lx%
    Dim num% = 0
    Dim msg$ = ""
    Dim lenRedundant% = redundantIndex.Length
    If lenRedundant < 10 Then Exit Sub
    For idx = 1 To lenRedundant - 1 Step 9
      num += 1
      ' Progress every 300 records: idx 27001 of 90000 gives 30%. Cancelling stops the marking,
      ' but marks made so far are still removed.
      If num = 300 Then
        num = idx / lenRedundant * 100
        msg = "Pointer: " + String.Format("{0:###,##0}", idx) + "       " & num & "%"
        refreshProgressBar(num, msg)
        If processFailedOrCancelled Then Exit For
        num = 0
      End If
      'fix all indices which are succeeded by the redundant termination+10
      If redundantIndex.IndexOf(wMid(redundantIndex, idx, 9), idx + 7) = 0 Then
        If idx < lenRedundant - 7 Then
          ' Blanks nine characters: zero-based idx-1 to idx+7 is the one-based record starting at
          ' idx.
          For lx = idx - 1 To idx + 7
            strBuild1.Chars(lx) = " "
          Next
        End If
      End If
    Next
    'now remove the previously marked indices
    redundantIndex = wReplace(strBuild1.ToString, "         ", "", 0, 0, 0)
  End Sub

  ''' <summary>
  ''' Processes tuFields in place for display. Nothing entries stay Nothing. Does nothing unless
  ''' tuTargetIdx is below tuFields.Length-1.
  ''' </summary>
  Public Sub getTUfieldsReadyForDisplay()
    'removeLeadingTags could be used to show selected array located in globals module.
    'if removeLeadingTags, pointers to the translation unit (such as file view and block no)
    'are in the array-places 100-105
    'returns PROCESSED values from tuFields() array in globals
    'keep both source and target so we can compare them
    Dim dx%
    Dim removeLeadingTags As Integer = -1

    If tuTargetIdx >= tuFields.Length - 1 Then Exit Sub
    If catShowTags Then removeLeadingTags = 0
    If tuFields(tuTargetIdx).IndexOf("  ") > -1 Then trimWhiteSpaces(tuFields(tuTargetIdx), "", 0)
    If fnPtr(fileChannel, 3) = 5 Then
      'we may have HTML markup
      If removeLeadingTags = -1 Then
        If tuFields(tuSourceIdx).IndexOf(lessThan) > -1 Then tuFields(tuSourceIdx) = removePlusToolsTags(tuFields(tuSourceIdx))
        If tuFields(tuTargetIdx).IndexOf(lessThan) > -1 Then tuFields(tuTargetIdx) = removePlusToolsTags(tuFields(tuTargetIdx))
      End If
      ' Tag conversion runs only when "<" is present; removeLeadingTags is 0 when catShowTags is
      ' set, else -1.
      If tuFields(tuSourceIdx).IndexOf("<") > -1 Then tuFields(tuSourceIdx) = tagXLIFFSegment_To_Display(tuFields(tuSourceIdx), 0, removeLeadingTags, False)
      If tuFields(tuTargetIdx).IndexOf("<") > -1 Then tuFields(tuTargetIdx) = tagXLIFFSegment_To_Display(tuFields(tuTargetIdx), 0, removeLeadingTags, False)
      If tuFields(tuSourceIdx).IndexOf(w160) > -1 Then tuFields(tuSourceIdx) = wReplace(tuFields(tuSourceIdx), w160, "⚬", 0, 0, 0)
      If tuFields(tuTargetIdx).IndexOf(w160) > -1 Then tuFields(tuTargetIdx) = wReplace(tuFields(tuTargetIdx), w160, "⚬", 0, 0, 0)
      ' Entities are decoded in both fields when either contains "&".
      If tuFields(tuSourceIdx).IndexOf("&") > -1 Or tuFields(tuTargetIdx).IndexOf("&") > -1 Then
        ListReplace(tuFields(tuSourceIdx), "&nbsp;: ,&lt;:<,&gt;:>,&amp;:&", 0)
        ListReplace(tuFields(tuTargetIdx), "&nbsp;: ,&lt;:<,&gt;:>,&amp;:&", 0)
      End If
    End If
    For dx = 0 To tuFields.Length - 1 Step 1
      If tuFields(dx) IsNot Nothing Then
        If tuFields(dx).Length > 0 Then
          'replace unprintables
          encodeUnprintables(tuFields(dx))
          'cut to save the GUI
          If tuFields(dx).Length > 16000 Then tuFields(dx) = wMid(tuFields(dx), 1, 16000) + ChrW(8230)
        Else
          tuFields(dx) = ""
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Appends the next file block to dataBlock. Callers check the 2000000-character cap themselves.
  ''' </summary>
  Public Sub addOneBlock()
    'a Filter typically has many TUs and overshoots the buffer in the environment so it does not
    'work well on large files. For that reason allow 2000000 characters only
    If dataBlock.Length > 2000000 Then Exit Sub
    ' Keep dataBlock only up to the end of its last complete entry, so the next read starts on an
    ' entry boundary.
    Dim ptr2EndOfOneEntry% = dataBlock.LastIndexOf(endEntryTag) + 1
    If ptr2EndOfOneEntry > 0 And ptr2EndOfOneEntry + endEntryTag.Length < dataBlock.Length - 1 Then
      dataBlock = wMid(dataBlock, 1, ptr2EndOfOneEntry + endEntryTag.Length)
    End If
    ' The entry cut by the block end is read again from its start, once the next block is added.
    fnPtr(fileChannel, 9) = dataBlock.Length
    ' utf8Delta is applied once to this offset and then cleared.
    Dim fileOffset& = flObject(fileChannel).bBlockPointer + dataBlock.Length + utf8Delta
    utf8Delta = 0
    ' readBinaryText replaces dataBlock, so the kept part is put back in front of the new data.
    Dim savedDataBlock$ = dataBlock
    If fileName(fileChannel, 0).IndexOf("://") > -1 Then ResultsGrid.Refresh()
    ' dataBlock still starts where the kept part starts.
    Dim blockStart& = flObject(fileChannel).bBlockPointer
    readBinaryText(fileOffset, True)
    flObject(fileChannel).bBlockPointer = blockStart
    dataBlock = savedDataBlock & dataBlock
  End Sub
  ''' <summary>
  ''' Runs the filter once over the whole file. Results come from strBuild1 into singleBlock, and
  ''' the pointer list goes into singleBlockPtr.
  ''' </summary>
  Sub runFilterOnFile()
    'this sub avoids running FILTER twice
    singleBlock = ""
    singleBlockPtr = ""
    lastFilterInspectedBlock = -1
    FilterIsApplied(fileChannel) = 2
    linesInsingleBlock = 0
    fnPtr(fileChannel, 2) = 1
    ' The grid line count is zeroed while the whole file is processed and restored afterwards.
    savedGridCntLines = fnPtr(fileChannel, 7)
    fnPtr(fileChannel, 7) = 0
    ' Filter type 3 needs the index built first, with the filter switched off while job 14 runs.
    If typeOfFilter(fileChannel) = 3 Then
      'this is a redundant TM filter - see if it has been indexed
      typeOfFilter(fileChannel) = 0
      FilterIsApplied(fileChannel) = 0
      theJob = 14
      processEntireFile("Indexing the TM")
      busFormClose()
      typeOfFilter(fileChannel) = 3
      FilterIsApplied(fileChannel) = 2
    End If
    flObject(fileChannel).bBlockPointer = 0
    fnPtr(fileChannel, 2) = 1
    fnPtr(fileChannel, 9) = 1
    FilterIsApplied(fileChannel) = 2
    filterPointerBlock = -1
    theJob = 6
    processEntireFile("Fetching data")
    theJob = 0
    fnPtr(fileChannel, 7) = savedGridCntLines
    flObject(fileChannel).bBlockPointer = 0
    fnPtr(fileChannel, 2) = 1
    fnPtr(fileChannel, 9) = 1
    FilterIsApplied(fileChannel) = 0
    If strBuild1 Is Nothing Then strBuild1 = New System.Text.StringBuilder("")
    If strBuildFilter Is Nothing Then strBuildFilter = New System.Text.StringBuilder(w02 + w02 + w02 + w02)
    singleBlock = strBuild1.ToString
    If typeOfFilter(fileChannel) = 3 Then
      strBuildFilter = New System.Text.StringBuilder(w02 + w02 + w02 + w02)
      Dim i% 'pointer
      Dim idx% 'index 1...
      Dim stringLen% 'length of current string
      busformReturn = 5
      modelessFormRunning = 811 'make the sub thread cancelable
      showProgressBar("Sorting redundant entries")
      ' Takes the last three characters of each zh entry longer than four characters, starting at
      ' index 1.
      For idx = 1 To zh.Length - 1 Step 1
        stringLen = zh(idx).Length
        If stringLen > 4 Then strBuildFilter.Append(wMid(zh(idx), stringLen - 2, 3))
        If i > 1010 Then
          strBuildFilter.Append(w1310)
          i = 0
        End If
        i += 3
      Next
      strBuildFilter.Append(w1310)
    End If
    singleBlockPtr = strBuildFilter.ToString
    dataBlock = singleBlock
  End Sub
  Sub displayEditorPage(ByVal selectThatCell As Boolean, Optional ByVal keepDataBlock As Boolean = False)

    Dim ptr2EndOfEntry As Long
    Dim loopCnt%
    Dim xCntr As Integer
    Dim lineEnd%
    Dim langsFound%
    If (vbBusy And blockEvents And isPcom) OrElse (suspendDisplay Or isGridBusy Or isQuit) Then Exit Sub
    LineAfterEndText = ""
    If fnPtr(fileChannel, 5) > 0 Then
      If tagList(0, 0).Length > 0 Then
        resetTwoDimStringArray(tagList, 0)
        resetTwoDimStringArray(tagList, 100)
      End If
      If flObject(fileChannel).bSourceLang.Length < 2 Or flObject(fileChannel).bTargetLang.Length < 2 Then
        getLanguages()
        langsFound = 1
        If flObject(fileChannel).bSourceLang.Length < 2 Or flObject(fileChannel).bSourceLang.Length > 5 Then langsFound = 0
        If flObject(fileChannel).bTargetLang.Length < 2 Or flObject(fileChannel).bTargetLang.Length > 5 Then langsFound = 0
        If langsFound = 0 Then WfMessageBox("Two languages are needed to open this file! Results may be random.", 0, "+Tools")
      End If
    End If
    lastPageDisplayed = False
    If dgvRowHeight < 20 Then dgvRowHeight = 24
    'ERROR trap!
    If flObject(fileChannel).bStatus = 0 Then 'nothing to display
      blockEvents = True
      ResultsGrid.Rows.Clear()
      dgvRowCount = 0
      Exit Sub
    End If
    If fileName(fileChannel, 0).IndexOf("://") > -1 Or typeOfFilter(fileChannel) <> 0 Then ToolStripStatusLabel1.Text = "Fetching data"
    'is this a LIVE filter?
    If singleBlock.Length < 10 And Not keepDataBlock And FilterIsApplied(fileChannel) = 2 And _
                                         fileName(fileChannel, 0).IndexOf("://") = -1 AndAlso (theJob = 0 Or theJob = 6) Then
      'no, its not live, so get the ENTIRE file anyway
      resetsingleBlock()
      runFilterOnFile()
      If findFilter(fileChannel, 2).Length < 1 And typeOfFilter(fileChannel) = 7 Then findFilter(fileChannel, 2) = "Suspicious TUs"
      Dim filtText$ = "  FileCharacters=" + CStr(flObject(fileChannel).bFileLenChars) & _
                                                        "; Filter=" + findFilter(fileChannel, 2)
      If findFilter(fileChannel, 2).IndexOf("Suspicious TUs") > -1 Then findFilter(fileChannel, 2) = ""
      filtText += "    (" + String.Format("{0:#,##0}", linesInsingleBlock) + " lines);" + w09 & "%S=00" + w1310
      If singleBlock.Length > 10 Then singleBlock = filtText + singleBlock
      strBuild1 = New System.Text.StringBuilder("")
      If singleBlock.Length > 10 Then
        flObject(fileChannel).bFileLenChars = dataBlock.Length
        ' Layout: header line, results, the §END!OF!FLT§ marker line, then the pointer list.
        singleBlock &= w1310 + "§END!OF!FLT§" + w1310 & singleBlockPtr & w1310
        dataBlock = singleBlock
        filtText = makeFltFileName(fileName(fileChannel, 0))
        If filtText.Length > 2 Then writeStringIntoFile(filtText, dataBlock)
        Button1.Visible = True
        ' 1 means results are loaded; fewer than ten characters means no hits, so the filter is
        ' switched off and dataBlock is emptied.
        FilterIsApplied(fileChannel) = 1
      Else
        Button1.Visible = False
        FilterIsApplied(fileChannel) = 0
        dataBlock = ""
      End If
    End If

    Dim idx%
    Dim temp$
    Dim newPtr%
    Dim toAdd% = 0
    Dim blockLoops% = 0
    lineEnd = 0
    If flObject(fileChannel).bBlockPointer < 0 Then flObject(fileChannel).bBlockPointer = 0
    ' Within 100 characters of the file end: force a fresh read and go to the last page.
    If fnPtr(fileChannel, 2) + flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - 100 Then
      'GET THE LAST PAGE
      If autoMode = 0 Then allowGoToLastLine = False
      keepDataBlock = False
    End If
    ptr2EndOfEntry = flObject(fileChannel).bBlockPointer
    ' The block shown and the page start in it, for a page past the block read below.
    Dim shownBlock$ = dataBlock, pageAt% = fnPtr(fileChannel, 2) - 2
    While True
      If Not keepDataBlock Or dataBlock.Length < 10 Then
        Dim readFrom& = flObject(fileChannel).bBlockPointer
        readBinaryText(flObject(fileChannel).bBlockPointer, True)
        ' A remote read near the file's end starts earlier: the page keeps its place in the block
        ' (UTF-8 offsets are bytes, the block's are characters).
        If flObject(fileChannel).bBlockPointer < readFrom Then
          Dim ahead% = CInt(readFrom - flObject(fileChannel).bBlockPointer)
          If flObject(fileChannel).bUnicode = 3 Then
            Dim blockBytes() As Byte = Encoding.UTF8.GetBytes(dataBlock)
            ahead = Encoding.UTF8.GetCharCount(blockBytes, 0, Math.Min(ahead, blockBytes.Length))
          End If
          fnPtr(fileChannel, 2) += ahead
        End If
        If allowGoToLastLine = True And thisIsTheLastBlock() Then
          'show last page
          fnPtr(fileChannel, 9) = dataBlock.Length
          moveBackInFileNbrOfLines(1)
          grabPageBackward(60)
        End If
        If fnPtr(fileChannel, 2) < 1 Then fnPtr(fileChannel, 2) = 1
      End If
      ' A page starting past the block read (its block was extended by addOneBlock) is read from
      ' the line break before it (the first, part line of a block is not shown).
      If fnPtr(fileChannel, 2) > dataBlock.Length - 100 And Not isLastBlock And flObject(fileChannel).bBlockPointer + fnPtr(fileChannel, 2) < flObject(fileChannel).bFileLenChars Then
        ' Its file offset counts the bytes of the text before it in a UTF-8 file.
        Dim pageStart& = ptr2EndOfEntry + pageAt + diffUTF16toUTF8(wLeft(shownBlock, pageAt))
        flObject(fileChannel).bBlockPointer = pageStart
        readBinaryText(flObject(fileChannel).bBlockPointer, True)
        ' The block read may start earlier (a remote read near the file's end is moved back).
        fnPtr(fileChannel, 2) = CInt(pageStart - flObject(fileChannel).bBlockPointer) + 1
      End If
      If fnPtr(fileChannel, 2) > dataBlock.Length - 100 Then fnPtr(fileChannel, 2) = 1
      'find the start of a new page, at newPtr
      loopCnt = 0
      If fnPtr(fileChannel, 2) > 2 Then
        ' Back up over line-break characters, then step forward one, so the page starts on the
        ' first character after the break.
        While w1310.IndexOf(wMid(dataBlock, fnPtr(fileChannel, 2), 1)) > -1 And fnPtr(fileChannel, 2) > 2
          fnPtr(fileChannel, 2) -= 1
          loopCnt = 1
        End While
        If loopCnt = 1 Then fnPtr(fileChannel, 2) += 1
      End If
      fnPtr(fileChannel, 9) = fnPtr(fileChannel, 2)
      If fnPtr(fileChannel, 9) < 1 Then
        fnPtr(fileChannel, 9) = 1
        fnPtr(fileChannel, 2) = 1
      End If
      blockEvents = True
      ResultsGrid.Rows.Clear()
      dgvRowCount = 0
      If dataBlock.Length < 10 Then
        updateStatusBar()
        Exit Sub
      End If

      gridHeight = gridColumnHeaderHeight  'height of column header of grid
      isDisplaying = True

      newPtr = posStartTag(dataBlock, fnPtr(fileChannel, 9) - 2)
      If newPtr = 0 And fnPtr(fileChannel, 9) > 100 Then moveBackInFileNbrOfLines(4)
      If newPtr > 1 Then fnPtr(fileChannel, 9) = newPtr
      utf8Delta = 0
      If fnPtr(fileChannel, 3) <> 5 Then
        ' utf8Delta is the UTF-8/UTF-16 difference of the text before the page start; addOneBlock
        ' adds it to the file offset of the next read.
        If flObject(fileChannel).bUnicode = 3 And fnPtr(fileChannel, 9) > 2 Then
          temp = wMid(dataBlock, 1, fnPtr(fileChannel, 9) - 1)
          utf8Delta = diffUTF16toUTF8(temp)
        End If
      End If
      While True
        'setStartEndOfEntry finds start and end of current entry
        setStartEndOfEntry(lineEnd, thisEntry)
        If thisEntryXlfIdx.Length < 2 Then thisEntryXlfIdx = getCatIdxMarker(thisEntry)
        If fnPtr(fileChannel, 9) < 1 Or fnPtr(fileChannel, 9) > dataBlock.Length - 4 Then
          lineEnd = 0
          thisEntry = ""
        End If

        '---------- BLOCK LOOPING - read further blocks until the entry is complete ---------------
        Do While fnPtr(fileChannel, 9) < 1 Or lineEnd < 1 Or lineEnd < fnPtr(fileChannel, 9)
          If (fileName(fileChannel, 0).IndexOf("://") > -1 And blockLoops > 2) _
              OrElse (isLastBlock = True Or lastPageDisplayed = True _
              Or flObject(fileChannel).bBlockPointer + dataBlock.Length + utf8Delta > flObject(fileChannel).bFileLenChars - 9) _
              OrElse (dataBlock.Length < 10 Or blockLoops > 16) Then Exit Do
          addOneBlock()
          ' The 2000000-character cap was hit; a zero fnPtr(,9) forces the Exit While below, so
          ' the page shows only the rows built so far.
          If dataBlock.Length > 2000000 Then
            fnPtr(fileChannel, 9) = 0
            Exit Do
          End If
          Call recordCache() ' save written data so far
          blockLoops += 1
          setStartEndOfEntry(lineEnd, thisEntry) ' need start and end ptr
          If lineEnd > fnPtr(fileChannel, 9) Or dataBlock.Length < 10 Or dgvRowCount > 99 Then Exit Do
        Loop
        blockEvents = True
        ' Stop at the end of the data or at 100 rows.
        If fnPtr(fileChannel, 9) < 1 Or lineEnd < 1 Or lineEnd < fnPtr(fileChannel, 9) Or dgvRowCount > 99 Then Exit While 'break loop for display a grid with fewer than 99 lines
        xCntr = gridHeight
        If lineStatusAndSplit(thisEntry, True) = 1 Then
          If dgvRowCount > 0 Then
            If fnPtr(fileChannel, 4) = 1 Then
              ' With word wrap, the height of the previous row is measured; otherwise the fixed
              ' dgvRowHeight is used.
              gridHeight += ResultsGrid.Rows(dgvRowCount - 1).Height
            Else
              gridHeight += dgvRowHeight
            End If
            ' The page overflowed: drop the last row, keep its Tag in LineAfterEndText, and set
            ' xCntr to -16 so its height is not added again after the loop.
            If gridHeight > gridMaxHeight Then   'need to slow down
              gridHeight = xCntr
              xCntr = -16
              If ResultsGrid.Rows(dgvRowCount - 1).Tag IsNot Nothing Then LineAfterEndText = ResultsGrid.Rows(dgvRowCount - 1).Tag.ToString
              ResultsGrid.Rows.Remove(ResultsGrid.Rows(dgvRowCount - 1))
              Exit While
            End If
          End If
          ' lineptr columns: 0 = thisLinePtr, 1 = offset of the entry in dataBlock, 2 = cumulative
          ' grid height (set below). centerLine relies on all three.
          lineptr(dgvRowCount, 0) = thisLinePtr
          lineptr(dgvRowCount, 1) = fnPtr(fileChannel, 9)
          If tuFields.Length < dgvColumnCount(fileChannel) - 1 Then resetStringArray(tuFields, dgvColumnCount(fileChannel) - 1, True)
          getTUfieldsReadyForDisplay() 'tuFields-array with source and target trans units is populated in THOR
          ' The grid takes at most 14 columns.
          If tuFields.Length > 13 Then ReDim Preserve tuFields(13)
          ResultsGrid.Rows.Add(CType(tuFields, Object()))

          If fnPtr(fileChannel, 3) = 5 And catShowNumbers And autoMode = 0 Then
            colorNumberInDgv(dgvRowCount)
          End If
          If thisLineIsSelected Then ResultsGrid.Rows(dgvRowCount).DefaultCellStyle.BackColor = gridSelectedBackground
          ResultsGrid.Rows(dgvRowCount).Tag = thisEntry
          dgvRowCount += 1
          If dgvRowCount = 1 Then
            If fnPtr(fileChannel, 4) = 1 Then
              'wordwrap !
              ResultsGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
              ResultsGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
              ' Mono sizes the row already there to its own measure (20 px, no padding, no wrap),
              ' too low to draw the text; the rows added later keep the template height.
              ResultsGrid.Rows(0).Height = ResultsGrid.RowTemplate.Height
            Else
              ResultsGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False
              ResultsGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
              ' Rows that fit: for a grid 500 high, header 24 and rows 22, (500-24)/22 = 21.6
              ' rounds to 22 lines, so gridMaxHeight = 484.
              If dgvRowHeight <> ResultsGrid.Rows(0).Height Then 'calculate how many lines can be displayed
                dgvRowHeight = ResultsGrid.Rows(0).Height
                idx = ResultsGrid.Height - ResultsGrid.ColumnHeadersHeight
                If dgvRowHeight > 0 Then gridMaxVisibleLines = CInt(idx / dgvRowHeight)
                gridMaxHeight = dgvRowHeight * gridMaxVisibleLines
              End If
            End If
          End If
        End If

        If dgvRowCount > 0 Then lineptr(dgvRowCount - 1, 2) = gridHeight

        If lineEnd > 0 Then
          If lineEnd >= fnPtr(fileChannel, 9) Then
            fnPtr(fileChannel, 9) = lineEnd + 1
          Else
            fnPtr(fileChannel, 9) += 1
          End If
        Else
          fnPtr(fileChannel, 9) += 1
        End If
        idx = 0
        ' Skip at most 16 whitespace characters before the next entry.
        While fnPtr(fileChannel, 9) < dataBlock.Length - 1 And listOfWhiteSpaces.IndexOf(wMid(dataBlock, fnPtr(fileChannel, 9), 1)) > -1 And idx < 16
          fnPtr(fileChannel, 9) += 1
          idx += 1
        End While
      End While '------------------------ END OF WHILE BLOK-----------------------------------

      hasUnprintables = False
      Dim savedString$
      If xCntr <> -16 And dgvRowCount > 0 Then gridHeight += ResultsGrid.Rows(dgvRowCount - 1).Height
      dgvRowCount = ResultsGrid.Rows.Count
      If dgvRowCount > 0 Then
        savedString = ResultsGrid.Rows(dgvRowCount - 1).Tag.ToString() 'contains target-tag GUID+PlusTools-flag and an I D
        xCntr = savedString.Length + diffUTF16toUTF8(savedString)
        ' Sentinel entry one past the last row: the pointers just after the last entry, using the
        ' Tag length plus diffUTF16toUTF8 of the Tag.
        lineptr(dgvRowCount, 0) = lineptr(dgvRowCount - 1, 0) + xCntr
        lineptr(dgvRowCount, 1) = lineptr(dgvRowCount - 1, 1) + xCntr
        If fnPtr(fileChannel, 4) = 1 Then ResultsGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells Else ResultsGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
      Else
        ' Empty page: step back half a block on the first try, then fileBlockSize-1024. Retries
        ' stop after 256 tries or when the pointer reaches 10 or less.
        If fnPtr(fileChannel, 3) <> 5 Then
          keepDataBlock = False
          dataBlock = ""
          allowGoToLastLine = True
          isLastBlock = True
          If toAdd < 2 Then
            flObject(fileChannel).bBlockPointer = ptr2EndOfEntry - CInt(fileBlockSize / 2)
          Else
            flObject(fileChannel).bBlockPointer = ptr2EndOfEntry - (fileBlockSize - 1024)
          End If
          fnPtr(fileChannel, 2) = 0
          fnPtr(fileChannel, 9) = 1
          toAdd += 1
          If flObject(fileChannel).bBlockPointer > 10 And toAdd < 256 Then Continue While
        End If
        If isLastBlock = True And lastPageDisplayed = False Then lastPageDisplayed = weHitTheLastLine()
      End If
      blockEvents = False
      vbBusy = False
      If dgvRowCount > 0 Then
        ResultsGrid.FirstDisplayedScrollingRowIndex = 0
        If Not isGridKeyDown And Not keepDataBlock Then
          If selectThatCell = True Then
            selectCell(False)
            idx = 1
          Else
            dgvVerifySelectedLineColumn(False)
            setScroll()
          End If
        End If
      End If
      ' Nothing shown: try scrollToEnd at most twice, using the toAdd counter shared with the
      ' retries above.
      If Not isGridKeyDown And Not keepDataBlock And dgvRowCount < 1 Then 'if we need to adjust viewStart
        If toAdd < 2 Then
          toAdd += 1
          suspendDisplay = True
          scrollToEnd(True)
          suspendDisplay = False
          Continue While
        End If
        updateStatusBar()
        setActiveControl(False)
      End If
      Exit While
    End While
    If securityWarning.Length > 2 Then WfMessageBox(securityWarning, 0, "+Tools")
    If fileName(fileChannel, 0).IndexOf("://") > -1 Then ToolStripStatusLabel1.Text = ""
    allowGoToLastLine = False
    wasDisplayed = True
    If ResultsGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True Then ResultsGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
    isDisplaying = False
  End Sub

  ''' <summary>
  ''' Colours column 0 from the current tuFields and thisEntry, so it must run right after that
  ''' row's fields are prepared.
  ''' </summary>
  Public Sub colorNumberInDgv(ByVal gridRow As Integer)
    If gridRow < 0 Or gridRow > ResultsGrid.Rows.Count - 1 Then Exit Sub
    If tuFields(tuTargetIdx).Length < 2 Then
      ResultsGrid.Item(0, gridRow).Style.BackColor = editorTarget0ColorBack
    ElseIf thisEntry.IndexOf("approved=""yes") > -1 Then
      ResultsGrid.Item(0, gridRow).Style.BackColor = editorTarget100ColorBack
    Else
      ResultsGrid.Item(0, gridRow).Style.BackColor = editorTargetFuzzyColorBack
    End If
    If currentTheme = 1 Then ResultsGrid.Item(0, gridRow).Style.ForeColor = Color.Black 'white number on white bckgr(invisible) if darkTheme
  End Sub
End Class
