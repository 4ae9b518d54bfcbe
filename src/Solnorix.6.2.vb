Option Strict Off
Option Explicit On
Imports System.Text


Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region "Replace"

    Public Sub wfsReplace()

        Dim lenInStrings As Integer
        Dim izl As Integer
        Dim dlen As Integer
        Dim aTagSplit() As String
        Dim ptr As Integer
        Dim wtmp As String = ""
        Dim IDptr As String = ""
        Dim iPtr As Long = 0
        Dim findTxtSave As Integer
        Dim replaceTextBck As String = ""

        entriesToAdd = ""
        flObject(fileChannel).bBlockPointer = 0
        findReplaceAll = False
        processFailedOrCancelled = False

        'Check if the file has text
        If flObject(fileChannel).bFileLenChars < 1 Then Exit Sub
        lastPageDisplayed = False

        'setup regex if regex is to be used for this file type
        If replaceRegex(fileChannel) Then
            setupRegex()
        End If

        'setup replacement defaults
        'save the find text
        replaceTextBck = findText(fileChannel)
        ' Find text, case and whole-word settings are overridden for this run and put back after
        ' the loop. Case-insensitive, non-word-wise matching is forced.
        findText(fileChannel) = FR_FindText(fileChannel)
        'save the case preference and turn off case
        Dim replaceCaseBck As StringComparison = findCase(fileChannel)
        findCase(fileChannel) = StringComparison.OrdinalIgnoreCase
        'save the word wise and turn it off
        Dim replaceWWBck As Boolean = findWW(fileChannel)
        findWW(fileChannel) = False

        'find and replace column replacement adjustment to Idx variable
        findTxtSave = doReplaceIdx(fileChannel)
        doReplaceIdx(fileChannel) = doReplaceIdx(fileChannel)
        ' The value 99 is what doReplacement treats as whole-entry (source only) replacement. The
        ' original index is restored after the loop.
        If doReplaceIdx(fileChannel) = 0 Then doReplaceIdx(fileChannel) = 99

        Do
            REM read one data block from original file
            Call readBinaryText(FlObject(fileChannel).bBlockPointer, True)

            IDptr = dataBlock
            iPtr = FlObject(fileChannel).bBlockPointer
            ' The next read starts 4 characters before the end of this block, so consecutive
            ' blocks overlap.
            FlObject(fileChannel).bBlockPointer = FlObject(fileChannel).bBlockPointer + (dataBlock.Length - 4)

            REM exit if the file has less than 8 chars (done)
            If (dataBlock.Length < 8) Then Exit Do
            If FoundText(dataBlock, 1, False) > 0 Then
                REM here we load lines from data Block
                aTagSplit = dataBlock.Split(w13)
                lenInStrings = 0
                For izl = 0 To aTagSplit.Length - 1
                    REM length of the block so far without line
                    lenInStrings = lenInStrings + aTagSplit(izl).Length
                    REM if we have a found text line then...
                    If (FoundText(aTagSplit(izl), 1, False) > 0) Then
                        REM procecess lines in the block that have search strings
                        If aTagSplit(izl).IndexOf(w10) > -1 Then aTagSplit(izl) = wReplace(aTagSplit(izl), w10, "", 0, 0, 0)
                        thisEntry = aTagSplit(izl)
                        Dim vv As Integer = lineStatusAndSplit(thisEntry, True) 'make thisentry valid
                        ' ptr is 1-based; 0 means the entry was not found. The matched text is
                        ' then overwritten in dataBlock so that a later identical line is located
                        ' at its own offset instead of this one.
                        ptr = dataBlock.IndexOf(thisEntry) + 1
                        If ptr > 0 Then writeToString(dataBlock, ptr, thisEntry.Length, "     ")
                        ' For bUnicode = 3 the offset is adjusted by the difference between the
                        ' character count and the UTF-8 length of the text before it.
                        If FlObject(fileChannel).bUnicode = 3 Then ptr = ptr + diffUTF16toUTF8(wMid(IDptr, 1, ptr))
                        ' Absolute position of the line: block start plus the 1-based offset
                        ' within the block.
                        thisLinePtr = iPtr + ptr - 1
                        If vv <> 1 Then thisLineIsSelected = False
                        ' The confirm dialog is shown only for valid, selected lines when
                        ' replace-all is off. A return of 7 skips this line; 2 cancels the whole
                        ' run.
                        If vv = 1 And Not findReplaceAll And thisLineIsSelected Then
                            REM if we have text to replace and the line is selected and not find and replace all
                            If doReplacement(True, foundFindText, foundReplacedText) Then
                                showFilterTest("confirm")
                                If busformReturn = 7 Then thisLineIsSelected = False 'to skip this line
                                If busformReturn = 2 Then
                                    thisLineIsSelected = False
                                    processFailedOrCancelled = True    ' to break out of the entire Loop
                                End If
                            Else
                                thisLineIsSelected = False
                            End If
                            'user hit X to get out of the process
                            If vbBusy = False Then
                                ' doReplacement sets vbBusy True on entry and False when it
                                ' throws, so False here means the dialog was closed or the
                                ' replacement failed. The "!quit?" sentinel must be tested before
                                ' wtmp is reused for the progress text.
                                wtmp = "!quit?"
                                Exit For
                            End If
                        End If
                        'if we have replacement and row is select, then go wfsUpdate the row and save to strings
                        If thisLineIsSelected Then
                            doReplacement(False, "", "")
                            If Not vbBusy Then
                                REM if the user hit cancel button
                                wtmp = "!quit?"
                                Exit For
                            End If
                            wtmp = thisEntry.Trim(allWhite)
                            dlen = aTagSplit(izl).IndexOf(wtmp) + 1
                            If dlen = 1 Then
                                wtmp = aTagSplit(izl).Trim(allWhite)
                                dlen = wtmp.IndexOf(thisEntry) + 1
                            End If
                            'If replacement in view, prepare for replacement and replace
                            If dlen <> 1 Then
                                updateInWFS(aTagSplit(izl), thisEntry, False)
                                If findReplaceAll Then waitMilliSeconds(100, False)
                                'end of go updated wfsUpdate
                            End If
                        End If
                    End If
                    If processFailedOrCancelled Then Exit For
                Next 'izl
            End If

            'hit cancel button and plusForm is not busy
            If wtmp = "!quit?" Then Exit Do

            'show progress if visible
            If progressBarShown Then
                If FlObject(fileChannel).bFileLenChars > 0 Then
                    ' Percent done is the block start plus the characters split so far, over the
                    ' file length. For example, (50,000 + 10,000) / 200,000 gives 30.
                    dlen = CInt((iPtr + lenInStrings) / FlObject(fileChannel).bFileLenChars * 100)
                Else
                    dlen = 0
                End If
                wtmp = "Pointer: " & String.Format("{0:###,##0}", iPtr + lenInStrings) & "       " & CStr(dlen) & "%"
                Call refreshProgressBar(dlen, wtmp)
            End If

            REM look for any error, cancel or last page, then exit
            If processFailedOrCancelled Or lastPageDisplayed Then Exit Do

            REM see if end of file reached, if yes display the partial page
            If FlObject(fileChannel).bBlockPointer + fileBlockSize > FlObject(fileChannel).bFileLenChars Then _
            lastPageDisplayed = True

            'buildup a string of lines and write to WFSS for rebuilding the file.
            If entriesToAdd.Length > 24000 Then
                ' Collected entries are posted in batches once they pass 24,000 characters,
                ' followed by a 1-second wait. The command code depends on fnPtr(fileChannel, 6).
                If fnPtr(fileChannel, 6) <> 0 Then
                    dlen = 52
                Else
                    dlen = 10
                End If
                wtmp = postCommandWFR(dlen, entriesToAdd) 'processFunction
                entriesToAdd = ""
                waitMilliSeconds(1000, False)
            End If

            'Catch and handle disconnect or error states
            If dataBlock.Length < 20 Then
                ' A short block reporting "not connected" ends the run.
                If dataBlock.IndexOf("not connected", 0, StringComparison.OrdinalIgnoreCase) > -1 Then Exit Do
            End If

        Loop

        ' Every exit from the loop reaches this point, so the overridden settings are always
        ' restored and leftover entries are always posted.
        findText(fileChannel) = replaceTextBck
        findWW(fileChannel) = replaceWWBck
        findCase(fileChannel) = replaceCaseBck
        doReplaceIdx(fileChannel) = findTxtSave

        If entriesToAdd.Length > 0 Then
            If fnPtr(fileChannel, 6) <> 0 Then
                dlen = 52
            Else
                dlen = 10
            End If
            wtmp = postCommandWFR(dlen, entriesToAdd) 'processFunction
            entriesToAdd = ""
        End If

        If busFormShown Then busFormClose()
        If progressBarShown Then
            closeForm(My.Forms.progressBar)
            progressBarShown = False
        End If

        lastPageDisplayed = False
        wtmp = replacementsMade & " replacements were made."
        If processFailedOrCancelled Then wtmp = wtmp & "~~The process was interrupted."

        WfMessageBox(wtmp, MsgBoxStyle.OkOnly, "+Tools")
        vbBusy = False

    End Sub 'end of find and replace
#End Region

    Public Sub refreshPageKeepVariables(textToFind As String)
        Dim mypFilePtr As Integer
        pushFileVariables(5, False)
        ' Displaying a page overwrites dataBlock and fnPtr(fileChannel, 9), so both are saved here
        ' and restored after the pop.
        Dim savedDataBlock As String = dataBlock
        mypFilePtr = fnPtr(fileChannel, 9)
        allowGoToLastLine = False
        If textToFind.Length > 0 Then
            findTextInPage(textToFind)
        Else
            displayEditorPage(False, True)
        End If
        DGV.Refresh()
        popFileVariables(5, False)
        dataBlock = savedDataBlock
        fnPtr(fileChannel, 9) = mypFilePtr
    End Sub

    ''' <summary>
    ''' Returns True when the file does not exist or the user confirms overwriting it.
    ''' </summary>
    Public Function warnIfFileExistsProceed(ByRef fileName As String) As Boolean

        If fileExists(fileName, False) Then
            Dim fTmp As String
            fTmp = fileName & "~~already exists.~~Click ""OK"" to overwrite it and proceed, ""Cancel"" to cancel this operation."
            If WfMessageBox(fTmp, MsgBoxStyle.OkCancel, "+Tools") = DialogResult.OK Then
                warnIfFileExistsProceed = True
            Else
                warnIfFileExistsProceed = False
            End If
        Else
            warnIfFileExistsProceed = True
        End If

    End Function

    Public Function addHeaderToStringBuilder() As Boolean

        Dim tmpS As String = ""
        Dim headerMissing As Boolean = False

        'detect if header missing, evaluate if provided header is ok, if not, make one we can use for this job
        fnPtr(fileChannel, 9) = posStartTag(dataBlock, 1)

        ' A first tag at position 1, or none found, means there is no text before the data, so the
        ' header counts as missing.
        If fnPtr(fileChannel, 9) < 2 Then
            headerMissing = True

        Else
            'assumes fnPtr(fileChannel,9) is a valid pointer to the first char of the line with the 1st tag
            tmpS = wMid(dataBlock, 1, fnPtr(fileChannel, 9) - 1)
            trimWhiteSpaces(tmpS, "", 0)

        End If

        'makes "standard" xml header for testing
        If fnPtr(fileChannel, 5) > 0 Then
            'get langCodes
            If FlObject(fileChannel).bSourceLang.Length < 1 Or FlObject(fileChannel).bTargetLang.Length < 1 Then headerMissing = True
            ' An XML header needs both language codes and <tmx, <header and <body, matched
            ' case-insensitively.
            If headerMissing = True Or tmpS.IndexOf("<body", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Or tmpS.IndexOf("<tmx", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 _
            Or tmpS.IndexOf("<header", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                headerMissing = True
                ' Jobs 5 and 13 rebuild the header without asking.
                If theJob <> 5 And theJob <> 13 Then
                    If WfMessageBox("Invalid header!.~~The header can be rebuilt if you provide language codes.~~""OK"" to proceed, ""Cancel"" to cancel.", MsgBoxStyle.OkCancel, "+Tools") <> DialogResult.OK Then _
                    Return False
                    getLanguages()
                End If
            End If
        Else
            'its a txt file (type 3)
            If tmpS.IndexOf(w09 & "%", 0) = -1 And tmpS.IndexOf(w09 & "!", 0) = -1 Then headerMissing = True
            ' For text files, a header is recognized by w09 followed by % or !.
            If theJob = 3 And reorganizeReverseFile Then headerMissing = True 'always generate a new header when reorganizing 0.9.4.2
        End If

        ' When fnPtr(fileChannel, 3) = 5, no header is ever generated.
        If headerMissing And fnPtr(fileChannel, 3) <> 5 Then
            'make header
            If fnPtr(fileChannel, 5) <> 0 Then
                If fnPtr(fileChannel, 6) <> 0 Then
                    tmpS = makeTBXheader()
                Else
                    tmpS = makeTMXheader()
                End If
            Else
                'for txt files
                tmpS = makeTXTheader()
            End If
            ' After a generated header, the data is taken from the first character of the block.
            fnPtr(fileChannel, 9) = 1
        End If

        trimWhiteSpaces(tmpS, "", 0)

        ' A header of 10 characters or fewer leaves strBuild1 unchanged. False is returned only
        ' when the user cancels.
        If tmpS.Length > 10 Then
            ' Text headers are padded with cTab to 8 characters.
            If fnPtr(fileChannel, 5) = 0 Then tmpS = tmpS & w09.PadRight(7 + 1, cTab)
            strBuild1 = New StringBuilder(tmpS & fileEOL(fileChannel))
        End If
        Return True

    End Function

    ' used only in the stringBuilder functions
    Public Function dataBlockPassesFilter() As Boolean

        Dim ptr As Integer
        Dim MinimumPointer As Integer = 1

        'do we have a filter?
        If FilterIsApplied(fileChannel) = 1 Then
            lastFilterFound = True
            Return lastFilterFound
        End If

        'have we processed this one already?
        If lastFilterInspectedBlock = FlObject(fileChannel).bBlockPointer Then If lastFilterInspectedBlock > 0 Then Return lastFilterFound
        ' Results are cached per block pointer. Pointer 0 is never served from the cache.
        lastFilterInspectedBlock = FlObject(fileChannel).bBlockPointer

        'not using a filter or a conc? then must be using a filter operator
        If filterOperator(fileChannel) > 0 Then
            lastFilterFound = True
            Return True
        End If

        Select Case typeOfFilter(fileChannel)
            Case 1
                MinimumPointer = filterPointerBlock
                If foundFilter(dataBlock, MinimumPointer, True) Then
                    ' The filter position moves to the start of the tag that encloses the match,
                    ' never below 1.
                    ptr = posRevStartTag(dataBlock, filterFoundPointer)
                    If ptr < 1 Then ptr = 1
                    filterPointerBlock = ptr
                    lastFilterFound = True
                    Return True
                End If
            Case 2
                ' conc is built only while it is Nothing, so a new findConc takes effect only
                ' after conc is reset.
                If conc Is Nothing Then
                    conc = findConc(fileChannel).Split(" "c)
                    If conc(0).Length < 1 And findConc(fileChannel).IndexOf(" ") + 1 = 0 Then conc(0) = findConc(fileChannel)
                    'work with single or trailing spaces
                    If findConc(fileChannel).IndexOf(w34) + 1 = 1 Or findConcExact(fileChannel) Then
                        ' A search starting with w34, or an exact search, is kept as one term,
                        ' spaces included.
                        If conc.Length < 1 Then ReDim conc(0)
                        conc(0) = findConc(fileChannel)
                    End If
                End If

                For eCnt As Integer = 0 To conc.Length - 1
                    ' An empty term ends the scan. Consecutive spaces in findConc produce empty
                    ' terms.
                    If conc(eCnt).Length < 1 Then Exit For
                    ' Each term is matched loosely. A term longer than 7 characters drops its last
                    ' 3, a term of 4 to 7 drops its last 1, and shorter terms are used whole. For
                    ' example, "translations" is searched as "translati" and "files" as "file".
                    ' The first term found passes the block.
                    If conc(eCnt).Length > 7 Then
                        ptr = dataBlock.IndexOf(wMid(conc(eCnt), 1, conc(eCnt).Length - 3), MinimumPointer - 1,
                            StringComparison.OrdinalIgnoreCase) + 1
                    Else
                        If conc(eCnt).Length > 3 Then
                            ptr = dataBlock.IndexOf(wMid(conc(eCnt), 1, conc(eCnt).Length - 1), MinimumPointer - 1,
                                StringComparison.OrdinalIgnoreCase) + 1
                        Else
                            ptr = dataBlock.IndexOf(conc(eCnt), MinimumPointer - 1, StringComparison.OrdinalIgnoreCase) + 1
                        End If
                    End If
                    If ptr > 0 Then
                        ptr = posRevStartTag(dataBlock, ptr)
                        If ptr < 1 Then ptr = 1
                        filterPointerBlock = ptr
                        lastFilterFound = True
                        Return True
                    End If
                Next

                lastFilterFound = True
                filterPointerBlock = -1

        End Select

        ' Reached when the filter type is neither 1 nor 2, or when no term matched.
        lastFilterFound = False
        Return False

    End Function

    ' ------------------------ function assemblies -------------------------'

    Public Sub checkUnescaped(ByRef theText As String)
        'being sure of no unescaped amp" 
        ListReplace(theText, "&:&amp;,>:&gt;,<:&lt;", 0)
        If theText.IndexOf("&&") > -1 Then ListReplace(theText, "&&amp;:&amp;,&&gt;:&gt;,&&lt;:&lt;", 0)
    End Sub

    'function returns the position in charList for a given line pointer lnPtr
    Public Function isSelectedPtr(lnPtr As Long) As Integer

        ' A line pointer is stored as a w04 marker followed by two characters: lnPtr \ 65501 + 33,
        ' then lnPtr Mod 65501 + 33. For example, lnPtr 131,010 becomes the codes 35 and 41. The
        ' +33 keeps every code between 33 and 65533, so each part fits in one UTF-16 character.
        ' The low character is searched in singleBlockPtr and confirmed in strBuildFilter, so the
        ' two must hold the same text at the same positions.
        Dim ix As Integer = CInt(lnPtr Mod 65501 + 33) 'reverse of 65501 modulo trick
        Dim curPos As Integer = singleBlockPtr.IndexOf(Convert.ToChar(ix).ToString)
        'be sure it is a match by checking adjacent ix
        While curPos > 2
            ' The high part and the w04 marker sit in the two characters before the low one. A low
            ' character at index 2 or less can never be confirmed, and 0 is also the not-found
            ' result.
            ix = CInt(lnPtr \ 65501 + 33)
            If strBuildFilter(curPos - 1).ToString = Convert.ToChar(ix).ToString Then _
            If strBuildFilter(curPos - 2).ToString = w04 Then Return curPos
            ix = CInt(lnPtr Mod 65501 + 33)
            curPos = singleBlockPtr.IndexOf(Convert.ToChar(ix).ToString, curPos + 1)
        End While

        Return 0 'not found

    End Function

    'function to make the eol consistend end of lines within a line
    Public Sub updateEOLsInEntry(ByRef thisEntry As String, fromFn As Integer, toFn As Integer)
        ' All w13 and w10 become w03, doubled w03 collapse into one, and then each w03 becomes the
        ' target EOL. Two consecutive breaks of any kind therefore end up as one. This runs only
        ' when the two channels' EOLs differ.
        If fileEOL(fromFn) <> fileEOL(toFn) Then
            thisEntry = wReplace(thisEntry, w13, w03, 0, 0, 0)
            thisEntry = wReplace(thisEntry, w10, w03, 0, 0, 0)
            thisEntry = wReplace(thisEntry, w03 & w03, w03, 0, 0, 0)
            thisEntry = wReplace(thisEntry, w03, fileEOL(toFn), 0, 0, 0)
        End If
    End Sub

    Public Sub shiftCellUpDown(shiftOneCell As Integer, isSource As Boolean)
        pushFileVariables(7, False)

        Dim seg1, seg3 As String
        Dim posLang, pointer, i, ptSl As Integer
        Dim count As Integer

        Dim myPtr As Long
        goGetOneTU()

        ' The whole file is loaded into one string, so files over 1,000,000,000 characters are
        ' refused.
        If FlObject(fileChannel).bFileLenChars > 1000000000 Then
            WfMessageBox("Sorry, file too large for this operation.", MsgBoxStyle.OkOnly, "+Tools")
            popFileVariables(7, False)
            Exit Sub
        End If

        'reset and reload to ensure our updated line change is saved
        closeBinaryFile()
        'load the entire file
        readFileIntoString(fileName(fileChannel, 0), dataBlock, "")
        zg = dataBlock.Split(w10)
        pointer = CInt(linePtr(fnPtr(fileChannel, 0), 0))
        'start with first blank line
        For ptSl = 0 To zg.Length - 1
            ' Each line counts its length plus one for the w10 removed by Split. The first line at
            ' or past the saved pointer that holds thisEntry is taken. Index 0 is rejected as not
            ' found.
            myPtr = myPtr + zg(ptSl).Length + 1
            If myPtr >= pointer - 1 Then If zg(ptSl).IndexOf(thisEntry) > -1 Then Exit For
        Next
        If ptSl < 1 Or ptSl >= zg.Length Then
            WfMessageBox("Line not found!", MsgBoxStyle.OkOnly, "+Tools")
            OpenAnyFile()
            popFileVariables(7, False)
            displayEditorPage(True, False)
            Exit Sub
        End If

        'now make room in zg for the text and save it out
        If zg(ptSl).Length < 3 Then
            OpenAnyFile()
            popFileVariables(7, False)
            displayEditorPage(True, False)
            Exit Sub
        End If
        ' The target line's first two characters are saved in seg3 and replaced by a U+200A U+200F
        ' pair. The cleanup below drops and merges lines, and this pair is how the line is found
        ' again afterwards. The pair must not already occur elsewhere in the file.
        seg3 = wMid(zg(ptSl), 1, 2)
        writeToString(zg(ptSl), 1, 2, Convert.ToChar(&H200A).ToString & Convert.ToChar(&H200F).ToString)

        ' posLang is the tab column that gets shifted: 0 or 1 when fnPtr(fileChannel, 6) = 1,
        ' otherwise 4 or 6.
        If fnPtr(fileChannel, 6) = 1 Then
            If isSource Then posLang = 0 Else posLang = 1
        Else
            If isSource Then posLang = 4 Else posLang = 6
        End If

        dataBlock = joinArray(zg, w10)
        If dataBlock.IndexOf("  ") > -1 Then StripMultipleSpaces(dataBlock)
        'experimental addition to remove weird charaters at the end of lines 0.9.3.6  -- fix 0.9.4.2
        listReplaceSpecial(dataBlock, " ^009:^009,^009 :^009,^011 :^011, ^011:^011,^013 :^013, ^013:^013,^009^009^009:^009", 0)
        trimWhiteSpaces(dataBlock, "", 0)

        zg = dataBlock.Split(w10)
        '---------------------------- not super happy with this hack ---
        pointer = (posLang + 1) * 2
        ' Lines with too few tab fields, or shorter than (posLang + 1) * 2 characters after
        ' trimming, are blanked. With posLang 4 the minimum is 10 characters. The loop starts at
        ' 1, so the first line is always kept.
        For i = 1 To zg.Length - 1
            srcWords = zg(i).Split(cTab)
            If fnPtr(fileChannel, 6) <> 0 Then
                If srcWords.Length < 6 Then zg(i) = ""
            Else
                If srcWords.Length < 3 Then zg(i) = ""
            End If
            If zg(i).Length > 0 Then
                seg1 = zg(i)
                trimWhiteSpaces(seg1, "", 0)
                If seg1.Length < pointer Then zg(i) = ""
            End If
        Next
        dataBlock = joinArray(zg, w10)
        'i had an infinite loop exasperated by empty lines replace these with empty string
        ReplaceIfFound(dataBlock, w1310 & w1310 & w1310, w1310, 0)
        ' Blank lines left by the step above are collapsed so that neighbouring lines become
        ' adjacent before cells are shifted.
        ReplaceIfFound(dataBlock, w1310 & w1310, w1310, 0)
        ReplaceIfFound(dataBlock, w10 & w10 & w10, w10, 0)
        ReplaceIfFound(dataBlock, w10 & w10, w10, 0)
        trimWhiteSpaces(dataBlock, "", 0)
        '-----------------------
        zg = dataBlock.Split(w10)
        For ptSl = 0 To zg.Length - 1
            If zg(ptSl).IndexOf(Convert.ToChar(&H200A).ToString & Convert.ToChar(&H200F).ToString) > -1 Then
                writeToString(zg(ptSl), 1, 2, seg3)
                Exit For
            End If
        Next
        If ptSl < 1 Or ptSl >= zg.Length Then
            WfMessageBox("Line not found!", MsgBoxStyle.OkOnly, "+Tools")
            OpenAnyFile()
            popFileVariables(7, False)
            displayEditorPage(True, False)
            Exit Sub
        End If

        'Figure out how many lines to process
        If shiftOneCell = 1 Then
            pointer = zg.Length - 2
        Else
            pointer = 1
        End If

        ' A cell is copied only when both lines have that column. After the loop, count is one
        ' step past the range end; for an upward shift that is the last line, whose text is then
        ' cleared.
        For count = ptSl To pointer Step shiftOneCell
            zh = zg(count + shiftOneCell).Split(cTab)
            srcWords = zg(count).Split(cTab)
            'in need of improvement
            If zh.Length > posLang And srcWords.Length > posLang Then
                srcWords(posLang) = zh(posLang)
                zg(count) = joinArray(srcWords, w09)
            End If
        Next
        'at the end do something special
        srcWords = zg(count).Split(cTab)
        If srcWords.Length > posLang Then
            srcWords(posLang) = ""
            zg(count) = joinArray(srcWords, w09)
        End If
        dataBlock = joinArray(zg, w10) & w1310
        writeStringIntoFile(fileName(fileChannel, 0), dataBlock)
        ' The file was rewritten on disk, so cached blocks are cleared and the file is reopened
        ' before the saved variables are restored.
        For i = 0 To 5
            dataBlockCache(i) = ""
        Next
        dataBlock = ""
        OpenAnyFile()
        popFileVariables(7, False)

        displayEditorPage(True, False)

    End Sub

    Public Sub processEntireFile(jobDescription As String)

        If Not progressBarShown Then showProgressBar(jobDescription)
        theJob = 0
        modelessFormRunning = 0
        busFormShown = False
        progressBarShown = False
    End Sub

    Public Function doReplacement(preview As Boolean, ByRef searchReplacementText As String, ByRef searchReplacedText As String) As Boolean
        '0.9.2.1 reworked to do replaceRegEx if requested rather than ordinary replacement.
        'this is called with the current thisEntry and each of the tuFields
        'and performs the desired replacement based on tuFieldCol i.e. doReplaceIdx

        Dim ptrTmp As Integer
        vbBusy = True
        Try
            'this is the real replacement code
            If Not preview Then processedLineCnt = processedLineCnt + 1
            Dim i As Integer = doReplaceIdx(fileChannel)
            ' 99 replaces within the whole entry. Any other index replaces within that tuFields
            ' cell and rebuilds thisEntry from the fields.
            If i = 99 Then 'source only
                ' Tags are escaped only when w05 is absent. restoreTagsInString runs only on the
                ' non-preview path.
                If thisEntry.IndexOf(w05) + 1 = 0 Then escapeTagsInString(thisEntry)
                If replaceRegex(fileChannel) And myRegex IsNot Nothing Then
                    searchReplacedText = myRegex.Replace(thisEntry, FR_ReplaceText(fileChannel))
                    ' A nonzero result means the regex changed the text. An unchanged result
                    ' returns False.
                    If areStringsEqual(thisEntry, searchReplacedText, 0) <> 0 Then
                        ' Preview leaves thisEntry and replacementsMade untouched and only fills
                        ' the two ByRef outputs.
                        If preview Then
                            'preview the replaceRegEx
                            searchReplacementText = thisEntry
                        Else
                            replacementsMade = replacementsMade + 1
                            thisEntry = searchReplacedText
                            restoreTagsInString(thisEntry)
                        End If
                        Return True
                    End If
                Else
                    If FoundText(thisEntry, 1, False) > 0 Then
                        If preview Then
                            searchReplacementText = thisEntry
                            searchReplacedText = replaceInLine(thisEntry, ptrTmp)
                        Else
                            replacementsMade = replacementsMade + 1
                            thisEntry = replaceInLine(thisEntry, ptrTmp)
                            restoreTagsInString(thisEntry)
                        End If
                        Return True
                    End If
                End If
            Else
                If tuFields(doReplaceIdx(fileChannel)).IndexOf(w05) = -1 Then escapeTagsInString(tuFields(doReplaceIdx(fileChannel)))
                If replaceRegex(fileChannel) And myRegex IsNot Nothing Then
                    searchReplacedText = myRegex.Replace(tuFields(doReplaceIdx(fileChannel)), FR_ReplaceText(fileChannel))
                    If areStringsEqual(tuFields(doReplaceIdx(fileChannel)), searchReplacedText, 0) <> 0 Then
                        If preview Then
                            'preview the replaceRegEx
                            searchReplacementText = tuFields(doReplaceIdx(fileChannel))
                        Else
                            replacementsMade = replacementsMade + 1
                            restoreTagsInString(searchReplacedText)
                            tuFields(doReplaceIdx(fileChannel)) = searchReplacedText
                            thisEntry = insertFieldIntoTU(doReplaceIdx(fileChannel))
                        End If
                        Return True
                    End If
                Else
                    If FoundText(tuFields(doReplaceIdx(fileChannel)), 1, False) > 0 Then
                        searchReplacedText = replaceInLine(tuFields(doReplaceIdx(fileChannel)), ptrTmp)
                        If preview Then
                            searchReplacementText = tuFields(doReplaceIdx(fileChannel))
                        Else
                            tuFields(doReplaceIdx(fileChannel)) = searchReplacedText
                            restoreTagsInString(tuFields(doReplaceIdx(fileChannel)))
                            thisEntry = insertFieldIntoTU(doReplaceIdx(fileChannel))
                            replacementsMade = replacementsMade + 1
                        End If
                        Return True
                    End If
                End If
            End If

        Catch ex As Exception
            WfMessageBox("There was an error in the operation.~~Possibly, a regex replacement error.", MsgBoxStyle.OkOnly, "+Tools")
            vbBusy = False
        End Try

        Return False

    End Function

    Public Function makeFileHeader() As String

        ' builds a generic tabDelimited header for copy to text and/or TBX

        Dim saveFn As Integer
        Dim myStr As String = ""

        Select Case fnPtr(fileChannel, 3)
            Case 1 'wf to TMX
                fileAllLanguages = FlObject(fileChannel).bSourceLang & "|" & FlObject(fileChannel).bTargetLang
                If Not getLanguages() Then
                    Return ""
                End If
                FlObject(9).bSourceLang = FlObject(fileChannel).bSourceLang
                FlObject(9).bTargetLang = FlObject(fileChannel).bTargetLang
                ' Channel 9 is configured as the output format.
                fnPtr(9, 3) = 3
                fnPtr(9, 5) = 1
                fnPtr(9, 6) = 0
                myStr = makeTMXheader()
            Case 2 'txt to TMX
                If Not getLanguages() Then
                    Return ""
                End If
                FlObject(9).bSourceLang = FlObject(fileChannel).bSourceLang
                FlObject(9).bTargetLang = FlObject(fileChannel).bTargetLang
                fnPtr(9, 3) = 4
                fnPtr(9, 5) = 1
                fnPtr(9, 6) = 1
                myStr = makeTBXheader()
                ' The read position is placed past the header.
                FlObject(fileChannel).bBlockPointer = gridHeaderSize
            Case 3 'TMX to txt
                If Not getLanguages() Then
                    Return ""
                End If
                fnPtr(9, 3) = 1
                fnPtr(9, 5) = 0
                fnPtr(9, 6) = 0
                FlObject(9).bSourceLang = FlObject(fileChannel).bSourceLang
                FlObject(9).bTargetLang = FlObject(fileChannel).bTargetLang
                saveFn = fileChannel
                ' makeTXTheader reads from fileChannel, so it is pointed at output channel 9 and
                ' then restored.
                fileChannel = 9
                myStr = makeTXTheader()
                fileChannel = saveFn
                FlObject(fileChannel).bBlockPointer = gridHeaderSize
            Case 4 'TBX to txt
                If Not getLanguages() Then
                    Return ""
                End If
                FlObject(9).bSourceLang = FlObject(fileChannel).bSourceLang
                FlObject(9).bTargetLang = FlObject(fileChannel).bTargetLang
                fnPtr(9, 3) = 2
                fnPtr(9, 5) = 0
                fnPtr(9, 6) = 1
                saveFn = fileChannel
                fileChannel = 9
                myStr = makeTXTheader()
                fileChannel = saveFn
        End Select
        Return myStr

    End Function

    Public Function replaceInLine(theText As String, ByRef iCnt As Integer) As String
        If findText(fileChannel).Length < 1 Then Return theText
        Dim loopCnt As Integer
        loopCnt = FoundText(theText, 1, False)
        iCnt = 0
        ' FoundText returns a 1-based position. The search resumes after the inserted text, so a
        ' replacement that contains the find text is not replaced again. For example, "a-a" with
        ' a→bb gives "bb-bb". At most 256 replacements are made per line, and iCnt returns the
        ' count.
        Do While loopCnt > 0 And iCnt < 256
            theText = wMid(theText, 1, loopCnt - 1) & FR_ReplaceText(fileChannel) &
                wMid(theText, loopCnt + findText(fileChannel).Length, -1)
            loopCnt = loopCnt + FR_ReplaceText(fileChannel).Length
            ' With an empty replacement, the search resumes at the same position.
            iCnt += 1
            loopCnt = FoundText(theText, loopCnt, False)
        Loop
        Return theText
    End Function

    Public Sub csvConvert(ByRef theText As String)
        ' quotes are doubled and the text is enclosed in quotes when it holds quotes or commas
        If theText.IndexOf(w34) > -1 Then
            ' Quotes are doubled and the text is wrapped in quotes, as in CSV. For example, a"b
            ' becomes "a""b".
            theText = w34 & theText.Replace(w34, w34 & w34) & w34
        Else
            If theText.IndexOf(",") > -1 Then theText = w34 & theText & w34
        End If
    End Sub

    Public Function convertXML_TU_2_WFC_TU() As String

        Dim tmpA As String

        ' tuFields(0) createdOn example  2017-10-13T04:01:35Z

        If fnPtr(fileChannel, 6) <> 0 Then
            ' TBX type file
            tmpA = tuFields(tuSourceIdx) & w09 & tuFields(tuTargetIdx) & w09 &
                w09 & w09 'usage/UsageCount
        Else
            ' A unit missing source or target text is counted in tuLngError and dropped. The TBX
            ' branch does not check this.
            If tuFields(tuSourceIdx).Length < 1 Or tuFields(tuTargetIdx).Length < 1 Then
                tuLngError = tuLngError + 1
                tmpA = ""
            Else
                'WF format
                tuFields(0) = wMid(tuFields(0).Replace("T", "-"), 1, 15)
                ' T is replaced by - and only the first 15 characters of the timestamp are kept.
                tmpA = tuFields(0) & w09 & fileName(fileChannel, 0) & w09 & "0" & w09 & FlObject(fileChannel).bSourceLang &
                    w09 &
                    tuFields(tuSourceIdx)
                tmpA = tmpA & w09 & FlObject(fileChannel).bTargetLang & w09 &
                    tuFields(tuTargetIdx) & w09 & w09 & w09 &
                    w1310
            End If
        End If
        Return tmpA

    End Function

End Class
