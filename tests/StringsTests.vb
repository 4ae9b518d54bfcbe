' Tests for the string helpers of AppState.Strings.vb, through the jobs that rest on them
' (decodeU_encoded, initLinguisticVariables, anonymize, makeSegRawNoNumbers + substituteNumbers,
' segmentMD5) and on the rules their callers count on.
Public Class StringsTests

    Private Shared Function blankGrid(rows As Integer, cols As Integer) As String(,)
        Dim g(rows, cols) As String
        For r As Integer = 0 To rows
            For c As Integer = 0 To cols
                g(r, c) = ""
            Next
        Next
        Return g
    End Function

    ''' <summary>Google's reply escapes: "\u003c"/"\u003e" become tags, every other "\uXXXX" becomes its
    ''' character through wVal("&amp;h" ...) and writeToString. A code above 7FFF must be read unsigned
    ''' (VB's Val gives a negative number there and Convert.ToChar would throw).</summary>
    <Fact>
    Public Sub DecodeUEncodedTurnsMachineTranslationEscapesIntoCharacters()
        Dim seg As String = "caf\u00e9 \u003cb\u003ebon\u003c/b\u003e \u00AB5 \u20ac\u00BB \uff01"
        decodeU_encoded(seg)
        Assert.Equal("café <b>bon</b> «5 €» ！", seg)
    End Sub

    ''' <summary>initLinguisticVariables fills its lists by overwriting a padded string in place: the
    ''' number list takes two characters at each step, an Arabic-Indic digit and its extended form,
    ''' as the VB Mid statement does. The lists only come out right when writeToString never changes
    ''' the length.</summary>
    <Fact>
    Public Sub InitLinguisticVariablesBuildsTheNumberAndNonLetterLists()
        listOfNumbers = ""
        listOfNonLetters = ""
        initLinguisticVariables()
        Dim arabic As String = String.Concat(Enumerable.Range(&H660, 10).Select(Function(c) ChrW(c) & ChrW(c + 144)))
        Assert.Equal("0123456789" & arabic, listOfNumbers)
        Assert.Equal(listOfNumbers & "-.,:/ " & ChrW(160), listOfNumbersPlusPunctuation)
        ' The 112 characters U+2000..U+206F close the non-letter list.
        Assert.EndsWith(String.Concat(Enumerable.Range(&H2000, 112).Select(Function(c) ChrW(c))), listOfNonLetters)
        Assert.StartsWith("-'/[]{}().,;!?", listOfNonLetters)
    End Sub

    ''' <summary>writeToString is the Mid statement: it overwrites at a 1-based position, never more
    ''' characters than the new text has (length 0: all of it), never past the end, and the string
    ''' keeps its length, so the file pointers into dataBlock stay valid.</summary>
    <Fact>
    Public Sub WriteToStringOverwritesInPlaceAndKeepsTheLength()
        ' MachineTranslation.2.vb: a 9-character slot receives "ANSI"; the rest stays.
        Dim sr As String = "IsUnicode=1;x"
        writeToString(sr, 1, 9, "ANSI")
        Assert.Equal("ANSIicode=1;x", sr)
        ' Solnorix6.vb: a found entry is blanked with five spaces so it is not found again.
        Dim block As String = "a" & vbLf & "dup line" & vbLf & "dup line"
        writeToString(block, 3, "dup line".Length, "     ")
        Assert.Equal("a" & vbLf & "     ine" & vbLf & "dup line", block)
        Assert.Equal(11, block.IndexOf("dup line"))
        ' catTool.4.vb: length 0 writes the whole new text.
        Dim cache As String = "..........."
        writeToString(cache, 4, 0, " 95 ")
        Assert.Equal("... 95 ....", cache)
        ' Near the end the write is cut; past the end nothing happens.
        Dim s As String = "abcde"
        writeToString(s, 4, 3, "XYZ")
        Assert.Equal("abcXY", s)
        writeToString(s, 6, 1, "Q")
        Assert.Equal("abcXY", s)
    End Sub

    ''' <summary>wMid is Mid with the callers' conventions: -1 (or no length) reads to the end, a
    ''' start past the end or a length of 0 gives "", a length running past the end is cut, and a
    ''' start below 1 counts from the first character instead of throwing.</summary>
    <Fact>
    Public Sub WMidSlicesOneBasedWithoutThrowing()
        Dim s As String = "C:\tm\big.tmx"
        Assert.Equal("big.tmx", wMid(s, 7, -1))
        Assert.Equal("big.tmx", wMid(s, 7))
        Assert.Equal("C:\tm\", wMid(s, 1, 6))
        ' makeFileName: a path without separator has sepPos 0, so the folder part is "".
        Assert.Equal("", wMid(s, 1, 0))
        Assert.Equal("", wMid(s, s.Length + 1, -1))
        Assert.Equal("", wMid(s, 50, 3))
        Assert.Equal("tmx", wMid(s, 11, 20))
        Assert.Equal(s, wMid(s, 0, -1))
        Assert.Equal("", wMid(Nothing, 1, 2))
    End Sub

    ''' <summary>wReplace as the callers use it: (0, 0, 0) every occurrence, count 1 the first only
    ''' (placeholders of numbers and tags), compare 1 ignores case (the search hit of Solnorix.22 is
    ''' blanked with (1, 1, 1)). The replacement is never searched again.</summary>
    <Fact>
    Public Sub WReplaceHonoursCountAndCompareMode()
        Assert.Equal("a-b-c", wReplace("a  b  c", "  ", "-", 0, 0, 0))
        Assert.Equal("Order &pA; of 12, 12", wReplace("Order 12 of 12, 12", "12", "&pA;", 0, 1, 0))
        Dim line As String = "Red apple and red APPLE"
        Assert.Equal("Red " & New String(ChrW(6), 5) & " and red APPLE", wReplace(line, "APPLE", New String(ChrW(6), 5), 1, 1, 1))
        Assert.Equal("Red apple and red #", wReplace(line, "APPLE", "#", 0, 0, 0))
        Assert.Equal("Red # and red #", wReplace(line, "apple", "#", 0, 0, 1))
        Assert.Equal("aa aa", wReplace("a a", "a", "aa", 0, 0, 0))
        Assert.Equal("x<w:t xml:space=""preserve"">y", wReplace("x<w:t>y", "<w:t>", "<w:t xml:space=""preserve"">", 0, 1, 0))
        Assert.Equal(line, wReplace(line, "", "#", 0, 0, 0))
        Assert.Equal("Red  and red ", wReplace(line, "apple", Nothing, 0, 0, 1))
    End Sub

    ''' <summary>Numbers read from settings, index headers and scripts: the leading number counts,
    ''' junk gives 0, "&amp;h" reads hexadecimal, decimalComma takes "0,88"; wIntVal cuts the
    ''' fraction (a caret position "12.0" or "" from a script).</summary>
    <Fact>
    Public Sub WValAndWIntValReadLeadingNumbersAndHex()
        Assert.Equal(12.0, wVal("12abc"))
        Assert.Equal(3.5, wVal(" 3.5 ", False))
        Assert.Equal(0.0, wVal("", False))
        Assert.Equal(0.0, wVal("null", False))
        Assert.Equal(0.0, wVal(Nothing, False))
        Assert.Equal(31.0, wVal("&h1F", False))
        Assert.Equal(65535.0, wVal("&hFFFF", False))
        Assert.Equal(233.0, wVal("&h00e9", False))
        Assert.Equal(0.88, wVal("0,88", True), 6)
        Assert.Equal(20241231.0, wVal("20241231~120000", False))
        Assert.Equal(42, wIntVal("42px"))
        Assert.Equal(7, wIntVal("7.9"))
        Assert.Equal(-3, wIntVal("-3"))
        Assert.Equal(0, wIntVal(""))
        Assert.Equal(Integer.MaxValue, wIntVal("99999999999"))
    End Sub

    ''' <summary>areStringsEqual is tested against 0 ("equal") and also used as a Boolean meaning
    ''' "changed" (doReplacement). Mode 1 compares language codes without case.</summary>
    <Fact>
    Public Sub AreStringsEqualGivesZeroOnlyForEqualStrings()
        Assert.Equal(0, areStringsEqual("same entry", "same entry", 0))
        Assert.NotEqual(0, areStringsEqual("entry", "Entry", 0))
        Assert.True(CBool(areStringsEqual("before", "after", 0)))
        Assert.False(CBool(areStringsEqual("x", "x", 0)))
        Assert.Equal(0, areStringsEqual("en-US", "EN-us", 1))
        Assert.NotEqual(0, areStringsEqual("en-US", "en-GB", 1))
        Assert.Equal(0, areStringsEqual(Nothing, "", 0))
    End Sub

    ''' <summary>The anonymize job replaces each listed name where it stands as a whole word, in any
    ''' case, and leaves names inside longer words alone (instrWholeWord with its restart position).</summary>
    <Fact>
    Public Sub AnonymizeReplacesListedNamesAsWholeWordsOnly()
        Dim saveList As String = listOfAnonymous
        Try
            anonymousEmails = False
            anonymousFigures = False
            anonymousInList = True
            listOfAnonymous = "Anna Smith, Bob"
            Dim text As String = "anna smith met Bob, Bobby and bob. Bob"
            anonymize(text)
            Assert.Equal("XXX met XXX, Bobby and XXX. XXX", text)
        Finally
            anonymousInList = False
            listOfAnonymous = saveList
        End Try
    End Sub

    ''' <summary>instrWholeWord: 1-based position of a whole-word hit at or after startPos, 0 when
    ''' none; a term that starts or ends with punctuation needs no border on that side.</summary>
    <Fact>
    Public Sub InstrWholeWordSkipsHitsInsideWords()
        Dim seg As String = "The catalog lists cat food for cats: cat."
        Assert.Equal(19, instrWholeWord(1, seg, "cat", StringComparison.Ordinal))
        Assert.Equal(38, instrWholeWord(20, seg, "cat", StringComparison.Ordinal))
        Assert.Equal(0, instrWholeWord(39, seg, "cat", StringComparison.Ordinal))
        Assert.Equal(0, instrWholeWord(1, seg, "CAT", StringComparison.Ordinal))
        Assert.Equal(19, instrWholeWord(1, seg, "CAT", StringComparison.OrdinalIgnoreCase))
        Assert.Equal(1, instrWholeWord(1, "cat", "cat", StringComparison.Ordinal))
        Assert.Equal(32, instrWholeWord(1, seg, "cats:", StringComparison.Ordinal))
        Assert.Equal(0, instrWholeWord(1, seg, "", StringComparison.Ordinal))
    End Sub

    ''' <summary>A fuzzy TM target gets the document's numbers: makeSegRawNoNumbers records both sides,
    ''' substituteNumbers swaps them in the target (also when two numbers trade places, and without
    ''' touching a number that only contains the old one).</summary>
    <Fact>
    Public Sub FuzzyMatchTargetTakesTheDocumentNumbers()
        initLinguisticVariables()
        Dim saveTags = regularTags
        Try
            regularTags = blankGrid(99, 3)
            makeSegRawNoNumbers("Order 25 items by 2024.", True, 0)
            makeSegRawNoNumbers("Order 12 items by 2023.", True, 2)
            Dim target As String = "Commandez 12 articles avant 2023."
            substituteNumbers("&p", target)
            Assert.Equal("Commandez 25 articles avant 2024.", target)
            Assert.Equal(target, catProposedTarget)

            regularTags = blankGrid(99, 3)
            makeSegRawNoNumbers("Page 3 of 12", True, 0)
            makeSegRawNoNumbers("Page 12 of 3", True, 2)
            target = "Seite 12 von 3"
            substituteNumbers("&p", target)
            Assert.Equal("Seite 3 von 12", target)

            regularTags = blankGrid(99, 3)
            makeSegRawNoNumbers("10 pieces, 2 lot", True, 0)
            makeSegRawNoNumbers("10 pieces, 1 lot", True, 2)
            target = "10 pièces, 1 lot"
            substituteNumbers("&p", target)
            Assert.Equal("10 pièces, 2 lot", target)
        Finally
            regularTags = saveTags
            catProposedTarget = ""
        End Try
    End Sub

    ''' <summary>Placeables are copied as they are (numbers, tags, codes, addresses); auto-complete
    ''' (mode 0) also offers capitalized words. A header date must hold digits to be kept.</summary>
    <Fact>
    Public Sub PlaceablesAndDateFieldsAreRecognized()
        lessThan = "‹" : moreThan = "›"
        Assert.True(isPlaceable("2024", 2))
        Assert.True(isPlaceable("‹1›", 2))
        Assert.True(isPlaceable("iPhone", 2))
        Assert.True(isPlaceable("info@example.com", 2))
        Assert.True(isPlaceable("https://example.com", 2))
        Assert.False(isPlaceable("Hello", 2))
        Assert.True(isPlaceable("Hello", 0))
        Assert.False(isPlaceable("hello", 0))
        Assert.False(isPlaceable("", 0))
        Assert.True(dateHasNumbers("20241231~120000"))
        Assert.False(dateHasNumbers("John Smith Jr."))
        Assert.False(dateHasNumbers(""))
    End Sub

    ''' <summary>The index job keys each unit by 9 characters of the MD5 of its source and target, so
    ''' identical units get identical keys and any change of either side a different one.</summary>
    <Fact>
    Public Sub SegmentMD5KeysUnitsBySourceAndTarget()
        Dim saveFields() As String = tuFields
        Dim keyOf = Function(src As String, trg As String) As String
                        ' A unit as lineStatusAndSplit leaves it: source in field 4, target in 6.
                        tuFields = {"20240101~120000", "AB", "0", "en-US", src, "fr-FR", trg}
                        segmentMD5()
                        Return strBuild3.ToString
                    End Function
        Try
            Dim k1 As String = keyOf("Hello world", "Bonjour le monde")
            Assert.Equal(9, k1.Length)
            Assert.Equal(k1, keyOf("Hello world", "Bonjour le monde"))
            Assert.NotEqual(k1, keyOf("Hello world", "Salut le monde"))
            Assert.NotEqual(k1, keyOf("Hello world!", "Bonjour le monde"))
            Assert.NotEqual(keyOf("ab", "c"), keyOf("a", "bc"))
        Finally
            tuFields = saveFields
        End Try
    End Sub

End Class
