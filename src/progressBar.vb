''' <summary>
''' Shows a small progress window while queued work runs, then closes itself. Load lays out the bar,
''' the status label and the Cancel button scaled by reZoom, sets progressBarShown, sets
''' busformReturn to 5, and starts progressTimer1. The first tick does the work: a pending theJob
''' runs Solnorix.processFile and clears the other modes; otherwise the modelessFormRunning code
''' picks one routine, and autoMode then loops segments. Cancel sets busformReturn to 2. Both Cancel
''' and the Closing handler clear progressBarShown.
''' </summary>
Public Class progressBar

    Dim iBorderWidth As Integer = 10
    Dim progressTimerRunning As Boolean
    Private Sub progressBar_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim T As Integer
        Dim clsW As Integer
        If (IsNothing(Label1)) Then
            InitializeComponent()
        End If

        ' Solnorix.Timer1 is stopped here, and nothing in this class starts it again.
        Solnorix.Timer1.Stop()
        resetControls(Me, True)

        Me.Width = reZoom(450)
        Me.Height = reZoom(114)

        Text = progressTitle
        ' The controls span the client width minus a 10 px border on each side, so a 434 px client
        ' gives 414.
        clsW = ClientSize.Width - (iBorderWidth * 2)
        setCtrl(ProgressBar1, -10, iBorderWidth, clsW, -23, "", "", -1)

        T = ProgressBar1.Top + ProgressBar1.Height + reZoom(4)
        setCtrl(Label1, T, -10, clsW - reZoom(80), -23, " ", " ", -1)
        setCtrl(Button1, Label1.Top + 2, clsW - reZoom(80), -90, -29, "Cancel", "", -1)

        progressBarShown = True
        progressTimerRunning = True
        progressTimer1.Start()
        busformReturn = 5

    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        busformReturn = 2
        progressBarShown = False
        Me.Close()
    End Sub

    Private Sub busTimer_Tick(sender As System.Object, e As System.EventArgs) Handles progressTimer1.Tick
        If (progressTimerRunning) Then
            ' The flag is cleared before the long-running work starts, so any further tick does
            ' nothing.
            progressTimerRunning = False

            If (theJob > 0) Then
                Solnorix.processFile(msgBoxTitle)
                ' Clearing modelessFormRunning and autoMode makes the dispatch and loopSegments
                ' steps below skip after processFile.
                theJob = 0
                modelessFormRunning = 0
                autoMode = 0
            End If

            If (modelessFormRunning > 0) Then
                Select Case modelessFormRunning
                    Case 810
                        catTool.waitForMTgetResult(mtChannel)
                    Case 811
                        sortRedundants()
                    Case 1024
                        MachineTranslation.extractZipped()
                    Case 1025
                        MachineTranslation.updateZipped()
                    Case 1026
                        Solnorix.wfsReplace()
                    Case 1027
                        Aligner.AlignFiles()
                End Select
            End If

            If (autoMode > 0) Then
                Solnorix.loopSegments()
            End If

            progressTimer1.Stop()
            ' Mono ignores Close while another modal form (the dialog that started the job) is
            ' the active form: closeForm also disposes the bar, which ends showProgressBar's wait.
            closeForm(Me)
        End If
    End Sub

    Private Sub progressBar_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        progressBarShown = False
    End Sub
End Class
