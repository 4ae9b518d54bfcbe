' Drives a QA result grid on QAform and the handling of dictated voice commands in the target
' segment. QAformRefresh splits the tab-separated entries of QAreturns into rows through
' QAformUpdateRow, which reads the shared zg array, so zg must be filled before each call;
' QAformClearDGV blanks existing rows so they can be reused. dictationProcess builds the
' dicCommands table once from allCommands, looks for the trigger phrase in the target segment, and
' hands off to dictateRunAutoSuggest, dictateRunCommand or a letter paste. These paths share
' targetSegmentInnerHTML and dicCall, which dictateDeleteCommand uses to strip the spoken command
' and write the segment back through a browser script.
Partial Public Module catTool
    ''' UI functions
    Public Sub QAformRefresh()

        ' Outside autoMode 6 the grid is built only when qaFullIPostIt is set and neither tape
        ' branch applies. With the target browser visible, a minimal setup always returns here,
        ' refreshing the tape only when catMinimalQAinTape is set, and qaFullInTape sends the
        ' refresh to QAtapeRefresh instead.
        If autoMode <> 6 Then
            If Solnorix.WebBrowserTarget.Visible AndAlso catMinimalSetup Then
                If catMinimalQAinTape Then QAtapeRefresh()
                Return
            ElseIf Solnorix.WebBrowserTarget.Visible AndAlso qaFullInTape Then
                QAtapeRefresh()
                Return
            ElseIf Not qaFullIPostIt Then
                Return
            End If
        End If
        Dim numbOfCols As Integer

        Dim fullWin As Integer = 0
        ' blockEvents is raised before any grid change and lowered only on the last line of the
        ' method.
        blockEvents = True
        ' Showing the form once makes sure its handle exists before sizes and styles are applied.
        If Not QAform.IsHandleCreated Then
            QAform.Show()
        End If

        Dim c As Color
        Dim t As Integer
        With QAform.dgvGlo
            If .Rows.Count > 0 Then
                blockEvents = True
                ' autoMode 6 drops every row because it writes three rows per entry. Other modes
                ' keep the rows and blank them, so QAformUpdateRow overwrites existing rows
                ' instead of adding new ones.
                If autoMode = 6 Then
                    .Rows.Clear()
                Else
                    QAformClearDGV()
                End If
            End If
            numbOfCols = .Columns.Count
            If autoMode = 7 Then
                ' In post-it mode the form color is one red unit away from the cell color set
                ' below. Because the form's TransparencyKey equals its BackColor, the form
                ' background becomes see-through while the grid cells and Label2 stay opaque.
                c = Color.FromArgb(243, 218, 108)
                QAform.Height = reZoom(200)
                QAform.Width = reZoom(200)
            Else
                c = idleTabBackColor
                QAform.Height = reZoom(200)
                QAform.Width = reZoom(200)
            End If

            ' The full restyle runs only when the form color changes, that is, when switching into
            ' or out of post-it mode; otherwise only c is adjusted below.
            If QAform.BackColor <> c Then
                If autoMode = 7 Then
                    QAform.BackColor = c
                    QAform.TransparencyKey = c

                    c = Color.FromArgb(242, 218, 108)
                    .BorderStyle = BorderStyle.None
                    .RowsDefaultCellStyle.BackColor = c
                    .RowsDefaultCellStyle.ForeColor = Color.Black
                    .DefaultCellStyle.SelectionBackColor = c
                    .DefaultCellStyle.SelectionForeColor = Color.Black


                    QAform.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                    QAform.ControlBox = False
                    QAform.Text = ""
                    QAform.Label1.AutoSize = False
                    QAform.Label1.Width = 61
                    QAform.Label1.Height = 29
                    QAform.Label1.Image = My.Resources.postIt
                    QAform.Label1.BorderStyle = BorderStyle.None
                    QAform.Label1.Padding = New Padding(0)
                    QAform.Label1.ImageAlign = Drawing.ContentAlignment.MiddleCenter
                    QAform.Label1.Text = ""
                    ' Label1 carries the post-it image and is pinned to the bottom-right corner of
                    ' the client area.
                    QAform.Label1.Top = QAform.ClientSize.Height - QAform.Label1.Height
                    QAform.Label1.Left = QAform.ClientSize.Width - QAform.Label1.Width
                    QAform.Label1.Visible = True
                    QAform.Label1.BringToFront()
                    .ScrollBars = ScrollBars.None
                    .ReadOnly = True

                    QAform.Text = ""
                    .Columns(0).Visible = False
                    .Columns(1).Width = QAform.ClientSize.Width
                    .Width = QAform.ClientSize.Width
                    .Height = QAform.ClientSize.Height
                    .RowsDefaultCellStyle.Padding = New Padding(0)
                    .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False
                    ' Label2 covers the whole client area in the opaque cell color and is sent
                    ' behind the grid as its backdrop.
                    QAform.Label2.Top = 0
                    QAform.Label2.Left = 0
                    QAform.Label2.Width = QAform.ClientSize.Width
                    QAform.Label2.Height = QAform.ClientSize.Height
                    QAform.Label2.BackColor = c
                    QAform.Label2.Visible = True
                    QAform.Label2.SendToBack()
                Else
                    QAform.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
                    QAform.ControlBox = True
                    QAform.Label1.Visible = False
                    QAform.Label2.Visible = False
                    .Columns(0).Visible = True
                    setGridColorsAndFont(QAform.dgvGlo)
                    .DefaultCellStyle.SelectionBackColor = gridBackColor
                    .DefaultCellStyle.SelectionForeColor = gridTextColor

                    .ScrollBars = ScrollBars.Both

                    QAform.Text = "QA report.       Click a segment number to reach it."
                    .Columns(0).Width = 40
                    .Columns(1).Width = .Width - 68
                    .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
                End If
            Else
                ' With the style already in place, c is still switched to the opaque cell color,
                ' so the grid background set near the end does not match the TransparencyKey.
                If autoMode = 7 Then c = Color.FromArgb(242, 218, 108)
            End If
            ' ensure all rows have proper height
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .DefaultCellStyle.Font = uiFont
            .ColumnHeadersVisible = False

            ' get data
            Dim row As Integer = 0
            ' Entries are read in order until the first Nothing or the first one shorter than
            ' three characters after trimming; later entries are ignored.
            For k As Integer = 0 To QAreturns.Length - 1
                If QAreturns(k) Is Nothing Then
                    Exit For
                ElseIf QAreturns(k).Trim.Length < 3 Then
                    Exit For
                End If

                QAreturns(k) = wReplace(QAreturns(k), "~§", "", 0, 0, 0)
                ' Only entries with at least four tab-separated fields produce rows.
                zh = QAreturns(k).Split(cTab)

                If zh.Length > 3 Then
                    ReDim zg(1)
                    ' In autoMode 6 the header row gets w1310 before field 0 and before field 2,
                    ' with the part of field 2 up to its first colon uppercased and a colon-space
                    ' appended; other modes leave column 0 blank.
                    If autoMode = 6 Then
                        zg(0) = w1310 & zh(0)
                        t = zh(2).IndexOf(":") + 1
                        If t > 0 Then zh(2) = wMid(zh(2), 1, t).ToUpper() & wMid(zh(2), t + 1, -1)
                        zg(1) = w1310 & zh(2) & ": "
                    Else
                        zg(0) = " "
                        zg(1) = zh(2)
                    End If
                    ' The limit is checked before each entry. autoMode 6 writes three rows per
                    ' entry, so it stops once row passes 19 and can end with up to 22 rows (row 19
                    ' passes and becomes 22). Other modes stop after 12 rows because row is tested
                    ' again after each increment.
                    If row > 19 Then Exit For
                    QAformUpdateRow(row)
                    row += 1
                    If autoMode = 6 Then
                        ' Fields 3 and 4 get their own rows, colored with editorSourceColorBack
                        ' and editorTarget100ColorBack. A blank field shows as [empty!] so the row
                        ' is never blank.
                        If zh(3).Trim.Length < 1 Then
                            zh(3) = "[empty!]"
                        End If
                        zg(0) = ""
                        zg(1) = zh(3)
                        QAformUpdateRow(row)
                        .Rows(row).Cells(1).Style.BackColor = editorSourceColorBack
                        .Rows(row).Cells(1).Style.ForeColor = editorTextForeColor
                        row += 1
                        If zh(4).Trim.Length < 1 Then
                            zh(4) = "[empty!]"
                        End If
                        zg(0) = ""
                        zg(1) = zh(4)
                        QAformUpdateRow(row)
                        .Rows(row).Cells(1).Style.BackColor = editorTarget100ColorBack
                        .Rows(row).Cells(1).Style.ForeColor = editorTextForeColor
                        row += 1
                    ElseIf row > 11 Then
                        Exit For
                    End If
                End If
            Next k
            If autoMode = 7 Then ' PostIt mode
                ' zg is made to hold at least two items before the fallback row below is added.
                If zg.Length < 2 Then ReDim zg(2)
                ' With no entries, one row, either reused or added, shows the no-checks message,
                ' so the post-it never appears empty.
                If row < 1 Then
                    If .Rows.Count < 1 Then
                        zg(0) = ""
                        zg(1) = ""
                        .Rows.Add(zg)
                    End If
                    .Rows(0).Cells(1).Value = "No QA checks to report"
                End If
                ' row is reused here as a pixel height: the non-client height plus 3 plus the
                ' height of every row, capped at the client height. For example, a 200-pixel form
                ' with 170 client pixels and three 22-pixel rows gives 30 + 3 + 66 = 99.
                row = QAform.Height - QAform.ClientSize.Height + 3
                For k As Integer = 0 To .Rows.Count - 1
                    row += .Rows(k).Height
                Next k
                If row > QAform.ClientSize.Height Then row = QAform.ClientSize.Height
                .Height = row
                ' The form grows only when the computed height passes the zoomed 200-pixel base.
                If row > reZoom(200) Then QAform.Height = row + 4
            Else    ' not postIt mode
                QAform.BackColor = c
                .AutoResizeRows()
                If currentTheme = Theme.xl_Carbon Then  ' cannot use backcol to test! backcol is guest color!
                    .Columns(0).DefaultCellStyle.ForeColor = Color.LightBlue
                Else
                    .Columns(0).DefaultCellStyle.ForeColor = Color.DarkBlue
                End If
                ' Column 0 is underlined so segment numbers look like links, matching the form
                ' title that invites clicking them.
                .Columns(0).DefaultCellStyle.Font = New Font(uiFont.Name, uiFont.Size, FontStyle.Underline)
                .Columns(1).DefaultCellStyle.Font = New Font(uiFont.Name, uiFont.Size, FontStyle.Regular)
            End If
            .BackgroundColor = c
            ' With more than one row the current cell is moved to row 1, column 1, and it is
            ' cleared after the With block, so no cell is left selected.
            If .Rows.Count > 1 Then
                .CurrentCell = .Item(1, 1)
            End If
        End With

        QAform.dgvGlo.CurrentCell = Nothing
        blockEvents = False
    End Sub

    ''' <summary>
    ''' Writes the shared zg pair into grid row rowID, putting zg(1) in column 1 and zg(0) in column
    ''' 0. A row below the current count is overwritten; otherwise a row is appended at index Count,
    ''' so callers pass consecutive indices. Any exception is swallowed.
    ''' </summary>
    Public Sub QAformUpdateRow(rowID As Integer)
        Dim t As Integer = 0
        Dim s As String = ""
        ' Messages containing Terminology or proper are split at the first colon: the text before
        ' it stays visible and the rest goes into the row's Tag. Every other row gets an empty
        ' Tag.
        If zg(1).IndexOf("Terminology") > -1 Then t = 1
        If zg(1).IndexOf("proper") > -1 Then t = 1
        Try
            If t = 1 Then
                t = zg(1).IndexOf(":") + 1
                If t > 0 Then
                    s = wMid(zg(1), t + 1, -1)
                    zg(1) = wMid(zg(1), 1, t - 1)
                End If
            End If
            If rowID < QAform.dgvGlo.Rows.Count Then
                QAform.dgvGlo.Rows(rowID).Cells(1).Value = zg(1)
                QAform.dgvGlo.Rows(rowID).Cells(0).Value = zg(0)
            Else
                QAform.dgvGlo.Rows.Add(zg)
            End If
            QAform.dgvGlo.Rows(rowID).Tag = s

            ' format tags
            If autoMode = 7 Then ' PostIt mode
                ' Any message containing Tag is shown bold and red. Post-it mode colors the whole
                ' row, while the normal grid colors only cell 1, so column 0 keeps its column
                ' style.
                If zg(1).IndexOf("Tag") > -1 Then
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.Font = New Font(uiFont.Name, uiFont.Size, FontStyle.Bold)
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.ForeColor = Color.Red
                Else
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.Font = uiFont
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.ForeColor = Color.Black
                End If
            Else
                If zg(1).IndexOf("Tag") > -1 Then
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.Font = New Font(uiFont.Name, uiFont.Size, FontStyle.Bold)
                    QAform.dgvGlo.Item(1, rowID).Style.ForeColor = Color.Red
                Else
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.Font = uiFont
                    QAform.dgvGlo.Item(1, rowID).Style.ForeColor = gridTextColor
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Reads the target segment and, if it contains the trigger stored in dicCommands(0,1), runs
    ''' each command whose spoken word follows the trigger.
    ''' </summary>
    Public Sub dictationProcess()
        Dim nC1 As Integer
        Dim nC2 As Integer
        Dim reCall As String = ""
        ' The table is built only while the first name is shorter than two characters. allCommands
        ' is split on | into name=words pairs, items without = are skipped, and at most 50 pairs
        ' are stored. Two empty names after the last pair end the table for the loop below.
        If dicCommands(0, 0).Length < 2 Then
            nC2 = 0
            For Each reCall In allCommands.Split("|"c)
                nC1 = reCall.IndexOf("=") + 1
                If nC1 > 0 Then
                    dicCommands(nC2, 0) = wMid(reCall, 1, nC1 - 1)
                    dicCommands(nC2, 1) = wMid(reCall, nC1 + 1, -1)
                    nC2 += 1
                End If
                If nC2 > 49 Then Exit For
            Next
            dicCommands(nC2, 0) = ""
            dicCommands(nC2 + 1, 0) = ""
        End If
        targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
        dicTarget = targetSegmentInnerHTML
        ' The trigger is searched first in the raw HTML and then in the display text; both must
        ' contain it, and case is ignored.
        nC1 = targetSegmentInnerHTML.IndexOf(dicCommands(0, 1), 0, StringComparison.OrdinalIgnoreCase) + 1
        If nC1 > 0 Then
            targetAsSeenInBrowser = tagXLIFFSegment_To_Display(targetSegmentInnerHTML, 100, 0, False)
            nC1 = targetAsSeenInBrowser.IndexOf(dicCommands(0, 1), 0, StringComparison.OrdinalIgnoreCase) + 1
            If nC1 > 0 Then
                vbBusy = True
                dicCall = ""
                ' Command rows from 1 up are scanned until one has no word list; row 0 holds only
                ' the trigger.
                For nC2 = 1 To 50
                    dicCall = ""
                    If dicCommands(nC2, 1) Is Nothing Then Exit For
                    If dicCommands(nC2, 1).Length < 1 Then Exit For
                    ' A word matches when the display text contains the trigger, then a space or a
                    ' comma and space, then the word. The first matching word becomes dicCall.
                    For Each reCall In dicCommands(nC2, 1).Split(","c)
                        If reCall.Length > 0 _
                            And targetAsSeenInBrowser.IndexOf(dicCommands(0, 1) & " " & reCall,
                            0, StringComparison.OrdinalIgnoreCase) > -1 _
                            Or targetAsSeenInBrowser.IndexOf(dicCommands(0, 1) & ", " & reCall,
                            0, StringComparison.OrdinalIgnoreCase) > -1 Then
                            dicCall = reCall
                            Exit For
                        End If
                    Next
                    ' Single-character command names are handled inline and end the scan. Longer
                    ' names go to dictateRunCommand with the row index, and the scan goes on, so
                    ' several commands in one dictation all run.
                    If dicCall.Length > 0 And dicCommands(nC2, 0).Length = 1 Then
                        ' dictation number (number or char) is expected
                        ' if not, the command would be useless
                        If "0123456789".IndexOf(dicCommands(nC2, 0)) > -1 Then
                            ' numbers do both: return result and refresh segment content
                            dicCall = dicCommands(nC2, 0)
                            ' A digit name picks that numbered autosuggest entry; for example,
                            ' name 3 selects row index 2. The segment is then reread so the
                            ' command text is stripped from the updated content.
                            dictateRunAutoSuggest(CInt(dicCall))
                            targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
                            dictateDeleteCommand(True)
                        End If
                        If "ABCDEFGHIJKLMNOPQRSTUVWXYZ".IndexOf(dicCommands(nC2, 0)) > -1 Then
                            ' allow d successive letters as a way to resume autosuggest
                            dictateDeleteCommand(True)
                            ' A letter name removes the command, clears the autocomplete root,
                            ' types the letter at the cursor and flags autosuggest to be tested
                            ' again.
                            autoCompleteRootWord = ""
                            pasteTextAtCursor(dicCommands(nC2, 0))
                            Solnorix.setActiveControl(True)
                            needToTestAutoSuggest = True
                        End If
                        Exit For
                    ElseIf dicCall.Length > 0 Then
                        dictateRunCommand(nC2)
                    End If
                Next
            End If
        End If
        ' vbBusy is reset and focus restored on every path, including when no trigger was found.
        vbBusy = False
        Solnorix.setActiveControl(True)
    End Sub

    ''' dictateDeleteCommand: Remove one command from a tagged segment
    ''' - targetSegmentInnerHTML: a segment From a browser,
    '''   Or a MTed segment.
    ''' - dicCommands(0,1): the command To remove from the text
    Public Sub dictateDeleteCommand(cursorToEnd As Boolean)
        Dim repl As String = ""
        ' In dictation mode the removed text is replaced by a space; otherwise it is simply
        ' deleted.
        If dictationMode Then repl = " "
        ' The combined trigger, space and word phrase is tried first. Only when it is absent are
        ' the trigger and the word removed separately, each together with an adjoining space on
        ' either side.
        If Not ReplaceIfFound(targetSegmentInnerHTML,
            dicCommands(0, 1) & " " & dicCall, repl, 1) Then
            ReplaceIfFound(targetSegmentInnerHTML,
                dicCommands(0, 1) & " ", repl, 1)
            ReplaceIfFound(targetSegmentInnerHTML,
                " " & dicCommands(0, 1), repl, 1)
            ReplaceIfFound(targetSegmentInnerHTML,
                dicCall & " ", repl, 1)
            ReplaceIfFound(targetSegmentInnerHTML,
                " " & dicCall, repl, 1)
        End If
        targetSegmentInnerHTML = targetSegmentInnerHTML.Trim
        Solnorix.myInvokeScript("updateSegmentInnerHTML", False, targetSegmentInnerHTML)
        If cursorToEnd Then
            waitMilliSeconds(100, False)
            Solnorix.Refresh()
            waitMilliSeconds(100, False)
            Solnorix.mySendKeys("{END}", False)
            waitMilliSeconds(5, False)
        End If
    End Sub

    ''' dictateRunAutoSuggest: Transmit a "digit" to the autosuggest dropdown
    '''     via the DataGridView2 index
    Public Sub dictateRunAutoSuggest(theNumber As Integer)
        ' Spoken numbers count from 1, so 1 selects row 0. A hidden dropdown or an out-of-range
        ' number sends nothing, although dgv2RowIdx is still set whenever the dropdown is visible.
        ' Enter then accepts the selected row.
        If Solnorix.DataGridView2.Visible Then
            dgv2RowIdx = theNumber - 1
            If dgv2RowIdx > -1 And dgv2RowIdx < Solnorix.DataGridView2.Rows.Count Then
                Solnorix.DataGridView2.Rows(dgv2RowIdx).Selected = True
                Solnorix.processMutedKeys(Keys.Enter)
                waitMilliSeconds(5, False)
            End If
        End If
    End Sub

    ''' dictateRunCommand: Run part of a multi-commands dictation
    ''' at the time of exiting text editing.
    ''' The dictation was transmitted as searchable text.
    ''' - oneComm: the index of a command to process if found
    Public Sub dictateRunCommand(oneComm As Integer)
        ' Commands 1 and 2 strip the command text before their key is sent and leave the cursor in
        ' place. Every other command strips it afterwards and moves the cursor to the segment end.
        If oneComm = 1 Or oneComm = 2 Then
            targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
            dictateDeleteCommand(False)
        End If
        Select Case oneComm
            Case 1
                '<dictateDown> (objDactateAutoSuggestDown)
                Solnorix.processSpecialKeys(Keys.Down, True, False, False)
            Case 2
                '<dictateUp> (objDactateAutoSuggestUp)
                Solnorix.processSpecialKeys(Keys.Up, True, False, False)
            Case 3
                '<dictateEnd> (objDactateAutoSuggestEnd)
                Solnorix.processSpecialKeys(Keys.End, True, False, False)
            Case 4
                '<dictateCounter> (objDactateAutoSuggestCounter)
                Solnorix.processSpecialKeys(Keys.X, True, True, False)
            Case 5
                '<dictateSpellChecker?> (objDactateAutoSuggestStartSpell)
                Solnorix.processSpecialKeys(Keys.S, True, False, False)
            Case 6
                '<dictateContinue> (objAutoCompleteStopperEquivalent)
                autoCompleteRootWord = "ù"
                Solnorix.processAutoComplete()
                autoCompleteRootWord = ""
            Case 7
                Stop
        End Select
        If oneComm <> 1 And oneComm <> 2 Then ' reset insertion bar at end of segment
            targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
            dictateDeleteCommand(True)
        End If
    End Sub

    ''' <summary>
    ''' Looks for the end of the displayed target text inside the target that getTargetFromMtedTU
    ''' returns for refSegment and, on the first hit, starts autocomplete.
    ''' </summary>
    Public Sub dictateProcessAutoComplete(refSegment As String)
        Dim mtedSrc As String = getTargetFromMtedTU(refSegment)
        Dim n As Integer
        Dim nn As Integer
        ' Tails of targetAsSeenInBrowser starting at positions 32, 24, 16 and 8 are tried in that
        ' order, shortest first, each only if its start is below the length minus four. For a
        ' 30-character text the limit is 26, so the first tail tried starts at 24.
        For n = 32 To 8 Step -8
            If n < targetAsSeenInBrowser.Length - 4 Then
                Dim x As String = wMid(targetAsSeenInBrowser, n, -1)
                nn = mtedSrc.IndexOf(x, 0, StringComparison.OrdinalIgnoreCase) + 1
                If nn > 0 Then
                    ' nn becomes the position of the tail's last character in mtedSrc, and the
                    ' match counts only if that lies more than four characters before the end.
                    ' Read 0-based, mtedSrc(nn) is the character just after the match, and a space
                    ' there is stepped over.
                    nn = nn + x.Length - 1
                    If nn < mtedSrc.Length - 4 Then
                        If mtedSrc(nn) = " " Then nn += 1
                        ' Send the cursor at the end of the recognized text from the dictation
                        vbBusy = True
                        autoCompleteRootWord = "ù"
                        Solnorix.processAutoComplete()
                        Exit For
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Blanks both cells of each row whose column 0 is not empty and gives column 0 the colors of
    ''' column 1. The rows stay in place so QAformUpdateRow can overwrite them without adding new
    ''' ones.
    ''' </summary>
    Public Sub QAformClearDGV()
        ' Clear Qa grid
        Dim i As Integer
        For i = 0 To QAform.dgvGlo.Rows.Count - 1
            If QAform.dgvGlo.Rows(i).Cells(0).Value.ToString <> "" Then
                QAform.dgvGlo.Rows(i).Cells(0).Value = ""
                QAform.dgvGlo.Rows(i).Cells(1).Value = ""
                QAform.dgvGlo.Rows(i).Cells(0).Style.BackColor = QAform.dgvGlo.Rows(i).Cells(1).Style.BackColor
                QAform.dgvGlo.Rows(i).Cells(0).Style.ForeColor = QAform.dgvGlo.Rows(i).Cells(1).Style.ForeColor
            End If
        Next i

    End Sub

End Module
