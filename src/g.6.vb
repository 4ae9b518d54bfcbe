' Provides shared helpers for the MachineTranslation module: writing text into an open channel's
' binary writer at a character offset in UTF-16 or UTF-8, closing a channel's streams, deriving UI
' fonts, reading parameter values out of text, trimming and list-driven replacing in strings,
' building the character lists used for word and sentence borders, escaping markup, and debug
' logging. Most routines work on module-level state rather than arguments: flObject, fileName and
' fnPtr are indexed by fileChannel, and strBuild0, strBuild1, dataBlock and byteArray1 are shared
' buffers, so callers set fileChannel and fill those buffers first. listOfWhiteSpaces and the
' other lists read by the trimming and cursor helpers are filled by initLinguisticVariables.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection

Partial Public Module MachineTranslation

    ''' <summary>
    ''' Writes theString, or strBuild1 when writeBuilder(fileChannel) is set, into the channel's
    ''' writer at offset theOffset, then refreshes the known file length when the write may have
    ''' extended the file.
    ''' </summary>
    Public Sub writeBinaryText(ByRef theOffset As Long, ByRef theString As String, Optional updateOffsetToEnd As Boolean = False)
        Dim addedLen As Long = 0
        Dim mustFlush As Boolean = False

        If theString Is Nothing Then theString = ""

        ' A negative status sends the text to writeTUsIntoWFS instead of a file. Status 0 or a
        ' negative offset writes nothing.
        If flObject(fileChannel).bStatus < 0 Then
            writeTUsIntoWFS(theString)
            Exit Sub
        End If

        If theOffset < 0 Or flObject(fileChannel).bStatus < 1 Then
            Exit Sub
        End If

        Try

            If flObject(fileChannel).bWrite Is Nothing Then
                ' Setting status 0 makes every later call stop at the status check until the
                ' channel is reopened.
                flObject(fileChannel).bStatus = 0
                Exit Sub
            End If

            ' At this point addedLen is the character count of the text, so mustFlush is set when
            ' the write reaches past bFileLenChars.
            If writeBuilder(fileChannel) Then
                addedLen = strBuild1.Length
            Else
                addedLen = theString.Length
            End If

            If (theOffset + addedLen > flObject(fileChannel).bFileLenChars) Then mustFlush = True

            ' An even bUnicode means UTF-16. The offset counts characters, and the BOM size is in
            ' bytes, so the byte position is (offset + BOM/2) * 2. For example, offset 10 with a
            ' 2-byte BOM seeks to byte 22. addedLen is reused here to hold that byte position.
            If flObject(fileChannel).bUnicode Mod 2 = 0 Then ' Unicode
                If theOffset < 0 Then theOffset = 0
                addedLen = theOffset + CInt(flObject(fileChannel).bBomSize / 2)
                addedLen *= 2
                flObject(fileChannel).bWrite.BaseStream.Seek(addedLen, SeekOrigin.Begin)
                If writeBuilder(fileChannel) Then
                    If strBuild1 Is Nothing Then strBuild1 = New StringBuilder("")
                    flObject(fileChannel).bWrite.Write(Encoding.Unicode.GetBytes(strBuild1.ToString))
                    ' In the UTF-16 branch the offset advances by characters written.
                    If updateOffsetToEnd Then theOffset += strBuild1.Length
                Else
                    If theString = Nothing Then theString = ""
                    If theString.Length < 1 Then Exit Sub
                    flObject(fileChannel).bWrite.Write(Encoding.Unicode.GetBytes(theString))
                    If updateOffsetToEnd Then theOffset += theString.Length
                End If
            Else ' UTF-8
                ' In the UTF-8 branch UTF16toUTF8 leaves the encoded bytes in byteArray1, and the
                ' offset is added to the BOM size without scaling. For example, offset 100 with a
                ' 3-byte BOM seeks to byte 103.
                If theOffset < 0 Then theOffset = 0
                If writeBuilder(fileChannel) Then
                    ' Empty text leaves the sub before the seek, so nothing is written or flushed.
                    If strBuild1 Is Nothing Then Exit Sub
                    If strBuild1.Length < 1 Then Exit Sub
                    UTF16toUTF8(strBuild1.ToString)
                Else
                    If theString = Nothing Then theString = ""
                    If theString.Length < 1 Then Exit Sub
                    UTF16toUTF8(theString)
                End If
                addedLen = theOffset + flObject(fileChannel).bBomSize
                flObject(fileChannel).bWrite.BaseStream.Seek(addedLen, SeekOrigin.Begin)
                flObject(fileChannel).bWrite.Write(byteArray1)
                ' The length check is repeated with the byte count, because UTF-8 output can be
                ' longer than the character count used earlier.
                If theOffset + byteArray1.Length > flObject(fileChannel).bFileLenChars Then mustFlush = True
                If updateOffsetToEnd Then theOffset += byteArray1.Length
            End If

            ' Both the writer and its base stream are flushed so that bStream.Length, read below,
            ' includes this write.
            flObject(fileChannel).bWrite.BaseStream.Flush()
            flObject(fileChannel).bWrite.Flush()

        Catch ex As Exception
            debugSub(ex)
            ' Any write error disables the channel by setting status 0.
            flObject(fileChannel).bStatus = 0
        End Try

        ' The length comes from dataBlock for the clipboard channel and from the stream otherwise.
        ' UTF-16 lengths are halved from bytes to characters, so a 400-byte stream gives 200.
        If mustFlush Then
            If fnPtr(fileChannel, 3) = 5 Then ' clipboard
                flObject(fileChannel).bFileLenChars = dataBlock.Length
            Else
                flObject(fileChannel).bFileLenChars = flObject(fileChannel).bStream.Length
            End If
            If flObject(fileChannel).bUnicode Mod 2 = 0 Then flObject(fileChannel).bFileLenChars /= 2
        End If

    End Sub

    ''' <summary>
    ''' For names containing "://" no local stream is closed. The disk channel is looked up into
    ''' mtChannel, and DisconnectWFR runs only when that channel has an HTTP client and status -1.
    ''' Other channels release their reader, writer and stream and end with status 0.
    ''' </summary>
    Public Sub closeBinaryFile()

        Try

            If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                mtChannel = getFileNumberToDisk()
                If flObject(mtChannel).bHttpClient IsNot Nothing _
                Then
                    If flObject(mtChannel).bStatus = -1 Then
                        DisconnectWFR()
                    End If
                End If
                Exit Sub
            End If

            ' Each object is set to Nothing after disposal, so a second call skips it. The reader
            ' and writer are closed before the stream they wrap.
            If flObject(fileChannel).bRead IsNot Nothing Then
                flObject(fileChannel).bRead.Close()
                flObject(fileChannel).bRead.Dispose()
                flObject(fileChannel).bRead = Nothing
            End If

            If flObject(fileChannel).bWrite IsNot Nothing Then
                flObject(fileChannel).bWrite.Close()
                flObject(fileChannel).bWrite.Dispose()
                flObject(fileChannel).bWrite = Nothing
            End If

            If flObject(fileChannel).bStream IsNot Nothing Then
                flObject(fileChannel).bStream.Close()
                flObject(fileChannel).bStream.Dispose()
                flObject(fileChannel).bStream = Nothing
            End If

            flObject(fileChannel).bStatus = 0

        Catch ex As Exception
            debugSub(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sizes below 8 are reset to 12. The UI font is 3 points smaller above 13, 2 points smaller at
    ''' 13, and 1 point smaller otherwise. For example, size 14 gives a UI font of 11, a small font
    ''' of 9.35 and uiRatio 1.1. Size 8 gives a ratio of 0.7, which is then forced to 1.
    ''' </summary>
    Public Sub setFonts()
        If gridFontSize < 8 Then gridFontSize = 12
        gridFont = New Font(gridFontName, gridFontSize, FontStyle.Regular)
        If gridFontSize > 13 Then
            uiFont = New Font(gridFontName, gridFontSize - 3, FontStyle.Regular)
        ElseIf gridFontSize > 12 Then
            uiFont = New Font(gridFontName, gridFontSize - 2, FontStyle.Regular)
        Else
            uiFont = New Font(gridFontName, gridFontSize - 1, FontStyle.Regular)
        End If
        uiSmallFont = New Font(uiFont.Name, uiFont.Size * 0.85, FontStyle.Regular)
        uiRatio = uiFont.Size / 10
        If uiRatio < 0.99 Or uiRatio > 2 Then uiRatio = 1
    End Sub

    ''' <summary>
    ''' Returns the text after theParam up to the first closing character found, otherwise up to
    ''' w13, then w10, then the end of the text. Positions are 1-based. For example, in
    ''' "a[color=red] b" with param "color" and closing "]", xb is 3, "]" gives xc 12, the 4
    ''' characters from position 8 are "=red", and the leading "=" is dropped, giving "red".
    ''' </summary>
    Public Function findIniParam(theText As String, theParam As String, Optional closingChars As String = "") As String
        Dim xa, xb, xc As Integer
        Dim xOut As String

        If theText Is Nothing Then Return ""

        Try

            xa = 1
            xOut = ""
            xb = theText.IndexOf(theParam) + 1
            If xb < 1 Then Return ""

            If closingChars.Length > 0 Then
                ' When the whole closingChars string occurs in "]})>", the search for the first
                ' closing character starts one position earlier.
                If "]})>".IndexOf(closingChars) > -1 Then xa = 0
                xc = theText.IndexOf(wMid(closingChars, 1, 1), xb + theParam.Length + xa - 1) + 1
                ' The second and third closing characters are tried only when the earlier ones are
                ' not found.
                If xc = 0 And closingChars.Length > 1 Then xc = theText.IndexOf(wMid(closingChars, 2, 1), xb + theParam.Length + 1) + 1
                If xc = 0 And closingChars.Length > 2 Then xc = theText.IndexOf(wMid(closingChars, 3, 1), xb + theParam.Length + 1) + 1
            End If
            If xc = 0 Then xc = theText.IndexOf(w13, xb - 1, StringComparison.OrdinalIgnoreCase) + 1
            If xc = 0 Then xc = theText.IndexOf(w10, xb - 1, StringComparison.OrdinalIgnoreCase) + 1

            ' A terminator found before the parameter is ignored, and the value runs to the end of
            ' the text.
            If xc < xb Then xc = theText.Length
            If xc > theParam.Length Then
                xOut = wMid(theText, xb + theParam.Length, xc - xb - theParam.Length)
                If closingChars.Length > 0 Then
                    ' Up to two leading characters taken from "=" or closingChars are removed,
                    ' covering forms such as "=[" before the value.
                    If ("=" & closingChars).IndexOf(wMid(xOut, 1, 1)) > -1 Then xOut = wMid(xOut, 2)
                    If ("=" & closingChars).IndexOf(wMid(xOut, 1, 1)) > -1 Then xOut = wMid(xOut, 2)
                End If
                If xOut Is Nothing Then xOut = ""
                Return xOut
            End If

            Return ""

        Catch
            ' Any exception, such as an out-of-range start, yields an empty result.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' theDirection 0 trims both ends, a positive value trims the right end only, and a negative
    ''' value trims the left end only. addWhiteSpaces adds characters to the set being trimmed. For
    ''' example, "  ab.." with ".," and direction 0 becomes "ab".
    ''' </summary>
    Public Sub trimWhiteSpaces(ByRef theText As String, Optional addWhiteSpaces As String = "", Optional theDirection As Integer = 0)

        If theText Is Nothing Then theText = ""
        If theText.Length < 1 Then Exit Sub

        If theDirection = 0 And addWhiteSpaces.Length < 2 Then

            If addWhiteSpaces.Length = 1 Then
                ' Slot 9 of allWhite is borrowed for the single extra character and then reset, so
                ' that slot must stay free for this use.
                allWhite(9) = CChar(addWhiteSpaces)
                theText = theText.Trim(allWhite)
                allWhite(9) = ChrW(9876)
            Else
                theText = theText.Trim(allWhite)
            End If

            Exit Sub
        End If

        If theDirection > -1 Then
            ' right trim
            If addWhiteSpaces.Length > 0 Then
                ' The loops below stop at one remaining character, so text made only of trimmable
                ' characters keeps its first character instead of becoming empty.
                addWhiteSpaces &= listOfWhiteSpaces
                Do While addWhiteSpaces.IndexOf(theText.Substring(theText.Length - 1)) > -1 And theText.Length > 1
                    theText = theText.Substring(0, theText.Length - 1)
                Loop
            Else
                If theDirection = 0 Then
                    If listOfWhiteSpaces.IndexOf(theText.Substring(theText.Length - 1)) > -1 Then
                        theText = theText.Trim(allWhite)
                        Exit Sub
                    End If
                Else
                    Do While listOfWhiteSpaces.IndexOf(theText.Substring(theText.Length - 1)) > -1 And theText.Length > 1
                        theText = theText.Substring(0, theText.Length - 1)
                    Loop
                End If
            End If
        End If

        If theDirection < 1 Then
            ' left trim
            If addWhiteSpaces.Length > 0 Then
                Do While (listOfWhiteSpaces & addWhiteSpaces).IndexOf(theText.Substring(0, 1)) > -1 And theText.Length > 1
                    theText = theText.Substring(1)
                Loop
            Else
                Do While listOfWhiteSpaces.IndexOf(theText.Substring(0, 1)) > -1 And theText.Length > 1
                    theText = theText.Substring(1)
                Loop
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills the module-level character lists for quotes, dashes, word borders, numbers, letters
    ''' and white space that the other text routines test against.
    ''' </summary>
    Public Sub initLinguisticVariables()
        Dim i, k As Integer
        Dim strEntity As String
        Dim myStringForEnclose As String = ""

        urlCache = w09

        ' lessThan and moreThan, like ListOfSegmentBreaks and listOfLetters below, are set only
        ' when empty, so values assigned earlier are kept.
        If lessThan.Length < 1 Then
            lessThan = ChrW(8249)
            moreThan = ChrW(8250)
        End If
        nonBreakingSpace = w160
        listOfESP = w1310 & w11 & w12 & w09
        listOfQuotes = ChrW(146).ToString & ChrW(145).ToString & ChrW(132).ToString & ChrW(147).ToString & ChrW(148).ToString & ChrW(171).ToString & ChrW(187).ToString & ChrW(130).ToString
        listOfApostrophes = ChrW(145).ToString & ChrW(146).ToString & ChrW(96).ToString & ChrW(180).ToString
        listOfDashes = ChrW(150).ToString & ChrW(151).ToString & ChrW(31).ToString & ChrW(30).ToString
        listOfVarious = ChrW(133).ToString & ChrW(188).ToString & ChrW(189).ToString & ChrW(190).ToString & ChrW(169).ToString & ChrW(174).ToString & ChrW(153).ToString
        RightParenthesis = ">}])'" & w34 & ChrW(187).ToString & ChrW(146).ToString & ChrW(148).ToString
        LeftParenthesis = "<{[('" & w34 & ChrW(171).ToString & ChrW(145).ToString & ChrW(146).ToString & ChrW(147).ToString

        ' A word border is any character in these lists. theWordBorder joins both sides and adds
        ' the slash, backslash and hyphen.
        LeftWordBorder = New String(" ", 3) & LeftParenthesis & w13 & w09 & w11 & w07 & w12 & w10 & w21 & w160 & lessThan & "°.?,;&:!=+  °.?,;&:!=+ ｟［｛" & moreThan
        RightWordBorder = New String(" ", 3) & RightParenthesis & w13 & w09 & w11 & w07 & w12 & w10 & w19 & w160 & moreThan & "°.?,;&:!=+ °.?,;&:!= + ）｠］｝" & lessThan
        ' the following chars cannot be used inside words:     < > { } [ ] ( ) ' " / \ - : & & °
        theWordBorder = LeftWordBorder & RightWordBorder & "/\-"

        ' HAN (Chinese) fullwidth equivalents: ！．？。：‼…⁇‥ 
        listOfHanEOS = ChrW(65281) & ChrW(65294) & ChrW(65311) & ChrW(12290) & ChrW(65306) & ChrW(8252) & ChrW(8230) & ChrW(8263) & ChrW(8229)

        listOfNonLetters = "-'/[]{}().,;!?¿¡:\_=&+|<>@#*｡" & ChrW(176).ToString & "%" & ChrW(126) & ChrW(94) & ChrW(96) & w160 & w09 & w34 & listOfQuotes & listOfDashes & listOfApostrophes & listOfVarious

        ' this is to add all invisible modifiers into listOfNonLetters

        i = listOfNonLetters.Length + 1
        ' The 112 padding spaces are overwritten in place by code points 8192 to 8303, exactly one
        ' per slot starting just after the existing text. Trim then removes any padding left over.
        listOfNonLetters = listOfNonLetters & New String(" "c, 112)
        k = 8192
        Do
            writeToString(listOfNonLetters, i, 1, ChrW(k).ToString)
            i += 1 : k += 1
        Loop While k < 8304

        listOfNonLetters = listOfNonLetters.Trim

        If ListOfSegmentBreaks.Length < 1 Then ListOfSegmentBreaks = ".?!" & ChrW(8230) & ":"

        listOfCurrencies = "$£¥€"

        ' The loop writes ten pairs, each a code point and the one 144 above it, at positions 11
        ' to 30 after the ten ASCII digits. The unused spaces are then trimmed and removed.
        listOfNumbers = "0123456789" & New String(" ", 50)

        i = 11
        For k = 1632 To 1641
            writeToString(listOfNumbers, i, 2, ChrW(k).ToString & ChrW(k + 144).ToString)
            i += 2
        Next
        strEntity = listOfNumbers.Trim(allWhite)
        listOfNumbers = wReplace(strEntity, " ", "")
        listOfNumbersPlusPunctuation = listOfNumbers & "-.,:/ " & w160
        ' The regex captures one character from the quote, apostrophe and dash lists or w160.
        myRegexQAD = New Regex("([" & listOfQuotes & listOfApostrophes & listOfDashes & w160 & "])")

        If listOfLetters.Length < 2 Then

            ' Codes 96 to 255 that have a case distinction are stored once each in lower case. The
            ' case-insensitive check stops an upper-case form from adding a second copy. Unused
            ' padding is trimmed before both hyphens are appended.
            listOfLetters = New String(" "c, 255)

            i = 1
            For k = 96 To 255
                sVar = ChrW(k).ToString
                If sVar.ToUpper <> sVar.ToLower And listOfLetters.IndexOf(sVar, 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                    writeToString(listOfLetters, i, 1, sVar.ToLower)
                    i += 1
                End If
            Next

            listOfLetters = listOfLetters.TrimEnd & "-－"

        End If

        listOfAlphaNumerics = listOfLetters & listOfNumbers

        ' This is the set that trimWhiteSpaces and the cursor helpers treat as white space.
        listOfWhiteSpaces = " " & w09 & w160 & w1310 & ChrW(0).ToString & w11 & w12 & ChrW(14).ToString

    End Sub

    ''' <summary>
    ''' Removes each span from Ustart to the end of the next Uend, or overwrites it with replaceChar
    ''' so that positions stay unchanged. For example, "a&lt;b&gt;c&lt;d&gt;e" with "&lt;" and
    ''' "&gt;" becomes "ace". The outer loop repeats up to 9 passes while Ustart is still present,
    ''' and each pass handles up to 999 spans.
    ''' </summary>
    Public Sub DeleteBetween(ByRef strT As String, ByVal Ustart As String, ByVal Uend As String, Optional IsCase As Integer = 0, Optional replaceChar As Integer = 0)
        Dim j As Integer
        Dim iEnd As Integer
        Dim iStart As Integer, xC As Integer
        Dim theStringComparison As StringComparison
        Dim i As Integer

        If IsCase = 0 Then
            theStringComparison = StringComparison.Ordinal
        Else
            theStringComparison = StringComparison.OrdinalIgnoreCase
        End If

        Do While strT.IndexOf(Ustart, 0, StringComparison.OrdinalIgnoreCase) > -1 And j < 9
            xC = 1 : i = 0

            Do While strT.IndexOf(Ustart, CInt(xC - 1), theStringComparison) > -1 And i < 999
                iStart = strT.IndexOf(Ustart, xC - 1, theStringComparison) + 1
                iEnd = strT.IndexOf(Uend, iStart + 1 - 1, theStringComparison) + 1
                ' A start without a later end stops the current pass.
                If iStart > 0 And iEnd > iStart Then
                    If replaceChar > 0 Then
                        writeToString(strT, iStart, iEnd - iStart + Uend.Length, New String(ChrW(replaceChar), iEnd - iStart + Uend.Length))
                    Else
                        strT = wMid(strT, 1, iStart - 1) & wMid(strT, iEnd + Uend.Length)
                    End If
                    ' After a removal the scan resumes just after the old start, which now holds
                    ' the text that followed the span.
                    xC = iStart + 1
                Else : Exit Do
                End If
                i += 1
                If xC > strT.Length - 1 Then Exit Do
            Loop

            j += 1
        Loop

    End Sub

    ''' <summary>
    ''' paramList holds "find:replace" pairs separated by commas, so "µ" stands for a comma and "ï"
    ''' for a colon inside a pair. The text's own commas and colons are turned into those markers
    ''' before replacing and back afterwards. For example, text "a, b" with "aµ b:aµb" becomes
    ''' "a,b".
    ''' </summary>
    Public Sub listReplaceSpecial(ByRef hayStack As String, paramList As String, Optional iCase As Integer = 0)
        Dim i, j As Integer
        Dim isConverted As Boolean = False

        If paramList.IndexOf("µ") > -1 Then
            alternateCharsComma = "µ"
            ' When the text already contains the marker, another character is used in both the
            ' text and the list, so the existing characters are not turned into commas later.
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

        ' "^nnn" with a three-digit code from 0 to 255 becomes that character, for example "^009"
        ' becomes ChrW(9). The three spare slots are filled with w06 and removed afterwards. Codes
        ' above 255 stay as literal text.
        i = paramList.IndexOf("^")
        Do While i > -1
            j = CInt(paramList.Substring(i + 1, 3))
            If j >= 0 And j < 256 Then
                isConverted = True
                writeToString(paramList, i + 1, 4, ChrW(j).ToString & w06.PadRight(4, CChar(w06)))
            End If
            ' The search resumes after the current caret, so several codes in one list are all
            ' handled.
            i = paramList.IndexOf("^", i + 1)
        Loop

        If isConverted Then paramList = paramList.Replace(w06, "")
        ListReplace(hayStack, paramList, iCase)

        If alternateCharsComma.Length = 1 Then
            If hayStack.IndexOf(alternateCharsComma) > -1 Then hayStack = wReplace(hayStack, alternateCharsComma, ",")
            ' The markers are module-level and are cleared here so the next call starts without
            ' them.
            alternateCharsComma = ""
        End If
        If alternateCharsColon.Length = 1 Then
            If hayStack.IndexOf(alternateCharsColon) > -1 Then hayStack = wReplace(hayStack, alternateCharsColon, ":")
            alternateCharsColon = ""
        End If

    End Sub

    ''' <summary>
    ''' Closes and disposes the form, and sets needsFocusToTarget even when closing throws.
    ''' </summary>
    Public Sub closeForm(theForm As Form)

        Try
            If theForm.IsDisposed = False Then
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
    ''' Each comma-separated item is split at its first colon into find and replace, so the
    ''' replacement may itself contain colons. Items without a colon are skipped. Pairs apply in
    ''' order, so later pairs see the results of earlier ones.
    ''' </summary>
    Public Sub ListReplace(ByRef hayStack As String, ByVal paramList As String, Optional iCase As Integer = 0)
        Dim itemArray As String()
        Dim tempString As String
        Dim tempLong As Integer

        If hayStack Is Nothing Then
            hayStack = ""
            Exit Sub
        End If

        If iCase = 0 Then
            itemArray = paramList.Split(","c)
            For Each tempString In itemArray
                tempLong = tempString.IndexOf(":")
                If tempLong > -1 Then
                    If hayStack.IndexOf(tempString.Substring(0, tempLong)) > -1 Then
                        hayStack = wReplace(hayStack, tempString.Substring(0, tempLong), tempString.Substring(tempLong + 1), 0, 0)
                    End If
                End If
            Next
        Else
            itemArray = paramList.Split(","c)
            For Each tempString In itemArray
                tempLong = tempString.IndexOf(":")
                If tempLong > -1 Then
                    ' With a nonzero iCase the presence test ignores case and iCase is passed on
                    ' to wReplace.
                    If hayStack.IndexOf(tempString.Substring(0, tempLong), 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                        hayStack = wReplace(hayStack, tempString.Substring(0, tempLong), tempString.Substring(tempLong + 1), 0, 0, iCase)
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when sFind occurs and the replacement was made. A null text or search
    ''' string returns False, and a null replacement is treated as empty.
    ''' </summary>
    Public Function ReplaceIfFound(ByRef sText As String, ByVal sFind As String, ByVal sReplace As String, Optional isCase As Integer = 0) As Boolean

        If sText Is Nothing Then
            sText = ""
            Return False
        End If

        If sFind Is Nothing Then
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
    ''' Escapes "&lt;" not followed by "!", "&gt;" not preceded by "-", and "&amp;" not followed by
    ''' ";" within six positions, so "&lt;!" and "--&gt;" markers survive. Each pass marks
    ''' characters with w05 and replaces them afterwards, so inserted entities are not scanned again
    ''' by the same pass. For example, "a&lt;b&gt;&amp;c" becomes "a&amp;lt;b&amp;gt;&amp;amp;c".
    ''' </summary>
    Public Function escapeXML_HTML(theSeg As String) As String
        Dim ab, ac As Integer
        Dim ad As Integer = 0

        ad = 0 : ac = 1
        Do
            ab = theSeg.IndexOf("<", ac - 1) + 1
            ac = theSeg.IndexOf(">", ab) + 1
            If ab = 0 Then Exit Do
            If wMid(theSeg, ab + 1, 1) <> "!" Then
                writeToString(theSeg, ab, 1, w05)
                ad = 1
            End If
            ac = ab + 1
        Loop
        If ad = 1 Then theSeg = theSeg.Replace(w05, "&lt;")

        ' This is not really safe, but WFR is just a hobby, not a serious tool :-)
        ad = 0 : ac = 1
        Do
            ab = theSeg.IndexOf(">", ac - 1) + 1
            ' The pass ends when no ">" is left.
            If ab < 1 Then Exit Do
            ' The ab = 1 test avoids reading a character before the start of the text.
            If ab = 1 OrElse wMid(theSeg, ab - 1, 1) <> "-" Then
                writeToString(theSeg, ab, 1, w05)
                ad = 1
            End If
            ac = ab + 1
        Loop
        If ad = 1 Then theSeg = theSeg.Replace(w05, "&gt;")

        ' nude & signs must be tagged as &amp;
        ad = 0 : ac = 1
        Do
            ab = theSeg.IndexOf("&", ac - 1) + 1
            If ab < 1 Then Exit Do
            ' The "&" of an inserted "&lt;" or "&gt;" has its ";" three positions later, so the
            ' next pass keeps it.
            Dim ae As Integer = theSeg.IndexOf(";", ab - 1) + 1
            ' An "&" is kept when a ";" follows within six positions. For example, "&nbsp;" stays
            ' unchanged, while "R&D" becomes "R&amp;D".
            If ae = 0 Or ae > ab + 6 Then
                writeToString(theSeg, ab, 1, w05)
                ad = 1
            End If
            ac = ab + 1
        Loop
        If ad = 1 Then theSeg = theSeg.Replace(w05, "&amp;")
        ' Collapses the double escape produced when the input already held "&amp;".
        If theSeg.IndexOf("&amp;amp;") > -1 Then theSeg = wReplace(theSeg, "&amp;amp;", "&amp;")

        Return theSeg
    End Function

    ''' <summary>
    ''' Outside debugger mode the exception is dropped without any report.
    ''' </summary>
    Public Sub debugSub(ex As Exception)
        If isDebugger Then
            WfMessageBox(ex.StackTrace & w1310 & ex.ToString, 0, "+Tools")
        End If
    End Sub

    Public Sub debugReport(strT As String, Optional theURL As String = "")
        Dim x As Integer = 0
        Dim tempText As String
        If Not isDebugger Then Exit Sub
        ' Makes control characters visible before logging: code 0 and code 8 become spaces, and
        ' w09, w13 and w10 become visible symbols.
        listReplaceSpecial(strT, "^000: ,^008: ," & w09 & ":⭾," & w13 & ":¶," & w10 & ":⤶,:")
        ' The timestamp uses the last five digits of the elapsed milliseconds minus lastStop. For
        ' example, 1234567 ms gives 34567 minus lastStop. Times of up to five digits are used
        ' whole.
        tempText = CStr(timeNow.ElapsedMilliseconds)
        x = tempText.Length
        If x < 5 Then x = 5
        x = wIntVal(wMid(tempText, x - 4)) - CInt(lastStop)
        strT = CStr(mtChannel).PadLeft(2, "0"c) & " " & strT
        If theURL.Length > 0 Then
            ' The " - " separator is added before the URL only when the message contains no
            ' "http".
            If strT.IndexOf("http", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                theURL = " - " & theURL
            End If
        End If
        tempText = x.ToString.PadLeft(6, "0"c) & theURL & " - " & strT & w1310

        ' The line is appended to debug.txt in applicationDir and cut to 1010 characters.
        Using sw As New StreamWriter(applicationDir & "debug.txt", True)
            sw.WriteLine(wMid(tempText, 1, 1010))
            sw.Flush() : sw.Close() : sw.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Runs of 16, 8, 4 and 2 spaces are collapsed in that order, so long runs shrink quickly. Up
    ''' to 20 pairwise passes then clean up the rest. For example, five spaces become two at the 4
    ''' step and one at the 2 step.
    ''' </summary>
    Public Sub StripMultipleSpaces(ByRef strT As String)
        Dim i As Integer

        If strT.IndexOf("  ") < 0 Then Exit Sub
        i = 16
        Do While i > 1
            If strT.IndexOf(New String(" "c, i)) > -1 Then strT = wReplace(strT, New String(" "c, i), " ")
            ' At the 4 step, runs of three spaces are also collapsed when one occurs past index 1.
            If i = 4 AndAlso strT.IndexOf(New String(" "c, 3)) > 1 Then strT = wReplace(strT, New String(" "c, 3), " ")
            i = CInt(i / 2)
        Loop

        i = 0
        Do While strT.IndexOf("  ") > -1 And i < 20
            strT = wReplace(strT, "  ", " ")
            i += 1
        Loop

    End Sub

    ''' <summary>
    ''' Moves the 1-based cursor in strBuild0 by theDir while it sits on white space, stopping at
    ''' the first other character. The sub also exits as soon as the cursor leaves the range 1 to
    ''' strBuild0.Length - 1.
    ''' </summary>
    Public Sub moveCursorOverWhiteSpacesBuilder(ByRef cursorInBuilder As Integer, Optional theDir As Integer = 1)

        Passage1:

        If cursorInBuilder < 1 Or cursorInBuilder >= strBuild0.Length Then Exit Sub

        If listOfWhiteSpaces.IndexOf(strBuild0(cursorInBuilder - 1)) > -1 Then
            cursorInBuilder += theDir
            GoTo Passage1
        End If

        If cursorInBuilder < 1 Then cursorInBuilder = 1
        If cursorInBuilder > strBuild0.Length Then cursorInBuilder = strBuild0.Length

    End Sub

    ''' <summary>
    ''' Does the same over dataBlock, but a cursor that runs past either end is clamped back into
    ''' the range 1 to dataBlock.Length. For example, in "ab  cd" a cursor at 3 moving forward stops
    ''' at 5.
    ''' </summary>
    Public Sub moveCursorOverWhiteSpaces(ByRef cursorInBlock As Integer, Optional theDir As Integer = 1)

        If cursorInBlock < 1 Or cursorInBlock >= dataBlock.Length Then Exit Sub
        Do While listOfWhiteSpaces.IndexOf(wMid(dataBlock, cursorInBlock, 1)) > -1
            cursorInBlock += theDir
            If cursorInBlock < 1 Or cursorInBlock > dataBlock.Length Then Exit Do
        Loop

        If cursorInBlock < 1 Then cursorInBlock = 1
        If cursorInBlock > dataBlock.Length Then cursorInBlock = dataBlock.Length

    End Sub

    Public Sub openProcess(theFile As String)
        Try
            ' With osType 0 the path is quoted and opened through explorer.exe. Otherwise it is
            ' passed directly to Process.Start. Failures are ignored.
            If osType = 0 Then
                System.Diagnostics.Process.Start("explorer.exe", w34 & theFile & w34)
            Else
                System.Diagnostics.Process.Start(theFile)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the path up to and including its last separator. For example, with "/" as separator,
    ''' "/home/x/f.txt" gives "/home/x/". A separator within the first three positions, or none at
    ''' all, gives "".
    ''' </summary>
    Public Function getFolderFromFile(ByVal pathAndFile As String) As String
        Dim x As Integer

        x = pathAndFile.LastIndexOf(Path.DirectorySeparatorChar) + 1

        If x = 0 Then Return ""
        If x > 3 Then Return wMid(pathAndFile, 1, x)

        Return ""

    End Function

    Public Sub ProcessFileName(ByVal thePathFile As String, ByRef tPath As String, ByRef tFile As String, ByRef fileExt As String)
        Dim i, j As Integer

        ' Text containing ">" is first cut at its first double space.
        If thePathFile.IndexOf(">") > -1 Then truncateStr(thePathFile, "  ", 0, 0)

        fileExt = ""
        i = thePathFile.Length
        ' Scanning from the right, the first "." found sets fileExt with its dot, and the first
        ' separator splits off tPath. The file name is cut before the extension. For example,
        ' "/d/name.tar.gz" gives "/d/", "name.tar" and ".gz". Without a separator tPath and tFile
        ' are left unchanged.
        For j = i To 2 Step -1
            If wMid(thePathFile, j, 1) = "." And fileExt.Length < 1 Then fileExt = wMid(thePathFile, j)
            If Path.DirectorySeparatorChar.ToString.IndexOf(wMid(thePathFile, j, 1)) > -1 Then
                tPath = wMid(thePathFile, 1, j)
                tFile = wMid(thePathFile, j + 1)
                j = tFile.IndexOf(fileExt) + 1
                If j > 1 Then tFile = wMid(tFile, 1, j - 1)
                Exit For
            End If

        Next j

    End Sub

    ''' <summary>
    ''' A negative revCount keeps the text after the last occurrence of theNeedle. Otherwise the
    ''' text before the first occurrence is kept, so "a/b/c" with "/" gives "c" or "a". isCase 1
    ''' ignores case, and a needle that is not found leaves the text unchanged.
    ''' </summary>
    Public Sub truncateStr(ByRef theHay As String, ByVal theNeedle As String, Optional isCase As Integer = 0, Optional revCount As Integer = 0)
        Dim closingPos As Integer
        If revCount < 0 Then ' revCount indicates whether or not the string should truncate at the top or end
            If isCase = 1 Then
                closingPos = theHay.LastIndexOf(theNeedle, StringComparison.OrdinalIgnoreCase) + 1
            Else
                closingPos = theHay.LastIndexOf(theNeedle) + 1
            End If
            If closingPos > 0 Then theHay = wMid(theHay, closingPos + theNeedle.Length)
        Else
            If isCase = 1 Then
                closingPos = theHay.IndexOf(theNeedle, StringComparison.OrdinalIgnoreCase) + 1
            Else
                closingPos = theHay.IndexOf(theNeedle) + 1
            End If
            If closingPos > 0 Then theHay = theHay.Substring(0, closingPos - 1)
        End If
    End Sub

End Module
