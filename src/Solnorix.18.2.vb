' Handles the main window's search box, tab labels and their close glyphs, the window icons, a
' hamburger menu drawn in DataGridView2, and the route from a chosen or dropped file name to the
' editor. A file name goes from iconBrowse_Click or another caller into userOpensFile, which
' checks the extension and whether the name is already in use, stores it in fileName for the
' current fileChannel and ends in OpenAnyFile, which resets per-file state and redraws tabs,
' editor and status bar. Refused names go to doNotOpenFile instead. State is shared through
' form-wide arrays indexed by fileChannel (fileName, fnPtr, flObject, findText) and through the
' blockEvents and modelessFormRunning flags, which HideModeless reads to close the open panel
' before clearing them.
Option Explicit On
Imports PlusTools.HttpUtils
Imports System.Drawing.Text
Imports System.Text
Imports PlusTools.Station
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.IO.Compression
Imports System.CodeDom
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Cryptography
Imports System.Guid
Imports Vista.Blend
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.IO

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Finds the nearest start tag before thePointer and the end tag from it, and checks the text
    ''' between them with lineStatusAndSplit. A 0 from either finder counts as no entry, and so does
    ''' an end tag less than six characters past the start; both cases return True.
    ''' </summary>
    Public Function lineAtPointerIsValid(ByRef theText As String, ByVal thePointer As Integer) As Boolean
        Dim thePos As Integer
        Dim fileEType As Integer
        Dim theEndPos As Integer

        thePos = posRevStartTag(theText, thePointer)
        If thePos = 0 Then
            Return True
        End If
        theEndPos = posEndTag(theText, thePointer)
        If theEndPos = 0 Or theEndPos < thePos + 6 Then
            Return True
        End If

        ' The slice runs from the start tag through the end tag plus two more characters. With
        ' thePos 10, theEndPos 50 and a six-character endEntryTag, it is 40 + 6 + 2 = 48
        ' characters long.
        fileEType = lineStatusAndSplit(wMid(theText, thePos, theEndPos - thePos + endEntryTag.Length + 2), True)
        ' A status of 1 is accepted outright; a status of 3 is accepted only while singleBlockPtr
        ' has a length above 4. Every other status returns False.
        If fileEType = 1 Or (singleBlockPtr.Length > 4 And fileEType = 3) Then
            Return True
        End If
        ' inline tags are not allowed between the start of the paragraph and the segment
        Return False
    End Function
    ''' <summary>
    ''' Handles Escape, Enter and the Ctrl+N, Ctrl+Down, Ctrl+Up and Ctrl+P shortcuts typed in the
    ''' search box. All other keys return right after the modeless panels are hidden.
    ''' </summary>
    Private Sub searchBox_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles searchBox.KeyUp

        Dim doItFromGrid As Integer = 0
        Dim lookForText As String = ""

        HideModeless()
        ' Escape sets fnPtr(fileChannel, 11) to 0, which emptyWindow reads to hide the find icons,
        ' then hands the same key to the grid handler so the grid cancels the search.
        If e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            fnPtr(fileChannel, 11) = 0
            DGV_KeyDown(DGV, New KeyEventArgs(Keys.Escape))
            setActiveControl(False)
            Exit Sub
        End If
        ' Without Ctrl held, only Enter gets past the next test, so the N and Down checks further
        ' down act only as Ctrl shortcuts.
        If e.Control Then
            If e.KeyCode = Keys.N Or e.KeyCode = Keys.Down Or e.KeyCode = Keys.Up Or e.KeyCode = Keys.P Then
                doItFromGrid = 1
            End If
        End If
        If e.KeyCode = Keys.Escape Then
        End If

        If doItFromGrid = 0 And e.KeyCode <> Keys.Enter Then
            Exit Sub
        End If
        ' Searching needs a visible grid with at least one row.
        If DGV.Visible = False Or dgvRowCount < 1 Then
            Exit Sub
        End If
        utf8Search = ""

        lookForText = searchBox.Text.Trim()
        ' Empty text, or text containing the magnifier glyph, returns to the editor page and runs
        ' no search.
        If lookForText.Length < 1 Or lookForText.IndexOf("🔍") > -1 Then
            displayEditorPage(True, False)
            Exit Sub
        End If
        findText(fileChannel) = lookForText
        findText(fileChannel) = findText(fileChannel)
        ' The first search splits the text on tabs into searchWords; later searches replace only
        ' entry 0 and keep any other entries.
        If searchWords Is Nothing Then
            searchWords = findText(fileChannel).Split(cTab)
        Else
            searchWords(0) = findText(fileChannel)
        End If
        DGV.Refresh()
        ' Enter starts a fresh search: both search pointers are zeroed and the scan begins one
        ' before the current block pointer, while Ctrl+N or Ctrl+Down continue from the last hit.
        If e.KeyCode = Keys.Enter Then
            fnPtr(fileChannel, 0) = 0
            fnPtr(fileChannel, 1) = 0
        End If
        If e.KeyCode = Keys.N Or e.KeyCode = Keys.Down Or e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            If e.KeyCode = Keys.Enter Then
                findPosInFile = flObject(fileChannel).bBlockPointer - 1
                searchInFile("")
            Else
                searchInFile(" again")
            End If
            ' The outcome is read from the status bar text. Only when it lacks "was not found" is
            ' the help shown and fnPtr(fileChannel, 11) set to 1, so that emptyWindow keeps the
            ' find icons visible.
            If ToolStripStatusLabel1.Text.IndexOf("was not found") = -1 Then
                showHelp(18, "Finding text (" & ctrlKey & "+F)", "Found text is highlighted." & "~~To cancel a search and the associated highlights, click in the search bar, press Escape", 0, "")
                fnPtr(fileChannel, 11) = 1
            End If
        End If
        ' Ctrl+Up and Ctrl+P search backwards and mark the search as active first.
        If e.KeyCode = Keys.Up Or e.KeyCode = Keys.P Then
            e.SuppressKeyPress = True
            fnPtr(fileChannel, 11) = 1
            searchBack(" again")
        End If
        setActiveControl(False)
    End Sub
    ''' <summary>
    ''' Shows or hides the close label "tabX" &amp; i and brings it forward when shown; while
    ''' blockEvents is set, nothing changes.
    ''' </summary>
    Public Sub tabXEnter(ByVal i As String, ByVal isEnter As Boolean)

        Dim myLabel As Control
        If blockEvents Then
            Exit Sub
        End If
        myLabel = Me.Controls("tabX" & i)
        myLabel.Visible = isEnter
        If isEnter Then
            myLabel.BringToFront()
        End If
        myLabel = Nothing
    End Sub
    ''' <summary>
    ''' When a mouse-down on the form is still flagged, entering a tab clears that flag, puts the
    ''' drag offset at -9999 and does nothing else.
    ''' </summary>
    Private Sub tabXMouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabX0.MouseEnter, tabX1.MouseEnter, tabX2.MouseEnter, tabX3.MouseEnter, tabX4.MouseEnter

        Dim mTab As Label

        If isFormMouseDown Then
            isFormMouseDown = False
            originalMouseOffset.X = -9999
            Exit Sub
        End If
        mTab = sender
        ' visibleTabX keeps the name of the hovered close label so tabXMouseLeave can find it; it
        ' is cleared again when the label's text contains "x".
        visibleTabX = mTab.Name
        If Me.Controls(visibleTabX).Text.IndexOf("x") > -1 Then
            mTab.ForeColor = UItextColor
            mTab.BringToFront()
            visibleTabX = ""
        End If
    End Sub
    Private Sub tabXMouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabX0.MouseLeave, tabX1.MouseLeave, tabX2.MouseLeave, tabX3.MouseLeave, tabX4.MouseLeave

        Dim mTab As Label

        If isFormMouseDown Then
            isFormMouseDown = False
            originalMouseOffset.X = -9999
            Exit Sub
        End If
        ' The hover colour is undone by setting the fore colour to the back colour, which makes
        ' the glyph vanish against its background.
        If visibleTabX.Length > 0 Then
            If Me.Controls(visibleTabX).Text.IndexOf("x") > -1 Then
                mTab = sender
                mTab.ForeColor = mTab.BackColor
            End If
        End If
    End Sub
    ''' <summary>
    ''' Hovering a tab label shows the close glyph of the same tab. The name is mapped by swapping
    ''' "Label" for "X", so tabLabel3 lights tabX3; tabBack has no "Label" in its name and is
    ''' skipped.
    ''' </summary>
    Private Sub tabLabelMouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabLabel0.MouseEnter, tabLabel1.MouseEnter, tabLabel2.MouseEnter, tabLabel3.MouseEnter, tabLabel4.MouseEnter, tabBack.MouseEnter

        Dim mTab As Label = sender

        ' Unlike the tabX handlers, this one clears the drag flag and then carries on.
        If isFormMouseDown Then
            isFormMouseDown = False
            originalMouseOffset.X = -9999
        End If
        If mTab.Name.IndexOf("Label") > -1 Then
            visibleTabX = wReplace(mTab.Name, "Label", "X", 0, 0, 0)

            Me.Controls(visibleTabX).ForeColor = UItextColor
            Me.Controls(visibleTabX).BringToFront()

        End If

    End Sub
    ''' <summary>
    ''' Puts the icon for a file type on a tab label, or removes it when noIconsOnTabs is set.
    ''' </summary>
    Public Sub setFunkyIcon(ByVal myLabel As Label, ByVal localFileType As Integer)

        If noIconsOnTabs Then
            myLabel.Image = Nothing
            Exit Sub
        End If
        ' Any label text containing ".tmp" gets the clip icon, whatever type was passed.
        If myLabel.Text.IndexOf(".tmp") > -1 Then
            localFileType = 13
        End If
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
    ''' <summary>
    ''' On leaving a tab label, its close glyph is hidden again (fore colour equals back colour)
    ''' unless the glyph text contains "x".
    ''' </summary>
    Private Sub tabLabelMouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabBack.MouseLeave, tabLabel4.MouseLeave, tabLabel3.MouseLeave, tabLabel2.MouseLeave, tabLabel1.MouseLeave, tabLabel0.MouseLeave

        Dim mTab As Label = sender

        If mTab.Name.IndexOf("Label") > -1 Then
            visibleTabX = wReplace(mTab.Name, "Label", "X", 0, 0, 0)

            If Me.Controls(visibleTabX).Text.IndexOf("x") = -1 Then
                Me.Controls(visibleTabX).ForeColor = mTab.BackColor
                visibleTabX = ""
            End If
        End If
        Exit Sub

    End Sub
    Private Sub iconMin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles iconMin.Click
        ' finalizeCell(True) returning True stops the minimize, and the same test guards maximize
        ' and close.
        If finalizeCell(True) Then
            Exit Sub
        End If
        HideModeless()
        Me.WindowState = FormWindowState.Minimized
    End Sub
    Private Sub iconMax_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles iconMax.Click

        If finalizeCell(True) Then
            Exit Sub
        End If
        HideModeless()
        ' blockEvents is raised after HideModeless, which clears it, so that handlers fired by the
        ' size change do nothing until drawTabs and redrawEditor run.
        blockEvents = True
        If Me.WindowState = FormWindowState.Maximized Then
            Me.WindowState = FormWindowState.Normal
            Me.Width = formWidth
            Me.Height = formHeight
            windowIsMaximized = False
        Else
            ' The normal size is saved before maximizing and put back when restoring, so formWidth
            ' and formHeight always hold the last size seen before a maximize.
            formWidth = Me.Width
            formHeight = Me.Height
            Me.WindowState = FormWindowState.Maximized
            windowIsMaximized = True
        End If
        blockEvents = False 'resets changes due to timer events

        drawTabs()
        redrawEditor()

    End Sub
    ''' <summary>
    ''' Closes whichever modeless panel modelessFormRunning names. It does nothing while vbBusy,
    ''' blockEvents and isPcom are all set.
    ''' </summary>
    Public Sub HideModeless()
        If vbBusy And blockEvents And isPcom Then
            Exit Sub
        End If

        Select Case modelessFormRunning
            Case 2 'hamburger 
                ' Value 2 means the hamburger menu is open; showHideHamburgerMenu sees that value
                ' and closes the menu instead of building it.
                showHideHamburgerMenu()
            Case 1 'DGV2
                ' While the web browser target is visible, the grid panel stays open and this call
                ' returns before blockEvents and suspendDisplay are cleared.
                If WebBrowserTarget.Visible Then
                    Exit Sub
                End If
                gridEditBox.Visible = False
                modelessFormRunning = 0
                suspendDisplay = False
                catShowHideUI()

            Case 4 ' file properties
                showHideFileProperties(False)
            Case 5
                ' The address bar is restored only when events are not blocked and no bus form is
                ' shown; otherwise modelessFormRunning stays 5.
                If (Not blockEvents) And Not busFormShown Then
                    setAddressBar(True)
                    modelessFormRunning = 0
                End If
            Case 256 ' preTranslate
                If busFormShown Then
                    busFormClose()
                End If
            Case 456 ' export CAT
                If busFormShown Then
                    busFormClose()
                End If
            Case 3
        End Select

        If gridLabelTestSize.Visible Then
            If DGV.Visible Then
                gridLabelTestSize.Visible = False
            End If
        End If
        If WebBrowserTarget.Visible Then
            If DataGridView2.Visible Then
                makeGridView2Visible(False, False)
            End If
        End If
        ' Both flags are cleared on every path that gets this far, so a caller that set
        ' blockEvents before calling loses it.
        blockEvents = False
        suspendDisplay = False
    End Sub
    Private Sub iconCloseClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles iconClose.Click

        ' Closing can be cancelled by checkPreMT or finalizeCell, each returning True to stop.
        If checkPreMT() Then
            Exit Sub
        End If
        If finalizeCell(True) Then
            Exit Sub
        End If
        HideModeless()
        ' fileChannel is brought back to 0 when above 4, so closeAll starts from tab slot 0 to 4.
        If fileChannel > 4 Then
            fileChannel = 0
        End If
        closeAll()
        ' applicationIsClosing is set only after closeAll has finished.
        applicationIsClosing = True
        Try
            Me.Close()
        Catch ex As Exception
            ' traps the event handler from iconClose_Mouseleave, triggered after the Me.Close
        End Try
    End Sub
    Private Sub iconCloseMouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles iconClose.MouseEnter

        iconClose.BackColor = Color.Red
    End Sub
    Private Sub iconMouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles iconMax.MouseEnter, iconMin.MouseEnter
        Dim myLabel As Label = sender
        myLabel.BackColor = tabSeps.BackColor

    End Sub
    Private Sub iconMouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles iconMax.MouseLeave, iconMin.MouseLeave, iconClose.MouseLeave

        Dim myLabel As Label = sender
        myLabel.BackColor = idleTabBackColor
    End Sub

    ''' <summary>
    ''' Resets per-file state for the current channel and redraws tabs, editor and status bar.
    ''' userOpensFile calls it last, once fileName(fileChannel, 0) holds the new name.
    ''' </summary>
    Public Sub OpenAnyFile()

        If vbBusy And blockEvents And isPcom Then
            Exit Sub
        End If

        isFirstSegment = 1
        autoMode = 0
        wasWarnedForTags = False
        readBuilder = False
        writeBuilder(fileChannel) = False
        translationInProgress = False

        ' fileChannel is kept in 0 to 5 and mtChannel in 0 to 21, since both index flObject in the
        ' next lines.
        If fileChannel < 0 Or fileChannel > 5 Then
            fileChannel = 0
        End If
        If mtChannel < 0 Or mtChannel > 21 Then
            mtChannel = 0
        End If
        ' The reference to the HTTP client of the current MT channel is dropped so the next
        ' request builds a new one.
        If flObject(mtChannel).bHttpClient IsNot Nothing Then
            flObject(mtChannel).bHttpClient = Nothing
        End If
        fileName(10, 0) = ""
        startEntryTag = ""
        savedGridCntLines = 0

        flObject(fileChannel).bStatus = 0

        ' With no file name on this channel, all 22 xCol entries for it are zeroed.
        If fileName(fileChannel, 0).Length < 1 Then
            For i As Integer = 0 To 21
                xCol(fileChannel, i) = 0
            Next
        End If
        ' Names holding "://" are remote, and the grid is emptied before they load.
        If fileName(fileChannel, 0).IndexOf("://") > -1 Then
            emptyWindow(False)
        End If

        ' catUsesMT becomes True when any of the 20 MT slots is active; under catMinimalSetup it
        ' keeps its previous value.
        If Not catMinimalSetup Then
            catUsesMT = False
            For i As Integer = 0 To 19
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
        ' mtChannel is set back to 0 after drawTabs, so redrawEditor and the status bar use slot
        ' 0.
        mtChannel = 0
        redrawEditor()

        updateStatusBar()

    End Sub
    ''' <summary>
    ''' Clears find, replace, filter and concordance settings of the current channel and puts case
    ''' matching back to ignore case.
    ''' </summary>
    Public Sub resetFiltersAndConcordance()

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
        ' Filters keep two slots per channel, the channel itself and the channel plus 10; channel
        ' 2 clears slots 2 and 12.
        filterOperande(fileChannel + 10) = ""
        filterField(fileChannel) = 0
        filterField(fileChannel + 10) = 0
        filterOperator(fileChannel) = 0
        filterOperator(fileChannel + 10) = 0
        concordanceIndex(fileChannel) = 0
        filterOffset = 0
    End Sub
    Private Sub addressBox_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles addressBox.KeyUp
        ' Tab is swallowed so focus stays in the address box.
        If e.KeyCode = Keys.Tab Then
            e.SuppressKeyPress = True
            Exit Sub
        End If
        ' Ctrl+O is passed to the grid's key handler with the address box as sender, after events
        ' are unblocked, and the grid is then shown and focused.
        If e.KeyCode = Keys.O And e.Control Then
            blockEvents = False
            DGV_KeyDown(addressBox, e)
            DGV.Visible = True
            setActiveControl(False)
            e.SuppressKeyPress = True
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Shows the save dialog starting at the folder of defaultFile, or at applicationDir when no
    ''' folder is found, and returns the chosen path or an empty string on cancel.
    ''' </summary>
    Public Function saveFileAs(ByVal defaultFile As String, ByVal theFilter As String) As String

        Dim myFileName As String
        Dim theDir As String
        myFileName = defaultFile

        theDir = ""
        Dim theDrive As String = ""
        Dim theExt As String = ""

        ProcessFileName(myFileName, theDir, theDrive, theExt)

        If theDir = "" Then
            theDir = applicationDir
        End If
        SaveFileDialog1.InitialDirectory = theDir
        SaveFileDialog1.FileName = defaultFile
        ' An empty filter leaves the dialog's previous filter in place.
        If theFilter.Length > 0 Then
            SaveFileDialog1.Filter = theFilter
        End If
        If SaveFileDialog1.ShowDialog = DialogResult.OK Then
            Return SaveFileDialog1.FileName
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Shows the open dialog, by default for the current channel's file, and returns the chosen
    ''' path or an empty string on cancel or error.
    ''' </summary>
    Public Function browseOpenFile(ByVal theFilter As String, ByVal theDefault As String,
                                   Optional ByVal defaultFile As String = "") As String

        Dim theDir As String = ""
        Dim theDrive As String = ""
        Dim theExt As String = ""

        If defaultFile.Length < 1 Then
            defaultFile = fileName(fileChannel, 0)
        End If
        ProcessFileName(defaultFile, theDir, theDrive, theExt)
        OpenFileDialog1.Filter = theFilter
        If theExt.Length < 1 Then
            theExt = theDefault
        End If
        ' theExt falls back to theDefault when the default file has none, and the dialog's
        ' DefaultExt is set to theDefault whenever theExt is not empty.
        If theExt.Length > 0 Then
            OpenFileDialog1.DefaultExt = theDefault
        End If
        OpenFileDialog1.FileName = theDrive
        If theDir.Length > 0 Then
            OpenFileDialog1.InitialDirectory = theDir
        End If
        Try
            If OpenFileDialog1.ShowDialog = DialogResult.OK Then
                Me.BringToFront()
                Return OpenFileDialog1.FileName
            End If
        Catch ex As Exception
            If isDebugger Then
                WfMessageBox("Error opening file", 0, "+Tools")
                Stop
            End If
        End Try
        Return ""
    End Function

    Private Sub iconBrowse_Click(ByVal sender As Object,
                                 ByVal e As System.EventArgs) Handles iconBrowse.Click

        Dim myFileName As String = ""
        Dim theTitle As String = ""

        HideModeless()
        modelessFormRunning = 0
        iconBrowse.ForeColor = UItextColor
        myFileName = browseOpenFile("All +Tools files|*.txt;*.tmx;*.tbx;*.docx;*.txlf;*.tmp" &
                                    "|Solnorix Classic|*.txt|TMX|*.tmx|TBX|*.tbx|Word DOCX|*.docx|All files|*.*", "txt", "")
        ' Only an existing file replaces the current channel's name; its language pair is cleared
        ' before opening so it is read again.
        If fileExists(myFileName, False) Then
            closeBinaryFile()
            fileName(fileChannel, 0) = myFileName
            flObject(fileChannel).bSourceLang = ""
            flObject(fileChannel).bTargetLang = ""
            userOpensFile(myFileName)
        End If

    End Sub
    Public Sub doNotOpenFile()

        ' The tab given the refused name gets back the file it showed (its folder and name).
        If fileName(fileChannel, 0).Length > 0 Then fileName(fileChannel, 0) = fileName(fileChannel, 2) & fileName(fileChannel, 1)
        ' nbrTabs serves as the loop counter, so afterwards it points at the first empty slot
        ' among 0 to 4, or at 5 when all five are in use; that slot's name and two fnPtr entries
        ' are then cleared.
        For nbrTabs = 0 To 4
            If fileName(nbrTabs, 0).Length < 1 Then
                Exit For
            End If
        Next
        fileName(nbrTabs, 0) = ""
        fnPtr(nbrTabs, 3) = 0
        fnPtr(nbrTabs, 5) = 0
        drawTabs()
        redrawEditor()

    End Sub
    ''' <summary>
    ''' Checks a file name and puts it on the current channel, then opens it through OpenAnyFile.
    ''' Refused names go to doNotOpenFile.
    ''' </summary>
    Public Sub userOpensFile(ByVal theFileName As String)
        ' handles drag-and-drop files and DOCX XML
        Dim chnID As Integer
        Dim ptrStartExt As Integer
        Dim theExt As Integer
        Dim newTab As String = ""

        ' A remote name holding "@" after its first character asks for a password and reopens the
        ' current entry without any extension check.
        If fileName(fileChannel, 0).IndexOf("://") > -1 And fileName(fileChannel, 0).IndexOf("@") > 1 Then
            showBusForm("password")
            DGV.Visible = True
            setActiveControl(False)
            OpenAnyFile()
            Exit Sub
        End If
        If theFileName.Length < 2 Then
            doNotOpenFile()
            Exit Sub
        End If

        Timer1.Stop()
        timerIsStarted = False
        ' The extension must exist and have at least two characters after the dot: "a.b" gives
        ' ptrStartExt 2, which is not below 3 - 1, so it is refused. It is matched as ",ext,"
        ' inside comma lists, so ".xlf" cannot match ".xliff".
        ptrStartExt = theFileName.LastIndexOf(".") + 1
        If ptrStartExt > 0 And ptrStartExt < theFileName.Length - 1 Then
            ' theExt is nonzero only for the XLIFF-like list, and later stops a name with ".docx"
            ' in it from taking the DOCX route. ".tmp" sits in both lists.
            theExt = ",.txlf,.xlf,.xliff,.sdlxliff,.ptxlf,.tmp,".IndexOf("," & wMid(theFileName, ptrStartExt, -1) & ",", 0, StringComparison.OrdinalIgnoreCase) + 1
            If ",.docx,.txt,.tmx,.tbx,.tmp,".IndexOf("," & wMid(theFileName, ptrStartExt, -1) & ",", 0, StringComparison.OrdinalIgnoreCase) = -1 And theExt = 0 Then
                WfMessageBox("Supported file types are:" & "~~DOCX, TXT, TMX, TBX, TXLF, XLF, XLIFF, PTXLF, TMP.",
                    0, "Unsupported file type!")

                doNotOpenFile()
                Exit Sub
            End If
        Else
            WfMessageBox("This file's extension is not recognized!~~" & theFileName, 0, "+Tools")
            doNotOpenFile()
            Exit Sub
        End If

        ' The working copy applicationDir & bare name & ".ptxlf" is checked before the file
        ' itself, and either one being in use refuses the file.
        ptrStartExt = theFileName.LastIndexOf(folderSeparator) + 1
        If ptrStartExt > 0 Then
            newTab = applicationDir & wMid(theFileName, ptrStartExt + 1, -1) & ".ptxlf"
            If fileAlreadyUsed(newTab, True, fileChannel) Then
                doNotOpenFile()
                Exit Sub
            End If
        End If
        If fileAlreadyUsed(theFileName, True, fileChannel) Then
            doNotOpenFile()
            Exit Sub
        End If
        ' it is mandatory otherwise the editor will open at the last record seen.
        flObject(fileChannel).bBlockPointer = 0
        fnPtr(fileChannel, 9) = 1
        fnPtr(fileChannel, 2) = 1
        fnPtr(fileChannel, 0) = 0
        fnPtr(fileChannel, 1) = 1

        ' DOCX files go through the pre-translate form, which reads the path from fileName(12, 0).
        ' busformReturn is set to 1 before the form opens, and a value of 2 after it closes
        ' refuses the file.
        If theFileName.IndexOf(".docx", 0, StringComparison.OrdinalIgnoreCase) > -1 And theExt = 0 Then
            busformReturn = 2
            preTranslationRunning = 0
            fnPtr(fileChannel, 3) = 5
            fnPtr(fileChannel, 5) = 1

            busFormDialogName = ""

            busformReturn = 1
            blockEvents = False
            fileName(12, 0) = theFileName
            showBusForm("preTranslate")
            If busformReturn = 2 Then
                fileName(fileChannel, 0) = ""
                doNotOpenFile()
                Exit Sub
            End If
            ' All 20 MT URLs are cleared before setCatMinimalMT, and the name is stored before
            ' extractZipped runs.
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
            ptrStartExt = fileName(fileChannel, 0).Length
            ' IndexOf + 1 greater than length - 6 means ".tmx" or ".tbx" starts in the last six
            ' characters. For "c:\a.tmx" this gives 5 > 2, so the language pair is cleared and
            ' languageReset is set.
            If fileName(fileChannel, 0).IndexOf(".tmx", 0, StringComparison.OrdinalIgnoreCase) + 1 > ptrStartExt - 6 Or
               fileName(fileChannel, 0).IndexOf(".tbx", 0, StringComparison.OrdinalIgnoreCase) + 1 > ptrStartExt - 6 Then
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

        startEntryTag = ""
        endEntryTag = ""
        ' Slot 10 gets a copy of this channel's language pair.
        flObject(10).bSourceLang = flObject(fileChannel).bSourceLang
        flObject(10).bTargetLang = flObject(fileChannel).bTargetLang

        propSelected(fileChannel) = ""
        descSelected(fileChannel) = ""

        If fileName(fileChannel, 0).IndexOf("://") > -1 And fileName(fileChannel, 0).IndexOf("@") > 1 Then
            showBusForm("password")
        Else
            fnPtr(fileChannel, 3) = 0
        End If
        DGV.Visible = True

        setActiveControl(False)
        OpenAnyFile()

    End Sub
    ''' <summary>
    ''' Hides or shows editor widgets for the current channel. With notEmpty False, a channel whose
    ''' bStatus is below 1 also loses all grid rows and has every column hidden.
    ''' </summary>
    Public Sub emptyWindow(ByVal notEmpty As Boolean)
        Dim isFindActive As Boolean = False
        ' blockEvents is saved, forced on while rows and controls change, and put back at the end.
        Dim isBlockingEvents As Boolean = blockEvents

        blockEvents = True
        If Not notEmpty Then
            If flObject(fileChannel).bStatus < 1 Then
                If dgvRowCount > 0 Then
                    blockEvents = True
                    DGV.Rows.Clear()
                    dgvRowCount = 0
                    blockEvents = True

                End If
                For i As Integer = 0 To DGV.Columns.Count - 1
                    DGV.Columns(i).Visible = False
                Next
            End If
        End If

        ' File properties are shown only for a non-empty window whose fnPtr(fileChannel, 3) is not
        ' 5, the value the DOCX route sets.
        iconFileProperties.Visible = notEmpty And fnPtr(fileChannel, 3) <> 5
        TrackBar1.Visible = False
        iconHamburger.Visible = True
        If Not notEmpty Then
            If myScrollCursor.Visible Then
                setScrollersVisible(False)
            End If
        End If
        If dgvRowCount < 1 Then
            If myScrollCursor.Visible Then
                setScroll()
            End If
        End If
        gridLabelTestSize.Visible = False

        ' The four find icons stay visible only with find text present, fnPtr(fileChannel, 11) at
        ' 1 as set by a successful search, and at least one grid row.
        If findText(fileChannel).Length > 0 Then
            If fnPtr(fileChannel, 11) = 1 And dgvRowCount > 0 Then
                isFindActive = True
            End If
        End If
        If fileName(fileChannel, 0).Length < 2 Then
            searchReplaceIcon.Visible = False
        End If
        findNextIcon.Visible = isFindActive
        findPrevIcon.Visible = isFindActive
        findCaseIcon.Visible = isFindActive
        findWholeIcon.Visible = isFindActive

        blockEvents = isBlockingEvents
    End Sub
    ''' <summary>
    ''' Toggles the hamburger menu. A call while modelessFormRunning is 2 hides it; otherwise the
    ''' rows are rebuilt, the grid is sized and placed below the right end of the title bar, and it
    ''' drops open.
    ''' </summary>
    Public Sub showHideHamburgerMenu()
        Dim y As Integer
        Dim i As Integer = 0
        Dim theLocalText As String

        ' isGridKeyDown is held True while the menu is built and put back on both exits, so grid
        ' key handling is paused meanwhile.
        Dim isBlockingKeys As Boolean = isGridKeyDown
        isGridKeyDown = True
        If modelessFormRunning = 2 Then
            DataGridView2.Visible = False
            acListType = 0
            setActiveControl(False)
            modelessFormRunning = 0
            isGridKeyDown = isBlockingKeys
            Exit Sub
        End If
        modelessFormRunning = 2
        blockEvents = True
        With DataGridView2
            .CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
            .ShowCellToolTips = True
            .Top = DGV.Top + reZoom(8)
            .Columns(0).Visible = False
            .Columns(1).Visible = True
            .Columns(2).Visible = True
            .Columns(2).CellTemplate.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            .Columns(2).CellTemplate.Style.Padding = New Padding(0, 0, 6, 0)
            .Columns(2).CellTemplate.Style.Font = uiSmallFont
            .RowTemplate.MinimumHeight = 2
            .RowTemplate.Resizable = DataGridViewTriState.False
            .AllowUserToResizeRows = False
            .Rows.Clear()
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            DGV2rowsAdd("Settings=F4")
            ' fnPtr(fileChannel, 3) = 5 gets the document commands; other values get file
            ' commands, with remote names offering only command sending.
            If fnPtr(fileChannel, 3) <> 5 Then
                DGV2rowsAdd("-")
                If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                    DGV2rowsAdd("Send commands=" & ctrlKey & "+" & altKey & "+T")
                Else
                    ' With a filter applied, selection and copy or delete items replace the filter
                    ' and reorganize items.
                    If FilterIsApplied(fileChannel) > 0 Then
                        DGV2rowsAdd("Select all=" & ctrlKey & "+A")
                        DGV2rowsAdd("Unselect all=" & ctrlKey & "+B")
                        DGV2rowsAdd("Reverse select=" & ctrlKey & "+R")
                        DGV2rowsAdd("-")
                        DGV2rowsAdd("Copy to clipboard=" & ctrlKey & "+C")
                        DGV2rowsAdd("Delete selected=" & ctrlKey & "+Del")
                    Else
                        DGV2rowsAdd("Filter=" & ctrlKey & "+L")
                        DGV2rowsAdd("Reorganize file=" & ctrlKey & "+R")

                    End If
                    DGV2rowsAdd("Custom export=" & w160)
                    If fnPtr(fileChannel, 3) = 1 Then
                        DGV2rowsAdd("Convert to TMX=" & ctrlKey & "+" & altKey & "+T")
                    End If
                    If fnPtr(fileChannel, 3) = 2 Then
                        DGV2rowsAdd("Convert to TBX=" & ctrlKey & "+" & altKey & "+T")
                    End If
                    If fnPtr(fileChannel, 3) = 3 Then
                        DGV2rowsAdd("Convert to TXT=" & ctrlKey & "+" & altKey & "+T")
                    End If
                    If fnPtr(fileChannel, 3) = 4 Then
                        DGV2rowsAdd("Convert to TXT=" & ctrlKey & "+" & altKey & "+T")
                    End If
                End If
                DGV2rowsAdd("Paste from clipboard=" & ctrlKey & "+V")

                ' Appending is offered only without a filter on a channel whose bStatus is not 0;
                ' fnPtr(fileChannel, 6) chooses TM or glossary.
                If FilterIsApplied(fileChannel) = 0 And flObject(fileChannel).bStatus <> 0 Then
                    DGV2rowsAdd("-")
                    If fnPtr(fileChannel, 6) = 0 Then
                        DGV2rowsAdd("Append a TM=" & ctrlKey & "+D")
                    Else
                        DGV2rowsAdd("Append a glossary=" & ctrlKey & "+D")
                    End If
                End If
                DGV2rowsAdd("-")

                DGV2rowsAdd("Open in editor=" & ctrlKey & "+E")
                DGV2rowsAdd("-")
            Else
                DGV2rowsAdd("-")
                DGV2rowsAdd("Translate to fuzzy=F9")
                DGV2rowsAdd("Analyze document=F5")
                DGV2rowsAdd("Save translated file=" & ctrlKey & "+S")
                DGV2rowsAdd("Commit segments=" & ctrlKey & "+F3")
                DGV2rowsAdd("Run a QA check=" & ctrlKey & "+Q")
                DGV2rowsAdd("Pretranslate=" & ctrlKey & "+F5")
                DGV2rowsAdd("-")
            End If
            DGV2rowsAdd("About=F1")
            If .SelectedCells.Count > 0 Then
                .SelectedCells.Item(0).Selected = False
            End If
            ' Column widths are 64% and 35.8% of the zoomed 230: at zoom 230 that is 147 and 82,
            ' so the grid is 230 wide and sits 24 pixels inside the form's right edge.
            .Columns(1).Width = CInt(reZoom(230) * 0.64)
            .Columns(2).Width = CInt(reZoom(230) * 0.358)
            .Width = .Columns(1).Width + .Columns(2).Width + 1
            .Left = Me.Width - .Width - 24
            For i = 0 To .Rows.Count - 1
                With .Rows(i)
                    If .Cells(1).Value IsNot Nothing Then
                        theLocalText = .Cells(1).Value.ToString()
                        ' Any label holding a hyphen becomes a grey separator 3 pixels high. y
                        ' adds up the heights of rows whose label cell is not empty.
                        If theLocalText.IndexOf("-") > -1 Then
                            .Height = 3
                            .DefaultCellStyle.BackColor = Color.Gray
                        End If
                        y = y + .Height
                    End If
                End With
            Next
            .Columns(2).DefaultCellStyle.Font = uiSmallFont
            .Height = 5
            .Visible = True
            .BringToFront()
            ' The grid grows in 5-pixel steps with a refresh each time to animate the drop; y of
            ' 200 gives 40 steps, then the final height is y + 2.
            For i = 5 To y Step 5
                .Height = i
                .Refresh()
            Next
            .Height = y + 2
            If .CurrentCell Is Nothing Then
                i = 0
            Else
                i = .CurrentCell.RowIndex
            End If
            If i < 0 Then
                i = 0
            End If
            .ClearSelection()
            ' The previous current row is selected again unless it is row 0, which stays
            ' unselected after ClearSelection.
            If i > 0 Then
                .Rows(i).Selected = True
            End If
            .BringToFront()
        End With
        Me.ActiveControl = DataGridView2
        isGridKeyDown = isBlockingKeys
        blockEvents = False
    End Sub
    ''' <summary>
    ''' Splits "label=shortcut" at the first "=" into three cells: an empty first cell, the label
    ''' with a leading space, and the shortcut. "Settings=F4" gives "", " Settings" and "F4"; no "="
    ''' leaves the shortcut empty, and a comma in the text would add cells.
    ''' </summary>
    Public Sub DGV2rowsAdd(ByVal theText As String)
        Dim theTab As String = ""
        Dim t As Integer = theText.IndexOf("=")
        If t > -1 Then
            theTab = theText.Substring(t + 1)
            theText = theText.Substring(0, t)
        End If
        DataGridView2.Rows.Add((", " & theText & "," & theTab).Split(","c))
    End Sub
    Public Sub convertText2xml()
        ' converts to XML the content of the hidden textbox (gridEditBox)

        ' file name is always pToolsDoc.xml
        If nbrTabs > 5 Then
            Exit Sub
        End If
        ' Text under 100 characters after trimming is refused, and busformReturn is set to 2.
        Dim gText As String = dataBlock.Trim()
        If gText.Length < 100 Then
            WfMessageBox("The text must have more than 100 characters", 0, "+Tools")
            busformReturn = 2
        Else
            ' The text takes the next free tab: fileChannel becomes the old nbrTabs, which then
            ' goes up by one.
            fileChannel = nbrTabs
            nbrTabs += 1
            catTool.singleParagraphs(gText, False, False)

            ' Escaping comes before the markup is added, so only the text's own special characters
            ' are escaped. Each fileEOL then closes one paragraph and opens the next, so two lines
            ' become two w:p elements.
            gText = escapeXML_HTML(gText)
            trimWhiteSpaces(gText, "", 0)
            gText = wReplace(gText, fileEOL(fileChannel), "</w:p>" & fileEOL(fileChannel) & "<w:p type=""txt"">", 0, 0, 0)
            gText = "<?xml version=""1.0"" encoding=""UTF-16""?><w:document type=""text""><body><w:p type=""txt"">" & gText
            ReplaceIfFound(gText, "<body>", fileEOL(fileChannel) & "<body>" & fileEOL(fileChannel), 0)
            gText = gText & "</w:p>" & fileEOL(fileChannel) & "</body></w:document>" & fileEOL(fileChannel)
            fileName(fileChannel, 0) = applicationDir & "pToolsDoc.xml"
            writeStringIntoFile(fileName(fileChannel, 0), gText)
        End If
    End Sub
    Public Sub addressBox_Leave(sender As Object, e As System.EventArgs) Handles addressBox.Leave
        ' Nothing changes when fnPtr(fileChannel, 3) is 8; otherwise the box takes the
        ' selected-tab colours when the grid has rows, and the address bar is redrawn.
        If fnPtr(fileChannel, 3) = 8 Then
            Exit Sub
        End If
        If dgvRowCount > 0 Then
            addressBox.BackColor = selectedTabBackColor
            addressBox.ForeColor = UItextColor
        End If
        setAddressBar(True)
    End Sub
End Class
