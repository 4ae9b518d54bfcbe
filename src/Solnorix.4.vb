' Handles the translation editor's keyboard shortcuts, saves new glossary entries and builds a
' match-analysis report for one file. processSpecialKeys is the dispatcher. It maps a key code
' plus the Alt, Ctrl and Shift flags to editor actions, many of which call browser script
' functions through myInvokeScript, and it returns True when it has consumed the key. Apart from
' the early-exit path, it pauses Timer1 on entry, then restarts it and clears vbBusy, blockEvents,
' isGridKeyDown and suspendDisplay on exit, so flags set inside a branch last only for that call.
' addTermsToGlossary and analyseOneFile work on form-wide arrays filled elsewhere, and
' getTextLeftOfCaret refreshes two caret-related fields from the target script.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region "Fields"

#End Region

#Region "Methods"

    ''' <summary>
    ''' True means the key was handled. Several branches act but still return False: Home, F9,
    ''' Ctrl+A, Ctrl+V, Ctrl+C and Ctrl+G with Shift or Alt. Before dispatch, Ctrl+M is rewritten
    ''' into F6 and Ctrl+G into the internal code 500.
    ''' </summary>
    Public Function processSpecialKeys(theKey As Integer,
                                        theAlt As Boolean,
                                        theControl As Boolean,
                                        theShift As Boolean) As Boolean

        ' The in-segment preview is removed first, even when the call then takes the early exit on
        ' the next line.
        If isWYSIWYG Then
            unShowPreviewInSegment()
        End If

        ' This exit skips the timer stop and restart and the flag reset at the end, so vbBusy and
        ' blockEvents stay set.
        If vbBusy And blockEvents And isPcom Then Return False

        Dim ccc As Integer
        Dim strtext As String = ""

        processSpecialKeys = False
        ' Timer1 stays paused for the whole dispatch and is restarted at the end.
        If timerIsStarted Then
            Timer1.Stop()
            timerIsStarted = False
        End If

        ' The selected row of DataGridView2 is captured before any branch can hide or clear that
        ' grid. It is skipped when Alt is held.
        If DataGridView2.Visible And Not theAlt Then
            dgv2RowIdx = getSelectedCellRowIndex(DataGridView2)
        End If

        ' Ctrl+M becomes plain F6 because theControl is cleared. Ctrl+G becomes 500, a code no
        ' real key case here uses, and theControl is kept because the 500 branch tests it.
        If theKey = Asc("M") Then
            If theControl Then
                theKey = Keys.F6
                theControl = False
            End If
        End If
        If theKey = Asc("G") Then
            If theControl Then
                theKey = 500
            End If
        End If

        Select Case theKey

            ' 38 and 40 are Keys.Up and Keys.Down. Alt+Ctrl only claims the key when autoMode is
            ' 0. Alt alone commits the current segment and moves one row.
            Case 38, 40
                If theAlt And theControl Then
                    If autoMode = 0 Then
                        processSpecialKeys = True
                    End If
                End If
                If theAlt And Not theControl Then
                    If dictationMode Then
                        Dim empty As String = ""
                        repairHTMLsegment(empty)
                    End If
                    processSpecialKeys = True

                    qaTotalWarnings = ""
                    ' The call level in fnPtr(fileChannel, 9) is saved here and written back after
                    ' each group of calls below. The value in place when the next cell is entered
                    ' is therefore the one seen on entry, and it is also copied into fnPtr(20, 9).
                    Dim oldCallLevel As Integer = fnPtr(fileChannel, 9)
                    If docSourceXLIFF.Length > 0 Then
                        afterEditEntry(True)
                        catTool.restoreCellHeight(fnPtr(fileChannel, 0))
                        ResultsGrid.Refresh()
                        fnPtr(fileChannel, 9) = oldCallLevel
                        ' A Yes in msgResult after the commit sets qaTotalWarnings to two spaces.
                        ' That fails the Length < 2 test below and keeps the cursor on the segment
                        ' when autoMode is 0; in any other autoMode the move still happens.
                        If msgResult = MsgBoxResult.Yes Then
                            qaTotalWarnings = "  "
                        End If
                    End If

                    If qaTotalWarnings.Length < 2 Or autoMode <> 0 Then
                        ' updateOneRow runs only for a loaded XLIFF when autoMode is not 0, 2 or
                        ' 3.
                        If docSourceXLIFF.Length > 0 And autoMode <> 0 And autoMode <> 3 And autoMode <> 2 Then
                            updateOneRow()
                        End If
                        fnPtr(fileChannel, 9) = oldCallLevel
                        wasDisplayed = False
                        isGridKeyDown = True
                        blockEvents = True
                        If autoMode = 0 Then
                            makeGridView2Visible(False, True)
                            selectCell(False)
                        End If
                        fnPtr(fileChannel, 9) = oldCallLevel
                        warnIfStartEndOfDocument(theKey)

                        fileLastTU = 0

                        ' Up also resets the MT parameters before scrolling, while Down only
                        ' scrolls.
                        If theKey <> 0 Then
                            If theKey = Keys.Up Then
                                catTool.resetMTparams()
                                scrollSmallUp(False)
                            End If
                            If theKey = Keys.Down Then
                                scrollSmallDown()
                            End If
                        End If

                        fnPtr(20, 9) = fnPtr(fileChannel, 9)

                        If theKey <> 0 Then
                            enterCellEdit()
                        End If
                    End If
                    ' Whether or not the move happened, the warnings are cleared and the key is
                    ' reported as handled.
                    qaTotalWarnings = ""
                    wasDisplayed = False
                    processSpecialKeys = True
                End If
            ' Alt+End hides the second grid, ends translation and clears fileLastTU.
            Case Keys.End
                If theAlt Then
                    processSpecialKeys = True
                    blockEvents = True
                    makeGridView2Visible(False, False)
                    catTool.endTranslation()
                    fileLastTU = 0
                End If
            ' Home with no modifiers only primes auto-suggest: the root word becomes a single
            ' space and a flag is set for a later test. The return stays False.
            Case Keys.Home
                If Not theAlt And Not theControl Then
                    autoCompleteRootWord = " "
                    needToTestAutoSuggest = True
                End If
            Case Keys.PageUp
                If theAlt Then
                    processSpecialKeys = True
                    reSegmentXLIFF()
                End If
            ' Plain Ctrl+G does no direct work here. It stores -16 in timerFunctionNumber, which
            ' is read outside this method. theKey is zeroed in every case.
            Case 500
                If theControl Then
                    If Not theShift Then
                        If Not theAlt Then
                            autoCompleteRootWord = " "
                            timerFunctionNumber = -16
                            processSpecialKeys = True
                        End If
                    End If
                End If
                theKey = 0
            ' P is handled whatever the modifier flags are. timedKeyCode holds -23 only while
            ' toggleCompanion runs.
            Case Asc("P")
                timedKeyCode = -23
                toggleCompanion("3")
                theKey = 0
                processSpecialKeys = True
                timedKeyCode = 0
            ' Ctrl+Alt+T resets tuFields to 6 entries and stores the source selection in field 0
            ' and the target selection in field 1. whichBrowser is set to "Source" and then
            ' "Target" around the two script calls and restored to its previous value before
            ' showFilterTest is called with "newEntry".
            Case Asc("T")
                If theAlt Then
                    If theControl Then
                        blockEvents = False
                        resetStringArray(tuFields, 6, False)
                        Dim enginePref As String = whichBrowser
                        whichBrowser = "Source"
                        strtext = myInvokeScript("getSelSrc", True, "")
                        tuFields(0) = strtext
                        whichBrowser = "Target"
                        strtext = myInvokeScript("getSelTrg", True, "")
                        tuFields(1) = strtext
                        whichBrowser = enginePref

                        showFilterTest("newEntry")
                        theKey = 0
                        processSpecialKeys = True
                    End If
                End If


            ' F3 is always consumed. With Shift it only shows a hint, and with Ctrl or Alt it does
            ' nothing.
            Case Keys.F3
                theKey = 0
                processSpecialKeys = True
                If theShift Then
                    ToolStripStatusLabel1.Text = "To change selection case, use just F3, Not Shift+F3."
                End If
                If Not theShift And Not theControl And Not theAlt Then
                    ' Plain F3 passes isCase (0, 1 or 2) to setCase. dgvCellEditing is 1 during
                    ' the call and 2 afterwards.
                    Timer1.Stop()
                    timerIsStarted = False
                    timerFunctionNumber = 0
                    dgvCellEditing = 1
                    autoCompleteRootWord = ""
                    strtext = myInvokeScript("setCase", True, CStr(isCase))
                    If strtext.Length > 0 Then
                        ' The changed text is reselected with one Shift+Left per character: if
                        ' "Hello" comes back, "+({LEFT 5})" is sent. isCase then advances 0→1→2→0.
                        ' It does not advance when the script returns an empty string.
                        SendKeys.Send("+({LEFT " & CStr(strtext.Length) & "})")
                        waitMilliSeconds(1, True)
                        isCase = isCase + 1
                        If isCase > 2 Then
                            isCase = 0
                        End If
                    End If
                    dgvCellEditing = 2
                    Timer1.Start()
                    timerIsStarted = True
                End If
            ' F6 (or Ctrl+M) runs a manual MT/TM query. The current target is read and copied into
            ' docTargetRaw and oldQAtarget, and manualMTquery stays True until the end of this
            ' branch.
            Case Keys.F6
                processSpecialKeys = True
                manualMTquery = True
                firstMTindex = 50
                targetSegmentInnerHTML = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
                targetAsSeenInBrowser = convertHtmlTagsToVisibleTags(targetSegmentInnerHTML)
                docTargetRaw = targetAsSeenInBrowser
                oldQAtarget = targetAsSeenInBrowser
                ' All 20 MTtimer slots are zeroed. Only when tButton14 is hidden are the MT and TM
                ' text slots also cleared and their status set to 1.
                For isvc = 0 To 19
                    MTtimer(isvc) = 0
                    If Not tButton14.Visible Then
                        MTtimer(isvc) = 0
                        mtTUs(isvc) = ""
                        tmTUs(isvc) = ""
                        MTstatus(isvc) = 1
                    End If
                Next
                ' mtTUs(22) holds the mode text for tButton14. "All" parks slots 0-19 in 23-42,
                ' marks the fresh slots -1 and re-queries. "X" restores the parked slots and
                ' switches back to "All". Because "All" is tested first and the "X" branch ends by
                ' setting "All", one press runs at most one of the two.
                If mtTUs(22) = "All" And tButton14.Visible Then
                    For isvc = 0 To 19
                        mtTUs(isvc + 23) = mtTUs(isvc)
                        mtTUs(isvc) = ""
                        tmTUs(isvc + 23) = tmTUs(isvc)
                        tmTUs(isvc) = ""
                        MTstatus(isvc + 23) = MTstatus(isvc)
                        MTstatus(isvc) = -1
                    Next isvc
                    DataGridView2.Rows.Clear()
                    catTool.leverageUnit()
                End If

                If mtTUs(22) = "X" And tButton14.Visible Then
                    For isvc = 0 To 19

                        mtTUs(isvc) = mtTUs(isvc + 23)
                        mtTUs(isvc + 23) = ""
                        tmTUs(isvc) = tmTUs(isvc + 23)
                        tmTUs(isvc + 23) = ""
                        MTstatus(isvc) = MTstatus(isvc + 23)
                        MTstatus(isvc + 23) = 0
                    Next isvc
                    DataGridView2.Rows.Clear()
                    catTool.showTUsinPopup(False)
                    tButton14.Text = "All"
                    mtTUs(22) = "All"
                End If

                ' An empty mode means a full reset, including httpClientDispose for each of the 20
                ' slots, followed by a new query.
                If mtTUs(22).Length < 1 Then
                    For jj = 0 To 19
                        MTtimer(jj) = 0
                        mtTUs(jj) = ""
                        tmTUs(jj) = ""
                        MTstatus(jj) = 1
                        httpClientDispose(jj)
                    Next
                    If tButton14.Visible Then
                        tButton14.Text = "All"
                        mtTUs(22) = "All"
                    Else
                        mtTUs(22) = ""
                    End If

                    Dim tempMt As Boolean
                    Dim tempTm As Boolean
                    ' The MT usage flag of whichever setup is active is forced True for
                    ' leverageUnit. Both the MT and TM flags are restored afterwards, so the
                    ' user's settings are unchanged.
                    If catMinimalSetup Then
                        tempMt = catMinimalUsesMT
                        tempTm = catMinimalUsesTM
                        catMinimalUsesMT = True
                    Else
                        tempMt = catUsesMT
                        tempTm = userUsesTM
                        catUsesMT = True
                    End If

                    DataGridView2.Rows.Clear()
                    catTool.leverageUnit()
                    ' The target is prefilled only when it is empty and tButton14 is hidden.
                    If targetAsSeenInBrowser.Length < 1 And Not tButton14.Visible Then
                        preFillTarget(targetAsSeenInBrowser, firstMTindex)
                    End If

                    If catMinimalSetup Then
                        catMinimalUsesMT = tempMt
                        catMinimalUsesTM = tempTm
                    Else
                        catUsesMT = tempMt
                        userUsesTM = tempTm
                    End If
                End If
                manualMTquery = False
            ' F2 is forwarded to the results grid's key handler after a 1 ms wait.
            Case Keys.F2
                If Not theAlt And Not theControl Then
                    processSpecialKeys = True
                    waitMilliSeconds(1, True)

                    DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.F2))

                End If

            ' F9 ends translation and then forwards F9 to the grid. The return stays False.
            Case Keys.F9
                If Not theControl And Not theAlt Then
                    catTool.endTranslation()

                    DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.F9))

                End If

            ' Ctrl+A selects all through the script. The return stays False.
            Case Asc("A")
                If theControl Then
                    If Not theAlt Then
                        If Not theShift Then
                            myInvokeScript("selAll", False, "")
                        End If
                    End If
                End If
            Case Asc("S")
                ' oldPreviewTargetBrowser is reset to "./" on any S press, as it also is for X and
                ' V.
                oldPreviewTargetBrowser = "./"
                If theAlt Then
                    If Not theControl Then
                        processSpecialKeys = True
                        ' Alt+S toggles. The first press saves the current target as plain text in
                        ' deletedCopyTarget and shows the source converted for display. The next
                        ' press restores the saved text and empties the store.
                        If deletedCopyTarget.Length < 1 Then
                            strtext = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
                            deletedCopyTarget = convertHTML2Text(strtext)
                            targetAsSeenInBrowser = tagXLIFFSegment_To_Display(docSourceXLIFF, 100, 1, False)
                        Else
                            targetAsSeenInBrowser = deletedCopyTarget
                            deletedCopyTarget = ""
                        End If
                        targetSegmentInnerHTML = ""
                        oldQAtarget = targetAsSeenInBrowser
                        ' Either way, the text is rendered to HTML, the span identified by "wf" is
                        ' removed and the result is written to the target browser. The inner HTML
                        ' is then re-read so targetSegmentInnerHTML matches what is shown.
                        strtext = tagXLIFFSegment_To_HTML(targetAsSeenInBrowser, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
                        removeTagById(strtext, "<span", "wf")
                        catTool.writeIntoWebBrowser(strtext, WebBrowserTarget)
                        targetSegmentInnerHTML = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
                        catWasPrefilled = True
                    End If
                End If
                ' Ctrl+S is forwarded to the grid handler as Keys.S Or Keys.Control, and
                ' justPreview is cleared afterwards.
                If theControl Then
                    If Not theAlt Then
                        processSpecialKeys = True
                        DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.S Or Keys.Control))
                        justPreview = False
                    End If
                End If
            ' Ctrl+Alt+Q toggles live QA for the active setup and turns popup warnings off either
            ' way.
            Case Asc("Q")
                If theAlt Then
                    If theControl Then
                        If catMinimalSetup Then
                            catMinimalQAinTape = Not catMinimalQAinTape
                            If catMinimalQAinTape Then
                                strtext = "on."
                            Else
                                strtext = "off."
                            End If
                            qaFullPopupWarnings = False
                        Else
                            qaFullInTape = Not qaFullInTape
                            If Not qaFullInTape Then
                                strtext = "off."
                            Else
                                strtext = "on."
                            End If
                            qaFullPopupWarnings = False
                        End If
                        ' wReplace swaps the template's "on." for strtext, so turning QA off shows
                        ' "...has been turned off. The effect will take place in the next
                        ' segment."
                        ToolStripStatusLabel1.Text = wReplace("In-segment live QA has been turned on. The effect will take place in the next segment.", "on.", strtext, 0, 0, 0)
                    End If
                End If
            Case Asc("X")
                oldPreviewTargetBrowser = "./"
                ' Ctrl+X copies the target selection to the clipboard and deletes it. The key is
                ' consumed even when nothing is selected.
                If theControl Then
                    If Not theAlt Then
                        If Not theShift Then
                            strtext = myInvokeScript("getSelTrg", True, "")
                            If strtext.Length > 0 Then
                                My.Computer.Clipboard.SetText(strtext)
                                myInvokeScript("delSel", False, "")
                            End If
                            processSpecialKeys = True
                        End If
                    End If
                End If

                ' Ctrl+Alt+X cycles the target through the variants in deleteTargetState: 1 is
                ' text without button tags, 2 is button tags only, 3 is empty and 4 is the
                ' original. State 0 marks the first press, which captures them. Nothing here sets
                ' the state back to 0.
                If theAlt Then
                    If theControl Then
                        If Not theShift Then

                            If deleteTargetState = 0 Then
                                deleteTargetState = 1
                                deletedTargetOriginal = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
                                ' ListReplace maps each listed value (w13, w10, w09) to nothing
                                ' before the trim.
                                ListReplace(deletedTargetOriginal, w13 & ":," & w10 & ":," & w09 & ":", 0)
                                deletedTargetOriginal = deletedTargetOriginal.Trim
                                If deletedTargetOriginal.IndexOf("<button", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                                    deletedTargetOnlyTags = ""
                                    Dim tempSeg As String = deletedTargetOriginal
                                    ' Each paired <button tag is cut from tempSeg and appended
                                    ' with a trailing space, and whatever text remains is the
                                    ' tag-free variant. The loop runs at most 256 times.
                                    strtext = grabPairedTag(tempSeg, "<button", 1, 1, False)
                                    ccc = 0
                                    While strtext.Length > 0 And ccc < 256
                                        ccc = ccc + 1
                                        tempSeg = wReplace(tempSeg, strtext, "", 0, 0, 0)
                                        deletedTargetOnlyTags = deletedTargetOnlyTags & strtext & " "
                                        strtext = grabPairedTag(tempSeg, "<button", 1, 1, False)
                                    End While
                                    deletedTargetNoTags = tempSeg.Trim
                                Else
                                    deletedTargetOnlyTags = ""
                                    deletedTargetNoTags = ""
                                End If
                            Else
                                deleteTargetState = deleteTargetState + 1
                                If deleteTargetState > 4 Then
                                    deleteTargetState = 1
                                End If
                            End If

                            ' Without plain text, states 1 and 2 fold into 3 and the others into
                            ' 4. Traced: 1→3, the next press gives 4, the next wraps 5→1→3, so the
                            ' target alternates between empty and the original.
                            If deletedTargetNoTags.Length < 1 Then
                                If deleteTargetState = 1 Or deleteTargetState = 2 Then
                                    deleteTargetState = 3
                                Else
                                    deleteTargetState = 4
                                End If
                            End If

                            Select Case deleteTargetState
                                Case 1
                                    strtext = deletedTargetNoTags
                                Case 2
                                    strtext = deletedTargetOnlyTags
                                Case 3
                                    strtext = ""
                                Case 4
                                    strtext = deletedTargetOriginal
                            End Select

                            If strtext Is Nothing Then
                                strtext = ""
                            End If

                            ' An empty variant is sent as the literal "emptYString", so
                            ' updateSegmentInnerHTML never receives an empty argument.
                            If strtext.Length < 1 Then
                                strtext = "emptYString"
                            End If

                            myInvokeScript("updateSegmentInnerHTML", False, strtext)

                        End If
                    End If
                End If

            Case Asc("V")
                oldPreviewTargetBrowser = "./"
                If theControl Then
                    If Not theAlt Then
                        ' acListType is saved in ccc, held at 0 during the paste and restored
                        ' afterwards.
                        ccc = acListType
                        acListType = 0
                        strtext = My.Computer.Clipboard.GetText
                        blockEvents = False
                        If strtext.Length > 0 Then
                            getTextLeftOfCaret()
                            ' IndexOf(lessThan) + 1 = 1 means the clipboard text starts with
                            ' lessThan. Only such text shorter than 6 characters becomes the
                            ' auto-complete root word.
                            If (strtext.IndexOf(lessThan) + 1) = 1 And strtext.Length < 6 Then
                                autoCompleteRootWord = strtext
                            Else
                                autoCompleteRootWord = "ÿ" ' never match!
                            End If
                            ' After pasting, saveEdit runs and needSegmentRepair is set to "XXX".
                            ' The return stays False.
                            catTool.pasteTextAtCursor(strtext)
                            myInvokeScript("saveEdit", False, "")
                            needSegmentRepair = "XXX"
                        End If
                        acListType = ccc
                    End If
                End If
            Case Asc("C")
                ' Ctrl+Alt+C runs the concordance and clears theControl.
                If theAlt And theControl Then
                    runCatConcordance()
                    theControl = False
                End If
                ' Ctrl+C copies the target selection only when it is non-empty. The return stays
                ' False.
                If Not theAlt And theControl Then
                    strtext = myInvokeScript("getSelTrg", True, "")
                    If strtext.Length > 0 Then
                        My.Computer.Clipboard.SetText(strtext)
                    End If
                End If
        End Select

        ' Common exit: the timer restarts and the busy and blocking flags clear.
        Timer1.Start()
        timerIsStarted = True
        suspendDisplay = False
        vbBusy = False
        blockEvents = False
        isGridKeyDown = False
        Return processSpecialKeys
    End Function

    ''' <summary>
    ''' Returns every paired &lt;button tag in theSeg, concatenated with no separator, and drops the
    ''' text between them; the result is "" when there is none. theSeg is ByVal, so the caller's
    ''' string keeps its tags. At most 99 tags are taken.
    ''' </summary>
    Public Function removeTextKeepTags(ByVal theSeg As String) As String
        removeTextKeepTags = ""
        Dim ddd As Integer
        Dim tempStr As String = grabPairedTag(theSeg, "<button", 1, 1, False)
        While tempStr.Length > 0 And ddd < 99
            removeTextKeepTags = removeTextKeepTags & tempStr
            ddd = ddd + 1
            theSeg = wReplace(theSeg, tempStr, "", 0, 0, 0)
            tempStr = grabPairedTag(theSeg, "<button", 1, 1, False)
        End While
    End Function

    ''' <summary>
    ''' Fields 0-5 are joined by w09 and followed by two more w09. If field 0 contains w13, the
    ''' entry stays empty and nothing is added. tuFields must hold at least 6 entries.
    ''' </summary>
    Public Sub addTermsToGlossary()
        Dim OneLangEntry As String = ""
        ' IndexOf + 1 = 0 means w13 is absent from field 0.
        If tuFields(0).IndexOf(w13) + 1 = 0 Then
            OneLangEntry = tuFields(0) & w09 & tuFields(1) & w09 & tuFields(2) & w09 & tuFields(3) & w09 & tuFields(4) & w09 & tuFields(5) & w09 & w09
        End If
        If OneLangEntry.Length < 1 Then Exit Sub
        ' Index 0 is the critical glossary and index 1 the auxiliary one. Each is written only
        ' when its flag is set and its path is longer than 4 characters.
        If gloAddToCritical And catGlossaryFile(0).Length > 4 Then
            CatGloContent(0) += w1310 & OneLangEntry & w1310
            ' The doubled separator that appears where the new entry meets content already ending
            ' in w1310 is collapsed.
            ReplaceIfFound(CatGloContent(0), w1310 & w1310, w1310, 0)
            ' Two indexes are kept, one lowercased and one with the original case, and each entry
            ' is wrapped in double w13.
            CatGloIndex(0) += w13 & w13 & OneLangEntry.ToLower & w13 & w13
            CatGloIndexCase(0) += w13 & w13 & OneLangEntry & w13 & w13
            ' The whole glossary content is rewritten to the file, not appended.
            writeStringIntoFile(catGlossaryFile(0), CatGloContent(0))
        End If
        If gloAddToAuxiliary And catGlossaryFile(1).Length > 4 Then
            CatGloContent(1) += w1310 & OneLangEntry & w1310
            ReplaceIfFound(CatGloContent(1), w1310 & w1310, w1310, 0)
            CatGloIndex(1) += w13 & w13 & OneLangEntry.ToLower & w13 & w13
            CatGloIndexCase(1) += w13 & w13 & OneLangEntry & w13 & w13
            writeStringIntoFile(catGlossaryFile(1), CatGloContent(1))
        End If
        ' The remote glossary gets the entry through command 52, followed by a 10 ms wait.
        If gloAddToRemote And userUsesRemoteGlossary Then
            postCommandWFR(52, OneLangEntry)
            waitMilliSeconds(10, False)
        End If
        ' Source terminology is re-highlighted and the source browser redrawn whenever the entry
        ' is non-empty, even if no glossary was written.
        catTool.getAndHighlightSourceTerminology()
        webBrowserSourceHTML = tagXLIFFSegment_To_HTML(sourceInBrowserHighlighted, 0, editorHTMLforecolor, webSourceBackHTMLColor, True)
        catTool.writeIntoWebBrowser(webBrowserSourceHTML, WebBrowserSource)
    End Sub

    Public Sub analyseOneFile()

        Dim ccc As Integer
        Dim jj As Integer
        ' dataBlock is saved across the analysis pass and restored afterwards, and singleBlock is
        ' set to the same value. theJob is 2 only during the pass.
        Dim saveBlock As String = dataBlock

        Dim strtext As String

        Dim pc As Integer
        theJob = 2
        processEntireFile("Analysing")
        theJob = 0
        dataBlock = saveBlock
        singleBlock = dataBlock

        ' Row 10 collects the column sums of rows 0-9 and is used as the divisor below.
        For ccc = 0 To 9
            analysisCounters(10, jj) = 0
            For jj = 0 To 9
                analysisCounters(10, jj) = analysisCounters(10, jj) + analysisCounters(ccc, jj)
            Next
        Next
        ' This prefix closes the previous row and opens an indented one, using the placeholders
        ' that ListReplace expands below.
        strtext = "]<tr><td style=""padding-left:40px;"">"
        thisEntry = htmlHeader & "</head>" & bodyHTML & "<style> table, tr, td {border: 1px solid silver; border-collapse: collapse;}</style>"
        thisEntry = thisEntry & "&nbsp;<big><b>ANALYSIS REPORT</b></big>"
        thisEntry = thisEntry & "<p>&nbsp;Document: " & fileName(fileChannel, 0) & "<br>"
        thisEntry = thisEntry & "&nbsp;Translation Memory: " & fileName(mtFnnb, 0) & "</p>"
        thisEntry = thisEntry & "<table id=docTable cellpadding=8>"
        ' The totals are captured before the divisors are clamped to 1. The report shows the real
        ' totals while the percentages avoid division by zero.
        Dim totalWords As Integer = analysisCounters(10, 1)
        Dim totalChars As Integer = analysisCounters(10, 0)
        If analysisCounters(10, 1) < 1 Then
            analysisCounters(10, 1) = 1
        End If

        ' § and * mark cell boundaries, ] ends a row and [ starts one; ListReplace turns them into
        ' table tags below.
        thisEntry = thisEntry & "<tr style=""background-color: #EEEEEE; color:black;" &
                    """><td>Match Types§Segments§Words§Chars§Percent§Tags"

        ' Repetitions take their percentage from words: 250 of 1000 words gives 25. CInt rounds
        ' halves to even.
        pc = CInt(analysisCounters(7, 1) / analysisCounters(10, 1) * 100)
        thisEntry = thisEntry & "][Repetitions§" & CStr(analysisCounters(7, 6)) & "*" &
                    CStr(analysisCounters(7, 1)) & "*" & CStr(analysisCounters(7, 0)) & "*" & CStr(pc) & "*" & CStr(analysisCounters(7, 2))

        thisEntry = thisEntry & "]<tr><td colspan=6>TM Matches"
        If analysisCounters(10, 0) < 1 Then
            analysisCounters(10, 0) = 1
        End If
        ' Match bands take their percentage from characters: 1350 of 5400 gives 25. In each row,
        ' column 6 is segments, 1 is words, 0 is characters and 2 is tags.
        pc = CInt(analysisCounters(5, 0) / analysisCounters(10, 0) * 100)
        thisEntry = thisEntry & strtext & "100%&nbsp;§" & CStr(analysisCounters(5, 6)) & "*" &
                    CStr(analysisCounters(5, 1)) & "*" & CStr(analysisCounters(5, 0)) & "*" & CStr(pc) & "*" & CStr(analysisCounters(5, 2))
        pc = CInt(analysisCounters(1, 0) / analysisCounters(10, 0) * 100)
        thisEntry = thisEntry & strtext & "95%-99%&nbsp;§" & CStr(analysisCounters(1, 6)) & "*" &
            CStr(analysisCounters(1, 1)) & "*" & CStr(analysisCounters(1, 0)) & "*" & CStr(pc) & "*" & CStr(analysisCounters(1, 2))
        pc = CInt(analysisCounters(2, 0) / analysisCounters(10, 0) * 100)
        thisEntry = thisEntry & strtext & "85%-94%&nbsp;§" & CStr(analysisCounters(2, 6)) & "*" &
            CStr(analysisCounters(2, 1)) & "*" & CStr(analysisCounters(2, 0)) & "*" & CStr(pc) & "*" & CStr(analysisCounters(2, 2))
        pc = CInt(analysisCounters(3, 0) / analysisCounters(10, 0) * 100)
        thisEntry = thisEntry & strtext & "75%-84%&nbsp;§" & CStr(analysisCounters(3, 6)) & "*" &
            CStr(analysisCounters(3, 1)) & "*" & CStr(analysisCounters(3, 0)) & "*" & CStr(pc) & "*" & CStr(analysisCounters(3, 2))
        pc = CInt(analysisCounters(4, 0) / analysisCounters(10, 0) * 100)
        thisEntry = thisEntry & strtext & "50%-74%&nbsp;§" & CStr(analysisCounters(4, 6)) & "*" &
            CStr(analysisCounters(4, 1)) & "*" & CStr(analysisCounters(4, 0)) & "*" & CStr(pc) & "*" & CStr(analysisCounters(4, 2))
        pc = CInt(analysisCounters(0, 0) / analysisCounters(10, 0) * 100)
        thisEntry = thisEntry & strtext & "No match&nbsp;§" & CStr(analysisCounters(0, 6)) & "*" &
            CStr(analysisCounters(0, 1)) & "*" & CStr(analysisCounters(0, 0)) & "*" & CStr(pc) & "*" & CStr(analysisCounters(0, 2))
        ' The Total row always shows 100 in the Percent column.
        thisEntry = thisEntry & "][Total§" & CStr(analysisCounters(10, 6)) & "*" &
        CStr(totalWords) & "*" &
        CStr(totalChars) & "*100*" & CStr(analysisCounters(10, 2))
        Dim pc1 As Single

        ' Chars per word is total chars divided by total words, for example 5400 / 1000 = 5.40. It
        ' is computed only when the total has words; otherwise 1 is shown.
        If analysisCounters(10, 1) > 0 Then
            pc1 = CSng(analysisCounters(10, 0) / analysisCounters(10, 1))
        Else
            pc1 = 1
        End If

        thisEntry = thisEntry & "][Chars/Word§" & String.Format("{0:##.00}", pc1) & "</td><td colspan=4>]</table></body></html>"
        ' Each pair is "from:to". For example, "][Total§" becomes "</td></tr><tr><td>Total</td><td
        ' align=right>".
        ListReplace(thisEntry, "§:</td><td align=right>,*:</td><td align=right>,]:</td></tr>,[:<tr><td>", 0)
        ' The finished report stays in thisEntry, and Concordance is then shown.
        Concordance.Show()
        ResultsGrid.Refresh()
    End Sub

    ''' <summary>
    ''' Makes two target-script calls that refresh the segment text and the text before the caret.
    ''' The Ctrl+V branch calls this before pasting.
    ''' </summary>
    Public Sub getTextLeftOfCaret()
        targetAsSeenInBrowser = myInvokeScript("getSegmentText", True, "")
        textLeftOfCaret = myInvokeScript("textLeftOfCaret", True, "")
    End Sub

#End Region

End Class
