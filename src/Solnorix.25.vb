' Event handlers of the main form connect the results grid, the companion checkboxes, the status
' label, the QA tape label and the tool buttons to shared form-level state. dgvCellEditing records
' which editor is active: 0 for none, 1 for gridEditBox and 2 for the target browser.
' ResultsGrid.ReadOnly is switched around each edit to match. toggleCompanion opens or closes
' companion windows, and the checkbox handler pauses Timer1 around that call. Several handlers
' exit early while isDoingEvents or blockEvents is set, and Activated sets blockEvents itself
' while it slides the preview window.
Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Net.WebRequestMethods

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Private Sub DGV_CellBeginEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles ResultsGrid.CellBeginEdit
        ' With neither editor visible the grid's own edit is cancelled, but the grid is left
        ' writable so pasting still works.
        If Not (WebBrowserTarget.Visible) And Not gridEditBox.Visible Then
            ResultsGrid.ReadOnly = False ' allow pasting in ResultsGrid
            e.Cancel = True
            dgvCellEditing = 0
            Exit Sub
        End If
        ' During an edit the grid stays read-only, and the target browser's code 2 takes
        ' precedence over gridEditBox's 1.
        ResultsGrid.ReadOnly = True
        If WebBrowserTarget.Visible Then dgvCellEditing = 2 Else dgvCellEditing = 1
    End Sub
    Private Sub DGV_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles ResultsGrid.CellEndEdit
        ' The editor code is reset and then re-derived, and here gridEditBox is checked last, so
        ' if both editors are visible the result is 1, whereas CellBeginEdit would give 2.
        ResultsGrid.ReadOnly = False
        dgvCellEditing = 0
        If WebBrowserTarget.Visible Then dgvCellEditing = 2
        If gridEditBox.Visible Then dgvCellEditing = 1
    End Sub

    Private Sub CheckBox_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox1.MouseUp, CheckBox2.MouseUp, CheckBox3.MouseUp
        If isDoingEvents Or blockEvents Then Exit Sub
        Dim reStart As Boolean
        ' Timer1 is paused only if it was running, and reStart restarts it afterwards, so a timer
        ' that was already stopped stays stopped.
        If timerIsStarted Then 'avoid recursive effect on Timer1
            Timer1.Stop()
            timerIsStarted = False
            reStart = True
        End If
        ' sender is converted implicitly under Option Strict Off, and the control's Name is passed
        ' so toggleCompanion can match digits in it.
        Dim cb As CheckBox = sender
        toggleCompanion(cb.Name)
        If reStart Then
            Timer1.Start()
            timerIsStarted = True
        End If
    End Sub

    ''' <summary>
    ''' Each companion is chosen by a digit found in the passed text, so "CheckBox2" matches only
    ''' the glossary branch; the on or off state always comes from the checkbox itself, not from the
    ''' argument.
    ''' </summary>
    Public Sub toggleCompanion(ByVal checkBoxText As String) ' avoid Timer1 interactions
        If checkBoxText.IndexOf("1") > -1 Then
            catShowTMcompanion = CheckBox1.Checked
            If catShowTMcompanion Then
                catTool.openCompanion(tmCompanion, "tmCompanion")
            Else
                closeForm(tmCompanion)
            End If
            waitMilliSeconds(100, False)
            currentFormFocus = ""
        End If
        If checkBoxText.IndexOf("2", 0) > -1 Then
            catShowGlossaryCompanion = CheckBox2.Checked
            If catShowGlossaryCompanion Then
                catTool.openCompanion(gloCompanion, "gloCompanion")
            Else
                closeForm(gloCompanion)
            End If
        End If

        If checkBoxText.IndexOf("3", 0) > -1 Then
            ' Either way, toggling the preview companion switches off in-segment preview, so both
            ' preview modes are never left on after this branch.
            If isWYSIWYG Or catShowPreviewInSegment Then
                unShowPreviewInSegment()
            End If
            catShowPreviewInSegment = False
            catShowPreviewCompanion = CheckBox3.Checked
            ' The remembered browser target is reset each time; when opening, previewHTML is
            ' cleared, source (0) and target (1) are converted, and the companion's current target
            ' text is stored after it opens.
            oldPreviewTargetBrowser = "./"
            If catShowPreviewCompanion Then
                previewHTML = ""
                XLIFF2HTML(0, sourceSegmentInnerHTML)
                XLIFF2HTML(1, targetSegmentInnerHTML)
                catTool.openCompanion(previewCompanion, "previewCompanion")
                oldPreviewTargetBrowser = targetAsSeenInBrowser
            Else
                closeForm(previewCompanion)
            End If
            ' After either branch the dialog name and active control are restored.
            busFormDialogName = "Solnorix"
            setActiveControl(False)
        End If
    End Sub

    Private Sub ToolStripStatusLabel1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ToolStripStatusLabel1.MouseMove
        If ToolStripStatusLabel1.Text.IndexOf("or click here") > -1 Then
            ' The hand cursor appears only on the lower 30 percent of the label and only while its
            ' text has the click hint; with a height of 20 the threshold is 14, so Y = 15 shows
            ' the hand.
            If e.Y > ToolStripStatusLabel1.Height * 0.7 Then
                ToolStripStatusLabel1.Cursor = Cursors.Hand
            Else
                ToolStripStatusLabel1.Cursor = Cursors.Default
            End If
        End If
    End Sub

    Private Sub Solnorix_ResizeBegin(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeBegin
        ' prevent messing up segments while resizing
        Timer1.Stop()
        ' Timer1 is not restarted by this handler.
        timerIsStarted = False
        If WebBrowserTarget.Visible Then pushOpenSegment()
    End Sub

    Private Sub tButton6_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tButton6.MouseUp
        runCatConcordance()
    End Sub

    Private Sub LabelQAtape_MouseUp(sender As Object, e As MouseEventArgs) Handles LabelQAtape.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' Only right-clicks to the right of X = 20 are handled.
            If e.X > 20 Then ' ignore small icon
                If qaFullInTape Then
                    ' A return value of 6 is treated as confirmation, the same code as Yes in
                    ' standard VB message boxes with style 4.
                    If WfMessageBox("Turn off QA Display?~~(double-click to set up QA options and display)", 4, "+Tools") = 6 Then
                        qaFullInTape = False
                        LabelQAtape.Text = ""
                        whichBrowser = "Target"
                    End If
                Else
                    If WfMessageBox("Turn QA Display on?~~(double-click to set up QA options and display)", 4, "+Tools") = 6 Then
                        ' The QA time mark is set three seconds back, oldQAtarget is overwritten
                        ' and Timer1 is started, so the tape display is driven from the timer.
                        qaTimerInSeconds = DateTime.Now.TimeOfDay.TotalSeconds - 3
                        whichBrowser = "Target"
                        setActiveControl(True)
                        qaFullInTape = True
                        oldQAtarget = "?;."
                        Timer1.Start()
                        timerIsStarted = True
                    End If
                End If
            End If
        End If
    End Sub


    Private Sub LabelQAtape_DoubleClick(sender As Object, e As EventArgs) Handles LabelQAtape.DoubleClick
        If WfMessageBox("Set up QA options and display?", 4, "+Tools") = 6 Then
            ' The translation is ended before the settings form opens on tab 5, and the tab is
            ' reset to 0 afterwards so later openings start from the default.
            catTool.endTranslation()
            busFormDialogTab = 5
            showBusForm("settings")
            busFormDialogTab = 0
        End If

    End Sub

    Private Sub DataGridView2_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGridView2.SelectionChanged
        If Not DataGridView2.Visible OrElse DataGridView2.CurrentCell Is Nothing Then Exit Sub
        ' dgvCell keeps the last row (Y) and column (X), so the key is sent only when the position
        ' really changes.
        If dgvCell.Y <> DataGridView2.CurrentCell.RowIndex Or dgvCell.X <> DataGridView2.CurrentCell.ColumnIndex Then
            dgvCell.Y = DataGridView2.CurrentCell.RowIndex
            dgvCell.X = DataGridView2.CurrentCell.ColumnIndex
            If Not blockEvents And WebBrowserTarget.Visible Then processMutedKeys(13) ' this avoids problems with Muted passing or entering in the memoQ TM
        End If
    End Sub

    Private Sub Solnorix_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Even when closing is cancelled, finalizeCell(True) still runs.
        If checkPreMT() Then
            e.Cancel = True ' allow MT pasting button to be blocked
        End If
        finalizeCell(True)
    End Sub

    Private Sub tButton4_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tButton4.MouseUp
        ' The right mouse button sets the last argument to True.
        processSpecialKeys(88, True, True, e.Button = Windows.Forms.MouseButtons.Right)
    End Sub

    Private Sub Solnorix_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' needs activation since  GoBack fails to reactivate form when clicked in side a DG window
        If Not previewCompanion.IsHandleCreated Then Exit Sub
        ' previewReminder is set below, so after one slide later activations exit here; a
        ' non-floating preview is never moved.
        If previewReminder Or previewFloat = False Then Exit Sub
        ' The slide happens only when the preview window lies within these margins of the main
        ' form.
        If previewCompanion.Left <= Me.Left - 30 Or previewCompanion.Width >= Me.Width - Me.Left + 30 Then Exit Sub
        If previewCompanion.Top <= Me.Top - 10 Or previewCompanion.Height >= Me.Height - Me.Top + 10 Then Exit Sub
        previewReminder = True
        Dim offset As Integer
        blockEvents = True
        ' Each loop moves the window one pixel per step and refreshes it to animate, with
        ' blockEvents set so other handlers stay idle. It moves up to the screen top, or else from
        ' 60 pixels above the form's bottom to 2 pixels below it.
        If Me.Top > 60 Then ' then move previewWin out of the way when combuddy is first enabled in regular position
            For offset = Me.Top To 0 Step -1
                previewCompanion.Top = offset
                previewCompanion.Refresh()
            Next
        Else ' move preview win to bottom
            For offset = (Me.Top + Me.Height - 60) To (Me.Top + Me.Height + 2)
                previewCompanion.Top = offset
                previewCompanion.Refresh()
            Next
        End If
        blockEvents = False
        ' companionsPos slots 12 and 13 hold the preview window's left and top.
        companionsPos(12) = previewCompanion.Left ' update positions
        companionsPos(13) = previewCompanion.Top
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The container is disposed only on an explicit dispose, and the Finally block makes
            ' sure the base dispose always runs.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
