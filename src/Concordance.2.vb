' Shows a concordance or analysis page in a web browser control that fills the form, taking its
' HTML from the shared thisEntry string. Shown clears blockEvents and calls formRefresh, which
' writes the page and then sizes and titles the form. SizeChanged keeps the browser matched to the
' client area, holding blockEvents meanwhile so a refresh started during resizing exits at once.
' The focus handlers record the form in currentFormFocus, and Closing is refused while
' doNotCloseForm is True.
Imports System.ComponentModel

Public Class Concordance

    Private Sub Form1_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        blockEvents = True

        With WebBrowserConcordance
            .Height = ClientSize.Height
            .Width = ClientSize.Width
        End With
        blockEvents = False
    End Sub


    Public Sub formRefresh()
        If blockEvents Then Exit Sub
        writeIntoWebBrowser(thisEntry, WebBrowserConcordance)
        WebBrowserConcordance.Visible = True
        With WebBrowserConcordance
            .IsWebBrowserContextMenuEnabled = False
            .WebBrowserShortcutsEnabled = True
            .Top = 0
            .Left = 0
            .Width = Me.ClientSize.Width
            .Height = ClientSize.Height
            .BringToFront()
        End With

        ' A page containing the marker ">50%-74%" is shown as an analysis with a fixed 550 by 750
        ' window; any other page is a concordance whose window takes the size of Solnorix.DGV.
        If thisEntry.IndexOf(">50%-74%") > -1 Then
            Text = "Analysis"
            Width = 550
            Height = 750
        Else
            Text = "Concordance for """ & findConc(fileChannel) & """"
            Me.Height = Solnorix.DGV.Height
            Me.Width = Solnorix.DGV.Width
        End If
        BackColor = selectedTabBackColor

        ' Resizing the form above raises SizeChanged, which toggles blockEvents, so the flag is
        ' left False here for later refreshes.
        blockEvents = False
    End Sub

    Private Sub Concordance_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        blockEvents = False
        formRefresh()
        ' From here on the form may close; Concordance_Closing cancels any close while this flag
        ' is True.
        doNotCloseForm = False
        BringToFront()
        Activate()
        currentFormFocus = "Concordance"
    End Sub

    Private Sub Concordance_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        currentFormFocus = "Concordance"
    End Sub

    Private Sub WebBrowserConcordance_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles WebBrowserConcordance.GotFocus
        currentFormFocus = "Concordance"
    End Sub

    Private Sub Concordance_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Controls are built only when the browser does not exist yet, so an already initialized
        ' form is not rebuilt.
        If WebBrowserConcordance Is Nothing Then InitializeComponent()
    End Sub

    Private Sub Concordance_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If doNotCloseForm Then
            e.Cancel = True
            Exit Sub
        End If
    End Sub
End Class
