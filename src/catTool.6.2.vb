' Loads glossary and translation-memory (TM) indexes, and scores TM units against the current
' document source segment to build a list of TM matches. The two loaders switch the shared
' fileChannel (and, for the TM, dataBlock) while they work and put them back before returning.
' openTMloadIndex reuses the stored index when its recorded TM length still matches the file;
' otherwise it rebuilds the index by processing the whole TM and saves it through updateTMIndex.
' getTMmatches derives a signature from docSourceToScore and scans the index with sliding windows
' over it; units passed to wrapWeHaveAHit are scored by WeHaveAHit and collected in
' catListOfTMmatches, which getTMmatches then sorts into free tmTUs slots. Numbers are replaced by
' &pX; placeholders through stripDownSegmentNoTagsNoNumbers and makeSegRawNoNumbers, so segments
' that differ only in their numbers can still score high.
Partial Public Module catTool

#Region "glossary"

    ''' <summary>
    ''' oneGlo selects glossary 0 or 1, and -1 selects both. A missing default glossary is created
    ''' only for 0 or 1, and in that case both missing files are created, not just the selected one.
    ''' The work runs on channel 9, and the caller's fileChannel is restored on both exit paths.
    ''' </summary>
    Public Sub openGlossaryLoadIndex(oneGlo As Integer)
        Dim chan2 As Integer
        Dim whichGloTmp As Integer
        Dim hhh As String = ""
        chan2 = fileChannel
        fileChannel = 9

        If catMinimalSetup Then
            If catMinimalUsesGlo = False Then
                fileChannel = chan2
                Exit Sub
            End If
        Else
            ' createDefaultGlo works on whichever glossary whichGlo points at, so the caller's
            ' value is saved here and restored after the creation steps.
            whichGloTmp = whichGlo
            ' We only create a glossary file as a service if no glossary file exists at all
            If userUsesGlo1 And Not MachineTranslation.fileExists(catGlossaryFile(0), False) Then
                ' A path of two characters or fewer is treated as unset, so no file is created for
                ' it.
                If Not oneGlo = -1 And catGlossaryFile(0).Length > 2 Then
                    whichGlo = 0
                    createDefaultGlo()
                End If
            End If
            If userUsesGlo2 And Not MachineTranslation.fileExists(catGlossaryFile(1), False) Then
                If Not oneGlo = -1 And catGlossaryFile(1).Length > 2 Then
                    whichGlo = 1
                    createDefaultGlo()
                End If
            End If
            whichGlo = whichGloTmp
        End If

        If oneGlo = 0 Or oneGlo = -1 Then
            ' In minimal setup this point is reached only when catMinimalUsesGlo is true, so
            ' glossary 0 opens there regardless of userUsesGlo1.
            If userUsesGlo1 Or catMinimalUsesGlo Then
                whichGlo = 0
                openCatGlo()
            End If
        End If

        If oneGlo = 1 Or oneGlo = -1 Then
            ' Glossary 1 is never opened in minimal setup.
            If userUsesGlo2 And catMinimalSetup = False Then
                whichGlo = 1
                openCatGlo()
            End If
        End If

        fileChannel = chan2
    End Sub

#End Region

#Region "TM   Translation Memory index and search"


    ''' <summary>
    ''' Ensures thisTMindex(0) holds an index that matches the current TM file. The stored index is
    ''' kept when still valid, loaded from the companion index file when that matches, and otherwise
    ''' rebuilt by a full pass over the TM. Every path past the early exits restores dataBlock,
    ''' fileChannel and the channel's file variables.
    ''' </summary>
    Public Sub openTMloadIndex()
        Dim hhh As String = ""
        Dim thisChan As Integer
        Dim lenRead As Long
        Dim tmp As String = ""
        Dim tmp2 As String = ""

        Try
            ' The early exits below run before dataBlock or fileChannel change, so nothing needs
            ' restoring for them.
            hhh = dataBlock
            If catMinimalSetup Then
                If catMinimalUsesTM = False Then Exit Sub
            Else
                If userUsesTM = False Then Exit Sub
            End If
            If catMinimalSetup And catMinimalUsesTM Then
                tmp = getMinimalTM()
            Else
                tmp = catTMfile
            End If
            ' An empty TM path turns TM use off for the active mode (minimal or full), so later
            ' calls skip the TM.
            If tmp.Length < 1 Then
                If catMinimalSetup Then
                    catMinimalUsesTM = False
                Else
                    userUsesTM = False
                End If
                Exit Sub
            End If

            thisChan = fileChannel
            ' The TM channel takes the current document's language settings, so the header written
            ' or read below refers to the same language pair.
            flObject(mtFnnb).bSourceLang = flObject(fileChannel).bSourceLang
            flObject(mtFnnb).bTargetLang = flObject(fileChannel).bTargetLang
            flObject(mtFnnb).b2SrcLng = flObject(fileChannel).b2SrcLng
            flObject(mtFnnb).b2TrgLng = flObject(fileChannel).b2TrgLng
            fileChannel = mtFnnb
            ' A missing TM is created as a header-only file in minimal setup. In full setup TM use
            ' is switched off instead.
            If MachineTranslation.fileExists(tmp, False) = False Then
                If catMinimalSetup Then
                    fnPtr(fileChannel, 6) = 0
                    fileName(fileChannel, 0) = makeFileName(tmp)

                    MachineTranslation.openBinaryFile(True)

                    tmp2 = makeTXTheader()
                    lenRead = 0
                    MachineTranslation.writeBinaryText(lenRead, tmp2, False)
                    MachineTranslation.closeBinaryFile()

                Else
                    userUsesTM = False
                End If
            End If

            fileChannel = thisChan
            ' Two w01 characters count as "nothing pending": updateTMIndex only appends
            ' thisTMindex(1) when it is longer than two characters.
            If thisTMindex(1) Is Nothing Then thisTMindex(1) = w01 + w01
            If thisTMindex(1).Length < 2 Then thisTMindex(1) = w01 + w01

            fileChannel = mtFnnb

            fileName(mtFnnb, 0) = makeFileName(tmp)
            MachineTranslation.openBinaryFile(True)
            ' When the TM channel still has no languages, they are read from the file header. If
            ' the header has none either, fileAllLanguages is built from the user languages, a
            ' separator, and each list entry longer than four characters, rearranged as name then
            ' two-letter code. For example, "deGerman" becomes "German de|".
            If flObject(fileChannel).bSourceLang.Length < 1 Or flObject(fileChannel).bTargetLang.Length < 1 Then
                lenRead = 0
                MachineTranslation.readBinaryText(lenRead, True)
                getTXTheaderDetails()
                If flObject(fileChannel).bSourceLang.Length < 1 Or flObject(fileChannel).bTargetLang.Length < 1 Then
                    fileAllLanguages = ""
                    If userSourceLang.Length > 1 Then fileAllLanguages = fileAllLanguages & userSourceLang & "|"
                    If userTargetLang.Length > 1 Then fileAllLanguages = fileAllLanguages & userTargetLang & "|"
                    If fileAllLanguages.Length > 0 Then fileAllLanguages &= "= = = = = = = = = = = |"
                    tmp2 = MachineTranslation.getLanguageList()
                    zh = tmp2.Split(","c)
                    For chan As Integer = 0 To zh.Length - 1
                        If zh(chan).Length > 4 Then
                            fileAllLanguages &= wMid(zh(chan), 3, zh(chan).Length - 3) & " " & wMid(zh(chan), 1, 2) & "|"
                        End If
                    Next
                    getLanguages()

                End If

            End If

            ' Characters 1-11 of the index hold the TM length recorded when the index was written.
            ' The index is reused when that value is above 10 and within 5 characters of the
            ' current length. Example: recorded 5000 is reused for a file of 5003, but not for
            ' 5006, because 5000 > 5000 is false.
            lenRead = wVal(wMid(thisTMindex(0), 1, 11), False)
            If lenRead > flObject(mtFnnb).bFileLenChars - 6 And lenRead < flObject(mtFnnb).bFileLenChars + 6 _
                        And
                        lenRead > 10 Then
                dataBlock = hhh
                fileChannel = thisChan
                popFileVariables(fileChannel, False)
                Exit Sub
            End If

            ' Channel 7 holds the index file. A ".txt" TM gets a ".ltx" companion name; any other
            ' name is used as it stands.
            fileChannel = 7
            If tmp.IndexOf(".txt", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                fileName(7, 0) = wReplace(tmp, ".txt", ".ltx", 0, 0, 1)
            Else
                fileName(7, 0) = tmp
            End If

            If MachineTranslation.fileExists(fileName(7, 0), False) Then MachineTranslation.readFileIntoString(fileName(7, 0), thisTMindex(0), "")
            ' Spaces are appended so the first 11 characters exist even when the index string is
            ' empty or short.
            lenRead = wVal(wMid(thisTMindex(0) & " ".PadRight(12, " "c), 1, 11), False)
            If lenRead > 1 And lenRead > flObject(mtFnnb).bFileLenChars - 6 And lenRead < flObject(mtFnnb).bFileLenChars + 6 _
                        And
                        lenRead > 10 Then
                fileName(7, 0) = ""
                dataBlock = hhh
                fileChannel = thisChan
                popFileVariables(fileChannel, False)
                Exit Sub
            End If

            ' Rebuild path: the TM is reopened with no filter, and job 7 processes the whole file.
            ' The text collected in strBuild1 becomes the new index, which updateTMIndex saves.
            ' Afterwards the pending-entries buffer is reset to two Chr(1) characters.
            fileChannel = mtFnnb
            fileName(mtFnnb, 0) = makeFileName(tmp)
            MachineTranslation.openBinaryFile(True)
            FilterIsApplied(fileChannel) = 0
            theJob = 7
            Solnorix.processEntireFile("Indexing the TM")
            If strBuild1 Is Nothing Then
                thisTMindex(0) = ""
            Else
                thisTMindex(0) = strBuild1.ToString
            End If
            updateTMIndex()
            thisTMindex(1) = Convert.ToChar(1).ToString & Convert.ToChar(1).ToString

            RefreshLenOfFile()

        Catch ex As Exception
            ' Errors are reported only under the debugger; execution then falls through to the
            ' same restoration steps as a normal run.
            If isDebugger Then WfMessageBox("error in openTMloadindex", vbOKOnly, "+Tools")

        End Try
        dataBlock = hhh
        fileChannel = thisChan
        popFileVariables(fileChannel, False)
    End Sub

    ''' <summary>
    ''' Writes thisTMindex(0) to the index file behind a 40-character header. The header holds the
    ''' current TM length in columns 1-10 and the "v.702 " marker from column 34. Pending entries in
    ''' thisTMindex(1) are appended first when it holds more than its two-character empty value.
    ''' </summary>
    Public Sub updateTMIndex()
        Dim tmp As Integer
        Dim i As Integer
        Dim destfile As String = ""
        Dim indexHeader As String = ""

        If thisTMindex(1) Is Nothing Then thisTMindex(1) = Convert.ToChar(1).ToString & Convert.ToChar(1).ToString
        If catMinimalSetup And catMinimalUsesTM Then
            destfile = getMinimalTM()
        Else
            destfile = catTMfile
        End If
        If destfile.Length < 1 Then Exit Sub

        tmp = fileChannel
        fileChannel = mtFnnb
        ' The length is refreshed on the TM channel before it is recorded, so the next
        ' openTMloadIndex compares against an up-to-date value.
        RefreshLenOfFile()
        If thisTMindex(1).Length > 2 Then thisTMindex(0) &= thisTMindex(1)
        fileChannel = 7
        If destfile.IndexOf(".txt", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            fileName(7, 0) = wReplace(destfile, ".txt", ".ltx", 0, 0, 1)
        Else
            fileName(7, 0) = destfile
        End If
        indexHeader = " ".PadRight(40, " "c)
        writeToString(indexHeader, 1, 10, CStr(flObject(mtFnnb).bFileLenChars).PadRight(10, " "c))
        writeToString(indexHeader, 34, 10, "v.702 ")
        ' i is the 1-based position of the first "v.". A value from 33 to 36 means the index
        ' already starts with a header, which is overwritten in place. Any other value means a new
        ' header is prepended. A header written by this method puts the marker at 34.
        i = thisTMindex(0).IndexOf("v.") + 1

        If i > 32 And i < 37 Then
            writeToString(thisTMindex(0), 1, 40, indexHeader)
        Else
            thisTMindex(0) = indexHeader & thisTMindex(0)
        End If

        MachineTranslation.writeStringIntoFile(fileName(7, 0), thisTMindex(0))
        fileName(7, 0) = ""

        fileChannel = tmp

    End Sub

    ''' <summary>
    ''' Scores one TM unit and, when it reaches catFuzzyThreshold, counts it. Except when theJob is
    ''' 2, the match is also appended to catListOfTMmatches as (111 - score), w09, target, w03,
    ''' unit, w09, w02, pointer, w04. With this prefix a score of 100 gives "11" and 95 gives "16",
    ''' so an ascending string sort in getTMmatches puts higher scores first.
    ''' </summary>
    Public Sub wrapWeHaveAHit(ByRef tmUnit As String, tmPtr As Long)

        WeHaveAHit(tmUnit)
        If catScore < catFuzzyThreshold Then Exit Sub
        catFoundTUs += 1
        If theJob <> 2 Then
            catListOfTMmatches = catListOfTMmatches & (111 - catScore) & w09 & catProposedTarget & w03 &
                      tmUnit & w09 &
                          w02 & tmPtr & w04
            cacheTUs = cacheTUs & tmSourceRaw & w09 & catProposedTarget & w09
        End If

        ' Keeps the best score seen so far and its target in tmTUs-independent globals, so
        ' getTMmatches can decide early when to stop scanning.
        If catScore > catTopRatedTU Then
            tmTargetRaw = catProposedTarget
            catTopRatedTU = catScore
        End If

    End Sub

    ' This is the key to the TM lookup process
    Public Sub WeHaveAHit(ByRef tmUnit As String)
        ' This is the main algo
        Dim tmp As Integer
        Dim begin As Integer = 0
        Dim chan As Integer
        Dim firstSeg As String = ""
        Dim docSourceOrig As String = ""
        Dim Score As Integer = 0
        Dim scoreMiss As Integer = 0
        Dim firstSegOrig As String = ""
        Dim tmSourceOrig As String = ""
        catProposedTarget = ""
        tmTargetRaw = ""

        catScore = 0
        tmSourceRaw = ""

        ' When a tab appears within the first three characters, a leading prefix ending at the
        ' first w10 (or w13) within seven characters is dropped. Because tmUnit is ByRef, the
        ' caller sees the trimmed unit.
        tmp = tmUnit.IndexOf(w09) + 1
        If tmp > 0 And tmp < 4 Then
            begin = tmUnit.IndexOf(w10) + 1
            If begin = 0 Then begin = tmUnit.IndexOf(w13) + 1
            If begin > 0 And begin < 8 Then tmUnit = wMid(tmUnit, begin + 1, -1)
        End If

        If tmUnit.IndexOf("&nbsp;") > -1 Then tmUnit = wReplace(tmUnit, "&nbsp;", w160, 0, 0, 0)
        tmSourceOrig = tmUnit
        ' Field 4 is the TM source and field 6 the target. A unit with fewer than seven fields
        ' leaves catScore at 0.
        zh = tmUnit.Split(cTab)
        If zh.Length < 7 Then Return
        If zh(4) Is Nothing Then Exit Sub
        firstSeg = zh(4).Trim(allWhite)
        If zh(6) Is Nothing Then Exit Sub
        tmTargetRaw = zh(6).Trim(allWhite)
        firstSegOrig = tmTargetRaw

        If firstSeg.IndexOf("&nbsp;") > -1 Then firstSeg = wReplace(firstSeg, "&nbsp;", w160, 0, 0, 0)
        If firstSeg.Length < 1 Or firstSegOrig.Length < 1 Then Exit Sub
        tmSourceRaw = firstSeg
        If tmUnit.IndexOf("&tA") > -1 Or tmUnit.IndexOf("&fA") > -1 Then tmUnit = removeWFCTags(tmUnit)
        ' Both sides are reduced to text with numbers replaced by &pX; placeholders. The target
        ' keeps its tags and records its numbers in regularTags at ranks 2 and 3.
        stripDownSegmentNoTagsNoNumbers(firstSeg, False, 0)
        If firstSeg.IndexOf(";") > -1 Then DeleteTagsFromString(firstSeg, "p=")
        stripDownSegmentNoTagsNoNumbers(firstSegOrig, True, 2)
        If firstSegOrig.IndexOf(";") > -1 Then DeleteTagsFromString(firstSeg, "p=")

        ' This part is optimized
        If firstSeg.IndexOf(docSourceToScore, 0, StringComparison.OrdinalIgnoreCase) + 1 = 1 Then
            Score = 100
            catScore = 100
            catProposedTarget = firstSegOrig
        Else
            ' This part is the scoring algo
            If firstSeg.Length < 3 Or docSourceToScore.Length < 3 Then
                If areStringsEqual(firstSeg, docSourceToScore, 1) = 0 Then
                    Score = 100
                    catScore = 100
                    GoTo foundIt
                End If
            End If
            tmp = begin
            tmp = tmUnit.IndexOf(w09, tmp) + 1
            If tmp > 0 Then begin = tmUnit.IndexOf(w09, tmp) + 1
            If begin = 0 Then begin = tmUnit.Length + 1
            ' Chunk length is one seventh of the TM source, at least 2, and each chunk found
            ' counts 3 out of 3. Example: a 28-character source gives chunks at 1, 5, 9, ..., 25,
            ' which is 7 chunks. If 5 are found in the document source, 15/21*100 gives 71.
            Dim IncrementTmp As Integer = firstSeg.Length / 7
            If IncrementTmp < 2 Then IncrementTmp = 2
            tmp = 1
            chan = 0
            Do
                chan = chan + 3 ' hidden increment
                If docSourceToScore.IndexOf(wMid(firstSeg, tmp, IncrementTmp), 0, StringComparison.OrdinalIgnoreCase) > -1 Then Score = Score + 3

                tmp = tmp + IncrementTmp
                If tmp > firstSeg.Length - 2 Then Exit Do
            Loop
            If chan > 0 Then
                Score = (Score / chan * 100)
            Else
                Score = 0
            End If
            ' The reverse pass uses the same chunk length over the document source. Averaging both
            ' directions penalises extra text on either side; for example, 71 and 85 give 78. The
            ' cap at 99 leaves 100 to the two exact cases above.
            tmp = 1
            chan = 0
            Do
                chan = chan + 3 ' hidden increment
                If firstSeg.IndexOf(wMid(docSourceToScore, tmp, IncrementTmp), 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    scoreMiss = scoreMiss + 3
                End If
                tmp = tmp + IncrementTmp
                If tmp > docSourceToScore.Length - 2 Then Exit Do
            Loop
            If chan > 0 Then
                scoreMiss = (scoreMiss / chan) * 100
            Else
                scoreMiss = 0
            End If
            Score = (Score + scoreMiss) / 2
            If Score > 99 Then Score = 99
        End If
foundIt:

        ' Two extra tabs keep indexes 4 and 6 usable on short units, and ReDim guarantees at least
        ' seven elements.
        zh = (tmSourceOrig & w09 & w09).Split(cTab)
        If zh.Length < 6 Then ReDim Preserve zh(6)

        ' Each four-character &t or &f tag code in the TM source that is missing from the
        ' document's tagged source costs one point.
        If tmSourceOrig.IndexOf("&") > -1 Then
            tmp = zh(4).IndexOf("&t", 0) + 1
            Do Until tmp = 0
                If docSourceRawWithTags.IndexOf(wMid(zh(4), tmp, 4)) = -1 Then Score -= 1
                tmp = zh(4).IndexOf("&t", tmp + 2 - 1) + 1
            Loop

            tmp = zh(4).IndexOf("&f", 0) + 1
            Do Until tmp = 0
                If docSourceRawWithTags.IndexOf(wMid(zh(4), tmp, 4)) = -1 Then Score -= 1
                tmp = zh(4).IndexOf("&f", tmp + 2 - 1) + 1
            Loop

        End If

        ' When the document source has number placeholders, each number recorded in regularTags
        ' column 0 whose placeholder sits in column 1 costs one point if it is absent from the TM
        ' unit.
        If docSourceRawWithTags.IndexOf("&p") > -1 Then
            For tmp = 0 To 99
                If regularTags(tmp, 1).IndexOf("&p") > -1 Then
                    If tmSourceOrig.IndexOf(regularTags(tmp, 0)) = -1 Then Score -= 1
                End If
            Next
        End If


        ' Matches are accepted only while fewer than 50 units have been found. The proposed target
        ' is the raw field 6; numbers are substituted unless theJob is 2, and WFC tags become
        ' XLIFF. tmUnit is handed back in its original form.
        If Score >= catFuzzyThreshold And catFoundTUs < 50 And firstSegOrig.Length > 0 Then
            If Score > 100 Then Score = 100
            catScore = Score
            catProposedTarget = zh(6)
            If theJob <> 2 Then substituteNumbers("&p", zh(6))
            If catProposedTarget.IndexOf("&tA") > -1 Then catProposedTarget = convertWFCtagsToXLIFF(catProposedTarget)
            tmUnit = tmSourceOrig
            ' For a target not yet listed and scored below 92, up to three bonus points are added,
            ' one for each third of the TM source found in the document. Example: an 85 with all
            ' three thirds found becomes 88.
            If catListOfTMmatches.IndexOf(w09 & catProposedTarget & w03,
                                        0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                If catScore < 92 Then
                    tmp = firstSeg.Length / 3
                    If docSourceToScore.IndexOf(wMid(firstSeg, 1, tmp), 0,
                                                StringComparison.OrdinalIgnoreCase) > -1 _
                        Then Score = Score + 1
                    If docSourceToScore.IndexOf(wMid(firstSeg, tmp, tmp), 0,
                                                StringComparison.OrdinalIgnoreCase) > -1 _
                        Then Score = Score + 1
                    If docSourceToScore.IndexOf(wMid(firstSeg, tmp * 2, tmp), 0,
                                                StringComparison.OrdinalIgnoreCase) > -1 _
                        Then Score = Score + 1
                    catScore = Score
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks for a source number such as "1,5" inside a target whose number punctuation may differ,
    ''' by turning the punctuation on both sides into spaces. On success, MemSourceNumber receives
    ''' the target's own spelling. Example: "1,5" in "total 1.5 kg" becomes "1 5", found at 7, so
    ''' MemSourceNumber is "1.5" and the function returns 7.
    ''' </summary>
    Public Function NumericFoundIn(MemTarget As String, ByRef MemSourceNumber As String) As Integer
        ' returns the place where the number was found, or 0

        Dim aPtr As Integer
        Dim oPtr As Boolean
        Dim windowsptr As Integer

        Dim temp As String = ""
        Dim tempMemTarget As String = ""
        Dim punc As String = ""
        punc = ", .:  -/" & w160
        ' Numbers without any of , . : / nbsp or - cannot differ in punctuation, so they return 0
        ' at once.
        If Not MemSourceNumber Like "*[,.:/" & w160 & "]*" Then If MemSourceNumber.IndexOf("-") = -1 Then Return 0

        temp = MemSourceNumber
        oPtr = False
        aPtr = 1

        For Each aChar As Char In temp
            If punc.IndexOf(aChar) > -1 Then
                writeToString(temp, aPtr, 1, " ")
                oPtr = True
            End If
            aPtr += 1
        Next
        If oPtr = False Then Return 0
        tempMemTarget = MemTarget
        oPtr = False
        aPtr = 1
        For Each aChar As Char In punc
            windowsptr = 0
            ' At most 16 occurrences of each punctuation character are replaced in the target.
            Do Until MemTarget.IndexOf(aChar) < 0 Or windowsptr > 15
                writeToString(MemTarget, MemTarget.IndexOf(aChar) + 1, 1, " ")
                windowsptr += 1
                oPtr = True
            Loop
            aPtr += 1
        Next
        If oPtr = False Then Return 0
        aPtr = MemTarget.IndexOf(temp) + 1
        If aPtr > 0 Then MemSourceNumber = wMid(tempMemTarget, aPtr, MemSourceNumber.Length)

        Return aPtr
    End Function

    ''' <summary>
    ''' Normalises a segment for scoring. Double spaces are collapsed, quotes and dashes are
    ''' simplified when myRegexQAD matches, and segments over 1024 characters are cut to their first
    ''' 512. Tags are removed unless keepTags is set, and number runs become &amp;pX; placeholders,
    ''' with segHasNumbers set to show that happened.
    ''' </summary>
    Public Sub stripDownSegmentNoTagsNoNumbers(ByRef theSeg As String, Optional keepTags As Boolean = False, Optional theRank As Integer = 0)
        segHasNumbers = False
        If theSeg Is Nothing Then
            theSeg = ""
        Else
            Do While theSeg.IndexOf("  ") > -1
                theSeg = wReplace(theSeg, "  ", " ", 0, 0, 0)
            Loop
            If theSeg Is Nothing Then
                theSeg = ""
            Else
                If theSeg.Length < 1 Then Exit Sub
                Try
                    If myRegexQAD.Match(theSeg).Success Then MachineTranslation.SimpleQuotesDashesApostrophes(theSeg)
                Catch ex As Exception
                    MachineTranslation.debugReport("stripDownSegmentNoTagsNoNumbers() Regex error", "")
                End Try
                If theSeg.Length > 1024 Then theSeg = wMid(theSeg, 1, 512)
                If theSeg.IndexOf(lessThan) > -1 And Not keepTags Then theSeg = removePlusToolsTags(theSeg)
                If theSeg.IndexOf("&t") > -1 Then
                    If theSeg.IndexOf("&t#;") > -1 Then theSeg = wReplace(theSeg, "&t#;", " ", 0, 0, 0)
                    If theSeg.IndexOf("&t9;") > -1 Then theSeg = wReplace(theSeg, "&t9;", " ", 0, 0, 0)
                    If Not keepTags Then theSeg = removeWFCTags(theSeg)
                End If
                If theSeg.IndexOf("&f") > -1 Then DeleteTagsFromString(theSeg, "f=")
                If theSeg.IndexOf("&p") > -1 Then DeleteTagsFromString(theSeg, "p=")
                ' Checking the first character is a quick path; the Like pattern catches digits
                ' anywhere else.
                If listOfNumbers.IndexOf(wMid(theSeg, 1, 1)) > -1 Then
                    segHasNumbers = True
                    theSeg = makeSegRawNoNumbers(theSeg, keepTags, theRank)
                ElseIf theSeg Like "*[0123456789]*" Then
                    segHasNumbers = True
                    theSeg = makeSegRawNoNumbers(theSeg, keepTags, theRank)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks the original text outside lessThan/moreThan tags. Each run that starts with a digit
    ''' and continues through listOfNumbersPlusPunctuation is trimmed of edge punctuation and
    ''' replaced by &amp;pA;, &amp;pB; and so on. When recordTags is set, the number goes into
    ''' regularTags(n, rank) and its placeholder into (n, rank+1).
    ''' </summary>
    Public Function makeSegRawNoNumbers(theSeg As String, recordTags As Boolean, rank As Integer) As String
        Dim charPos As Integer = 1
        Dim tagCount As Integer = 0
        Dim skipCount As Integer = 0
        Dim insideTag As Boolean
        Dim number As String = ""
        Dim origSeg As String = theSeg
        Dim shift As Integer = 0
        Dim foundAt As Integer

        For Each aChar As Char In theSeg
            If skipCount < 1 Then
                If lessThan.IndexOf(aChar) > -1 Then insideTag = True
                If moreThan.IndexOf(aChar) > -1 Then insideTag = False
                If Not insideTag Then
                    If listOfNumbers.IndexOf(aChar) > -1 Then
                        number = CStr(aChar)
                        skipCount = 1
                        ' skipCount makes the outer loop pass over the characters already taken
                        ' into this number.
                        For Each nextChar As Char In wMid(origSeg, charPos + 1, -1)
                            If listOfNumbersPlusPunctuation.IndexOf(nextChar) = -1 Then Exit For
                            number &= CStr(nextChar)
                            skipCount += 1
                        Next
                        MachineTranslation.trimWhiteSpaces(number, "-.,:/", 0)
                        ' shift maps positions in the original onto the shrinking or growing copy.
                        ' Example: in "Page 12 of 3", "12" becomes "&pA;" and shift becomes 2. The
                        ' search for "3" then starts at 11+2=13, where "3" now sits, giving
                        ' "&pB;".
                        foundAt = theSeg.IndexOf(number, charPos - 1 + shift)
                        If foundAt > -1 Then
                            theSeg = theSeg.Substring(0, foundAt) & "&p" & Convert.ToChar(65 + tagCount).ToString & ";" & theSeg.Substring(foundAt + number.Length)
                            shift += 4 - number.Length
                            If recordTags Then
                                regularTags(tagCount, rank + 1) = "&p" & Convert.ToChar(65 + tagCount).ToString & ";"
                                regularTags(tagCount, rank) = number
                            End If
                            tagCount += 1
                        End If
                        If tagCount > 30 Then Exit For
                    End If
                End If
            End If
            If skipCount > 0 Then skipCount -= 1
            charPos += 1
        Next

        ' The two rows after the last recorded number are cleared when filled, so entries from an
        ' earlier segment do not follow the new ones.
        If recordTags And tagCount < 30 Then
            If regularTags(tagCount, rank).Length > 0 Then
                regularTags(tagCount, rank) = ""
                regularTags(tagCount + 1, rank) = ""
            End If
            If regularTags(tagCount, rank + 1).Length > 0 Then
                regularTags(tagCount, rank + 1) = ""
                regularTags(tagCount + 1, rank + 1) = ""
            End If
        End If
        Return theSeg
    End Function


#End Region

#Region "TM search functions"

    ''' <summary>
    ''' Asks the remote service (command 5) for TM matches on docSourceWFCTags. Reply text after w16
    ''' is returned as glossary terms. Each remaining reply line is three score characters followed
    ''' by a tab-separated unit, and it is stored from the first empty tmTUs slot as "RT " + score +
    ''' target + w03 + unit.
    ''' </summary>
    Public Sub getRemoteTMmatches(ByRef remoteGlossaryTerms As String)
        ' This is similar to getTMmatches() except that we get this from the cloud, not from a local TM
        Dim i As Integer, aPtr As Integer

        Dim tmp As Integer
        Dim aString As String = ""

        ' A status below -1 or a failed connection ends the lookup, and fileBlockSize is set to
        ' 20,000,000 on that exit as on the normal one.
        If flObject(mtChannel).bStatus < -1 Then Exit Sub
        If flObject(mtChannel).bHttpClient Is Nothing Then MachineTranslation.openWFSconnection()
        If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Then
            fileBlockSize = 20_000_000
            Exit Sub
        End If

        aString = MachineTranslation.postCommandWFR(5, docSourceWFCTags)

        tmp = aString.IndexOf(w16) + 1
        If tmp > 0 Then
            remoteGlossaryTerms = wMid(aString, tmp + 1, -1)
            aString = wMid(aString, 1, tmp - 1)
        End If

        tmp = 0
        For i = 0 To 22
            If tmTUs(i).Length < 1 Then
                tmp = i
                Exit For
            End If
        Next

        catListOfRemoteTargets = w09
        ' A reply beginning with "000", or one of 16 characters or fewer, is treated as carrying
        ' no matches.
        If Not aString.IndexOf("000") + 1 = 1 And aString.Length > 16 Then
            aString = wReplace(aString, w10, "", 0, 0, 0)
            zh = aString.Split(CChar(w13))
            For i = 0 To zh.Length - 1
                aPtr = wIntVal(wMid(zh(i), 1, 3))
                zg = wMid(zh(i), 4, -1).Split(cTab)
                If catRemoteInitialTU.Length < 1 Then catRemoteInitialTU = wMid(zh(i), 4, -1)
                If zg.Length > 6 Then
                    tmTUs(tmp) = "RT " & wMid(zh(i), 1, 3) &
                                 convertWFCtagsToXLIFF(zg(6)) & w03 & wMid(zh(i), 4, -1)
                    tmp += 1
                    catListOfRemoteTargets = catListOfRemoteTargets & zg(6) & w09

                End If
            Next
        End If
        fileBlockSize = 20_000_000
    End Sub

    ''' <summary>
    ''' The signature of the source decides the scan. A two-character signature is scanned only with
    ''' end and start padding. Longer ones are scanned whole, then in overlapping windows, and
    ''' finally at the tail when results are weak.
    ''' </summary>
    Public Sub getTMmatches(onlyExact As Boolean)
        ' This searches all the TMs for fuzzy matches, and creates the array of TM matches
        ' If onlyExact is true then only a 100% match is retained and the sub returns immediately

        Dim jcrt As Integer
        Dim thisWindow As Integer
        Dim currentWin As String = ""
        Dim newWin As Integer
        Dim i As Integer
        Dim win2 As Integer
        Dim playToEnd As Boolean = True

        docSourceToScore = docSourceRawNoTags
        If docSourceToScore.Length < 1 Then Exit Sub
        catSegLength = docSourceToScore.Length
        If docSourceToScore.IndexOf("⚬") > -1 Then docSourceToScore = wReplace(docSourceToScore, "⚬", " ", 0, 0, 0)
        Dim docSign As String
        MachineTranslation.SegmentSignatureTM(docSourceToScore.ToLower, -1)
        docSign = strBuild3.ToString
        catSignatureLength = docSign.Length
        If catSignatureLength < 2 Then Exit Sub
        If docSourceToScore.IndexOf("&") > -1 Then stripDownSegmentNoTagsNoNumbers(docSourceToScore, False, 2)
        If catSignatureLength = 2 Then
            ScanTmIndex(docSign & w01)
            ScanTmIndex(w02 & docSign)
            playToEnd = False
        Else
            ' start with entire signature
            ScanTmIndex(docSign)
        End If


        If onlyExact And tmTUs(0).Length > 0 Then Exit Sub
        If catTopRatedTU > 90 Then
            If catFoundTUs > 10 Then
                playToEnd = False
            End If
        End If
        If onlyExact Then Exit Sub

        ' Window length and step grow with signature length. Example: length 20 gives newWin
        ' 2+CInt(4)=6 and step 6-3=3. The result is clamped to 4-12 characters.
        Select Case docSign.Length
            Case 1, 2
                newWin = 1
                thisWindow = 1
            Case 3
                newWin = 2
                thisWindow = 1
            Case 4, 5
                newWin = 2
                thisWindow = 2
            Case 6, 7
                newWin = 3
                thisWindow = 2
            Case 8
                newWin = 4
                thisWindow = 2
            Case Else
                newWin = 2 + CInt(docSign.Length / 5)
                If newWin > 12 Then newWin = 12
                If newWin < 4 Then newWin = 4
                thisWindow = newWin - newWin \ 2
        End Select
        jcrt = 1

        ' Example for length 8 (window 4, step 2): windows start at 1 (prefixed w02), 3, and 5
        ' (padded w01 because 5+4 exceeds 8).
        Do While jcrt + newWin <= docSign.Length + 1 And playToEnd
            currentWin = wMid(docSign, jcrt, newWin)
            If jcrt + newWin > docSign.Length Then currentWin &= w01      ' Padding at the end
            If jcrt = 1 Then currentWin = w02 & currentWin  ' Padding at the beginning
            ScanTmIndex(currentWin)
            If onlyExact And tmTUs(0).Length > 0 Then Exit Sub
            jcrt += thisWindow
            ' Scanning stops after more than 100 units, or after 50 when the best score exceeds
            ' 94. It also stops past three quarters of the signature when the last unit scored
            ' above 95.
            If catFoundTUs > 12 Then
                If catTopRatedTU > 94 And catFoundTUs > 49 Then
                    Exit Do
                End If
                If catFoundTUs > 100 Then
                    Exit Do
                End If
            End If
            If jcrt > docSign.Length * 0.75 And catScore > 95 Then Exit Do
        Loop

        ' With fewer than two units and a weak score, the signature's tail is tried once more.
        ' Example: newWin 4 gives 4-CInt(1.96)=2 trailing characters; newWin 1 gives 1 and skips
        ' this step.
        If catScore < 80 And catFoundTUs < 2 Then
            jcrt = newWin - CInt(newWin * 0.49)
            If jcrt > 1 Then
                currentWin = wRight(docSign, jcrt) & w01
                ScanTmIndex(currentWin)
            End If
        End If

        ' Entries are split on w04 and string-sorted, which puts higher scores first. Up to ten
        ' are copied into tmTUs from the first empty slot in 0-9. The score is the entry's leading
        ' value minus 111, taken as absolute, so "11" gives 100.
        If catListOfTMmatches.IndexOf(w04) > -1 Then

            newWin = 0
            For jcrt = 0 To 9
                If tmTUs(jcrt).Length < 1 Then
                    newWin = jcrt
                    Exit For
                End If
            Next
            zh = catListOfTMmatches.Split(CChar(w04))
            Array.Sort(zh)
            i = zh.Length

            ' The For bound is evaluated once, so reusing i inside the loop does not change how
            ' many entries are visited.
            For thisWindow = 0 To i - 1
                If thisWindow > 9 Then Exit For
                If zh(thisWindow).Length > 5 Then
                    jcrt = zh(thisWindow).IndexOf(w03) + 1
                    If jcrt > 4 Then
                        If zh(thisWindow).IndexOf(w160) > -1 Then zh(thisWindow) = wReplace(zh(thisWindow), w160, "⚬", 0, 0, 0)
                        currentWin = wMid(zh(thisWindow), 4, jcrt - 4)
                        i = wVal(wMid(zh(thisWindow), 1, 3), False) - 111
                        win2 = zh(thisWindow).IndexOf(w02) + 1
                        If win2 < jcrt Then win2 = zh(thisWindow).Length + 1
                        ' The unit text runs from w03 to the w02 pointer marker, or to the end if
                        ' no marker follows. w09x12 is appended so fields 4 and 6 exist; target
                        ' w06 source is the duplicate key in cacheTUs.
                        zg = (wMid(zh(thisWindow), jcrt + 1, win2 - jcrt - 1) & w09x12).Split(cTab)
                        If cacheTUs.IndexOf(w09 & zg(6) & w06 & zg(4) & w09) = -1 Then
                            ' Nota: substitution is performed in TM segments so that they are properly displayed in the TM treeview
                            tmTUs(newWin) = "TM " & CStr(Math.Abs(i)).PadLeft(3, " "c) & convertWFCtagsToXLIFF(currentWin) & w03 &
                                            wMid(zh(thisWindow), jcrt + 1, -1)
                            cacheTUs &= zg(6) & w06 & zg(4) & w09
                            newWin += 1
                        End If
                    End If
                End If
            Next
        End If
        sortTMresults()
    End Sub

#End Region

End Module
