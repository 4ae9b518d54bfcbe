' Builds and toggles a drop-down command menu in DataGridView2, shows status-bar hints while the
' pointer moves over its rows, recolours the address and search boxes on focus and hover, runs
' find-replace from an icon, wraps plain text into a small XML document file, and turns the custom
' scrollbar cursor's position into a character offset in the current file. The menu flow runs
' hamburgerMenu_MouseUp → showHideHamburgerMenu → DGV2rowsAdd, and dataGridView2_CellMouseEnter
' later reads each row's shortcut cell to pick its hint. Shared form state links these methods:
' modelessFormRunning (2 while the menu is open), blockEvents, fileChannel, fnPtr and flObject.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Text
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' Acts as a toggle. A call while modelessFormRunning is 2 hides the menu and returns.
    ''' Otherwise it refills the rows according to the open file, its fnPtr(fileChannel, 3) type and
    ''' its filter state, then sizes the grid, animates it open and focuses it.
    ''' </summary>
    Public Sub showHideHamburgerMenu()
        Dim tmpValue As Boolean
        Dim yPos As Integer = 0
        Dim i As Integer

        ' The caller's isGridKeyDown is kept in tmpValue and restored on both exit paths, so the
        ' forced True lasts only for this call.
        tmpValue = isGridKeyDown
        isGridKeyDown = True

        ' Closing path: hides the grid, resets acListType and modelessFormRunning to 0.
        ' blockEvents is not changed here; the MouseUp caller resets it.
        If modelessFormRunning = 2 Then
            With DataGridView2
                .Visible = False
                acListType = 0
                setActiveControl(False)
                modelessFormRunning = 0
            End With
            isGridKeyDown = tmpValue
            Return
        End If

        ' The menu is marked open before the rows are built. blockEvents stays True until the grid
        ' is fully sized and is cleared at the end.
        modelessFormRunning = 2
        blockEvents = True

        With DataGridView2
            .CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
            .ShowCellToolTips = True
            .Top = ResultsGrid.Top + reZoom(8)

            ' Column 0 receives the empty first cell from DGV2rowsAdd, so only the label (column
            ' 1) and the shortcut (column 2) are shown.
            .Columns(0).Visible = False
            .Columns(1).Visible = True
            .Columns(2).Visible = True

            .Columns(2).CellTemplate.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            .Columns(2).CellTemplate.Style.Padding = New Padding(0, 0, 6, 0)
            .Columns(2).CellTemplate.Style.Font = uiSmallFont

            ' A minimum row height of 2 is what allows separator rows to be shrunk to 3 pixels in
            ' the loop below.
            .RowTemplate.MinimumHeight = 2
            .RowTemplate.Resizable = DataGridViewTriState.False
            .AllowUserToResizeRows = False
            .Rows.Clear()
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            ' Start state: no second tab and a first file name shorter than 2 characters. In that
            ' case only the short start menu is offered.
            If nbrTabs < 2 And fileName(0, 0).Length < 2 Then
                '   --tabs not openen
                DGV2rowsAdd("Open a file=Ctrl+O")
                DGV2rowsAdd("Align=")
                DGV2rowsAdd("New document from scratch=")
                DGV2rowsAdd("-")
                DGV2rowsAdd("About=F1")
            Else
                DGV2rowsAdd("Settings=F4")
                ' A fnPtr(fileChannel, 3) value other than 5 gets the file-editing commands. A
                ' value of 5 gets the translation set in the Else branch. The hint handler
                ' branches on the same test.
                If fnPtr(fileChannel, 3) <> 5 Then
                    DGV2rowsAdd("-")
                    ' A file name containing "://" is treated as a web connection, so only Send
                    ' commands is offered and the filter, export and convert rows are skipped.
                    If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                        '   --web connection
                        DGV2rowsAdd("Send commands=" & ctrlKey & "+" & altKey & "+T")

                    Else
                        ' Ctrl+R appears in both branches with different labels. The hint handler
                        ' repeats the FilterIsApplied test to tell them apart.
                        If FilterIsApplied(fileChannel) > 0 Then
                            DGV2rowsAdd("Select all=" & ctrlKey & "+A")
                            DGV2rowsAdd("Unselect all=" & ctrlKey & "+B")
                            DGV2rowsAdd("Reverse select=" & ctrlKey & "+R")
                            DGV2rowsAdd("-")
                            '  file modifications
                            DGV2rowsAdd("Copy to clipboard=" & ctrlKey & "+C")
                            DGV2rowsAdd("Delete selected=" & ctrlKey & "+Del")
                        Else
                            DGV2rowsAdd("Filter=" & ctrlKey & "+L")
                            DGV2rowsAdd("Reorganize file=" & ctrlKey & "+R")
                        End If

                        DGV2rowsAdd("Custom export=" & w160)

                        ' The convert label depends on fnPtr(fileChannel, 3): 1 gives TMX, 2 gives
                        ' TBX, and 3 or 4 give TXT. Any other value adds no convert row.
                        If fnPtr(fileChannel, 3) = 1 Then
                            DGV2rowsAdd("Convert to TMX=" & ctrlKey & "+" & altKey & "+T")
                        End If
                        If fnPtr(fileChannel, 3) = 2 Then
                            DGV2rowsAdd("Convert to TBX=" & ctrlKey & "+" & altKey & "+T")
                        End If
                        If fnPtr(fileChannel, 3) = 3 Then
                            DGV2rowsAdd("Convert to TXT=" & ctrlKey & "+" & altKey & "+T")
                        End If
                        If fnPtr(fileChannel, 3) = 4 Then
                            DGV2rowsAdd("Convert to TXT=" & ctrlKey & "+" & altKey & "+T")
                        End If
                    End If
                    DGV2rowsAdd("Paste from clipboard=" & ctrlKey & "+V")

                    If FilterIsApplied(fileChannel) = 0 And flObject(fileChannel).bStatus <> 0 Then     '   --0 outbound only 
                        DGV2rowsAdd("-")
                        ' fnPtr(fileChannel, 6) = 0 labels the append command for a TM; any other
                        ' value labels it for a glossary.
                        If fnPtr(fileChannel, 6) = 0 Then
                            DGV2rowsAdd("Append a TM=" & ctrlKey & "+D")
                        Else
                            DGV2rowsAdd("Append a glossary=" & ctrlKey & "+D")
                        End If
                    End If
                    DGV2rowsAdd("-")
                    DGV2rowsAdd("Open in editor=" & ctrlKey & "+E")
                    DGV2rowsAdd("-")
                Else
                    DGV2rowsAdd("-")
                    DGV2rowsAdd("Translate to fuzzy=" & "F9")
                    DGV2rowsAdd("Analyze document=" & "F5")
                    DGV2rowsAdd("Save translated file=" & ctrlKey & "+S")
                    DGV2rowsAdd("Commit segments=" & ctrlKey & "+F3")
                    DGV2rowsAdd("Run a QA check=" & ctrlKey & "+Q")
                    DGV2rowsAdd("Pretranslate=" & ctrlKey & "+F5")
                    DGV2rowsAdd("-")
                End If

                DGV2rowsAdd("About=F1")
            End If

            ' Clears any pre-selected cell so the menu does not open with a row already
            ' highlighted.
            If .SelectedCells.Count > 0 Then .SelectedCells(0).Selected = False
            ' The label column gets 64% and the shortcut column 35.8% of reZoom(230). If
            ' reZoom(230) returns 230, the widths round to 147 and 82, and the grid becomes 147 +
            ' 82 + 1 = 230 pixels wide.
            .Columns(1).Width = reZoom(230) * 0.64
            .Columns(2).Width = reZoom(230) * 0.358

            .Width = .Columns(1).Width + .Columns(2).Width + 1
            ' Right-aligns the menu to the form with a 24-pixel margin.
            .Left = Me.Width - .Width - 24
            ' Any label containing a hyphen anywhere, not only the "-" entries, becomes a 3-pixel
            ' grey separator, so menu labels must avoid hyphens. yPos sums the final heights of
            ' all filled rows to give the content height.
            For i = 0 To .Rows.Count - 1
                With .Rows(i)
                    If .Cells(1).Value IsNot Nothing Then
                        If .Cells(1).Value.ToString.IndexOf("-") > -1 Then
                            .Height = 3
                            .DefaultCellStyle.BackColor = Color.Gray
                        End If
                        yPos += .Height
                    End If
                End With
            Next
            .Columns(2).DefaultCellStyle.Font = uiSmallFont

            ' The height grows from 5 pixels in 5-pixel steps with a Refresh at each step, which
            ' animates the drop-down.
            .Height = 5
            .Visible = True
            .BringToFront()

            For i = 5 To yPos Step 5
                .Height = i
                .Refresh()
            Next

            ' The loop can stop up to 4 pixels short. For example, with yPos 243 it ends at 240,
            ' so the exact height is set here.
            .Height = yPos + 2
            ' If the grid reports a current cell, its row is reselected. Row 0, or no current
            ' cell, leaves nothing highlighted, because only i > 0 selects a row.
            If .CurrentCell Is Nothing Then
                i = 0
            Else
                i = .CurrentCell.RowIndex
            End If
            If i < 0 Then i = 0
            .ClearSelection()

            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            If i > 0 Then .Rows(i).Selected = True
            .BringToFront()
        End With
        ' Gives the menu keyboard focus so arrow keys and Enter reach it.
        ActiveControl = DataGridView2
        isGridKeyDown = tmpValue
        blockEvents = False
    End Sub

    ''' <summary>
    ''' Splits "label=shortcut" at the first "=". The joined string ", label,shortcut" is then split
    ''' on commas, so "About=F1" becomes the cells "", " About" and "F1". A comma inside a label or
    ''' shortcut would add cells and shift the values. Text without "=" (such as "-") gets an empty
    ''' shortcut.
    ''' </summary>
    Public Sub DGV2rowsAdd(ByVal theText As String)
        Dim i As Integer = theText.IndexOf("=")
        Dim theKey As String = ""
        If i > -1 Then
            theKey = theText.Substring(i + 1)
            theText = theText.Substring(0, i)
        End If
        DataGridView2.Rows.Add((", " & theText & "," & theKey).Split(","c))
    End Sub

    ''' <summary>
    ''' Requires at most 5 open tabs and more than 100 trimmed characters in dataBlock. It opens a
    ''' new tab slot, turns each line into a &lt;w:p type="txt"&gt; element inside a document
    ''' header, and writes the result to a fixed file name.
    ''' </summary>
    Public Sub convertText2xml()
        ' --Convert plain text to xml format for tabular display
        Dim xmlDoc As String
        ' Returns without a message and without changing busformReturn, unlike the short-text case
        ' below.
        If nbrTabs > 5 Then Return
        xmlDoc = dataBlock.Trim

        If xmlDoc.Length < 100 Then
            WfMessageBox("The text must have more than 100 characters", 0, "+Tools")
            busformReturn = 2
            Return
        End If
        ' fileChannel must point at the new slot before the fileEOL(fileChannel) lookups, so line
        ' endings come from the new channel's entry.
        fileChannel = nbrTabs
        nbrTabs = nbrTabs + 1

        catTool.singleParagraphs(xmlDoc, False, False)
        ' Escaping runs before any markup is inserted; escaping afterwards would also escape the
        ' inserted tags.
        xmlDoc = escapeXML_HTML(xmlDoc)
        trimWhiteSpaces(xmlDoc, "", 0)
        ' Each line ending becomes a closing tag, the line ending, and a new opening tag. With the
        ' prefix and suffix added below, "A<EOL>B" yields two paragraphs, A and B.
        xmlDoc = wReplace(xmlDoc, fileEOL(fileChannel), "</w:p>" & fileEOL(fileChannel) & "<w:p type=""txt"">", 0, 0, 0)
        xmlDoc = "<?xml version=""1.0"" encoding=""UTF-16""?><w:document type=""text""><body><w:p type=""txt"">" & xmlDoc
        ReplaceIfFound(xmlDoc, "<body>", fileEOL(fileChannel) & "<body>" & fileEOL(fileChannel), 0)

        xmlDoc = xmlDoc & "</w:p>" & fileEOL(fileChannel) & _
            "</body></w:document>" & fileEOL(fileChannel)

        ' Each call overwrites the same file in applicationDir.
        fileName(fileChannel, 0) = applicationDir & "pToolsDoc.xml"

        writeStringIntoFile(fileName(fileChannel, 0), xmlDoc)

    End Sub

    ''' <summary>
    ''' Does nothing when fnPtr(fileChannel, 3) is 8. Leaving restores the resting colours, but only
    ''' when the grid has rows, and then calls setAddressBar(True) in every other case.
    ''' </summary>
    Public Sub addressBox_Leave(sender As Object, e As EventArgs) Handles addressBox.Leave
        If fnPtr(fileChannel, 3) = 8 Then Return
        If dgvRowCount > 0 Then
            addressBox.BackColor = selectedTabBackColor
            addressBox.ForeColor = UItextColor
        End If

        setAddressBar(True)

    End Sub

    Public Sub addressBox_MouseLeave(sender As Object, e As EventArgs) Handles addressBox.MouseLeave
        ' Hover-out is ignored while the address box has focus, so its focused colours remain
        ' until the Leave event.
        If Me.ActiveControl.Name = "addressBox" Then Return
        If dgvRowCount > 0 Then
            addressBox.BackColor = selectedTabBackColor
            addressBox.ForeColor = UItextColor
        End If

    End Sub

    ''' <summary>
    ''' Resting colours are selectedTabBackColor with UItextColor, and active colours are
    ''' idleTabBackColor with gridTextColor. All of these handlers switch colours only when
    ''' dgvRowCount &gt; 0.
    ''' </summary>
    Private Sub searchBox_Leave(sender As Object, e As EventArgs) Handles searchBox.Leave
        If dgvRowCount > 0 Then
            searchBox.BackColor = selectedTabBackColor
            searchBox.ForeColor = UItextColor
        End If

        ' The typed text is kept only while a search is active, which is signalled by findNextIcon
        ' being visible.
        If findNextIcon.Visible = False Then searchBox.Text = ""

    End Sub

    Private Sub searchBox_Enter(sender As Object, e As EventArgs) Handles searchBox.Enter
        ' An empty box is refilled with this channel's last search text. SelectAll lets new typing
        ' replace it.
        If searchBox.Text = "" And findText(fileChannel).Length > 0 Then
            searchBox.Text = findText(fileChannel)
        End If
        If dgvRowCount > 0 Then
            searchBox.BackColor = idleTabBackColor
            searchBox.ForeColor = gridTextColor
            searchBox.SelectAll()
        End If
    End Sub

    Private Sub searchBox_MouseLeave(sender As Object, e As EventArgs) Handles searchBox.MouseLeave
        Dim tBox = DirectCast(sender, TextBox)
        If fnPtr(fileChannel, 3) = 8 Then Return
        If dgvRowCount > 0 Then
            searchBox.BackColor = selectedTabBackColor
            tBox.ForeColor = UItextColor
        End If
        ' Hover-out clears the box whenever findPrevIcon is hidden.
        If findPrevIcon.Visible = False Then searchBox.Text = ""

    End Sub
    Private Sub addressBox_MouseEnter(sender As Object, e As EventArgs) Handles addressBox.MouseEnter
        If fnPtr(fileChannel, 3) = 8 Then Return
        If dgvRowCount > 0 Then
            addressBox.BackColor = idleTabBackColor
            addressBox.ForeColor = gridTextColor
        End If
    End Sub

    Private Sub searchBox_MouseEnter(sender As Object, e As EventArgs) Handles searchBox.MouseEnter
        If fnPtr(fileChannel, 3) = 8 Then Return
        If dgvRowCount > 0 Then
            searchBox.BackColor = idleTabBackColor
            searchBox.ForeColor = gridTextColor
        End If

        ' On hover, the last search text is shown only while findNextIcon is visible.
        If searchBox.Text = "" And findText(fileChannel).Length > 0 And findNextIcon.Visible Then
            searchBox.Text = findText(fileChannel)
        End If

    End Sub


    Private Sub dataGridView2_CellMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView2.CellMouseEnter
        Dim myTip As String = ""
        ' Hints apply only while the menu is open. Separator rows (height 3) are neither selected
        ' nor given a hint.
        If Not modelessFormRunning = 2 Then Return          '   --seems to ignore mouse enter after mouse leave on DGV2
        If DataGridView2.Rows.Count < 1 Then Return
        If e.RowIndex < 0 Then Return
        If WebBrowserTarget.Visible Then Return
        With DataGridView2
            If .Rows(e.RowIndex).Cells(1).Value Is Nothing Then Return
            blockEvents = True
            If .Rows(e.RowIndex).Height > 5 Then
                .Rows(e.RowIndex).Selected = True
                ' Hints are chosen by the shortcut text in column 2, not by the label, so rows
                ' sharing a shortcut share a hint. Type 5 files use their own table.
                myTip = .Rows(e.RowIndex).Cells(2).Value.ToString
                If fnPtr(fileChannel, 3) = 5 Then
                    Select Case myTip
                        Case ctrlKey & "+F5"
                            myTip = "Pretranslates the entire document, using TM or MT."
                        Case "F5"
                            myTip = "Produces detailed stats, wordcount, TM leverage on the current document"
                        Case (ctrlKey & "+E")
                            myTip = "Attempts to open this file with the OS' default app (for the TXT extension, it's typically Notepad, or Textedit)."
                        Case (ctrlKey & "+F3")
                            myTip = "Updates all the document's translated segments in the current TM. Only if the current document was processed outside of +Tools."
                        Case (ctrlKey & "+S")
                            myTip = "Saves the translated document. If you preview it, close it after preview to free the DOCX file for further use."
                        Case "F9"
                            myTip = "Starts auto 'translation' at the current segment, using TM matches. Stops at the first TM match under the threshold (" & 1 & ")."
                        Case ctrlKey & "+Q"
                            myTip = "Checks the entire document and produces a detailed QA report. QA options are set up under Settings > QA."
                        Case (ctrlKey & "+" & altKey & "+Q")
                            myTip = "Runs a QA check on the entire file, using options set under ""Settings > QA"". Produces a detailed report."
                        Case Else
                            myTip = ""
                    End Select
                Else
                    Select Case myTip
                        Case (ctrlKey & "+A")
                            myTip = "Selects all lines."
                        Case (ctrlKey & "+B")
                            myTip = "Unselects all lines."
                        ' The FilterIsApplied test matches the one used when the menu was built,
                        ' so each Ctrl+R label gets its own hint.
                        Case (ctrlKey & "+R")
                            If FilterIsApplied(fileChannel) > 0 Then
                                myTip = "Reverse-selects all lines."
                            Else
                                myTip = "Reorganizes, removes deleted lines, whitespace. Options: remove tags, or reverse the file, or delete selected lines."
                            End If
                        Case (ctrlKey & "+V")
                            myTip = "Paste lines currently stored in +Tools' clipboard. Lines are pasted at the end of the current file."
                        Case (ctrlKey & "+E")
                            myTip = "Directly opens the file in the Operating System's default text editor for TXT/TMX/TBX files."
                        Case (ctrlKey & "+L")
                            myTip = "Applies a filter to the current file to select lines that pass certain criteria."
                        Case w160
                            myTip = "Custom export to a text-based format for applications like MT or AI training, etc."
                        Case (ctrlKey & "+" & altKey & "+T")
                            ' Web connections get no hint for Ctrl+Alt+T, since that shortcut is
                            ' Send commands there.
                            If fileName(fileChannel, 0).IndexOf("://") > -1 Then
                                myTip = ""
                            Else
                                myTip = "Exports to the required format."
                            End If
                        Case (ctrlKey & "+U")
                            myTip = "Selects lines that are considered suspicious, or malformed."
                        Case (ctrlKey & "+D")
                            myTip = "Appends (adds) another TM or glossary at the end of the current one."
                        Case "F2"
                            myTip = "Toggles between <two> columns (source and target), and <all> columns."
                        Case Else
                            myTip = ""
                    End Select

                End If
            End If
        End With
        ' The status bar is updated only when a first file name exists and the hint is longer than
        ' 2 characters. Otherwise the previous text stays until CellMouseLeave clears it.
        If fileName(0, 0).Length > 3 And myTip.Length > 2 Then
            ToolStripStatusLabel1.Text = myTip
            ToolStripStatusLabel1.Refresh()
        End If
        blockEvents = False
    End Sub

    Private Sub dataGridView2_CellMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView2.CellMouseLeave
        If fileName(0, 0).Length < 1 And nbrTabs < 2 Then Exit Sub
        ' Skipped while blockEvents is True, so a clear cannot interleave with CellMouseEnter
        ' writing a hint.
        If blockEvents Then Return
        If WebBrowserTarget.Visible Then Return
        If DataGridView2.Rows.Count < 1 Then Return
        If e.RowIndex < 0 Then Return
        ToolStripStatusLabel1.Text = ""
    End Sub

    Private Sub hamburgerMenu_MouseEnter(sender As Object, e As EventArgs) Handles iconHamburger.MouseEnter
        ' Any other open modeless panel (not 0 and not 2) is closed on hover, so it and the menu
        ' are never shown together.
        If modelessFormRunning <> 0 And modelessFormRunning <> 2 Then
            HideModeless()
        End If
        iconHamburger.BackColor = idleTabBackColor
    End Sub

    Private Sub hamburgerMenu_MouseLeave(sender As Object, e As EventArgs) Handles iconHamburger.MouseLeave
        iconHamburger.BackColor = selectedTabBackColor
    End Sub

    Private Sub hamburgerMenu_MouseUp(sender As Object, e As MouseEventArgs) Handles iconHamburger.MouseUp
        ' A True result from checkPreMT or finalizeCell cancels opening the menu.
        If checkPreMT() Then Return
        If finalizeCell(False) Then
            Return
        End If
        If vbBusy And blockEvents And isPcom Then Return
        showHideHamburgerMenu()
        ' Cleared here as well because the closing path of showHideHamburgerMenu leaves
        ' blockEvents unchanged.
        blockEvents = False
    End Sub

    Private Sub searchReplaceIcon_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles searchReplaceIcon.Click
        Dim i As Integer = 0
        Dim myFind As String = ""

        If busFormShown Or progressBarShown Then Return
        HideModeless()

        If WebBrowserTarget.Visible Then
            Return
        End If

        ' With no active search and no REPLACE dialog pending, the click is treated like Ctrl+F
        ' and passed to the grid key handler.
        If findNextIcon.Visible = False And busFormDialogName <> "REPLACE" Then
            busFormDialogName = ""
            DGV_KeyDown(searchReplaceIcon, New System.Windows.Forms.KeyEventArgs(Keys.Control Or Keys.F))
            Return
        End If

        busformReturn = 1
        busFormDialogName = ""      '    --to circumvent "searchAndReplace" find-replace IBF
        showBusForm("find")
        ' The dialog signals success by leaving busformReturn at 1. Any other value aborts.
        If busformReturn <> 1 Then Return
        If FR_FindText(fileChannel).Length < 1 Then
            WfMessageBox("Nothing to search!", 0, "Find-replace")
            Return
        End If
        If FR_FindText(fileChannel) = FR_ReplaceText(fileChannel) Then
            WfMessageBox("Find and Replace arguments are identical!", 0, "Find-replace")
            Return
        End If

        ' Web path: findText temporarily holds the find text for wfsSearchReplace and is then
        ' restored. The six cached blocks are emptied, and dataBlock is too when unfiltered and
        ' not type 5, so the page is redrawn from fresh data.
        If fileName(fileChannel, 0).IndexOf("://") > -1 Then
            myFind = findText(fileChannel)
            Dim myReplace As String = FR_FindText(fileChannel)
            findText(fileChannel) = myReplace
            If findText(fileChannel).Length > 0 Then
                wfsSearchReplace()
            End If
            findText(fileChannel) = myFind

            FR_FindText(fileChannel) = myReplace
            popFileVariables(5, False)
            For i = 0 To 5
                dataBlockCache(i) = ""
            Next
            If FilterIsApplied(fileChannel) < 1 And fnPtr(fileChannel, 3) <> 5 Then dataBlock = ""
            allowGoToLastLine = False
            displayEditorPage(True, False)
            Return
        End If
        i = 0
        ' The active filter type is saved in i because whole-file processing may invalidate it.
        ' Afterwards the filter is re-run through isFilteredFile(True) and typeOfFilter and
        ' FilterIsApplied are restored.
        If FilterIsApplied(fileChannel) > 0 And typeOfFilter(fileChannel) > 0 Then
            i = typeOfFilter(fileChannel)
            resetsingleBlock()
            singleBlock = ""
        End If
        If FR_FindText(fileChannel).Length > 0 Then
            myFind = findText(fileChannel)
            findText(fileChannel) = FR_FindText(fileChannel)
            theJob = 13
            processEntireFile("Find-replace")
            If i > 0 Then
                ' The warning appears only for files over 5,000,000 characters; smaller files are
                ' refiltered without a message.
                If flObject(fileChannel).bFileLenChars > 5000000L Then
                    WfMessageBox("The filter will be re-applied.~~This is necessary because the operation may have invalidated the filter.", 0, "+Tools")
                End If
                isFilteredFile(True)
                singleBlock = ""
                singleBlockPtr = ""
                typeOfFilter(fileChannel) = i
                FilterIsApplied(fileChannel) = 2
            End If
            findText(fileChannel) = myFind
        End If
        ' Emptying the caches makes displayEditorPage reload rather than show blocks from before
        ' the replacement.
        For i = 0 To 5
            dataBlockCache(i) = ""
        Next
        allowGoToLastLine = False
        displayEditorPage(True, False)
    End Sub


    Private Sub DGV_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles ResultsGrid.ColumnHeaderMouseClick
        If vbBusy And blockEvents And isPcom Then Return
        HideModeless()
        If dgvRowCount < 1 Then
            scrollToStart()
        End If
        ' Right-click: zeroing the xCol width entries before createColumns and equalizeColumns
        ' returns every column to its default width.
        If e.Button = MouseButtons.Right Then
            If WfMessageBox("Reset all column widths to default?", 1, "Right-click in column header") = 1 Then
                xCol(0, 0) = 0
                xCol(1, 0) = 0
                xCol(1, 1) = 0
                createColumns()
                equalizeColumns(0, tuSourceIdx)
                redrawEditor()
            End If
            Exit Sub
        End If

        showHelp(4, "Click in column header", "Toggles All-column / Source-Target view. A right-click resets all column widths to default.", 0, "")
        ' Both flags are cleared before the synthetic F2 is passed to DGV_KeyDown, which toggles
        ' the column view.
        dgvKeyPressed = False
        blockEvents = False
        DGV_KeyDown(ResultsGrid, _
            New KeyEventArgs(Keys.F2))
    End Sub

    ''' <summary>
    ''' Maps the cursor's Y offset within the track to a character offset (bBlockPointer), handles
    ''' the start and end zones, redraws the page and selects a row near its middle.
    ''' </summary>
    Private Sub myScrollbarScroll()
        '   --MouseMove or MouseUp more precise than doing the math to obtain pointer position
        If vbBusy And blockEvents And isPcom Then Return

        Dim myScrollPos As Integer
        Dim myIncrement As Long

        If blockEvents Then Return
        If dgvRowCount < 1 Then Return

        If flObject(fileChannel).bFileLenChars < 1 Or flObject(fileChannel).bStatus = 0 Then Return      '    --acFile
        myScrollHeight = gridMaxHeight - myScrollTop

        myScrollPos = myScrollCursor.Location.Y - myScrollTop
        ' Clamps the cursor so its bottom edge stays 2 pixels inside the track.
        If myScrollPos >= myScrollHeight - myScrollCursor.Height - 2 _
        Then myScrollPos = myScrollHeight - myScrollCursor.Height - 2

        ' The backoff is 500 or 2000, multiplied by 5 when fnPtr(fileChannel, 5) is 1 and by 2 for
        ' type 5. The largest value is 2000 × 5 × 2 = 20000.
        If fnPtr(fileChannel, 6) = 1 Then
            myIncrement = 500
        Else
            myIncrement = 2000
        End If
        If fnPtr(fileChannel, 5) = 1 Then
            myIncrement *= 5
        End If
        If fnPtr(fileChannel, 3) = 5 Then myIncrement *= 2

        '    --1000 chars = 3 lines. 1000 chars will approx hold a typical tu
        '        So if divisor is e.g. 100 and bblocksize = 500,000 then this means different lines within a block get bblockpointer calculted using increments of 5000 bytes, so there is a large increment/decrement. For average tus, this leads to scrolling using values between 15 and 150. This makes the progression uneven. As a result, we have to remove 2000 bytes to align throw the line we're looking for.
        If myScrollPos < 1 Then myScrollPos = 1
        ' The ratio is rounded to an integer, so positions jump coarsely. With 1,000,000
        ' characters, a 400-pixel track and position 100, 400/100 = 4 gives 250,000, and minus
        ' 2000 gives 248,000. At position 150, 2.67 rounds to 3, giving 333,333.
        flObject(fileChannel).bBlockPointer = CLng(flObject(fileChannel).bFileLenChars / CInt(myScrollHeight / myScrollPos))
        flObject(fileChannel).bBlockPointer -= myIncrement

        ' Files under 30% of fileBlockSize, or a cursor within 4 pixels of the top, always start
        ' at offset 0.
        If flObject(fileChannel).bFileLenChars < (fileBlockSize * 0.3) _
        Or myScrollPos < 4 Then flObject(fileChannel).bBlockPointer = 0
        ' The end and start zones are decided by myScrollPercent, not by the pixel position
        ' computed above.
        If flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - myIncrement _
        Or myScrollPercent > 98 Then
            scrollToEnd(False)
            '   --don't waft the pointer past the end of the file
        ElseIf flObject(fileChannel).bBlockPointer < 2 And myScrollPercent < 10 Then
            scrollToStart()
        Else
            ' With a loaded single block, the target goes into fnPtr(fileChannel, 2) instead. For
            ' example, 1,000,000 characters at 40% gives 399,000.
            If singleBlock.Length > 10 Then
                flObject(fileChannel).bBlockPointer = 1
                fnPtr(fileChannel, 2) = CInt(flObject(fileChannel).bFileLenChars * myScrollPercent / 100 - 1000)
            Else
                fnPtr(fileChannel, 2) = 1
                If flObject(fileChannel).bFileLenChars < 1000 Then
                    flObject(fileChannel).bBlockPointer = 1
                    If myScrollPercent < 1 Then
                        fnPtr(fileChannel, 2) = 1
                    End If
                Else
                    ' This overwrites the offset from the ratio above. With 1,000,000 characters,
                    ' a gridHeaderSize of 500 and 40%, the result is 9,995 × 40 = 399,800.
                    myIncrement = ((flObject(fileChannel).bFileLenChars - gridHeaderSize) / 100)
                    myIncrement *= myScrollPercent
                    flObject(fileChannel).bBlockPointer = myIncrement
                End If
            End If
            displayEditorPage(False, False)

            ' A page with fewer than 3 rows is treated as the end of the file.
            If dgvRowCount < 3 Then
                scrollToEnd(False)
                Exit Sub
            End If
            ' Picks the middle row. For example, 41 rows gives CInt(20.5) = 20, since VB rounds
            ' halves to even.
            fnPtr(fileChannel, 0) = CInt(dgvRowCount / 2)  '    --frLine

            If flObject(fileChannel).bFileLenChars > 1000 Then
                ' For files over 1000 characters, offsets near the header select the first row and
                ' offsets within 200 characters of the end select the last row.
                If flObject(fileChannel).bBlockPointer < gridHeaderSize + 100 Then
                    fnPtr(fileChannel, 0) = 0
                End If
                If flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - 200 Then
                    fnPtr(fileChannel, 0) = dgvRowCount - 1
                End If
            End If

            selectCell(False)
            blockEvents = False
        End If
    End Sub


End Class
