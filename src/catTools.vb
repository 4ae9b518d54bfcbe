' Routines for a translation editor's current segment: glossary highlighting of the source,
' machine-translation (MT) channel handling across channels 0–19, translation-memory and
' aligned-cache lookups, conversion between numbered tags and &tX; codes, and QA checks on a
' source/target pair. Everything works through module-level state shared with other code, chiefly
' mtChannel, MTstatus, mtTUs, sourceAsSeenInBrowser, targetAsSeenInBrowser, tagList, QAreturns
' with its cursor qaID, and qaTotalWarnings. leverageUnit resets the channels, queries the stores,
' sends MT and then fills the popup, and it restores mtChannel on exit. runAllQA must call
' qaCollectTagsInRun before verifyTags, because verifyTags reads the source tags that the first
' call stores in tagList column 1.
Partial Public Module catTool

    ''' <summary>
    ''' Makes sourceInBrowserHighlighted from the plain source by running glossary 0 and then
    ''' glossary 1. For each glossary, findWordInGlossary is called once per non-empty source word
    ''' to fill gloCandidates(whichGlo), and addTermsToSourceAndHighlight then marks up the copy.
    ''' </summary>
    Public Sub getAndHighlightSourceTerminology()

        Dim y As Integer, highlightCount As Integer = 0
        Dim j As Integer

        ' Highlighting runs only when autoMode is 0 and at least one glossary index is longer than
        ' 4 characters. In any other case the highlighted copy is just the plain source.
        If ((autoMode = 0) And (CatGloIndex(0).Length > 4 Or CatGloIndex(1).Length > 4)) Then
            ' Starting from the plain source means markup from an earlier call is never stacked on
            ' top.
            sourceInBrowserHighlighted = sourceAsSeenInBrowser
            j = 0
            whichGlo = 0
            Do
                ' In minimal setup only glossary 0 is used, and only when catMinimalUsesGlo is
                ' set. In a full setup an unused glossary 0 is skipped by moving straight to
                ' glossary 1, and an unused glossary 1 ends the pass.
                If (catMinimalSetup = True) Then
                    If ((catMinimalUsesGlo = False) And (whichGlo = 0)) Then Exit Do
                    If whichGlo = 1 Then Exit Do
                Else
                    If ((userUsesGlo1 = False) And (whichGlo = 0)) Then
                        whichGlo = 1
                    End If
                    If ((userUsesGlo2 = False) And (whichGlo = 1)) Then
                        Exit Do
                    End If
                End If

                For y = 0 To srcWords.Length - 1
                    If srcWords(y).Length > 0 Then
                        findWordInGlossary(y)
                    End If
                Next

                ' The candidate list is normalised on w05 and split on w05 into the shared zh
                ' array. addTermsToSourceAndHighlight reads zh and carries highlightCount and j
                ' forward across both glossaries.
                ReplaceIfFound(gloCandidates(whichGlo), w05 & w05, w05, 0)
                If gloCandidates(whichGlo).Length > 4 Then
                    zh = gloCandidates(whichGlo).Split(CChar(w05))
                    y = 0
                    addTermsToSourceAndHighlight(highlightCount, j)
                    ' Once anything has been highlighted, both colour placeholders are swapped for
                    ' their style strings, so no placeholder is left in the markup.
                    If highlightCount > 0 Then
                        ReplaceIfFound(sourceInBrowserHighlighted, "{hColor0}", webSourceTerminology1 & "; color:" & editorHTMLforecolor, 0)
                        ReplaceIfFound(sourceInBrowserHighlighted, "{hColor1}", webSourceTerminology2 & "; color:" & editorHTMLforecolor, 0)
                    End If
                End If

                whichGlo = whichGlo + 1
            Loop Until whichGlo > 1
            ' whichGlo is shared state, so it is left at 0 after the loop.
            whichGlo = 0

        Else
            sourceInBrowserHighlighted = sourceAsSeenInBrowser
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' If the current channel is in status 2 or 4, its timer is zeroed and the code waits briefly,
    ''' at most twice, for the status to change. After that the HTTP client is dropped and the
    ''' channel is set to status 1, whatever the outcome of the wait.
    ''' </summary>
    Public Sub exhaustMTsubmission()

        Dim thisOne As Integer
        Dim j As Integer

        thisOne = mtChannel
        If (MTstatus(mtChannel) = 2) Or (MTstatus(mtChannel) = 4) Then
            j = 0
            Do
                MTtimer(mtChannel) = 0
                waitMilliSeconds(1, True)
                If (MTstatus(mtChannel) <> 2) And (MTstatus(mtChannel) <> 4) Then Exit Do
                j = j + 1
            Loop Until j > 1
        End If
        flObject(mtChannel).bHttpClient = Nothing
        MTstatus(mtChannel) = 1
        mtChannel = thisOne
    End Sub

    ''' <summary>
    ''' Gathers every suggestion for the current source segment. Usable MT channels are reset first,
    ''' then local TM, remote TM and the pretranslated aligned cache are queried, live MT is sent if
    ''' it is still wanted, and the results go into the popup.
    ''' </summary>
    Public Sub leverageUnit()

        Dim timestamp As String = ""
        Dim i, w, y, mtUsageCounter As Integer
        Dim saveMT As Integer = mtChannel

        cacheTUs = w09
        i = 0
        ' nextUsableMT moves i forward to the next usable channel, and the i + 1 step then moves
        ' past it. Each usable channel gets a cleared timer and cleared result slots. Status 4
        ' becomes 2 only when catModels is 0; every other status becomes 1.
        While nextUsableMT(i)
            mtChannel = i
            If autoMode = 3 Then Exit While
            MTtimer(mtChannel) = 0

            If mtProperties(mtChannel).mtVisibleName Is Nothing Then mtProperties(mtChannel).mtVisibleName = ""
            If mtProperties(mtChannel).mtVisibleName.Length < 1 Then
                ' If a channel has no visible name, its parameters are loaded first.
                getMTparameters()
            End If
            If (MTstatus(mtChannel) = 4) And (catModels = 0) Then
                MTstatus(mtChannel) = 2
                mtUsageCounter = 1
            Else
                MTstatus(mtChannel) = 1
            End If
            If mtTUs(mtChannel).Length > 0 Then mtTUs(mtChannel) = ""
            If tmTUs(mtChannel).Length > 0 Then tmTUs(mtChannel) = ""

            i = i + 1
        End While

        srcPreppedForMT = ""
        trgPreppedForMT = ""
        If thisTMindex(1) Is Nothing Then openTMloadIndex()
        If ((catMinimalSetup = False) And (userUsesTM = True)) Or (catMinimalSetup And (catMinimalUsesTM = True)) Then
            ' Lookups need a non-empty source and an empty mtTUs(22), a slot above the 0–19
            ' channel range.
            If (sourceAsSeenInBrowser.Length > 0) And (mtTUs(22).Length = 0) Then
                ' fileChannel is switched to mtFnnb only for the TM query and is put back
                ' afterwards.
                w = fileChannel
                fileChannel = mtFnnb
                resetStringArray(tmTUs, -1, False)
                tmWasQueried = True
                mtUsageCounter = sourceAsSeenInBrowser.IndexOf(lessThan) + 1
                If mtUsageCounter = 0 Then mtUsageCounter = tmTUs(0).IndexOf("&tA;") + 1
                ' A 10000-space scan buffer and scan index 2 are set before getTMmatches runs.
                scanTMcache = New String(" "c, 10000)
                scanTMidx = 2
                getTMmatches(False)

                y = CInt(wVal(wMid(tmTUs(0), 4, 3), False))
                fileChannel = w
            End If
        End If

        If (catMinimalSetup = False) And (catRemoteTMactive = True) Then
            If (sourceAsSeenInBrowser.Length > 0) And (mtTUs(22).Length = 0) Then
                catRemoteInitialTU = ""
                timestamp = ""
                getRemoteTMmatches(timestamp)
                ' Only a remote reply longer than 8 characters is used. It is stripped of w10 and
                ' split on w13 into zh before the remote terms are highlighted.
                If timestamp.Length > 8 Then
                    timestamp = wReplace(timestamp, w10, "", 0, 0, 0)
                    zh = timestamp.Split(CChar(w13))
                    w = 0
                    addRemoteTermsToSourceAndHighlight(sourceInBrowserHighlighted)
                    remoteTMwasQueried = True
                End If
            End If
        End If
        If Solnorix.DataGridView2 IsNot Nothing Then Solnorix.DataGridView2.Rows.Clear()
        ' i works as a flag, where 1 means live MT is still wanted. Auto modes 1 and 3 never send
        ' live MT.
        i = 1
        If (autoMode = 1) Or (autoMode = 3) Then i = 0
        If autoMode = 2 Then
            ' In pretranslation mode the TM score is taken as 100 when "💯" appears within the
            ' first five characters of tmTUs(0). Otherwise it is read from characters 4–6. For
            ' example, a read of 87 against an mtThreshold of 85 gives 87 ≥ 85, so i becomes 0 and
            ' MT is skipped.
            mtUsageCounter = tmTUs(0).IndexOf("💯") + 1
            If (mtUsageCounter > 0) And (mtUsageCounter < 6) Then
                mtUsageCounter = 100
            Else
                mtUsageCounter = wIntVal(wMid(tmTUs(0), 4, 3))
            End If
            If mtUsageCounter >= mtThreshold Then i = 0
            If mtIsActive = False Then i = 0
            If catPretranslateToolWithMT = False Then i = 0
        End If
        If autoMode = 0 Then
            If catMinimalSetup And (catMinimalUsesMT = False) Then i = 0
            If (catMinimalSetup = False) And (catUsesMT = False) Then i = 0
        End If
        ' A target that already has more than one character blocks MT, unless the user asked for
        ' it manually.
        If (docTargetRaw.Length > 1) And (manualMTquery = False) Then i = 0

        mtChannel = 0
        ' The aligned cache is tried on every channel from 0 to 19 that holds cached data longer
        ' than 10 characters. w keeps the last channel whose result is longer than 4 characters,
        ' and firstMTindex is set the first time a hit is found while it still holds 50. In any
        ' auto mode the scan stops at the first hit.
        If isPretranslatedCache = True Then
            Solnorix.catShowHideUI()
            w = -1
            mtChannel = 0

            Do
                oMtChannel = mtChannel
                If makeMTsynchronous Then Exit Do
                If cacheAliMT(mtChannel).Length > 10 Then
                    findMatchesInAlignedTM(sourceAsSeenInBrowser)
                    If mtTUs(mtChannel).Length > 4 Then
                        w = mtChannel
                        If firstMTindex = 50 Then firstMTindex = mtChannel
                    End If
                    If (w <> -1) And (autoMode <> 0) Then Exit Do
                    tmWasQueried = True
                End If
                mtChannel = mtChannel + 1
            Loop Until mtChannel > 19
            ' In pretranslation mode a cache hit, or MT being turned off, cancels live MT.
            If (autoMode = 2) And ((w <> -1) Or (catPretranslateToolWithMT = False) Or (mtIsActive = False)) Then i = 0
        End If

        ' Each usable channel gets its source and target prepared for MT, is set to status 1 and
        ' is sent. With a manual query, each channel is also waited on in turn before the next one
        ' is sent.
        If (i = 1) And ((targetAsSeenInBrowser.Length < 2) Or (manualMTquery)) Then

            i = 0
            While nextUsableMT(i)
                mtChannel = i
                w = 0
                srcPreppedForMT = prepareTagsForMT(sourceAsSeenInBrowser.Trim)
                trgPreppedForMT = prepareTagsForMT(targetAsSeenInBrowser.Trim)
                MTstatus(mtChannel) = 1
                sendMachineTranslate()
                If manualMTquery Then
                    waitForMTgetResult(mtChannel)
                End If
                i = i + 1
            End While
        End If

        blockEvents = True
        showTUsinPopup(False)
        blockEvents = False
        ' The loops above overwrite the shared mtChannel, so the value from entry is restored
        ' here.
        mtChannel = saveMT

    End Sub

    ''' <summary>
    ''' Polls every 250 ms until 60 seconds have passed since MTtimer(thisChannel), read as Unix
    ''' seconds. A timer of 0 means the loop body never runs. mtChannel is set again around
    ''' getMachineTranslate so that the check below reads the requested channel.
    ''' </summary>
    Public Sub waitForMTgetResult(thisChannel As Integer)

        Dim t, w As Integer
        mtChannel = thisChannel
        While DateTimeOffset.Now.ToUnixTimeSeconds() - MTtimer(mtChannel) < 60
            waitMilliSeconds(250, False)
            mtChannel = thisChannel
            getMachineTranslate()
            mtChannel = thisChannel

            ' Waiting stops once the result is longer than 2 characters and no longer contains the
            ' ChrW(&H2006) marker followed by two spaces.
            If (mtTUs(mtChannel).Length > 2) And (mtTUs(mtChannel).IndexOf(ChrW(&H2006) & "  ") = -1) Then Exit While
            If progressBarShown Then
                ' The progress bar shows t + 5. When that passes 100, 99 is shown and t starts
                ' again. For example, t = 96 gives 101, so 99 is shown, and on the next pass the
                ' bar shows 6.
                w = t + 5
                If w > 100 Then
                    w = 99
                    t = 0
                End If
                refreshProgressBar(w, "")
            End If
            ' busformReturn 2 closes the progress bar and stops the wait.
            If busformReturn = 2 Then
                closeForm(progressBar)
                progressBarShown = False
                Exit While
            End If
            t = t + 1
        End While
        If progressBarShown Then
            closeForm(progressBar)
            progressBarShown = False
        End If

        ' The channel is set back to status 1 whether a result arrived or not.
        MTstatus(mtChannel) = 1
    End Sub

    ''' <summary>
    ''' Does a case-insensitive substring test of the channel's mtDef against four fixed provider
    ''' markers and returns True on the first match. mtDef must not be Nothing.
    ''' </summary>
    Public Function isMTfromAI(thisChannel As Integer) As Boolean

        If mtProperties(thisChannel).mtDef.IndexOf("openai.com", StringComparison.OrdinalIgnoreCase) > -1 Then
            Return True
        ElseIf mtProperties(thisChannel).mtDef.IndexOf("anthropic", StringComparison.OrdinalIgnoreCase) > -1 Then
            Return True
        ElseIf mtProperties(thisChannel).mtDef.IndexOf(".x.ai", StringComparison.OrdinalIgnoreCase) > -1 Then
            Return True
        ElseIf mtProperties(thisChannel).mtDef.IndexOf("deepseek", StringComparison.OrdinalIgnoreCase) > -1 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Searches upward from iChannel for an active channel that passes the model filter. On success
    ''' it writes that index to iChannel, mtChannel and oMtChannel. Callers must add 1 to iChannel
    ''' after a True result, or the same channel comes back again.
    ''' </summary>
    Public Function nextUsableMT(ByRef iChannel As Integer) As Boolean

        Dim ableToUseMT As Boolean = True

        Dim mtMod As Integer
        ' Past channel 19 the search wraps: iChannel and oMtChannel go to 0 and False is returned,
        ' which ends a caller's loop.
        If iChannel > 19 Then
            iChannel = 0
            oMtChannel = 0
            Return False
        End If
        ' If MT is turned off for the current setup, False is returned in autoMode 0 and iChannel
        ' is left unchanged.
        If ((catMinimalSetup = False) And (catUsesMT = False)) Or ((catMinimalSetup = True) And (catMinimalUsesMT = False)) Then
            If autoMode = 0 Then
                Return False
            End If
        End If
        While iChannel < 20

            ableToUseMT = isMTactive(iChannel)

            If ableToUseMT Then
                ' The model digit is the second character after "[id=". For example, with "[id="
                ' at position 1, the character at position 6 is read. If the marker is missing,
                ' mtMod is 0 and position 5 is read instead.
                mtMod = mtProperties(iChannel).mtDef.IndexOf("[id=") + 1
                ' A digit from 1 to 6 must equal catModels when catModels is 1–5, and must be 1
                ' when catModels is 0. Larger catModels values accept any digit. A channel without
                ' such a digit is usable only when catModels is 0 or below.
                If "123456".IndexOf(wMid(mtProperties(iChannel).mtDef, mtMod + 5, 1)) > -1 Then
                    If (catModels > 0) And (catModels < 6) Then
                        If ((catModels) & "").IndexOf(wMid(mtProperties(iChannel).mtDef, mtMod + 5, 1)) = -1 Then ableToUseMT = False
                    End If
                    If catModels = 0 Then
                        If "1".IndexOf(wMid(mtProperties(iChannel).mtDef, mtMod + 5, 1)) = -1 Then ableToUseMT = False
                    End If
                Else
                    If catModels > 0 Then ableToUseMT = False
                End If
            End If
            If ableToUseMT Then Exit While
            iChannel = iChannel + 1
            ableToUseMT = False
        End While

        If (iChannel < 20) And ableToUseMT Then
            mtChannel = iChannel
            oMtChannel = iChannel
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Builds the alignment file name for the current mtChannel. Any ".ptxlf" is removed, the name
    ''' is cut at the first ".docx" (matched case-insensitively) or else at the last dot, "_" plus
    ''' the channel's visible name plus ".ali" is appended, and any directory part is replaced by
    ''' applicationDir.
    ''' </summary>
    Public Function makeAliFileName(theFileName As String) As String

        If theFileName Is Nothing Then Return ""
        If theFileName.Length < 2 Then Return ""
        ReplaceIfFound(theFileName, ".ptxlf", "", 1)
        Dim y As Integer = theFileName.IndexOf(".docx", StringComparison.OrdinalIgnoreCase) + 1
        ' With no dot at all, y becomes Length + 1 so the whole name is kept. For example,
        ' "report" with the visible name X becomes "report_X.ali".
        If y = 0 Then y = theFileName.LastIndexOf(".") + 1
        If y = 0 Then y = theFileName.Length + 1
        theFileName = wMid(theFileName, 1, y - 1) & "_" & mtProperties(mtChannel).mtVisibleName & ".ali"
        y = theFileName.LastIndexOf(folderSeparator) + 1
        If y > 0 Then theFileName = applicationDir & wMid(theFileName, y + 1, -1)
        Return theFileName
    End Function

    ''' <summary>
    ''' Turns w160 in place of each &amp;nbsp;, then turns lessThan n moreThan into "&amp;t" plus
    ''' the character 64 + n, so 1 becomes A and 3 becomes C. Numbers can be skipped, but the scan
    ''' stops at the third number that is not found, and it never goes past 99.
    ''' </summary>
    Public Function convertXLIFFtagsToWFC(theSeg As String) As String

        Dim nonTagScore, y As Integer

        If theSeg.IndexOf("&nbsp;") > -1 Then theSeg = wReplace(theSeg, "&nbsp;", w160, 0, 0, 0)
        ' Without a "1" there can be no <1>, so only the &nbsp; conversion is applied.
        If theSeg.IndexOf("1") = -1 Then Return theSeg
        nonTagScore = 0
        y = 1
        Do
            If theSeg.IndexOf(lessThan & y & moreThan) > -1 Then
                theSeg = wReplace(theSeg, lessThan & y & moreThan, "&t" & Convert.ToChar(64 + y).ToString & ";", 0, 0, 0)
            Else
                nonTagScore = nonTagScore + 1
                If nonTagScore > 2 Then Exit Do
            End If
            y = y + 1
        Loop Until y > 99
        Return theSeg
    End Function

    ''' <summary>
    ''' Reverses the tag conversion with a case-insensitive search starting at &amp;tA;. Unlike the
    ''' forward conversion, it stops at the first letter that is missing, or when the segment is
    ''' shorter than 2 characters.
    ''' </summary>
    Public Function convertWFCtagsToXLIFF(theSeg As String) As String

        Dim y As Integer = 1
        Do
            If theSeg.Length < 2 Then
                Exit Do
            End If
            If theSeg.IndexOf("&t" & Convert.ToChar(64 + y).ToString & ";", StringComparison.OrdinalIgnoreCase) > -1 Then
                theSeg = wReplace(theSeg, "&t" & Convert.ToChar(64 + y).ToString & ";", lessThan & y & moreThan, 0, 0, 1)
            Else
                Exit Do
            End If
            y = y + 1
        Loop Until y > 99
        Return theSeg
    End Function

    ''' <summary>
    ''' Wraps every lessThan and moreThan character in red font markup, whether or not the two form
    ''' a pair.
    ''' </summary>
    Public Function paintTagsInRed(theSeg As String) As String
        theSeg = wReplace(theSeg, lessThan, "<font color=red>" & lessThan, 0, 0, 0)
        theSeg = wReplace(theSeg, moreThan, moreThan & "</font>", 0, 0, 0)
        Return theSeg
    End Function

    ''' <summary>
    ''' Records source tags in tagList(y, 1) starting at y = 1. A tag is kept only when its moreThan
    ''' comes within four characters after the lessThan, which is enough for forms like lessThan 12
    ''' moreThan. y advances once per lessThan found.
    ''' </summary>
    Public Sub qaCollectTagsInRun()

        Dim w, y, z As Integer
        y = 1
        z = sourceAsSeenInBrowser.IndexOf(lessThan) + 1
        While (z > 0) And (y < 298)
            w = sourceAsSeenInBrowser.IndexOf(moreThan, z - 1) + 1
            If (w > z) And (w < z + 5) Then tagList(y, 1) = wMid(sourceAsSeenInBrowser, z, w - z + 1)
            y = y + 1
            ' The next search starts one character after the current lessThan.
            z = sourceAsSeenInBrowser.IndexOf(lessThan, z + 2 - 1) + 1
        End While
        ' Two blank entries close the list. verifyTags stops at the first entry that is one
        ' character or shorter.
        tagList(y, 1) = ""
        tagList(y + 1, 1) = ""
    End Sub

    ''' <summary>
    ''' Returns True and reports a problem only when the two segments end differently.
    ''' </summary>
    Public Function verifyPunctuation(sourceSeg As String, targetSeg As String, warnIfBad As Boolean) As Boolean

        Dim punctS, punctT As String, p As Integer

        If (qaVerifyPunctuation = False) And (catMinimalSetup = False) Then Return False

        ' The check is skipped when the source is under a quarter of the target's length. For
        ' example, 10 source characters against 50 target characters gives 0.2.
        If sourceSeg.Length / targetSeg.Length < 0.25 Then Return False

        p = lastLetterInSegment(sourceSeg)
        punctS = wMid(sourceSeg, p, 1)
        p = lastLetterInSegment(targetSeg)
        punctT = wMid(targetSeg, p, 1)

        ' Any ending outside .,;:!? becomes w05, so two endings without punctuation count as
        ' equal.
        If ".,;:!?".IndexOf(punctS) = -1 Then punctS = w05
        If ".,;:!?".IndexOf(punctT) = -1 Then punctT = w05

        If punctS <> punctT Then
            Dim tErrorTerm As String = "Diff. ending punctuation"
            If warnIfBad Then
                ' In warning mode each kind of message is added to qaTotalWarnings only once.
                ' Otherwise a w09-separated record goes into QAreturns at qaID and the cursor
                ' moves on.
                If qaTotalWarnings.IndexOf(tErrorTerm) = -1 Then qaTotalWarnings = qaTotalWarnings & tErrorTerm & w1310
            Else
                QAreturns(qaID) = currentSegmentID & w09 & "End punctuation" & w09 & tErrorTerm & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
                qaID = qaID + 1
            End If
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first character that is not a digit, a space, lessThan,
    ''' moreThan or a member of listOfNonLetters. For example, "12 Apples" gives 4. If every
    ''' character is skipped, the result is 1.
    ''' </summary>
    Public Function firstLetterInSegment(theSeg As String) As Integer
        Dim y As Integer = 1

        While ("0123456789 " & lessThan & moreThan & listOfNonLetters).IndexOf(wMid(theSeg, y, 1)) > -1
            y = y + 1
            If y > theSeg.Length Then Exit While
        End While
        If y > theSeg.Length Then y = 1
        Return y
    End Function

    ''' <summary>
    ''' Walks back from the end past digits, tag characters, brackets, spaces, quotes, dashes and
    ''' apostrophes. Sentence punctuation is not skipped, so "Stop!)" gives 5, the position of "!".
    ''' The result is never below 1.
    ''' </summary>
    Public Function lastLetterInSegment(theSeg As String) As Integer
        Dim y As Integer = theSeg.Length

        While ("0123456789" & lessThan & moreThan & "()<>{} " & listOfQuotes & listOfDashes & listOfApostrophes).IndexOf(wMid(theSeg, y, 1)) > -1
            y = y - 1
            If y < 1 Then Exit While
        End While
        If y < 1 Then y = 1
        Return y
    End Function

    ''' <summary>
    ''' Compares Char.IsUpper at the first letter of each segment. A mismatch is reported only
    ''' through qaTotalWarnings or QAreturns; every path returns False.
    ''' </summary>
    Public Function verifyFirstLetter(sourceSeg As String, targetSeg As String, warnIfBad As Boolean) As Boolean

        Dim p, q As Integer

        If (qaVerifyFirstLetter = False) And (catMinimalSetup = False) Then Return False

        If sourceSeg.Length / targetSeg.Length < 0.25 Then Return False

        p = firstLetterInSegment(sourceSeg)
        q = firstLetterInSegment(targetSeg)
        If (p < 1) Or (q < 1) Then Return False

        Dim c1, c2 As Boolean
        c1 = Char.IsUpper(sourceSeg(p - 1))
        c2 = Char.IsUpper(targetSeg(q - 1))

        If c1 <> c2 Then
            Dim tErrorTerm As String = "First-letter case diff."
            If warnIfBad Then
                If qaTotalWarnings.IndexOf(tErrorTerm) = -1 Then qaTotalWarnings = qaTotalWarnings & tErrorTerm & w1310
            Else
                QAreturns(qaID) = currentSegmentID & w09 & "1st-letter case" & w09 & tErrorTerm & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
                qaID = qaID + 1
            End If
        End If

        Return False
    End Function

    Public Sub runAllQA(warnIfBad As Boolean)

        Dim i, w As Integer

        w = 0
        ' Stops above 4980 records so that later writes at qaID stay inside the 0–5000 array.
        If qaID > 4980 Then Exit Sub
        If QAreturns Is Nothing Then ReDim QAreturns(5000)
        ' In autoMode 7 or 0, walks QAreturns from the start and blanks non-empty entries. It
        ' stops at the first Nothing entry or after the third entry it blanks.
        If (autoMode = 7) Or (autoMode = 0) Then
            For i = 0 To QAreturns.Length - 2
                If QAreturns(i) Is Nothing Then
                    w = w + 1
                    If w > 2 Then Exit For
                    Exit For
                End If
                If QAreturns(i).Length > 0 Then
                    QAreturns(i) = ""
                    w = w + 1
                    If w > 2 Then Exit For
                End If
            Next
        End If

        Dim actWarnIfBad As Boolean = warnIfBad And (catMinimalSetup = False)

        ' A Nothing segment is replaced by an empty string, and QA ends.
        If targetAsSeenInBrowser Is Nothing Then
            targetAsSeenInBrowser = ""
            Exit Sub
        End If
        If sourceAsSeenInBrowser Is Nothing Then
            sourceAsSeenInBrowser = ""
            Exit Sub
        End If
        ' A target that still holds "<input" markup is converted to display form before it is
        ' checked.
        If targetAsSeenInBrowser.IndexOf("<input", StringComparison.OrdinalIgnoreCase) > -1 Then
            targetAsSeenInBrowser = tagXLIFFSegment_To_Display(targetAsSeenInBrowser, 100, 0, False)
        End If
        If targetAsSeenInBrowser.Length < 2 Then Exit Sub
        If sourceAsSeenInBrowser.Length < 2 Then Exit Sub

        qaReportedPlaceables = "&nbsp;"

        qaCollectTagsInRun()
        ' verifyTags always gets True here. For that method True also adds a QAreturns record,
        ' while the summary warning is always written.
        verifyTags(True)

        If qaOnlyTags = True Then
            Exit Sub
        End If

        ' In minimal setup the remaining checks get False, so they write QAreturns records rather
        ' than summary warnings.
        verifyPlaceables(sourceAsSeenInBrowser, targetAsSeenInBrowser, actWarnIfBad)
        verifyPunctuation(sourceAsSeenInBrowser, targetAsSeenInBrowser, actWarnIfBad)
        verifyFirstLetter(sourceAsSeenInBrowser, targetAsSeenInBrowser, actWarnIfBad)
        verifyLengths(sourceAsSeenInBrowser, targetAsSeenInBrowser, actWarnIfBad)
        verifyProperNames(sourceAsSeenInBrowser, targetAsSeenInBrowser, actWarnIfBad)
        verifyTerminology(sourceAsSeenInBrowser, targetAsSeenInBrowser, actWarnIfBad)
    End Sub

    ''' <summary>
    ''' Each collected source tag must appear in the target, unless its tagList column 0 says
    ''' "noBreak". Any target tag left over is checked against its column-0 entry, and a target with
    ''' tags but a source without any is also an error.
    ''' </summary>
    Public Function verifyTags(warnIfBad As Boolean) As Boolean

        Dim tempSeg As String, y, z, w As Integer, tXFerror As Boolean

        If (qaVerifyTags = False) And (catMinimalSetup = False) Then Return False
        ' oldQAtarget being Nothing disables the tag check.
        If oldQAtarget Is Nothing Then Return False

        tXFerror = False
        tempSeg = targetAsSeenInBrowser

        For y = 1 To 99
            If tagList(y, 1).Length > 1 Then
                If tempSeg.IndexOf(tagList(y, 1)) > -1 Then
                    ' A matched tag is overwritten with an equal run of spaces so that only
                    ' unmatched tags are left for the next scan.
                    tempSeg = wReplace(tempSeg, tagList(y, 1), New String(" "c, tagList(y, 1).Length), 0, 1, 0)
                Else
                    If tagList(y, 0).IndexOf("noBreak") = -1 Then tXFerror = True
                End If
            Else
                Exit For
            End If
            If tempSeg Is Nothing Then
                tempSeg = ""
                Exit For
            End If
        Next

        z = tempSeg.IndexOf(lessThan) + 1
        While z > 0
            ' The two characters after a leftover lessThan are read as a number and offset by 100.
            ' For example, a leftover tag 7 reads tagList(107, 0).
            y = wIntVal(wMid(tempSeg, z + 1, 2)) + 100
            If tagList(y, 0) Is Nothing Then tagList(y, 0) = ""
            If tagList(y, 0).Length = 0 Then
                ' If that entry is empty, the current TU is fetched again from the file and passed
                ' through tagXLIFFSegment_To_Display before the entry is checked once more.
                Dim thisOne As String = Solnorix.getDgv2Tag(fnPtr(fileChannel, 0), 0)
                w = 0
                getXlfTU(thisOne, w)
                tagXLIFFSegment_To_Display(tuFields(tuTargetIdx), 100, 1, False)
                If tagList(y, 0) Is Nothing Then tagList(y, 0) = ""
            End If
            If tagList(y, 0).Length > 0 And tagList(y, 0).IndexOf("noBreak") = -1 Then
                tXFerror = True
                Exit While
            End If
            z = tempSeg.IndexOf(lessThan, z + 2 - 1) + 1
        End While

        If targetAsSeenInBrowser.IndexOf(lessThan) > -1 Then
            If sourceAsSeenInBrowser.IndexOf(lessThan) = -1 Then
                tXFerror = True
            End If
        End If

        If tXFerror = True Then
            tempSeg = "Tag error in segment"
            If qaTotalWarnings.IndexOf(tempSeg) = -1 Then qaTotalWarnings = qaTotalWarnings & tempSeg & w1310
            If warnIfBad Then
                QAreturns(qaID) = currentSegmentID & w09 & "Tag error" & w09 & tempSeg & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
                qaID = qaID + 1
            End If
        End If

        Return tXFerror
    End Function

    ''' <summary>
    ''' Returns True when the target length looks wrong for the source. A source under 2 characters
    ''' is never checked. A target under 2 characters counts as an error only in autoMode 6.
    ''' </summary>
    Public Function verifyLengths(sourceSeg As String, targetSeg As String, warnIfBad As Boolean) As Boolean

        Dim sLen, tLen As Integer, lengthError As Boolean
        If (qaVerifyLengths = False) And (catMinimalSetup = False) Then Return False

        sLen = sourceSeg.Length
        tLen = targetSeg.Length

        If sLen < 2 Then Return False
        If tLen < 2 Then
            If autoMode = 6 Then
                lengthError = True
            Else
                Return False
            End If
        End If
        If sLen > 16 Then
            ' Outside autoMode 6, a ratio outside 0.5–2 returns False here, so the spaced-source
            ' ratio test below can set lengthError only in autoMode 6. For example, sLen 40 and
            ' tLen 90 give 2.25, which is flagged only in autoMode 6.
            If (autoMode <> 6) Then
                If tLen / sLen < 0.5 Or tLen / sLen > 2 Then
                    Return False
                End If
            End If

            If sourceSeg.IndexOf(" ") > -1 And (tLen / sLen < 0.5 Or tLen / sLen > 2) Then
                lengthError = True
            End If
        End If

        If lengthError Then
            Dim tErrorTerm As String = "Source/target length"
            If warnIfBad Then
                If qaTotalWarnings.IndexOf(tErrorTerm) = -1 Then qaTotalWarnings = qaTotalWarnings & tErrorTerm & w1310
            Else
                QAreturns(qaID) = currentSegmentID & w09 & "Src/trg length" & w09 & tErrorTerm & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
                qaID = qaID + 1
            End If
            Return True
        End If
        Return False
    End Function

End Module
