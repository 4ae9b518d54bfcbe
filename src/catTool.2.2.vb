' Handles the work done for one segment of a translation editor: highlighting glossary terms in
' the source, gathering translation-memory, aligned-cache and machine-translation results, and
' running quality checks on the finished pair. The routines share module state, chiefly mtChannel,
' MTstatus, mtTUs, tmTUs, the source and target as seen in the browser, tagList, QAreturns and
' qaID. leverageUnit resets each usable MT channel through nextUsableMT, queries the TM sources,
' optionally sends MT requests and shows everything in the popup. runAllQA must fill tagList
' through qaCollectTagsInRun before verifyTags runs; each other check then records findings either
' in qaTotalWarnings or as a tab-separated row in QAreturns.
Partial Public Module catTool

    ''' <summary>
    ''' Builds sourceInBrowserHighlighted from the plain browser source, marking terms from up to
    ''' two glossaries; outside autoMode 0, or when neither glossary index is longer than 4
    ''' characters, the copy is left unmarked.
    ''' </summary>
    Public Sub getAndHighlightSourceTerminology()
        Dim i01 As Integer
        Dim i02 As Integer
        Dim terminologyWasFound As Integer = 0
        If autoMode = 0 And (CatGloIndex(0).Length > 4 Or CatGloIndex(1).Length > 4) Then

            sourceInBrowserHighlighted = sourceAsSeenInBrowser
            i02 = 0
            whichGlo = 0
            ' whichGlo selects the glossary for each pass. In minimal setup only glossary 0 is
            ' used, and only when catMinimalUsesGlo is set. In full setup glossary 0 is skipped
            ' without userUsesGlo1, and the loop stops at glossary 1 without userUsesGlo2.
            Do
                If catMinimalSetup Then
                    If Not catMinimalUsesGlo And whichGlo = 0 Then
                        Exit Do
                    End If
                    If whichGlo = 1 Then Exit Do
                Else
                    If Not userUsesGlo1 And whichGlo = 0 Then whichGlo = 1
                    If Not userUsesGlo2 And whichGlo = 1 Then Exit Do
                End If
                For i01 = 0 To srcWords.Length - 1
                    If srcWords(i01).Length > 0 Then findWordInGlossary(i01)
                Next

                ' Collapses doubled w05 separators in the candidates collected by
                ' findWordInGlossary, so adjacent separators do not give empty items at those
                ' spots when split into zh.
                ReplaceIfFound(gloCandidates(whichGlo), w05 & w05, w05, 0)
                If gloCandidates(whichGlo).Length > 4 Then
                    zh = gloCandidates(whichGlo).Split(w05)
                    i01 = 0
                    addTermsToSourceAndHighlight(terminologyWasFound, i02)
                    If terminologyWasFound > 0 Then
                        ' The colour placeholders left in the highlighted text are turned into
                        ' inline style values, one background per glossary, with the editor's
                        ' foreground colour.
                        ReplaceIfFound(sourceInBrowserHighlighted, "{hColor0}", webSourceTerminology1 & "; color:" & editorHTMLforecolor, 0)
                        ReplaceIfFound(sourceInBrowserHighlighted, "{hColor1}", webSourceTerminology2 & "; color:" & editorHTMLforecolor, 0)
                    End If
                End If
                whichGlo += 1
            Loop While whichGlo < 2
            ' whichGlo is shared state, so it is put back to 0 for other code once both passes are
            ' done.
            whichGlo = 0
        Else
            sourceInBrowserHighlighted = sourceAsSeenInBrowser
        End If
    End Sub

    ''' <summary>
    ''' Ends the pending request on the current channel: when its status is 2 or 4 it waits through
    ''' at most two short pauses for the status to change, then drops the channel's HTTP client and
    ''' marks it idle with status 1.
    ''' </summary>
    Public Sub exhaustMTsubmission()
        Dim o17 As Integer = mtChannel
        Dim i02 As Integer

        If MTstatus(mtChannel) = 2 Or MTstatus(mtChannel) = 4 Then
            i02 = 0
            Do
                MTtimer(mtChannel) = 0
                waitMilliSeconds(1, True)
                If MTstatus(mtChannel) <> 2 And MTstatus(mtChannel) <> 4 Then Exit Do
                i02 += 1
            Loop Until i02 > 1
        End If

        flObject(mtChannel).bHttpClient = Nothing
        MTstatus(mtChannel) = 1
        mtChannel = o17
    End Sub

    ''' <summary>
    ''' Gathers every suggestion for the current segment. It first resets each usable MT channel,
    ''' then queries the local TM, the remote TM and the pretranslated aligned caches, then sends
    ''' live MT requests when the mode allows, and finally shows the results in the popup; mtChannel
    ''' is restored at the end.
    ''' </summary>
    Public Sub leverageUnit()
        Dim o17 As Integer = mtChannel
        Dim i01 As Integer
        Dim i02 As Integer
        Dim iAux2 As Integer
        Dim remoteTMentry As String = ""

        i01 = 0
        cacheTUs = w09
        ' nextUsableMT moves i01 to the next usable channel, so i01 += 1 below is needed to step
        ' past it. A channel with status 4 becomes 2 only when catModels is 0; every other channel
        ' is reset to 1, and its old MT and TM results are cleared.
        While nextUsableMT(i01)
            mtChannel = i01
            If autoMode = 3 Then Exit While
            MTtimer(mtChannel) = 0
            If mtProperties(mtChannel).mtVisibleName Is Nothing Then
                mtProperties(mtChannel).mtVisibleName = ""
            End If
            If mtProperties(mtChannel).mtVisibleName.Length < 1 Then
                getMTparameters()
            End If
            If MTstatus(mtChannel) = 4 And catModels = 0 Then
                MTstatus(mtChannel) = 2
                iAux2 = 1
            Else
                MTstatus(mtChannel) = 1
            End If
            If mtTUs(mtChannel).Length > 0 Then mtTUs(mtChannel) = ""
            If tmTUs(mtChannel).Length > 0 Then tmTUs(mtChannel) = ""
            i01 += 1
        End While
        srcPreppedForMT = ""
        trgPreppedForMT = ""

        If thisTMindex(1) Is Nothing Then
            openTMloadIndex()
        End If
        If (Not catMinimalSetup And userUsesTM) Or (catMinimalSetup And catMinimalUsesTM) Then
            ' mtTUs(22) being non-empty skips both TM lookups.
            If sourceAsSeenInBrowser.Length > 0 And mtTUs(22).Length = 0 Then
                i01 = fileChannel
                ' fileChannel is switched to mtFnnb only while getTMmatches runs and is restored
                ' just after.
                fileChannel = mtFnnb
                resetStringArray(tmTUs, -1, False)
                tmWasQueried = True
                iAux2 = sourceAsSeenInBrowser.IndexOf(lessThan) + 1
                If iAux2 = 0 Then iAux2 = tmTUs(0).IndexOf("&tA;") + 1
                scanTMcache = New String(" ", 10000)
                scanTMidx = 2
                getTMmatches(False)
                ' Reads the three characters from position 4 of the first TM result as a number,
                ' the same field the autoMode 2 branch compares with mtThreshold.
                i02 = CInt(wVal(wMid(tmTUs(0), 4, 3), False))
                fileChannel = i01
            End If
        End If

        If Not catMinimalSetup And catRemoteTMactive Then
            If sourceAsSeenInBrowser.Length > 0 And mtTUs(22).Length = 0 Then
                catRemoteInitialTU = ""
                remoteTMentry = ""
                ' The remote result is only used when longer than 8 characters; w10 is removed and
                ' the rest is split on w13 into zh for highlighting.
                getRemoteTMmatches(remoteTMentry)
                If remoteTMentry.Length > 8 Then
                    remoteTMentry = wReplace(remoteTMentry, w10, "", 0, 0, 0)
                    zh = remoteTMentry.Split(w13)
                    i01 = 0
                    addRemoteTermsToSourceAndHighlight(sourceInBrowserHighlighted)
                    remoteTMwasQueried = True
                End If
            End If
        End If

        If Solnorix.DataGridView2 IsNot Nothing Then Solnorix.DataGridView2.Rows.Clear()

        ' i01 serves as a flag here: 1 means live MT may be requested. It is cleared in autoModes
        ' 1 and 3, in autoMode 2 when the best TM match reaches mtThreshold or pretranslation with
        ' MT is off, in autoMode 0 when MT is disabled for the current setup, and whenever a
        ' target already exists and the query is not manual.
        i01 = 1
        If autoMode = 1 Or autoMode = 3 Then i01 = 0
        If autoMode = 2 Then
            ' A 💯 within the first five characters counts as a 100 match; otherwise the numeric
            ' field is parsed. For example, a field of 087 with mtThreshold 90 leaves i01 at 1.
            i02 = tmTUs(0).IndexOf("💯") + 1
            If i02 > 0 And i02 < 6 Then
                i02 = 100
            Else
                i02 = wIntVal(wMid(tmTUs(0), 4, 3))
            End If
            If Not i02 < mtThreshold Then i01 = 0
            If Not mtIsActive Then i01 = 0
            If Not catPretranslateToolWithMT Then i01 = 0
        End If
        If autoMode = 0 Then
            If catMinimalSetup And Not catMinimalUsesMT Then i01 = 0
            If Not catMinimalSetup And Not catUsesMT Then i01 = 0
        End If
        If docTargetRaw.Length > 1 And Not manualMTquery Then i01 = 0

        mtChannel = 0
        ' Each of the 20 channels with an aligned cache longer than 10 characters is searched; i02
        ' keeps the last channel that gave a result, and firstMTindex is set from the first one
        ' while it still holds 50.
        If isPretranslatedCache Then
            Solnorix.catShowHideUI()
            i02 = -1
            For mtChannel = 0 To 19 Step 1
                oMtChannel = mtChannel
                If makeMTsynchronous Then Exit For
                If cacheAliMT(mtChannel).Length > 10 Then
                    findMatchesInAlignedTM(sourceAsSeenInBrowser)
                    If mtTUs(mtChannel).Length > 4 Then
                        i02 = mtChannel
                        If firstMTindex = 50 Then firstMTindex = mtChannel
                    End If
                    If i02 <> -1 And autoMode <> 0 Then Exit For ' don't ask all "mechanical" MT channels
                    tmWasQueried = True
                End If
            Next
            ' In autoMode 2 a result from an aligned cache is enough, so no live request is sent.
            If autoMode = 2 Then
                If i02 <> -1 Then i01 = 0
                If Not catPretranslateToolWithMT Or Not mtIsActive Then i01 = 0 ' don't actually hit the MT service
            End If
        End If
        ' From here i01 is reused as the channel index for nextUsableMT, starting at 0.
        If i01 = 1 And (targetAsSeenInBrowser.Length < 2 Or manualMTquery) Then
            i01 = 0 ' We don't want to launch upon text selection, but only manually
            While nextUsableMT(i01)
                mtChannel = i01
                i02 = 0
                srcPreppedForMT = prepareTagsForMT(sourceAsSeenInBrowser.Trim())
                trgPreppedForMT = prepareTagsForMT(targetAsSeenInBrowser.Trim())
                MTstatus(mtChannel) = 1
                sendMachineTranslate()
                ' Manual queries block per channel until the answer arrives or the wait ends;
                ' other requests are left to complete later.
                If manualMTquery Then waitForMTgetResult(mtChannel)
                i01 += 1
            End While
        End If
        blockEvents = True
        showTUsinPopup(False)
        blockEvents = False
        mtChannel = o17
    End Sub ' leverageUnit

    ''' <summary>
    ''' Polls the given channel every 250 ms until it returns a result, the user cancels through the
    ''' progress form, or 60 seconds have passed since MTtimer for the channel, read as Unix
    ''' seconds. The channel is then set back to idle.
    ''' </summary>
    Public Sub waitForMTgetResult(thisChannel As Integer)
        Dim i02 As Integer
        Dim i03 As Integer

        mtChannel = thisChannel
        While DateTimeOffset.Now.ToUnixTimeSeconds - MTtimer(mtChannel) < 60
            waitMilliSeconds(250, False)
            ' mtChannel is pinned to thisChannel before and after each poll, so the fetch and the
            ' checks below use it whatever the wait or the fetch did to the shared value.
            mtChannel = thisChannel
            getMachineTranslate()
            mtChannel = thisChannel
            ' A result counts as complete when longer than 2 characters and free of ChrW(&H2006)
            ' followed by two spaces.
            If mtTUs(mtChannel).Length > 2 And mtTUs(mtChannel).IndexOf(ChrW(&H2006) & "  ") = -1 Then Exit While
            If progressBarShown Then
                ' The bar shows i02 + 5 percent; once that passes 100 it shows 99 and i02 restarts
                ' at 0, so for example the 97th poll shows 99 and the next one 6.
                i03 = i02 + 5
                If i03 > 100 Then
                    i03 = 99
                    i02 = 0
                End If
                refreshProgressBar(i03, "")
            End If
            If busformReturn = 2 Then
                closeForm(progressBar)
                progressBarShown = False
                Exit While
            End If
            i02 += 1
        End While
        If progressBarShown Then
            closeForm(progressBar)
            progressBarShown = False
        End If
        MTstatus(mtChannel) = 1
    End Sub ' waitForMTgetResult

    ''' <summary>
    ''' Tells whether the channel definition names one of four AI providers, matched as
    ''' case-insensitive substrings of mtDef.
    ''' </summary>
    Public Function isMTfromAI(
    thisChannel As Integer
    ) As Boolean
        If mtProperties(thisChannel).mtDef.IndexOf("openai.com", 0, StringComparison.OrdinalIgnoreCase) > -1 Then Return True
        If mtProperties(thisChannel).mtDef.IndexOf("anthropic", 0, StringComparison.OrdinalIgnoreCase) > -1 Then Return True
        If mtProperties(thisChannel).mtDef.IndexOf(".x.ai", 0, StringComparison.OrdinalIgnoreCase) > -1 Then Return True
        If mtProperties(thisChannel).mtDef.IndexOf("deepseek", 0, StringComparison.OrdinalIgnoreCase) > -1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Advances iChannel, inclusive, to the next channel among 0–19 that is active and fits
    ''' catModels, and sets mtChannel and oMtChannel to it. It returns False when none remains or
    ''' when MT is turned off for the current setup in autoMode 0; callers loop while True and add 1
    ''' after each hit.
    ''' </summary>
    Public Function nextUsableMT(ByRef iChannel As Integer) As Boolean
        Dim idxStart As Integer
        Dim isActive As Boolean = True

        ' An index past 19 is reset to 0 so the next scan starts over.
        If iChannel > 19 Then
            iChannel = 0
            oMtChannel = 0
            Return False
        End If
        If Not catMinimalSetup And Not catUsesMT Then If autoMode = 0 Then Return False
        If catMinimalSetup And Not catMinimalUsesMT Then If autoMode = 0 Then Return False

        While iChannel < 20
            isActive = isMTactive(iChannel)
            If isActive Then
                ' The model digit is read five characters after the '[' of "[id=" in the channel
                ' definition. A digit 1–6 is filtered by catModels: with 0 only digit 1 passes,
                ' with 1–5 only the matching digit, and with 6 or more all of them.
                idxStart = mtProperties(iChannel).mtDef.IndexOf("[id=") + 1
                If "123456".IndexOf(wMid(mtProperties(iChannel).mtDef, idxStart + 5, 1)) > -1 Then
                    If catModels > 0 And catModels < 6 Then
                        If CStr(catModels).IndexOf(wMid(mtProperties(iChannel).mtDef, idxStart + 5, 1)) = -1 Then isActive = False
                    End If
                    If catModels = 0 Then ' only the basic MT's
                        If "1".IndexOf(wMid(mtProperties(iChannel).mtDef, idxStart + 5, 1)) = -1 Then isActive = False
                    End If
                Else
                    ' A channel without a model digit is usable only while catModels is 0.
                    If catModels > 0 Then isActive = False
                End If
            End If
            If isActive Then Exit While
            iChannel += 1
            isActive = False
        End While
        If iChannel < 20 And isActive Then
            mtChannel = iChannel
            oMtChannel = iChannel
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds the alignment-file path for the current MT channel: ".ptxlf" is removed, the name is
    ''' cut before ".docx" or else before its last dot, then "_", the channel's visible name and
    ''' ".ali" are added and the result is moved into applicationDir. For example
    ''' "D:\work\report.docx" with channel name MyMT gives applicationDir &amp; "report_MyMT.ali".
    ''' </summary>
    Public Function makeAliFileName(
    theFileName As String
    ) As String
        Dim i01 As Integer

        If theFileName Is Nothing Then Return ""
        If theFileName.Length < 2 Then Return ""
        ReplaceIfFound(theFileName, ".ptxlf", "", 1)
        ' ".docx" is searched first without regard to case, so it wins over a later dot; with no
        ' dot at all the whole name is kept.
        i01 = theFileName.IndexOf(".docx", 0, StringComparison.OrdinalIgnoreCase) + 1
        If i01 = 0 Then i01 = theFileName.LastIndexOf(".") + 1
        If i01 = 0 Then i01 = theFileName.Length + 1
        theFileName = wMid(theFileName, 1, i01 - 1) & "_" & mtProperties(mtChannel).mtVisibleName & ".ali"
        i01 = theFileName.LastIndexOf(folderSeparator) + 1
        If i01 > 0 Then theFileName = applicationDir & wMid(theFileName, i01 + 1, -1)
        Return theFileName
    End Function

    ''' <summary>
    ''' Turns numbered tags into placeholders built from the letter 64 + n, so tag 3 becomes
    ''' "&amp;tC;", after replacing &amp;nbsp; with w160. Text without any "1" is returned at once
    ''' because it cannot hold tag 1.
    ''' </summary>
    Public Function convertXLIFFtagsToWFC(
    theSeg As String
    ) As String
        Dim thisTag As Integer
        Dim i02 As Integer = 0

        If theSeg.IndexOf("&nbsp;") > -1 Then theSeg = wReplace(theSeg, "&nbsp;", w160, 0, 0, 0)
        If theSeg.IndexOf("1") = -1 Then Return theSeg
        For thisTag = 1 To 99
            If theSeg.IndexOf(lessThan & CStr(thisTag) & moreThan) > -1 Then
                theSeg = wReplace(theSeg, lessThan & CStr(thisTag) & moreThan, "&t" & Convert.ToChar(64 + thisTag).ToString & ";", 0, 0, 0)
            Else
                ' Missing numbers are counted in total rather than in a row: with tags 1, 2 and 5
                ' the misses at 3, 4 and 6 end the loop after tag 5 is converted.
                i02 += 1
                If i02 > 2 Then Exit For
            End If
        Next
        Return theSeg
    End Function

    ''' <summary>
    ''' Reverses convertXLIFFtagsToWFC, searching case-insensitively; it stops at the first missing
    ''' number, so tags must run unbroken from 1, and text shorter than 2 characters is returned as
    ''' is.
    ''' </summary>
    Public Function convertWFCtagsToXLIFF(
    theSeg As String
    ) As String
        Dim thisTag As Integer

        For thisTag = 1 To 99
            If theSeg.Length < 2 Then Exit For
            If theSeg.IndexOf("&t" & Convert.ToChar(64 + thisTag).ToString & ";", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                theSeg = wReplace(theSeg, "&t" & Convert.ToChar(64 + thisTag).ToString & ";", lessThan & CStr(thisTag) & moreThan, 0, 0, 1)
            Else
                Exit For ' All other tags in this range have already been replaced.
            End If
        Next
        Return theSeg
    End Function

    ''' <summary>
    ''' Wraps each lessThan in an opening red font tag and each moreThan in a closing one, so the
    ''' tags show in red as HTML.
    ''' </summary>
    Public Function paintTagsInRed(
    theSeg As String
    ) As String
        theSeg = wReplace(theSeg, lessThan, "<font color=red>" & lessThan, 0, 0, 0)
        theSeg = wReplace(theSeg, moreThan, moreThan & "</font>", 0, 0, 0)
        Return theSeg
    End Function

    ''' <summary>
    ''' Records the source tags in column 1 of tagList, from row 1 up to row 297. A tag is kept only
    ''' when the closing moreThan lies 1 to 4 characters after the opener, so it is 2 to 5
    ''' characters long; the row index advances even when the tag is not kept.
    ''' </summary>
    Public Sub qaCollectTagsInRun()
        Dim idxT As Integer
        Dim scanEndTag As Integer

        idxT = 1
        scanEndTag = sourceAsSeenInBrowser.IndexOf(lessThan) + 1
        Do While scanEndTag > 0 And idxT < 298
            Dim idxNextTag As Integer
            idxNextTag = sourceAsSeenInBrowser.IndexOf(moreThan, scanEndTag - 1) + 1
            If idxNextTag > scanEndTag And idxNextTag < scanEndTag + 5 Then
                tagList(idxT, 1) = wMid(sourceAsSeenInBrowser, scanEndTag, idxNextTag - scanEndTag + 1)
            End If
            idxT += 1
            scanEndTag = sourceAsSeenInBrowser.IndexOf(lessThan, scanEndTag + 2 - 1) + 1
        Loop
        ' Two empty rows end the list, where verifyTags stops reading.
        tagList(idxT, 1) = ""
        tagList(idxT + 1, 1) = ""
    End Sub

    ''' <summary>
    ''' Reports whether the two segments end with different punctuation. The last character is taken
    ''' after skipping digits, tags, brackets, spaces, quotes, dashes and apostrophes, and anything
    ''' outside ".,;:!?" is folded to w05, so "Done." against "Fertig" differs while two
    ''' unpunctuated endings match.
    ''' </summary>
    Public Function verifyPunctuation(
    sourceSeg As String,
    targetSeg As String,
    warnIfBad As Boolean
    ) As Boolean
        Dim srcPunct As String
        Dim trgPunct As String
        Dim iAux01 As Integer
        Dim errMsg As String

        If Not qaVerifyPunctuation And Not catMinimalSetup Then Return False
        ' A target more than four times longer than the source is not checked.
        If sourceSeg.Length / targetSeg.Length < 0.25 Then Return False
        iAux01 = lastLetterInSegment(sourceSeg)
        srcPunct = wMid(sourceSeg, iAux01, 1)
        iAux01 = lastLetterInSegment(targetSeg)
        trgPunct = wMid(targetSeg, iAux01, 1)
        If ".,;:!?".IndexOf(srcPunct) = -1 Then srcPunct = w05
        If ".,;:!?".IndexOf(trgPunct) = -1 Then trgPunct = w05
        If srcPunct <> trgPunct Then
            errMsg = "Diff. ending punctuation"
            ' With warnIfBad the message is added once to qaTotalWarnings; otherwise a row of
            ' segment ID, category, message, source and target, joined by w09, is stored at qaID.
            If warnIfBad Then
                If qaTotalWarnings.IndexOf(errMsg) = -1 Then qaTotalWarnings &= errMsg & w1310
            Else
                QAreturns(qaID) = currentSegmentID & w09 & "End punctuation" & w09 & errMsg & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
                qaID += 1
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first character that is not a digit, space, tag bracket
    ''' or entry in listOfNonLetters; "12 Hello" gives 4. When every character is skipped it returns
    ''' 1.
    ''' </summary>
    Public Function firstLetterInSegment(
    theSeg As String
    ) As Integer
        Dim iStart As Integer

        iStart = 1
        Do While ("0123456789 " & lessThan & moreThan & listOfNonLetters).IndexOf(wMid(theSeg, iStart, 1)) > -1
            iStart += 1
            If iStart > theSeg.Length Then Exit Do
        Loop
        If iStart > theSeg.Length Then iStart = 1
        Return iStart
    End Function

    ''' <summary>
    ''' Scans backwards to the last character outside the skip set and returns its 1-based position,
    ''' or 1 when the whole segment is skipped.
    ''' </summary>
    Public Function lastLetterInSegment(
    theSeg As String
    ) As Integer
        Dim iStart As Integer

        iStart = theSeg.Length
        Do While ("0123456789" & lessThan & moreThan & "()<>{} " & listOfQuotes & listOfDashes & listOfApostrophes).IndexOf(wMid(theSeg, iStart, 1)) > -1
            iStart -= 1
            If iStart < 1 Then Exit Do
        Loop
        If iStart < 1 Then iStart = 1
        Return iStart
    End Function

    ''' <summary>
    ''' Compares the case of the first letters of source and target and records a mismatch the same
    ''' way verifyPunctuation does; the return value is False in every case.
    ''' </summary>
    Public Function verifyFirstLetter(
    sourceSeg As String,
    targetSeg As String,
    warnIfBad As Boolean
    ) As Boolean
        Dim idxS As Integer
        Dim idxT As Integer
        Dim errMsg As String
        Dim sUpper As Boolean
        Dim tUpper As Boolean

        If Not qaVerifyFirstLetter And Not catMinimalSetup Then Return False
        If sourceSeg.Length / targetSeg.Length < 0.25 Then Return False
        idxS = firstLetterInSegment(sourceSeg)
        idxT = firstLetterInSegment(targetSeg)
        If idxS < 1 Or idxT < 1 Then Return False

        ' Char.IsUpper is False for any non-letter, so a segment that begins with a symbol counts
        ' as lower case.
        sUpper = Char.IsUpper(sourceSeg(idxS - 1))
        tUpper = Char.IsUpper(targetSeg(idxT - 1))
        If sUpper <> tUpper Then
            errMsg = "First-letter case diff."
            If warnIfBad Then
                If qaTotalWarnings.IndexOf(errMsg) = -1 Then qaTotalWarnings &= errMsg & w1310
            Else
                QAreturns(qaID) = currentSegmentID & w09 & "1st-letter case" & w09 & errMsg & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
                qaID += 1
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Runs the enabled checks on the current browser pair; all of them share the QAreturns rows
    ''' and qaID.
    ''' </summary>
    Public Sub runAllQA(
    warnIfBad As Boolean
    )
        Dim tallyOfBlanks As Integer = 0
        Dim ii01 As Integer
        Dim catWithoutTeeth As Boolean

        ' Backup check for this one where the routine was not called from caller but from a late event
        If qaID > 4980 Then Exit Sub
        If QAreturns Is Nothing Then ReDim QAreturns(5000)
        ' In autoModes 7 and 0 the leading entries are emptied; the loop stops at the first
        ' unassigned entry or after three entries have been cleared.
        If autoMode = 7 Or autoMode = 0 Then
            For ii01 = 0 To QAreturns.Length - 2
                If QAreturns(ii01) Is Nothing Then
                    tallyOfBlanks += 1
                    If tallyOfBlanks > 2 Then Exit For
                    Exit For
                End If
                If QAreturns(ii01).Length > 0 Then
                    QAreturns(ii01) = ""
                    tallyOfBlanks += 1
                    If tallyOfBlanks > 2 Then Exit For
                End If
            Next
        End If ' when running through a batch of segment, avoid having to reinitialize each time
        ' Passed as warnIfBad to the later checks: in full setup with warnIfBad they only add to
        ' qaTotalWarnings, while in minimal setup they always write QAreturns rows.
        catWithoutTeeth = warnIfBad And Not catMinimalSetup

        If targetAsSeenInBrowser Is Nothing Then targetAsSeenInBrowser = "" : Exit Sub
        If sourceAsSeenInBrowser Is Nothing Then sourceAsSeenInBrowser = "" : Exit Sub
        If targetAsSeenInBrowser.IndexOf("<input", 0, StringComparison.OrdinalIgnoreCase) > -1 Then targetAsSeenInBrowser = tagXLIFFSegment_To_Display(targetAsSeenInBrowser, 100, 0, False)
        If targetAsSeenInBrowser.Length < 2 Then Exit Sub
        If sourceAsSeenInBrowser.Length < 2 Then Exit Sub

        qaReportedPlaceables = "&nbsp;"
        ' tagList must be filled from the source before verifyTags compares it with the target.
        qaCollectTagsInRun()
        verifyTags(True)
        If qaOnlyTags Then Exit Sub

        verifyPlaceables(sourceAsSeenInBrowser, targetAsSeenInBrowser, catWithoutTeeth)
        verifyPunctuation(sourceAsSeenInBrowser, targetAsSeenInBrowser, catWithoutTeeth)
        verifyFirstLetter(sourceAsSeenInBrowser, targetAsSeenInBrowser, catWithoutTeeth)
        verifyLengths(sourceAsSeenInBrowser, targetAsSeenInBrowser, catWithoutTeeth)
        verifyProperNames(sourceAsSeenInBrowser, targetAsSeenInBrowser, catWithoutTeeth)
        verifyTerminology(sourceAsSeenInBrowser, targetAsSeenInBrowser, catWithoutTeeth)
    End Sub

    ''' <summary>
    ''' Reports a tag error when a source tag is missing from the target, when the target holds a
    ''' tag not taken from the source, or when the target has tags and the source none. Entries
    ''' whose column 0 mentions "noBreak" are ignored.
    ''' </summary>
    Public Function verifyTags(
    warnIfBad As Boolean
    ) As Boolean
        Dim ptagList As String
        Dim idx1 As Integer
        Dim idx2 As Integer
        Dim errMsg As String
        Dim errorIsNew As Boolean = False

        If Not qaVerifyTags And Not catMinimalSetup Then Return False
        ' oldQAtarget must be set; otherwise no tag check is done.
        If oldQAtarget Is Nothing Then Return False
        ptagList = targetAsSeenInBrowser
        errorIsNew = False
        For idx1 = 1 To 99
            If tagList(idx1, 1).Length > 1 Then
                If ptagList.IndexOf(tagList(idx1, 1)) > -1 Then
                    ' Each matched tag is blanked with spaces of the same length, so it cannot
                    ' match twice and the positions of the other tags stay put.
                    ptagList = wReplace(ptagList, tagList(idx1, 1), New String(" ", tagList(idx1, 1).Length), 0, 1, 0)
                Else
                    If tagList(idx1, 0).IndexOf("noBreak") = -1 Then errorIsNew = True
                End If
            Else
                Exit For
            End If
            If ptagList Is Nothing Then
                ptagList = ""
                Exit For
            End If
        Next
        idx1 = ptagList.IndexOf(lessThan) + 1
        Do While idx1 > 0
            ' A leftover tag's two characters after lessThan are read as its number and looked up
            ' 100 rows further down, so a leftover "<7>" checks tagList(107, 0).
            idx2 = wIntVal(wMid(ptagList, idx1 + 1, 2)) + 100
            If tagList(idx2, 0) Is Nothing Then tagList(idx2, 0) = ""
            If tagList(idx2, 0).Length = 0 Then
                Dim iTag As String = Solnorix.getDgv2Tag(fnPtr(fileChannel, 0), 0)
                getXlfTU(iTag, 0)
                iTag = tagXLIFFSegment_To_Display(tuFields(tuTargetIdx), 100, 1, False)
                If tagList(idx2, 0) Is Nothing Then tagList(idx2, 0) = ""
            End If
            If tagList(idx2, 0).Length > 0 And tagList(idx2, 0).IndexOf("noBreak") = -1 Then
                errorIsNew = True
                Exit Do
            End If
            idx1 = ptagList.IndexOf(lessThan, idx1 + 2 - 1) + 1
        Loop
        If targetAsSeenInBrowser.IndexOf(lessThan) > -1 Then
            If sourceAsSeenInBrowser.IndexOf(lessThan) = -1 Then errorIsNew = True
        End If
        If errorIsNew Then
            errMsg = "Tag error in segment"
            If qaTotalWarnings.IndexOf(errMsg) = -1 Then qaTotalWarnings &= errMsg & w1310
            ' The message always goes to qaTotalWarnings; a QAreturns row is added only with
            ' warnIfBad.
            If warnIfBad Then
                QAreturns(qaID) = currentSegmentID & w09 & "Tag error" & w09 & errMsg & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
                qaID += 1
            End If
        End If
        Return errorIsNew
    End Function

    ''' <summary>
    ''' Flags a source/target length mismatch, with the result held in the function name. Sources
    ''' under 2 characters are never flagged, and an empty target is flagged only in autoMode 6.
    ''' </summary>
    Public Function verifyLengths(
    sourceSeg As String,
    targetSeg As String,
    warnIfBad As Boolean
    ) As Boolean
        Dim srcLth As Integer
        Dim trgLth As Integer
        Dim errMsg As String

        If Not qaVerifyLengths And Not catMinimalSetup Then Return False
        srcLth = sourceSeg.Length
        trgLth = targetSeg.Length
        If srcLth < 2 Then Return False
        If trgLth < 2 Then
            If autoMode = 6 Then
                verifyLengths = True
            Else
                Return False
            End If
        End If
        ' Only sources longer than 16 characters that contain a space are tested against a
        ' target/source ratio outside 0.5–2.0; 20 against 8 characters gives 0.4. Outside autoMode
        ' 6 such a ratio returns False here, so the flag below is raised only in autoMode 6.
        If srcLth > 16 Then
            If Not autoMode = 6 Then
                If trgLth / srcLth < 0.5 Or trgLth / srcLth > 2.0 Then Return False
            End If
            If sourceSeg.IndexOf(" ") > -1 And (trgLth / srcLth < 0.5 Or trgLth / srcLth > 2.0) Then verifyLengths = True
        End If

        If verifyLengths Then
            errMsg = "Source/target length"
            If warnIfBad Then
                If qaTotalWarnings.IndexOf(errMsg) = -1 Then qaTotalWarnings &= errMsg & w1310
            Else
                QAreturns(qaID) = currentSegmentID & w09 & "Src/trg length" & w09 & errMsg & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
                qaID += 1
            End If
            verifyLengths = True
        Else
            verifyLengths = False
        End If
    End Function

End Module
