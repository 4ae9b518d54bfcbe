' Filters a combo box's items down to those matching the typed text, keeping an untouched copy of
' the original items in comboBack and writing matches into comboList before reloading the combo
' from that list. Each call filters from the saved copy, so items dropped by an earlier search
' return when the text changes. ComboBox_KeyDown sets thisListLine to 40, which makes the filter
' stop scanning and leave the items alone. The other handlers pass ListView double-clicks to the
' Enter-key path, show settings hints and a help link, clear the close guard and draw tab headers.
Partial Public Class busForm
    Inherits System.Windows.Forms.Form

    Public Sub fuzzyMatchComboBox(theCombo As ComboBox)
        Dim i As Integer
        Dim intCount As Integer
        Dim searchText As String
        Dim sf As Integer

        intCount = 0
        If blockEvents Then Exit Sub
        searchText = theCombo.Text.Trim
        If searchText Is Nothing Then Exit Sub
        If searchText = "" Then Exit Sub

        ' When a buffer's first slot is Nothing it is prepared by resetStringArray before the
        ' Length checks below read it.
        If comboList(0) Is Nothing Then
            resetStringArray(comboList, -1, False)
        End If
        If comboBack(0) Is Nothing Then
            resetStringArray(comboBack, -1, False)
        End If

        ' if comboBack is empty, fill with original content
        blockEvents = True
        ' The original items are copied only while comboBack's first entry is empty. At most 512
        ' are stored: the loop exits after index 511 and comboLength becomes 511, while a 3-item
        ' combo ends with i = 3.
        If comboBack(0).Length < 1 Then
            For i = 0 To theCombo.Items.Count - 1
                comboBack(i) = theCombo.Items(i).ToString
                If i > 510 Then Exit For
            Next
            comboLength = i
        End If

        ' if more than 1 Char, check combo
        If searchText.Length = 1 Then blockEvents = False : Exit Sub
        If searchText.Length < 2 Then
            theCombo.Items.Clear()
            For i = 0 To 510
                If comboBack(i).Length < 1 Then Exit For
                theCombo.Items.Add(comboBack(i))
                theCombo.SelectedIndex = -1
            Next
            theCombo.DroppedDown = True
            If theCombo.Items.Count > 0 Then theCombo.SelectedIndex = -1
            theCombo.Text = searchText
            theCombo.SelectionStart = searchText.Length
            Cursor.Current = Cursors.Default
            blockEvents = False
            Exit Sub
        End If

        ' if more than 1 Char search in the combo content
        For i = 0 To 510
            If thisListLine = 40 Or comboBack(i).Length < 1 Then Exit For
            ' search only the beginning of the Words
            If searchText.Length < 3 Then
                sf = comboBack(i).IndexOf(searchText, 0, StringComparison.OrdinalIgnoreCase) + 1
                If sf = 1 Then
                    comboList(intCount) = comboBack(i)
                    intCount += 1
                End If
            Else
            If comboBack(i).IndexOf(searchText, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                comboList(intCount) = comboBack(i)
                intCount += 1
            End If
            End If
        Next
        ' An empty entry after the last match ends the reload loop below, so matches left from an
        ' earlier, longer result are not shown.
        comboList(intCount) = ""
        comboList(intCount + 1) = ""
        If Not thisListLine = 40 Then
            theCombo.Items.Clear()
            For i = 0 To 510
                If comboList(i).Length < 1 Then Exit For
                theCombo.Items.Add(comboList(i))
            Next
            theCombo.DroppedDown = True
            If theCombo.Items.Count > 0 Then theCombo.SelectedIndex = -1
            ' The typed text is reassigned after the reload and the caret placed at its end, so
            ' typing continues where it was.
            theCombo.Text = searchText
            If searchText.Length > 0 Then theCombo.SelectionStart = searchText.Length
        End If
        theCombo.DroppedDown = True
        Cursor.Current = Cursors.Default
        blockEvents = False
    End Sub

    Private Sub ComboBox_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ComboBox1.KeyDown, ComboBox2.KeyDown
        ' Any key code above 1 and below 49 stops the filter in fuzzyMatchComboBox; other keys
        ' leave thisListLine unchanged.
        If e.KeyCode > 1 And e.KeyCode < 49 Then thisListLine = 40
        ' get rid of fuzzy search when restarting a full seach by pressing an unrelated key
    End Sub


    Private Sub ListView1_DoubleClick(sender As Object, e As EventArgs) Handles ListView1.DoubleClick
        ' A double-click is handled as if Enter had been pressed in the list.
        ListView1_KeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub

    Private Sub TextBox2_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox2.Enter


        If blockEvents Then Exit Sub

        ' The hint applies only to the settings dialog; every other dialog returns here.
        Select Case subDialog
            Case "settings"
            Case Else
                Exit Sub
        End Select

        ' With fnPtr(fileChannel, 3) equal to 5 and catMinimalSetup off, entering the box shows
        ' the hint when its text holds no §.
        If fnPtr(fileChannel, 3) = 5 And Not catMinimalSetup Then
            If TextBox2.Text.IndexOf("§") + 1 = 0 Then WfMessageBox("Add § to segment at soft breaks, aka manual line feeds.", 0, "+Tools")
        End If
    End Sub

    Private Sub CheckBox6_MouseUp(sender As Object, e As MouseEventArgs) Handles CheckBox6.MouseUp
        If subDialog <> "settings" Then Exit Sub
        ' Only a release in the rightmost 20 pixels, for example X from 81 to 100 on a
        ' 100-pixel-wide box, opens the AutoTag section of homeDocUrl.
        If e.X > CheckBox6.Width - 20 And e.X <= CheckBox6.Width Then
            openProcess(homeDocUrl & "#AutoTag")
        End If

    End Sub

    Private Sub ButtonNO_Click(sender As Object, e As EventArgs) Handles ButtonNO.Click
        ' Clears the shared flag that Concordance_Closing checks before cancelling a close.
        doNotCloseForm = False
    End Sub

    Private Sub TabControl1_DrawItem(sender As Object, e As DrawItemEventArgs) Handles TabControl1.DrawItem
        ' Drawing of each tab header is passed to TabHeader together with this tab control.
        TabHeader(sender, e, TabControl1)
    End Sub
End Class
