''' <summary>
''' Hosts a browser control that shows the current segment as rendered HTML, either docked under the
''' Solnorix form or floating as its own tool window, with previewFloat choosing the mode.
''' resizePreviewCompanionBrowser sets position and border, and previewFormRefresh writes
''' previewHTML into the browser and then sizes the form to the content height that getHTMLheight
''' reports. The floating window's left, top, width and height are kept in companionsPos(12) to
''' companionsPos(15). recordPos saves them there and resizePreviewCompanionBrowser reads them back.
''' Clicking Label1 toggles between the two modes. The shared blockEvents and companionIsRefreshing
''' flags stop the resize and refresh work from re-entering itself while it changes the form's size.
''' </summary>
Public Class previewCompanion
    Dim fullFormHeight As Integer = 0

    Private Sub previewCompanion_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        InitializeComponent()
        Me.Icon = System.Drawing.Icon.FromHandle(gloCompanion.Icon.Handle)
    End Sub
    Public Sub resizePreviewCompanionBrowser(ByVal forceHeight As Integer, ByRef returnedHeight As Integer)
        ' Setting size and border below raises resize events, so blockEvents is held True until
        ' the layout is done and nested calls return at once.
        If blockEvents Then Exit Sub
        blockEvents = True
        Me.ControlBox = False
        Me.Text = ""
        Me.BackColor = selectedTabBackColor
        If previewFloat Then
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
            ' When nothing has been saved yet, the floating window defaults to a width of 600 and
            ' a height of 250.
            If companionsPos(14) = 0 Then companionsPos(14) = 600
            If companionsPos(15) = 0 Then companionsPos(15) = 250
            sanitizeSizes(companionsPos(12), companionsPos(13), companionsPos(14), companionsPos(15), "previewCompanion")
            Me.Left = companionsPos(12)
            Me.Top = companionsPos(13)
            Me.Width = companionsPos(14)
            ' A forceHeight of 10 or less keeps the current height. Callers such as ResizeEnd pass
            ' 0.
            If forceHeight > 10 Then Me.Height = forceHeight
            ' This is recorded only once: the form's non-client height, its title bar plus
            ' borders.
            If fullFormHeight = 0 Then fullFormHeight = Me.Height - Me.ClientSize.Height
        Else
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
            ' Docked mode places the form 8 pixels inside each side of Solnorix. For example, a
            ' Solnorix width of 1000 gives a width of 984.
            Me.Left = Solnorix.Left + 8
            Me.Width = Solnorix.Width - 16
            ' When Solnorix is maximized there is no room below it, so the preview overlaps its
            ' bottom edge. Otherwise it sits 16 pixels under Solnorix.
            If Solnorix.WindowState = FormWindowState.Maximized Then
                Me.Top = Solnorix.Top + Solnorix.Height - Me.Height
            Else
                Me.Top = Solnorix.Top + Solnorix.Height + 16
            End If
            If forceHeight > 10 Then Me.Height = forceHeight
        End If
        WebBrowserPreview.ScrollBarsEnabled = False
        Dim browserTop As Integer
        If previewFloat Then
            browserTop = 8
        Else
            browserTop = 0
        End If
        WebBrowserPreview.Top = browserTop
        WebBrowserPreview.Left = 0
        WebBrowserPreview.Width = Me.ClientSize.Width
        WebBrowserPreview.Height = Me.ClientSize.Height - browserTop
        Dim txt As String
        ' The label names the mode that a click will switch to, not the current mode.
        If Not previewFloat Then
            txt = "Float (for large monitors)"
        Else
            txt = "Dock (for laptops / compact view)"
            Me.Width = companionsPos(14)
        End If
        setCtrl(Label1, 2, Me.ClientSize.Width - 22, 20, 20, " ", txt, -1)
        ' The label is right-aligned, 2 pixels from the client edge, and brought to the front so
        ' it stays above the browser.
        Label1.Left = Me.ClientSize.Width - Label1.Width - 2
        Label1.BackColor = selectedTabBackColor
        Label1.BringToFront()

        If previewFloat Then recordPos()
        blockEvents = False
        ' Callers in this class pass -1, so the content height is only measured and returned when
        ' a positive value comes in.
        If returnedHeight > 0 Then returnedHeight = getHTMLheight()

    End Sub

    Sub recordPos()
        'Record its coordinates if we need to
        If previewFloat = False Or blockEvents Then Exit Sub
        companionsPos(12) = Me.Left
        companionsPos(13) = Me.Top
        companionsPos(14) = Me.Width
        companionsPos(15) = Me.Height
    End Sub

    Sub previewFormRefresh()

        ' companionIsRefreshing guards against re-entry, because the height change below can
        ' trigger events that call back into this method.
        If applicationIsClosing Or companionIsRefreshing Then Exit Sub
        companionIsRefreshing = True
        blockEvents = False
        Dim scrollHeight As Integer
        ' A browser width of 370 together with a label top of 20 means no layout has been applied
        ' yet, so it is applied here first.
        If WebBrowserPreview.Width = 370 And Label1.Top = 20 Then resizePreviewCompanionBrowser(0, -1)
        blockEvents = False
        Label1.BringToFront()
        ' Spaces next to tags become &nbsp;, so they are not collapsed when the HTML is rendered.
        previewHTML = wReplace(previewHTML, " <", "&nbsp;<", 0, 0, 0)
        previewHTML = wReplace(previewHTML, "> ", ">&nbsp;", 0, 0, 0)
        ' Empty content is replaced by a placeholder page built from bodyHTML.
        If previewHTML Is Nothing OrElse previewHTML.Length < 1 Then previewHTML = "<html>" & bodyHTML & "Open a segment to display it as WYSIWYG.</body></html>"
        Try
            If WebBrowserPreview.Document IsNot Nothing Then
                writeIntoWebBrowser(previewHTML, WebBrowserPreview)
                scrollHeight = 1
                WebBrowserPreview.Visible = True
            End If
        Catch ex As Exception
            scrollHeight = 0
        End Try
        ' scrollHeight is still 0 if the browser had no document or the write threw, so the write
        ' is tried once more outside the Try.
        If scrollHeight = 0 Then
            writeIntoWebBrowser(previewHTML, WebBrowserPreview)
            WebBrowserPreview.Visible = True
        End If
        scrollHeight = getHTMLheight()

        ' The form is sized to the content plus 8, and the browser fills the client area minus 8
        ' pixels.
        If Me.Height <> scrollHeight + 8 Then
            Me.Height = scrollHeight + 8
            WebBrowserPreview.Height = Me.ClientSize.Height - 8
        End If

        WebBrowserPreview.Visible = True
        companionIsRefreshing = False
        blockEvents = False

    End Sub
    Function getHTMLheight() As Integer
        Dim scrollHeight As String, returnedHTML As Integer

        ' myInvokeScript works on whichever browser whichBrowser names, so that value is switched
        ' to this form only for the call and then restored.
        Dim priorBrowser As String = whichBrowser
        whichBrowser = "formPreview"
        scrollHeight = Solnorix.myInvokeScript("getTableHeight", True, "")
        returnedHTML = wIntVal(scrollHeight)
        whichBrowser = priorBrowser

        'take form header's height into account
        If returnedHTML > 10 Then
            ' Non-client height plus content height gives the full form height. For example, a
            ' 300-pixel form with a 270-pixel client area and a table 150 high returns 180.
            Return Me.Height - ClientSize.Height + returnedHTML
        Else
            ' The fallback is derived from the Solnorix target browser. For example, a height of
            ' 216 gives (200 × 1.5) + 10 = 310.
            Return CInt((Solnorix.WebBrowserTarget.Height - 16) * 1.5) + 10
        End If

    End Function
    Private Sub previewCompanion_HandleDestroyed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.HandleDestroyed
        If blockEvents Then Exit Sub
        currentFormFocus = ""
        If previewFloat Then recordPos()
    End Sub
    Private Sub previewCompanion_ResizeEnd(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        recordPos()
        ' The geometry is saved first, then the layout is re-applied with forceHeight 0 so the
        ' height the user dragged to is kept.
        resizePreviewCompanionBrowser(0, -1)
    End Sub

    Private Sub WebBrowserGlo_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles WebBrowserPreview.GotFocus
        currentFormFocus = "previewCompanion"
    End Sub

    Private Sub previewCompanion_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles Me.GotFocus
        currentFormFocus = "previewCompanion"
    End Sub

    Private Sub previewCompanion_BackgroundImageLayoutChanged(sender As Object, e As EventArgs) Handles Me.BackgroundImageLayoutChanged
        previewFormRefresh()
    End Sub


    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click
        blockEvents = False
        previewFloat = Not previewFloat
        ' After toggling the mode, the layout is applied using the saved floating height. The
        ' refresh then resizes the form to its content, and focus returns to Solnorix.
        resizePreviewCompanionBrowser(companionsPos(15), -1)
        previewFormRefresh()
        recordPos()
        Solnorix.Select()
        Solnorix.setActiveControl(False)

    End Sub

    Private mouseOffset As Point
    Private originalMouseOffset As Point
    Private isFormMouseDown As Boolean
    Private mouseMoved As Integer
    Private Sub Me_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown

        ' The offset between the cursor and the form's corner keeps the grab point under the
        ' cursor while dragging.
        mouseOffset.X = Windows.Forms.Cursor.Position.X - Me.Location.X
        mouseOffset.Y = Windows.Forms.Cursor.Position.Y - Me.Location.Y
        originalMouseOffset = Windows.Forms.Cursor.Position
        isFormMouseDown = True

    End Sub
    Private Sub Me_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove

        If isFormMouseDown Then
            Me.Left = Windows.Forms.Cursor.Position.X - mouseOffset.X
            Me.Top = Windows.Forms.Cursor.Position.Y - mouseOffset.Y
            ' mouseMoved keeps the largest horizontal distance from the press point. Vertical
            ' movement does not count.
            If Math.Abs(Windows.Forms.Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then mouseMoved = Math.Abs(Windows.Forms.Cursor.Position.X - originalMouseOffset.X)
        End If

    End Sub

    Private Sub Me_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If isFormMouseDown Then

            If originalMouseOffset.X <> -9999 Then
                ' Only a drag of more than 5 pixels is saved. For example, pressing at X=500 and
                ' releasing at 508 saves, while 503 does not. The -9999 marker stops a second save
                ' until the next MouseDown sets a new press point.
                If mouseMoved > 5 Then
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    recordPos() 'save the new position
                End If
            End If

            isFormMouseDown = False
        End If
    End Sub

End Class
