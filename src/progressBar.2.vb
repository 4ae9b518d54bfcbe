''' <summary>
''' Shows a scaled progress dialog with a Cancel button and uses its own timer to run one pending
''' job after the dialog has loaded. The job is chosen from the shared values theJob,
''' modelessFormRunning and autoMode. Load stops Solnorix.Timer1, lays out the controls and sets
''' busformReturn to 5. Cancel sets it to 2. The first tick runs the chosen work and then closes the
''' form, and closing clears progressBarShown.
''' </summary>
Public Class progressBar
    Dim iBorderWidth As Integer = 10

    Private Sub progressBar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'If it has been removed by some AV
        If Label1 Is Nothing Then InitializeComponent()

        Solnorix.Timer1.Stop()
        resetControls(Me, True)
        Me.Width = reZoom(450)
        Me.Height = reZoom(114)
        Me.Text = progressTitle

        Dim topDependent As Integer, barWidth As Integer
        ' The bar spans the client width minus a 10-pixel border on each side. The label sits 4
        ' scaled pixels under the bar, and the Cancel button sits to its right.
        barWidth = Me.ClientSize.Width - iBorderWidth * 2
        setCtrl(ProgressBar1, -10, iBorderWidth, barWidth, -23, "", "", -1)
        topDependent = ProgressBar1.Top + ProgressBar1.Height + reZoom(4)
        setCtrl(Label1, topDependent, -10, barWidth - reZoom(80), -23, " ", " ", -1)
        setCtrl(Button1, Label1.Top + 2, barWidth - reZoom(80), -90, -29, "Cancel", "", -1)

        progressBarShown = True
        progressTimerRunning = True
        progressTimer1.Start()

        busformReturn = 5

    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        busformReturn = 2
        progressBarShown = False
        Me.Close()
    End Sub


    Private progressTimerRunning As Boolean
    Private Sub busTimer_Tick(sender As Object, e As EventArgs) Handles progressTimer1.Tick
        ' This flag makes the tick body run only once, even if the timer fires again before the
        ' work finishes.
        If progressTimerRunning = False Then Exit Sub
        progressTimerRunning = False
        ' A pending file job clears modelessFormRunning and autoMode, so neither of the branches
        ' below runs after it.
        If theJob > 0 Then
            Solnorix.processFile(msgBoxTitle)
            theJob = 0
            modelessFormRunning = 0
            autoMode = 0
        End If

        If modelessFormRunning > 0 Then
            ' Each numeric code selects one long-running operation. Codes not listed here do
            ' nothing.
            Select Case modelessFormRunning
                Case 810
                    waitForMTgetResult(mtChannel)
                Case 811
                    sortRedundants()
                Case 1024
                    extractZipped()
                Case 1025
                    updateZipped()
                Case 1026
                    Solnorix.wfsReplace()
                Case 1027
                    Aligner.AlignFiles()
            End Select
        End If
        If autoMode > 0 Then
            Solnorix.loopSegments()
        End If

        progressTimer1.Stop()
        Me.Close()
    End Sub

    Private Sub progressBar_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        progressBarShown = False
    End Sub

End Class
