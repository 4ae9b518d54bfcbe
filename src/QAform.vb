' Shows a grid of QA entries that can act either as a report form (its title contains "report") or
' as a companion form, and it persists its placement in the shared companionsPos array. Dragging
' on the grid moves the whole form while column 0 is hidden; otherwise, releasing the mouse on a
' cell that holds a segment number jumps there through Solnorix.gotoSegment. The shared
' blockEvents flag is raised around programmatic moves and resizes so that recordPos and the
' resize handlers do not run mid-layout. Hovering a cell whose Tag carries text shows that text in
' WfDialog until the pointer leaves.
Imports System.ComponentModel

Public Class QAform
    ''' <summary>
    ''' Cursor position minus form location at press time, so the form keeps the same grip point
    ''' while dragged.
    ''' </summary>
    Dim mouseOffset As Point
    ''' <summary>
    ''' Screen cursor at press time; its X is set to -9999 once a drag's position has been recorded.
    ''' </summary>
    Dim originalMouseOffset As Point
    Dim isFormMouseDown As Boolean
    ''' <summary>
    ''' Largest horizontal distance from the press point during a drag, so moving away and back
    ''' still counts as a move.
    ''' </summary>
    Dim mouseMoved As Integer
    ''' <summary>
    ''' 0 or 1 to remember whether the hand cursor is already set, so the cursor is only reassigned
    ''' when the zone changes.
    ''' </summary>
    Dim cursorType As Integer
    Dim mouseEntered As Boolean

    ''' <summary>
    ''' Dragging only starts while column 0 is hidden; with it visible, a click is used for
    ''' navigation in MouseUp instead.
    ''' </summary>
    Private Sub dgvGlo_MouseDown(sender As Object, e As MouseEventArgs) Handles dgvGlo.MouseDown
        If dgvGlo.Columns(0).Visible = False Then
            mouseOffset.X = Cursor.Position.X - Me.Location.X
            mouseOffset.Y = Cursor.Position.Y - Me.Location.Y
            originalMouseOffset = Cursor.Position
            isFormMouseDown = True
        End If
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

        If isFormMouseDown = True Then
            Me.Left = Cursor.Position.X - mouseOffset.X
            Me.Top = Cursor.Position.Y - mouseOffset.Y
            If Math.Abs(Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then
                mouseMoved = Math.Abs(Cursor.Position.X - originalMouseOffset.X)
            End If
        End If
    End Sub

    Private Sub dgvGlo_MouseUp(sender As Object, e As MouseEventArgs) Handles dgvGlo.MouseUp
        If isFormMouseDown Then
            ' A drag of 5 pixels or less horizontally counts as a click and does not store the
            ' position.
            If originalMouseOffset.X <> -9999 AndAlso mouseMoved > 5 Then
                originalMouseOffset.X = -9999
                mouseMoved = 0
                recordPos()
            End If
            isFormMouseDown = False
        End If

        If dgvGlo.Columns(0).Visible = True And Not dgvGlo.CurrentCell Is Nothing Then
            Dim value As String = dgvGlo.Rows(dgvGlo.CurrentCell.RowIndex).Cells(dgvGlo.CurrentCell.ColumnIndex).Value.ToString.Replace(w1310, "")
            ' Continues only when the first character taken by wMid is one of 1 to 9 and the text
            ' is at most four characters long.
            If Not ("123456789".IndexOf(wMid(value, 1, 1)) = -1 Or value.Length > 4) Then
                MachineTranslation.truncateStr(value, "-", 0, 0)
                Dim result As Integer = wIntVal(value)
                ' A non-positive result is ignored, so the current segment stays unchanged.
                If result > 0 Then
                    Solnorix.gotoSegment(result)
                End If
            End If
        End If
    End Sub

    Private Sub QAform_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        currentFormFocus = "QAform"
    End Sub

    Private Sub QAform_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        currentFormFocus = ""
        recordPos()
    End Sub

    ''' <summary>
    ''' Raises blockEvents during layout so the SizeChanged handler does not re-enter recordPos or
    ''' resizeQA, then restores the caller's value.
    ''' </summary>
    Sub resizeQA()

        Dim oldBlockEvents As Boolean = blockEvents
        blockEvents = True

        With dgvGlo
            .Columns(0).Width = reZoom(40)
            .Columns(1).Width = Me.Width - reZoom(59)
            .Width = reZoom(40) + .Columns(1).Width + 4

            ' h starts at the border height, adds every row's height and is clamped to
            ' 250..screenMaxHeight; e.g. a border of 39 and ten 22-pixel rows give 259, so the
            ' grid becomes 259+39+2 = 300.
            Dim h As Integer = Me.Height - Me.ClientSize.Height 'extra height for form border

            Dim i As Integer
            For i = 0 To .Rows.Count - 1
                h += .Rows(i).Height
            Next

            If h > screenMaxHeight Then
                h = screenMaxHeight
            End If
            If h < 250 Then
                h = 250
            End If
            .Height = h + (Me.Height - Me.ClientSize.Height) + 2
            .ScrollBars = ScrollBars.Vertical
            Me.BackColor = idleTabBackColor
            ' Only the report form is resized to fit the grid; the companion keeps its own height.
            If Me.Text.IndexOf("report") > -1 Then 'qachecks
                Me.Height = .Height + (Me.Height - Me.ClientSize.Height) + 2
            End If
        End With

        blockEvents = oldBlockEvents
    End Sub

    Private Sub QAform_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Label1 Is Nothing Then
            InitializeComponent()
        End If
        'position set with qaFormPosition( )
    End Sub

    Sub recordPos()
        If blockEvents = True Then
            Exit Sub
        End If
        Dim n As Integer = 0
        ' IndexOf + 1 = 0 means the title lacks "report"; then n = 8 stores only Left and Top, in
        ' slots 16 and 17, while report mode stores Left, Top, Width and Height in slots 8 to 11.
        If Me.Text.IndexOf("report") + 1 = 0 Or autoMode = 7 Then
            n = 8
        Else
            companionsPos(10 + n) = Me.Width
            companionsPos(11 + n) = Me.Height
        End If
        companionsPos(8 + n) = Me.Left
        companionsPos(9 + n) = Me.Top
    End Sub

    Private Sub QAform_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        qaFormPosition()
    End Sub

    Sub qaFormPosition()

        Dim oldBlockEvents As Boolean = blockEvents
        blockEvents = True

        'use companionPos values (8-11) if exist otherwise solnorix settings
        If Me.Text.IndexOf("report") = -1 Or autoMode = 7 Then
            ' The companion form reads only its position from slots 16 and 17; its size is not
            ' restored.
            sanitizeSizes(companionsPos(16), companionsPos(17), companionsPos(18), companionsPos(19), "qaCompanion")
            Me.Left = companionsPos(16)
            Me.Top = companionsPos(17)
        Else
            ' Width and height both 0 means nothing was stored yet, so defaults are placed 10 px
            ' inside Solnorix with a height of 800.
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

        ' A report form whose top-left lies within 20 pixels around or inside Solnorix's top-left
        ' region is moved to the screen origin.
        If Me.Text.IndexOf("report") > -1 Then
            If Me.Top > Solnorix.Top - 20 And
                Me.Left > Solnorix.Left - 20 And
                Me.Left < Solnorix.Left + Solnorix.Width - 20 Then
                Me.Top = 0
                Me.Left = 0
            End If
            Me.BringToFront()
        End If

        ' blockEvents is forced off so recordPos stores the final placement, then the caller's
        ' value is restored.
        blockEvents = False
        recordPos()
        blockEvents = oldBlockEvents
    End Sub

    Private Sub QAform_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        If blockEvents = True Then
            Exit Sub
        End If

        recordPos()

        ' Position is always recorded, but the grid is only refitted for a report form that has
        ' rows.
        If Me.dgvGlo.Rows.Count < 1 Or Me.Text.IndexOf("report") + 1 = 0 Then
            Exit Sub
        End If

        resizeQA()
    End Sub

    Private Sub dgvGlo_CellMouseEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvGlo.CellMouseEnter
        ' Hover text only appears when the form title is empty and column 1 of the row carries a
        ' Tag.
        If dgvGlo.Rows(e.RowIndex).Cells(1).Tag IsNot Nothing And Me.Text = "" Then
            Dim info As String = dgvGlo.Rows(e.RowIndex).Cells(1).Tag.ToString()
            ' mouseEntered keeps the dialog from being rebuilt on every cell entered until a leave
            ' closes it.
            If info.Length > 3 And mouseEntered = False Then
                info = wReplace(info, ", ", w1310, 0, 0, 0)
                With WfDialog
                    .Show()
                    ' The dialog sits just under the hovered row, e.g. row 2 with 22-pixel rows
                    ' gives Me.Top + 3*22 + 5 = Me.Top + 71.
                    .Top = Me.Top + ((e.RowIndex + 1) * dgvGlo.Rows(0).Height) + 5
                    .Left = Me.Left + 5

                    Dim c As Control
                    For Each c In .Controls
                        c.Visible = False
                    Next

                    .Label1.Text = info.Trim
                    .Label1.Top = 0
                    .Label1.Left = 0
                    .Label1.Font = uiSmallFont
                    .Label1.AutoSize = True
                    .Label1.Visible = True

                    .ControlBox = False
                    .Text = ""
                    ' Sizes the dialog to the auto-sized label plus the dialog's border thickness.
                    .Width = .Label1.Width + (.Width - .ClientSize.Width)
                    .Height = .Label1.Height + (.Height - .ClientSize.Height)
                End With
                mouseEntered = True
            End If
        End If
    End Sub

    Private Sub dgvGlo_CellMouseLeave(sender As Object, e As DataGridViewCellEventArgs) Handles dgvGlo.CellMouseLeave
        If mouseEntered = True Then
            MachineTranslation.closeForm(WfDialog)
            mouseEntered = False
        End If
    End Sub

    ''' <summary>
    ''' The report form refits its grid once the user finishes a resize.
    ''' </summary>
    Private Sub QAform_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd
        If blockEvents = True Then
            Exit Sub
        End If
        If Me.Text.IndexOf("report") > -1 Then
            resizeQA()
        End If
    End Sub
End Class
