' Handles the main form's mouse, focus, edit-state and closing events, and runs the second grid as
' a command menu. Many handlers do not act at once: they set timerFunctionNumber and start Timer1
' so a later tick does the work, and timerIsStarted is kept in step with each Start and Stop. A
' menu click flows from DataGridView2_CellMouseUp through getDGV2key, which stores the chosen text
' in theDGV2key, to processDGVcellMouseUp, which matches that text against keywords and either
' calls a routine or replays a shortcut through DGV_KeyDown. Shared flags such as blockEvents,
' vbBusy and isDoingEvents let handlers skip work while another step is running, and
' currentFormFocus records that this form last had focus.
Imports System.ComponentModel
Imports Microsoft.VisualBasic.FileIO.FileSystem

Partial Public Class Solnorix
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' The handler checks three cases in order. A click in the lower part of a label offering "or
  ''' click here" queues timer function -17 and returns. A click in the top-right corner while "(i)"
  ''' shows lists the supported file types. Otherwise, a label reporting a finished file opens the
  ''' path stored in ToolStripStatusLabel2.Tag.
  ''' </summary>
  Private Sub ToolStripStatusLabel1_MouseDown(sender As Object, e As MouseEventArgs) Handles ToolStripStatusLabel1.MouseDown
    If ToolStripStatusLabel1.Text.IndexOf("or click here") > -1 Then
      ' The MouseDown event procedure handles the click event
      If e.Y > ToolStripStatusLabel1.Height * 0.7 Then ' if click in lower part only
        showFirstHelp(False) ' can happen if toggle reminder was clicked from previous file
        ' The busy flags below are cleared before the timer starts, so the queued function -17
        ' does not find them still set.
        fnPtr(fileChannel, 5) = 0
        Timer1.Start()
        timerIsStarted = True
        blockEvents = False
        vbBusy = False
        isDoingEvents = False
        timerFunctionNumber = -17
        Exit Sub
      End If
    End If
    ' The info area is the rightmost 50 pixels and the top 20 pixels of the label.
    If e.Y < 20 And e.X > ToolStripStatusLabel1.Width - 50 And ToolStripStatusLabel1.Text.IndexOf("(i)") > -1 Then
      WfMessageBox("DOCX: Microsoft Word documents~~TXT: Solnorix Classic TMs or glossaries~~TMX: Oasis Translation Memories~~TBX: Oasis Terminology bases.", 0, "Supported files")
    Else
      ' The file is opened only when fnPtr(fileChannel, 3) is 5 and the label text matches the
      ' finished-file message.
      If fnPtr(fileChannel, 3) = 5 And ToolStripStatusLabel1.Text.IndexOf("ed file. Click here to open") > -1 Then
        Dim testToolStripStatusLabel2Tag As String = ToolStripStatusLabel2.Tag.ToString
        openProcess(ToolStripStatusLabel2.Tag.ToString)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Menu clicks are ignored while the target browser is visible. The key is read before the grid
  ''' is hidden, and the timer then processes it as function -313.
  ''' </summary>
  Private Sub DataGridView2_CellMouseUp(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridView2.CellMouseUp
    If Not WebBrowserTarget.Visible Then
      getDGV2key()
      timerFunctionNumber = -313
      makeGridView2Visible(False, False) ' does not invalidate link so Timer1 will trigger and process the key
      Timer1.Start()
      timerIsStarted = True
    End If
  End Sub
  ''' <summary>
  ''' In CellSelect mode the key is the text of the clicked cell; in any other selection mode it is
  ''' column 1 of the selected row. If nothing is selected, the row is the header (-1), or the value
  ''' is Nothing, the routine exits and theDGV2key keeps its previous value.
  ''' </summary>
  Public Sub getDGV2key()
    If DataGridView2.SelectedCells.Count < 1 Then Exit Sub
    If DataGridView2.SelectedCells(0).RowIndex < 0 Then Exit Sub
    Dim theLine As Integer = DataGridView2.SelectedCells(0).RowIndex
    If theLine < 0 Then Exit Sub
    If DataGridView2.SelectionMode = DataGridViewSelectionMode.CellSelect Then
      Dim theColumn As Integer = DataGridView2.SelectedCells(0).ColumnIndex
      If theColumn < 0 Then Exit Sub
      If DataGridView2.Rows(DataGridView2.SelectedCells(0).RowIndex).Cells(theColumn).Value Is Nothing Then Exit Sub
      theDGV2key = DataGridView2.Rows(theLine).Cells(theColumn).Value.ToString
    Else
      If DataGridView2.Rows(DataGridView2.SelectedCells(0).RowIndex).Cells(1).Value Is Nothing Then Exit Sub
      theDGV2key = DataGridView2.Rows(theLine).Cells(1).Value.ToString
    End If
  End Sub
  ''' <summary>
  ''' Keywords are tested in a fixed order and the first match wins. Most tests ignore case, and
  ''' "Translate " needs a trailing space, so a key such as "Save translated file" skips the first
  ''' test and reaches the " translated " branch.
  ''' </summary>
  Private Sub processDGVcellMouseUp()
    ' The routine returns early only when vbBusy, blockEvents and isPcom are all set.
    If vbBusy And blockEvents And isPcom Then Exit Sub
    Dim inputValue As String = ""
    makeGridView2Visible(False, False)
    modelessFormRunning = 0 ' reset
    ' During the short wait blockEvents stays True, so handlers that check it return early; it is
    ' cleared again before dispatching.
    blockEvents = True
    waitMilliSeconds(1, True)
    blockEvents = False

    If theDGV2key.IndexOf("Translate ", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then

      ' The stored threshold is kept within 50 to 100, and anything outside that range becomes
      ' 100. For example, 30 becomes 100 and 75 stays 75.
      If autoFuzzyThreshold < 50 Or autoFuzzyThreshold > 100 Then autoFuzzyThreshold = 100
      inputBoxDefault = autoFuzzyThreshold
      ' The dialog shows inputBoxDefault as its default and returns the entry in that same
      ' variable; an empty entry skips the run.
      Dim iBox As Integer = WfMessageBox("Fuzzy threshold", 1, "INPUT+Tools")
      inputValue = inputBoxDefault
      If inputValue.Length > 0 Then
        ' The entry is clamped again, so "120" becomes 100. autoMode is 1 only while
        ' loopAllSegments runs.
        autoFuzzyThreshold = wIntVal(inputValue)
        If autoFuzzyThreshold < 50 Or autoFuzzyThreshold > 100 Then autoFuzzyThreshold = 100
        autoMode = 1
        loopAllSegments()
        autoMode = 0
      End If
      Exit Sub

    End If

    If theDGV2key.IndexOf("analyze ", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      autoMode = 0
      analyseOneFile()
      Exit Sub
    End If

    If theDGV2key.IndexOf(" translated ", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      ' propList(257) is "X" only during this synthetic Ctrl+S and is emptied right after it.
      propList(257) = "X"
      DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.Control Or Keys.S))
      propList(257) = ""
      Exit Sub
    End If

    If theDGV2key.IndexOf("commit ", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.Control Or Keys.F3))
      Exit Sub
    End If

    If theDGV2key.IndexOf("pretranslate", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.Control Or Keys.F5)) ' pretranslate
      Exit Sub
    End If

    ' Unlike the other tests, "QA" is matched with case.
    If theDGV2key.IndexOf("QA") > -1 Then
      DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.Control Or Keys.Q))
      Exit Sub
    End If

    If theDGV2key.IndexOf("Open in", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.Control Or Keys.E)) ' open
      Exit Sub
    End If

    If theDGV2key.IndexOf("Append", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      appendTM(False) ' if called from menu, force mode
      Exit Sub
    End If

    If theDGV2key.IndexOf("reorganize", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      HideModeless()
      ' A file name containing "://" goes to WFSreorganize without a confirmation dialog; local
      ' files are confirmed first and reopened after processing.
      If fileName(fileChannel, 0).IndexOf("://") > -1 Then
        WFSreorganize()
        blockEvents = False
      Else
        theJob = 0
        modelessFormRunning = 0 ' reset
        autoMode = 0
        showBusForm("reorganize")
        ' A busformReturn of 1 or 6 counts as yes. theJob 3 picks the reorganizing job for
        ' processEntireFile.
        If busformReturn = 1 Or busformReturn = 6 Then ' YES
          theJob = 3
          processEntireFile("Reorganizing file")
          OpenAnyFile()
        End If
      End If
      Exit Sub
    End If

    If theDGV2key.IndexOf("scratch", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      HideModeless()
      showBusForm("document")
      ' A busformReturn of 2 cancels the conversion.
      If busformReturn = 2 Then Exit Sub
      convertText2xml()
      OpenAnyFile()
      Exit Sub
    End If

    ' The aligner starts through timer function -17, as from the welcome page.
    If theDGV2key.IndexOf("Align", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      ' Only the function number is set here; the timer must already be running for it to fire.
      timerFunctionNumber = -17
      Exit Sub
    End If

    If theDGV2key.IndexOf("custom", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      HideModeless()
      showBusForm("customExport")
      If busformReturn = 1 Or busformReturn = 6 Then ' YES
        ' theJob 12 picks the custom export job for processEntireFile.
        theJob = 12
        processEntireFile("custom export")
      End If
      Exit Sub
    End If


    If theDGV2key.IndexOf("settings", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      openSettingsDialog()
      Exit Sub
    End If

    ' If no keyword matched, column 2 of the selected row holds a shortcut label built from
    ' ctrlKey and altKey, for example ctrlKey & "+S". That label is replayed as a keystroke: F2
    ' goes to ResultsGrid and the other keys go to DataGridView2. A label with no matching case
    ' does nothing.
    If DataGridView2.Rows(DataGridView2.SelectedCells(0).RowIndex).Cells(2).Value Is Nothing Then Exit Sub
    theDGV2key = DataGridView2.Rows(DataGridView2.SelectedCells(0).RowIndex).Cells(2).Value.ToString
    blockEvents = False

    Select Case theDGV2key
      Case "F2"
        DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.F2))
      Case ctrlKey & "+A"
        DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.A))
      Case ctrlKey & "+B"
        DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.B))
      Case ctrlKey & "+R"
        DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.R))
      Case ctrlKey & "+L"
        DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.L))
      Case ctrlKey & "+Del"
        DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.Delete))
      Case ctrlKey & "+S"
        DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.S))
      Case ctrlKey & "+" & altKey & "+T"
        DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.T Or Keys.Alt))
      Case ctrlKey & "+C"
        DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.C))
      Case ctrlKey & "+O"
        DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.O))
      Case ctrlKey & "+V"
        DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.V)) ' insert from clipboard
      Case "F1"
        DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.F1)) 'reminder
    End Select
  End Sub

  ''' <summary>
  ''' whichBrowser records which of the two browsers last had focus.
  ''' </summary>
  Private Sub WebBrowserTarget_GotFocus(sender As Object, e As EventArgs) Handles WebBrowserTarget.GotFocus
    currentFormFocus = "Solnorix"
    whichBrowser = "Target"

  End Sub
  Private Sub WebBrowserSource_GotFocus(sender As Object, e As EventArgs) Handles WebBrowserSource.GotFocus
    currentFormFocus = "Solnorix"
    whichBrowser = "Source"
  End Sub

  Private Sub DGV_GotFocus(sender As Object, e As EventArgs) Handles ResultsGrid.GotFocus
    currentFormFocus = "Solnorix"
  End Sub


  Private Sub LabelFloat_Click(sender As Object, e As EventArgs)
    previewFloat = True
    openCompanion(previewCompanion, "previewCompanion")

  End Sub

  ''' <summary>
  ''' When a segment is open in the target browser, setActiveControl(False) runs before focus is
  ''' recorded.
  ''' </summary>
  Private Sub DataGridView2_GotFocus(sender As Object, e As EventArgs) Handles DataGridView2.GotFocus
    If WebBrowserTarget.Visible Then setActiveControl(False)
    currentFormFocus = "Solnorix"
  End Sub

  Private Sub gridEditBox_GotFocus(sender As Object, e As EventArgs) Handles gridEditBox.GotFocus
    currentFormFocus = "Solnorix"
  End Sub
  Private Sub addressBox_GotFocus(sender As Object, e As EventArgs) Handles addressBox.GotFocus
    currentFormFocus = "Solnorix"
  End Sub
  Private Sub searchBox_GotFocus(sender As Object, e As EventArgs) Handles searchBox.GotFocus
    currentFormFocus = "Solnorix"
  End Sub

  ''' <summary>
  ''' When an edit is already active (dgvCellEditing is not 0), the double-click only finalizes the
  ''' cell, and only if fnPtr(fileChannel, 1) is 0. Otherwise it enters edit mode unless the column
  ''' is hidden, the click lies in the header area (except when fnPtr(fileChannel, 3) is 5), or the
  ''' user declines to edit a column narrower than 15 pixels.
  ''' </summary>
  Private Sub DGV_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles ResultsGrid.CellDoubleClick
    waitMilliSeconds(1, True)
    If Not dgvVerifySelectedLineColumn(True) Then Exit Sub
    If dgvCellEditing <> 0 Then
      If fnPtr(fileChannel, 1) = 0 Then
        finalizeCell(True)
      End If
    Else
      If ResultsGrid.Columns(fnPtr(fileChannel, 1)).Visible = False Then Exit Sub
      If Not WebBrowserTarget.Visible And Not gridEditBox.Visible Then
        If dgvMouseY < gridColumnHeaderHeight And fnPtr(fileChannel, 3) <> 5 Then Exit Sub
        If ResultsGrid.Columns(fnPtr(fileChannel, 1)).Width < 15 Then
          If WfMessageBox("You double-clicked a narrow cell to edit it.~~Continue?~~Note: " & Chr(34) & "Escape" & Chr(34) & " cancels the edition mode, if needed.", 1, "+Tools") <> 1 Then Exit Sub
        End If
        enterCellEdit()
      End If
    End If
  End Sub

  Private Sub ToolStripStatusLabel1_MouseUp(sender As Object, e As MouseEventArgs) Handles ToolStripStatusLabel1.MouseUp
    ' Handled in MouseDown
  End Sub
  Private Sub ToolStripStatusLabel2_MouseUp(sender As Object, e As MouseEventArgs) Handles ToolStripStatusLabel2.MouseUp
  End Sub

  ''' <summary>
  ''' dgvCellEditing is 0 when no editor is open, 1 when gridEditBox is open and 2 when the target
  ''' browser is open. The grid's own editing is always cancelled or made read-only.
  ''' </summary>
  Private Sub DGV_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles ResultsGrid.CellBeginEdit
    ' Do not let it go: if user double-clicks the very left, right or bottom of a cell, the cell will edit and comment /segment won't show
    If Not WebBrowserTarget.Visible And Not gridEditBox.Visible Then
      ResultsGrid.ReadOnly = False
      e.Cancel = True
      dgvCellEditing = 0
    Else
      ResultsGrid.ReadOnly = True 'stops cursor
      If WebBrowserTarget.Visible Then
        dgvCellEditing = 2
      Else
        dgvCellEditing = 1
      End If
    End If
  End Sub

  ''' <summary>
  ''' The state is worked out again from whichever editor is visible; if both are visible,
  ''' gridEditBox is checked last, so the state ends as 1.
  ''' </summary>
  Private Sub DGV_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles ResultsGrid.CellEndEdit
    ResultsGrid.ReadOnly = False
    dgvCellEditing = 0
    If WebBrowserTarget.Visible Then
      dgvCellEditing = 2
    End If
    If gridEditBox.Visible Then
      dgvCellEditing = 1
    End If
  End Sub

  ''' <summary>
  ''' Timer1 is paused while the companion toggles, and it is restarted only if this handler stopped
  ''' it.
  ''' </summary>
  Private Sub CheckBox_MouseUp(sender As Object, e As EventArgs) Handles CheckBox1.MouseUp, CheckBox2.MouseUp, CheckBox3.MouseUp
    If isDoingEvents Or blockEvents Then Exit Sub
    Dim stoppedHere As Boolean = Nothing
    If timerIsStarted Then
      Timer1.Stop()
      timerIsStarted = False
      stoppedHere = True
    End If

    Dim cb As CheckBox = DirectCast(sender, CheckBox)
    toggleCompanion(cb.Name)

    If stoppedHere Then
      Timer1.Start()
      timerIsStarted = True
    End If
  End Sub

  ''' <summary>
  ''' The sender's name picks the action by digit: names containing "1" toggle the TM companion, "2"
  ''' the glossary companion and "3" the preview companion. More than one branch can run if the name
  ''' contains several of these digits.
  ''' </summary>
  Public Sub toggleCompanion(checkBoxText As String)
    If checkBoxText.IndexOf("1") > -1 Then
      catShowTMcompanion = CheckBox1.Checked
      If catShowTMcompanion Then
        openCompanion(tmCompanion, "tmCompanion")
      Else
        closeForm(tmCompanion)
      End If
      waitMilliSeconds(100, False)
      currentFormFocus = ""
    End If
    If checkBoxText.IndexOf("2", 0) > -1 Then
      catShowGlossaryCompanion = CheckBox2.Checked
      If catShowGlossaryCompanion Then
        openCompanion(gloCompanion, "gloCompanion")
      Else
        closeForm(gloCompanion)
      End If
    End If

    If checkBoxText.IndexOf("3", 0) > -1 Then
      ' The in-segment preview is turned off before the preview companion is shown, so only one
      ' preview mode stays active.
      If isWYSIWYG Or catShowPreviewInSegment Then
        unShowPreviewInSegment()
      End If
      catShowPreviewInSegment = False
      catShowPreviewCompanion = CheckBox3.Checked
      oldPreviewTargetBrowser = "./" ' to make sure the preview will always change if the row is the same
      If catShowPreviewCompanion Then
        previewHTML = "" 'new style
        ' Both segments are converted to HTML before the preview window opens. After it opens,
        ' oldPreviewTargetBrowser holds the shown target text.
        XLIFF2HTML(0, sourceSegmentInnerHTML)
        XLIFF2HTML(1, targetSegmentInnerHTML)
        openCompanion(previewCompanion, "previewCompanion")
        oldPreviewTargetBrowser = targetAsSeenInBrowser
      Else
        closeForm(previewCompanion)  ' apparently only needed for modeless forms
      End If
      busFormDialogName = "Solnorix" ' keep it this way, otherwise the projects tab won't be selected
      setActiveControl(False)
    End If
  End Sub

  ''' <summary>
  ''' The hand cursor shows over the same lower 30 percent that MouseDown treats as clickable.
  ''' </summary>
  Private Sub ToolStripStatusLabel1_MouseMove(sender As Object, e As MouseEventArgs) Handles ToolStripStatusLabel1.MouseMove
    If ToolStripStatusLabel1.Text.IndexOf("or click here") > -1 Then
      If e.Y > ToolStripStatusLabel1.Height * 0.7 Then ' if click in lower part only
        ToolStripStatusLabel1.Cursor = Cursors.Hand
      Else
        ToolStripStatusLabel1.Cursor = Cursors.Default
      End If
    End If
  End Sub

  ''' <summary>
  ''' The timer stays stopped while the form is resized. An open target segment is pushed first.
  ''' </summary>
  Private Sub Solnorix_ResizeBegin(sender As Object, e As EventArgs) Handles Me.ResizeBegin
    Timer1.Stop()
    timerIsStarted = False ' when ResizeBegin occurs: after maximizing, unmaximizing, snap to the left or right or dragging the edge
    If WebBrowserTarget.Visible Then pushOpenSegment()
  End Sub

  Private Sub tButton6_MouseUp(sender As Object, e As MouseEventArgs) Handles tButton6.MouseUp
    runCatConcordance()
  End Sub

  Private Sub LabelQAtape_MouseUp(sender As Object, e As MouseEventArgs) Handles LabelQAtape.MouseUp ' toggle on /off
    ' Only right-clicks more than 20 pixels from the left edge toggle the display; a dialog answer
    ' of 6 counts as yes.
    If e.Button = MouseButtons.Right Then
      If e.X > 20 Then
        If qaFullInTape Then
          If WfMessageBox("Turn off QA Display?~~(double-click to set up QA options and display)", 4, "+Tools") = 6 Then
            qaFullInTape = False
            LabelQAtape.Text = ""
            whichBrowser = "Target"
          End If
        Else
          If WfMessageBox("Turn QA Display on?~~(double-click to set up QA options and display)", 4, "+Tools") = 6 Then
            ' qaTimerInSeconds is set 3 seconds in the past. oldQAtarget gets a value unlike any
            ' segment, so the next comparison with the current target differs.
            qaTimerInSeconds = (System.DateTime.Now.TimeOfDay.TotalSeconds) - 3
            whichBrowser = "Target"
            setActiveControl(True) ' switch browser if necessary
            qaFullInTape = True
            oldQAtarget = "?;."
            Timer1.Start()
            timerIsStarted = True
          End If
        End If
        Exit Sub
      End If
    End If
  End Sub

  Private Sub LabelQAtape_DoubleClick(sender As Object, e As EventArgs) Handles LabelQAtape.DoubleClick
    If (WfMessageBox("Set up QA options and display?", 4, "+Tools") = 6) Then
      ' Translation ends before the settings dialog opens on tab 5. The tab is reset to 0
      ' afterwards, so later settings dialogs open on the default tab.
      endTranslation()
      busFormDialogTab = 5
      showBusForm("settings")
      busFormDialogTab = 0
    End If
  End Sub

  Private Sub DataGridView2_SelectionChanged(sender As Object, e As EventArgs) Handles DataGridView2.SelectionChanged
    If Not DataGridView2.Visible Then Exit Sub
    If DataGridView2.CurrentCell IsNot Nothing Then
      ' dgvCell keeps the last row and column, so re-selecting the same cell does nothing. A real
      ' change is passed on as a muted Enter key.
      If dgvCell.Y <> DataGridView2.CurrentCell.RowIndex Or dgvCell.X <> DataGridView2.CurrentCell.ColumnIndex Then
        dgvCell.Y = DataGridView2.CurrentCell.RowIndex
        dgvCell.X = DataGridView2.CurrentCell.ColumnIndex
        If Not blockEvents Then
          If WebBrowserTarget.Visible Then
            ' to update qvd when clicking on different cell of the 2nd datagridview (simulate a target segment change)
            processMutedKeys(Keys.Enter)
          End If
        End If
      End If
    End If
  End Sub

  Private Sub Solnorix_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    ' checkPreMT can cancel the close. finalizeCell runs either way, and closeAll runs only when
    ' the close goes ahead.
    If checkPreMT() Then e.Cancel = True
    If finalizeCell(True) Then
      ' OK
    End If
    If Not e.Cancel Then closeAll()
  End Sub

  Private Sub tButton4_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles tButton4.MouseUp
    ' The right-button flag is passed along with special key code 88.
    processSpecialKeys(88, True, True, e.Button = Windows.Forms.MouseButtons.Right)
  End Sub

  Private Sub Solnorix_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    ' This runs once, because previewReminder is set afterwards. If the floating preview lies
    ' roughly within the main form's bounds, it is slid out of the way one pixel per step.
    If previewCompanion.IsHandleCreated Then
      If Not previewReminder Then ' No need for this warning again
        If previewFloat Then

          If previewCompanion.Left > (Me.Left - 30) And previewCompanion.Width < (Me.Width - Me.Left + 30) And previewCompanion.Top > (Me.Top - 10) And previewCompanion.Height < (Me.Height - Me.Top + 10) Then
            previewReminder = True
            blockEvents = True

            ' With a form Top of 100, the preview moves from 100 up to 0. With Top 40 and Height
            ' 600, it moves from 580 down to 642, just below the form.
            If Me.Top > 60 Then
              For t As Integer = Me.Top To 0 Step -1
                previewCompanion.Top = t
                previewCompanion.Refresh()
              Next
            Else
              For t As Integer = (Me.Top + Me.Height - 60) To (Me.Top + Me.Height + 2)
                previewCompanion.Top = t
                previewCompanion.Refresh()
              Next
            End If
            blockEvents = False
            ' The new left and top positions are saved in companionsPos slots 12 and 13.
            companionsPos(12) = previewCompanion.Left
            companionsPos(13) = previewCompanion.Top
          End If
        End If
      End If
    End If
  End Sub

  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

End Class
