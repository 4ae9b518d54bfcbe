' Opens a channel's data source and works out its text encoding, then reads and caches text from
' it; it also builds short segment signatures. openBinaryFile is the entry point: a name
' containing "://" goes to openWFSconnection, and any other name is opened as a disk stream. For
' disk files it sniffs the BOM, then calls isFileUTF8 when the file still looks like ANSI. Every
' path records its result per channel in flObject: bUnicode (1 ANSI, 2 or -2 UTF-16, 3 UTF-8),
' bBomSize and bFileLenChars. readBinaryTextRaw uses these to turn character offsets into byte
' offsets. checkCache and SegmentSignatureTM work on the shared dataBlock, dataBlockCache and
' strBuild3 buffers.
Imports System.IO
Imports AppState
Partial Public Module MachineTranslation

	''' <summary>
	'''  http access
	''' </summary>
	Public Sub openWFSconnection()

		' Connects through connectWFR on the channel from getFileNumberToDisk, then parses the
		' server's header text in sr. From sr it sets the channel's encoding, length in characters
		' and grid column count.
		Dim cnt As Integer
		Dim sr As String = ""

		' The flags are saved here and restored at the end on every path except the escape/quit
		' exit, which leaves them untouched.
		Dim savedReadOnly As Boolean = blockEvents
		Dim savedBusy As Boolean = isGridBusy


		If isEscape Or isQuit Then Exit Sub   ' routine allowing escape from view
		blockEvents = True
		isGridBusy = True

		mtChannel = getFileNumberToDisk()

		If connectWFR() Then
			fileDetails(mtChannel) = ""
			fileBlockSize = 10001

			' get count

			' The structure returned :
			' bStatus, bUnicode, bChgeEnds, blockPtrPos, blockPtrEnd, bUndoEnds, bFileLenChars



			flObject(mtChannel).bFileLenChars = 0
			' The length is reset to 0 first, so a server that reports no length falls into the
			' failure branch below.
			flObject(mtChannel).bUnicode = 2

			getServerCounters(sr)

			If flObject(mtChannel).bFileLenChars < 1 Then
				' Setting sr to "A" gives a text that is non-empty but shorter than 3 characters,
				' so the next test takes the failure branch without showing the message box.
				httpHelp(fileURL, mtChannel)
				sr = "A"
			End If

			' Headers shorter than 3 characters count as a failed connection. Only an empty header
			' shows the message, and the channel is disposed and marked with status -2.
			If sr.Length < 3 Then
				If sr.Length < 1 Then WfMessageBox("The connection failed", 0, "+Tools")
				httpClientDispose(mtChannel)
				flObject(mtChannel).bStatus = -2
			Else

				' "UTF-8" is rewritten as "UTF8" so the 19-character window test below catches it
				' under either spelling.
				If sr.IndexOf("UTF-8", 0, StringComparison.OrdinalIgnoreCase) > -1 Then sr = wReplace(sr, "UTF-8", "UTF8", 0, 0, 1)

				' detecting the server type
				If fnPtr(mtChannel, 3) = 7 Then
					' Channel type 7 prefers the "loFileFormat=" key, and other types prefer
					' "TMFileFormat=". Either way the other key is the fallback.
					cnt = sr.IndexOf("loFileFormat=", 0, StringComparison.OrdinalIgnoreCase) + 1
					If cnt = 0 Then cnt = sr.IndexOf("TMFileFormat=", 0, StringComparison.OrdinalIgnoreCase) + 1
				Else
					cnt = sr.IndexOf("TMFileFormat=", 0, StringComparison.OrdinalIgnoreCase) + 1
					If cnt = 0 Then cnt = sr.IndexOf("loFileFormat=", 0, StringComparison.OrdinalIgnoreCase) + 1
				End If

				' IndexOf+1 gives a 1-based start, so adding 12 lands on the last character of the
				' 13-character key; the wMid windows below read from there.
				If cnt > 0 Then cnt += 12

				' With no format key, an IsUnicode=1..4 marker writes a label into the start of sr
				' and points cnt at 1. If several markers are present, the last one written wins.
				If cnt = 0 Then
					If sr.IndexOf("IsUnicode=1", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
						writeToString(sr, 1, 9, "ANSI")
						cnt = 1
					End If
					If sr.IndexOf("IsUnicode=2", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
						writeToString(sr, 1, 9, "UNICODE")
						cnt = 1
					End If
					If sr.IndexOf("IsUnicode=3", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
						writeToString(sr, 1, 9, "UNICODEBE")
						cnt = 1
					End If
					If sr.IndexOf("IsUnicode=4", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
						writeToString(sr, 1, 9, "UTF8")
						cnt = 1
					End If
				End If

				' With neither a key nor a marker, the header is treated as UNICODE.
				If cnt = 0 Then
					cnt = 1
					writeToString(sr, 1, 9, "UNICODE")
				End If

				If cnt > 0 Then

					' The later tests override the earlier ones, so the result follows that
					' precedence: "UNICODEBE" matches "Unicode" and gives 2, and "UTF8" gives 3.
					If wMid(sr, cnt, 19).IndexOf("ANSI", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
						flObject(mtChannel).bUnicode = 1
					End If

					If wMid(sr, cnt, 19).IndexOf("Unicode", 0, StringComparison.OrdinalIgnoreCase) > -1 Or wMid(sr, cnt, 9).IndexOf("16", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
						flObject(mtChannel).bUnicode = 2
					End If

					If wMid(sr, cnt, 19).IndexOf("UTF8", 0, StringComparison.OrdinalIgnoreCase) > -1 Or wMid(sr, cnt, 9).IndexOf("UTF-8", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
						flObject(mtChannel).bUnicode = 3
					End If

				End If

				fileDetails(mtChannel) = sr

				' Unicode: two bytes per character
				If flObject(mtChannel).bUnicode = 2 Then flObject(mtChannel).bFileLenChars /= 2

				' Column setup is skipped for channel type 5. Type 7 gets 6 columns and every
				' other type gets 11, and column names 0 to 6 are cleared.
				If fnPtr(mtChannel, 3) <> 5 Then

					If fnPtr(mtChannel, 3) = 7 Then
						dgvColumnCount(mtChannel) = 6
					Else
						dgvColumnCount(mtChannel) = 11
					End If

					' clean out the names of the columns
					For cnt = 0 To 6
						nCol(mtChannel, cnt) = ""
					Next

				End If

			End If
		End If

		blockEvents = savedReadOnly
		isGridBusy = savedBusy
		' These run even after a failed connection, copying whatever length and line counter the
		' channel holds.
		savedEOF = flObject(mtChannel).bFileLenChars
		savedGridCntLines = fnPtr(mtChannel, 7)

	End Sub

	''' <summary>
	'''  detects if file content is UTF8
	''' </summary>
	Public Sub isFileUTF8()
		' Reads up to 50 blocks of 120000 bytes, starting at byte 3 so that a UTF-8 BOM is
		' skipped. It marks the channel UTF-8 on the first block that either declares it in an XML
		' header or passes isStringUTF8. Otherwise fileDetails(1) stays "ANSI" and bUnicode is
		' left unchanged.
		Dim i As Integer
		Dim bl As Integer = 120000
		Dim bp As Long = 3
		Dim pos As Integer
		Dim pos2 As Integer
		Dim blx As Long
		Dim eof As Boolean
		Dim work As String = ""

		blx = flObject(fileChannel).bStream.Length
		fileDetails(1) = "ANSI"

		' Files under 20 bytes are declared ANSI without scanning.
		If blx < 20 Then
			flObject(fileChannel).bUnicode = 1
			Exit Sub
		End If

		For i = 0 To 49
			flObject(fileChannel).bRead.BaseStream.Seek(bp, SeekOrigin.Begin)
			' The last block is shortened to end 2 bytes before the stream end. For example, a
			' 1000-byte file read from byte 3 gives 995 bytes.
			If bp + bl > flObject(fileChannel).bStream.Length Then
				bl = flObject(fileChannel).bStream.Length - bp - 2
				eof = True
			End If
			If bl < 1 Then bl = 1
			work = System.Text.Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(bl))

			' The search looks for an XML declaration, then "encoding" after it, then "UTF-8" or
			' "UTF8". The test below accepts the name only if it starts within 15 characters after
			' "encoding".
			pos = work.IndexOf("ml versio") + 1
			pos2 = 0
			If pos = 0 Then pos = work.IndexOf("<xml ") + 1
			If pos > 0 Then pos = work.IndexOf("encoding", pos - 1, StringComparison.OrdinalIgnoreCase) + 1

			' the "UTF-8" encoding search, then the UTF8 spelling
			If pos > 0 Then pos2 = work.IndexOf("UTF-8", pos - 1, StringComparison.OrdinalIgnoreCase) + 1 Else pos2 = 0
			If pos2 = 0 And pos > 0 Then pos2 = work.IndexOf("UTF8", pos - 1, StringComparison.OrdinalIgnoreCase) + 1

			' found UTF encoding ?
			If pos2 > 0 And pos2 > pos And pos2 < pos + 15 Then
				flObject(fileChannel).bUnicode = 3
				fileDetails(1) = "UTF-8"
				Exit Sub
			End If

			' this tests the file by parsing a UTF-8 string
			If isStringUTF8(work) Then
				flObject(fileChannel).bUnicode = 3
				fileDetails(1) = "UTF-8"
				Exit Sub
			End If

			' The scan stops after the shortened final block; otherwise it moves on by the block
			' just read.
			If eof Or bp + bl > flObject(fileChannel).bStream.Length Then Exit For
			bp += bl
		Next

	End Sub

	''' <summary>
	'''  Checks if the file is locked by another process
	''' </summary>
	Private Function IsFileOpen(file As System.IO.FileInfo) As Boolean
		' Closes the channel's open file first so that the channel's own handle doesn't block the
		' test. Then it tries an exclusive read/write open. An IOException marks the channel with
		' status -2 and returns True. Any other exception is swallowed and returns False.
		Dim stream As System.IO.FileStream = Nothing

		If flObject(fileChannel).bStatus > 0 Then closeBinaryFile()

		Try
			stream = file.Open(System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)
			stream.Close()
		Catch ex As Exception
			If TypeOf ex Is System.IO.IOException Then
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
	''' Builds a short signature based on the content of the segment in strBuild3
	''' </summary>
	Public Sub SegmentSignatureTM(theSeg As String, linePtr As Long)

		' The signature is built in strBuild3, which is emptied first. An empty segment leaves it
		' empty.
		Try

			Dim seg As Integer
			Dim segLen As Integer
			Dim chkSum As Double
			Dim totSum As Double

			strBuild3.Length = 0
			If theSeg.Length < 1 Then Exit Sub

			' -----------------------------
			If languageFamily(0) = 3 Then

				' Segments of up to 29 characters are sampled at every character, and longer ones
				' at every third.
				segLen = theSeg.Length
				seg = 1
				If segLen > 29 Then
					If segLen > 29 Then seg = 3 Else seg = 2
				End If

				For i1 As Integer = 1 To theSeg.Length - seg Step seg

					chkSum = 0

					' When segHasNumbers is set, a number starts a run of digits and non-letters
					' that is skipped as a whole and encoded as the single value 800, giving
					' character 814.
					If segHasNumbers AndAlso listOfNumbers.IndexOf(theSeg(i1 - 1)) > -1 Then chkSum = 800

					If chkSum = 800 Then
						' ZZ01 113 001 1NF25

						While (listOfNonLetters & listOfNumbers).IndexOf(theSeg(i1 - 1)) > -1
							i1 += 1
							If i1 >= segLen Then Exit While
						End While

					Else

						' Other characters take their wAscW code. Codes between -24577 and 13056
						' (exclusive) are skipped, and the code of the first character outside
						' that range is kept; then any following characters found in listOfLetters
						' are skipped.
						chkSum = wAscW(theSeg(i1 - 1))

						' skip the numbers and other stuff
						While chkSum < 13056 And chkSum > -24577

							i1 += 1
							If i1 >= segLen Then GoTo E02
							chkSum = wAscW(theSeg(i1 - 1))

						End While

						GoTo E02

F02:

						i1 += 1
						If i1 >= segLen Then GoTo D02
E02:
						If listOfLetters.IndexOf(theSeg(i1 - 1).ToString, 0, StringComparison.OrdinalIgnoreCase) > -1 Then GoTo F02

					End If

D02:
					' Each code is forced into the range 36 to 32700 and then stored as a
					' character 14 higher. For example, 5 becomes 41, which is stored as character
					' 55.
					If chkSum < 0 Then chkSum = Math.Abs(chkSum) Mod 32700
					If chkSum > 32700 Then chkSum = chkSum Mod 32700
					If chkSum < 36 Then chkSum = 36 + chkSum

					strBuild3.Append(Convert.ToChar(CInt(chkSum + 14)))

					' The signature stops at 30 characters.
					If strBuild3.Length > 29 Then Exit For

				Next

			Else  ' non Chinese-Japanese-Korean

				' Every word, empty ones included, counts toward the 30-word limit. Words that
				' start with a number add nothing when segHasNumbers is set.
				Dim dWords = theSeg.Split(" ")

				For Each aword As String In dWords
					segLen = aword.Length
					If segLen > 0 Then
						If segHasNumbers Then
							If listOfNumbers.IndexOf(aword(0)) > -1 Then chkSum = 800 Else chkSum = 0
						Else
							chkSum = 0
						End If

						If chkSum = 0 Then
							' The hash is folded over up to three characters, and each step stays
							' in 1 to 26. For example, with values 99, 97 and 116: 99 mod 26 + 1 =
							' 22, then 22*97 mod 26 + 1 = 3, then 3*116 mod 26 + 1 = 11, which is
							' stored as character 25.
							chkSum = wAscW(aword) Mod 26 + 1
							If segLen < 3 Then
								If segLen > 1 Then
									chkSum = ((chkSum * wAscW(aword(1))) Mod 26) + 1
								End If
							Else
								chkSum = ((chkSum * wAscW(aword(1))) Mod 26) + 1
								chkSum = ((chkSum * wAscW(aword(2))) Mod 26) + 1
							End If
							strBuild3.Append(Convert.ToChar(CInt((chkSum Mod 32700) + 14)))
						End If

					End If

					seg += 1
					If seg > 29 Then Exit For

				Next

			End If


			' just in case there is no value at all
			If strBuild3.Length < 2 Then
				' Signatures shorter than 2 characters get one extra character, hashed from the
				' segment's first four characters at most.
				chkSum = wAscW(theSeg(0)) Mod 26 + 1
				If theSeg.Length > 1 Then chkSum = ((chkSum * (wAscW(theSeg(1)) Mod 26)) + 1)
				If theSeg.Length > 3 Then
					chkSum = ((chkSum * (wAscW(theSeg(2)) Mod 26)) + 1)
					chkSum = ((chkSum * (wAscW(theSeg(3)) Mod 26)) + 1)
				ElseIf theSeg.Length > 2 Then
					chkSum = ((chkSum * (wAscW(theSeg(2)) Mod 26)) + 1)
				End If

				strBuild3.Append(Convert.ToChar(CInt(chkSum Mod 32700 + 14)))
			End If

			' Without a positive line pointer, the signature has no position suffix.
			If linePtr < 1 Then Exit Sub

			If linePtr > 2070929933 Then
				strBuild3.Append(w01 & Convert.ToChar(257) & Convert.ToChar(257))
			Else

				If strBuild3.Length > 100 Then
					seg = strBuild3.Length * 256 + 100
				Else
					seg = strBuild3.Length * 256 + theSeg.Length
				End If

				' The pointer is split into a quotient and a remainder by 65501, each stored as a
				' character 33 higher. For example, 131005 gives 2 and 3, stored as characters 35
				' and 36. The last character packs the signature length times 256 plus the segment
				' length.
				chkSum = linePtr \ 65501 : totSum = linePtr Mod 65501
				strBuild3.Append(w01 & Convert.ToChar(CInt(chkSum + 33)) & Convert.ToChar(CInt(totSum + 33)) & Convert.ToChar(seg))
			End If

		Catch ex As Exception
			' On an exception, strBuild3 keeps whatever was built before the failure.
			debugSub(ex)
		End Try

	End Sub

	''' <summary>
	'''  opens the tmstream to the new file (filename). the createIfMissing var is fact not used (filenames are added to lists)
	''' </summary>
	Public Sub openBinaryFile(createIfMissing As Boolean)

		' Names shorter than 2 characters are ignored. c1 holds the file's creation year, or 0
		' when it can't be read, and fldLastedit selects row 320 of linePtr.
		Dim c1 As Integer
		Dim tmdata As Byte()
		Dim fldLastedit As Long, x As Long
		Dim eof As Integer

		Try

			If fileName(fileChannel, 0).Length < 2 Then Exit Sub

			c1 = 0
			x = 0
			fldLastedit = 320
			lastFilterInspectedBlock = -1

			If fileName(fileChannel, 0).IndexOf("://") = -1 Then

				If createIfMissing = False AndAlso fileExists(fileName(fileChannel, 0), False) = False Then Exit Sub

				Try
					c1 = System.IO.File.GetCreationTime(fileName(fileChannel, 0)).Year
				Catch ex2 As Exception
					c1 = 0
				End Try

			Else
				openWFSconnection()
				Exit Sub
			End If

			Try
				' OpenOrCreate means a missing file is created once createIfMissing lets the code
				' get this far.
				flObject(fileChannel).bStream = New System.IO.FileStream(fileName(fileChannel, 0), System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)

				x = flObject(fileChannel).bStream.Length
				flObject(fileChannel).bRead = New System.IO.BinaryReader(flObject(fileChannel).bStream)
				' read a file with a length over 3 bytes?
				If x > 3 Then

					flObject(fileChannel).bUnicode = 1  ' assume it is ANSI
					flObject(fileChannel).bBomSize = 0

					flObject(fileChannel).bRead.BaseStream.Seek(0, SeekOrigin.Begin)

					' specify the buffer if the file length is less
					eof = 2000

					' At most the first 20 bytes are sampled, and the array is padded to 11
					' entries so the BOM index tests can't run past its end.
					If x > 20 Then x = 20

					tmdata = flObject(fileChannel).bRead.ReadBytes(x)

					If tmdata.Length < 10 Then ReDim Preserve tmdata(10)

					If tmdata(0) = 255 And tmdata(1) = 254 Then
						flObject(fileChannel).bUnicode = 2
						flObject(fileChannel).bBomSize = 2
					End If

					If tmdata(0) = 254 And tmdata(1) = 255 Then
						flObject(fileChannel).bUnicode = -2
						flObject(fileChannel).bBomSize = 2
					End If

					If tmdata(0) = 239 And tmdata(1) = 187 And tmdata(2) = 191 Then
						flObject(fileChannel).bUnicode = 3
						flObject(fileChannel).bBomSize = 3
					End If

					eof += 27

					' eof is now 2027. A creation year at or above it is stored in linePtr(320,
					' 1), and any other value stores 0. The check near the end reads this slot.
					If c1 >= eof Then linePtr(fldLastedit, 1) = c1 Else linePtr(fldLastedit, 1) = 0

					' detects BOM-less Unicode
					If flObject(fileChannel).bUnicode = 1 Then
						' For files without a BOM, zeros at odd offsets count up and zeros at even
						' offsets count down. A count above half the sample length picks UTF-16
						' LE, and a count below minus half picks UTF-16 BE.
						eof = 0
						For c1 = 2 To x - 2 Step 2
							If tmdata(c1) = 0 Then eof -= 1
							If tmdata(c1 + 1) = 0 Then eof += 1
						Next
						If eof > x / 2 Then
							flObject(fileChannel).bUnicode = 2
							flObject(fileChannel).bBomSize = 2
						End If
						x *= -1
						If eof < x / 2 Then
							flObject(fileChannel).bUnicode = -2
							flObject(fileChannel).bBomSize = 2
						End If
					End If

				End If

				flObject(fileChannel).bStatus = 1
				' When fileUTF8Header is set, files without a BOM are taken as UTF-8 before the
				' content scan, which then doesn't run.
				If fileUTF8Header And flObject(fileChannel).bUnicode = 1 Then flObject(fileChannel).bUnicode = 3

				flObject(fileChannel).bWrite = New System.IO.BinaryWriter(flObject(fileChannel).bStream)

				If flObject(fileChannel).bUnicode = 1 Then isFileUTF8()
				If flObject(fileChannel).bUnicode = 2 Then fileDetails(1) = "UTF-16 LE"
				If flObject(fileChannel).bUnicode = -2 Then fileDetails(1) = "UTF-16 BE"
				If flObject(fileChannel).bUnicode = 3 Or flObject(fileChannel).bBomSize = 3 Then fileDetails(1) = "UTF-8"

				If flObject(fileChannel).bUnicode <> 1 AndAlso flObject(fileChannel).bBomSize = 0 Then fileDetails(1) += " (BOM-less)"

				eof += 27

			Catch ex As Exception
				debugReport("openBinaryFile()", "")
				flObject(fileChannel).bStatus = 0
			End Try

			If flObject(fileChannel).bStatus <> 0 Then

				' The length comes from the stream's byte count and is halved for both UTF-16
				' codes, because -2 Mod 2 is also 0. It includes the BOM bytes.
				flObject(fileChannel).bFileLenChars = flObject(fileChannel).bStream.Length
				' divide by 2 if it is unicode
				If flObject(fileChannel).bUnicode Mod 2 = 0 Then flObject(fileChannel).bFileLenChars /= 2

				savedEOF = flObject(fileChannel).bFileLenChars

				If flObject(fileChannel).bFileLenChars < 8 And flObject(fileChannel).bUnicode Mod 2 = 0 Then

					' small empty file with 0000 0d 00 0a 00 appended
					tmdata = New Byte(15) {}
					' Near-empty UTF-16 files are rewritten as 16 bytes: FF FE, five spaces at
					' bytes 2 to 11, then CR LF. That is 8 characters.
					c1 = 2
					Do
						tmdata(c1) = 32 : tmdata(c1 + 1) = 0
						c1 += 2
					Loop Until c1 > 11

					tmdata(0) = 255
					tmdata(1) = 254
					tmdata(12) = 13
					tmdata(13) = 0
					tmdata(14) = 10
					tmdata(15) = 0

					flObject(fileChannel).bWrite.BaseStream.Seek(0, SeekOrigin.Begin)
					flObject(fileChannel).bWrite.Write(tmdata)
					flObject(fileChannel).bFileLenChars = 8
					flObject(fileChannel).bBomSize = 2

				End If

				If flObject(fileChannel).bFileLenChars < 8 And flObject(fileChannel).bBomSize = 3 Then

					' Near-empty UTF-8 files with a BOM are rewritten as EF BB BF, five spaces and
					' CR LF, which makes 10 bytes.
					tmdata = New Byte(9) {}
					tmdata(0) = 239
					tmdata(1) = 187
					tmdata(2) = 191
					tmdata(3) = 32 : tmdata(4) = 32 : tmdata(5) = 32 : tmdata(6) = 32 : tmdata(7) = 32
					tmdata(8) = 13 : tmdata(9) = 10

					flObject(fileChannel).bWrite.BaseStream.Seek(0, SeekOrigin.Begin)
					flObject(fileChannel).bWrite.Write(tmdata)
					flObject(fileChannel).bFileLenChars = 10
					flObject(fileChannel).bBomSize = 3

				End If

			End If

			If flObject(fileChannel).bFileLenChars > 100 Then

				' For files over 100 characters, the block pointer and fnPtr slots 2 and 9 are
				' clamped to between 0 and the length minus half a block.
				If flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars Then flObject(fileChannel).bBlockPointer = CInt(flObject(fileChannel).bFileLenChars - fileBlockSize / 2)
				If flObject(fileChannel).bBlockPointer < 0 Then flObject(fileChannel).bBlockPointer = 0

				If fnPtr(fileChannel, 2) > flObject(fileChannel).bFileLenChars Then fnPtr(fileChannel, 2) = flObject(fileChannel).bFileLenChars - fileBlockSize / 2
				If fnPtr(fileChannel, 2) < 0 Then fnPtr(fileChannel, 2) = 0

				If fnPtr(fileChannel, 9) > flObject(fileChannel).bFileLenChars Then fnPtr(fileChannel, 9) = flObject(fileChannel).bFileLenChars - fileBlockSize / 2
				If fnPtr(fileChannel, 9) < 0 Then fnPtr(fileChannel, 9) = 0

			End If

			' is the beta expired?
			If linePtr(fldLastedit, 1) > 0 And securityWarning.Length < 2 Then
				byteArray1 = Convert.FromBase64String("RXhwaXJlZCBiZXRhICtUb29scy4=")
				securityWarning = ""
				For c1 = 0 To byteArray1.Length - 1
					securityWarning &= Convert.ToChar(byteArray1(c1))
				Next
			End If

		Catch ex As Exception
			debugReport("", "")
		End Try

	End Sub

	''' <summary>
	''' This one is designed to read and deliver small chunks on a disk-based file (ANSI/UTF8/Unicode! It deals with VbCr)
	''' </summary>
	Public Sub readBinaryTextRaw(theOffset As Long, howManyCharacters As Integer, ByRef theResult As String)

		' Offsets and counts are in characters for UTF-16, where both are doubled into bytes, and
		' in bytes for every other encoding. bBomSize is then added, so offset 0 is the first byte
		' after the BOM. If the status is below 1 or the offset is negative, theResult is left
		' unchanged.
		Dim work As String

		If flObject(fileChannel).bStatus < 1 Then Exit Sub

		If flObject(fileChannel).bUnicode Mod 2 = 0 Then
			theOffset *= 2
			howManyCharacters *= 2
		End If

		theOffset += flObject(fileChannel).bBomSize

		If theOffset < 0 Then Exit Sub

		flObject(fileChannel).bRead.BaseStream.Seek(theOffset, SeekOrigin.Begin)
		' The raw bytes are kept in the shared byteArray1, and the stream is rewound so the same
		' range can be read again for decoding.
		byteArray1 = flObject(fileChannel).bRead.ReadBytes(howManyCharacters)
		flObject(fileChannel).bRead.BaseStream.Seek(theOffset, SeekOrigin.Begin)

		If flObject(fileChannel).bUnicode Mod 2 = 0 Then
			work = System.Text.Encoding.Unicode.GetString(flObject(fileChannel).bRead.ReadBytes(howManyCharacters))
		ElseIf flObject(fileChannel).bUnicode = 3 Then
			flObject(fileChannel).bRead.BaseStream.Seek(theOffset, SeekOrigin.Begin)
			work = System.Text.Encoding.UTF8.GetString(flObject(fileChannel).bRead.ReadBytes(howManyCharacters))
		Else
			work = System.Text.Encoding.Default.GetString(flObject(fileChannel).bRead.ReadBytes(howManyCharacters))
		End If

		theResult = work

		If fnPtr(fileChannel, 3) = 5 Then
			changeVbLfOnlyToVbCrLf(dataBlock)
		End If

	End Sub


	''' <summary>
	''' Identifies if we already have data in cache for this read
	''' </summary>
	Public Function checkCache() As Boolean

		' checks FIRST and LAST file block (this is the cache)

		If readBuilder Or fileChannel > 7 Then Return False

		' check beginning of file
		If flObject(fileChannel).bBlockPointer = 0 AndAlso dataBlockCache(1).IndexOf(" " & flObject(fileChannel).bBlockPointer & fileChannel & " ") > -1 Then

			' the following should return 1
			If dataBlockCache(0).IndexOf(wMid(dataBlock, 1, 256)) + 1 = 1 And dataBlock.Length = dataBlockCache(0).Length Then

				' fairly good chance it is from the First block, but block may have changed with a text replace
				Return True
			Else
				' yes, replace block (in text replace)
				dataBlock = dataBlockCache(0)
				Return True
			End If

		ElseIf flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - fileBlockSize AndAlso dataBlockCache(3).IndexOf(" " & flObject(fileChannel).bBlockPointer & fileChannel & " ") > -1 Then


			' Each cache slot pairs a block text with a key list of " pointer&channel " tokens.
			' This slot serves pointers within one block of the file's end. A hit keeps dataBlock
			' when its first 256 characters start the cached text and the lengths match. Otherwise
			' the cached text replaces dataBlock, and the call still reports a hit.
			If dataBlockCache(2).IndexOf(wMid(dataBlock, 1, 256)) = 0 And dataBlock.Length = dataBlockCache(2).Length Then
				' reading from the same data stream
				Return True
			Else
				dataBlock = dataBlockCache(2)
				Return True
			End If

		ElseIf dataBlockCache(5).IndexOf(" " & flObject(fileChannel).bBlockPointer & fileChannel & " ") > -1 Then

			' Slots 4 and 5 serve any other pointer listed in key list 5, using the same
			' keep-or-replace rule.
			If dataBlockCache(4).IndexOf(wMid(dataBlock, 1, 256)) = 0 And dataBlock.Length = dataBlockCache(4).Length Then   ' reading from the same data stream
				Return True
			Else
				dataBlock = dataBlockCache(4)
				Return True
			End If

		Else
			' No key list names this pointer and channel, so the caller must read the block
			' itself.
			Return False
		End If

	End Function

End Module
