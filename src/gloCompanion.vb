' Shows the glossary terms recognized for the open segment as an HTML table inside a web browser
' that fills the captionless, sizable form. The form's position and size live in the shared
' companionsPos slots 4 to 7. gloCompanionShown applies those bounds under blockEvents and then
' rebuilds the table through gloFormRefresh. Dragging the form's exposed top strip moves it, and
' the position is saved only after a horizontal drag of more than 5 pixels.
Imports System.ComponentModel

Public Class gloCompanion
    '---------- Move form without border
    Dim mouseOffset As Point, originalMouseOffset As Point
    Dim isFormMouseDown As Boolean
    Dim mouseMoved As Integer
    '----------

    Public Sub resizegloCompanionBrowser()
        WebBrowserGlo.Width = ClientSize.Width
        ' The 8 pixels match the browser's Top of 8 set in gloFormRefresh, so the browser's bottom
        ' edge meets the client area's bottom edge.
        WebBrowserGlo.Height = ClientSize.Height - 8
        recordPos()
    End Sub

    Public Sub gloCompanionShown()
        If applicationIsClosing Then Exit Sub
        ' While blockEvents is True, recordPos exits at once, so the bound assignments and the
        ' recordPos calls below leave companionsPos unchanged.
        blockEvents = True

        ' Width and height both zero means no size was ever saved, so the panel starts halfway
        ' down the Solnorix window, e.g. Top 100 and Height 600 give 400.
        If companionsPos(6) = 0 And companionsPos(7) = 0 Then
            companionsPos(5) = Solnorix.Top + (Solnorix.Height / 2)
        End If

        sanitizeSizes(companionsPos(4), companionsPos(5), companionsPos(6), companionsPos(7), "gloCompanion")

        Left = companionsPos(4)
        Top = companionsPos(5)
        Width = companionsPos(6)
        Height = companionsPos(7)

        gloFormRefresh()
        recordPos()
        resizegloCompanionBrowser()

        blockEvents = False
    End Sub

    Private Sub gloCompanion_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        gloCompanionShown()
        doNotCloseForm = False
    End Sub

    Public Sub recordPos()
        ' This keeps companionsPos from being overwritten while gloCompanionShown is applying the
        ' saved bounds.
        If blockEvents Then Exit Sub

        companionsPos(4) = Left
        companionsPos(5) = Top
        companionsPos(6) = Width
        companionsPos(7) = Height
    End Sub

    Public Sub gloFormRefresh()
        ' The flag stops a nested refresh, which the window-property changes near the end could
        ' otherwise start.
        If companionIsRefreshing Then Exit Sub
        companionIsRefreshing = True

        Dim termFnd As String = "", tagV As String = ""
        Dim n As Integer, p As Integer, q As Integer
        ' The loop reads at most 100 entries. It stops at the first entry that is 3 characters or
        ' shorter, or in which w07 is not found from index 2.
        For n = 0 To 99
            If foundEntries(n).Length > 3 Then
                ' IndexOf returns -1 on a miss, so p becomes 0 and the loop ends. A hit at index
                ' 10 gives p = 11.
                p = foundEntries(n).IndexOf(w07, 2) + 1
            Else
                p = 0
            End If
            If p <= 0 Then
                Exit For
            Else
                tagV = wMid(foundEntries(n), p + 1, -1)
                zg = (tagV & w09 & w09).Split(cTab)
                ' An entry whose first character is "1" gets the hColor1 name in its style, and
                ' any other entry gets hColor0.
                If foundEntries(n).IndexOf("1") = 0 Then q = 1 Else q = 0
                zg(0) = "<span id=""wf"" style=""background-color: {hColor" & q & "};"">" & zg(0)
                If zg.Length > 1 Then
                    ' htmlDocTable is prefixed only before the first row. The span opened in the
                    ' first piece is closed after it, inside the source-colored cell.
                    termFnd = If(termFnd = "", htmlDocTable, termFnd) & "<tr><td style=""padding: 2px; " &
                        "color:black; background-color:" & htmlColor(editorSourceColorBack) & ";"">" &
                        zg(0) & "</span></td>"
                    termFnd = termFnd & "<td style=""padding: 2px; " &
                        "color:black; background-color:" & htmlColor(editorTarget100ColorBack) & ";"">" &
                        zg(1) & "</td></tr>"
                End If

            End If
        Next
        ' tagV still holds the text of the last entry read, so a value under 4 characters means no
        ' usable term. Any rows already built are then replaced by a single message row.
        If tagV.Length < 4 Then
            If Not Solnorix.WebBrowserTarget.Visible Then
                tagV = "No opened segment. If a segment is opened, terms recognized from glossaries are displayed here."
            Else
                tagV = "Sorry, no terms recognized from active glossaries."
                ' companionRec is not reset here. The first 8 empty refreshes while a segment is
                ' open show the message plus the shrug, and from the 9th on only the shrug
                ' appears.
                If companionRec < 8 Then
                    companionRec += 1
                    tagV &= "<br><br>¯\_(ツ)_/¯"
                Else
                    tagV = "¯\_(ツ)_/¯"
                End If
            End If
            termFnd = htmlDocTable & "<tr><td>" & tagV & "</td></tr>"
        End If
        termFnd &= "</table></body></html>"
        writeIntoWebBrowser(termFnd, Me.WebBrowserGlo)

        ControlBox = False
        Text = ""
        FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
        MinimizeBox = False
        MaximizeBox = False
        WebBrowserGlo.Width = Me.ClientSize.Width
        BackColor = selectedTabBackColor
        ' The offset leaves an 8-pixel strip of the form itself uncovered, and that strip is what
        ' receives the form's mouse handlers.
        WebBrowserGlo.Top = 8
        WebBrowserGlo.Visible = True
        companionIsRefreshing = False
    End Sub
    Private Sub gloCompanion_HandleDestroyed(sender As Object, e As EventArgs) Handles MyBase.HandleDestroyed
        currentFormFocus = ""
        recordPos()
    End Sub

    Private Sub gloCompanion_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd
        resizegloCompanionBrowser()
    End Sub

    Private Sub gloCompanion_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        If blockEvents Then Exit Sub
        currentFormFocus = ""
    End Sub

    Private Sub WebBrowserGlo_GotFocus(sender As Object, e As EventArgs) Handles WebBrowserGlo.GotFocus
        currentFormFocus = "gloCompanion"
    End Sub

    Private Sub gloCompanion_GotFocus(sender As Object, e As EventArgs) Handles MyBase.GotFocus
        currentFormFocus = "gloCompanion"
    End Sub

    Private Sub WebBrowserGlo_LocationChanged(sender As Object, e As EventArgs) Handles WebBrowserGlo.LocationChanged
        If Not blockEvents Then
            recordPos()
        End If
    End Sub

    ''' <summary>
    ''' Any change of BackgroundImageLayout re-applies the saved bounds and rebuilds the list.
    ''' </summary>
    Private Sub gloCompanion_BackgroundImageLayoutChanged(sender As Object, e As EventArgs) Handles MyBase.BackgroundImageLayoutChanged
        gloCompanionShown()
    End Sub
    '---------- Move form without border
    Private Sub gloCompanion_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If isFormMouseDown Then
            ' -9999 marks a press whose drag has already been recorded. MouseDown replaces it on
            ' the next press.
            If originalMouseOffset.X <> -9999 Then

                ' mouseMoved tracks only horizontal distance from the press point. A 3-pixel or
                ' purely vertical drag moves the form without saving it.
                If mouseMoved > 5 Then
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    recordPos()
                End If
            End If

            isFormMouseDown = False
        End If
    End Sub

    Private Sub gloCompanion_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If isFormMouseDown Then
            ' The offset keeps the cursor fixed relative to the form. A press at (500,300) on a
            ' form at (450,280) gives (50,20), so a cursor at (600,320) puts the form at
            ' (550,300).
            Left = Windows.Forms.Cursor.Position.X - mouseOffset.X
            Top = Windows.Forms.Cursor.Position.Y - mouseOffset.Y
            Dim n As Integer = (Windows.Forms.Cursor.Position.X - originalMouseOffset.X)
            If Math.Abs(n) > mouseMoved Then mouseMoved = Math.Abs(n)
        End If
    End Sub

    Private Sub gloCompanion_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        mouseOffset.X = Windows.Forms.Cursor.Position.X - Me.Location.X
        mouseOffset.Y = Windows.Forms.Cursor.Position.Y - Me.Location.Y
        originalMouseOffset = Windows.Forms.Cursor.Position

        isFormMouseDown = True
    End Sub

    Private Sub gloCompanion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' InitializeComponent runs here only when the browser control was never created.
        If WebBrowserGlo Is Nothing Then InitializeComponent()
    End Sub
End Class
