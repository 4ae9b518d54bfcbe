' Reads and writes blocks of the file open on fileChannel, either from disk or through
' postCommandWFR when its name holds "://", and keeps that file's first-line header current.
' readBinaryText fills the shared dataBlock (and strBuild0 when readBuilder is set) from a start
' position. It also sets the channel's next block pointer, isLastBlock and the line ending, and
' uses a three-slot cache that recordCache fills. updateTxtHeader rereads the first block past
' that cache, rebuilds the tab-separated header fields and writes them over the old first line,
' padded to the same room. The other routines normalise text (line endings, quote and dash
' characters, spacing around tags) or send lines out in chunks. All of them work on module-level
' state such as fileChannel, flObject, fnPtr and dataBlock, so fileChannel must be set before any
' call.
Imports System.IO
Imports System.Text

Partial Public Module MachineTranslation
    ''' <summary>
    ''' Mode 5 first calls reWriteBinaryFile. Modes 5 to 7, status 0 and status below 1 leave the
    ''' header untouched, and a filtered channel saves dataBlock to its filter file instead.
    ''' </summary>
    Public Sub updateTxtHeader()
        If fileName(fileChannel, 0).Length > 0 And fnPtr(fileChannel, 3) = 5 Then reWriteBinaryFile()
        If fnPtr(fileChannel, 3) = 5 Or fnPtr(fileChannel, 3) = 6 Or fnPtr(fileChannel, 3) = 7 Or flObject(fileChannel).bStatus = 0 Then GoTo wh111
        If FilterIsApplied(fileChannel) > 0 Then
            writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
            GoTo wh111
        End If
        If flObject(fileChannel).bStatus < 1 Then GoTo wh111
        Dim y As Int32 = 1, z As Int32 = 0, k As Int32 = 0, i As Int64 = 0, cS As String = ""
        Dim xs As String = "", sx As String = ""
        Dim iStartingAt As Long = 0
        ' Read past the cache: its blocks are keyed by the page's block pointer, not by offset 0.
        readBinaryText(iStartingAt, True)
        ' xs is the first line: trimmed, then cut at the first w10 and the first w13. k is the
        ' 1-based index of its last character, which is the room the new header may fill; a first
        ' line "abc" at offset 0 gives k = 3.
        xs = dataBlock : trimWhiteSpaces(xs) : truncateStr(xs, w10) : truncateStr(xs, w13)
        k = (dataBlock.IndexOf(xs) + 1) + xs.Length - 1
        ' In mode 1 the room runs up to the first line starting with "20" or "19", whichever comes
        ' first, if that break lies within 1000 characters; k then ends just before the break's
        ' EOL.
        If fnPtr(fileChannel, 3) = 1 Then
            y = dataBlock.IndexOf(w10 & "20") + 1
            z = 0 : If y = 0 Then y = dataBlock.IndexOf(w13 & "20") + 1
            If y > 0 Then
                z = dataBlock.IndexOf(w10 & "19") + 1
                If z = 0 Then z = dataBlock.IndexOf(w13 & "19") + 1
            End If
            If z > 0 And z < y Then y = z
            If y < 1000 Then k = y - fileEOL(fileChannel).Length
        End If
        If k < 20 Then GoTo wh111
        ' The name field (index 7) is written back as it is read, with or without its prefix.
        Dim nameField() As String = xs.Split(cTab)
        ' The "%" and "!" prefixes are stripped so they are not doubled when cS is added again.
        ' ReDim Preserve zh(6) keeps exactly seven fields, dropping any beyond index 6.
        listReplaceChars(xs, "%!")
        zh = wMid(xs & " ", 1).Split(cTab)
        ReDim Preserve zh(6)
        ' The "%" layout has twelve fields. Field 0 is a date stamp, replaced by the current time
        ' when its length is outside 13 to 18 or dateHasNumbers fails. Field 1 falls back through
        ' fileName(…,5), fileUserInitials and "X", and fields 3 and 5 take the languages. The "!"
        ' layout has a fixed field 0.
        If fnPtr(fileChannel, 6) = 0 Then
            cS = "%"
            If zh.Length - 1 < 11 Then ReDim Preserve zh(11)
            If zh(0).Length < 13 Or zh(0).Length > 18 Or dateHasNumbers(zh(0)) = False Then zh(0) = Date.Now.ToString("yyyyMMdd~hhmmss")
            If zh(1) Is Nothing Then zh(1) = ""
            If zh(1).Length < 1 Then zh(1) = fileName(fileChannel, 5)
            If zh(1).Length < 1 Then zh(1) = fileUserInitials
            If zh(1).Length < 1 Then zh(1) = "X"
            zh(3) = flObject(fileChannel).bSourceLang : zh(5) = flObject(fileChannel).bTargetLang
            If nameField.Length > 7 AndAlso nameField(7).Trim.Length > 0 Then zh(7) = nameField(7).Trim Else zh(7) = "Solnorix Classic TM"
        Else 'Glossary:
            cS = "!" : zh(0) = "Solnorix Glossary"
        End If
        zh(0) = cS & zh(0) : zh(1) = cS & zh(1) : zh(3) = cS & zh(3) : zh(5) = cS & zh(5)
        ' The size is bFileLenChars, doubled for UTF-16 (even bUnicode) to count bytes, and each
        ' counter is padded to ten digits; 1234 UTF-16 characters give "%S=0000002468".
        i = flObject(fileChannel).bFileLenChars
        If flObject(fileChannel).bUnicode Mod 2 = 0 Then i = i * 2
        zh(2) = cS & "S=" & CStr(i).PadLeft(10, "0") : zh(4) = cS & "L=" & CStr(fnPtr(fileChannel, 7)).PadLeft(10, "0") : zh(6) = cS & "M=" & CStr(fnPtr(fileChannel, 8)).PadLeft(10, "0")
        ' y is the spare room of the header without its empty last fields; one that fits exactly
        ' (y = 0) is kept whole. The steps below shorten the header until it fits: first labels
        ' and padding zeros are removed, then fields are blanked.
        sx = joinArray(zh, w09) : trimTU(sx) : y = k - sx.Length
        If y < 0 Then listReplaceSpecial(sx, "^009 ^009, ^009:^009," & w09.PadRight(3, cTab) & ":^009,Solnorix:,Classic:,Glossary:,=0000:=,=000:=,=00:=,=0:=,,", 1) : zh = sx.Split(cTab) : y = k - sx.Length
        If y < 0 Then sx = wReplace(sx, "=000", "=") : y = k - sx.Length
        If y < 0 Then sx = wReplace(sx, "=00", "=") : y = k - sx.Length
        ' This is the last resort if zero-stripping still leaves no room. Mode 2 gets short fixed
        ' markers in fields 0 and 1 and clears field 3, field 5 and every field from 6 on. Other
        ' modes clear from field 7 on and keep only the "%" prefix in field 1.
        If y < 0 Then
            If fnPtr(fileChannel, 3) = 2 Then
                zh(0) = "!W" : zh(1) = "!X" : zh(3) = "" : zh(5) = ""
                For j = 6 To zh.Length - 1 : zh(j) = "" : Next
            Else
                For j = 7 To zh.Length - 1 : zh(j) = "" : Next
                zh(1) = "%"
            End If
            sx = joinArray(zh, w09)
        End If
        ' The channel's EOL characters inside fields become w09 so the header stays on one line. A
        ' CRLF pair is matched whole first, so it yields one w09, not two.
        listReplaceChars(sx, fileEOL(fileChannel), w09)
        trimTU(sx)
        y = k - sx.Length
        ' The header is rewritten only if there is more spare room than one EOL, or if the
        ' first line lacks the current L count (its "L=" field, not the digits anywhere).
        If y > fileEOL(fileChannel).Length Or (xs.IndexOf("L=" & CStr(fnPtr(fileChannel, 7)).PadLeft(10, "0")) + 1) = 0 Then
            If y < 0 Then y = 0
            ' Padding makes the written text exactly k long. With more than two spare, it adds an
            ' EOL plus filler of y minus the EOL length; k = 100, sx = 80 and a two-character EOL
            ' give EOL plus 18 filler characters. One or two spare get filler only.
            If y - 2 > 0 Then
                sx &= fileEOL(fileChannel) & w09.PadRight(y - fileEOL(fileChannel).Length, cTab)
            ElseIf y > 0 Then
                sx &= w09.PadRight(y, cTab)
            End If
            ' The same text is copied into dataBlock at position 1 so the block in memory matches
            ' the file.
            iStartingAt = 0 : writeBinaryText(iStartingAt, sx)
            writeToString(dataBlock, 1, sx.Length, sx)
        End If
wh111:
    End Sub

    ''' <summary>
    ''' startingAt is ByRef, and the caller sees any move made here. Mode 5 and filtered channels
    ''' take their text from singleBlock; other channels try the cache, then the remote service or
    ''' the disk.
    ''' </summary>
    Sub readBinaryText(ByRef startingAt As Int64, Optional ByVal noCache As Boolean = False)
        Dim xs As String = "", i As Int64 = 0, iSize As Int32, totalFileLen As Int64 = 11, cbp As Integer = 0, iNext As Int32, ix As Int32 = 26
        Dim y As Int32, z As Int32
        Try
            ' In mode 5 an existing block holding "<trans-unit" is kept and nothing is read.
            If fnPtr(fileChannel, 3) = 5 Then 'WFR 5 = READ XLIFF
                fileBlockSize = 20000000 '20M bytes
                If dataBlock.Length < 100 Or dataBlock.IndexOf("<trans-unit") = -1 Then
                    dataBlock = singleBlock
                End If
                If dataBlock.IndexOf("<trans-unit") > -1 Then GoTo wh221
            End If
            ' A fileBlockSize under 32000 is replaced: 10001 for remote reads, 180000 for disk,
            ' 20000000 for mode 5.
            iSize = fileBlockSize : totalFileLen = 0
            If iSize < 32000 Then
                If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                    iSize = 10001
                Else
                    iSize = 180000
                End If
                If fnPtr(fileChannel, 3) = 5 Then 'WFR 5 = READ XLIFF
                    iSize = 20000000 '20M bytes
                End If
            End If
            If flObject(fileChannel).bStatus = 0 Or flObject(fileChannel).bStatus < -1 Then GoTo wh221
            If startingAt < 0 Then startingAt = 0
            isLastBlock = False
            ' A filtered channel copies singleBlock once; when the lengths already match, the
            ' block is taken as current.
            If FilterIsApplied(fileChannel) = 1 Then 'NOT a disk file, dataBlock already has the data
                If dataBlock.Length = singleBlock.Length Then GoTo wh221
                dataBlock = singleBlock
                flObject(fileChannel).bFileLenChars = dataBlock.Length
                isLastBlock = True  'shortcircuit any searching for the end of a data block
                GoTo wh221
            End If
            If readBuilder Then strBuild0 = Nothing : strBuild0 = New System.Text.StringBuilder("")
            If fileName(fileChannel, 0).IndexOf("://") > -1 Then 'WFS or XLFwfs
                mtChannel = getFileNumberToDisk()
                If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Then dataBlock = "" : GoTo wh221
                ' ix picks the postCommandWFR command, and the request is "size,start", e.g.
                ' "10001,0".
                If fnPtr(fileChannel, 3) = 7 Then ix = 77 Else ix = 26
                Dim nF As Integer = 0
                ' A remote read that starts within 1000 characters of the end is moved back so that
                ' its block still holds the end, unless it goes on from the block just read.
                If startingAt > flObject(fileChannel).bFileLenChars - 1000 And startingAt <> flObject(fileChannel).bNextBlockPointer Then startingAt = flObject(fileChannel).bFileLenChars - iSize + 1000 : nF = 1
                cbp = 0
readFromWFS:
                If startingAt < 0 Then startingAt = 0
                If noCache = False Then If checkCache() Then GoTo wh221
                xs = CStr(iSize) & "," & startingAt : dataBlock = postCommandWFR(ix, xs)
                ' Near the end a reply with no counted lines is replaced by 22 "c" characters,
                ' which holds no break, so the test below sends it down the retry path.
                If startingAt > flObject(fileChannel).bFileLenChars - 15000 Then
                    If countLinesIn(dataBlock, 11) < 1 Then dataBlock = "c".PadRight(22, "c")
                End If
                ' A reply is accepted if it holds a line break or starts within 500 characters. A
                ' short "Not connected" reply shows a message and, unless it returns 1, disposes
                ' the client. A short "000" reply or a file under 10000 characters ends the
                ' attempt. Otherwise the start steps back 8000, up to five requests in all.
                If Not (dataBlock.IndexOf(w10) = -1 And dataBlock.IndexOf(w13) = -1 And startingAt > 500) Then GoTo wfs111
                If dataBlock.Length < 10 And dataBlock.IndexOf("Not connected", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    If WfMessageBox("WFS replied 'not connected'", 1, "debugging") = 1 Then GoTo disk111
                    mtChannel = getFileNumberToDisk()
                    httpClientDispose(mtChannel)
                    GoTo disk111
                End If
                If dataBlock.Length < 10 And dataBlock.IndexOf("000", 0, StringComparison.OrdinalIgnoreCase) > -1 Then GoTo disk111
                If flObject(fileChannel).bFileLenChars < 10000 Then GoTo disk111
                startingAt -= 8000
                cbp += 1 : If cbp > 4 Then GoTo disk111 Else GoTo readFromWFS
wfs111:
                If readBuilder Then strBuild0 = New System.Text.StringBuilder(dataBlock)
            Else    'READ the DISK
                If flObject(fileChannel).bRead Is Nothing Then GoTo wh221
                totalFileLen = 0
                totalFileLen = flObject(fileChannel).bStream.Length
                ' A block reaching within two characters of bFileLenChars is the last one; an
                ' iSize below 1 becomes 1000.
                If startingAt + iSize > flObject(fileChannel).bFileLenChars - 2 Then
                    isLastBlock = True : If iSize < 1 Then iSize = 1000
                End If
                ' UTF-16 seeks to (startingAt + 1) * 2, past the two-byte BOM, with iSize doubled
                ' to bytes; startingAt 100 seeks byte 202. UTF-8 (bUnicode 3) adds bBomSize, and
                ' other encodings seek startingAt as is.
                If flObject(fileChannel).bUnicode Mod 2 = 0 Then 'utf-16
                    iSize = iSize * 2 : i = startingAt + 1
                    flObject(fileChannel).bRead.BaseStream.Seek(i * 2, SeekOrigin.Begin)
                ElseIf flObject(fileChannel).bUnicode <> 3 Then
                    flObject(fileChannel).bRead.BaseStream.Seek(startingAt, SeekOrigin.Begin)
                End If
                If flObject(fileChannel).bUnicode = 3 Then  'utf-8
                    i = startingAt + flObject(fileChannel).bBomSize
                    flObject(fileChannel).bRead.BaseStream.Seek(i, SeekOrigin.Begin)
                    ' For UTF-8 outside jobs 0 and 6 with small blocks, leading characters with
                    ' code 128 or more are skipped, moving i and startingAt by one each. If the
                    ' 128-byte sample is all such characters, a 32000-byte sample is scanned the
                    ' same way.
                    If theJob <> 0 And theJob <> 6 And fileBlockSize < 1000000 Then
                        dataBlock = Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(128))
                        If dataBlock.Length < 2 Then dataBlock = "" : GoTo wh221
                        cbp = 0
                        Do Until wAscW(dataBlock(cbp)) < 128 Or cbp >= dataBlock.Length - 1
                            cbp += 1 : i += 1 : startingAt += 1
                        Loop
                        If cbp >= dataBlock.Length - 1 Then  'utf-like chars after 128 bytes
                            flObject(fileChannel).bRead.BaseStream.Seek(i, SeekOrigin.Begin)
                            dataBlock = Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(32000))
                            cbp = 0
                            Do Until wAscW(dataBlock(cbp)) < 128 Or cbp >= dataBlock.Length - 1
                                cbp += 1 : i += 1 : startingAt += 1
                            Loop
                        End If
                        If cbp > 0 Then flObject(fileChannel).bRead.BaseStream.Seek(i, SeekOrigin.Begin)
                    End If
                End If
                If noCache = False Then If checkCache() Then GoTo wh221
                ' In both branches UTF-8 re-seeks to i before decoding, so the bytes are read from
                ' the adjusted start.
                If readBuilder = True Then
                    If flObject(fileChannel).bUnicode Mod 2 = 0 Then        'utf-16
                        strBuild0 = New System.Text.StringBuilder(Encoding.Unicode.GetString(flObject(fileChannel).bRead.ReadBytes(iSize)))
                    Else
                        strBuild0 = New System.Text.StringBuilder(Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(iSize))) 'non-unicode
                    End If
                    If flObject(fileChannel).bUnicode = 3 Then flObject(fileChannel).bRead.BaseStream.Seek(i, SeekOrigin.Begin) : strBuild0 = New System.Text.StringBuilder(Encoding.UTF8.GetString(flObject(fileChannel).bRead.ReadBytes(iSize)))
                    dataBlock = strBuild0.ToString
                Else
                    If flObject(fileChannel).bUnicode Mod 2 = 0 Then    'utf-16
                        dataBlock = Encoding.Unicode.GetString(flObject(fileChannel).bRead.ReadBytes(iSize))
                    ElseIf flObject(fileChannel).bUnicode = 3 Then
                        flObject(fileChannel).bRead.BaseStream.Seek(i, SeekOrigin.Begin)
                        dataBlock = Encoding.UTF8.GetString(flObject(fileChannel).bRead.ReadBytes(iSize))
                    Else
                        dataBlock = Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(iSize))
                    End If
                End If
                ' i is below 100 only for a UTF-16 or UTF-8 block near the file start; for other
                ' encodings i stays 0, so this runs on every block.
                If i < 100 Then
                    If fnPtr(fileChannel, 3) = 5 Then 'readxliff
                        If dataBlock.IndexOf("-00000000B-") > -1 Then updateXlfCounters(dataBlock)
                        singleBlock = dataBlock
                    End If
                    ' CRLF is assumed, then up to 20 CRs are sampled. Since y is 1-based,
                    ' dataBlock(y) is the character after the CR. More than 16 CRs with under half
                    ' followed by LF switch to w13; 20 CRs with 3 followed by LF is one such case.
                    fileEOL(fileChannel) = w1310 : isOnlyLF(fileChannel) = False : y = 1 : z = 0 : ix = 0
                    Do Until ix >= 20 Or dataBlock.Length <= y + 3
                        y = dataBlock.IndexOf(w13, y + 3) + 1
                        If y = 0 Or y > dataBlock.Length - 1 Then Exit Do
                        If dataBlock(y) = w10 Then z += 1
                        ix += 1
                    Loop
                    If ix > 16 Then If z < ix / 2 Then fileEOL(fileChannel) = w13
                    ' A block over 1000 characters with too few CRs samples LFs, counting those
                    ' not followed by CR; more than 10 of both means LF only.
                    If ix < 2 And z < 2 And dataBlock.Length > 1000 Then
                        y = 1 : z = 0 : ix = 0
                        Do Until ix >= 20 Or y >= dataBlock.Length - 5
                            y = dataBlock.IndexOf(w10, y + 3) + 1
                            If y < 4 Then Exit Do
                            If dataBlock(y) <> w13 Then z += 1
                            ix += 1
                        Loop
                        If ix > 10 And z > 10 Then fileEOL(fileChannel) = w10 : isOnlyLF(fileChannel) = True
                    End If
                End If
                ' The block is cut after its last complete entry: in entry mode after the last
                ' endEntryTag, otherwise at the last line break. The last CR is used instead of
                ' the last LF when it comes earlier without sitting just before that LF, or when
                ' there is no LF.
                If dataBlock.Length > 10 And fnPtr(fileChannel, 3) <> 5 Then
                    z = 0 : If fnPtr(fileChannel, 5) Then
                        y = dataBlock.LastIndexOf(endEntryTag) + 1
                        If y > 0 Then y += endEntryTag.Length Else y = dataBlock.Length
                    Else
                        y = dataBlock.LastIndexOf(w10) + 1 : z = dataBlock.LastIndexOf(w13) + 1
                        If z <> y - 1 Then If z > 0 And z < y Or y = 0 Then y = z
                    End If
                    ' The cut is skipped when it would drop half the block or more than 90000
                    ' characters.
                    If y <= dataBlock.Length / 2 Or dataBlock.Length - y > 90000 Then y = dataBlock.Length
                    ' UTF-8 pointers count bytes: startingAt plus iSize, minus the dropped tail's
                    ' length and its diffUTF16toUTF8. Other encodings just add y characters.
                    If flObject(fileChannel).bUnicode = 3 Then 'utf-8
                        z = diffUTF16toUTF8(wMid(dataBlock, y)) : iNext = dataBlock.Length - y
                        flObject(fileChannel).bNextBlockPointer = startingAt + (iSize - iNext - z)
                    Else
                        flObject(fileChannel).bNextBlockPointer = startingAt + y
                    End If
                    If y > 1 And y < dataBlock.Length - 1 Then
                        ' A TXT block keeps the line end it is cut after, up to the next block.
                        dataBlock = dataBlock.Substring(0, If(fnPtr(fileChannel, 5) = 0, y, y - 1))
                        If readBuilder Then strBuild0.Length = y
                    End If
                End If
            End If
disk111:
            ' Every read path, including remote failures, ends here with a non-null dataBlock
            ' before caching.
            If dataBlock Is Nothing Then dataBlock = ""
            If noCache = False And dataBlock.Length > 1000 Then If fileChannel < 8 Then recordCache()
            If fnPtr(fileChannel, 3) = 5 Then changeVbLfOnlyToVbCrLf(dataBlock) 'readxliff
            ' A remote reply ends with a CR and a number. When that CR lies in the last 20
            ' characters, the number becomes totalFileLen, the text before ix - 2 is kept with
            ' w1310 appended, and bBlockPointer is derived from both.
            If fileName(fileChannel, 0).IndexOf("://") > -1 Then 'WFS or XLFwfs
                If dataBlock.Length > 8 Then 'may not have read a full clump of data
                    ix = dataBlock.LastIndexOf(w13) 'the last thing is probably the size pointer.
                    If dataBlock.Length > 10 And ix > dataBlock.Length - 20 And ix > 2 Then
                        totalFileLen = wVal(dataBlock.Substring(ix + 1)) 'remove, change and adjust eof pointer
                        dataBlock = dataBlock.Substring(0, ix - 2) & w1310
                        If flObject(fileChannel).bUnicode = 3 Then
                            totalFileLen -= Encoding.UTF8.GetBytes(dataBlock).Length - dataBlock.Length
                        End If
                        flObject(fileChannel).bBlockPointer = totalFileLen - (ix - 1)
                    End If
                    ' In file units, as on disk: UTF-8 counts bytes.
                    flObject(fileChannel).bNextBlockPointer = flObject(fileChannel).bBlockPointer + dataBlock.Length + diffUTF16toUTF8(dataBlock)
                    ' As on disk, a block that reaches the file's end (its BOM aside) is the last one.
                    If flObject(fileChannel).bNextBlockPointer > flObject(fileChannel).bFileLenChars - 4 Then isLastBlock = True
                Else
                    ' A reply of eight characters or fewer sets the next pointer 1000 past
                    ' bFileLenChars.
                    flObject(fileChannel).bNextBlockPointer = flObject(fileChannel).bFileLenChars + 1000
                End If
            End If

            If fnPtr(fileChannel, 3) = 5 Then If singleBlock.Length <> dataBlock.Length Then singleBlock = dataBlock 'readxliff
        Catch ex As Exception
            debugSub(ex)
            ' Status 0 makes later reads return at the status check; a filtered channel keeps its
            ' dataBlock.
            flObject(fileChannel).bStatus = 0
            If FilterIsApplied(fileChannel) < 1 Then dataBlock = ""
        End Try
wh221:
    End Sub

    ''' <summary>
    ''' Up to ten LFs from index 2 are sampled, counting those preceded by CR; ji starts at 1, so
    ''' ten LFs give ji = 11. With at least nine sampled and under half CRLF (10 LFs, 3 after CR: 3
    ''' &lt; 5.5), pairs collapse to LF first, then every LF becomes w1310.
    ''' </summary>
    Sub changeVbLfOnlyToVbCrLf(ByRef theBlock As String)
        Dim ix As Int32 = 2, jx As Int32 = 0, ji As Int32 = 1
        Do
            If ix > theBlock.Length - 1 Then Exit Do
            ix = theBlock.IndexOf(w10, ix) : If ix < 0 Then Exit Do
            If theBlock.IndexOf(w13, ix - 1) = ix - 1 Then jx += 1
            ix += 2 : If ix > theBlock.Length Then Exit Do
            ji += 1 : If ji > 10 Then Exit Do
        Loop
        If jx < ji / 2 And ji > 9 Then
            ReplaceIfFound(theBlock, w1310, w10)
            ReplaceIfFound(theBlock, w10, w1310)
        End If
    End Sub

    Sub SimpleQuotesDashesApostrophes(ByRef strT As String)
        ' Replacing w160 can leave a space after character 171 or before character 187, and that
        ' space is removed.
        If strT.IndexOf(w160) > -1 Then   'removes non-breaking spaces
            strT = wReplace(strT, w160, " ")
            If strT.IndexOf(Convert.ToChar(171).ToString & " ") > -1 Then strT = wReplace(strT, Convert.ToChar(171).ToString & " ", Convert.ToChar(171).ToString)
            If strT.IndexOf(" " & Convert.ToChar(187).ToString) > -1 Then strT = wReplace(strT, " " & Convert.ToChar(187).ToString, Convert.ToChar(187).ToString)
        End If
        If strT.IndexOf(Convert.ToChar(146).ToString) > -1 Then  'removing fancy quotes
            ' Each character 145 pairs with the next character 146, and both become w34 only when
            ' the 146 comes before the next CR. With no CR after, f = i + 1 lets the pair count.
            ' Each loop stops after 1000 passes.
            Dim i As Int32, f As Int32, lep As Int32, ix As Int32 = 0 ' want to check if twin pairs, single quotes, and apostrophes are in the stream.
            lep = strT.IndexOf(Convert.ToChar(145).ToString) + 1
            Do While lep > 0
                i = strT.IndexOf(Convert.ToChar(146).ToString, lep - 1) + 1
                f = strT.IndexOf(w13, lep - 1) + 1
                If i < 1 Then Exit Do
                If f = 0 Then f = i + 1 'keeps one line only
                If i > lep And f > i Then writeToString(strT, lep, 1, w34) : writeToString(strT, i, 1, w34) : lep = i + 1 Else lep = i + 1
                lep = strT.IndexOf(Convert.ToChar(145).ToString, i - 1) + 1 : ix += 1 : If ix > 999 Then Exit Do
            Loop
            ix = 0
            ' Each remaining character 146 becomes character 39, one at a time.
            Do While strT.IndexOf(Convert.ToChar(146).ToString) > -1
                writeToString(strT, strT.IndexOf(Convert.ToChar(146).ToString) + 1, 0, Convert.ToChar(39).ToString) : ix += 1 : If ix > 999 Then Exit Do
            Loop
        End If
        ' The first character found in listOfQuotes turns every such character into w34 in one
        ' call.
        For Each c In strT
            If listOfQuotes.IndexOf(c) > -1 Then listReplaceChars(strT, listOfQuotes, w34) : Exit For
        Next
        If strT.IndexOf(Convert.ToChar(150).ToString) + strT.IndexOf(Convert.ToChar(151).ToString) > -1 Then listReplaceChars(strT, Convert.ToChar(150).ToString & Convert.ToChar(151).ToString, "-")
        If strT.IndexOf(Convert.ToChar(146).ToString) + strT.IndexOf(Convert.ToChar(96).ToString) > -1 Then listReplaceChars(strT, Convert.ToChar(146).ToString & Convert.ToChar(96).ToString, "'")
    End Sub

    ''' <summary>
    ''' The whole needle string is replaced first, then each needle character. Null becomes "", and
    ''' "a%b!c" with "%!" gives "abc".
    ''' </summary>
    Sub listReplaceChars(ByRef hayStack As String, allNeedles As String, Optional repChar As String = "")
        If hayStack Is Nothing Then hayStack = "" : Exit Sub
        If hayStack.IndexOf(allNeedles) > -1 Then hayStack = hayStack.Replace(allNeedles, repChar)
        For Each c In allNeedles
            If hayStack.IndexOf(c) > -1 Then hayStack = hayStack.Replace(c, repChar)
        Next
    End Sub

    ''' <summary>
    ''' The tags "&amp;tA;", "&amp;tB;" and so on get a space on each side; "x&amp;tA;y" becomes "x
    ''' &amp;tA; y". The scan stops at the first letter not found, so "&amp;tC;" stays as it is when
    ''' "&amp;tB;" is absent.
    ''' </summary>
    Sub separateTags(ByRef strT As String)
        For i As Integer = 1 To 256
            If strT.IndexOf("&t" & Convert.ToChar(64 + i).ToString & ";") > -1 Then strT = wReplace(strT, "&t" & Convert.ToChar(64 + i).ToString & ";", " &t" & Convert.ToChar(64 + i).ToString & "; ") Else Exit For
        Next : If strT.IndexOf(Space(2)) > -1 Then StripMultipleSpaces(strT)
        strT = strT.Trim
    End Sub

    Sub separatePtxTags(ByRef strT As String)
        ' Spaces are added only when lessThan occurs: one before each lessThan and one after each
        ' moreThan.
        If strT.IndexOf(lessThan) > -1 Then strT = wReplace(strT, lessThan, Space(1) & lessThan) : strT = wReplace(strT, moreThan, moreThan & Space(1))
        If strT.IndexOf(Space(2)) > -1 Then
            strT = wReplace(strT, Space(2), Space(1)).Trim
        Else
            strT = strT.Trim
        End If
    End Sub

    ''' <summary>
    ''' The slot is chosen by bBlockPointer: 0 and 1 for the file start, 2 and 3 within
    ''' fileBlockSize of the end, 4 and 5 otherwise, each replacing its previous block. The key
    ''' joins pointer and channel; pointer 180000 on channel 2 gives " 1800002 ".
    ''' </summary>
    Sub recordCache()
        If fileChannel > 7 Then Exit Sub
        If flObject(fileChannel).bBlockPointer = 0 Then         'alpha
            dataBlockCache(0) = dataBlock : dataBlockCache(1) = " " & flObject(fileChannel).bBlockPointer & fileChannel & " "
        ElseIf flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - fileBlockSize Then 'omega
            dataBlockCache(2) = dataBlock : dataBlockCache(3) = " " & flObject(fileChannel).bBlockPointer & fileChannel & " "
        Else                                                               'delta
            dataBlockCache(4) = dataBlock : dataBlockCache(5) = " " & flObject(fileChannel).bBlockPointer & fileChannel & " "
        End If
    End Sub

    Sub writeTUsIntoWFS(theString As String)
        If strBuild1 Is Nothing Then strBuild1 = New System.Text.StringBuilder("")
        ' Text is sent only for theJob 11 with a live client; otherwise the buffer is emptied.
        If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or theJob <> 11 Then strBuild1.Length = 0 : Exit Sub
        ' Command 52 is used when fnPtr(9, 3) is 7 and more than ten characters are buffered,
        ' otherwise 10.
        Dim i As Int32 = 10 : If theJob = 11 And strBuild1.Length > 10 And fnPtr(9, 3) >= 6 Then If fnPtr(9, 3) = 7 Then i = 52 Else i = 10
        ' When writeBuilder(fileChannel) is set, the buffered text is sent instead of theString.
        If writeBuilder(fileChannel) Then theString = strBuild1.ToString()
        ' Lines split on w13, those of three characters or fewer are dropped, and chunks go out
        ' once over 28000 characters, each followed by a 500 ms wait. Whatever is left over ten
        ' characters is sent at the end.
        strBuild1.Length = 0 : catTool.singleParagraphs(theString, True) : For Each xit In theString.Split(w13)
            If xit.Length > 3 Then strBuild1.Append(xit & w13)
            If strBuild1.Length > 28000 Then postCommandWFR(i, strBuild1.ToString()) : waitMilliSeconds(500) : strBuild1.Length = 0
        Next : If strBuild1.Length > 10 Then postCommandWFR(i, strBuild1.ToString()) : waitMilliSeconds(500) : strBuild1.Length = 0
    End Sub

End Module
