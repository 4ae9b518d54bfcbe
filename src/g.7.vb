' Talks to a remote server over HTTP through a shared HttpClient kept per channel in flObject, and
' also holds string, encoding and line-count helpers used by the rest of the module. connectWFR
' builds fileURL and the account with makeURL, clears any old session with DisconnectWFR, then
' sends command 22 through postCommandWFR and reads the bracketed status number. postCommandWFR is
' the single path for commands: it adds a session id and a now= query value, calls requestHTTP,
' and reads the reply from flObject(mtChannel).bDataReturn. Much state is shared through module
' fields (mtChannel, fileChannel, isPcom, isQuit, isEscape, fileURL), and waitMilliSeconds saves
' and restores it around Application.DoEvents.
Imports System.Text
Imports System.Net
Imports System.Net.Http
Partial Public Module MachineTranslation

	''' <summary>
	''' Cuts theHay at the first case-insensitive match of each comma-separated item in turn, so the
	''' result ends before the earliest match of any item; "a?b&amp;c" with "?,&amp;" gives "a". An
	''' empty item, such as from a trailing comma, matches at index 0 and empties theHay. isCase is
	''' not read.
	''' </summary>
	Public Sub truncateStrList(ByRef theHay As String, ByVal theListSepCommas As String, Optional isCase As CompareMethod = CompareMethod.Binary)
    Dim positionStartOflist As Integer
    Dim listLen As String()
    Dim eachItemLen As String
		listLen = theListSepCommas.Split(","c)
		For Each eachItemLen In listLen
			positionStartOflist = theHay.IndexOf(eachItemLen, startIndex:=0, comparisonType:=StringComparison.OrdinalIgnoreCase) + 1
			If positionStartOflist > 0 Then theHay = theHay.Substring(startIndex:=0, length:=positionStartOflist - 1)
		Next eachItemLen
	End Sub

	Public Sub UTF8toUTF16(ByRef theString As String)
		Dim j As Integer = 0
		If Not isStringUTF8(theString) Then Exit Sub
		' Each character code is stored as one byte in the shared byteArray1. The bytes are then
		' decoded as UTF-8, so "Ã©" (195, 169) becomes "é".
		ReDim byteArray1(theString.Length - 1)
		Dim eachChar As Char
		For Each eachChar In theString
			oneChar = eachChar
			byteArray1(j) = wAscW(oneChar)
			j += 1
		Next eachChar
		byteArray2 = Encoding.Convert(Encoding.UTF8, Encoding.Unicode, byteArray1)
		theString = Encoding.Unicode.GetString(byteArray2)
	End Sub

	Public Function isStringUTF8(ByVal theString As String) As Boolean

		Dim j As Integer, c2i As Integer
		' The pattern is built only while its length is not 66, so later calls reuse it. The loop
		' writes characters 192 to 253 into positions 3 to 64, which are the 62 spaces between the
		' brackets.
		If regexUTF8.Length <> 66 Then
			regexUTF8 = "*[" & New String(" ", 62) & "]*"
			For j = 192 To 253
				writeToString(regexUTF8, j - 189, 1, Convert.ToChar(j).ToString)
			Next j
		End If
		' Like rejects at once any string that has no character from 192 to 253.
		If Not theString Like regexUTF8 Then Return False
		Dim countBad As Integer

		' The loop stops at Length-3 so that the look-ahead at j+1 and j+2 stays inside the
		' string. Strings shorter than four characters never enter the loop and return False.
		For j = 1 To theString.Length - 3
			If wAscW(wMid(theString, j, 1)) > 192 Then
				c2i = wAscW(wMid(theString, j, 1))
				' Codes 194 to 219 count as two-byte lead characters when the next character has
				' bit 128 set; 195 followed by 169 returns True.
				If c2i > 193 And c2i < 220 Then
					If (wAscW(wMid(theString, j + 1, 1)) And 128) > 0 Then Return True
				End If
				If c2i > 223 Then
					' The bitwise And is nonzero only when both following characters have bit 128
					' set.
					If (wAscW(wMid(theString, j + 1, 1)) And &H80 And (wAscW(wMid(theString, j + 2, 1)) And 128)) > 0 Then Return True
				End If
				' Lead characters that do not pair up are counted, and the scan gives up after 100
				' of them.
				countBad += 1
				If countBad > 100 Then Exit For
			End If
		Next j
		Return False
	End Function

	Public Sub UTF16toUTF8(ByRef theString As String)
		byteArray1 = Encoding.UTF8.GetBytes(theString)
	End Sub

	''' <summary>
	''' The order is close, short wait, file-existence call, short wait, reopen, then write
	''' dataBlock again.
	''' </summary>
	Public Sub reWriteBinaryFile()
		'
		' re-writes binary content to file.
		'
		closeBinaryFile()
		waitMilliSeconds(1, True)
		fileExists(fileName(fileChannel, 0), True)
		waitMilliSeconds(1, True)
		openBinaryFile(True)
		Dim tryCount As Long = 0
		writeBinaryText(tryCount, dataBlock, False)
	End Sub

	Public Function diffUTF16toUTF8(ByRef theString As String) As Integer
		'
		' Return value: number of additional bytes (negative means less)
		'
		If flObject(fileChannel).bUnicode = 3 Then
			' This is the UTF-8 byte count minus the character count, so "é" gives 2 - 1 = 1. It
			' is used only when bUnicode is 3, and every other value gives 0.
			diffUTF16toUTF8 = Encoding.UTF8.GetBytes(theString).Length - theString.Length
		Else
			diffUTF16toUTF8 = 0
		End If
	End Function

	Public Function makeURL(ByRef accountStr As String) As String
    Dim posAmp As Integer, theUrl As String
		If fnPtr(fileChannel, 3) = 5 Then
			theUrl = catRemoteTM
		Else
			theUrl = fileName(fileChannel, 0)
		End If
		trimWhiteSpaces(theUrl, "", 0)
		ReplaceIfFound(theUrl, "wfs://", "https://", 1)
		ReplaceIfFound(theUrl, "wf://", "http://", 1)

		' The lower limits 7 and 6 require the "@" to come after the scheme prefix.
		posAmp = theUrl.IndexOf("@") + 1
		If posAmp > 7 And theUrl.IndexOf("https://", StringComparison.OrdinalIgnoreCase) > -1 Then
			fileURL = "https://" & wMid(theUrl, posAmp + 1, -1)
			accountStr = wMid(theUrl, 9, posAmp - 9)
		End If
		If posAmp > 6 And theUrl.IndexOf("http://", StringComparison.OrdinalIgnoreCase) > -1 Then
			fileURL = "http://" & wMid(theUrl, posAmp + 1, -1)
			accountStr = wMid(theUrl, 8, posAmp - 8)
		End If
		' Returns an empty string after a message when fileURL does not start with "http".
		If fileURL.IndexOf("http", StringComparison.OrdinalIgnoreCase) + 1 <> 1 Then WfMessageBox("Error in URL" & fileURL, 0, "+Tools") : Return ""
		Return theUrl
	End Function

	Public Function connectWFR() As Boolean
    Dim busFormNum As Integer, theStatus As String, accountStr As String
    accountStr = ""

    ' Returns False when fnPtr is 5 and the remote source is not active.
    If fnPtr(fileChannel, 3) = 5 And Not catRemoteTMactive Then Return False

		connectWFR = False
		mtChannel = getFileNumberToDisk()
		' A definition that still contains the "URL:PORT" text ends here with False.
		If mtProperties(mtChannel).mtDef.IndexOf("URL:PORT") > -1 Then Exit Function
		makeURL(accountStr)
		If Not IsURL(fileURL) Then WfMessageBox(fileURL & "~~(please use http... and/or www...)", 0, "The URL may be malformed")

		' busformReturn is set to 1 before DisconnectWFR, so a value of 2 afterwards, or isQuit,
		' cancels the connection.
		busformReturn = 1
		DisconnectWFR()
		If isQuit Or busformReturn = 2 Then
			busformReturn = 1
			filterTest.Close()
		Else
			' Status replies look like "[32.text". Padding to three spaces keeps the later
			' Substring and length tests inside range.
			theStatus = postCommandWFR(22, accountStr)
			If theStatus.Length < 3 Then theStatus = "   "
			busFormNum = theStatus.IndexOf("[")
			' When "[" is not at index 0, one character before it is kept as well.
			If busFormNum > 0 Then theStatus = theStatus.Substring(busFormNum - 1)
			If theStatus.Length < 3 Then theStatus = "   "
			If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or isQuit Then
				connectWFR = False
			ElseIf theStatus.Length > 1 And Not isQuit Then
				busFormNum = theStatus.IndexOf(".")
				If busFormNum > 0 Then theStatus = theStatus.Substring(0, busFormNum)
				If theStatus.Length < 2 Then theStatus = "   "
				theStatus = theStatus.Replace("[", "")
				' "[32.ok" is cut at "." to "[32", loses the bracket, and gives 32.
				busFormNum = CInt(wVal(theStatus, False))
				theStatus = ""

				' Codes 32 and 46 to 50 succeed. Any code not listed here, including 0 from text
				' that cannot be parsed, also leaves theStatus empty and goes down the success
				' path.
				Select Case busFormNum
					Case 32, 46, 47, 48, 49, 50
					Case 4, 5, 6, 11, 35
						theStatus = "This account's TM needs indexing, or is not available. Contact the administrator, or retry later."
					Case 19
						theStatus = "WFS is busy reorganizing. Retry in 1 or 2 minutes."
					Case 26
						theStatus = "The password is not valid."
					Case 27
						busFormNum = fileURL.IndexOf("://") + 1
						Dim p As String = ""
						If busFormNum > 0 Then p = wMid(fileURL, busFormNum + 2, -1)
						truncateStr(p, "@", 0, 0)
						theStatus = "Account " & accountStr & " does not exist."
					Case 23
						theStatus = "Too many users connected."
					Case 7
						theStatus = "Solnorix Server not found."
				End Select
				If theStatus.Length > 1 Then
					WfMessageBox(theStatus & w1310 & w1310 & fileURL, 0, "+Tools")
				Else
					' bStatus -1 marks the session as connected, which DisconnectWFR tests before
					' sending command 25.
					flObject(mtChannel).bStatus = -1
					If fnPtr(mtChannel, 3) <> 7 Then fnPtr(mtChannel, 3) = 6
					connectWFR = True
				End If
			End If
		End If
		' Every failed path, including the cancelled one, disposes the channel's client.
		If Not connectWFR Then httpClientDispose(mtChannel)

	End Function

	Public Sub DisconnectWFR()
		' isQuit and isEscape are cleared because postCommandWFR returns without sending while
		' either is set. They are restored at the end.
		Dim iQt As Boolean = isQuit, iEs As Boolean = isEscape
		If fnPtr(fileChannel, 3) = 5 Then
			If Not catRemoteTMactive Then Exit Sub
		Else
			If fileName(fileChannel, 0).IndexOf("://") = -1 Then Exit Sub
		End If
		isQuit = False : isEscape = False
		mtChannel = getFileNumberToDisk()
		If Not flObject(mtChannel).bHttpClient Is Nothing Then
			' The disconnect command 25 is sent only for a session that connectWFR marked with -1.
			' The client is disposed and bStatus is reset whenever a client exists.
			If flObject(mtChannel).bStatus = -1 Then postCommandWFR(25, "")
			httpClientDispose(mtChannel)
			flObject(mtChannel).bStatus = 0
		End If
		isQuit = iQt : isEscape = iEs

	End Sub

	Public Sub quickCountLines()
    Dim posEOL As Integer
    ' Adds to the counter in fnPtr(fileChannel, 7) without resetting it, in one of three modes. In
    ' the first mode it counts endEntryTag matches.
    If fnPtr(fileChannel, 5) Then
        posEOL = dataBlock.IndexOf(endEntryTag)
        ' Matches within the last two characters of dataBlock are not counted.
        Do While posEOL > -1 And posEOL < dataBlock.Length - 2
            fnPtr(fileChannel, 7) += 1 'countRead
            posEOL = dataBlock.IndexOf(endEntryTag, posEOL + 2)
        Loop
        Exit Sub
    End If
    If fnPtr(fileChannel, 6) = 1 Then
        ' fileEOL shorter than two characters selects w13 as the separator; otherwise w10 is
        ' counted.
        If fileEOL(fileChannel).Length < 2 Then
            ' posEOL is 1-based, so posEOL + 3 - 1 restarts the search two characters past the
            ' match. Math.Min keeps the start index at or below Length so IndexOf does not throw
            ' near the end.
            posEOL = dataBlock.IndexOf(w13) + 1
            Do While posEOL > 0
                fnPtr(fileChannel, 7) += 1
                posEOL = dataBlock.IndexOf(w13, Math.Min(posEOL + 3 - 1, dataBlock.Length)) + 1
                moveCursorOverWhiteSpaces(posEOL, 1)
            Loop
        Else
            posEOL = dataBlock.IndexOf(w10) + 1
            Do While posEOL > 0
                fnPtr(fileChannel, 7) += 1
                posEOL = dataBlock.IndexOf(w10, Math.Min(posEOL + 3 - 1, dataBlock.Length)) + 1
                moveCursorOverWhiteSpaces(posEOL, 1)
            Loop
        End If
        Exit Sub
    End If
    ' The remaining mode counts w10 followed by "20".
    posEOL = dataBlock.IndexOf(w10 & "20")
    Do While posEOL > -1 And posEOL < dataBlock.Length - 2
        fnPtr(fileChannel, 7) += 1 'countRead
        posEOL = dataBlock.IndexOf(w10 & "20", posEOL + 2)
    Loop
End Sub

''' <summary>
''' The block is split on w13 after singleParagraphs, and only trimmed lines for which
''' lineStatusAndSplit returns more than 0 are counted. Counting stops once maxCount is reached, so
''' the result is never above maxCount.
''' </summary>
Public Function countLinesIn(theBlock As String, maxCount As Integer) As Integer
Dim theCount As Integer
		catTool.singleParagraphs(theBlock, False, False)
		zh = theBlock.Split(CChar(w13))

		Dim j As Integer = 0
		Do While j <= zh.Length - 1 And theCount < maxCount
			trimWhiteSpaces(zh(j), "", 0)
			Dim k As Integer = lineStatusAndSplit(zh(j), False)
			If k > 0 Then theCount += 1
			j += 1
		Loop
		countLinesIn = theCount
	End Function

	Public Function postCommandWFR(thatCommand As Integer, theParameter As String) As String
	'
	' This is the standard method to communicate with WFR: post a command to execute as number and get back a status
	' and possibly some text and possibly an error message. It must be done together with the URL and session parameters.
	'
	' Save and restore mtChannel and fileChannel programmatically as they will get changed.
	' Specific parameters will be carried with each thatCommand, starting from the most likely to change often i.e the URL
	'
		Dim postData As String = "", XD1 As String = "", XD3 As String = "", parameterData As String, dataReturn As String = ""
    Dim ic As Integer, j As Integer
    Dim postValue As String

		If theParameter Is Nothing Then theParameter = ""
		Try
			' isPcom is a re-entry guard: it is set during the call, and a nested call returns an
			' empty string. It is cleared on the normal path and in Catch.
			If isEscape Or isQuit Or isPcom Then Return ""
			isPcom = True
			cmdStatus = ""
			If fileURL.Length < 7 Then
				Dim urlAccount As String = ""
				makeURL(urlAccount)
			End If

			' VALIDATE session and channel ID
			If fileSessionId.Trim.Length < 1 Then
				' The id is the MD5 hash of applicationDir, padded or cut to 16 characters, plus
				' fileUserID. It is Base64-encoded, stripped of listOfNonLetters, padded if short,
				' and cut to 8 characters, so it stays the same for the same directory and user.
				fileSessionId = applicationDir.PadRight(16, " "c).Substring(0, 16) & fileUserID
				fileSessionId = Convert.ToBase64String(myMD5.ComputeHash(Encoding.Default.GetBytes(fileSessionId)))
				removeNonLiterals(fileSessionId, listOfNonLetters)
				If fileSessionId.Length < 8 Then fileSessionId &= "12345678"
				fileSessionId = fileSessionId.Substring(0, 8)
			End If

			mtChannel = getFileNumberToDisk()
			' Two calls within the same tick are spaced by a 10 ms wait.
			If flObject(mtChannel).bLastCall = DateTime.UtcNow.Ticks Then waitMilliSeconds(10, False)
			flObject(mtChannel).bLastCall = DateTime.UtcNow.Ticks

			' The now= value changes from call to call, which makes each request URL different.
			nowTime = "/?now=" & DateTime.Now.Millisecond & DateTime.Now.Second
			If nowTime.IndexOf(",") > -1 Then nowTime = nowTime.Replace(",", "")

			' Execute command and return status and other information depending upon the command:
			'
			If theParameter.Length > 0 Then XD1 &= "&para=" & theParameter
			postData = fileURL & nowTime
			dataReturn = ""
			postValue = WebUtility.UrlEncode(theParameter)
			postData &= "&cmd=" & thatCommand
			If postValue.Length > 0 Then postData &= "&para=" & postValue.Substring(0, postValue.Length)
			postValue = ""
			' Commands other than 25, 22, 43, 49 and 50 may first send a keep-alive command 43.
			' httpTimer keeps "HH:m", such as "14:3" at 14:37, and is renewed on every call, so
			' the keep-alive fires only when a ten-minute boundary has passed since the last call.
			' ACcache "X" blocks it while the reconnect in this block runs.
			If " 25 22 43 49 50 ".IndexOf(" " & thatCommand & " ") = -1 And fileURL.IndexOf("getstatus", StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
				If ACcache <> "X" And httpTimer.Length > 2 Then
					If httpTimer.IndexOf(DateTime.Now.ToString("HH:mm").Substring(0, 4)) + 1 = 0 Then
						httpTimer = DateTime.Now.ToString("HH:mm").Substring(0, 4)
						requestHTTP(fileURL & nowTime & "&cmd=43", "From:" & fileSessionId, "", False)
						dataReturn = flObject(mtChannel).bDataReturn
						If wIntVal(wMid(dataReturn, 1, 3)) <> 1 And dataReturn.IndexOf("000") = -1 And dataReturn.IndexOf("[") = -1 Then debugReport("Resetting URL after 10mn:", fileURL) : isEscape = False : isQuit = False : ACcache = "X" : isPcom = False : connectWFR()
						isPcom = True
						ACcache = w09
					End If
				End If
			End If
			httpTimer = DateTime.Now.ToString("HH:mm").Substring(0, 4)
			' Command 22 is preceded by the same URL with command 25 and no parameter, which ends
			' any earlier session before the new one starts.
			If thatCommand = 22 And postData.Length > 1 Then
				parameterData = postData
				postData = postData.Replace("&cmd=22", "&cmd=25")
				truncateStr(postData, "&para", 1, 0)
				requestHTTP(postData, "From:" & fileSessionId, "", False)
				dataReturn = flObject(mtChannel).bDataReturn
				waitMilliSeconds(2, False)
				postData = parameterData
			End If
			' Response to TM lookup
			requestHTTP(postData, "From:" & fileSessionId, "", False)
			dataReturn = flObject(mtChannel).bDataReturn
			' A missing client, bStatus below -1, or a quit or escape flag sends the URL to
			' httpHelp, which may dispose the client and set bStatus to -3.
			If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or isEscape Or isQuit Then httpHelp(postData, mtChannel)
			If flObject(mtChannel).bStatus >= -2 Then
				tmTUs(21) = dataReturn
				' Command 15 also pulls data in chunks with getdata. It makes 3, 5 or 9 requests
				' depending on the file length, and stops early on a reply under 20 characters or
				' a chunk already received. Chunks are joined with spaces.
				If " 15 ".IndexOf(" " & thatCommand & " ") > -1 Then
					' Sentences or all tmTUs - chunks
					postValue = ""
					ic = 2
					If flObject(fileChannel).bFileLenChars > 50000000L Then ic = 4
					If flObject(fileChannel).bFileLenChars > 200000000L Then ic = 8
					If thatCommand = 80 Then ic *= 2
					parameterData = ""
					dataReturn = ""
					For j = 0 To ic
						requestHTTP(fileURL & nowTime & "&getdata=60000", "From:" & fileSessionId, "", False)
						parameterData = flObject(mtChannel).bDataReturn
						If parameterData.Length < 20 Then Exit For
						If dataReturn.IndexOf(parameterData) = -1 Then
							dataReturn &= parameterData & " "
						Else
							Exit For
						End If
					Next
					If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or isEscape Or isQuit Then dataReturn = ""
				End If
				'
				' COMMAND STATUS to load TMs:
				'
				If dataReturn.Length < 16 Then
					j = dataReturn.IndexOf("." & thatCommand & ".") + 1
					If thatCommand = 22 Then j = 1
					ic = dataReturn.IndexOf("[") + 1
					If ic > 0 Then cmdStatus = dataReturn
				End If

				' COMMAND STATUS generic: Particularities

				If busFormDialogName = "wfserver" And cmdStatus.Length < 2 Then
					requestHTTP(fileURL & nowTime & "&getstatus", "From:" & fileSessionId, "", False)
					cmdStatus = flObject(mtChannel).bDataReturn
				End If

				' COMMAND STATUS generic:
				If " 1 2 3 4 7 9 10 11 12 16 17 22 25 27 29 32 33 34 36 40 41 42 43 44 45 46 47 48 52 53 56 58 59 60 63 64 65 70 71 76 78 ".IndexOf(" " & thatCommand & " ") > -1 And cmdStatus.Length < 3 Then
					requestHTTP(fileURL & nowTime & "&getstatus", "From:" & fileSessionId, "", False)
					cmdStatus = flObject(mtChannel).bDataReturn
				End If
			End If

			'ERROR HANDLING for TM tuv lookup/transfer
			isPcom = False
			Solnorix.ToolStripStatusLabel1.Text = XD3
			' On a short "not connected" reply the call disconnects, reconnects and retries once.
			' findText(10) = "PCOM" stops the nested call from retrying again, and the flags are
			' cleared first so the nested calls are not refused.
			If flObject(mtChannel).bStatus > -2 And findText(10) <> "PCOM" Then
				If dataReturn.Length < 20 Then
					If dataReturn.IndexOf("not connected", StringComparison.OrdinalIgnoreCase) > -1 Then
						debugReport("Not connected, attempting to reconnect", "")
						' COMMAND STATUS to connect to WFR:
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
						dataReturn = postCommandWFR(thatCommand, theParameter)
						findText(10) = ""
					End If
				End If
			End If
			If dataReturn Is Nothing Then dataReturn = ""
		Catch er As Exception
			debugSub(er)
			isPcom = False
		End Try
		postCommandWFR = dataReturn
	End Function

	''' <summary>
	''' Checks the first three dot-separated parts of the lowercased URL. Accepted URLs are appended
	''' to urlCache, delimited by w09, and a later call with the same text returns True at once.
	''' </summary>
	Public Function IsURL(TheURL As String) As Boolean
    Dim lenParts As Integer, theSchemeStr As String, posSlash As Integer, j As Integer

    If TheURL Is Nothing Then Return False
    If TheURL.Length < 4 Then Return False
    If urlCache Is Nothing Then urlCache = ""
    TheURL = TheURL.ToLower
    If urlCache.IndexOf(w09 & TheURL & w09) > -1 Then Return True
    ' The dot in "localh.ost" lets a host with no dots still yield the parts that are checked.
    ReplaceIfFound(TheURL, "localhost", "localh.ost", 0)
    truncateStrList(TheURL, "?,&")
    ' The "..." suffix makes sure Split gives at least indexes 0 to 2.
    Dim TheUrlParts As String() = (TheURL & "...").Split("."c), bV As Boolean = False
    posSlash = TheUrlParts(0).IndexOf("/")
    If posSlash > 0 Then
        theSchemeStr = TheUrlParts(0).Substring(0, posSlash + 1)
    Else
        theSchemeStr = TheUrlParts(0)
    End If
    If ",http:/,https:/,www,w3,wf://,".IndexOf("," & theSchemeStr & ",") = -1 Then Return False
    ' Command URLs outside wf:// must specify the protocol e.g http:// Command URLs within wf:// don't need to.
    For j = 0 To 2
        If j = 2 Then truncateStrList(TheUrlParts(j), "/,?,&")
        lenParts = TheUrlParts(j).Length
        If lenParts < 1 Then
            If j = 2 Then Return True
            Return False
        End If
        For posSlash = 0 To lenParts - 1
            ' Characters in listOfNonLetters are rejected except ":", "/" and "-" in the first
            ' part, and ".", "/", ":" and "-" in the others.
            If listOfNonLetters.IndexOf(TheUrlParts(j).Substring(posSlash, 1)) > -1 Then
                'Prohibited characters
                If j = 0 Then
                    If "://-".IndexOf(TheUrlParts(j).Substring(posSlash, 1)) = -1 Then Return False
                Else
                    If "./:-".IndexOf(TheUrlParts(j).Substring(posSlash, 1)) = -1 Then Return False
                End If
            End If
        Next posSlash
    Next j
    bV = True
    urlCache &= TheURL & w09
    IsURL = bV
End Function

Public Sub openHttpClient()
		' bPreviousHeader is cleared so that requestHTTP adds headers again to the new client's
		' default headers.
		flObject(mtChannel).bPreviousHeader = ""
		flObject(mtChannel).bDataReturn = Nothing
		Try
			flObject(mtChannel).bHttpClient = New HttpClient()
			' intTimeOut is in seconds and is kept between 5 and 90 seconds: 2 gives 5000 ms and
			' 120 gives 90000 ms.
			Dim timOut As Double = mtProperties(mtChannel).intTimeOut * 1000
			If timOut < 5000 Then
				timOut = 5000
			Else
				If timOut > 90000 Then timOut = 90000
			End If
			flObject(mtChannel).bHttpClient.Timeout = TimeSpan.FromMilliseconds(timOut)
			flObject(mtChannel).bHttpClient.DefaultRequestHeaders.Clear()
		Catch ex As Exception
			debugReport("Error creating HttpClient object: " & ex.StackTrace, "")
		End Try
	End Sub

	''' <summary>
	''' Sends one request on the channel's client, which is created if missing, and puts the reply
	''' text in bDataReturn. Post data longer than two characters is sent with PostAsync, and
	''' anything shorter is sent with GetAsync. The call blocks on Result unless asynchronousMode is
	''' set.
	''' </summary>
	Public Sub requestHTTP(theUrl As String, thisHeaders As String, thisPostData As String, asynchronousMode As Boolean)

		Dim theResponse As String
    Dim zd As Integer, posColon As Integer, contentMsg As StringContent

		If flObject(mtChannel).bHttpClient Is Nothing Then openHttpClient()

		If Not IsURL(theUrl) Then WfMessageBox("Error in URL: " & theUrl, 0, "+Tools")

		' Either post data or add more headers or both.
		If thisHeaders.Length > 2 Then
        ' Headers are added only when they differ from the last set sent on this channel. The
        ' literal "\n" text is turned into w10 so several name:value lines can be passed as one
        ' string.
        If flObject(mtChannel).bPreviousHeader <> thisHeaders Then
            thisHeaders = wReplace(thisHeaders, "\n", w10, 0, 0, 0)
            zh = thisHeaders.Split(CChar(w10))
            For zd = 0 To zh.Length - 1
                ' The name is the text before the first colon, and the value is the rest, trimmed.
                posColon = zh(zd).IndexOf(":") + 1
                If posColon > 0 Then
                    Try
                        flObject(mtChannel).bHttpClient.DefaultRequestHeaders.TryAddWithoutValidation(wMid(zh(zd), 1, posColon - 1).Trim(), wMid(zh(zd), posColon + 1, -1).Trim())
                        debugReport("Sending header: " & zh(zd), "")
                    Catch ex As Exception
                        debugReport("Error sending header: " & zh(zd), "")
                        Exit For
                    End Try
                End If
            Next zd
            flObject(mtChannel).bPreviousHeader = thisHeaders
        End If
    End If

    If flObject(mtChannel).bContentType Is Nothing Then flObject(mtChannel).bContentType = ""
    ' The content type is chosen once per channel and kept afterwards. It is JSON if the headers
    ' mention application/json, and text/html otherwise.
    If flObject(mtChannel).bContentType.Length < 2 Then
        If thisHeaders.IndexOf("application/json", StringComparison.OrdinalIgnoreCase) > -1 Then
            flObject(mtChannel).bContentType = "application/json"
        Else
            flObject(mtChannel).bContentType = "text/html"
        End If
    End If
    contentMsg = New StringContent(thisPostData, Encoding.UTF8, flObject(mtChannel).bContentType)
    If thisPostData.Length > 2 Then
        debugReport("POST Data prepared:" & thisPostData, "")
        ' The asynchronous paths return at once without setting bDataReturn. Their replies go only
        ' to the debug log.
        If asynchronousMode Then
            requestHttpAsyncPOST(theUrl, contentMsg)
            Exit Sub
        End If
    End If
    If asynchronousMode And thisPostData.Length < 2 Then
        requestHttpAsyncGET(theUrl)
        Exit Sub
    End If
    Using Request As New HttpRequestMessage(HttpMethod.Post, theUrl)
        Try
            If thisPostData.Length > 2 Then
                Request.Content = contentMsg
                Using Response As HttpResponseMessage = flObject(mtChannel).bHttpClient.PostAsync(theUrl, contentMsg).Result
                    theResponse = Response.Content.ReadAsStringAsync().Result
                    flObject(mtChannel).bDataReturn = theResponse
                    debugReport("POST synchronous HTTP request: " & theUrl, "")
                End Using
            Else
                Using thisResponse As HttpResponseMessage = flObject(mtChannel).bHttpClient.GetAsync(theUrl).Result
                    debugReport("GET synchronous HTTP request: " & theUrl, "")
                    theResponse = thisResponse.Content.ReadAsStringAsync().Result
                    flObject(mtChannel).bDataReturn = theResponse
                End Using
            End If
            debugReport("Synchronous HTTP response: " & flObject(mtChannel).bDataReturn, "")
        Catch ex As Exception
            httpClientDispose(mtChannel)
            debugReport("Error in synchronous HTTP request: " & theUrl, "")
            flObject(mtChannel).bDataReturn = ""
            flObject(mtChannel).bStatus = -2
        End Try
    End Using
End Sub

''' <summary>
''' Async Sub runs without being awaited by requestHTTP. A success reply and any error are only
''' written to the debug log.
''' </summary>
Public Async Sub requestHttpAsyncGET(theUrl As String)
		Try
			Using response As HttpResponseMessage = Await flObject(mtChannel).bHttpClient.GetAsync(theUrl)
				If response.IsSuccessStatusCode Then
					Dim result = Await response.Content.ReadAsStringAsync()
					debugReport("HTTP GET asynchronous response: " & result, "")
				End If
			End Using
		Catch ex As Exception
			debugReport("Error in asynchronous HTTP request: " & theUrl, "")
		End Try
	End Sub

	''' <summary>
	''' Works like requestHttpAsyncGET but posts the given content.
	''' </summary>
	Public Async Sub requestHttpAsyncPOST(theUrl As String, content As StringContent)
		Try
			Using response As HttpResponseMessage = Await flObject(mtChannel).bHttpClient.PostAsync(theUrl, content)
				If response.IsSuccessStatusCode Then
					Dim result = Await response.Content.ReadAsStringAsync()
					debugReport("HTTP POST asynchronous response: " & result, "")
				End If
			End Using
		Catch ex As Exception
			debugReport("Error in asynchronous HTTP request: " & theUrl, "")
		End Try
	End Sub

	Public Sub httpHelp(theURL As String, theChannel As Integer)
    Dim i1 As Integer, i2 As Integer

    i1 = theURL.IndexOf("now=") + 1
    i2 = theURL.IndexOf("&", i1) + 1
    If i1 > 2 And i2 > i1 Then theURL = wMid(theURL, 1, i1 - 2) & "?" & wMid(theURL, i2 + 1, -1)
    theURL = wMid(theURL, 1, 60) & "~~returned an error."
    ' Failures of keep-alive 43 and disconnect 25 are ignored. For other commands, help is shown
    ' only while bStatus is above -3, and then -3 is set, so it appears once until the status is
    ' reset.
    If theURL.IndexOf("cmd=43") = -1 And theURL.IndexOf("cmd=25") = -1 Then
        If flObject(theChannel).bStatus > -3 Then i1 = showHelp(-1, "HTTP error on URL", theURL, 0, homeDocUrl & "#WFStm")
        httpClientDispose(theChannel)
        flObject(theChannel).bStatus = -3
    End If
End Sub

Public Sub waitMilliSeconds(mSecs As Integer, Optional noBlock As Boolean = False)
    '
    ' See calls to this sub for more comments
    '
    Dim mustStop As Boolean, countLoops As Integer, M1s As Double, tempChannel As Integer, tempFileChannel As Integer, tempIsPcom As Boolean, tempBlockProsess As Boolean
    Dim tempIsGridBusy As Boolean, tempIsGridKeyDown As Boolean, tempVbBusy As Boolean, tempisProcessCmdKey As Boolean, tempisPreviewKeyDown As Boolean

    ' isDoingEvents stops nested waits, and a wait during isProcessCmdKey does nothing.
    If isDoingEvents Then Exit Sub
    If isProcessCmdKey Then Exit Sub
    isDoingEvents = True
    mustStop = timerIsStarted
    countLoops = 0
    tempChannel = mtChannel
    tempFileChannel = fileChannel
    tempIsPcom = isPcom
    tempBlockProsess = blockEvents
    tempIsGridBusy = isGridBusy
    tempIsGridKeyDown = isGridKeyDown
    tempVbBusy = vbBusy
    tempisProcessCmdKey = isProcessCmdKey
    tempisPreviewKeyDown = isPreviewKeyDown
    ' Time is in milliseconds since midnight, from ticks modulo one day (864000000000 ticks). A
    ' wait that crosses midnight ends only after 100000 loops.
    M1s = (DateTime.Now.Ticks Mod 864000000000) / 10000 + mSecs
    Do
        ' noBlock clears the busy flags so event handlers can run during the pump. Otherwise the
        ' flags are set so handlers see the application as busy.
        If noBlock Then
            isPcom = False 'In case of an error in previous processing. 
            blockEvents = False
            isGridKeyDown = False
            isGridBusy = False
            vbBusy = False
            isProcessCmdKey = False
            isPreviewKeyDown = False
        Else
            isPcom = True
            blockEvents = True
            isGridKeyDown = True
            isGridBusy = True
            vbBusy = True
            isProcessCmdKey = True
            isPreviewKeyDown = True
        End If
        ' The channels are restored on each pass because handlers run by DoEvents may change them.
        fileChannel = tempFileChannel
        mtChannel = tempChannel
        If mustStop Then Solnorix.Timer1.Stop()
        Application.DoEvents()
        countLoops += 1
        ' After 12 loops the thread sleeps 1 ms every tenth loop to ease CPU use.
        If countLoops > 12 Then
            If countLoops Mod 10 = 1 Then Threading.Thread.Sleep(1)
        End If
        If (DateTime.Now.Ticks Mod 864000000000) / 10000 > M1s Then Exit Do
        ' mSecs = 1 runs a single DoEvents pass.
        If countLoops > 100000 Or mSecs = 1 Then Exit Do
    Loop
    isPcom = tempIsPcom
    blockEvents = tempBlockProsess 'Might have been switched off.
    isGridKeyDown = tempIsGridKeyDown
    vbBusy = tempVbBusy
    isGridBusy = tempIsGridBusy
    isProcessCmdKey = tempisProcessCmdKey
    isPreviewKeyDown = tempisPreviewKeyDown
    fileChannel = tempFileChannel
    mtChannel = tempChannel
    isDoingEvents = False
    ' The timer is restarted only if it was running when the wait began.
    If mustStop Then Solnorix.Timer1.Start() : timerIsStarted = True
End Sub

End Module
