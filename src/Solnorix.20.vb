' Handles searching, tab-strip hover, the window buttons and file opening for the main form, all
' working on per-tab arrays indexed by fileChannel (fileName, fnPtr, findText, flObject). A path
' typed in the address box or picked in the browse dialog goes to userOpensFile. That method
' checks the extension, refuses a file that is already open, resets the tab's pointers and
' filters, runs the DOCX pre-translation form when needed and then calls OpenAnyFile to reset the
' load state and redraw. A refused file goes through doNotOpenFile, which gives the tab back its
' previous name. The search box fills findText and calls searchInFile or searchBack, while
' FoundText finds the search text in a string and applies the tab's case, whole-word and entry
' checks to each hit. Most handlers call HideModeless first, which closes whichever panel
' modelessFormRunning names.
Imports System.IO
Imports System.IO.Compression
Imports System.Text.Encoding

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region "Variable declarations"

#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns the 1-based position of the current tab's findText in theText, searching from the
    ''' 1-based iOffset. It returns 0 when no hit is accepted, and also when iOffset is out of
    ''' range, because Exit Function leaves the default 0. Example: with a 20-character text and a
    ''' 3-character search text, only offsets 1 to 18 are allowed.
    ''' </summary>
    Public Function FoundText(ByRef theText As String, Optional ByVal iOffset As Integer = 1,
                              Optional ByVal adjustUTF8 As Boolean = False) As Integer
        If theText.Length < findText(fileChannel).Length Then Return 0
        If iOffset < 1 Or iOffset > theText.Length - findText(fileChannel).Length + 1 Then Exit Function

        ' When the search text contains w09, the given offset is ignored and the first plain
        ' IndexOf hit is taken. That hit is then re-checked with the tab's case rule, and a failed
        ' check sets the position to 0 before the final +1. No match at all gives -1, so 0 is
        ' returned.
        If findText(fileChannel).IndexOf(w09) > -1 Then
            iOffset = theText.IndexOf(findText(fileChannel))
            If iOffset > -1 Then
                If theText.IndexOf(findText(fileChannel), Math.Max(iOffset - 1, 0), findCase(fileChannel)) + 1 < (iOffset - 1) Then
                    iOffset = 0
                End If
                If theText.IndexOf(findText(fileChannel), Math.Max(iOffset - 1, 0), findCase(fileChannel)) = -1 Then iOffset = 0
            End If
            Return iOffset + 1
        Else
            ' Each pass looks for the next hit from iOffset, and a rejected hit is stored negated
            ' so that the next pass starts one character after it. Example: searching "cat" as a
            ' whole word in "concat cat" first hits 4. If "n" is not in LeftWordBorder, the hit
            ' becomes -4, the next pass starts at 5 and finds 8.
            Do While iOffset > 0
                ' IndexOf is 0-based, so iOffset-1 turns the 1-based start into an index and +1
                ' turns the result back; a miss becomes 0, which ends the loop.
                iOffset = theText.IndexOf(findText(fileChannel), iOffset - 1, findCase(fileChannel)) + 1
                If iOffset = 0 Then Exit Do

                If findWW(fileChannel) Then
                    ' Whole-word test: the character before the hit must be in LeftWordBorder (a
                    ' hit at position 1 has none to check), otherwise the hit is negated.
                    If iOffset > 1 AndAlso LeftWordBorder.IndexOf(wMid(theText, iOffset - 1, 1)) = -1 Then
                        iOffset = iOffset * -1
                    End If

                    ' The character right after the match must be in RightWordBorder; this test is
                    ' skipped once the hit is negated or when it sits at theText.Length.
                    If iOffset > 0 And iOffset < theText.Length AndAlso RightWordBorder.IndexOf(wMid(theText,
                        iOffset + findText(fileChannel).Length, 1)) = -1 Then
                        iOffset = iOffset * -1
                    End If
                End If

                ' While fnPtr 5 is on (userOpensFile sets it for the DOCX pre-translation stage),
                ' a hit must also lie in an entry that lineAtPointerIsValid accepts.
                If iOffset > 0 And fnPtr(fileChannel, 5) > 0 Then
                    If Not lineAtPointerIsValid(theText, iOffset) Then
                        iOffset = iOffset * -1
                    End If
                End If

                If iOffset > 0 Then
                    ' For a UTF-8 file (bUnicode 3), and only when asked, the accepted position is
                    ' shifted by diffUTF16toUTF8 of the first iOffset characters of dataBlock, not
                    ' of theText.
                    If flObject(fileChannel).bUnicode = 3 And adjustUTF8 Then
                        iOffset += diffUTF16toUTF8(wMid(dataBlock, 1, iOffset))
                    End If
                    Exit Do
                ElseIf iOffset > -1 Then
                    Exit Do
                Else
                    iOffset = Math.Abs(iOffset) + 1
                End If
            Loop
            Return iOffset
        End If
    End Function
    ''' <summary>
    ''' Accepts the pointer outright when there is no start tag before it, no end tag after it, or
    ''' an end tag less than 6 characters past the start. Otherwise the entry, from its start tag
    ''' through endEntryTag plus two more characters, is sorted by lineStatusAndSplit.
    ''' </summary>
    Public Function lineAtPointerIsValid(ByRef theText As String, thePointer As Integer) As Boolean
        Dim startPos As Integer = posRevStartTag(theText, thePointer)
        If startPos = 0 Then Return True
        Dim endPos As Integer = posEndTag(theText, thePointer)
        If endPos = 0 Or endPos < startPos + 6 Then Return True

            Dim theSplit As Integer = lineStatusAndSplit(wMid(theText, startPos, endPos - startPos + endEntryTag.Length + 2), True)
            ' And binds tighter than Or, so the entry passes on split 1, or on split 3 only when
            ' singleBlockPtr holds more than 4 characters.
            If theSplit = 1 Or singleBlockPtr.Length > 4 And theSplit = 3 Then
                Return True
            Else
                Return False
            End If
    End Function

    ''' <summary>
    ''' Escape cancels highlighting and Return starts a new search from the current block. Ctrl+N or
    ''' Ctrl+Down searches forward again, and Ctrl+Up or Ctrl+P searches backward. Every other key
    ''' returns early, so plain typing never starts a search.
    ''' </summary>
    Private Sub searchBox_KeyUp(sender As Object, e As KeyEventArgs) Handles searchBox.KeyUp
        Dim isTreated As Integer = 0, thePhrase As String = ""
        HideModeless()
        If e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            ' fnPtr 11 is the highlight flag: it is set to 1 after a successful or backward
            ' search, and emptyWindow shows the find icons only while it is 1.
            fnPtr(fileChannel, 11) = 0
            DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.Escape))
            setActiveControl(False)
            Exit Sub
        End If

        If e.Control AndAlso (e.KeyCode = Keys.N Or e.KeyCode = Keys.Down Or e.KeyCode = Keys.Up Or e.KeyCode = Keys.P) Then
            isTreated = 1
        End If
        Select Case e.KeyCode
            Case Else
                If isTreated = 0 And e.KeyCode <> Keys.Return Then Exit Sub
        End Select

        ' A search needs a visible grid holding at least one row.
        If ResultsGrid.Visible = False Or dgvRowCount < 1 Then Exit Sub

        utf8Search = ""
        thePhrase = searchBox.Text.Trim
        ' An empty phrase, or one containing the magnifier glyph, returns to the editor page
        ' instead of searching.
        If thePhrase.Length < 1 Or thePhrase.IndexOf("🔍") > -1 Then
            displayEditorPage(True, False)
            Exit Sub
        End If
        findText(fileChannel) = thePhrase
        findText(fileChannel) = findText(fileChannel)
        ' searchWords is split on tabs only on first use; after that only its first element is
        ' replaced, and the later elements keep the earlier split.
        If searchWords Is Nothing Then
            searchWords = findText(fileChannel).Split(cTab)
        Else
            searchWords(0) = findText(fileChannel)
        End If

        ResultsGrid.Refresh()
        ' Return clears fnPtr 0 and 1 and calls searchInFile from one before the block pointer,
        ' while the other keys pass " again" to searchInFile or searchBack.
        If e.KeyCode = Keys.Return Then
            fnPtr(fileChannel, 0) = 0
            fnPtr(fileChannel, 1) = 0
        End If

        If e.KeyCode = Keys.N Or e.KeyCode = Keys.Down Or e.KeyCode = Keys.Return Then
            e.SuppressKeyPress = True

            If e.KeyCode = Keys.Return Then
                findPosInFile = flObject(fileChannel).bBlockPointer - 1
                searchInFile("")
            Else
                searchInFile(" again")
            End If
            ' Success is read back from the status bar: any text without "was not found" counts as
            ' a hit, which shows the help hint and turns highlighting on.
            If ToolStripStatusLabel1.Text.IndexOf("was not found") = -1 Then
                showHelp(18, "Finding text (" & ctrlKey & "+F)",
                         "Found text is highlighted.~~To cancel a search and the associated highlights, click in the search bar, press Escape", 0, "")
                fnPtr(fileChannel, 11) = 1
            End If
        End If

        If e.KeyCode = Keys.Up Or e.KeyCode = Keys.P Then
            e.SuppressKeyPress = True
            fnPtr(fileChannel, 11) = 1
            searchBack(" again")
        End If
        setActiveControl(False)
    End Sub

    ''' <summary>
    ''' Shows or hides the label named tabX plus i, bringing it to the front when shown; nothing
    ''' happens while blockEvents is set.
    ''' </summary>
    Sub tabXEnter(ByVal i As String, ByVal isEnter As Boolean)
        If blockEvents Then Return
        Dim tabXx As Control = Me.Controls("tabX" & i)
        tabXx.Visible = isEnter
        If isEnter Then tabXx.BringToFront()
        tabXx = Nothing
    End Sub
    ''' <summary>
    ''' If a mouse-down is in progress, the hover only ends it: the flag is cleared,
    ''' originalMouseOffset.X is set to -9999 and nothing else is done.
    ''' </summary>
    Private Sub tabXMouseEnter(sender As Object, e As EventArgs) Handles tabX0.MouseEnter, tabX1.MouseEnter,
    tabX2.MouseEnter, tabX3.MouseEnter, tabX4.MouseEnter
        If isFormMouseDown Then
            isFormMouseDown = False
            originalMouseOffset.X = -9999
            Exit Sub
        End If

        Dim myTab As Label = DirectCast(sender, Label)
        visibleTabX = myTab.Name
        ' Me.Controls(visibleTabX) is the sender itself; when its text contains "x" it is painted
        ' in UItextColor and visibleTabX is cleared again.
        If Me.Controls(visibleTabX).Text.IndexOf("x") > -1 Then
            myTab.ForeColor = UItextColor
            myTab.BringToFront()
            visibleTabX = ""
        End If
    End Sub
    Private Sub tabXMouseLeave(sender As Object, e As EventArgs) Handles tabX0.MouseLeave, tabX1.MouseLeave,
    tabX2.MouseLeave, tabX3.MouseLeave, tabX4.MouseLeave
        If isFormMouseDown Then
            isFormMouseDown = False
            originalMouseOffset.X = -9999
            Exit Sub
        End If

        ' Hides the label's text by painting it in its own back color, but only while visibleTabX
        ' names a label whose text contains "x".
        If visibleTabX.Length > 0 AndAlso Me.Controls(visibleTabX).Text.IndexOf("x") > -1 Then
            Dim myTab As Label = DirectCast(sender, Label)
            myTab.ForeColor = myTab.BackColor
        End If
    End Sub
    Private Sub tabLabelMouseEnter(sender As Object, e As EventArgs) Handles tabLabel0.MouseEnter, tabLabel1.MouseEnter,
        tabLabel2.MouseEnter, tabLabel3.MouseEnter, tabLabel4.MouseEnter, tabBack.MouseEnter
        Dim myLabel As Label = DirectCast(sender, Label)

        If isFormMouseDown Then
            isFormMouseDown = False
            originalMouseOffset.X = -9999
        End If
        ' tabLabelN maps to tabXN by replacing "Label" with "X" (tabLabel3 gives tabX3). tabBack
        ' has no "Label" in its name, so it only clears the mouse-down state, and here the hover
        ' goes on rather than exiting.
        If myLabel.Name.IndexOf("Label") > -1 Then
            visibleTabX = wReplace(myLabel.Name, "Label", "X", 0, 0, 0)
            Me.Controls(visibleTabX).ForeColor = UItextColor
            Me.Controls(visibleTabX).BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Picks the tab icon from the file-type code: 5, 3 to 4, 6 to 7 and 13 each have their own
    ''' image, and any other code gets the default. A name containing ".tmp" is forced to 13 first.
    ''' </summary>
    Sub setFunkyIcon(myLabel As Label, localFileType As Integer)
        If noIconsOnTabs Then
            myLabel.Image = Nothing
            Exit Sub
        End If

        If myLabel.Text.IndexOf(".tmp") > -1 Then localFileType = 13

        Select Case localFileType
            Case 5
                myLabel.Image = My.Resources.word
            Case 3, 4
                myLabel.Image = My.Resources.oasis
            Case 6, 7
                myLabel.Image = My.Resources.WFS
            Case 13
                myLabel.Image = My.Resources.clip
            Case Else
                myLabel.Image = My.Resources.wf
        End Select
    End Sub
    Private Sub tabLabelMouseLeave(sender As Object, e As EventArgs) Handles tabLabel0.MouseLeave, tabLabel1.MouseLeave,
        tabLabel2.MouseLeave, tabLabel3.MouseLeave, tabLabel4.MouseLeave, tabBack.MouseLeave
        Dim myLabel As Label = DirectCast(sender, Label)

        If myLabel.Name.IndexOf("Label") > -1 Then
            visibleTabX = wReplace(myLabel.Name, "Label", "X", 0, 0, 0)
            ' On leave, the X label is hidden only when its text lacks "x"; otherwise it stays
            ' painted.
            If Me.Controls(visibleTabX).Text.IndexOf("x") = -1 Then
                Me.Controls(visibleTabX).ForeColor = myLabel.BackColor
                visibleTabX = ""
            End If
        End If
    End Sub

    Private Sub iconMin_Click(sender As Object, e As EventArgs) Handles iconMin.Click
        ' The minimize is cancelled when finalizeCell(True) returns True.
        If finalizeCell(True) Then Exit Sub
        HideModeless()
        WindowState = FormWindowState.Minimized
    End Sub
    ''' <summary>
    ''' Toggles the maximized state. formWidth and formHeight are saved before maximizing so the
    ''' normal size can be restored. blockEvents is held during the change and released before the
    ''' tabs and editor are redrawn at the new size.
    ''' </summary>
    Private Sub iconMax_Click(sender As Object, e As EventArgs) Handles iconMax.Click
        If finalizeCell(True) Then Exit Sub
        HideModeless()
        blockEvents = True
        If WindowState = FormWindowState.Maximized Then
            WindowState = FormWindowState.Normal
            Me.Width = formWidth
            Me.Height = formHeight
            windowIsMaximized = False
        Else
            formWidth = Me.Width
            formHeight = Me.Height
            WindowState = FormWindowState.Maximized
            windowIsMaximized = True
        End If
        blockEvents = False
        drawTabs()
        redrawEditor()
    End Sub
    ''' <summary>
    ''' Calls the closer for the panel modelessFormRunning names, then clears blockEvents and
    ''' suspendDisplay. It does nothing when vbBusy, blockEvents and isPcom are all set. Case 1
    ''' leaves early, keeping every flag, while WebBrowserTarget is visible.
    ''' </summary>
    Public Sub HideModeless()
        ' hides other modeless dialogs
        If vbBusy And blockEvents And isPcom Then Exit Sub

        Select Case modelessFormRunning
            Case 2
                showHideHamburgerMenu()
            Case 1
                If WebBrowserTarget.Visible Then Exit Sub
                gridEditBox.Visible = False
                modelessFormRunning = 0
                suspendDisplay = False
                catShowHideUI()
            Case 4
                showHideFileProperties(False)
            Case 5
                ' Case 5 restores the address bar only when events are not blocked and the bus
                ' form is not shown; otherwise modelessFormRunning stays 5.
                If Not blockEvents And Not busFormShown Then
                    setAddressBar(True)
                    modelessFormRunning = 0
                End If
            Case 256, 456
                If busFormShown Then busFormClose()
            Case 3
        End Select

        If gridLabelTestSize.Visible AndAlso ResultsGrid.Visible Then gridLabelTestSize.Visible = False
        If WebBrowserTarget.Visible AndAlso DataGridView2.Visible Then makeGridView2Visible(False, False)

        blockEvents = False
        suspendDisplay = False
    End Sub

    ''' <summary>
    ''' Closing stops when checkPreMT or finalizeCell returns True. A channel above 4 is set to 0
    ''' before closeAll, and applicationIsClosing is raised before Me.Close, whose exceptions are
    ''' swallowed.
    ''' </summary>
    Private Sub iconCloseClick(sender As Object, e As EventArgs) Handles iconClose.Click
        If checkPreMT() Then Exit Sub
        If finalizeCell(True) Then Exit Sub

        HideModeless()
        If fileChannel > 4 Then fileChannel = 0
        closeAll()
        applicationIsClosing = True
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub iconCloseMouseEnter(sender As Object, e As EventArgs) Handles iconClose.MouseEnter
        iconClose.BackColor = Color.Red
    End Sub
    Private Sub iconMouseEnter(sender As Object, e As EventArgs) Handles iconMin.MouseEnter, iconMax.MouseEnter
        Dim thisIcon As Label = DirectCast(sender, Label)
        thisIcon.BackColor = tabSeps.BackColor
    End Sub
    Private Sub iconMouseLeave(sender As Object, e As EventArgs) Handles iconMin.MouseLeave, iconMax.MouseLeave,
        iconClose.MouseLeave
        Dim thisIcon As Label = DirectCast(sender, Label)
        thisIcon.BackColor = idleTabBackColor
    End Sub

    ''' <summary>
    ''' Resets the per-open state of the tab at fileChannel, then redraws the tabs, the editor and
    ''' the status bar.
    ''' </summary>
    Sub OpenAnyFile()
        ' normally we enter here when pre-MT part is finished or when file properties have been entered
        If vbBusy And blockEvents And isPcom Then Exit Sub

        isFirstSegment = 1
        autoMode = 0
        wasWarnedForTags = False
        readBuilder = False
        writeBuilder(fileChannel) = False
        translationInProgress = False
        ' Channels out of range fall back to 0 before they index flObject and xCol below.
        If fileChannel < 0 Or fileChannel > 5 Then fileChannel = 0
        If mtChannel < 0 Or mtChannel > 21 Then mtChannel = 0

        If flObject(mtChannel).bHttpClient IsNot Nothing Then flObject(mtChannel).bHttpClient = Nothing

        fileName(10, 0) = ""

        startEntryTag = ""
        savedGridCntLines = 0
        flObject(fileChannel).bStatus = 0

        ' A tab with no file name has all 22 of its xCol entries cleared.
        If fileName(fileChannel, 0).Length < 1 Then
            For i = 0 To 21
                xCol(fileChannel, i) = 0
            Next
        End If
        If fileName(fileChannel, 0).IndexOf("://") > -1 Then emptyWindow(False)
        ' catUsesMT becomes True when any MT slot from 0 to 19 is active; with catMinimalSetup it
        ' keeps its old value.
        If Not catMinimalSetup Then
            catUsesMT = False
            For i = 0 To 19
                If isMTactive(i) Then
                    catUsesMT = True
                    Exit For
                End If
            Next
        End If
        singleBlock = ""
        skipAIform = False
        findNextIcon.Visible = False
        searchBox.Text = ""
        drawTabs()
        ' mtChannel is set to 0 after drawTabs and before redrawEditor.
        mtChannel = 0
        redrawEditor()
        updateStatusBar()
    End Sub
    ''' <summary>
    ''' Clears the current tab's search, replace, filter and concordance settings. The filter
    ''' operand, field and operator each have a second slot at fileChannel+10. The case rule returns
    ''' to OrdinalIgnoreCase, with findWW and findSelected off.
    ''' </summary>
    Sub resetFiltersAndConcordance()
        findText(fileChannel) = ""
        findConcExact(fileChannel) = False
        findFilter(fileChannel, 0) = ""
        findFilter(fileChannel, 1) = ""
        findFilter(fileChannel, 2) = ""
        FR_ReplaceText(fileChannel) = ""

        findCase(fileChannel) = StringComparison.OrdinalIgnoreCase
        findWW(fileChannel) = False
        findSelected(fileChannel) = False

        FR_FindText(fileChannel) = ""
        FR_ReplaceText(fileChannel) = ""

        filterOperande(fileChannel) = ""
        filterOperande(fileChannel + 10) = ""
        filterField(fileChannel) = 0
        filterField(fileChannel + 10) = 0

        filterOperator(fileChannel) = 0
        filterOperator(fileChannel + 10) = 0
        concordanceIndex(fileChannel) = 0
        filterOffset = 0
    End Sub

    ''' <summary>
    ''' Tab is swallowed, and Ctrl+O is passed to DGV_KeyDown with the address box as sender. Enter,
    ''' unless isDoingEvents is set, opens the trimmed path in the current tab using the same steps
    ''' as iconBrowse_Click.
    ''' </summary>
    Private Sub addressBox_KeyUp(sender As Object, e As KeyEventArgs) Handles addressBox.KeyUp
        If e.KeyCode = Keys.Tab Then
            e.SuppressKeyPress = True
            Exit Sub
        End If
        If e.KeyCode = Keys.O And e.Control Then
            blockEvents = False
            DGV_KeyDown(addressBox, e)
            ResultsGrid.Visible = True
            setActiveControl(False)
            e.SuppressKeyPress = True
        End If
        If e.KeyCode = Keys.Enter And Not isDoingEvents Then
            closeBinaryFile()
            fileName(fileChannel, 0) = addressBox.Text.Trim
            countReorganizeTabs()
            flObject(fileChannel).bSourceLang = ""
            flObject(fileChannel).bTargetLang = ""
            userOpensFile(fileName(fileChannel, 0))
        End If
    End Sub
    ''' <summary>
    ''' Returns the path picked in the save dialog, or an empty string on cancel. The dialog opens
    ''' in defaultFile's folder, or in applicationDir when that has none, and keeps its previous
    ''' filter when theFilter is empty.
    ''' </summary>
    Function saveFileAs(defaultFile As String, theFilter As String) As String
        Dim fDir As String = "", fName As String = defaultFile, fTitle As String = "",
            fExt As String = ""
        ProcessFileName(fName, fDir, fTitle, fExt)
        If fDir = "" Then fDir = applicationDir
        SaveFileDialog1.InitialDirectory = fDir
        SaveFileDialog1.FileName = defaultFile
        If theFilter.Length > 0 Then SaveFileDialog1.Filter = theFilter

        ' Call the ShowDialog method to show the dialog box.
        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
            Return SaveFileDialog1.FileName
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the picked path, or an empty string on cancel or error. With no defaultFile, the
    ''' current tab's file gives the folder and name. DefaultExt is set to theDefault whenever
    ''' either the file or theDefault supplies an extension.
    ''' </summary>
    Function browseOpenFile(theFilter As String, theDefault As String, Optional defaultFile As String = "") As String
        Dim fDir As String = "", fName As String = "", fExt As String = ""
        If defaultFile.Length < 1 Then defaultFile = fileName(fileChannel, 0)
        ProcessFileName(defaultFile, fDir, fName, fExt)
        OpenFileDialog1.Filter = theFilter
        If fExt.Length < 1 Then fExt = theDefault
        If fExt.Length > 0 Then OpenFileDialog1.DefaultExt = theDefault

        OpenFileDialog1.FileName = fName

        If fDir.Length > 0 Then OpenFileDialog1.InitialDirectory = fDir

        Try
            If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
                Me.BringToFront()
                Return OpenFileDialog1.FileName
            End If
        Catch ex As Exception
            ' Errors are reported, with a debugger break, only when isDebugger is set.
            If isDebugger Then
                WfMessageBox("Error opening file", 0, "+Tools")
                System.Diagnostics.Debugger.Break()
            End If
        End Try
        Return ""
    End Function
    Private Sub iconBrowse_Click(sender As Object, e As EventArgs) Handles iconBrowse.Click
        Dim theName As String = ""
        HideModeless()
        modelessFormRunning = 0
        iconBrowse.ForeColor = UItextColor
        ' modelessFormRunning is forced to 0 after HideModeless; only a path that fileExists
        ' accepts is opened.
        theName = browseOpenFile("All +Tools files|*.txt;*.tmx;*.tbx;*.docx;*.txlf;*.tmp" _
                                 & "|Solnorix Classic|*.txt" _
                                 & "|TMX|*.tmx" _
                                 & "|TBX|*.tbx" _
                                 & "|Word DOCX|*.docx" _
                                 & "|All files|*.*", "txt", "")

        If fileExists(theName, False) Then
            closeBinaryFile()
            fileName(fileChannel, 0) = theName
            countReorganizeTabs()
            flObject(fileChannel).bSourceLang = ""
            flObject(fileChannel).bTargetLang = ""
            userOpensFile(theName)
        End If
    End Sub

    Sub doNotOpenFile()
        ' The tab given the refused name gets back the file it showed (its folder and name, set by
        ' makeFileName); one emptied for a cancelled DOCX stays empty.
        If fileName(fileChannel, 0).Length > 0 Then fileName(fileChannel, 0) = fileName(fileChannel, 2) & fileName(fileChannel, 1)
        ' Finds the first tab slot from 0 to 4 with an empty name; when all are named, the For
        ' loop ends with nbrTabs at 5. Example: with tabs 0 and 1 named, slot 2 has its name and
        ' fnPtr 3 and 5 cleared.
        nbrTabs = 0
        For nbrTabs = 0 To 4
            If fileName(nbrTabs, 0).Length < 1 Then Exit For
        Next
        fileName(nbrTabs, 0) = ""
        fnPtr(nbrTabs, 3) = 0
        fnPtr(nbrTabs, 5) = 0
        drawTabs()
        redrawEditor()
    End Sub
    ' A file typed into the tab starts with its lines not counted yet, all the columns (not the two
    ' a document left in the tab) and, when the tab showed another file, without that file's filter
    ' or concordance.
    Sub resetTabForFile(theFileName As String)
        fnPtr(fileChannel, 7) = 0
        fnPtr(fileChannel, 4) = 0
        If theFileName <> fileName(fileChannel, 2) & fileName(fileChannel, 1) Then
            resetFiltersAndConcordance()
            FilterIsApplied(fileChannel) = 0 : typeOfFilter(fileChannel) = 0 : findConc(fileChannel) = ""
        End If
    End Sub
    Sub userOpensFile(theFileName As String)

        ' If the file to be loaded is a DOCX, needing a pre-translation step, the busy form is opened here.
        ' userOpensFile calls OpenAnyFile to load the file.

        Dim nbrCharFromRight As Integer, pos03 As Integer
        Dim ptxlfFile As String = ""

        ' This tests the tab's name, which callers set to the same path first. A remote path needs
        ' an "@"; with one, the tab is reset like a local file and the password form is shown
        ' before OpenAnyFile, skipping the extension and duplicate checks.
        If fileName(fileChannel, 0).IndexOf("://") > -1 Then
            If fileName(fileChannel, 0).IndexOf("@") = -1 Then
                WfMessageBox("TheURL should have ""@"" followed with an IP address, or domain name", 0, "+Tools")
                doNotOpenFile()
                Exit Sub
            Else
                ' As a local file below, the remote file is shown from its start.
                flObject(fileChannel).bBlockPointer = 0
                fnPtr(fileChannel, 9) = 1
                fnPtr(fileChannel, 2) = 1
                fnPtr(fileChannel, 0) = 0
                resetTabForFile(theFileName)
                showBusForm("password")
                ResultsGrid.Visible = True
                setActiveControl(False)
                OpenAnyFile()
                Exit Sub
            End If
        ElseIf theFileName.Length < 2 Then
            doNotOpenFile()
            Exit Sub
        End If
        Timer1.Stop()
        timerIsStarted = False
        ' nbrCharFromRight is the 1-based position of the last dot, and the test requires at least
        ' two characters after it; wMid from there gives the extension with its dot. Example:
        ' "C:\a\b.TXLF" gives ".TXLF", which is found case-insensitively in the first list, so
        ' pos03 is non-zero. A non-zero pos03 marks the XLIFF-like types and .tmp.
        nbrCharFromRight = theFileName.LastIndexOf(".") + 1

        If nbrCharFromRight > 0 And nbrCharFromRight < theFileName.Length - 1 Then
            pos03 = ",.txlf,.xlf,.xliff,.sdlxliff,.ptxlf,.tmp,".IndexOf("," & wMid(theFileName, nbrCharFromRight, -1) & ",", 0, StringComparison.OrdinalIgnoreCase) + 1
            If ",.docx,.txt,.tmx,.tbx,.tmp,".IndexOf("," & wMid(theFileName, nbrCharFromRight, -1) & ",", 0, StringComparison.OrdinalIgnoreCase) = -1 And pos03 = 0 Then
                WfMessageBox("Supported file types are:~~" _
                             & "DOCX, TXT, TMX, TBX, TXLF, XLF, XLIFF, PTXLF, TMP.",
                             0, "Unsupported file type!")
                doNotOpenFile()
                Exit Sub
            End If
        Else
            WfMessageBox("This file's extension is not recognized!~~" _
                         & theFileName, 0, "+Tools")
            doNotOpenFile()
            Exit Sub
        End If
        ' next instruction is to protect a PTXLF project file from being opened outside of a translator project.
        nbrCharFromRight = theFileName.LastIndexOf(folderSeparator) + 1
        If nbrCharFromRight > 0 Then
            ptxlfFile = applicationDir & wMid(theFileName, nbrCharFromRight + 1, -1) & ".ptxlf"
            If fileAlreadyUsed(ptxlfFile, True, fileChannel) Then
                doNotOpenFile()
                Exit Sub
            End If
        End If
        ' protect any file from being opened twice.
        If fileAlreadyUsed(theFileName, True, fileChannel) Then
            doNotOpenFile()
            Exit Sub
        End If
        flObject(fileChannel).bBlockPointer = 0
        fnPtr(fileChannel, 9) = 1 ' trace a new file to be opened (copySplit--lineStatusAndSplit)
        fnPtr(fileChannel, 2) = 1 ' first block should return a token
        fnPtr(fileChannel, 0) = 0
        fnPtr(fileChannel, 1) = 1
        resetTabForFile(theFileName)
        ' A .docx name outside the XLIFF-like list goes through the pre-translation form.
        ' busformReturn is set to 1 before showBusForm, and 2 afterwards means cancel or error;
        ' that empties the tab name, so doNotOpenFile leaves the tab empty.
        If theFileName.IndexOf(".docx", 0, StringComparison.OrdinalIgnoreCase) > -1 And pos03 = 0 Then
            busformReturn = 2
            preTranslationRunning = 0 '' do not start MT in a separate thread
            fnPtr(fileChannel, 3) = 5
            fnPtr(fileChannel, 5) = 1 ' set pre Translation stage on
            busFormDialogName = ""
            busformReturn = 1
            blockEvents = False
            fileName(12, 0) = theFileName
            showBusForm("preTranslate")
            If busformReturn = 2 Then ' Cancel was requested by user, or an error occurred
                fileName(fileChannel, 0) = ""
                doNotOpenFile()
                Exit Sub
            End If
            ' The MT URLs of all 20 slots are cleared before setCatMinimalMT and extractZipped run
            ' for the DOCX.
            For i As Integer = 0 To 19
                mtProperties(i).mtUrl = ""
            Next
            setCatMinimalMT()
            fileName(fileChannel, 0) = theFileName
            extractZipped()
        Else
            fileName(fileChannel, 0) = theFileName
        End If
        If fileName(fileChannel, 0).Length > 2 Then
            setAddressBar(True)
            nbrCharFromRight = fileName(fileChannel, 0).Length
            ' A .tmx or .tbx match counts only when it starts within the last six characters.
            ' Example: "a.tmx.txt" (length 9) has the match at 1, which is not above 2, so its
            ' languages are kept.
            If fileName(fileChannel, 0).IndexOf(".tmx", 0, StringComparison.OrdinalIgnoreCase) > nbrCharFromRight - 7 _
                Or fileName(fileChannel, 0).IndexOf(".tbx", 0, StringComparison.OrdinalIgnoreCase) > nbrCharFromRight - 7 Then
                languageReset = True
                flObject(fileChannel).bSourceLang = ""
                flObject(fileChannel).bTargetLang = ""
            End If
        Else
            doNotOpenFile()
            Exit Sub
        End If
        fileName(fileChannel, 0) = makeFileName(fileName(fileChannel, 0))
        closeBinaryFile()
        blockEvents = False
        startEntryTag = "" : endEntryTag = ""
        ' Slot 10 receives this tab's source and target languages.
        flObject(10).bSourceLang = flObject(fileChannel).bSourceLang
        flObject(10).bTargetLang = flObject(fileChannel).bTargetLang
        propSelected(fileChannel) = ""
        descSelected(fileChannel) = ""
        If fileName(fileChannel, 0).IndexOf("://") > -1 And fileName(fileChannel, 0).IndexOf("@") > 1 Then
            showBusForm("password")
        Else
            ' A local file clears fnPtr 3 here, replacing the 5 set for a DOCX.
            fnPtr(fileChannel, 3) = 0
        End If
        ResultsGrid.Visible = True
        setActiveControl(False)
        OpenAnyFile()
    End Sub
    ''' <summary>
    ''' Sets the grid and toolbar icons for an empty (notEmpty False) or loaded tab, holding
    ''' blockEvents True throughout and restoring it at the end. Rows are cleared and every column
    ''' hidden only for an empty window whose file status is below 1.
    ''' </summary>
    Sub emptyWindow(notEmpty As Boolean)
        Dim saveBlock As Boolean
        Dim hasConcFilter As Boolean = False

        saveBlock = blockEvents
        blockEvents = True
        If notEmpty = False AndAlso flObject(fileChannel).bStatus < 1 Then
            If dgvRowCount > 0 Then
                blockEvents = True
                ResultsGrid.Rows.Clear()
                dgvRowCount = 0
                blockEvents = True
            End If
            For j As Integer = 0 To ResultsGrid.Columns.Count - 1
                ResultsGrid.Columns(j).Visible = False
            Next
        End If
        ' The file-properties icon shows only for a loaded tab whose fnPtr 3 is not 5.
        iconFileProperties.Visible = notEmpty And fnPtr(fileChannel, 3) <> 5
        TrackBar1.Visible = False
        iconHamburger.Visible = True
        If Not notEmpty Then If myScrollCursor.Visible Then setScrollersVisible(False)
        If dgvRowCount < 1 Then If myScrollCursor.Visible Then setScroll()
        gridLabelTestSize.Visible = False

        ' The four find icons appear only when there is search text, highlighting is on (fnPtr 11
        ' is 1) and the grid has rows.
        If findText(fileChannel).Length > 0 AndAlso
           (fnPtr(fileChannel, 11) = 1 And dgvRowCount > 0) Then hasConcFilter = True
        ' searchReplaceIcon is hidden when the name is shorter than 2 characters, but it is never
        ' shown here.
        If fileName(fileChannel, 0).Length < 2 Then searchReplaceIcon.Visible = False
        findNextIcon.Visible = hasConcFilter
        findPrevIcon.Visible = hasConcFilter
        findCaseIcon.Visible = hasConcFilter
        findWholeIcon.Visible = hasConcFilter

        blockEvents = saveBlock
    End Sub

#End Region

End Class
