Partial Public Class Solnorix
	Inherits System.Windows.Forms.Form

#Region " Reading entries from dataBlock "

	Public Sub setStartEndOfEntry(ByRef endPosInBlock As Integer, ByRef theEntry As String)
		Try
			Dim startPosInBlock As Integer
			Dim i As Integer
			Dim noEOLfound As Integer = 0
			' The pointer is 1-based. It is raised to 1 so that Chars(pointer - 1) below is never
			' negative.
			If fnPtr(fileChannel, 9) < 1 Then fnPtr(fileChannel, 9) = 1
			' Below is typically a DEBUG statement
			' but in some cases may be a typical situation while waiting for new data to be loaded into dataBlock
			' It should not happen during normal operations.
			If fnPtr(fileChannel, 9) >= dataBlock.Length Then
				theEntry = ""
				endPosInBlock = 0
				Exit Sub
			End If
			Dim startPosOfEntry As Integer = fnPtr(fileChannel, 9)
			Dim saveLine As String
			If FilterIsApplied(fileChannel) = 2 And typeOfFilter(fileChannel) > 0 And typeOfFilter(fileChannel) < 3 Then
				' It was decided that in Simple Filter mode, for Solnorix files only, rules should be changed
				' Including the searched text will be for "any text" instead of same segment version or any version
				' For Trados, Solnorix and Transit files, the other modes may work ok for Source AND/OR Target
				If Not dataBlockPassesFilter() Then
					' -1 means the filter rejected the whole block. Callers can tell this apart
					' from 0, which means no entry was found.
					endPosInBlock = -1
					filterPointerBlock = -1
					theEntry = ""
					Exit Sub
				End If
				If fnPtr(fileChannel, 5) = 0 Then moveCursorOverWhiteSpaces(filterPointerBlock, 1)
				If filterPointerBlock > fnPtr(fileChannel, 9) Then
					fnPtr(fileChannel, 9) = filterPointerBlock
					' Text skipped by the filter must still be added to utf8Delta. Otherwise every
					' later thisLinePtr would drift by the skipped UTF-8 surplus.
					If flObject(fileChannel).bUnicode = 3 And fnPtr(fileChannel, 3) <> 5 Then
						If filterPointerBlock > startPosOfEntry Then
							safeLength = filterPointerBlock - startPosOfEntry
							If startPosOfEntry + safeLength > dataBlock.Length Then safeLength = dataBlock.Length - startPosOfEntry
							utf8Delta += diffUTF16toUTF8(dataBlock.Substring(startPosOfEntry, safeLength))
						End If
						startPosOfEntry = fnPtr(fileChannel, 9)
					End If
				End If
				' Search from 6 past the current tag so the same start tag is not found again.
				' With no further tag, park near the end of the block.
				startPosInBlock = posStartTag(dataBlock, filterPointerBlock + 6)
				If startPosInBlock > 0 Then
					filterPointerBlock = startPosInBlock
				Else
					filterPointerBlock = dataBlock.Length - 2
				End If
			End If
			If listOfWhiteSpaces.IndexOf(dataBlock.Chars(fnPtr(fileChannel, 9) - 1)) > -1 Then
				moveCursorOverWhiteSpaces(fnPtr(fileChannel, 9), 1) ' 22.1.1
			End If
			If fnPtr(fileChannel, 9) < 1 Or fnPtr(fileChannel, 9) > dataBlock.Length Then
				endPosInBlock = 0
				Exit Sub
			End If
			theEntry = "" ' If nothing is found then it is an empty string
			If fnPtr(fileChannel, 5) <> 0 Then
				If fnPtr(fileChannel, 9) > 2 Then fnPtr(fileChannel, 9) -= 2
				startPosInBlock = posStartTag(dataBlock, fnPtr(fileChannel, 9))
				If startPosInBlock < 1 Then
					endPosInBlock = 0
					Exit Sub
				End If
				fnPtr(fileChannel, 9) = startPosInBlock
				' Assume startPosInBlock will be very close to startEntryTag ; endEntryTag will follow
				endPosInBlock = dataBlock.IndexOf(endEntryTag, fnPtr(fileChannel, 9) + 1) 'More generic and faster
				If endPosInBlock < 10 Then
					endPosInBlock = 0
					Exit Sub
				End If
				endPosInBlock += endEntryTag.Length
				If fnPtr(fileChannel, 9) > dataBlock.Length Then fnPtr(fileChannel, 9) = dataBlock.Length
				If fileEOL(fileChannel).Length = 1 Then
					'Even faster
					If isOnlyLF(fileChannel) Then
						' IndexOf returns -1 when nothing is found, so adding 1 makes 0 mean "not
						' found" and any other value a 1-based position.
						startPosInBlock = dataBlock.IndexOf(w10, endPosInBlock - 1) + 1
						If startPosInBlock = 0 Then startPosInBlock = dataBlock.IndexOf(w13, endPosInBlock - 1) + 1
					Else
						startPosInBlock = dataBlock.IndexOf(w13, endPosInBlock - 1) + 1
						If startPosInBlock = 0 Then startPosInBlock = dataBlock.IndexOf(w10, endPosInBlock - 1) + 1
					End If
				Else
					startPosInBlock = dataBlock.IndexOf(w10, endPosInBlock - 1) + 1
					i = dataBlock.IndexOf(w13, endPosInBlock - 1) + 1
					If i > 0 And i < startPosInBlock Then startPosInBlock = i
				End If
				' Warning: this raw method uses prescience and is NOT good for non-XML formats since EOLs are not used in coding
				If startPosInBlock = 0 Then
					startPosInBlock = dataBlock.Length
					noEOLfound = 1
				End If
				i = dataBlock.IndexOf("<", endPosInBlock - 1) + 1
				If i > 0 And i < startPosInBlock Or startPosInBlock = 0 Then
					' It is not necessary to have Unicode text inside XML tags
					endPosInBlock = i
				Else
					endPosInBlock = startPosInBlock
				End If
				If endPosInBlock < 1 Then
					endPosInBlock = 0
					Exit Sub
				End If
			Else
				' SkipBack the last EOL characters (can be up to 4)
				If fnPtr(fileChannel, 9) > 4 Then
					startPosInBlock = dataBlock.IndexOf(w10, fnPtr(fileChannel, 9) - 3) + 1
					i = dataBlock.IndexOf(w13, fnPtr(fileChannel, 9) - 3) + 1
					If i > 0 And i < startPosInBlock - 1 Or startPosInBlock < 1 Then startPosInBlock = i
					fnPtr(fileChannel, 9) = startPosInBlock + 1
				End If
				If fnPtr(fileChannel, 9) > dataBlock.Length Then fnPtr(fileChannel, 9) = dataBlock.Length
				endPosInBlock = dataBlock.IndexOf(w10, fnPtr(fileChannel, 9) - 1) + 1
				i = dataBlock.IndexOf(w13, fnPtr(fileChannel, 9) - 1) + 1
				If i > 0 And i < endPosInBlock Or endPosInBlock < 1 Then endPosInBlock = i
			End If
			If endPosInBlock < 1 Or endPosInBlock < fnPtr(fileChannel, 9) - 2 Or endPosInBlock > dataBlock.Length Then endPosInBlock = 0
			If endPosInBlock > fnPtr(fileChannel, 9) + 2 Then
				If w1310.IndexOf(dataBlock.Chars(endPosInBlock - 1)) > -1 Then
					noEOLfound = 1
					If fileEOL(fileChannel).Length > 1 And Not isOnlyLF(fileChannel) And endPosInBlock < dataBlock.Length Then
						If w1310.IndexOf(dataBlock.Chars(endPosInBlock)) > -1 Then
							noEOLfound = 2
						End If
					End If
				End If
				' noEOLfound widens the entry by 1 or 2 so that trailing w1310 characters are
				' kept.
				safeLength = endPosInBlock - fnPtr(fileChannel, 9) + noEOLfound
				If fnPtr(fileChannel, 9) - 1 + safeLength > dataBlock.Length Then safeLength = dataBlock.Length - fnPtr(fileChannel, 9)
				theEntry = dataBlock.Substring(fnPtr(fileChannel, 9) - 1, safeLength)
			Else
				theEntry = ""
				' Step past an empty entry so that callers looping on the pointer still advance.
				fnPtr(fileChannel, 9) += 2
				If endPosInBlock > 0 Then
					endPosInBlock += 2
					If endPosInBlock < fnPtr(fileChannel, 9) Then endPosInBlock = fnPtr(fileChannel, 9) + 1
				End If
			End If
			i = theEntry.IndexOf(w03)
			If i > 0 And theEntry.Length > i + 3 Then
				thisLineIsSelected = (theEntry.IndexOf(w03 & w04) > -1)
				' A marker after w03 encodes the line pointer in two characters, each offset by
				' 33: (first - 33) * 65501 + (second - 33). For example, codes 34 and 43 give 1 *
				' 65501 + 10 = 65511. The multiply is skipped when the first value is 32700 or
				' more.
				thisLinePtr = wAscW(theEntry.Chars(i + 2)) - 33  ' Char0 + 2 to READ the char
				If thisLinePtr < 32700 Then thisLinePtr *= 65501&
				thisLinePtr += wAscW(theEntry.Chars(i + 3)) - 33 ' Char0 + 3 to READ the char
			Else
				' Without a marker, the pointer is the block's file position plus utf8Delta plus
				' the zero-based offset in dataBlock. This only holds if utf8Delta covers every
				' character consumed before this entry.
				thisLinePtr = flObject(fileChannel).bBlockPointer + utf8Delta + fnPtr(fileChannel, 9) - 1
				thisLineIsSelected = False
			End If
			If endPosInBlock > 0 AndAlso endPosInBlock <= fnPtr(fileChannel, 9) Then endPosInBlock = fnPtr(fileChannel, 9) + 2
			If fnPtr(fileChannel, 5) <> 0 And theEntry.Length > 12 Then
				If ">".IndexOf(theEntry.Substring(theEntry.Length - 1, 1)) > -1 Then
					theEntry &= w1310
					endPosInBlock += 2
				End If
			End If

			If fnPtr(fileChannel, 3) = 5 Then
				' if Unicode TEXT is UTF16 then it was already computed after readBinaryText with readBlockBackward = 0
			Else ' in ASCII TEXT compute UTF8 difference
				If endPosInBlock > dataBlock.Length AndAlso endPosInBlock - startPosOfEntry > dataBlock.Length Then endPosInBlock = dataBlock.Length - startPosOfEntry
				' Accumulate diffUTF16toUTF8 over the text this entry consumed, so that the next
				' entry's file position stays aligned.
				If flObject(fileChannel).bUnicode = 3 And (endPosInBlock - startPosOfEntry) > 0 Then
					safeLength = endPosInBlock - startPosOfEntry
					If startPosOfEntry - 1 + safeLength > dataBlock.Length Then safeLength = dataBlock.Length - startPosOfEntry - 1
					utf8Delta += diffUTF16toUTF8(dataBlock.Substring(startPosOfEntry - 1, safeLength))
				End If
			End If
		Catch ex As Exception
			debugSub(ex)
		End Try
	End Sub

#End Region

#Region " Insert Edit text & methods "

	Public Sub insertLineAtPointer(ByVal newEntry As String, ByRef thePtr As Long)
		Dim saveQuote As String, saveLng As Long, kounter As Integer, saveLngUTF8Count As Integer
		Dim saveTxt As String = ""
		If fnPtr(fileChannel, 5) = 1 Then
			saveLng = flObject(fileChannel).bFileLenChars - 4096
			If saveLng < 2 Then saveLng = 2
			saveQuote = endEntryTag
			If isOnlyLF(fileChannel) Then
				' endEntryTag is swapped for a line break only during this read and is restored
				' right after.
				endEntryTag = w10
			Else
				endEntryTag = w13
			End If
			For kounter = 0 To 5
				' Clear the block cache so the reread cannot be served from blocks cached before
				' the write.
				dataBlockCache(kounter) = "" ' 62.3.1
			Next
			readBinaryText(saveLng, True) ' NOTE: SaveLng sets the position in file to return the 1st valuable line
			endEntryTag = saveQuote
			kounter = dataBlock.LastIndexOf("</body>", StringComparison.OrdinalIgnoreCase) + 1
			If kounter > 2 Then dataBlock = wMid(dataBlock, 1, kounter - 1)
			'insert theEntry before </body> because thePtr does not include it
			thisEntry = dataBlock & newEntry & addFooter()
			' Joining the pieces can leave doubled EOLs, so they are collapsed to one.
			ReplaceIfFound(thisEntry, fileEOL(fileChannel) & fileEOL(fileChannel), fileEOL(fileChannel), 0)
			writeBinaryText(saveLng, thisEntry, False) ' Doing this directly because it will be shortly replaced by another PREP action
		Else
			ReplaceIfFound(newEntry, fileEOL(fileChannel) & fileEOL(fileChannel), fileEOL(fileChannel), 0)
			' Files over 20,000,000 characters, or a pointer under 10, get the entry appended at
			' the end instead of shifting the tail. thePtr returns the position actually used.
			If flObject(fileChannel).bFileLenChars > 20000000 Or thePtr < 10 Then
				thePtr = flObject(fileChannel).bFileLenChars + 1
				saveLng = thePtr
				writeBinaryText(saveLng, newEntry, False)
			Else
				' The tail is read into saveTxt before any write. It is rewritten as far on as newEntry
				' takes in the file (its UTF-8 bytes in a UTF-8 file), and newEntry fills the gap at thePtr.
				saveLngUTF8Count = CInt(flObject(fileChannel).bFileLenChars - thePtr)
				readBinaryTextRaw(thePtr, saveLngUTF8Count, saveTxt)
				saveLng = thePtr + newEntry.Length + diffUTF16toUTF8(newEntry)
				writeBinaryText(saveLng, saveTxt, False)
				saveLng = thePtr
				writeBinaryText(thePtr, newEntry, False)
				thePtr = saveLng
				If FilterIsApplied(fileChannel) < 1 Then dataBlock = ""
			End If
		End If
	End Sub

	Public Sub insertNewLine(ByVal srcTxt As String)
		Dim theRow As Integer, insertSpacesForTargetWF As Integer
		Dim newEntry As String = ""
		Dim savePtr As Long
		Dim userID As String = ""
		If fnPtr(fileChannel, 3) = 5 Or vbBusy Or ResultsGrid.CurrentCell Is Nothing Then Exit Sub
		If flObject(fileChannel).bStatus <> xlfFileStatus.FileClosed Then
			savePtr = linePtr(fnPtr(fileChannel, 0), 0)
			If savePtr = 0 Or savePtr > flObject(fileChannel).bFileLenChars - 5 Then savePtr = flObject(fileChannel).bFileLenChars
			If dgvRowCount < 1 Then
				' Ten dashes split into 11 empty strings, which gives a blank placeholder row.
				ResultsGrid.Rows.Add("----------".Split("-"c))
				dgvRowCount = ResultsGrid.Rows.Count
			End If
			userID = fileUserInitials.Trim
			' theRow is still 0 here, so the initials fall back to row 0, column 1.
			If userID.Length < 1 Then userID = ResultsGrid.Rows(theRow).Cells(1).Value.ToString
			If userID.Trim.Length < 1 Then userID = "XX"
			' The placeholder target gets one asterisk per UTF-8 byte of the source, with a
			' minimum of 4.
			insertSpacesForTargetWF = srcTxt.Length + diffUTF16toUTF8(srcTxt)
			If insertSpacesForTargetWF < 4 Then insertSpacesForTargetWF = 4
			newEntry = createNewEntry(userID, srcTxt, "Target text here " & "*".PadRight(insertSpacesForTargetWF, "*"c))
			If fnPtr(fileChannel, 6) = 0 Then
				theRow = dgvRowCount
				If theRow > 1 Then
					theRow = 1
				End If
				If theRow = 1 Then
					theRow = 0
				End If
				newEntry = fileEOL(fileChannel) & newEntry
				' A name containing "://" is remote. The entry is posted as a command and the file
				' is reopened after 500 ms. startEntryTag is cleared so guessFileType detects the
				' type again.
				If fileName(fileChannel, 0).IndexOf("://") > -1 Then
					postCommandWFR(xlfCallBack.COMMAND_INSERT_ONE_ENTRY, newEntry)
					waitMilliSeconds(500, False)
					closeBinaryFile()
					openBinaryFile(False)
					startEntryTag = "" 'reset the TAG in Case it gets changed between TRADOS & SOLNORIX
					guessFileType()
					grabFileDetails()
					findShowWFSunit(newEntry, -1)
				Else
					insertSpacesForTargetWF = newEntry.Length + diffUTF16toUTF8(newEntry)
					If fnPtr(fileChannel, 5) = 0 Then
						newEntry &= " ".PadRight(insertSpacesForTargetWF, " "c) & w09.PadRight(6, cTab) & fileEOL(fileChannel)
					Else
						newEntry &= fileEOL(fileChannel)
					End If
					insertLineAtPointer(newEntry, savePtr)
					' Reload from 100 before the insertion point so the new line is inside the
					' redisplayed block.
					flObject(fileChannel).bBlockPointer = savePtr - 100
					fnPtr(fileChannel, 2) = 0
					isLastBlock = False
					dataBlock = "" 'Force refresh
					fnPtr(fileChannel, 7) += 1
					displayEditorPage(True, False)
					findSelectTextInScreen(srcTxt)
				End If
			End If
			If fnPtr(fileChannel, 6) <> 0 Then ' One line only and Read only
				If fileName(fileChannel, 0).IndexOf("://") > -1 Then
					postCommandWFR(xlfCallBack.COMMAND_INSERTNEW_MT_ENTRY, newEntry)
					waitMilliSeconds(500, False)
					openBinaryFile(False)
					startEntryTag = "" 'reset the TAG in Case it gets changed between TRADOS & SOLNORIX
					guessFileType()
					grabFileDetails()
					findShowWFSunit(newEntry, -1)
				Else
					insertLineAtPointer(newEntry, savePtr)
					waitMilliSeconds(100, False)
					dataBlock = "" 'Force refresh
					flObject(fileChannel).bBlockPointer = savePtr - 100
					fnPtr(fileChannel, 2) = 0
					fnPtr(fileChannel, 7) += 1
					displayEditorPage(True, False) 'Refresh
					findSelectTextInScreen(srcTxt)
				End If
			End If
			updateXlfCounters(dataBlock)
		End If
	End Sub

	''' <summary>
	''' fnPtr(fileChannel, 3), fnPtr(fileChannel, 5) and the entry tags are changed temporarily and
	''' restored before returning. Callers see them unchanged.
	''' </summary>
	Public Function createNewEntry(ByVal userID As String, ByVal srcTxt As String, ByVal trgTxt As String) As String
		Dim tmpFileCase As Integer = fnPtr(fileChannel, 5)
		Dim tmpFiletype As Integer = fnPtr(fileChannel, 3)
		Dim savePreviousStartEntryTag As String = startEntryTag
		Dim saveEndEntryTag As String = endEntryTag
		Dim saveStartOfSeg As String = startOfSeg
		fnPtr(fileChannel, 5) = 0
		If fileUserInitials.Trim.Length < 1 Then fileUserInitials = ""
		' Initials over 16 characters are cut to their first 3.
		If fileUserInitials.Length > 16 Then
			fileUserInitials = fileUserInitials.Substring(0, 3)
		End If

		If fnPtr(fileChannel, 6) = 0 Then
			' The fields are tab-separated, and the timestamp uses hh, a 12-hour clock. Initials
			' are padded with X to at least 2 characters.
			createNewEntry = Date.Now.ToString("yyyyMMdd~hhmmss") & w09 &
				fileUserInitials.PadRight(2, "X"c) & w09 & "0" & w09 &
				flObject(fileChannel).bSourceLang & w09 & srcTxt & w09 &
				flObject(fileChannel).bTargetLang & w09 & trgTxt & w09 & w09 & w09 & w09 & w09 & fileEOL(fileChannel)
			fnPtr(fileChannel, 3) = 1
		Else ' Raw text type
			createNewEntry = srcTxt & w09 & trgTxt & w09 & w09 & w09 & w09 & w09 & fileEOL(fileChannel)
			fnPtr(fileChannel, 3) = 2
		End If
		simpleSplitAnyLineToFields(createNewEntry)

		fnPtr(fileChannel, 5) = tmpFileCase
		fnPtr(fileChannel, 3) = tmpFiletype
		If fnPtr(fileChannel, 5) = 1 Then
			If fnPtr(fileChannel, 6) = 0 Then
				' Make this new entry a TMX entry
				fnPtr(fileChannel, 3) = 3
				createNewEntry = makeTMXtuFromWFC(createNewEntry, False, 0)
			Else ' Raw text type
				' Make this new entry a TBX entry
				startEntryTag = "<conceptEntry"
				endEntryTag = "</conceptEntry>"
				startOfSeg = "<term"
				nCol(fileChannel, 18) = ""
				fnPtr(fileChannel, 3) = 4
				createNewEntry = makeTBXentry(createNewEntry, False, 0) ' the false declares this is not the header
			End If
		ElseIf createNewEntry.IndexOf(";") > -1 Then
			' &amp; is listed last so that, applied in order, "&amp;lt;" becomes "&lt;" and not
			' "<".
			ListReplace(createNewEntry, "&quot;:"",&gt;:>,&lt;:<,&amp;:&", 0)
		End If
		startEntryTag = savePreviousStartEntryTag
		endEntryTag = saveEndEntryTag
		startOfSeg = saveStartOfSeg
	End Function

	Public Function dgvVerifySelectedLineColumn(Optional ByVal setThem As Boolean = False) As Boolean
		If dgvRowCount < 1 Then
			Return False
		ElseIf autoMode <> xlfAutoTextChars.None AndAlso autoMode <> xlfAutoTextChars.Simple AndAlso autoMode <> xlfAutoTextChars.Mid Then
			Return True
		ElseIf (Not ResultsGrid.CurrentCell Is Nothing AndAlso (ResultsGrid.CurrentCell.RowIndex < 0 Or ResultsGrid.CurrentCell.ColumnIndex < 0)) Then
			Return False
		End If
		' Fix the "discrepancies" between the focused cell location and the cell contents saved in the fnPtr(fileChannel,0) and col ptrs.
		' ...causes flicker in the datagrid header !!! But solves the "Column0 problem / Ctrl+C copies Column 0"
		' ...when left mouse is clicked directly in the cell, even after right mouse click.
		Try ' Because somehow some conditions are not true here for some reason, but seems "fixed" by finding the active datagrid cell and checking if it is visible
			If ResultsGrid.CurrentCell Is Nothing AndAlso fnPtr(fileChannel, 0) > -1 And fnPtr(fileChannel, 0) < dgvRowCount Then
				If fnPtr(fileChannel, 1) > -1 And fnPtr(fileChannel, 1) < ResultsGrid.Columns.Count Then
					If ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1)).Visible Then
						Dim bSaveBlockEvents As Boolean = blockEvents
						' Events are blocked while selecting so selection handlers do not react.
						' The previous state is restored afterwards.
						blockEvents = True
						ResultsGrid.CurrentCell = ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1))
						blockEvents = bSaveBlockEvents
					End If
				End If
			End If
			If setThem Then
				fnPtr(fileChannel, 0) = ResultsGrid.CurrentCell.RowIndex
				fnPtr(fileChannel, 1) = ResultsGrid.CurrentCell.ColumnIndex
			End If
			' Clamp the stored row and column into the grid's current bounds.
			If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
			If fnPtr(fileChannel, 0) > dgvRowCount - 1 Then fnPtr(fileChannel, 0) = dgvRowCount - 1
			If fnPtr(fileChannel, 1) < 0 Then fnPtr(fileChannel, 1) = 0
			If fnPtr(fileChannel, 1) > ResultsGrid.Columns.Count - 1 Then fnPtr(fileChannel, 1) = ResultsGrid.Columns.Count - 1
		Catch ex As Exception
			' This is reached, for example, when setThem is True and CurrentCell is Nothing.
			Return False
		End Try
		If ResultsGrid.CurrentCell Is Nothing Then Return False
		Return True
	End Function

#End Region

#Region " Grid scrolling and rows "

	Public Sub scrollPageOneLineDown()
		Dim i, maxH, okFtnPtr As Integer
		Dim savePtr As Integer
		Dim plainText As String
		If autoMode <> xlfAutoTextChars.None Then
			scrollLargeDown()
		ElseIf dgvRowCount >= 1 Then
			' Continue reading from the in-block position of the last displayed row. utf8Delta
			' restarts from 0 for this read.
			fnPtr(fileChannel, 9) = CInt(linePtr(dgvRowCount - 1, 1))
			utf8Delta = 0
			If Not moveInBlockForward(1) Then
				' if at end of file then no more lines to scroll off top of the dgv
				Exit Sub
			End If
			okFtnPtr = 0
			If tuFields(1).Length > tuFields(2).Length Then
				plainText = convertHTML2Text(tuFields(1))
				maxH = getTestSize(plainText, ResultsGrid.Columns(1).Width - 4, 600).Height
			Else
				plainText = convertHTML2Text(tuFields(2))
				maxH = getTestSize(plainText, ResultsGrid.Columns(2).Width - 4, 600).Height
			End If
			i = gridHeight + maxH
			' Drop top rows until the new row fits. At least one row is kept, and there are at
			' most 50 passes. gridHeight shrinks with each removal.
			Do While i >= gridMaxHeight - 2 And ResultsGrid.Rows.Count > 1 And okFtnPtr < 50
				removeOneRowFromDGV(0)
				i = gridHeight + maxH
				okFtnPtr += 1
			Loop
			' If the row already fitted, still drop one row so the view moves by exactly one line.
			If okFtnPtr = 0 Then removeOneRowFromDGV(0)
			addOneRowToDGV()
			' With fewer than 10 rows filling under 66% of the height, redisplay from the top row
			' to fill the space.
			If dgvRowCount < 10 And gridHeight < CInt(gridMaxHeight * 0.66) Then
				allowGoToLastLine = False
				' This is to fill the extra empty space at end of page with "next" unseen lines
				fnPtr(fileChannel, 2) = CInt(linePtr(0, 1)) - 10
				fnPtr(fileChannel, 9) = CInt(linePtr(0, 1))
				savePtr = fnPtr(fileChannel, 0)
				displayEditorPage(True, False)
				If savePtr <> fnPtr(fileChannel, 0) Then
					If Not FindInPageByPointer(linePtr(savePtr, 0)) Then
						If fnPtr(fileChannel, 0) > dgvRowCount - 1 Then fnPtr(fileChannel, 0) = dgvRowCount - 1
						selectCell(False)
						Exit Sub
					End If
				End If
			Else ' Jump to last row
				fnPtr(fileChannel, 0) = dgvRowCount - 1
				If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
			End If
		End If
	End Sub

	''' <summary>
	''' linePtr rows shift up by one. Column 2 holds cumulative pixel tops, so each is reduced by
	''' the removed height. linePtr must hold at least dgvRowCount + 2 rows.
	''' </summary>
	Public Sub removeOneRowFromDGV(ByVal iIdx As Integer)
		Dim i, oldHeight As Integer
		gridHeight -= ResultsGrid.Rows(iIdx).Height
		oldHeight = ResultsGrid.Rows(iIdx).Height
		ResultsGrid.Rows.Remove(ResultsGrid.Rows(iIdx))
		For i = iIdx To dgvRowCount - 1
			linePtr(i, 0) = linePtr(i + 1, 0)
			linePtr(i, 1) = linePtr(i + 1, 1)
			linePtr(i, 2) = linePtr(i + 1, 2) - oldHeight
		Next
		linePtr(i, 2) = linePtr(i + 1, 2) - oldHeight
		fnPtr(fileChannel, 2) = CInt(linePtr(0, 1))
	End Sub

	Public Sub addOneRowToDGV()
		If tuFields.Length < 12 Then ReDim Preserve tuFields(11)
		getTUfieldsReadyForDisplay()
		ResultsGrid.Rows.Add(tuFields)
		If fnPtr(fileChannel, 4) = 1 Then
			ResultsGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
			ResultsGrid.AutoResizeRows()
		Else
			ResultsGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
		End If
		dgvRowCount = ResultsGrid.Rows.Count
		If dgvRowCount >= 2 Then
			Dim k As Integer = dgvRowCount - 1
			' linePtr(k + 1) holds the position prepared by the previous add. It is advanced by
			' this entry: column 0 by characters plus the UTF-8 surplus, column 1 by characters.
			' Example: 20 characters with surplus 3 at file position 1000 and block position 500
			' give 1023 and 520.
			linePtr(k, 0) = linePtr(k + 1, 0)
			If k > 0 Then
				linePtr(k, 2) = gridHeight ' This is the TOTAL pixel layout screen size up 2 that row
				gridHeight += ResultsGrid.Rows(k).Height ' This increases to include the new added line at end
				linePtr(k + 1, 2) = gridHeight
			End If
			linePtr(k, 1) = fnPtr(fileChannel, 9)
			fnPtr(fileChannel, 0) = k
			linePtr(k + 1, 0) = linePtr(k, 0) + thisEntry.Length + diffUTF16toUTF8(thisEntry)
			linePtr(k + 1, 1) = linePtr(k, 1) + thisEntry.Length
			ResultsGrid.Rows(k).Tag = thisEntry
			If fnPtr(fileChannel, 3) = 5 And catShowNumbers Then
				colorNumberInDgv(k)
			ElseIf thisEntry.IndexOf(w03 & w04) > -1 Then
				ResultsGrid.Rows(k).DefaultCellStyle.BackColor = gridSelectedBackground
			Else
				ResultsGrid.Rows(k).DefaultCellStyle.BackColor = gridBackColor
			End If
		End If
	End Sub

	Public Sub grabPageBackward(ByVal thisPercent As Integer)
		Dim lastInc, prevPtr As Integer
		Dim stillRowSelected As Integer
		Dim theInternalLoop As Integer = 0
		Dim col0Wdth, col1Wdth As Integer
		Dim counter As Integer
		' Limit the label to the column width so its Height matches how the row will wrap.
		gridLabelTestSize.MaximumSize = New Size(ResultsGrid.Columns(1).Width, 1000)
		gridHeight = gridColumnHeaderHeight ' backward scrolls
		fnPtr(fileChannel, 2) = fnPtr(fileChannel, 9)
		col0Wdth = ResultsGrid.Columns(gridSourceIdx).Width
		col1Wdth = ResultsGrid.Columns(gridTargetIdx).Width
		' Walk back entry by entry until the rows fill thisPercent of gridMaxHeight. This is
		' capped at gridMaxVisibleLines rows and 256 iterations.
		Do While theInternalLoop < gridMaxVisibleLines AndAlso counter < 256
			If counter > 0 Then
				Dim savePtr As Integer = fnPtr(fileChannel, 9)
				moveBackInFileNbrOfLines(1)
				' A new/jumped block was loaded backwards
				' Now goes to actual text at end of block and look backwards for end of useless block header.
				If fnPtr(fileChannel, 9) >= savePtr Then
					fnPtr(fileChannel, 9) = posRevStartTag(dataBlock, fnPtr(fileChannel, 9) - 10) - 10
				End If
				If fnPtr(fileChannel, 9) < 1 Then Exit Do ' Begin of file reached
			End If
			setStartEndOfEntry(prevPtr, thisEntry)
			If prevPtr < fnPtr(fileChannel, 9) And fnPtr(fileChannel, 9) > 10 And counter < 2 Then
				fnPtr(fileChannel, 9) = posRevStartTag(dataBlock, fnPtr(fileChannel, 9))
				If fnPtr(fileChannel, 9) > 0 Then fnPtr(fileChannel, 9) = posRevStartTag(dataBlock, fnPtr(fileChannel, 9) - 4)
				setStartEndOfEntry(prevPtr, thisEntry)
				fnPtr(fileChannel, 2) = fnPtr(fileChannel, 9)
			End If
			If counter = 0 Then
				' Row 321 of linePtr is used as a scratch slot, so linePtr needs at least 322
				' rows.
				linePtr(321, 1) = fnPtr(fileChannel, 9)
				linePtr(321, 0) = 0
			End If
			If stillRowSelected = 0 Then stillRowSelected = fnPtr(fileChannel, 9)
			' A pointer under 3, or an entry ending before its start, means the beginning of the
			' data. fnPtr(fileChannel, 2) is set to 1 only when the block pointer is under 10.
			If fnPtr(fileChannel, 9) < 3 Or prevPtr < fnPtr(fileChannel, 9) Then
				' This misplaced condition will show a "FFFD" char in an empty line at BOF
				' It is not to be confused with a ZWSP used in empty tags <tuv><seg></seg></tuv> in XLF
				If flObject(fileChannel).bBlockPointer >= 10 Then Exit Do
				fnPtr(fileChannel, 2) = 1
				Exit Do
			End If
			' On an Unmark file this jump should be one jump per line and not need a selected valid range enveloppe
			lastInc = lineStatusAndSplit(thisEntry, True)
			If lastInc = 1 Then
				If fnPtr(fileChannel, 4) = 1 Then
					getTUfieldsReadyForDisplay()
					If tuFields(tuSourceIdx).Length > tuFields(tuTargetIdx).Length Then
						gridLabelTestSize.Text = tuFields(tuSourceIdx)
					Else
						gridLabelTestSize.Text = tuFields(tuTargetIdx)
					End If
					gridHeight += gridLabelTestSize.Height
				Else
					gridHeight += dgvRowHeight ' 22.1.1
				End If
				'      Minimum line count required to fill the control
				If gridHeight > gridMaxHeight * (thisPercent / 100) Then
					fnPtr(fileChannel, 9) = stillRowSelected
					Exit Do
				Else
					stillRowSelected = fnPtr(fileChannel, 9)
					theInternalLoop += 1
				End If
			End If
			prevPtr = fnPtr(fileChannel, 9)
			counter += 1
		Loop
		' Keep fnPtr(fileChannel, 2) no later than the page start.
		If fnPtr(fileChannel, 2) > fnPtr(fileChannel, 9) Then fnPtr(fileChannel, 2) = fnPtr(fileChannel, 9)
	End Sub

#End Region

End Class
