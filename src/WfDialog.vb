''' <summary>
''' A message and input dialog driven entirely by shared AppState fields: the caller sets the text,
''' title, button mode and captions, shows the form, then reads busformReturn (and inputBoxDefault
''' for input) once it closes. Load picks captions from msgBoxButtons, switches to input layout when
''' the title starts with "INPUT", and renders the text as HTML in the browser control or as plain
''' text in Label1. Each button handler sets its return code and clears the focus and input flags
''' before closing. Dragging the title label moves the borderless window.
''' </summary>
Public Class WfDialog
    Dim isMouseDown As Boolean
    Dim mouseOffset As Point
    Dim originalMouseOffset As Point
    ''' <summary>
    ''' Largest horizontal distance from originalMouseOffset.X seen during a drag; it is reset to
    ''' zero on mouse up.
    ''' </summary>
    Dim mouseMoved As Integer

    Private Sub WfDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim cancelText As String = ""
        Dim noText As String = ""
        Dim okText As String = ""
        Dim hasLocalText As Boolean

        ' Designer controls are created here only if they do not exist yet, so Load can run on an
        ' instance whose constructor skipped InitializeComponent.
        If Me.Label1 Is Nothing Then Me.InitializeComponent()

        ' Or evaluates all three searches. "<b" also matches "<br", "<body" and "<big", so any of
        ' those switches the text to HTML rendering.
        hasLocalText = AppState.msgBoxText.IndexOf("<p", 0, StringComparison.OrdinalIgnoreCase) > -1 Or AppState.msgBoxText.IndexOf("<li>", 0, StringComparison.OrdinalIgnoreCase) > -1 Or AppState.msgBoxText.IndexOf("<b", 0, StringComparison.OrdinalIgnoreCase) > -1

        If AppState.uiFont Is Nothing Then Call MachineTranslation.setFonts()

        ' For example, a 12 point uiFont gives uiRatio 1.2. uiFont is read only after setFonts has
        ' had the chance to create it.
        AppState.uiRatio = AppState.uiFont.Size / 10  ' to normalize buttons for different DPI. Set the default for "100%".

        Call AppState.resetControls(Me, True)

        Me.BackColor = AppState.dialogSecondBackColor
        ' This stays the result if the window closes without a button handler running, since
        ' Closing does not change it.
        AppState.busformReturn = 1  ' default is 1: Ok

        'having no case would normally mean that AppState.msgBoxButtons = 0 already.  
        If AppState.msgBoxButtons = 0 Then
            'Ok
            okText = "&OK"
        End If
        ' Only modes 0, 1, 3 and 4 set captions. Any other value leaves all three empty unless the
        ' custom captions below apply.
        If AppState.msgBoxButtons = 1 Then
            okText = "&OK"
            cancelText = "&Cancel"
        End If
        If AppState.msgBoxButtons = 3 Then
            okText = "&Yes"
            noText = "&No"
            cancelText = "&Cancel"
        End If
        If AppState.msgBoxButtons = 4 Then
            okText = "&Yes"
            noText = "&No"
        End If

        ' A custom caption must be at least two characters long. A one-character value is ignored.
        If AppState.yesButton.Length > 1 Then
            okText = AppState.yesButton
        End If
        If AppState.noButton.Length > 1 Then
            noText = AppState.noButton
        End If


        ' The test is true only when the title begins with "INPUT". Input mode forces OK/Cancel,
        ' discarding any yesButton caption set just above, and rewrites msgBoxTitle through wMid
        ' from position 6.
        If AppState.msgBoxTitle.IndexOf("INPUT") + 1 = 1 Then
            'this is a text box
            okText = "&OK"
            cancelText = "&Cancel"
            AppState.msgBoxTitle = AppState.wMid(AppState.msgBoxTitle, 6, -1)
            AppState.isInputBox = True
            Me.Height = AppState.reZoom(162)
        Else
            AppState.isInputBox = False
        End If

        ' The captions are final here. noText is free to be reused afterwards.
        Call AppState.myMessageBox(Me, Label1, ButtonOK, ButtonNO, ButtonCancel, okText, noText, cancelText, False, True)

        'configure title
        With LabelTitle
            .Top = 0
            .AutoSize = False
            .Width = Me.ClientSize.Width + 4
            .Height = AppState.reZoom(25)
            .Font = New Font(AppState.gridFontName, AppState.uiFont.Size, FontStyle.Bold)
            .Text = " " & AppState.msgBoxTitle
            .BackColor = AppState.idleTabBackColor
            .ForeColor = AppState.UItextColor
            .Visible = True
        End With

        If hasLocalText Then
            'use webbrowser to show html text
            Label1.Visible = False  ' hide label
            With WebBrowserRich
                .Top = LabelTitle.Height
                .Left = 0
                If AppState.isInputBox Then
                    ' In input mode the browser is narrowed so it does not cover the right-hand
                    ' button column placed below.
                    .Width = Me.ClientSize.Width - ButtonCancel.Width - AppState.reZoom(20)
                Else
                    .Width = Me.ClientSize.Width
                End If
                .Height = Me.ClientSize.Height - (LabelTitle.Height + AppState.reZoom(42))
                .Font = AppState.uiFont
                .Visible = True
            End With
            ' noText now holds the opening body tag. Example: a 12 point uiFont gives font-size
            ' 15px.
            noText = "<body style=""zoom: 100%; background-color:" & AppState.htmlColor(AppState.dialogSecondBackColor) & "; color:" & AppState.htmlColor(AppState.UItextColor)
            noText = noText & "; font-size:" & CStr(AppState.uiFont.Size * 1.25) & "px; font-family:'Segoe UI','Geneva','Arial','Helvetica','Tahoma','Verdana','sans-serif';"">"

            Call MachineTranslation.listReplaceSpecial(AppState.msgBoxText, "~:<br>,§:<span style=""font-familyï'Courier New'µ'Monaco';font-weightïbold;color:darkblue;""><big>,£:</big></span>,ù:&nbsp;, " & " " & ":&nbsp;", 0)
            If AppState.currentTheme = 1 Then AppState.msgBoxText = AppState.wReplace(AppState.msgBoxText, "darkblue", "azure", 0, 0, 0) ' make it more visible in AZURE theme

            ' msgBoxText is overwritten with the full HTML document, so the shared text no longer
            ' holds the caller's original string after display.
            AppState.msgBoxText = AppState.htmlHeader & "</head>" & noText & AppState.msgBoxText & "</body></html>"
            Call catTool.writeIntoWebBrowser(AppState.msgBoxText, WebBrowserRich)
            WebBrowserRich.Visible = True
        Else
            WebBrowserRich.Visible = False
            With Label1
                .Left = AppState.reZoom(6)
                .Top = LabelTitle.Height + 6
                ' Text longer than 120 characters switches to the smaller UI font so it fits the
                ' fixed label area.
                If AppState.msgBoxText.Length > 120 Then
                    .Font = AppState.uiSmallFont
                Else
                    .Font = AppState.uiFont
                End If

                .BackColor = AppState.dialogSecondBackColor
                .ForeColor = AppState.UItextColor
                .Visible = True
            End With
        End If

        If AppState.isInputBox Then
            ' TextBox1 sits near the bottom of the client area and is seeded with inputBoxDefault,
            ' which OK later overwrites with the typed text.
            Call AppState.setCtrl(TextBox1, Me.ClientSize.Height - AppState.reZoom(34), AppState.reZoom(10), Me.ClientSize.Width - AppState.reZoom(20), AppState.reZoom(19), AppState.inputBoxDefault, "", -1)
            ' The buttons stack vertically at the right edge: Cancel first, with OK below it at
            ' the same Left.
            ButtonCancel.Top = LabelTitle.Height + AppState.reZoom(10)
            ButtonOK.Top = ButtonCancel.Top + ButtonCancel.Height + AppState.reZoom(10)
            ButtonCancel.Left = Me.ClientSize.Width - ButtonCancel.Width - AppState.reZoom(10)
            ButtonOK.Left = ButtonCancel.Left
            Label1.AutoSize = False
            ButtonCancel.Visible = True
            ButtonOK.Visible = True
        Else
            TextBox1.Visible = False
        End If

        ' A positive edIdx adds the skip checkbox. Its state is stored into userEducation(edIdx)
        ' when OK is released.
        If AppState.edIdx > 0 Then
            Call AppState.setCtrl(CheckBox1, ButtonOK.Top + AppState.reZoom(6), AppState.reZoom(10), AppState.reZoom(120), AppState.reZoom(19), "Skip next time", "", -1)
            CheckBox1.BringToFront()
        End If

        ' The mode is reset so the next caller gets OK-only unless it sets msgBoxButtons again.
        AppState.msgBoxButtons = 0 'buttons were configured

        ' Buttons are raised in this order, so Cancel ends up on top where they overlap.
        If ButtonOK.Visible Then ButtonOK.BringToFront()
        If ButtonNO.Visible Then ButtonNO.BringToFront()
        If ButtonCancel.Visible Then ButtonCancel.BringToFront()

        If ButtonOK.Visible Then Me.ActiveControl = ButtonOK

    End Sub

    Private Sub ButtonNO_Click(sender As Object, e As EventArgs) Handles ButtonNO.Click
        ' 7 is the No result. inputBoxDefault is left untouched here.
        AppState.busformReturn = 7  ' No
        AppState.isInputBox = False
        AppState.currentFormFocus = ""
        Me.Close()
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        AppState.busformReturn = 2    ' Cancel
        If AppState.isInputBox Then
            ' Cancel empties inputBoxDefault so the caller sees no input.
            AppState.inputBoxDefault = ""
            AppState.isInputBox = False
        End If
        AppState.currentFormFocus = ""
        Me.Close()
    End Sub

    Private Sub LabelTitle_MouseUp(sender As Object, e As MouseEventArgs) Handles LabelTitle.MouseUp
        isMouseDown = False
        ' -9999 marks that there is no drag origin.
        originalMouseOffset.X = -9999
        mouseMoved = 0
    End Sub

    Private Sub LabelTitle_MouseDown(sender As Object, e As MouseEventArgs) Handles LabelTitle.MouseDown
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            mouseOffset.X = Cursor.Position.X - Me.Location.X
            mouseOffset.Y = Cursor.Position.Y - Me.Location.Y
            isMouseDown = True
        End If
        ' This recomputes the flag for every press, so a non-left press ends any drag.
        isMouseDown = (e.Button = System.Windows.Forms.MouseButtons.Left)
    End Sub

    Private Sub LabelTitle_MouseMove(sender As Object, e As MouseEventArgs) Handles LabelTitle.MouseMove
        Dim lastMouseMoved As Integer
        If isMouseDown Then
            Me.Left = Cursor.Position.X - mouseOffset.X
            Me.Top = Cursor.Position.Y - mouseOffset.Y
            ' Only horizontal movement is measured. mouseMoved keeps the maximum, not the last
            ' value.
            lastMouseMoved = Math.Abs(Cursor.Position.X - originalMouseOffset.X)
            If lastMouseMoved > mouseMoved Then mouseMoved = lastMouseMoved
        End If
    End Sub

    Private Sub WfDialog_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' While doNotCloseForm is set, every close attempt is cancelled. Shown clears the flag
        ' each time the form appears.
        If AppState.doNotCloseForm = True Then
            e.Cancel = True
            Exit Sub
        End If
        AppState.isInputBox = False
        AppState.currentFormFocus = ""
    End Sub

    Private Sub WfDialog_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        ' The focus handlers mark the dialog as active. Every closing path resets currentFormFocus
        ' to an empty string.
        AppState.currentFormFocus = "wfDialog"
    End Sub

    Private Sub WfDialog_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        AppState.currentFormFocus = "wfDialog"
        AppState.doNotCloseForm = False
        Me.BringToFront()  ' to prevent not being on top of File Explorer or Spreadsheet
        Me.Activate()  ' to prevent losing focus when selecting a checkbox
    End Sub

    Private Sub ButtonOK_GotFocus(sender As Object, e As EventArgs) Handles ButtonOK.GotFocus
        AppState.currentFormFocus = "wfDialog"
    End Sub

    Private Sub TextBox1_GotFocus(sender As Object, e As EventArgs) Handles TextBox1.GotFocus
        AppState.currentFormFocus = "wfDialog"
    End Sub

    Private Sub ButtonCancel_GotFocus(sender As Object, e As EventArgs) Handles ButtonCancel.GotFocus
        AppState.currentFormFocus = "wfDialog"
    End Sub

    Private Sub ButtonNO_GotFocus(sender As Object, e As EventArgs) Handles ButtonNO.GotFocus
        AppState.currentFormFocus = "wfDialog"
    End Sub

    ''' <summary>
    ''' OK is handled on MouseUp rather than Click so the pressed mouse button is known, which lets
    ''' right-click return a distinct code.
    ''' </summary>
    Private Sub ButtonOK_MouseUp(sender As Object, e As MouseEventArgs) Handles ButtonOK.MouseUp
        ' The checkbox is honoured only if it is visible and still carries its "Skip" caption.
        If AppState.edIdx > 0 And CheckBox1.Text.IndexOf("Skip") > -1 And CheckBox1.Visible Then
            If CheckBox1.Checked = True Then
                AppState.userEducation(AppState.edIdx) = 1
            Else
                AppState.userEducation(AppState.edIdx) = 0
            End If
        End If
        ' Yes is detected from the caption text, so a custom yesButton caption without "yes"
        ' returns 1 rather than 6.
        If ButtonOK.Text.IndexOf("yes", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            AppState.busformReturn = 6 ' yes
        Else
            AppState.busformReturn = 1  ' Ok
        End If
        If AppState.isInputBox Then
            AppState.inputBoxDefault = TextBox1.Text
            AppState.isInputBox = False
        End If
        AppState.isInputBox = False
        AppState.currentFormFocus = ""
        ' The right-click code replaces 1 or 6 only after the typed text has already been saved to
        ' inputBoxDefault.
        If e.Button = MouseButtons.Right Then
            AppState.busformReturn = -16  ' special case: right-click on the button
        End If
        Me.Close()
    End Sub

End Class
