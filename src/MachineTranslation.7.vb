Imports System.Net
Imports System.Net.Http
Imports System.Text

Partial Public Module MachineTranslation

#Region "Textprocessing module"

    ''' <summary>
    ''' Scans backwards from the last character to split a path into tPath (with its trailing
    ''' separator), tFile (without extension) and fileExt (with its dot). Example: "C:\a\b.txt"
    ''' gives ".txt" from the dot, then the "\" gives tPath "C:\a\" and tFile "b.txt", cut to "b".
    ''' The loop stops at position 2, so if no separator is found after position 1, tPath and tFile
    ''' keep their incoming values.
    ''' </summary>
    Public Sub ProcessFileName(thePathFile As String, ByRef tPath As String, ByRef tFile As String, ByRef fileExt As String)
        ' A ">" in the input makes truncateStr cut the text before its first double space.
        If thePathFile.IndexOf(">") > -1 Then truncateStr(thePathFile, "  ")
        fileExt = ""
        For x = thePathFile.Length To 2 Step -1
            ' Only the right-most dot is kept, because fileExt is set just while it is still
            ' empty.
            If wMid(thePathFile, x, 1) = "." And fileExt.Length < 1 Then fileExt = wMid(thePathFile, x)
            If System.IO.Path.DirectorySeparatorChar.ToString.IndexOf(wMid(thePathFile, x, 1)) > -1 Then
                tPath = wMid(thePathFile, 1, x)
                tFile = wMid(thePathFile, x + 1)
                ' x is reused for the extension's position, which has no effect on the loop
                ' because Exit For follows. IndexOf finds the first occurrence, so "a.txt.txt"
                ' yields tFile "a".
                x = tFile.IndexOf(fileExt) + 1
                If x > 1 Then tFile = wMid(tFile, 1, x - 1)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Cuts theHay at theNeedle and leaves it unchanged when the needle is absent. A negative
    ''' revCount keeps the text after the last occurrence; otherwise the text before the first
    ''' occurrence is kept. isCase = 1 makes the search ignore case. Example with needle "&amp;para"
    ''' on "a&amp;para=x&amp;para=y": the forward cut gives "a", and the reverse cut gives "=y".
    ''' </summary>
    Public Sub truncateStr(ByRef theHay As String, theNeedle As String, Optional isCase As Integer = 0,
                                 Optional revCount As Integer = 0)
        Dim x As Integer

        If revCount < 0 Then
            If isCase = 1 Then x = theHay.LastIndexOf(theNeedle, StringComparison.OrdinalIgnoreCase) + 1 Else x = theHay.LastIndexOf(theNeedle) + 1
            ' x is the 1-based needle position, so x + needle length is the first character after
            ' the needle.
            If x > 0 Then theHay = wMid(theHay, x + theNeedle.Length)
        Else
            If isCase = 1 Then x = theHay.IndexOf(theNeedle, StringComparison.OrdinalIgnoreCase) + 1 Else x = theHay.IndexOf(theNeedle) + 1
            If x > 0 Then theHay = theHay.Substring(0, x - 1)
        End If
    End Sub

    ''' <summary>
    ''' Each listed item cuts theHay at its first occurrence, applied in list order, so the result
    ''' ends before the earliest occurrence of any item. Example: "site/x?y&amp;z" with "?,&amp;"
    ''' becomes "site/x".
    ''' </summary>
    Public Sub truncateStrList(ByRef theHay As String, theListSepCommas As String, Optional isCase As CompareMethod = CompareMethod.Binary)
        ' theListSepCommas is a list of words or characters separated by commas,
        ' without spaces in between.
        Dim myList() As String
        Dim x As Integer

        myList = theListSepCommas.Split(","c)
        For Each oneItem In myList
            ' The search always ignores case, whatever isCase holds.
            x = theHay.IndexOf(oneItem, 0, StringComparison.OrdinalIgnoreCase) + 1
            If x > 0 Then theHay = theHay.Substring(0, x - 1)
        Next

    End Sub

    ''' <summary>
    ''' Acts only when isStringUTF8 says the chars look like UTF-8 bytes. Each char code is stored
    ''' as one byte in the shared byteArray1, and the bytes are then decoded as UTF-8 into UTF-16.
    ''' Example: "Ã©ab" (195, 169, 97, 98) becomes bytes C3 A9 61 62, then "éab".
    ''' </summary>
    Public Sub UTF8toUTF16(ByRef theString As String)
        ' Given a string of chars, convert it from UTF8 to UTF16
        Dim thisByte As Integer = 0

        If isStringUTF8(theString) Then
            ReDim byteArray1(theString.Length - 1)
            For Each oneChar In theString
                byteArray1(thisByte) = wAscW(oneChar)
                thisByte += 1
            Next
            byteArray2 = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, System.Text.Encoding.Unicode, byteArray1)
            theString = System.Text.Encoding.Unicode.GetString(byteArray2)
        End If
    End Sub

    ''' <summary>
    ''' Makes two passes. First, a Like pattern rejects strings without any char from 192 to 253.
    ''' Second, a scan returns True at the first char in 194..219 followed by a char with bit 7 set,
    ''' or at the first char above 223 whose next two chars both have bit 7 set. Example: "Ã©ab"
    ''' returns True at position 1 (195 followed by 169).
    ''' </summary>
    Public Function isStringUTF8(theString As String) As Boolean
        ' A complex function to detect with certainty that a string is UTF8 encoded.
        Dim i As Integer
        Dim k As Integer
        Dim counter As Integer

        ' The pattern is built once and reused while its length is 66: "*[" plus 62 slots plus
        ' "]*". Each i from 192 to 253 lands at position i-189, which is 3..64, the slots between
        ' the brackets.
        If regexUTF8.Length <> 66 Then
            regexUTF8 = "*[" & Space(62) & "]*"
            For i = 192 To 253
                ' UTF8 illegal characters: C0 C1 F8..FF
                ' All FE and FF are illegal in UTF8, but for the purposes of this proposal
                ' checking for lead bytes is basically irrelevant when following a known
                ' valid multi-byte.
                writeToString(regexUTF8, i - 189, 1, Convert.ToChar(i).ToString)
            Next
        End If

        ' "*[...]*" matches when any single character of the string is in the set.
        If Not theString Like regexUTF8 Then
            Return False
        End If

        ' Stopping at Length-3 keeps i+1 and i+2 inside the string. Strings shorter than four
        ' chars therefore return False, and the last three chars are never tested as lead bytes.
        For i = 1 To theString.Length - 3
            If wAscW(wMid(theString, i, 1)) > 192 Then
                k = wAscW(wMid(theString, i, 1))
                If k > 193 And k < &HDC AndAlso
                (wAscW(wMid(theString, i + 1, 1)) And &H80) <> 0 Then
                    Return True
                End If

                If k > &HDF AndAlso
                (wAscW(wMid(theString, i + 1, 1)) And &H80 And
                (wAscW(wMid(theString, i + 2, 1)) And &H80)) <> 0 Then
                    Return True
                End If
                counter += 1
            End If
            ' counter grows only for high chars that did not match. After 101 of them the scan
            ' gives up and returns False.
            If counter > 100 Then Exit For
        Next
        Return False
    End Function

    ''' <summary>
    ''' The UTF-8 bytes are left in the shared byteArray1 for the caller; theString itself is not
    ''' modified.
    ''' </summary>
    Public Sub UTF16toUTF8(ByRef theString As String)
        ' Given a string of chars, convert it from UTF16 to UTF8

        byteArray1 = System.Text.Encoding.UTF8.GetBytes(theString)
    End Sub

    ''' <summary>
    ''' Closes the current binary file. After short waits it calls fileExists on
    ''' fileName(fileChannel, 0) with True and reopens the file, then writes dataBlock from position
    ''' 0. The close must come before the reopen and write.
    ''' </summary>
    Public Sub reWriteBinaryFile()
        ' This utiltiy is helping with large files only!

        closeBinaryFile()
        waitMilliSeconds(1, True)
        fileExists(fileName(fileChannel, 0), True)
        waitMilliSeconds(1, True)
        openBinaryFile(True)
        writeBinaryText(0, dataBlock, False)

    End Sub

    ''' <summary>
    ''' Returns how many more bytes UTF-8 needs than the UTF-16 char count, and only when bUnicode
    ''' is 3; otherwise it returns 0. Example: "é" gives 2 - 1 = 1, "abc" gives 0, and one emoji (a
    ''' surrogate pair) gives 4 - 2 = 2.
    ''' </summary>
    Public Function diffUTF16toUTF8(ByRef theString As String) As Integer

        If flObject(fileChannel).bUnicode = 3 Then
            diffUTF16toUTF8 = System.Text.Encoding.UTF8.GetBytes(theString).Length - theString.Length
        Else
            diffUTF16toUTF8 = 0
        End If

    End Function

#End Region

#Region "Solnorix Server functions"

    Public Function makeURL(ByRef accountStr As String) As String
        ' Extracts account information from fileName() and formulate a URL address
        Dim tempFName As String
        Dim x As Integer

        ' Mode 5 of fnPtr(fileChannel, 3) takes the address from catRemoteTM instead of the file
        ' name.
        If fnPtr(fileChannel, 3) = 5 Then
            tempFName = catRemoteTM
        Else
            tempFName = fileName(fileChannel, 0)
        End If
        trimWhiteSpaces(tempFName, "", 0)

        ReplaceIfFound(tempFName, "wfs://", "https://", 1)
        ReplaceIfFound(tempFName, "wf://", "http://", 1)
        x = tempFName.IndexOf("@") + 1

        If x > 7 And tempFName.IndexOf("https://", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            fileURL = "https://" & wMid(tempFName, x + 1)
            accountStr = wMid(tempFName, 9, x - 9)
        End If
        If x > 6 And tempFName.IndexOf("http://", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            fileURL = "http://" & wMid(tempFName, x + 1)
            accountStr = wMid(tempFName, 8, x - 8)
        End If

        ' This catches both a missing "http" and one that is not at the very start; the result is
        ' a message and an empty return.
        If fileURL.IndexOf("http", 0, StringComparison.OrdinalIgnoreCase) + 1 <> 1 Then
            WfMessageBox("Error in URL" & fileURL, 0, "+Tools")
            Return ""
        End If

        makeURL = tempFName
    End Function

    ''' <summary>
    ''' Sets connectWFR to True only when command 22 gets a reply whose number has no message in the
    ''' Select below.
    ''' </summary>
    Public Function connectWFR() As Boolean
        ' Loads a TM from the Solnorix Server (remote)
        ' Sends command 22, to request the TM
        Dim tempFName As String
        Dim helpStr As String
        Dim errNumber As Integer

        connectWFR = False
        ' An inactive remote catalog TM ends here without calling httpClientDispose.
        If (fnPtr(fileChannel, 3) = 5 And catRemoteTMactive = False) Then Exit Function

        tempFName = ""
        connectWFR = False
        mtChannel = getFileNumberToDisk()

        If mtProperties(mtChannel).mtDef.IndexOf("URL:PORT") > -1 Then
            ' It is an LX - Studio TM.
            Return False
        End If

        ' Make the url part only
        makeURL(tempFName)
        ' A malformed URL only produces a warning; the connection attempt continues.
        If IsURL(fileURL) = False Then WfMessageBox(fileURL & "~~(please use http... and/or www...)", 0,
         "The URL may be malformed")

        busformReturn = 1

        ' Any existing session is closed first. busformReturn is set to 1 just before, so a value
        ' of 2 afterwards means the disconnect path changed it.
        DisconnectWFR()
        ' Check if formServer is used to disconnect...
        If isQuit Or busformReturn = 2 Then
            busformReturn = 1
            filterTest.Close()
        Else
            helpStr = postCommandWFR(22, tempFName)

            ' Replies are padded to three spaces so that the Substring calls below cannot fail on
            ' short text.
            If helpStr.Length < 3 Then helpStr = "   "
            ' If "[" appears after index 0, the text is kept from the char before it. Example: "x
            ' [26.22." becomes " [26.22.", is cut at the first dot to " [26", loses the "[", and
            ' wVal yields 26, the password message.
            errNumber = helpStr.IndexOf("["c)
            If errNumber > 0 Then helpStr = helpStr.Substring(errNumber - 1)
            If helpStr.Length < 3 Then helpStr = "   "

            ' VB's Or evaluates every operand, but none of them can throw here.
            If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or
                                                                          isQuit Then
                connectWFR = False
            ElseIf helpStr.Length > 1 And isQuit = False Then
                errNumber = helpStr.IndexOf(".")
                If errNumber > 0 Then helpStr = helpStr.Substring(0, errNumber)
                If helpStr.Length < 2 Then helpStr = "   "
                helpStr = helpStr.Replace("[", vbNullString)
                errNumber = wVal(helpStr, False)
                helpStr = ""

                Select Case errNumber
                    Case 4, 5, 6, 11, 35
                        helpStr = "This account's TM needs indexing, or is not available. " &
                                  "Contact the administrator, or retry later."
                    Case 19
                        helpStr = "WFS is busy reorganizing. Retry in 1 or 2 minutes."
                    Case 26
                        helpStr = "The password is not valid."
                    Case 27
                        ' fileURL holds no account (makeURL cut it out into tempFName).
                        helpStr = "Account " & tempFName & " does not exist."
                    Case 23
                        helpStr = "Too many users connected."
                    Case 7
                        helpStr = "Solnorix Server not found."
                    ' Cases 32 and 46 to 50 leave helpStr empty, as does any unlisted number,
                    ' including a reply with no number. All of these count as a successful
                    ' connection.
                    Case 32
                    Case 46 To 50
                        ' These are normal messages.
                End Select

                If helpStr.Length > 1 Then
                    WfMessageBox(helpStr & w1310 & w1310 & fileURL, 0, "+Tools")
                Else
                    ' Success marks the channel connected with -1, which DisconnectWFR checks
                    ' before sending command 25. The file mode becomes 6 unless it is already 7.
                    flObject(mtChannel).bStatus = -1
                    If fnPtr(mtChannel, 3) <> 7 Then fnPtr(mtChannel, 3) = 6
                    connectWFR = True
                End If
            End If
        End If

        ' Every failure after the early returns releases the HttpClient.
        If connectWFR = False Then httpClientDispose(mtChannel)

    End Function

    ''' <summary>
    ''' Works only for a remote catalog TM in mode 5 that is active, or for a file name containing
    ''' "://". isQuit and isEscape are cleared temporarily because postCommandWFR returns "" while
    ''' either is set; both are restored on exit.
    ''' </summary>
    Public Sub DisconnectWFR()
        Dim savedIsQuit As Boolean = isQuit
        Dim savedIsEsc As Boolean = isEscape

        If fnPtr(fileChannel, 3) = 5 Then
            If Not catRemoteTMactive Then Exit Sub
        Else
            If fileName(fileChannel, 0).IndexOf("://") = -1 Then Exit Sub
        End If

        isQuit = False
        isEscape = False
        mtChannel = getFileNumberToDisk()

        If Not flObject(mtChannel).bHttpClient Is Nothing Then
            ' Command 25 is sent only when connectWFR had marked the channel connected (-1). The
            ' client is then disposed and the status reset to 0 in any case.
            If flObject(mtChannel).bStatus = -1 Then postCommandWFR(25, "")
            httpClientDispose(mtChannel)
            flObject(mtChannel).bStatus = 0
        End If
        isQuit = savedIsQuit
        isEscape = savedIsEsc
    End Sub

#End Region

#Region "Miscellaneous"

    ''' <summary>
    ''' Adds segment counts to fnPtr(fileChannel, 7) without resetting it first, so callers must
    ''' clear it if they want a fresh count. XML files count endEntryTag, split CSV files count CR
    ''' or LF line ends, and other CSV files count LF followed by "20".
    ''' </summary>
    Public Sub quickCountLines()
        ' Count the number of segments...
        Dim resPosit As Integer

        If fnPtr(fileChannel, 5) <> 0 Then
            ' XML file:
            resPosit = dataBlock.IndexOf(endEntryTag)
            ' A match starting in the last two characters of dataBlock is not counted.
            Do While resPosit > -1 And resPosit < dataBlock.Length - 2
                fnPtr(fileChannel, 7) += 1
                resPosit = dataBlock.IndexOf(endEntryTag, resPosit + 2)
            Loop
        Else
            ' CSV file:
            If fnPtr(fileChannel, 6) = 1 Then
                ' Splitted CSV file:
                If fileEOL(fileChannel).Length < 2 Then
                    ' This is old school EOL = CR...
                    resPosit = dataBlock.IndexOf(w13) + 1
                    Do While resPosit > 0
                        fnPtr(fileChannel, 7) += 1
                        ' resPosit is 1-based, so the start index resPosit + 2 skips the two
                        ' characters after the found CR. Math.Min keeps that index within the
                        ' string, because IndexOf accepts a start equal to Length.
                        resPosit = dataBlock.IndexOf(w13, Math.Min(resPosit + 3 - 1, dataBlock.Length)) + 1
                        moveCursorOverWhiteSpaces(resPosit, 1)
                    Loop
                Else
                    ' EOL is LF most likely CRLF
                    resPosit = dataBlock.IndexOf(w10) + 1
                    Do While resPosit > 0
                        fnPtr(fileChannel, 7) += 1
                        ' Follows the same skipping rule as the CR branch, here for LF line ends.
                        resPosit = dataBlock.IndexOf(w10, Math.Min(resPosit + 3 - 1, dataBlock.Length)) + 1
                        moveCursorOverWhiteSpaces(resPosit, 1)
                    Loop
                End If
            Else
                ' Non-Splitted CSV file: assumed from TAPs...
                resPosit = dataBlock.IndexOf(w10 & "20")
                Do While resPosit > -1 And resPosit < dataBlock.Length - 2
                    fnPtr(fileChannel, 7) += 1
                    resPosit = dataBlock.IndexOf(w10 & "20", resPosit + 2)
                Loop
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts lines of theBlock, split on CR after catTool.singleParagraphs, for which
    ''' lineStatusAndSplit returns a positive value. It stops once maxCount is reached, so the
    ''' result never exceeds maxCount, and a maxCount of zero or less returns 0.
    ''' </summary>
    Public Function countLinesIn(theBlock As String, maxCount As Integer) As Integer
        Dim i As Integer
        Dim myCount As Integer

        catTool.singleParagraphs(theBlock, False, False)
        zh = theBlock.Split(w13)
        Do While i <= zh.Length - 1 And myCount < maxCount
            trimWhiteSpaces(zh(i), "", 0)
            If lineStatusAndSplit(zh(i), False) > 0 Then myCount += 1
            i += 1
        Loop
        Return myCount
    End Function

#End Region

#Region "PCOM functions"

    ''' <summary>
    ''' Sends command thatCommand with an optional parameter as a GET query and returns the reply
    ''' text. Any status reply is left in cmdStatus. A "not connected" reply causes one reconnect
    ''' and a resend, and exceptions return whatever was gathered.
    ''' </summary>
    Public Function postCommandWFR(thatCommand As Integer, theParameter As String) As String
        ' Send a command through a POST method, ask for data if any.
        Dim url1 As String = ""
        Dim tempUrl As String = ""
        Dim tempHeader As String
        Dim hData As String = ""
        Dim i, x As Integer
        Dim nrLoop As Integer
        Dim baseUrl As String
        Dim myData As String = ""

        ' A Nothing parameter is treated as empty, so the Length checks below do not throw.
        If theParameter Is Nothing Then theParameter = ""

        Try

            ' isPcom works as a re-entrancy guard: while one call is running, any nested call
            ' returns "" at once. Code that must recurse clears isPcom first.
            If isEscape Or isQuit Or isPcom Then Return ""
            isPcom = True
            cmdStatus = ""

            ' Figure out the URL part without the Command number
            If fileURL.Length < 7 Then
                Dim zh As String = ""
                makeURL(zh)
            End If
            ' Builds an 8-char session id: the first 16 chars of applicationDir (space-padded)
            ' plus fileUserID, hashed with MD5, Base64-encoded and stripped of listOfNonLetters
            ' chars. It is padded with "12345678" when fewer than 8 remain.
            If fileSessionId.Trim.Length < 1 Then
                ' Can happen at the launch of the program with auto-sign in.
                fileSessionId = applicationDir.PadRight(16, " "c).Substring(0, 16) & fileUserID
                fileSessionId = Convert.ToBase64String(myMD5.ComputeHash(Encoding.Default.GetBytes(fileSessionId)))
                removeNonLiterals(fileSessionId, listOfNonLetters)
                If fileSessionId.Length < 8 Then fileSessionId = fileSessionId & "12345678"
                fileSessionId = fileSessionId.Substring(0, 8)
            End If
            mtChannel = getFileNumberToDisk()

            ' When two calls land on the same tick, a 10 ms wait separates them.
            If flObject(mtChannel).bLastCall = DateTime.UtcNow.Ticks Then waitMilliSeconds(10, False)
            flObject(mtChannel).bLastCall = DateTime.UtcNow.Ticks

            ' Add the number of milli seconds to trick the cache system. This fixed a
            ' reported glitch after an external source replaced a TM while V is processing it...
            nowTime = "/?now=" & DateTime.Now.Millisecond & DateTime.Now.Second
            If nowTime.IndexOf(",") > -1 Then nowTime = nowTime.Replace(",", "")

            If theParameter.Length > 0 Then
                hData &= "&para=" & theParameter
            End If

            url1 = fileURL & nowTime
            myData = ""
            baseUrl = WebUtility.UrlEncode(theParameter)
            url1 &= "&cmd=" & thatCommand
            If baseUrl.Length > 0 Then url1 &= "&para=" & baseUrl.Substring(0, baseUrl.Length)
            baseUrl = ""

            ' Find and trap a status change in running command:
            If " 25 22 43 49 50 ".IndexOf(" " & thatCommand & " ") = -1 And
                fileURL.IndexOf("getstatus", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                If ACcache <> "X" And httpTimer.Length > 2 And httpTimer.IndexOf(
                          DateTime.Now.ToString("HH:mm").Substring(0, 4)) + 1 = 0 Then
                    httpTimer = DateTime.Now.ToString("HH:mm").Substring(0, 4)
                    requestHTTP(fileURL & nowTime & "&cmd=43", "From:" & fileSessionId, "", False)
                    myData = flObject(mtChannel).bDataReturn
                    If wIntVal(wMid(myData, 1, 3)) <> 1 _
                            And myData.IndexOf("000") = -1 And myData.IndexOf("[") = -1 Then
                        debugReport("Resetting URL after 10mn:", fileURL)
                        isEscape = False
                        isQuit = False
                        ACcache = "X"
                        ' isPcom must be False here, or the postCommandWFR calls inside connectWFR
                        ' would return "" at once.
                        isPcom = False
                        connectWFR()
                    End If
                    isPcom = True
                    ACcache = w09
                End If
            End If

            ' Updated on every command, so the probe fires only after ten-minute slot changes
            ' between commands.
            httpTimer = DateTime.Now.ToString("HH:mm").Substring(0, 4)
            If thatCommand = 22 And url1.Length > 1 Then
                ' Experimental: sending real command first, of not TM association is forgotten and must reconnect.
                tempHeader = url1
                ' The parameter is cut from the first "&para" (case-insensitive), so command 25 is
                ' sent without it before the real command 22.
                url1 = url1.Replace("&cmd=22", "&cmd=25")
                truncateStr(url1, "&para", 1)
                requestHTTP(url1, "From:" & fileSessionId, "", False)
                myData = flObject(mtChannel).bDataReturn
                waitMilliSeconds(2, False)
                ' url1 is restored, so the real command 22 with its parameter follows the command
                ' 25 sent just above.
                url1 = tempHeader
            End If

            requestHTTP(url1, "From:" & fileSessionId, "", False)
            myData = flObject(mtChannel).bDataReturn

            ' On a missing client, a failed request (-2), escape or quit, httpHelp reports the
            ' error. It sets -3 except for commands 43 and 25, and that value skips the reply
            ' handling below.
            If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or
               isEscape Or isQuit Then httpHelp(url1, mtChannel)

            If flObject(mtChannel).bStatus >= -2 Then

                ' The first raw reply is kept in tmTUs(21) before myData may be replaced.
                tmTUs(21) = myData
                If " 15 ".IndexOf(" " & thatCommand & " ") > -1 Then
                    baseUrl = ""
                    ' Command 15 then pulls data in up to nrLoop + 1 requests of getdata=60000: 3
                    ' requests, 5 above 50 million chars and 9 above 200 million. Collection stops
                    ' at a chunk under 20 chars or at one already collected.
                    nrLoop = 2
                    If flObject(fileChannel).bFileLenChars > 50000000 Then nrLoop = 4
                    If flObject(fileChannel).bFileLenChars > 200000000 Then nrLoop = 8
                    If thatCommand = 80 Then nrLoop *= 2
                    tempHeader = ""
                    myData = ""
                    For i = 0 To nrLoop
                        requestHTTP(fileURL & nowTime & "&getdata=60000", "From:" & fileSessionId, "", False)
                        tempHeader = flObject(mtChannel).bDataReturn
                        If tempHeader.Length < 20 OrElse myData.IndexOf(tempHeader) <> -1 Then Exit For
                        myData &= tempHeader & " "
                    Next
                    If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or
                         isEscape Or isQuit Then myData = ""
                End If

                ' A short reply containing "[" is taken as an error message and stored in
                ' cmdStatus.
                If myData.Length < 16 Then
                    i = myData.IndexOf("." & thatCommand & ".") + 1
                    If thatCommand = 22 Then i = 1 ' Don't look for a command here.
                    ' Did we receive an error message instead of TUs?
                    x = myData.IndexOf("[") + 1
                    If x > 0 Then cmdStatus = myData ' Yes catch the message.
                End If

                ' Read command status:
                If busFormDialogName = "wfserver" And cmdStatus.Length < 2 Then
                    requestHTTP(fileURL & nowTime & "&getstatus", "From:" & fileSessionId, "", False)
                    cmdStatus = flObject(mtChannel).bDataReturn
                End If

                ' The listed commands get their status read back when cmdStatus is still shorter
                ' than 3 chars.
                If " 1 2 3 4 7 9 10 11 12 16 17 22 25 27 29 32 33 34 36 40 41 42 43 44 45 46 47 48 52 53 56 58 59 60 63 64 65 70 71 76 78 ".IndexOf(
                        " " & thatCommand & " ") > -1 And cmdStatus.Length < 3 Then
                    requestHTTP(fileURL & nowTime & "&getstatus", "From:" & fileSessionId, "", False)
                    cmdStatus = flObject(mtChannel).bDataReturn
                End If

            End If

            isPcom = False

            Solnorix.ToolStripStatusLabel1.Text = tempUrl

            ' Not connected error, reconnect.
            If flObject(mtChannel).bStatus > -2 And findText(10) <> "PCOM" And myData.Length < 20 And
                myData.IndexOf("not connected", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                debugReport("Not connected, attempting to reconnect", "")
                findText(10) = "PCOM"
                isEscape = False
                isQuit = False
                flObject(mtChannel).bStatus = 0
                isPcom = False
                DisconnectWFR()
                waitMilliSeconds(10, False)
                findText(10) = "PCOM"
                isEscape = False
                isQuit = False
                flObject(mtChannel).bStatus = 0
                isPcom = False
                connectWFR()
                myData = postCommandWFR(thatCommand, theParameter)
                findText(10) = vbNullString
            End If

            ' Fix some issues first, otherwise error:
            If myData Is Nothing Then myData = ""

        Catch ex As Exception
            ' isPcom is released so that later commands are not refused after an exception.
            debugSub(ex)
            isPcom = False
        End Try

        Return myData
    End Function

    ''' <summary>
    ''' Returns True when the lowercased URL is already in urlCache. Otherwise the part before the
    ''' first "/" of the first dot-separated piece must be "http:/", "https:/", "www" or "w3". The
    ''' first two pieces must be non-empty, and their non-letter chars must come from the allowed
    ''' sets below.
    ''' </summary>
    Public Function IsURL(TheURL As String) As Boolean
        ' Check URL syntax as strictly as possible to prevent hacking.
        Dim host() As String
        Dim limit As Integer
        Dim lastGTLD As String
        Dim i As Integer
        Dim j As Integer

        If TheURL Is Nothing Then Return False
        If TheURL.Length < 4 Then Return False
        If urlCache Is Nothing Then urlCache = ""
        TheURL = TheURL.ToLower
        If urlCache.IndexOf(w09 & TheURL & w09) > -1 Then Return True

        ' "localhost" is split with a dot so that it yields the two dot-separated pieces the
        ' checks require.
        ReplaceIfFound(TheURL, "localhost", "localh.ost", 0)
        truncateStrList(TheURL, "?,&")
        host = (TheURL & "...").Split("."c)
        IsURL = False
        lastGTLD = ""
        limit = host(0).IndexOf("/")
        If limit > 0 Then lastGTLD = host(0).Substring(0, limit + 1) Else lastGTLD = host(0)

        If ",http:/,https:/,www,w3,wf://,".IndexOf("," & lastGTLD & ",") > -1 Then
            ' There may be other valid GTLD
            For i = 0 To 2
                If i = 2 Then truncateStrList(host(i), "/,?,&")
                limit = host(i).Length
                If limit < 1 Then
                    If i = 2 Then
                        Return True
                    Else
                        Return False
                    End If
                End If

                For j = 0 To limit - 1
                    If listOfNonLetters.IndexOf(host(i).Substring(j, 1)) > -1 Then
                        If i = 0 Then
                            ' An URL starts with a GTLD that will have :// immediately after the letters.
                            ' The second string-item must be a dash "-" (as in www-test.example.com), or other similar valid .domain.
                            If "://-".IndexOf(host(i).Substring(j, 1)) = -1 Then Return False
                        Else
                            ' any other non letters must be a dot "." (as in www.example.com) or a dash "-"...
                            ' or some other sub-extensions.
                            If "./:-".IndexOf(host(i).Substring(j, 1)) = -1 Then Return False
                        End If
                    End If
                Next
            Next

            IsURL = True
            urlCache &= TheURL & w09
        End If

    End Function

    ''' <summary>
    ''' Creates the channel's HttpClient. The timeout is intTimeOut seconds clamped to 5 to 90 s: 2
    ''' gives 5000 ms and 120 gives 90000 ms. bPreviousHeader is cleared so that requestHTTP adds
    ''' its headers to the new client. A failure is only logged.
    ''' </summary>
    Public Sub openHttpClient()
        ' Create the object
        Dim helpDouble As Double

        flObject(mtChannel).bPreviousHeader = ""
        flObject(mtChannel).bDataReturn = Nothing
        Try

            flObject(mtChannel).bHttpClient = New HttpClient()
            helpDouble = mtProperties(mtChannel).intTimeOut * 1000
            If helpDouble < 5000.0 Then helpDouble = 5000.0
            If helpDouble > 90000.0 Then helpDouble = 90000.0
            flObject(mtChannel).bHttpClient.Timeout = TimeSpan.FromMilliseconds(helpDouble)
            flObject(mtChannel).bHttpClient.DefaultRequestHeaders.Clear()

        Catch ex As Exception
            debugReport("Error creating HttpClient object: " & ex.StackTrace, "")
        End Try

    End Sub

    ''' <summary>
    ''' Sends theUrl as a synchronous POST when thisPostData is over 2 chars and as a GET otherwise.
    ''' The asynchronous helpers handle the async mode. A synchronous reply is stored in
    ''' bDataReturn.
    ''' </summary>
    Public Sub requestHTTP(theUrl As String, thisHeaders As String, thisPostData As String, asynchronousMode As Boolean)
        ' Send a GET or POST command if data is present

        If flObject(mtChannel).bHttpClient Is Nothing Then openHttpClient()
        ' An invalid URL only produces a message; the request is still sent.
        If IsURL(theUrl) = False Then
            WfMessageBox("Error in URL: " & theUrl, 0, "+Tools")
        End If

        ' DefaultRequestHeaders persist on the client, so headers are added only when the header
        ' text differs from the last one sent. Literal "\n" sequences separate lines, and each
        ' "name: value" line is split at its first colon.
        If thisHeaders.Length > 2 And flObject(mtChannel).bPreviousHeader <> thisHeaders Then
            ' Use of " " could be an issue with some user defined CLIENT on a HTTP server...
            thisHeaders = wReplace(thisHeaders, "\n", w10, 0, 0, 0)
            zh = thisHeaders.Split(w10)
            Dim kx As Integer
            Dim nx As Integer
            For kx = 0 To zh.Length - 1
                nx = zh(kx).IndexOf(":")
                If nx > 0 Then
                    Try
                        flObject(mtChannel).bHttpClient.DefaultRequestHeaders.TryAddWithoutValidation(
                                                               zh(kx).Substring(0, nx).Trim, zh(kx).Substring(nx + 1).Trim)
                        debugReport("Sending header: " & zh(kx), "")
                    Catch ex As Exception
                        debugReport("Error sending header: " & zh(kx), "")
                        Exit For
                    End Try
                End If
            Next

            flObject(mtChannel).bPreviousHeader = thisHeaders
        End If

        If flObject(mtChannel).bContentType Is Nothing Then flObject(mtChannel).bContentType = ""
        ' The content type is chosen once per channel: JSON when the headers mention
        ' application/json, otherwise text/html. It is kept until bContentType is cleared.
        If flObject(mtChannel).bContentType.Length < 2 Then
            If thisHeaders.IndexOf("application/json", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                flObject(mtChannel).bContentType = "application/json"
            Else
                flObject(mtChannel).bContentType = "text/html"
            End If
        End If
        ' At this point, we could replace occurence(s) of ": " with ":" in all the characters
        ' of the header variable except in the Content-Type since it is now defined by .bContentType
        ' as a separate metadata. This last option is not done here.

        Dim content As New StringContent(thisPostData, Encoding.UTF8, flObject(mtChannel).bContentType)

        If thisPostData.Length > 2 Then
            debugReport("POST Data prepared:" & thisPostData, "")
            If asynchronousMode = True Then
                requestHttpAsyncPOST(theUrl, content)
                Exit Sub
            End If
        End If

        If asynchronousMode = True And thisPostData.Length < 2 Then
            ' Async are always sent to GET
            requestHttpAsyncGET(theUrl)
            Exit Sub
        End If

        ' ------------------------------------------------------------------------------------------------------------

        Using requestMsg As New HttpRequestMessage(HttpMethod.Post, theUrl)

            Try

                ' This is working if asynchronousMode is false. It does parse data only if it is set as a single key:value_list.
                ' Or when it is responding to no thisPostData
                If thisPostData.Length > 2 Then
                    requestMsg.Content = content
                    ' .Result blocks until the reply arrives. HTTP error statuses do not throw
                    ' here; their body is stored as the reply.
                    Using response = flObject(mtChannel).bHttpClient.PostAsync(theUrl, content).Result
                        flObject(mtChannel).bDataReturn = response.Content.ReadAsStringAsync().Result
                        debugReport("POST synchronous HTTP request: " & theUrl, "")
                    End Using
                Else

                    Using response = flObject(mtChannel).bHttpClient.GetAsync(theUrl).Result
                        debugReport("GET synchronous HTTP request: " & theUrl, "")
                        flObject(mtChannel).bDataReturn = response.Content.ReadAsStringAsync().Result
                    End Using
                End If

                debugReport("Synchronous HTTP response: " & flObject(mtChannel).bDataReturn, "")

            Catch ex As Exception
                ' Timeouts and transport errors dispose the client and clear the reply. They also
                ' set bStatus to -2, which postCommandWFR passes to httpHelp.
                httpClientDispose(mtChannel)
                debugReport("Error in synchronous HTTP request: " & theUrl, "")
                flObject(mtChannel).bDataReturn = ""
                flObject(mtChannel).bStatus = -2
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Shows one error message per connection and then disposes the client, setting bStatus to -3.
    ''' The next message appears only after the status is reset to above -3. Commands 43 and 25 are
    ''' ignored here.
    ''' </summary>
    Public Sub httpHelp(theURL As String, theChannel As Integer)
        ' Error message handling.
        Dim i, j As Integer

        i = theURL.IndexOf("now=") + 1
        j = theURL.IndexOf("&", i) + 1
        If i > 2 And j > i Then theURL = wMid(theURL, 1, i - 2) & "?" & wMid(theURL, j + 1)
        ' The shown URL is limited to 60 chars before "~~returned an error." is added.
        theURL = wMid(theURL, 1, 60) & "~~returned an error."
        If theURL.IndexOf("cmd=43") = -1 And theURL.IndexOf("cmd=25") = -1 Then
            ' Don't post an error message if sending the timer when not working.
            If flObject(theChannel).bStatus > -3 Then i = showHelp(-1, "HTTP error on URL", theURL, 0, homeDocUrl & "#WFStm")
            httpClientDispose(theChannel)
            flObject(theChannel).bStatus = -3
        End If
    End Sub

#End Region

End Module
