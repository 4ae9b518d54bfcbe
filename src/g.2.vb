' Opens a channel's data source and reads text from it. openBinaryFile sends names containing
' "://" to openWFSconnection. For local files it fills the channel's flObject entry: streams, the
' bUnicode encoding code (1 ANSI, 2 UTF-16 LE, -2 UTF-16 BE, 3 UTF-8), bBomSize, bStatus and
' bFileLenChars. readBinaryTextRaw later uses these to turn character offsets into byte offsets
' and decode. The encoding is settled in stages: BOM bytes, then a zero-byte count, then
' isFileUTF8 for files still marked ANSI. checkCache reuses dataBlock from dataBlockCache, and
' SegmentSignatureTM builds a short segment signature in strBuild3.
Imports System.IO
Imports System.Text

Partial Module MachineTranslation

    ''' <summary>
    ''' Opens a server channel in mtChannel and works out its encoding and length from the details
    ''' string. It suspends grid events while doing so, and for non-database channels it resets the
    ''' grid column setup.
    ''' </summary>
    Public Sub openWFSconnection()

        ' establish connection with WFS
        ' -----------------------------
        '
        Dim fileDetailsResult, tempString As String
        Dim tempInteger As Integer
        Dim normalGridUpdate, normalGridBusy As Boolean
        '
        fileDetailsResult = ""
        tempString = ""
        ' The caller's blockEvents and isGridBusy values are saved so they can be restored at the
        ' end, whether or not the connection succeeds.
        normalGridUpdate = blockEvents
        normalGridBusy = isGridBusy
        ' Escape or quit returns before the flags are changed, so nothing needs restoring.
        If isEscape = True Or isQuit = True Then Exit Sub
        blockEvents = True
        isGridBusy = True
        mtChannel = getFileNumberToDisk()
        If connectWFR() = True Then
            ' default:
            fileDetails(mtChannel) = ""
            ' Defaults for a fresh connection: an empty details entry, a block size of 10001, zero
            ' length and encoding code 2, which stays in force unless the details below say
            ' otherwise.
            fileBlockSize = 10001
            flObject(mtChannel).bFileLenChars = 0
            flObject(mtChannel).bUnicode = 2
            '
            getServerCounters(fileDetailsResult)
            '
            If flObject(mtChannel).bFileLenChars < 1 Then
                ' If the server reported no length, httpHelp is called and the result is forced to
                ' "A". Its length is 1, which takes the failure branch below without the
                ' "connection failed" message, since that message only appears for an empty
                ' result.
                httpHelp(fileURL, mtChannel)
                fileDetailsResult = "A"
            End If
            ' Any result shorter than 3 characters counts as a failed connection: the client is
            ' disposed and bStatus is set to -2.
            If fileDetailsResult.Length < 3 Then
                If fileDetailsResult.Length < 1 Then WfMessageBox("The connection failed", 0, "+Tools")
                httpClientDispose(mtChannel)
                flObject(mtChannel).bStatus = -2
            Else
                '
                If fileDetailsResult.IndexOf("UTF-8", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    ' The name is normalised to "UTF8" so the checks below only have to look for
                    ' one spelling.
                    fileDetailsResult = wReplace(fileDetailsResult, "UTF-8", "UTF8", 0, 0, 1)
                End If
                ' Channel type 7 looks for "loFileFormat=" first and falls back to
                ' "TMFileFormat="; other types search in the reverse order. The +1 turns IndexOf
                ' into a 1-based position, so 0 means not found.
                If fnPtr(mtChannel, 3) = 7 Then                    ' lookout for structured database data
                    tempInteger = fileDetailsResult.IndexOf("loFileFormat=", 0, StringComparison.OrdinalIgnoreCase) + 1
                    If tempInteger = 0 Then tempInteger = fileDetailsResult.IndexOf("TMFileFormat=", 0, StringComparison.OrdinalIgnoreCase) + 1
                Else
                    tempInteger = fileDetailsResult.IndexOf("TMFileFormat=", 0, StringComparison.OrdinalIgnoreCase) + 1
                    If tempInteger = 0 Then tempInteger = fileDetailsResult.IndexOf("loFileFormat=", 0, StringComparison.OrdinalIgnoreCase) + 1
                End If
                ' A found key is advanced by 12 of its 13 characters, so the 19-character windows
                ' read below start at its tail and take in the value.
                If tempInteger > 0 Then tempInteger += 12
                ' Without a format key, an "IsUnicode=1".."4" marker picks the name passed to
                ' writeToString. Setting tempInteger to 1 makes the checks below read from the
                ' start of the string.
                If tempInteger = 0 Then
                    If fileDetailsResult.IndexOf("IsUnicode=1", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                        writeToString(fileDetailsResult, 1, 9, "ANSI")
                        tempInteger = 1
                    End If
                    If fileDetailsResult.IndexOf("IsUnicode=2", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                        writeToString(fileDetailsResult, 1, 9, "UNICODE")
                        tempInteger = 1
                    End If
                    If fileDetailsResult.IndexOf("IsUnicode=3", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                        writeToString(fileDetailsResult, 1, 9, "UNICODEBE")
                        tempInteger = 1
                    End If
                    If fileDetailsResult.IndexOf("IsUnicode=4", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                        writeToString(fileDetailsResult, 1, 9, "UTF8")
                        tempInteger = 1
                    End If
                End If
                ' With neither a format key nor a marker, UNICODE is assumed.
                If tempInteger = 0 Then
                    tempInteger = 1
                    writeToString(fileDetailsResult, 1, 9, "UNICODE")
                End If
                ' The checks run in order and a later match overrides an earlier one. "UNICODEBE"
                ' contains "Unicode" and so gives 2, while any UTF8 match ends at 3.
                If tempInteger > 0 Then
                    If wMid(fileDetailsResult, tempInteger, 19).IndexOf("ANSI", 0, StringComparison.OrdinalIgnoreCase) > -1 Then flObject(mtChannel).bUnicode = 1
                    If wMid(fileDetailsResult, tempInteger, 19).IndexOf("Unicode", 0, StringComparison.OrdinalIgnoreCase) > -1 Or wMid(fileDetailsResult, tempInteger, 9).IndexOf("16", 0, StringComparison.OrdinalIgnoreCase) > -1 Then flObject(mtChannel).bUnicode = 2
                    If wMid(fileDetailsResult, tempInteger, 19).IndexOf("UTF8", 0, StringComparison.OrdinalIgnoreCase) > -1 Or wMid(fileDetailsResult, tempInteger, 9).IndexOf("UTF-8", 0, StringComparison.OrdinalIgnoreCase) > -1 Then flObject(mtChannel).bUnicode = 3
                End If
                ' The server length is halved for two-byte text so that bFileLenChars counts
                ' characters.
                fileDetails(mtChannel) = fileDetailsResult
                '
                If flObject(mtChannel).bUnicode = 2 Then flObject(mtChannel).bFileLenChars /= 2
                ' don't modify grid if reading data base:
                If fnPtr(mtChannel, 3) <> 5 Then
                    ' Type 7 channels get 6 grid columns and other types get 11; nCol entries 0 to
                    ' 6 are cleared in both cases.
                    If fnPtr(mtChannel, 3) = 7 Then
                        dgvColumnCount(mtChannel) = 6
                    Else
                        dgvColumnCount(mtChannel) = 11
                    End If
                    For tempInteger = 0 To 6
                        nCol(mtChannel, tempInteger) = ""
                    Next
                End If
            End If
        End If
        ' These lines also run after a failed connection, so savedEOF and savedGridCntLines always
        ' reflect the channel's state at exit.
        blockEvents = normalGridUpdate
        isGridBusy = normalGridBusy
        savedEOF = flObject(mtChannel).bFileLenChars
        savedGridCntLines = fnPtr(mtChannel, 7)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Reads the file in chunks of up to 120000 bytes, starting after a possible 3-byte BOM, for at
    ''' most 50 chunks. A chunk marks the file UTF-8 if an XML declaration names UTF-8, or if
    ''' isStringUTF8 accepts the chunk. Otherwise bUnicode keeps its value.
    ''' </summary>
    Public Sub isFileUTF8()

        ' find out if an ANSI document is UTF-8 encoded
        ' first option will be determined by the XML header
        ' if such is found, otherwise it's an educated guess based
        ' on the presence of special UTF-8 characters in the file
        '
        Dim iPtr, tempInteger, tempInteger2, tempInteger3 As Integer
        Dim passEOFadjusted As Boolean
        Dim textResult As String = ""
        Dim workOffset As Long
        '
        workOffset = flObject(fileChannel).bStream.Length
        ' "ANSI" is the default label. Files under 20 bytes keep it and are set straight to code
        ' 1.
        fileDetails(1) = "ANSI"
        If workOffset < 20 Then flObject(fileChannel).bUnicode = 1 : Exit Sub
        '
        iPtr = 0
        workOffset = 3
        tempInteger3 = 120000
        Do While iPtr < 50
            flObject(fileChannel).bRead.BaseStream.Seek(workOffset, SeekOrigin.Begin)
            '
            If workOffset + tempInteger3 > flObject(fileChannel).bStream.Length Then
                tempInteger3 = flObject(fileChannel).bStream.Length - workOffset - 2
                passEOFadjusted = True
            End If
            If tempInteger3 < 1 Then tempInteger3 = 1
            '
            textResult = Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(tempInteger3))
            '
            tempInteger2 = textResult.IndexOf("ml versio") + 1
            tempInteger = 0
            If tempInteger2 = 0 Then tempInteger2 = textResult.IndexOf("<xml ") + 1   ' in case someone forgets!
            If tempInteger2 > 0 Then tempInteger2 = textResult.IndexOf("encoding", tempInteger2 - 1, StringComparison.OrdinalIgnoreCase) + 1
            If tempInteger2 > 0 Then
                tempInteger = textResult.IndexOf("UTF-8", tempInteger2 - 1, StringComparison.OrdinalIgnoreCase) + 1
            Else
                tempInteger = 0
            End If
            If tempInteger = 0 And tempInteger2 > 0 Then tempInteger = textResult.IndexOf("UTF8", tempInteger2 - 1, StringComparison.OrdinalIgnoreCase) + 1
            ' UTF-8 only counts if it starts less than 15 characters after the start of
            ' "encoding". In encoding="UTF-8", with "encoding" at position p, "UTF-8" begins at
            ' p+10, which passes.
            If tempInteger > 0 And tempInteger > tempInteger2 And tempInteger < tempInteger2 + 15 Then
                flObject(fileChannel).bUnicode = 3
                fileDetails(1) = "UTF-8"
                Exit Sub
            End If
            If isStringUTF8(textResult) = True Then
                flObject(fileChannel).bUnicode = 3
                fileDetails(1) = "UTF-8"
                Exit Sub
            End If
            ' The loop also stops when the next chunk would run past the end of the stream.
            If passEOFadjusted = True Or workOffset + tempInteger3 > flObject(fileChannel).bStream.Length Then Exit Sub
            workOffset = workOffset + tempInteger3
            iPtr += 1
        Loop
        '
        Exit Sub
    End Sub

    ''' <summary>
    ''' Closes any open binary file on fileChannel, then tries to open the file exclusively for
    ''' read/write. Only an IOException counts as "in use": it sets bStatus to -2 and returns True.
    ''' Any other exception falls through to False.
    ''' </summary>
    Private Function IsFileOpen(file As FileInfo) As Boolean
        '
        ' used for +DB ?
        '
        Dim stream As FileStream = Nothing

        If flObject(fileChannel).bStatus > 0 Then closeBinaryFile()

        Try
            stream = file.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            stream.Close()
        Catch ex As Exception
            If TypeOf ex Is IOException Then
                flObject(fileChannel).bStatus = -2
                If stream IsNot Nothing Then
                    stream.Close()
                    stream = Nothing
                End If
                Return True
            End If
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Builds a short character signature of theSeg in strBuild3. If linePtr is at least 1, it
    ''' appends w01 plus an encoding of linePtr and the two lengths. Errors are passed to debugSub
    ''' and leave strBuild3 as built so far.
    ''' </summary>
    Public Sub SegmentSignatureTM(theSeg As String, linePtr As Long)

        Dim tempInteger As Integer
        Try
            strBuild3.Length = 0
            If theSeg.Length < 1 Then Exit Sub
            Dim segLng As Integer
            Dim tempValue, tempDblValue As Double
            '
            If languageFamily(0) = 3 Then
                Dim tempInteger2 As Integer = theSeg.Length
                segLng = 1
                If tempInteger2 > 29 Then
                    If tempInteger2 > 29 Then
                        segLng = 3
                    Else
                        segLng = 2
                    End If
                End If

                For tempInteger = 1 To theSeg.Length Step segLng
                    '
                    tempValue = 0
                    ' A digit (when segHasNumbers is set) gives the fixed value 800, and the whole
                    ' run of digits and non-letters is skipped. It then becomes character 814.
                    If segHasNumbers Then If listOfNumbers.IndexOf(wMid(theSeg, tempInteger, 1)) > -1 Then tempValue = 800

                    If tempValue = 800 Then
                        Do While (listOfNonLetters & listOfNumbers).IndexOf(wMid(theSeg, tempInteger, 1)) > -1
                            tempInteger += 1
                            If tempInteger >= tempInteger2 Then Exit Do    ' stop at end of string
                        Loop
                    Else
                        ' Otherwise characters with codes from -24576 to 13055 are skipped, then
                        ' characters found in listOfLetters. The value used is the code of the
                        ' character where skipping stopped.
                        tempValue = wAscW(wMid(theSeg, tempInteger, 1))
                        Do While tempValue < 13056 And tempValue > -24577 ' range covers most languages
                            tempInteger += 1
                            If tempInteger >= tempInteger2 Then Exit Do    ' stop at end of string
                            tempValue = wAscW(wMid(theSeg, tempInteger, 1))
                        Loop
                        Do While listOfLetters.IndexOf(wMid(theSeg, tempInteger, 1), 1) > -1
                            tempInteger += 1
                            If tempInteger >= tempInteger2 Then Exit Do    ' stop at end of string
                        Loop
                    End If

                    ' The value is folded into the range 36..32700 and offset by 14 before it
                    ' becomes a character. The signature stops at 30 characters.
                    If tempValue < 0 Then tempValue = Math.Abs(tempValue) Mod 32700
                    If tempValue > 32700 Then tempValue = tempValue Mod 32700
                    If tempValue < 36 Then tempValue = 36 + tempValue
                    strBuild3.Append(Convert.ToChar(CInt(tempValue + 14)))
                    If strBuild3.Length > 29 Then Exit For
                Next
            Else
                ' Other languages hash each space-separated word. Words starting with a digit add
                ' nothing, and the counter also counts empty words, stopping after 30.
                For Each aSeg In theSeg.Split(" "c)
                    segLng = aSeg.Length
                    If segLng > 0 Then
                        '
                        If segHasNumbers Then
                            If listOfNumbers.IndexOf(aSeg.Chars(0)) > -1 Then tempValue = 800 Else tempValue = 0
                        Else
                            tempValue = 0
                        End If
                        If tempValue = 0 Then
                            ' Each step is (value * code) Mod 26 + 1, so the result is 1..26 and
                            ' the character 15..40. If wAscW gives character codes, "cat" gives
                            ' 22, then 22*97 Mod 26 + 1 = 3, then 3*116 Mod 26 + 1 = 11, which is
                            ' character 25.
                            tempValue = wAscW(aSeg) Mod 26 + 1
                            If segLng < 3 Then
                                If segLng > 1 Then tempValue = (tempValue * wAscW(aSeg.Chars(1)) Mod 26) + 1
                            Else
                                tempValue = (tempValue * wAscW(aSeg.Chars(1)) Mod 26) + 1
                                tempValue = (tempValue * wAscW(aSeg.Chars(2)) Mod 26) + 1
                            End If
                            strBuild3.Append(Convert.ToChar(CInt(tempValue Mod 32700 + 14)))   ' fixed range for delimited files
                        End If
                    End If

                    tempInteger += 1
                    If tempInteger > 29 Then Exit For
                Next
            End If
            ' If fewer than 2 signature characters came out, one character is made from the first
            ' up to four characters. Here Mod applies to the code before multiplying, so the value
            ' can grow well past 26 before the final Mod 32700.
            If strBuild3.Length < 2 Then
                tempValue = wAscW(wMid(theSeg, 1, 1)) Mod 26 + 1
                If theSeg.Length > 1 Then tempValue = tempValue * (wAscW(wMid(theSeg, 2, 1)) Mod 26) + 1
                If theSeg.Length > 3 Then
                    tempValue = tempValue * (wAscW(wMid(theSeg, 3, 1)) Mod 26) + 1
                    tempValue = tempValue * (wAscW(wMid(theSeg, 4, 1)) Mod 26) + 1
                Else
                    If theSeg.Length > 2 Then tempValue = tempValue * (wAscW(wMid(theSeg, 3, 1)) Mod 26) + 1
                End If
                strBuild3.Append(Convert.ToChar(CInt(tempValue Mod 32700 + 14)))
            End If
            '
            If linePtr < 1 Then Exit Sub

            ' Line pointers above this bound get a fixed marker of w01 and two character-257s
            ' instead of an encoding.
            If linePtr > 2070929933 Then
                strBuild3.Append(w01 & Convert.ToChar(257) & Convert.ToChar(257))
                Exit Sub
            End If

            '
            If strBuild3.Length > 100 Then
                ' The last character packs the signature length times 256 plus the segment length,
                ' or plus 100 if the signature is longer than 100.
                tempInteger = strBuild3.Length * 256 + 100
            Else
                tempInteger = strBuild3.Length * 256 + theSeg.Length
            End If
            ' linePtr is split in base 65501, and each part is offset by 33. For example, 70000
            ' gives 1 and 4499, which become characters 34 and 4532.
            tempDblValue = linePtr \ 65501
            tempValue = linePtr Mod 65501
            strBuild3.Append(w01 & Convert.ToChar(CInt(tempDblValue + 33)) & Convert.ToChar(CInt(tempValue + 33)) & Convert.ToChar(tempInteger))
            Exit Sub
        Catch ex As Exception
            debugSub(ex)
        End Try

        Exit Sub
    End Sub

    ''' <summary>
    ''' Opens fileName(fileChannel, 0) for shared read/write and detects its encoding and BOM size.
    ''' It fills bFileLenChars, writes a small placeholder into near-empty UTF-16 or BOM-marked
    ''' UTF-8 files, and clamps the stored block pointers to the file length. Names containing "://"
    ''' go to openWFSconnection instead.
    ''' </summary>
    Public Sub openBinaryFile(createIfMissing As Boolean)
        '
        ' open file for read / write acces
        ' replace NULL with "." if it's an ANSI, UNICODE or UNICODEBE file
        '
        Dim byteArray() As Byte
        Dim tempInteger, workOffset As Integer
        Try
            If fileName(fileChannel, 0).Length < 2 Then Exit Sub
            ' check if file exists
            tempInteger = 0
            Dim tempString As String = ""
            Dim codeIndex As Integer = 320
            lastFilterInspectedBlock = -1
            If fileName(fileChannel, 0).IndexOf("://") = -1 Then
                ' A missing file is only opened (and so created by OpenOrCreate) when
                ' createIfMissing is True.
                If createIfMissing = False Then If fileExists(fileName(fileChannel, 0), False) = False Then Exit Sub
                ' manage to disconnected binary file exceptions:
                Try
                    ' tempInteger keeps the file's creation year (0 if it can't be read) until it
                    ' is copied into linePtr(codeIndex, 1). After that it is reused as a loop
                    ' counter, so the order matters.
                    tempInteger = System.IO.File.GetCreationTime(fileName(fileChannel, 0)).Year
                Catch ex As Exception
                    tempInteger = 0
                End Try
            Else
                openWFSconnection()
                Exit Sub
            End If
            '
            Try
                flObject(fileChannel).bStream = New IO.FileStream(fileName(fileChannel, 0), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim workOffset2 As Long
                workOffset2 = flObject(fileChannel).bStream.Length
                flObject(fileChannel).bRead = New BinaryReader(flObject(fileChannel).bStream)
                ' Files of 3 bytes or less skip detection and keep their previous bUnicode and
                ' bBomSize.
                If workOffset2 > 3 Then
                    ' detect the proper encoding type:
                    ' (could also be UTF-8 - will be checked out later)
                    flObject(fileChannel).bUnicode = 1
                    flObject(fileChannel).bBomSize = 0
                    flObject(fileChannel).bRead.BaseStream.Seek(0, SeekOrigin.Begin)
                    workOffset = 2000
                    If workOffset2 > 20 Then workOffset2 = 20
                    byteArray = flObject(fileChannel).bRead.ReadBytes(workOffset2)
                    ' At most 20 bytes are read. The array is padded to 11 zero-filled entries so
                    ' the BOM checks on indexes 0..2 stay in range.
                    If byteArray.Length < 10 Then ReDim Preserve byteArray(10)
                    ' The BOMs checked are FF FE for UTF-16 LE, FE FF for UTF-16 BE and EF BB BF
                    ' for UTF-8.
                    If byteArray(0) = 255 And byteArray(1) = 254 Then
                        flObject(fileChannel).bUnicode = 2
                        flObject(fileChannel).bBomSize = 2
                    End If
                    If byteArray(0) = 254 And byteArray(1) = 255 Then
                        flObject(fileChannel).bUnicode = -2
                        flObject(fileChannel).bBomSize = 2
                    End If
                    If byteArray(0) = 239 And byteArray(1) = 187 And byteArray(2) = 191 Then
                        flObject(fileChannel).bUnicode = 3
                        flObject(fileChannel).bBomSize = 3
                    End If
                    workOffset += 27
                    ' workOffset is now 2027. Only a creation year at or above it is kept in
                    ' linePtr(codeIndex, 1); anything lower stores 0.
                    If tempInteger >= workOffset Then
                        linePtr(codeIndex, 1) = tempInteger
                    Else
                        linePtr(codeIndex, 1) = 0
                    End If
                    If flObject(fileChannel).bUnicode = 1 Then
                        workOffset = 0
                        ' Without a BOM, each zero in an even byte counts -1 and each zero in an
                        ' odd byte counts +1. With 20 bytes of LE text the sum is 10 >= 10, giving
                        ' code 2. BE text gives -10 <= -10, giving -2.
                        For tempInteger = 0 To workOffset2 - 2 Step 2
                            If byteArray(tempInteger) = 0 Then workOffset -= 1
                            If byteArray(tempInteger + 1) = 0 Then workOffset += 1
                        Next
                        If workOffset >= workOffset2 / 2 Then
                            flObject(fileChannel).bUnicode = 2
                            flObject(fileChannel).bBomSize = 2
                        End If
                        workOffset2 = workOffset2 * -1
                        If workOffset <= workOffset2 / 2 Then
                            flObject(fileChannel).bUnicode = -2
                            flObject(fileChannel).bBomSize = 2
                        End If
                    End If
                End If
                flObject(fileChannel).bStatus = 1
                '
                If fileUTF8Header = True And flObject(fileChannel).bUnicode = 1 Then flObject(fileChannel).bUnicode = 3
                flObject(fileChannel).bWrite = New BinaryWriter(flObject(fileChannel).bStream)
                If flObject(fileChannel).bUnicode = 1 Then isFileUTF8()
                If flObject(fileChannel).bUnicode = 2 Then fileDetails(1) = "UTF-16 LE"
                If flObject(fileChannel).bUnicode = -2 Then fileDetails(1) = "UTF-16 BE"
                If flObject(fileChannel).bUnicode = 3 Or flObject(fileChannel).bBomSize = 3 Then fileDetails(1) = "UTF-8"
                If flObject(fileChannel).bUnicode <> 1 Then
                    ' "(BOM-less)" is added to any non-ANSI label whose BOM size is 0.
                    If flObject(fileChannel).bBomSize = 0 Then fileDetails(1) &= " (BOM-less)"
                End If
                workOffset += 27
            Catch ex As Exception
                debugReport("openBinaryFile()", "")
                ' If the open fails, bStatus 0 skips the length and placeholder steps below.
                flObject(fileChannel).bStatus = 0
            End Try
            ' give a file length of 0-7 chars a standard Windows CR LF
            If flObject(fileChannel).bStatus <> 0 Then
                ' The length includes any BOM. It is halved for either UTF-16 code (-2 Mod 2 is
                ' 0).
                flObject(fileChannel).bFileLenChars = flObject(fileChannel).bStream.Length
                If flObject(fileChannel).bUnicode Mod 2 = 0 Then flObject(fileChannel).bFileLenChars /= 2
                savedEOF = flObject(fileChannel).bFileLenChars
                ' A UTF-16 file under 8 characters is overwritten with 16 bytes: FF FE, five
                ' spaces, then CR LF, all as two-byte units. That is 8 characters, and the BOM
                ' size becomes 2.
                If flObject(fileChannel).bFileLenChars < 8 And flObject(fileChannel).bUnicode Mod 2 = 0 Then
                    ReDim byteArray(15)
                    For tempInteger = 2 To 11 Step 2
                        byteArray(tempInteger) = 32
                        byteArray(tempInteger + 1) = 0
                    Next
                    byteArray(0) = 255
                    byteArray(1) = 254
                    byteArray(12) = 13
                    byteArray(13) = 0
                    byteArray(14) = 10
                    byteArray(15) = 0
                    flObject(fileChannel).bWrite.BaseStream.Seek(0, SeekOrigin.Begin)
                    flObject(fileChannel).bWrite.Write(byteArray)
                    flObject(fileChannel).bFileLenChars = 8
                    flObject(fileChannel).bBomSize = 2
                End If
                ' A BOM-marked UTF-8 file under 8 bytes is overwritten with its BOM, five spaces
                ' and CR LF, 10 bytes in all.
                If flObject(fileChannel).bFileLenChars < 8 And flObject(fileChannel).bBomSize = 3 Then
                    ReDim byteArray(9)
                    byteArray(0) = 239
                    byteArray(1) = 187
                    byteArray(2) = 191
                    byteArray(3) = 32
                    byteArray(4) = 32
                    byteArray(5) = 32
                    byteArray(6) = 32
                    byteArray(7) = 32
                    byteArray(8) = 13
                    byteArray(9) = 10
                    flObject(fileChannel).bWrite.BaseStream.Seek(0, SeekOrigin.Begin)
                    flObject(fileChannel).bWrite.Write(byteArray)
                    flObject(fileChannel).bFileLenChars = 10
                    flObject(fileChannel).bBomSize = 3
                End If
            End If
            ' fix any out of boundaries pointers:
            If flObject(fileChannel).bFileLenChars > 100 Then
                ' For files over 100 characters, any pointer past the end is moved to half a block
                ' before the end, then floored at 0.
                If flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars Then flObject(fileChannel).bBlockPointer = CInt(flObject(fileChannel).bFileLenChars - fileBlockSize / 2)
                If flObject(fileChannel).bBlockPointer < 0 Then flObject(fileChannel).bBlockPointer = 0
                If fnPtr(fileChannel, 2) > flObject(fileChannel).bFileLenChars Then fnPtr(fileChannel, 2) = flObject(fileChannel).bFileLenChars - fileBlockSize / 2
                If fnPtr(fileChannel, 2) < 0 Then fnPtr(fileChannel, 2) = 0
                If fnPtr(fileChannel, 9) > flObject(fileChannel).bFileLenChars Then fnPtr(fileChannel, 9) = flObject(fileChannel).bFileLenChars - fileBlockSize / 2
                If fnPtr(fileChannel, 9) < 0 Then fnPtr(fileChannel, 9) = 0
            End If
            ' display security warning if any:
            If linePtr(codeIndex, 1) > 0 And securityWarning.Length < 2 Then
                ' The Base64 text is turned into securityWarning one byte per character. This only
                ' happens when linePtr(codeIndex, 1) is set and no warning has been built yet.
                byteArray1 = Convert.FromBase64String("RXhwaXJlZCBiZXRhICtUb29scy4=")
                securityWarning = ""
                For tempInteger = 0 To byteArray1.Length - 1
                    securityWarning &= Convert.ToChar(byteArray1(tempInteger))
                Next
            End If
        Catch ex As Exception
            debugReport("", "")
        End Try
        Exit Sub
    End Sub

    ''' <summary>
    ''' Reads howManyCharacters from theOffset and decodes them with the channel's encoding. If the
    ''' channel is not open, theResult is left unchanged.
    ''' </summary>
    Public Sub readBinaryTextRaw(theOffset As Long, howManyCharacters As Integer, ByRef theResult As String)
        '
        ' read text from a binary file
        '
        If flObject(fileChannel).bStatus < 1 Then Exit Sub
        ' For UTF-16 the offset and count are in characters and are doubled into bytes; for other
        ' codes they are used as bytes. Either way the BOM size is added. For example, offset 10
        ' and count 5 in UTF-16 LE read 10 bytes from byte 22.
        If flObject(fileChannel).bUnicode Mod 2 = 0 Then theOffset *= 2 : howManyCharacters *= 2

        theOffset += flObject(fileChannel).bBomSize
        If theOffset < 0 Then Exit Sub
        flObject(fileChannel).bRead.BaseStream.Seek(theOffset, SeekOrigin.Begin)
        ' The raw bytes are left in byteArray1, and the stream is rewound so the decode below
        ' reads the same range.
        byteArray1 = flObject(fileChannel).bRead.ReadBytes(howManyCharacters)
        flObject(fileChannel).bRead.BaseStream.Seek(theOffset, SeekOrigin.Begin)
        If flObject(fileChannel).bUnicode Mod 2 = 0 Then
            ' Code -2 decodes big-endian; other UTF-16 data decodes little-endian.
            theResult = If(flObject(fileChannel).bUnicode = -2, Encoding.BigEndianUnicode, Encoding.Unicode).GetString(flObject(fileChannel).bRead.ReadBytes(howManyCharacters))
        Else
            If flObject(fileChannel).bUnicode = 3 Then
                flObject(fileChannel).bRead.BaseStream.Seek(theOffset, SeekOrigin.Begin)
                theResult = Encoding.UTF8.GetString(flObject(fileChannel).bRead.ReadBytes(howManyCharacters))
            Else
                theResult = Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(howManyCharacters))
            End If
        End If
        If fnPtr(fileChannel, 3) = 5 Then changeVbLfOnlyToVbCrLf(dataBlock)
    End Sub

    ''' <summary>
    ''' Returns True if dataBlock can be served from dataBlockCache, replacing dataBlock when it
    ''' differs. Text pairs are (0,1) for the block at offset 0, (2,3) for a block within one block
    ''' size of the end, and (4,5) for any block, checked in that order.
    ''' </summary>
    Public Function checkCache() As Boolean
        '
        ' check if dataBlock was already read
        '
        If readBuilder = True Then Return False
        ' Builder reads and channels above 7 never use the cache.
        If fileChannel > 7 Then Return False
        '
        If flObject(fileChannel).bBlockPointer = 0 Then
            ' The key is the block pointer followed directly by the channel, in spaces. Pointer 12
            ' on channel 3 becomes " 123 ". Channels 0..7 are single digits, so each key stays
            ' unambiguous.
            If dataBlockCache(1).IndexOf(" " & flObject(fileChannel).bBlockPointer & fileChannel & " ") > -1 Then
                ' the file didn't change, speeding up and use cache instead:
                If dataBlockCache(0).IndexOf(wMid(dataBlock, 1, 256)) + 1 = 1 And dataBlock.Length = dataBlockCache(0).Length Then Return True
                dataBlock = dataBlockCache(0)
                Return True
            End If
        End If
        If flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - fileBlockSize Then
            ' For the tail entry, a match needs the first 256 characters of dataBlock at index 0
            ' of the cached text, plus equal length.
            If dataBlockCache(3).IndexOf(" " & flObject(fileChannel).bBlockPointer & fileChannel & " ") > -1 Then
                ' the file didn't change, speeding up and use cache instead:
                If dataBlockCache(2).IndexOf(wMid(dataBlock, 1, 256)) = 0 And dataBlock.Length = dataBlockCache(2).Length Then Return True
                dataBlock = dataBlockCache(2)
                Return True
            End If
        End If
        If dataBlockCache(5).IndexOf(" " & flObject(fileChannel).bBlockPointer & fileChannel & " ") > -1 Then
            ' the file didn't change, speeding up and use cache instead:
            '
            ' does the same as above but only they are both necessary to examine signatures and 
            ' to store them correctly
            '
            If dataBlockCache(4).IndexOf(wMid(dataBlock, 1, 256)) = 0 And dataBlock.Length = dataBlockCache(4).Length Then Return True
            ' A key hit with different text still returns True, after replacing dataBlock with the
            ' cached copy.
            dataBlock = dataBlockCache(4)
            Return True
        End If
        Return False
        '
    End Function

End Module
