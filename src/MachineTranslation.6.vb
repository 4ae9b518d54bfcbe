' Provides shared helpers for the MachineTranslation module: writing text into an open file
' channel and closing it, font setup, string utilities, building the character-class strings,
' debug output, cursor movement and folder helpers. The file methods work on
' flObject(fileChannel). Its bStatus decides what a write does: a negative status sends the text
' to writeTUsIntoWFS, and a status below one blocks the write. Failures and closing reset bStatus
' to 0. initLinguisticVariables fills module strings such as listOfWhiteSpaces, which
' trimWhiteSpaces and the cursor movers read, so it has to run before them. listReplaceSpecial
' prepares a "find:replace,..." list for ListReplace, and debugReport uses it to make control
' characters visible.
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.IO.StreamReader
Imports System.IO.Path
Imports System.Net.Http

Partial Module MachineTranslation

    ''' <summary>
    ''' Writes text at theOffset in the channel's file. The text comes from strBuild1 when
    ''' writeBuilder(fileChannel) is true, otherwise from theString. An even bUnicode means UTF-16,
    ''' where theOffset counts chars; an odd one means UTF-8, where theOffset counts bytes after the
    ''' BOM. With updateOffsetToEnd the caller's offset moves past the written text, in that same
    ''' unit.
    ''' </summary>
    Public Sub writeBinaryText(ByRef theOffset As Long, ByRef theString As String, Optional updateOffsetToEnd As Boolean = False)
        ' theLength first holds the text length for the end-of-file test, then is reused as the
        ' seek position.
        Dim theLength As Long = 0
        Dim flagLengthChanged As Boolean = False
        If theString Is Nothing Then theString = ""
        ' A negative status hands the text to writeTUsIntoWFS with no seek, and theOffset is left
        ' as it was.
        If flObject(fileChannel).bStatus < 0 Then
            writeTUsIntoWFS(theString)
            Exit Sub
        End If
        If theOffset < 0 Or flObject(fileChannel).bStatus < 1 Then Exit Sub

        Try
            ' A channel without a writer is marked as status 0, so later calls exit at the status
            ' check above.
            If flObject(fileChannel).bWrite Is Nothing Then
                flObject(fileChannel).bStatus = 0
                Exit Sub
            End If
            If writeBuilder(fileChannel) Then
                theLength = strBuild1.Length
            Else
                theLength = theString.Length
            End If
            ' This test counts chars; the UTF-8 branch repeats it with the byte count.
            If theOffset + theLength > flObject(fileChannel).bFileLenChars Then flagLengthChanged = True
            If flObject(fileChannel).bUnicode Mod 2 = 0 Then
                If theOffset < 0 Then theOffset = 0
                ' The seek position is in bytes: the chars before the offset plus the BOM
                ' (bBomSize is bytes, halved to chars), then doubled. For example, offset 10 with
                ' bBomSize 2 gives (10 + 1) * 2 = 22.
                theLength = theOffset + CInt(flObject(fileChannel).bBomSize / 2)
                theLength = theLength * 2
                flObject(fileChannel).bWrite.BaseStream.Seek(theLength, IO.SeekOrigin.Begin)
                If writeBuilder(fileChannel) Then
                    ' A missing builder is replaced by an empty one, so this branch writes zero
                    ' bytes instead of failing.
                    If strBuild1 Is Nothing Then strBuild1 = New Text.StringBuilder("")
                    flObject(fileChannel).bWrite.Write(System.Text.Encoding.Unicode.GetBytes(strBuild1.ToString()))
                    If updateOffsetToEnd Then theOffset += strBuild1.Length
                Else
                    If theString = Nothing Then theString = ""
                    ' Empty text returns here, before the flush and before the length refresh
                    ' after the Try.
                    If theString.Length < 1 Then Exit Sub
                    flObject(fileChannel).bWrite.Write(System.Text.Encoding.Unicode.GetBytes(theString))
                    If updateOffsetToEnd Then theOffset += theString.Length
                End If
            Else
                If theOffset < 0 Then theOffset = 0
                If writeBuilder(fileChannel) Then
                    If strBuild1 Is Nothing Then Exit Sub
                    If strBuild1.Length < 1 Then Exit Sub
                    ' UTF16toUTF8 leaves its result in byteArray1, which the length test, seek and
                    ' write below use.
                    UTF16toUTF8(strBuild1.ToString)
                Else
                    If theString = Nothing Then theString = ""
                    If theString.Length < 1 Then Exit Sub
                    UTF16toUTF8(theString)
                End If
                ' Here the offset and bBomSize are both bytes, so they add directly: offset 10
                ' with bBomSize 3 seeks to 13.
                theLength = theOffset + flObject(fileChannel).bBomSize
                If theOffset + byteArray1.Length > flObject(fileChannel).bFileLenChars Then flagLengthChanged = True
                flObject(fileChannel).bWrite.BaseStream.Seek(theLength, IO.SeekOrigin.Begin)
                flObject(fileChannel).bWrite.Write(byteArray1)
                If updateOffsetToEnd Then theOffset += byteArray1.Length
            End If
            ' The writer and its base stream are flushed after each write, so nothing stays
            ' buffered for the next reader or for closeBinaryFile.
            flObject(fileChannel).bWrite.BaseStream.Flush()
            flObject(fileChannel).bWrite.Flush()
        Catch ex As Exception
            debugSub(ex)
            ' A failed write sets status 0, so later calls exit at the status check until the
            ' status is raised again.
            flObject(fileChannel).bStatus = 0
        End Try
        ' This runs after the Try, so the stored length is refreshed even when the write failed.
        ' The end was compared in the file's offset unit before writing, so only writes that passed the old
        ' end trigger this.
        If flagLengthChanged Then
            ' When fnPtr(fileChannel, 3) is 5, the new length is taken from dataBlock instead of
            ' the stream.
            If fnPtr(fileChannel, 3) = 5 Then
                flObject(fileChannel).bFileLenChars = dataBlock.Length
            Else
                flObject(fileChannel).bFileLenChars = flObject(fileChannel).bStream.Length
            End If
            ' For UTF-16 the byte length is halved to match the char offsets, so 22 bytes are
            ' stored as 11.
            If flObject(fileChannel).bUnicode Mod 2 = 0 Then flObject(fileChannel).bFileLenChars /= 2
        End If
    End Sub

    ''' <summary>
    ''' Closes the reader, writer and stream of the channel. A file name containing "://" is treated
    ''' as remote: no stream is closed, and the channel from getFileNumberToDisk is disconnected
    ''' through DisconnectWFR only if it has an HTTP client and status -1.
    ''' </summary>
    Public Sub closeBinaryFile()
        Try
            If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                mtChannel = getFileNumberToDisk()
                If Not flObject(mtChannel).bHttpClient Is Nothing Then
                    If flObject(mtChannel).bStatus = -1 Then DisconnectWFR()
                End If
                Exit Sub
            End If
            ' Each member is set to Nothing after disposal, so a repeated call skips it and null
            ' checks such as writeBinaryText's bWrite test see the channel as closed.
            If Not flObject(fileChannel).bRead Is Nothing Then
                flObject(fileChannel).bRead.Close()
                flObject(fileChannel).bRead.Dispose()
                flObject(fileChannel).bRead = Nothing
            End If
            If Not flObject(fileChannel).bWrite Is Nothing Then
                flObject(fileChannel).bWrite.Close()
                flObject(fileChannel).bWrite.Dispose()
                flObject(fileChannel).bWrite = Nothing
            End If
            If Not flObject(fileChannel).bStream Is Nothing Then
                flObject(fileChannel).bStream.Close()
                flObject(fileChannel).bStream.Dispose()
                flObject(fileChannel).bStream = Nothing
            End If
            ' Status 0 makes writeBinaryText return without writing.
            flObject(fileChannel).bStatus = 0
        Catch ex As Exception
            debugSub(ex)
        End Try
    End Sub

    Public Sub setFonts()
        ' Sizes under 8 fall back to 12.
        If gridFontSize < 8 Then gridFontSize = 12
        gridFont = New Drawing.Font(gridFontName, gridFontSize, FontStyle.Regular)
        ' The UI font is one to three points smaller than the grid font. Size 16 gives a UI font
        ' of 13 and uiRatio 1.3; size 12 gives 11, a small font of 9.35 and uiRatio 1.1.
        If gridFontSize > 13 Then
            uiFont = New Drawing.Font(gridFontName, gridFontSize - 3, FontStyle.Regular)
        ElseIf gridFontSize > 12 Then
            uiFont = New Drawing.Font(gridFontName, gridFontSize - 2, FontStyle.Regular)
        Else
            uiFont = New Drawing.Font(gridFontName, gridFontSize - 1, FontStyle.Regular)
        End If
        uiSmallFont = New Drawing.Font(uiFont.Name, CSng(uiFont.Size * 0.85), FontStyle.Regular)
        uiRatio = uiFont.Size / 10
        ' For example, grid size 8 gives a UI font of 7 and a ratio of 0.7, which falls outside
        ' 0.99 to 2 and is replaced by 1.
        If uiRatio < 0.99 Or uiRatio > 2 Then uiRatio = 1
    End Sub

    ''' <summary>
    ''' Returns the text after the first occurrence of theParam, up to a closing char, w13, w10 or
    ''' the end of the text. Returns "" when the param is absent, the text is Nothing or an error
    ''' occurs.
    ''' </summary>
    Public Function findIniParam(theText As String, theParam As String, Optional closingChars As String = "") As String
        If theText Is Nothing Then Return ""
        Try
            Dim theStart As Integer
            Dim theEnd As Integer
            Dim counter As Integer = 1
            Dim theResult As String = ""
            ' theStart is 1-based, and a match may also sit inside a longer name.
            theStart = theText.IndexOf(theParam) + 1
            If theStart < 1 Then Return ""
            If closingChars.Length > 0 Then
                'Use closingChars to find the end of the param
                If "]})>".IndexOf(closingChars) > -1 Then counter = 0
                theEnd = theText.IndexOf(wMid(closingChars, 1, 1), theStart + theParam.Length + counter - 1) + 1
                ' The second and third closing chars are tried only when the previous ones were
                ' not found, and their search starts two chars after the name.
                If theEnd = 0 And closingChars.Length > 1 Then theEnd = theText.IndexOf(wMid(closingChars, 2, 1), theStart + theParam.Length + 1) + 1
                If theEnd = 0 And closingChars.Length > 2 Then theEnd = theText.IndexOf(wMid(closingChars, 3, 1), theStart + theParam.Length + 1) + 1
            End If
            'Failing that try to find a reasonable end character
            If theEnd = 0 Then theEnd = theText.IndexOf(w13, theStart - 1, StringComparison.OrdinalIgnoreCase) + 1
            ' w10 is tried only when no w13 follows the start of the param.
            If theEnd = 0 Then theEnd = theText.IndexOf(w10, theStart - 1, StringComparison.OrdinalIgnoreCase) + 1
            ' If the end marker lies before the name or was not found, the value runs to the end
            ' of the text.
            If theEnd < theStart Then theEnd = theText.Length

            If theEnd > theParam.Length Then
                ' Example: text "size=12;", param "size", closingChars ";". theStart is 1, counter
                ' stays 1, ";" is found at 0-based index 7 so theEnd is 8, and wMid(text, 5, 3)
                ' gives "=12".
                theResult = wMid(theText, theStart + theParam.Length, theEnd - theStart - theParam.Length)
                If closingChars.Length > 0 Then
                    ' Up to two leading chars that are "=" or a closing char are dropped, so "=12"
                    ' becomes "12".
                    If ("=" + closingChars).IndexOf(wMid(theResult, 1, 1)) > -1 Then theResult = wMid(theResult, 2)
                    If ("=" + closingChars).IndexOf(wMid(theResult, 1, 1)) > -1 Then theResult = wMid(theResult, 2)
                End If
                If theResult Is Nothing Then theResult = ""
                Return theResult
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Sub trimWhiteSpaces(ByRef theText As String, Optional addWhiteSpaces As String = "", Optional theDirection As Integer = 0)
        ' theDirection: 0 = both, 1 = right, -1 = left
        If theText Is Nothing Then theText = ""
        If theText.Length < 1 Then Exit Sub
        ' Direction 0 with at most one extra char uses String.Trim over allWhite, and unlike the
        ' loops below it can leave an empty string.
        If theDirection = 0 And addWhiteSpaces.Length < 2 Then
            If addWhiteSpaces.Length = 1 Then
                ' The extra char goes into slot 9 of the shared allWhite array for this one trim.
                ' The slot is then reset to code point 9876, so later trims do not strip the
                ' caller's char.
                allWhite(9) = CChar(addWhiteSpaces)
                theText = theText.Trim(allWhite)
                allWhite(9) = Convert.ToChar(9876)
            Else
                theText = theText.Trim(allWhite)
            End If
            Exit Sub
        End If
        If theDirection > -1 Then
            If addWhiteSpaces.Length > 0 Then
                ' The extra chars are merged with listOfWhiteSpaces, so one loop strips both.
                addWhiteSpaces += listOfWhiteSpaces
                ' These char-by-char loops stop with one char left, so "   " trimmed on the right
                ' gives " ".
                While addWhiteSpaces.IndexOf(theText.Substring(theText.Length - 1)) > -1 And theText.Length > 1
                    theText = theText.Substring(0, theText.Length - 1)
                End While
            ElseIf theDirection = 0 Then
                If listOfWhiteSpaces.IndexOf(theText.Substring(theText.Length - 1)) > -1 Then
                    theText = theText.Trim(allWhite)
                    Exit Sub
                End If
            End If
            While listOfWhiteSpaces.IndexOf(theText.Substring(theText.Length - 1)) > -1 And theText.Length > 1
                theText = theText.Substring(0, theText.Length - 1)
            End While
        End If

        ' Trims the left side for directions 0 and -1.
        If theDirection < 1 Then
            If addWhiteSpaces.Length > 0 Then
                While (listOfWhiteSpaces & addWhiteSpaces).IndexOf(theText.Substring(0, 1)) > -1 And theText.Length > 1
                    theText = theText.Substring(1)
                End While
            Else
                While listOfWhiteSpaces.IndexOf(theText.Substring(0, 1)) > -1 And theText.Length > 1
                    theText = theText.Substring(1)
                End While
            End If

        End If
    End Sub

#Region "Initialization"

    ''' <summary>
    ''' Builds the module's character-class strings. Later lists are concatenated from earlier ones,
    ''' so the order of the steps matters.
    ''' </summary>
    Public Sub initLinguisticVariables()
        urlCache = w09
        ' lessThan and moreThan keep any value already set; defaults apply only when lessThan is
        ' empty.
        If lessThan.Length < 1 Then
            lessThan = "‹" 'chr171=«
            moreThan = "›" 'chr187=»
        End If

        nonBreakingSpace = w160
        listOfESP = w1310 & w11 & w12 & w09
        ' These four lists are built from numeric code points and are later folded into
        ' listOfNonLetters, so they must be filled first.
        listOfQuotes = Convert.ToChar(146).ToString & Convert.ToChar(145).ToString & Convert.ToChar(132).ToString & Convert.ToChar(147).ToString & Convert.ToChar(148).ToString & Convert.ToChar(171).ToString & Convert.ToChar(187).ToString & Convert.ToChar(130).ToString
        listOfApostrophes = Convert.ToChar(145).ToString & Convert.ToChar(146).ToString & Convert.ToChar(96).ToString & Convert.ToChar(180).ToString
        listOfDashes = Convert.ToChar(150).ToString & Convert.ToChar(151).ToString & Convert.ToChar(31).ToString & Convert.ToChar(30).ToString
        listOfVarious = Convert.ToChar(133).ToString & Convert.ToChar(188).ToString & Convert.ToChar(189).ToString & Convert.ToChar(190).ToString & Convert.ToChar(169).ToString & Convert.ToChar(174).ToString & Convert.ToChar(153).ToString
        RightParenthesis = ">}])'" & w34 & Convert.ToChar(187).ToString & Convert.ToChar(146).ToString & Convert.ToChar(148).ToString
        LeftParenthesis = "<{[('" & w34 & Convert.ToChar(171).ToString & Convert.ToChar(145).ToString & Convert.ToChar(146).ToString & Convert.ToChar(147).ToString
        LeftWordBorder = Space(3) & LeftParenthesis & w13 & w09 & w11 & w07 & w12 & w10 &
                         w21 & w160 & lessThan & "°.?,;&:!=+  °.?,;&:!=+ ｟［｛" & moreThan
        RightWordBorder = Space(3) & RightParenthesis & w13 & w09 & w11 & w07 & w12 & w10 &
                          w19 & w160 & moreThan & "°.?,;&:!=+ °.?,;&:!= + ）｠］｝" & lessThan
        theWordBorder = LeftWordBorder & RightWordBorder & "/\-"
        listOfHanEOS = "！．？。：‼…⁇‥"
        listOfNonLetters = "-'/[]{}().,;!?¿¡:\_=&+|<>@#*｡" & ChrW(176) & "%" & ChrW(126) & ChrW(94) & ChrW(96) & w160 & w09 & w34 & listOfQuotes & listOfDashes & listOfApostrophes & listOfVarious
        Dim i As Integer = listOfNonLetters.Length + 1
        ' Padding with 112 spaces gives writeToString one 1-based slot for each of the 112 code
        ' points 8192 through 8303, starting right after the existing text.
        listOfNonLetters &= Space(112)
        For j = 8192 To 8303
            writeToString(listOfNonLetters, i, 1, Convert.ToChar(j).ToString)
            i += 1
        Next
        listOfNonLetters = listOfNonLetters.Trim
        If ListOfSegmentBreaks.Length < 1 Then ListOfSegmentBreaks = ".?!…:"
        listOfCurrencies = "$£¥€"
        ' Fifty spaces are reserved after the ten digits. The loop writes ten pairs into positions
        ' 11 to 30; each pair is a code point from &H660 upward and the one 144 above it. The
        ' spare spaces are then removed, leaving 30 chars.
        listOfNumbers = "0123456789" & Space(50)
        i = 11
        For j = &H660 To &H669
            writeToString(listOfNumbers, i, 2, Convert.ToChar(j).ToString & Convert.ToChar(j + 144).ToString)
            i += 2
        Next
        listOfNumbers = wReplace(listOfNumbers.Trim(allWhite), " ", "")
        listOfNumbersPlusPunctuation = listOfNumbers & "-.,:/ " & w160
        ' The single capture group matches one char from the quotes, apostrophes, dashes or w160.
        myRegexQAD = New Regex("([" & listOfQuotes & listOfApostrophes & listOfDashes & w160 & "])")

        ' The letter list is built only when it is not already set.
        If listOfLetters.Length < 2 Then
            listOfLetters = Space(255)
            i = 1
            For j As Integer = 96 To 255 ' (&H60 To &HFF)
                sVar = Convert.ToChar(j).ToString
                ' Only cased chars are kept, meaning ToUpper differs from ToLower. The ignore-case
                ' check skips a lowercase code point whose form was already written by an earlier
                ' uppercase one in the range.
                If sVar.ToUpper <> sVar.ToLower And listOfLetters.IndexOf(sVar, 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                    writeToString(listOfLetters, i, 1, sVar.ToLower)
                    i += 1
                End If
            Next

            ' TrimEnd drops the unused slots of the 255, then two hyphen forms are appended.
            listOfLetters = listOfLetters.TrimEnd() & "-－"
        End If
        listOfAlphaNumerics = listOfLetters & listOfNumbers
        ' listOfWhiteSpaces is set last; trimWhiteSpaces and both cursor movers read it.
        listOfWhiteSpaces = " " & w09 & w160 & w1310 & Convert.ToChar(0).ToString() & w11 & w12 & Convert.ToChar(14).ToString()
    End Sub
#End Region

    ''' <summary>
    ''' Removes each span from Ustart through the next Uend, or overwrites it with replaceChar.
    ''' IsCase 0 matches exactly; any other value ignores case.
    ''' </summary>
    Public Sub DeleteBetween(ByRef strT As String, ByVal Ustart As String, ByVal Uend As String, Optional ByVal IsCase As Integer = 0, Optional ByVal replaceChar As Integer = 0)
        Dim i, Ipos, Epos, IposLast, Count As Integer
        Dim theComparison As StringComparison

        If IsCase = 0 Then theComparison = StringComparison.Ordinal Else theComparison = StringComparison.OrdinalIgnoreCase
        ' The whole scan repeats while Ustart still appears (this check always ignores case), at
        ' most 9 times.
        While strT.IndexOf(Ustart, 0, StringComparison.OrdinalIgnoreCase) > -1 And Count < 9
            IposLast = 1
            i = 0
            ' Each pass handles at most 999 spans.
            Do While strT.IndexOf(Ustart, IposLast - 1, theComparison) > -1 And i < 999
                Ipos = strT.IndexOf(Ustart, IposLast - 1, theComparison) + 1
                Epos = strT.IndexOf(Uend, Ipos + 1 - 1, theComparison) + 1
                If Ipos > 0 And Epos > Ipos Then
                    If replaceChar > 0 Then
                        ' Overwriting with the code point replaceChar keeps the string length, so
                        ' positions after the span do not shift.
                        writeToString(strT, Ipos, Epos - Ipos + Uend.Length, New String(Convert.ToChar(replaceChar), Epos - Ipos + Uend.Length))
                    Else
                        ' Example: "a<b>c<d>e" with "<" and ">" first becomes "ac<d>e", then
                        ' "ace".
                        strT = wMid(strT, 1, Ipos - 1) & wMid(strT, Epos + Uend.Length)
                    End If
                    ' The next search starts one char past where the span began.
                    IposLast = Ipos + 1
                    i += 1
                    If IposLast > strT.Length - 1 Then Exit Do
                Else
                    ' A Ustart without a later Uend ends this pass.
                    Exit Do
                End If
            Loop
            Count += 1
        End While
    End Sub

    ''' <summary>
    ''' Works like ListReplace, but the list may use µ for a literal comma, ï for a literal colon
    ''' and ^NNN for the char with decimal code NNN. ListReplace itself splits on real commas and
    ''' colons.
    ''' </summary>
    Public Sub listReplaceSpecial(ByRef hayStack As String, ByVal paramList As String, Optional ByVal iCase As Integer = 0)
        Dim i1 As Integer
        Dim i2 As Integer
        Dim flagHexChars As Boolean = False
        ' Commas in hayStack become a placeholder so they can match µ in the list. If hayStack
        ' already contains µ, ⍼ is used in both strings instead. For example, "aµb:x" turns "a,b"
        ' into "x".
        If paramList.IndexOf("µ") > -1 Then
            alternateCharsComma = "µ"
            If hayStack.IndexOf("µ") > -1 Then
                paramList = wReplace(paramList, "µ", "⍼")
                alternateCharsComma = "⍼"
            End If
            If hayStack.IndexOf(",") > -1 Then hayStack = hayStack.Replace(",", alternateCharsComma)
        End If
        If paramList.IndexOf("ï") > -1 Then
            alternateCharsColon = "ï"
            If hayStack.IndexOf("ï") > -1 Then
                paramList = wReplace(paramList, "ï", "ℸ")
                alternateCharsColon = "ℸ"
            End If
            If hayStack.IndexOf(":") > -1 Then hayStack = hayStack.Replace(":", alternateCharsColon)
        End If
        ' Escape any int characters
        i1 = paramList.IndexOf("^")
        ' A ^ needs three chars after it. Codes 0 to 255 become that char, padded with w06 marks
        ' that are removed afterwards; debugReport's "^000" stands for code 0.
        Do While i1 > -1 And i1 < paramList.Length - 3
            i2 = CInt(paramList.Substring(i1 + 1, 3))
            If i2 >= 0 And i2 < 256 Then
                flagHexChars = True
                writeToString(paramList, i1 + 1, 4, Convert.ToChar(i2).ToString & w06.PadRight(4, CChar(w06)))
            End If
            i1 = paramList.IndexOf("^", i1 + 1)
        Loop
        If flagHexChars Then paramList = paramList.Replace(w06, "")

        ListReplace(hayStack, paramList, iCase)

        ' The restore runs after the replacements, so placeholders produced by replacement text
        ' also become real commas or colons. The shared fields are then cleared so a later call
        ' without µ or ï skips the restore.
        If alternateCharsComma.Length = 1 Then
            If hayStack.IndexOf(alternateCharsComma) > -1 Then hayStack = wReplace(hayStack, alternateCharsComma, ",")
            alternateCharsComma = ""
        End If
        If alternateCharsColon.Length = 1 Then
            If hayStack.IndexOf(alternateCharsColon) > -1 Then hayStack = wReplace(hayStack, alternateCharsColon, ":")
            alternateCharsColon = ""
        End If
    End Sub

    ''' <summary>
    ''' Closes and disposes the form, and closes it again if a window handle still exists.
    ''' needsFocusToTarget is set even when an error was caught.
    ''' </summary>
    Public Sub closeForm(ByVal theForm As Form)
        Try
            If Not theForm.IsDisposed Then
                theForm.Close()
                theForm.Dispose()
            End If
            If theForm.IsHandleCreated Then
                theForm.Close()
                theForm.Dispose()
            End If
        Catch ex As Exception
            debugSub(ex)
        End Try
        needsFocusToTarget = True
    End Sub

    ''' <summary>
    ''' Applies comma-separated "find:replace" pairs in order, so each pair works on the result of
    ''' the earlier ones.
    ''' </summary>
    Public Sub ListReplace(ByRef hayStack As String, ByVal paramList As String, Optional ByVal iCase As Integer = 0)
        If hayStack Is Nothing Then
            hayStack = ""
            Exit Sub
        End If

        Dim splitArray() As String
        Dim elem As String
        Dim lenArray As Integer = 0
        Dim ticks As Integer

        If iCase = 0 Then
            splitArray = paramList.Split(",")
            lenArray = splitArray.Length - 1
            ' Reusing lenArray inside the loop does not change the number of iterations, because a
            ' VB For evaluates its upper bound once.
            For ticks = 0 To lenArray
                elem = splitArray(ticks)
                ' Each pair splits at its first colon: the key needs at least one char, and the
                ' replacement is the rest, which may contain colons. Entries without a colon are
                ' skipped.
                lenArray = elem.IndexOf(":")
                If lenArray > 0 Then
                    If hayStack.IndexOf(elem.Substring(0, lenArray)) > -1 Then
                        hayStack = hayStack.Replace(elem.Substring(0, lenArray), elem.Substring(lenArray + 1))
                    End If
                End If
            Next
        Else
            ' For a nonzero iCase, presence is tested with OrdinalIgnoreCase and the replacement
            ' is done by wReplace with iCase.
            splitArray = paramList.Split(",")
            lenArray = splitArray.Length - 1
            For ticks = 0 To lenArray
                elem = splitArray(ticks)
                lenArray = elem.IndexOf(":")
                If lenArray > 0 Then

                    If iCase = 0 Then
                        If hayStack.IndexOf(elem.Substring(0, lenArray)) > -1 Then
                            hayStack = hayStack.Replace(elem.Substring(0, lenArray), elem.Substring(lenArray + 1))
                        End If
                    Else
                        If hayStack.IndexOf(elem.Substring(0, lenArray), 0, StringComparison.OrdinalIgnoreCase) > -1 Then

                            hayStack = wReplace(hayStack, elem.Substring(0, lenArray), elem.Substring(lenArray + 1), 0, 0, iCase)
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when sFind was present and replaced. A Nothing sText becomes "", and a
    ''' Nothing sFind returns False.
    ''' </summary>
    Public Function ReplaceIfFound(ByRef sText As String, ByVal sFind As String, ByVal sReplace As String, Optional ByVal isCase As Integer = 0) As Boolean
        If sText Is Nothing Then
            sText = ""
            Return False
        ElseIf sFind Is Nothing Then
            sFind = ""
            Return False
        End If
        If sReplace Is Nothing Then sReplace = ""
        Try
            If isCase = 0 Then
                If sText.IndexOf(sFind) > -1 Then
                    sText = wReplace(sText, sFind, sReplace)
                    If sText Is Nothing Then sText = ""
                    Return True
                Else
                    Return False
                End If
            Else
                ' A nonzero isCase uses an invariant-culture ignore-case test and wReplace with
                ' flag 1.
                If sText.IndexOf(sFind, 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                    sText = wReplace(sText, sFind, sReplace, 0, 0, 1)
                    If sText Is Nothing Then sText = ""
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            debugSub(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Escapes &lt;, &gt; and &amp;, keeping comment markers and short entities. Each pass marks
    ''' chars with w05 and then replaces every w05 at once, so any w05 already in the segment is
    ''' converted too.
    ''' </summary>
    Public Function escapeXML_HTML(ByVal theSeg As String) As String
        'Does not anymore deal with CR/LF, SubSegments, TAB or NBSP
        Dim iBeg, iEnd, i, j As Integer
        iBeg = 0
        i = 1
        j = 0
        Do While True
            iBeg = theSeg.IndexOf("<", i - 1) + 1
            iEnd = theSeg.IndexOf(">", iBeg) + 1
            If iBeg = 0 Then Exit Do
            ' A "<" followed by "!" is kept, so "<!--" survives, while "a<b" becomes "a&lt;b".
            If Not (wMid(theSeg, iBeg + 1, 1) = "!") Then
                writeToString(theSeg, iBeg, 1, w05)
                j = 1
            End If
            i = iBeg + 1
        Loop
        If j = 1 Then theSeg = theSeg.Replace(w05, "&lt;")

        i = 1
        j = 0
        Do While True
            iBeg = theSeg.IndexOf(">", i - 1) + 1
            ' The scan stops when no > remains. A > right
            ' after - is kept so comment ends stay intact.
            If iBeg < 1 Then Exit Do
            If iBeg = 1 OrElse Not wMid(theSeg, iBeg - 1, 1) = "-" Then
                writeToString(theSeg, iBeg, 1, w05)
                j = 1
            End If
            i = iBeg + 1
        Loop
        If j = 1 Then theSeg = theSeg.Replace(w05, "&gt;")

        i = 1
        j = 0
        Do While True
            iBeg = theSeg.IndexOf("&", i - 1) + 1
            If iBeg < 1 Then Exit Do
            iEnd = theSeg.IndexOf(";", iBeg - 1) + 1
            ' An & is kept as an entity only if a ; follows within 6 positions. "&#8212;" has its
            ' ; 6 after the & and is kept, while "&#x2014;" (7 after) is escaped. This pass runs
            ' last so the &lt; and &gt; added above keep their &.
            If iEnd = 0 Or iEnd > iBeg + 6 Then
                writeToString(theSeg, iBeg, 1, w05)
                j = 1
            End If
            i = iBeg + 1
        Loop
        If j = 1 Then theSeg = theSeg.Replace(w05, "&amp;")

        ' Collapses one level of double escaping, so "&amp;amp;" becomes "&amp;".
        If theSeg.IndexOf("&amp;amp;") > -1 Then theSeg = wReplace(theSeg, "&amp;amp;", "&amp;")

        Return theSeg
    End Function


#Region "Debug"
    ''' <summary>
    ''' Shows the details only when isDebugger is set; otherwise the exception is dropped.
    ''' </summary>
    Public Sub debugSub(ByVal ex As Exception)
        If isDebugger Then WfMessageBox(ex.StackTrace & w1310 & ex.ToString, 0, "+Tools")
    End Sub

    ''' <summary>
    ''' When debugging, appends a line to debug.txt in applicationDir with a time stamp, the
    ''' mtChannel number, an optional URL and the message.
    ''' </summary>
    Public Sub debugReport(ByVal strT As String, Optional ByVal theURL As String = "")
        If Not isDebugger Then Exit Sub
        Dim startA As Integer = 0
        ' Chars 0 and 8 become spaces, and w09, w13 and w10 become visible symbols, so the entry
        ' stays on one line.
        listReplaceSpecial(strT, "^000: ,^008: ," & w09 & ":⭾," & w13 & ":¶," & w10 & ":⤶")
        Dim theTime As String = timeNow.ElapsedMilliseconds
        startA = theTime.Length
        If startA < 5 Then startA = 5
        ' Uses the last five digits of the elapsed milliseconds minus lastStop: "1234567" gives
        ' 34567 - lastStop, and shorter strings are used whole.
        startA = wIntVal(wMid(theTime, startA - 4)) - CInt(lastStop)
        strT = mtChannel.ToString.PadLeft(2, "0"c) & " " & strT
        ' The " - " separator is added only if the message does not mention "http"; otherwise the
        ' URL is appended without one.
        If theURL.Length > 0 AndAlso strT.IndexOf("http", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then theURL = " - " & theURL
        theTime = startA.ToString.PadLeft(6, "0"c) & theURL & " - " & strT & w1310

        Using writer As New IO.StreamWriter(applicationDir & "debug.txt", True)
            ' Each entry is capped at 1010 chars.
            writer.WriteLine(wMid(theTime, 1, 1010))
            writer.Flush()
            writer.Close()
            writer.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Collapses runs of spaces to single spaces.
    ''' </summary>
    Public Sub StripMultipleSpaces(ByRef strT As String)
        If strT.IndexOf("  ") < 0 Then Exit Sub
        Dim i As Integer = 16
        ' Runs of 16, 8, 4 and 2 spaces are replaced in turn. Five spaces, for example, become two
        ' after the 4-space step and one after the 2-space step.
        Do Until i < 2
            If strT.IndexOf(New String(" ", i)) > -1 Then strT = wReplace(strT, New String(" ", i), " ")
            If i = 4 Then
                If strT.IndexOf(New String(" ", 3)) > 1 Then strT = wReplace(strT, New String(" ", 3), " ")
            End If
            i = i / 2
        Loop
        i = 0
        ' Any doubles still left are collapsed in at most 20 further passes.
        Do While strT.IndexOf("  ") > -1 And i < 20
            strT = wReplace(strT, "  ", " ")
            i += 1
        Loop
    End Sub

#End Region

#Region "Moving Cursor"
    ''' <summary>
    ''' Moves the cursor by theDir over white space in strBuild0, testing the char at 0-based index
    ''' cursor - 1, and clamps the result to 1 through Length. A cursor outside 1 to Length - 1 is
    ''' left unchanged. For example, "ab  cd" with cursor 3 and direction 1 ends at 5.
    ''' </summary>
    Public Sub moveCursorOverWhiteSpacesBuilder(ByRef cursorInBuilder As Integer, Optional theDir As Integer = 1)
        ' theDir = direction 1 or -1
        ' next is outside of whiteSpaces, cursor is between characters.
        If Not (cursorInBuilder < 1 Or cursorInBuilder >= strBuild0.Length) Then
            While listOfWhiteSpaces.IndexOf(strBuild0(cursorInBuilder - 1)) > -1
                cursorInBuilder += theDir
                If cursorInBuilder < 1 Or cursorInBuilder >= strBuild0.Length Then Exit While
            End While
            If cursorInBuilder < 1 Then cursorInBuilder = 1
            If cursorInBuilder > strBuild0.Length Then cursorInBuilder = strBuild0.Length
        End If
    End Sub

    ''' <summary>
    ''' Does the same as moveCursorOverWhiteSpacesBuilder, but over dataBlock.
    ''' </summary>
    Public Sub moveCursorOverWhiteSpaces(ByRef cursorInBlock As Integer, Optional theDir As Integer = 1)
        ' theDir = direction 1 or -1
        ' next is outside of whiteSpaces, cursor is between characters.
        If Not (cursorInBlock < 1 Or cursorInBlock >= dataBlock.Length) Then
            While listOfWhiteSpaces.IndexOf(dataBlock(cursorInBlock - 1)) > -1
                cursorInBlock += theDir
                If cursorInBlock < 1 Or cursorInBlock >= dataBlock.Length Then Exit While
            End While
            If cursorInBlock < 1 Then cursorInBlock = 1
            If cursorInBlock > dataBlock.Length Then cursorInBlock = dataBlock.Length
        End If
    End Sub
#End Region

#Region "File Explorer"
    ''' <summary>
    ''' When osType is 0, the file goes to explorer.exe with its path in quotes; otherwise
    ''' Process.Start opens it directly. Errors are ignored.
    ''' </summary>
    Public Sub openProcess(ByVal theFile As String)
        Try
            If osType = 0 Then
                System.Diagnostics.Process.Start("explorer.exe", w34 & theFile & w34)
            Else
                System.Diagnostics.Process.Start(theFile)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the folder part including its trailing separator. On Windows, "C:\data\a.txt" gives
    ''' "C:\data\". A last separator within the first three chars gives "", so "C:\a.txt" returns
    ''' "".
    ''' </summary>
    Public Function getFolderFromFile(ByVal pathAndFile As String) As String
        Dim i As Integer = pathAndFile.LastIndexOf(System.IO.Path.DirectorySeparatorChar) + 1
        If i = 0 Then
            Return ""
        ElseIf i > 3 Then
            Return wMid(pathAndFile, 1, i)
        Else
            Return ""
        End If
    End Function
#End Region

End Module
