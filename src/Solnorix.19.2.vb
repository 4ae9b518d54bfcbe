' Event handlers and helpers on the main form that drive the editor's chrome: hover and focus
' colouring of the address and search boxes, status-bar hints for the shortcut list in
' DataGridView2, the slide-open file-properties panel, the find and find-replace buttons,
' drag-and-drop of files into a tab, and the custom scrollbar. Most handlers first check shared
' form state (WebBrowserTarget visibility, blockEvents, modelessFormRunning, dgvRowCount, the
' per-tab arrays indexed by fileChannel) and return early, so the order of those guards matters.
' The custom scrollbar works in three steps: MouseDown records the grab offset, MouseMove moves
' the cursor and updates myScrollPercent, and MouseUp hands off to myScrollbarScroll, which turns
' the position into a block pointer and redraws the page. showHideFileProperties fills the shared
' zh array, and processDragDrop also reads its file paths from zh.
Option Strict Off
Option Explicit On
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Net.Http
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form


    Public Sub addressBox_MouseLeave(sender As Object, e As EventArgs) Handles addressBox.MouseLeave
        ' Keeps the highlight while the address box has focus; the colours are only restored once
        ' focus has moved elsewhere and the grid holds rows.
        If Me.ActiveControl.Name = "addressBox" Then Return
        If dgvRowCount < 1 Then Return
        addressBox.BackColor = selectedTabBackColor
        addressBox.ForeColor = UItextColor
    End Sub

    Private Sub searchBox_Leave(sender As Object, e As EventArgs) Handles searchBox.Leave
        If dgvRowCount > 0 Then
            searchBox.BackColor = selectedTabBackColor
            searchBox.ForeColor = UItextColor
        End If

        'Don't erase the search text if the box looses focus, in order to facilitate continuously changing 'regex'
        If Not findNextIcon.Visible Then searchBox.Text = ""
    End Sub

    Private Sub searchBox_Enter(sender As Object, e As EventArgs) Handles searchBox.Enter
        ' Refills an empty box with the current tab's last search text, so reopening the search
        ' box shows the previous pattern.
        If searchBox.Text = "" And findText(fileChannel).Length > 0 Then
            searchBox.Text = findText(fileChannel)
        End If

        ' The idle colours mark the box as active, and SelectAll lets the first keystroke replace
        ' the recalled text.
        If dgvRowCount > 0 Then
            searchBox.BackColor = idleTabBackColor
            searchBox.ForeColor = gridTextColor
            searchBox.SelectAll()
        End If
    End Sub

    Private Sub searchBox_MouseLeave(sender As Object, e As EventArgs) Handles searchBox.MouseLeave
        Dim myBox As TextBox = sender
        ' When fnPtr(fileChannel, 3) is 8, hovering leaves the box's colours and text untouched.
        If fnPtr(fileChannel, 3) = 8 Then Return

        If dgvRowCount > 0 Then
            searchBox.BackColor = selectedTabBackColor
            myBox.ForeColor = UItextColor
        End If
        ' The text is only cleared when the find-previous icon is hidden; while the search bar is
        ' shown the pattern stays in the box.
        If findPrevIcon.Visible Then Return
        searchBox.Text = ""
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

        ' Restores the stored search text on hover only while the search bar (findNextIcon) is
        ' shown, which mirrors the clearing done in searchBox_MouseLeave.
        If searchBox.Text = "" And findText(fileChannel).Length > 0 And findNextIcon.Visible Then searchBox.Text = findText(fileChannel)
    End Sub

    ''''DGV2 Events''''
    ''''''''''''''''''

    Private Sub dataGridView2_CellMouseEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView2.CellMouseEnter
        Dim s As String = ""
        ' Hints are only produced while modelessFormRunning is 2 and the hovered row is a real
        ' data row (RowIndex 0 or more).
        If modelessFormRunning <> 2 Or DataGridView2.Rows.Count < 1 Or e.RowIndex < 0 Then Return
        If WebBrowserTarget.Visible Then Return

        With DataGridView2
            If .Rows.Item(e.RowIndex).Cells(1).Value Is Nothing Then Return
            ' blockEvents is raised while the row is selected and the label is rewritten, and
            ' dataGridView2_CellMouseLeave returns early while it is set, so the hint is not wiped
            ' halfway through the update.
            blockEvents = True  'avoids playing with cursors at `click` step.
            ' Rows 5 pixels high or less get no hint; s stays empty and the status label is
            ' cleared.
            If .Rows.Item(e.RowIndex).Height > 5 Then
                .Rows.Item(e.RowIndex).Selected = True
                ' Column 2 holds the shortcut text, for example ctrlKey + "+S", and it is matched
                ' against the same concatenations below to choose the hint.
                s = .Rows.Item(e.RowIndex).Cells(2).Value.ToString
                ' A value of 5 in fnPtr(fileChannel, 3) marks a translating document, which has
                ' its own shortcut list and so its own hints.
                If fnPtr(fileChannel, 3) = 5 Then
                    'translate list
                    Select Case s
                        Case ctrlKey + "+F5" : s = "Pretranslates the entire document, using TM or MT."
                        Case "F5" : s = "Produces detailed stats, wordcount, TM leverage on the current document"
                        Case ctrlKey + "+E" : s = "Attempts to open this file with the OS' default app (for the TXT extension, it's typically Notepad, or Textedit)."
                        Case ctrlKey + "+F3" : s = "Updates all the document's translated segments in the current TM. Only if the current document was processed outside of +Tools."
                        Case ctrlKey + "+S" : s = "Saves the translated document. If you preview it, close it after preview to free the DOCX file for further use."
                        Case "F9" : s = "Starts auto 'translation' at the current segment, using TM matches. Stops at the first TM match under the threshold (" + CStr(1) + ")."
                        Case ctrlKey + "+Q" : s = "Checks the entire document and produces a detailed QA report. QA options are set up under Settings > QA."
                        Case ctrlKey + "+" + altKey + "+Q" : s = "Runs a QA check on the entire file, using options set under ""Settings > QA"". Produces a detailed report."
                        Case Else : s = ""
                    End Select
                Else
                    Select Case s
                        Case ctrlKey + "+A" : s = "Selects all lines."
                        Case ctrlKey + "+B" : s = "Unselects all lines."
                        ' The same shortcut gets a different hint depending on whether a filter is
                        ' applied to the current tab.
                        Case ctrlKey + "+R" : If FilterIsApplied(fileChannel) > 0 Then s = "Reverse-selects all lines." Else s = "Reorganizes, removes deleted lines, whitespace. Options: remove tags, or reverse the file, or delete selected lines."
                        Case ctrlKey + "+V" : s = "Paste lines currently stored in +Tools' clipboard. Lines are pasted at the end of the current file."
                        Case ctrlKey + "+E" : s = "Directly opens the file in the Operating System's default text editor for TXT/TMX/TBX files."
                        Case ctrlKey + "+L" : s = "Applies a filter to the current file to select lines that pass certain criteria."
                        Case w160 : s = "Custom export to a text-based format for applications like MT or AI training, etc."
                        ' For addresses containing "://" (TMS or web), no export hint is shown.
                        Case ctrlKey + "+" + altKey + "+T" : If fileName(fileChannel, 0).IndexOf("://") > -1 Then s = "" Else s = "Exports to the required format."
                        Case ctrlKey + "+U" : s = "Selects lines that are considered suspicious, or malformed."
                        Case ctrlKey + "+D" : s = "Appends (adds) another TM or glossary at the end of the current one."
                        Case "F2" : s = "Toggles between <two> columns (source and target), and <all> columns."
                        Case Else : s = ""
                    End Select
                End If
            End If
        End With
        ToolStripStatusLabel1.Text = s
        ToolStripStatusLabel1.Refresh()
        blockEvents = False
    End Sub

    Private Sub dataGridView2_CellMouseLeave(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView2.CellMouseLeave
        If blockEvents Or WebBrowserTarget.Visible Then Return
        If DataGridView2.Rows.Count < 1 Or e.RowIndex < 0 Then Return
        ToolStripStatusLabel1.Text = ""
    End Sub

    Private Sub hamburgerMenu_MouseEnter(sender As Object, e As EventArgs) Handles iconHamburger.MouseEnter
        ' Any open modeless panel is hidden when the pointer reaches the menu icon, except when
        ' modelessFormRunning is 0 (none) or 2.
        If modelessFormRunning <> 0 And modelessFormRunning <> 2 Then HideModeless()
        iconHamburger.BackColor = idleTabBackColor
    End Sub

    Private Sub hamburgerMenu_MouseLeave(sender As Object, e As EventArgs) Handles iconHamburger.MouseLeave
        iconHamburger.BackColor = selectedTabBackColor
    End Sub

    Private Sub hamburgerMenu_MouseUp(sender As Object, e As MouseEventArgs) Handles iconHamburger.MouseUp
        ' A file name shorter than 2 characters means no file is loaded in this tab, so there is
        ' no menu to show.
        If fileName(fileChannel, 0).Length() < 2 Then Return
        ' checkPreMT and finalizeCell both return True when the click must be dropped, so a
        ' pending state is settled before the menu can open.
        If checkPreMT() Then Return
        If finalizeCell(False) Then Return
        If vbBusy And blockEvents And isPcom Then Return
        showHideHamburgerMenu()
        blockEvents = False
    End Sub

    Private Sub searchReplaceIcon_Click(sender As Object, e As EventArgs) Handles searchReplaceIcon.Click
        Dim j As Integer = 0
        Dim cacheFindtext As String = ""
        If busFormShown Or progressBarShown Then Return
        HideModeless()
        If WebBrowserTarget.Visible Then Return

        '1789
        If Not findNextIcon.Visible And busFormDialogName <> "REPLACE" Then
            busFormDialogName = ""
            DGV_KeyDown(searchReplaceIcon, New KeyEventArgs(Keys.Control + Keys.F))
            Return  'standard case (shows searchbox)
        End If

        '1789 the searchbox is already active, and the user wants to replace its text:
        busformReturn = 1   'if the user cancels...
        busFormDialogName = ""
        showBusForm("find")

        If busformReturn <> 1 Then Return
        If FR_FindText(fileChannel).Length() < 1 Then
            WfMessageBox("Nothing to search!", 0, "Find-replace")
            Return
        End If
        ' Identical find and replace texts are refused, because the replace would change nothing.
        If FR_FindText(fileChannel) = FR_ReplaceText(fileChannel) Then
            WfMessageBox("Find and Replace arguments are identical!", 0, "Find-replace")
            Return
        End If

        ' Web or TMS documents are replaced through wfsSearchReplace. findText is swapped for the
        ' replace dialog's find text only for that call and then restored, so the search bar keeps
        ' its own pattern.
        If fileName(fileChannel, 0).IndexOf("://") > -1 Then 'TMS or web
            cacheFindtext = findText(fileChannel)
            Dim s2 As String = FR_FindText(fileChannel)
            findText(fileChannel) = s2
            If findText(fileChannel).Length > 0 Then wfsSearchReplace()
            findText(fileChannel) = cacheFindtext
            FR_FindText(fileChannel) = s2
            popFileVariables(5, False)

            ' Clearing the six dataBlockCache slots forces displayEditorPage to reload from the
            ' source rather than show stale cached blocks.
            For j = 0 To 5
                dataBlockCache(j) = ""
            Next j
            ' dataBlock is kept when a filter is applied or the document is a translating one
            ' (mode 5).
            If FilterIsApplied(fileChannel) < 1 And fnPtr(fileChannel, 3) <> 5 Then dataBlock = ""
            allowGoToLastLine = False
            displayEditorPage(True, False)
            Return
        End If

        'locals
        '1645 - reload completely when done
        Dim toggleFilter As Integer = 0
        ' A filter can be made stale by replacing text, so its type is saved here, the filter is
        ' dropped for the whole-file pass and it is reapplied afterwards.
        If FilterIsApplied(fileChannel) > 0 And typeOfFilter(fileChannel) > 0 Then
            toggleFilter = typeOfFilter(fileChannel)
            resetsingleBlock()
            singleBlock = ""    'force definetly reload as as `find` box might have toggled open (-related code)
        End If

        If FR_FindText(fileChannel).Length > 0 Then
            cacheFindtext = findText(fileChannel)
            findText(fileChannel) = FR_FindText(fileChannel)
            ' theJob = 13 selects the find-replace job that processEntireFile runs over every line
            ' of the local file.
            theJob = 13
            processEntireFile("Find-replace")
            If toggleFilter > 0 Then
                ' The notice about reapplying the filter is shown only for files over 5,000,000
                ' characters; smaller files are refiltered silently.
                If flObject(fileChannel).bFileLenChars > 5000000 Then _
                WfMessageBox("The filter will be re-applied.~~This is necessary because the operation may have invalidated the filter.", 0, "+Tools")
                isFilteredFile(True)
                singleBlock = ""
                singleBlockPtr = ""
                typeOfFilter(fileChannel) = toggleFilter
                ' Restores the saved filter type and marks the filter as applied again after
                ' isFilteredFile has rebuilt it.
                FilterIsApplied(fileChannel) = 2
            End If
            findText(fileChannel) = cacheFindtext
        End If

        For j = 0 To 5
            dataBlockCache(j) = ""
        Next

        allowGoToLastLine = False
        displayEditorPage(True, False)
    End Sub


    ''' <summary>
    ''' Slides the file-properties panel (DataGridView2) open or shut. It closes when openIt is
    ''' False or when the panel is already showing (modelessFormRunning = 4), so repeated calls with
    ''' True still toggle it. isGridKeyDown is raised while the panel is built and restored to its
    ''' saved value on each of the three exit paths.
    ''' </summary>
    Public Sub showHideFileProperties(openIt As Boolean)
        Dim i As Integer = 0
        Dim saveThis As Boolean = isGridKeyDown
        Dim thisW As Integer, k As Integer, vargh As Integer
        Dim mystring As String = "", filesizeStr As String = ""
        Dim executeMe As String = ""
        isGridKeyDown = True
        With DataGridView2
            If openIt = False Or modelessFormRunning = 4 Then 'hide 
                thisW = .Width
                ' The closing animation shrinks the width by 25 pixels per step and refreshes DGV
                ' each time, so the grid underneath is repainted as the panel narrows.
                For i = thisW To 1 Step -25
                    .Width = i
                    DGV.Refresh()
                Next i
                .Visible = False
                modelessFormRunning = 0
                isGridKeyDown = saveThis
                Return
            End If
            .Columns.Item(0).Visible = False
            .Columns.Item(1).Visible = True
            .Columns.Item(2).Visible = True
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            HideModeless()
            'the hideModeless() call affects blockEvents. So:
            If flObject(fileChannel).bStatus = 0 Then isGridKeyDown = saveThis : Return  'there does not seem to be a file opened.
            ' Local files are described as "label=value" items separated by ";", and the split
            ' further down turns each item into one grid row.
            If fileName(fileChannel, 0).IndexOf("://") = -1 Then
                mystring = "Header="
                mystring += ";    Date created=" + fileDetails(2)
                mystring += ";    Created by=" + fileName(fileChannel, 5)
                mystring += ";    Source lang.=" + flObject(fileChannel).bSourceLang
                mystring += ";    Target lang.=" + flObject(fileChannel).bTargetLang
                mystring += ";    Format=" + fileDetails(0)
                ' " = " yields a row with empty label and value, which serves as a spacer between
                ' the header block and the file specs.
                mystring += "; = ;File specs="
                Dim fileSize As Long = flObject(fileChannel).bFileLenChars
                ' A bUnicode value of 2 doubles the character count to get bytes. For example,
                ' 2,048,000 characters become 4,096,000 bytes, and 4,096,000 / 1,024,000 is shown
                ' as "4.00 Mb".
                If flObject(fileChannel).bUnicode = 2 Then fileSize = fileSize * 2

                mystring += ";    File size=" + String.Format("{0:###,###0.00}", fileSize / 1024000) + " Mb;"
                mystring += ";    Encoding=" + fileDetails(1) + ", "
                'display line-end type (CR, LF, CR+LF) instead of cut/crlf or not.
                executeMe = fileEOL(fileChannel)
                ' The end-of-line type is shown by comparing fileEOL: w10 is reported as "LF
                ' only", w13 as "CR only", and any other value as "CR+LF".
                If executeMe = w10 Then
                    mystring += "LF only"
                Else
                    If executeMe = w13 Then
                        mystring += "CR only"
                    Else
                        mystring += "CR+LF"
                    End If
                End If
                ' A line count of 0 means the lines have not been counted yet, so the user is
                ' pointed to F5.
                If fnPtr(fileChannel, 7) = 0 Then filesizeStr = "(unknown - F5:count)" _
            Else filesizeStr = String.Format("{0:#,##0}", fnPtr(fileChannel, 7))
                mystring += ";    Total lines=" + filesizeStr + ";"

                ' The selected-line count is shown only when FilterIsApplied is exactly 1.
                If FilterIsApplied(fileChannel) = 1 Then
                    If fnPtr(fileChannel, 8) = 0 Then
                        filesizeStr = "(unknown)"
                    Else
                        filesizeStr = String.Format("{0:#,##0}", fnPtr(fileChannel, 8))
                    End If
                    mystring += ";    Select. lines=" + filesizeStr + ";"
                End If

                '120216- replace old code with a simpler formula that includes the need to display encoding, LF/CR/CRLF states.
                thisW = reZoom(351)  '(screenzoom * 351) \ 100
            Else ' =================================================web url
                ' Web documents show the details text in fileDetails(3), with "SVersion"
                ' relabelled, and use a wider panel (491 before zoom).
                mystring = wReplace(fileDetails(3), "SVersion", "WFS version", 0, 0, 0)
                thisW = reZoom(491)
            End If
            ' The label column takes 30% of the width and the value column 70%. With thisW = 351
            ' that gives widths of about 105 and 246.
            .Columns.Item(1).Width = thisW * 0.3
            .Columns.Item(2).Width = thisW * 0.7

            'populate grid with retrieved internal file data
            mystring += "; = ;"
            ' The trailing "; = ;" adds a final spacer row, and the empty piece after the last ";"
            ' has no "=" and so adds no row.
            zh = mystring.Split(";")
            .Rows.Clear()
            .ShowCellToolTips = False
            Dim rowNewIdx As Integer = 0
            ReDim tuFields(3)
            For i = 0 To zh.Length - 1
                ' k is one past the position of the first "=", so items without "=" give k = 0 and
                ' are skipped, while values that contain "=" keep their later "=" characters.
                k = zh(i).IndexOf("=") + 1
                If k > 0 Then
                    tuFields(0) = ""
                    tuFields(1) = wMid(zh(i), 1, k - 1)
                    tuFields(2) = wMid(zh(i), k + 1, -1)
                    .Rows.Add(tuFields)
                    ' Row height follows the UI font. For example, a 9-point font gives 9 × 2.3 =
                    ' 20.7 pixels.
                    .Rows.Item(rowNewIdx).Height = uiFont.Size * 2.3
                    rowNewIdx += 1
                End If
            Next

            ' tuFields is redimensioned back to 12 so that code sharing this array with the editor
            ' grid finds its usual size.
            ReDim tuFields(12)

            'we set the area to fit inside the editor grid layout: width is a screen percentage depending on screen resolution.
            k = iconFileProperties.Top - 16   'hideDepth
            .Left = DGV.Left
            .Visible = True
            .RowsDefaultCellStyle.Padding = (New Padding(1))
            .BringToFront()
            .Top = k 'hideDepth
            .Height = 1
            .Width = 1
            If .Rows.Count > 0 Then
                ' k is reused here as the panel's final height: one row height per added row plus
                ' 4 pixels.
                .Height = rowNewIdx * .Rows.Item(0).Height + 4
                k = rowNewIdx * .Rows.Item(0).Height + 4
            End If
            ' The opening animation widens the panel 16 pixels per step while vargh grows the
            ' height by one row per step, capped near k; the exact size is set after the loop.
            For i = 1 To thisW - 15 Step 16
                .Width = i
                If vargh > k Then vargh = k
                vargh += .Rows.Item(0).Height
                .Height = vargh
                waitMilliSeconds(1, True)
                .Refresh()
            Next i
            .Width = thisW
            .Height = k
            .TabStop = False
            .Refresh()

            ' A value of 4 marks the properties panel as open; filePropertiesIcon_Click and the
            ' close test above both rely on it.
            modelessFormRunning = 4

            Me.ActiveControl = DataGridView2
            ' Clearing DGV's current cell and the panel's selection leaves no highlighted row in
            ' either grid.
            DGV.CurrentCell = Nothing
            .ClearSelection()

            isGridKeyDown = saveThis
        End With
    End Sub


    'the Text has been "browsed" (via the GUI) or dropped into the URL box and "Validate ▼" clicked.
    Public Sub processDragDrop()
        ' Only the first path in zh is opened, because the loop exits after handling it.
        If WebBrowserTarget.Visible Then Return
        Dim n As Integer
        For Each s As String In zh
            Timer1.Stop()
            timerIsStarted = False
            n = s.Length() - 5
            If n < 1 Then n = 1
            ' At most 5 tabs can be open; with nbrTabs already at 5 the drop is refused before
            ' anything is closed.
            If nbrTabs > 4 Then
                WfMessageBox("All 5 tabs are used.~~Please close one tab to make space for the new file.", 0, "+Tools")
                Return
            End If

            addressBox.Text = s

            ' closeBinaryFile is called before the tab counters change.
            closeBinaryFile()
            HideModeless()
            modelessFormRunning = 0
            iconBrowse.ForeColor = UItextColor

            ' A first tab with a name shorter than 4 characters is treated as empty, which resets
            ' the tab count so that the file opens in tab 0.
            If fileName(0, 0).Length < 4 Then nbrTabs = 0
            If nbrTabs > 0 Then
                'multiwindows
                If fileName(fileChannel, 0).Length > 0 Then
                    fileChannel = nbrTabs
                    nbrTabs = nbrTabs + 1
                End If
            Else
                fileChannel = 0
                nbrTabs = 1
            End If

            Me.BringToFront()

            ' Clearing the source language makes userOpensFile work it out again for the new
            ' document.
            flObject(fileChannel).bSourceLang = ""  'only if new document selected via "browse"
            userOpensFile(s)
            Exit For
        Next

    End Sub

    Private Sub dataGridView2_Keydown(sender As Object, e As KeyEventArgs) Handles DataGridView2.KeyDown
        'Shift up-down selection to open documents with <return>
        If WebBrowserTarget.Visible Then
            e.SuppressKeyPress = True
            setActiveControl(False)
            timedKeyCode = e.KeyCode + 1000
            Return
        End If

        ' Return reads the chosen row with getDGV2key, hides the panel and starts Timer1 with
        ' function -313, so the action runs from the timer after this key event has finished.
        If e.KeyCode = Keys.Return Then
            e.SuppressKeyPress = True
            getDGV2key()
            timerFunctionNumber = -313
            makeGridView2Visible(False, False)
            Timer1.Start()
            timerIsStarted = True
        End If
        If e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            HideModeless()
        End If
    End Sub

    Private Sub filePropertiesIcon_Click(sender As Object, e As EventArgs) Handles iconFileProperties.Click
        ' Passing True only when the panel is not already showing makes the icon a toggle.
        showHideFileProperties(modelessFormRunning <> 4)
    End Sub

    Private Sub changeColumns()
        '20200702 checked bilingual log build, ok- don't change.

        Dim w As Boolean = findNextIcon.Visible
        If WebBrowserTarget.Visible Then
            Return
        End If
        'when pressing f2: control never passes the click focus to grid until a click event takes place. no handlers.
        If gridEditBox.Visible Or fnPtr(fileChannel, 3) = 5 Then Return  'a translating file was loaded (based on file header)

        'process column change
        If fnPtr(fileChannel, 4) <> 0 Then fnPtr(fileChannel, 4) = 0 Else fnPtr(fileChannel, 4) = 1
        pushFileVariables(9, False)      'data from edited column is preserved
        redrawEditor()      'redraw all columns
        popFileVariables(9, False)
        displayEditorPage(True, False)
        ' The search bar's visibility is saved in w before the redraw and restored here, because
        ' redrawing the editor can change it.
        showSearchBar(w)
        suspendDisplay = False
        blockEvents = False
        Return
    End Sub

    Private Sub MouseDownOutside(sender As Object, e As MouseEventArgs) Handles searchReplaceIcon.MouseDown, findNextIcon.MouseDown, findPrevIcon.MouseDown
        HideModeless()
    End Sub

    Private Sub MyScrollCursorMouseDown(sender As Object, e As MouseEventArgs) Handles myScrollCursor.MouseDown
        If WebBrowserTarget.Visible Then Return
        HideModeless()
        isCursorMouseDown = True
        ' mouseCursorOffset is the distance from the cursor's top edge to the point where it was
        ' grabbed, so dragging keeps that point under the mouse.
        mouseCursorOffset = Cursor.Position.Y() - Me.Top - myScrollCursor.Top
        LabelProgress.Text = "100%"
        ' The label is auto-sized to fit "100%" and then its width is fixed, so it keeps a
        ' constant width and position as the percentage text changes during the drag.
        LabelProgress.AutoSize = True
        Dim myWidth As Integer = LabelProgress.Width
        LabelProgress.AutoSize = False
        LabelProgress.Width = myWidth
        LabelProgress.Left = myScrollCursor.Left - myWidth - 2
        LabelProgress.Visible = True
        LabelProgress.ForeColor = UItextColor
        LabelProgress.BackColor = idleTabBackColor
    End Sub

    Private Sub myScrollCursor_MouseMove(sender As Object, e As MouseEventArgs) Handles myScrollCursor.MouseMove
        If WebBrowserTarget.Visible Then Return
        Dim me1 As Label = sender
        If isCursorMouseDown Then
            Dim tempY As Integer = Cursor.Position.Y - Me.Top
            Dim tmptop As Integer = tempY - me1.Top
            If Math.Abs(tmptop - oldTopOfCursor) < 3 Then Return 'so that scroll effect does not freeze Solnorix when quickly scrolling.
            oldTopOfCursor = tmptop
            ' The cursor top is clamped to 2 pixels below myScrollTop, and the bottom clamp below
            ' keeps its bottom edge within the track.
            If tempY - mouseCursorOffset < myScrollTop + 2 Then
                tempY = myScrollTop + mouseCursorOffset + 2
            End If
            If tempY + myScrollCursor.Height - mouseCursorOffset > myScrollTop + myScrollHeight + 2 Then  'cursor is too low
                tempY = myScrollTop + myScrollHeight + mouseCursorOffset - myScrollCursor.Height + 2
            End If
            myScrollCursor.Top = tempY - mouseCursorOffset
            'now recalculate the scroll percentage from cursor position.

            If myScrollPercent > 50 Then
                'changed logic 20181019.
                'Now: use scroll percentage, based on height, percentage- and use the fnPtr(fileChannel, 2) edit function without using the fnptr() value anymore.
                If myScrollHeight - myScrollCursor.Height > 0 Then _
            myScrollPercent = (tempY - myScrollTop) / (myScrollHeight - myScrollCursor.Height) * 100
            Else
                If myScrollHeight > 0 Then _
                myScrollPercent = (tempY - myScrollTop) / myScrollHeight * 100
            End If
            ' Anything above 98% is rounded up to 100%.
            If myScrollPercent > 98 Then
                myScrollPercent = 100   'you may not get to the end of file because of 1000- offset, which makes you miss the end of each block.
            End If
            'allow display of percentage while sliding the scroll thing.
            LabelProgress.Top = myScrollCursor.Top - 18          'just above the scroll cursor.
            LabelProgress.Text = CStr(myScrollPercent) + "%"
        End If
    End Sub

    Private Sub myScrollCursorMouseUp(sender As Object, e As MouseEventArgs) Handles myScrollCursor.MouseUp
        ' finalizeCell runs first so an open cell edit is closed before the view moves; if it
        ' returns True, nothing else happens.
        If finalizeCell(False) Then Return    'to avoid stacking editboxes. problem: nothing happens anymore if cellInProgress().

        If WebBrowserTarget.Visible Then Return
        If isCursorMouseDown Then
            isCursorMouseDown = False
            ' The page is only reloaded if this mouse-up ends a drag that started on the cursor.
            myScrollbarScroll()
        End If
        '240120 pause function 
        If LabelProgress.Top < ProgressBar1.Top + 2 And catProgress And fnPtr(fileChannel, 3) = 5 Then
            'restore original cat function
            refreshTranslationProgress()
        Else
            setLabelProgress()
        End If
    End Sub

    Private Sub myScrollbarScroll()

        If vbBusy And blockEvents And isPcom Then Return
        If blockEvents Or dgvRowCount < 1 Then Return
        If flObject(fileChannel).bFileLenChars < 1 Or flObject(fileChannel).bStatus = 0 Then Return
        ' The track height is recalculated on each call from the current grid height, so the
        ' position maps correctly after a resize.
        myScrollHeight = gridMaxHeight - myScrollTop
        Dim yy As Integer = myScrollCursor.Location.Y - myScrollTop 'cursor ypos in the grid


        ' yy is clamped so the cursor's bottom stays 2 pixels inside the track, and later to at
        ' least 1 to avoid division by zero.
        If yy >= myScrollHeight - myScrollCursor.Height - 2 Then yy = myScrollHeight - myScrollCursor.Height - 2
        Dim scrollPtrOffset As Long

        'for browse()
        If fnPtr(fileChannel, 6) = 1 Then
            scrollPtrOffset = (10 * 50)
        Else
            scrollPtrOffset = (10 * 200)
        End If
        'for newText() allow 1 extra line because data will be shifted down. this will force a line above the first one, disapear at bottom.
        If fnPtr(fileChannel, 5) = 1 Then scrollPtrOffset *= 5
        If fnPtr(fileChannel, 3) = 5 Then scrollPtrOffset *= 2
        If yy < 1 Then yy = 1
        ' The rough pointer is the file length divided by the rounded ratio of track to position.
        ' For example, 1,000,000 characters with track 400 and yy 100 gives 1,000,000 / 4 =
        ' 250,000, then 248,000 after a 2,000 offset.
        flObject(fileChannel).bBlockPointer = flObject(fileChannel).bFileLenChars / CInt(myScrollHeight / yy)

        flObject(fileChannel).bBlockPointer -= scrollPtrOffset
        ' Small files (under 30% of one block) and a cursor within 3 pixels of the top always
        ' restart from pointer 0.
        If flObject(fileChannel).bFileLenChars < fileBlockSize * 0.3 Or yy < 4 Then flObject(fileChannel).bBlockPointer = 0

        ' The rough pointer only decides between jumping to the end, the start, or a position in
        ' between; the later branches overwrite it.
        If flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - scrollPtrOffset Or myScrollPercent > 98 Then
            scrollToEnd(False)
        Else
            'let's see if the end has been reached. 040521
            If flObject(fileChannel).bBlockPointer < 2 And myScrollPercent < 10 Then
                scrollToStart()

            Else
                ' When singleBlock holds the data, the pointer stays at 1 and the target is passed
                ' as a character position in fnPtr(fileChannel, 2) instead. For example, 200,000
                ' characters at 50% gives 99,000.
                If singleBlock.Length > 10 Then
                    flObject(fileChannel).bBlockPointer = 1
                    fnPtr(fileChannel, 2) = flObject(fileChannel).bFileLenChars * myScrollPercent / 100 - 1000
                Else
                    fnPtr(fileChannel, 2) = 1   'new feature to detect end or begining of file while browsing. at this time, it instruct that the grid is inverted (c to T to S).
                    If flObject(fileChannel).bFileLenChars < 1000 Then
                        flObject(fileChannel).bBlockPointer = 1
                        If myScrollPercent < 1 Then fnPtr(fileChannel, 2) = 1

                    Else
                        ' For large files the pointer is the percentage of the data length after
                        ' the header. For example, (100,000 − gridHeaderSize) / 100 × 40 puts it
                        ' at 40% of that length.
                        scrollPtrOffset = (flObject(fileChannel).bFileLenChars - gridHeaderSize) / 100
                        scrollPtrOffset *= myScrollPercent
                        flObject(fileChannel).bBlockPointer = scrollPtrOffset

                    End If

                End If
                displayEditorPage(False, False)
                ' With fewer than 3 rows shown, the view snaps to the end of the file.
                If dgvRowCount < 3 Then scrollToEnd(False) : Return

                'leave nearest cell to mouse pointer top of grid
                fnPtr(fileChannel, 0) = CInt(dgvRowCount / 2)    '1.28 correction for small rows wrongly positioned
                If flObject(fileChannel).bFileLenChars > 1000 Then
                    ' Near the start or end of the file, the first or last row is selected instead
                    ' of the middle one.
                    If flObject(fileChannel).bBlockPointer < gridHeaderSize + 100 Then fnPtr(fileChannel, 0) = 0
                    If flObject(fileChannel).bBlockPointer > flObject(fileChannel).bFileLenChars - 200 Then fnPtr(fileChannel, 0) = dgvRowCount - 1
                End If
                selectCell(False)
                blockEvents = False 'blocks while user releases mouse button, typically after scroolbar in some histeric function.
            End If
        End If
    End Sub


    Private Sub DGV_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DGV.ColumnHeaderMouseClick
        If vbBusy And blockEvents And isPcom Then Return
        HideModeless()
        If dgvRowCount < 1 Then scrollToStart()

        'no need for individual column change.
        If e.Button = MouseButtons.Right Then
            If WfMessageBox("Reset all column widths to default?", 1, "Right-click in column header") = 1 Then
                xCol(0, 0) = 0 : xCol(1, 0) = 0
                xCol(1, 1) = 0
                createColumns()
                equalizeColumns(0, tuSourceIdx)
                redrawEditor()
            End If
        Else
            showHelp(4, "Click in column header", "Toggles All-column / Source-Target view. A right-click resets all column widths to default.", 0, "")
            dgvKeyPressed = False   '1.86 just in case the 2034 error happens from a keyboard shortcut...
            blockEvents = False
            ' A left-click is turned into a synthesized F2 through DGV_KeyDown. dgvKeyPressed and
            ' blockEvents are cleared first so that the call is not ignored.
            DGV_KeyDown(DGV, New KeyEventArgs(Keys.F2))
        End If
    End Sub

    Private Sub DGV_MouseUp(sender As Object, e As MouseEventArgs) Handles DGV.MouseUp
        ' While theJob is non-zero, the click only finalizes the edited cell.
        If theJob Then
            finalizeCell(False)
            Return
        End If
        ' The mouse Y position is recorded before the blockEvents check, so it is updated even
        ' when the rest of the handler is skipped.
        dgvMouseY = e.Y '1.87
        If blockEvents Then Return
        If DGV.CurrentCell Is Nothing Then Return
        dgvVerifySelectedLineColumn(True) 'locks in a selectedline when user clicks in grid .
        If TrackBar1.Visible Then TrackBar1.Visible = False
        HideModeless()
        blockEvents = False
    End Sub

    Private Sub findNext_Click(sender As Object, e As EventArgs) Handles findNextIcon.Click
        HideModeless()
        ' Find-next and find-previous are both sent through DGV_KeyDown as synthesized key
        ' combinations, each with its own key mask.
        DGV_KeyDown(DGV, New KeyEventArgs(Keys.Control + Keys.Space + Keys.Back))
    End Sub

    Private Sub findPrev_Click(sender As Object, e As EventArgs) Handles findPrevIcon.Click
        HideModeless()
        DGV_KeyDown(DGV, New KeyEventArgs(Keys.Control + Keys.Space + Keys.RButton + Keys.MButton))
    End Sub

    Private Sub findCase_Click(sender As Object, e As EventArgs) Handles findCaseIcon.Click
        HideModeless()
        ' Case matching toggles between OrdinalIgnoreCase and Ordinal; any other stored value
        ' becomes OrdinalIgnoreCase. The single border marks case-sensitive search as on.
        If findCase(fileChannel) = StringComparison.OrdinalIgnoreCase Then
            findCase(fileChannel) = StringComparison.Ordinal
            findCaseIcon.BorderStyle = BorderStyle.FixedSingle

        Else
            findCase(fileChannel) = StringComparison.OrdinalIgnoreCase
            findCaseIcon.BorderStyle = BorderStyle.None

        End If
    End Sub

    Private Sub findWholeIcon_Click(sender As Object, e As EventArgs) Handles findWholeIcon.Click
        HideModeless()
        ' Whole-word matching is stored per tab, so each tab keeps its own setting; the single
        ' border shows it is on.
        findWW(fileChannel) = Not findWW(fileChannel)
        If findWW(fileChannel) = True Then
            findWholeIcon.BorderStyle = BorderStyle.FixedSingle

        Else
            findWholeIcon.BorderStyle = BorderStyle.None

        End If
    End Sub

    Private Sub Control_DragEnter(sender As Object, e As DragEventArgs) Handles DGV.DragEnter, Me.DragEnter, ToolStripStatusLabel1.DragEnter, ToolStripStatusLabel2.DragEnter, gridLabelTestSize.DragEnter
        ' The form is activated when a drag enters so that it comes to the front over the source
        ' window.
        Me.Activate()
        ' Only file drops get the Copy effect; any other data keeps the default None effect and
        ' cannot be dropped.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then _
        e.Effect = DragDropEffects.Copy
    End Sub
End Class
