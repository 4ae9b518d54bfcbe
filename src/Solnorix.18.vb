' Drives editing of the current grid line in one of two ways. It either opens a sized text box
' over a grid cell or, when fnPtr(fileChannel, 3) is 5, hands the translation unit to catTool and
' the source and target browsers. It also re-splits a paragraph of the loaded XLIFF data, jumps to
' a segment by its id and measures how text wraps in a grid column. The methods share form state:
' the fnPtr(fileChannel, n) pointers, dataBlock, thisEntry and the flags blockEvents, vbBusy and
' suspendDisplay, which are raised and lowered around calls. enterCellEdit records
' thisEntryBeforeEdit and thisPointerBeforeEdit before any editing starts, setActiveControl
' settles focus afterwards, and the DGVshadow grid serves as a surface for measuring row heights.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region "grid 2"

    Sub enterCellEdit() 'aka cell2grid

        ' All three flags must be True together for this early exit; And evaluates every operand,
        ' so any one of them being False lets the sub run on.
        If vbBusy = True And blockEvents = True And isPcom = True Then Exit Sub

        Dim incFirstItem, whichColumn, verticalPosition As Integer

        Dim helpMsg As String = ""
        Dim testSize As Size

        If TrackBar1.Visible = True Then TrackBar1.Visible = False

        ' autoMode 6 leaves at once; every other value, zero included, continues.
        If autoMode <> 0 Then
            If autoMode = 6 Then
                Exit Sub
            End If
        End If

        'is the current cell valid?
        If dgvVerifySelectedLineColumn(True) = False Then
            Exit Sub
        Else
            ' When no translation unit can be fetched and the target browser is open, the CAT
            ' session is ended and fileLastTU reset to 0; with the browser hidden nothing at all
            ' happens.
            If goGetOneTU() = False Then
                If WebBrowserTarget.Visible = True Then
                    catTool.endTranslation()
                    fileLastTU = 0
                    Exit Sub
                End If
            Else
                'is the target cell being editted, then passed by this sub to be finalized in the webBrowser?
                If gridEditBox.Visible = True And WebBrowserTarget.Visible = False Then

                    'turn off grid edit if no change.
                    'so that the funny trackbar is not displayed
                    'because finalizeCell will then call enterCellEdit
                    If areStringsEqual(thisRawCellText, thisCellText, 1) <> 0 Then
                        ' A non-zero result from areStringsEqual sends the pending grid edit to
                        ' finalizeCell and this call stops; otherwise the unchanged box is only
                        ' hidden and editing moves on to the newly fetched unit.
                        finalizeCell(True)
                        Exit Sub
                    Else
                        gridEditBox.Visible = False
                    End If
                End If

                setScrollersVisible(False)

                If autoMode <> 0 Then
                    ' In automatic modes the progress display is refreshed only when catProgress
                    ' is on and ProgressBar1 is not already showing.
                    If catProgress = True And ProgressBar1.Visible = False Then
                        refreshTranslationProgress()
                    End If
                End If

                'force reading the line on the left
                If fnPtr(fileChannel, 3) = 5 Then
                    ' The column pointer is forced to tuSourceIdx and Timer1 is stopped before
                    ' centerLine; isGridKeyDown is kept in incFirstItem as 1 or 0, cleared so
                    ' centerLine runs as if no key were held, and restored afterwards.
                    fnPtr(fileChannel, 1) = tuSourceIdx
                    Timer1.Stop()
                    timerIsStarted = False

                    If isGridKeyDown = True Then
                        incFirstItem = 1
                    Else
                        incFirstItem = 0
                    End If
                    isGridKeyDown = False
                    centerLine()
                    isGridKeyDown = (incFirstItem = 1)
                End If


                ' suspendDisplay and modelessFormRunning are set here for both the CAT path and
                ' the grid-box path, and the grid-box path sets them again before showing the box.
                suspendDisplay = True
                modelessFormRunning = 1

                ' A TM or glossary line keeps its trailing empty fields: only its line end is cut.
                If fnPtr(fileChannel, 3) = 5 Then trimWhiteSpaces(thisEntry, "", 0) Else thisEntry = thisEntry.TrimEnd(ChrW(13), ChrW(10))
                ' fnPtr(fileChannel, 9) takes column 1 of the current row's linePtr entry, while
                ' the undo pointer saved below takes column 0 of the same entry.
                fnPtr(fileChannel, 9) = linePtr(fnPtr(fileChannel, 0), 1)

                'here, save the source entry
                'and th epointer in case we undo
                thisPointerBeforeEdit = linePtr(fnPtr(fileChannel, 0), 0)
                thisEntryBeforeEdit = thisEntry

                ' Every step from here to the Exit Sub runs only when fnPtr(fileChannel, 3) is 5,
                ' and the grid text box is never shown on this path.
                If fnPtr(fileChannel, 3) = 5 Then

                    'clr prev display
                    suspendDisplay = True
                    ' dgvCellEditing 2 marks browser editing; setActiveControl returns early only
                    ' for the value 1, so the focus calls below still do their work.
                    dgvCellEditing = 2
                    thisEntryXlfIdx = catTool.getCatIdxMarker(thisEntry)

                    docSourceXLIFF = ""

                    repaintProgressBar1 = True

                    tButton14.Text = "All"

                    If WebBrowserTarget.Visible = False Then
                        refreshTranslationProgress()
                    End If

                    ' Columns from index 2 onwards of DataGridView2 are hidden before CATLoad,
                    ' while columns 0 and 1 keep their visibility.
                    For charnum = 2 To (DataGridView2.ColumnCount - 1)
                        DataGridView2.Columns(charnum).Visible = False
                    Next charnum

                    ' CATLoad runs before catShowHideUI, setActiveControl and selectCell, and
                    ' blockEvents and vbBusy are released only after all four calls.
                    catTool.CATLoad() 'aka cell2grid
                    catShowHideUI()
                    setActiveControl(True)

                    selectCell(False)

                    ' Events and the busy flag are released here, but suspendDisplay stays True
                    ' and isGridKeyDown is cleared.
                    blockEvents = False
                    suspendDisplay = True
                    isGridKeyDown = False
                    vbBusy = False

                    'Active Control on DataGridView2, not Solnorix!!!!!!
                    If autoMode = 0 Then
                        ' In manual mode the target is prefilled only when targetAsSeenInBrowser
                        ' is empty, so a target already holding "Hallo" (length 5) is left alone;
                        ' in automatic mode preFillTarget always runs.
                        If targetAsSeenInBrowser.Length < 1 Then preFillTarget(targetAsSeenInBrowser, firstMTindex)
                        Untick = True 'allow undo to clear machine translation, forget the batch insert
                        If userInformed = False Then
                            informUser()
                        End If

                        ' isFirstSegment is used up once: on the first manual edit it is cleared
                        ' and tButton1 takes tButton2's back colour.
                        If isFirstSegment > 0 Then
                            isFirstSegment = 0
                            tButton1.BackColor = tButton2.BackColor
                        End If

                    Else
                        preFillTarget(targetAsSeenInBrowser, firstMTindex) 'draw and paint suggestion
                    End If

                    If autoMode = 0 Then
                        ' Undo priming, the companion windows, placement of the WYSIWYG overlays
                        ' and the preview all happen only in manual mode.
                        myInvokeScript("primeUndo", False, "")

                        If catShowTMcompanion = True Then
                            catTool.openCompanion(tmCompanion, "tmCompanion")
                        End If

                        If catShowGlossaryCompanion = True Then
                            catTool.openCompanion(gloCompanion, "gloCompanion")
                        End If


                        currentFormFocus = "Solnorix"
                        setActiveControl(True)

                        'begin sizing and position the source WYSIWYG browser
                        WebSrcWYSIWYG.Left = WebBrowserSource.Left
                        ' The source overlay always sits below Panel1: with WebBrowserSource at
                        ' Top 100 and Height 400 and Panel1.Height 30, WebSrcWYSIWYG gets Top 130
                        ' and Height 370.
                        WebSrcWYSIWYG.Top = WebBrowserSource.Top + Panel1.Height
                        WebSrcWYSIWYG.Width = WebBrowserSource.Width
                        WebSrcWYSIWYG.Height = WebBrowserSource.Height - Panel1.Height


                        ' The target overlay is shifted by Panel1.Height only when
                        ' fnPtr(fileChannel, 10) is 1; otherwise it covers WebBrowserTarget
                        ' exactly.
                        If fnPtr(fileChannel, 10) = 1 Then
                            verticalPosition = Panel1.Height
                        Else
                            verticalPosition = 0
                        End If
                        'begin sizing and position the target WYSIWYG browser
                        WebTrgWYSIWYG.Left = WebBrowserTarget.Left
                        WebTrgWYSIWYG.Top = WebBrowserTarget.Top + verticalPosition
                        WebTrgWYSIWYG.Width = WebBrowserTarget.Width
                        WebTrgWYSIWYG.Height = WebBrowserTarget.Height - verticalPosition

                        showPreview()
                    End If

                    ' These values are set in both modes just before Timer1 starts; whichBrowser
                    ' "Target" passes the whichBrowser <> "Source" test in setActiveControl.
                    needsFocusToTarget = True
                    timerFunctionNumber = 0
                    whichBrowser = "Target"
                    currentFormFocus = "Solnorix"

                    blockEvents = False
                    vbBusy = False

                    '<----------CAT----------->
                    'the browsers will soon focus.
                    'if focus does not show after that time period, start timer
                    Timer1.Start()
                    timerIsStarted = True

                    Exit Sub
                End If
                '<----------CAT----------->
                'end of CAT

                blockEvents = True

                ' thisRawCellText takes the field at the column pointer and thisCellText starts as
                ' a copy of it. The copy is then encoded for display, while thisRawCellText is
                ' trimmed afterwards, so the change check at the top of this sub compares against
                ' the trimmed original.
                thisRawCellText = tuFields(fnPtr(fileChannel, 1))
                thisCellText = thisRawCellText
                editHadUnicodeArrows = False

                'Display a help window to tell user how to deal with line breaks
                ReplaceIfFound(thisCellText, w160, "⚬", 0)
                ' w160 is swapped for "⚬" before encodeUnprintables, and the help is built only
                ' when that call returns True; editHadUnicodeArrows is reset just before it and
                ' read right after.
                If encodeUnprintables(thisCellText) = True Then
                    If editHadUnicodeArrows = True Then
                        helpMsg = "entities: &&#13;   &&#10;   &&#11;   &&#9;"
                        ' When the text already held arrow characters, the help lists the entity
                        ' forms instead, and userEducation(1) is reset to 0 before showHelp(1,
                        ' ...).
                        userEducation(1) = 0
                    Else
                        helpMsg = "characters:   ↲  🡓  ⭹  ⭾"
                        helpMsg = helpMsg & "  encode and preserve"
                    End If

                    helpMsg = "The following " & helpMsg & "~" & _
                    "carriage returns (↲), line feeds (🡓), manual line feeds aka ""soft breaks"" (⭹)," & "~" & _
                        "and tabulators (⭾)."

                    If editHadUnicodeArrows = True Then
                        helpMsg = helpMsg & "~" & "~" & "Warning! The text already contains ↲ 🡓 ⭹ ⭾, but those are part of the text."
                    Else
                        helpMsg = helpMsg & " Do not delete them, unless necessary."
                        helpMsg = helpMsg & "~" & "~" & "Copy-paste them if you need to move them."
                    End If
                    showHelp(1, "Editing a cell", helpMsg, 0, "")
                End If

                trimWhiteSpaces(thisRawCellText, "", 0)

                'problem with Break and Shift
                gridEditBox.Multiline = True

                'making TextBox same size and in the same location as the current DataGridView cell
                If ResultsGrid.Columns(fnPtr(fileChannel, 1)).Width <= 250 Then
                    ' Box width: columns wider than 250 use their width minus 4, columns of 200 to
                    ' 250 get 1.2 times their width, and narrower ones get a flat 250. For example
                    ' 220 gives 264, 150 gives 250 and 300 gives 296; the third argument to
                    ' getTestSize is 600 in every case.
                    whichColumn = ResultsGrid.Columns(fnPtr(fileChannel, 1)).Width
                    If whichColumn < 200 Then whichColumn = 250 Else whichColumn = whichColumn * 1.2
                    testSize = getTestSize(thisCellText, whichColumn, 600)
                Else
                    testSize = getTestSize(thisCellText, ResultsGrid.Columns(fnPtr(fileChannel, 1)).Width - 4, 600)
                End If

                ' The editor font is the grid font, 0.2 points larger.
                gridEditBox.Font = New System.Drawing.Font(gridFontName, CSng(gridFontSize + 0.2), System.Drawing.FontStyle.Regular)

                ' The box is never shorter than one grid row, dgvRowHeight.
                If testSize.Height < dgvRowHeight Then
                    testSize.Height = dgvRowHeight
                End If

                positionObject(gridEditBox, testSize.Width, testSize.Height)

                gridEditBox.Text = thisCellText

                'here to pop file variables
                'without undoing the current change
                modelessFormRunning = 1
                suspendDisplay = True

                gridEditBox.Visible = True


                catShowHideUI()

                gridEditBox.BackColor = gridEditBackColor
                gridEditBox.BringToFront()
                ' Focus goes straight to the box; setActiveControl is not called on this path.
                Me.ActiveControl = gridEditBox

            End If
        End If

    End Sub

    ''' <summary>
    ''' Shows at most one one-time tip per call, chosen by the total character count of tmTUs(0) and
    ''' mtTUs(firstMTindex) and by whether the suggestion grid DataGridView2 is visible;
    ''' userEducation(14) and userEducation(29) hold whether each tip is still due.
    ''' </summary>
    Sub informUser() 'user education
        Dim helpMsg As String

        ' Fewer than 4 characters with the grid hidden counts as no suggestions. userInformed
        ' becomes True even when userEducation(14) is already non-zero and no help appears, and a
        ' total of exactly 4 matches neither branch.
        If tmTUs(0).Length + mtTUs(firstMTindex).Length < 4 And DataGridView2.Visible = False Then
            If userEducation(14) = 0 Then
                If targetAsSeenInBrowser.Length > 1 Then
                    helpMsg = "Edit the target segment"
                Else
                    helpMsg = "Type your translation in the target segment"
                End If
                helpMsg = helpMsg & ", then press " & altKey & "+Down."
                showHelp(14, "The target segment is ready", helpMsg, 0, "")
            End If
            userInformed = True
        End If

        ' More than 4 characters with DataGridView2 visible brings up the suggestion tip, unless
        ' userEducation(29) is set or catPrefill is on; the wording depends on whether the grid
        ' has more than one row.
        If tmTUs(0).Length + mtTUs(firstMTindex).Length > 4 And DataGridView2.Visible = True Then
            If userEducation(29) = 0 And catPrefill = False Then
                If DataGridView2.Rows.Count > 1 Then
                    helpMsg = "Suggestions are listed under the target segment."
                    helpMsg = helpMsg & "~~Use Up/Down to select a suggestion, then press Enter."
                Else
                    helpMsg = "There is a suggestion under the target segment."
                    helpMsg = helpMsg & "~~Press Enter to transfer it in the target segment."
                End If
                helpMsg = helpMsg & "~~At any time, take the cursor back to the beginning of the segment to show the suggestion list again."
                helpMsg = helpMsg & "~~MT suggestions begin with two letters: GT for Google Translate, MS for Microsoft Translator, etc."
                helpMsg = helpMsg & "~~TM suggestions begin with their match score, from 50 to 100."
                showHelp(29, "TM or MT suggestions are available", helpMsg, 0, "")
            End If
            userInformed = True
        End If

    End Sub

    ''' <summary>
    ''' Re-splits the current XLIFF paragraph. The paragraph is rendered with everything except the
    ''' &lt;source&gt; contents commented out, passed to catTool.openCompanion under "reSegment",
    ''' broken at paragraph and line breaks into userSegmentBreak markers and rebuilt into
    ''' trans-units by loopToCollectAllSegments. The result is then swapped into dataBlock and the
    ''' trans-unit ids are renumbered from 1.
    ''' </summary>
    Sub reSegmentXLIFF()
        Dim newD As String

        Dim wasSegmentbyParagraph As Boolean
        Dim userSegBreak As String
        Dim CursorPositionEnd As Integer

        Dim pNumber As Integer
        Dim cPos As Integer

        Dim tmpFullsrc As String = ""
        Dim tmpFulltrg As String = ""
        Dim tmpTrg As String = ""

        Dim segID As Integer = 0

        If thisEntryXlfIdx Like "*[1-9]-*" Then
            ' Any digit from 1 to 9 followed by a hyphen anywhere in thisEntryXlfIdx stops the
            ' operation with a message before any state is pushed.
            WfMessageBox("The document associated with the XLIFF file cannot be found!", 0, "Operation cannot be completed")
            Exit Sub
        End If

        ' Matched by popFileVariables(5, False) on the cancelled path and at the end of the main
        ' path.
        pushFileVariables(5, False)

        If WebBrowserTarget.Visible = True Then
            catTool.endTranslation()
        End If

        ' tmpFullsrc keeps the paragraph text unchanged, because it is later searched for and
        ' replaced in dataBlock; all reworking happens on docSourceRawNoTags.
        tmpFullsrc = getCurrentParagraph(1, -1)
        docSourceRawNoTags = tmpFullsrc

        'Remove all <targets> from source
        removeSourcesOrTargetsFromXLF(docSourceRawNoTags, "<target")


        If docSourceRawNoTags.Length >= 1 Then

            Timer1.Stop()
            timerIsStarted = False

            'Comments are temporarily deactivated by +Tools
            '<!-- and --> are replaced everywhere by zzapQyy-- --yyQpazz
            'then end-of-segment comment tags are restored after that.
            cPos = docSourceRawNoTags.IndexOf("<!--") + 1
            ' Positions here are 1-based (IndexOf + 1), so 0 means not found. Inside each existing
            ' comment, < and > are swapped for the w01 and w02 markers, so its body holds no angle
            ' brackets once the comment delimiters become zzapQyy-- and --yyQpazz. The loop stops
            ' when no further "<!--" exists or its "-->" is not more than 4 characters past it.
            If cPos > 0 Then
                CursorPositionEnd = docSourceRawNoTags.IndexOf("-->", cPos - 1) + 1
                While cPos > 0 And CursorPositionEnd > cPos + 4
                    ' The slice runs from the last "-" of "<!--" through the first "-" of "-->":
                    ' for "<!--ab-->", cPos 1 and CursorPositionEnd 7 take 4 characters from
                    ' position 4, that is "-ab-".
                    tmpTrg = wMid(docSourceRawNoTags, cPos + 3, CursorPositionEnd - cPos - 2)
                    tmpTrg = wReplace(tmpTrg, "<", w01, 0, 0, 0)
                    tmpTrg = wReplace(tmpTrg, ">", w02, 0, 0, 0)
                    writeToString(docSourceRawNoTags, cPos + 3, CursorPositionEnd - cPos - 2, tmpTrg)
                    cPos = docSourceRawNoTags.IndexOf("<!--", cPos + 2) + 1
                    If cPos > 0 Then
                        CursorPositionEnd = docSourceRawNoTags.IndexOf("-->", cPos - 1) + 1
                    Else
                        CursorPositionEnd = 0
                    End If
                End While
            End If

            docSourceRawNoTags = wReplace(docSourceRawNoTags, "<!--", "zzapQyy--", 0, 0, 0)
            docSourceRawNoTags = wReplace(docSourceRawNoTags, "-->", "--yyQpazz", 0, 0, 0)
            ' The whole paragraph is then wrapped in one comment, and {pAr} is put before each
            ' </source>, so every source text ends with a paragraph marker.
            docSourceRawNoTags = "<!--" & wReplace(docSourceRawNoTags, "</source>", "{pAr}</source>", 0, 0, 0) & "-->"

            cPos = 1
            ' Each pass inserts "-->" right after a <source ...> opening tag that grabTag finds at
            ' or after cPos, using the position grabTag leaves in CursorPositionEnd, so each
            ' source's text falls outside the comment; the loop ends when grabTag returns 2
            ' characters or fewer.
            tmpTrg = grabTag(docSourceRawNoTags, "<source", CursorPositionEnd, cPos, 0)
            While tmpTrg.Length > 2
                docSourceRawNoTags = wMid(docSourceRawNoTags, 1, CursorPositionEnd + tmpTrg.Length - 1) & "-->" & _
                wMid(docSourceRawNoTags, CursorPositionEnd + tmpTrg.Length, -1)
                cPos = CursorPositionEnd + 4
                tmpTrg = grabTag(docSourceRawNoTags, "<source", CursorPositionEnd, cPos, 0)
            End While

            ' The list holds find:replace pairs separated by commas. Each </source> reopens a
            ' comment, and runs of three or two "<!--" or "-->" collapse to one, which leaves only
            ' the source contents uncommented.
            ListReplace(docSourceRawNoTags, "</source>:<!--</source>,<!--<!--<!--:<!--,<!--<!--:<!--,-->-->-->:-->,-->-->:-->", 0)

            ' busFormDialogName stays "reSegment" through the conversions and the companion call
            ' and is cleared after the data block has been handled.
            busFormDialogName = "reSegment"
            docSourceRawNoTags = tagXLIFFSegment_To_Display(docSourceRawNoTags, 0, 1, False)

            docSourceRawNoTags = tagXLIFFSegment_To_HTML(docSourceRawNoTags, 0, editorHTMLforecolor, webSourceBackHTMLColor, True)

            blockEvents = False
            Timer1.Stop()
            timerIsStarted = False

            ' Any open tmCompanion is closed first. If docSourceRawNoTags comes back as
            ' "canCelled", the work is discarded, the file variables are popped and the editor
            ' page is redrawn.
            If tmCompanion.IsHandleCreated = True Then closeForm(tmCompanion)
            catTool.openCompanion(tmCompanion, "reSegment")
            If docSourceRawNoTags = "canCelled" Then
                docSourceRawNoTags = ""
                blockEvents = False
                popFileVariables(5, False)
                displayEditorPage(True, False)
                blockEvents = False
                Exit Sub
            End If

            ' Segmentation settings are swapped for this one split: paragraph segmentation is
            ' turned off and ListOfSegmentBreaks is set to userSegmentBreak. The user's values are
            ' kept in wasSegmentbyParagraph and userSegBreak and restored after
            ' loopToCollectAllSegments.
            wasSegmentbyParagraph = segmentAtParagraphs
            segmentAtParagraphs = False
            userSegBreak = ListOfSegmentBreaks
            ListOfSegmentBreaks = userSegmentBreak
            catTool.singleParagraphs(docSourceRawNoTags, True, False)

            ReplaceIfFound(docSourceRawNoTags, "&nbsp;", " ", 1)
            ' After trimming, leading "<P>" tags are stripped three characters at a time while
            ' more than four characters remain.
            trimWhiteSpaces(docSourceRawNoTags, "", 0)
            'no <p> at beginning or end to replace the {pAr}
            While docSourceRawNoTags.IndexOf("<P>", 0, StringComparison.OrdinalIgnoreCase) = 0 And docSourceRawNoTags.Length > 4
                docSourceRawNoTags = docSourceRawNoTags.Substring(3)
            End While
            ' A trailing "</P>" is cut only when it ends the string, and the cut repeats for
            ' stacked closers: for "abc</P>" (length 7) the index 3 is greater than 2, giving
            ' "abc".
            CursorPositionEnd = docSourceRawNoTags.LastIndexOf("</P>", docSourceRawNoTags.Length, StringComparison.OrdinalIgnoreCase)
            While CursorPositionEnd > -1 And docSourceRawNoTags.Length > 5
                If CursorPositionEnd > docSourceRawNoTags.Length - 5 Then
                    docSourceRawNoTags = docSourceRawNoTags.Substring(0, CursorPositionEnd)
                Else
                    Exit While
                End If
                CursorPositionEnd = docSourceRawNoTags.LastIndexOf("</P>", docSourceRawNoTags.Length, StringComparison.OrdinalIgnoreCase)
            End While


            'hard split
            ListReplace(docSourceRawNoTags, "<!--:,-->:,<br>:<p>,<br/>:<p>,</p>:<p>,<p><p>:<p>,<p>:{pAr},{pAr}{pAr}:{pAr},{pAr}</source>:</source>,<source>{pAr}:<source>", 1)


            ' After the hard split above, comment delimiters are gone, <br>, <br/> and </p> have
            ' become <p>, and every <p> has become a single {pAr}, with markers next to <source>
            ' or </source> dropped. Each </source> then gets exactly one {pAr} in front, and every
            ' {pAr} becomes userSegmentBreak, so "<source>A{pAr}B</source>" ends as A, a break, B
            ' and a break before </source>.
            docSourceRawNoTags = docSourceRawNoTags.Replace("</source>", "{pAr}</source>")
            docSourceRawNoTags = docSourceRawNoTags.Replace("{pAr}{pAr}", "{pAr}")
            docSourceRawNoTags = docSourceRawNoTags.Replace("{pAr}", userSegmentBreak)
            'return HTML to XLIFF
            docSourceRawNoTags = untagHTMLtoXLIFF(docSourceRawNoTags, 0)
            'return XLIFF tags to angles
            docSourceRawNoTags = untagXLIFF_to_XML(docSourceRawNoTags, False)

            ' The comment placeholders and the w01/w02 markers are restored only after the HTML
            ' has been turned back into XLIFF; w02 is restored only when w01 occurs.
            docSourceRawNoTags = docSourceRawNoTags.Replace("zzapQyy--", "<!--")
            docSourceRawNoTags = docSourceRawNoTags.Replace("--yyQpazz", "-->")

            If docSourceRawNoTags.IndexOf(w01) > -1 Then
                docSourceRawNoTags = docSourceRawNoTags.Replace(w01, "<")
                docSourceRawNoTags = docSourceRawNoTags.Replace(w02, ">")
            End If

            XLIFF_to_XML(docSourceRawNoTags)

            ' strBuild0 is reset, so loopToCollectAllSegments builds newD from empty.
            strBuild0 = New System.Text.StringBuilder("")

            ' pNumber, segID and cPos are reused as 0/1 stores for catMinimalSetup, mtIsActive and
            ' catMTOneByOne. All three are switched off during the collection and given back
            ' afterwards.
            If catMinimalSetup = True Then
                pNumber = 1
            Else
                pNumber = 0
            End If
            catMinimalSetup = False

            If mtIsActive = True Then
                segID = 1
            Else
                segID = 0
            End If
            mtIsActive = False

            If catMTOneByOne = True Then
                cPos = 1
            Else
                cPos = 0
            End If
            catMTOneByOne = False

            loopToCollectAllSegments(docSourceRawNoTags, 1)
            newD = strBuild0.ToString

            catMinimalSetup = (pNumber = 1)
            mtIsActive = (segID = 1)
            catMTOneByOne = (cPos = 1)
            segmentAtParagraphs = wasSegmentbyParagraph
            ListOfSegmentBreaks = userSegBreak
            ' segID then restarts at 1 as the first trans-unit id for the renumbering.
            segID = 1

            ' The new text goes in only if tmpFullsrc still occurs in dataBlock; otherwise the
            ' failure message is shown and dataBlock is left unchanged.
            If dataBlock.IndexOf(tmpFullsrc) > -1 Then
                'Paragraph found: replace old paragraph with new segments
                pNumber = instrTag(1, newD, "<w:p", 1, False)
                ' newD is cut to begin at the position instrTag gives for "<w:p" and to end on the
                ' ">" of its last "</w:p>": if that tag starts at position 10, pNumber + 5 = 15
                ' characters are kept. Leftover userSegmentBreak markers are then removed.
                If pNumber > 1 Then newD = wMid(newD, pNumber, -1)
                pNumber = newD.LastIndexOf("</w:p>") + 1
                If pNumber > 1 Then newD = wMid(newD, 1, pNumber + 5)
                newD = newD.Replace(userSegmentBreak, "")

                dataBlock = dataBlock.Replace(tmpFullsrc, newD)

                'replace problematic PrevSerialEnd comment
                ReplaceIfFound(dataBlock, "<!--WFX<!--WFX", "<!--WFX", 0)
                ReplaceIfFound(dataBlock, "XFW-->XFW-->", "XFW-->", 0)

                'renumber all segements
                pNumber = dataBlock.IndexOf("<trans-unit") + 1 'Find next segment
                While pNumber > 0

                    ' For each "<trans-unit", the first ' id="' at or after it is located (1-based
                    ' cPos), and the value is read from 0-based index cPos + 4 up to the next w34.
                    ' For example, cPos 10 with value "7" and w34 at 1-based 16 gives
                    ' Substring(14, 1) = "7".
                    cPos = dataBlock.IndexOf(" id=""", pNumber - 1) + 1 's segment has a tUid ?
                    If cPos > 0 Then
                        CursorPositionEnd = dataBlock.IndexOf(w34, cPos + 4) + 1
                    Else
                        CursorPositionEnd = 0
                    End If
                    If CursorPositionEnd > cPos + 4 And CursorPositionEnd + 5 < dataBlock.Length Then
                        tmpTrg = dataBlock.Substring(cPos + 4, CursorPositionEnd - cPos - 5) 'Get Current segments tUid
                        ' Ids are rewritten only when they differ from the running count, so units
                        ' are numbered 1, 2, 3 in document order; the loop stops at the first unit
                        ' without a usable id.
                        If tmpTrg <> CStr(segID) Then
                            dataBlock = dataBlock.Substring(0, cPos + 4) & segID & dataBlock.Substring(CursorPositionEnd - 1) 'Update tUid
                        End If
                    Else
                        Exit While
                    End If
                    segID += 1
                    ' The search resumes at 0-based index pNumber + 9, past the "<trans-unit" just
                    ' handled.
                    pNumber = dataBlock.IndexOf("<trans-unit", pNumber + 10 - 1) + 1 'Find next segment
                End While

                ' dataBlock is copied into singleBlock and catBlockIsDirty is set to 99 before
                ' saveBlockIfneeded(False).
                singleBlock = dataBlock  'Set update flag
                catBlockIsDirty = 99

                saveBlockIfneeded(False)
            Else
                WfMessageBox("Re-segmenting failed", 0, "Debugging")
            End If

            busFormDialogName = ""

            blockEvents = False
            popFileVariables(5, False)
            displayEditorPage(True, False)

        End If
    End Sub
    ''' <summary>
    ''' Opens the whole current line, thisEntry without its trailing CR/LF, in the bus form for free
    ''' editing after the undo values are saved; boxXY is 80% of the grid width and of
    ''' gridMaxHeight. A busformReturn of 2 leaves the line untouched and only clears
    ''' suspendDisplay, while any other value copies editFreehand back into thisEntry, runs
    ''' afterEditEntry(False) and redraws the page.
    ''' </summary>
    Sub editCellFreehand()
        If dgvVerifySelectedLineColumn(True) = False Then
            Exit Sub
        Else
            If goGetOneTU() = True Then
                thisPointerBeforeEdit = linePtr(fnPtr(fileChannel, 0), 0)

                thisEntry = thisEntry.TrimEnd(ChrW(13), ChrW(10))
                thisEntryBeforeEdit = thisEntry

                boxXY = getTestSize(thisEntry, ResultsGrid.Width * 0.8, gridMaxHeight * 0.8)
                suspendDisplay = True

                editFreehand = thisEntry

                'ShowBusForm will produce a screen where edits can be made.
                showBusForm("http")

                If busformReturn = 2 Then
                    suspendDisplay = False
                Else
                    thisEntry = editFreehand
                    afterEditEntry(False)
                    displayEditorPage(True, False)

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans dataBlock for each "&lt;trans-unit" via instrTag, which gives 0 when none is left, and
    ''' compares segID with the number that wIntVal reads from the three characters just after the
    ''' opening quote of the first " id=" that follows. On a match, fnPtr 9 gets the tag position,
    ''' fnPtr 2 gets that position minus 100, moveBackInFileNbrOfLines(4) runs and fnPtr 9 takes
    ''' fnPtr 2 before the page is drawn and the row selected by id. The search resumes 4 past each
    ''' tag, and no match leaves everything unchanged.
    ''' </summary>
    Sub gotoSegment(ByVal segID As Integer)
        Dim pos, cell As Integer

        cell = 1
        Do
            pos = instrTag(cell, dataBlock, "<trans-unit", 1, False)
            If pos = 0 Then
                Exit Do
            End If
            Dim beginTuID As Integer = dataBlock.IndexOf(" id=", pos - 1) + 1
            If beginTuID > 0 Then
                If wIntVal(wMid(dataBlock, (beginTuID + 5), 3)) = segID Then
                    fnPtr(fileChannel, 9) = cell
                    fnPtr(fileChannel, 2) = cell - 100
                    moveBackInFileNbrOfLines(4)
                    fnPtr(fileChannel, 9) = fnPtr(fileChannel, 2)
                    displayEditorPage(False, True)
                    selectCellBySegmentID(segID)
                    Me.BringToFront()
                    Exit Do
                End If
            End If
            cell = pos + 4
        Loop

    End Sub

    ''' <summary>
    ''' Walks the first dgvRowCount rows of ResultsGrid and selects the first whose column 0 text
    ''' equals segID as a string, by setting the row pointer fnPtr(fileChannel, 0) and calling
    ''' selectCell; with no match nothing is selected.
    ''' </summary>
    Sub selectCellBySegmentID(ByVal segID As Integer)
        For I1 = 0 To dgvRowCount - 1 'has to be one of the grid row counts
            If ResultsGrid.Rows(I1).Cells(0).Value.ToString = CStr(segID) Then
                fnPtr(fileChannel, 0) = I1
                selectCell(False)
                Exit For
            End If
        Next I1

    End Sub
    ''' <summary>
    ''' Measures how tall text wraps at the target browser's width. The text is put in row 0 of
    ''' DGVshadow, the rows are auto-sized and the height is read while the grid is briefly visible,
    ''' so the starting 100 is always overwritten. DGVshadow must already have a row, which
    ''' createArrayOfLines adds when it has none.
    ''' </summary>
    Function verticalSizeOfCell(ByVal theText As String) As Integer
        Dim theHeight As Integer = 100
        With DGVshadow
            .Rows(0).Cells(0).Value = theText
            .Columns(0).Width = WebBrowserTarget.Width
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .AutoResizeRows()
            .Visible = True
            theHeight = .Rows(0).Height
            .Visible = False
        End With

        Return theHeight
    End Function

    ''' <summary>
    ''' Fills gridCellLines with the visual lines thisCellT wraps into in the given ResultsGrid
    ''' column. Growing prefixes are fed to DGVshadow word by word, or 40 characters at a time for
    ''' CJK, and each rise in row height marks the start of a new line; column 1 of each entry
    ''' copies column 0.
    ''' </summary>
    Sub createArrayOfLines(ByVal thisCellT As String, _
                           ByVal whichColumn As Integer, _
                           ByVal isCJK As Boolean)

        'Routine fills gridCellLines()

        Dim thisCount As Integer = 0
        Dim startTest As Integer = 1
        Dim endTest As Integer = 1

        With DGVshadow
            .Visible = True
            .SendToBack()

            ' A fresh DGVshadow gets one row of four empty cells from splitting "|||", and the
            ' grid font.
            If .Rows.Count < 1 Then
                .Rows.Add("|||".Split("|"))
                .RowsDefaultCellStyle.Font = gridFont
            End If

            ' + 4 which covers the borders (2 pixels) and ... cell padding (1 on each side?)
            .Width = ResultsGrid.Columns(whichColumn).Width + 4

            .Columns(0).Width = ResultsGrid.Columns(whichColumn).Width
            .Rows(0).Cells(0).Value = ""

            Dim tHeight As Integer
            Dim bb As Integer = 1

            ' test if line of text is more than one cell line
            While 1 = 1
                If isCJK = True Then
                    endTest = bb + 40
                Else
                    endTest = thisCellT.IndexOf(" ", bb - 1) + 1

                    If endTest = 0 Then
                        endTest = thisCellT.Length
                    End If
                End If

                tHeight = .Rows(0).Height
                .Rows(0).Cells(0).Value = wMid(thisCellT, 1, endTest)
                .AutoResizeRows()

                If tHeight <> .Rows(0).Height And bb > 1 Then
                    If bb - startTest > 1 Then
                        gridCellLines(thisCount, 0) = wMid(thisCellT, startTest, bb - startTest - 1)
                        gridCellLines(thisCount, 1) = gridCellLines(thisCount, 0)
                    End If
                    startTest = bb
                    thisCount += 1
                    ' At most 10 wraps are recorded: the loop leaves once thisCount passes 9, so
                    ' the final line can land at index 10, and indexes up to thisCount + 2, at
                    ' most 12, are written.
                    If thisCount > 9 Then Exit While
                End If
                ' The loop ends once the tested prefix reaches the end of the text; when no space
                ' is left, endTest is the text length.
                If endTest >= thisCellT.Length Then Exit While
                bb = endTest + 1
            End While
            .Visible = False
        End With

        ' The last line runs from startTest to the end of the text, and the two entries after it
        ' are blanked in both columns.
        gridCellLines(thisCount, 0) = wMid(thisCellT, startTest, endTest)
        If gridCellLines(thisCount, 0) Is Nothing Then
            gridCellLines(thisCount, 0) = ""
        End If
        gridCellLines(thisCount, 1) = gridCellLines(thisCount, 0)
        If gridCellLines(thisCount, 1) Is Nothing Then
            gridCellLines(thisCount, 1) = ""
        End If
        gridCellLines(thisCount + 1, 0) = ""
        gridCellLines(thisCount + 1, 1) = ""
        gridCellLines(thisCount + 2, 0) = ""
        gridCellLines(thisCount + 2, 1) = ""

    End Sub


    ''' <summary>
    ''' Decides which control or form gets focus. A dgvCellEditing of 1 returns at once, and a
    ''' visible suggestion grid with the target browser hidden takes focus directly. Otherwise
    ''' isCursorMouseDown works as a re-entry guard: it is set here and cleared at the end, and a
    ''' call that finds it set, or finds timerFunctionNumber at -43 or filterTest created, returns
    ''' without changing focus.
    ''' </summary>
    Sub setActiveControl(Optional ByVal cursorIntarget As Boolean = False)

        If dgvCellEditing = 1 Then
            Exit Sub
        End If

        If DataGridView2.Visible = True And WebBrowserTarget.Visible = False Then
            DataGridView2.Select()
            Me.ActiveControl = DataGridView2
            Exit Sub
        End If

        'to avoid recursion
        If isCursorMouseDown = True Or timerFunctionNumber = -43 Then
            'do not set focus elsewhere while waiting for an operation to complete
            Exit Sub
        ElseIf filterTest.IsHandleCreated = True Then
            Exit Sub
        Else
            isCursorMouseDown = True
        End If

        Try
            ' A form named in currentFormFocus is brought to the front; any other value picks the
            ' first visible one of the target WYSIWYG overlay, the target browser, the grid edit
            ' box and ResultsGrid.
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
                    If WebTrgWYSIWYG.Visible = True Then
                        WebTrgWYSIWYG.BringToFront()
                        WebTrgWYSIWYG.Select()
                        Me.ActiveControl = WebTrgWYSIWYG
                    ElseIf WebBrowserTarget.Visible = True Then
                        Me.BringToFront()
                        If dgvCellEditing <> 0 And whichBrowser <> "Source" Then
                            ' When the suggestion grid is visible but not yet marked front, it is
                            ' brought forward and DGV2isFront is set to block a repeat, and
                            ' cursorIntarget is dropped so sFocus2 does not run on this call.
                            If DataGridView2.Visible = True And DGV2isFront = False Then
                                cursorIntarget = False
                                DGV2isFront = True
                                DataGridView2.BringToFront()

                            End If

                            WebBrowserTarget.Select()
                            ' sFocus2 runs only when the caller asked for the cursor in the target
                            ' and the browser has a document.
                            If cursorIntarget = True Then
                                If WebBrowserTarget.Document IsNot Nothing Then
                                    myInvokeScript("sFocus2", False, "")
                                End If
                            End If

                            If Panel1.Visible = True Then Panel1.BringToFront()
                        End If

                    ElseIf gridEditBox.Visible = True Then
                        gridEditBox.Select()
                        Me.ActiveControl = gridEditBox
                    ElseIf ResultsGrid.Visible AndAlso Me.ActiveControl.Name.IndexOf("ResultsGrid") = -1 Then
                        ' ResultsGrid is re-selected only when it is not already the active
                        ' control, judged by the active control's name.
                        ResultsGrid.Select()
                        ResultsGrid.Focus()
                        Me.ActiveControl = ResultsGrid
                    End If
            End Select

        Catch ex As Exception
            'avoid focus catch where it's not necessary
            If isDebugger = True Then WfMessageBox("focus problem", 0, "+Tools")
        End Try

        ' Reached after the Try block even when an exception was swallowed there, since the Catch
        ' only shows a message when isDebugger is True.
        isCursorMouseDown = False
    End Sub


    ''' <summary>
    ''' A key release clears isGridKeyDown, and Up or Down re-runs selectCell for the new row. The
    ''' status bar and scroll state are refreshed only when no grid edit box is open and events are
    ''' not blocked.
    ''' </summary>
    Private Sub DGV_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles ResultsGrid.KeyUp
        isGridKeyDown = False
        If e.KeyCode = Keys.Up Or e.KeyCode = Keys.Down Then selectCell(False)

        If Me.gridEditBox.Visible = False And blockEvents = False Then
            dgvVerifySelectedLineColumn(True)
            updateStatusBar()
            setScroll()
        End If

    End Sub

    ''' <summary>
    ''' Each wheel event moves the row pointer by one row, down for a negative Delta and up
    ''' otherwise; at the last or first row the view scrolls a step instead. Nothing happens while
    ''' the target browser or the grid edit box is shown.
    ''' </summary>
    Private Sub DGV_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ResultsGrid.MouseWheel
        If WebBrowserTarget.Visible = True Or gridEditBox.Visible = True Then Exit Sub

        ' blockEvents is held True through the handler but lowered around each selectCell and
        ' scroll call, and it always ends False.
        blockEvents = True

        If e.Delta < 0 Then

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

                If fnPtr(fileChannel, 0) < 0 Then
                    fnPtr(fileChannel, 0) = 0
                End If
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


#End Region

End Class
