' Runs one of several jobs, chosen by the shared theJob value, over the file open on fileChannel,
' and for most jobs writes the result through channel 9. First it rejects cases a job cannot
' handle, then prepares job state and any temporary output file, then loops block by block over
' dataBlock. Each entry is cut out with setStartEndOfEntry and classified by lineStatusAndSplit,
' then handed to the job's branch, which usually appends to strBuild1 and sets needToWrite9.
' Afterwards it flushes channel 9, swaps temporary files into place, reports counts and may open
' the output in a new tab; fileChannel is switched to 9 around output calls and then restored.
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region "Busform -- String Builder"

    ''' <summary>
    ''' jobDescription is the label shown in message boxes and the status bar, and gets " (filtered
    ''' lines)", " (all lines)" or ": done" appended. Results come back only through shared fields
    ''' such as fnPtr counts, singleBlock, strBuild1 and the files on channel 9, and every GoTo
    ''' DoneFile ends at the shared cleanup that releases vbBusy, blockEvents and the grid flags.
    ''' </summary>
    Public Sub processFile(ByVal jobDescription As String)
        ' This early exit returns before any state is touched and also skips the cleanup at
        ' DoneFile, so the busy flags stay as the running call set them.
        If (vbBusy And blockEvents And isPcom) AndAlso isDoingEvents Then Exit Sub

        ' ptr0, j and fileExt are reused as scratch: ptr0 serves as a go/no-go flag, loop index
        ' and string position, and fileExt holds extensions, message text, headers and footers in
        ' turn.
        Dim ptr0 As Integer = 0
        Dim ptr1 As Integer = 0
        Dim ptr2 As Integer = 0
        Dim j As Integer
        Dim blockCount As Integer
        Dim lineStatus As Integer
        Dim fileExt As String = ""
        Dim filterPtr As Long
        Dim nextBlockPtr As Long
        Dim counter As Integer = 0
        Dim strPtr As Long = 0
        Dim inspectLine As Boolean = False
        lastFilterFound = False
        If TrackBar1.Visible Then TrackBar1.Visible = False : Refresh()
        ' Paired with popFileVariables(5, False) near the end, which only runs for jobs not in the
        ' list " 4 5 9 11 13 14 15 ".
        If (fileChannel < 6) Then pushFileVariables(5, False)
        processFailedOrCancelled = False
        isEscape = False

        xmlOutsideUnitElements = ""
        dataBlockSaved = dataBlock          ' restored when a Replace is cancelled

        ' Job lists are tested by padding with spaces: theJob 1 looks for " 1 ", so it cannot
        ' match inside " 11 ". Here job 0 ends at once when a filter is applied to the channel.
        If (" 0 ".IndexOf(" " & CStr(theJob) & " ") > -1) AndAlso (FilterIsApplied(fileChannel) > 0) Then
            GoTo DoneFile
        End If
        ' The clipboard temporary file accepts only jobs 1 and 11; IndexOf + 1 = 0 means theJob is
        ' not in the list.
        If (fileName(fileChannel, 0).IndexOf("clipboard.tmp", 0, StringComparison.OrdinalIgnoreCase) > -1) AndAlso (" 1 11 ".IndexOf(" " & CStr(theJob) & " ") + 1 = 0) Then
            WfMessageBox("Not available on the clipboard", vbOKOnly, "+Tools")
            GoTo DoneFile
        End If
        ' ptr0 acts as a go flag here. Format code 5 is allowed only for jobs 13, 7 and 2, format
        ' codes 6 and 7 never, and an empty file never.
        ptr0 = 1
        If ((fnPtr(fileChannel, 3) = 5) And (theJob <> 13) And (theJob <> 7) And (theJob <> 2)) Then ptr0 = 0
        If (flObject(fileChannel).bFileLenChars < 1) Then ptr0 = 0
        If (fnPtr(fileChannel, 3) = 6) Or (fnPtr(fileChannel, 3) = 7) Then ptr0 = 0
        If ptr0 = 0 Then GoTo DoneFile

        ' For a name containing "://", only job 11 goes on, or job 4 when a filter of some type is
        ' set and singleBlock is longer than 10 characters.
        If (fileName(fileChannel, 0).IndexOf("://") > -1) Then
            ptr0 = 0
            If ((theJob = 4) And (typeOfFilter(fileChannel) <> 0) And (singleBlock.Length > 10)) Then ptr0 = 1 'removing lines from filtered text?
            If ((theJob <> 11) And (ptr0 = 0)) Then
                notPossibleYet()
                GoTo DoneFile
            End If
        End If
        ' for all jobs....
        If (flObject(fileChannel).bStatus = 0) Then GoTo DoneFile

        ' The six dataBlockCache slots are emptied before and after setup and again at the end, so
        ' no cached text from an earlier run is reused.
        For ptr0 = 0 To 5
            dataBlockCache(ptr0) = ""
        Next ptr0

        ' Jobs 1, 2 and 12 label whether they will see only the filtered lines or the whole file,
        ' as FilterIsApplied stands at this point.
        If (" 1 2 12 ".IndexOf(" " & CStr(theJob) & " ") > -1) Then
            If (FilterIsApplied(fileChannel) = 1) Then
                jobDescription = jobDescription & " (filtered lines)"
            Else
                jobDescription = jobDescription & " (all lines)"
            End If
        End If
        If (fileChannel < 6) Then pushFileVariables(5, False)
        ' The source is reopened so reading starts from a fresh handle at block pointer 0.
        If (flObject(fileChannel).bStatus >= 0) Then closeBinaryFile() : openBinaryFile(False)
        ' For format code 5 the loop never reads blocks from disk, so dataBlock must keep its
        ' text; job 4 also keeps it.
        If (fnPtr(fileChannel, 3) <> 5) And (theJob <> 4) Then dataBlock = ""
        flObject(fileChannel).bBlockPointer = 0
        isLastBlock = False
        needToWrite9 = False
        findReplaceAll = False
        replacementsMade = 0
        strBuild0 = New StringBuilder("")
        strBuild1 = New StringBuilder("")
        readBuilder = False
        writeBuilder(fileChannel) = False
        strPtr = 0
        ' fnPtr(fileChannel, 9) is the 1-based scan position in dataBlock and fnPtr(fileChannel,
        ' 7) the kept-line count; the main loop runs only while the scan position is above 0.
        fnPtr(fileChannel, 9) = 1 : tuLngError = 0 : tuMalFormed = 0 : linesInsingleBlock = 0
        busformReturn = vbOK : processedLineCnt = 0 : statusPrefix = "" ' ptr9, begin ready to read
        fileLastTU = 0
        filterPointerBlock = 1 ' set pointer to filter file pointers, needed for searching near pointer
        '''''''''''''''''''''''''''''''
        Select Case theJob
            ' Without a filter, job 1 sets inspectLine, so the loop hands each whole block to
            ' quickCountLines instead of cutting out entries one by one.
            Case 1
                fnPtr(fileChannel, 7) = 0 ' reset line counters to 0
                If (FilterIsApplied(fileChannel) = 0) Then
                    inspectLine = True
                End If
            Case 2
                For ptr0 = 0 To 10
                    For ptr2 = 0 To 10
                        analysisCounters(ptr0, ptr2) = 0
                    Next ptr2
                Next ptr0
            ' Both jobs rewrite the whole file into a temporary copy. Job 3 drops singleBlockPtr
            ' while job 4 keeps it, so isSelectedPtr can still find the lines chosen for deletion.
            Case 3, 4
                fnPtr(fileChannel, 7) = 0 ' reset filtered count
                fnPtr(fileChannel, 8) = 0 ' reset source fn pointer
                If (singleBlock.Length > 2) And (singleBlockPtr.Length > 2) Then
                    strBuildFilter = New StringBuilder(singleBlockPtr) 'preload the Filter result
                Else
                    strBuildFilter = New StringBuilder("")
                End If
                resetsingleBlock()
                singleBlock = "" ' reset the Filter result
                If (theJob = 3) Then singleBlockPtr = ""
                If (flObject(fileChannel).bStatus = 0) Then openBinaryFile(True)
                readBinaryText(0, True)
                If (Not addHeaderToStringBuilder()) Then GoTo DoneFile ' this also sets the encoding for TMX files
                fnPtr(9, 3) = fnPtr(fileChannel, 3)
                ''''''''''
                readBuilder = True ' READ FROM strBuild1
                writeBuilder(9) = True
                ' The temporary file's extension follows the flags: fnPtr 5 and 6 both set give
                ' ".tbx", only 5 gives ".tmx", neither gives ".txt".
                If (CBool(fnPtr(fileChannel, 5))) Then
                    If (CBool(fnPtr(fileChannel, 6))) Then fileExt = ".tbx" Else fileExt = ".tmx"
                Else
                    fileExt = ".txt"
                End If
                If (Not createTMPfile(fileExt, ".tmp")) Then GoTo DoneFile
                ' Cleared so the loop does not stop after the first block, which it does while
                ' FilterIsApplied is 1.
                FilterIsApplied(fileChannel) = 0
                '''''''''''''''''''''''''
            Case 5
                If (fileName(fileChannel, 0).IndexOf("clipboard.tmp", 0, StringComparison.OrdinalIgnoreCase) > -1) Then GoTo DoneFile
                ' Copying needs a current filter result: singleBlock of at least 10 characters and
                ' FilterIsApplied not 0; otherwise the user is told how to apply one.
                If (singleBlock.Length < 10) Or (FilterIsApplied(fileChannel) = 0) Then
                    WfMessageBox("Apply a filter (menu/filter, or " & ctrlKey & "+L) before copying lines.", vbOKOnly, "+Tools")
                    GoTo DoneFile
                End If
                dataBlock = singleBlock
                If (flObject(fileChannel).bFileLenChars < 10) Or (fnPtr(fileChannel, 3) = 5) Or (fnPtr(fileChannel, 3) = 6) Or (fnPtr(fileChannel, 3) = 7) Then GoTo DoneFile
                ' Channel 9 takes the source's variables but with any filter cleared, and gets the
                ' source languages so the header written next matches.
                pushFileVariables(9, False)
                typeOfFilter(9) = 0
                FilterIsApplied(9) = 0
                If (Not createTMPfile(fileName(fileChannel, 4), ".clip")) Then GoTo DoneFile
                flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
                flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
                strPtr = 0 'counts entire output
                If (Not addHeaderToStringBuilder()) Then GoTo DoneFile
                writeBuilder(9) = True 'WRITE TO strBuild0
                ''''''''''''''''''
                fnPtr(9, 7) = 0      ' reset filtered line count
            Case 6
                ' strBuildFilter starts with w02 padded to four characters with its own first
                ' character; case 6 in the loop then appends three characters per matched line.
                strBuildFilter = New StringBuilder(w02.PadRight(4, CChar(w02)))
                singleBlockPtr = ""
            Case 7
                strBuild1 = New StringBuilder("")
                flObject(fileChannel).bBlockPointer = 0
                dgvColumnCount(fileChannel) = 10
            ' Job 9 picks the direction from the source format. Format codes 1 and 2 become TMX or
            ' TBX with fnPtr(9, 5) = 1 marking XML output, while XML input becomes text with
            ' entries bounded by the chosen start and end tags.
            Case 9
                tbxEntryNbr = 0
                If (fnPtr(fileChannel, 3) = 1) Or (fnPtr(fileChannel, 3) = 2) Then
                    If (CBool(fnPtr(fileChannel, 6))) Then fileExt = ".TBX" Else fileExt = ".TMX"
                    If (Not createTMPfile(".txt", fileExt)) Then GoTo DoneFile
                    startEntryTag = w10
                    endEntryTag = w10
                    fnPtr(9, 5) = 1
                ElseIf (CBool(fnPtr(fileChannel, 5))) Then
                    If (Not createTMPfile(fileExt, ".txt")) Then GoTo DoneFile
                    If (CBool(fnPtr(fileChannel, 6))) Then
                        'it is tbx
                        readBinaryText(0, True)
                        startEntryTag = "<conceptEntry"
                        endEntryTag = "</conceptEntry>"
                        ' A TBX file uses termEntry tags only when the first block has
                        ' "<termEntry" and no "<conceptEntry"; otherwise conceptEntry is assumed.
                        If (dataBlock.IndexOf("<termEntry", 0, StringComparison.OrdinalIgnoreCase) > -1) And (dataBlock.IndexOf("<conceptEntry", 0, StringComparison.OrdinalIgnoreCase) = -1) Then
                            startEntryTag = "<termEntry"
                            endEntryTag = "</termEntry>"
                        End If
                        startOfSeg = "<term"
                    Else
                        startEntryTag = "<tu"
                        endEntryTag = "</tu>"
                        startOfSeg = "<seg"
                    End If
                    fileExt = ".TXT"
                    fnPtr(9, 5) = 0
                End If
                ' wMid from position 2 drops the dot, so ".TMX" gives "Converting to TMX". fileExt
                ' is then reused for the new file's header, which opens strBuild1.
                jobDescription = "Converting to " & wMid(fileExt, 2, -1).ToUpper()
                readBinaryText(0, True)
                fileExt = makeFileHeader()
                writeBuilder(9) = True 'WRITE TO strBuild0
                ''''''''''''''''''
                fnPtr(9, 7) = 0      ' reset filtered line count
                strBuild1 = New StringBuilder(fileExt & w1310)
            Case 11
                ' fileChannel is set to 9 so openBinaryFile and readBinaryTextRaw act on the
                ' import target; it is set back to j after strPtr is found.
                j = fileChannel
                fileChannel = 9
                openBinaryFile(False)
                ' strPtr starts at the end of the output file on channel 9 (offsets leave out the BOM), so appended
                ' entries go to its end. For XML output the last 1024 characters are searched for
                ' "</body>" so entries land before it. For example, UTF-16 length 5000 gives strPtr 4999
                ' and filterPtr 3975. "</body>" at index 100 gives ptr0 101 and strPtr 4075, plus
                ' whatever diffUTF16toUTF8 returns for that text.
                strPtr = flObject(9).bFileLenChars - If(flObject(9).bUnicode Mod 2 = 0, flObject(9).bBomSize \ 2, flObject(9).bBomSize) ' set position after the last character in file
                If (fnPtr(fileChannel, 5) = 1) Then
                    filterPtr = strPtr - 1024
                    If (filterPtr < 1) Then filterPtr = 1
                    readBinaryTextRaw(filterPtr, 1024, fileExt)
                    ptr0 = fileExt.IndexOf("</body>") + 1
                    If (ptr0 > 0) Then strPtr = filterPtr + ptr0 - 1 + diffUTF16toUTF8(fileExt)
                Else
                    ' A TXT file that ends with its line end gets the entries from there: the line end that
                    ' the first entry brings replaces it, so no empty line comes between.
                    readBinaryTextRaw(strPtr - 1, 1, fileExt)
                    If (fileExt = w10) Then strPtr -= fileEOL(fileChannel).Length
                End If
                ''''''''''''''''''
                writeBuilder(9) = True
                fileChannel = j
                writeBuilder(fileChannel) = True
                singleBlock = ""
                openBinaryFile(False)
            ' Output goes to a ".clip" temporary file; only channel 9 writes through its builder.
            Case 12
                If (Not createTMPfile(fileExt, ".clip")) Then GoTo DoneFile  'output to clipboard.tmp
                ''''''''''''''''''
                writeBuilder(9) = True
            Case 13
                ' A file with format code 5 is edited in place in dataBlock (case 13 in the loop),
                ' so only other formats get a header and a temporary output file like job 3.
                If (fnPtr(fileChannel, 3) <> 5) Then
                    dataBlock = ""
                    readBinaryText(0, True)
                    If (Not addHeaderToStringBuilder()) Then GoTo DoneFile ' this also sets the encoding for TMX files
                    fnPtr(fileChannel, 7) = 0 ' reset line counters to 0
                    fnPtr(fileChannel, 8) = 0
                    ''''''''''''''''''
                    readBuilder = True ' READ FROM strBuild1
                    writeBuilder(9) = True
                    If (CBool(fnPtr(fileChannel, 5))) Then
                        If (CBool(fnPtr(fileChannel, 6))) Then fileExt = ".tbx" Else fileExt = ".tmx"
                    Else
                        fileExt = ".txt"
                    End If
                    If (Not createTMPfile(fileExt, ".tmp")) Then GoTo DoneFile
                End If
                ' vbBusy is set first so that setupRegex can signal refusal by clearing it, which
                ' ends the job.
                If replaceRegex(fileChannel) Then ' from menu/replace
                    vbBusy = True
                    setupRegex()
                    If (Not vbBusy) Then GoTo DoneFile
                End If

            Case 14
                strBuild1 = New StringBuilder("")
                ' Job 14 resumes at redStart, which the loop stores when strBuild1 grows past
                ' 1,700,000 characters, so a large file is indexed over several calls.
                flObject(fileChannel).bBlockPointer = redStart(fileChannel)

        End Select

        ''''''''''''''''''''''''''''''''''''''''''

        Try
            For ptr0 = 0 To 5
                dataBlockCache(ptr0) = ""
            Next ptr0

            vbBusy = True

            ' For jobs 6 and 7 on files over 200,000,000 characters, the user is warned first. The
            ' minutes estimate is length \ 90000000, so 450,000,000 characters give "5 minutes".
            ' busformReturn is preset to vbOK, so the run goes on unless showHelp leaves vbCancel
            ' or vbNo in it.
            If (flObject(fileChannel).bFileLenChars > 200000000) And (" 6 7 ".IndexOf(" " & CStr(theJob) & " ") > -1) And (flObject(fileChannel).bStatus = 0) Then
                fileExt = "This process requires inspecting every line." & w1310 & w1310
                filterPtr = flObject(fileChannel).bFileLenChars \ 90000000 'estimate very roughly, minutes on a slow computer
                If (filterPtr < 1) Then filterPtr = 1
                fileExt = fileExt & "Estimated time: " & CStr(filterPtr) & " minute"
                If (filterPtr > 1) Then fileExt = fileExt & "s"
                fileExt = fileExt & " on a slow computer: 1-Ghz processor/mechanical hard disk.~~Proceed?"
                busformReturn = vbOK : showHelp(5, "Large file > 20 Megabytes.", fileExt, 0, "")
                If (busformReturn = vbCancel) Or (busformReturn = vbNo) Then GoTo DoneFile
                busformReturn = vbOK
            End If
            utf8Delta = 0
            If (flObject(fileChannel).bUnicode = 3) And (utf8Delta = -16) Then
                If (flObject(fileChannel).bBlockPointer < 10) Then j = 12 Else j = 1
                fnPtr(fileChannel, 9) = posStartTag(dataBlock, j)
                If (fnPtr(fileChannel, 9) > 1) And (fnPtr(fileChannel, 3) <> 5) Then
                    utf8Delta = diffUTF16toUTF8(wMid(dataBlock, 1, fnPtr(fileChannel, 9) - 1))
                End If
            End If

            ' ptr1 = 0 tells the loop that no block is loaded, so its first pass reads the block
            ' at nextBlockPtr. From then on ptr1 below 1 always means "load the next block".
            fnPtr(fileChannel, 9) = 1 : fileExt = "" : ptr1 = 0 : isLastBlock = False
            iBars = 1 ' extra progress bars so the user sees something is being accomplished
            ' Starts at 0 for most jobs, or at redStart for job 14.
            nextBlockPtr = flObject(fileChannel).bBlockPointer
            Timer1.Stop() : timerIsStarted = False
            Do While (fnPtr(fileChannel, 9) > 0) And (Not isQuit)
                counter += 1
                ' The progress bar is refreshed only when the current "mmss" string is not found
                ' in timeStpProgress. The percent is (block pointer + scan position) / file length
                ' × 100, so 250,000 of 1,000,000 gives 25; it is capped at 100 and is -1 for a
                ' zero-length file.
                If progressBarShown And (timeStpProgress.IndexOf(System.DateTime.Now.ToString("mmss")) + 1 = 0) Then
                    filterPtr = flObject(fileChannel).bBlockPointer + fnPtr(fileChannel, 9)
                    If (flObject(fileChannel).bFileLenChars > 0) Then
                        ptr0 = CInt(filterPtr / flObject(fileChannel).bFileLenChars * 100)
                    Else
                        ptr0 = -1
                    End If
                    If (ptr0 > 100) Then ptr0 = 100
                    ' Jobs 1 and 6 show the absolute character position; the others show the pass
                    ' count, labelled as a line number.
                    If (theJob = 1) Or (theJob = 6) Then
                        fileExt = "Pointer: " & String.Format("{0:###,##0}", (flObject(fileChannel).bBlockPointer + fnPtr(fileChannel, 9))) & "       " & CStr(ptr0) & "%"
                    Else
                        fileExt = "Line: " & String.Format("{0:###,##0}", (counter)) & "       " & CStr(ptr0) & "%"
                    End If
                    refreshProgressBar(ptr0, fileExt)
                    If (processFailedOrCancelled) Then Exit Do 'loop
                End If
                ' Block switch. Output still pending from the last block is written to channel 9
                ' at strPtr first; otherwise, after the first block, strPtr moves on by the length
                ' of strBuild1 (builder mode) or of dataBlock.
                If (ptr1 < 1) Then
                    If (needToWrite9) Then
                        j = fileChannel : fileChannel = 9
                        writeBinaryText(strPtr, dataBlock, True)
                        fileChannel = j
                        needToWrite9 = False
                    ElseIf (writeBuilder(fileChannel)) Then
                        'this code executes when Find+Replace is done in RAM context
                        If (blockCount > 0) Then strPtr = strPtr + strBuild1.Length
                    ElseIf (blockCount > 0) Then
                        strPtr = strPtr + dataBlock.Length
                    End If
                    ' A filtered channel or a format 5 channel gets one block only: the loop ends
                    ' when a second would be loaded. Otherwise the builders are emptied for the
                    ' new block, strBuild1 only when channel 9 writes through it.
                    If (blockCount > 0) Then
                        If (FilterIsApplied(fileChannel) = 1) OrElse (fnPtr(fileChannel, 3) = 5) Then Exit Do 'loop
                        strBuild0.Length = 0
                        If (writeBuilder(9)) Then strBuild1.Length = 0
                    End If
                    ' The loop also stops when a type 3 filter has reached redStart (above 10), or
                    ' when the next block would start within 10 characters of the end; for a
                    ' 1,000-character file, nextBlockPtr 995 ends it.
                    If ((typeOfFilter(fileChannel) = 3) AndAlso ((redStart(fileChannel) > 10) And (flObject(fileChannel).bBlockPointer >= redStart(fileChannel)))) _
                    OrElse ((ptr1 < 1) AndAlso (nextBlockPtr > flObject(fileChannel).bFileLenChars - 10)) Then
                        Exit Do
                    End If
                    fnPtr(fileChannel, 9) = 1 ' file search of new block begins at position 1
                    needToWrite9 = False
                    ' The block pointer becomes the start of the new block, and nextBlockPtr is
                    ' taken from flObject after the read for the next switch.
                    flObject(fileChannel).bBlockPointer = nextBlockPtr 'first byte of this block
                    If (fnPtr(fileChannel, 3) <> 5) Then
                        dataBlock = "" ' clear existing file contents
                        filterPtr = flObject(fileChannel).bBlockPointer
                        readBinaryText(filterPtr, True)
                    End If
                    nextBlockPtr = flObject(fileChannel).bNextBlockPointer
                    filterFoundPointer = 1
                    utf8Delta = 0 'a variable added to the file pointer byte adjustment.
                    fnPtr(fileChannel, 9) = 1 'set ptr9 = 1 to continue container loop
                    ' ptr1 = 1 marks the block as loaded; blockCount > 0 from here on lets the
                    ' next switch advance strPtr and empty the builders.
                    ptr1 = 1
                    blockCount = blockCount + 1 : filterPointerBlock = 1 : lastFilterInspectedBlock = -1
                End If
                If (fnPtr(fileChannel, 9) < 1) Then
                    Exit Do
                End If
                ' In whole-block mode the counter grows by block length / 64 when fnPtr 6 is set,
                ' else / 256, so a 25,600-character block adds 400 or 100. ptr1 = 0 then forces
                ' the next block.
                If (inspectLine) Then
                    Select Case theJob
                        Case 1
                            quickCountLines()
                    End Select
                    If (fnPtr(fileChannel, 6) <> 0) Then
                        counter = counter + CInt(dataBlock.Length / 64)
                    Else
                        counter = counter + CInt(dataBlock.Length / 256)
                    End If
                    fnPtr(fileChannel, 9) = 1 'set ptr9 = 1 to continue container loop
                    ptr1 = 0
                End If
                ' Only lineStatus 1 or 3 with processThisLine still True lets a job handle the
                ' entry below; other entries go to the else branch, which only job 13 uses.
                lineStatus = 0 : processThisLine = True
                If (Not inspectLine) And (ptr1 > -1) Then
                    'Most jobs come here.
                    ptr0 = ptr1
                    setStartEndOfEntry(ptr1, thisEntry)
                    'ptr1 is start of entry, ptr9 is end of entry
                    xmlOutsideUnitElements = ""
                    ' Elements between units are saved in xmlOutsideUnitElements and put back in
                    ' front of the entry when it is written. With ptr0 10 and scan position 50,
                    ' wMid takes 39 characters from position 11.
                    If (fnPtr(fileChannel, 3) = 3) Or (fnPtr(fileChannel, 3) = 4) Then
                        If (fnPtr(fileChannel, 9) - ptr0 > 2) And (ptr0 > 0) Then
                            xmlOutsideUnitElements = getXmlElements(wMid(dataBlock, ptr0 + 1, fnPtr(fileChannel, 9) - ptr0 - 1))
                        End If
                    End If
                    ' An entry is handled only when one was found: ptr1 is past a positive scan
                    ' position.
                    If (fnPtr(fileChannel, 9) > 0) And (ptr1 > fnPtr(fileChannel, 9)) Then
                        ' Tags are stripped before classification only for text input (fnPtr 5 =
                        ' 0) that contains "&", and only for job 12 with exportRemoveTags or job 3
                        ' with reorganizeRemoveTags.
                        If (((theJob = 12) And exportRemoveTags) Or ((theJob = 3) And reorganizeRemoveTags)) _
                        AndAlso ((fnPtr(fileChannel, 5) = 0) And (thisEntry.IndexOf("&") > -1)) Then DeleteTagsFromString(thisEntry, "tf")
                        lineStatus = lineStatusAndSplit(thisEntry, True) 'Checks for repetitions, similars, message length warnings
                        ' Jobs 3 and 4 treat status 2 as 1, so those entries reach the write
                        ' branches below instead of being dropped.
                        If ((theJob = 3) Or (theJob = 4)) AndAlso (lineStatus = 2) Then lineStatus = 1
                        ' Everything after the first w03 is cut off, and w03 itself is kept: w03
                        ' at index 20 leaves the first 21 characters.
                        ptr0 = thisEntry.IndexOf(w03) : If (ptr0 > -1) Then thisEntry = thisEntry.Substring(0, ptr0 + 1)
                        ' The unedited entry is kept so case 13 below can find and replace it
                        ' inside dataBlock.
                        If (theJob = 13) AndAlso (fnPtr(fileChannel, 3) = 5) Then thisEntryBeforeEdit = thisEntry
                        ' Interactive replace: while findReplaceAll is False, each line for which
                        ' doReplacement(True, ...) returns True is shown for confirmation, and a
                        ' doReplacement cancel stops the whole job.
                        If (theJob = 13) And (lineStatus > 0) And (Not findReplaceAll) Then
                            If doReplacement(True, foundFindText, foundReplacedText) Then
                                If busformReturn = vbCancel Then processThisLine = False : processFailedOrCancelled = True
                                If Not processFailedOrCancelled Then
                                    ptr0 = fnPtr(fileChannel, 9)
                                    ' Finds the start of the entry's line by searching back from
                                    ' five characters before the scan position; with scan position
                                    ' 105 the search starts at index 100.
                                    ptr0 = dataBlock.LastIndexOf(w10, ptr0 - 4 - 1) + 1 : j = 1
                                    ' With a selection (singleBlockPtr longer than 2), only
                                    ' selected lines are shown; unselected lines go on without a
                                    ' prompt.
                                    If (singleBlockPtr.Length > 2) AndAlso (isSelectedPtr(thisLinePtr) = 0) Then j = 0
                                    If (j = 1) Then
                                        ' Channel 10 holds this job's variables while the grid
                                        ' shows the line, and vbBusy is set again afterwards. No
                                        ' skips this line, Cancel clears vbBusy and marks the job
                                        ' cancelled.
                                        pushFileVariables(10, True)
                                        If singleBlockPtr.Length < 10 Then showFoundCell(ptr0)
                                        showFilterTest("confirm")
                                        popFileVariables(10, True)
                                        vbBusy = True
                                        If (busformReturn = vbNo) Then
                                            processThisLine = False 'don't swap
                                        End If
                                        If (busformReturn = vbCancel) Then vbBusy = False : processFailedOrCancelled = True
                                    End If
                                Else
                                    processThisLine = False 'don't swap. done searching.
                                End If
                            End If
                            ' A cleared vbBusy, from Cancel or from the dialogs, ends the loop at
                            ' once.
                            If Not vbBusy Then Exit Do
                        End If
                    End If
                End If
                If ((lineStatus = 1) Or (lineStatus = 3)) And processThisLine Then
                    Select Case theJob
                        Case 2
                            addToAnalysis(tuFields(tuSourceIdx))
                        Case 3
                            ' Text input has repeated spaces collapsed; XML input has fields 4 and
                            ' 6 checked for unescaped text when askFixUnescaped is set.
                            If (fnPtr(fileChannel, 5) = 0) Then
                                StripMultipleSpaces(thisEntry)
                            ElseIf askFixUnescaped Then
                                checkUnescaped(tuFields(4))
                                checkUnescaped(tuFields(6))
                            End If
                            ' Tags in fields 4 and 6 are removed by the format's own routine, and
                            ' the entry is rebuilt from tuFields joined by w09.
                            If reorganizeRemoveTags Then
                                If (fnPtr(fileChannel, 5) <> 0) Then 'xml file
                                    convertXml2Text(tuFields(4), True)
                                    convertXml2Text(tuFields(6), True)
                                Else
                                    DeleteTagsFromString(tuFields(4), "tf")
                                    DeleteTagsFromString(tuFields(6), "tf")
                                End If
                                thisEntry = joinArray(tuFields, w09)
                            End If
                            trimTU(thisEntry)
                            ' Reversing text files: format code 2 swaps fields 0 and 1, other
                            ' formats swap fields 4 and 6 and fields 3 and 5. ReDim Preserve first
                            ' makes sure index 6 exists.
                            If reorganizeReverseFile And (fnPtr(fileChannel, 5) = 0) Then
                                If (tuFields.Length < 7) Then ReDim Preserve tuFields(6)
                                If fnPtr(fileChannel, 3) = 2 Then
                                    fileExt = tuFields(0)
                                    tuFields(0) = tuFields(1)
                                    tuFields(1) = fileExt
                                Else
                                    fileExt = tuFields(4)
                                    tuFields(4) = tuFields(6)
                                    tuFields(6) = fileExt
                                    fileExt = tuFields(3)
                                    tuFields(3) = tuFields(5)
                                    tuFields(5) = fileExt
                                End If
                                thisEntry = joinArray(tuFields, w09)
                            End If
                            ' Each anonymized field is replaced inside thisEntry only when
                            ' anonymize changed it.
                            If (anonymizeFile) Then
                                fileExt = tuFields(4)
                                anonymize(fileExt)
                                If (areStringsEqual(tuFields(4), fileExt, 0) <> 0) Then thisEntry = wReplace(thisEntry, tuFields(4), fileExt, 0, 0, 0)
                                fileExt = tuFields(6)
                                anonymize(fileExt)
                                If (areStringsEqual(tuFields(6), fileExt, 0) <> 0) Then thisEntry = wReplace(thisEntry, tuFields(6), fileExt, 0, 0, 0)
                            End If
                            ' A line end is added when neither w10 nor w13 lies in the last four
                            ' characters. For a 30-character entry, w10 at index 29 gives ptr0 30,
                            ' so nothing is added; w10 at index 10 gives 11, so w13 is checked
                            ' next.
                            ptr0 = thisEntry.LastIndexOf(w10) + 1
                            If (ptr0 = 0) Or (ptr0 < thisEntry.Length - 4) Then ptr0 = thisEntry.LastIndexOf(w13) + 1
                            If (ptr0 = 0) Or (ptr0 < thisEntry.Length - 4) Then
                                If (fnPtr(fileChannel, 5) = 0) Then
                                    thisEntry = thisEntry & fileEOL(fileChannel)
                                Else
                                    ' XML-sourced rows also get three empty w09 fields before the
                                    ' line end.
                                    thisEntry = thisEntry & w09 & w09 & w09 & fileEOL(fileChannel) 'add early variables if missing at end
                                End If
                            End If
                            If xmlOutsideUnitElements.Length > 0 Then thisEntry = xmlOutsideUnitElements & thisEntry
                            strBuild1.Append(thisEntry)
                            ' fnPtr(fileChannel, 7) counts kept lines; after the loop it is copied
                            ' to channels 5 and 10 and, for text files, written by
                            ' updateTxtHeader.
                            fnPtr(fileChannel, 7) += 1
                            needToWrite9 = True
                        Case 4
                            ' Selected lines are the ones removed: they are counted in
                            ' processedLineCnt and not appended. Every other line is kept and ends
                            ' with w1310 when w13 is not in its last four characters.
                            If isSelectedPtr(thisLinePtr) > 0 Then
                                processedLineCnt = processedLineCnt + 1
                                If flObject(fileChannel).bStatus < 0 Then
                                    deleteWFSEntry(thisEntry)
                                End If
                            Else
                                j = thisEntry.LastIndexOf(w13) + 1
                                If (j = 0) Or (j < thisEntry.Length - 4) Then thisEntry = thisEntry & w1310
                                If (xmlOutsideUnitElements.Length > 0) Then thisEntry = xmlOutsideUnitElements & thisEntry
                                strBuild1.Append(thisEntry)
                                needToWrite9 = True
                                fnPtr(fileChannel, 7) += 1 ' this filtered line is confirmed to export
                            End If
                        Case 5
                            ' Only the selected (blue) lines are copied: the filter's marker after
                            ' each line tells it, as it tells the grid.
                            If Not thisLineIsSelected Then Exit Select
                            ' The w03 left by the filter's marker is not part of the TU.
                            strBuild1.Append(thisEntry.Replace(w03, "") & w1310) ' each line is a complete TU in any mode
                            needToWrite9 = True
                            processedLineCnt = processedLineCnt + 1
                        Case 6
                            ' Job 6 keeps only entries with status 3.
                            If (lineStatus <> 3) Then Exit Select 'not a table filter
                            thisEntry = thisEntry.Trim(allWhite) ' remove trailing /leading spaces for table filter
                            ' The CAT concordance (a filter of type 2 on the TM's channel) puts the
                            ' digit 9 - concOccurs in front, to sort its hits; it drops the digit when
                            ' it shows them. For example, 2 occurrences give "7".
                            If (typeOfFilter(fileChannel) = 2) And (fileChannel = mtFnnb) Then thisEntry = CStr(9 - concOccurs) & thisEntry
                            ' The line pointer is packed into two characters: quotient and
                            ' remainder by 65501, each plus 33. Pointer 100,000 gives 34 and
                            ' 34,532. The same three characters are appended to strBuildFilter.
                            ptr0 = CInt(thisLinePtr \ 65501 + 33)
                            j = CInt(thisLinePtr Mod 65501 + 33)
                            ' A type 3 filter puts strBuild3 in front and ends each row with w07;
                            ' other types end with w1310.
                            If typeOfFilter(fileChannel) = 3 Then
                                strBuild1.Append(strBuild3.ToString() & thisEntry & w03 & w04 & System.Convert.ToChar(ptr0).ToString() & System.Convert.ToChar(j).ToString() & w07)
                            Else
                                strBuild1.Append(thisEntry & w03 & w04 & System.Convert.ToChar(ptr0).ToString() & System.Convert.ToChar(j).ToString() & w1310)
                            End If
                            strBuildFilter.Append(w04 & System.Convert.ToChar(ptr0).ToString() & System.Convert.ToChar(j).ToString())
                            fnPtr(fileChannel, 7) += 1 ' this filtered line is confirmed to export
                            linesInsingleBlock = linesInsingleBlock + 1
                            ' Filter output stays in memory and is not written to channel 9; more
                            ' than 100,000 matched lines in one block end the loop.
                            needToWrite9 = False 'default
                            If linesInsingleBlock > 100000 Then Exit Do
                        Case 7
                            ' The source field is simplified only when myRegexQAD matches it.
                            ' SegmentSignatureTM then gets the lowercased text and its absolute
                            ' position: block 2,000, scan position 51 and utf8Delta 0 give 2,050.
                            If myRegexQAD.Match(tuFields(4)).Success Then
                                SimpleQuotesDashesApostrophes(tuFields(4))
                            End If
                            SegmentSignatureTM(tuFields(4).ToLower(), flObject(fileChannel).bBlockPointer + utf8Delta + fnPtr(fileChannel, 9) - 1)
                            strBuild1.Append(w02 & strBuild3.ToString())
                        Case 9
                            ' j is set by the builder called for the source format; only entries
                            ' for which it ends above 0 are counted.
                            j = 0
                            Select Case fnPtr(fileChannel, 3)
                                Case 1
                                    strBuild1.Append(makeTMXtuFromWFC(thisEntry, True, j))
                                Case 2
                                    strBuild1.Append(makeTBXentry(thisEntry, True, j))
                                Case 3
                                    strBuild1.Append(splitTMXGetColsAndWfcTxt(thisEntry, j))
                                Case 4
                                    strBuild1.Append(splitTBXGetColsAndWfcTxt(thisEntry, j))
                            End Select
                            If (j > 0) Then processedLineCnt = processedLineCnt + 1
                            needToWrite9 = True
                        Case 11
                            ' An entry is converted only when channel 9 has the paired format (1
                            ' with 3, 2 with 4, and back); otherwise it is copied as trimmed.
                            thisEntry = thisEntry.Trim(allWhite)
                            j = 1
                            Select Case fnPtr(fileChannel, 3)
                                Case 1
                                    If (fnPtr(9, 3) = 3) Then
                                        thisEntry = makeTMXtuFromWFC(thisEntry, True, j)
                                    End If
                                Case 2
                                    If (fnPtr(9, 3) = 4) Then
                                        thisEntry = makeTBXentry(thisEntry, True, j)
                                    End If
                                Case 3
                                    If (fnPtr(9, 3) = 1) Then
                                        thisEntry = splitTMXGetColsAndWfcTxt(thisEntry, j)
                                    End If
                                Case 4
                                    If (fnPtr(9, 3) = 2) Then
                                        thisEntry = splitTBXGetColsAndWfcTxt(thisEntry, j)
                                    End If
                            End Select
                            ' When fnPtr 6 is 0, the first languageTolerance characters of the
                            ' language fields must each start the target file's languages; if they
                            ' match only the other way round, fields 3/5 and 4/6 are swapped. When
                            ' fnPtr 6 is set, ptr0 = 2 accepts every entry.
                            If fnPtr(fileChannel, 6) = 0 Then 'reverse languages if necessary
                                ptr0 = 0
                                If (flObject(9).bSourceLang.IndexOf(wMid(tuFields(3), 1, languageTolerance), 0, StringComparison.OrdinalIgnoreCase) + 1) = 1 Then ptr0 = 1
                                If (flObject(9).bTargetLang.IndexOf(wMid(tuFields(5), 1, languageTolerance), 0, StringComparison.OrdinalIgnoreCase) + 1) = 1 Then ptr0 = ptr0 + 1
                                If ptr0 <> 2 Then
                                    ptr0 = 0
                                    If (flObject(9).bSourceLang.IndexOf(wMid(tuFields(5), 1, languageTolerance), 0, StringComparison.OrdinalIgnoreCase) + 1) = 1 Then ptr0 = 1
                                    If (flObject(9).bTargetLang.IndexOf(wMid(tuFields(3), 1, languageTolerance), 0, StringComparison.OrdinalIgnoreCase) + 1) = 1 Then ptr0 = ptr0 + 1
                                    If ptr0 = 2 Then
                                        fileExt = tuFields(3)
                                        tuFields(3) = tuFields(5)
                                        tuFields(5) = fileExt
                                        fileExt = tuFields(4)
                                        tuFields(4) = tuFields(6)
                                        tuFields(6) = fileExt
                                    End If
                                End If
                            Else
                                ptr0 = 2
                            End If
                            ' Only entries with j above 0 and matching languages are appended. The
                            ' first one starts with the source's line end, and updateEOLsInEntry
                            ' runs with fileChannel at 9, so fileEOL(fileChannel) is the target's
                            ' line end.
                            If (j > 0) And (ptr0 = 2) Then
                                If (processedLineCnt = 0) Then thisEntry = fileEOL(fileChannel) & thisEntry
                                j = fileChannel : fileChannel = 9
                                updateEOLsInEntry(thisEntry, j, fileChannel)
                                strBuild1.Append(thisEntry & fileEOL(fileChannel))
                                fileChannel = j
                                needToWrite9 = True
                                processedLineCnt = processedLineCnt + 1
                            End If
                        Case 12
                            ' When exportRemoveTags is set, fields 4 and 6 lose their tags the
                            ' same way as in job 3.
                            If exportRemoveTags Then
                                If fnPtr(fileChannel, 5) > 0 Then
                                    convertXml2Text(tuFields(4), True)
                                    convertXml2Text(tuFields(6), True)
                                Else
                                    DeleteTagsFromString(tuFields(4), "tf")
                                    DeleteTagsFromString(tuFields(6), "tf")
                                End If
                            End If
                            ' Source only gives field 4, target only gives field 6, and both give
                            ' the two fields joined by a comma (after csvConvert) or by w09. With
                            ' neither flag set, the whole entry is written.
                            If (exportSource And (Not exportTarget)) Then
                                thisEntry = tuFields(4)
                            End If
                            If ((Not exportSource) And exportTarget) Then
                                thisEntry = tuFields(6)
                            End If
                            If (exportSource And exportTarget) Then
                                If exportCSV Then
                                    csvConvert(tuFields(4))
                                    csvConvert(tuFields(6))
                                    thisEntry = tuFields(4) & "," & tuFields(6)
                                Else
                                    thisEntry = tuFields(4) & w09 & tuFields(6)
                                End If
                            End If
                            strBuild1.Append(thisEntry & w1310)
                            needToWrite9 = True
                            processedLineCnt = processedLineCnt + 1
                        Case 13
                            If Not vbBusy Then processFailedOrCancelled = True : Exit Do
                            ' j = 1 selects lines to change: with no selection (singleBlockPtr
                            ' shorter than 4) the status 1 lines, with a selection the status 3
                            ' lines. Format 5 always applies doReplacement.
                            If (singleBlockPtr.Length < 4) And (lineStatus = 1) Then j = 1 Else j = 0
                            If (singleBlockPtr.Length > 3) And (lineStatus = 3) Then j = 1
                            If (j = 1) Or (fnPtr(fileChannel, 3) = 5) Then
                                doReplacement(False, "", "")
                                If thisEntry.IndexOf(w05) > -1 Then restoreTagsInString(thisEntry)
                            End If
                            ' In memory, "&nbsp;" becomes w160. A changed entry replaces its old
                            ' text in dataBlock, and catBlockIsDirty 111 later copies dataBlock
                            ' into singleBlock.
                            If (fnPtr(fileChannel, 3) = 5) Then
                                If thisEntry.IndexOf("&nbsp;") > -1 Then thisEntry = wReplace(thisEntry, "&nbsp;", w160, 0, 0, 0)
                                If areStringsEqual(thisEntryBeforeEdit, thisEntry, 0) <> 0 Then
                                    dataBlock = wReplace(dataBlock, thisEntryBeforeEdit, thisEntry, 0, 0, 0)
                                    catBlockIsDirty = 111
                                End If
                            Else
                                ' Other formats append the entry with w1310 added when w13 is not
                                ' in its last four characters.
                                If (thisEntry.LastIndexOf(w13) + 1 < thisEntry.Length - 3) Then thisEntry = thisEntry & w1310
                                strBuild1.Append(thisEntry)
                                needToWrite9 = True
                            End If
                            fnPtr(fileChannel, 7) += 1
                        Case 14
                            segmentMD5() 'retrieve align data and save md5 key to a temporary file
                            strBuild1.Append(strBuild3.ToString())
                            ' Past 1,700,000 characters the current block pointer is saved in
                            ' redStart and the loop stops; the next job 14 call resumes there.
                            If (strBuild1.Length > 1700000) Then
                                redStart(fileChannel) = flObject(fileChannel).bBlockPointer
                                Exit Do
                            End If
                        Case Else
                    End Select
                Else
                    Select Case theJob
                        ' Job 13 also copies lines it does not change, with tags restored and a
                        ' line end added, so the rewritten file keeps every line. Only lineStatus
                        ' above 0 is copied, and format 5 is skipped because it edits dataBlock in
                        ' place.
                        Case 13
                            If (lineStatus > 0) And (fnPtr(fileChannel, 3) <> 5) Then
                                If (thisEntry.IndexOf(w05) > -1) Then restoreTagsInString(thisEntry)
                                If isOnlyLF(fileChannel) Then
                                    If (thisEntry.LastIndexOf(w10) + 1 < thisEntry.Length - 3) Then thisEntry = thisEntry & fileEOL(fileChannel)
                                Else
                                    If (thisEntry.LastIndexOf(w13) + 1 < thisEntry.Length - 3) Then thisEntry = thisEntry & fileEOL(fileChannel)
                                End If
                                If xmlOutsideUnitElements.Length > 0 Then thisEntry = xmlOutsideUnitElements & thisEntry
                                strBuild1.Append(thisEntry)
                                needToWrite9 = True
                            End If
                    End Select
                End If

                ' Moving to the next entry. A ptr1 within four characters of the block end becomes
                ' 0 and forces a new block; a gap of more than 8 characters is skipped with
                ' moveCursorOverWhiteSpaces, a smaller one by one character.
                If (ptr1 > dataBlock.Length - 4) Then ptr1 = 0
                If (ptr1 > fnPtr(fileChannel, 9) + 1) And (fnPtr(fileChannel, 9) > 0) Then
                    If (ptr1 - fnPtr(fileChannel, 9) > 8) Then
                        moveCursorOverWhiteSpaces(ptr1, 1) 'Handles all formats.
                        fnPtr(fileChannel, 9) = ptr1
                    Else
                        fnPtr(fileChannel, 9) = ptr1 + 1
                    End If
                Else
                    ' Otherwise the scan moves two characters while more than 10 remain in the
                    ' block, and after the first block the loop ends once the absolute position is
                    ' within 10 characters of the file end.
                    If (ptr1 > 0) And (fnPtr(fileChannel, 9) < dataBlock.Length - 10) Then
                        If (fnPtr(fileChannel, 9) > 0) Then fnPtr(fileChannel, 9) += 2
                    Else
                        ptr1 = 0
                    End If
                    If (blockCount > 0) And (flObject(fileChannel).bBlockPointer + fnPtr(fileChannel, 9) > flObject(fileChannel).bFileLenChars - 10) Then Exit Do 'out of file
                End If
                If (processFailedOrCancelled) Then Exit Do
            Loop

            ' The counts are copied to channels 5 and 10 so they survive the channel switches and
            ' the later pop of variables.
            fnPtr(5, 7) = fnPtr(fileChannel, 7)
            fnPtr(5, 8) = fnPtr(fileChannel, 8)
            fnPtr(10, 7) = fnPtr(fileChannel, 7) : fnPtr(10, 8) = fnPtr(fileChannel, 8)

            If (progressBarShown) Then
                closeForm(My.Forms.progressBar)
                progressBarShown = False ' reset this value
            End If
            ' Jobs 6, 7 and 14 write no file. They release the busy flags here, drop partial
            ' results when cancelled, and leave through DoneFile; job 14 first turns strBuild1
            ' into redundantIndex with filter type 3 set.
            If (theJob = 7) Or (theJob = 6) Or (theJob = 14) Then
                suspendDisplay = False : isGridKeyDown = False : isGridBusy = False : vbBusy = False : blockEvents = False
                ToolStripStatusLabel1.Text = ""
                ToolStripStatusLabel1.Refresh()
                If (processFailedOrCancelled) Then linesInsingleBlock = 0 : strBuild0.Length = 0 : strBuild1.Length = 0
                If (theJob = 14) Then
                    typeOfFilter(fileChannel) = 3
                    FilterIsApplied(fileChannel) = 2 'Signals to allow writing of ram context of file.
                    If strBuild1 Is Nothing Then strBuild1 = New StringBuilder("")
                    redundantIndex = strBuild1.ToString()
                    theJob = 0
                    compressRedundantIndex()
                End If
                theJob = 0
                GoTo DoneFile
            End If
            ToolStripStatusLabel1.Text = "Done 100%"
            ' fileChannel is 9 below, so the footer test and writes apply to the output file. The
            ' footer is written only when longer than 10 characters, and in builder mode strBuild1
            ' is replaced by it first.
            If (fnPtr(fileChannel, 3) <> 5) Then
                If (singleBlock.Length < 10) Or (theJob = 13) Then closeBinaryFile()
                j = fileChannel
                fileChannel = 9
                If (needToWrite9) Then writeBinaryText(strPtr, dataBlock, True) 'writes tag to last block
                If (fnPtr(fileChannel, 5) > 0) Then
                    fileExt = addFooter()
                    If (fileExt.Length > 10) Then
                        If writeBuilder(9) Then strBuild1 = New StringBuilder(fileExt)
                        writeBinaryText(strPtr, fileExt, True)
                    End If
                End If
                closeBinaryFile()
                fileChannel = j
            ElseIf (catBlockIsDirty = 111) Then
                singleBlock = dataBlock
            End If
            If (writeBuilder(9) And ((singleBlock.Length < 10) Or (theJob = 13))) Then
                ' A cancelled replace deletes the channel 9 output and zeroes the counts, so the
                ' source stays as it was.
                If (processFailedOrCancelled) And (theJob = 13) Then
                    fileExists(fileName(9, 0), True) 'delete the foo.bak file; handle not required
                    processedLineCnt = 0 : replacementsMade = 0
                    fileExt = fileName(fileChannel, 0)
                    fileName(fileChannel, 0) = makeFileName(fileExt)
                End If
                ' The original becomes a .bak and the temporary file takes its name. "doc.tmp"
                ' gives "doc.bak", and a name without ".tmp" gets ".bak" appended. An existing
                ' .bak of that name is deleted before the rename.
                If ((Not processFailedOrCancelled) And (fileName(9, 4).IndexOf(".tmp", 0, StringComparison.OrdinalIgnoreCase) > -1)) Then
                    fileExt = wReplace(fileName(9, 0), ".tmp", ".bak", 0, 0, 1)
                    If (fileExt.IndexOf(".bak", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0) Then fileExt = fileExt & ".bak"
                    fileExists(fileExt, True) 'delete the foo.bak file; handle not required
                    wFileRename(fileName(fileChannel, 0), fileExt)
                    ''''''''''''''''''''''''
                    fileExists(fileName(fileChannel, 0), True) 'delete the foo.txt file; handle not required
                    wFileRename(fileName(9, 0), fileName(fileChannel, 0))
                    fileExt = fileName(fileChannel, 0)
                    fileName(fileChannel, 0) = makeFileName(fileExt)
                End If
                openBinaryFile(False)
            End If
            ''''''''''''''

            msgResult = 5
            'Does this text file exist in the list of open files?:
            j = -1
            ' j becomes -2 when an open tab's file name starts with channel 9's name (case
            ' ignored), so job 9 does not offer to open it twice.
            For ptr0 = 0 To nbrTabs
                If (fileName(ptr0, 0).IndexOf(fileName(9, 0), 0, StringComparison.OrdinalIgnoreCase) + 1 = 1) Then
                    j = -2
                End If
            Next ptr0

            ' Counts are shown with thousands separators: 12345 gives "12,345".
            fileExt = String.Format("{0:###,##0}", processedLineCnt)
            If (theJob = 13) Then
                ' A cancelled replace restores the dataBlock saved at the start, so no change made
                ' in memory remains.
                If (processFailedOrCancelled) Then
                    fileExt = "The entire operation was cancelled.~~No replacements were made."
                    dataBlock = dataBlockSaved
                Else
                    fileExt = fileExt & " lines were examined.~~Replacements occurred in " & String.Format("{0:###,##0}", (replacementsMade)) & " lines."
                End If
                WfMessageBox(fileExt, vbOKOnly, jobDescription & ": done")
            End If
            ' After an import, the source channel takes channel 9's language codes. fileName(10,
            ' 0) only holds the target's display name for the message and is cleared at once.
            If (theJob = 11) Then
                flObject(fileChannel).bSourceLang = flObject(9).bSourceLang
                flObject(fileChannel).bTargetLang = flObject(9).bTargetLang
                flObject(fileChannel).b2SrcLng = flObject(9).b2SrcLng
                flObject(fileChannel).b2TrgLng = flObject(9).b2TrgLng
                If (fileName(9, 0).IndexOf("://") > -1) Then
                    fileName(10, 0) = fileName(9, 0)
                Else
                    fileName(10, 0) = fileName(9, 3) & fileName(9, 4) & ".~~Folder:~" & fileName(9, 2)
                End If
                fileExt = fileExt & " lines were added from~~" & fileName(fileChannel, 3) & fileName(fileChannel, 4) & "~~to~~" & fileName(10, 0)
                fileName(10, 0) = ""
                ' Only XML sources report entries rejected for language or content.
                If (fnPtr(fileChannel, 5) <> 0) Then fileExt = fileExt & "~~" & CStr(tuLngError) & " lines failed to import, probably for language code mismatch;~" & CStr(tuMalFormed) & " lines failed to import for faulty content."
                WfMessageBox(fileExt, vbOKOnly, jobDescription & ": done")
            End If
            If (theJob = 12) Then
                fileExt = fileExt & " lines were exported to~~" & fileName(9, 3) & fileName(9, 4) & ".~~Folder:~" & fileName(9, 2) & "~~(right-click ""OK"" to open with the OS' default application)"
                WfMessageBox(fileExt, vbOKOnly, jobDescription & ": done") 'shows lines were converted, newline, filename, offer to open new file.
                ' When WfMessageBox leaves -16 in busformReturn, the exported file is opened with
                ' openProcess.
                If busformReturn = -16 Then openProcess(fileName(9, 0)) : busformReturn = 0
            End If
            'OPEN NEW FILE IN TAB?
            If (fileChannel <> 22) And ((theJob = 5) Or (theJob = 9)) And (Not processFailedOrCancelled) Then
                If (jobDescription.IndexOf(": done") + 1 = 0) Then
                    jobDescription = jobDescription & ": done"
                End If
                If (theJob = 5) Then
                    fileExt = fileExt & " lines were copied to the clipboard."
                    If (nbrTabs < 5) Then
                        fileExt = fileExt & "~~Do you want to open it in a new tab?"
                        msgResult = WfMessageBox(fileExt, vbYesNo, jobDescription)
                    Else
                        msgResult = WfMessageBox(fileExt, vbOKOnly, jobDescription)
                    End If
                Else
                    fileExt = fileExt & " lines were converted from~~" & fileName(fileChannel, 3) & fileName(fileChannel, 4)
                    fileExt = fileExt & "~~to:~~" & fileName(9, 3) & fileName(9, 4) & ".~~Folder:~" & fileName(fileChannel, 2)
                    If (nbrTabs < 5) And (j = -1) Then
                        fileExt = fileExt & "~~Do you want to open it in a new tab?"
                        msgResult = WfMessageBox(fileExt, vbYesNo, jobDescription)
                    Else
                        msgResult = WfMessageBox(fileExt, vbOKOnly, jobDescription)
                        If (j = -2) Then msgResult = 5
                    End If
                End If
                If (nbrTabs > 4) Then msgResult = 5
            End If
            ' Channel 22 never gets the tab offer for job 9; its output channel is just closed.
            If (fileChannel = 22) And (theJob = 9) Then
                j = fileChannel : fileChannel = 9
                closeBinaryFile()
                fileChannel = j
            End If
            'make a conversion to the language code entry:
            If theJob = 13 Then
                If doReplaceIdx(fileChannel) = 3 Then
                    If replaceRegex(fileChannel) Then
                        flObject(fileChannel).bSourceLang = Regex.Replace(flObject(fileChannel).bSourceLang, FR_FindText(fileChannel), FR_ReplaceText(fileChannel))
                    Else
                        flObject(fileChannel).bSourceLang = wReplace(flObject(fileChannel).bSourceLang, FR_FindText(fileChannel), FR_ReplaceText(fileChannel), 0, 0, 0)
                    End If
                End If
                If doReplaceIdx(fileChannel) = 5 Then
                    If replaceRegex(fileChannel) Then
                        flObject(fileChannel).bTargetLang = Regex.Replace(flObject(fileChannel).bTargetLang, FR_FindText(fileChannel), FR_ReplaceText(fileChannel))
                    Else
                        flObject(fileChannel).bTargetLang = wReplace(flObject(fileChannel).bTargetLang, FR_FindText(fileChannel), FR_ReplaceText(fileChannel), 0, 0, 0)
                    End If
                End If
            End If
            ' The new tab takes the next channel index, its 22 xCol values are zeroed and channel
            ' 9's six name parts are copied to it before OpenAnyFile loads it.
            If ((msgResult = vbYes) Or (msgResult = vbOK)) And (Not processFailedOrCancelled) Then
                closeBinaryFile() 'triggers re-open of converted file
                fileChannel = nbrTabs
                nbrTabs = nbrTabs + 1
                For ptr0 = 0 To 21
                    xCol(fileChannel, ptr0) = 0
                Next ptr0
                For ptr0 = 0 To 5
                    fileName(fileChannel, ptr0) = fileName(9, ptr0)
                Next ptr0
                closeBinaryFile()
                countReorganizeTabs()
                OpenAnyFile()
            End If

            readBuilder = False

            ' All 23 writeBuilder flags are cleared so the next read or write goes to disk.
            For ptr0 = 0 To 22
                writeBuilder(ptr0) = False 'de-activate stringBuilder
            Next ptr0

            ' Text files have the new line counts written into their header after jobs 1, 3 and 4,
            ' unless the job was cancelled.
            If (fnPtr(fileChannel, 5) = 0) And (" 1 3 4 ".IndexOf(" " & CStr(theJob) & " ") > -1) And (Not processFailedOrCancelled) Then
                fnPtr(5, 7) = fnPtr(fileChannel, 7) : fnPtr(5, 8) = fnPtr(fileChannel, 8)
                updateTxtHeader()
            End If

            For ptr0 = 0 To 5
                dataBlockCache(ptr0) = ""
            Next ptr0
            ' dataBlock is kept only for in-memory format 5 and for job 5.
            If fnPtr(fileChannel, 3) <> 5 And theJob <> 5 Then dataBlock = ""

            ' For job 4, processedLineCnt holds the deleted lines and fnPtr(fileChannel, 7) the
            ' kept ones.
            If (theJob = 4) Then
                fileExt = CStr(processedLineCnt) & " lines were deleted.~~" & CStr(fnPtr(fileChannel, 7)) & " lines remaining."
                WfMessageBox(fileExt, vbOKOnly, jobDescription)
            End If
            ' return to text edit
            If (" 4 5 9 11 13 14 15 ".IndexOf(" " & CStr(theJob) & " ") + 1 = 0) Then
                If (fileChannel < 6) Then popFileVariables(5, False)
                allowGoToLastLine = False
                theJob = 0
                dataBlock = ""
                displayEditorPage(False, False)
            End If
        Catch ex As System.Exception
            ' Exceptions are passed to debugSub, and the code then falls through to DoneFile, so
            ' the busy flags are still released.
            debugSub(ex)
        End Try
' Every GoTo DoneFile and the normal end meet here. The flags are cleared and the status bar shows
' the label with ": done" added once, so "Copy lines" becomes "Copy lines: done".
DoneFile:
        suspendDisplay = False : isGridKeyDown = False : vbBusy = False : blockEvents = False
        isGridBusy = False 'release permission to rebuild lineCounter and the datagrid object
        If jobDescription.IndexOf(": done") + 1 = 0 Then
            fileExt = jobDescription & ": done"
        Else
            fileExt = jobDescription
        End If
        ToolStripStatusLabel1.Text = fileExt
        theJob = 0
        vbBusy = False
    End Sub


#End Region


End Class
