Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Text
Imports System.IO
Imports System.Math

Imports System.Web
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Permissions


Partial Public Module catTool

    Public Sub addTU2DataGridView2(theAC As String, iIdx As Integer)

        If Not Solnorix.DataGridView2.Columns.Count > 1 Then Exit Sub

        blockEvents = True
        ReDim zg(1)
        Dim ipTU As Integer

        ipTU = theAC.IndexOf(w03) + 1
        Dim iLen As Integer

        If ipTU > 0 Then
            iLen = theAC.IndexOf(w02) + 1
            ' A missing w02 end marker means the TU runs to the end of the string.
            If iLen = 0 Then iLen = theAC.Length + 1
            ' The trailing w09 padding keeps index 6 in range after the split, even for entries
            ' with few fields.
            zh = (wMid(theAC, ipTU + 1, iLen - ipTU - 1) & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09).Split(cTab)
            zg(1) = zh(6)
            If zg(1).IndexOf("&t") > -1 Then zg(1) = convertWFCtagsToXLIFF(zg(1))
        Else
            zg(1) = theAC
        End If

        zg(0) = wMid(theAC, 4, 3)

        If catModels > 0 Then
            ipTU = mtProperties(iIdx).mtDef.IndexOf("[id=") + 1
            If ipTU > 0 Then
                ' A single digit from the engine's id tag. Only 1–5 are used, and they map to
                ' tButton9–tButton13.
                ipTU = wIntVal(wMid(mtProperties(iIdx).mtDef, ipTU + 5, 1))
                If (ipTU > 0) And (ipTU < 6) Then
                    Dim iCtrl As Control

                    ipTU = ipTU + 8
                    iCtrl = Solnorix.Panel1.Controls("tButton" & ipTU)
                    If iCtrl.Visible Then
                        zg(0) = iCtrl.Text
                        ' catWidestModel keeps the widest visible label width plus 2.
                        If iCtrl.Width + 2 > catWidestModel Then catWidestModel = iCtrl.Width + 2
                    End If

                    iCtrl = Nothing
                End If
            End If
        End If

        If zg(1).Length < 1 Then Exit Sub

        ' Text is cut only when charsPerLineInPopup exceeds 10. With 40 characters per line, text
        ' is cut to 80 characters and an ellipsis is added.
        If charsPerLineInPopup > 10 Then _
            If charsPerLineInPopup * 2 < zg(1).Length Then zg(1) = wMid(zg(1), 1, CInt(charsPerLineInPopup * 2)) & "…"


        If (theAC.IndexOf("RT") + 1) = 1 Then
            If (theAC.IndexOf("RT 100") + 1) = 1 Then
                zg(0) = "R💯" & Convert.ToChar(&H200A).ToString
            Else
                ' "RT 85…" gives the label "R85". "RT 100" gets the emoji form so the label fits
                ' the same width.
                zg(0) = "R" & wMid(theAC, 5, 2)
            End If
        End If

        Dim i As Integer
        Dim sName As String

        For i = 0 To Solnorix.DataGridView2.Rows.Count - 1
            If Solnorix.DataGridView2.Rows(i).Cells(0).Tag IsNot Nothing Then
                sName = Solnorix.DataGridView2.Rows(i).Cells(0).Tag.ToString
            Else
                sName = "!:,?"
            End If

            ipTU = 0
            ' An MT entry replaces the row whose tag shares its first five characters, for example
            ' "MT EN", so a newer result from the same engine overwrites the older one instead of
            ' adding a row.
            If (theAC.IndexOf("MT ") + 1) = 1 Then If theAC.IndexOf(wMid(sName, 1, 5)) = 0 Then ipTU = 1

            If sName = theAC Or ipTU = 1 Then
                ' In dictation mode the text is prefixed with the 1-based row number.
                If dictationMode Then zg(1) = i + 1 & w160 & zg(1)

                Solnorix.DataGridView2.Rows(i).Cells(1).Value = zg(1)
                Solnorix.DataGridView2.Rows(i).Cells(0).Tag = theAC
                Solnorix.DataGridView2.Rows(i).Cells(0).Value = zg(0)
                ' Exit For leaves i at -1, which tells the add block below that an existing row
                ' was updated. A completed loop leaves i at Rows.Count instead.
                i = -1
                Exit For
            End If
        Next i

        '//Add a AC to the ToolTip
        '//Add a max of 10 entries.
        If i <> -1 And Solnorix.DataGridView2.Rows.Count < 10 Then
            i = Solnorix.DataGridView2.Rows.Count

            If dictationMode Then zg(1) = i + 1 & w160 & zg(1)
            Solnorix.DataGridView2.Rows.Add(zg)

            Solnorix.DataGridView2.Rows(i).Cells(0).Tag = theAC
        End If
    End Sub

    Function getHighestMatch() As String

        Dim i As Integer
        i = 0

        ' The top TM entry wins. Otherwise the first non-empty MT of channels 0–9 is used, and ""
        ' is returned when there is none.
        If tmTUs(0).Length > 2 Then
            Return getTargetFromMtedTU(tmTUs(0))
        Else
            For i = 0 To 9
                If mtTUs(i).Length > 0 Then Return (getTargetFromMtedTU(mtTUs(i)))
            Next
        End If

        Return ""
    End Function

    Function getTUparams(theTU As String, withHeader As Boolean) As String

        Dim ipth = theTU.IndexOf("<ph ", 0, StringComparison.OrdinalIgnoreCase) + 1
        If (theTU.IndexOf(w09) = -1) And (ipth > 0) And (ipth < 10) Then
            theTU = grabPairedTag(theTU, "<ph", 1, 1, True)
            htmlEntitiesToText(theTU)
            Return theTU
        End If

        If theTU.IndexOf(w09) = -1 Then Return ""


        Dim listOfTUelements = (theTU & w09x12).Split(cTab)
        Dim i As Integer
        Dim sOutput As String

        '//Manage Machine Translation sources
        '//MT      EN-FR   sampleSep     Hello World         Bonjour tout le monde

        If (theTU.IndexOf("MT ") + 1) = 1 Then
            ' Without a header, the text from the fourth character onward is returned.
            If Not withHeader Then Return wMid(theTU, 4, -1)

            For i = 0 To 14
                If mtProperties(i).mtVisibleName = wMid(theTU, 4, 2) Then
                    theTU = findIniParam(mtProperties(i).mtDef, "[id=", "]")
                    ' The id becomes "XXXSolnorix", so the text after its first three characters
                    ' reads "Solnorix".
                    If freeMTname.Length > 0 And mtProperties(i).mtDef.IndexOf(freeMTname, 0, StringComparison.OrdinalIgnoreCase) > -1 Then theTU = "XXXSolnorix"

                    sOutput = "Machine Translation by " & wMid(theTU, 4, -1)
                    Return (sOutput)
                End If
            Next

            ' If no engine's visible name matches, the entry is returned unchanged.
            Return theTU
        End If

        If listOfTUelements.Length < 6 Then Return ("Malformed Translation Unit!")

        sOutput = "Date: " & listOfTUelements(0) & " • User: " & listOfTUelements(1) & " • Cnt: " & listOfTUelements(2)

        ' Fields 7–10 are shown as Att1–Att4 when present. Fields 0–2 are date, user and count.
        For i = 7 To 10
            If i < listOfTUelements.Length Then
                If listOfTUelements(i).Length > 0 Then
                    sOutput = sOutput & " • Att" & (i - 6) & ": " & listOfTUelements(i)
                End If
            End If
        Next

        If withHeader Then
            Return ("Translation Memory Unit.  " & sOutput)
        Else
            Return (sOutput)
        End If

    End Function

    Sub sortTMresults()

        Dim iC As Integer
        iC = 0
        Dim i As Integer
        Dim ipSep As Integer
        Dim sPerc As String
        Dim dNum As Double

        '//Search for the last entry
        '//Only sort the list if necessary, when more than one entry is found
        For i = 0 To 19
            ' Entries are counted up to the first one shorter than 19 characters. Fewer than two
            ' entries leaves the order unchanged.
            If tmTUs(i).Length < 19 Then Exit For
            iC = iC + 1
        Next

        If (iC < 2) Then Exit Sub
        iC = iC - 1

        ReDim zh(iC)
        iC = 0

        '//Fill the array zh() (Temporary Array) with TUs.
        For i = 0 To 19
            ipSep = tmTUs(i).IndexOf(w03)
            If (ipSep > -1) And (tmTUs(i).Length > ipSep + 20) Then
                ' The score is read from the 15 characters after w03, with "~" removed.
                sPerc = tmTUs(i).Substring(ipSep + 1, 15).Replace("~", "")

                ipSep = wIntVal(tmTUs(i).Substring(3, 3))
                ipSep = 2000 - ipSep

                ' The key is "2000 minus the three-digit value at characters 3–5" followed by
                ' "99999999999999 minus the score", so an ascending string sort puts the higher
                ' value first, then the higher score. With value 100 and score 85 the prefix is
                ' "1900" & "99999999999914". This holds only while the value is 0–999 and the
                ' score is a whole number, so the prefix stays 18 characters.
                dNum = 99999999999999 - wVal(sPerc, False)
                zh(iC) = ipSep & CStr(dNum) & tmTUs(i)
                '//Note: I use an aleatory number of 14 digits. (99,999,999,999,999)
                iC = iC + 1
            End If
        Next

        Array.Sort(zh)

        '//Take back the sorted results
        iC = 0
        For i = 0 To zh.Length - 1
            If zh(i) IsNot Nothing AndAlso zh(i).Length > 19 Then
                ' Substring(18) removes the 4-digit and 14-digit sort prefix built above.
                tmTUs(iC) = zh(i).Substring(18)
                iC = iC + 1
            End If
        Next

    End Sub

    Sub showTUsinPopup(onlyMT As Boolean)

        If Not Solnorix.WebBrowserTarget.Visible Then Exit Sub
        If autoMode Then Exit Sub

        '//Launch the popup section
        Dim T As Integer
        Dim sTUs As String
        sTUs = w09

        '//First check if any entry is not already displayed in the grid.
        Dim iC As Integer
        iC = 0
        ' A visible grid keeps its rows so that entries are updated in place. A hidden one starts
        ' empty.
        If Not Solnorix.DataGridView2.Visible Then Solnorix.DataGridView2.Rows.Clear()
        dgv2RowIdx = Solnorix.getSelectedCellRowIndex(Solnorix.DataGridView2)

        '//Add coherent TM matches in the grid
        If Not onlyMT Then
            For i = 0 To 19
                If tmTUs(i).Length < 10 Then Exit For
                ' sTUs starts with w09 and every entry added to it is followed by w09. Searching
                ' for entry & w09, ignoring case, therefore skips TM entries already added. MT
                ' entries are not checked.
                If (sTUs.IndexOf(tmTUs(i) & w09, 0, StringComparison.OrdinalIgnoreCase) + 1) = 0 Then
                    addTU2DataGridView2(tmTUs(i), i)
                    sTUs = sTUs & tmTUs(i) & w09
                    iC = iC + 1
                End If
            Next i
        End If

        '//Add the MT in second position.
        For i = 0 To 19
            If mtTUs(i).Length > 0 Then
                addTU2DataGridView2(mtTUs(i), i)
                sTUs = sTUs & mtTUs(i) & w09
                iC = iC + 1
            End If
        Next i

        '//activate the AC window only if necessary
        If iC > 0 Then
            acListType = 1
            ' T records that the grid was already visible before showPopup, so the drop shadow is
            ' drawn afterwards.
            If Solnorix.DataGridView2.Visible Then T = -16
            showPopup(dgv2RowIdx)
            If Solnorix.DataGridView2.Rows.Count > 0 Then Solnorix.DataGridView2.Rows(0).Selected = True
        End If

        If T = (-16) Then Solnorix.dropShadow()
    End Sub

    Sub getWordsFromString(theString As String)

        '//Replace QUOTATION MARK
        SimpleQuotesDashesApostrophes(theString)

        '//Replace PTX tags
        separatePtxTags(theString)

        '//Remove Tags
        If theString.IndexOf(lessThan) > -1 Then theString = removePlusToolsTags(theString)
        If (theString.IndexOf("&t") > -1) Or (theString.IndexOf("&f") > -1) Then theString = removeWFCTags(theString)

        Dim i As Integer
        Dim j As Integer

        '//Slit words
        If theString.IndexOf("  ") > -1 Then StripMultipleSpaces(theString)

        srcRawWords = theString.Split(" "c)

        For i = 0 To srcRawWords.Length - 1
            '//Email addresses without MTs
            If (srcRawWords(i).IndexOf("@") > -1) Then gloCandidates(0) &= srcRawWords(i) & w03 & srcRawWords(i) & w07 & srcRawWords(i) & w09 & srcRawWords(i) & w05 & w04
            '//URL addresses without MTs
            If srcRawWords(i).IndexOf("http://", 0, StringComparison.OrdinalIgnoreCase) > -1 Or
                srcRawWords(i).IndexOf("https://", 0, StringComparison.OrdinalIgnoreCase) > -1 Or
                srcRawWords(i).IndexOf("www.", 0, StringComparison.OrdinalIgnoreCase) > -1 Then gloCandidates(0) &= srcRawWords(i) & w03 & srcRawWords(i) & w07 & srcRawWords(i) & w09 & srcRawWords(i) & w05 & w04
        Next

        '//Remove the most common non-letter characters
        For Each oneChar In listOfNonLetters
            If theString.IndexOf(oneChar) > -1 Then
                ' Apostrophes and hyphens are kept, because they are split on further down.
                If "'-".IndexOf(oneChar) = -1 Then theString = theString.Replace(oneChar, "")
            End If
        Next

        '//Add 12 ending empty spaces in order to avoid the index of srcWords to scan empty words. This shall prevent an error in LQA (strPos = 10)
        theString = theString & "            "
        srcWords = theString.Split(" "c)

        ' zh must have at least 11 elements for later use.
        If zh.Length < 10 Then ReDim zh(10)

        '//Find if there is any empty entries in the words list.
        For i = 0 To srcWords.Length - 1
            If srcWords(i).Length < 1 Then Exit For
        Next

        '//Redefine the words list before dictionary search, and replace all the words scraped from HTML tags
        For j = 0 To i
            ' For j = 0 To i reads i once, so slots filled here are never rescanned. From each
            ' word with an apostrophe, the text from the apostrophe onward goes into the next
            ' empty slot; "l'homme" gives "'homme".
            If srcWords(j).IndexOf("'") > -1 Then
                srcWords(i) = wMid(srcWords(j), srcWords(j).IndexOf("'") + 1, -1)
                i = i + 1
            End If
            ' Only the trailing empty slots created by the padding spaces can receive these
            ' copies, so the loop stops when the array runs out.
            If i > srcWords.Length - 1 Then Exit For
        Next

        '//Remove rare Nothing charachters from the array words() in order to avoid the 'object reference not set...' error.
        For i = 0 To srcWords.Length - 1
            If srcWords(i) Is Nothing Then srcWords(i) = ""
        Next

    End Sub

    Sub resetMTparams()

        Dim prevChannel As Integer

        ' mtChannel is module-level and doubles as the loop counter, so its value is saved here
        ' and put back after the loop.
        prevChannel = mtChannel

        catListOfTMmatches = ""
        newTargetAsSeenInBrowser = ""
        targetAsSeenInBrowser = ""
        webBrowserSourceHTML = ""
        webSourceAsInBrowser = ""
        docSourceRawNoTagsNoNumbers = ""
        docSourceRawWithTags = ""
        docSourceXLIFF = ""
        docSourceNoTags = ""
        docSourceRaw = ""
        docTargetRaw = ""
        docTargetWFC = ""
        docTargetXLIFF = ""
        webBrowserTargetHTML = ""
        targetSegmentInnerHTML = ""
        catListOfTMmatches = ""

        '//Kill all MTs
        For mtChannel = 0 To 22

            If mtTUs(mtChannel).Length > 0 Then mtTUs(mtChannel) = ""

            If isMTactive(mtChannel) Then
                MTtimer(mtChannel) = 0
                exhaustMTsubmission()
                mtTUs(mtChannel) = ""
                MTstatus(mtChannel) = 0
                If Not MTstatus(mtChannel) = -2 Then MTstatus(mtChannel) = 1
            End If
        Next

        mtChannel = prevChannel
    End Sub

    Sub restoreCellHeight(i As Integer)

        Dim thisText As String
        ' Cells 1 and 2 of row i must not be Nothing, because ToString is called on them.
        thisText = Solnorix.DGV.Rows.Item(i).Cells(1).Value.ToString
        If thisText.IndexOf(textBlankLine) > -1 Then
            thisText = wReplace(thisText, textBlankLine, "", 0, 0, 0)
            Solnorix.DGV.Rows.Item(i).Cells(1).Value = thisText
        End If

        thisText = Solnorix.DGV.Rows.Item(i).Cells(2).Value.ToString
        If thisText.IndexOf(textBlankLine) > -1 Then
            thisText = wReplace(thisText, textBlankLine, "", 0, 0, 0)
            Solnorix.DGV.Rows.Item(i).Cells(2).Value = thisText
        End If
    End Sub

    Sub endTranslation()

        '//This section is critical and must not be run in the same time as the AutoMode.
        If autoMode = 6 Then Exit Sub

        vbBusy = False
        isGridKeyDown = False
        isGridBusy = False
        blockEvents = False

        '//Repair damaged HTML code in segment first. Dictation is buggy.
        If dictationMode Then Solnorix.repairHTMLsegment("")

        '//Reset the height of the segment from the previous one.
        '//In order to avoid the WFC popup to be displayed immediately on grid click, set
        '//that boolean value as true, wait 2 cycles (2 x 5 ms) before resetting the 'segmentIsClosing'.
        restoreCellHeight(fnPtr(fileChannel, 0))
        ' Only 0 is raised to 1, so a closing state that is already set is kept.
        If segmentIsClosing = 0 Then segmentIsClosing = 1

        '//This function in busform must stay before the printInLQAform.
        busformReturn = 5

        ' Escape skips afterEditEntry, so the edit is closed without that step.
        If (timedKeyCode <> Keys.Escape) Then afterEditEntry(True)
        If busformReturn = 6 Then Exit Sub

        If qaFullIPostIt Then
            clearPostIt()
            closeForm(QAform)
        End If

        '//Reset the 'segmentIsClosing'.
        segmentIsClosing = 0

        '//Kill MT
        resetMTparams()
        suspendDisplay = False

        vbBusy = False
        isGridKeyDown = False
        isGridBusy = False
        blockEvents = True
        '//Hiding WebBrowserSource if the subroutine endTranslation is closing the editColumn
        Solnorix.makeGridView2Visible(False, True)

        Solnorix.selectCell(False)
        Solnorix.WebBrowserSource.Visible = False
        Solnorix.WebBrowserTarget.Visible = False
        dgvCellEditing = 0
        Solnorix.removeWebBrowserHandlers()
        '//Always put the ScrollCursor in foreground
        Solnorix.myScrollCursor.Visible = True
        Solnorix.catShowHideUI()
        '//Reset toolstrip
        Solnorix.setToolStrip()
        translationInProgress = False
        '//Update the new edits to the current TMindex (if necessary)
        If thisTMindex(1).Length > 2 Then updateTMIndex()
        '//Recount the words
        updateXlfCounters(dataBlock)
        '//Display the number of translated words in the status bar
        timerFunctionNumber = -37
        Solnorix.Timer1.Start()
        timerIsStarted = True
        repaintProgressBar1 = True

        '//Showing back the adresseBox.
        Solnorix.addressBox.Visible = True
        Solnorix.addressBox.BringToFront()
        sourceAsSeenInBrowser = ""
        '//Close the previewCompanion form
        If catShowPreviewCompanion Then closeForm(previewCompanion)

        '//Reset control sizes
        Solnorix.MaximumSize = New System.Drawing.Size(12000, 8000)
        Solnorix.MinimumSize = New System.Drawing.Size(490, 390)
        Solnorix.updateStatusBar()

        Solnorix.DGV.Focus()
        Solnorix.ActiveControl = Solnorix.DGV
    End Sub

    Sub waitUntilWebbrowserLoaded(thisBrowser As WebBrowser)

        Dim loopCounter As Integer
        loopCounter = 0
        waitMilliSeconds(1, False)
        If osType > 0 Then waitMilliSeconds(1, False)
        Try
            ' The wait is bounded at two extra cycles and exceptions are ignored, so the method
            ' returns whether or not the body has loaded.
            While thisBrowser.Document.Body Is Nothing And loopCounter < 2
                waitMilliSeconds(1, False)
                loopCounter += 1
            End While
        Catch ex As Exception

        End Try

        waitMilliSeconds(1, False)
    End Sub

    Sub prepSegmentForBrowser(ByRef theText As String)
        '//Replace spaces before OR after a button tag with a unbreakable space in order to keep them when displayed in HTML.
        If theText.IndexOf(" <button", 0, StringComparison.OrdinalIgnoreCase) > -1 Then theText = wReplace(theText, " <button", "&nbsp;<button", 0, 0, 1)
        If theText.IndexOf("</button> ", 0, StringComparison.OrdinalIgnoreCase) > -1 Then theText = wReplace(theText, "</button> ", "</button>&nbsp;", 0, 0, 1)
    End Sub

    Sub writeIntoWebBrowser(theText As String, theBrowser As WebBrowser)

        Dim sTempText As String
        sTempText = ""
        Dim forceRewrite As Boolean
        forceRewrite = True

        '//When using external software via automatic scrips, web browsers shall remain hidden.
        If autoMode Then Exit Sub

        '// Replace NBSP char by an html code in case the grid contains nbsp instead of classical white/breaking spaces.
        If theText.IndexOf(w160) > -1 Then theText = theText.Replace(w160, "&nbsp;")

        blockEvents = True

        prepSegmentForBrowser(theText)

        Try
            With theBrowser

                '//If the section 'docTable' is not already present, then rewrite the whole .htm file
                Try
                    If Not theBrowser.Document Is Nothing Then
                        ' An existing docTable lets only the table be replaced instead of
                        ' reloading the page.
                        If Not theBrowser.Document.GetElementById("docTable") Is Nothing Then forceRewrite = False
                    End If
                Catch ex As Exception

                End Try

                If Not forceRewrite Then
                    '//If the segment is short, rewrite only the table cell element.
                    Try
                        '//Replace completely the navigated address by HTML calls and data.
                        If theText.IndexOf("docTable") > -1 Then
                            ' Text that contains its own docTable replaces the whole element via
                            ' OuterHtml. Otherwise only the cell content is replaced.
                            sTempText = grabPairedTag(theText, "<table", 1, 1, False)
                            theBrowser.Document.GetElementById("docTable").OuterHtml = sTempText
                        Else
                            theBrowser.Document.GetElementById("docTable").InnerHtml = theText
                        End If

                        '//Need to refresh variables embedded in JavaScript.
                        Solnorix.myInvokeScript("getCaretXY", False, "")
                    Catch ex As Exception
                        ' Any failure on the fast path falls back to a full rewrite.
                        forceRewrite = True
                    End Try
                End If

                If forceRewrite Then
                    '//Erase browser content by a blank page
                    '//WebBrowser control is not clearing the page variables properly.
                    .Navigate("about:blank")

                    '//Navigate to a new empty but recyclable location.
                    waitUntilWebbrowserLoaded(theBrowser)
                    .Document.OpenNew(False)

                    '//Write HTML content into the browser.
                    .Document.Write(theText)

                    '//Reshow the webbrowser in order to view its new content.
                    waitUntilWebbrowserLoaded(theBrowser)
                    theBrowser.BringToFront()

                    '''LINE ADDED IN ORDER TO MAKE THE AC DISPLAY BETTER
                    If Solnorix.DataGridView2.Visible Then Solnorix.DataGridView2.BringToFront()
                End If

                ' The name match "arget"/"ource" accepts either case of the first letter. The
                ' flags ensure handlers are attached only once per browser.
                If theBrowser.Name.IndexOf("arget") > -1 And Not isHandlerTarget Then
                    Solnorix.createWebBrowserHandlers(theBrowser)
                    If isDebugger Then .ScriptErrorsSuppressed = False
                End If
                If theBrowser.Name.IndexOf("ource") > -1 And Not isHandlerSource Then Solnorix.createWebBrowserHandlers(theBrowser)

                ' If an exception occurs before this line, blockEvents stays True.
                blockEvents = False
            End With

        Catch ex As Exception
            debugReport("Error navigating webBrowser", theBrowser.Name)
            blockEvents = False
        End Try
    End Sub

    Function prepareTagsForMT(theSeg As String) As String

        If autoMode = -2 Then
            Dim listOfSegs() As String
            ' Splitting on CR and LF separately while removing empty entries drops blank lines.
            ' Every output line ends with w1310.
            listOfSegs = theSeg.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            theSeg = ""

            strBuild3 = New StringBuilder("")
            Dim i As Integer
            For i = 0 To listOfSegs.Length - 1
                prepTagsForMT(listOfSegs(i))
                strBuild3.Append(listOfSegs(i) & w1310)
            Next
            prepareTagsForMT = strBuild3.ToString
        Else
            prepTagsForMT(theSeg)
            prepareTagsForMT = theSeg
        End If

    End Function

    Sub prepTagsForMT(ByRef theSeg As String)

        Dim iP1 As Integer
        Dim iP2 As Integer
        Dim iTag As Integer
        iTag = 1

        iP1 = theSeg.IndexOf(lessThan) + 1
        If iP1 = 0 Then Exit Sub

        '//Prepare all tags if not authorized by the MT engine
        If mtProperties(mtChannel).mtTagPlaceHolder.IndexOf("#") = -1 Then
            theSeg = removePlusToolsTags(theSeg)
        Else
            Dim sTagValue As String
            Dim iSpaceFlank As Integer
            '//prepare all tags if the MT engine accepts them
            Do While iP1 > 0
                iP2 = theSeg.IndexOf(moreThan, iP1 - 1) + 1
                iSpaceFlank = 0

                ' The space flank is measured only for tags with at most two characters between
                ' "<" and ">". It is 1 for a space before, 2 for a space after and 3 for both.
                If (iP2 > iP1) And (iP2 < iP1 + 4) Then
                    If iP1 > 1 Then If wMid(theSeg, iP1 - 1, 1) = " " Then iSpaceFlank = 1
                    If iP1 < theSeg.Length Then If wMid(theSeg, iP2 + 1, 1) = " " Then If iSpaceFlank = 1 Then iSpaceFlank = 3 Else iSpaceFlank = 2

                End If

                If iP2 > iP1 Then
                    '//Prepare the character s of a tag hold ({1#+01}) in order to provide a different string to be translater.
                    sTagValue = wReplace(mtProperties(mtChannel).mtTagPlaceHolder, "#", (Convert.ToChar(CInt(&H31) + iSpaceFlank).ToString & CStr(iTag).PadLeft(2, Convert.ToChar(&H30))), 0, 0, 0)

                    ' w06 marks the placeholder boundaries. After the loop it becomes a space, and
                    ' one pass collapses double spaces.
                    theSeg = wMid(theSeg, 1, iP1 - 1) & w06 & sTagValue & w06 & wMid(theSeg, iP2 + 1, -1)
                    iTag = iTag + 1
                End If
                iP1 = theSeg.IndexOf(lessThan, iP1 + 2 - 1) + 1
            Loop

            theSeg = wReplace(theSeg, w06, " ", 0, 0, 0)
            If theSeg.IndexOf("  ") > -1 Then theSeg = wReplace(theSeg, "  ", " ", 0, 0, 0)
        End If
    End Sub

    Sub decodeU_encoded(ByRef theSeg As String)
        theSeg = wReplace(theSeg, "\u003c", "<", 0, 0, 0)
        theSeg = wReplace(theSeg, "\u003e", ">", 0, 0, 0)

        Dim iP As Integer
        Dim nV As Integer
        iP = theSeg.IndexOf("\u") + 1
        Do While iP > 0
            nV = CInt(wVal("&h" & wMid(theSeg, iP + 2, 4), False))
            ' The six-character escape is overwritten in place and padded with w05, so the string
            ' length and the positions of later escapes do not change. The padding is removed at
            ' the end. A value of 0 is left as it is.
            If nV <> 0 Then writeToString(theSeg, iP, 6, Convert.ToChar(nV).ToString & w05.PadRight(5, w05))
            iP = theSeg.IndexOf("\u", iP + 4 - 1) + 1
        Loop

        theSeg = theSeg.Replace(w05, "")
    End Sub

    Function restoreTagsAfterMT(ByRef theSeg As String) As String

        ' Nothing becomes "" both in the argument and in the return value.
        If theSeg Is Nothing Then
            theSeg = ""
            Return ""
        End If

        If theSeg.IndexOf("<wbr>") > -1 Or theSeg.IndexOf("<hr>") > -1 Then

            '//Replace <hr> that are located before dots in google HTML content by {wbr}
            theSeg = theSeg.Replace("<hr>", "<wbrhr>")

            '//Replace <wbr> that are displayed before dots at the end of abbreviations in google HTML content by {wbr}
            Dim listOfSegs() As String
            listOfSegs = theSeg.Split(New String() {"wbr"}, StringSplitOptions.RemoveEmptyEntries)
            theSeg = ""

            strBuild3 = New StringBuilder("")
            Dim i As Integer
            For i = 0 To listOfSegs.Length - 1
                restTagsAfterMT(listOfSegs(i))
                strBuild3.Append(If(i > 0, "wbr", "") & listOfSegs(i))
            Next
            theSeg = strBuild3.ToString.Replace("<wbrhr>", "<hr>")
        Else
            restTagsAfterMT(theSeg)
        End If
        ReplaceIfFound(theSeg, "  ", " ", 0)
        Return theSeg
    End Function


End Module
