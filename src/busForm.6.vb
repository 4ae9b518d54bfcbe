Partial Public Class busForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Enter on a line of the list opens that line (a double-click comes here as Enter): in catMT
    ''' and catAgents the selected engine or agent is customized, as Button3 does; in dictate the
    ''' words recognized for the selected command are edited in an input box. The lists of check
    ''' boxes (catQA, languagesTMX) have nothing to open: Space checks a line there.
    ''' </summary>
    Private Sub ListView1_KeyDown(sender As Object, e As KeyEventArgs) Handles ListView1.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        If blockEvents Then Exit Sub
        If ListView1.SelectedItems.Count < 1 Then Exit Sub
        e.Handled = True
        e.SuppressKeyPress = True
        Select Case subDialog
            Case "catMT", "catAgents"
                Button3_Click(Button3, EventArgs.Empty)
            Case "dictate"
                ' Column 0 is the command, column 1 the words that trigger it, separated by
                ' commas ("CloseSegment" = "close,closed"). The input box returns its text in
                ' inputBoxDefault.
                Dim theItem As ListViewItem = ListView1.SelectedItems(0)
                If theItem.SubItems.Count < 2 Then theItem.SubItems.Add("")
                inputBoxDefault = theItem.SubItems(1).Text
                If WfMessageBox("Words that dictate """ & theItem.Text & """, separated by commas:", vbOKCancel, "INPUTDictation command") = 1 Then
                    theItem.SubItems(1).Text = wReplace(inputBoxDefault, "|", "", 0, 0, 0).Trim
                    buildCatDictate()
                End If
                ListView1.Focus()
        End Select
    End Sub

End Class
