' A modal message and input dialog driven entirely by shared variables: the caller sets the text,
' title, button set, optional button captions and input default before showing it, and Load builds
' the layout from them. Text containing HTML-like tags is rendered in a web browser control, and
' anything else goes in a plain label. Each button handler writes a numeric result to
' busformReturn, updates inputBoxDefault for input boxes, and closes the form. The title label
' doubles as a drag handle, and the focus handlers keep currentFormFocus naming this dialog while
' it is active.
Imports System.ComponentModel

Public Class WfDialog
    Private isMouseDown As Boolean
    Private mouseOffset As Point
    Private originalMouseOffset As Point
    Private mouseMoved As Integer

    Private Sub WfDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Label1 Is Nothing Then
            Call InitializeComponent()
        End If
        Dim noButtonTxt As String = ""
        Dim cancelButtonTxt As String = ""
        Dim okButtonTxt As String = ""
        ' Case-insensitive substring checks, so "<br>" or "<body" also count through the "<b"
        ' test, while text such as "a < b" with a space does not.
        Dim isRtfContent As Boolean = (msgBoxText.IndexOf("<p", 0, StringComparison.OrdinalIgnoreCase) > -1) Or (msgBoxText.IndexOf("<li>", 0, StringComparison.OrdinalIgnoreCase) > -1) Or (msgBoxText.IndexOf("<b", 0, StringComparison.OrdinalIgnoreCase) > -1)

        If uiFont Is Nothing Then
            Call setFonts()
        End If
        uiRatio = uiFont.Size / 10
        Call resetControls(Me, True)
        Me.BackColor = dialogSecondBackColor
        ' Default result is 1 (OK), so closing without a button click still leaves a defined
        ' value.
        busformReturn = 1
        ' Values 0, 1, 3 and 4 choose the button set; any other value leaves every caption empty
        ' unless yesButton or noButton supplies one.
        If msgBoxButtons = 0 Then ' msgOK
            okButtonTxt = "&OK"
        End If
        If msgBoxButtons = 1 Then ' msgOKCancel
            okButtonTxt = "&OK"
            cancelButtonTxt = "&Cancel"
        End If
        If msgBoxButtons = 3 Then ' msgYesNoCancel
            okButtonTxt = "&Yes"
            noButtonTxt = "&No"
            cancelButtonTxt = "&Cancel"
        End If
        If msgBoxButtons = 4 Then ' msgYesNo
            okButtonTxt = "&Yes"
            noButtonTxt = "&No"
        End If
        ' Custom captions apply only when longer than one character, so a one-letter override is
        ' ignored.
        If yesButton.Length > 1 Then okButtonTxt = yesButton
        If noButton.Length > 1 Then noButtonTxt = noButton
        ' True only when the title starts with "INPUT"; that prefix forces OK/Cancel whatever
        ' msgBoxButtons says and is cut from the displayed title.
        If (msgBoxTitle.IndexOf("INPUT") + 1) = 1 Then
            okButtonTxt = "&OK"
            cancelButtonTxt = "&Cancel"
            msgBoxTitle = wMid(msgBoxTitle, 6, -1)
            isInputBox = True
            Me.Height = reZoom(162)
        Else
            isInputBox = False
        End If

        Call myMessageBox(Me, Label1, ButtonOK, ButtonNO, ButtonCancel, okButtonTxt, noButtonTxt, cancelButtonTxt, False, True)

        With LabelTitle
            .Top = 0
            .AutoSize = False
            .Width = Me.ClientSize.Width + 4
            .Height = reZoom(25)
            .Font = New Font(gridFontName, uiFont.Size, FontStyle.Bold)
            .Text = " " & msgBoxTitle
            .BackColor = idleTabBackColor
            .ForeColor = UItextColor
            .Visible = True
        End With

        If isRtfContent Then

            Label1.Visible = False
            With WebBrowserRich
                .Top = LabelTitle.Height
                .Left = 0
                If isInputBox Then
                    .Width = Me.ClientSize.Width - ButtonCancel.Width - reZoom(20)
                Else
                    .Width = Me.ClientSize.Width
                End If
                .Height = Me.ClientSize.Height - (LabelTitle.Height + reZoom(42))
                .Font = uiFont
                .Visible = True
            End With
            ' noButtonTxt is no longer needed as a caption here and is reused to build the opening
            ' body tag. With a 10-point uiFont the font size becomes 12.5px.
            noButtonTxt = "<body style=""zoom: 100%; background-color:" & htmlColor(dialogSecondBackColor) & "; color:" & htmlColor(UItextColor)
            noButtonTxt = noButtonTxt & "; font-size:" & uiFont.Size * 1.25 & "px; font-family:'Segoe UI','Geneva','Arial','Helvetica','Tahoma','Verdana','sans-serif';"">"
            Call listReplaceSpecial(msgBoxText, "~:<br>,§:<span style=""font-familyï'Courier New'µ'Monaco';font-weightïbold;color:darkblue;""><big>,£:</big></span>,ù:&nbsp;,  :&nbsp;", 0)
            ' The darkblue style inserted by the replacement above is swapped for azure when
            ' currentTheme is 1.
            If currentTheme = 1 Then
                msgBoxText = wReplace(msgBoxText, "darkblue", "azure", 0, 0, 0)
            End If
            msgBoxText = htmlHeader & "</head>" & noButtonTxt & msgBoxText & "</body></html>"
            Call writeIntoWebBrowser(msgBoxText, WebBrowserRich)
            WebBrowserRich.Visible = True
        Else
            WebBrowserRich.Visible = False
            With Label1
                .Left = reZoom(6)
                .Top = LabelTitle.Height + 6
                ' Messages over 120 characters switch to the smaller UI font so they fit the fixed
                ' label area.
                If msgBoxText.Length > 120 Then
                    .Font = uiSmallFont
                Else
                    .Font = uiFont
                End If
                .BackColor = dialogSecondBackColor
                .ForeColor = UItextColor
                .Visible = True
            End With
        End If
        If isInputBox Then
            ' The text box sits near the bottom edge, and Cancel is stacked above OK on the
            ' right-hand side.
            Call setCtrl(TextBox1, Me.ClientSize.Height - reZoom(34), reZoom(10), Me.ClientSize.Width - reZoom(20), reZoom(19), inputBoxDefault, "", -1)
            ButtonCancel.Top = LabelTitle.Height + (reZoom(10))
            ButtonOK.Top = ButtonCancel.Top + ButtonCancel.Height + (reZoom(10))
            ButtonCancel.Left = Me.ClientSize.Width - ButtonCancel.Width - reZoom(10)
            ButtonOK.Left = ButtonCancel.Left
            Label1.AutoSize = False
            ButtonCancel.Visible = True
            ButtonOK.Visible = True
        Else
            TextBox1.Visible = False
        End If

        If edIdx > 0 Then
            ' Shown only when edIdx is positive, placed just below the top of ButtonOK;
            ' ButtonOK_Click reads it back into userEducation.
            Call setCtrl(CheckBox1, ButtonOK.Top + reZoom(6), reZoom(10), reZoom(120), reZoom(19), "Skip next time", "", -1)
            CheckBox1.BringToFront()
        End If

        ' Reset after use, so a later caller that does not set msgBoxButtons gets the OK-only
        ' layout.
        msgBoxButtons = 0
        If ButtonOK.Visible Then
            ButtonOK.BringToFront()
        End If
        If ButtonNO.Visible Then
            ButtonNO.BringToFront()
        End If
        If ButtonCancel.Visible Then
            ButtonCancel.BringToFront()
        End If

        If ButtonOK.Visible Then Me.ActiveControl = ButtonOK

    End Sub
    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click

        ' All three conditions are evaluated because And does not short-circuit. The checkbox
        ' state is stored only if it still carries the "Skip" caption and is visible.
        If edIdx > 0 And CheckBox1.Text.IndexOf("Skip") > -1 And CheckBox1.Visible Then
            If CheckBox1.Checked Then
                userEducation(edIdx) = 1
            Else
                userEducation(edIdx) = 0 ' >> the reverse: 1 is off and 0 is on
            End If
        End If
        ' The result follows the caption, so a custom caption such as "Yes, delete" returns 6
        ' while "Proceed" returns 1. These match the standard message-box codes (OK 1, Cancel 2,
        ' Yes 6, No 7).
        If ButtonOK.Text.IndexOf("yes", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            busformReturn = 6
        Else
            busformReturn = 1
        End If

        If isInputBox Then
            ' The typed text is handed back through the same variable that supplied the default.
            inputBoxDefault = TextBox1.Text
            isInputBox = False
        End If

        isInputBox = False
        currentFormFocus = ""
        Me.Close()

    End Sub
    Private Sub ButtonNO_Click(sender As Object, e As EventArgs) Handles ButtonNO.Click

        busformReturn = 7

        isInputBox = False
        currentFormFocus = ""
        Me.Close()

    End Sub
    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click

        busformReturn = 2
        If isInputBox Then
            ' Cancel blanks the input, so callers see an empty string alongside result 2.
            inputBoxDefault = ""
            isInputBox = False
        End If
        currentFormFocus = ""
        Me.Close()

    End Sub
    Private Sub LabelTitle_MouseUp(sender As Object, e As MouseEventArgs) Handles LabelTitle.MouseUp
        isMouseDown = False
        ' -9999 and 0 reset the drag bookkeeping that MouseMove compares against.
        originalMouseOffset.X = -9999
        mouseMoved = 0
    End Sub
    Private Sub LabelTitle_MouseDown(sender As Object, e As MouseEventArgs) Handles LabelTitle.MouseDown
        If e.Button = MouseButtons.Left Then
            ' Stores the cursor's offset from the form's corner so MouseMove can keep the same
            ' grip point while dragging.
            mouseOffset.X = Cursor.Position.X - Me.Location.X
            mouseOffset.Y = Cursor.Position.Y - Me.Location.Y
            isMouseDown = True

        End If
        isMouseDown = (e.Button = MouseButtons.Left)
    End Sub
    Private Sub LabelTitle_MouseMove(sender As Object, e As MouseEventArgs) Handles LabelTitle.MouseMove
        ' used to MOVE the form
        If isMouseDown Then
            Me.Left = Cursor.Position.X - mouseOffset.X
            Me.Top = Cursor.Position.Y - mouseOffset.Y
            ' mouseMoved only grows during a drag, holding the largest horizontal distance from
            ' originalMouseOffset.X.
            If Math.Abs(Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then
                mouseMoved = Math.Abs(Cursor.Position.X - originalMouseOffset.X)
            End If
        End If
    End Sub
    Private Sub WfDialog_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' While doNotCloseForm is True, every close request, including the button handlers'
        ' Me.Close, is cancelled.
        If doNotCloseForm = True Then
            e.Cancel = True
        Else
            isInputBox = False
            currentFormFocus = ""
        End If
    End Sub
    Private Sub WfDialog_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        currentFormFocus = "wfDialog"
    End Sub
    Private Sub WfDialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        currentFormFocus = "wfDialog"
        ' Cleared once the form is visible, so a flag left set from earlier cannot block the
        ' buttons from closing this dialog.
        doNotCloseForm = False
        Me.BringToFront()
        Me.Activate()
    End Sub
    ''' <summary>
    ''' Every focus handler marks this dialog as current; each button handler and Closing clear the
    ''' marker on exit.
    ''' </summary>
    Private Sub ButtonOK_GotFocus(sender As Object, e As EventArgs) Handles ButtonOK.GotFocus
        currentFormFocus = "wfDialog"
    End Sub
    Private Sub TextBox1_GotFocus(sender As Object, e As EventArgs) Handles TextBox1.GotFocus
        currentFormFocus = "wfDialog"
    End Sub
    Private Sub ButtonCancel_GotFocus(sender As Object, e As EventArgs) Handles ButtonCancel.GotFocus
        currentFormFocus = "wfDialog"
    End Sub
    Private Sub ButtonNO_GotFocus(sender As Object, e As EventArgs) Handles ButtonNO.GotFocus
        currentFormFocus = "wfDialog"
    End Sub
End Class
