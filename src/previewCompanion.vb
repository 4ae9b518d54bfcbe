''' <summary>
''' Segment preview, either docked under Solnorix or floating. Floating geometry lives in
''' companionsPos(12..15) as left, top, width and height.
''' </summary>
Public Class previewCompanion
    ''' <summary>
    ''' Non-client height (title bar plus borders), measured once on the first floating layout; for
    ''' example a 281 px form with a 250 px client area gives 31.
    ''' </summary>
    Private fullFormHeight As Integer = 0
    ''' <summary>
    ''' Cursor position minus form location at mouse-down, so the form keeps the same grab point
    ''' while dragged.
    ''' </summary>
    Dim mouseOffset As Point
    Dim originalMouseOffset As Point
    Dim isFormMouseDown As Boolean
    ''' <summary>
    ''' Largest horizontal distance in pixels the cursor has moved from the press point during the
    ''' current drag.
    ''' </summary>
    Dim mouseMoved As Integer

    Private Sub previewCompanion_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Dim myHandle As IntPtr

        InitializeComponent()

        ' The icon is taken from gloCompanion's icon handle rather than from resources.
        myHandle = gloCompanion.Icon.Handle
        Me.Icon = System.Drawing.Icon.FromHandle(myHandle)
    End Sub

    Public Sub resizePreviewCompanionBrowser(ByVal forceHeight As Integer, ByRef returnedHeight As Integer)
        Dim tTabsTop As Integer
        Dim tTabsLeft As Integer
        Dim tFrom As String

        ' blockEvents guards against re-entry while the setters below move and resize the form,
        ' and recordPos does not save geometry while it is set.
        If (blockEvents) Then
            Exit Sub
        End If
        blockEvents = True

        Me.ControlBox = False
        Me.Text = ""
        Me.BackColor = selectedTabBackColor

        If (previewFloat) Then
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.SizableToolWindow

            ' Both width and height at zero means no floating size has been saved yet, so a 600 x
            ' 250 default is used.
            If (companionsPos(14) = 0 And companionsPos(15) = 0) Then
                companionsPos(14) = 600
                companionsPos(15) = 250
            End If

            ' The saved floating geometry passes through sanitizeSizes before it is applied to the
            ' form.
            sanitizeSizes(companionsPos(12), companionsPos(13), companionsPos(14), companionsPos(15), "previewCompanion")

            Me.Left = companionsPos(12)
            Me.Top = companionsPos(13)
            Me.Width = companionsPos(14)
            ' A forceHeight of 10 or less keeps the current height, so callers pass 0 to relayout
            ' without resizing.
            If (forceHeight > 10) Then
                Me.Height = forceHeight
            End If

            If (fullFormHeight = 0) Then
                fullFormHeight = Me.Height - Me.ClientSize.Height
            End If
        Else
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
            ' The window is inset 8 px on each side, e.g. Solnorix at Left 100 and width 1200
            ' gives Left 108 and width 1184.
            Me.Left = (Solnorix.Left + 8)
            Me.Width = (Solnorix.Width - 16)

            ' When Solnorix is maximized, this window overlaps its bottom edge by its own height;
            ' otherwise it sits 16 px below it.
            If (Solnorix.WindowState = FormWindowState.Maximized) Then
                Me.Top = (Solnorix.Top + Solnorix.Height - Me.Height)
            Else
                Me.Top = (Solnorix.Top + Solnorix.Height + 16)
            End If

            If (forceHeight > 10) Then
                Me.Height = forceHeight
            End If
        End If

        WebBrowserPreview.ScrollBarsEnabled = False

        If (previewFloat) Then
            tTabsTop = 8
        Else
            tTabsTop = 0
        End If

        ' The browser fills the client area below tTabsTop, which is 8 px when floating and 0 when
        ' docked.
        WebBrowserPreview.Top = tTabsTop
        WebBrowserPreview.Left = tTabsLeft
        WebBrowserPreview.Width = Me.ClientSize.Width
        WebBrowserPreview.Height = Me.ClientSize.Height - tTabsTop

        ' The label's text names the mode a click on it switches to, not the current mode.
        If (previewFloat = False) Then
            tFrom = "Float (for large monitors)"
        Else
            tFrom = "Dock (for laptops / compact view)"
            Me.Width = companionsPos(14)
        End If

        setCtrl(Label1, 2, Me.ClientSize.Width - 22, 20, 20, " ", tFrom, -1)
        ' Right-aligns the toggle label 2 px from the client edge; for example, a 1184 px client
        ' and a 20 px label give Left 1162.
        Label1.Left = Me.ClientSize.Width - Label1.Width - 2
        Label1.BackColor = selectedTabBackColor
        Label1.BringToFront()


        If (previewFloat) Then
            recordPos()
        End If

        blockEvents = False

        ' returnedHeight is only measured when the caller passes a positive value; the calls in
        ' this class pass -1 and skip it.
        If (returnedHeight > 0) Then
            returnedHeight = getHTMLheight()
        End If
    End Sub

    Public Sub recordPos()
        If (previewFloat = True) And (blockEvents = False) Then
            companionsPos(12) = Me.Left
            companionsPos(13) = Me.Top
            companionsPos(14) = Me.Width
            companionsPos(15) = Me.Height
        End If
    End Sub

    Public Sub previewFormRefresh()
        Dim tErr As Integer

        ' companionIsRefreshing stops a nested refresh, since resizing the form below can raise
        ' events that would call back in.
        If (applicationIsClosing) Or (companionIsRefreshing) Then
            Exit Sub
        Else
            companionIsRefreshing = True
            blockEvents = False

            ' A layout pass runs first only when the browser is 370 wide and Label1 sits at Top
            ' 20.
            If ((WebBrowserPreview.Width = 370) And (Label1.Top = 20)) Then
                resizePreviewCompanionBrowser(0, -1)
            End If

            blockEvents = False

            Label1.BringToFront()

            ' Spaces next to tags become &nbsp; so the browser does not collapse them.
            previewHTML = wReplace(previewHTML, " <", "&nbsp;<")
            previewHTML = wReplace(previewHTML, "> ", ">&nbsp;")

            If (previewHTML Is Nothing) Or (previewHTML.Length < 1) Then
                previewHTML = "<html>" & bodyHTML & "Open a segment to display it as WYSIWYG.</body></html>"
            End If

            Try
                ' With no Document, or if writing throws, tErr stays 0 and the write is retried
                ' below outside the Try, so a second failure propagates to the caller.
                If (WebBrowserPreview.Document Is Nothing) = False Then
                    catTool.writeIntoWebBrowser(previewHTML, WebBrowserPreview)

                    tErr = 1
                    WebBrowserPreview.Visible = True
                End If
            Catch ex As Exception
                tErr = 0
            End Try

            If (tErr = 0) Then
                catTool.writeIntoWebBrowser(previewHTML, WebBrowserPreview)
                WebBrowserPreview.Visible = True
            End If

            ' tErr is reused here for the measured height; the form becomes that height plus 8,
            ' for example 151 gives 159, and the browser keeps its 8 px top offset.
            tErr = getHTMLheight()

            If Not (Me.Height = tErr + 8) Then
                Me.Height = tErr + 8
                WebBrowserPreview.Height = Me.ClientSize.Height - 8
            End If

            WebBrowserPreview.Visible = True

            companionIsRefreshing = False
            blockEvents = False
        End If
    End Sub

    ''' <summary>
    ''' Returns the non-client height plus the table height, e.g. 31 + 120 = 151. Script results of
    ''' 10 or less fall back to Solnorix's browser, e.g. (116 - 16) * 1.5 + 10 = 160.
    ''' </summary>
    Public Function getHTMLheight() As Integer
        Dim whBef As String
        Dim tTRHeight As Integer

        ' whichBrowser is a shared selector for myInvokeScript; it is switched to the preview for
        ' the script call and restored before the result is used.
        whBef = whichBrowser
        whichBrowser = "formPreview"

        tTRHeight = wIntVal(Solnorix.myInvokeScript("getTableHeight", True, ""))
        whichBrowser = whBef

        If (tTRHeight > 10) Then
            getHTMLheight = Me.Height - Me.ClientSize.Height + tTRHeight
        Else
            getHTMLheight = CInt((Solnorix.WebBrowserTarget.Height - 16) * 1.5) + 10
        End If
    End Function

    Private Sub previewCompanion_HandleDestroyed(sender As Object, e As System.EventArgs) Handles MyBase.HandleDestroyed
        ' When the window is torn down, focus tracking is cleared and the floating geometry is
        ' saved.
        If (blockEvents = False) Then
            currentFormFocus = ""
            If (previewFloat) Then
                recordPos()
            End If
        End If
    End Sub

    Private Sub previewCompanion_ResizeEnd(sender As Object, e As System.EventArgs) Handles MyBase.ResizeEnd
        ' Saves the user-resized geometry before the relayout reapplies it from companionsPos.
        recordPos()
        resizePreviewCompanionBrowser(0, -1)
    End Sub

    Private Sub WebBrowserGlo_GotFocus(sender As Object, e As System.EventArgs) Handles WebBrowserPreview.GotFocus
        currentFormFocus = "previewCompanion"
    End Sub

    Private Sub previewCompanion_GotFocus(sender As Object, e As System.EventArgs) Handles MyBase.GotFocus
        currentFormFocus = "previewCompanion"
    End Sub

    Private Sub previewCompanion_BackgroundImageLayoutChanged(sender As Object, e As System.EventArgs) Handles MyBase.BackgroundImageLayoutChanged
        previewFormRefresh()
    End Sub

    Private Sub Label1_Click(sender As Object, e As System.EventArgs) Handles Label1.Click
        blockEvents = False

        ' Toggles between docked and floating, relays out at the saved floating height, refits to
        ' the content, then hands focus back to Solnorix.
        previewFloat = Not previewFloat

        resizePreviewCompanionBrowser(companionsPos(15), -1)
        previewFormRefresh()
        recordPos()
        Solnorix.Select()
        Solnorix.setActiveControl(False)
    End Sub

    Private Sub Me_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        'sets offset point, that the relative mouse is, so we can then work out where to move the form
        Me.mouseOffset.X = Cursor.Position.X - Me.Location.X
        Me.mouseOffset.Y = Cursor.Position.Y - Me.Location.Y
        Me.originalMouseOffset = Cursor.Position
        Me.isFormMouseDown = True
    End Sub


    Private Sub Me_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If (Me.isFormMouseDown) Then
            Me.Left = Cursor.Position.X - Me.mouseOffset.X
            Me.Top = Cursor.Position.Y - Me.mouseOffset.Y

            ' Only horizontal travel counts towards mouseMoved, so a purely vertical drag does not
            ' reach the save threshold.
            If (Math.Abs(Cursor.Position.X - Me.originalMouseOffset.X) > mouseMoved) Then
                mouseMoved = Math.Abs(Cursor.Position.X - Me.originalMouseOffset.X)
            End If
        End If
    End Sub

    Private Sub Me_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If (Me.isFormMouseDown) Then
            ' The position is saved only after more than 5 px of horizontal movement; -9999 marks
            ' the press as handled until the next MouseDown resets originalMouseOffset.
            If (Not Me.originalMouseOffset.X = -9999) AndAlso (mouseMoved > 5) Then
                Me.originalMouseOffset.X = -9999
                mouseMoved = 0

                recordPos()
            End If

            Me.isFormMouseDown = False
        End If
    End Sub
End Class
