' Wires keyboard and mouse handling for a results grid and for embedded web browsers. The grid's
' text editing control gets a KeyPress handler that rejects every character except the one held in
' w03, then shows a read-only notice in the status bar. createWebBrowserHandlers attaches handlers
' either to a browser whose name contains "arget" plus the two WYSIWYG browsers, or to a source
' browser. The isHandlerTarget and isHandlerSource flags keep each group from being attached
' twice. removeWebBrowserHandlers detaches the groups and clears those flags, so it should follow
' createWebBrowserHandlers before the handlers are attached again.
Imports System.ComponentModel

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Dim visibleTabX As String = ""
    Private isFormMouseDown As Boolean = False
    ''' <summary>
    ''' Because this is declared WithEvents, cellKeyPress_keypress, through its Handles clause, also
    ''' runs for KeyPress on any control assigned to this field.
    ''' </summary>
    Private WithEvents cellKeyPress As DataGridViewTextBoxEditingControl

    Dim needSegmentRepair As String = ""

    Public Sub New()
    End Sub

    Private Sub dgv_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles ResultsGrid.EditingControlShowing

        ' CType throws InvalidCastException if the column's editor is not a text box editing
        ' control, for example a combo box column.
        Dim editingControl As DataGridViewTextBoxEditingControl = CType(e.Control, DataGridViewTextBoxEditingControl)

        ' The first EditingControlShowing attaches the KeyPress handler. Later showings remove and
        ' reattach it, so it stays attached exactly once. isCellEditing records whether the handler
        ' has been attached, not whether a cell is being edited.
        If Not isCellEditing Then
            AddHandler editingControl.KeyPress, AddressOf cellKeyPress_keypress
            isCellEditing = True
        Else
            RemoveHandler editingControl.KeyPress, AddressOf cellKeyPress_keypress
            AddHandler editingControl.KeyPress, AddressOf cellKeyPress_keypress
        End If


    End Sub

    ''' <summary>
    ''' Runs on every character typed while a grid cell is in edit mode.
    ''' </summary>
    Public Sub cellKeyPress_keypress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles cellKeyPress.KeyPress
        ' Setting e.Handled below stops the character from reaching the cell, so only the w03
        ' character passes through.
        If e.KeyChar <> w03 Then 'Block the user from typing inside the cell. User should type inside the grid edit box only.
            ToolStripStatusLabel1.Text = "This text is read-only. You can only use " + ctrlKey + "+C (Copy)."
            ' A new Font is built only when the label is not already bold in uiFont's name and
            ' size, so repeated blocked keys do not allocate a font each time.
            If Not ToolStripStatusLabel1.Font.Bold OrElse ToolStripStatusLabel1.Font.Name <> uiFont.Name OrElse ToolStripStatusLabel1.Font.Size <> uiFont.Size Then ToolStripStatusLabel1.Font = New Font(uiFont.Name, uiFont.Size, FontStyle.Bold)
            ' Theme value 1 gets red text; every other theme value gets yellow.
            If currentTheme = 1 Then
                ToolStripStatusLabel1.ForeColor = Color.Red
            Else
                ToolStripStatusLabel1.ForeColor = Color.Yellow
            End If
            e.Handled = True
        End If
    End Sub

    Public Sub createWebBrowserHandlers(theBrowser As WebBrowser)
        Try
            ' IndexOf is case-sensitive, so a name such as WebBrowserTarget matches. Any browser
            ' whose name lacks "arget" is handled as the source browser.
            If theBrowser.Name.IndexOf("arget") > -1 Then
                If Not isHandlerTarget Then
                    isHandlerTarget = True
                    AddHandler theBrowser.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                    ' The flag is already set at this point, so document handlers skipped because
                    ' Document is Nothing are not attached by a later call until the flag is
                    ' cleared.
                    If theBrowser.Document IsNot Nothing Then
                        AddHandler theBrowser.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
                        AddHandler theBrowser.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp
                        AddHandler theBrowser.Document.Body.DragOver, AddressOf WebBrowserTarget_Drag
                    ElseIf isDebugger Then
                        Debugger.Break()
                    End If
                    ' The WYSIWYG browsers reuse the Target handlers. Their Document is not
                    ' checked, so if it is Nothing the exception jumps to the Catch and skips the
                    ' remaining AddHandler lines.
                    AddHandler WebSrcWYSIWYG.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                    AddHandler WebTrgWYSIWYG.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                    AddHandler WebSrcWYSIWYG.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp
                    AddHandler WebTrgWYSIWYG.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp
                    AddHandler WebSrcWYSIWYG.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
                    AddHandler WebTrgWYSIWYG.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
                End If
            ElseIf Not isHandlerSource Then
                isHandlerSource = True
                AddHandler theBrowser.PreviewKeyDown, AddressOf WebBrowserSource_PreviewKeyDown
                If theBrowser.Document IsNot Nothing Then
                    AddHandler theBrowser.Document.MouseUp, AddressOf WebBrowserSource_MouseUp
                    AddHandler theBrowser.Document.Body.KeyUp, AddressOf WebBrowserSource_KeyUp
                ElseIf isDebugger Then
                    Debugger.Break()
                End If
            End If
        Catch ex As Exception
            ' Errors appear only when isDebugger is set; otherwise the failure passes silently and
            ' the flags keep whatever value they reached.
            If isDebugger Then
                WfMessageBox("Error in createWebBrowserHandlers", 0, "+Tools")
            End If
        End Try
    End Sub

    Public Sub removeWebBrowserHandlers()
        Try
            ' Detaching happens only when the document exists and the flag is set. The flag is
            ' cleared first, so a later createWebBrowserHandlers call can attach the handlers
            ' again.
            If WebBrowserTarget.Document IsNot Nothing And isHandlerTarget Then
                isHandlerTarget = False
                RemoveHandler WebBrowserTarget.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                RemoveHandler WebBrowserTarget.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
                RemoveHandler WebBrowserTarget.Document.Body.DragOver, AddressOf WebBrowserTarget_Drag
                RemoveHandler WebBrowserTarget.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp
                RemoveHandler WebSrcWYSIWYG.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                RemoveHandler WebTrgWYSIWYG.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                RemoveHandler WebSrcWYSIWYG.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp
                RemoveHandler WebTrgWYSIWYG.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp
                RemoveHandler WebSrcWYSIWYG.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
                RemoveHandler WebTrgWYSIWYG.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
            End If
            ' This block mirrors the source-side attach and removes the same three handlers.
            If WebBrowserSource.Document IsNot Nothing And isHandlerSource Then
                isHandlerSource = False
                RemoveHandler WebBrowserSource.PreviewKeyDown, AddressOf WebBrowserSource_PreviewKeyDown
                RemoveHandler WebBrowserSource.Document.MouseUp, AddressOf WebBrowserSource_MouseUp
                RemoveHandler WebBrowserSource.Document.Body.KeyUp, AddressOf WebBrowserSource_KeyUp
            End If
        Catch ex As Exception
            If isDebugger Then
                WfMessageBox("Error in removeWebBrowserHandlers", 0, "+Tools")
            End If
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private mouseCursorOffset As Integer
    Private eKeycode As Integer
    Private eShift As Boolean
    Private eControl As Boolean
    Private eAlt As Boolean
    Private oldTopOfCursor As Integer
    Private needToSaveUndos As Boolean
    Private originalMouseOffset As Point
    Private mouseOffset As Point
    Private isCursorMouseDown As Boolean
    Private scrollButton As Boolean
    Private previewReminder As Boolean
    Dim lastTabIdx As Integer
    Private dgvMouseY As Integer
    ''' <summary>
    ''' Set by the first EditingControlShowing, so it records that the KeyPress handler has been
    ''' attached.
    ''' </summary>
    Private isCellEditing As Boolean
    Private wasKeyProcessed As Boolean
    Private DGV2isFront As Boolean
    Private mouseOffPre As Point
    Private isDragging As Boolean

    ''' <summary>
    ''' On key release, clears the three key-tracking flags so the next key press in the source
    ''' browser starts with no earlier processing recorded.
    ''' </summary>
    Private Sub WebBrowserSource_KeyUp(sender As Object, e As HtmlElementEventArgs)
        isPreviewKeyDown = False
        isProcessCmdKey = False
        wasKeyProcessed = False
    End Sub

End Class
