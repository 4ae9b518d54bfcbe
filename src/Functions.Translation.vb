' Serves the segment-editing side of translation: it fetches machine translation early for the
' next untranslated XLIFF unit, fills the suggestion grid from the TM and MT units held in tmTUs
' and mtTUs, orders TM matches, and builds the info text for a unit. It also splits the source
' into words, swaps inline tags for numbered placeholders before MT, and writes segment HTML into
' the source and target browsers. The routines share module-level state: the scratch arrays zh and
' zg, mtChannel, blockEvents and the TM/MT unit arrays, so a call can overwrite what another left
' there. showTUsinPopup feeds each distinct unit to addTU2DataGridView2, TM units before MT ones.
' endTranslation tears the edit down, clearing every MT channel through resetMTparams.
Partial Public Module catTool

    ''' <summary>
    ''' Scans dataBlock forward from the current segment's marker for the next trans-unit. It skips
    ''' units marked untranslatable, trying at most three units, and stops at the first other unit.
    ''' Only a unit with source text and no target is prepared and sent to MT. Returns True only
    ''' when such a request was sent.
    ''' </summary>
    Public Function preQueryNextSegment() As Boolean 'This function saves time caused by the "type_thinking delay"
        Dim co As Integer = 0
        Dim i As Integer = 0, j As Integer
        Dim xmlSeg As String, matchedSource As String, targetSeg As String
        Dim theListOfSegIdx As String = ""
        ' Nothing is prefetched in any automatic mode.
        If autoMode <> AutoModesEnum.none Then Return False

        ' i is the 1-based position of the current marker; when the marker is absent i is 0 and
        ' the loop ends before its first pass.
        i = dataBlock.IndexOf(thisEntryXlfIdx) + 1
        preFetchSource = ""
        Do Until co = 3 Or i <= 0 Or preFetchSource.Length > 1
            co += 1
            i += 10 'jump past potential current segment (the current segment ID will be a 6-7 digit #)
            i = instrTag(i, dataBlock, "<trans-unit", 1, False)
            If i > 0 Then            'we've found the next segment opening tag, now find the corresponding closing tag
                ' j is the 1-based start of the closing tag, so the length j - i + 13 keeps the
                ' 13-character "</trans-unit>"; for i = 100 and j = 500 the slice is 413
                ' characters.
                j = dataBlock.IndexOf("</trans-unit>", i - 1) + 1
            Else : Exit Do
            End If
            If i > 0 And j > i Then
                xmlSeg = wMid(dataBlock, i, j - i + 13)
            Else : xmlSeg = ""
            End If

            ' An untranslatable unit leaves preFetchSource empty, so the loop goes on to the next
            ' unit.
            If xmlSeg.IndexOf("""untranslatable""") = -1 Then
                ' The unit's index marker is taken before the text is reshaped; it is used as
                ' thisEntryXlfIdx while the MT request runs.
                theListOfSegIdx = getCatIdxMarker(xmlSeg)

                singleParagraphs(xmlSeg, True, False)
                ListReplace(xmlSeg, "> <:><,>" & w09 & "<:><", 0)
                targetSeg = grabPairedTag(xmlSeg, "<target", 0, 1, False)
                ' A grabbed target of 10 characters or fewer is treated as no target at all.
                If targetSeg.Length > 10 Then
                    targetSeg = wReplace(targetSeg, "</source>", "", 0, 0, 0)
                    ' Cutting at the first ">" drops the opening target tag with its attributes,
                    ' leaving only the content.
                    j = targetSeg.IndexOf(">") + 1
                    If j > 0 Then targetSeg = wMid(targetSeg, j + 1, -1)
                    If targetSeg.Length > 0 AndAlso targetSeg.IndexOf("<") > -1 Then targetSeg = convertHTML2Text(targetSeg)
                Else : targetSeg = ""
                End If

                preFetchSource = grabPairedTag(xmlSeg, "<source", 0, 1, False)
                If preFetchSource.Length > 10 Then
                    preFetchSource = wReplace(preFetchSource, "</source>", "", 0, 0, 0)
                    j = preFetchSource.IndexOf(">") + 1
                    If j > 0 Then preFetchSource = wMid(preFetchSource, j + 1, -1)
                End If
                ' A unit that already has a target, or whose source is 1 character or shorter,
                ' ends the search with nothing to prefetch, rather than moving on.
                If preFetchSource.Length > 1 And targetSeg.Length < 1 Then
                Else : preFetchSource = "" : Exit Do
                End If
                ' The raw XLIFF source is turned into display form first, then its tags become MT
                ' placeholders.
                preFetchSource = tagXLIFFSegment_To_Display(preFetchSource, 0, 0, False)
                preFetchSource = prepareTagsForMT(preFetchSource.Trim)
            End If
            i += 10
        Loop
        If preFetchSource.Length > 0 Then
            ' thisEntryXlfIdx points at the prefetched unit only for the duration of
            ' sendMachineTranslate and is restored afterwards, so the segment being edited keeps
            ' its own index.
            matchedSource = thisEntryXlfIdx
            thisEntryXlfIdx = theListOfSegIdx
            srcPreppedForMT = preFetchSource
            trgPreppedForMT = ""
            sendMachineTranslate()
            thisEntryXlfIdx = matchedSource
            Return True
        End If
        Return False
    End Function



    ''' <summary>
    ''' The first 6 characters are a header; the rest is split on tabs and field 6 is the target.
    ''' Input under 7 characters, or with fewer than 7 fields, yields "".
    ''' </summary>
    Public Function getTargetFromMtedTU(ByVal theSeg As String) As String 'used after submitting an MT segment
        If theSeg.Length < 7 Then Return ""
        ' zh is shared scratch and is overwritten here.
        zh = theSeg.Substring(6).Split(cTab)
        If zh.Length > 6 Then
            Return zh(6)
        Else : Return ""
        End If
    End Function
    ''' <summary>
    ''' Builds a two-cell row, a label in zg(0) and the target text in zg(1), and then updates the
    ''' matching row of the suggestion grid or appends a new one. iIdx selects the MT engine
    ''' definition whose button label can replace the default label.
    ''' </summary>
    Public Sub addTU2DataGridView2(theAC As String, ByVal iIdx As Integer)
        Dim i As Integer, j As Integer, theLW As String
        If Solnorix.DataGridView2.Columns.Count < 2 Then Exit Sub
        blockEvents = True
        ReDim zg(1)
        ' The target text is taken between w03 and w02, or up to the end when w02 is missing.
        ' Twelve tabs are appended so that zh(6) exists even when the unit has few fields.
        i = theAC.IndexOf(w03) + 1
        If i > 0 Then
            j = theAC.IndexOf(w02) + 1
            If j = 0 Then j = theAC.Length + 1
            zh = (wMid(theAC, i + 1, j - i - 1) & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09).Split(cTab)
            zg(1) = zh(6)
            If zg(1).IndexOf("&t") > -1 Then zg(1) = convertWFCtagsToXLIFF(zg(1))
        Else : zg(1) = theAC
        End If
        ' Default label: the three characters from position 4 of the unit.
        zg(0) = wMid(theAC, 4, 3)

        'translation model name was found.  here we use an array to get the button label 
        If catModels > 0 Then
            ' A single digit is read from the engine definition after its "[id=" marker; values 1
            ' to 5 map to the buttons tButton9 to tButton13.
            i = mtProperties(iIdx).mtDef.IndexOf("[id=") + 1
            If i > 0 Then i = wIntVal(wMid(mtProperties(iIdx).mtDef, i + 5, 1))
            If i > 0 And i < 6 Then
                i += 8
                Dim theButton As Control = Solnorix.Panel1.Controls("tButton" & i)
                If theButton.Visible Then
                    zg(0) = theButton.Text
                    ' catWidestModel keeps the widest visible label button width plus 2 pixels.
                    If theButton.Width + 2 > catWidestModel Then catWidestModel = theButton.Width + 2
                End If
                theButton = Nothing
            End If
        End If

        If zg(1).Length >= 1 Then
            ' Long text is cut to two popup lines; with 40 characters per line, the first 80 are
            ' kept and an ellipsis is added.
            If charsPerLineInPopup > 10 AndAlso charsPerLineInPopup * 2 < zg(1).Length Then zg(1) = wMid(zg(1), 1, CInt(charsPerLineInPopup * 2)) & "…"

            ' Units starting with "RT" get an "R" label: "RT 100" shows the 💯 sign followed by
            ' character 8202, and any other shows the two characters from position 5.
            If theAC.IndexOf("RT") + 1 = 1 Then 'don't show big red 100 signs, instead 'R' and orange %
                If theAC.IndexOf("RT 100") + 1 = 1 Then zg(0) = "R💯" & Convert.ToChar(8202).ToString Else zg(0) = "R" & wMid(theAC, 5, 2)
            End If

            ' An existing row is reused when its Tag equals the unit. An MT unit also reuses a row
            ' when the unit begins with the first five characters of that row's Tag, so a fresh
            ' result replaces the earlier row from the same source. i = -1 marks that a row was
            ' reused.
            For i = 0 To Solnorix.DataGridView2.Rows.Count - 1
                If Solnorix.DataGridView2.Rows(i).Cells(0).Tag IsNot Nothing Then
                    theLW = Solnorix.DataGridView2.Rows(i).Cells(0).Tag.ToString
                Else : theLW = "!:,?"
                End If
                j = 0
                If theAC.IndexOf("MT ") + 1 = 1 AndAlso theAC.IndexOf(wMid(theLW, 1, 5)) = 0 Then j = 1
                If theLW = theAC Or j = 1 Then
                    If dictationMode = True Then zg(1) = i + 1 & w160 & zg(1)
                    Solnorix.DataGridView2.Rows(i).Cells(1).Value = zg(1)
                    Solnorix.DataGridView2.Rows(i).Cells(0).Tag = theAC
                    Solnorix.DataGridView2.Rows(i).Cells(0).Value = zg(0)
                    i = -1
                    Exit For
                End If
            Next i

            ' Appends a row only when none was reused and fewer than 10 rows exist; any further
            ' units are dropped.
            If i <> -1 And Solnorix.DataGridView2.Rows.Count < 10 Then
                i = Solnorix.DataGridView2.Rows.Count
                If dictationMode = True Then zg(1) = i + 1 & w160 & zg(1)
                Solnorix.DataGridView2.Rows.Add(zg)
                Solnorix.DataGridView2.Rows(i).Cells(0).Tag = theAC
            End If
        End If
    End Sub
    ''' <summary>
    ''' Prefers the top TM unit when tmTUs(0) holds more than 2 characters. Otherwise it takes the
    ''' first non-empty MT unit among channels 0 to 9, and "" if there is none.
    ''' </summary>
    Public Function getHighestMatch() As String
        Dim i As Integer = 0
        If tmTUs(0).Length > 2 Then
            Return getTargetFromMtedTU(tmTUs(0))
        Else
            For i = 0 To 9
                If mtTUs(i).Length > 0 Then
                    Return getTargetFromMtedTU(mtTUs(i))
                End If
            Next
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns a readable description of a unit, either a placeholder's content, an MT engine name,
    ''' or the date, user, count and attributes of a TM unit.
    ''' </summary>
    Public Function getTUparams(theTU As String, withHeader As Boolean) As String
        'count ~ of this TU,     -1..-7 attributes,      size of att 0 $24       date, origin, and everything else
        'Date$24UserName$24Count~$24Att3$24Att4$24Att5$24Att6$24Att7~And so on
        Dim tua() As String, i As Integer
        ' Text with no tab and a "<ph " within its first 9 characters is a single placeholder; its
        ' inner content is returned with HTML entities decoded.
        i = theTU.IndexOf("<ph ", 0, StringComparison.OrdinalIgnoreCase) + 1
        If theTU.IndexOf(w09) = -1 And i > 0 And i < 10 Then
            theTU = grabPairedTag(theTU, "<ph", 1, 1, True)
            htmlEntitiesToText(theTU)
            Return theTU
        End If
        ' Any other text without a tab is not a unit and yields "".
        If theTU.IndexOf(w09) = -1 Then Return ""

        tua = (theTU & w09x12).Split(cTab)

        ' For MT units, characters 4 and 5 are compared with each engine's visible name among
        ' entries 0 to 14. The "[id=...]" value from its 4th character on becomes the engine name,
        ' or a fixed name when the definition contains freeMTname. If no engine matches, the text
        ' is returned as it is.
        If theTU.IndexOf("MT ") + 1 = 1 Then
            If withHeader Then
                For i = 0 To 14
                    If mtProperties(i).mtVisibleName = wMid(theTU, 4, 2) Then
                        theTU = findIniParam(mtProperties(i).mtDef, "[id=", "]")
                        If freeMTname.Length > 0 And mtProperties(i).mtDef.IndexOf(freeMTname, 0, StringComparison.OrdinalIgnoreCase) > -1 Then theTU = "XXXSolnorix"
                        Return "Machine Translation by " & wMid(theTU, 4, -1)
                    End If
                Next i
                Return theTU
            Else : Return wMid(theTU, 4, -1)
            End If
        End If

        ' Fields 0 to 2 are the date, user and count; fields 7 to 10 are shown as Att1 to Att4, so
        ' tua(7) = "legal" adds " • Att1: legal".
        If tua.Length < 6 Then Return "Malformed Translation Unit!"

        getTUparams = "Date: " & tua(0) & " • User: " & tua(1) & " • Cnt: " & tua(2)
        For i = 7 To 10
            If i < tua.Length AndAlso tua(i).Length > 0 Then getTUparams &= " • Att" & i - 6 & ": " & tua(i)
        Next
        If withHeader Then Return "Translation Memory Unit.  " & getTUparams Else Return getTUparams
    End Function
    ''' <summary>
    ''' Each usable unit gets an 18-character key: 2000 minus its edit count, then 99999999999999
    ''' minus its date, prefixed to the unit. An ascending string sort therefore puts more edits
    ''' first, and the newer date first on equal counts; count 12 gives 1988, which sorts before
    ''' count 5 at 1995.
    ''' </summary>
    Public Sub sortTMresults() 'prepares twenty space delimited numbers in the concordance array
        'number has 3+ digits of # edits (2000-#), 15 digits of date (999999999999999-date) and the TU
        'Only accept the date if count<2000...  there are rare cases where the date is not readable because of extra symbols
        'If count > max, tag count as 2000. 
        Dim i As Integer, j As Integer = 0, k As Integer
        ' Counts the leading units of 19 or more characters; with fewer than two, there is nothing
        ' to order.
        For i = 0 To 19
            If tmTUs(i).Length < 19 Then Exit For 'stop as soon as you find an empty array element, if any...
            j += 1
        Next
        If j < 2 Then Exit Sub
        j -= 1 'zero based!
        ReDim zh(j)
        j = 0
        Dim newDate As Double, txt As String
        For i = 0 To 19
            k = tmTUs(i).IndexOf(w03) 'don't sort nor mess with the translation matches
            ' Only units containing w03 with more than 20 characters after it are keyed; others
            ' leave a Nothing slot that the write-back skips.
            If k > -1 And tmTUs(i).Length > k + 20 Then
                txt = tmTUs(i).Substring(k + 1, 15).Replace("~", "")
                ' The edit count is read from the three characters at offset 3; the date is read
                ' from the 15 characters after w03, with "~" removed.
                k = wIntVal(tmTUs(i).Substring(3, 3)) 'the number of edits... will be marked if >2000
                k = 2000 - k                  '... counts down, so count of 9 > count of 10
                newDate = 99999999999999 - wVal(txt, False)
                zh(j) = k & newDate & tmTUs(i)
                j += 1
            End If
        Next
        Array.Sort(zh)

        j = 0 'write them back
        For i = 0 To zh.Length - 1
            ' Substring(18) strips the key, and the sorted units are written back from slot 0.
            If zh(i) IsNot Nothing AndAlso zh(i).Length > 19 Then tmTUs(j) = zh(i).Substring(18) : j += 1
        Next
    End Sub
    ''' <summary>
    ''' Fills the suggestion grid with TM units, unless onlyMT is set, and then with MT units, and
    ''' opens the popup if anything was added. Nothing happens while the target browser is hidden or
    ''' an automatic mode runs.
    ''' </summary>
    Public Sub showTUsinPopup(onlyMT As Boolean)
        If Not Solnorix.WebBrowserTarget.Visible Or autoMode <> AutoModesEnum.none Then Exit Sub '<-- prevents exiting realtime mode...

        ' thePts is a tab-delimited list of units already shown; the compare ignores case, so a TM
        ' duplicate is not added twice.
        Dim thePts As String = w09, i As Integer, j As Integer = 0 'no duplicate concordances after merge
        If Solnorix.DataGridView2.Visible = False Then Solnorix.DataGridView2.Rows.Clear()

        dgv2RowIdx = Solnorix.getSelectedCellRowIndex(Solnorix.DataGridView2)

        'Don't worry that concordances shown are different from the ones shown in DGV2 via ctrl+alt+k or ctrk+k
        If onlyMT = False Then 'no need to delve into TMs if we just want machine translation
            ' TM units stop at the first entry shorter than 10 characters.
            For i = 0 To 19
                If tmTUs(i).Length < 10 Then Exit For
                If thePts.IndexOf(tmTUs(i) & w09, 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                    addTU2DataGridView2(tmTUs(i), i)
                    thePts &= tmTUs(i) & w09
                    j += 1
                End If
            Next
        End If

        ' MT units are added without the duplicate check; addTU2DataGridView2 merges them into
        ' rows by their prefix.
        For i = 0 To 19
            If mtTUs(i).Length > 0 Then
                addTU2DataGridView2(mtTUs(i), i)
                thePts &= mtTUs(i) & w09
                j += 1
            End If
        Next
        If j > 0 Then
            acListType = 1

            ' i doubles as a flag: it becomes ioKey.END only when the grid was already visible,
            ' and then the drop shadow is redrawn at the end.
            If Solnorix.DataGridView2.Visible Then i = ioKey.END
            showPopup(dgv2RowIdx)
            If Solnorix.DataGridView2.Rows.Count > 0 Then Solnorix.DataGridView2.Rows.Item(0).Selected = True
        End If
        If i = ioKey.END Then Solnorix.dropShadow()
    End Sub

    ''' <summary>
    ''' Normalises the text, removes tags and doubled spaces, and fills srcRawWords. It then removes
    ''' symbols and fills srcWords, adding extra entries for text after apostrophes.
    ''' </summary>
    Public Sub getWordsFromString(ByVal theString As String) 'saves time by scanning words in a string only once.
        Dim i As Integer, j As Integer
        Dim charsListNQ As String
        Dim startCharPtr As Integer

        SimpleQuotesDashesApostrophes(theString)
        'we "simplify" quotes and dashes, because these can vary wildly

        separatePtxTags(theString)
        If theString.IndexOf(lessThan) > -1 Then theString = removePlusToolsTags(theString)
        If theString.IndexOf("&t") > -1 Or theString.IndexOf("&f") > -1 Then theString = removeWFCTags(theString)
        If theString.IndexOf("  ") > -1 Then StripMultipleSpaces(theString)
        ' Raw words still hold punctuation, so e-mail addresses and web addresses are caught here
        ' and queued in gloCandidates(0) as entries built from the word itself.
        srcRawWords = theString.Split(" "c)
        For i = 0 To srcRawWords.Length - 1
            If srcRawWords(i).IndexOf("@") > -1 Then
                gloCandidates(0) &= srcRawWords(i) & w03 & srcRawWords(i) & w07 & srcRawWords(i) & w09 & srcRawWords(i) & w05 & w04
            End If
            If (srcRawWords(i).IndexOf("http://", 0, StringComparison.OrdinalIgnoreCase) > -1 Or srcRawWords(i).IndexOf("https://", 0, StringComparison.OrdinalIgnoreCase) > -1 Or srcRawWords(i).IndexOf("www.", 0, StringComparison.OrdinalIgnoreCase) > -1) Then
                gloCandidates(0) &= srcRawWords(i) & w03 & srcRawWords(i) & w07 & srcRawWords(i) & w09 & srcRawWords(i) & w05 & w04
            End If
        Next

        'Now we remove all these characters that we know are symbols and that don't belong in words.
        charsListNQ = listOfNonLetters
        For i = 0 To charsListNQ.Length - 1
            oneChar = charsListNQ(i)
            ' Apostrophes and hyphens are kept so contractions and hyphenated words stay whole.
            If theString.IndexOf(oneChar) > -1 AndAlso "'-".IndexOf(oneChar) = -1 Then theString = theString.Replace(oneChar, "")
        Next
        ' The padding spaces produce empty trailing entries, which act as free slots for the
        ' apostrophe entries below.
        theString &= "            "
        srcWords = theString.Split(" "c)
        If zh.Length < 10 Then ReDim zh(10)

        ' j ends at the first empty entry, which is the end of the real words.
        For j = 0 To srcWords.Length - 1
            If srcWords(j).Length < 1 Then Exit For
        Next
        startCharPtr = j

        For i = 0 To startCharPtr
            If srcWords(i).IndexOf("'") > -1 Then
                ' For each word containing an apostrophe, the text from the apostrophe on is put
                ' in the next free slot: "l'homme" adds "'homme". This stops when the slots run
                ' out.
                srcWords(j) = wMid(srcWords(i), srcWords(i).IndexOf("'") + 1, -1)
                j += 1
            End If
            If j > srcWords.Length - 1 Then Exit For
        Next
        For j = 0 To srcWords.Length - 1
            If srcWords(j) Is Nothing Then srcWords(j) = ""
        Next
    End Sub
    ''' <summary>
    ''' Clears the cached source and target texts and empties the MT results of channels 0 to 22.
    ''' Active channels also get their timer zeroed, pending submissions exhausted and their status
    ''' set back to 1.
    ''' </summary>
    Public Sub resetMTparams()
        ' The loop uses the shared mtChannel as its counter, so the caller's channel is saved here
        ' and restored at the end.
        Dim i As Integer = mtChannel
        catListOfTMmatches = ""
        newTargetAsSeenInBrowser = "" : targetAsSeenInBrowser = ""
        webBrowserSourceHTML = "" : webSourceAsInBrowser = ""
        docSourceRawNoTagsNoNumbers = "" : docSourceRawWithTags = ""
        docSourceXLIFF = "" : docSourceNoTags = "" : docSourceRaw = ""
        docTargetRaw = "" : docTargetWFC = "" : docTargetXLIFF = ""
        webBrowserTargetHTML = "" : targetSegmentInnerHTML = ""
        catListOfTMmatches = ""
        mtChannel = 0
        Do
            If mtTUs(mtChannel).Length > 0 Then mtTUs(mtChannel) = ""
            If isMTactive(mtChannel) Then
                MTtimer(mtChannel) = 0
                exhaustMTsubmission()
                mtTUs(mtChannel) = ""
                MTstatus(mtChannel) = 0
                If MTstatus(mtChannel) <> -2 Then MTstatus(mtChannel) = 1
            End If
            mtChannel += 1
        Loop Until mtChannel > 22
        mtChannel = i
    End Sub
    ''' <summary>
    ''' Removes the textBlankLine markers from the source and target cells of row i.
    ''' </summary>
    Public Sub restoreCellHeight(i As Integer)
        Dim row As String = Solnorix.ResultsGrid.Rows(i).Cells(iCol.src).Value.ToString
        If row.IndexOf(textBlankLine) > -1 Then row = wReplace(row, textBlankLine, "", 0, 0, 0) : Solnorix.ResultsGrid.Rows(i).Cells(iCol.src).Value = row
        row = Solnorix.ResultsGrid.Rows(i).Cells(iCol.trg).Value.ToString
        If row.IndexOf(textBlankLine) > -1 Then row = wReplace(row, textBlankLine, "", 0, 0, 0) : Solnorix.ResultsGrid.Rows(i).Cells(iCol.trg).Value = row
    End Sub
    ''' <summary>
    ''' Closes the segment being edited. It clears the busy flags, commits the edit through
    ''' afterEditEntry unless Esc closed it, and resets MT state. It then hides the editing browsers
    ''' and grid, merges newly committed TM units into the index, and starts the QA timer.
    ''' </summary>
    Public Sub endTranslation()
        If autoMode = AutoModesEnum.exitCAT Then Exit Sub

        vbBusy = False : isGridKeyDown = False : isGridBusy = False
        blockEvents = False
        If dictationMode Then Solnorix.repairHTMLsegment("")
        ' fnPtr(fileChannel, 0) gives the grid row whose cells are restored.
        restoreCellHeight(fnPtr(fileChannel, 0))
        If segmentIsClosing = 0 Then segmentIsClosing = 1
        ' afterEditEntry may change busformReturn; the check right after it stops the teardown
        ' when the value has become exitCAT.
        busformReturn = 5

        If timedKeyCode <> ioKey.ESC Then afterEditEntry(True)
        If busformReturn = AutoModesEnum.exitCAT Then Exit Sub

        If qaFullIPostIt Then clearPostIt() : closeForm(QAform)
        segmentIsClosing = 0
        resetMTparams()

        suspendDisplay = False : vbBusy = False : isGridKeyDown = False : isGridBusy = False
        ' Events stay blocked while the editing controls are hidden and the handlers are removed.
        blockEvents = True
        Solnorix.makeGridView2Visible(False, True)
        Solnorix.selectCell(False)
        Solnorix.WebBrowserSource.Visible = False
        Solnorix.WebBrowserTarget.Visible = False
        dgvCellEditing = 0
        Solnorix.removeWebBrowserHandlers()
        Solnorix.myScrollCursor.Visible = True
        Solnorix.catShowHideUI()

        Solnorix.setToolStrip()
        translationInProgress = False
        ' updateTMIndex merges index 1 (the units committed) into index 0; index 1 starts empty
        ' again, as after openTMloadIndex, so they are not merged twice.
        If thisTMindex(1).Length > 2 Then updateTMIndex() : thisTMindex(1) = w01 & w01
        updateXlfCounters(dataBlock)
        timerFunctionNumber = TimerFunctions.ver_QAblocks
        Solnorix.Timer1.Start() : timerIsStarted = True

        repaintProgressBar1 = True
        Solnorix.addressBox.Visible = True : Solnorix.addressBox.BringToFront()

        sourceAsSeenInBrowser = ""
        If catShowPreviewCompanion Then closeForm(previewCompanion)
        Solnorix.MaximumSize = New Size(12000, 8000) : Solnorix.MinimumSize = New Size(490, 390)
        Solnorix.updateStatusBar()
        Solnorix.ResultsGrid.Focus() : Solnorix.ActiveControl = Solnorix.ResultsGrid
    End Sub
    ''' <summary>
    ''' Waits briefly, then polls the document body at most twice more. An exception from a document
    ''' that is not ready yet is swallowed, so the wait is always short and bounded.
    ''' </summary>
    Public Sub waitUntilWebbrowserLoaded(thisBrowser As WebBrowser)
        Dim co As Integer = 0
        waitMilliSeconds(1, False) 'essential!
        If osType > 0 Then waitMilliSeconds(1, False)
        Try
            'without waiting, we get a null pointer exception error
            Do While thisBrowser.Document.Body Is Nothing And co < 2
                waitMilliSeconds(1, False) : co += 1
            Loop
        Catch ex As Exception
        End Try
        waitMilliSeconds(1, False)
    End Sub

    ''' <summary>
    ''' Spaces next to button elements become &amp;nbsp; so the browser does not collapse them.
    ''' </summary>
    Public Sub prepSegmentForBrowser(ByRef theText As String)
        If theText.IndexOf(" <button", 0, StringComparison.OrdinalIgnoreCase) > -1 Then theText = wReplace(theText, " <button", "&nbsp;<button", 0, 0, 1)
        If theText.IndexOf("</button> ", 0, StringComparison.OrdinalIgnoreCase) > -1 Then theText = wReplace(theText, "</button> ", "</button>&nbsp;", 0, 0, 1)
    End Sub

    ''' <summary>
    ''' Writes segment HTML into a browser. If the page already has a docTable element, only that
    ''' element is replaced; otherwise, or if the replacement fails, the whole page is rebuilt from
    ''' about:blank.
    ''' </summary>
    Public Sub writeIntoWebBrowser(theText As String, theBrowser As WebBrowser)
        Dim theTable As String = ""
        Dim buildDoc As Boolean = True
        If autoMode <> AutoModesEnum.none Then Exit Sub
        If theText.IndexOf(w160) > -1 Then theText = theText.Replace(w160, "&nbsp;")
        blockEvents = True
        'This function uses the native webbrowser object
        prepSegmentForBrowser(theText)
        Try
            With theBrowser
                Try
                    ' A missing document or element throws or returns Nothing, and in both cases
                    ' the full rebuild is chosen.
                    If theBrowser.Document IsNot Nothing AndAlso theBrowser.Document.GetElementById("docTable") IsNot Nothing Then buildDoc = False
                Catch ex As Exception
                End Try
                ' Text containing docTable carries its own table and replaces the element's outer
                ' HTML; other text becomes its inner HTML.
                If Not buildDoc Then
                    Try
                        If theText.IndexOf("docTable") > -1 Then
                            theTable = grabPairedTag(theText, "<table", 1, 1, False)
                            theBrowser.Document.GetElementById("docTable").OuterHtml = theTable
                        Else
                            theBrowser.Document.GetElementById("docTable").InnerHtml = theText
                        End If
                        Solnorix.myInvokeScript("getCaretXY", False, "") 'This is necessary after the cell selection
                    Catch ex As Exception
                        buildDoc = True
                    End Try
                End If
                ' The load wait is needed before OpenNew and after Write, since the document can
                ' still be missing then.
                If buildDoc Then
                    .Navigate("about:blank")
                    waitUntilWebbrowserLoaded(theBrowser)
                    .Document.OpenNew(False)
                    .Document.Write(theText)
                    waitUntilWebbrowserLoaded(theBrowser)
                    theBrowser.BringToFront()
                    If Solnorix.DataGridView2.Visible Then Solnorix.DataGridView2.BringToFront()
                End If

                ' Handlers are attached once per browser, chosen by name, and the isHandlerTarget
                ' and isHandlerSource flags prevent adding them twice.
                If theBrowser.Name.IndexOf("arget") > -1 And Not isHandlerTarget Then
                    Solnorix.createWebBrowserHandlers(theBrowser)
                    If isDebugger Then .ScriptErrorsSuppressed = False
                End If
                If theBrowser.Name.IndexOf("ource") > -1 And Not isHandlerSource Then
                    Solnorix.createWebBrowserHandlers(theBrowser)
                End If
                blockEvents = False
            End With
        Catch ex As Exception
            debugReport("Error navigating webBrowser", theBrowser.Name)
            blockEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' In parseDoc mode the text holds many segments: it is split on CR/LF with empty lines
    ''' dropped, each line is converted, and w1310 follows every line in the result. strBuild3 is
    ''' shared and rebuilt here.
    ''' </summary>
    Public Function prepareTagsForMT(ByVal theSeg As String) As String 'used immediately before MT, also to protect tags prior to pre-match n-grams
        Dim i As Integer, xSeg() As String
        If autoMode = AutoModesEnum.parseDoc Then 'multiple segments
            xSeg = theSeg.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            theSeg = ""
            strBuild3 = New Text.StringBuilder("")

            For i = 0 To xSeg.Length - 1
                prepTagsForMT(xSeg(i))
                strBuild3.Append(xSeg(i) & w1310)
            Next
            Return strBuild3.ToString
        End If
        prepTagsForMT(theSeg)
        Return theSeg
    End Function
    ''' <summary>
    ''' Replaces each tag between lessThan and moreThan with the engine's placeholder, the "#"
    ''' becoming a digit plus a two-digit counter. Text without tags is unchanged; an engine
    ''' placeholder without "#" has the tags removed instead.
    ''' </summary>
    Public Sub prepTagsForMT(ByRef theSeg As String) 'replace tags with numerical equivalents, send to MT, and then reverse-translate MT back to XLIFF tags
        Dim i As Integer, j As Integer = 1, lt As Integer = theSeg.IndexOf(lessThan) + 1
        Dim tagMT As String, placer As Integer
        If lt = 0 Then Exit Sub
        If mtProperties(mtChannel).mtTagPlaceHolder.IndexOf("#") = -1 Then theSeg = removePlusToolsTags(theSeg) : Exit Sub
        Do
            i = theSeg.IndexOf(moreThan, lt - 1) + 1
            placer = 0
            ' Only tags whose closing bracket lies within 3 characters of the opening one record
            ' spacing: 1 for a space before, 2 for a space after, 3 for both.
            If i > lt And i < lt + 4 Then
                If lt > 1 AndAlso wMid(theSeg, lt - 1, 1) = Chr(32) Then placer = 1
                If lt < theSeg.Length AndAlso wMid(theSeg, i + 1, 1) = Chr(32) Then
                    If placer = 1 Then placer = 3 Else placer = 2
                End If
            End If

            If i > lt Then 'a tag has been found
                ' The digit is '1' plus the spacing code. With placeholder "{#}", the third tag
                ' with a space only before it becomes "{203}".
                tagMT = wReplace(mtProperties(mtChannel).mtTagPlaceHolder, "#", Convert.ToChar(49 + placer) & j.ToString.PadLeft(2, Convert.ToChar(48)), 0, 0, 0)
                theSeg = wMid(theSeg, 1, lt - 1) & w06 & tagMT & w06 & wMid(theSeg, i + 1, -1)
                j += 1
            End If
            lt = theSeg.IndexOf(lessThan, lt + 1) + 1 'look for another
        Loop Until lt = 0
        ' The w06 markers around each placeholder become spaces, and any doubled space is then
        ' reduced to one.
        theSeg = wReplace(theSeg, w06, " ", 0, 0, 0)
        If theSeg.IndexOf("  ") > -1 Then theSeg = wReplace(theSeg, "  ", " ", 0, 0, 0) 'needs this because it no longer strips doubled spaces of tags placeholders were separated by one only space (QTS)
    End Sub
    Public Sub decodeU_encoded(ByRef theSeg As String) 'to decode Google Translation unicode encoded text back to XML tags
        'before, the Google MT received a string of {1}, etc... and returned the result in the form \u003c or \u003e, reversed in this sub to < or >
        theSeg = wReplace(theSeg, "\u003c", "<", 0, 0, 0) : theSeg = wReplace(theSeg, "\u003e", ">", 0, 0, 0)
        Dim i As Integer = theSeg.IndexOf("\u") + 1
        Dim j As Integer
        Do Until i = 0
            j = CInt(wVal("&h" & wMid(theSeg, i + 2, 4), False))
            If j <> 0 Then writeToString(theSeg, i, 6, Convert.ToChar(j).ToString & w05.PadRight(5, CChar(w05)))
            i = theSeg.IndexOf("\u", i + 3) + 1
        Loop
        theSeg = theSeg.Replace(w05, "")
    End Sub

End Module
