' Runs the main form's tab strip and a few editor actions that share its state. A press on a tab
' part sets isFormMouseDown, so mouse moves drag the window, and a release checks how far the
' cursor travelled to tell a drag from a click that switches, closes or creates a tab;
' originalMouseOffset.X = -9999 and mouseMoved = 0 mark a press as settled. finalizeCell and
' checkPreMT act as gates: handlers stop when they return True. myInvokeScript calls page scripts;
' grabSelectedTerm uses it to read selected text for runAIterminology and runCatConcordance. The
' concordance search borrows the mtFnnb channel, swapping out the document's block, tag and index
' globals, and puts them back at nothingDone.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Largest horizontal distance in pixels the cursor has moved from originalMouseOffset.X during
    ''' the current press; tabX_MouseUp treats more than 5 as a drag, and every handler that settles
    ''' a press sets it back to 0.
    ''' </summary>
    Dim mouseMoved%

    Private Sub tab_MouseMove(sender As Object, e As MouseEventArgs) _
            Handles tabX0.MouseMove, tabLabel0.MouseMove, tabX4.MouseMove, tabLabel4.MouseMove, tabX3.MouseMove, tabLabel3.MouseMove, tabX2.MouseMove, tabLabel2.MouseMove, tabX1.MouseMove, tabLabel1.MouseMove, tabBack.MouseMove
        ' Moves the window only while a press started on the tab strip is still held; mouseOffset
        ' keeps the grabbed point under the cursor, so the form does not jump to the cursor's
        ' position.
        If Not isFormMouseDown Then Exit Sub
        Me.Left = Cursor.Position.X - mouseOffset.X
        Me.Top = Cursor.Position.Y - mouseOffset.Y
        ' The preview companion follows only when it is docked, using its own offset mouseOffPre
        ' so it keeps its place next to the form.
        If catShowPreviewCompanion And Not previewFloat Then
            previewCompanion.Left = Cursor.Position.X - mouseOffPre.X
            previewCompanion.Top = Cursor.Position.Y - mouseOffPre.Y
        End If
        ' Keeps the maximum, not the current distance: a cursor that goes 12 px right and comes
        ' back 10 px still counts as a drag of 12 when the button is released.
        If Math.Abs(Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then
            mouseMoved = Math.Abs(Cursor.Position.X - originalMouseOffset.X)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the caller must stop because a job is running or a segment or grid cell is
    ''' still open, and False when nothing is open and the action may go ahead.
    ''' </summary>
    Public Function finalizeCell(showMessage As Boolean) As Boolean
        Dim theMessage$

        ' While a job runs, every call is refused; the busy form, if it has a window, is brought
        ' forward and the UI gets a brief wait so it can repaint.
        If theJob <> 0 Then
            If busFormShown AndAlso busForm.IsHandleCreated Then
                busForm.BringToFront()
                waitMilliSeconds(1, True)
            End If
            Return True
        End If

        ' Neither the segment browser nor the grid edit box is showing, so nothing needs
        ' finalizing.
        If Not WebBrowserTarget.Visible And Not gridEditBox.Visible Then
            Return False
        ElseIf uiFont Is Nothing Or blockEvents Then 'no doc open
            Return True
        End If

        theMessage = ""
        ' When both editors are visible, the grid message set below replaces this one, so
        ' flashMessage shows the cell text while both help topics are raised.
        If WebBrowserTarget.Visible Then
            theMessage = "A segment is opened. Please finalize and close it with " + altKey + "+End (Save) or Escape (Cancel)."
            showHelp(27, "", theMessage, 0, "")
            tButton5.BackColor = Color.Yellow
        End If

        If gridEditBox.Visible Then
            theMessage = "A cell is opened for editing. Please finalize it with Enter (Save) or Escape (Cancel)."
            showHelp(32, "", theMessage, 0, "")
        End If

        flashMessage(theMessage)
        ' The yellow on tButton5 lasts only while flashMessage runs; the button then takes
        ' tButton4's colour again.
        tButton5.BackColor = tButton4.BackColor
        ' Gives focus back to the open editor so the user can finish it straight away.
        setActiveControl(True)
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the caller should abort because the user chose to keep pretranslation
    ''' running; returns False when none is running or the user agreed to cancel it.
    ''' </summary>
    Public Function checkPreMT() As Boolean
        If preTranslationRunning = 0 Then Return False
        If WfMessageBox("Document pretranslation is in progress, and this action would cancel it.~~" +
                     "Do you want to cancel document pretranslation?", 4, "+Tools") = DialogResult.No Then Return True

        ' Cancelling clears the running flag and both pretranslation text buffers, so no half-sent
        ' chunk remains for a later run.
        preTranslationRunning = 0
        sourceChunkToMT = ""
        originalDocToMT = ""
        Return False

    End Function

    ''' <summary>
    ''' Close button of a tab: the pretranslation and busy-job gates run first, so a click during
    ''' either only raises their prompts.
    ''' </summary>
    Private Sub tabX_MouseUp(sender As Object, e As MouseEventArgs) Handles tabX0.MouseUp, tabX1.MouseUp, tabX2.MouseUp, tabX3.MouseUp, tabX4.MouseUp
        If checkPreMT() Then Exit Sub

        If theJob <> 0 Then
            finalizeCell(False)
            Exit Sub
        End If
        Dim theLabel As Label = CType(sender, Label)

        ' A press that travelled more than 5 px is taken as a window drag, not a close click; the
        ' press is settled and nothing closes.
        If isFormMouseDown Then
            If originalMouseOffset.X <> -9999 Then
                If mouseMoved > 5 Then 'distinguish click from drag
                    isFormMouseDown = False
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    Exit Sub
                End If
            End If
        End If

        ' The tab index comes from the label name from its fifth character on, so tabX3 gives 3.
        Dim i% = wIntVal(wMid(theLabel.Name, 5, -1))
        ' After the tab is handled, the translation-memory, glossary and preview companion forms
        ' are closed too, since they belong to the document that was shown.
        closeTab(i, theLabel.Text)
        closeForm(tmCompanion)
        closeForm(gloCompanion)
        closeForm(previewCompanion)
    End Sub

    ''' <summary>
    ''' Closes tab i, or creates a new one when i is the last index nbrTabs or the label text is
    ''' "+"; either way OpenAnyFile then loads what the current channel points to.
    ''' </summary>
    Sub closeTab(ByVal i%, ByVal myLabelText As String)
        ' Settles any pending press first, so later mouse moves do not drag the window.
        isFormMouseDown = False
        originalMouseOffset.X = -9999
        mouseMoved = 0

        Dim ans&
        ' Only when the current channel's fnPtr slot 3 equals 5 are open edits checked and a
        ' confirmation asked; a zero answer from showHelp lets the close go on, any other answer
        ' but 6 cancels it.
        If fnPtr(fileChannel, 3) = 5 Then
            If finalizeCell(True) Then Exit Sub
            If Not myLabelText = "+" Then
                ans = showHelp(17, "", "Close this document?", 4, "")
                If ans Then If Not ans = 6 Then Exit Sub '6 = DialogResult.Yes
            End If
        End If

        closeBinaryFile()
        closeForm(previewCompanion)
        ' New-tab path: at most five tabs, and the tab before the new one must already hold a file
        ' name of two or more characters.
        If i = nbrTabs Or myLabelText = "+" Then
            If checkPreMT() Then Exit Sub

            If nbrTabs < 5 Then
                If i > 0 Then
                    If fileName(i - 1, 0).Length < 2 Then
                        WfMessageBox("Please use an empty tab before creating a new one.", 0, "Creating a New tab")
                        i = -1
                    End If
                End If
                If i > -1 Then
                    nbrTabs += 1
                    closeBinaryFile()
                    fileChannel = i
                    ' The new slot gets a non-empty marker name before countReorganizeTabs
                    ' recounts the tabs and OpenAnyFile fills it.
                    fileName(fileChannel, 0) = "\\\"
                    countReorganizeTabs()
                    OpenAnyFile()
                End If
            End If
            Exit Sub
        End If

        ' An index outside 0 to 4 falls back to tab 0, so Controls("tabLabel" + i) always names an
        ' existing label.
        If i < 0 Or i > 4 Then i = 0
        fileChannel = i
        Controls("tabLabel" + i.ToString).Text = ""
        fileName(fileChannel, 0) = makeFileName("")
        fileName(fileChannel, 0) = ""
        startEntryTag = ""
        ' Clearing slot 3 stops the next close of this channel from asking for confirmation again.
        fnPtr(fileChannel, 3) = 0
        ' Focus moves to the tab before the closed one, never below 0: closing tab 2 opens channel
        ' 1, and closing tab 0 stays on 0.
        fileChannel -= 1
        If fileChannel < 0 Then fileChannel = 0
        countReorganizeTabs()
        OpenAnyFile()

    End Sub

    ''' <summary>
    ''' Background of the tab strip: a release more than 2 px away from the press point in either
    ''' axis ends a drag; the distance is taken from the current cursor position, not from
    ''' mouseMoved.
    ''' </summary>
    Private Sub tabBack_MouseUp(sender As Object, e As MouseEventArgs) Handles tabBack.MouseUp
        If isFormMouseDown Then
            If originalMouseOffset.X <> -9999 Then
                If Math.Abs(Cursor.Position.X - originalMouseOffset.X) > 2 Or Math.Abs(Cursor.Position.Y - originalMouseOffset.Y) > 2 Then
                    isFormMouseDown = False
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    Exit Sub
                End If
            End If
        End If
        ' A plain click only ends the press; no tab action is taken.
        isFormMouseDown = False
    End Sub

    ''' <summary>
    ''' Right button opens the current document's file in an outside process; left button closes the
    ''' tab when released on the label's right end, otherwise switches to that tab.
    ''' </summary>
    Private Sub tabLabel_MouseUp(sender As Object, e As MouseEventArgs) _
            Handles tabLabel0.MouseUp, tabLabel1.MouseUp, tabLabel2.MouseUp, tabLabel3.MouseUp, tabLabel4.MouseUp
        ' fileName slot 6 is preferred as the path to open; when it is empty or Nothing, slot 0 is
        ' used instead.
        Dim i As Integer, checkFileName$ = fileName(fileChannel, 6)
        If e.Button = MouseButtons.Right Then
            If checkFileName = Nothing Then checkFileName = ""
            If checkFileName.Length < 1 Then checkFileName = fileName(fileChannel, 0)
            isFormMouseDown = False
            originalMouseOffset.X = -9999
            mouseMoved = 0

            ' When osType is above 0, the drive prefix "Z:" is removed and backslashes become
            ' forward slashes, so a path like Z:\docs\a.docx turns into /docs/a.docx.
            If osType > 0 Then
                checkFileName = wReplace(checkFileName, "Z:", "", 0, 0, 1)
                checkFileName = wReplace(checkFileName, "\", "/", 0, 0, 0)
            End If
            ' For .docx files with osType 0, the path between the "<!--WFP" and "PFW-->" markers
            ' in dataBlock wins: i is 1-based, so i + 7 skips the seven marker characters, and at
            ' most 256 characters are read before the cut at the end marker.
            If fileName(fileChannel, 6).IndexOf(".docx", 0, StringComparison.OrdinalIgnoreCase) > -1 And osType = 0 Then
                i = dataBlock.IndexOf("<!--WFP") + 1
                If i > 0 Then
                    checkFileName = wMid(dataBlock, i + 7, 256)
                    truncateStr(checkFileName, "PFW-->", 0, 0)
                End If

                openProcess(checkFileName)
            Else
                If osType > 0 Then openProcess(checkFileName) Else openProcess(fileName(fileChannel, 0))
            End If
            Exit Sub
        End If

        If theJob <> 0 Then
            finalizeCell(True)
            Exit Sub
        End If

        Dim theLabel As Label = CType(sender, Label)
        'a click on the right end of the label closes the tab
        If e.X >= theLabel.Width - tabX0.Width Then
            tabX_MouseUp(sender, e)
            Exit Sub
        End If

        If isFormMouseDown Then
            If originalMouseOffset.X <> -9999 Then
                ' Labels allow 9 px of movement in either axis before a release counts as a drag,
                ' looser than the 2 px of the strip background.
                If Math.Abs(Cursor.Position.X - originalMouseOffset.X) > 9 Or Math.Abs(Cursor.Position.Y - originalMouseOffset.Y) > 9 Then
                    isFormMouseDown = False
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    Exit Sub
                End If
            End If
        End If

        isFormMouseDown = False
        originalMouseOffset.X = -9999
        mouseMoved = 0

        HideModeless()
        ' "tabLabel" has eight characters, so the index starts at the ninth: tabLabel4 gives 4;
        ' tabIndexChange runs only when a different tab was clicked.
        i = wIntVal(wMid(theLabel.Name, 9, -1))
        If Not fileChannel = i Then tabIndexChange(i)

    End Sub

    Private Sub DGV_SelectionChanged(sender As Object, e As EventArgs) Handles ResultsGrid.SelectionChanged
    End Sub

    Public Function myInvokeScript(scriptName$, Optional returnIsNeeded As Boolean = False, Optional theParam As String = "") As String
        '  1- whichBrowser is set to the desired browser
        '  2- returnIsNeeded is set to true when a returned value is required
        '  3- theParam is the first passed parameter

        'this works only with a javascript named scriptName in the html file of the chosen browser

        Dim wbrowser As WebBrowser
        ' whichBrowser picks the page that runs the script; any name not listed falls to the
        ' target browser.
        Select Case whichBrowser
            Case "Source"
                wbrowser = WebBrowserSource
            Case "Concordance"
                wbrowser = Concordance.WebBrowserConcordance
            Case "formPreview"
                wbrowser = previewCompanion.WebBrowserPreview
            Case "WebTrgWYSIWYG"
                wbrowser = WebTrgWYSIWYG
            Case Else
                wbrowser = WebBrowserTarget
        End Select

        ' A missing browser or page returns "", which callers cannot tell apart from a script that
        ' returned nothing.
        If wbrowser Is Nothing Then Return ""
        If wbrowser.Document Is Nothing Then Return ""

        ' isDoingEvents stays True only while the script call is in progress and is cleared on
        ' every way out of this function.
        isDoingEvents = True

        Dim ret As Object
        ' The script gets theParam plus an empty second argument, and only when theParam is
        ' non-empty; otherwise it is called with no arguments.
        Dim args As String() = {theParam, ""}
        Try
            If returnIsNeeded Then
                If theParam.Length > 0 Then
                    ret = wbrowser.Document.InvokeScript(scriptName, args)
                Else
                    ret = wbrowser.Document.InvokeScript(scriptName)
                End If

                isDoingEvents = False
                If ret IsNot Nothing Then
                    If ret.ToString IsNot Nothing Then
                        Return ret.ToString
                    Else : Return ""
                    End If
                Else : Return ""
                End If
            End If

            If theParam.Length > 0 Then
                wbrowser.Document.InvokeScript(scriptName, args)
            Else
                wbrowser.Document.InvokeScript(scriptName)
            End If

            isDoingEvents = False
            Return ""

        Catch ex As Exception
            isDoingEvents = False
            ' Script errors are swallowed and give ""; only under the debugger is the failing
            ' script's name shown.
            If isDebugger Then WfMessageBox("Error invoking javascript: " + scriptName, 0, "+Tools")
        End Try

        isDoingEvents = False
        Return ""

    End Function

    Public Function grabSelectedTerm() As String
        Dim theMatch$ = "", tempBrowser$ = whichBrowser
        If WebBrowserTarget Is Nothing Then Return ""

        ' A brief wait runs before the selection is read from the pages.
        waitMilliSeconds(1, False)

        'capture selected target text, if any
        If Not whichBrowser = "Source" Then
            whichBrowser = "Target"
            theMatch = myInvokeScript("getSelTrg", True)
        End If

        'otherwise capture selected source text, if any
        If theMatch.Length < 1 Then
            whichBrowser = "Source"
            theMatch = myInvokeScript("getSelSrc", True)
        End If

        ' myInvokeScript chooses its page from whichBrowser, so the caller's value is put back
        ' before returning.
        whichBrowser = tempBrowser
        trimWhiteSpaces(theMatch, "", 0)
        Return theMatch
    End Function

    ''' <summary>
    ''' Asks an AI provider set up as an MT service about a text and can paste its answer into the
    ''' target segment; catMinimalSetup, mtChannel and the channel's mtTUs are saved here and put
    ''' back at the end.
    ''' </summary>
    Sub runAIterminology(Optional ByVal theText As String = "")
        Dim i%
        Dim savepromptForService = catMinimalSetup, savemtChannel = mtChannel

        ' theText is what the caller asks about (the keywords of "AI deep search"); without it, the
        ' text selected in the segment.
        catClipText = theText
        ' Given text shorter than two characters is replaced by the current selection, and if that
        ' is also too short the user may choose the whole source segment.
        If catClipText.Length < 2 Then catClipText = grabSelectedTerm()
        If catClipText.Length < 2 Then
            If showHelp(42, "AI support", "Nothing is selected in the source segment.~~" +
                           "Ask AI to translate and explain the *entire* source segment?~~" +
                       "(if there is selected text, only that text will be translated and explained)", 4, "") = DialogResult.No Then Exit Sub
            ' The whole segment is sent with its +Tools tags removed, as it appears in the
            ' browser.
            catClipText = removePlusToolsTags(sourceAsSeenInBrowser)
        End If

        ' The options dialog appears only outside the minimal setup, when it is not skipped and
        ' when context text exists; a return of 2 cancels.
        If Not catMinimalSetup And Not skipAIform And theContext.Length > 1 Then
            showBusForm("AIterminology")
            If busformReturn = 2 Then Exit Sub
        End If

' Re-entered when the user asks for another answer in the result dialog.
USEAI:
        setThisPrompt(False)
        mtProperties(22).mtMaxLength = -1 'to keep track of the MTservice used for AI
        ' Scans MT channels 0 to 13 for an OpenAI or Anthropic definition: the first one found is
        ' remembered in slot 22, and the loop stops at the first one marked active (in the minimal
        ' setup, at the first one found). With matches on 3 and 7 where only 7 is active, slot 22
        ' holds 3 and i is 7.
        For i = 0 To 13
            If mtProperties(i).mtDef.IndexOf("openai") > -1 Or mtProperties(i).mtDef.IndexOf("anthropic") > -1 Then 'only for OPENAI & anthropic
                If Not catMinimalSetup And mtProperties(22).mtMaxLength = -1 Then mtProperties(22).mtMaxLength = i
                If mtProperties(i).mtDef.IndexOf("[active=yes") > -1 Or catMinimalSetup Then Exit For
            End If
        Next

        ' i is 14 when no active provider was found; the first provider found may then be used for
        ' free once the user agrees, and giveFreeAIterm keeps that answer so the question is asked
        ' only once.
        If i > 13 Then
            If catMinimalSetup Then Exit Sub
            If Not giveFreeAIterm Then
                If WfMessageBox("No AI provider was defined in Settings under ""Machine Translation"".~~" +
                                "Note: in the the ""No-hassle / minimalist"" setup, AI is provided for free.~~" +
                                         "However, to try this feature for free now, click ""Yes"".",
                                4, "AI deep search") = DialogResult.No Then Exit Sub
                giveFreeAIterm = True
            End If
            catMinimalSetup = True 'don't ask for AI provider
            i = mtProperties(22).mtMaxLength
            ' No OpenAI or Anthropic channel exists at all, so the saved setup flag is restored
            ' and nothing is sent.
            If i < 0 Then
                catMinimalSetup = savepromptForService
                Exit Sub
            End If
        End If

        mtChannel = i
        ' Clearing mtUrl before getMTparameters makes the channel's settings be read again, and
        ' the old HTTP client is disposed so the request uses the fresh settings.
        mtProperties(mtChannel).mtUrl = ""
        getMTparameters()
        httpClientDispose(mtChannel)

        MTstatus(mtChannel) = 1
        flObject(mtChannel).bDataReturn = Nothing

        'in case this was left over
        targetDocAfterMT = ""

        ' The reply lands in mtTUs of this channel, so its previous content is kept and restored
        ' after use and before a retry.
        Dim holdMyTU$ = mtTUs(mtChannel)

        ' The prompt is written into the request body, and inline HTML in the reply is kept only
        ' for this request.
        updatePromptInPost(mtProperties(mtChannel).mtPost, thisPrompt)
        keepInlineHTMLinHTTPreply = True
        srcPreppedForMT = catTool.prepareTagsForMT(thisPrompt)

        MTstatus(mtChannel) = 1
        sendMachineTranslate()

        modelessFormRunning = 810
        mtChannel = i
        showProgressBar("Sit tight, the good stuff is coming.")
        keepInlineHTMLinHTTPreply = False

        waitMilliSeconds(100, False)

        ' mtChannel is set back to i after each call that runs other code, so the reply is read
        ' from the AI channel.
        mtChannel = i
        If mtTUs(mtChannel).Length > 0 Then
            thisEntry = getTargetFromMtedTU(mtTUs(mtChannel))
            mtChannel = i
            ' Literal "\n" sequences in the reply become real line breaks before display.
            thisEntry = wReplace(thisEntry, "\n", w1310, 0, 0, 0)

            ' busformReturn is preset before the result dialog: 7 asks for another answer, 1
            ' pastes the answer into the target with a space on each side.
            busformReturn = 5
            showFilterTest("AIterminology")
            busFormClose()
            If busformReturn = 7 Then
                mtTUs(mtChannel) = holdMyTU
                GoTo USEAI
            End If
            whichBrowser = "Target"
            If busformReturn = 1 And thisEntry.Length > 0 Then
                setActiveControl(True)
                autoCompleteRootWord = ""
                acListType = 2

                pasteTextAtCursor(" " + thisEntry + " ")
            End If
        End If

        If progressBarShown Then
            closeForm(progressBar)
            progressBarShown = False
        End If

        ' Restores the channel's earlier TU and settings, then the caller's channel, prompt, clip
        ' text and setup flag.
        mtTUs(mtChannel) = holdMyTU
        mtProperties(mtChannel).mtUrl = ""
        getMTparameters()

        mtChannel = savemtChannel

        thisPrompt = ""
        catClipText = ""

        catMinimalSetup = savepromptForService

    End Sub

    ''' <summary>
    ''' Searches the concordance file on the mtFnnb channel, and a remote TM when it is active, for
    ''' the given words, then shows the matching source and target pairs as an HTML table in the
    ''' Concordance window.
    ''' </summary>
    Sub runCatConcordance()
        Try
            Dim i%, k%, kk%, saveFC%
            Dim lastFileBlock$ = "", lastBlock$ = "", lastBlockPtr$ = ""
            Dim segHolder$ = ""
            Dim savetuSourceIdx% = tuSourceIdx, savetuTargetIdx% = tuTargetIdx
            ' Row openers for the three parts of each hit: gray heading line, source cell in the
            ' editor's source colours, target cell in the editor's 100% match colours.
            Dim targetHolder$ = "</td></tr><tr><td style="" color:" + htmlColor(concordanceGrayColor) + ";"">"
            catClipText = grabSelectedTerm()
            Dim sourceHolder$ = "</td></tr><tr><td style=""background-color:" + htmlColor(editorSourceColorBack) + "; color:" + editorHTMLforecolor + ";"">"
            Dim targetHolderWF$ = "</td></tr><tr><td style=""background-color:" + htmlColor(editorTarget100ColorBack) + "; color:" + editorHTMLforecolor + ";"">"

            ' When the busy form is already up, the words are asked for in an input box instead,
            ' and fewer than 3 characters cancels; conc holds the space-separated words used later
            ' for highlighting.
            If busFormShown Then
                If catTestConcordance.Length < 2 Then catTestConcordance = "the and width"
                inputBoxDefault = catTestConcordance
                WfMessageBox("Provide a few common words", 1, "INPUTConcordance search")
                If inputBoxDefault.Length < 3 Then Exit Sub

                catTestConcordance = inputBoxDefault
                findConc(fileChannel) = catTestConcordance
                conc = findConc(fileChannel).Split(" "c)
            Else : showBusForm("CATconcordance")
            End If

            If busformReturn = 2 Or findConc(fileChannel).Length < 1 Then Exit Sub
            ' "AI deep search" (the dialog's second choice) asks the AI about the keywords.
            If concordanceChoice = 1 Then
                runAIterminology(findConc(fileChannel))
                Exit Sub
            End If

            'save current document parameters
            lastFileBlock = dataBlock
            lastBlock = singleBlock
            lastBlockPtr = singleBlockPtr

            dgvColumnCount(mtFnnb) = 11
            fnPtr(mtFnnb, 3) = 1 'does not require updating the data displayed in the grid cells, just the viewed file
            fnPtr(mtFnnb, 5) = 0 'These are read only final orktext fields
            fnPtr(mtFnnb, 6) = 0 'These are read only final orktext fields

            tuSourceIdx = 4 'this is the grid index
            tuTargetIdx = 6 'this is the grid index
            ' The concordance file is split into entries by line breaks instead of trans-unit tags
            ' while the search runs.
            startEntryTag = w10
            endEntryTag = w10
            ' The search settings and both language pairs are copied from the open document's
            ' channel to mtFnnb, so the filter runs with them.
            findConc(mtFnnb) = findConc(fileChannel) : concordanceIndex(mtFnnb) = concordanceIndex(fileChannel) : findConcExact(mtFnnb) = findConcExact(fileChannel)
            flObject(mtFnnb).bSourceLang = flObject(fileChannel).bSourceLang : flObject(mtFnnb).b2SrcLng = flObject(fileChannel).b2SrcLng
            flObject(mtFnnb).bTargetLang = flObject(fileChannel).bTargetLang : flObject(mtFnnb).b2TrgLng = flObject(fileChannel).b2TrgLng
            typeOfFilter(mtFnnb) = 2 '1=exclude;0=include
            ' The block size is 180000 during the search and is set to 20000000 when the document
            ' state is restored.
            fileBlockSize = 180000
            dataBlock = "" : singleBlock = ""
            saveFC = fileChannel
            ' strBuild1 starts as a single space, so a length under 10 later means no hits were
            ' collected.
            strBuild1 = New System.Text.StringBuilder(" ")
            If fileName(mtFnnb, 0).Length > 0 Then
                fileChannel = mtFnnb
                runFilterOnFile()
            End If

            'search the remote TM if the box is checked
            If catRemoteTM.Length > 0 And catRemoteTMactive Then
                Dim tempStr$, savemtChannel%
                fileChannel = saveFC
                savemtChannel = mtChannel
                mtChannel = getFileNumberToDisk()
                If flObject(mtChannel).bHttpClient Is Nothing Then
                    openWFSconnection()
                End If

                mtChannel = getFileNumberToDisk()
                tempStr = postCommandWFR(15, findConc(fileChannel))
                If strBuild1.Length > 10 Then
                    strBuild1 = New System.Text.StringBuilder(strBuild1.ToString + w1310 + tempStr)
                Else
                    strBuild1 = New System.Text.StringBuilder(tempStr)
                End If
                mtChannel = savemtChannel
            End If

            ' Too little text collected: the user is told and the code jumps straight to restoring
            ' the document state.
            If strBuild1.Length < 10 Then
                WfMessageBox("Sorry, nothing found for " + findConc(fileChannel), 0, "+Tools")
                GoTo nothingDone
            End If

            thisEntry = strBuild1.ToString.Replace(w10, "")
            zh = thisEntry.Split(CChar(w13)) 'zh(x) should be sorted as the source matches should come first
            Array.Sort(zh)

            thisEntry = htmlHeader + "</head>"
            thisEntry += bodyHTML + "<table id=""docTable"" style="" width:100%;""><tr><td>"
            segHolder = "<div style=""overflow: hidden; height:100%; display:inline-block; position:relative;"">"

            For k = 0 To zh.Length - 1

                If zh(k) Is Nothing Then GoTo nexta

                ' Text from the first w03 mark onward is cut: the table filter has already trimmed
                ' the line's trailing tabs, so a mark at index 10 keeps characters 0 to 9. Marks at
                ' index 2 or lower are ignored.
                kk = zh(k).IndexOf(CChar(w03)) 'to remove terms when a match has already been obtained and "deleted"
                If kk > 2 Then zh(k) = zh(k).Substring(0, kk)

                'lines can start WITH the find string if the filter was run
                If zh(k).Length < 8 Then GoTo nexta
                If zh(k).IndexOf(w09, 7) < 0 Then GoTo nexta 'field separator

                tuFields = (zh(k) + w09x12).Split(cTab)

                ' A unit needs a non-empty source field at index 4 and target field at index 6 to
                ' be listed.
                If tuFields(4).Length <= 0 Then GoTo nexta
                If tuFields(6).Length <= 0 Then GoTo nexta

                ' Each search word in conc is highlighted in turn in the field or fields chosen by
                ' concordanceIndex.
                For i = 0 To conc.Length - 1
                    'for bold fixed search
                    Select Case concordanceIndex(fileChannel)
                        Case 0 'source
                            highlightTerm(tuFields(4), conc(i))
                        Case 1 'target
                            highlightTerm(tuFields(6), conc(i))
                        Case 2
                            highlightTerm(tuFields(4), conc(i))
                            highlightTerm(tuFields(6), conc(i))
                    End Select
                Next

                ' The heading line shows field 0 from its second character, then " ~ ", then field
                ' 1.
                thisEntry = thisEntry + targetHolder + wMid(tuFields(0), 2, -1) + " ~ " + tuFields(1)
                thisEntry += sourceHolder + segHolder + tuFields(4) + "</div>" 'source
                thisEntry += targetHolderWF + segHolder + tuFields(6) + "</div>" 'target
                thisEntry += "</td></tr><tr><td>&nbsp;</td></tr>"

nexta:
            Next

            thisEntry += "</table></div></body></html>"
            ' Tags are turned into XLIFF form and then, when any remain, into input elements the
            ' page can show.
            thisEntry = convertWFCtagsToXLIFF(thisEntry)
            If thisEntry.IndexOf(lessThan) > -1 Then thisEntry = convertXLIFFtagsToInputs(thisEntry)

            blockEvents = False

            ' An already open Concordance window is refreshed and raised; otherwise it is shown at
            ' the size of the results grid.
            If Concordance.IsHandleCreated Then
                Concordance.formRefresh()
                Concordance.BringToFront()
            Else
                Concordance.Show()
                Concordance.Height = ResultsGrid.Height
                Concordance.Width = ResultsGrid.Width
                Concordance.Refresh()
            End If

nothingDone:
            'reestablish current document parameters
            typeOfFilter(fileChannel) = 0 'just temporary: for the actual file the filter should not be used
            fileChannel = saveFC
            dataBlock = lastFileBlock
            singleBlock = lastBlock
            singleBlockPtr = lastBlockPtr
            ' With fileChannel back on the document, the saved end and filter pointer are taken
            ' from its restored block, and the grid goes back to 3 columns and trans-unit tags.
            savedEOF = flObject(fileChannel).bFileLenChars
            strBuildFilter = New System.Text.StringBuilder(singleBlockPtr)
            dgvColumnCount(fileChannel) = 3

            tuSourceIdx = savetuSourceIdx
            tuTargetIdx = savetuTargetIdx
            startEntryTag = "<trans-unit"
            endEntryTag = "</trans-unit>"
            startOfSeg = "<source"
            fileBlockSize = 20000000
        Catch ex As Exception
            debugSub(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Wraps each hit of theTerm in theSeg with a highlight span; positions i and j are 1-based. A
    ''' hit counts only at position 1 or after a character found in RightWordBorder, and the span
    ''' runs to the next space or "&amp;", or to the end.
    ''' </summary>
    Public Sub highlightTerm(ByRef theSeg$, theTerm As String)
        Try
            Dim i%, j%
            If String.IsNullOrEmpty(theTerm) Then Exit Sub
            If findConcExact(fileChannel) Then
                i = instrWholeWord(1, theSeg, theTerm, StringComparison.Ordinal)
            Else
                i = theSeg.IndexOf(theTerm, 0, StringComparison.OrdinalIgnoreCase) + 1 'bypasses capitalized words
            End If

            Do While i > 0
                ' j is the 1-based position of the first space or "&" at or after the hit,
                ' whichever comes first. For "a cat sat" and "cat": i = 3, j = 6, giving "a <span
                ' class=hl>cat</span> sat". A hit inside a longer word spans to its end, so "cats"
                ' is marked whole.
                j = theSeg.IndexOf(" ", i - 1) + 1
                Dim k% = theSeg.IndexOf("&", i - 1) + 1
                If k > 0 And k < j Or j = 0 Then j = k
                If (i > 1) Then
                    ' A hit not preceded by a border character is left unmarked, but the search
                    ' still goes on from j.
                    If RightWordBorder.IndexOf(theSeg.Substring(i - 2, 1)) = -1 Then i = 0
                End If
                If j = 0 Then
                    j = theSeg.Length + 1
                End If

                If i > 0 And j > i Then
                    theSeg = theSeg.Substring(0, i - 1) + "<span class=hl>" + theSeg.Substring(i - 1, j - i) + "</span>" + theSeg.Substring(j - 1)
                    ' j is moved forward past the inserted span text, so the next search starts
                    ' after the marked word instead of finding it again.
                    j += 20
                End If

                If findConcExact(fileChannel) Then
                    i = instrWholeWord(j, theSeg, theTerm, StringComparison.Ordinal)
                Else
                    i = theSeg.IndexOf(theTerm, j - 1, StringComparison.OrdinalIgnoreCase) + 1 'bypasses capitalized words
                End If
            Loop
        Catch ex As Exception
            debugSub(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the filter of the current document: turning it off remembers the current row for the
    ''' return and writes the filter file; turning it on marks the channel as filtered.
    ''' </summary>
    Private Sub Button1_MouseUp(sender As Object, e As MouseEventArgs) Handles Button1.MouseUp
        If finalizeCell(False) Then Exit Sub
        HideModeless()
        dgvKeyPressed = False

        If FilterIsApplied(fileChannel) Then
            Dim alternateFnP% = fnPtr(fileChannel, 0) 'current row
            ' The current row's line pointer and source cell text are kept so the unfiltered view
            ' can return to the same unit.
            backFromFilter = linePtr(alternateFnP, 0)
            If alternateFnP < dgvRowCount And tuSourceIdx < ResultsGrid.Columns.Count Then
                backFromFilterText = ResultsGrid.Rows(alternateFnP).Cells(gridSourceIdx).Value.ToString
            End If
            ' The filter file keeps the rows ticked or unticked (Space, Ctrl+A, Ctrl+B, Ctrl+R), as when the program closes.
            If fnPtr(fileChannel, 3) < 5 And dataBlock.Length > 10 Then writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)

            resetsingleBlock()
            typeOfFilter(fileChannel) = 0 'include all lines, go to include
        Else
            FilterIsApplied(fileChannel) = 1
            ' The block is reset unless isFilteredFile reports 2.
            If Not isFilteredFile(False) = 2 Then resetsingleBlock()
            backFromFilter = 0
        End If

        redrawEditor()
        updateStatusBar()

    End Sub

    ''' <summary>
    ''' On first display with an empty grid, a file is opened and busFormShown is cleared.
    ''' </summary>
    Private Sub Solnorix_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If dgvRowCount < 1 Then
            OpenAnyFile()
            setActiveControl(False)
            busFormShown = False
        End If
    End Sub

    Private Sub gridEditBox_KeyDown(sender As Object, e As KeyEventArgs) Handles gridEditBox.KeyDown
        ' Enter and Escape are suppressed here so the edit box does not handle them itself; KeyUp
        ' does the save or cancel.
        If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True
        If e.KeyCode = Keys.Escape Then e.SuppressKeyPress = True
    End Sub

    Private Sub gridEditBox_KeyUp(sender As Object, e As KeyEventArgs) Handles gridEditBox.KeyUp
        ' A KeyUp that follows a key already handled by the grid is ignored once, and the flag is
        ' cleared.
        If dgvKeyPressed Then
            dgvKeyPressed = False
            Exit Sub
        End If

        If e.KeyCode = Keys.Enter Then
            editedCellText = gridEditBox.Text
            decodeUnprintables(editedCellText) 'we want to save NBSPs because they do not trim as whitespace
            ' The visible ⚬ marker becomes w160 in both the edited and original text, so the
            ' comparison is not fooled by the marker.
            ReplaceIfFound(editedCellText, "⚬", w160, 0)
            ReplaceIfFound(thisCellText, "⚬", w160, 0)
            trimWhiteSpaces(editedCellText, "", 0)
            ' Only changed text is escaped and stored through afterEditEntry, then the editor page
            ' is redrawn; unchanged text just closes the box.
            If Not editedCellText = thisCellText Then
                editedCellText = escapeXML_HTML(editedCellText)
                afterEditEntry(True)
                displayEditorPage(True, False)
            End If

            ' Save and cancel both end the same way: selection colour restored, box hidden,
            ' display and UI resumed, focus moved and dgvCellEditing set to 0.
            ResultsGrid.DefaultCellStyle.SelectionBackColor = gridSelectionBackColor
            gridEditBox.Visible = False
            suspendDisplay = False
            catShowHideUI()
            setActiveControl(False)
            dgvCellEditing = 0
        End If

        If e.KeyCode = Keys.Escape Then
            ResultsGrid.DefaultCellStyle.SelectionBackColor = gridSelectionBackColor
            gridEditBox.Visible = False
            suspendDisplay = False
            catShowHideUI()
            setActiveControl(False)
            dgvCellEditing = 0

        End If

    End Sub

End Class
