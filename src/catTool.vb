Partial Public Module catTool
    ' #######################################################################################################################################################
    Public Function fuzzyUpTerm(theTerm As String, strongFuzzy As Boolean) As String
        ' When a term is 5 letters or longer, we can afford
        ' to broaden the query, so that we bring in more
        ' matches. Since we will be sorting the glossary
        ' resulting index so that the longest matches are
        ' displayed first, there is little risk of being
        ' flooded by totally irrelevant entries.
        Dim tLimit As Integer = theTerm.Length

        ' Case order matters because the first true branch wins. In strong mode, 9+ letters keep
        ' 6, 8 keep 5, 7 keep 4, 6 keep 3 and 5 keep 2, while 2 to 4 stay whole. The weak branch
        ' keeps one letter more in each case.
        If strongFuzzy Then
            Select Case tLimit
                ' An empty or one-character term is returned unchanged.
                Case Is < 2
                    fuzzyUpTerm = theTerm
                    Exit Function
                Case Is > 8
                    tLimit = 6
                Case Is > 7
                    tLimit = 5
                Case Is > 6
                    tLimit = 4
                Case Is > 5
                    tLimit = 3
                Case Is > 4
                    tLimit = 2
                    ' Otherwise use the whole term, as long as it is not
                    ' one single character.
            End Select
        Else
            Select Case tLimit
                Case Is < 2
                    fuzzyUpTerm = theTerm
                    Exit Function
                Case Is > 8
                    tLimit = 7
                Case Is > 7
                    tLimit = 6
                Case Is > 6
                    tLimit = 5
                Case Is > 5
                    tLimit = 4
                Case Is > 4
                    tLimit = 3
                    ' Otherwise use the whole term, as long as it is not
                    ' one single character.
            End Select
        End If
        ' At least one character is always kept.
        If tLimit < 1 Then tLimit = 1
        fuzzyUpTerm = wMid(theTerm, 1, tLimit)
    End Function
    ' #######################################################################################################################################################
    Public Function evaluateExpression(docTermIdx As Integer, gloTerm As String) As Boolean
        Dim i As Integer
        Dim z As Integer
        ' A single-word key gives z = 0, so the loop does not run and the result stays True.
        evaluateExpression = True
        ' The caller appends a space, so Split gives the word count plus one; minus 2 is the
        ' number of words after the first. For example, "red wine " gives 3 parts and z = 1, so
        ' one following source word is checked.
        z = gloTerm.Split(" ").Length - 2
        For i = 1 To z
            ' Running past the last source word fails only on the first check. A phrase cut short
            ' later by the end of the segment still counts as a match.
            If docTermIdx > srcWords.Length - 1 Then
                If i = 1 Then
                    evaluateExpression = False
                End If
                Exit For
            End If
            ' Each following source word, reduced by fuzzyUpTerm, must appear after a space
            ' somewhere in the entry. Word order is not checked, and IndexOf + 1 = 0 means not
            ' found.
            If gloTerm.IndexOf(" " + fuzzyUpTerm(srcWords(docTermIdx), True), 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                evaluateExpression = False
                Exit For
            End If
            docTermIdx += 1
        Next
    End Function
    ' #######################################################################################################################################################
    Public Sub findWordInGlossary(totalWordsx As Integer)
        ' When called, the glossary index has already been
        ' loaded into variable CatGloIndex. No autodiscovery
        ' is used since we already know what language is the target.
        ''
        ' This function will find in the glossary all entries that start with the
        ' same four characters as the word it is trying to translate (or with the
        ' whole word, for short words). The entries found are ranked and sorted,
        ' and the best candidates are added to the list of glossary candidates.
        Dim sHasNoFollowing As Boolean = False       ' Indicates if the match must not be followed by other characters
        Dim foundInGloLevel1 As Integer = 1
        Dim foundInGloLevel2 As Integer
        Dim foundInGloLevel2start As Integer
        Dim foundInGloLevel2stop As Integer
        Dim lastPos As Integer
        Dim p As Boolean
        Dim m As String
        Dim t As Integer
        Dim n As Integer ' Mark found entry first character position
        Dim e As Integer
        Dim chk13 As String = ""
        ' This gives 1000 slots. The search stops at 998 entries, so the two end markers written
        ' after the loop stay in range.
        If zh.Length < 999 Then
            ReDim zh(999)
        End If
        m = srcWords(totalWordsx).ToLower
        ' Words under 5 characters must match a whole index key followed by a space or w09. Longer
        ' words only need to match its first four letters.
        If m.Length < 5 Then sHasNoFollowing = True

        ''
        ' For short words, like pronouns, "the", "a", and "as", we want to make sure they are not followed by other letters.
        If sHasNoFollowing Then
            ' Index keys start after a w13. The +1 turns positions into 1-based ones, and 0 means
            ' not found.
            n = CatGloIndex(whichGlo).IndexOf(w13 + m + " ") + 1
            If n = 0 Then n = CatGloIndex(whichGlo).IndexOf(w13 + m + w09) + 1
        Else
            ' Adjust here the rule that tells how many letters should be in the "dictionary entry" that is matched
            ' In this specific case, we look for the first four:
            n = CatGloIndex(whichGlo).IndexOf(w13 + wMid(m, 1, 4)) + 1
        End If
        ' True is the default.
        catGloautoFuzzyThreshold = True
        While n > 0
            ' This takes the end of the key (next w09) and the start of the next entry (next w13).
            foundInGloLevel1 = CatGloIndex(whichGlo).IndexOf(w09, n) + 1
            foundInGloLevel2start = CatGloIndex(whichGlo).IndexOf(w13, n) + 1
            ' The key must be non-empty and end before the next entry starts.
            If foundInGloLevel1 > n + 1 And foundInGloLevel1 < foundInGloLevel2start Then
                ' The dictionary entry was matched; now check if the source segment has it
                chk13 = wMid(CatGloIndex(whichGlo), n + 1, foundInGloLevel1 - n - 1).Trim
                SimpleQuotesDashesApostrophes(chk13)
                ' Determine which kind of entry is queried in the glossary index
                If chk13.IndexOf("*") > 1 Then
                    ' Test the letters preceding "*"
                    foundInGloLevel1 = chk13.IndexOf("*")
                    ' For wildcard keys, the source word must begin with the text before "*" minus
                    ' its last letter. For example, "transl*" requires the word to start with
                    ' "trans".
                    p = m.IndexOf(chk13.Substring(0, foundInGloLevel1 - 1), StringComparison.OrdinalIgnoreCase) = 0
                Else
                    ' Test if the entry has more than one word. If so, evaluate its expression
                    If chk13.IndexOf(" ") > -1 Then
                        ' A trailing space is added so that evaluateExpression counts the words
                        ' correctly. The first word was already matched by the index lookup.
                        p = evaluateExpression(totalWordsx + 1, chk13 + " ")
                    Else
                        ' Test for absolutely single word-entry
                        p = m.IndexOf(fuzzyUpTerm(chk13, False), StringComparison.OrdinalIgnoreCase) = 0
                    End If
                End If
                If p Then
                    ' The positions were found in CatGloIndex but the text is cut from
                    ' CatGloIndexCase, so the two indexes must stay character-aligned entry for
                    ' entry.
                    Dim gloEntry As String = wMid(CatGloIndexCase(whichGlo), n + 1, foundInGloLevel2start - n - 1)
                    ' The entry is kept up to its second w09, i.e. the key plus one field. With
                    ' fewer than two w09, it is kept to its length minus one.
                    foundInGloLevel2start = gloEntry.IndexOf(w09) + 1
                    If foundInGloLevel2start > 0 Then foundInGloLevel2start = gloEntry.IndexOf(w09, foundInGloLevel2start) + 1
                    If foundInGloLevel2start = 0 Then foundInGloLevel2start = gloEntry.Length - 1
                    If gloEntry.Length > foundInGloLevel2start + 1 Then gloEntry = wMid(gloEntry, 1, foundInGloLevel2start)
                    ' Put a number based on the term length at the beginning
                    ' of the string found, so that we can sort the strings
                    ' found from longest to shortest
                    zh(foundInGloLevel2) = Math.Min(99, 103 - chk13.Length) & chk13 & w07 & gloEntry
                    ' Spaces around w09 are removed so that field boundaries compare exactly.
                    If zh(foundInGloLevel2).IndexOf(" " + w09) > -1 Then ReplaceIfFound(zh(foundInGloLevel2), " " + w09, w09, 0)
                    If zh(foundInGloLevel2).IndexOf(w09 + " ") > -1 Then ReplaceIfFound(zh(foundInGloLevel2), w09 + " ", w09, 0)
                    foundInGloLevel2 += 1
                    If foundInGloLevel2 > 997 Then Exit While
                End If
            End If
            If sHasNoFollowing Then
                ' n is 1-based, so a 0-based search from n starts one character after the previous
                ' w13 and does not find it again.
                foundInGloLevel2stop = CatGloIndex(whichGlo).IndexOf(w13 + m + " ", n) + 1
                If foundInGloLevel2stop = 0 Then
                    n = CatGloIndex(whichGlo).IndexOf(w13 + m + w09, n) + 1
                Else
                    n = foundInGloLevel2stop
                End If
            Else
                ' Adjust here the rule that tells how
                ' many letters should be in the "dictionary
                ' entry" that is matched
                n = CatGloIndex(whichGlo).IndexOf(w13 + wMid(m, 1, 4), n) + 1
            End If
        End While
        ' The ranking loop below stops at the first empty or one-character element, so these
        ' blanks end the list.
        zh(foundInGloLevel2) = ""
        zh(foundInGloLevel2 + 1) = ""
        foundInGloLevel2 = foundInGloLevel2 - 1
        If foundInGloLevel2 < 0 Then Exit Sub
        If foundInGloLevel2 > 0 Then Array.Sort(zh, 0, foundInGloLevel2 + 1) '' sort the candidates found from longest to shortest
        If zg.Length < 900 Then ReDim zg(999)
        foundInGloLevel2 = 0
        foundInGloLevel1 = 0
        While foundInGloLevel1 < 999
            If zh(foundInGloLevel1) Is Nothing OrElse zh(foundInGloLevel1).Length < 2 Then Exit While
            n = zh(foundInGloLevel1).IndexOf(w07)
            If n = 0 Then n = zh(foundInGloLevel1).Length - 1
            ' Substring(2) drops the length prefix. rankCandidate returns "" when not even the
            ' first source word matches, and such candidates are not kept.
            chk13 = rankCandidate(totalWordsx, zh(foundInGloLevel1).Substring(2))
            If chk13.Length > 0 Then
                zg(foundInGloLevel2) = chk13
                foundInGloLevel2 += 1
            End If
            foundInGloLevel1 += 1
        End While
        zg(foundInGloLevel2) = ""
        zg(foundInGloLevel2 + 1) = ""
        ''
        ' Now compare the term and the translation candidate of each
        ' string found, and put a value at the beginning of the
        ' string, to achieve relevance sorting
        ''
        ' Reset the total strings found
        foundInGloLevel1 = 0
        foundInGloLevel2 = 0
        n = zg.Length - 1
        foundInGloLevel1 = 0
        While foundInGloLevel1 <= n
            If zg(foundInGloLevel1) Is Nothing Then Exit While
            e = 0
            If zg(foundInGloLevel1).Length <= 0 Then Exit While
            ''
            ' We check the string extracted from the glossary
            ' and isolate the main term into zh(0), and the
            ' translation candidate (if there is one) into zh(1)
            e = zg(foundInGloLevel1).IndexOf(w07) + 1
            If e > 0 Then
                zh = wMid(zg(foundInGloLevel1), 1, e - 1).Split(w03)
            Else
                ' A one-element array makes the pair test below fail, so the entry is blanked.
                zh = "A".Split(cTab)
            End If
            If zh.Length = 2 And e > 0 Then
                e = 0
                lastPos = zh(0).Length - 2
                ' compare groups of three characters
                foundInGloLevel2start = 1
                ' Every third position of the term is taken as a three-character chunk and
                ' searched case-insensitively in the translation. The scan stops once the position
                ' passes 120.
                While foundInGloLevel2start <= lastPos
                    If zh(1).IndexOf(wMid(zh(0), foundInGloLevel2start, 3), 0, StringComparison.OrdinalIgnoreCase) > -1 Then e += 1
                    If foundInGloLevel2start > 120 Then Exit While
                    foundInGloLevel2start += 3
                End While
                t = 0
                lastPos = zh(1).Length - 2
                ' compare groups of three characters
                foundInGloLevel2start = 1
                While foundInGloLevel2start <= lastPos
                    If zh(0).IndexOf(wMid(zh(1), foundInGloLevel2start, 3), 0, StringComparison.OrdinalIgnoreCase) > -1 Then t += 1
                    If foundInGloLevel2start > 120 Then Exit While
                    foundInGloLevel2start += 3
                End While
                ' More shared three-letter chunks give a lower score, and a lower score sorts
                ' first. For example, 3 and 2 hits give 9994, padded to the four characters
                ' "9994".
                e = 9999 - t - e
                zg(foundInGloLevel1) = e.ToString.PadLeft(4, "0"c) + zg(foundInGloLevel1)
                foundInGloLevel2 += 1
            Else
                ' If not a couple, zap it
                zg(foundInGloLevel1) = ""
            End If
            foundInGloLevel1 += 1
        End While
        foundInGloLevel2 = foundInGloLevel2 - 1
        If foundInGloLevel2 > 0 Then
            '' Sort the candidates found ..
            Array.Sort(zg, 0, foundInGloLevel2 + 1)
        End If
        ' Here we can create a list with the maximum values found:
        foundInGloLevel2 = 0
        n = 0
        foundInGloLevel1 = 0
        n = zg.Length - 1
        While foundInGloLevel1 <= n
            ' e is the 1-based position of the first w03. An element without a four-digit score
            ' and a term ends the list.
            e = zg(foundInGloLevel1).IndexOf(w03) + 1 ' first character after the ranking
            ' value at its beginning ...
            If e <= 3 Then Exit While
            ''
            ' We only want to keep unique candidates
            If gloCandidates(0).IndexOf(wMid(zg(foundInGloLevel1), e, -1) + w05) = -1 And gloCandidates(1).IndexOf(wMid(zg(foundInGloLevel1), e, -1) + w05) = -1 Then
                ' Copy also the best option to the quick lookup list
                If foundInGloLevel2 = 0 And whichGlo > -1 Then
                    ' wMid from position 5 drops the four-digit score. Only the first unique
                    ' candidate goes to the quick lookup list.
                    qagloCandidates = qagloCandidates + wMid(zg(foundInGloLevel1), 5, -1) + w05
                End If
                foundInGloLevel2 += 1
                ' A candidate is kept only if its text plus w05 is in neither gloCandidates(0) nor
                ' gloCandidates(1).
                gloCandidates(whichGlo) += wMid(zg(foundInGloLevel1), 5, -1) + w05 + w04 '' add triad to the list of candidates
            End If
            ' At most three candidates are added per word.
            If foundInGloLevel2 > 2 Then Exit While
            foundInGloLevel1 += 1
        End While
    End Sub
    ' #######################################################################################################################################################
    Public Function rankCandidate(totalWordsx As Integer, thisCandidate As String) As String
        Dim t As Integer
        Dim z As Integer = 1
        Dim candidateKeywords As String = ""
        Dim zh As String = ""
        Dim missingSourceTerms As String = ""
        SimpleQuotesDashesApostrophes(thisCandidate)
        While totalWordsx <= srcWords.Length - 1
            ' An empty source word ends the phrase.
            If srcWords(totalWordsx).Length <= 0 Then Exit While
            If catGloautoFuzzyThreshold Then
                t = srcWords(totalWordsx).Length
                If t > 8 Then
                    t = 5
                ElseIf t > 5 Then
                    t = 4
                End If
                ' In fuzzy mode, words of 9 or more letters keep 5, words of 6 to 8 keep 4 and
                ' shorter words stay whole, each followed by "*".
                candidateKeywords = candidateKeywords + wMid(srcWords(totalWordsx), 1, t) + "* "
            Else
                candidateKeywords = candidateKeywords + srcWords(totalWordsx) + " "
            End If
            zh = zh + srcWords(totalWordsx) + " "
            SimpleQuotesDashesApostrophes(zh)
            ' After a w07, the candidate must match the source words in order. Like treats ?, #
            ' and [ in the words as pattern characters.
            If thisCandidate.ToLower Like "*" + w07 + candidateKeywords.ToLower.Trim Then
                ' If found part of the middle part of the string, ...
                missingSourceTerms = zh.Trim + w03 + thisCandidate.Trim
            Else
                Exit While
            End If
            ' This caps the phrase at 257 words.
            If z > 256 Then Exit While
            totalWordsx += 1
            z += 1
        End While
        rankCandidate = missingSourceTerms.Trim
    End Function
    ' #################################################################################################################################################################
    Public Sub getSourcePlaceables(theSeg As String)
        Dim i As Integer
        Dim x As Integer
        If autoMode = 0 Then
            Dim tList As String = ""
            ' These are comma-separated "find:replacement" pairs, mostly adding spaces so that the
            ' characters split as separate tokens. The lessThan and moreThan placeholders are
            ' replaced with the real values first.
            tList = "-: ,': ,/: ,<: >,>:> ,lessThan: lessThan,moreThan:moreThan ,&: &,;:; "
            tList = tList.Replace("lessThan", lessThan)
            tList = tList.Replace("moreThan", moreThan)
            ListReplace(theSeg, tList, 0)
            ' Collapsing repeated spaces keeps Split from producing empty tokens.
            If theSeg.IndexOf(" ") > -1 Then StripMultipleSpaces(theSeg)
            ''
            ' We do not cycle though the words in the source document
            ' because I will be checking no only words but any characters
            ' that are with Tags, etc...
            zh = theSeg.Split(" ")
            totalPlaceables = 0
            For i = 0 To zh.Length - 1
                If isPlaceable(zh(i), 2) Then
                    sourcePlaceables(totalPlaceables, 0) = zh(i)
                    sourcePlaceables(totalPlaceables, 2) = zh(i)
                    totalPlaceables = totalPlaceables + 1
                End If
                ' This stops at 291 placeables, leaving room for the two blank end markers within
                ' the 299 limit below.
                If totalPlaceables > 290 Then Exit For
            Next
            sourcePlaceables(totalPlaceables, 0) = ""
            sourcePlaceables(totalPlaceables + 1, 0) = ""
            currentPlaceable = -1
            i = 0
            ' The loop ends at the blank end marker.
            While sourcePlaceables(i, 0).Length > 0 And i < 299
                x = 0
                If sourcePlaceables(i, 0).IndexOf(lessThan) > -1 Then
                    ' Characters 2 and 3 of a tag token are read as a number, and x points to
                    ' tagList row x - 1. A result of 0 keeps the token as it is.
                    x = wIntVal(sourcePlaceables(i, 0).Substring(1, 2))
                End If
                If x > 0 Then
                    sourcePlaceables(i, 1) = tagList(x - 1, 0)
                Else
                    sourcePlaceables(i, 1) = sourcePlaceables(i, 0)
                End If
                i += 1
            End While
        End If
    End Sub
    ' #####################################################################################################################################################################################
    Public Sub addTermsToSourceAndHighlight(ByRef l As Integer, ByRef entryIdx As Integer)
        Dim i As Integer
        Dim s As Integer
        Dim e As Integer
        Dim k As Integer
        Dim foundTerm As String = ""
        Dim colorTag As String = ""
        Dim plainSource As String = sourceInBrowserHighlighted
        ''
        ' Add the terms found in the glossary to the list of found entries
        ' and highlight them in the source as seen in the browser.
        ' The positions are searched in a copy of the source where all
        ' tags are blanked out.
        blankOutAllTags(plainSource)
        SimpleQuotesDashesApostrophes(plainSource)
        For i = 0 To zh.Length - 1
            If zh(i).Length > 3 Then
                e = zh(i).IndexOf(w03) + 1
                s = 0
                If e > 2 Then
                    ' Now we have a proper term, let's find it
                    foundTerm = wMid(zh(i), 2, e - 2)
                    ' l advances even when the term is not then located in the source.
                    foundEntries(l) = whichGlo & wMid(zh(i), e + 1, -1)
                    l += 1
                    e = InstrWholeTerm(plainSource, foundTerm, 1, 1)
                    ' If the term is two or more characters long
                    ' we can trust the match. If it is only one character,
                    ' we only accept it in a character-based language.
                    If foundTerm.Length > 1 Then
                        ' Find the end of the matched source term
                        For s = e + foundTerm.Length - 1 To plainSource.Length
                            ' The span is extended to the first character found in both border
                            ' lists, so a prefix match covers the whole source word.
                            If s > 0 AndAlso LeftWordBorder.IndexOf(wMid(plainSource, s, 1)) > -1 AndAlso RightWordBorder.IndexOf(wMid(plainSource, s, 1)) > -1 Then Exit For
                        Next
                    ElseIf languageFamily(0) = 3 Then
                        ' In languageFamily 3, a one-character term is highlighted as exactly one
                        ' character.
                        s = e + 1
                    End If
                End If
                ' A term that is not found, or whose span is empty, is listed but not highlighted.
                If e > 0 And s > e And foundTerm.Length > 0 Then
                    ''
                    ' Insert color tags in the extended source as well, for the web browser
                    k = zh(i).IndexOf(w09) + 1
                    If k > 0 Then
                        ' The translation between the first two w09 becomes the span title, and "
                        ' " is used when there is none.
                        foundTerm = wMid(zh(i), k + 1, -1)
                        truncateStr(foundTerm, w09, 0, 0)
                    Else
                        foundTerm = " "
                    End If
                    ' The title of the span shows the translation of the term
                    foundTerm = foundTerm.Replace("&", "&amp;").Replace("""", "&quot;").Replace("<", "&lt;").Replace(">", "&gt;")
                    colorTag = "<span id=""wf"" title=""" + foundTerm + """ style=""background-color: {hColor" & whichGlo & "};"">"
                    If e > 1 Then
                        ' The same span is inserted into both strings at the same offsets, so
                        ' later positions found in plainSource still apply to the highlighted
                        ' source.
                        sourceInBrowserHighlighted = wMid(sourceInBrowserHighlighted, 1, e - 1) + colorTag + wMid(sourceInBrowserHighlighted, e, s - e) + "</span>" + wMid(sourceInBrowserHighlighted, s, -1)
                        ' Pay attention though that the end HTML tag will start to appear in the source in that position:
                        plainSource = wMid(plainSource, 1, e - 1) + colorTag + wMid(plainSource, e, s - e) + "</span>" + wMid(plainSource, s, -1)
                    Else
                        sourceInBrowserHighlighted = colorTag + wMid(sourceInBrowserHighlighted, e, s - e) + "</span>" + wMid(sourceInBrowserHighlighted, s, -1)
                        plainSource = colorTag + wMid(plainSource, e, s - e) + "</span>" + wMid(plainSource, s, -1)
                    End If

                    ' Blanking the new span keeps later terms from matching inside its markup.
                    blankOutAllTags(plainSource)
                    entryIdx += 1
                End If
            End If
            ' At most 99 entries are processed or added.
            If i > 98 Or l > 98 Then Exit For
        Next
    End Sub
    ' #####################################################################################################################################################################################
    Public Sub addRemoteTermsToSourceAndHighlight(ByRef sourceInBrowserHighlighted As String)
        Dim i As Integer
        Dim s As Integer
        Dim e As Integer
        Dim k As Integer = 0
        For i = 0 To zh.Length - 1
            If zh(i).Length > 3 Then
                ''
                ' Add terms to global data that provides matching
                ' of relevant source and target terms
                zg = zh(i).Split(cTab)
                If zg.Length > 1 Then
                    ' e is set to -1 when the term is already listed. Otherwise e stops at the
                    ' first empty slot, which is filled below.
                    For e = 0 To foundEntries.Length - 1
                        If foundEntries(e).Length < 1 Then Exit For
                        ' The search starts at index 1 so that the leading glossary digit is
                        ' skipped.
                        If foundEntries(e).IndexOf(zg(0), 1, StringComparison.OrdinalIgnoreCase) > -1 Then e = -1 : Exit For
                    Next
                End If
                s = 0
                If e >= 0 And zg.Length > 1 Then
                    ''
                    ' Source entry and target candidate(s) found:
                    foundEntries(e) = w04 + "3" + zg(0) + w03 + zg(0) '' this record will be used to identify a local/glossary term in the source
                    gloCandidates(whichGlo) += zg(0) + w03 + zg(1) + w07 + zh(i) + w05 + w04 ' Add remote term found as new glossary entry
                    ' This finds the first case-insensitive occurrence, not only whole words, and
                    ' gives a 1-based position.
                    s = sourceInBrowserHighlighted.IndexOf(zg(0), 0, StringComparison.OrdinalIgnoreCase) + 1
                    ''
                    ' Find the begin and ending position of the term
                    For e = s + zg(0).Length - 1 To sourceInBrowserHighlighted.Length - 1
                        If LeftWordBorder.IndexOf(wMid(sourceInBrowserHighlighted, e, 1)) > -1 Then Exit For
                    Next
                End If
                ' Only terms of three or more characters are highlighted.
                If s > 0 And e > s And zg(0).Length > 2 Then
                    ''
                    ' Pay attention though that the end HTML tag will start to appear in the source in that position:
                    If s > 1 Then
                        sourceInBrowserHighlighted = wMid(sourceInBrowserHighlighted, 1, s - 1) + "<span id=wf style=""background-color: {hColor};"">" + wMid(sourceInBrowserHighlighted, s, e - s) + "</span>" + wMid(sourceInBrowserHighlighted, e, -1)
                    Else
                        sourceInBrowserHighlighted = "<span id=wf style=""background-color: {hColor};"">" + wMid(sourceInBrowserHighlighted, s, e - s) + "</span>" + wMid(sourceInBrowserHighlighted, e, -1)
                    End If
                    k += 1
                End If
            End If
            If i > 98 Then Exit For
        Next
        ' A blank is written after the last highlighted term as an end marker.
        entriesToHighlight(k) = ""
    End Sub
    ' #####################################################################################################################################################################################
    Public Sub clearPostIt()
        Dim i As Integer
        ' The grid is made when the form loads: a form not shown yet holds no notes.
        If Not QAform.IsHandleCreated Then Exit Sub
        For i = 0 To QAform.dgvGlo.Rows.Count - 1
            ' Rows are cleared until the first row with an empty second cell.
            If QAform.dgvGlo.Rows(i).Cells(1).Value.ToString.Length <= 0 Then Exit For
            QAform.dgvGlo.Rows(i).Cells(0).Value = ""
            QAform.dgvGlo.Rows(i).Cells(1).Value = ""
        Next
    End Sub
    ' #####################################################################################################################################################################################
    Sub openTranslationUnit()
        Dim i As Integer
        Dim mtIdx As Integer
        ' Preprocess the source and target segments from the pre-loaded XLIFF,
        ' create lists of placeables and of the terms found in the glossaries
        dgv2ColIdx = 1
        prevWebCursor.X = 0
        prevWebCursor.Y = 0
        If tmpCatPrefill Then
            catPrefill = True
            tmpCatPrefill = False
        End If
        manualMTquery = False

        catWasPrefilled = False

        ''
        ' Initiate new translation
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
        mtProperties(22).mtUrl = ""
        mtProperties(22).mtHeader = ""
        mtProperties(22).mtPost = ""

        ' Initialize the QA returns; clear the QA glossary list
        ' if there were returns from the previous segment
        i = 0
        ' The old array's state is recorded before ReDim discards it.
        If QAreturns IsNot Nothing AndAlso QAreturns.Length > 1 Then i = -1
        ReDim QAreturns(5000)
        QAreturns(0) = ""
        QAreturns(1) = ""
        If i = -1 And qaFullPopupWarnings Then clearPostIt()
        qaTimerInSeconds = Date.Now.TimeOfDay.TotalSeconds
        oldQAtarget = "*!%:?"

        catModels = 0 ' number of models present in a plain TU

        preFetchSource = "" ' the content of the prefetch TMX file
        ' openBinaryFile works on fileChannel, so the channel is switched to mtFnnb and restored
        ' afterwards.
        If fileName(mtFnnb, 0).Length > 0 And flObject(mtFnnb).bStatus < 1 Then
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

        ' In auto-mode, get the next translation unit and
        ' skip it if it already has a target
        If autoMode = 2 Then
            ' In autoMode 2, a unit that already has a target is skipped before any display state
            ' is set.
            goGetOneTU()
            If tuFields(tuTargetIdx).Trim.Length > 0 Then Exit Sub
        End If
        ''
        ' Save current target text in case of cancellation of MT insertion
        blockEvents = True
        docSourceXLIFF = tuFields(tuSourceIdx).Trim(allWhite)
        docTargetXLIFF = tuFields(tuTargetIdx).Trim(allWhite)
        webBrowserSourceHTML = ""
        deletedTargetOriginal = ""
        deleteTargetState = 0
        deletedCopyTarget = ""
        sourceAsSeenInBrowser = tagXLIFFSegment_To_Display(docSourceXLIFF, 0, 1, False)
        srcHasTags = sourceAsSeenInBrowser.IndexOf(lessThan) > -1
        gloCandidates(0) = w04
        gloCandidates(1) = w04
        qagloCandidates = ""
        ' The two highlight routines build on this string, so it must be empty before the
        ' terminology lookup.
        sourceInBrowserHighlighted = "" ' globally used in addTermsToSourceAndHighlight() and addRemoteTermsToSourceAndHighlight()
        resetStringArray(foundEntries, -1, False)
        ' srcWords, used by the glossary search, is filled only in interactive mode.
        If autoMode = 0 Then getWordsFromString(sourceAsSeenInBrowser)
        getAndHighlightSourceTerminology()

        ''
        ' Prepare CAT target
        targetAsSeenInBrowser = tagXLIFFSegment_To_Display(docTargetXLIFF, 100, 1, False)
        oldTargetAsSeenInBrowser = targetAsSeenInBrowser
        docTargetWFC = convertXLIFFtagsToWFC(targetAsSeenInBrowser)

        docTargetRaw = docTargetWFC
        stripDownSegmentNoTagsNoNumbers(docTargetRaw, False, 2)
        originalWebTargetSegmentHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)

        ''
        ' Prepare CAT source
        docSourceRaw = removePlusToolsTags(sourceAsSeenInBrowser)
        docSourceWFCTags = convertXLIFFtagsToWFC(sourceAsSeenInBrowser)
        ' docSourceRawWithTags takes out the formats, but keeps the placeables in place
        docSourceRawWithTags = docSourceWFCTags
        stripDownSegmentNoTagsNoNumbers(docSourceRawWithTags, True, 0)
        ' docSourceRawNoTags takes out both the placeables and the formatting Tags
        If srcHasTags Then
            ' Tags are stripped again only when the display source had any.
            docSourceRawNoTags = removePlusToolsTags(docSourceRawWithTags)
        Else
            docSourceRawNoTags = docSourceRawWithTags
        End If
        If docSourceRawNoTags.IndexOf("&t") > -1 Or docSourceRawNoTags.IndexOf("&f") > -1 Then
            docSourceRawNoTags = removeWFCTags(docSourceRawNoTags)
        End If
        getSourcePlaceables(docSourceRawNoTags)

        ''
        ' Write the source into the browser
        webBrowserSourceHTML = tagXLIFFSegment_To_HTML(sourceInBrowserHighlighted, 0, editorHTMLforecolor, webSourceBackHTMLColor, True)
        sourceSegmentInnerHTML = grabInnerPairedTagWithAttribute(webBrowserSourceHTML, "<div", "id=""segment")
        If autoMode = 0 And (isWYSIWYG Or catShowPreviewCompanion) Then XLIFF2HTML(0, sourceSegmentInnerHTML)

        ' If the preview browsers have no document yet...
        If Solnorix.WebSrcWYSIWYG.Document Is Nothing Then
            writeIntoWebBrowser(wReplace(wReplace(previewHTMLroot, "sEgSoUrCe", "segment", 0, 0, 0) + "</table></body></html>", "<body style=""", "<body style=""background-color:" + htmlColor(editorSourceColorBack) + "; ", 0, 0, 0), Solnorix.WebSrcWYSIWYG)
            writeIntoWebBrowser(wReplace(wReplace(previewHTMLroot, "sEgSoUrCe", "segment", 0, 0, 0) + "</table></body></html>", "<body style=""", "<body style=""background-color:" + webTargetBackHTMLcolor + "; ", 0, 0, 0), Solnorix.WebTrgWYSIWYG)
        End If
        writeIntoWebBrowser(webBrowserSourceHTML, Solnorix.WebBrowserSource)
        Solnorix.WebBrowserSource.Visible = autoMode = 0
        sourceSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserSource)
        ' whichBrowser is set to Source for the script call and left at Target afterwards.
        whichBrowser = "Source"
        Solnorix.myInvokeScript("collapseSrc", False, "")
        whichBrowser = "Target"
        tmWasQueried = False
        leverageUnit()
        ''
        ' Set the text for what was found above as default translation in the CAT target
        thisCurrentPasteTU = tmTUs(0)
        ' The TM match comes first, and the first MT result is the fallback.
        If thisCurrentPasteTU.Length < 1 And mtTUs(firstMTindex).Length > 0 Then
            thisCurrentPasteTU = mtTUs(firstMTindex)
        End If


        ''
        ' Set the background color of the target
        If (Not catMinimalSetup And userUsesTM) Or (catMinimalSetup And catMinimalUsesTM) Then
            setSegmentColor(thisCurrentPasteTU)
        Else
            ' If no TM is used, then use the default target background color
            webTargetBackHTMLcolor = htmlColor(editorTarget0ColorBack)
            webEditorTargetBackColor = editorTarget0ColorBack
        End If
        ''
        ' Write the target into the browser
        targetAsSeenInBrowser = tagXLIFFSegment_To_Display(docTargetXLIFF, 100, 1, False)
        webBrowserTargetHTML = tagXLIFFSegment_To_HTML(targetAsSeenInBrowser, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
        writeIntoWebBrowser(webBrowserTargetHTML, Solnorix.WebBrowserTarget)
        Solnorix.WebBrowserTarget.Visible = autoMode = 0
        targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)

        suspendDisplay = False
        If autoMode = 0 And showModels = 0 Then
            ''
            ' Count the active MT engines: if there are fewer than two, hide the model buttons
            i = 0
            For mtIdx = 0 To 19
                If isMTactive(mtIdx) Then
                    ' autoMode is borrowed as a scratch position and must be reset to 0 after the
                    ' loop.
                    autoMode = mtProperties(mtIdx).mtDef.IndexOf("[id=") + 1
                    If "12345".IndexOf(wMid(mtProperties(mtIdx).mtDef, autoMode + 5, 1)) > -1 Then i += 1
                End If
            Next
            ' Reset autoMode value, used above as a position
            autoMode = 0
            ' Setting showModels to a non-zero value means this count runs only once.
            If i < 2 Then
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

        ''
        ' Initialize the toolbar buttons, since they change from one segment to the next
        Solnorix.setToolStrip()
        ' Display updates are suspended again once the toolbar is set.
        suspendDisplay = True
    End Sub
    ' #######################################################################################################################################################
    ' Opens a companion form and toggles its background image layout
    Public Sub openCompanion(companionForm As Form, dialogName As String)
        ' This holds blockEvents while the form opens and restores it at the end.
        Dim currentBlockEvent As Boolean = blockEvents
        blockEvents = True
        ' This is a substring test on the list, so an empty dialogName also matches.
        If ",tmCompanion,gloCompanion,".IndexOf(dialogName) > -1 And Solnorix.WindowState = FormWindowState.Maximized Then
            ' Do not open companion form when the main window is maximized
            blockEvents = currentBlockEvent
        Else
            busFormDialogName = dialogName
            doNotCloseForm = True
            Try
                ' Only a form without a handle is shown. An open form just has its layout toggled.
                If Not companionForm.IsHandleCreated Then
                    If busFormDialogName.Length > 2 And "reSegment,".IndexOf(busFormDialogName) > -1 Then
                        ' This dialog is modal, so ShowDialog returns only once the dialog closes.
                        ' The MT test result (mtThisSegment) is not: the MT setup dialog that
                        ' asked for it stays usable for the next test, which refreshes it.
                        companionForm.ShowDialog()
                        companionForm.BringToFront()
                        doNotCloseForm = False
                        blockEvents = currentBlockEvent
                        Exit Sub
                    End If
                    companionForm.Show()
                    companionForm.BringToFront()
                End If
            Catch ex As Exception
            End Try
            doNotCloseForm = False

            ' Each call flips the layout between Center and None.
            If companionForm.BackgroundImageLayout = ImageLayout.Center Then
                companionForm.BackgroundImageLayout = ImageLayout.None
            Else
                companionForm.BackgroundImageLayout = ImageLayout.Center
            End If
            needsFocusToTarget = True
            blockEvents = currentBlockEvent
        End If
    End Sub
End Module
