' Turns mouse and keyboard events from two embedded web browsers (source and target panes) and the
' popup grid DataGridView2 into shared form fields, then usually defers the real work to Timer1.
' Handlers copy the key and modifiers into eKeyboardCode, eControl, eAlt and eShift, set
' timedKeyCode or timerFunctionNumber, and restart Timer1 with a short interval. A lone Ctrl tap
' is timed through altTimerInSeconds, which PreviewKeyDown sets and WebBrowserTarget_KeyUp reads
' to toggle the in-segment preview. processMutedKeys moves through and pastes from the grid.
' CleanupToTM and loopAllSegments start batch passes over segments. Several handlers clear
' blockEvents, vbBusy and isPcom when they finish.
Partial Public Class Solnorix
    Inherits Form

    ''' <summary>
    ''' A Ctrl tap toggles the preview only if released between 0.01 and 0.5 seconds after
    ''' PreviewKeyDown stamped altTimerInSeconds. For example, a press stamped at 100.00 s and
    ''' released at 100.30 s toggles it, while a release at 100.70 s leaves it alone.
    ''' </summary>
    Private Sub WebBrowserTarget_KeyUp(sender As Object, e As HtmlElementEventArgs)
        If altTimerInSeconds > 0 Then
            If Now.TimeOfDay.TotalSeconds > (altTimerInSeconds + 0.01) And Now.TimeOfDay.TotalSeconds < (altTimerInSeconds + 0.5) Then
                altTimerInSeconds = 0
                If isWYSIWYG Then
                    unShowPreviewInSegment()
                    catShowPreviewInSegment = False
                Else
                    oldPreviewTargetBrowser = "./" ' force refresh
                    showPreviewInSegment()
                    catShowPreviewInSegment = True
                End If
            End If
        End If
        ' The reset runs on every key-up. Clearing isPreviewKeyDown here re-arms
        ' WebBrowserTarget_PreviewKeyDown, which ignores repeated presses while the flag is set.
        altTimerInSeconds = 0
        isPreviewKeyDown = False
        isProcessCmdKey = False
        wasKeyProcessed = False
    End Sub
    ''' <summary>
    ''' A right click toggles the preview and returns. Any other button schedules timer action 91 to
    ''' run after 149 ms.
    ''' </summary>
    Public Sub WebBrowserSource_MouseUp(sender As Object, e As HtmlElementEventArgs)
        If e.MouseButtonsPressed = MouseButtons.Right Then
            If isWYSIWYG Then
                unShowPreviewInSegment()
                Exit Sub
            End If
            oldPreviewTargetBrowser = "./" ' force refresh
            showPreviewInSegment()
            Exit Sub
        End If

        whichBrowser = "Source"
        timerFunctionNumber = 91
        Timer1.Interval = 149
        Timer1.Start()
        timerIsStarted = True
    End Sub
    ''' <summary>
    ''' Only the first Drag event stores the time, because every later event finds isDragging
    ''' already True.
    ''' </summary>
    Public Sub WebBrowserTarget_Drag(sender As Object, e As HtmlElementEventArgs)
        If Not isDragging Then
            isDragging = True
            dragTimerInSeconds = Now.TimeOfDay.TotalSeconds
        End If
    End Sub
    Public Sub WebBrowserTarget_MouseUp(sender As Object, e As HtmlElementEventArgs)
        If e.MouseButtonsPressed = MouseButtons.Right Then
            If isWYSIWYG Then
                unShowPreviewInSegment()
                Exit Sub
            End If
            oldPreviewTargetBrowser = "./" ' force refresh
            showPreviewInSegment()
            Exit Sub
        End If

        ' The default delay is 149 ms. The size checks further down shorten it to 80 ms for clicks
        ' beside or below the text.
        Dim interval = 149
        If isWYSIWYG Then unShowPreviewInSegment()
        whichBrowser = "Target"
        If isRepairing Then
            isRepairing = False
            qaTimerInSeconds = Now.TimeOfDay.TotalSeconds
        End If

        ' When getSelTrg returns more than one character, the handler returns before Timer1 is
        ' started, so no click action runs for that mouse-up.
        If myInvokeScript("getSelTrg", True, "").Length > 1 Then Exit Sub

        If DataGridView2.Visible Then makeGridView2Visible(False, False)

        autoCompleteRootWord = myInvokeScript("getLastTwoChars", True, "").Trim()
        ' Auto-suggest is tested when the caret is among placeables or the last two characters are
        ' blank. It runs only if the grid is hidden or already shows the MT list (acListType 1).
        If amongPlaceables() Or autoCompleteRootWord.Length < 1 Then
            If Not DataGridView2.Visible Or (acListType = 1) Then ' MT
                needToTestAutoSuggest = True
            End If
        Else
            autoCompleteRootWord = ""
        End If

        updateStatusBar()

        ' A click in the leftmost 5 pixels sends Home. If the click is also within 1.3 line
        ' heights of the top, it sends Up as well; with a 20 px line height that limit is 26 px.
        If e.MousePosition.X < 5 Then
            mySendKeys("{HOME}", True)
            If e.MousePosition.Y < (dgvLineHeightPixels * 1.3) Then mySendKeys("{UP}", True)
            setActiveControl(True)
            Exit Sub
        End If

        ' The timer stays stopped while the target text is read and measured. It is restarted at
        ' the end with the interval chosen below.
        Timer1.Stop()
        timerIsStarted = False
        targetSegmentInnerHTML = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
        targetAsSeenInBrowser = convertHtmlTagsToVisibleTags(targetSegmentInnerHTML)
        oldQAtarget = targetAsSeenInBrowser
        Dim displayTarget As String
        If srcHasTags Then
            displayTarget = tagXLIFFSegment_To_Display(targetAsSeenInBrowser, 100, 0, False)
        Else
            displayTarget = targetAsSeenInBrowser
        End If
        If fnPtr(fileChannel, 10) = 1 Then displayTarget = w1310 & displayTarget
        gridLabelTestSize.MaximumSize = New Size(WebBrowserTarget.Width, 256)
        ' The click is compared with the measured size of the displayed text, which may be up to
        ' the browser's width and 256 px tall. With text measuring 300x40, a click at Y=60 is past
        ' 46, so it chooses action -22. A click at X=400, Y=20 gives 380 > 300, so it chooses -20.
        Dim foreignSize = getTestSize(displayTarget, WebBrowserTarget.Width, 256)
        If e.MousePosition.Y > (foreignSize.Height + 6) Then
            interval = 80
            timerFunctionNumber = -22
        Else
            If (e.MousePosition.X * 0.95) > foreignSize.Width Or interval = -1 Then
                interval = 80
                timerFunctionNumber = -20
            End If
        End If
        autoCompleteRootWord = " "
        Timer1.Interval = interval
        Timer1.Start()
        timerIsStarted = True
    End Sub
    ''' <summary>
    ''' whichBrowser is set before the busy check, so it changes even when the key is otherwise
    ''' ignored.
    ''' </summary>
    Public Sub WebBrowserSource_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        If isProcessCmdKey Then Exit Sub
        whichBrowser = "Source"
        Dim processed As Boolean
        If timedKeyCode <> 0 Or vbBusy Or blockEvents Then Exit Sub

        Timer1.Stop()
        timerIsStarted = False
        eControl = e.Control
        eAlt = e.Alt
        eShift = e.Shift
        eKeyboardCode = e.KeyCode

        ' Key code 84 is T, so Ctrl+Alt+T without Shift goes straight to processSpecialKeys.
        If eKeyboardCode = 84 And eControl And eAlt And Not eShift Then
            processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
            processed = True
        End If
        ' A bare Ctrl press only records the time, for WebBrowserTarget_KeyUp to measure the tap.
        ' Every other key clears that timer and is handled below.
        If eControl AndAlso altTimerInSeconds >= 0 And Not eAlt And Not eShift And eKeyboardCode = Keys.ControlKey Then
            altTimerInSeconds = Now.TimeOfDay.TotalSeconds
        Else
            altTimerInSeconds = 0

            ' For any Ctrl combination without Alt, the text returned by getSelSrc is put on the
            ' clipboard when it is not empty. The key is then marked as processed.
            If eControl And Not eAlt Then ' ctrl+C, Ctrl+X
                Dim selectedText = myInvokeScript("getSelSrc", True, "")
                If selectedText IsNot Nothing AndAlso selectedText.Length > 0 Then My.Computer.Clipboard.SetText(selectedText)
                If e.Control And e.Alt Then runCatConcordance()
                processed = True
            End If

            If eKeyboardCode = Keys.C Then 'Ctrl+Alt+C
                If e.Control And Not e.Alt Then 'Ctrl+C
                    Dim copiedText = myInvokeScript("getSelSrc", True, "")
                    If copiedText IsNot Nothing AndAlso copiedText.Length > 0 Then My.Computer.Clipboard.SetText(copiedText)
                End If
                If e.Control And e.Alt Then
                    runCatConcordance()
                    processed = True
                End If
            End If

            ' Escape is stored in timedKeyCode for the timer to handle. It also makes this handler
            ' and the target one ignore keys until timedKeyCode is cleared.
            If eKeyboardCode = 27 Then
                timedKeyCode = 27
                wasKeyProcessed = True
            End If

            ' Timer action 91 is requested at most once every two seconds. For example, with
            ' qaTimerInSeconds at 100, a key at 101.5 s does nothing but a key at 102.1 s triggers
            ' it and restamps the time.
            If Now.TimeOfDay.TotalSeconds > qaTimerInSeconds + 2 Then
                qaTimerInSeconds = Now.TimeOfDay.TotalSeconds
                timerFunctionNumber = 91
            End If

            ' Unhandled Ctrl or Alt combinations from the source pane go through the target
            ' shortcut logic.
            If Not processed AndAlso (eControl Or eAlt) Then
                previewTargetKeys()
            End If
        End If

        Timer1.Interval = 15
        Timer1.Start()
        timerIsStarted = True
        blockEvents = False
        vbBusy = False
        isPcom = False
    End Sub
    Public Sub WebBrowserTarget_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        eKeyboardCode = e.KeyCode
        ' Delete is flagged here because this handler finishes it in full below, through the
        ' deleteKey script call.
        If eKeyboardCode = Keys.Delete Then thisPreviewKeyHasNoKeyUpEvent = True
        ' While a key is still down, repeat calls only mark Backspace as an input key and return.
        If isPreviewKeyDown Then
            If eKeyboardCode = Keys.Back Then
                e.IsInputKey = True
            End If
            Exit Sub
        End If

        If isRepairing Then
            isRepairing = False
            qaTimerInSeconds = Now.TimeOfDay.TotalSeconds
        End If

        eControl = e.Control
        eAlt = e.Alt
        eShift = e.Shift
        If eControl AndAlso altTimerInSeconds >= 0 And Not eAlt And Not eShift And eKeyboardCode = Keys.ControlKey Then
            altTimerInSeconds = Now.TimeOfDay.TotalSeconds
        Else
            altTimerInSeconds = 0
            keyTimerInSeconds = Now.TimeOfDay.TotalSeconds
            ' Key codes 16 to 18 are the Shift, Control and Alt keys themselves. A modifier
            ' pressed alone clears the code and returns without starting Timer1.
            If eKeyboardCode > 15 And eKeyboardCode < 19 Then
                eKeyboardCode = 0
                Exit Sub
            End If

            isPreviewKeyDown = True
            ' Typing a key code above 64, such as a letter, without Ctrl or Alt after a target
            ' delete discards the saved deletedTargetOriginal.
            If deleteTargetState > 0 AndAlso Not eControl And Not eAlt AndAlso eKeyboardCode > 64 Then
                deletedTargetOriginal = ""
                deleteTargetState = 0
            End If

            If isWYSIWYG Then
                unShowPreviewInSegment()
                altTimerInSeconds = 0
            End If

            ' If isSelUndefined returns "X", Left is sent first and the code waits 10 ms. The
            ' caret is then read, and deleteKey is run. A result of "X" schedules timer action
            ' -23. The code is cleared so that the Backspace branch and previewTargetKeys do not
            ' handle the key again.
            If eKeyboardCode = Keys.Delete Then
                If myInvokeScript("isSelUndefined", True, "") = "X" Then
                    mySendKeys("{LEFT}")
                    waitMilliSeconds(10, False)
                End If
                sCaret = wIntVal(myInvokeScript("getCaret", True, ""))
                If myInvokeScript("deleteKey", True, "") = "X" Then timerFunctionNumber = -23
                blockEvents = False
                eKeyboardCode = 0
                isPreviewKeyDown = False
            End If
            ' Backspace mirrors the Delete path, but sends Right instead of Left when no selection
            ' is defined.
            If eKeyboardCode = Keys.Back Then
                eKeyboardCode = 0
                If myInvokeScript("isSelUndefined", True, "") = "X" Then
                    mySendKeys("{RIGHT}")
                    waitMilliSeconds(10, False)
                End If
                sCaret = wIntVal(myInvokeScript("getCaret", True, ""))
                If myInvokeScript("backspaceKey", True, "") = "X" Then timerFunctionNumber = -23
                eKeyboardCode = 0
            End If

            ' If a timed key is pending or the form is busy, the key is dropped. Focus returns to
            ' the target and Timer1 is not restarted.
            If timedKeyCode <> 0 Or vbBusy Or blockEvents Then
                eKeyboardCode = 0
                isPreviewKeyDown = False
                setActiveControl(True)
                Exit Sub
            End If

            Timer1.Interval = 15
            Timer1.Stop()
            timerIsStarted = False
            isPreviewKeyDown = True

            previewTargetKeys()
        End If
        e.IsInputKey = False
        ' An interval of 148, set by the non-breaking-space path in previewTargetKeys, is kept.
        ' Any other interval is reset to 15 ms.
        If Timer1.Interval <> 148 Then Timer1.Interval = 15
        Timer1.Start()
        timerIsStarted = True
        needsFocusToTarget = True
    End Sub

    Public Sub processBrowserShortcuts()

        ' Ctrl+Z and Ctrl+Y call the page's undo and redo. Each clears eKeyboardCode, so the list
        ' check below no longer matches.
        If eKeyboardCode = Keys.Z Then '90
            myInvokeScript("undoEdit", False, "")
            wasKeyProcessed = True
            autoCompleteRootWord = ""
            eKeyboardCode = 0
            needsFocusToTarget = True
        End If
        If eKeyboardCode = Keys.Y Then '89
            myInvokeScript("redoEdit", False, "")
            wasKeyProcessed = True
            autoCompleteRootWord = ""
            eKeyboardCode = 0
            needsFocusToTarget = True
        End If
        ' The codes are looked up in a space-padded list. Padding the code to " 6 " keeps 6 from
        ' matching inside 65. The listed codes are A, C, V and X.
        If " 65 67 86 88 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then wasKeyProcessed = processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
    End Sub
    Public Sub previewTargetKeys()
        whichBrowser = "Target"
        ' Ctrl without Alt goes through processBrowserShortcuts first. If that handles the key,
        ' the rest of this method is skipped.
        If eAlt = False And eControl Then
            processBrowserShortcuts()
            If wasKeyProcessed Then
                needsFocusToTarget = True
                GoTo finishPreview
            End If
        End If

        If eAlt Or eControl Then
            ' Ctrl+Shift+Space inserts the "⚬" marker only when showHelp returns 1. It then
            ' schedules timer action 88 with an interval of 148, which
            ' WebBrowserTarget_PreviewKeyDown keeps.
            If (eShift = True And eKeyboardCode = 32) AndAlso eControl AndAlso Not eAlt AndAlso showHelp(35, "Special characters", "Insert a non-breaking space?", 1, "") = 1 Then
                acListType = 2
                wasKeyProcessed = True
                autoCompleteRootWord = "⚬"
                catTool.pasteTextAtCursor("⚬")
                timerFunctionNumber = 88
                Timer1.Interval = 148
            ElseIf eAlt = False AndAlso " 77 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then ' CTRL+M
                timedKeyCode = 0
                wasKeyProcessed = processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
            Else
                If eControl = False Then
                    ' Alt+Space clears the grid, switches it to list type 1 and opens the popup
                    ' through catTool.
                    If eAlt = True And eKeyboardCode = Keys.Space Then 'ALT+Space
                        myInvokeScript("turnOnAC", False, "")
                        DataGridView2.Rows.Clear()
                        acListType = 1 '= CAT
                        catTool.showTUsinPopup(False)
                        catTool.showPopup(0)
                        wasKeyProcessed = True
                        GoTo finishPreview
                    End If
                    ' Alt+Up and Alt+Down are left for the timer. Because this check returns
                    ' first, only End (35) and S (83) from the next list reach processSpecialKeys.
                    If " 38 40 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
                        timedKeyCode = eKeyboardCode
                        wasKeyProcessed = True
                        GoTo finishPreview
                    End If
                    If " 35 38 40 83 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
                        timedKeyCode = eKeyboardCode
                        wasKeyProcessed = processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
                        GoTo finishPreview
                    End If
                End If
                ' Ctrl+Alt with A, C, P, T or X is passed to processSpecialKeys, and
                ' wasKeyProcessed is left unchanged.
                If eAlt And eControl Then
                    If " 65 67 80 84 88 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
                        processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
                    End If
                End If
            End If
        Else
            ' In debug mode with tagged source, the character the caret is about to cross is
            ' recorded for Right and Left.
            If isDebugger And srcHasTags Then
                If eKeyboardCode = Keys.Right Then
                    prevChar = ""
                    thisChar = myInvokeScript("thisChar", True, "")
                End If
                If eKeyboardCode = Keys.Left Then
                    thisChar = ""
                    prevChar = myInvokeScript("prevChar", True, "")
                End If
            End If

            ' While the grid is visible, Tab counts as Enter. Enter and the arrow keys are stored
            ' as timedKeyCode plus 1000, so Down (40) becomes 1040. This keeps grid moves separate
            ' from ordinary timed keys.
            If DataGridView2.Visible Then
                If eKeyboardCode = Keys.Tab Then eKeyboardCode = 13
                If " 13 37 38 39 40 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
                    timedKeyCode = eKeyboardCode + 1000
                    wasKeyProcessed = True
                    GoTo finishPreview
                End If
            End If

            If eKeyboardCode = 27 Then
                timedKeyCode = 27
                wasKeyProcessed = True
            End If

            If Not wasKeyProcessed Then
                autoCompleteRootWord = ""
                ' The list covers Up, Down, End, Home, PageUp, PageDown, Delete, F1 to F4, F6 and
                ' F9. Only F3 keeps isCase. If processSpecialKeys left timerFunctionNumber at 0,
                ' timer action -21 runs unless the key was F3.
                If " 38 40 35 36 33 34 46 112 113 114 115 117 120 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
                    timerFunctionNumber = 0
                    If eKeyboardCode <> 114 Then
                        isCase = 0
                    End If
                    wasKeyProcessed = processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
                    If timerFunctionNumber = 0 And eKeyboardCode <> Keys.F3 Then timerFunctionNumber = -21
                End If
                ' A visible list of type 2 is hidden on other keys, except in dictation mode.
                If acListType = 2 And DataGridView2.Visible AndAlso Not dictationMode Then
                    makeGridView2Visible(False, False)
                End If
            End If

            If Not wasKeyProcessed Then
                isCase = 0
                needToTestAutoSuggest = True
            End If
            ' Space, Backspace, Delete and the listed punctuation codes mark the undo history for
            ' saving and reset isCase.
            If " 32 8 46 186 187 188 190 222 223 224 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
                needToSaveUndos = True
                isCase = 0

            End If

        End If
' Every path in this method ends here. Focus is requested when the key was handled, and the busy
' flags are cleared.
finishPreview:
        If wasKeyProcessed Then needsFocusToTarget = True
        blockEvents = False
        vbBusy = False
        isPcom = False
    End Sub
    'should track whatever Selection is in the DataGrid (RowIdx)
    Public Function getSelectedCellRowIndex(theGrid As DataGridView) As Integer
        ' When nothing is selected or an exception occurs, the result is 0, the same value a
        ' selection in the first row gives.
        Try
            If theGrid.SelectedCells.Count > 0 Then
                getSelectedCellRowIndex = theGrid.SelectedCells(0).RowIndex
            Else
                getSelectedCellRowIndex = 0
            End If
        Catch ex As Exception
            getSelectedCellRowIndex = 0
        End Try
    End Function
    ''' <summary>
    ''' The cell's Tag is read. If it is empty, the other column is tried once: any column above 0
    ''' falls back to 0, and column 0 tries 1. For example, an empty (3,2) is retried as (3,0).
    ''' Out-of-range indexes return "".
    ''' </summary>
    Public Function getDgv2Tag(rowIdx As Integer, colIdx As Integer) As String
        'Consecutive getCellTag for both columns
        Dim t As Integer
        getDgv2Tag = ""
        While True
            If rowIdx < 0 Or rowIdx >= DataGridView2.Rows.Count Then Exit Function
            If colIdx < 0 Or colIdx >= DataGridView2.Columns.Count Then Exit Function
            If DataGridView2.Rows(rowIdx).Cells(colIdx).Tag Is Nothing Then
                getDgv2Tag = ""
            Else
                getDgv2Tag = DataGridView2.Rows(rowIdx).Cells(colIdx).Tag.ToString
            End If
            If getDgv2Tag.Length >= 1 Or t > 0 Then
                Exit While
            Else
                If colIdx > 0 Then
                    colIdx = 0
                Else
                    colIdx = 1
                End If
            End If
            t += 1
        End While
    End Function
    Public Function processMutedKeys(theKey As Integer) As Boolean
        Dim gridTU As String = ""
        Dim theCell As Point
        Dim splitPos As Integer
        ' The row index is refreshed from the grid's selection, so mouse selection overrides the
        ' stored index.
        If DataGridView2.Visible Then dgv2RowIdx = getSelectedCellRowIndex(DataGridView2)
        Select Case theKey
            Case 13
                If DataGridView2.Visible Then
                    blockEvents = False
                    ' The cell under the mouse is used when there is one. Otherwise the dgvCell
                    ' left from earlier is used.
                    If DataGridView2.CurrentCell IsNot Nothing Then ' use mouse
                        dgvCell.Y = DataGridView2.CurrentCell.RowIndex
                        dgvCell.X = DataGridView2.CurrentCell.ColumnIndex
                    End If
                    thisCurrentPasteTU = getDgv2Tag(dgvCell.Y, dgvCell.X)
                    If acListType = 1 Then ' MT
                        gridTU = catTool.getTargetFromMtedTU(thisCurrentPasteTU)
                    Else
                        gridTU = thisCurrentPasteTU
                    End If
                    ' Only the text after gloArrow is pasted. If that text contains lessThan,
                    ' autoCompleteRootWord is set to "<".
                    splitPos = gridTU.IndexOf(gloArrow)
                    If splitPos > -1 Then
                        gridTU = gridTU.Substring(splitPos + gloArrow.Length)
                    End If
                    If gridTU.IndexOf(lessThan) > -1 Then autoCompleteRootWord = "<"
                    catTool.pasteTextAtCursor(gridTU)
                    blockEvents = True
                    If acListType = 2 Then
                        makeGridView2Visible(False, False)
                    Else
                        ' For other list types the grid stays open, and the row is clamped to the
                        ' last row before it is reselected.
                        Dim rowToSelect As Integer = dgv2RowIdx
                        If rowToSelect > DataGridView2.Rows.Count - 1 Then rowToSelect = DataGridView2.Rows.Count - 1
                        If rowToSelect > -1 Then
                            dgv2RowIdx = rowToSelect
                            DataGridView2.Rows(dgv2RowIdx).Selected = True
                        End If
                    End If

                    autoCompleteRootWord = ""
                    processMutedKeys = True
                End If

            ' The row wraps at both ends: with 5 rows, Down from row 4 goes to row 0 and Up from
            ' row 0 goes to row 4.
            Case 38, 40
                If dgv2Column = 0 Or dgv2ItemCount < 10 Then dgv2Column = 1
                If theKey = 40 Then
                    dgv2RowIdx += 1
                Else 'Up
                    dgv2RowIdx -= 1
                End If
                If dgv2RowIdx < 0 Then dgv2RowIdx = DataGridView2.Rows.Count - 1
                If dgv2RowIdx > DataGridView2.Rows.Count - 1 Then dgv2RowIdx = 0
                theCell.X = dgv2Column - 1
                ' Items are laid out 10 per column, so the item index is (column-1)*10+row. With
                ' 23 items, column 3 and row 5, the index 25 is past the end, so the row becomes
                ' 23 Mod 10 - 1 = 2. When the item count is a multiple of 10 the formula gives -1,
                ' which is raised to 0.
                theCell.Y = theCell.X * 10 + dgv2RowIdx
                If theCell.Y >= dgv2ItemCount And dgv2ItemCount > 0 Then
                    dgv2RowIdx = dgv2ItemCount Mod 10 - 1
                    If dgv2RowIdx < 0 Then dgv2RowIdx = 0
                End If
                If acListType = 1 Then dgv2Column = 0 ' MT
                isGridBusy = True
                blockEvents = True
                vbBusy = True
                If dgv2RowIdx < DataGridView2.Rows.Count Then
                    ' A grid with a single row is hidden instead of navigated.
                    If DataGridView2.Rows.Count = 1 Then
                        makeGridView2Visible(False, False)
                    Else
                        selectDGV2cell()
                        gridTU = getDgv2Tag(dgv2RowIdx, dgv2Column)
                        ' IndexOf+1 gives 1-based positions that match wMid. The text between w03
                        ' and w02, or to the end, is cut out only when w03 lies past position 7.
                        ' getTUparams runs whenever w03 is found, and the result is shown in the
                        ' status bar.
                        Dim s1 As Integer = gridTU.IndexOf(w03) + 1
                        Dim s2 As Integer = 0
                        If s1 > 0 Then
                            s2 = gridTU.IndexOf(w02) + 1
                            If s2 = 0 Then s2 = gridTU.Length + 1
                            If s1 > 7 Then gridTU = wMid(gridTU, s1 + 1, s2 - s1 - 1)
                            gridTU = catTool.getTUparams(gridTU, False)
                            Me.ToolStripStatusLabel1.Text = gridTU
                        End If
                    End If
                End If
                processMutedKeys = True

            Case 37, 39 ' Left, Right ( MT, CAT, dict)
                ' Left and Right move between columns only for list type 2 with at least 10 items.
                ' Columns wrap between 1 and dgv2ColIdx, and the row is clamped as it is for Up
                ' and Down.
                If acListType = 2 And dgv2ItemCount > 9 Then
                    If dgv2Column = 0 Then dgv2Column = 1
                    If theKey = 39 Then
                        dgv2Column += 1
                    Else
                        dgv2Column -= 1
                    End If
                    If dgv2Column < 1 Then dgv2Column = dgv2ColIdx
                    If dgv2Column > dgv2ColIdx Then dgv2Column = 1
                    theCell.X = dgv2Column - 1
                    theCell.Y = theCell.X * 10 + dgv2RowIdx
                    If theCell.Y >= dgv2ItemCount Then
                        dgv2RowIdx = dgv2ItemCount Mod 10 - 1
                        If dgv2RowIdx < 0 Then dgv2RowIdx = 0
                    End If
                    isGridBusy = True
                    blockEvents = True
                    vbBusy = True
                    gridTU = getDgv2Tag(dgv2RowIdx, dgv2Column)
                    If gridTU.Length > 0 Then
                        Dim s1 As Integer = gridTU.IndexOf(w03) + 1
                        Dim s2 As Integer = 0
                        If s1 > 0 Then
                            s2 = gridTU.IndexOf(w02) + 1
                        End If
                        If s2 = 0 Then s2 = gridTU.Length + 1
                        ' Here getTUparams and the status bar update run only when w03 lies past
                        ' position 7.
                        If s1 > 7 Then
                            gridTU = wMid(gridTU, s1 + 1, s2 - s1 - 1)
                            gridTU = catTool.getTUparams(gridTU, False)
                            Me.ToolStripStatusLabel1.Text = gridTU
                        End If
                        selectDGV2cell()
                    End If
                End If
                processMutedKeys = True

        End Select
        ' The function has no early exit, so these flags are cleared for every key, including keys
        ' not handled above.
        isGridBusy = False
        blockEvents = False
        vbBusy = False
        isPcom = False
    End Function

    Public Sub selectDGV2cell()
        ' blockEvents is held True while the selection changes and then restored to the value it
        ' had before.
        Dim oldBb = blockEvents
        blockEvents = True
        If dgv2RowIdx > DataGridView2.Rows.Count - 1 Then Exit Sub
        ' In cell-select mode only the cell is selected. Otherwise the whole row is selected, then
        ' the cell, and only when the row is visible.
        If DataGridView2.SelectionMode = DataGridViewSelectionMode.CellSelect Then
            If DataGridView2.Rows(dgv2RowIdx).Cells(dgv2Column).Visible Then DataGridView2.Rows(dgv2RowIdx).Cells(dgv2Column).Selected = True
        Else
            If DataGridView2.Rows(dgv2RowIdx).Visible Then
                DataGridView2.Rows(dgv2RowIdx).Selected = True
                DataGridView2.Rows(dgv2RowIdx).Cells(dgv2Column).Selected = True
            End If
        End If
        blockEvents = oldBb
    End Sub
    Public Sub mySendKeys(theKeys As String, Optional cursorInTarget As Boolean = False)
        ' timedKeyCode, vbBusy and blockEvents are cleared because the PreviewKeyDown handlers
        ' above drop keys whenever any of them is set. The sent keys therefore reach them; the
        ' saved flags are restored afterwards.
        timedKeyCode = 0
        Dim vvBusy As Boolean = vbBusy
        Dim bblockEvents As Boolean = blockEvents
        Dim ddgvKeyPressed As Boolean = dgvKeyPressed
        isSendKeys = True
        vbBusy = False
        blockEvents = False
        dgvKeyPressed = False
        setActiveControl(cursorInTarget)
        waitMilliSeconds(2, False)
        SendKeys.Send(theKeys)
        waitMilliSeconds(2, False)
        ' A multi-key string such as "{HOME}{UP}" gets an extra 10 ms wait to let the keys take
        ' effect.
        If theKeys.IndexOf("}{") > -1 Then waitMilliSeconds(10, False)
        vbBusy = vvBusy
        blockEvents = bblockEvents
        dgvKeyPressed = ddgvKeyPressed
        isSendKeys = False
    End Sub
    Public Sub CleanupToTM()
        Dim moveCount As Integer
        blockEvents = False
        vbBusy = False
        If WebBrowserTarget.Visible Then finalizeCell(True)
        scrollToStart()
        docSourceXLIFF = ""
        ' The KeyEventArgs passes Back, Space and Alt combined into one key value.
        DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.Back Or Keys.Space Or Keys.Alt))
        While True
            ' The loop ends only when fnPtr(fileChannel, 0) reaches dgvRowCount minus 2 and
            ' fileLastTU equals 2 at the same time. catTool.endTranslation is then called.
            If fnPtr(fileChannel, 0) >= dgvRowCount - 2 AndAlso fileLastTU = 2 Then
                catTool.endTranslation()
                fileLastTU = 0
                Exit While
            Else
                ' The first pass sends one Alt+Down through processSpecialKeys, and each later
                ' pass sends two. The extra move runs with suspendDisplay set, and every 10th pass
                ' the form is repainted.
                If moveCount > 0 Then
                    suspendDisplay = True
                    vbBusy = False
                    processSpecialKeys(40, True, False, False)
                    suspendDisplay = True
                    If moveCount Mod 10 = 0 Then
                        Me.Refresh()
                        waitMilliSeconds(1, True)
                    End If
                    suspendDisplay = False
                End If
                processSpecialKeys(40, True, False, False)
                moveCount += 1
            End If
        End While
        ' The status prefix is cleared, both browsers are hidden, the UI is refreshed and autoMode
        ' is reset.
        statusPrefix = ""
        WebBrowserSource.Visible = False
        WebBrowserTarget.Visible = False
        catShowHideUI()
        autoMode = 0
    End Sub
    Public Sub loopAllSegments()
        ' For mode 2, the run is refused if pretranslation needs MT and MT is off for the active
        ' setup. The minimal setup is checked through catMinimalUsesMT, and the other setup
        ' through catUsesMT.
        If autoMode = 2 Then
            setCatMinimalMT()
            If catPretranslateToolWithMT AndAlso Not ((catMinimalSetup And catMinimalUsesMT) Or ((Not catMinimalSetup) And catUsesMT)) Then
                WfMessageBox("Machine Translation is not active. See Settings > Setup > MT.", 0, "+Tools")
                Exit Sub
            End If
            showProgressBar("Translation in progress")
        Else
            ' Modes 3, 6 and 1 each show their own progress bar label.
            If autoMode = 3 Then showProgressBar("Committing all segments to TM")
            If autoMode = 6 Then showProgressBar("QA check in progress")
            If autoMode = 1 Then showProgressBar("Translate to fuzzy")
        End If
        ' Both counters are reset before the batch starts.
        modelessFormRunning = 0
        theJob = 0
    End Sub

End Class
