' Finds glossary terms in segment text using a small wildcard syntax, runs per-segment QA checks
' for terminology, number-bearing placeables and proper-name spelling, and drives
' machine-translation requests, including a prefetch of the next untranslated XLIFF unit. The QA
' checks report in the same way: with warnIfBad they append a line to qaTotalWarnings unless that
' text is already there, otherwise they write a w09-separated row into QAreturns at qaID and
' advance qaID. verifyTerminology reaches InstrWholeTerm through foundExpression, which caches the
' fuzzy pattern in its ByRef argument. Several methods overwrite the module-level arrays zh and
' zg, so their contents do not survive a call.
Imports System.Security.Cryptography
Partial Public Module catTool

    ''' <summary>
    ''' Returns the 1-based start of oneTerm in theSegment, or 0. Without a wildcard, the hit must
    ''' be bounded by characters from theWordBorder. With *, #, ? or |, the term is split into a
    ''' literal searchTerm, the wildCard text after the first wildcard and a restOfWord after a
    ''' space, and the end of the match is found by scanning. When theCase is 1, both sides are
    ''' lower-cased for the Like checks. endOfTerm is ByVal, so the positions computed in it stay
    ''' inside the function.
    ''' </summary>
    Public Function InstrWholeTerm(ByVal theSegment As String, ByVal oneTerm As String, ByVal endOfTerm As Integer, ByVal theCase As Integer) As Integer
        Dim tPos As Integer
        Dim rePos As Integer
        Dim sPos As Integer
        Dim pPos As Integer
        Dim wildCardPos As Integer
        Dim reMatch As Boolean
        Dim endTermGap As Integer
        Dim searchTerm As String
        Dim wildCard As String = ""
        Dim restOfWord As String = ""
        ' An empty term never matches. A one-character term is searched only when it is listed in
        ' listOfNumbers or languageFamily(0) is 3; any other single character returns 0.
        If oneTerm.Length < 1 Then Return 0
        If oneTerm.Length < 2 Then
            If listOfNumbers.IndexOf(wMid(oneTerm, 1, 1)) = -1 Then
                If languageFamily(0) <> 3 Then
                    Return 0
                End If
            End If
        End If
        While oneTerm.IndexOf("|") > -1 'Helps to find wildcard patterns when alternate terms made to be in one wildcard block
            ' Each pass turns the first bar into a star and overwrites the alternative after it,
            ' up to and including the next space, with spaces. For "cat|dog house", wildCardPos is
            ' 4 and sPos is 8, so 4 characters from position 5 are overwritten before the trim and
            ' StripMultipleSpaces.
            wildCardPos = oneTerm.IndexOf("|") + 1
            writeToString(oneTerm, wildCardPos, 1, "*")
            sPos = oneTerm.IndexOf(" ", wildCardPos - 1) + 1
            If sPos > 0 And sPos > wildCardPos Then
                writeToString(oneTerm, wildCardPos + 1, sPos - wildCardPos, StrDup(255, " "))
            End If
            oneTerm = oneTerm.Trim
            StripMultipleSpaces(oneTerm)
        End While
        ' wildCardPos ends as the 1-based position of the earliest *, # or ?, or 0 when there is
        ' none. For "ab#c*" the star gives 5, and the hash then lowers it to 3.
        sPos = oneTerm.IndexOf("*") + 1
        If sPos > 0 Then
            wildCardPos = sPos
        End If
        If oneTerm.IndexOf("#") > -1 Then
            sPos = oneTerm.IndexOf("#") + 1
            If sPos > 1 Then
                If sPos < wildCardPos Or wildCardPos = 0 Then wildCardPos = sPos
            Else
                If sPos > 0 Then wildCardPos = sPos
            End If
        End If
        If oneTerm.IndexOf("?") > -1 Then
            sPos = oneTerm.IndexOf("?") + 1
            If sPos > 1 Then
                If sPos < wildCardPos Or wildCardPos = 0 Then wildCardPos = sPos
            Else
                If sPos > 0 Then wildCardPos = sPos
            End If
        End If
        ' When any wildcard is present, "[" in the term becomes "?" so the Like tests below do not
        ' read it as the start of a character list, and each w1310, w10 and w13 in the segment
        ' becomes a space.
        If wildCardPos > 0 Then
            If oneTerm.IndexOf("[") > -1 Then oneTerm = wReplace(oneTerm, "[", "?", 0, 0, 0)
            If theSegment.IndexOf(w1310) > -1 Then theSegment = wReplace(theSegment, w1310, " ", 0, 0, 0)
            If theSegment.IndexOf(w10) > -1 Then theSegment = wReplace(theSegment, w10, " ", 0, 0, 0)
            If theSegment.IndexOf(w13) > -1 Then theSegment = wReplace(theSegment, w13, " ", 0, 0, 0)
        End If
        ' wildCard is the literal text after the first wildcard, cut at the next wildcard; for
        ' "data*base" it is "base". It acts as a signpost that must occur at or after each
        ' candidate start.
        If wildCardPos > 0 Then
            wildCard = wMid(oneTerm, wildCardPos + 1, -1)
            TruncateAtWildcard(wildCard, 0)
        End If
        ' A leading wildcard makes searchTerm the literal after it and restOfWord the words after
        ' the first space. The start found later is walked back to the beginning of its word at
        ' the end of the function.
        If wildCardPos = 1 Then
            searchTerm = wMid(oneTerm, 2, -1) 'find terms that end in first position with wildcard specified
            sPos = oneTerm.IndexOf(" ") + 1
            If sPos > 1 Then restOfWord = wMid(oneTerm, sPos + 1, -1)
            TruncateAtWildcard(searchTerm, 0)
        Else
            If wildCardPos = 0 Then
                searchTerm = oneTerm 'find terms that are not in first position with wildcard
            Else
                ' With a later wildcard, searchTerm is the literal prefix, and restOfWord is
                ' whatever follows the first space at or after the wildcard. Without such a space,
                ' the last space before the wildcard is used, and a term with no space at all gets
                ' no restOfWord.
                searchTerm = wLeft(oneTerm, wildCardPos - 1)
                If oneTerm.IndexOf(" ", wildCardPos - 1) > -1 Then
                    endTermGap = oneTerm.IndexOf(" ", wildCardPos - 1) + 1
                Else
                    endTermGap = wildCardPos
                    pPos = oneTerm.LastIndexOf(" ", wildCardPos - 1) + 1
                    If pPos > 0 And pPos < endTermGap Then endTermGap = pPos
                    If oneTerm.IndexOf(" ") = -1 Then endTermGap = 0
                End If
                If endTermGap > 0 Then
                    restOfWord = wMid(oneTerm, endTermGap + 1, -1)
                End If
            End If
        End If
        ' Question marks are dropped from the literal part so that the IndexOf searches below look
        ' for plain text.
        If searchTerm.IndexOf("?") > -1 Then
            searchTerm = wReplace(searchTerm, "?", "", 0, 0, 0)
        End If
        ' When languageFamily(0) is 3, the match is a plain case-insensitive IndexOf on
        ' searchTerm, with no word-border or signpost checks.
        If (languageFamily(0) = 3) Then
            tPos = theSegment.IndexOf(searchTerm, 0, StringComparison.OrdinalIgnoreCase) + 1
            If tPos > 0 Then endOfTerm = tPos + oneTerm.Length
        Else
            ' A cheap rejection before scanning. With theCase = 1 both the segment and the pattern
            ' are lower-cased.
            If wildCardPos > 0 Then
                If theCase = 1 Then
                    If Not theSegment.ToLower Like "*" & searchTerm.ToLower & "*" Then
                        endOfTerm = 0
                        Return 0
                    End If
                Else
                    If Not theSegment Like "*" & searchTerm & "*" Then
                        endOfTerm = 0
                        Return 0
                    End If
                End If
            End If
            ' Main scan: each pass finds the next case-insensitive occurrence of searchTerm from
            ' rePos and validates it. A rejected candidate makes the next pass start one character
            ' after that candidate's start.
            rePos = 1
            While True
                tPos = theSegment.IndexOf(searchTerm, rePos - 1, StringComparison.OrdinalIgnoreCase) + 1
                ' When a signpost exists, a candidate is kept only if the signpost occurs at or
                ' after it and a window of twice the term length from there matches the whole
                ' pattern by Like. Otherwise the next occurrence, starting one character further
                ' on, is tried.
                While wildCard.Length > 0 And tPos > 0
                    rePos = theSegment.IndexOf(wildCard, tPos - 1, StringComparison.OrdinalIgnoreCase) + 1
                    If theCase = 1 Then
                        reMatch = wMid(theSegment.ToLower, tPos, oneTerm.Length * 2) Like "*" & oneTerm.ToLower & "*"
                    Else
                        reMatch = wMid(theSegment, tPos, oneTerm.Length * 2) Like "*" & oneTerm & "*"
                    End If
                    If rePos < tPos Or reMatch = False Then
                        tPos = theSegment.IndexOf(searchTerm, tPos + 2 - 1, StringComparison.OrdinalIgnoreCase) + 1
                        If tPos < 1 Then Exit While
                    Else
                        Exit While
                    End If
                End While
                If tPos < 1 Then Exit While
                ' rePos is set before any rejection below, so a rejected candidate is never found
                ' again.
                rePos = tPos + 1
                If wildCardPos < 1 Then 'Every term is a mini regular expression, and the locations must be identified.
                    ' Without a wildcard, the character before the hit must be in theWordBorder,
                    ' and so must the character at endOfTerm, the first position after the term.
                    ' For "cat" found at 5, endOfTerm is 8.
                    If tPos > 1 Then
                        If theWordBorder.IndexOf(wMid(theSegment, tPos - 1, 1)) = -1 Then
                            tPos = 0
                        End If
                    End If
                    endOfTerm = tPos + oneTerm.Length
                    If theWordBorder.IndexOf(wMid(theSegment, endOfTerm, 1)) = -1 Then tPos = 0
                    If endOfTerm > 1 Then
                        If endOfTerm < theSegment.Length Then
                            If theWordBorder.IndexOf(wMid(theSegment, endOfTerm, 1)) = -1 Then tPos = 0
                        End If
                    End If
                Else
                    'Only the beginning of a term that is prefixed by a wildcard has been identified and the location of the end of term must be
                    'found using the existing postfix as a signpost and then see whether leading wildcard pre-text was omitted in the first location
                    'when actually white space was identified as OK in the first place.
                    endOfTerm = tPos + searchTerm.Length
                    ' endTermGap remembers where the literal ended. The loop then extends
                    ' endOfTerm over the rest of the word until it reaches LeftWordBorder,
                    ' RightWordBorder, a slash, a backslash or a hyphen, and adds one more when it
                    ' moved.
                    endTermGap = endOfTerm
                    While endOfTerm <= theSegment.Length And (LeftWordBorder & RightWordBorder & "/\-").IndexOf(wMid(theSegment, endOfTerm, 1)) = -1
                        endOfTerm = endOfTerm + 1
                    End While
                    If endTermGap <> endOfTerm Then
                        endOfTerm = endOfTerm + 1
                    End If
                    ' A multiword pattern must also find restOfWord after the word. movePastWords
                    ' moves endOfTerm past it, leaves it unchanged, or sets it to 0, which fails
                    ' the acceptance test below.
                    If restOfWord.Length > 0 Then
                        movePastWords(theSegment, endOfTerm, restOfWord)
                    End If
                End If
                ' A trailing space is not counted in the end position.
                If endOfTerm > 1 Then
                    If " ".IndexOf(wMid(theSegment, endOfTerm - 1, 1)) > -1 Then
                        endOfTerm = endOfTerm - 1
                    End If
                End If
                If tPos > 1 Then
                    If wildCardPos > 1 Then 'This stops a leading wildcard term from breaking on a white space anywhere in the term.
                        If theWordBorder.IndexOf(wMid(theSegment, tPos - 1, 1)) = -1 Then tPos = 0
                    End If
                End If
                ' A candidate is accepted only with a positive start and an end beyond it;
                ' otherwise the scan resumes from rePos.
                If tPos > 0 And endOfTerm > tPos Then Exit While
            End While
            ' For a leading wildcard, the start is walked back to the previous border character
            ' and then one forward. In "the database", "base" is found at 9; if the space at 4 is
            ' in theWordBorder, tPos goes back to 4 and ends at 5.
            If wildCardPos = 1 And tPos > 0 Then
                endTermGap = tPos
                While tPos > 1 And theWordBorder.IndexOf(wMid(theSegment, tPos, 1)) = -1
                    tPos = tPos - 1
                End While
                If tPos <> endTermGap And tPos > 0 Then
                    tPos = tPos + 1
                End If
            End If
        End If
        Return tPos
    End Function
    ''' <summary>
    ''' Checks that restOfWord follows a matched word and moves endOfTerm past it. It counts the
    ''' words in restOfWord and fails, setting endOfTerm to 0, when too few words remain. It then
    ''' looks for a space plus restOfWord near endOfTerm and accepts that hit only if it is also the
    ''' first in the segment. In "big red car", with endOfTerm 4 and restOfWord "red", both searches
    ''' find 4, so endOfTerm becomes 4 + 1 + 3 = 8.
    ''' </summary>
    Public Sub movePastWords(ByVal theSegment As String, ByRef endOfTerm As Integer, ByVal restOfWord As String)
        Dim originalEnd As Integer = 1
        Dim wCount As Integer = 1
        Dim testSample As Integer = 1
        Dim reSample As Integer = endOfTerm - 1
        Dim re1 As Boolean
        If reSample < 2 Then
            reSample = 2
        End If
        ' When restOfWord holds a wildcard character, only its literal part is searched, and re1
        ' later extends the end to the next space.
        If restOfWord Like "*[\*\?\|]*" Then
            TruncateAtWildcard(restOfWord, 0)
            re1 = True
        End If
        ' wCount becomes one plus the number of spaces found, so "big red" gives 2.
        While restOfWord.IndexOf(" ", originalEnd - 1) > -1
            originalEnd = restOfWord.IndexOf(" ", originalEnd) + 1
            If originalEnd = 0 Then
                originalEnd = restOfWord.Length + 1
                Exit While
            End If
            wCount = wCount + 1
        End While
        originalEnd = endOfTerm
        If theSegment.IndexOf(" ", originalEnd - 1) + 1 = 0 Then originalEnd = theSegment.Length + 1

        ' Walks the segment from endOfTerm over at most wCount spaces. If it cannot get at least
        ' two characters further and runs out of words before reaching wCount, the match fails.
        While theSegment.IndexOf(" ", originalEnd - 1) > -1 And testSample <= wCount
            originalEnd = theSegment.IndexOf(" ", originalEnd) + 1
            If originalEnd = 0 Then
                originalEnd = theSegment.Length + 1
                Exit While
            End If
            testSample = testSample + 1
        End While
        If originalEnd - endOfTerm < 2 And testSample < wCount Then
            endOfTerm = 0
            Exit Sub
        End If
        ' originalEnd is the first occurrence of a space plus restOfWord from reSample, and
        ' testSample is the first occurrence in the whole segment. Equal values mean no earlier
        ' copy exists, and testSample is cleared to mark that.
        originalEnd = theSegment.IndexOf(" " & restOfWord, reSample - 1, StringComparison.OrdinalIgnoreCase) + 1
        testSample = theSegment.IndexOf(" " & restOfWord, 0, StringComparison.OrdinalIgnoreCase) + 1
        If testSample = originalEnd Then testSample = 0
        ' When accepted, endOfTerm moves to just after restOfWord. A hit with an earlier copy
        ' leaves endOfTerm as it was, and no hit anywhere sets it to 0.
        If originalEnd > 0 And testSample = 0 Then
            endOfTerm = originalEnd + 1 + restOfWord.Length
            ' For a wildcard restOfWord, the end extends to the next space, or to the segment
            ' length when no space follows.
            If re1 = True Then
                If endOfTerm > 0 Then
                    originalEnd = theSegment.IndexOf(" ", endOfTerm - 1) + 1
                    If originalEnd > 0 Then
                        endOfTerm = originalEnd
                    Else
                        endOfTerm = theSegment.Length
                    End If
                End If
            End If
        Else
            If testSample = 0 Then endOfTerm = 0
        End If
    End Sub
    ''' <summary>
    ''' Keeps strT up to its first wildcard character (*, |, ?, # or [) found from the second
    ''' position on, plus theOffset characters; with offset 0, "base*ment" becomes "base". The five
    ''' cuts run in order on the shrinking string, so with offset 0 the result ends before the
    ''' earliest such character. A negative theOffset skips the quick no-wildcard exit and is then
    ''' treated as 0.
    ''' </summary>
    Public Sub TruncateAtWildcard(ByRef strT As String, ByVal theOffset As Integer)
        If theOffset > -1 Then
            If Not strT Like "*[\*\|\?\#\[]*" Then Exit Sub 'No wildcard so no truncation
        Else
            theOffset = 0
        End If
        ' A leading question mark goes to trimWhiteSpaces. The cuts below all search from index 1,
        ' so they never cut at the first character.
        If strT.IndexOf("?") = 0 Then
            trimWhiteSpaces(strT, "?", 0)
        End If
        If strT.IndexOf("*", 1) > 0 Then strT = wMid(strT, 1, strT.IndexOf("*", 1) + theOffset)
        If strT.IndexOf("|", 1) > 0 Then strT = wMid(strT, 1, strT.IndexOf("|", 1) + theOffset)
        If strT.IndexOf("?", 1) > 0 Then strT = wMid(strT, 1, strT.IndexOf("?", 1) + theOffset)
        If strT.IndexOf("#", 1) > 0 Then strT = wMid(strT, 1, strT.IndexOf("#", 1) + theOffset)
        If strT.IndexOf("[", 1) > 0 Then strT = wMid(strT, 1, strT.IndexOf("[", 1) + theOffset)
    End Sub
    ''' <summary>
    ''' Checks each glossary candidate in qagloCandidates against the target and reports those whose
    ''' translation is missing, returning True when it reported something. Entries are split on w05;
    ''' within an entry, the expected term lies between the first two w09 marks and the source part
    ''' comes before w03. A term absent from the target is still accepted when found in tSpace,
    ''' which collects the source parts of candidates already matched.
    ''' </summary>
    Public Function verifyTerminology(ByVal sourceSeg As String, ByVal targetSeg As String, ByVal warnIfBad As Boolean) As Boolean
        Dim pos As Integer
        Dim stringNext As String
        Dim posNext As Integer
        Dim zhN As Integer
        Dim missTerm As Boolean
        Dim tSpace As String
        Dim foundTerm, reportedTerm, missingTerms, aMark As String
        If Not (qaVerifyTerminology Or catMinimalSetup) Then Return False
        ' The check is skipped when the target is more than four times as long as the source,
        ' which puts the ratio below 0.25.
        If sourceSeg.Length / targetSeg.Length < 0.25 Then Return False
        If qagloCandidates.Length < 2 Then Return False
        foundTerm = ""
        missTerm = False
        missingTerms = ""
        tSpace = w09 & " "
        zh = qagloCandidates.Split(w05)
        stringNext = ""
        For zhN = 0 To zh.Length - 1
            pos = zh(zhN).IndexOf(w09) + 1
            If pos > 0 Then
                posNext = zh(zhN).IndexOf(w09, pos) + 1
                If posNext = 0 Then
                    posNext = zh(zhN).Length + 1
                End If
            End If
            If posNext > pos And pos > 0 Then
                foundTerm = wMid(zh(zhN), pos + 1, posNext - pos - 1)
            End If
            ' reportedTerm starts as gloArrow, and foundExpression appends the term's words to it.
            ' stringNext is cleared so that a new fuzzy pattern is built for each candidate and
            ' then reused for the tSpace check.
            reportedTerm = gloArrow
            stringNext = ""
            posNext = zh(zhN).IndexOf(w03) + 1
            If foundTerm.Length > 1 And posNext > 1 Then
                missTerm = False
                If Not foundExpression(targetSeg, foundTerm, stringNext, reportedTerm) Then
                    aMark = ""
                    If Not foundExpression(tSpace, foundTerm, stringNext, aMark) Then
                        missTerm = True
                        ' A missing entry is recorded as its source part, then the arrow with the
                        ' target words, then "~". In QA-list mode, "§, " follows each entry.
                        missingTerms = missingTerms & wMid(zh(zhN), 1, posNext - 1) & reportedTerm & "~"
                        If Not warnIfBad Then
                            missingTerms = missingTerms & "§, "
                        End If
                    End If
                End If
                If missTerm = False Then
                    tSpace = tSpace & wMid(zh(zhN), 1, posNext - 1) & w09 & " " & w09
                End If
            End If
        Next zhN
        ' Drops the last two characters: the " ~" ending in warning mode, or the ", " after "§" in
        ' list mode.
        If missingTerms.Length > 3 Then
            missingTerms = wMid(missingTerms, 1, missingTerms.Length - 2)
            stringNext = "Terminology: " & missingTerms
            If warnIfBad Then
                If qaTotalWarnings.IndexOf(stringNext) = -1 Then
                    qaTotalWarnings = qaTotalWarnings & stringNext & w1310
                End If
            Else
                ' The row holds the segment ID, the missing list, the message, and the source and
                ' target as shown in the browser.
                QAreturns(qaID) = currentSegmentID & w09 & "Glo: " & missingTerms & w09 & stringNext & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
                qaID = qaID + 1
            End If
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Swaps the background colour of the element whose title is theTerm in webBrowserSourceHTML:
    ''' to a webSourceTerminology colour when isMissing, and back to termLightHighlight otherwise.
    ''' The style text runs from "background-color:", searched from six characters before the title,
    ''' through the second semicolon after it. When both colour variants occur, the second
    ''' replacement wins. Returns True only when the HTML was rewritten.
    ''' </summary>
    Public Function changeTermHighlight(ByVal theTerm As String, ByVal isMissing As Boolean) As Boolean
        Dim posTA As Integer
        Dim newStyle As String = ""
        Dim theStyle As String = ""
        Dim endStyle As Integer
        Dim madeChange As Boolean = False
        posTA = webBrowserSourceHTML.IndexOf(" title=""" & theTerm & """") + 1
        ' posTA must exceed 7 so that the search start posTA - 7 is positive.
        If posTA > 7 Then
            posTA = webBrowserSourceHTML.IndexOf("background-color:", posTA - 6 - 1) + 1
            If posTA > 0 Then
                endStyle = webBrowserSourceHTML.IndexOf(";", posTA - 1) + 1
                If endStyle > 0 Then
                    endStyle = webBrowserSourceHTML.IndexOf(";", endStyle + 2 - 1) + 1
                End If
            End If
            If endStyle > 0 Then
                theStyle = wMid(webBrowserSourceHTML, posTA, endStyle - posTA + 1)
                If isMissing Then
                    If theStyle.IndexOf(termLightHighlight1) > -1 Then newStyle = wReplace(theStyle, termLightHighlight1, webSourceTerminology1, 0, 0, 0)
                    If theStyle.IndexOf(termLightHighlight2) > -1 Then newStyle = wReplace(theStyle, termLightHighlight2, webSourceTerminology2, 0, 0, 0)
                Else
                    If theStyle.IndexOf(webSourceTerminology1) > -1 Then newStyle = wReplace(theStyle, webSourceTerminology1, termLightHighlight1, 0, 0, 0)
                    If theStyle.IndexOf(webSourceTerminology2) > -1 Then newStyle = wReplace(theStyle, webSourceTerminology2, termLightHighlight2, 0, 0, 0)
                End If
                If newStyle.Length > 0 Then
                    madeChange = True
                    writeToString(webBrowserSourceHTML, posTA, endStyle - posTA + 1, newStyle)
                End If
            End If
        End If
        Return madeChange
    End Function
    ''' <summary>
    ''' Builds the fuzzy pattern only when thisFuzziedTerm is empty. Each space-separated word of
    ''' thisTerm passes through fuzzyUpTerm and gets a trailing "*", and the plain words are
    ''' appended to theReport. The pattern stays in thisFuzziedTerm for reuse. Because it contains
    ''' stars, InstrWholeTerm takes its wildcard path, case-insensitively with theCase 1.
    ''' </summary>
    Public Function foundExpression(ByVal theSeg As String, ByVal thisTerm As String, ByRef thisFuzziedTerm As String, ByRef theReport As String) As Boolean
        Dim posWeb As Integer
        Dim multipleWords As Boolean
        If thisFuzziedTerm.Length < 1 Then
            zg = thisTerm.Split(" "c)
            multipleWords = zg.Length > 1
            For posWeb = 0 To zg.Length - 1
                theReport = theReport & zg(posWeb) & " "
                thisFuzziedTerm = thisFuzziedTerm & fuzzyUpTerm(zg(posWeb), multipleWords) & "* "
            Next posWeb
        End If
        Return (InstrWholeTerm(theSeg, thisFuzziedTerm.Trim, posWeb, 1) > 0)
    End Function
    ''' <summary>
    ''' Reports number-bearing tokens that do not reappear unchanged. Both segments lose their tags
    ''' and pass through anodizeSegmentPlaceables, so only the digits of each such token are
    ''' compared. Each missing token is added once to qaReportedPlaceables, which starts as a single
    ''' space so that " token " lookups also work for the first entry.
    ''' </summary>
    Public Function verifyPlaceables(ByVal sourceSeg As String, ByVal targetSeg As String, ByVal warnIfBad As Boolean) As Boolean
        Dim tPos, sPos As Integer
        Dim reportThis, stTarget As String
        If Not (qaVerifyPlaceables Or catMinimalSetup) Then Return False
        If sourceSeg.Length / targetSeg.Length < 0.25 Then Return False
        qaReportedPlaceables = " "
        Dim findFoo As Integer = 1
        If sourceSeg.IndexOf(lessThan) > -1 Then
            sourceSeg = removePlusToolsTags(sourceSeg)
        End If
        If targetSeg.IndexOf(lessThan) > -1 Then
            targetSeg = removePlusToolsTags(targetSeg)
        End If
        anodizeSegmentPlaceables(sourceSeg)
        anodizeSegmentPlaceables(targetSeg)
        For findFoo = 1 To 2
            ' The swap runs only when findFoo is 1. It makes the target the token source and pads
            ' the original source with spaces for whole-token lookups.
            If findFoo = 1 Then
                stTarget = targetSeg
                targetSeg = sourceSeg
                sourceSeg = stTarget
                targetSeg = " " & targetSeg & " "
            End If
            zh = sourceSeg.Split(" "c)
            For tPos = 0 To zh.Length - 1
                sPos = 0
                If zh(tPos).Length > 0 Then
                    If zh(tPos) Like "*[0123456789]*" Then sPos = 1
                    If sPos = 1 Then
                        If targetSeg.IndexOf(" " & zh(tPos) & " ") = -1 Then
                            If qaReportedPlaceables.IndexOf(" " & zh(tPos) & " ", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                                qaReportedPlaceables = qaReportedPlaceables & zh(tPos) & " "
                            End If
                        End If
                    End If
                End If
            Next tPos
        Next findFoo
        ' The lone leading space trims away, so a report needs a collected token of at least two
        ' characters.
        If qaReportedPlaceables.Trim.Length > 1 Then
            reportThis = "Untranslatable " & qaReportedPlaceables
            If warnIfBad Then
                If qaTotalWarnings.IndexOf(reportThis) = -1 Then
                    qaTotalWarnings = qaTotalWarnings & reportThis & w1310
                End If
            Else
                QAreturns(qaID) = currentSegmentID & w09 & qaReportedPlaceables & w09 & reportThis & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
                qaID = qaID + 1
            End If
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Looks for capitalised words whose target counterpart looks misspelt. The words come from
    ''' srcWords, not from sourceSeg. Both segments must be at least 8 characters, and neither may
    ''' be more than five times the length of the other. For each capitalised word that is not in
    ''' the target as a whole word, target words starting with its first three characters are tested
    ''' by properNamesContainTypo and reported as "Word ?= candidate".
    ''' </summary>
    Public Function verifyProperNames(ByVal sourceSeg As String, ByVal targetSeg As String, ByVal warnIfBad As Boolean) As Boolean
        Dim tPos, pPos, cPos, mPos As Integer
        Dim reportThis, reportCaps, reportText, tPhrase As String
        If Not (qaVerifyProperNames Or catMinimalSetup) Then Return False
        If sourceSeg.Length < 8 Or targetSeg.Length < 8 Then Return False
        If sourceSeg.Length > targetSeg.Length Then
            If sourceSeg.Length / targetSeg.Length > 5 Then Return False
        Else
            If targetSeg.Length / sourceSeg.Length > 5 Then Return False
        End If
        reportCaps = ""
        reportThis = ""
        reportText = ""
        If targetSeg.IndexOf(lessThan) > -1 Then
            targetSeg = removePlusToolsTags(targetSeg)
        End If
        removeNonLiterals(targetSeg, listOfNonLetters)
        ' The trailing space lets a word at the end of the target match the " word " form.
        targetSeg = targetSeg & " "
        For tPos = 0 To srcWords.Length - 1
            If srcWords(tPos).Length > 0 Then
                If Char.IsUpper(srcWords(tPos)(0)) Then
                    cPos = 1
                    ' cPos advances three characters per pass, so the same target word can be met
                    ' again; the check on reportThis keeps each source word to one report.
                    While targetSeg.IndexOf(" " & srcWords(tPos) & " ") = -1 And targetSeg.IndexOf(" " & wMid(srcWords(tPos), 1, 3), cPos - 1) > -1
                        mPos = targetSeg.IndexOf(" " & wMid(srcWords(tPos), 1, 3), cPos - 1) + 1
                        pPos = targetSeg.IndexOf(" ", mPos) + 1
                        If Not pPos > mPos Then
                            pPos = targetSeg.Length + 1
                        End If
                        ' tPhrase is the target word after the matching space, cut at the next
                        ' space or the end of the segment, then trimmed of non-letters.
                        tPhrase = wMid(targetSeg, mPos + 1, pPos - mPos - 1)
                        trimWhiteSpaces(tPhrase, listOfNonLetters, 1)
                        If reportThis.IndexOf(srcWords(tPos) & " ?= ") = -1 Then
                            If properNamesContainTypo(srcWords(tPos), tPhrase) Then
                                reportThis = reportThis & srcWords(tPos) & " ?= " & tPhrase & ", "
                            End If
                        End If
                        cPos = cPos + 3
                    End While 'Continues to analyze segment after an initial hit.
                End If
            End If
        Next tPos
        If reportThis.Length > 3 Then
            reportThis = wMid(reportThis, 1, reportThis.Length - 2)
            reportText = reportThis
            If autoMode = 6 Then reportText = "Possible proper name typo: " & reportText
            If warnIfBad Then
                If qaTotalWarnings.IndexOf(reportText) = -1 Then
                    qaTotalWarnings = qaTotalWarnings & reportText & w1310
                End If
            Else
                QAreturns(qaID) = currentSegmentID & w09 & reportCaps & " " & reportThis & w09 & reportText & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
                qaID = qaID + 1
            End If
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Decides whether two similar names differ by a small typo. It skips names under four letters
    ''' and pairs whose lengths differ by more than two. The two-character pieces of the longer name
    ''' (the source when the lengths are equal), from position 2 on, are looked up in the other
    ''' name, counting from a tolerance of 2. sHits becomes the gap between that count and the
    ''' longer length. For "Berlin" against "Berlim", three of four pieces match, so sHits is 6 - 5
    ''' = 1; "lim" is not inside "Berlin", so the result is True. Identical names give 0 and False.
    ''' </summary>
    Public Function properNamesContainTypo(ByVal sourceProper As String, ByVal targetProper As String) As Boolean
        Dim pPos, bPos As Integer
        Dim sHits As Integer
        sHits = 0
        removeNonLiterals(sourceProper, listOfNonLetters)
        pPos = sourceProper.Length
        If pPos < 4 Then Return False
        sHits = targetProper.Length
        If pPos < 4 Then Return False
        If pPos - sHits > 2 Then Return False
        If sHits - pPos > 2 Then Return False
        ' The ratio is rounded by CInt before the range test. Source length 6 against target
        ' length 4 gives 1.5, which rounds to 2 and is rejected; 4 against 6 gives 0.67, which
        ' rounds to 1 and continues.
        pPos = CInt(pPos / sHits)
        If pPos < 0.65 Or pPos > 1.4 Then Return False
        If sourceProper.Length >= targetProper.Length Then
            sHits = 2 'Tolerance
            For bPos = 2 To sourceProper.Length - 1
                If targetProper.IndexOf(wMid(sourceProper, bPos, 2)) > -1 Then
                    sHits = sHits + 1
                End If
            Next bPos
            sHits = Math.Abs(sourceProper.Length - sHits)
            If sHits < 3 Then
                If sourceProper.IndexOf(wMid(targetProper, 4, -1)) = -1 Then
                    Return True
                End If
            End If
        Else
            sHits = 2 'Tolerance
            For bPos = 2 To targetProper.Length - 1
                If sourceProper.IndexOf(wMid(targetProper, bPos, 2)) > -1 Then
                    sHits = sHits + 1
                End If
            Next bPos
            sHits = Math.Abs(targetProper.Length - sHits)
            If sHits < 3 Then
                If targetProper.IndexOf(wMid(sourceProper, 4, -1)) = -1 Then
                    Return True
                End If
            End If
        End If
        ' This line is also reached when the tail was found inside the longer name; a gap of 1 or
        ' 2 still counts as a typo.
        If sHits = 1 Or sHits = 2 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Reduces each space-separated token that contains a digit to its digits, so "v1.2" becomes
    ''' "12". It marks every other character with w05, deletes the marks, then has wReplace put the
    ''' reduced token in place of the original in theSeg.
    ''' </summary>
    Public Sub anodizeSegmentPlaceables(ByRef theSeg As String)
        Dim tPos, sPos, pPos As Integer
        Dim stTW As String = ""
        zh = theSeg.Split(" "c)
        For tPos = 0 To zh.Length - 1
            sPos = 0
            If zh(tPos).Length > 0 Then
                If zh(tPos) Like "*[0123456789]*" Then sPos = 1
            End If
            If sPos = 1 Then
                stTW = zh(tPos)
                pPos = 1
                For Each stChar As Char In stTW
                    If "0123456789".IndexOf(stChar) = -1 Then
                        writeToString(stTW, pPos, 1, w05)
                    End If
                    pPos = pPos + 1
                Next
                If stTW.IndexOf(w05) > -1 Then
                    stTW = wReplace(stTW, w05, "", 0, 0, 0)
                End If
                theSeg = wReplace(theSeg, zh(tPos), stTW, 0, 0, 0)
            End If
        Next tPos
    End Sub
    'Machine Translation support
    Public Sub doMachineTranslate(displayInPopup As Boolean)
        ' Drives one MT step for channel mtChannel according to MTstatus. vbBusy, blockEvents,
        ' dgvKeyPressed and mtChannel are saved here, forced on during the work, and restored at
        ' wrapItUp, which every path after the status check reaches. Status 2 fetches results
        ' through getMachineTranslate. Interactive status 3 stamps MTtimer and prefetches the next
        ' segment, setting status 5 when none is found. Status 1, and status 3 otherwise, sends
        ' the prepared source.
        Dim localStr As String = ""
        Dim lockGoingBusy9 As Boolean = vbBusy
        Dim lockBlock9 As Boolean = blockEvents
        Dim lockdgvKeyPress As Boolean = dgvKeyPressed
        Dim xCurrent As Integer = mtChannel
        If mtTUs(mtChannel) Is Nothing Then mtTUs(mtChannel) = ""
        ' Status above 89 leaves before any flag is changed, so nothing needs restoring.
        If MTstatus(mtChannel) > 89 Then Exit Sub
        vbBusy = True
        blockEvents = True
        dgvKeyPressed = True
        If MTstatus(mtChannel) = 2 Then
            ' Existing results without the ChrW(8198) plus two-space sequence need no fetch.
            ' Otherwise results are fetched and, in interactive mode with no originalDocToMT,
            ' shown in the popup.
            If mtTUs(mtChannel).Length > 0 And mtTUs(mtChannel).IndexOf(ChrW(8198) & "  ") = -1 Then
                GoTo wrapItUp
            Else
                getMachineTranslate()
                If originalDocToMT.Length < 2 And displayInPopup And autoMode = 0 Then
                    blockEvents = True
                    showTUsinPopup(True)
                End If
                mtChannel = xCurrent
                If autoMode <> 0 Then GoTo wrapItUp
            End If
        Else
            mtChannel = xCurrent
            If MTstatus(mtChannel) = 3 And originalDocToMT.Length < 2 And autoMode = 0 Then
                MTtimer(mtChannel) = 0
                If MTstatus(mtChannel) = 3 Then
                    MTtimer(mtChannel) = DateTimeOffset.Now.ToUnixTimeSeconds()
                    If Not preQueryNextSegment() Then
                        MTstatus(mtChannel) = 5 'MTcompleted
                    End If
                End If
                GoTo wrapItUp
            End If
        End If

        ' In interactive mode, more than two characters of results put the channel in status 3.
        If mtTUs(mtChannel).Length > 2 Then
            If autoMode = 0 Then MTstatus(mtChannel) = 3
        End If
        If localStr.Length = 0 Then

            If MTstatus(mtChannel) = 1 Or MTstatus(mtChannel) = 3 Then
                If autoMode = 0 Then
                    If MTstatus(mtChannel) = 1 Then
                        currentMTid = currentSegmentID
                    End If
                End If
                ' The source is prepared only once: from the browser source, or from
                ' sourceChunkToMT when originalDocToMT holds text. The chunk is cleared after
                ' sending.
                If srcPreppedForMT.Length < 1 Then
                    If originalDocToMT.Length < 1 Then
                        srcPreppedForMT = (prepareTagsForMT(sourceAsSeenInBrowser.Trim))
                    Else
                        srcPreppedForMT = (prepareTagsForMT(sourceChunkToMT.Trim))
                    End If
                End If
                sendMachineTranslate()
                sourceChunkToMT = ""
            End If
        End If
wrapItUp:
        mtChannel = xCurrent
        vbBusy = lockGoingBusy9
        blockEvents = lockBlock9
        dgvKeyPressed = lockdgvKeyPress
    End Sub
    ''' <summary>
    ''' Returns the start of an entry through its id attribute, using whichever of " id=" and " id
    ''' =" comes first. It keeps ten characters past that space and lets truncateStr cut at "&gt;".
    ''' An entry with neither form returns the fixed string "!:?;&gt;&lt;".
    ''' </summary>
    Public Function getCatIdxMarker(ByVal localEntry As String) As String
        Dim tPos, iPos As Integer
        iPos = localEntry.IndexOf(" id=") + 1
        tPos = localEntry.IndexOf(" id =") + 1
        If tPos > 0 And tPos < iPos Or iPos = 0 Then iPos = tPos
        If iPos > 0 Then
            Dim alks = wMid(localEntry, 1, iPos + 10)
            If alks.IndexOf(">") > -1 Then
                truncateStr(alks, ">", 0, 0)
            End If
            Return alks
        Else
            Return ("!:?;><")
        End If
    End Function
    ''' <summary>
    ''' In interactive mode, finds thisEntryXlfIdx in dataBlock and inspects up to three following
    ''' trans-units, ignoring those marked untranslatable. The first unit with source text and an
    ''' empty target is prepared and sent through sendMachineTranslate, while thisEntryXlfIdx
    ''' temporarily holds that unit's marker. A unit with target text or without source ends the
    ''' search. Returns True only when a request was sent.
    ''' </summary>
    Public Function preQueryNextSegment() As Boolean
        Dim pastPtr As Integer = 0
        Dim iPos, ePos As Integer
        Dim stT As String
        Dim targetText As String = ""
        Dim segMarker As String = ""
        Dim ztext As String
        If autoMode <> 0 Then Return False
        iPos = dataBlock.IndexOf(thisEntryXlfIdx) + 1
        preFetchSource = ""
        While pastPtr < 3 And iPos > 0 And preFetchSource.Length < 2
            pastPtr = pastPtr + 1
            iPos = instrTag(iPos + 10, dataBlock, "<trans-unit", 1, False)
            If iPos > 0 Then
                If iPos > 0 Then
                    ePos = dataBlock.IndexOf("</trans-unit>", iPos - 1) + 1
                Else : Exit While
                End If
            Else
                Exit While
            End If
            If iPos > 0 And ePos > iPos Then
                ' The extra 13 characters are the length of "</trans-unit>", so stT ends with the
                ' closing tag.
                stT = wMid(dataBlock, iPos, ePos - iPos + 13)
            Else
                stT = ""
            End If
            If Not stT.IndexOf("""untranslatable""") > -1 Then
                segMarker = getCatIdxMarker(stT)
                singleParagraphs(stT, True, False)
                ListReplace(stT, "> <:><,>" & w09 & "<:><", 0)
                targetText = grabPairedTag(stT, "<target", 0, 1, False)
                ' Text up to the first ">" is dropped to leave the target content; ten characters
                ' or fewer count as an empty target.
                If targetText.Length > 10 Then
                    targetText = wReplace(targetText, "</source>", "", 0, 0, 0)
                    ePos = targetText.IndexOf(">") + 1
                    If ePos > 0 Then
                        targetText = wMid(targetText, ePos + 1, -1)
                    End If
                    If targetText.Length > 0 Then
                        If targetText.IndexOf("<") > -1 Then
                            targetText = convertHTML2Text(targetText)
                        End If
                    End If
                Else
                    targetText = ""
                End If
                preFetchSource = grabPairedTag(stT, "<source", 0, 1, False)
                If preFetchSource.Length > 10 Then
                    preFetchSource = wReplace(preFetchSource, "</source>", "", 0, 0, 0)
                    ePos = preFetchSource.IndexOf(">") + 1
                    If ePos > 0 Then
                        preFetchSource = wMid(preFetchSource, ePos + 1, -1)
                    End If
                End If
                If preFetchSource.Length > 1 And targetText.Length < 1 Then
                    preFetchSource = tagXLIFFSegment_To_Display(preFetchSource, 0, 0, False)
                    preFetchSource = (prepareTagsForMT(preFetchSource.Trim))
                Else
                    preFetchSource = ""
                    Exit While
                End If
            End If
            iPos = iPos + 10
        End While
        If preFetchSource.Length > 0 Then
            ztext = thisEntryXlfIdx
            thisEntryXlfIdx = segMarker
            ' srcPreppedForMT and trgPreppedForMT keep the prefetch values after the call; only
            ' thisEntryXlfIdx is restored.
            srcPreppedForMT = preFetchSource
            trgPreppedForMT = ""
            sendMachineTranslate()
            thisEntryXlfIdx = ztext
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Skips the first six characters of an MT result record, splits the rest on cTab and returns
    ''' field index 6, the seventh. Records under seven characters, or with fewer fields, give an
    ''' empty string.
    ''' </summary>
    Public Function getTargetFromMtedTU(ByVal theSeg As String) As String
        If theSeg.Length < 7 Then Return ""
        zh = theSeg.Substring(6).Split(cTab)
        If zh.Length > 6 Then
            Return (zh(6))
        End If
        Return ""
    End Function

End Module
