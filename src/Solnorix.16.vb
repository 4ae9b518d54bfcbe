' Drives the main form's status bar, tab switching, shutdown, startup folder discovery and
' single-line deletion. All of these work on the shared per-channel tables fileName, fnPtr and
' flObject, indexed by the current fileChannel. Switching tabs or closing first flushes pending
' edits, saves a dirty block and updates the file header, and only then closes the binary file.
' That order lets the open file be written before its channel is released. The Load handler calls
' loadConfig and resetsingleBlock, and updateStatusBar recomputes the status text from the same
' state after each change.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection

Partial Public Class Solnorix
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Hides the progress, size-test, trackbar and scroller controls so that only the status
	''' message remains when a file yields no rows.
	''' </summary>
	Sub minimalDisplay()
		showSearchBar(False)
		
		ProgressBar1.Visible = False
		LabelProgress.Visible = False
		gridLabelTestSize.Visible = False
		TrackBar1.Visible = False
		Button1.Visible = False
		setScrollersVisible(False)
		
	End Sub
	
	Sub updateStatusBar()
		
		' flashMessage leaves the label in bold with red text and sets wasFlashed, so the next
		' refresh restores the UI font and colour first.
		If wasFlashed Then
			tButton5.BackColor = tButton4.BackColor
			ToolStripStatusLabel1.Font = uiFont
			ToolStripStatusLabel1.ForeColor = UItextColor
			wasFlashed = False
		End If
		
		Dim thisString As String = ""
		Dim advise As String = ""
		Dim ln As String = ""
		' With no file name on the current channel there is nothing to report. A negative row
		' pointer is clamped to 0 because it is later used as a ResultsGrid row index.
		If fileName(fileChannel, 0).Length < 1 Then Exit Sub
		If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
		
		With ToolStripStatusLabel1
			If .ForeColor <> ToolStripStatusLabel2.ForeColor Then
				.ForeColor = ToolStripStatusLabel2.ForeColor
				.Font = ToolStripStatusLabel2.Font
			End If
		End With
		
		' While the grid is busy the text is left unchanged, so a half-filled grid never triggers
		' the empty-data message.
		If isGridBusy Then Exit Sub
		
		' The empty-grid message depends on how the channel failed. Any status other than -2 gives
		' "no data", with the language pair added when fnPtr(...,5) is nonzero, and a URL name
		' adds a connection hint. Status -2 gives "already used by another process" for a local
		' path and "This connection failed" for a URL.
		If dgvRowCount < 1 And fileName(fileChannel, 0).Length > 0 Then
			minimalDisplay()
			If flObject(fileChannel).bStatus <> -2 Then
				thisString = "Sorry, no data to display"
				advise = ""
				If fnPtr(fileChannel, 5) <> 0 Then
					thisString = thisString & " for " & flObject(fileChannel).bSourceLang & " > " & flObject(fileChannel).bTargetLang & ". "
					advise = " with other languages"
				Else
					thisString = thisString & ". "
				End If
				If fileName(fileChannel, 0).IndexOf("://") > -1 Then
					thisString = thisString & "Verify the connection. " & w1310
				End If
			ElseIf fileName(fileChannel, 0).IndexOf("://") = -1 Then
				thisString = "This file is already used by another process. "
			Else
				thisString = "This connection failed. "
			End If
			thisString = thisString & "To retry" & advise & ", click in the address bar, then press Enter."
			ToolStripStatusLabel1.Text = thisString
			fnPtr(fileChannel, 3) = 0
			' The Tag "!" marks that the message box has already been shown. Repeated refreshes
			' then update only the status text, and the Tag is cleared once rows exist again.
			If Not ToolStripStatusLabel1.Tag.ToString = "!" Then
				thisString = wReplace(thisString, ". ", ".~~", 0, 0, 0)
				WfMessageBox(thisString, 0, "+Tools")
				ToolStripStatusLabel1.Tag = "!"
			End If
			' The channel's block and row/column pointers are reset, so a retry from the address
			' bar starts from the top.
			isFilteredFile(True)
			flObject(fileChannel).bBlockPointer = 0
			fnPtr(fileChannel, 0) = 0
			fnPtr(fileChannel, 1) = 0
			isEscape = False
			setGridColor()
			setAddressBar(True)
			Exit Sub
		End If
		
		ToolStripStatusLabel1.Tag = ""
		
		' Under a filter, the text names the filter type and lists the copy and delete shortcuts.
		' For FNN, the current row's Tag is split, and isSuspiciousTU fills the two strings, which
		' are joined with "~".
		If FilterIsApplied(fileChannel) = FilterTypes.Other Then
			ln = "     " & ctrlKey & "+C: Copy selected    " & ctrlKey & "+Del: Delete selected."
			Select Case typeOfFilter(fileChannel)
				Case FilterTypes.GroupList, FilterTypes.SourceList
					thisString = wReplace(getFilterNote(), w1310, New String(" "c, 3), 0, 0, 0) & ln
				Case FilterTypes.RedundantList
					thisString = "Redundant filter" & ln
				Case FilterTypes.FNN
					lineStatusAndSplit(ResultsGrid.Rows(fnPtr(fileChannel, 0)).Tag.ToString, True)
					thisString = " "
					advise = " "
					isSuspiciousTU(thisString, advise)
					thisString = thisString & "  ~  " & advise
			End Select
			
		Else 
			' Mode 5 shows keyboard hints: segment-editing keys while the target browser is
			' visible, otherwise the start-translating shortcut. The concordance shortcut is added
			' only when catTMfile is set.
			If fnPtr(fileChannel, 3) = 5 Then
				If WebBrowserTarget.Visible Then 
					If sourceAsSeenInBrowser.IndexOf(moreThan) > - 1 Then 
						thisString = "To place a tag, press < or / or *    " & w1310
					Else 
						thisString = ""
					End If 
					thisString = thisString & "Escape: Cancel+Close segment    F3: Toggle case    F6: Query MT"
				Else 
					thisString = "Start translating: " & altKey & "+Down"
					If catTMfile.Length > 0 Then thisString = thisString & "    Concordance: " & ctrlKey & "+" & altKey & "+C"
					ToolStripStatusLabel1.Tag = thisString
				End If 
			Else 
				thisString = ""
			End If 
		End If 
		
		' statusPrefix is shown only when longer than 4 characters. Each refresh appends w160 to
		' it until it contains two in a row, and the next refresh then clears it. A prefix
		' therefore lasts for a limited number of refreshes.
		If statusPrefix.Length > 4 Then thisString = statusPrefix & "  " & thisString
		If statusPrefix.IndexOf(w160 & w160) > - 1 Then 
			statusPrefix = ""
		Else 
			statusPrefix = statusPrefix & w160
		End If 
		
		If fnPtr(fileChannel, 3) = 5 Then 
			ToolStripStatusLabel1.Text = thisString
			Exit Sub
		End If 
		
		' Only short texts (under 12 characters) get the line count or the edit-key help. Filtered
		' views with a known single-block count always show that count.
		If linesInsingleBlock > 0 And FilterIsApplied(fileChannel) > FilterTypes.None Then 
			thisString = thisString & "  ~  " & String.Format("{0:#,##0}", linesInsingleBlock) & " lines "
			
		Else 
			If fnPtr(fileChannel, 7) > 0 Then 
				If thisString.Length < 12 Then thisString = thisString & "  " & String.Format("{0:#,##0}", fnPtr(fileChannel, 7)) & " lines "
			Else 
				If thisString.Length < 12 Then thisString = thisString & "    Enter: edit cell  ~  Insert: add line  ~  Del: delete line  ~  F5: count lines"
			End If 
		End If 
		ToolStripStatusLabel1.Text = thisString.Trim
	End Sub
	
	''' <summary>
	''' Reads progress counters from a fixed-width marker in dataBlock, only when "-00000000B-"
	''' occurs within 100 characters of "&lt;!--WFN". The four 8-character fields are 10 apart: for
	''' a marker at index 200 they are read from wMid positions 207, 217, 227 and 237. The last
	''' field becomes the channel's line count.
	''' </summary>
	Sub getDocumentProgress()
		
		Dim b1 As Integer
		
		b1 = dataBlock.IndexOf("<!--WFN")
		If b1 > - 1 Then
			If wMid(dataBlock, b1 + 1, 100).IndexOf("-00000000B-") > - 1 Then 
				catTranslatedChars = wIntVal(wMid(dataBlock, b1 + 7, 8))
				catSourceChars = wIntVal(wMid(dataBlock, b1 + 17, 8))
				catEmptyTargets = wIntVal(wMid(dataBlock, b1 + 27, 8))
				fnPtr(fileChannel, 7) = wIntVal(wMid(dataBlock, b1 + 37, 8))
			End If 
		End If 
	End Sub
	
	Public Sub tabIndexChange(thisIndex As Integer)
		
		Dim file_X As Short
		
		' All three flags must be set to skip the switch. A pending pre-MT step also blocks it.
		If vbBusy And blockEvents And isPcom Then Exit Sub
		If checkPreMT() Then Exit Sub
		
		file_X = 11
		
		' The open edit is committed before leaving the tab. In mode 5 the open segment is pushed
		' from the browser. Otherwise the grid cell is finalized, and the switch is abandoned if
		' finalizeCell returns True.
		If fnPtr(fileChannel, 3) = 5 Then
			If WebBrowserTarget.Visible Then
				pushOpenSegment()
			End If
		Else
			If finalizeCell(False) Then Exit Sub
		End If
		
		closeForm(tmCompanion)
		closeForm(gloCompanion)
		closeForm(previewCompanion)
		
		pushFileVariables(fileChannel, False)
		
		If catBlockIsDirty > 0 Then saveBlockIfneeded(True)
		
		If fnPtr(fileChannel, 5) <> 0 Then
			If fnPtr(fileChannel, 3) <> 5 Then updateXMLheader()
		Else
			updateTxtHeader()
		End If
		
		' closeBinaryFile takes no channel, so fileChannel is pointed at mtFnnb to close that
		' channel too. It is then set to the requested tab before the tabs are reorganized and the
		' file is opened.
		closeBinaryFile()
		
		If flObject(mtFnnb).bStatus <> 0 Then
			fileChannel = mtFnnb
			closeBinaryFile()
		End If
		
		fileChannel = thisIndex
		
		countReorganizeTabs()
		
		OpenAnyFile()
		' After opening, any name stored in channel 11 (file_X) is shown to the user.
		If fileName(file_X, 0).Length > 0 Then WfMessageBox(fileName(file_X, 0), 0, "+Tools")
		
	End Sub
	
	''' <summary>
	''' Companion forms are closed with blockEvents set, so their close events don't re-enter the
	''' main form. When applicationIsClosing is already True, the method returns after only setting
	''' the quit flags.
	''' </summary>
	Public Sub closeAll()
		
		blockEvents = True
		
		closeForm(tmCompanion)
		closeForm(gloCompanion)
		closeForm(previewCompanion)
		
		blockEvents = False
		
		isEscape = True
		isQuit = True
		
		If applicationIsClosing Then Exit Sub
		
		If catBlockIsDirty > 0 Then saveBlockIfneeded(True)
		
		If fnPtr(fileChannel, 5) <> 0 Then
			updateXMLheader()
		Else
			updateTxtHeader()
		End If
		
		Timer1.Stop()
		timerIsStarted = False
		
		Dim saveFnnb As Integer
		saveFnnb = fileChannel
		
		' fileChannel is used as the loop variable because DisconnectWFR and closeBinaryFile act
		' on the current channel. Status -1 channels are disconnected and positive ones are
		' closed. All 20 are zeroed, and the original channel is restored afterwards.
		For fileChannel = 0 To 19
			If (flObject(fileChannel).bStatus = -1) Then DisconnectWFR()
			If (flObject(fileChannel).bStatus > 0) Then closeBinaryFile()
			flObject(fileChannel).bStatus = 0
		Next 
		
		fileChannel = saveFnnb
		
		isEscape = True
		isQuit = True
		
		saveConfig()
		
		applicationIsClosing = True
		
	End Sub
	
	''' <summary>
	''' Finds the application folder and the ini path. A base directory starting with "/home/" is
	''' used as it is. Otherwise the folder is a PlusTools folder under My Documents, created if
	''' needed. If creation fails, the base directory is used.
	''' </summary>
	Sub getAppDirs()
		
		Dim hValue As Integer
		Dim hdr As String = ""
		Dim sValue As String = ""
		
		ptCopyright = "Copyright © Example Author, 1998-" & CStr(Date.Today.Year)
		
		folderSeparator = "\"
		If osType = 1 Or osType = 2 Then folderSeparator = "/"
		
		sValue = System.AppDomain.CurrentDomain.BaseDirectory
		
		If (sValue.IndexOf("/home/", 0, StringComparison.OrdinalIgnoreCase) + 1 = 1) Then
			applicationDir = sValue
		Else 
			If applicationDir.Length < 1 Then 
				Try 
					sValue = My.Computer.FileSystem.SpecialDirectories.MyDocuments
					If sValue.Length > 1 Then 
						' The separator follows whichever slash appears in the path. Doubled
						' separators produced by joining are collapsed to one.
						If sValue.IndexOf("\") = - 1 And sValue.IndexOf("/") > - 1 Then folderSeparator = "/"
						If sValue.IndexOf("/") = - 1 And sValue.IndexOf("\") > - 1 Then folderSeparator = "\"
						
						applicationDir = sValue & folderSeparator & "PlusTools"
						ReplaceIfFound(applicationDir, folderSeparator & folderSeparator, folderSeparator, 0)
						
						If Not Directory.Exists(applicationDir) Then 
							Directory.CreateDirectory(applicationDir)
							waitMilliSeconds(10, False)
							' The short wait gives the new folder time to appear before it is
							' checked. If it is still missing, applicationDir is cleared and the
							' fallback below is used.
							If Not Directory.Exists(applicationDir) Then applicationDir = ""
						End If 
					End If 
				Catch excep As Exception
					applicationDir = ""
				End Try 
			End If 
			
			If applicationDir.Length < 2 Then 
				Try 
					applicationDir = System.AppDomain.CurrentDomain.BaseDirectory & folderSeparator
				Catch excep As Exception
					applicationDir = ""
				End Try 
			End If 
		End If 
		
		If applicationDir.IndexOf("\") = - 1 And applicationDir.IndexOf("/") > - 1 Then folderSeparator = "/"
		If applicationDir.IndexOf("/") = - 1 And applicationDir.IndexOf("\") > - 1 Then folderSeparator = "\"
		applicationDir = applicationDir & folderSeparator
		ReplaceIfFound(applicationDir, folderSeparator & folderSeparator, folderSeparator, 0)
		
		If applicationDir.Length < 2 Then
			applicationDir = System.AppDomain.CurrentDomain.BaseDirectory
		End If 
		
		readFileIntoString(applicationDir & "PlusTools.cfg", hdr, "")
		iniPathFile = findIniParam(hdr, "CurrentSetup=", "")		'In case I ever use a different .ini file name.
		
		' The cfg values are used only when the file has more than 10 characters. A CurrentSetup
		' path that no longer exists falls back to PlusTools.ini in the application folder.
		If hdr.Length > 10 Then 'a.k.a. If there is a valid configuration file:
			If iniPathFile.Length > 0 Then
				If Not fileExists(iniPathFile, False) Then
					If iniPathFile.IndexOf("plustools.ini", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then WfMessageBox(iniPathFile & "~~was not found! Defaulting to PlusTools.ini", 0, "+Tools")
					iniPathFile = applicationDir & "PlusTools.ini"
				End If
			End If

			' Padding with 51 zeros guarantees a digit for every slot 0 to 50. For example, "101"
			' gives userEducation(0)=1, (1)=0, (2)=1, and 0 for all the rest.
			sValue = findIniParam(hdr, "CancellableMessages=", "") & "0".PadRight(51, "0"c)
			For hValue = 0 To 50
				userEducation(hValue) = wIntVal(wMid(sValue, hValue + 1, 1))
			Next hValue
			
			sValue = findIniParam(hdr, "Languages=", "")
			' A value such as "en,fr" sets the source language to "en" and the target to "fr". A
			' value without a comma leaves both languages unchanged.
			If sValue.IndexOf(",") > - 1 Then
				zh = sValue.Split(","c)

				userSourceLang = zh(0)
				userTargetLang = zh(1)
			End If

		End If
		
		If iniPathFile.Length > 0 Then If Not fileExists(iniPathFile, False) Then iniPathFile = ""
		If iniPathFile.Length < 1 Then
			If applicationDir.Length > 1 Then
				iniPathFile = applicationDir & "PlusTools.ini"
			Else
				iniPathFile = "PlusTools.ini"
			End If
		End If

		If isDebugger Then WfMessageBox(System.AppDomain.CurrentDomain.BaseDirectory & w1310 & w1310 & applicationDir & w1310 & w1310 & iniPathFile, 0, "+Tools")
		' Called with True here, fileExists is given the events.log path in the application
		' folder.
		fileExists(applicationDir & "events.log", True)
		
	End Sub

	Private Sub Solnorix_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		
		InitializeComponent()
		muteDebug = True
		' The form can't grow past the working area of the screen it is on.
		MaximumSize = System.Windows.Forms.Screen.FromRectangle(Me.Bounds).WorkingArea.Size
		
		' DoubleBuffered is a protected property, so it is set through reflection to reduce
		' flicker on the grids and browsers.
		ResultsGrid.GetType.InvokeMember("DoubleBuffered", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.SetProperty, Nothing, ResultsGrid, New Object() {True})
		DataGridView2.GetType.InvokeMember("DoubleBuffered", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.SetProperty, Nothing, DataGridView2, New Object() {True})
		WebBrowserSource.GetType.InvokeMember("DoubleBuffered", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.SetProperty, Nothing, WebBrowserSource, New Object() {True})
		WebBrowserTarget.GetType.InvokeMember("DoubleBuffered", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.SetProperty, Nothing, WebBrowserTarget, New Object() {True})
		
		System.Windows.Forms.Application.EnableVisualStyles()
		lastStop = timeNow.ElapsedMilliseconds
		
		busFormShown = False
		
		buttonDefaultBackColor = Button1.BackColor
		buttonDefaultForeColor = Button1.ForeColor
		loadConfig()
		
		resetsingleBlock()

	End Sub

	Private Sub Solnorix_ResizeEnd(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
		
		Dim wasResized As Boolean
		
		' blockEvents stops the Width and Height assignments from re-entering this handler. The
		' size is stored and corrected only when the window isn't maximized, and tabs and editor
		' are redrawn only then.
		If blockEvents Then Exit Sub
		blockEvents = True

		If Me.WindowState <> FormWindowState.Maximized Then
			formWidth = Me.Width
			formHeight = Me.Height
			sanityMainWidthHeight()
			Me.Width = formWidth
			Me.Height = formHeight
			wasResized = True
			windowIsMaximized = False
		Else
			windowIsMaximized = True
		End If
		blockEvents = False
		
		If wasResized Then
			drawTabs()
			redrawEditor()
		End If 
		blockEvents = False
	End Sub
	
	Private Sub DGV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResultsGrid.Click
		
		If Not dgvVerifySelectedLineColumn(True) Then Exit Sub
		
		If WebBrowserTarget.Visible Or gridEditBox.Visible Then 
			' The stored row and column are reselected before editing resumes, because the click
			' may come from the edit box or browser, not the grid.
			ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1)).Selected = True 'Needed because this is a ContextClick launched from a TextBox
			waitMilliSeconds(10, False)
			ResultsGrid.BeginEdit(False)
			Exit Sub
		End If 
		selectCell(False)

	End Sub
	
	Sub deleteLine()
		
		Dim i As Long
		Dim j As Integer
		Dim c1 As String
		Dim c2 As String
		
		If fnPtr(fileChannel, 3) = 5 Then Exit Sub
		If vbBusy Then Exit Sub
		If ResultsGrid.CurrentCell Is Nothing Then Exit Sub
		If flObject(fileChannel).bStatus = 0 Then Exit Sub
		If Not dgvVerifySelectedLineColumn(True) Then Exit Sub
		
		' At least two rows must exist, so the grid never becomes empty.
		If dgvRowCount < 2 Then
			WfMessageBox("Sorry, this is not possible.", 0, "Deleting a line")
			Exit Sub
		End If 
		
		If Not goGetOneTU() Then Exit Sub
		
' Trims trailing characters that appear in w1310 from the entry, stopping at 2 characters. Entries
' shorter than 3 characters are not deleted.
TryShorter: 
		If thisEntry.Length < 3 Then Exit Sub
		GoTo OKShorter
GetLast: 
		thisEntry = wMid(thisEntry, 1, thisEntry.Length - 1)
		If thisEntry.Length < 2 Then GoTo TrimDone
OKShorter: 
		If w1310.IndexOf(wMid(thisEntry, thisEntry.Length, -1)) > - 1 Then GoTo GetLast
TrimDone: 
		
		' The channel state is pushed to slot 5 around the deletion and popped afterwards, so the
		' current file variables come back unchanged.
		pushFileVariables(5, False) 'This is intended to create the source and target of the offending entry
		
		c1 = tuFields(tuSourceIdx)
		If c1.Length > 60 Then c1 = wMid(c1, 1, 60) & "..."
		c2 = tuFields(tuTargetIdx)
		If c2.Length > 60 Then c2 = wMid(c2, 1, 60) & "..."
		
		c1 = "Source:~  " & c1 & "~~Target:~  " & c2
		If c1.Length < 40 And c2.Length < 40 Then c1 = c1.Replace(":~", ":")
		ListReplace(c1, w13 & ":," & w10 & ":,°°°:" & w13 & w13, 0)
		
		j = WfMessageBox(c1, MsgBoxStyle.YesNo, "Delete the current line?")
		
		' 6 is MsgBoxResult.Yes, and any other answer cancels.
		If j <> 6 Then
			blockEvents = False
			Exit Sub
		End If 
		
		vbBusy = True
		If fileName(fileChannel, 0).IndexOf("://") > - 1 Then deleteWFSEntry(thisEntry)
		' j is the entry length plus diffUTF16toUTF8 for it. For a local file the entry is
		' overwritten in place with j spaces at the row's linePtr offset, so nothing after it
		' moves. A filtered view also removes it from dataBlock and rewrites the filter file.
		j = thisEntry.Length + diffUTF16toUTF8(thisEntry)
		If FilterIsApplied(fileChannel) > FilterTypes.None Then
			ReplaceIfFound(dataBlock, thisEntry, "", 0)
			singleBlock = dataBlock
			writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
		End If
		
		If fileName(fileChannel, 0).IndexOf("://") > - 1 Then
			'Do nothing
		Else
			thisEntry = " ".PadRight(j, " "c)
			i = linePtr(fnPtr(fileChannel, 0), 0)
			writeBinaryText(i, thisEntry, False)
		End If 
		
		popFileVariables(5, False)
		
		' The six cached blocks may still hold the deleted entry, so they are cleared before the
		' page is redrawn. The line count drops by one.
		For i = 0 To 5
			dataBlockCache(i) = ""
		Next 
		
		If FilterIsApplied(fileChannel) <= FilterTypes.None Then dataBlock = ""
		vbBusy = False
		blockEvents = False
		
		fnPtr(fileChannel, 7) -= 1
		
		updateXlfCounters(dataBlock)
		displayEditorPage(True, False)
		blockEvents = False
	End Sub
	
	''' <summary>
	''' Clears the filter and recomputes the file length. Closed channels, and those with status
	''' below -1, just empty the single block.
	''' </summary>
	Sub resetsingleBlock()
		FilterIsApplied(fileChannel) = FilterTypes.None
		lastPageDisplayed = False
		If flObject(fileChannel).bStatus = 0 Or flObject(fileChannel).bStatus < -1 Then
			singleBlock = ""
			singleBlockPtr = ""
			Exit Sub
		End If

		If fileName(fileChannel, 0).IndexOf("://") = -1 Then
			Try
				flObject(fileChannel).bFileLenChars = flObject(fileChannel).bStream.Length
			Catch ex As Exception

			End Try
			' For even bUnicode values the stream length is halved to get characters. For example,
			' 1000 bytes gives 500, and CLng rounds an odd half to the even neighbour.
			If flObject(fileChannel).bUnicode Mod 2 = 0 Then flObject(fileChannel).bFileLenChars = CLng(flObject(fileChannel).bFileLenChars / 2)
			savedEOF = flObject(fileChannel).bFileLenChars
		Else
			' For a URL the saved length and grid line count are restored only if a single block
			' longer than 10 characters is still held.
			If singleBlock.Length > 10 And savedEOF > 0 Then
				flObject(fileChannel).bFileLenChars = savedEOF
				fnPtr(fileChannel, 7) = savedGridCntLines
			End If
		End If
	End Sub
	
	Sub quitApplication()
		
		Dim qermin As Integer
		
		If catBlockIsDirty > 0 Then saveBlockIfneeded(True)
		
		HideModeless()
		' While the target browser is visible the quit request is ignored, and cancelQuit is left
		' as it was.
		If WebBrowserTarget.Visible Then
			Exit Sub
		End If 
		qermin = showHelp(30, "", "Quit +Tools?", MsgBoxStyle.OkCancel, "")
		
		If qermin = MsgBoxResult.Ok Then 
			cancelQuit = False
			Me.Close()
		Else 
			cancelQuit = True
		End If 
		
	End Sub

	''' <summary>
	''' Shows the text bold on red for 250 ms, then keeps it in red text. wasFlashed lets
	''' updateStatusBar restore the normal look on its next call.
	''' </summary>
	Public Sub flashMessage(theText As String)
		ToolStripStatusLabel1.Font = New Font(gridFontName, gridFontSize, FontStyle.Bold)
		ToolStripStatusLabel1.BackColor = Color.Red
		ToolStripStatusLabel1.Text = theText
		ToolStripStatusLabel1.Refresh()
		waitMilliSeconds(250, False)
		ToolStripStatusLabel1.BackColor = selectedTabBackColor
		ToolStripStatusLabel1.ForeColor = Color.Red
		wasFlashed = True
	End Sub


End Class 
