' Lets a grid-filled companion window act as a movable panel, a segment jump list and a source of
' hover hints, and stores its geometry in the shared companionsPos array. Two modes share the grid
' handlers. When the first column is hidden, pressing and dragging in the grid moves the whole
' form; when it is shown, releasing on a cell sends the main window to the segment number in that
' cell. Windows whose caption contains "report" keep their own size and are refitted by resizeQA,
' while other windows store only a position. resizeQA and qaFormPosition raise blockEvents so that
' their own moves are not saved mid-way, then restore the caller's value.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel
Public Class QAform
#Region "constructor"
    ''' <summary>
    ''' mouseOffset is the cursor's offset from the form's corner at press time; originalMouseOffset
    ''' is the press point on screen, with X set to -9999 once a drag has been saved.
    ''' </summary>
    Private mouseOffset As Point, originalMouseOffset As Point
    Private isFormMouseDown As Boolean
    ''' <summary>
    ''' mouseMoved holds the largest horizontal distance from the press point; cursorType is 1 while
    ''' the hand cursor shows and 0 otherwise, so the cursor is reassigned only when that changes.
    ''' </summary>
    Private mouseMoved As Integer, cursorType As Integer
    Private mouseEntered As Boolean
    Private Sub dgvGlo_MouseDown(sender As Object, e As MouseEventArgs) Handles dgvGlo.MouseDown
        ' Dragging works only in the mode where the first column is hidden.
        If dgvGlo.Columns(0).Visible Then Exit Sub
        mouseOffset.X = Cursor.Position.X - Me.Location.X
        mouseOffset.Y = Cursor.Position.Y - Me.Location.Y
        originalMouseOffset = Windows.Forms.Cursor.Position
        isFormMouseDown = True
    End Sub
    Private Sub dgvGlo_MouseMove(sender As Object, e As MouseEventArgs) Handles dgvGlo.MouseMove
        ' The leftmost 32 pixels of the grid show a hand cursor.
        If e.X < 32 Then
            If cursorType = 0 Then
                dgvGlo.Cursor = Cursors.Hand
                cursorType = 1
            End If
        Else
            If cursorType = 1 Then
                dgvGlo.Cursor = Cursors.Default
                cursorType = 0
            End If
        End If
        If isFormMouseDown Then
            ' Keeping the press-time offset makes the form follow the cursor without a jump;
            ' pressing 30 px right of the left edge keeps the edge 30 px behind the cursor.
            Me.Left = Cursor.Position.X - mouseOffset.X
            Me.Top = Cursor.Position.Y - mouseOffset.Y
            If Math.Abs(Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then mouseMoved = Math.Abs(Cursor.Position.X - originalMouseOffset.X)
        End If
    End Sub
    Private Sub dgvGlo_MouseUp(sender As Object, e As MouseEventArgs) Handles dgvGlo.MouseUp
        If isFormMouseDown Then
            If originalMouseOffset.X <> -9999 Then
                ' Only a drag of more than 5 px horizontally is saved; smaller moves count as
                ' clicks.
                If mouseMoved > 5 Then
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    recordPos()
                End If
            End If
            isFormMouseDown = False
        End If
        ' Segment navigation needs the first column visible and a selected cell.
        If Not dgvGlo.Columns(0).Visible Or dgvGlo.CurrentCell Is Nothing Then Exit Sub
        Dim segId As String
        segId = dgvGlo.Rows.Item(dgvGlo.CurrentCell.RowIndex).Cells(dgvGlo.CurrentCell.ColumnIndex).Value.ToString
        segId = segId.Replace(w1310, "")
        ' The text must start with 1–9 and be at most four characters long; it is cut with
        ' truncateStr at "-", and only a positive wIntVal result triggers a jump.
        If "123456789".IndexOf(wMid(segId, 1, 1)) = -1 Or segId.Length > 4 Then Exit Sub
        truncateStr(segId, "-", 0, 0)
        Dim goToSegId As Integer = wIntVal(segId)
        If goToSegId > 0 Then Solnorix.gotoSegment(goToSegId)
    End Sub
    Private Sub QAform_GotFocus(sender As Object, e As System.EventArgs) Handles Me.GotFocus
        currentFormFocus = "QAform"
    End Sub
    Private Sub QAform_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Closing clears the focus marker and stores the final geometry.
        currentFormFocus = ""
        recordPos()
    End Sub
    Public Sub resizeQA()
        Dim i As Integer, n As Integer
        ' Restoring the saved flag lets resizeQA run inside qaFormPosition without ending that
        ' block early.
        Dim previousBlockEvents As Boolean = blockEvents
        blockEvents = True
        With dgvGlo
            .Columns(0).Width = reZoom(40)
            .Columns(1).Width = Me.Width - reZoom(59)
            .Width = reZoom(40) + .Columns(1).Width + 4
            ' n starts at the frame height and adds each row's height; a 39 px frame plus ten 22
            ' px rows gives 259, which lies above the 250 minimum, so the grid becomes 259+39+2 =
            ' 300 px tall.
            n = Me.Height - (Me.ClientSize.Height)
            For i = 0 To .Rows.Count - 1
                n = n + .Rows(i).Height
            Next i
            If n > screenMaxHeight Then n = screenMaxHeight
            If n < 250 Then n = 250
            .Height = n + (Me.Height - Me.ClientSize.Height) + 2
            .ScrollBars = ScrollBars.Vertical
            Me.BackColor = idleTabBackColor
            If Me.Text.IndexOf("report") > -1 Then
                Me.Height = .Height + (Me.Height - Me.ClientSize.Height) + 2
            End If
        End With
        blockEvents = previousBlockEvents
    End Sub
    Private Sub QAform_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Builds the controls only if they do not already exist.
        If Label1 Is Nothing Then InitializeComponent()
    End Sub
    Public Sub recordPos()
        If blockEvents Then Exit Sub
        Dim hereOffset As Integer = 0
        ' Non-report windows, or any window in autoMode 7, save only their position in slots
        ' 16–17; report windows save left, top, width and height in slots 8–11.
        If Me.Text.IndexOf("report") + 1 = 0 Or autoMode = 7 Then hereOffset = 8
        If hereOffset = 0 Then
            companionsPos(10 + hereOffset) = Me.Width
            companionsPos(11 + hereOffset) = Me.Height
        End If
        companionsPos(8 + hereOffset) = Me.Left
        companionsPos(9 + hereOffset) = Me.Top
    End Sub
    Private Sub QAform_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        qaFormPosition()
    End Sub
    Public Sub qaFormPosition()
        Dim previousBlockEvents As Boolean = blockEvents
        blockEvents = True
        If Me.Text.IndexOf("report") = -1 Or autoMode = 7 Then
            sanitizeSizes(companionsPos(16), companionsPos(17), companionsPos(18), companionsPos(19), "qaCompanion")
            Me.Left = companionsPos(16)
            Me.Top = companionsPos(17)
        Else
            ' A zero width and height mean no report geometry is stored yet, so one is built from
            ' the main window: 10 px in from its corner, 10 px narrower, 800 px tall.
            If companionsPos(10) = 0 And companionsPos(11) = 0 Then
                companionsPos(8) = Solnorix.Left + 10
                companionsPos(9) = Solnorix.Top + 10
                companionsPos(10) = Solnorix.Width - 10
                companionsPos(11) = 800
            End If
            sanitizeSizes(companionsPos(8), companionsPos(9), companionsPos(10), companionsPos(11), "qaCompanion")
            Me.Left = companionsPos(8)
            Me.Top = companionsPos(9)
            Me.Width = companionsPos(10)
            Me.Height = companionsPos(11)
            resizeQA()
        End If
        If Me.Text.IndexOf("report") > -1 Then
            ' A report window that would land over the main window's area, within 20 px of its top
            ' and left span, moves to the screen's top-left corner.
            If Me.Top > Solnorix.Top - 20 And _
                    Me.Left > Solnorix.Left - 20 And Me.Left < Solnorix.Left + Solnorix.Width - 20 Then
                Me.Top = 0
                Me.Left = 0
            End If
            Me.BringToFront()
        End If
        ' The flag is cleared for this one call so that recordPos saves the final position.
        blockEvents = False
        recordPos()
        blockEvents = previousBlockEvents
    End Sub
    Private Sub QAform_SizeChanged(sender As Object, e As System.EventArgs) Handles Me.SizeChanged
        If blockEvents Then Exit Sub
        recordPos()
        ' After a size change, only report windows that have rows are refitted.
        If dgvGlo.Rows.Count < 1 Or Me.Text.IndexOf("report") + 1 = 0 Then Exit Sub
        resizeQA()
    End Sub
    Private Sub dgvGlo_CellMouseEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvGlo.CellMouseEnter
        ' A hint opens only when the caption is empty, the row's second cell has a tag longer than
        ' three characters, and no hint is open yet.
        If dgvGlo.Rows(e.RowIndex).Cells(1).Tag Is Nothing Or _
                Me.Text <> "" Then Exit Sub
        Dim hintTxt As String = dgvGlo.Rows(e.RowIndex).Cells(1).Tag.ToString
        If hintTxt.Length <= 3 Or mouseEntered Then Exit Sub
        hintTxt = wReplace(hintTxt, ", ", w1310, 0, 0, 0)
        Dim hintForm As WfDialog = Solnorix.WfDialog
        hintForm.Show()
        ' The dialog is placed under the hovered row using the first row's height; for row 2 with
        ' 22 px rows it sits 3×22+5 = 71 px below the form's top.
        hintForm.Top = Me.Top + (e.RowIndex + 1) * dgvGlo.Rows(0).Height + 5
        hintForm.Left = Me.Left + 5
        ' All of the dialog's controls are hidden so only Label1 shows, and the window is then
        ' sized to the label plus its frame.
        For Each toBeHiddn As Control In hintForm.Controls
            toBeHiddn.Visible = False
        Next
        hintForm.Label1.Text = hintTxt.Trim
        hintForm.Label1.Top = 0
        hintForm.Label1.Left = 0
        hintForm.Label1.Font = uiSmallFont
        hintForm.Label1.AutoSize = True
        hintForm.Label1.Visible = True
        hintForm.ControlBox = False
        hintForm.Text = ""
        hintForm.Width = hintForm.Label1.Width + (hintForm.Width - hintForm.ClientSize.Width)
        hintForm.Height = hintForm.Label1.Height + (hintForm.Height - hintForm.ClientSize.Height)
        hintForm = Nothing
        mouseEntered = True
    End Sub
    Private Sub dgvGlo_CellMouseLeave(sender As Object, e As DataGridViewCellEventArgs) Handles dgvGlo.CellMouseLeave
        If Not mouseEntered Then Exit Sub
        ' Closes the dialog that CellMouseEnter opened and allows the next hint.
        closeForm(My.Forms.WfDialog)
        mouseEntered = False
    End Sub
    Private Sub QAform_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        If blockEvents Then Exit Sub
        If Me.Text.IndexOf("report") > -1 Then resizeQA()
    End Sub
#End Region
End Class
