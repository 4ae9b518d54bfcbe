' Starts and manages editing of the selected grid entry, either through the browser-based
' translation view or through a text box floated over the grid cell. It also re-segments an XLIFF
' paragraph through the tmCompanion dialog, jumps to a trans-unit by id, measures text in the
' hidden DGVshadow grid, and handles grid key, wheel and column-resize events. The routines share
' form-level state: the row and column pointers in fnPtr(fileChannel, …), the flags blockEvents,
' vbBusy and suspendDisplay, Timer1 with timerIsStarted, and dataBlock. A common pattern sets
' blockEvents before grid work and clears it afterwards, so that grid events raised in between
' return early. Timer1 is stopped before reshaping the display and restarted only once focus flags
' are set.
Imports System.Net.Http
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Text.RegularExpressions
Imports VB = Microsoft.VisualBasic
Imports System.ComponentModel

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Chooses between two edit paths. When fnPtr(fileChannel, 3) is 5, it loads the CAT tool and
    ''' shows the target browser. Otherwise it opens gridEditBox over the cell, sized to the cell
    ''' text. In both paths the row pointer and entry are first saved as before-edit copies.
    ''' </summary>
    Sub enterCellEdit()
        ' The edit is refused when the combined test on vbBusy, blockEvents and isPcom is true. At
        ' this point nothing has changed yet.
        If vbBusy And blockEvents And isPcom Then Exit Sub
        Dim thisCapsule As String = ""
        Dim delayEdit As Integer
        If TrackBar1.Visible Then TrackBar1.Visible = False

        If autoMode Then
            ' An autoMode of 6 stops here. By then TrackBar1 has been hidden and nothing else has
            ' changed.
            If autoMode = 6 Then Exit Sub
        End If

        ' A zero result means the grid has no valid selected row and column, so there is nothing
        ' to edit.
        If dgvVerifySelectedLineColumn(True) = 0 Then Exit Sub

        If Not goGetOneTU() Then
            ' tests fail when the current row has no tu. i.e. bad row
            If WebBrowserTarget.Visible Then
                catTool.endTranslation()
                fileLastTU = 0  'forces the display to show from tu1
            End If
            Exit Sub
        End If

        ' If the edit box is already open over the grid, equal raw and displayed texts finalize
        ' that cell and stop. Different texts only hide the box, and the edit proceeds below.
        If gridEditBox.Visible And WebBrowserTarget.Visible = False Then
            If areStringsEqual(thisRawCellText, thisCellText, 1) Then
                finalizeCell(True)
                Exit Sub
            Else
                gridEditBox.Visible = False
            End If
        End If

        setScrollersVisible(False)

        If autoMode <> 0 Then
            If catProgress Then
                ' The progress bar is refreshed only when it is hidden, and only in automatic mode
                ' with catProgress set.
                If ProgressBar1.Visible = False Then refreshTranslationProgress()
            End If
        End If

        If fnPtr(fileChannel, 3) = 5 Then
            ' -flush screen
            ' when editing a translation from the concordance, or the document
            ' display is not reliable. Dont risk blanking the screen on
            ' losing the first tu in the last row. Use concordance data to locate
            ' the linePtrs.
            fnPtr(fileChannel, 1) = tuSourceIdx
            ' Timer1 is stopped so its handler cannot run during centerLine.
            Timer1.Stop()
            timerIsStarted = False
            ' delayEdit briefly serves as a 1/0 holder for isGridKeyDown. The flag is cleared for
            ' centerLine and restored afterwards.
            If isGridKeyDown Then delayEdit = 1 Else delayEdit = 0
            isGridKeyDown = False
            centerLine()
            isGridKeyDown = (delayEdit = 1)
        End If

        ' Both flags are set before either edit path starts. The CAT path below sets
        ' suspendDisplay again after its UI calls.
        suspendDisplay = True
        modelessFormRunning = 1

        ' grab one assigned tu and paste in the html editor
        trimWhiteSpaces(thisEntry, "", 0)
        ' fnPtr(fileChannel, 9) takes column 1 of the selected row's linePtr entry, while column 0
        ' is stored as the pointer before the edit.
        fnPtr(fileChannel, 9) = linePtr(fnPtr(fileChannel, 0), 1)
        thisPointerBeforeEdit = linePtr(fnPtr(fileChannel, 0), 0)
        thisEntryBeforeEdit = thisEntry

        If fnPtr(fileChannel, 3) = 5 Then
            suspendDisplay = True
            dgvCellEditing = 2
            ' The marker stored here is tested by reSegmentXLIFF. That routine refuses to run when
            ' it matches "*[1-9]-*".
            thisEntryXlfIdx = catTool.getCatIdxMarker(thisEntry)
            docSourceXLIFF = ""
            repaintProgressBar1 = True
            tButton14.Text = "All"
            If WebBrowserTarget.Visible = False Then refreshTranslationProgress()
            ' Every suggestion-grid column from index 2 onward is hidden, so only columns 0 and 1
            ' stay visible.
            For n As Integer = 2 To DataGridView2.ColumnCount - 1
                DataGridView2.Columns(n).Visible = False
            Next
            catTool.CATLoad()
            catShowHideUI()
            setActiveControl(True)
            selectCell(False)
            ' Events and the busy flag are released only after CATLoad, the UI refresh and cell
            ' selection are done. suspendDisplay stays set.
            blockEvents = False
            suspendDisplay = True
            isGridKeyDown = False
            vbBusy = False

            ' Display the selected TU in the WebBrowser
            If autoMode = 0 Then
                If targetAsSeenInBrowser.Length < 1 Then preFillTarget(targetAsSeenInBrowser, firstMTindex)
                Untick = True
                If Not userInformed Then informUser()
                If isFirstSegment > 0 Then
                    ' only place where user confirms ' free ' to go
                    isFirstSegment = 0
                    tButton1.BackColor = tButton2.BackColor
                End If
            Else
                preFillTarget(targetAsSeenInBrowser, firstMTindex)
            End If

            ' Manual mode only: prime undo, open the enabled companions, and lay the WYSIWYG
            ' overlays over the two browsers.
            If autoMode = 0 Then
                myInvokeScript("primeUndo", False, "")
                If catShowTMcompanion Then catTool.openCompanion(tmCompanion, "tmCompanion")
                If catShowGlossaryCompanion Then catTool.openCompanion(gloCompanion, "gloCompanion")
                currentFormFocus = "Solnorix"
                setActiveControl(True)
                ' The source overlay always starts Panel1.Height below the source browser and is
                ' shortened by the same amount.
                WebSrcWYSIWYG.Left = WebBrowserSource.Left
                WebSrcWYSIWYG.Top = WebBrowserSource.Top + Panel1.Height
                WebSrcWYSIWYG.Width = WebBrowserSource.Width
                WebSrcWYSIWYG.Height = WebBrowserSource.Height - Panel1.Height
                ' delayEdit is reused as the target overlay's vertical offset. For example, with
                ' Panel1 30 high and a 400-high target browser, the overlay sits 30 lower and is
                ' 370 high. With fnPtr(fileChannel, 10) other than 1, it covers the browser
                ' exactly.
                If fnPtr(fileChannel, 10) = 1 Then
                    delayEdit = Panel1.Height
                Else
                    delayEdit = 0
                End If
                WebTrgWYSIWYG.Left = WebBrowserTarget.Left
                WebTrgWYSIWYG.Top = WebBrowserTarget.Top + delayEdit
                WebTrgWYSIWYG.Width = WebBrowserTarget.Width
                WebTrgWYSIWYG.Height = WebBrowserTarget.Height - delayEdit
                showPreview()
            End If

            ' Focus flags are set and events released before Timer1 restarts, so the restarted
            ' timer sees the target-browser state.
            needsFocusToTarget = True
            timerFunctionNumber = 0
            whichBrowser = "Target"
            currentFormFocus = "Solnorix"
            blockEvents = False
            vbBusy = False
            Timer1.Start()
            timerIsStarted = True

        Else
            ' Grid path. blockEvents stays set while the edit box is open, and DGV_KeyUp also
            ' returns early while gridEditBox is visible.
            blockEvents = True
            ' The cell text comes from tuFields at the selected column index. The raw copy is kept
            ' apart from the display copy, which is altered below.
            thisRawCellText = tuFields(fnPtr(fileChannel, 1))
            thisCellText = thisRawCellText
            editHadUnicodeArrows = False
            ' Only the display copy gets w160 turned into ⚬. The raw copy keeps the original
            ' character.
            ReplaceIfFound(thisCellText, w160, "⚬", 0)
            ' editHadUnicodeArrows is cleared just before this call and read right after it. It
            ' chooses which help text explains the encoded characters.
            If encodeUnprintables(thisCellText) Then
                If editHadUnicodeArrows Then
                    thisCapsule = "entities: " & "&" & "&#13;   " &
                        "&" & "&#10;   " &
                        "&" & "&#11;   " &
                        "&" & "&#9;"
                    ' Clears userEducation slot 1, the same id passed to showHelp below.
                    userEducation(1) = 0
                Else
                    thisCapsule = "characters: " & "  ↲  🡓  ⭹  ⭾" & "  encode and preserve"
                End If
                thisCapsule = "The following " & thisCapsule &
                    "~carriage returns (↲), line feeds (🡓), manual line feeds aka ""soft breaks"" (⭹)," &
                    "~and tabulators (⭾)."

                If editHadUnicodeArrows Then
                    thisCapsule &= "~~Warning! The text already contains ↲ 🡓 ⭹ ⭾," &
                        " but those are part of the text."
                Else
                    thisCapsule &= " Do not delete them, unless necessary." &
                        "~~Copy-paste them if you need to move them."
                End If
                showHelp(1, "Editing a cell", thisCapsule, 0, "")
            End If
            ' The raw copy is trimmed only after the display copy was taken from it, so the
            ' display text keeps its surrounding whitespace.
            trimWhiteSpaces(thisRawCellText, "", 0)
            gridEditBox.Multiline = True

            Dim testSize As Size
            ' Wide columns are measured at their width minus 4. Narrower columns use 250 below
            ' 200, otherwise 1.2 times the width (220 gives 264, 150 gives 250). The height limit
            ' is 600 either way.
            If DGV.Columns(fnPtr(fileChannel, 1)).Width > 250 Then
                ' get the width of the column
                testSize = getTestSize(thisCellText, DGV.Columns(fnPtr(fileChannel, 1)).Width - 4, 600)
            Else
                delayEdit = DGV.Columns(fnPtr(fileChannel, 1)).Width
                If delayEdit < 200 Then
                    delayEdit = 250
                Else
                    delayEdit = CInt(delayEdit * 1.2)
                End If
                testSize = getTestSize(thisCellText, delayEdit, 600)
            End If

            ' The box font is the grid font enlarged by 0.2 point.
            gridEditBox.Font = New Font(gridFontName, CSng(gridFontSize + 0.2), FontStyle.Regular)
            ' The measured height is raised to at least one grid row height.
            If testSize.Height < dgvRowHeight Then testSize.Height = dgvRowHeight
            positionObject(gridEditBox, testSize.Width, testSize.Height)
            gridEditBox.Text = thisCellText

            modelessFormRunning = 1
            suspendDisplay = True
            gridEditBox.Visible = True
            catShowHideUI()
            gridEditBox.BackColor = gridEditBackColor
            gridEditBox.BringToFront()
            ActiveControl = gridEditBox
        End If
    End Sub

    ''' <summary>
    ''' Runs two independent checks on the combined length of tmTUs(0) and mtTUs(firstMTindex).
    ''' Below 4 with the suggestion grid hidden, it shows help 14. Above 4 with the grid visible, it
    ''' shows help 29. A length of exactly 4 matches neither and leaves userInformed unchanged.
    ''' </summary>
    Sub informUser()
        Dim thecapsule As String
        If tmTUs(0).Length + mtTUs(firstMTindex).Length < 4 And
                DataGridView2.Visible = False Then
            If userEducation(14) = 0 Then
                ' A target longer than one character is already prefilled, so the hint says to
                ' edit it rather than type it.
                If targetAsSeenInBrowser.Length > 1 Then
                    thecapsule = "Edit the target segment"
                Else
                    thecapsule = "Type your translation in the target segment"
                End If
                thecapsule &= ", then press " & altKey & "+Down."
                showHelp(14, "The target segment is ready", thecapsule, 0, "")
            End If
            ' userInformed is set whenever the condition holds, even if the help was shown before.
            ' enterCellEdit calls this only while userInformed is false.
            userInformed = True
        End If
        If tmTUs(0).Length + mtTUs(firstMTindex).Length > 4 And
            DataGridView2.Visible Then
            If userEducation(29) = 0 And catPrefill = False Then
                ' More than one row means a list to choose from; a single row is transferred with
                ' Enter.
                If DataGridView2.Rows.Count > 1 Then
                    thecapsule = "Suggestions are listed under the target segment."
                    thecapsule &= "~~Use Up/Down to select a suggestion, then press Enter."
                Else
                    thecapsule = "There is a suggestion under the target segment."
                    thecapsule &= "~~Press Enter to transfer it in the target segment."
                End If
                thecapsule &= "~~At any time, take the cursor back to the beginning of the segment to show the suggestion list again."
                thecapsule &= "~~MT suggestions begin with two letters: GT for Google Translate, MS for Microsoft Translator, etc."
                thecapsule &= "~~TM suggestions begin with their match score, from 50 to 100."
                showHelp(29, "TM or MT suggestions are available", thecapsule, 0, "")
            End If
            userInformed = True
        End If
    End Sub

    ''' <summary>
    ''' Re-segments the current XLIFF paragraph. Targets are stripped, and comments and non-source
    ''' regions are protected. The text is converted to HTML for editing in tmCompanion, converted
    ''' back, and segmented with userSegmentBreak and MT off. It is then swapped into dataBlock,
    ''' trans-unit ids are renumbered, and the block is saved.
    ''' </summary>
    Sub reSegmentXLIFF()
        Dim a As Integer
        Dim rupt As Integer = 0
        Dim rfp As Integer
        Dim x As String
        Dim originalSource As String = ""
        Dim workSegment As String = ""
        Dim ut As Integer
        Dim oldSegmentAtParagraphs As Boolean
        Dim oldSegmentBreaks As String
        Dim oldMTsetup As Integer
        Dim oldMTstate As Integer
        Dim oldMTonebyone As Integer

        ' An index holding a nonzero digit followed by a hyphen stops the operation before any
        ' state is pushed.
        If thisEntryXlfIdx Like "*[1-9]-*" Then
            WfMessageBox("The document associated with the XLIFF file cannot be found!", 0, "Operation cannot be completed")
            Exit Sub
        End If

        ' File variables are pushed here and popped on the cancel path and at the end.
        pushFileVariables(5, False)
        If WebBrowserTarget.Visible Then catTool.endTranslation()
        ' The untouched paragraph is kept in originalSource. It is the search key later used to
        ' replace the paragraph inside dataBlock.
        originalSource = getCurrentParagraph(1, -1)
        docSourceRawNoTags = originalSource

        removeSourcesOrTargetsFromXLF(docSourceRawNoTags, "<target")
        If docSourceRawNoTags.Length < 1 Then Exit Sub

        ' show a tagged XLIFF document in the editor
        ' all comments are transformed into pseudo tags.
        Timer1.Stop()
        timerIsStarted = False
        ' a and rfp are 1-based positions of "<!--" and "-->". The span handed to wMid and
        ' writeToString starts at a+3 with length rfp-a-2. For "<!--a<b-->" at position 1, rfp is
        ' 8, giving start 4 and length 5.
        a = docSourceRawNoTags.IndexOf("<!--") + 1
        If a > 0 Then
            rfp = docSourceRawNoTags.IndexOf("-->", a - 1) + 1
        End If
        ' The loop ends when no further "<!--" is found, or when its "-->" does not lie beyond
        ' a+4.
        Do Until Not (a > 0 And rfp > a + 4)
            ' within an xliff comment, replace < and >
            x = wMid(docSourceRawNoTags, a + 3, rfp - a - 2)
            x = wReplace(x, "<", w01, 0, 0, 0)
            x = wReplace(x, ">", w02, 0, 0, 0)
            writeToString(docSourceRawNoTags, a + 3, rfp - a - 2, x)

            a = docSourceRawNoTags.IndexOf("<!--", a + 2) + 1
            If a > 0 Then
                rfp = docSourceRawNoTags.IndexOf("-->", a - 1) + 1
            Else
                rfp = 0
            End If
        Loop

        'And make sure the <!--pseudo-tags within a source region will not mess things up
        docSourceRawNoTags = wReplace(docSourceRawNoTags, "<!--", "zzapQyy--", 0, 0, 0)
        docSourceRawNoTags = wReplace(docSourceRawNoTags, "-->", "--yyQpazz", 0, 0, 0)

        ' protect </source>, the only closing XLIFF tag
        ' that is automatically converted to {par} when translating.
        docSourceRawNoTags = "<!--" & wReplace(docSourceRawNoTags, "</source>", "{pAr}</source>", 0, 0, 0) & "-->"
        ' pair comments around <source> to cover non-editable regions
        a = 1
        ' grabTag returns each "<source" opening tag and its position in rfp. Inserting "-->"
        ' right after the tag closes the wrapping comment, so source text stays outside comments.
        ' Searching resumes at rfp+4.
        x = grabTag(docSourceRawNoTags, "<source", rfp, a, 0)
        Do While x.Length > 2
            docSourceRawNoTags = wMid(docSourceRawNoTags, 1, rfp + x.Length - 1) & "-->" &
                wMid(docSourceRawNoTags, rfp + x.Length, -1)
            a = rfp + 4
            x = grabTag(docSourceRawNoTags, "<source", rfp, a, 0)
        Loop
        ' drop the comments around source opening and closing tags if any
        ListReplace(docSourceRawNoTags, "</source>:<!--</source>,<!--<!--<!--:<!--,<!--<!--:<!--,-->-->-->:-->,-->-->:-->", 0)

        ' Set for the whole dialog session and cleared near the end.
        busFormDialogName = "reSegment"

        docSourceRawNoTags = tagXLIFFSegment_To_Display(docSourceRawNoTags, 0, 1, False)
        docSourceRawNoTags = tagXLIFFSegment_To_HTML(docSourceRawNoTags, 0, editorHTMLforecolor, webSourceBackHTMLColor, True)

        blockEvents = False
        Timer1.Stop()
        timerIsStarted = False

        ' The companion is closed and reopened in reSegment mode. Its result comes back in
        ' docSourceRawNoTags, with "canCelled" marking a cancel.
        If tmCompanion.IsHandleCreated Then closeForm(tmCompanion)
        catTool.openCompanion(tmCompanion, "reSegment")

        If docSourceRawNoTags = "canCelled" Then
            ' cancel re-segmenting.
            docSourceRawNoTags = ""
            blockEvents = False
            popFileVariables(5, False)
            displayEditorPage(True, False)
            blockEvents = False
            Exit Sub
        End If

        ' Segmentation settings are saved and overridden: no paragraph segmentation, and
        ' userSegmentBreak as the only break list. They are restored after
        ' loopToCollectAllSegments.
        oldSegmentAtParagraphs = segmentAtParagraphs
        segmentAtParagraphs = False
        oldSegmentBreaks = ListOfSegmentBreaks
        ListOfSegmentBreaks = userSegmentBreak

        catTool.singleParagraphs(docSourceRawNoTags, True, False)
        ReplaceIfFound(docSourceRawNoTags, "&nbsp;", " ", 1)
        trimWhiteSpaces(docSourceRawNoTags, "", 0)
        ' Leading "<P>" tags are stripped one at a time while the text starts with one and has at
        ' least 5 characters.
        Do Until docSourceRawNoTags.IndexOf("<P>", 0, StringComparison.OrdinalIgnoreCase) + 1 <> 1 Or
        docSourceRawNoTags.Length < 5
            docSourceRawNoTags = wMid(docSourceRawNoTags, 4, -1)
        Loop
        ' Only a "</P>" inside the last 5 characters is cut. For example, in 20 characters with
        ' "</P>" at 17, 17 > 15 keeps the first 16 characters. An earlier "</P>" ends the loop.
        a = docSourceRawNoTags.LastIndexOf("</P>", StringComparison.OrdinalIgnoreCase) + 1
        Do Until a = 0 Or docSourceRawNoTags.Length < 5
            If a > (docSourceRawNoTags.Length - 5) Then
                docSourceRawNoTags = wMid(docSourceRawNoTags, 1, a - 1)
                a = docSourceRawNoTags.LastIndexOf("</P>", StringComparison.OrdinalIgnoreCase) + 1
            Else
                Exit Do
            End If
        Loop
        ' Comment markers are dropped, and breaks and paragraph tags become {pAr}. Doubles are
        ' collapsed, and {pAr} next to source tags is removed. The next lines then put one {pAr}
        ' before each </source> and turn all of them into userSegmentBreak.
        ListReplace(docSourceRawNoTags, "<!--:,-->:,<br>:<p>,<br/>:<p>,</p>:<p>,<p><p>:<p>,<p>:{pAr},{pAr}{pAr}:{pAr},{pAr}</source>:</source>,<source>{pAr}:<source>", 1)
        docSourceRawNoTags = wReplace(docSourceRawNoTags, "</source>", "{pAr}</source>", 0, 0, 0)
        docSourceRawNoTags = wReplace(docSourceRawNoTags, "{pAr}{pAr}", "{pAr}", 0, 0, 0)
        docSourceRawNoTags = wReplace(docSourceRawNoTags, "{pAr}", userSegmentBreak, 0, 0, 0)
        docSourceRawNoTags = untagHTMLtoXLIFF(docSourceRawNoTags, 0)
        docSourceRawNoTags = untagXLIFF_to_XML(docSourceRawNoTags, False)

        ' re-tag pseudo tags in source regions.
        docSourceRawNoTags = wReplace(docSourceRawNoTags, "zzapQyy--",
            "<!--", 0, 0, 0)
        docSourceRawNoTags = wReplace(docSourceRawNoTags, "--yyQpazz",
            "-->", 0, 0, 0)

        ' lt gt disguise
        If docSourceRawNoTags.IndexOf(w01) > -1 Then
            docSourceRawNoTags = wReplace(docSourceRawNoTags, w01, "<", 0, 0, 0)
            docSourceRawNoTags = wReplace(docSourceRawNoTags, w02, ">", 0, 0, 0)
        End If

        XLIFF_to_XML(docSourceRawNoTags)
        ' strBuild0 is reset because the segment collection result is read from it.
        strBuild0 = New Text.StringBuilder("")
        ' MT and minimal-setup flags are stored as integers and restored through CBool, so the
        ' segmentation pass runs with them off.
        oldMTsetup = CInt(catMinimalSetup)
        catMinimalSetup = False
        oldMTstate = CInt(mtIsActive)
        mtIsActive = False
        oldMTonebyone = CInt(catMTOneByOne)
        catMTOneByOne = False
        loopToCollectAllSegments(docSourceRawNoTags, 1)
        workSegment = strBuild0.ToString
        catMinimalSetup = CBool(oldMTsetup)
        mtIsActive = CBool(oldMTstate)
        catMTOneByOne = CBool(oldMTonebyone)
        segmentAtParagraphs = oldSegmentAtParagraphs
        ListOfSegmentBreaks = oldSegmentBreaks

        ' reassign trans-units ids
        ut = 1
        ' Replacement happens only if the original paragraph still appears in dataBlock. Otherwise
        ' a failure message is shown.
        If dataBlock.IndexOf(originalSource) > -1 Then
            ' cut segment to its outer paragraph tags
            a = instrTag(1, workSegment, "<w:p", 1, False)
            If a > 1 Then
                workSegment = wMid(workSegment, a, -1)
            End If
            a = workSegment.LastIndexOf("</w:p>") + 1
            If a > 1 Then
                workSegment = wMid(workSegment, 1, a + 5)
            End If
            ' remove segment breaks
            workSegment = wReplace(workSegment, userSegmentBreak, "", 0, 0, 0)

            dataBlock = wReplace(dataBlock, originalSource, workSegment, 0, 0, 0)
            ' disguised sources that ended up within a source
            ReplaceIfFound(dataBlock, "<!--WFX<!--WFX", "<!--WFX", 0)
            ReplaceIfFound(dataBlock, "XFW-->XFW-->", "XFW-->", 0)

            ' For each "<trans-unit", the next ' id="' value up to the following w34 is compared
            ' with a running counter starting at 1. Any other value is rewritten, so a third
            ' trans-unit with id="7" becomes id="3". A missing id or closing quote ends the loop.
            a = dataBlock.IndexOf("<trans-unit") + 1
            rupt = -1
            Do Until a = 0
                rfp = dataBlock.IndexOf(" id=""", a - 1) + 1
                If rfp > 0 Then
                    rupt = dataBlock.IndexOf(w34, rfp + 5 - 1) + 1
                Else
                    rupt = 0
                End If

                If rupt > rfp + 4 Then
                    x = wMid(dataBlock, rfp + 5, rupt - rfp - 5)
                    If x <> CStr(ut) Then
                        dataBlock = wMid(dataBlock, 1, rfp + 4) & ut & wMid(dataBlock, rupt, -1)
                    End If
                    ut += 1
                Else
                    Exit Do
                End If
                a = dataBlock.IndexOf("<trans-unit", a + 10 - 1) + 1
            Loop
            ' The renumbered block is copied to singleBlock and marked dirty with 99 before the
            ' save call.
            singleBlock = dataBlock
            catBlockIsDirty = 99
            saveBlockIfneeded(False)
        Else
            WfMessageBox("Re-segmenting failed", 0, "Debugging")
        End If
        busFormDialogName = ""
        blockEvents = False
        popFileVariables(5, False)
        displayEditorPage(True, False)
    End Sub

    ''' <summary>
    ''' Edits the whole entry in busForm's "http" dialog through editFreehand. A busformReturn of 2
    ''' cancels. Otherwise the edited text goes through afterEditEntry and the page is redrawn.
    ''' </summary>
    Sub editCellFreehand()
        If dgvVerifySelectedLineColumn(True) = 0 Then Exit Sub
        If goGetOneTU() = 0 Then Exit Sub

        thisPointerBeforeEdit = linePtr(fnPtr(fileChannel, 0), 0)

        trimWhiteSpaces(thisEntry, "", 0)
        thisEntryBeforeEdit = thisEntry
        ' The dialog is sized to the entry text within 80% of the grid width and 80% of
        ' gridMaxHeight.
        boxXY = getTestSize(thisEntry, CInt(DGV.Width * 0.8), CInt(gridMaxHeight * 0.8))
        suspendDisplay = True
        editFreehand = thisEntry
        showBusForm("http")

        If busformReturn = 2 Then
            ' Cancel
            suspendDisplay = False
            Exit Sub
        End If
        thisEntry = editFreehand
        afterEditEntry(False)
        displayEditorPage(True, False)
    End Sub

    ''' <summary>
    ''' Scans dataBlock from position trn for successive "&lt;trans-unit" tags, exiting when none
    ''' remain. It parses up to 3 characters after ' id=' plus the quote, and continues 4 past each
    ''' tag.
    ''' </summary>
    Sub gotoSegment(segID As Integer)
        ' point to xlfile block id if it can be found
        ' trans-unit id starts with 1
        Dim trn As Integer = 1
        Dim req As Integer
        Dim tuid As Integer
        Dim a As Integer
        Do Until 1 = 0
            req = instrTag(trn, dataBlock, "<trans-unit", 1, False)
            If req = 0 Then Exit Sub
            a = dataBlock.IndexOf(" id=", req - 1) + 1
            If a > 0 Then
                tuid = wIntVal(wMid(dataBlock, a + 5, 3))
                If tuid = segID Then
                    ' On a match, display starts from trn-100, moved back 4 lines. The page is
                    ' then redrawn and the row with this id is selected.
                    fnPtr(fileChannel, 9) = trn
                    fnPtr(fileChannel, 2) = trn - 100
                    moveBackInFileNbrOfLines(4)
                    fnPtr(fileChannel, 9) = fnPtr(fileChannel, 2)
                    displayEditorPage(False, True)
                    selectCellBySegmentID(segID)
                    ' warning: the concordance search for the wrong
                    ' file (if duplicat segments exist), it is ok to
                    ' grab the first tms because 
                    ' 1) editing is prohibited 
                    ' 2) any mistake is recoverable by translating into the relevant file
                    Me.BringToFront()
                    Exit Do
                End If
            End If
            trn = req + 4
        Loop
    End Sub

    ''' <summary>
    ''' Selects the first grid row whose column 0 text equals the id. If no row matches, the
    ''' selection is unchanged.
    ''' </summary>
    Sub selectCellBySegmentID(segID As Integer)
        Dim a As Integer
        For a = 0 To dgvRowCount - 1
            If DGV.Rows(a).Cells(0).Value.ToString = CStr(segID) Then
                ' first column shows id. This test is only good for monolingual files.
                fnPtr(fileChannel, 0) = a
                selectCell(False)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Measures the height a text needs at the target browser's width. It writes the text into row
    ''' 0 of DGVshadow, auto-sizes rows, and reads the height. The initial 100 is always
    ''' overwritten.
    ''' </summary>
    Function verticalSizeOfCell(theText As String) As Integer
        Dim delayEdit As Integer = 100
        With DGVshadow
            .Rows(0).Cells(0).Value = theText
            .Columns(0).Width = WebBrowserTarget.Width
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .AutoResizeRows()
            .Visible = True
            delayEdit = .Rows(0).Height
            .Visible = False
        End With
        verticalSizeOfCell = delayEdit
    End Function

    ''' <summary>
    ''' Grows the hidden DGVshadow cell one word at a time, or 40 characters for CJK text. When the
    ''' row height changes, the text before the newly added piece becomes one line in gridCellLines.
    ''' </summary>
    Sub createArrayOfLines(thisCellT As String, whichColumn As Integer, isCJK As Boolean)
        ' test and cut gridCellLines() into several lines without exceeding
        ' the size of the original cell, with tags intact
        Dim Nn As Integer = 0
        Dim cl0 As Integer
        Dim firstCharInFirstLine As Integer
        Dim lastBaseHeight As Integer = 0
        Dim truc As Integer = 1
        With DGVshadow
            .Visible = True
            .SendToBack()
            If .Rows.Count < 1 Then
                ' A shadow grid without rows gets one row of four empty cells from the split.
                .Rows.Add("|||".Split("|"c))
                .RowsDefaultCellStyle.Font = gridFont
            End If
            .Width = DGV.Columns(whichColumn).Width + 4
            .Columns(0).Width = DGV.Columns(whichColumn).Width
            .Rows(0).Cells(0).Value = ""
            truc = 1
            cl0 = 1
            firstCharInFirstLine = 1
            Do
                If isCJK Then
                    cl0 = firstCharInFirstLine + 40
                Else
                    cl0 = thisCellT.IndexOf(" ", firstCharInFirstLine - 1) + 1
                    ' When no space follows, the step jumps to the end of the text.
                    If cl0 = 0 Then cl0 = thisCellT.Length
                End If

                lastBaseHeight = .Rows(0).Height
                .Rows(0).Cells(0).Value = wMid(thisCellT, 1, cl0)
                .AutoResizeRows()
                ' A height change on a later step means the piece just added wrapped, so the text
                ' from truc up to the character before it becomes a line.
                If lastBaseHeight <> .Rows(0).Height And firstCharInFirstLine > 1 Then
                    'remember the last line, substract one character at firstCharInFirstLine
                    If firstCharInFirstLine - truc > 1 Then
                        gridCellLines(Nn, 0) = wMid(thisCellT, truc, firstCharInFirstLine - truc - 1)
                        gridCellLines(Nn, 1) = gridCellLines(Nn, 0)
                    End If
                    truc = firstCharInFirstLine   ' start of next line is last char in last line
                    ' After 10 wrapped lines the loop stops. The rest goes into the final line,
                    ' followed by two empty entries, so gridCellLines needs rows up to Nn+2.
                    Nn += 1
                    'end of what can fit in one cell
                    If Nn > 9 Then Exit Do
                End If
                ' get out of the loop when the end of the tu has been reached
                If cl0 >= thisCellT.Length Then Exit Do
                firstCharInFirstLine = cl0 + 1
            Loop

            .Visible = False
        End With
        ' save the last line.

        gridCellLines(Nn, 0) = wMid(thisCellT, truc, cl0)
        If gridCellLines(Nn, 0) Is Nothing Then gridCellLines(Nn, 0) = ""
        gridCellLines(Nn, 1) = gridCellLines(Nn, 0)
        If gridCellLines(Nn, 1) Is Nothing Then gridCellLines(Nn, 1) = ""
        gridCellLines(Nn + 1, 0) = ""
        gridCellLines(Nn + 1, 1) = ""
        gridCellLines(Nn + 2, 0) = ""
        gridCellLines(Nn + 2, 1) = ""
    End Sub

    ''' <summary>
    ''' Gives focus to the control matching the edit state. While the suggestion grid is shown
    ''' without the target browser, that grid gets focus. Otherwise the form named by
    ''' currentFormFocus is brought forward, or else the first visible of the WYSIWYG overlay, the
    ''' target browser, gridEditBox and DGV.
    ''' </summary>
    Sub setActiveControl(Optional ByVal cursorIntarget As Boolean = False)
        If dgvCellEditing = 1 Then Exit Sub  ' don't change the focus...
        If DataGridView2.Visible And WebBrowserTarget.Visible = False Then
            DataGridView2.Select()
            ActiveControl = DataGridView2
        Else
            If isCursorMouseDown Then Exit Sub
            If timerFunctionNumber = -43 Then Exit Sub
            If filterTest.IsHandleCreated Then Exit Sub
            ' isCursorMouseDown acts as a re-entry guard during the focus change. It is cleared
            ' after the Try, even when an exception was caught.
            isCursorMouseDown = True
            Try

                Select Case currentFormFocus
                    Case "Concordance"
                        Concordance.BringToFront()
                    Case "tmCompanion"
                        tmCompanion.BringToFront()
                    Case "gloCompanion"
                        gloCompanion.BringToFront()
                    Case "filterTest"
                        filterTest.BringToFront()
                    Case "WfDialog"
                        WfDialog.BringToFront()
                    Case "busForm"
                        busForm.BringToFront()
                    Case "QAform"
                        QAform.BringToFront()

                    Case Else
                        If WebTrgWYSIWYG.Visible Then
                            ' tagEditor is rendering the WYSIWYG page
                            WebTrgWYSIWYG.BringToFront()
                            WebTrgWYSIWYG.Select()
                            ActiveControl = WebTrgWYSIWYG

                        ElseIf WebBrowserTarget.Visible Then

                            Me.BringToFront()
                            If dgvCellEditing Then
                                ' it prevents immediate collapsing of the translator page
                                ' when the mouse is clicked outside of the display panel.
                                If whichBrowser <> "Source" Then

                                    ' The first time the suggestion grid is shown, it is brought
                                    ' to the front once and cursorIntarget is cleared, so the
                                    ' sFocus2 script is skipped.
                                    If DataGridView2.Visible And DGV2isFront = False Then
                                        ' do not give the cursor or focus to the suggestion listBox if
                                        ' cursor was moved to the target screen to translate.
                                        cursorIntarget = False
                                        DGV2isFront = True
                                        DataGridView2.BringToFront()
                                    End If

                                    WebBrowserTarget.Select()

                                    If cursorIntarget Then
                                        If WebBrowserTarget.Document IsNot Nothing Then
                                            myInvokeScript("sFocus2", False, "")
                                        End If
                                    End If
                                    If Panel1.Visible Then Panel1.BringToFront()
                                End If
                            End If

                        ElseIf gridEditBox.Visible Then
                            gridEditBox.Select()
                            ActiveControl = gridEditBox
                        Else
                            If DGV.Visible Then
                                ' DGV is refocused only when the active control's name lacks
                                ' "DGV", to avoid reselecting the grid that already has focus.
                                If ActiveControl.Name.IndexOf("DGV") = -1 Then
                                    DGV.Select()
                                    DGV.Focus()
                                    ActiveControl = DGV
                                End If
                            End If
                        End If
                End Select

            Catch ex As Exception
                If isDebugger Then WfMessageBox("focus problem", 0, "+Tools")
            End Try
            isCursorMouseDown = False
        End If
    End Sub

    ''' <summary>
    ''' Up and Down keys reselect the cell before the edit-box and blockEvents checks. The status
    ''' and scroll refresh happens only when neither blocks it.
    ''' </summary>
    Private Sub DGV_KeyUp(ByVal sender As Object, ByVal e As _
       System.Windows.Forms.KeyEventArgs) Handles DGV.KeyUp
        isGridKeyDown = False
        If e.KeyCode = Keys.Up Or e.KeyCode = Keys.Down Then selectCell(False)
        If gridEditBox.Visible Then Exit Sub
        If blockEvents Then Exit Sub
        dgvVerifySelectedLineColumn(True)
        updateStatusBar()
        setScroll()
    End Sub

    ''' <summary>
    ''' Each wheel event moves the selection one row, whatever the delta size. At the first or last
    ''' row it scrolls instead. blockEvents is lifted around selectCell so the selection runs, then
    ''' set again while the status bar updates.
    ''' </summary>
    Private Sub DGV_MouseWheel(sender As Object, e As MouseEventArgs) _
        Handles DGV.MouseWheel
        If WebBrowserTarget.Visible Then Exit Sub
        If gridEditBox.Visible Then Exit Sub
        blockEvents = True

        If e.Delta < 0 Then
            ' scroll down one line
            If fnPtr(fileChannel, 0) < dgvRowCount - 1 Then
                fnPtr(fileChannel, 0) += 1
                blockEvents = False
                selectCell(False)
                blockEvents = True
                updateStatusBar()
            Else
                blockEvents = False
                scrollSmallDown()
            End If
        Else
            If fnPtr(fileChannel, 0) > 0 Then
                fnPtr(fileChannel, 0) -= 1
                ' Clamps the row pointer at zero after the decrement.
                If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
                blockEvents = False
                selectCell(False)
                blockEvents = True
                updateStatusBar()
            Else
                blockEvents = False
                scrollSmallUp(False)
            End If
        End If
        blockEvents = False
    End Sub

    ''' <summary>
    ''' Ignored while events are blocked, the grid is hidden or it has no columns. Otherwise help 2
    ''' is shown and the new width and index go to equalizeColumns.
    ''' </summary>
    Private Sub DGV_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles DGV.ColumnWidthChanged

        If blockEvents Then Exit Sub
        If Not DGV.Visible Then Exit Sub
        If DGV.ColumnCount < 1 Then Exit Sub

        showHelp(2, "Column resizing", "To reset column widths, right-click a column header.", 0, "")

        equalizeColumns(e.Column.Width, e.Column.Index)
    End Sub
End Class
