' Finds glossary terms in segment text, allowing wildcards and word borders, and runs QA checks
' that compare a source and a target segment for missing glossary terms, numbers and mistyped
' capitalised names. It also starts or shows machine translation for the current channel.
' InstrWholeTerm is the core matcher: foundExpression turns a glossary term into a fuzzy pattern
' and passes it on, verifyTerminology calls foundExpression once per glossary candidate, and
' InstrWholeTerm relies on TruncateAtWildcard and movePastWords. When warnIfBad is set, each
' verify function adds its message to qaTotalWarnings if that text is not already there. Otherwise
' it writes a w09-joined record into QAreturns(qaID) and advances qaID.
Option Explicit On
Partial Public Module catTool
  ''' <summary>
  ''' Returns the 1-based start of a match of oneTerm in theSegment, or 0 on failure. The term is
  ''' split at its first wildcard into searchTerm (the literal anchor), adjWord (the literal text
  ''' after the wildcard, up to the next wildcard) and restOfAdjWord (the words after the wildcard
  ''' word). The anchor is then searched case-insensitively until a hit satisfies the word-border
  ''' and adjacent-word rules. theCase 1 lowercases both sides for the Like checks.
  ''' </summary>
  Public Function InstrWholeTerm(ByVal theSegment As String, ByVal oneTerm As String, ByVal endOfTerm As Integer, ByVal theCase As Integer) As Integer
    'theCase 0 = exact case, 1 = unquoted
    Dim x As Integer
    Dim y As Integer
    Dim adjWord As String = "" 'adjacent word
    Dim restOfAdjWord As String = ""
    Dim searchTerm As String = ""
    InstrWholeTerm = 0
    ' An empty term returns 0. A one-character term is only searched when it is listed in
    ' listOfNumbers or languageFamily(0) is 3.
    If oneTerm.Length < 1 Then Exit Function
      If oneTerm.Length < 2 AndAlso Not listOfNumbers.IndexOf( _
      wMid$(oneTerm, 1, 1)) > -1 AndAlso Not languageFamily(0) = 3 Then Exit Function
      'prepare fuzzy terms
      '####################
      Dim starPos As Integer
      ' Each "|" becomes "*" and the alternative after it, up to the next space, is blanked, so
      ' only the first alternative survives followed by a wildcard. For example, "colo|colour
      ' paint" becomes "colo* paint".
      Do While oneTerm.IndexOf("|") > -1 'fuzzy OR
        y = oneTerm.IndexOf("|") + 1
        writeToString(oneTerm, y, 1, "*")
        x = oneTerm.IndexOf(" ", y - 1) + 1
        If x > 0 And x > y Then writeToString(oneTerm, y + 1, x - y, New _
          String(CChar(" "), 255))
        oneTerm = oneTerm.Trim
        StripMultipleSpaces(oneTerm)
      Loop
      'calculate first asterisk
      '########################
      x = oneTerm.IndexOf("*") + 1
      ' starPos ends as the lowest 1-based position of "*", "#" or "?". A "#" or "?" at position 1
      ' always wins, so "?abc*" gives starPos 1 rather than 5.
      If x > 0 Then starPos = x
      If oneTerm.IndexOf("#") > -1 Then
        x = oneTerm.IndexOf("#") + 1
        If x > 1 Then
          If x < starPos Or starPos = 0 Then starPos = x
        ElseIf x > 0 Then
          starPos = x
        End If
      End If
      If oneTerm.IndexOf("?") > -1 Then
        x = oneTerm.IndexOf("?") + 1
        If x > 1 Then
          If x < starPos Or starPos = 0 Then starPos = x
        ElseIf x > 0 Then
          starPos = x
        End If
      End If
      If starPos > 0 Then
        ' "[" would open a character list in Like, so it is turned into "?". The w1310, w10 and
        ' w13 sequences in the segment become spaces so that the space-based scans below treat
        ' them as gaps.
        If oneTerm.IndexOf("[") > -1 Then oneTerm = wReplace(oneTerm, "[", "?", 0, 0, 0)
        If theSegment.IndexOf(w1310) > -1 Then theSegment = wReplace(theSegment, w1310, " ", 0, 0, 0)
        If theSegment.IndexOf(w10) > -1 Then theSegment = wReplace(theSegment, w10, " ", 0, 0, 0)
        If theSegment.IndexOf(w13) > -1 Then theSegment = wReplace(theSegment, w13, " ", 0, 0, 0)
      End If
      If starPos > 0 Then
        adjWord = wMid(oneTerm, starPos + 1, -1)
        TruncateAtWildcard(adjWord, 0)
      End If
      ' With a leading wildcard, the anchor is the text after it, cut at the next wildcard, and
      ' any words after the first space become restOfAdjWord.
      If starPos = 1 Then

        searchTerm = wMid(oneTerm, 2, -1)
        x = oneTerm.IndexOf(" ") + 1
        If x > 1 Then restOfAdjWord = wMid(oneTerm, x + 1, -1)
        TruncateAtWildcard(searchTerm, 0)

      ElseIf starPos = 0 Then
        searchTerm = oneTerm
      Else
        ' With a wildcard inside the term, the anchor is the prefix before it. For "paint* brush",
        ' starPos is 6, searchTerm is "paint", the space after the wildcard gives x = 7, and
        ' restOfAdjWord is "brush". A single-word term leaves x at 0, so restOfAdjWord stays
        ' empty.
        searchTerm = wLeft(oneTerm, starPos - 1)
        If oneTerm.IndexOf(" ", starPos - 1) > -1 Then
          x = oneTerm.IndexOf(" ", starPos - 1) + 1
        Else
          'no space after '*'
          x = starPos
          'check preceding space
          y = oneTerm.LastIndexOf(" ", starPos - 1) + 1
          If y > 0 And y < x Then x = y
          If oneTerm.IndexOf(" ") = -1 Then x = 0
        End If
        If x > 0 Then restOfAdjWord = wMid(oneTerm, x + 1, -1)
      End If
      'remove wild cards from term
      If searchTerm.IndexOf("?") > -1 Then searchTerm = wReplace(searchTerm, "?", "", 0, 0, 0)
      ' For language family 3, the result is a plain case-insensitive substring position with no
      ' word-border checks.
      If languageFamily(0) = 3 Then
        InstrWholeTerm = theSegment.IndexOf(searchTerm, 0, StringComparison.OrdinalIgnoreCase) + 1
        If InstrWholeTerm > 0 Then endOfTerm = InstrWholeTerm + oneTerm.Length
        Exit Function
      End If
      'search segment
      '##############
      If starPos > 0 Then
        If theCase = 1 Then 'unquoted
          If Not theSegment.ToLower Like "*" & searchTerm.ToLower & "*" Then
            InstrWholeTerm = 0
            endOfTerm = 0
            Exit Function
          End If
        ElseIf Not theSegment Like "*" & searchTerm & "*" Then
          InstrWholeTerm = 0
          endOfTerm = 0
          Exit Function
        End If
      End If
      Dim backupPos As Integer
      backupPos = 1
      ' The outer loop retries from backupPos until a hit passes the border checks. When adjWord
      ' is present, the inner loop accepts a hit only if adjWord occurs at or after it and the
      ' window of twice the term's length starting there matches oneTerm as a Like pattern.
      ' Otherwise it moves on to the next occurrence of the anchor.
      Do
        InstrWholeTerm = theSegment.IndexOf(searchTerm, backupPos - 1, StringComparison.OrdinalIgnoreCase) + 1
        Do While adjWord.Length > 0 And InstrWholeTerm > 0
          backupPos = theSegment.IndexOf(adjWord, InstrWholeTerm - 1, StringComparison.OrdinalIgnoreCase) + 1
          If theCase = 1 Then
            Dim adj = theSegment.ToLower
            Dim tmp = wMid(adj, InstrWholeTerm, oneTerm.Length * 2)
            Dim oneTermLower = oneTerm.ToLower
            If tmp Like "*" & oneTermLower & "*" Then
              y = -1
            Else
              y = 0
            End If
          Else
            If wMid(theSegment, InstrWholeTerm, oneTerm.Length * 2) Like "*" & oneTerm & "*" Then
              y = -1
            Else
              y = 0
            End If
          End If
          If Not (backupPos < InstrWholeTerm Or y = 0) Then Exit Do
          InstrWholeTerm = theSegment.IndexOf(searchTerm, InstrWholeTerm + 1, StringComparison.OrdinalIgnoreCase) + 1
          If InstrWholeTerm < 1 Then Exit Do
        Loop
        If InstrWholeTerm < 1 Then Exit Do
        backupPos = InstrWholeTerm + 1
        ' Without a wildcard, the characters on both sides of the hit must be in theWordBorder. A
        ' failed hit is set to 0, which makes the loop search again from backupPos.
        If starPos < 1 Then 'no wild card in term
          If InstrWholeTerm > 1 AndAlso
             Not theWordBorder.IndexOf( _
             (wMid$(theSegment, InstrWholeTerm - 1, 1))) > -1 Then InstrWholeTerm = 0 'indicates failure
          endOfTerm = InstrWholeTerm + oneTerm.Length
          If Not theWordBorder.IndexOf( _
             (wMid$(theSegment, endOfTerm, 1))) > -1 Then InstrWholeTerm = 0

          If endOfTerm > 1 AndAlso endOfTerm < theSegment.Length AndAlso Not theWordBorder.IndexOf( _
          (wMid$(theSegment, endOfTerm, 1))) > -1 Then InstrWholeTerm = 0

        Else 'wildcard in term
          ' With a wildcard, the end is pushed forward to the next border character, "/", "\" or
          ' "-", so the wildcard can absorb the rest of the word. movePastWords then extends it
          ' over the trailing words.
          endOfTerm = InstrWholeTerm + searchTerm.Length
          y = endOfTerm
          Do Until endOfTerm > theSegment.Length Or (
             LeftWordBorder + RightWordBorder + "/\-").IndexOf(
             (wMid$(theSegment, endOfTerm, 1))) > -1
            endOfTerm += 1
          Loop
          If y <> endOfTerm Then endOfTerm += 1
          If restOfAdjWord.Length > 0 Then movePastWords(theSegment, endOfTerm, restOfAdjWord)
        End If 'wild card
        ' A space just before endOfTerm is excluded from the match.
        If endOfTerm > 1 AndAlso " ".IndexOf(
           wMid$(theSegment, endOfTerm - 1, 1)) > -1 Then endOfTerm -= 1
        If InstrWholeTerm > 1 AndAlso starPos > 1 AndAlso Not theWordBorder.IndexOf( _
          wMid$(theSegment, InstrWholeTerm - 1, 1)) > -1 Then InstrWholeTerm = 0
      Loop Until InstrWholeTerm > 0 And endOfTerm > InstrWholeTerm
      ' With a leading wildcard, the start walks back to the previous border character, then steps
      ' forward one past it. This makes the result point at the beginning of the word that
      ' contains the anchor.
      If starPos = 1 And InstrWholeTerm > 0 Then 'move back to begin of word ------------------------
        x = InstrWholeTerm
        Do While InstrWholeTerm > 1 And Not theWordBorder.IndexOf( _
        (wMid$(theSegment, InstrWholeTerm, 1))) > -1
          InstrWholeTerm -= 1
        Loop
        If Not x = InstrWholeTerm And InstrWholeTerm > 0 Then InstrWholeTerm += 1
      End If
      'InstrWholeTerm = 0 indicates failure
  End Function
  ''' <summary>
  ''' endOfTerm is reset to 0 when the words of restOfWord cannot fit after it, or when that text
  ''' does not occur at all. It moves to the end of restOfWord only when the first occurrence in the
  ''' whole segment lies at or after terminalSpacePos. An earlier occurrence leaves endOfTerm
  ''' unchanged.
  ''' </summary>
  Public Sub movePastWords(ByVal theSegment As String, ByRef endOfTerm As Integer, ByVal restOfWord As String)
    'in theSegment, move endOfTerm past all instances of adjacent words unless the amount of words to
    'be jumped over is exceeded by a following instance
    Dim RestOfWordHasWildcard As Boolean
    Dim searchStart As Integer = 1
    Dim i As Integer
    Dim restOfAdjWordCount As Integer = 1
    Dim terminalSpacePos As Integer = endOfTerm - 1
    ' The search start is kept at 2 or more so that the 0-based IndexOf start below is never
    ' negative.
    If terminalSpacePos < 2 Then terminalSpacePos = 2
    If restOfWord Like "*[\*\?\|]*" Then 'truncate asterisk and everything to the right of it
      TruncateAtWildcard(restOfWord, 0)
      RestOfWordHasWildcard = True
    End If
    ' Counts the words of restOfWord after truncation, so "soft brush" gives 2.
    Do While restOfWord.IndexOf(" ", searchStart - 1) > -1
      searchStart = restOfWord.IndexOf(" ", searchStart) + 1
      If searchStart = 0 Then
        searchStart = restOfWord.Length + 1
        Exit Do
      End If
      restOfAdjWordCount += 1
    Loop
    searchStart = endOfTerm
    Dim trytrySearch As Integer = 1
    i = theSegment.IndexOf(" ", searchStart - 1) + 1
    If i = 0 Then searchStart = theSegment.Length + 1
    'ignore old adjacent words sometimes by jumping over them
    Do While theSegment.IndexOf(" ", searchStart - 1) > -1 And trytrySearch <= restOfAdjWordCount
      searchStart = theSegment.IndexOf(" ", searchStart) + 1
      If searchStart = 0 Then
        searchStart = theSegment.Length + 1
        Exit Do
      End If
      trytrySearch += 1
    Loop
    ' Fails when the scan moved less than two characters and fewer spaces than words were found
    ' after endOfTerm.
    If searchStart - endOfTerm < 2 And trytrySearch < restOfAdjWordCount Then
      endOfTerm = 0
      Exit Sub
    End If
    i = theSegment.IndexOf(" " & restOfWord, terminalSpacePos - 1, StringComparison.OrdinalIgnoreCase) + 1
    trytrySearch = theSegment.IndexOf(" " & restOfWord, 0, StringComparison.OrdinalIgnoreCase) + 1
    If trytrySearch = i Then trytrySearch = 0
    If i > 0 And trytrySearch = 0 Then ' plus 1 for initial space, plus 1 for open character
      ' i is the position of the leading space, so i + 1 + length is just past the word. In "big
      ' paint brush set" with "brush", i is 10 and endOfTerm becomes 16. If restOfWord had a
      ' wildcard, the end extends to the next space, or to the segment length.
      endOfTerm = i + 1 + restOfWord.Length
      If RestOfWordHasWildcard And endOfTerm > 0 Then
        i = theSegment.IndexOf(" ", endOfTerm - 1) + 1
        If i > 0 Then endOfTerm = i Else endOfTerm = theSegment.Length
      End If
    ElseIf trytrySearch = 0 Then
      endOfTerm = 0
    End If
  End Sub

  ''' <summary>
  ''' Cuts strT before its earliest "*", "|", "?", "#" or "[" found from the second character
  ''' onward. The cuts run in turn, so the shortest prefix remains. For example, "bru*sh?" becomes
  ''' "bru", or "bru*" with theOffset 1. A negative theOffset skips the Like pre-check and then acts
  ''' as 0. A leading "?" is passed to trimWhiteSpaces first.
  ''' </summary>
  Public Sub TruncateAtWildcard(ByRef strT As String, Optional ByVal theOffset As Integer = 0)
    'indicate theOffset to also include any wildcard characters at end
    If theOffset > -1 Then
      If Not strT Like "*[\*\|\?\#\[]*" Then Exit Sub
    Else
      theOffset = 0
    End If
    If strT.IndexOf("?") = 0 Then trimWhiteSpaces(strT, "?", 0)
    If strT.IndexOf("*", 1) > 0 Then strT = wMid(strT, 1, strT.IndexOf("*", 1) + theOffset)
    If strT.IndexOf("|", 1) > 0 Then strT = wMid(strT, 1, strT.IndexOf("|", 1) + theOffset)
    If strT.IndexOf("?", 1) > 0 Then strT = wMid(strT, 1, strT.IndexOf("?", 1) + theOffset)
    If strT.IndexOf("#", 1) > 0 Then strT = wMid(strT, 1, strT.IndexOf("#", 1) + theOffset)
    If strT.IndexOf("[", 1) > 0 Then strT = wMid(strT, 1, strT.IndexOf("[", 1) + theOffset)
  End Sub
  ''' <summary>
  ''' Each entry of qagloCandidates is separated by w05. The term lies between its first two w09
  ''' marks, or runs to the end, and the text before w03 is the label used in the report. An entry
  ''' whose term is not found in targetSeg is reported. The exception is when its pattern matches
  ''' inside DQ, which collects the labels of entries already found.
  ''' </summary>
  Public Function verifyTerminology(ByVal sourceSeg As String, ByVal targetSeg As String,
  ByVal warnIfBad As Boolean) As Boolean
    'returns true if bad terms
  If Not qaVerifyTerminology And Not catMinimalSetup Then Return False
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    Dim thisTerm As String = ""
    Dim qaReport As String = ""
    Dim isMissingSource As Boolean
    Dim lowerCapCheck As String = ""
    Dim DQ As String = w09 & " "
    Dim seam As String = ""
    ' Skips the check when the source is under a quarter of the target's length, and when there
    ' are no candidates.
    If sourceSeg.Length / targetSeg.Length < 0.25 Then Return False
    If qagloCandidates.Length < 2 Then Return False
    zh = qagloCandidates.Split(CChar(w05))
    For i = 0 To zh.Length - 1
      j = zh(i).IndexOf(w09) + 1
      If j > 0 Then
        k = zh(i).IndexOf(w09, j) + 1
        If k = 0 Then k = zh(i).Length + 1
      End If
      If k > j And j > 0 Then thisTerm = wMid(zh(i), j + 1, k - j - 1)
      ' seam is cleared for each entry so foundExpression rebuilds the fuzzy pattern.
      ' lowerCapCheck starts as gloArrow and receives the term's words for the report.
      lowerCapCheck = gloArrow
      seam = ""
      k = zh(i).IndexOf(w03) + 1
      If thisTerm.Length > 1 And k > 1 Then
        isMissingSource = False
        If Not foundExpression(targetSeg, thisTerm, seam, lowerCapCheck) Then
          If Not foundExpression(DQ, thisTerm, seam, "") Then
            isMissingSource = True
            qaReport &= wMid(zh(i), 1, k - 1) & lowerCapCheck & "~"
            If Not warnIfBad Then qaReport &= "§, "
          End If
        End If
        If Not isMissingSource Then
          DQ &= wMid(zh(i), 1, k - 1) & w09 & " " & w09
        End If
        If autoMode = 7 And i = -16 Then changeTermHighlight(thisTerm, isMissingSource)
      End If
    Next i


    If qaReport.Length > 3 Then
      ' Removes the last two characters, which hold the trailing ", " of the final entry when
      ' warnIfBad is off.
      qaReport = wMid(qaReport, 1, qaReport.Length - 2) 'strip off separator
      lowerCapCheck = "Terminology: " & qaReport
      If warnIfBad Then
        If qaTotalWarnings.IndexOf(lowerCapCheck) = -1 Then
          qaTotalWarnings &= lowerCapCheck & w1310
        End If
      Else
        QAreturns(qaID) = currentSegmentID & w09 & "Glo: " & qaReport & w09 & lowerCapCheck & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
        qaID += 1
      End If
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Looks for the span with title equal to theTerm in webBrowserSourceHTML and takes its text from
  ''' "background-color:" through the second following ";". It then swaps the colour set:
  ''' termLightHighlight to webSourceTerminology for a missing term, and the reverse for a found
  ''' one. Returns True only when the HTML was rewritten. If both colour pairs occur, the second
  ''' replacement wins.
  ''' </summary>
  Public Function changeTermHighlight(ByVal theTerm As String, ByVal isMissing As Boolean) As Boolean
    changeTermHighlight = False
    Dim i As Integer
    Dim j As Integer
    Dim thisHTML As String = ""
    Dim newHiLiter As String = ""
    i = webBrowserSourceHTML.IndexOf(" title=""" & theTerm & """") + 1
    If i > 7 Then
      i = webBrowserSourceHTML.IndexOf("background-color:", i - 6 - 1) + 1
      If i > 0 Then
        j = webBrowserSourceHTML.IndexOf(";", i - 1) + 1
        If j > 0 Then
          j = webBrowserSourceHTML.IndexOf(";", j + 2 - 1) + 1
        End If
        If j > 0 Then
          thisHTML = wMid(webBrowserSourceHTML, i, j - i + 1)
          If isMissing Then
            If thisHTML.IndexOf(termLightHighlight1) > -1 Then
              newHiLiter = wReplace(thisHTML, termLightHighlight1, webSourceTerminology1, 0, 0, 0)
            End If
            If thisHTML.IndexOf(termLightHighlight2) > -1 Then
              newHiLiter = wReplace(thisHTML, termLightHighlight2, webSourceTerminology2, 0, 0, 0)
            End If
          Else
            If thisHTML.IndexOf(webSourceTerminology1) > -1 Then
              newHiLiter = wReplace(thisHTML, webSourceTerminology1, termLightHighlight1, 0, 0, 0)
            End If
            If thisHTML.IndexOf(webSourceTerminology2) > -1 Then
              newHiLiter = wReplace(thisHTML, webSourceTerminology2, termLightHighlight2, 0, 0, 0)
            End If
          End If
          If newHiLiter.Length > 0 Then
            changeTermHighlight = True
            writeToString(webBrowserSourceHTML, i, j - i + 1, newHiLiter)
          End If
        End If
      End If
    End If
  End Function
  ''' <summary>
  ''' When thisFuzziedTerm is empty, every space-separated word goes through fuzzyUpTerm and gets a
  ''' "*" appended. For example, "paint brush" becomes the fuzzied first word, then "* ", then the
  ''' fuzzied second word, then "*". The words are also appended to theReport. The pattern is
  ''' returned ByRef so the caller can reuse it. Matching is case-insensitive, through
  ''' InstrWholeTerm mode 1.
  ''' </summary>
  Public Function foundExpression(ByVal theSeg As String, ByVal thisTerm As String,
  ByRef thisFuzziedTerm As String, ByRef theReport As String) As Boolean
    'thisFuzziedTerm should be "" or null, theReport can be anything
    Dim i As Integer
    If thisFuzziedTerm.Length < 1 Then
      zg = thisTerm.Split(" "c)
      Dim multiword = zg.Length > 1
      For i = 0 To zg.Length - 1
        theReport &= zg(i) & " "
        thisFuzziedTerm &= fuzzyUpTerm(zg(i), multiword) & "* "
      Next
    End If
    Return InstrWholeTerm(theSeg, thisFuzziedTerm.Trim, i, 1) > 0
  End Function
  ''' <summary>
  ''' Returns True when a token containing a digit appears on one side but not as a whole
  ''' space-delimited token on the other. Both segments are first reduced to bare digits, so "Page
  ''' 12" against "Seite 13" reports " 13 12 ". The duplicate check ignores case, so each token is
  ''' reported once.
  ''' </summary>
  Public Function verifyPlaceables(ByVal sourceSeg As String, ByVal targetSeg As String,
  ByVal warnIfBad As Boolean) As Boolean
  If Not qaVerifyPlaceables And Not catMinimalSetup Then Return False
    If sourceSeg.Length / targetSeg.Length < 0.25 Then Return False
    qaReportedPlaceables = " "
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    Dim lowerCapCheck As String
    If sourceSeg.IndexOf(lessThan) > -1 Then sourceSeg = removePlusToolsTags(sourceSeg)
    If targetSeg.IndexOf(lessThan) > -1 Then targetSeg = removePlusToolsTags(targetSeg)
    anodizeSegmentPlaceables(sourceSeg)
    anodizeSegmentPlaceables(targetSeg)
    ' The segments swap on each pass: the numbers of the target are looked for in the source,
    ' then those of the source in the target.
    For k = 1 To 2
      lowerCapCheck = targetSeg
      targetSeg = sourceSeg
      sourceSeg = lowerCapCheck
      ' The padding lets the first and last tokens match the " token " search.
      targetSeg = " " & targetSeg & " "
      zh = sourceSeg.Split(" "c)
      For i = 0 To zh.Length - 1
        j = 0
        If zh(i).Length > 0 Then
          If zh(i) Like "*[0123456789]*" Then j = 1
        End If
        If j = 1 AndAlso targetSeg.IndexOf(" " & zh(i) & " ") = -1 _
        AndAlso qaReportedPlaceables.IndexOf(" " & zh(i) & " ", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
          qaReportedPlaceables &= zh(i) & " "
        End If
      Next i
    Next k
    ' qaReportedPlaceables starts as a single space, so any trimmed length means something was
    ' reported.
    If qaReportedPlaceables.Trim.Length > 0 Then
      lowerCapCheck = "Untranslatable " & qaReportedPlaceables
      If warnIfBad Then
        If qaTotalWarnings.IndexOf(lowerCapCheck) = -1 Then qaTotalWarnings &= lowerCapCheck & w1310
      Else
        QAreturns(qaID) = currentSegmentID & w09 & qaReportedPlaceables & w09 & lowerCapCheck & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
        qaID += 1
      End If
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Compares the capitalised words in srcWords against targetSeg, not sourceSeg. Both segments
  ''' must be at least 8 characters and no more than five times each other's length, otherwise the
  ''' result is False. For each capitalised source word missing as a whole word from the target,
  ''' target words sharing its first three characters are tested with properNamesContainTypo. Each
  ''' source word is reported at most once.
  ''' </summary>
  Public Function verifyProperNames(ByVal sourceSeg As String, ByVal targetSeg As String,
  ByVal warnIfBad As Boolean) As Boolean
  If Not qaVerifyProperNames And Not catMinimalSetup Then Return False
    'must meet criteria: strings must exceed 7 chars
    If sourceSeg.Length < 8 Or targetSeg.Length < 8 Then Exit Function
    If sourceSeg.Length > targetSeg.Length Then
      If sourceSeg.Length / targetSeg.Length > 5 Then Exit Function
    Else
      If targetSeg.Length / sourceSeg.Length > 5 Then Exit Function
    End If
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    Dim l As Integer
    Dim cachedProper As String
    Dim thisCapitalisedWord As String = ""
    Dim probableCapitals As String = ""
  Dim qaReport As String = ""
  If targetSeg.IndexOf(lessThan) > -1 Then targetSeg = removePlusToolsTags(targetSeg)
  removeNonLiterals(targetSeg, listOfNonLetters)
  targetSeg &= " "
  i = 0
    For i = 0 To srcWords.Length - 1
      If srcWords(i).Length > 0 AndAlso Char.IsUpper(srcWords(i)(0)) Then
        l = 1
        Do While targetSeg.IndexOf(" " & srcWords(i) & " ") = -1 _
        And targetSeg.IndexOf( _
        " " & wMid(srcWords(i), 1, 3), l - 1) > -1
          k = targetSeg.IndexOf(" " & wMid(srcWords(i), 1, 3), l - 1) + 1
          j = targetSeg.IndexOf(" ", k) + 1
          ' When no space follows, the candidate runs to the end of the target.
          If j <= k Then
            j = targetSeg.Length + 1
          End If
          cachedProper = wMid(targetSeg, k + 1, j - k - 1)
          trimWhiteSpaces(cachedProper, listOfNonLetters, 1)
          If probableCapitals.IndexOf(srcWords(i) & " ?= ") = -1 _
          AndAlso properNamesContainTypo(srcWords(i), cachedProper) Then
            probableCapitals &= srcWords(i) & " ?= " & cachedProper & ", "
          End If
          ' Advances the search start by three so the loop moves on to later target words with the
          ' same prefix.
          l += 3
        Loop
      End If
    Next

    If probableCapitals.Length > 3 Then
    probableCapitals = wMid(probableCapitals, 1, probableCapitals.Length - 2) 'strip separator
    qaReport = probableCapitals
    If autoMode = 6 Then qaReport = "Possible proper name typo: " & qaReport
    If warnIfBad Then
      If qaTotalWarnings.IndexOf(qaReport) = -1 Then qaTotalWarnings &= qaReport & w1310
    Else
        QAreturns(qaID) = currentSegmentID & w09 & thisCapitalisedWord & " " & probableCapitals & w09 & qaReport & w09 & sourceAsSeenInBrowser & w09 & targetAsSeenInBrowser
      qaID += 1
    End If
    verifyProperNames = True
  Else
    verifyProperNames = False
  End If
  End Function
  ''' <summary>
  ''' Returns False when the source name has fewer than 4 characters after non-letters are removed,
  ''' or when the lengths differ by more than 2. It counts the 2-character slices of the longer
  ''' name, starting at its second character, that occur in the shorter one, starting the count at
  ''' 2. "Berlin" against "Berlim" gives j = 5, distance 1, and "lim" is not in "Berlin", so it
  ''' returns True. Identical names give distance 0 and False.
  ''' </summary>
  Public Function properNamesContainTypo(ByVal sourceProper As String, ByVal targetProper As String) As Boolean
    Dim i As Integer
    Dim j As Integer = 0
    removeNonLiterals(sourceProper, listOfNonLetters)
    i = sourceProper.Length
    If i < 4 Then
      Return False
    End If
    j = targetProper.Length
    If i < 4 Then
      Return False
    End If
    If i - j > 2 Then
      Return False
    End If
    If j - i > 2 Then
      Return False
    End If
    i = CInt(i / j)
    If i < 0.65 Or i > 1.4 Then Return False
    If sourceProper.Length >= targetProper.Length Then
      j = 2
      For i = 2 To sourceProper.Length - 1
        If targetProper.IndexOf(wMid(sourceProper, i, 2)) > -1 Then j += 1
      Next i
      j = Math.Abs(sourceProper.Length - j)
      If j < 3 AndAlso sourceProper.IndexOf(wMid(targetProper, 4, -1)) = -1 Then Return True
    Else
      j = 2
      For i = 2 To targetProper.Length - 1
        If sourceProper.IndexOf(wMid(targetProper, i, 2)) > -1 Then j += 1
      Next i
      j = Math.Abs(targetProper.Length - j)
      If j < 3 AndAlso targetProper.IndexOf(wMid(sourceProper, 4, -1)) = -1 Then Return True
    End If
    If j = 1 Or j = 2 Then Return True
    Return False
  End Function
  ''' <summary>
  ''' Every space-separated token containing a digit is reduced to its digits. Non-digits are first
  ''' overwritten with w05 and then removed, so "12.5%" becomes "125". Every occurrence of the token
  ''' in theSeg is then replaced.
  ''' </summary>
  Public Sub anodizeSegmentPlaceables(ByRef theSeg As String)
    Dim j As Integer
    Dim k As Integer
    Dim isNumeric As Integer
    Dim cachedNumber As String = ""
    zh = theSeg.Split(" "c)
    'anodize placeables, removing all non-digits from a numeric placeable
    For k = 0 To zh.Length - 1
      isNumeric = 0
      If zh(k).Length > 0 Then
        If zh(k) Like "*[0123456789]*" Then isNumeric = 1
      End If
      If isNumeric = 1 Then
        cachedNumber = zh(k)
        j = 1
        For Each z As Char In cachedNumber
          If "0123456789".IndexOf(z) = -1 Then writeToString(cachedNumber, j, 1, w05)
          j += 1
        Next z
        If cachedNumber.IndexOf(w05) > -1 Then cachedNumber = wReplace(cachedNumber, w05, "", 0, 0, 0)
        theSeg = wReplace(theSeg, zh(k), cachedNumber, 0, 0, 0)
      End If
    Next k
  End Sub


  ''' <summary>
  ''' Acts on MTstatus(mtChannel). At 90 or above it returns before any flag is touched. At 2 it
  ''' fetches stored translation units, unless some exist and lack the ChrW(&amp;H2006) marker. At
  ''' 3, interactively, it stamps MTtimer and pre-queries the next segment, setting status 5 if that
  ''' fails. Status 1 or 3 then sends the prepared source. Every later exit passes through exitflow,
  ''' which restores vbBusy, blockEvents, dgvKeyPressed and mtChannel.
  ''' </summary>
  Public Sub doMachineTranslate(ByVal displayInPopup As Boolean)
    Dim vbBusyCache As Boolean = vbBusy
    Dim blockEventsCache As Boolean = blockEvents
    Dim dgvKeyPressedCache As Boolean = dgvKeyPressed
    Dim channelCache As Integer = mtChannel
    Dim mtPackage As String = ""
    If mtTUs(mtChannel) Is Nothing Then mtTUs(mtChannel) = ""
    If MTstatus(mtChannel) > 89 Then Exit Sub 'for 99
    vbBusy = True
    blockEvents = True
    dgvKeyPressed = True
    If MTstatus(mtChannel) = 2 Then
      If mtTUs(mtChannel).Length > 0 And mtTUs(mtChannel).IndexOf(ChrW(&H2006) & "  ") = -1 Then GoTo exitflow
      getMachineTranslate()
      If originalDocToMT.Length < 2 And displayInPopup And autoMode = 0 Then
        blockEvents = True
        showTUsinPopup(True)
      End If
      mtChannel = channelCache
      If Not autoMode = 0 Then GoTo exitflow
    Else 'display machine translation
      mtChannel = channelCache
      If MTstatus(mtChannel) = 3 And originalDocToMT.Length < 2 And autoMode = 0 Then
        MTtimer(mtChannel) = 0
        If MTstatus(mtChannel) = 3 Then
          MTtimer(mtChannel) = DateTimeOffset.Now.ToUnixTimeSeconds
          If preQueryNextSegment() Then
            GoTo exitflow
          Else
            MTstatus(mtChannel) = 5
            GoTo exitflow
          End If
        End If
        GoTo exitflow
      End If
    End If
    If mtTUs(mtChannel).Length > 2 And autoMode = 0 Then MTstatus(mtChannel) = 3
    If mtPackage.Length = 0 And (MTstatus(mtChannel) = 1 Or MTstatus(mtChannel) = 3) Then
      If autoMode = 0 AndAlso MTstatus(mtChannel) = 1 Then currentMTid = currentSegmentID
      ' The source is prepared only once. It uses the browser source when no document is queued,
      ' otherwise sourceChunkToMT, and the chunk is cleared after sending.
      If srcPreppedForMT.Length < 1 Then
        If originalDocToMT.Length < 1 Then
          srcPreppedForMT = prepareTagsForMT(sourceAsSeenInBrowser.Trim)
        Else
          srcPreppedForMT = prepareTagsForMT(sourceChunkToMT.Trim)
        End If
      End If
      sendMachineTranslate()
      sourceChunkToMT = ""
    End If
exitflow:
    mtChannel = channelCache
    vbBusy = vbBusyCache
    blockEvents = blockEventsCache
    dgvKeyPressed = dgvKeyPressedCache
  End Sub
  ''' <summary>
  ''' Returns the prefix of localEntry through whichever of " id=" or " id =" comes first, plus ten
  ''' characters, cut at "&gt;" by truncateStr. When neither form occurs, it returns "!:?;&gt;&lt;".
  ''' </summary>
  Public Function getCatIdxMarker(ByVal localEntry As String) As String
    Dim pos1 = localEntry.IndexOf(" id=") + 1
    Dim pos2 = localEntry.IndexOf(" id =") + 1
    ' And binds tighter than Or, so the second form is chosen when it occurs earlier or when the
    ' first form is absent.
    If (pos2 > 0) And (pos2 < pos1) Or pos1 = 0 Then pos1 = pos2
    If pos1 > 0 Then
      Dim escId As String = wMid(localEntry, 1, pos1 + 10)
      If (escId.IndexOf(">") > -1) Then truncateStr(escId, ">", 0, 0)
      Return escId
    End If
    Return "!:?;><"
  End Function
End Module
