Imports System.Text
Imports System.IO

Partial Public Module MachineTranslation

    'the last section of the updateTxtHeader subroutine that reconstructs the txt header would continuously and repeateadly rewrite the header values even if no TUs were translated. This was using time and was also flashing when using live preview every 250ms...
    Public Sub updateTxtHeader()
        ' For type 5 the file is rewritten whole, and the next line then leaves without touching
        ' any header.
        If fileName(fileChannel, 0).Length > 0 And fnPtr(fileChannel, 3) = 5 Then reWriteBinaryFile()
        If fnPtr(fileChannel, 3) = 5 Or fnPtr(fileChannel, 3) = 6 Or fnPtr(fileChannel, 3) = 7 Or flObject(fileChannel).bStatus = 0 Then Exit Sub
        ' With a filter applied, the block goes to the filter file and the header is left as it
        ' is.
        If FilterIsApplied(fileChannel) > 0 Then
            Call writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
            Exit Sub
        End If
        If Not flObject(fileChannel).bStatus > 0 Then Exit Sub

        Dim at0 As Integer = 1
        Dim at As Integer = 0
        Dim bt As Integer
        Dim fileLenBytes As Long
        Dim writeFirstLine As String = ""
        Dim secondline As String = ""
        Dim totalLine As String = ""
        Dim startingAt As Long = 0L
        readBinaryText(startingAt, False)
        secondline = dataBlock
        trimWhiteSpaces(secondline, "", 0)
        truncateStr(secondline, w10, 0, 0)
        truncateStr(secondline, w13, 0, 0)
        ' bt is the 1-based position of the last character of the existing first line, so it is
        ' the room the rebuilt header may fill. A 120-character first line at the top gives bt =
        ' 120.
        bt = dataBlock.IndexOf(secondline) + 1 + secondline.Length - 1
        '--------------------------------------------------------
        If fnPtr(fileChannel, 3) = 1 Then
            '(re)write the first line of the txt header...
            at0 = dataBlock.IndexOf(w10 & "20") + 1
            at = 0
            If at0 = 0 Then at0 = dataBlock.IndexOf(w13 & "20") + 1
            If at0 > 0 Then
                at = dataBlock.IndexOf(w10 & "19") + 1
                If at = 0 Then at = dataBlock.IndexOf(w13 & "19") + 1
            End If
            ' Of the two matches, the earlier one wins.
            If at > 0 And at < at0 Then at0 = at
            ' When at0 is below 1000, bt moves to just before that break, and the header may only
            ' fill the space above it.
            If at0 < 1000 Then bt = at0 - fileEOL(fileChannel).Length
        End If
        '--------------------------------------------------------
        If bt < 20 Then Exit Sub 'in case the header info needs to shift to couple of columns to the left...
        ' Any "%" and "!" markers are stripped so the prefixes added below start from bare values.
        listReplaceChars(secondline, "%!", "")

        zh = wMid(secondline & " ", at0, -1).Split(cTab)
        ' Fields past index 6 are dropped and any missing up to index 6 are added, so indexes 0 to
        ' 6 always exist below.
        ReDim Preserve zh(6)
        If fnPtr(fileChannel, 6) = 0 Then
            writeFirstLine = "%"
            If zh.Length - 1 < 11 Then ReDim Preserve zh(11)
            ' The replacement timestamp is 15 characters long, inside the 13 to 18 range, so it
            ' passes this check on later calls.
            If zh(0).Length < 13 Or zh(0).Length > 18 Or dateHasNumbers(zh(0)) = False Then zh(0) = DateTime.Now.ToString("yyyyMMdd~hhmmss")
            ' This fallback chain keeps the user field from ever being empty: file name slot 5,
            ' then fileUserInitials, then "X".
            If zh(1) Is Nothing Then zh(1) = ""
            If zh(1).Length < 1 Then zh(1) = fileName(fileChannel, 5)
            If zh(1).Length < 1 Then zh(1) = fileUserInitials
            If zh(1).Length < 1 Then zh(1) = "X"
            zh(3) = flObject(fileChannel).bSourceLang
            zh(5) = flObject(fileChannel).bTargetLang
            zh(7) = "Solnorix Classic TM"
        Else
            writeFirstLine = "!"
            zh(0) = "Solnorix Glossary"
        End If
        'these values are always the same...
        zh(0) = writeFirstLine & zh(0)
        zh(1) = writeFirstLine & zh(1)
        zh(3) = writeFirstLine & zh(3)
        zh(5) = writeFirstLine & zh(5)
        ' The S field counts bytes. For UTF-16 (even bUnicode) the character count is doubled, so
        ' 12345 characters give "S=0000024690".
        fileLenBytes = flObject(fileChannel).bFileLenChars
        If flObject(fileChannel).bUnicode Mod 2 = 0 Then fileLenBytes *= 2
        zh(2) = writeFirstLine & "S=" & CStr(fileLenBytes).PadLeft(10, "0"c)
        zh(4) = writeFirstLine & "L=" & CStr(fnPtr(fileChannel, 7)).PadLeft(10, "0"c)
        zh(6) = writeFirstLine & "M=" & CStr(fnPtr(fileChannel, 8)).PadLeft(10, "0"c)
        totalLine = joinArray(zh, w09)
        at = bt - totalLine.Length
        If at < 1 Then
            listReplaceSpecial(totalLine, "^009 ^009, ^009:^009," & w09.PadRight(3, cTab) & ":^009,Solnorix:,Classic:,Glossary:,=0000:=,=000:=,=00:=,=0:=,,", 1)
            zh = totalLine.Split(cTab)  ' to reset the header array zh so the program does not perform the replacements again when we scroll backwards far to read the original header if such a case happens... 
            at = bt - totalLine.Length
        End If
        If at < 1 Then
            ' These are the last shortening steps for the padded counters: "S=0000024690" becomes
            ' "S=0024690" here and "S=24690" in the next step.
            totalLine = wReplace(totalLine, "=000", "=", 0, 0, 0)
            at = bt - totalLine.Length
        End If
        If at < 1 Then
            totalLine = wReplace(totalLine, "=00", "=", 0, 0, 0)
            at = bt - totalLine.Length
        End If
        If at < 1 Then
            If fnPtr(fileChannel, 3) = 2 Then
                zh(0) = "!W"
                zh(1) = "!X"
                zh(3) = ""
                zh(5) = ""
                For at = 6 To zh.Length - 1
                    zh(at) = ""
                Next
            Else
                For at = 7 To zh.Length - 1
                    zh(at) = ""
                Next
                zh(1) = "%"
            End If
            totalLine = joinArray(zh, w09)
        End If
        ' A line break left in the header becomes w09, which keeps the header on one line.
        ' listReplaceChars swaps a whole CRLF pair for a single w09 before it handles a lone CR or
        ' LF.
        listReplaceChars(totalLine, fileEOL(fileChannel), w09)
        trimTU(totalLine) 'we do not want the last tab/sep of the header to separate into the first column of the first TU... 
        at = bt - totalLine.Length
        ' Nothing is written when the header already fills its room to within one line break and
        ' the L counter still appears in the old line. This keeps repeated calls from rewriting an
        ' unchanged header.
        If at > fileEOL(fileChannel).Length Or secondline.IndexOf(CStr(fnPtr(fileChannel, 7))) + 1 = 0 Then
            If at < 0 Then at = 0
            ' The padding keeps the header exactly bt characters long, so the units after it stay
            ' at the same offsets. With bt = 200, a 150-character header and CRLF, at is 50, and
            ' the header gets CRLF plus w09 padded to 48 characters.
            If at - 2 > 0 Then
                totalLine &= fileEOL(fileChannel) & w09.PadRight(at - fileEOL(fileChannel).Length, cTab)
            Else
                If at > 0 Then totalLine &= w09.PadRight(at, cTab)
            End If
            startingAt = 0L
            writeBinaryText(startingAt, totalLine, False)
            writeToString(dataBlock, 1, totalLine.Length, totalLine)
        End If
    End Sub

    ''' <summary>
    ''' Reads one block from startingAt into dataBlock, from the local stream or the server, and
    ''' sets bNextBlockPointer. The block is cut at its last line break or endEntryTag. startingAt
    ''' is ByRef and may be moved forward for UTF-8 or back for the server.
    ''' </summary>
    Public Sub readBinaryText(ByRef startingAt As Long, Optional ByVal noCache As Boolean = False)
        Dim fileBlockSizeRB As Integer
        Dim newOffset As Long
        Dim uriCommand As String = ""
        Dim fileLenBytes As Long = 11L
        Dim xat As Integer = 0
        Dim xat0 As Integer
        Dim eolPointer As Integer = 26
        Try
            If fnPtr(fileChannel, 3) = 5 Then
                fileBlockSize = 20000000
                If dataBlock.Length < 100 Or dataBlock.IndexOf("<trans-unit") = -1 Then dataBlock = singleBlock
                If dataBlock.IndexOf("<trans-unit") > -1 Then Exit Sub
            End If
            fileBlockSizeRB = fileBlockSize
            fileLenBytes = 0L
            ' These are the fallback sizes when fileBlockSize is below 32000: 10001 for the
            ' server, 180000 from disk and 20000000 for type 5.
            If fileBlockSizeRB < 32000 Then
                If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                    fileBlockSizeRB = 10001
                Else
                    fileBlockSizeRB = 180000
                End If
                If fnPtr(fileChannel, 3) = 5 Then fileBlockSizeRB = 20000000
            End If
            ' A status of -1 is still read. A status of 0 or anything below -1 stops here.
            If flObject(fileChannel).bStatus = 0 Or flObject(fileChannel).bStatus < -1 Then Exit Sub
            If startingAt < 0 Then startingAt = 0
            isLastBlock = False
            ' A filtered view lives wholly in singleBlock. It is swapped in once and marked as the
            ' last block, and nothing is read.
            If FilterIsApplied(fileChannel) = 1 Then
                If Not dataBlock.Length = singleBlock.Length Then
                    dataBlock = singleBlock
                    flObject(fileChannel).bFileLenChars = dataBlock.Length
                    isLastBlock = True
                End If
                Exit Sub
            End If

            If readBuilder Then
                strBuild0 = Nothing
                strBuild0 = New StringBuilder("")
            End If
            If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                'read from the web client...
                mtChannel = getFileNumberToDisk()
                If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Then
                    dataBlock = ""
                    Exit Sub
                End If
                ' eolPointer holds the server command code here. It is later reused as a count and
                ' then as a cut position.
                If fnPtr(fileChannel, 3) = 7 Then
                    eolPointer = 77
                Else
                    eolPointer = 26
                End If
                xat = 0
                If startingAt > flObject(fileChannel).bFileLenChars - 1000L Then
                    'for very fast computers with not so fast internet, startingAt sometimes exceeds the file length slightly and does not load anything... we disallow that.
                    startingAt = flObject(fileChannel).bFileLenChars - 15000L
                    xat = 1
                End If
                Dim count8 As Integer = 0
                Do
                    If startingAt < 0 Then startingAt = 0
                    If Not noCache Then If checkCache() Then Exit Sub
                    uriCommand = fileBlockSizeRB & "," & startingAt
                    dataBlock = postCommandWFR(eolPointer, uriCommand)
                    If startingAt > flObject(fileChannel).bFileLenChars - 15000L Then
                        'quick fix for the server messing up eol thing...
                        If countLinesIn(dataBlock, 11) < 1 Then dataBlock = "c".PadRight(22, "c"c)
                    End If
                    ' -1 =  not found.... This is the most common response even when the command works... because these commands are wrapped up so SHORT
                    If dataBlock.IndexOf(w10) = -1 And dataBlock.IndexOf(w13) = -1 And startingAt > 500L Then
                        If dataBlock.Length < 10 And dataBlock.IndexOf("Not connected", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                            If WfMessageBox("WFS replied 'not connected'", 1, "debugging") <> 1 Then
                                mtChannel = getFileNumberToDisk()
                                httpClientDispose(mtChannel)
                            End If
                            Exit Do
                        End If
                        If dataBlock.Length < 10 Then
                            If dataBlock.IndexOf("000", 0, StringComparison.OrdinalIgnoreCase) > -1 Then Exit Do
                        End If
                        ' Each retry asks for a block 8000 characters earlier. After five
                        ' step-backs, or for files under 10000 characters, the loop ends and keeps
                        ' the last reply.
                        If flObject(fileChannel).bFileLenChars < 10000L Then Exit Do
                        startingAt -= 8000L
                        count8 += 1
                        If count8 > 4 Then Exit Do
                    Else
                        If readBuilder Then strBuild0 = New StringBuilder(dataBlock)
                        Exit Do
                    End If
                Loop
            Else
                'reading from file...
                If flObject(fileChannel).bRead Is Nothing Then Exit Sub
                fileLenBytes = flObject(fileChannel).bStream.Length
                If startingAt + fileBlockSizeRB > flObject(fileChannel).bFileLenChars - 2L Then 'display the last few chars in this .txt file
                    isLastBlock = True
                    If fileBlockSizeRB < 1 Then fileBlockSizeRB = 1000
                End If
                ' UTF-16 offsets are in characters, so the bytes to read double and the seek goes
                ' to (startingAt + 1) * 2. For example, startingAt 1000 seeks to byte 2002, which
                ' skips one leading 2-byte unit.
                If flObject(fileChannel).bUnicode Mod 2 = 0 Then    'Unicode charset 2 = UTF16le w/BOM and 4 = UTF16le w/o BOM
                    fileBlockSizeRB *= 2
                    newOffset = startingAt + 1
                    flObject(fileChannel).bRead.BaseStream.Seek(newOffset * 2, SeekOrigin.Begin)
                Else
                    newOffset = startingAt
                    If flObject(fileChannel).bUnicode <> 3 Then flObject(fileChannel).bRead.BaseStream.Seek(newOffset, SeekOrigin.Begin) 'Unicode charset 3 = UTF-8 w/BOM and 5 = UTF-8 w/o BOM
                End If

                If flObject(fileChannel).bUnicode = 3 Then 'Unicode charset 3 = UTF-8 w/BOM and 5 = UTF-8 w/o BOM
                    ' UTF-8 offsets skip the BOM bytes.
                    newOffset = startingAt + flObject(fileChannel).bBomSize
                    flObject(fileChannel).bRead.BaseStream.Seek(newOffset, SeekOrigin.Begin)
                    If theJob <> 0 And Not theJob = 6 And fileBlockSize < 1000000 Then
                        dataBlock = Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(128))
                        If dataBlock.Length < 2 Then
                            dataBlock = ""
                            Exit Sub
                        End If
                        xat = 1
                        ' This steps over bytes above 127 so decoding starts on an ASCII byte
                        ' rather than inside a multi-byte UTF-8 sequence. startingAt moves with
                        ' newOffset, so the caller's position matches the bytes read.
                        Do While wAscW(wMid(dataBlock, xat, 1)) > 127 And xat < dataBlock.Length - 1
                            xat += 1
                            newOffset += 1
                            startingAt += 1
                        Loop
                        If xat >= dataBlock.Length - 1 Then
                            flObject(fileChannel).bRead.BaseStream.Seek(newOffset, SeekOrigin.Begin)
                            dataBlock = Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(32000))
                            xat = 1
                            Do While wAscW(wMid(dataBlock, xat, 1)) > 127 And xat < dataBlock.Length - 1
                                xat += 1
                                newOffset += 1
                                startingAt += 1
                            Loop
                        End If
                        If xat > 1 Then flObject(fileChannel).bRead.BaseStream.Seek(newOffset, SeekOrigin.Begin)
                    End If
                End If

                If Not noCache Then If checkCache() Then Exit Sub

                If readBuilder Then
                    'this is 60% faster than when no strBuilder is used. This makes a big difference when on the dictionary search with very large dictionaries... 
                    If flObject(fileChannel).bUnicode Mod 2 = 0 Then 'Unicode charset 2 = UTF16le w/BOM and 4 = UTF16le w/o BOM
                        strBuild0 = New StringBuilder(Encoding.Unicode.GetString(flObject(fileChannel).bRead.ReadBytes(fileBlockSizeRB)))
                    Else
                        strBuild0 = New StringBuilder(Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(fileBlockSizeRB)))
                    End If
                    If flObject(fileChannel).bUnicode = 3 Then
                        'set the seek point again to the start of the UTF8 multi-byte char if any...
                        flObject(fileChannel).bRead.BaseStream.Seek(newOffset, SeekOrigin.Begin)
                        ' ReadBytes counts bytes, so a UTF-8 block holds up to fileBlockSizeRB
                        ' bytes and usually fewer characters.
                        strBuild0 = New StringBuilder(Encoding.UTF8.GetString(flObject(fileChannel).bRead.ReadBytes(fileBlockSizeRB)))
                    End If
                    dataBlock = strBuild0.ToString
                Else
                    If flObject(fileChannel).bUnicode Mod 2 = 0 Then 'Unicode charset 2 = UTF16le w/BOM and 4 = UTF16le w/o BOM
                        dataBlock = Encoding.Unicode.GetString(flObject(fileChannel).bRead.ReadBytes(fileBlockSizeRB))
                    Else
                        If flObject(fileChannel).bUnicode = 3 Then ' Unicode charset 3 = UTF-8 w/BOM and 5 = UTF-8 w/o BOM
                            flObject(fileChannel).bRead.BaseStream.Seek(newOffset, SeekOrigin.Begin)
                            dataBlock = Encoding.UTF8.GetString(flObject(fileChannel).bRead.ReadBytes(fileBlockSizeRB))
                        Else
                            dataBlock = Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(fileBlockSizeRB))
                        End If
                    End If
                End If

                ' A newOffset below 100 is taken as the first read of the file, and only then are
                ' line endings detected.
                If newOffset < 100L Then
                    'First time reading the file...
                    If fnPtr(fileChannel, 3) = 5 Then
                        If dataBlock.IndexOf("-00000000B-") > -1 Then Call updateXlfCounters(dataBlock)
                        singleBlock = dataBlock
                    End If

                    fileEOL(fileChannel) = w1310        'Values for fileEOL(fileChannel) are:  vbCr & vbLf, vbLf, or vbCr and  will be reset below...
                    isOnlyLF(fileChannel) = False       'When reading the file for the first time, we detect whether eol mode is single (vbLf, vbCr) or double (crlf) for txt type files... 
                    xat0 = 1                            '...When the file is reloaded (e.g. after Preview All option) we only need to search for fileEOL(fileChannel), since any inaccuracy at this point would corrupt the file...
                    xat = 0                             'Setting a fileEOL(fileChannel) value when file type is WfsWordCount or Solnorix Classic TM translation was causing the file to be exported as a single block without any eol!  
                    eolPointer = 0
                    ' At most 20 CRs are sampled. If more than 16 are seen and fewer than half are
                    ' followed by LF, the file is taken as CR-only; for example, 20 CRs with 6
                    ' followed by LF gives w13.
                    Do Until eolPointer >= 20 Or dataBlock.Length <= xat0 + 3
                        xat0 = dataBlock.IndexOf(w13, xat0 + 3) + 1
                        If xat0 = 0 Or xat0 > dataBlock.Length - 1 Then Exit Do
                        If wMid(dataBlock, xat0 + 1, 1) = w10 Then xat += 1
                        eolPointer += 1
                    Loop
                    If eolPointer > 16 Then
                        If xat < eolPointer / 2 Then fileEOL(fileChannel) = w13
                    End If

                    ' let's check again if the eol delimiter is vbLf only... 
                    If eolPointer < 2 And xat < 2 And dataBlock.Length > 1000 Then
                        '....as it is more likely encountered than a file with no eol chars of any type at all...
                        xat0 = 1
                        xat = 0
                        eolPointer = 0
                        Do Until eolPointer >= 20
                            xat0 = dataBlock.IndexOf(w10, xat0 + 4 - 1) + 1
                            If xat0 < 4 Then Exit Do
                            If wMid(dataBlock, xat0 - 1, 1) <> w13 Then xat += 1
                            eolPointer += 1
                        Loop

                        ' LF-only mode needs more than 10 of the first 20 LFs to lack a preceding
                        ' CR. A block of 1000 characters or fewer is never checked and keeps
                        ' w1310.
                        If eolPointer > 10 And xat > 10 Then
                            fileEOL(fileChannel) = w10
                            isOnlyLF(fileChannel) = True
                        End If
                    End If
                End If

                'if the eolPointer is after the last/first eol char in the block... truncate this block and store that last incomplete segment in bNextBlockPointer
                If dataBlock.Length > 10 And Not fnPtr(fileChannel, 3) = 5 Then
                    xat = 0
                    If fnPtr(fileChannel, 5) <> 0 Then  'to avoid breaking in the middle of possibly nested endEntryTags
                        eolPointer = dataBlock.LastIndexOf(endEntryTag) + 1
                        If eolPointer > 0 Then
                            eolPointer += endEntryTag.Length
                        Else
                            eolPointer = dataBlock.Length
                        End If
                    Else
                        eolPointer = dataBlock.LastIndexOf(w10) + 1
                        xat = dataBlock.LastIndexOf(w13) + 1
                        ' A CR directly before the last LF is a CRLF pair, so the cut stays at the
                        ' LF.
                        If Not xat = eolPointer - 1 Then
                            If xat > 0 And xat < eolPointer Or eolPointer = 0 Then eolPointer = xat
                        End If
                    End If

                    ' A cut point in the first half of the block, or one that would leave more
                    ' than 90000 characters for the next read, is ignored and the whole block is
                    ' kept. With a 180000-character block, a last line break at 80000 keeps all
                    ' 180000.
                    If eolPointer <= dataBlock.Length / 2 Or (dataBlock.Length - eolPointer > 90000) Then eolPointer = dataBlock.Length
                    ' For UTF-8 the next pointer is a byte offset. It is the bytes requested, less
                    ' the dropped tail's characters (xat0) and less the value diffUTF16toUTF8
                    ' returns for that tail.
                    If flObject(fileChannel).bUnicode = 3 Then
                        xat = diffUTF16toUTF8(wMid(dataBlock, eolPointer, -1))
                        xat0 = dataBlock.Length - eolPointer
                        flObject(fileChannel).bNextBlockPointer = startingAt + (fileBlockSizeRB - xat0 - xat)
                    Else
                        flObject(fileChannel).bNextBlockPointer = startingAt + eolPointer
                    End If
                    If eolPointer > 1 And eolPointer < dataBlock.Length - 1 Then
                        dataBlock = dataBlock.Substring(0, eolPointer - 1)
                        If readBuilder Then strBuild0.Length = eolPointer
                    End If
                End If
            End If
            If dataBlock Is Nothing Then dataBlock = ""
            ' Only blocks over 1000 characters on channels 0 to 7 are cached.
            If Not noCache And dataBlock.Length > 1000 Then
                If fileChannel < 8 Then recordCache()
            End If
            If fnPtr(fileChannel, 3) = 5 Then Call changeVbLfOnlyToVbCrLf(dataBlock)

            If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                If dataBlock.Length > 8 Then
                    xat = dataBlock.LastIndexOf(w13) + 1
                    ' The server appends a number after the last CR, within the last 20
                    ' characters. That number is parsed and removed, and the block is closed with
                    ' w1310.
                    If dataBlock.Length > 10 And xat > dataBlock.Length - 20 And xat > 0 Then
                        fileLenBytes = CLng(wVal(wMid(dataBlock, xat + 1, -1), False))
                        dataBlock = wMid(dataBlock, 1, xat - 1) & w1310
                        'for UTF-8 files the WFS counts the number of bytes instead of the number of characters.... therefore we must adjust the eof pointer accordingly...
                        If flObject(fileChannel).bUnicode = 3 Then
                            fileLenBytes -= Encoding.UTF8.GetBytes(dataBlock).Length - dataBlock.Length
                        End If
                        flObject(fileChannel).bBlockPointer = fileLenBytes - (xat - 1)
                    End If
                    flObject(fileChannel).bNextBlockPointer = flObject(fileChannel).bBlockPointer + dataBlock.Length
                Else
                    ' A reply of 8 characters or fewer puts the next pointer 1000 past the file
                    ' length.
                    flObject(fileChannel).bNextBlockPointer = flObject(fileChannel).bFileLenChars + 1000L
                End If
            End If

            If fnPtr(fileChannel, 3) = 5 Then If Not singleBlock.Length = dataBlock.Length Then singleBlock = dataBlock

        Catch ex As Exception
            Call debugSub(ex)
            ' Any exception sets bStatus to 0, so later calls here and in updateTxtHeader return
            ' at their status checks.
            flObject(fileChannel).bStatus = 0
            If FilterIsApplied(fileChannel) < 1 Then dataBlock = ""
        End Try

    End Sub

    ''' <summary>
    ''' A block is converted only when it looks LF-only. At least nine LFs after the first two
    ''' characters must be sampled, and fewer than half of them may follow a CR; with 10 sampled, at
    ''' most 5 may. Starting at index 2 keeps atpos - 1 from going negative.
    ''' </summary>
    Public Sub changeVbLfOnlyToVbCrLf(ByRef theBlock As String)
        Dim atpos As Integer = 2
        Dim te1 As Integer
        Dim te2 As Integer = 1
        Do
            If atpos > theBlock.Length - 1 Then Exit Do
            atpos = theBlock.IndexOf(w10, atpos)
            If atpos < 0 Then Exit Do
            If theBlock.IndexOf(w13, atpos - 1) = atpos - 1 Then te1 += 1
            atpos += 2
            If atpos > theBlock.Length Then Exit Do
            te2 += 1
            If te2 > 10 Then Exit Do
        Loop
        If te1 < te2 / 2 And te2 > 9 Then
            ReplaceIfFound(theBlock, w1310, w10, 0)
            ReplaceIfFound(theBlock, w10, w1310, 0)
        End If
    End Sub

    Public Sub SimpleQuotesDashesApostrophes(ByRef strT As String)
        'replace guillemets and unbreakable spaces by simple spaces... and apostrophe and simple quotes by the apostrophe char...
        'unbreakable spaces are definitely causing trouble in unicode .txt files, unfortunately also are breaking the visualization in the listbox... 
        'an unbreakable space can be searched for as  & #160;  but without the spaces in between the 3 chars composing the HTML tag... 
        '...and an ascii 160 from the numeric keypad alt+0160 will crash the program....
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t3 As Integer
        Dim t0 As Integer
        ' The spaces inside guillemets are removed only when the text also holds a non-breaking
        ' space.
        If strT.IndexOf(w160) > -1 Then
            strT = wReplace(strT, w160, " ", 0, 0, 0) ' the unbreakable space in Html is defined as a named entity: &nbsp; ...which is encoded as the following numeric entity:  &#160;
            If strT.IndexOf(ChrW(171) & " ") > -1 Then
                strT = wReplace(strT, ChrW(171) & " ", ChrW(171), 0, 0, 0)
            End If
            If strT.IndexOf(" " & ChrW(187)) > -1 Then
                strT = wReplace(strT, " " & ChrW(187), ChrW(187), 0, 0, 0)
            End If
        End If

        If strT.IndexOf(ChrW(146)) > -1 Then   '...this is not the automatic apostroph on Mac computers... those would be correctly defined as ' (not opened and not closed...)
            ' Each ChrW(145) is paired with the next ChrW(146) before the following CR, and both
            ' become w34. Unpaired ones are left for the passes below, and the loop stops after
            ' 1000 rounds.
            t1 = strT.IndexOf(ChrW(145)) + 1
            t0 = 0
            Do While t1 > 0
                t2 = strT.IndexOf(ChrW(146), t1 - 1) + 1
                t3 = strT.IndexOf(w13, t1 - 1) + 1
                If t2 < 1 Then Exit Do
                If t3 = 0 Then t3 = t2 + 1
                If t2 > t1 And t3 > t2 Then
                    writeToString(strT, t1, 1, w34)
                    writeToString(strT, t2, 1, w34)
                    t1 = t2 + 1
                Else
                    t1 = t2 + 1
                End If
                t1 = strT.IndexOf(ChrW(145), t2 - 1) + 1
                t0 += 1
                If t0 > 999 Then Exit Do
            Loop
            t0 = 0
            Do While strT.IndexOf(ChrW(146)) > -1
                writeToString(strT, strT.IndexOf(ChrW(146)) + 1, 0, ChrW(39))
                t0 += 1
                If t0 > 999 Then Exit Do
            Loop
        End If
        If strT.Any(Function(c As Char) listOfQuotes.Contains(c)) Then
            listReplaceChars(strT, listOfQuotes, w34)
        End If
        If strT.IndexOf(ChrW(150)) > -1 Or strT.IndexOf(ChrW(151)) > -1 Then
            listReplaceChars(strT, ChrW(150) & ChrW(151), "-")
        End If
        If strT.IndexOf(ChrW(146)) > -1 Or strT.IndexOf(ChrW(96)) > -1 Then
            listReplaceChars(strT, ChrW(146) & ChrW(96), "'")
        End If
    End Sub

    ''' <summary>
    ''' The whole needle string is replaced first, then each needle character. This order matters
    ''' for sequences: with CRLF as needles and a tab as repChar, a CRLF pair gives one tab, not
    ''' two. A null hayStack becomes "".
    ''' </summary>
    Public Sub listReplaceChars(ByRef hayStack As String, ByVal allNeedles As String, Optional ByVal repChar As String = "")
        If hayStack Is Nothing Then
            hayStack = ""
        Else
            If hayStack.IndexOf(allNeedles) > -1 Then hayStack = hayStack.Replace(allNeedles, repChar)
            For Each theNeedle As Char In allNeedles
                If hayStack.IndexOf(theNeedle) > -1 Then hayStack = hayStack.Replace(theNeedle, repChar)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Tags &amp;tA;, &amp;tB; and so on (from ChrW(65) upward) are spaced out, stopping at the
    ''' first letter not found, so a tag after a gap is not spaced. Double spaces are then collapsed
    ''' and the ends trimmed.
    ''' </summary>
    Public Sub separateTags(ByRef strT As String)
        Dim t1 As Integer = 1
        Do While t1 <= 256
            If strT.IndexOf("&t" & ChrW(64 + t1) & ";") > -1 Then
                strT = wReplace(strT, "&t" & ChrW(64 + t1) & ";", " &t" & ChrW(64 + t1) & "; ", 0, 0, 0)
            Else
                Exit Do
            End If
            t1 += 1
        Loop
        If strT.IndexOf("  ") > -1 Then
            StripMultipleSpaces(strT)
        End If
        strT = strT.Trim

    End Sub

    Public Sub separatePtxTags(ByRef strT As String)
        'allow wf style tags with ptx tags...we cannot afford a space inside a ptx tag that is meant to be splitted into the two outer columns...
        If strT.IndexOf(lessThan) > -1 Then
            ' Spacing is added only when lessThan is present, so a lone moreThan stays joined.
            strT = wReplace(strT, lessThan, " " & lessThan, 0, 0, 0)
            strT = wReplace(strT, moreThan, moreThan & " ", 0, 0, 0)
        End If
        If strT.IndexOf("  ") > -1 Then
            strT = wReplace(strT, "  ", " ", 0, 0, 0).Trim
        Else
            strT = strT.Trim
        End If
    End Sub

    ''' <summary>
    ''' There are three slots: the block at pointer 0 goes to entries 0 and 1, one within
    ''' fileBlockSize of the end to entries 2 and 3, and any other to entries 4 and 5. A key joins
    ''' pointer and channel with no separator; for example, pointer 180000 on channel 2 gives "
    ''' 1800002 ". Limiting channels to 0 to 7 keeps the channel a single trailing digit.
    ''' </summary>
    Public Sub recordCache()
        If fileChannel > 7 Then Exit Sub
        If flObject(fileChannel).bBlockPointer = 0L Then
            dataBlockCache(0) = dataBlock
            dataBlockCache(1) = " " & flObject(fileChannel).bBlockPointer & fileChannel & " "
        ElseIf flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - fileBlockSize Then
            dataBlockCache(2) = dataBlock
            dataBlockCache(3) = " " & flObject(fileChannel).bBlockPointer & fileChannel & " "
        Else
            dataBlockCache(4) = dataBlock
            dataBlockCache(5) = " " & flObject(fileChannel).bBlockPointer & fileChannel & " "
        End If
    End Sub

    ''' <summary>
    ''' Units are sent to the server in batches. With no client, a status below -1 or theJob other
    ''' than 11, the pending strBuild1 text is discarded.
    ''' </summary>
    Public Sub writeTUsIntoWFS(ByVal theString As String)
        Dim fourLines() As String
        Dim wfsCommand As Integer = 10
        If strBuild1 Is Nothing Then strBuild1 = New StringBuilder("")
        If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or Not theJob = 11 Then
            strBuild1.Length = 0
            Exit Sub
        End If
        ' Command 52 is used for type 7 on channel 9 and 10 otherwise. The choice is made only
        ' while more than 10 characters are pending.
        If theJob = 11 And strBuild1.Length > 10 And fnPtr(9, 3) >= 6 Then
            If fnPtr(9, 3) = 7 Then
                wfsCommand = 52
            Else
                wfsCommand = 10
            End If
        End If
        ' When writeBuilder is set, the buffered text replaces theString.
        If writeBuilder(fileChannel) Then theString = strBuild1.ToString
        strBuild1.Length = 0
        catTool.singleParagraphs(theString, True, False)
        fourLines = theString.Split(CChar(w13))
        For Each xEntry As String In fourLines
            ' Pieces of 3 characters or fewer are dropped, and each kept piece gets its CR back.
            If xEntry.Length > 3 Then
                strBuild1.Append(xEntry & w13)
                ' A batch is flushed once it passes 28000 characters, with a 500 ms pause after
                ' each post. The final remainder is sent only if it is over 10 characters.
                If strBuild1.Length > 28000 Then
                    postCommandWFR(wfsCommand, strBuild1.ToString)
                    waitMilliSeconds(500, False)
                    strBuild1.Length = 0
                End If
            End If
        Next
        If strBuild1.Length > 10 Then
            postCommandWFR(wfsCommand, strBuild1.ToString)
            waitMilliSeconds(500, False)
            strBuild1.Length = 0
        End If
    End Sub

End Module
