' Narrows a combo box's items as the user types. It also holds small event handlers for the same
' dialog. On first use, fuzzyMatchComboBox caches the combo's items in comboBack, and later calls
' filter that cache into comboList before refilling the combo. The shared thisListLine value links
' the key handlers to the filter: KeyDown sets it to 40 for typing keys, ComboBox2's KeyUp resets
' it to -1, and while it is 40 the filter neither matches nor refills. blockEvents is held true
' while items are swapped so that nested events are ignored.
Imports System

Imports System.Windows.Forms
Imports System.Text.RegularExpressions

Partial Public Class busForm
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' comboList holds the current matches, and comboBack holds the full item list copied from the
    ''' combo.
    ''' </summary>
    Dim comboList() As String
    Dim comboBack() As String
    ''' <summary>
    ''' comboLength takes the copy loop's counter: the item count, or 511 when the copy stops early.
    ''' </summary>
    Dim comboLength As Integer

    Friend WithEvents CheckBox6 As CheckBox


    Private Sub ComboBox2_KeyUp(sender As Object, e As KeyEventArgs) Handles ComboBox2.KeyUp
        If blockEvents = False Then
            thisListLine = -1
        End If
    End Sub
    Public Sub fuzzyMatchComboBox(ByVal theCombo As ComboBox)

        Dim c As Integer
        Dim i As Integer = 0
        If blockEvents = True Then
            Return
        End If

        Dim charsEntered As String
        charsEntered = theCombo.Text.Trim
        If charsEntered Is Nothing Then
            Exit Sub
        ElseIf charsEntered = "" Then
            Exit Sub
        End If


        ' Slots that are still Nothing go to resetStringArray, because the code below reads
        ' .Length on them.
        If comboList(0) Is Nothing Then
            resetStringArray(comboList, -1, False)
        End If
        If comboBack(0) Is Nothing Then
            resetStringArray(comboBack, -1, False)
        End If
        ' If we have something typed
        blockEvents = True
        ' The cache is filled only while its first slot is empty. Later calls therefore keep
        ' filtering the original list, even after the combo's items have been replaced by matches.
        If comboBack(0).Length < 1 Then
            For c = 0 To theCombo.Items.Count - 1
                comboBack(c) = theCombo.Items(c).ToString
                ' The copy stops after index 511.
                If c > 510 Then
                    Exit For
                End If
            Next
            comboLength = c
        End If

        ' if only one char, return the original list

        If charsEntered.Length = 1 Then
            blockEvents = False
            Exit Sub
        End If
        If charsEntered.Length < 2 Then
            theCombo.Items.Clear()
            For c = 0 To 510
                If comboBack(c).Length >= 1 Then
                    theCombo.Items.Add(comboBack(c))
                    theCombo.SelectedIndex = -1
                Else
                    Exit For
                End If
            Next
            theCombo.DroppedDown = True
            If theCombo.Items.Count > 0 Then
                theCombo.SelectedIndex = -1
            End If
            theCombo.Text = charsEntered
            theCombo.SelectionStart = charsEntered.Length
            Cursor.Current = Cursors.Default
            blockEvents = False
            Exit Sub
        End If


        ' At least 2 chars has been entered
        ' Let's compare with the array list to get a smaller match

        ' Store possible matches in the comboList array

        For c = 0 To 510
            ' The scan ends at the first empty cache entry, which marks the end of the list, or as
            ' soon as thisListLine is 40.
            If thisListLine = 40 Or comboBack(c).Length < 1 Then Exit For
            ' Two characters must match at the start, ignoring case: "ab" keeps "Abc" but not
            ' "cab". Three or more may match anywhere: "abc" keeps "xABCy".
            If charsEntered.Length < 3 Then
                If comboBack(c).IndexOf(charsEntered, 0, StringComparison.OrdinalIgnoreCase) + 1 = 1 Then
                    comboList(i) = comboBack(c)
                    i += 1

                End If
            Else
                If comboBack(c).IndexOf(charsEntered, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    comboList(i) = comboBack(c)
                    i += 1

                End If
            End If
        Next

        ' Or maybe the first 2 or 3 chars have been entered

        comboList(i) = ""
        ' Together with the slot before it, this empty entry ends the match list. The refill loop
        ' therefore stops after the i new matches and never reads leftovers from an earlier,
        ' longer run.
        comboList(i + 1) = ""
        ' Populate the combo box

        If thisListLine <> 40 Then
            theCombo.Items.Clear()
            For c = 0 To 510
                If comboList(c).Length >= 1 Then
                    theCombo.Items.Add(comboList(c))
                Else
                    Exit For
                End If
            Next
            theCombo.DroppedDown = True
            If theCombo.Items.Count > 0 Then
                theCombo.SelectedIndex = -1
            End If
            ' Clearing the items can change the text, so the typed characters are restored and the
            ' caret is placed after them.
            theCombo.Text = charsEntered
            If charsEntered.Length > 0 Then
                theCombo.SelectionStart = charsEntered.Length
            End If
        End If
        theCombo.DroppedDown = True
        Cursor.Current = Cursors.Default

        blockEvents = False
    End Sub
    Private Sub ComboBox_KeyDown(sender As Object, e As KeyEventArgs) Handles ComboBox1.KeyDown, ComboBox2.KeyDown
        If e.KeyCode > 1 And e.KeyCode < 49 Then ' start typing, not moving or autocompleting
            thisListLine = 40
        End If
    End Sub
    Private Sub ListView1_DoubleClick(sender As Object, e As EventArgs) Handles ListView1.DoubleClick
        ' A double-click reuses the Enter-key path.
        ListView1_KeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub
    Private Sub TextBox2_Enter(sender As Object, e As EventArgs) Handles TextBox2.Enter
        If blockEvents = True Then Exit Sub
        Select Case subDialog
            Case "settings"
                ' The hint appears only when fnPtr(fileChannel, 3) is 5, minimal setup is off, and
                ' the text has no § yet.
                If fnPtr(fileChannel, 3) = 5 And catMinimalSetup = False AndAlso TextBox2.Text.IndexOf("§") + 1 = 0 Then _
                WfMessageBox("Add § to segment at soft breaks, aka manual line feeds.", 0, "+Tools")
        End Select
    End Sub
    Private Sub CheckBox6_MouseUp(sender As Object, e As MouseEventArgs) Handles CheckBox6.MouseUp
        If subDialog = "settings" Then
            ' Only a click within the rightmost 20 pixels of the checkbox opens the AutoTag help
            ' anchor.
            If e.X > CheckBox6.Width - 20 And e.X <= CheckBox6.Width Then
                MachineTranslation.openProcess(homeDocUrl & "#AutoTag")
            End If
        End If
    End Sub
    Private Sub ButtonNO_Click(sender As Object, e As EventArgs) Handles ButtonNO.Click
        ' Clears the shared doNotCloseForm flag that Concordance's Closing handler checks.
        doNotCloseForm = False
    End Sub
    Private Sub TabControl1_DrawItem(sender As Object, e As DrawItemEventArgs) Handles TabControl1.DrawItem
        TabHeader(sender, e, TabControl1)
    End Sub

End Class
