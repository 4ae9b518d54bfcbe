' Shows the text in thisEntry inside a browser control that fills the form. formRefresh writes the
' entry into the browser, then chooses the window's title and size based on the entry's content.
' Shared flags tie the form to the rest of the program: blockEvents suppresses refreshes during
' layout, doNotCloseForm can veto closing, and currentFormFocus records this form while it has
' focus. On close, keyboard focus is handed back to Solnorix.
Imports System.Windows.Forms
Imports System.ComponentModel



' The concordance 
Public Class Concordance

    Private Sub Form1_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' The flag is raised during the resize so that any formRefresh reached meanwhile returns
        ' at once.
        blockEvents = True
        WebBrowserConcordance.Height = Me.ClientSize.Height
        WebBrowserConcordance.Width = Me.ClientSize.Width
        blockEvents = False
    End Sub
    Public Sub formRefresh()
        If blockEvents = True Then Exit Sub
        catTool.writeIntoWebBrowser(thisEntry, WebBrowserConcordance)
        WebBrowserConcordance.Visible = True
        With WebBrowserConcordance
            .IsWebBrowserContextMenuEnabled = False
            .WebBrowserShortcutsEnabled = True
            .Top = 0
            .Left = 0
            .Width = Me.ClientSize.Width
            .Height = Me.ClientSize.Height
            .BringToFront()
        End With
        ' An entry containing ">50%-74%" gets a fixed 550 by 750 "Analysis" window. Any other
        ' entry is titled from findConc(fileChannel) and sized to Solnorix.ResultsGrid.
        If thisEntry.IndexOf(">50%-74%") > -1 Then
            Me.Text = "Analysis"
            Me.Width = 550
            Me.Height = 750
        Else
            Me.Text = "Concordance for " & Chr(34) & findConc(fileChannel) & Chr(34)
            Me.Height = Solnorix.ResultsGrid.Height
            Me.Width = Solnorix.ResultsGrid.Width
        End If

        Me.BackColor = selectedTabBackColor
        blockEvents = False
    End Sub

    Private Sub Concordance_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The flag is cleared first so that a value left set elsewhere cannot make this refresh
        ' exit early.
        blockEvents = False
        formRefresh()
        doNotCloseForm = False
        BringToFront()
        Activate()
        currentFormFocus = "Concordance"
    End Sub

    Private Sub Concordance_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        currentFormFocus = "Concordance"
    End Sub

    Private Sub WebBrowserConcordance_GotFocus(sender As Object, e As EventArgs) Handles WebBrowserConcordance.GotFocus
        currentFormFocus = "Concordance"
    End Sub

    Private Sub Concordance_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' InitializeComponent runs again only when the browser control does not exist yet.
        If WebBrowserConcordance Is Nothing Then
            Me.InitializeComponent()
        End If
    End Sub

    Private Sub Concordance_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' While doNotCloseForm is set, every close attempt is cancelled.
        If doNotCloseForm = True Then
            e.Cancel = True
        Else
            ' The keys go back to the main window, which Mono otherwise may leave without a focus.
            currentFormFocus = ""
            Solnorix.setActiveControl()
        End If
    End Sub
End Class
