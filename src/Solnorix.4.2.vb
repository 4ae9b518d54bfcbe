' Handles keyboard shortcuts for the translation editor form and builds a few reports and glossary
' updates from editor state. processSpecialKeys routes each key and modifier combination to a
' task: segment navigation, machine-translation refresh, case changing, clipboard work or
' rewriting the target. Its Boolean result tells the caller whether the key was consumed. It
' shares form-wide state with the rest of the partial class, such as Timer1, blockEvents, vbBusy,
' the fnPtr segment pointers and the MT result arrays. Timer1 is stopped on entry and restarted,
' with the busy flags cleared, on exit. The helpers keep only button-tag markup, append a term to
' local and remote glossaries, build an HTML analysis table from counters filled by
' processEntireFile, and read segment text through page scripts.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Reflection


Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True when the key was handled here, so the calling KeyDown code can skip its own
    ''' handling; False leaves the key to the caller. Modifiers arrive as separate flags, and a few
    ''' combinations are first remapped to other key codes so that one Select Case covers them.
    ''' </summary>
    Public Function processSpecialKeys(ByVal theKey As Integer, ByVal theAlt As Boolean, ByVal theControl As Boolean, ByVal theShift As Boolean) As Boolean
        ' Runs before the busy check, so a preview shown inside the segment is removed even when
        ' the rest of the function is skipped.
        If isWYSIWYG Then unShowPreviewInSegment()      ' Unshow
        ' When busy, blocking events and isPcom are all set, the function leaves at once with its
        ' default False result and does not touch Timer1.
        If vbBusy And blockEvents And isPcom Then Exit Function ' First in sub is best
        '
        Dim thePosition As Integer
        Dim tempString As String = ""
        Dim tempOriginal As String = ""
        processSpecialKeys = False   ' So the other routines will handle this
        '
        If timerIsStarted Then
            Timer1.Stop()
            timerIsStarted = False
        End If

        ' Records the selected row of DataGridView2 before any branch can change the grid; this is
        ' skipped while Alt is held.
        If DataGridView2.Visible And theAlt = False Then dgv2RowIdx = getSelectedCellRowIndex(DataGridView2)

        ' Ctrl+M becomes a plain F6, so it runs the same MT query branch below.
        If theKey = Keys.M Then             ' (77)
            If theControl Then
                theKey = Keys.F6    ' Terminologicon
                theControl = False
            End If
        End If
        ' Ctrl+G gets the code 500, which is not one of the Keys values tested here, so it has a
        ' Case of its own.
        If theKey = Keys.G Then
            If theControl Then theKey = 500   ' Control+G
        End If
        ' Control C is allowed (copy)
        Select Case theKey
            ' % If Alt+Up, then Goto Previous Segment
            ' Alt+Ctrl+Up used to see custom commands
            Case Keys.Up, Keys.Down ' (38,40)
                ' Alt+Ctrl+Up or Down with autoMode 0 is only marked as handled; no other action
                ' is taken for it here.
                If theAlt = True And theControl = True And autoMode = 0 Then processSpecialKeys = True
                If theAlt = True And theControl = False Then

                    ' In dictation mode the segment HTML is repaired before leaving the segment;
                    ' the error text it returns is not used here.
                    If dictationMode Then
                        Dim theError As String = ""
                        repairHTMLsegment(theError)
                    End If

                    processSpecialKeys = True
                    qaTotalWarnings = ""
                    ' Saves the current segment pointer and writes it back after afterEditEntry,
                    ' the refresh and the grid steps below, so those steps leave the pointer where
                    ' it was before the move.
                    thePosition = fnPtr(fileChannel, 9)

                    ' This runs only when a segment is loaded: afterEditEntry(True) stores the
                    ' edit, and the answer it leaves in msgResult decides the QA test below.
                    If docSourceXLIFF.Length > 0 Then
                        afterEditEntry(True)
                        restoreCellHeight(fnPtr(fileChannel, 0))
                        '
                        DGV.Refresh()
                        '
                        fnPtr(fileChannel, 9) = thePosition
                        If msgResult = vbYes Then qaTotalWarnings = "  "  ' Set only if Question is asked
                        ' Therefore required in next IF
                    End If

                    ' When qaTotalWarnings holds two or more characters, as after a Yes answer,
                    ' manual mode (autoMode 0) skips the move and stays on the segment. Any
                    ' nonzero autoMode moves anyway.
                    If qaTotalWarnings.Length < 2 Or autoMode <> 0 Then
                        If docSourceXLIFF.Length > 0 And autoMode <> 0 Then
                            ' Automatic modes 2 and 3 skip updateOneRow; any other nonzero mode
                            ' updates the row before moving.
                            If autoMode <> 3 And autoMode <> 2 Then updateOneRow()
                        End If
                        fnPtr(fileChannel, 9) = thePosition

                        wasDisplayed = False : isGridKeyDown = True
                        ' Events stay blocked during the move; the flag is cleared again at the
                        ' end of the function.
                        blockEvents = True

                        If autoMode = 0 Then
                            makeGridView2Visible(False, True)
                            selectCell(False)
                        End If

                        fnPtr(fileChannel, 9) = thePosition      ' Ensures this change gets logged
                        ' Called before the scroll, with the key code, so that a move past the
                        ' first or last segment can be reported.
                        warnIfStartEndOfDocument(theKey)
                        ' 
                        fileLastTU = 0

                        ' Codes 38 and 40 are the Up and Down arrows; the MT parameters are reset
                        ' only when moving up.
                        If theKey <> 0 Then
                            Select Case theKey
                                Case 38                     ' Arrow Up
                                    resetMTparams()
                                    scrollSmallUp(False)
                                Case 40                     ' Arrow Down
                                    scrollSmallDown()
                            End Select
                        End If

                        ' Pointer slot 20 takes the new position after the scroll, so it follows
                        ' the current segment.
                        fnPtr(20, 9) = fnPtr(fileChannel, 9)
                        If theKey <> 0 Then
                            enterCellEdit()
                        End If
                    End If
                    ' Cleared so that a QA answer given on this segment does not block the next
                    ' move.
                    qaTotalWarnings = "" : wasDisplayed = False
                    processSpecialKeys = True
                End If
                ' ^
            Case Keys.End ' (35)
                ' Only Alt+End ends the translation; other End combinations are left unhandled.
                If theAlt Then
                    processSpecialKeys = True
                    blockEvents = True
                    makeGridView2Visible(False, False)
                    endTranslation()
                    fileLastTU = 0
                End If
            Case Keys.Home  ' 36
                ' Home without Alt or Ctrl is not consumed. These flags only ask the window
                ' KeyDown code to recheck auto-suggest, and the False result lets the caller still
                ' process Home.
                If theAlt = False And theControl = False Then
                    autoCompleteRootWord = " "
                    needToTestAutoSuggest = True    ' In WIndow Sub Keydown
                End If
            Case Keys.PageUp    ' 33
                ' Alt+PageUp re-segments the current XLIFF content.
                If theAlt Then
                    processSpecialKeys = True
                    reSegmentXLIFF()
                End If

            Case 500       ' Control+G
                ' Only plain Ctrl+G queues timer function -16, but theKey is cleared in every
                ' case.
                If theControl = True And theShift = False And theAlt = False Then
                    autoCompleteRootWord = " "
                    timerFunctionNumber = -16
                    processSpecialKeys = True
                End If
                theKey = 0

            ' No modifier is tested for P, so any call with P toggles the popup; timedKeyCode is
            ' -23 only while the toggle call runs.
            Case Keys.P
                timedKeyCode = -23
                toggleCompanion("3")   ' POPUP on/off
                theKey = 0
                processSpecialKeys = True
                timedKeyCode = 0
            Case Keys.T
                ' Alt+Ctrl+T fills tuFields(0) and tuFields(1) with the selected source and target
                ' text for a new entry. whichBrowser is switched so that each script call reads
                ' the right pane, then restored to its saved value.
                If theAlt = True And theControl = True Then
                    blockEvents = False
                    ResetStringArray(tuFields, 6, False)
                    Dim saveBrowser As String = whichBrowser
                    whichBrowser = "Source"
                    tempString = myInvokeScript("getSelSrc", True, "")
                    tuFields(0) = tempString
                    whichBrowser = "Target"
                    tempString = myInvokeScript("getSelTrg", True, "")
                    tuFields(1) = tempString
                    whichBrowser = saveBrowser
                    showFilterTest("newEntry")
                    theKey = 0 : processSpecialKeys = True
                    ' % If F3 then change case unless shift
                End If

            ' F3 is always consumed. Shift+F3 only shows a hint, and only plain F3 changes case.
            Case Keys.F3    ' 114
                theKey = 0
                processSpecialKeys = True
                If theShift Then
                    ToolStripStatusLabel1.Text = "To change selection case, use just F3, Not Shift+F3."
                End If
                '
                If theShift = False And theControl = False And theAlt = False Then
                    ' While the page script rewrites the selection, the timer is stopped and
                    ' dgvCellEditing is 1; afterwards dgvCellEditing becomes 2 and the timer
                    ' restarts.
                    Timer1.Stop()
                    timerIsStarted = False
                    timerFunctionNumber = 0
                    dgvCellEditing = 1
                    autoCompleteRootWord = ""

                    ' The script gets the current mode isCase and returns the changed text. When
                    ' that text is not empty, isCase then steps 0→1→2→0, so each F3 press applies
                    ' the next mode.
                    tempString = myInvokeScript("setCase", True, isCase)

                    If tempString.Length > 0 Then
                        ' Sends Shift+Left once per returned character to select the changed text
                        ' again; a 5-character result sends {LEFT 5} with Shift held.
                        System.Windows.Forms.SendKeys.Send("+({LEFT " & CStr(tempString.Length) & "})")
                        waitMilliSeconds(1, True)
                        '
                        isCase = isCase + 1 : If isCase > 2 Then isCase = 0
                        '
                    End If
                    dgvCellEditing = 2
                    Timer1.Start()
                    timerIsStarted = True
                End If
            Case Keys.F6    ' 117
                '
                processSpecialKeys = True
                ' manualMTquery is True only while this branch runs and is reset at its end;
                ' firstMTindex 50 is passed to preFillTarget below.
                manualMTquery = True
                firstMTindex = 50
                ' The current target is read from the browser with its tags made visible, and that
                ' text becomes the baseline for docTargetRaw and the QA comparison.
                targetSegmentInnerHTML = getBrowserSegmentInnerHTML(WebBrowserTarget)
                targetAsSeenInBrowser = convertHtmlTagsToVisibleTags(targetSegmentInnerHTML)
                docTargetRaw = targetAsSeenInBrowser
                oldQAtarget = targetAsSeenInBrowser
                '
                For thePosition = 0 To 19
                    ' When tButton14 is hidden, all 20 result slots are emptied and set to status
                    ' 1 before the re-query.
                    MTtimer(thePosition) = 0
                    If tButton14.Visible = False Then
                        MTtimer(thePosition) = 0
                        mtTUs(thePosition) = "" : tmTUs(thePosition) = ""
                        MTstatus(thePosition) = 1
                    End If
                Next

                ' Slots 0-19 of mtTUs, tmTUs and MTstatus hold the shown results, and slot n+23
                ' holds a saved copy (slot 5 pairs with 28); mtTUs(22) holds the mode: All, X or
                ' empty. In mode All with tButton14 shown, the current results move into the saved
                ' slots, the current slots get status -1, and leverageUnit refills the grid.
                If mtTUs(22) = "All" And tButton14.Visible Then
                    For thePosition = 0 To 19
                        mtTUs(thePosition + 22 + 1) = mtTUs(thePosition)
                        mtTUs(thePosition) = ""
                        tmTUs(thePosition + 22 + 1) = tmTUs(thePosition)
                        tmTUs(thePosition) = ""
                        MTstatus(thePosition + 22 + 1) = MTstatus(thePosition)
                        MTstatus(thePosition) = -1
                    Next
                    DataGridView2.Rows.Clear()
                    leverageUnit()
                    '
                End If

                ' In mode X, the saved results move back into slots 0-19, the saved slots are
                ' emptied with status 0, the popup is redrawn and the mode becomes All. This test
                ' follows the All test, so one F6 press never runs both.
                If mtTUs(22) = "X" And tButton14.Visible Then
                    For thePosition = 0 To 19
                        mtTUs(thePosition) = mtTUs(thePosition + 22 + 1)
                        mtTUs(thePosition + 22 + 1) = ""
                        tmTUs(thePosition) = tmTUs(thePosition + 22 + 1)
                        tmTUs(thePosition + 22 + 1) = ""
                        MTstatus(thePosition) = MTstatus(thePosition + 22 + 1)
                        MTstatus(thePosition + 22 + 1) = 0
                    Next
                    DataGridView2.Rows.Clear()
                    showTUsinPopup(False)
                    tButton14.Text = "All"
                    mtTUs(22) = "All"
                End If

                ' With an empty mode, every slot is reset to status 1 and its HTTP client
                ' disposed, and the mode becomes All only if tButton14 is shown.
                If mtTUs(22).Length < 1 Then
                    For thePosition = 0 To 19
                        MTtimer(thePosition) = 0
                        mtTUs(thePosition) = ""
                        tmTUs(thePosition) = ""
                        MTstatus(thePosition) = 1
                        httpClientDispose(thePosition)
                    Next
                    If tButton14.Visible Then
                        tButton14.Text = "All"
                        mtTUs(22) = "All"
                    Else
                        mtTUs(22) = ""
                    End If
                    ' The MT and TM flags of whichever setup is active are saved, MT is forced on
                    ' for this one leverageUnit run, and both flags are restored afterwards, so
                    ' the user's settings are unchanged.
                    Dim saveCatMinimalMT As Boolean
                    Dim saveCatMinimalTM As Boolean
                    If catMinimalSetup Then
                        saveCatMinimalMT = catMinimalUsesMT
                        saveCatMinimalTM = catMinimalUsesTM
                        catMinimalUsesMT = True
                    Else
                        saveCatMinimalMT = catUsesMT
                        saveCatMinimalTM = userUsesTM
                        catUsesMT = True
                    End If
                    DataGridView2.Rows.Clear()
                    leverageUnit()
                    ' An empty target is pre-filled from the results only while tButton14 is
                    ' hidden.
                    If targetAsSeenInBrowser.Length < 1 And tButton14.Visible = False Then preFillTarget(targetAsSeenInBrowser, firstMTindex)
                    If catMinimalSetup Then
                        catMinimalUsesMT = saveCatMinimalMT
                        catMinimalUsesTM = saveCatMinimalTM
                    Else
                        catUsesMT = saveCatMinimalMT
                        userUsesTM = saveCatMinimalTM
                    End If
                End If
                manualMTquery = False
                ' % Add new Glossary Term
            Case Keys.F2        ' 113
                ' F2 without Alt or Ctrl goes on to the grid KeyDown handler after a 1 ms wait.
                If theAlt = False And theControl = False Then
                    processSpecialKeys = True
                    waitMilliSeconds(1, True)
                    DGV_KeyDown(DGV, New System.Windows.Forms.KeyEventArgs(Keys.F2))
                End If
                ' % Force the translation to end. Changes the state of documentIsActive
            Case Keys.F9    ' 120
                ' F9 ends the translation and then passes F9 to the grid handler;
                ' processSpecialKeys stays False for this key.
                If theControl = False And theAlt = False Then
                    endTranslation()
                    DGV_KeyDown(DGV, New System.Windows.Forms.KeyEventArgs(Keys.F9))
                End If
            Case Keys.A     ' 65
                If theControl Then
                    If theAlt = False And theShift = False Then myInvokeScript("selAll", False, "")
                    ' No further processing here: on the way out of WinForm proc Keydown, the default will occur
                    '
                End If
                ' % Save Entry if Focus is in WebBrowser
            Case Keys.S     ' 83
                ' Any S key resets oldPreviewTargetBrowser, even when neither combination below
                ' matches.
                oldPreviewTargetBrowser = "./"
                If theAlt = True And theControl = False Then
                    ' Hack for multiple underline bug
                    processSpecialKeys = True
                    ' Alt+S alternates between two states. With nothing stored, the target is
                    ' saved as plain text in deletedCopyTarget and the source segment, converted
                    ' for display, takes its place. The next Alt+S brings the saved text back and
                    ' empties the store.
                    If deletedCopyTarget.Length < 1 Then
                        tempString = getBrowserSegmentInnerHTML(WebBrowserTarget)
                        deletedCopyTarget = convertHTML2Text(tempString)
                        targetAsSeenInBrowser = tagXLIFFSegment_To_Display(docSourceXLIFF, 100, 1, False)
                    Else
                        targetAsSeenInBrowser = deletedCopyTarget
                        deletedCopyTarget = ""
                    End If
                    targetSegmentInnerHTML = ""
                    oldQAtarget = targetAsSeenInBrowser
                    ' The chosen text is rebuilt as HTML and the span tag matched by wf is removed
                    ' before it is written into the target browser. The inner HTML is then read
                    ' back, so targetSegmentInnerHTML matches the page.
                    tempString = tagXLIFFSegment_To_HTML(targetAsSeenInBrowser, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
                    removeTagById(tempString, "<span", "wf")
                    writeIntoWebBrowser(tempString, WebBrowserTarget)
                    targetSegmentInnerHTML = getBrowserSegmentInnerHTML(WebBrowserTarget)
                    catWasPrefilled = True
                End If

                ' Ctrl+S is forwarded to the grid KeyDown handler as Ctrl+S, which saves the
                ' entry.
                If theControl = True And theAlt = False Then
                    processSpecialKeys = True
                    DGV_KeyDown(DGV, New System.Windows.Forms.KeyEventArgs(Keys.S Or Keys.Control))
                    ' Save Entry
                    justPreview = False : ' $Indicates formatting has gone to WebBrowser, but not to cell
                End If
            Case Keys.Q     ' 81
                ' Alt+Ctrl+Q flips catMinimalQAinTape in the minimal setup and qaFullInTape
                ' otherwise; tempString gets on. or off. to match the new value.
                If theAlt And theControl Then
                    If catMinimalSetup Then
                        catMinimalQAinTape = Not catMinimalQAinTape
                        If catMinimalQAinTape Then
                            tempString = "on."
                        Else
                            tempString = "off."
                        End If
                        qaFullPopupWarnings = False ' So when a term is added to glossary upon f QA warning it will reappear
                    Else
                        qaFullInTape = Not qaFullInTape
                        If qaFullInTape = False Then
                            tempString = "off."
                        Else
                            tempString = "on."
                        End If
                        qaFullPopupWarnings = False ' So when a term is added to glossary upon f QA warning it will reappear
                    End If
                    ' The status text is built by substituting tempString for on. in the fixed
                    ' message.
                    ToolStripStatusLabel1.Text = wReplace("In-segment live QA has been turned on. The effect will take place in the next segment.", "on.", tempString, 0, 0, 0)
                End If
                ' % Translates CtrlV and AltCtrlX   ' 86, 88
            Case Keys.X
                oldPreviewTargetBrowser = "./"
                ' Plain Ctrl+X cuts the selected target text: it is put on the clipboard and
                ' deleted from the page only when the selection is not empty. The key is consumed
                ' either way.
                If theControl And theAlt = False And theShift = False Then
                    tempString = myInvokeScript("getSelTrg", True, "")
                    If tempString.Length > 0 Then
                        My.Computer.Clipboard.SetText(tempString)
                        myInvokeScript("delSel", False, "")
                    End If
                    processSpecialKeys = True
                End If
                ' Alt+Ctrl+X cycles the target through four contents: 1 text without tags, 2 tags
                ' only, 3 empty, 4 the original. State 0 means the first press, which records and
                ' splits the original; later presses advance the state, wrapping 5 back to 1.
                If theAlt = True And theControl = True And theShift = False Then
                    If deleteTargetState = 0 Then
                        deleteTargetState = 1
                        deletedTargetOriginal = getBrowserSegmentInnerHTML(WebBrowserTarget)
                        ' The w13, w10 and w09 values are removed from the captured HTML before it
                        ' is trimmed and split.
                        ListReplace(deletedTargetOriginal, w13 & ":," & w10 & ":," & w09 & ":", 0)
                        deletedTargetOriginal = deletedTargetOriginal.Trim
                        ' Tags here are paired <button elements. Each one found is removed from
                        ' the working copy and appended, with a space, to deletedTargetOnlyTags,
                        ' at most 256 times, and the trimmed remainder is the text. Without any
                        ' <button, both parts stay empty.
                        If deletedTargetOriginal.IndexOf("<button", 0, StringComparison.OrdinalIgnoreCase) > -1 Then   '
                            deletedTargetOnlyTags = ""
                            tempOriginal = deletedTargetOriginal
                            tempString = grabPairedTag(tempOriginal, "<button", 1, 1, False)
                            thePosition = 0
                            Do While tempString.Length > 0 And thePosition < 256
                                tempOriginal = wReplace(tempOriginal, tempString, "", 0, 0, 0)
                                deletedTargetOnlyTags = deletedTargetOnlyTags & tempString & " "
                                tempString = grabPairedTag(tempOriginal, "<button", 1, 1, False)
                                thePosition = thePosition + 1
                            Loop
                            deletedTargetNoTags = tempOriginal.Trim
                        Else
                            deletedTargetOnlyTags = ""
                            deletedTargetNoTags = ""
                        End If
                    Else
                        deleteTargetState = deleteTargetState + 1
                        If deleteTargetState > 4 Then deleteTargetState = 1
                    End If
                    ' With no text part, states 1 and 2 jump to 3 and the others to 4, so presses
                    ' alternate between empty and original. The first press gives 1, which becomes
                    ' 3; the next gives 4; the next wraps 5 to 1, which becomes 3 again.
                    If deletedTargetNoTags.Length < 1 Then
                        If deleteTargetState = 1 Or deleteTargetState = 2 Then
                            deleteTargetState = 3
                        Else
                            deleteTargetState = 4
                        End If
                    End If
                    Select Case deleteTargetState
                        Case 1
                            tempString = deletedTargetNoTags
                        Case 2
                            tempString = deletedTargetOnlyTags
                        Case 3
                            tempString = ""
                        Case 4
                            tempString = deletedTargetOriginal
                    End Select
                    If tempString Is Nothing Then tempString = ""
                    ' An empty result is sent to the page script as the marker emptYString rather
                    ' than as an empty string.
                    If tempString.Length < 1 Then tempString = "emptYString"
                    myInvokeScript("updateSegmentInnerHTML", False, tempString)
                End If
            Case Keys.V
                oldPreviewTargetBrowser = "./"
                ' Ctrl+V pastes the clipboard text at the cursor; acListType is 0 during the paste
                ' and is restored from thePosition afterwards.
                If theControl = True And theAlt = False Then
                    thePosition = acListType
                    acListType = 0
                    tempString = My.Computer.Clipboard.GetText()    ' Trivia: allows Cut or Copy crossing file boundaries : as VBA module
                    blockEvents = False
                    If tempString.Length > 0 Then
                        ' Refreshes the segment text and the text left of the caret before
                        ' pasting.
                        getTextLeftOfCaret()
                        ' Clipboard text that starts with lessThan and is under 6 characters
                        ' becomes the auto-complete root; any other text sets the root to ÿ.
                        If (tempString.IndexOf(lessThan) + 1) = 1 And tempString.Length < 6 Then
                            autoCompleteRootWord = tempString
                        Else
                            autoCompleteRootWord = "ÿ"
                        End If
                        pasteTextAtCursor(tempString)
                        ' After the paste the edit is saved and needSegmentRepair is set to XXX;
                        ' the function still returns False for this key.
                        myInvokeScript("saveEdit", False, "")
                        needSegmentRepair = "XXX"
                    End If
                    acListType = thePosition
                End If

            Case Keys.C
                ' Alt+Ctrl+C runs the concordance and clears theControl, so the Ctrl+C test below
                ' does not also copy.
                If theAlt = True And theControl = True Then
                    runCatConcordance()
                    theControl = False
                End If
                ' Ctrl+C copies the selected target text to the clipboard when any is selected;
                ' the key is not marked as handled.
                If theControl = True And theAlt = False Then
                    tempString = myInvokeScript("getSelTrg", True, "")
                    If tempString.Length > 0 Then My.Computer.Clipboard.SetText(tempString)
                End If
        End Select
        '
        Timer1.Start()
        ' Every path past the early exit reaches here: the timer runs again and the busy,
        ' blocking, display-suspension and grid-key flags are cleared.
        timerIsStarted = True
        suspendDisplay = False
        vbBusy = False : blockEvents = False
        isGridKeyDown = False
        Exit Function
    End Function
    ' $isGridKeyDown is signal to processSpecialKeys, that control was pressed, left within Grid1_KeyDown event
    Public Function removeTextKeepTags(ByVal theSeg As String) As String
        '
        Dim t As String
        Dim m As Integer = 0

        ' Returns only the paired <button elements of theSeg, joined in the order found, and drops
        ' the other text. Each element is removed from the local copy before the next search; the
        ' loop stops after 99 elements or when none is left. An input with none returns an empty
        ' string.
        removeTextKeepTags = ""
        t = grabPairedTag(theSeg, "<button", 1, 1, False)
        Do While t.Length > 0 And m < 99
            removeTextKeepTags = removeTextKeepTags + t
            m = m + 1
            theSeg = wReplace(theSeg, t, "", 0, 0, 0)
            t = grabPairedTag(theSeg, "<button", 1, 1, False)
        Loop

    End Function
    ' PREVIOUSLY IN TERMINOLOGYCON. POSSIBLY NO LONGER USED

    Public Sub addTermsToGlossary()
        '
        Dim s As String = ""
        '
        '       ====== Add data to glossary file ====
        If tuFields(0).IndexOf(w13) + 1 = 0 Then
            ' The entry is the six tuFields joined by w09, followed by two more w09, making one
            ' line of the glossary file.
            s = tuFields(0) & w09 & tuFields(1) & w09 & tuFields(2) & w09 & tuFields(3) & w09 & tuFields(4) & w09 & tuFields(5) & w09 & w09
        End If
        If s.Length < 1 Then Exit Sub
        ' When tuFields(0) contains w13, s stays empty and nothing is added. The
        ' glossary file name must be longer than 4 characters.
        If gloAddToCritical And catGlossaryFile(0).Length > 4 Then
            ' The entry is wrapped in w1310 on both sides, and doubled w1310 sequences are then
            ' replaced by one. Both indexes get the entry between double w13 markers, lowercased
            ' in CatGloIndex and as typed in CatGloIndexCase. The whole content is then written to
            ' disk.
            CatGloContent(0) += w1310 & s & w1310
            ReplaceIfFound(CatGloContent(0), w1310 & w1310, w1310, 0)
            CatGloIndex(0) += w13 & w13 & s.ToLower & w13 & w13
            CatGloIndexCase(0) += w13 & w13 & s & w13 & w13
            writeStringIntoFile(catGlossaryFile(0), CatGloContent(0))
        End If
        ' The auxiliary glossary, slot 1, is updated the same way under its own flag.
        If gloAddToAuxiliary And catGlossaryFile(1).Length > 4 Then
            CatGloContent(1) += w1310 & s & w1310
            ReplaceIfFound(CatGloContent(1), w1310 & w1310, w1310, 0)
            CatGloIndex(1) += w13 & w13 & s.ToLower & w13 & w13
            CatGloIndexCase(1) += w13 & w13 & s & w13 & w13
            writeStringIntoFile(catGlossaryFile(1), CatGloContent(1))
        End If
        ' The remote glossary gets the same line through command 52, followed by a 10 ms wait.
        If gloAddToRemote = True And userUsesRemoteGlossary Then
            postCommandWFR(52, s)
            waitMilliSeconds(10, False)
        End If
        ' Source terminology is read again and the source pane redrawn, so the new term is
        ' highlighted in the current segment.
        getAndHighlightSourceTerminology()          ' Read new terminology if any
        webBrowserSourceHTML = tagXLIFFSegment_To_HTML(sourceInBrowserHighlighted, 0, editorHTMLforecolor, webSourceBackHTMLColor, True)
        writeIntoWebBrowser(webBrowserSourceHTML, WebBrowserSource)
        '
    End Sub
    ''' <summary>
    ''' Runs the whole-file pass in analysis mode and turns analysisCounters into an HTML table.
    ''' Judging by the cells written below, rows are match categories (0 no match, 5 full, 1 to 4
    ''' fuzzy bands, 7 repetitions) and columns are chars 0, words 1, tags 2 and segments 6.
    ''' </summary>
    Public Sub analyseOneFile()
        '
        Dim tempString As String = dataBlock
        Dim i, ptr As Integer
        Dim temp As Single
        Dim zeroTotal(9) As Boolean
        '
        theJob = 2
        ' theJob 2 selects analysis in processEntireFile; it is set back to 0 afterwards.
        processEntireFile("Analysing")
        theJob = 0        ' No harm assuming this is for the one file only, not for batch
        '
        dataBlock = tempString
        singleBlock = dataBlock
        ' Row 10 holds the column totals of rows 0-9. A zero total becomes 1 so the percentages
        ' below never divide by zero; zeroTotal keeps which totals were zero for the Total row.
        For ptr = 0 To 9
            analysisCounters(10, ptr) = 0
            For i = 0 To 9
                analysisCounters(10, ptr) += analysisCounters(i, ptr)
            Next
            zeroTotal(ptr) = (analysisCounters(10, ptr) = 0)
            If analysisCounters(10, ptr) = 0 Then analysisCounters(10, ptr) = 1
        Next
        ' Prefix for the indented band rows. The characters ], [, § and * are placeholders that
        ' ListReplace later turns into row and cell markup.
        tempString = "]<tr><td style=" & ChrW(34) & "padding-left:40px;" & ChrW(34) & ">"
        thisEntry = htmlHeader & "</head>" & bodyHTML & "<style> table, tr, td {border: 1px solid silver; border-collapse: collapse;}</style>"
        ' Account for repetitions etc - That's not vital
        thisEntry = thisEntry & "&nbsp;<big><b>ANALYSIS REPORT</b></big>"
        thisEntry = thisEntry & "<p>&nbsp;Document: " & fileName(fileChannel, 0) & "<br>"
        thisEntry = thisEntry & "&nbsp;Translation Memory: " & fileName(mtFnnb, 0) & "</p>"
        thisEntry = thisEntry & "<table id=docTable cellpadding=8>"

        If analysisCounters(10, 1) < 1 Then analysisCounters(10, 1) = 1
        thisEntry = thisEntry & "<tr style=" & ChrW(34) & "background-color: #EEEEEE; color:black;" & ChrW(34) & "><td>" & "Match Types§Segments§Words§Chars§Percent§Tags"
        ' Repetitions take their percentage from words, while the bands below use chars. i is an
        ' Integer, so each percentage is rounded: 30 of 200 words gives 15.
        i = (analysisCounters(7, 1) / analysisCounters(10, 1)) * 100
        thisEntry = thisEntry & "][Repetitions§" & analysisCounters(7, 6) & "*" & analysisCounters(7, 1) & "*" & analysisCounters(7, 0) & "*" & i & "*" & analysisCounters(7, 2)
        thisEntry = thisEntry & "]<tr><td colspan=6>TM Matches"

        If analysisCounters(10, 0) < 1 Then analysisCounters(10, 0) = 1
        ' Each band's percentage is its chars over the total chars: 450 of 1800 gives 25.
        i = (analysisCounters(5, 0) / analysisCounters(10, 0)) * 100
        thisEntry = thisEntry & tempString & "100%&nbsp;§" & analysisCounters(5, 6) & "*" & analysisCounters(5, 1) & "*" & analysisCounters(5, 0) & "*" & i & "*" & analysisCounters(5, 2)
        i = (analysisCounters(1, 0) / analysisCounters(10, 0)) * 100
        thisEntry = thisEntry & tempString & "95%-99%&nbsp;§" & analysisCounters(1, 6) & "*" & analysisCounters(1, 1) & "*" & analysisCounters(1, 0) & "*" & i & "*" & analysisCounters(1, 2)
        i = (analysisCounters(2, 0) / analysisCounters(10, 0)) * 100
        thisEntry = thisEntry & tempString & "85%-94%&nbsp;§" & analysisCounters(2, 6) & "*" & analysisCounters(2, 1) & "*" & analysisCounters(2, 0) & "*" & i & "*" & analysisCounters(2, 2)
        i = (analysisCounters(3, 0) / analysisCounters(10, 0)) * 100
        thisEntry = thisEntry & tempString & "75%-84%&nbsp;§" & analysisCounters(3, 6) & "*" & analysisCounters(3, 1) & "*" & analysisCounters(3, 0) & "*" & i & "*" & analysisCounters(3, 2)
        i = (analysisCounters(4, 0) / analysisCounters(10, 0)) * 100
        thisEntry = thisEntry & tempString & "50%-74%&nbsp;§" & analysisCounters(4, 6) & "*" & analysisCounters(4, 1) & "*" & analysisCounters(4, 0) & "*" & i & "*" & analysisCounters(4, 2)
        i = (analysisCounters(0, 0) / analysisCounters(10, 0)) * 100
        thisEntry = thisEntry & tempString & "No match&nbsp;§" & analysisCounters(0, 6) & "*" & analysisCounters(0, 1) & "*" & analysisCounters(0, 0) & "*" & i & "*" & analysisCounters(0, 2)

        ' Totals print 0 where zeroTotal recorded a zero sum, so the 1 put in against division by
        ' zero is not shown; the percent cell is a fixed 100.
        thisEntry = thisEntry & "][Total§" & If(zeroTotal(6), 0, analysisCounters(10, 6)) & "*" & If(zeroTotal(1), 0, analysisCounters(10, 1)) & "*" & If(zeroTotal(0), 0, analysisCounters(10, 0)) & "*100*" & If(zeroTotal(2), 0, analysisCounters(10, 2))
        '
        If analysisCounters(0, 1) > 0 Then   ' Try to adjust for No Match segments
            temp = analysisCounters(10, 0) / analysisCounters(10, 1)     ' Chars per word
        Else
            temp = 1
        End If
        thisEntry = thisEntry & "][Chars/Word§" & String.Format("{0:##.00}", temp) & "</td><td colspan=4>]</table></body></html>"
        '
        ListReplace(thisEntry, "§:</td><td align=right>,*:</td><td align=right>,]:</td></tr>,[:<tr><td>", 0)
        ' ListReplace has already turned each placeholder before a colon into the markup after it,
        ' so thisEntry holds the finished HTML when Concordance is shown.
        Concordance.Show() : DGV.Refresh()
    End Sub
    ' To be called invariably before opening segment Editor (not Attribute editor) and saving it to the editor variable targetAsSeenInBrowser
    Public Sub getTextLeftOfCaret()
        ' Both values come from page scripts: the whole segment text goes into
        ' targetAsSeenInBrowser and the part before the caret into textLeftOfCaret.
        targetAsSeenInBrowser = myInvokeScript("getSegmentText", True, "")
        textLeftOfCaret = myInvokeScript("textLeftOfCaret", True, "")
    End Sub
End Class
