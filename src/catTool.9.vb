' Looks up glossary entries for a source word, highlights matched terms in the source segment, and
' prepares the editor when a translation unit opens. findWordInGlossary scans the glossary index
' text and filters hits with fuzzyUpTerm, evaluateExpression and asterisk prefixes. It extends
' each hit across the following source words with rankCandidate, ranks the results by chunk
' overlap and appends the best new ones to gloCandidates. The two highlight routines turn
' candidate lists held in zh into spans and foundEntries rows. openTranslationUnit resets per-unit
' state, calls getAndHighlightSourceTerminology and getSourcePlaceables, then renders source and
' target; openCompanion shows helper forms. Much of this state is module-level and shared, notably
' zh and zg, which several routines overwrite as scratch.
Partial Public Module catTool

    ''' <summary>
    ''' Returns a leading part of theTerm for use as a fuzzy match key, and strongFuzzy cuts more.
    ''' Terms under 2 characters come back whole, and lengths 2 to 4 keep their full length. With
    ''' strongFuzzy, longer terms shrink as 5→2, 6→3, 7→4, 8→5 and 9 or more→6; otherwise each
    ''' result is one longer. For example "translation" (11) gives "transl" strong and "transla"
    ''' weak.
    ''' </summary>
    Public Function fuzzyUpTerm(theTerm As String, strongFuzzy As Boolean) As String

        Dim lenTerm As Integer
        Dim stLen As Integer

        lenTerm = theTerm.Length
        If strongFuzzy = True Then
            ' Cases are tested top to bottom, so "Case > 8" must come before "Case > 7"; each
            ' length from 5 to 8 lands on exactly one branch.
            Select Case lenTerm
                Case < 2
                    Return theTerm
                Case > 8
                    lenTerm = 6
                Case > 7
                    lenTerm = 5
                Case > 6
                    lenTerm = 4
                Case > 5
                    lenTerm = 3
                Case > 4
                    lenTerm = 2
            End Select
        Else
            Select Case lenTerm
                Case < 2
                    Return theTerm
                Case > 8
                    lenTerm = 7
                Case > 7
                    lenTerm = 6
                Case > 6
                    lenTerm = 5
                Case > 5
                    lenTerm = 4
                Case > 4
                    lenTerm = 3
            End Select
        End If
        If lenTerm < 1 Then
            lenTerm = 1
        End If
        Return wMid(theTerm, 1, lenTerm)

    End Function

    ''' <summary>
    ''' Checks the source words after the current one against a multi-word glossary term. gloTerm
    ''' arrives with a trailing space, so the split yields one empty tail and y is the number of
    ''' words after the first. Each following source word, strongly fuzzed and preceded by a space,
    ''' must occur somewhere in gloTerm case-insensitively; word order is not checked. Example: "red
    ''' apple tree " with source words "apple", "trees" gives y=2 and keys " ap" and " tr"; both are
    ''' found, so the result is True.
    ''' </summary>
    Public Function evaluateExpression(docTermIdx As Integer, gloTerm As String) As Boolean

        Dim x As Integer
        Dim y As Integer

        ' Starts True so a single-word gloTerm (y=0) passes without looping.
        Dim multiTerm As Boolean = True

        y = (gloTerm.Split(New Char() {" "c})).Length - 2
        For x = 1 To y
            ' Running past the end of srcWords fails only when no following word has been checked
            ' yet; after at least one match, the partial phrase is accepted.
            If docTermIdx > srcWords.Length - 1 Then
                If x = 1 Then
                    multiTerm = False
                End If
                Exit For
            End If
            If (gloTerm.IndexOf(" " + fuzzyUpTerm(srcWords(docTermIdx), True), 0, StringComparison.OrdinalIgnoreCase) + 1) = 0 Then
                multiTerm = False
                Exit For
            End If
            docTermIdx += 1
        Next

        Return multiTerm

    End Function

    ''' <summary>
    ''' Collects glossary entries from CatGloIndex(whichGlo) for source word totalWordsx and adds up
    ''' to three new best candidates to gloCandidates. Index records begin after a w13 and their
    ''' term ends at the next w09, and CatGloIndexCase is read at the same offsets for
    ''' case-preserved text. Matches are gathered into zh with a length-based sort prefix, extended
    ''' over following words into zg, scored by overlap, and the unseen ones are appended.
    ''' </summary>
    Public Sub findWordInGlossary(totalWordsx As Integer)

        Dim getResults As Boolean
        Dim shortTerm As Boolean = False
        Dim multiTerm As Integer = 0
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer = 1
        Dim pi As Integer
        Dim qalength As Integer
        Dim thisPrimary As String
        Dim thisTranslation As String
        Dim thisCandidate As String

        thisCandidate = ""
        ' Guarantees room for up to 998 matches plus the two empty terminators written after the
        ' loop.
        If zh.Length < 999 Then
            ReDim zh(999)
        End If

        thisPrimary = srcWords(totalWordsx).ToLower

        qalength = thisPrimary.Length
        ' Words under five letters must match a whole record term followed by a space or w09.
        ' Longer words only need their first four letters at the start of a record, and the finer
        ' test happens inside the loop.
        If qalength < 5 Then
            shortTerm = True
        End If
        If shortTerm = True Then
            i1 = CatGloIndex(whichGlo).IndexOf(w13 + thisPrimary + " ") + 1
            If i1 = 0 Then
                i1 = CatGloIndex(whichGlo).IndexOf(w13 + thisPrimary + w09) + 1
            End If
        Else
            i1 = CatGloIndex(whichGlo).IndexOf(w13 + wMid(thisPrimary, 1, 4)) + 1
        End If

        ' Makes rankCandidate build wildcard patterns from shortened source words for every
        ' candidate of this search.
        catGloautoFuzzyThreshold = True

        ' i1 is the 1-based position of the w13 opening the current record, so used as a 0-based
        ' start index it points just past that delimiter; i3 finds the next w09 and i2 the next
        ' record.
        While i1 > 0
            i3 = CatGloIndex(whichGlo).IndexOf(w09, i1) + 1
            i2 = CatGloIndex(whichGlo).IndexOf(w13, i1) + 1
            ' Accepts the record only when its term is non-empty and its w09 lies before the next
            ' record starts.
            If i3 > i1 + 1 And i3 < i2 Then
                thisTranslation = wMid(CatGloIndex(whichGlo), i1 + 1, i3 - i1 - 1).Trim
                SimpleQuotesDashesApostrophes(thisTranslation)
                ' An asterisk past the second character marks a prefix entry: a leading part of
                ' the text before it must start the source word.
                If thisTranslation.IndexOf("*") > 1 Then
                    i3 = thisTranslation.IndexOf("*")
                    getResults = (thisPrimary.IndexOf(thisTranslation.Substring(0, i3 - 1), StringComparison.OrdinalIgnoreCase) = 0)
                Else
                    ' A term containing spaces is tested against the following source words; the
                    ' current word is covered only by the index search above.
                    If thisTranslation.IndexOf(" ") > -1 Then
                        getResults = evaluateExpression(totalWordsx + 1, thisTranslation + " ")
                    Else
                        ' Single-word terms match when the weakly fuzzed term starts the source
                        ' word; for example, glossary "documents" gives "documen", which begins
                        ' "document".
                        getResults = (thisPrimary.IndexOf(fuzzyUpTerm(thisTranslation, False), StringComparison.OrdinalIgnoreCase) = 0)
                    End If
                End If
                If getResults = True Then
                    Dim cItem As String
                    ' Reads the whole record from the case-preserving index and keeps it up to and
                    ' including its second w09, so cItem carries the term and its first
                    ' translation field. With fewer than two w09 the record is left whole.
                    cItem = wMid(CatGloIndexCase(whichGlo), i1 + 1, i2 - i1 - 1)
                    i2 = cItem.IndexOf(w09) + 1
                    If i2 > 0 Then
                        i2 = cItem.IndexOf(w09, i2) + 1
                    End If
                    If i2 = 0 Then
                        i2 = cItem.Length - 1
                    End If
                    If cItem.Length > i2 + 1 Then
                        cItem = wMid(cItem, 1, i2)
                    End If
                    ' The prefix is 103 minus the term length, capped at 99, so after the
                    ' ascending sort longer terms come first. A 10-letter term gets "93", a
                    ' 5-letter one "98", and any term of four letters or fewer "99". Later steps
                    ' drop these two characters with Substring(2).
                    zh(multiTerm) = CStr(Math.Min(99, 103 - thisTranslation.Length)) & thisTranslation + w07 + cItem
                    ' Removes spaces on either side of the field separator.
                    If zh(multiTerm).IndexOf(" " + w09) > -1 Then
                        ReplaceIfFound(zh(multiTerm), " " + w09, w09, 0)
                    End If
                    If zh(multiTerm).IndexOf(w09 + " ") > -1 Then
                        ReplaceIfFound(zh(multiTerm), w09 + " ", w09, 0)
                    End If
                    multiTerm += 1
                    ' Stops at 998 entries so zh(998) and zh(999) remain free for the terminators.
                    If multiTerm > 997 Then
                        Exit While
                    End If
                End If
            End If
            ' Continues searching from i1, past the current record's opening delimiter, using the
            ' same pattern choice as the first search; for short terms the space form is tried
            ' before the w09 form.
            If shortTerm = True Then
                i2 = CatGloIndex(whichGlo).IndexOf(w13 + thisPrimary + " ", i1) + 1
                If i2 = 0 Then
                    i1 = CatGloIndex(whichGlo).IndexOf(w13 + thisPrimary + w09, i1) + 1
                Else
                    i1 = i2
                End If
            Else
                i1 = CatGloIndex(whichGlo).IndexOf(w13 + wMid(thisPrimary, 1, 4), i1) + 1
            End If
        End While
        ' Two empty strings end the list for the loops below; multiTerm then becomes the index of
        ' the last match, or -1 when there is none.
        zh(multiTerm) = ""
        zh(multiTerm + 1) = ""
        multiTerm -= 1
        If multiTerm < 0 Then
            Exit Sub
        End If
        If multiTerm > 0 Then
            ' Sorting only the filled slots keeps the terminators in place.
            Array.Sort(zh, 0, multiTerm + 1)
        End If

        'reconstituting candidates
        If zg.Length < 900 Then
            ' zg is grown to 1000 slots whenever it holds fewer than 900.
            ReDim zg(999)
        End If
        multiTerm = 0
        ' Stops at the first Nothing or empty slot, which is the terminator.
        For x As Integer = 0 To 998
            If zh(x) Is Nothing Then
                Exit For
            End If
            If zh(x).Length < 2 Then
                Exit For
            End If
            i2 = zh(x).IndexOf(w07)
            If i2 = 0 Then
                i2 = zh(x).Length - 1
            End If
            ' rankCandidate gets the entry without its sort prefix and returns the longest run of
            ' source words the candidate covers, joined to it by w03. It returns an empty string
            ' otherwise, and that drops the entry.
            thisCandidate = rankCandidate(totalWordsx, zh(x).Substring(2))
            If thisCandidate.Length > 0 Then
                zg(multiTerm) = thisCandidate
                multiTerm += 1
            End If
        Next
        zg(multiTerm) = ""
        zg(multiTerm + 1) = ""

        'bubbling up the matches with most words
        i1 = 0
        multiTerm = 0
        For i1 = 0 To zg.Length - 1
            If zg(i1) Is Nothing Then
                Exit For
            End If
            i2 = 0
            If zg(i1).Length > 0 Then
                i2 = zg(i1).IndexOf(w07) + 1
                If i2 > 0 Then
                    ' Before its first w07 each entry holds "source words w03 glossary term", so
                    ' splitting on w03 puts the two sides in zh(0) and zh(1); an entry without w07
                    ' becomes a single part and is blanked below.
                    zh = wMid(zg(i1), 1, i2 - 1).Split(w03)
                Else
                    zh = "A".Split(cTab)
                End If
            Else
                Exit For
            End If

            If zh.Length = 2 And i2 > 0 Then
                i2 = 0
                Dim q0H1 As Integer = 0
                ' Counts three-character chunks taken at positions 1, 4, 7… of each side that
                ' occur anywhere in the other side, case-insensitively, stopping once the position
                ' passes 120.
                For i3 = 1 To zh(0).Length - 2 Step 3
                    If zh(1).IndexOf(wMid(zh(0), i3, 3), 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                        i2 += 1
                    End If
                    If i3 > 120 Then
                        Exit For
                    End If
                Next
                For pi = 1 To zh(1).Length - 2 Step 3
                    If zh(0).IndexOf(wMid(zh(1), pi, 3), 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                        q0H1 += 1
                    End If
                    If pi > 120 Then
                        Exit For
                    End If
                Next
                ' More overlap gives a smaller score, padded to four digits, so the ascending sort
                ' puts the best match first. Example: source "red apple" against term "red apple"
                ' yields chunks "red", " ap" and "ple", found 3 times each way, for a score of
                ' 9993.
                i2 = 9999 - q0H1 - i2
                zg(i1) = CStr(i2).PadLeft(4, "0"c) & zg(i1)
                multiTerm += 1
            Else
                zg(i1) = ""
            End If
        Next
        multiTerm -= 1
        If multiTerm > 0 Then
            Array.Sort(zg, 0, multiTerm + 1)
        End If
        i2 = 0
        multiTerm = 0
        ' Walks the sorted list until it reaches an entry with no w03 after its score, which
        ' includes the empty terminators.
        For i1 = 0 To zg.Length - 1
            i3 = zg(i1).IndexOf(w03) + 1
            If i3 > 3 Then
                ' The text from the w03 onward plus w05 is the duplicate key; it is checked
                ' against both candidate lists, so a term already offered from either glossary is
                ' skipped.
                If gloCandidates(0).IndexOf(wMid(zg(i1), i3, -1) + w05) = -1 And gloCandidates(1).IndexOf(wMid(zg(i1), i3, -1) + w05) = -1 Then
                    If multiTerm = 0 And whichGlo > -1 Then
                        ' Only the first new candidate also goes to qagloCandidates; starting at
                        ' the fifth character drops the four-digit score.
                        qagloCandidates += wMid(zg(i1), 5, -1) + w05
                    End If
                    multiTerm += 1
                    gloCandidates(whichGlo) += wMid(zg(i1), 5, -1) + w05 + w04
                    i2 += 1
                End If
                ' At most three new candidates are added per source word.
                If i2 > 2 Then
                    Exit Sub
                End If
            Else
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Grows the match from source word totalWordsx forward, appending one more word at each step
    ''' and testing whether thisCandidate still fits. The last fitting run is returned as "words w03
    ''' candidate", or an empty string when even the first word fails. In fuzzy mode each word
    ''' becomes a Like wildcard: words over 8 letters keep 5, words of 6 to 8 keep 4, shorter words
    ''' stay whole, and each is followed by "*". Example: "apples tree" gives "appl* tree*".
    ''' </summary>
    Public Function rankCandidate(totalWordsx As Integer, thisCandidate As String) As String

        'This frames the current search term withing the candidate glossary term
        'in other words, the term may be part of a larger term in the glossary... let's see if it is.

        Dim pairCount As Integer = 1
        Dim expression As String = ""
        Dim strippedExpression As String = ""
        Dim foundPhrase As String = ""
        Dim srcTermLength As Integer

        SimpleQuotesDashesApostrophes(thisCandidate)

        While totalWordsx <= srcWords.Length - 1
            If srcWords(totalWordsx).Length > 0 Then
                If catGloautoFuzzyThreshold = True Then
                    srcTermLength = srcWords(totalWordsx).Length
                    If srcTermLength > 8 Then
                        srcTermLength = 5
                    ElseIf srcTermLength > 5 Then
                        srcTermLength = 4
                    End If
                    expression += wMid(srcWords(totalWordsx), 1, srcTermLength) + "* "
                Else
                    expression += srcWords(totalWordsx) + " "
                End If
                ' strippedExpression keeps the unshortened words, which are what the returned
                ' phrase contains.
                strippedExpression = strippedExpression + srcWords(totalWordsx) + " "
                SimpleQuotesDashesApostrophes(strippedExpression)

                ' Both sides are lowercased. The pattern needs a w07 in the candidate followed by
                ' text that fits the expression; without wildcards the candidate must end exactly
                ' with it.
                If thisCandidate.ToLower Like "*" + w07 + expression.ToLower.Trim Then
                    foundPhrase = strippedExpression.Trim + w03 + thisCandidate.Trim
                Else
                    Exit While
                End If
            Else
                Exit While
            End If
            ' Caps the phrase at 257 words.
            If pairCount > 256 Then
                Exit While
            End If
            totalWordsx += 1
            pairCount += 1
        End While
        Return foundPhrase.Trim

    End Function

    ''' <summary>
    ''' Builds the placeables table for the segment, and only in autoMode 0. ListReplace rewrites
    ''' punctuation and tag markers so they separate into tokens. Tokens that isPlaceable accepts
    ''' are stored in sourcePlaceables columns 0 and 2, and column 1 then gets the text used to find
    ''' them in the target. zh is overwritten.
    ''' </summary>
    Public Sub getSourcePlaceables(theSeg As String)

        Dim i As Integer
        Dim pi As Integer
        Dim GeMPlaceables As String = ""

        If autoMode <> 0 Then
            Exit Sub
        End If

        GeMPlaceables = "-: ,': ,/: ,<: >,>:> ,lessThan: lessThan,moreThan:moreThan ,&: &,;:; "
        ' lessThan and moreThan are written as words in the list and replaced here by those
        ' variables' values.
        GeMPlaceables = GeMPlaceables.Replace("lessThan", lessThan)
        GeMPlaceables = GeMPlaceables.Replace("moreThan", moreThan)

        ListReplace(theSeg, GeMPlaceables, 0)
        If theSeg.IndexOf(" ") > -1 Then
            StripMultipleSpaces(theSeg)
        End If

        zh = theSeg.Split(" "c)
        'reset arrays
        totalPlaceables = 0

        For i = 0 To zh.Length - 1
            If isPlaceable(zh(i), 2) = True Then
                sourcePlaceables(totalPlaceables, 0) = zh(i)
                sourcePlaceables(totalPlaceables, 2) = zh(i)
                totalPlaceables += 1
            End If
            ' Stops after 291 placeables, leaving rows for the two empty terminators.
            If totalPlaceables > 290 Then
                Exit For
            End If
        Next
        ' The empty entries end the table for the loop below, which also stops at row 299.
        sourcePlaceables(totalPlaceables, 0) = ""
        sourcePlaceables(totalPlaceables + 1, 0) = ""
        currentPlaceable = -1

        'since numeric can not be used to find target placeables, asign the real text to target placeables
        i = 0
        Do While sourcePlaceables(i, 0).Length > 0 And i < 299
            pi = 0
            If sourcePlaceables(i, 0).IndexOf(lessThan) > -1 Then
                ' A placeable containing lessThan takes the two characters after its first as a
                ' tag number, and number n maps to tagList row n-1; a result of 0 keeps the token
                ' itself.
                pi = wIntVal(sourcePlaceables(i, 0).Substring(1, 2))
            End If
            If pi > 0 Then
                sourcePlaceables(i, 1) = tagList(pi - 1, 0)
            Else
                sourcePlaceables(i, 1) = sourcePlaceables(i, 0)
            End If
            i += 1
        Loop

    End Sub

    ''' <summary>
    ''' For each candidate in zh, records the entry in foundEntries, advancing l. It then wraps the
    ''' first whole-term occurrence of the candidate's source text in sourceInBrowserHighlighted in
    ''' a span titled with the target and coloured by a placeholder naming the glossary. entryIdx
    ''' counts the highlights. Each entry has one character before its source term, and the term
    ''' runs to the first w03. Positions come from thisSource, so both strings receive the same
    ''' splice and must stay the same length.
    ''' </summary>
    Public Sub addTermsToSourceAndHighlight(ByRef l As Integer, ByRef entryIdx As Integer)

        Dim i As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim SRCterm As String = ""
        Dim TRGterm As String = ""
        Dim thisTerm As String = ""
        Dim thisSource As String
        Dim targetPrefix As String

        thisSource = sourceInBrowserHighlighted
        blankOutAllTags(thisSource)
        'since highlighting happens after the placement, the attributes may be here,
        'separately from normal tag logic: blank them out too for english detection
        SimpleQuotesDashesApostrophes(thisSource)

        For i = 0 To zh.Length - 1
            If zh(i).Length > 3 Then
                i1 = zh(i).IndexOf(w03) + 1
                i2 = 0
                If i1 > 2 Then
                    SRCterm = wMid(zh(i), 2, i1 - 2)
                    foundEntries(l) = whichGlo & wMid(zh(i), i1 + 1, -1)
                    l += 1
                    ' InstrWholeTerm gives the 1-based start of the term, and 0 when it is absent.
                    i1 = InstrWholeTerm(thisSource, SRCterm, 1, 1)
                    If SRCterm.Length > 1 Then
                        ' Starting at the term's last character, scans to the first character that
                        ' is in both LeftWordBorder and RightWordBorder; i2 ends as the exclusive
                        ' end of the highlight.
                        For i2 = i1 + SRCterm.Length - 1 To thisSource.Length
                            If i2 > 0 Then
                                If LeftWordBorder.IndexOf(wMid(thisSource, i2, 1)) > -1 Then
                                    If RightWordBorder.IndexOf(wMid(thisSource, i2, 1)) > -1 Then
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' A one-character term is highlighted only when languageFamily(0) is 3,
                        ' and then the highlight covers just that character.
                        If languageFamily(0) = 3 Then
                            i2 = i1 + 1
                        End If
                    End If
                End If
                If i1 > 0 And i2 > i1 And SRCterm.Length > 0 Then
                    i3 = zh(i).IndexOf(w09) + 1
                    If i3 > 0 Then
                        ' The tooltip is the text after the first w09, cut at the next w09;
                        ' without any w09 it is a single space.
                        TRGterm = wMid(zh(i), i3 + 1, -1)
                        truncateStr(TRGterm, w09, 0, 0)
                    Else
                        TRGterm = " "
                    End If
                    ' WebUtility.HtmlEncode keeps quotes and angle brackets in the target from
                    ' breaking the title attribute.
                    targetPrefix = "<span id=""wf"" title=""" & System.Net.WebUtility.HtmlEncode(TRGterm) + """ style=""background-color: {hColor" & whichGlo & "};"">"
                    If i1 > 1 Then
                        sourceInBrowserHighlighted = wMid(sourceInBrowserHighlighted, 1, i1 - 1) + targetPrefix _
                            + wMid(sourceInBrowserHighlighted, i1, i2 - i1) + "</span>" + wMid(sourceInBrowserHighlighted, i2, -1)

                        thisSource = wMid(thisSource, 1, i1 - 1) + targetPrefix _
                            + wMid(thisSource, i1, i2 - i1) + "</span>" + wMid(thisSource, i2, -1)
                    Else
                        sourceInBrowserHighlighted = targetPrefix + wMid(sourceInBrowserHighlighted, i1, i2 - i1) + "</span>" + wMid(sourceInBrowserHighlighted, i2, -1)

                        thisSource = targetPrefix + wMid(thisSource, i1, i2 - i1) + "</span>" + wMid(thisSource, i2, -1)
                    End If
                    ' Blanks the tags again so the new span markup is not matched by a later term.
                    blankOutAllTags(thisSource)
                    entryIdx += 1
                End If
            End If
            ' At most 99 candidates are processed per call, and the call ends once l passes 98.
            If i > 98 Then
                Exit For
            End If
            If l > 98 Then
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' Highlights remote terms from zh, each a tab-separated pair of source term and target, inside
    ''' the passed string. A term already present in foundEntries, searched from each entry's second
    ''' character, is skipped. Otherwise it takes the first empty foundEntries slot, is appended to
    ''' gloCandidates(whichGlo), and its first occurrence is wrapped in a span carrying the {hColor}
    ''' placeholder. n counts the spans, and entriesToHighlight(n) is cleared as a terminator.
    ''' </summary>
    Public Sub addRemoteTermsToSourceAndHighlight(ByRef sourceInBrowserHighlighted As String)
        Dim i As Integer
        Dim m As Integer
        Dim k As Integer
        Dim n As Integer = 0
        Dim gPost As String = ""
        For i = 0 To zh.Length - 1
            If zh(i).Length > 3 Then
                zg = zh(i).Split(cTab)
                If zg.Length > 1 Then
                    For k = 0 To foundEntries.Length - 1
                        If foundEntries(k).Length < 1 Then
                            Exit For
                        End If
                        If foundEntries(k).IndexOf(zg(0), 1, StringComparison.OrdinalIgnoreCase) > -1 Then
                            ' Setting k to -1 marks the term as already known so the block below
                            ' is skipped; when the loop exits normally, k holds the first empty
                            ' slot.
                            k = -1
                            Exit For
                        End If
                    Next
                End If
                m = 0
                If k >= 0 And zg.Length > 1 Then
                    ' Claims the slot with "3" after w04, so a later term equal to this one is
                    ' seen as found.
                    foundEntries(k) = w04 + "3" + zg(0) + w03 + zg(0)
                    gloCandidates(whichGlo) += zg(0) + w03 + zg(1) + w07 + zh(i) + w05 + w04
                    ' m is the 1-based start of the term and 0 when it is absent, a case the check
                    ' below rejects along with terms of two characters or fewer. The highlight
                    ' ends at the first LeftWordBorder character after the term's last character.
                    m = sourceInBrowserHighlighted.IndexOf(zg(0), 0, StringComparison.OrdinalIgnoreCase) + 1
                    For k = m + zg(0).Length - 1 To sourceInBrowserHighlighted.Length - 1
                        If LeftWordBorder.IndexOf(wMid(sourceInBrowserHighlighted, k, 1)) > -1 Then
                            Exit For
                        End If
                    Next
                End If
                If m > 0 And k > m And zg(0).Length > 2 Then
                    If m > 1 Then
                        sourceInBrowserHighlighted = wMid(sourceInBrowserHighlighted, 1, m - 1) + "<span id=wf style=""background-color: {hColor};"">" + wMid(sourceInBrowserHighlighted, m, k - m) + "</span>" + wMid(sourceInBrowserHighlighted, k, -1)
                    Else
                        sourceInBrowserHighlighted = "<span id=wf style=""background-color: {hColor};"">" + wMid(sourceInBrowserHighlighted, m, k - m) + "</span>" + wMid(sourceInBrowserHighlighted, k, -1)
                    End If
                    n += 1
                End If
            End If
            If i > 98 Then
                Exit For
            End If
        Next

        entriesToHighlight(n) = ""
    End Sub

    ''' <summary>
    ''' Empties the first two cells of the glossary grid row by row, stopping at the first row whose
    ''' second cell is already empty.
    ''' </summary>
    Public Sub clearPostIt()

        For i As Integer = 0 To qaform.dgvGlo.Rows.Count - 1
            If qaform.dgvGlo.Rows(i).Cells(1).Value.ToString.Length > 0 Then
                qaform.dgvGlo.Rows(i).Cells(0).Value = ""
                qaform.dgvGlo.Rows(i).Cells(1).Value = ""
            Else
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Prepares the editor for the translation unit held in tuFields. It resets per-unit TM, MT, QA
    ''' and display state, then converts source and target for display and calls
    ''' getAndHighlightSourceTerminology before tags are stripped. Next it builds the placeables
    ''' table and renders the source. leverageUnit then picks the segment colour, the target is
    ''' rendered with it, and it decides once whether the model buttons show. In autoMode 2 it
    ''' returns early when the unit already has a target.
    ''' </summary>
    Public Sub openTranslationUnit()
        Dim i As Integer
        Dim pv As Integer = 0

        dgv2ColIdx = 1
        prevWebCursor.X = 0
        prevWebCursor.Y = 0
        ' tmpCatPrefill works once: it turns catPrefill on for this unit and is then cleared.
        If tmpCatPrefill = True Then
            catPrefill = True
            tmpCatPrefill = False
        End If
        manualMTquery = False
        catWasPrefilled = False
        'empty tmTUs storage
        firstMTindex = 50
        tmTUs(50) = ""
        catListOfTMmatches = ""
        catListOfTargets = w05
        catFoundTUs = 0
        acDoubleHeight = 0
        catTopRatedTU = 0
        previewHTML = ""
        srcSegmentWYSIWYG = ""
        trgSegmentWYSIWYG = ""
        paragraphStyle = ""

        catTopOfAC = 0
        wasWarnedForTags = False

        'empty current MT source
        mtProperties(22).mtUrl = ""
        mtProperties(22).mtHeader = ""
        mtProperties(22).mtPost = ""

        'empty current QA returns
        If QAreturns IsNot Nothing Then
            If QAreturns.Length > 1 Then
                pv = -1
            End If
        End If
        ReDim QAreturns(5000)
        QAreturns(0) = ""
        QAreturns(1) = ""
        If pv = -1 And qaFullPopupWarnings = True Then
            clearPostIt() ' forces the QAform to dump current glossary hits
        End If

        qaTimerInSeconds = Date.Now.TimeOfDay.TotalSeconds
        oldQAtarget = "*!%:?"

        catModels = 0
        preFetchSource = ""
        'prefetch TM if at all active
        If fileName(mtFnnb, 0).Length > 0 And flObject(mtFnnb).bStatus < 1 Then
            ' openBinaryFile works on fileChannel, so the channel is switched to mtFnnb for the
            ' call and restored afterwards.
            i = fileChannel
            fileChannel = mtFnnb
            openBinaryFile(True)
            fileChannel = i
        End If

        srcPreppedForMT = ""
        trgPreppedForMT = ""

        sourceAsSeenInBrowser = ""

        mtChannel = 0
        oMtChannel = 0

        resetTwoDimStringArray(tagList, 0)
        resetTwoDimStringArray(tagList, 100)
        resetTwoDimStringArray(regularTags, 0)

        resetStringArray(tmTUs, -1, False)
        resetStringArray(mtTUs, -1, False)
        tmTUs(21) = ""
        mtTUs(21) = ""
        tmTUs(22) = ""
        mtTUs(22) = ""

        ' In autoMode 2, goGetOneTU loads the unit first, and a unit with a non-empty target is
        ' left untouched.
        If autoMode = 2 Then
            goGetOneTU()
            If tuFields(tuTargetIdx).Trim.Length > 0 Then
                Exit Sub
            End If
        End If

        blockEvents = True
        'unpack new XLIFF data - this time from tuFields
        docSourceXLIFF = tuFields(tuSourceIdx).Trim(allWhite)
        docTargetXLIFF = tuFields(tuTargetIdx).Trim(allWhite)

        webBrowserSourceHTML = ""
        deletedTargetOriginal = ""
        deleteTargetState = 0
        deletedCopyTarget = ""

        sourceAsSeenInBrowser = tagXLIFFSegment_To_Display(docSourceXLIFF, 0, 1, False) 'convert it entirely into WFC tags for ease of display
        srcHasTags = (sourceAsSeenInBrowser.IndexOf(lessThan) > -1)

        'since I have the source segment here, I can do the search right now since tags will not be removed for this part;
        'search once and forever regardless of what the glosary combo is set to

        'reset gloCandidates
        gloCandidates(0) = w04
        ' Both glossary lists restart as a single w04 before the terminology search appends to
        ' them.
        gloCandidates(1) = w04

        qagloCandidates = ""
        sourceInBrowserHighlighted = ""
        resetStringArray(foundEntries, -1, False)

        ' Word splitting of the source runs only in autoMode 0.
        If autoMode = 0 Then getWordsFromString(sourceAsSeenInBrowser)

        getAndHighlightSourceTerminology()

        targetAsSeenInBrowser = tagXLIFFSegment_To_Display(docTargetXLIFF, 100, 1, False)
        oldTargetAsSeenInBrowser = targetAsSeenInBrowser
        docTargetWFC = convertXLIFFtagsToWFC(targetAsSeenInBrowser)
        docTargetRaw = docTargetWFC
        stripDownSegmentNoTagsNoNumbers(docTargetRaw, False, 2)

        originalWebTargetSegmentHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
        docSourceRaw = removePlusToolsTags(sourceAsSeenInBrowser)
        docSourceWFCTags = convertXLIFFtagsToWFC(sourceAsSeenInBrowser)
        docSourceRawWithTags = docSourceWFCTags
        stripDownSegmentNoTagsNoNumbers(docSourceRawWithTags, True, 0)
        If srcHasTags = True Then 'strip downER!
            docSourceRawNoTags = removePlusToolsTags(docSourceRawWithTags)
        Else
            docSourceRawNoTags = docSourceRawWithTags
        End If
        ' Any remaining "&t" or "&f" sequence causes removeWFCTags to run on the stripped source.
        If docSourceRawNoTags.IndexOf("&t") > -1 Or docSourceRawNoTags.IndexOf("&f") > -1 Then
            docSourceRawNoTags = removeWFCTags(docSourceRawNoTags) 'this protects against user error, by eliminating applied Solnorix colors
        End If

        getSourcePlaceables(docSourceRawNoTags)

        ' The source HTML is built from sourceInBrowserHighlighted, the text the terminology
        ' search has just marked up.
        webBrowserSourceHTML = tagXLIFFSegment_To_HTML(sourceInBrowserHighlighted, 0, editorHTMLforecolor, webSourceBackHTMLColor, True)
        sourceSegmentInnerHTML = grabInnerPairedTagWithAttribute(webBrowserSourceHTML, "<div", "id=""segment")
        If autoMode = 0 And (isWYSIWYG = True Or catShowPreviewCompanion = True) Then
            XLIFF2HTML(0, sourceSegmentInnerHTML)
        End If
        ' The preview browsers get their page template only while they have no document: the
        ' "sEgSoUrCe" placeholder becomes "segment" and each body gets its own background colour.
        If Solnorix.WebSrcWYSIWYG.Document Is Nothing Then
            'ONLY the first time!
            Dim customizedHTML As String = wReplace(previewHTMLroot, "sEgSoUrCe", "segment", 0, 0, 0) & "</table></body></html>"
            customizedHTML = wReplace(customizedHTML, "<body style=""", "<body style=""background-color:" & htmlColor(editorSourceColorBack) + "; ", 0, 0, 0)
            writeIntoWebBrowser(customizedHTML, Solnorix.WebSrcWYSIWYG)
            customizedHTML = wReplace(previewHTMLroot, "sEgSoUrCe", "segment", 0, 0, 0) & "</table></body></html>"
            customizedHTML = wReplace(customizedHTML, "<body style=""", "<body style=""background-color:" + webTargetBackHTMLcolor + "; ", 0, 0, 0)
            writeIntoWebBrowser(customizedHTML, Solnorix.WebTrgWYSIWYG)
        End If
        writeIntoWebBrowser(webBrowserSourceHTML, Solnorix.WebBrowserSource)
        ' The browsers are visible only in autoMode 0.
        Solnorix.WebBrowserSource.Visible = autoMode = 0

        sourceSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserSource)

        whichBrowser = "Source"
        Solnorix.myInvokeScript("collapseSrc", False, "")

        whichBrowser = "Target"
        'reset flags
        tmWasQueried = False
        ' After leverageUnit, the top TM hit tmTUs(0) is the paste candidate, with the MT hit at
        ' firstMTindex (set to 50 above) as the fallback; when TM is in use, this candidate sets
        ' the segment colour.
        leverageUnit()
        thisCurrentPasteTU = tmTUs(0)
        If thisCurrentPasteTU.Length < 1 And mtTUs(firstMTindex).Length > 0 Then
            thisCurrentPasteTU = mtTUs(firstMTindex)
        End If
        If (catMinimalSetup = False And userUsesTM = True) Or (catMinimalSetup = True And catMinimalUsesTM = True) Then
            setSegmentColor(thisCurrentPasteTU)
        Else
            webTargetBackHTMLcolor = htmlColor(editorTarget0ColorBack)
            webEditorTargetBackColor = editorTarget0ColorBack
        End If
        ' The target is rendered only now because its background, webTargetBackHTMLcolor, depends
        ' on the leverage result.
        targetAsSeenInBrowser = tagXLIFFSegment_To_Display(docTargetXLIFF, 100, 1, False)
        webBrowserTargetHTML = tagXLIFFSegment_To_HTML(targetAsSeenInBrowser, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
        writeIntoWebBrowser(webBrowserTargetHTML, Solnorix.WebBrowserTarget)
        Solnorix.WebBrowserTarget.Visible = autoMode = 0

        targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)

        suspendDisplay = False

        ' Runs only while showModels is 0, and sets it to 1 or 2. autoMode is borrowed as scratch
        ' to hold the 1-based position of "[id=" in each active engine's definition, and the
        ' character at that position plus five is tested against "12345". autoMode goes back to 0
        ' afterwards, the value the If condition required. Fewer than two such engines hides
        ' buttons 9 to 13.
        If autoMode = 0 And showModels = 0 Then
            pv = 0
            For i = 0 To 19
                If isMTactive(i) Then
                    autoMode = mtProperties(i).mtDef.IndexOf("[id=") + 1
                    If "12345".IndexOf(wMid(mtProperties(i).mtDef, autoMode + 5, 1)) > -1 Then
                        pv += 1
                    End If
                End If
            Next
            autoMode = 0
            If pv < 2 Then
                showModels = 2
                Solnorix.tButton9.Visible = False
                Solnorix.tButton10.Visible = False
                Solnorix.tButton11.Visible = False
                Solnorix.tButton12.Visible = False
                Solnorix.tButton13.Visible = False
            Else

                showModels = 1
            End If
        End If
        ' setToolStrip runs while suspendDisplay is False, and display is suspended again
        ' afterwards.
        Solnorix.setToolStrip()
        suspendDisplay = True

    End Sub

    ''' <summary>
    ''' Shows a companion form when it has no handle yet. blockEvents is saved, forced True, and
    ''' restored on every exit. tmCompanion and gloCompanion are not opened while the main form is
    ''' maximized. reSegment and mtThisSegment open modally and return at once; other forms open
    ''' modelessly. doNotCloseForm stays True while the form is shown, and exceptions during showing
    ''' are ignored.
    ''' </summary>
    Public Sub openCompanion(companionForm As Form, dialogName As String)

        Dim c1 As Boolean = blockEvents
        blockEvents = True
        If ",tmCompanion,gloCompanion,".IndexOf(dialogName) > -1 Then
            If Solnorix.WindowState = FormWindowState.Maximized Then
                blockEvents = c1
                Exit Sub
            End If
        End If
        busFormDialogName = dialogName

        doNotCloseForm = True
        Try 'the belt and suspenders solution... 1 second text
            If companionForm.IsHandleCreated = False Then
                'these forms can be the custom actuators: reSegment, mtThisSegment. must be forms with return property
                'so: ShowDialog() must be used, not Show()
                If busFormDialogName.Length > 2 Then
                    If "reSegment,mtThisSegment,".IndexOf(busFormDialogName) > -1 Then
                        companionForm.ShowDialog()
                        companionForm.BringToFront()
                        doNotCloseForm = False
                        blockEvents = c1
                        Exit Sub
                    End If
                End If
                companionForm.Show()
                companionForm.BringToFront()
            End If
        Catch ex As Exception
        End Try
        doNotCloseForm = False

        ' BackgroundImageLayout alternates between Center and None on every call that reaches this
        ' point.
        If companionForm.BackgroundImageLayout = ImageLayout.Center Then
            companionForm.BackgroundImageLayout = ImageLayout.None
        Else
            companionForm.BackgroundImageLayout = ImageLayout.Center
        End If

        needsFocusToTarget = True
        blockEvents = c1

    End Sub

End Module
