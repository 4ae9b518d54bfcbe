' Handles keyboard and mouse input for a source and a target WebBrowser editor, plus the text
' editor of a read-only grid cell. createWebBrowserHandlers attaches the browser handlers once per
' side and removeWebBrowserHandlers detaches them; the isHandlerTarget and isHandlerSource flags
' track whether each side is attached. The PreviewKeyDown handlers copy the key code and modifier
' state into the shared fields eKeyboardCode, eControl, eAlt and eShift. previewTargetKeys then
' dispatches the key, either through processSpecialKeys or by leaving work for Timer1 in
' timedKeyCode, timerFunctionNumber and the timer interval. The KeyUp handlers clear the per-press
' flags, and the mouse-up handlers either toggle the segment preview or schedule timer work based
' on where the click lands.
Imports System.Windows.Forms

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Cached bold copy of uiFont for the read-only warning, so a new Font is not created on every
    ''' blocked keypress.
    ''' </summary>
    Private statusBoldFont As Font

    ''' <summary>
    ''' isCellEditing flips on each showing event; the KeyPress handler is removed and added again
    ''' each time, so exactly one stays attached to the editing control.
    ''' </summary>
    Private Sub dgv_EditingControlShowing(ByVal sender As Object,
                                          ByVal e As DataGridViewEditingControlShowingEventArgs) _
                                          Handles DGV.EditingControlShowing

        Dim cellKeyPress As System.Windows.Forms.DataGridViewTextBoxEditingControl
        cellKeyPress = e.Control
        ' Add or remove the event handler for the KeyPress event.
        If isCellEditing = False Then
            RemoveHandler cellKeyPress.KeyPress, AddressOf cellKeyPress_keypress
            AddHandler cellKeyPress.KeyPress, AddressOf cellKeyPress_keypress
            isCellEditing = True
        Else
            RemoveHandler cellKeyPress.KeyPress, AddressOf cellKeyPress_keypress
            AddHandler cellKeyPress.KeyPress, AddressOf cellKeyPress_keypress
            isCellEditing = False
        End If

    End Sub

    Public Sub cellKeyPress_keypress(sender As Object, e As KeyPressEventArgs) Handles cellKeyPress.KeyPress
        ' Every character except w03 is swallowed by setting Handled, which keeps the cell text
        ' unchanged while still letting that one key through.
        If e.KeyChar <> w03 Then
            ToolStripStatusLabel1.Text = "This text is read-only. You can only use " & ctrlKey & "+C (Copy)."
            ' The cache is rebuilt only when it is missing or uiFont's name or size has changed
            ' since it was made.
            If statusBoldFont Is Nothing OrElse statusBoldFont.Name <> uiFont.Name OrElse statusBoldFont.Size <> uiFont.Size Then
                statusBoldFont = New Font(uiFont.Name, uiFont.Size, FontStyle.Bold)
            End If
            ToolStripStatusLabel1.Font = statusBoldFont

            ' Theme 1 shows the warning in red and every other theme in yellow.
            If currentTheme = 1 Then
                ToolStripStatusLabel1.ForeColor = Color.Red
            Else
                ToolStripStatusLabel1.ForeColor = Color.Yellow
            End If
            e.Handled = True
        Else
        End If

    End Sub


    Public Sub createWebBrowserHandlers(theBrowser As WebBrowser)

        Try
            ' The browser's name decides the side: a name containing "arget" gets the target
            ' handlers, and any other name gets the source handlers.
            If theBrowser.Name.IndexOf("arget") > -1 Then
                If isHandlerTarget = False Then
                    ' The flag is set before any AddHandler runs, so a call that throws part-way
                    ' still counts as done. Later calls skip this branch until
                    ' removeWebBrowserHandlers resets the flag, which keeps handlers from being
                    ' attached twice.
                    isHandlerTarget = True

                    AddHandler theBrowser.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown

                    ' Document-level handlers can only be attached once the browser has loaded a
                    ' document; with no document, only PreviewKeyDown is attached.
                    If theBrowser.Document IsNot Nothing Then
                        AddHandler theBrowser.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
                        AddHandler theBrowser.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp
                        AddHandler theBrowser.Document.Body.DragOver, AddressOf WebBrowserTarget_Drag
                    Else
                        If isDebugger Then Stop
                    End If

                    ' The two WYSIWYG browsers share the target's key and mouse handlers, so edits
                    ' made there go through the same target dispatch.
                    AddHandler WebSrcWYSIWYG.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                    AddHandler WebTrgWYSIWYG.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown

                    AddHandler WebSrcWYSIWYG.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp
                    AddHandler WebTrgWYSIWYG.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp

                    AddHandler WebSrcWYSIWYG.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
                    AddHandler WebTrgWYSIWYG.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp

                End If
            Else
                If isHandlerSource = False Then
                    isHandlerSource = True

                    AddHandler theBrowser.PreviewKeyDown, AddressOf WebBrowserSource_PreviewKeyDown

                    If theBrowser.Document IsNot Nothing Then
                        AddHandler theBrowser.Document.MouseUp, AddressOf WebBrowserSource_MouseUp
                        AddHandler theBrowser.Document.Body.KeyUp, AddressOf WebBrowserSource_KeyUp
                    Else
                        If isDebugger Then Stop
                    End If

                End If
            End If
        Catch ex As Exception
            If isDebugger Then WfMessageBox("Error in createWebBrowserHandlers", 0, "+Tools")
        End Try

    End Sub

    Public Sub removeWebBrowserHandlers()

        Try
            ' Detaching mirrors createWebBrowserHandlers and runs only when the side's flag is set
            ' and its document exists. Clearing the flag lets a later create call attach the
            ' handlers again.
            If WebBrowserTarget.Document IsNot Nothing And isHandlerTarget = True Then
                isHandlerTarget = False
                RemoveHandler WebBrowserTarget.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                RemoveHandler WebBrowserTarget.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
                RemoveHandler WebBrowserTarget.Document.Body.DragOver, AddressOf WebBrowserTarget_Drag
                RemoveHandler WebBrowserTarget.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp

                RemoveHandler WebSrcWYSIWYG.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                RemoveHandler WebTrgWYSIWYG.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown

                RemoveHandler WebSrcWYSIWYG.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp
                RemoveHandler WebTrgWYSIWYG.Document.Body.KeyUp, AddressOf WebBrowserTarget_KeyUp

                RemoveHandler WebSrcWYSIWYG.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
                RemoveHandler WebTrgWYSIWYG.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
            End If
            If WebBrowserSource.Document IsNot Nothing And isHandlerSource = True Then
                isHandlerSource = False
                RemoveHandler WebBrowserSource.PreviewKeyDown, AddressOf WebBrowserSource_PreviewKeyDown
                RemoveHandler WebBrowserSource.Document.MouseUp, AddressOf WebBrowserSource_MouseUp
                RemoveHandler WebBrowserSource.Document.Body.KeyUp, AddressOf WebBrowserSource_KeyUp
            End If
        Catch ex As Exception
            If isDebugger Then WfMessageBox("Error in removeWebBrowserHandlers", 0, "+Tools")
        End Try

    End Sub

    Private Sub WebBrowserSource_KeyUp(ByVal sender As Object, ByVal e As HtmlElementEventArgs)
        ' Clearing these flags ends the current press: isProcessCmdKey gates
        ' WebBrowserSource_PreviewKeyDown, and wasKeyProcessed is read by the next dispatch.
        isPreviewKeyDown = False
        isProcessCmdKey = False
        wasKeyProcessed = False

    End Sub

    Private Sub WebBrowserTarget_KeyUp(ByVal sender As Object, ByVal e As HtmlElementEventArgs)
        ' A Ctrl press on its own records altTimerInSeconds in PreviewKeyDown. If Ctrl is released
        ' between 0.01 and 0.5 s later, the preview is toggled. For example, a press at 100.00 s
        ' and a release at 100.30 s toggles it, while a release at 100.70 s does not.
        If altTimerInSeconds > 0.0 Then
            If Date.Now.TimeOfDay.TotalSeconds > altTimerInSeconds + 0.01 And Date.Now.TimeOfDay.TotalSeconds < altTimerInSeconds + 0.5 Then
                altTimerInSeconds = 0.0
                If isWYSIWYG Then
                    MachineTranslation.unShowPreviewInSegment()
                    catShowPreviewInSegment = False
                Else
                    oldPreviewTargetBrowser = "./"
                    MachineTranslation.showPreviewInSegment()
                    catShowPreviewInSegment = True
                End If
            End If
        End If
        ' The Ctrl timestamp is cleared on every key-up, so only a press followed directly by its
        ' own release can toggle the preview.
        altTimerInSeconds = 0.0
        isPreviewKeyDown = False
        isProcessCmdKey = False
        wasKeyProcessed = False

    End Sub

    Public Sub WebBrowserSource_MouseUp(ByVal sender As Object, ByVal e As HtmlElementEventArgs)
        ' A right click toggles the in-segment preview: it hides it in WYSIWYG mode, and otherwise
        ' shows it after resetting oldPreviewTargetBrowser.
        If e.MouseButtonsPressed = MouseButtons.Right Then
            If isWYSIWYG Then
                MachineTranslation.unShowPreviewInSegment()
            Else
                oldPreviewTargetBrowser = "./"
                MachineTranslation.showPreviewInSegment()
            End If
        Else
            ' A left click does no work here; it leaves timer function 91 to Timer1 after about
            ' 149 ms.
            whichBrowser = "Source"
            timerFunctionNumber = 91
            Timer1.Interval = 149
            Timer1.Start()
            timerIsStarted = True

        End If
    End Sub

    Public Sub WebBrowserTarget_Drag(ByVal sender As Object, ByVal e As HtmlElementEventArgs)
        ' Only the first DragOver of a drag records its start time; later events leave the
        ' timestamp alone until isDragging is cleared.
        If isDragging = False Then
            isDragging = True
            dragTimerInSeconds = Date.Now.TimeOfDay.TotalSeconds
        End If
    End Sub
    Public Sub WebBrowserTarget_MouseUp(sender As Object, e As HtmlElementEventArgs)

        Dim t As Integer = 149
        Dim tempText As String
        Dim theSize As Size

        If e.MouseButtonsPressed = MouseButtons.Right Then
            If isWYSIWYG Then
                MachineTranslation.unShowPreviewInSegment()
            Else
                oldPreviewTargetBrowser = "./"
                MachineTranslation.showPreviewInSegment()
            End If
        Else
            If isWYSIWYG Then
                MachineTranslation.unShowPreviewInSegment()
            End If
            whichBrowser = "Target"
            ' Clicking into the target ends repair mode and restarts the QA timer from now.
            If isRepairing = True Then
                isRepairing = False
                qaTimerInSeconds = Date.Now.TimeOfDay.TotalSeconds
            End If

            ' A selection longer than one character is left alone, so the rest of this handler
            ' cannot collapse or replace it.
            If myInvokeScript("getSelTrg", True, "").Length > 1 Then Exit Sub  'There is a selection, break here

            If DataGridView2.Visible Then makeGridView2Visible(False, False)
            autoCompleteRootWord = myInvokeScript("getLastTwoChars", True, "").Trim

            '.. Test whether cursor is inside a placeholder.
            If amongPlaceables() = True Or autoCompleteRootWord.Length < 1 Then
                If DataGridView2.Visible = False Or acListType = 1 Then
                    needToTestAutoSuggest = True
                End If
            Else
                autoCompleteRootWord = ""
            End If

            updateStatusBar()

            ' A click within 5 pixels of the left edge moves the caret to the line start. If the
            ' click is also in roughly the first line (below 1.3 line heights, for example Y < 26
            ' with 20-pixel lines), the caret also moves up one line.
            If e.MousePosition.X < 5 Then
                '... protrude
                mySendKeys("{HOME}", True)
                If e.MousePosition.Y < dgvLineHeightPixels * 1.3 Then mySendKeys("{UP}", True)
                setActiveControl(True)

            Else
                '.. Do a QA check or concordance or show the TUs of a placeable.
                Timer1.Stop()
                timerIsStarted = False
                '.. Is there a concordance?
                targetSegmentInnerHTML = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
                targetAsSeenInBrowser = convertHtmlTagsToVisibleTags(targetSegmentInnerHTML)

                ' The visible form of the target text is kept as the baseline for later QA
                ' comparisons.
                oldQAtarget = targetAsSeenInBrowser

                If srcHasTags = True Then tempText = tagXLIFFSegment_To_Display(targetAsSeenInBrowser, 100, 0, False) Else tempText = targetAsSeenInBrowser

                If fnPtr(fileChannel, 10) = 1 Then tempText = w1310 & tempText ' QA marker.

                '... get the \n count and the longest paragraph
                gridLabelTestSize.MaximumSize = New Size(WebBrowserTarget.Width, 256)
                theSize = getTestSize(tempText, WebBrowserTarget.Width, 256)
                ' A click more than 6 pixels below the text selects job -22 after 80 ms. A click
                ' whose X times 0.95 exceeds the text width (for example X = 220 against a width
                ' of 200, giving 209) selects -20. Any other click keeps the 149 ms interval and
                ' the job already set.
                If e.MousePosition.Y > theSize.Height + 6 Then
                    t = 80
                    timerFunctionNumber = -22
                Else
                    If e.MousePosition.X * 0.95 > theSize.Width Or t = -1 Then
                        t = 80
                        timerFunctionNumber = -20
                    End If
                End If
                autoCompleteRootWord = " "
                Timer1.Interval = t
                Timer1.Start()
                timerIsStarted = True
            End If
        End If

    End Sub

    Public Sub WebBrowserSource_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs)
        Dim Ctrl As Boolean
        Dim theText As String

        ' This handler is skipped while isProcessCmdKey is set; WebBrowserSource_KeyUp clears it.
        If isProcessCmdKey = True Then Exit Sub

        whichBrowser = "Source"

        ' While a timed key is pending or another handler is busy, the key is ignored, and the
        ' timer is left running to finish the pending work.
        If timedKeyCode <> 0 Or vbBusy = True Or blockEvents = True Then Exit Sub

        Timer1.Stop()
        timerIsStarted = False

        eControl = e.Control
        eAlt = e.Alt
        eShift = e.Shift

        eKeyboardCode = e.KeyCode
        ' Ctrl+Alt+T (key code 84) is handed straight to processSpecialKeys. Setting Ctrl keeps
        ' the key from being forwarded to previewTargetKeys at the end.
        If eKeyboardCode = 84 And eControl = True And eAlt = True And eShift = False Then
            processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
            Ctrl = True
        End If

        If eControl = True Then
            ' Ctrl on its own (ControlKey, code 17) only stamps the time for the Ctrl-tap preview
            ' toggle, then jumps to the exit to restart the timer.
            If altTimerInSeconds >= 0.0 And eAlt = False And eShift = False And eKeyboardCode = 17 Then
                altTimerInSeconds = Date.Now.TimeOfDay.TotalSeconds
                GoTo lbl_Exit
            End If
        End If

        altTimerInSeconds = 0.0

        ' With Ctrl held and Alt not held, the current source selection is copied to the
        ' clipboard, because the source pane is not edited and copying is its main shortcut.
        If eControl = True And eAlt = False Then
            theText = myInvokeScript("getSelSrc", True, "")
            If theText IsNot Nothing Then
                If theText.Length > 0 Then My.Computer.Clipboard.SetText(theText)
            End If
            If e.Control = True And e.Alt = True Then runCatConcordance()
            Ctrl = True
        End If

        ' Key code 67 is C; Ctrl+Alt+C runs a concordance search on the source instead of copying.
        If eKeyboardCode = 67 Then
            If e.Control = True And e.Alt = False Then
                theText = myInvokeScript("getSelSrc", True, "")
                If theText IsNot Nothing Then
                    If theText.Length > 0 Then My.Computer.Clipboard.SetText(theText)
                End If
            End If
            If e.Control = True And e.Alt = True Then
                runCatConcordance()
                Ctrl = True
            End If
        End If

        ' Escape is not acted on here; it is queued for Timer1 through timedKeyCode.
        If eKeyboardCode = 27 Then
            timedKeyCode = 27
            wasKeyProcessed = True
        End If

        ' Timer job 91 is requested at most once every 2 seconds. With qaTimerInSeconds = 100.0,
        ' keys at 101.5 s are ignored and a key at 102.1 s triggers it.
        If Date.Now.TimeOfDay.TotalSeconds > qaTimerInSeconds + 2.0 Then
            qaTimerInSeconds = Date.Now.TimeOfDay.TotalSeconds
            timerFunctionNumber = 91
        End If

        ' Ctrl or Alt combinations not handled above go to previewTargetKeys, which also sets
        ' whichBrowser to "Target".
        If Ctrl = False Then If eControl = True Or eAlt = True Then previewTargetKeys()
lbl_Exit:
        ' Every path through the exit restarts Timer1 at 15 ms and clears the busy flags, so the
        ' next event is not blocked.
        Timer1.Interval = 15
        Timer1.Start()
        timerIsStarted = True
        blockEvents = False
        vbBusy = False
        isPcom = False

    End Sub

    Public Sub WebBrowserTarget_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs)

        eKeyboardCode = e.KeyCode
        ' Delete is flagged as having no matching key-up, so code elsewhere that waits for a
        ' key-up can tell this press apart.
        If eKeyboardCode = 46 Then thisPreviewKeyHasNoKeyUpEvent = True
        ' isPreviewKeyDown stays set until a KeyUp handler clears it, so repeats of a held key are
        ' ignored. Backspace is still marked as an input key so the control keeps receiving it.
        If isPreviewKeyDown = True Then
            If eKeyboardCode = 8 Then e.IsInputKey = True
            Exit Sub
        End If
        If isRepairing = True Then
            isRepairing = False
            qaTimerInSeconds = Date.Now.TimeOfDay.TotalSeconds
        End If

        eControl = e.Control
        eAlt = e.Alt
        eShift = e.Shift

        If eControl = True Then
            If altTimerInSeconds >= 0.0 And eAlt = False And eShift = False And eKeyboardCode = 17 Then
                altTimerInSeconds = Date.Now.TimeOfDay.TotalSeconds
                GoTo lbl_Exit
            End If
        End If

        altTimerInSeconds = 0.0

        keyTimerInSeconds = Date.Now.TimeOfDay.TotalSeconds

        ' Shift, Control and Alt on their own (codes 16 to 18) are dropped after the Ctrl-tap
        ' check, so a modifier press never reaches the dispatch.
        If eKeyboardCode > 15 And eKeyboardCode < 19 Then
            eKeyboardCode = 0
            Exit Sub
        End If

        isPreviewKeyDown = True
        ' A pending delete restore is discarded once a plain key with code above 64, such as a
        ' letter, is typed.
        If deleteTargetState > 0 Then
            If eControl = False And eAlt = False And eKeyboardCode > 64 Then
                deletedTargetOriginal = ""
                deleteTargetState = 0
            End If
        End If
        If isWYSIWYG Then
            MachineTranslation.unShowPreviewInSegment()
            altTimerInSeconds = 0.0
        End If

        ' Delete is done by the page script. An undefined selection is first settled by sending
        ' Left and waiting 10 ms, and the caret is saved so the timer job -23 can work from it
        ' when the script reports "X".
        If eKeyboardCode = 46 Then  ' Delete
            If myInvokeScript("isSelUndefined", True, "") = "X" Then
                mySendKeys("{LEFT}", False)
                MachineTranslation.waitMilliSeconds(10, False)
            End If
            sCaret = wIntVal(myInvokeScript("getCaret", True, ""))
            If myInvokeScript("deleteKey", True, "") = "X" Then timerFunctionNumber = -23
            blockEvents = False
            ' Zeroing the code here keeps the Backspace branch and previewTargetKeys from acting
            ' on the same key.
            eKeyboardCode = 0
            isPreviewKeyDown = False
        End If
        ' Backspace mirrors Delete but sends Right instead of Left before asking the script to
        ' delete.
        If eKeyboardCode = 8 Then  'Backspace
            eKeyboardCode = 0
            If myInvokeScript("isSelUndefined", True, "") = "X" Then
                mySendKeys("{RIGHT}", False)
                MachineTranslation.waitMilliSeconds(10, False)
            End If
            sCaret = wIntVal(myInvokeScript("getCaret", True, ""))
            If myInvokeScript("backspaceKey", True, "") = "X" Then timerFunctionNumber = -23
            eKeyboardCode = 0
        End If

        ' When busy or a timed key is pending, the key is dropped and focus is handed back to the
        ' active control.
        If timedKeyCode <> 0 Or vbBusy = True Or blockEvents = True Then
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
lbl_Exit:
        e.IsInputKey = False  ' This causes KeyUp event to NOT fire, thus halting the selection of the whole text!!!!!!!!!
        ' An interval of 148 is set by previewTargetKeys for the non-breaking-space insert and is
        ' kept; every other path restarts the timer at 15 ms.
        If Not Timer1.Interval = 148 Then Timer1.Interval = 15
        Timer1.Start()
        timerIsStarted = True
        needsFocusToTarget = True

    End Sub

    Public Sub processBrowserShortcuts()

        ' Called only with Ctrl held and Alt not held. Z (90) and Y (89) run the page's undo and
        ' redo, and zeroing the key code keeps the A/C/V/X test below from matching.
        If eKeyboardCode = 90 Then
            myInvokeScript("undoEdit", False, "")
            wasKeyProcessed = True
            autoCompleteRootWord = ""
            eKeyboardCode = 0
            needsFocusToTarget = True
        End If
        If eKeyboardCode = 89 Then
            myInvokeScript("redoEdit", False, "")
            wasKeyProcessed = True
            autoCompleteRootWord = ""
            eKeyboardCode = 0
            needsFocusToTarget = True
        End If
        ' The padded-space lookup matches whole codes only, so a code of 6 does not match inside "
        ' 65 ". A, C, V and X are passed on, and processSpecialKeys' result decides whether the
        ' key counts as handled.
        If " 65 67 86 88 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
            wasKeyProcessed = processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
        End If

    End Sub

    Public Sub previewTargetKeys()
        whichBrowser = "Target"

        '=============================
        If eAlt = False And eControl = True Then
            '.. Process browser shortcuts. 
            processBrowserShortcuts()
            ' Once a Ctrl shortcut is handled, all later branches are skipped so the key is not
            ' processed twice.
            If wasKeyProcessed = True Then
                needsFocusToTarget = True
                GoTo lbl_Exit
            End If
        End If
        '-----------------------------
        If eAlt = True Or eControl = True Then
            '.. eAlt = True Or eControl = True
            '.. Process special keys like alt+r, alt+v, ctrl+s, ctrl+t, ctrl+x, ctrl+shift+space, ...
            If eShift = True And eKeyboardCode = 32 Then
                If eControl = True And eAlt = False Then
                    If showHelp(35, "Special characters", "Insert a non-breaking space?", 1, "") = 1 Then
                        acListType = 2
                        wasKeyProcessed = True
                        autoCompleteRootWord = "⚬"
                        catTool.pasteTextAtCursor("⚬")
                        timerFunctionNumber = 88
                        Timer1.Interval = 148
                        GoTo lbl_Exit
                    End If
                End If
            End If
            If eAlt = False Then
                ' Ctrl+M (77) clears any pending timed key before processSpecialKeys runs, so the
                ' timer does not replay an older key after it.
                If " 77 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
                    '... ctrl+m
                    timedKeyCode = 0
                    wasKeyProcessed = processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
                    GoTo lbl_Exit
                End If
            End If
            If eControl = False Then
                ' Alt+Space turns on auto-complete in the page and opens an empty type-1
                ' suggestion list in the popup.
                If eAlt = True And eKeyboardCode = 32 Then
                    '... alt+space
                    myInvokeScript("turnOnAC", False, "")
                    DataGridView2.Rows.Clear()
                    acListType = 1
                    catTool.showTUsinPopup(False)
                    catTool.showPopup(0)
                    wasKeyProcessed = True
                    GoTo lbl_Exit
                ElseIf " 38 40 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
                    timedKeyCode = eKeyboardCode
                    wasKeyProcessed = True
                    GoTo lbl_Exit
                ElseIf " 35 38 40 83 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
                    timedKeyCode = eKeyboardCode
                    wasKeyProcessed = processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
                    GoTo lbl_Exit
                End If
            End If

            If eAlt = True And eControl = True Then
                ' Ctrl+Alt with A, C, P, T or X goes to processSpecialKeys; the exit is taken only
                ' if wasKeyProcessed is already set.
                If " 65 67 80 84 88 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
                    processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
                    If wasKeyProcessed = True Then GoTo lbl_Exit
                End If
            End If
        Else
            ' When the debugger flag is on and the source has tags, the characters next to the
            ' caret are read before a Left or Right arrow moves it.
            If isDebugger = True Then
                If srcHasTags = True Then
                    If eKeyboardCode = 39 Then 'arrow right
                        prevChar = ""
                        thisChar = myInvokeScript("thisChar", True, "")
                    End If
                    If eKeyboardCode = 37 Then 'arrow left
                        thisChar = ""
                        prevChar = myInvokeScript("prevChar", True, "")
                    End If
                End If
            End If

            ' While the suggestion grid is shown, Tab is treated as Enter. Enter and the arrow
            ' keys are queued as code + 1000 (Down, 40, becomes 1040), so the timer can tell grid
            ' navigation from ordinary editing keys.
            If DataGridView2.Visible = True Then

                If eKeyboardCode = 9 Then
                    ' Make Tab = Enter
                    eKeyboardCode = 13
                End If

                If " 13 37 38 39 40 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
                    timedKeyCode = eKeyboardCode + 1000
                    wasKeyProcessed = True
                    GoTo lbl_Exit
                End If
            End If

            If eKeyboardCode = 27 Then
                timedKeyCode = 27
                wasKeyProcessed = True
            End If

            If wasKeyProcessed = False Then
                autoCompleteRootWord = ""
                ' Navigation keys (Up, Down, End, Home, PageUp, PageDown), Delete and F1, F2, F3,
                ' F4, F6 and F9 go to processSpecialKeys. Zeroing timerFunctionNumber first shows
                ' whether that call chose a timer job. If it did not, and the key is not F3, job
                ' -21 is set.
                If " 38 40 35 36 33 34 46 112 113 114 115 117 120 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
                    timerFunctionNumber = 0
                    ' isCase is kept only for F3, so repeated F3 presses can continue from the
                    ' current case state.
                    If Not eKeyboardCode = 114 Then isCase = 0
                    wasKeyProcessed = processSpecialKeys(eKeyboardCode, eAlt, eControl, eShift)
                    If timerFunctionNumber = 0 And Not eKeyboardCode = 114 Then timerFunctionNumber = -21 'Need to test Autosuggestion, not repetition.
                End If
                ' A type-2 suggestion list is hidden on any plain key unless dictation mode is on.
                If acListType = 2 And DataGridView2.Visible Then If dictationMode = False Then makeGridView2Visible(False, False)
            End If
            If wasKeyProcessed = False Then
                isCase = 0
                needToTestAutoSuggest = True
            End If

            ' Space, Backspace, Delete and punctuation keys mark an undo point and reset isCase.
            If " 32 8 46 186 187 188 190 222 223 224 ".IndexOf(" " & eKeyboardCode & " ") > -1 Then
                needToSaveUndos = True
                isCase = 0
            End If
        End If

lbl_Exit:
        ' Every exit clears the busy flags, and a handled key asks for focus to return to the
        ' target.
        If wasKeyProcessed = True Then needsFocusToTarget = True
        blockEvents = False
        vbBusy = False
        isPcom = False

    End Sub

    Public Function getSelectedCellRowIndex(theGrid As DataGridView) As Integer
        '.. Returns row.
        Try
            ' With no selected cell the result is 0, which is the same as a selection in the first
            ' row; an exception also gives 0.
            If theGrid.SelectedCells.Count > 0 Then
                Return theGrid.SelectedCells(0).RowIndex
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try

    End Function

    Public Function getDgv2Tag(rowIdx As Integer, colIdx As Integer) As String

        getDgv2Tag = ""

        ' The requested cell is tried first. If its tag is empty or missing, the other column is
        ' tried once: column 0 when colIdx > 0, otherwise column 1. For example, (3, 2) with no
        ' tag falls back to (3, 0). Any out-of-range index returns "".
        For i = 0 To 1
            If rowIdx < 0 Or rowIdx >= DataGridView2.Rows.Count Then Return ""
            If colIdx < 0 Or colIdx >= DataGridView2.Columns.Count Then Return ""
            If DataGridView2.Rows(rowIdx).Cells(colIdx).Tag Is Nothing Then
                getDgv2Tag = ""
            Else
                getDgv2Tag = DataGridView2.Rows(rowIdx).Cells(colIdx).Tag.ToString
            End If
            If getDgv2Tag.Length > 0 Then Exit For
            If colIdx > 0 Then colIdx = 0 Else colIdx = 1
        Next

    End Function

End Class
