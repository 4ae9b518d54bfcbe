''' <summary>
''' Shows glossary terms found for the opened segment as an HTML table in a borderless, draggable
''' companion window. The window's left, top, width and height live in the shared companionsPos
''' array at indices 4 to 7, and recordPos copies them back after every move or resize unless
''' blockEvents is set. gloCompanionShown restores that geometry, rebuilds the table through
''' gloFormRefresh and then sizes the browser. Mouse handlers let the user drag the form by its
''' body, since it has no title bar.
''' </summary>
Public Class gloCompanion
    Private mouseOffset As Point
    Private originalMouseOffset As Point
    Private isFormMouseDown As Boolean
    Private mouseMoved As Integer

    Public Sub resizegloCompanionBrowser()
        WebBrowserGlo.Width = Me.ClientSize.Width
        ' Eight pixels are left free because gloFormRefresh places the browser at Top 8, which
        ' leaves a strip for dragging.
        WebBrowserGlo.Height = Me.ClientSize.Height - 8
        recordPos()
    End Sub
    Public Sub gloCompanionShown()
        If applicationIsClosing = True Then Exit Sub
        ' blockEvents makes recordPos and other handlers exit while Left, Top, Width and Height
        ' are set one by one, so half-applied geometry is not saved.
        blockEvents = True

        ' A zero width and height means no saved size. The top is then set to the middle of
        ' Solnorix, e.g. Top 100 and Height 600 give 400.
        If companionsPos(6) = 0 And companionsPos(7) = 0 Then
            companionsPos(5) = CInt(Solnorix.Top + Solnorix.Height / 2)  ' middle or Solnorix
        End If

        sanitizeSizes(companionsPos(4), companionsPos(5), companionsPos(6), companionsPos(7), "gloCompanion")
        Me.Left = companionsPos(4)
        Me.Top = companionsPos(5)
        Me.Width = companionsPos(6)
        Me.Height = companionsPos(7)

        gloFormRefresh()
        recordPos()
        resizegloCompanionBrowser()
        blockEvents = False
    End Sub
    Private Sub gloCompanion_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        gloCompanionShown()
        ' doNotCloseForm is cleared only after the first show has finished.
        doNotCloseForm = False
    End Sub
    Public Sub recordPos()
        If blockEvents = True Then Exit Sub
        companionsPos(4) = Me.Left
        companionsPos(5) = Me.Top
        companionsPos(6) = Me.Width
        companionsPos(7) = Me.Height
    End Sub
    Public Sub gloFormRefresh()
        Dim i, iPos, fontStyle As Integer
        Dim myString As String = ""
        Dim alternateline As String = ""

        ' Guard against re-entry, since writing into the browser can raise events that call back
        ' into this refresh.
        If companionIsRefreshing = True Then Exit Sub
        companionIsRefreshing = True

        ' At most 100 entries are read, and the loop stops at the first one that is too short or
        ' has no w07 after index 2.
        For i = 0 To 99
            If foundEntries(i).Length > 3 Then
                iPos = foundEntries(i).IndexOf(w07, 2) + 1 ' the + 1 is important, as IndexOf returns the position number with base 0
            Else
                iPos = 0
            End If
            If iPos > 0 Then
                alternateline = wMid(foundEntries(i), iPos + 1, -1)
                zg = (alternateline + w09 + w09).Split(CChar(cTab))
                ' An entry starting with "1" picks the {hColor1} highlight placeholder, any other
                ' the {hColor0} one.
                If foundEntries(i).IndexOf("1") = 0 Then fontStyle = 1 Else fontStyle = 0
                zg(0) = "<span id=""wf"" style=""background-color: {hColor" & fontStyle & "};"">" & System.Net.WebUtility.HtmlEncode(zg(0))

                ' Only splits that give both a source and a target part become rows, and
                ' htmlDocTable is written once, before the first row.
                If zg.Length > 1 Then
                    myString &= If(myString = "", htmlDocTable, "") & "<tr><td style=""padding: 2px; color:black; background-color:" & htmlColor(editorSourceColorBack) & ";"">" & zg(0) & "</span></td>"
                    myString = myString & "<td style=""padding: 2px; color:black; background-color:" & htmlColor(editorTarget100ColorBack) & ";"">" & System.Net.WebUtility.HtmlEncode(zg(1)) & "</td></tr>"
                End If
            Else
                Exit For
            End If
        Next

        ' When no entry was processed, alternateline is still empty, so a message row takes the
        ' place of the term table.
        If alternateline.Length < 4 Then
            If Solnorix.WebBrowserTarget.Visible = False Then
                alternateline = "No opened segment. If a segment is opened, terms recognized from glossaries are displayed here."
            Else
                alternateline = "Sorry, no terms recognized from active glossaries."
                ' The long message with the shrug is shown eight times; from the ninth time
                ' companionRec stops it and only the shrug appears.
                If companionRec < 8 Then
                    companionRec += 1
                    alternateline &= "<br><br>¯\_(ツ)_/¯"
                Else
                    alternateline = "¯\_(ツ)_/¯"
                End If
            End If
            myString = htmlDocTable & "<tr><td>" & alternateline & "</td></tr>"
        End If
        myString &= "</table></body></html>"

        catTool.writeIntoWebBrowser(myString, WebBrowserGlo)

        Me.ControlBox = False
        Me.Text = ""
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.WebBrowserGlo.Width = Me.ClientSize.Width
        Me.BackColor = SelectedTabBackColor
        Me.WebBrowserGlo.Top = 8
        Me.WebBrowserGlo.Visible = True
        companionIsRefreshing = False
    End Sub
    Private Sub gloCompanion_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        currentFormFocus = ""
        recordPos()
    End Sub
    Private Sub gloCompanion_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        resizegloCompanionBrowser()
    End Sub
    Private Sub gloCompanion_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If blockEvents = True Then Exit Sub
        currentFormFocus = ""
    End Sub
    Private Sub WebBrowserGlo_GotFocus(sender As Object, e As EventArgs) Handles WebBrowserGlo.GotFocus
        currentFormFocus = "gloCompanion"
    End Sub
    Private Sub gloCompanion_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        currentFormFocus = "gloCompanion"
    End Sub
    Private Sub WebBrowserGlo_LocationChanged(sender As Object, e As EventArgs) Handles WebBrowserGlo.LocationChanged
        If blockEvents = True Then Exit Sub
        recordPos()
    End Sub
    Private Sub gloCompanion_BackgroundImageLayoutChanged(sender As Object, e As EventArgs) Handles Me.BackgroundImageLayoutChanged
        ' A change of background image layout runs the whole show routine again, restoring the
        ' geometry and rebuilding the table.
        gloCompanionShown()
    End Sub
    Private Sub gloCompanion_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If isFormMouseDown = False Then Exit Sub

        ' -9999 marks a drag whose end has already been recorded, so a later MouseUp does not save
        ' the position again.
        If originalMouseOffset.X <> -9999 Then
            ' Only horizontal travel is counted, so a drag of more than 5 pixels left or right
            ' counts as a move, e.g. from X 200 to 207.
            If mouseMoved > 5 Then    ' only record if the form has been repositioned
                originalMouseOffset.X = -9999
                mouseMoved = 0
                recordPos()
            End If
        End If
        isFormMouseDown = False
    End Sub
    Private Sub gloCompanion_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If isFormMouseDown = False Then Exit Sub
        ' Subtracting the offset taken at MouseDown keeps the grabbed point under the cursor, so
        ' the form does not jump to the cursor.
        Me.Left = Cursor.Position.X - mouseOffset.X
        Me.Top = Cursor.Position.Y - mouseOffset.Y
        If Math.Abs(Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then mouseMoved = Math.Abs(Cursor.Position.X - originalMouseOffset.X)
    End Sub
    Private Sub gloCompanion_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        ' Both Cursor.Position and Location are screen coordinates, so the offset is the cursor's
        ' distance from the form's top-left corner.
        mouseOffset.X = Cursor.Position.X - Me.Location.X
        mouseOffset.Y = Cursor.Position.Y - Me.Location.Y
        originalMouseOffset = Cursor.Position
        isFormMouseDown = True
    End Sub
    Private Sub gloCompanion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' InitializeComponent is called here only if the browser control has not been created yet.
        If WebBrowserGlo Is Nothing Then InitializeComponent()
    End Sub
End Class
