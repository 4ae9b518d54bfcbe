' Implements file-wide editing tools on the editor form. These are a block-by-block replace pass
' over the open file, header checking and rebuilding before output is assembled in a
' StringBuilder, a per-block filter test, entity escaping, EOL conversion, and shifting one
' tab-separated column of rows up or down. All of them share form-level state indexed by
' fileChannel: flObject block pointers, dataBlock as the current text, fnPtr settings, the find
' options, and the busy and progress flags. wfsReplace reads blocks with readBinaryText, passes
' matching lines to doReplacement and updateInWFS, and posts whatever builds up in entriesToAdd
' through postCommandWFR. refreshPageKeepVariables and shiftCellUpDown wrap their work in
' pushFileVariables/popFileVariables so the caller's view is restored afterwards.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Diagnostics.Process
Imports System.Math
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs a replace pass over the whole open file. Each block is split on w13 into lines. Lines
    ''' that FoundText matches are parsed by lineStatusAndSplit, replaced (after confirmation, if
    ''' needed) with doReplacement, and written back with updateInWFS. A summary message ends the
    ''' pass, and vbBusy is cleared.
    ''' </summary>
    Public Sub wfsReplace()
        Dim lnCurrentPointer As Integer
        Dim lineLen As Integer
        Dim lnTextPos As Integer
        Dim lineStrings() As String
        Dim nth As Integer
        Dim line As String = ""
        Dim lstBlock As String = ""
        Dim ss As Integer
        Dim fftc As String = ""
        Dim fr As Boolean
        Dim cm As StringComparison
        Dim prevPointer As Integer
        ' Reading starts at offset zero with no collected entries. findReplaceAll starts False, so
        ' selected lines are confirmed one by one until it becomes True.
        entriesToAdd = ""
        flObject(fileChannel).bBlockPointer = 0
        findReplaceAll = False
        processFailedOrCancelled = False
        Dim lnListPtr As Long
        If flObject(fileChannel).bFileLenChars < 1 Then
            Exit Sub
        End If
        lastPageDisplayed = False
        If replaceRegex(fileChannel) Then
            setupRegex()
        End If
        ' The current find text, case mode, whole-word flag and replace index are saved here and
        ' restored after the loop. During the pass the search uses FR_FindText, ignores case and
        ' does no whole-word matching.
        fftc = findText(fileChannel)
        findText(fileChannel) = FR_FindText(fileChannel)
        cm = findCase(fileChannel)
        findCase(fileChannel) = StringComparison.OrdinalIgnoreCase
        fr = findWW(fileChannel)
        findWW(fileChannel) = False
        ss = doReplaceIdx(fileChannel)
        doReplaceIdx(fileChannel) = doReplaceIdx(fileChannel)
        ' A replace index of zero is treated as 99 for the duration of the pass.
        If doReplaceIdx(fileChannel) = 0 Then
            doReplaceIdx(fileChannel) = 99
        End If
        Do
            ' lstBlock keeps an unmodified copy of the block for the UTF-8 offset correction
            ' below. lnListPtr holds the block's starting offset.
            readBinaryText(flObject(fileChannel).bBlockPointer, True)
            lstBlock = dataBlock
            lnListPtr = flObject(fileChannel).bBlockPointer
            ' The pointer advances by the block length less 4, so consecutive blocks overlap by
            ' four characters. For example, a 1000-character block read at 0 moves the pointer to
            ' 996.
            flObject(fileChannel).bBlockPointer += dataBlock.Length - 4
            If dataBlock.Length < 8 Then
                Exit Do
            End If
            ' Testing the whole block first avoids splitting blocks that contain no hit.
            If FoundText(dataBlock, 1, False) > 0 Then
                lineStrings = dataBlock.Split(w13)
                lnTextPos = 0
                For nth = 0 To lineStrings.Length - 1
                    ' lnTextPos sums line lengths, without the separators, and is used only for
                    ' the progress position.
                    lnTextPos = lnTextPos + lineStrings(nth).Length
                    If FoundText(lineStrings(nth), 1, False) > 0 Then
                        If lineStrings(nth).IndexOf(w10) > -1 Then
                            ' Splitting on CR leaves the LF of a CRLF at the start of the next
                            ' line, so it is removed here.
                            lineStrings(nth) = wReplace(lineStrings(nth), w10, "", 0, 0, 0)
                        End If
                        thisEntry = lineStrings(nth)
                        lineLen = lineStatusAndSplit(thisEntry, True)
                        ' This is the entry's 1-based position in the block. The span is then
                        ' overwritten in dataBlock, so a repeated identical entry later in the
                        ' block is located at its own position.
                        lnCurrentPointer = dataBlock.IndexOf(thisEntry) + 1
                        If lnCurrentPointer > 0 Then
                            writeToString(dataBlock, lnCurrentPointer, thisEntry.Length, "     ")
                        End If
                        ' With bUnicode 3, the extra byte count of the text before the entry,
                        ' measured on the unmodified lstBlock, is added. This makes thisLinePtr a
                        ' byte offset rather than a character index.
                        If flObject(fileChannel).bUnicode = 3 Then
                            prevPointer = lnCurrentPointer
                            lnCurrentPointer = prevPointer + diffUTF16toUTF8(wMid(lstBlock, 1, lnCurrentPointer))
                        End If
                        ' The absolute pointer is the block start plus the 1-based position minus
                        ' 1.
                        thisLinePtr = lnListPtr + lnCurrentPointer - 1
                        If lineLen <> 1 Then
                            thisLineIsSelected = False
                        End If
                        ' While findReplaceAll is False, each candidate is previewed with
                        ' doReplacement(True, ...) and shown in the confirm form. A return of 7
                        ' skips the line, and 2 skips it and also cancels the whole pass.
                        If lineLen = 1 And findReplaceAll = False And _
                            thisLineIsSelected Then
                            If doReplacement(True, foundFindText, foundReplacedText) Then
                                showFilterTest("confirm")
                                If busformReturn = 7 Then
                                    thisLineIsSelected = False
                                End If
                                If busformReturn = 2 Then
                                    thisLineIsSelected = False
                                    processFailedOrCancelled = True
                                End If
                            Else
                                thisLineIsSelected = False
                            End If
                            ' If vbBusy has become False, the "!quit?" marker in line ends the For
                            ' loop here and the Do loop after it.
                            If vbBusy = False Then
                                line = "!quit?"
                                Exit For
                            End If
                        End If
                        If thisLineIsSelected Then
                            doReplacement(False, "", "")
                            If vbBusy = False Then
                                line = "!quit?"
                                Exit For
                            End If

                            ' The write-back is skipped when the edited entry sits at position 1.
                            ' That position is checked in the original line and then rechecked
                            ' against the trimmed line.
                            line = thisEntry.Trim(allWhite)
                            lnCurrentPointer = lineStrings(nth).IndexOf(line) + 1
                            If lnCurrentPointer = 1 Then
                                line = lineStrings(nth).Trim(allWhite)
                                lnCurrentPointer = line.IndexOf(thisEntry) + 1
                            End If
                            If lnCurrentPointer <> 1 Then
                                updateInWFS(lineStrings(nth), thisEntry, False)
                                If findReplaceAll Then
                                    ' In replace-all mode, each write is followed by a 100 ms
                                    ' pause.
                                    waitMilliSeconds(100, False)
                                End If
                            End If
                        End If
                    End If
                    If processFailedOrCancelled = True Then
                        Exit For
                    End If
                Next
            End If
            If line = "!quit?" Then
                Exit Do
            End If
            If progressBarShown Then
                If flObject(fileChannel).bFileLenChars > 0 Then
                    ' The percentage is (block start + text consumed) / file length × 100, stored
                    ' as an Integer. For example, 250,000 of 1,000,000 characters gives 25.
                    lnCurrentPointer = (lnListPtr + lnTextPos) / flObject(fileChannel).bFileLenChars * 100
                Else
                    lnCurrentPointer = 0
                End If
                line = "Pointer: " & String.Format("{0:###,##0}", lnListPtr + lnTextPos) _
                    & "       " & lnCurrentPointer & "%"
                refreshProgressBar(lnCurrentPointer, line)
            End If
            If processFailedOrCancelled Or lastPageDisplayed Then
                Exit Do
            End If
            ' If the next block would run past the file's end, the pass is marked as on its last
            ' page. That block is still processed, and the check above then ends the loop.
            If (flObject(fileChannel).bBlockPointer + fileBlockSize) >
                flObject(fileChannel).bFileLenChars Then
                lastPageDisplayed = True
            End If
            ' Entries are flushed once they exceed 24,000 characters. The command is 52 when
            ' fnPtr(fileChannel, 6) is nonzero and 10 otherwise, followed by a one-second pause.
            If entriesToAdd.Length > 24000 Then
                If fnPtr(fileChannel, 6) <> 0 Then
                    lnCurrentPointer = 52
                Else
                    lnCurrentPointer = 10
                End If
                line = postCommandWFR(lnCurrentPointer, entriesToAdd)
                entriesToAdd = ""
                waitMilliSeconds(1000, False)
            End If
        Loop While dataBlock.Length >= 20 OrElse dataBlock.IndexOf("not connected", 0, _
            StringComparison.OrdinalIgnoreCase) <= -1

        ' The loop condition stops only when a block of under 20 characters contains "not
        ' connected"; every other exit goes through the Exit Do checks. From here the saved find
        ' settings are restored.
        findText(fileChannel) = fftc
        findWW(fileChannel) = fr
        findCase(fileChannel) = cm
        doReplaceIdx(fileChannel) = ss
        ' Any remaining entries are posted with the same command choice as the in-loop flush.
        If entriesToAdd.Length > 0 Then
            If fnPtr(fileChannel, 6) <> 0 Then
                lnCurrentPointer = 52
            Else
                lnCurrentPointer = 10
            End If
            line = postCommandWFR(lnCurrentPointer, entriesToAdd)
            entriesToAdd = ""
        End If
        If busFormShown Then
            busFormClose()
        End If
        If progressBarShown Then
            closeForm(progressBar)
            progressBarShown = False
        End If
        lastPageDisplayed = False
        line = replacementsMade & " replacements were made."
        If processFailedOrCancelled Then
            line = line & "~~The process was interrupted."
        End If
        WfMessageBox(line, 0, "+Tools")
        vbBusy = False
    End Sub

    ''' <summary>
    ''' Redraws the current page, or searches within it when textToFind is non-empty. dataBlock and
    ''' fnPtr(fileChannel, 9) are saved alongside pushFileVariables slot 5, so the caller's block
    ''' and position survive the redraw.
    ''' </summary>
    Public Sub refreshPageKeepVariables(textToFind As String)
        pushFileVariables(5, False)
        Dim ln As String = dataBlock
        Dim ptr As Integer = fnPtr(fileChannel, 9)
        allowGoToLastLine = False
        If textToFind.Length > 0 Then
            findTextInPage(textToFind)
        Else
            displayEditorPage(False, True)
        End If

        ResultsGrid.Refresh()
        popFileVariables(5, False)
        ' These two are restored after popFileVariables, because the display and search calls can
        ' overwrite them.
        dataBlock = ln
        fnPtr(fileChannel, 9) = ptr
    End Sub

    ''' <summary>
    ''' Returns True when the file does not exist or the user answers OK (1) to overwriting it. It
    ''' returns False on Cancel. fileName is not modified.
    ''' </summary>
    Public Function warnIfFileExistsProceed(ByRef fileName As String) As Boolean
        If fileExists(fileName, False) Then
            If WfMessageBox(fileName & "~~already exists." & _
            "~~Click ""OK"" to overwrite it and proceed, ""Cancel"" to cancel " & _
            "this operation.", 1, "+Tools") = 1 Then
                warnIfFileExistsProceed = True
            Else
                warnIfFileExistsProceed = False
            End If
        Else
            warnIfFileExistsProceed = True
        End If
    End Function

    ''' <summary>
    ''' Takes the text before the first start tag in dataBlock as the header and validates it. If it
    ''' is invalid, a new one is built with makeTBXheader, makeTMXheader or makeTXTheader. strBuild1
    ''' is then started with the header plus the file's EOL. fnPtr(fileChannel, 9) holds the
    ''' header's end position and is reset to 1 when a header is rebuilt.
    ''' </summary>
    Public Function addHeaderToStringBuilder() As Boolean
        Dim header As String = ""
        Dim invalidHeader As Boolean = False
        fnPtr(fileChannel, 9) = posStartTag(dataBlock, 1)
        ' A first start tag at position 1, or none at all, means there is no header text.
        If fnPtr(fileChannel, 9) < 2 Then
            invalidHeader = True
        Else
            header = wMid(dataBlock, 1, fnPtr(fileChannel, 9) - 1)
            trimWhiteSpaces(header, "", 0)
        End If
        If fnPtr(fileChannel, 5) > 0 Then
            If flObject(fileChannel).bSourceLang.Length < 1 Or _
                flObject(fileChannel).bTargetLang.Length < 1 Then
                invalidHeader = True
            End If
            ' A markup header needs both language codes plus <tmx and <header (a TBX: <text and its
            ' tbxHeader or martifHeader) and <body. Jobs 5 and 13 skip the prompt, and Cancel is
            ' the only path that returns False.
            If invalidHeader Or header.IndexOf("<body", 0, _
                StringComparison.OrdinalIgnoreCase) + 1 = 0 Or _
                header.IndexOf(If(fnPtr(fileChannel, 6) <> 0, "<text", "<tmx"), 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Or _
                header.IndexOf(If(fnPtr(fileChannel, 6) <> 0, "Header", "<header"), 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                invalidHeader = True
                If theJob <> 5 And _
                    theJob <> 13 Then
                    If WfMessageBox("Invalid header!." & "~~" & _
                            "The header can be rebuilt if you provide language codes." _
                            & "~~" & """OK"" to proceed, ""Cancel"" to cancel.", 1, "+Tools") <> 1 Then
                        Return False
                    End If
                    getLanguages()
                End If
            End If
        Else
            ' Without markup (fnPtr 5 is zero), a header counts as valid only if it contains a tab
            ' followed by % or !. Job 3 with reorganizeReverseFile always rebuilds it.
            If header.IndexOf(w09 + "%", 0) = -1 And _
            header.IndexOf(w09 + "!", 0) = -1 Then
                invalidHeader = True
            End If
            If theJob = 3 And reorganizeReverseFile Then
                invalidHeader = True
            End If
        End If
        ' When fnPtr(fileChannel, 3) is 5, the existing header is kept even if it is invalid.
        If invalidHeader And fnPtr(fileChannel, 3) <> 5 Then
            If fnPtr(fileChannel, 5) <> 0 Then
                If fnPtr(fileChannel, 6) <> 0 Then
                    header = makeTBXheader()
                Else
                    header = makeTMXheader()
                End If
            Else
                header = makeTXTheader()
            End If
            fnPtr(fileChannel, 9) = 1
        End If
        trimWhiteSpaces(header, "", 0)
        ' A header of 10 characters or fewer leaves strBuild1 unchanged, but the function still
        ' returns True.
        If header.Length > 10 Then
            strBuild1 = New System.Text.StringBuilder(header & fileEOL(fileChannel))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Decides whether dataBlock contains a filter hit and caches the answer per block pointer. On
    ''' a hit, filterPointerBlock is moved back to the start tag before the hit, clamped to at least
    ''' 1.
    ''' </summary>
    Public Function dataBlockPassesFilter() As Boolean
        Dim ri As Integer
        Dim nth As Integer = 1
        ' A FilterIsApplied value of 1 passes every block.
        If FilterIsApplied(fileChannel) = 1 Then
            lastFilterFound = True
            Return lastFilterFound
        End If
        ' For a repeated nonzero block pointer, the cached result is returned. Block 0 is always
        ' evaluated again.
        If lastFilterInspectedBlock = flObject(fileChannel).bBlockPointer _
            AndAlso lastFilterInspectedBlock > 0 Then
            Return lastFilterFound
        End If

        lastFilterInspectedBlock = flObject(fileChannel).bBlockPointer
        ' Any nonzero filter operator passes the block without a text test.
        If filterOperator(fileChannel) > 0 Then
            lastFilterFound = True
            Return True
        End If
        Select Case typeOfFilter(fileChannel)
            Case 1
                nth = filterPointerBlock
                If foundFilter(dataBlock, nth, True) Then
                    ri = posRevStartTag(dataBlock, filterFoundPointer)
                    If ri < 1 Then ri = 1
                    filterPointerBlock = ri
                    lastFilterFound = True
                    Return True
                End If
            Case 2
                ' The conc word list is built only while it is Nothing, by splitting on spaces. A
                ' leading quote or the exact flag makes the whole string a single entry.
                If conc Is Nothing Then
                    conc = findConc(fileChannel).Split(" "c)
                    If conc(0).Length < 1 And findConc(fileChannel).IndexOf(" ") + 1 = 0 Then
                        conc(0) = findConc(fileChannel)
                    End If
                    If findConc(fileChannel).IndexOf(w34) + 1 = 1 _
                        Or findConcExact(fileChannel) Then
                        If conc.Length < 1 Then
                            ReDim conc(0)
                        End If
                        conc(0) = findConc(fileChannel)
                    End If
                End If
                ' Words are matched as loose stems. Words longer than 7 characters drop their last
                ' 3, words of 4 to 7 drop their last 1, and shorter words match whole. For
                ' example, "translations" searches "translati" and "files" searches "file". The
                ' scan stops at the first empty word.
                For z As Integer = 0 To conc.Length - 1
                    If conc(z).Length < 1 Then
                        Exit For
                    ElseIf conc(z).Length > 7 Then
                        ri = dataBlock.IndexOf(wMid(conc(z), 1, conc(z).Length - 3), nth - 1,
                                                   StringComparison.OrdinalIgnoreCase) + 1
                    ElseIf conc(z).Length > 3 Then
                        ri = dataBlock.IndexOf(wMid(conc(z), 1, conc(z).Length - 1), nth - 1,
                                                   StringComparison.OrdinalIgnoreCase) + 1
                    Else
                        ri = dataBlock.IndexOf(conc(z), nth - 1,
                                               StringComparison.OrdinalIgnoreCase) + 1
                    End If
                    If ri > 0 Then
                        ri = posRevStartTag(dataBlock, ri)
                        If ri < 1 Then ri = 1
                        filterPointerBlock = ri
                        lastFilterFound = True
                        Return True
                    End If
                Next
                lastFilterFound = True
                filterPointerBlock = -1
        End Select

        lastFilterFound = False
        Return False
    End Function

    Public Sub checkUnescaped(ByRef theText As String)
        ' ListReplace takes pairs written as "from:to" separated by commas, here escaping &, > and
        ' < into entities.
        ListReplace(theText, "&:&amp;,>:&gt;,<:&lt;", 0)
        ' This second pass runs only when "&&" appears and turns &&amp;, &&gt; and &&lt; back into
        ' single entities.
        If theText.IndexOf("&&") > -1 Then
            ListReplace(theText, "&&amp;:&amp;,&&gt;:&gt;,&&lt;:&lt;", 0)
        End If
    End Sub

    ''' <summary>
    ''' Encodes lnPtr as two characters: low = lnPtr Mod 65501 + 33 and high = lnPtr \ 65501 + 33.
    ''' For example, 70000 gives low 4532 and high 34. The low character is searched for in
    ''' singleBlockPtr. A match counts only if strBuildFilter has the high character just before it
    ''' and w04 before that; the match's index is then returned, otherwise 0. Matches at index 2 or
    ''' below are never accepted.
    ''' </summary>
    Public Function isSelectedPtr(lnPtr As Long) As Integer
        Dim ri As Integer = lnPtr Mod 65501 + 33
        Dim nth As Integer = singleBlockPtr.IndexOf(Convert.ToChar(ri))
        Do While nth > 2
            ri = lnPtr \ 65501 + 33
            If strBuildFilter(nth - 1) = Convert.ToChar(ri).ToString _
                AndAlso strBuildFilter(nth - 2) = w04 Then
                isSelectedPtr = nth
                Exit Function
            Else
                ri = lnPtr Mod 65501 + 33
                nth = singleBlockPtr.IndexOf(Convert.ToChar(ri), nth + 1)
            End If
        Loop
        isSelectedPtr = 0
    End Function

    ''' <summary>
    ''' When the two files' EOLs differ, every CR and LF becomes w03, a doubled marker collapses to
    ''' one, and each marker becomes the target EOL. For example, "a"+CR+LF+"b" becomes
    ''' "a"+w03+w03+"b", then "a"+w03+"b", then "a"+EOL+"b".
    ''' </summary>
    Public Sub updateEOLsInEntry(ByRef thisEntry As String, ByVal fromFn As Integer, ByVal toFn As Integer)
        If fileEOL(fromFn) <> fileEOL(toFn) Then
            thisEntry = wReplace(thisEntry, w13, w03, 0, 0, 0)
            thisEntry = wReplace(thisEntry, w10, w03, 0, 0, 0)
            thisEntry = wReplace(thisEntry, w03 & w03, w03, 0, 0, 0)
            thisEntry = wReplace(thisEntry, w03, fileEOL(toFn), 0, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Loads the whole file as lines, finds the current entry's line, cleans up spacing, and drops
    ''' rows with too few fields. It then shifts one tab-separated column by a row. With
    ''' shiftOneCell = 1, each row from the current one takes the cell of the row below. With −1,
    ''' each row from the current one down to row 1 takes the cell of the row above. The file is
    ''' then rewritten and reopened.
    ''' </summary>
    Public Sub shiftCellUpDown(shiftOneCell As Integer, isSource As Boolean)
        Dim c As Integer
        pushFileVariables(7, False)
        Dim srcPadChars As String
        Dim nth As Integer
        Dim k As Integer
        Dim line As String
        Dim pos As Integer
        goGetOneTU()

        ' Files longer than 1,000,000,000 characters are refused before the file is read into
        ' memory.
        If flObject(fileChannel).bFileLenChars > 1000000000 Then
            WfMessageBox("Sorry, file too large for this operation.", 0, "+Tools")
            popFileVariables(7, False)
            Exit Sub
        End If

        closeBinaryFile()
        readFileIntoString(fileName(fileChannel, 0), dataBlock, "")
        zg = dataBlock.Split(w10)

        ' Line lengths plus one are accumulated until the entry's recorded offset minus 1 is
        ' reached. The first line after that which contains thisEntry is the target. Row 0 or no
        ' match aborts.
        Dim offsetBytes As Integer = CInt(linePtr(fnPtr(fileChannel, 0), 0))
        Dim currentOffset As Long
        For nth = 0 To zg.Length - 1
            currentOffset += zg(nth).Length + 1
            If currentOffset >= offsetBytes - 1 Then
                If zg(nth).IndexOf(thisEntry) > -1 Then
                    Exit For
                End If
            End If
        Next
        If nth < 1 Or nth >= zg.Length Then
            WfMessageBox("Line not found!", 0, "+Tools")
            OpenAnyFile()
            popFileVariables(7, False)
            displayEditorPage(True, False)
            Exit Sub
        End If
        If zg(nth).Length >= 3 Then
            srcPadChars = wMid(zg(nth), 1, 2)
            ' Two invisible characters temporarily replace the row's first two characters. They
            ' act as a marker so the row can be found again after the cleanup removes rows, and
            ' the original characters are restored further down.
            writeToString(zg(nth), 1, 2, ChrW(&H200A) & ChrW(&H200F))
            If fnPtr(fileChannel, 6) = 1 Then
                If isSource Then
                    pos = 0
                Else
                    pos = 1
                End If
            ElseIf isSource Then
                pos = 4
            Else
                pos = 6
            End If

            dataBlock = joinArray(zg, w10)
            If dataBlock.IndexOf("  ") > -1 Then
                StripMultipleSpaces(dataBlock)
            End If
            listReplaceSpecial(dataBlock, " ^009:^009,^009 :^009,^011 :^011, ^011:^011,^013 :^013, ^013:^013,^009^009^009:^009", 0)
            trimWhiteSpaces(dataBlock, "", 0)
            zg = dataBlock.Split(w10)
            ' offsetBytes is reused as a minimum trimmed length of (pos + 1) × 2, for example 10
            ' when pos is 4. Rows shorter than this, or with fewer than 6 fields (markup) or 3
            ' fields (text), are blanked. Row 0 is never checked.
            offsetBytes = (pos + 1) * 2
            For k = 1 To zg.Length - 1
                srcWords = zg(k).Split(cTab)
                If fnPtr(fileChannel, 6) <> 0 Then
                    If srcWords.Length < 6 Then
                        zg(k) = ""
                    End If
                ElseIf srcWords.Length < 3 Then
                    zg(k) = ""
                End If
                If zg(k).Length > 0 Then
                    line = zg(k)
                    trimWhiteSpaces(line, "", 0)
                    If line.Length < offsetBytes Then
                        zg(k) = ""
                    End If
                End If
            Next
            dataBlock = joinArray(zg, w10)
            ' These calls collapse the runs of empty lines left by the blanked rows.
            ReplaceIfFound(dataBlock, w1310 & w1310 & w1310, w1310, 0)
            ReplaceIfFound(dataBlock, w1310 & w1310, w1310, 0)
            ReplaceIfFound(dataBlock, w10 & w10 & w10, w10, 0)
            ReplaceIfFound(dataBlock, w10 & w10, w10, 0)
            trimWhiteSpaces(dataBlock, "", 0)
            zg = dataBlock.Split(w10)
            For nth = 0 To zg.Length - 1
                If zg(nth).IndexOf(ChrW(&H200A) & ChrW(&H200F)) > -1 Then
                    writeToString(zg(nth), 1, 2, srcPadChars)
                    Exit For
                End If
            Next
            If nth < 1 Or nth >= zg.Length Then
                WfMessageBox("Line not found!", 0, "+Tools")
                OpenAnyFile()
                popFileVariables(7, False)
                displayEditorPage(True, False)
                Exit Sub
            End If
            ' c is the last row the loop writes to: the second-to-last row when moving up, row 1
            ' when moving down.
            If shiftOneCell = 1 Then
                c = zg.Length - 2
            Else
                c = 1
            End If
            For k = nth To c Step shiftOneCell
                zh = zg(k + shiftOneCell).Split(cTab)
                srcWords = zg(k).Split(cTab)
                If zh.Length > pos And srcWords.Length > pos Then
                    srcWords(pos) = zh(pos)
                    zg(k) = joinArray(srcWords, w09)
                End If
            Next
            ' After the loop, k is one step beyond c: the last row when moving up, row 0 when
            ' moving down. That row's cell is emptied.
            srcWords = zg(k).Split(cTab)
            If srcWords.Length > pos Then
                srcWords(pos) = ""
                zg(k) = joinArray(srcWords, w09)
            End If
            dataBlock = joinArray(zg, w10) & w1310
            writeStringIntoFile(fileName(fileChannel, 0), dataBlock)

            ' Clearing the six cached blocks makes the reopened file be read fresh from the
            ' rewritten text.
            For nth = 0 To 5
                dataBlockCache(nth) = ""
            Next
            dataBlock = ""

            OpenAnyFile()
            popFileVariables(7, False)
            displayEditorPage(True, False)
        Else
            ' A target line shorter than 3 characters is left unchanged, and the file is simply
            ' reopened.
            OpenAnyFile()
            popFileVariables(7, False)
            displayEditorPage(True, False)
        End If
    End Sub

    ''' <summary>
    ''' Shows the progress bar if it is not already shown, then resets theJob, modelessFormRunning
    ''' and the busy and progress-bar flags.
    ''' </summary>
    Public Sub processEntireFile(jobDescription As String)
        If Not progressBarShown Then
            showProgressBar(jobDescription)
        End If
        theJob = 0
        modelessFormRunning = 0
        busFormShown = False
        progressBarShown = False
    End Sub

End Class
