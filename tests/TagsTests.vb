' Tests for the tag helpers of AppState.Tags.vb: finding and grabbing tags as the OpenXML, XLIFF
' and HTML code calls them, removing tags, the conversions, and the entry positions in a block.
Public Class TagsTests

    Private Const Q As String = """"

    ''' <summary>The OpenXML job preserveSpacesInRuns gives every text run xml:space="preserve":
    ''' "&lt;w:t" must be found as a whole tag name (not "&lt;w:tab/&gt;" nor "&lt;w:tbl/&gt;"), and a
    ''' run that already has the attribute is left alone.</summary>
    <Fact>
    Public Sub PreserveSpacesInRunsMarksEveryTextRunOnce()
        Dim par As String = "<w:p><w:r><w:rPr><w:b/></w:rPr><w:tab/><w:t>Hello </w:t></w:r>" &
                            "<w:r><w:t xml:space=" & Q & "preserve" & Q & "> big</w:t></w:r>" &
                            "<w:r><w:tbl/><w:t xml:lang=" & Q & "en" & Q & ">world</w:t></w:r></w:p>"
        preserveSpacesInRuns(par)
        Dim keep As String = "xml:space=" & Q & "preserve" & Q
        Assert.Equal("<w:p><w:r><w:rPr><w:b/></w:rPr><w:tab/><w:t " & keep & ">Hello </w:t></w:r>" &
                     "<w:r><w:t " & keep & "> big</w:t></w:r>" &
                     "<w:r><w:tbl/><w:t " & keep & " xml:lang=" & Q & "en" & Q & ">world</w:t></w:r></w:p>", par)
    End Sub

    ''' <summary>instrTag and instrRevTag find a tag by its whole name ("&lt;w:r" is not "&lt;w:rPr"),
    ''' 1-based, 0 when absent; instrTag ignores case in mode 1 (the default) and can return the
    ''' position of the closing "&gt;"; instrRevTag looks at or before its start position.</summary>
    <Fact>
    Public Sub InstrTagAndInstrRevTagMatchWholeTagNames()
        Dim run As String = "<w:r><w:rPr><w:b/></w:rPr><w:t>x</w:t></w:r><W:R w:rsidR=" & Q & "1" & Q & ">"
        Dim lastRun As Integer = run.IndexOf("<W:R") + 1
        Assert.Equal(1, instrTag(1, run, "<w:r"))
        Assert.Equal(lastRun, instrTag(2, run, "<w:r"))
        Assert.Equal(0, instrTag(2, run, "<w:r", 0))
        Assert.Equal(run.IndexOf("</w:r>") + 1, instrTag(1, run, "</w:r"))
        Assert.Equal(run.Length, instrTag(2, run, "<w:r", 1, True))
        Assert.Equal(4, instrTag(1, "abc<w:r", "<w:r"))
        Assert.Equal(0, instrTag(1, run, "<w:p"))

        Assert.Equal(lastRun, instrRevTag(run, "<w:r"))
        Assert.Equal(1, instrRevTag(run, "<w:r", lastRun - 1))
        Assert.Equal(lastRun, instrRevTag(run, "<w:r", lastRun))
        Assert.Equal(run.IndexOf("</w:r>") + 1, instrRevTag(run, "</w:r>"))
        Assert.Equal(0, instrRevTag(run, "<w:p"))
    End Sub

    ''' <summary>grabTag returns the whole opening tag and puts its 1-based position in the ByRef
    ''' argument; a later start finds the next one; none gives "" and position 0.</summary>
    <Fact>
    Public Sub GrabTagReturnsTheOpeningTagAndItsPosition()
        Dim xlf As String = "<file original=" & Q & "a.docx" & Q & "><body><trans-unit id=" & Q & "1" & Q &
                            "><source>Hi</source></trans-unit><trans-unit id=" & Q & "2" & Q & ">"
        Dim u As Integer = -1
        Assert.Equal("<trans-unit id=" & Q & "1" & Q & ">", grabTag(xlf, "<trans-unit", u, 1, 0))
        Assert.Equal(xlf.IndexOf("<trans-unit") + 1, u)
        Assert.Equal("<trans-unit id=" & Q & "2" & Q & ">", grabTag(xlf, "<trans-unit", u, u + 1, 0))
        Assert.Equal(xlf.LastIndexOf("<trans-unit") + 1, u)
        Assert.Equal("", grabTag(xlf, "<target", u, 1, 0))
        Assert.Equal(0, u)
        Assert.Equal("", grabTag("<SOURCE>x", "<source", u, 1, 0))
        Assert.Equal("<SOURCE>", grabTag("<SOURCE>x", "<source", u, 1, 1))
        Assert.Equal("<source>", grabTag("<sourceX/><source>", "<source", u, 1, 0))
        Assert.Equal(11, u)
    End Sub

    ''' <summary>grabPairedTag returns a whole element up to its own closing tag (nested elements of
    ''' the same name are skipped), or its content only; the ByRef position is the opening tag's;
    ''' a self-closing element is whole by itself; an element that never closes gives "" and 0.</summary>
    <Fact>
    Public Sub GrabPairedTagHandlesNestingSelfClosingAndMissingEnds()
        Dim html As String = "<p>a <div id=" & Q & "o" & Q & ">x <div>y</div> <div/>z</div> <div>w</div></p>"
        Dim pos As Integer
        Assert.Equal("<div id=" & Q & "o" & Q & ">x <div>y</div> <div/>z</div>", grabPairedTag(html, "<div", pos, 1, False))
        Assert.Equal(6, pos)
        Assert.Equal("x <div>y</div> <div/>z", grabPairedTag(html, "<div", pos, 1, True))
        Assert.Equal("<div>y</div>", grabPairedTag(html, "<div", pos, 7, False))
        Assert.Equal(html.IndexOf("<div>y") + 1, pos)
        Assert.Equal("<a href=" & Q & "u" & Q & ">l</a>", grabPairedTag("<abbr>A</abbr> <a href=" & Q & "u" & Q & ">l</a>", "<a", pos, 1, False))
        Assert.Equal("<w:br/>", grabPairedTag("<w:r><w:br/></w:r>", "<w:br", pos, 1, False))
        Assert.Equal(6, pos)
        Assert.Equal("", grabPairedTag("<div>open <div>x</div>", "<div", pos, 1, False))
        Assert.Equal(0, pos)
    End Sub

    ''' <summary>The OpenXML job blankOutPairedTags hides the drawing position elements by writing the
    ''' blank character over each whole element: the paragraph keeps its length and its text.</summary>
    <Fact>
    Public Sub BlankOutPairedTagsBlanksWholeElementsInPlace()
        Dim posH As String = "<wp:positionH relativeFrom=" & Q & "column" & Q & "><wp:posOffset>12</wp:posOffset></wp:positionH>"
        Dim posV As String = "<wp:positionV><wp:align>top</wp:align></wp:positionV>"
        Dim par As String = "<w:r>" & posH & "<w:t>Hi</w:t>" & posV & posH & "</w:r>"
        pairedTagsArray = {"", "", ""}
        blankOutPairedTags(par, "~"c)
        Assert.Equal("<w:r>" & New String("~"c, posH.Length) & "<w:t>Hi</w:t>" & New String("~"c, posV.Length + posH.Length) & "</w:r>", par)
    End Sub

    ''' <summary>grabTagIfHasAttribute reads an attribute value from the first such tag that has it
    ''' (style ids, font sizes, link targets), or returns the whole tag; getAttributeByName reads
    ''' quoted and unquoted values by whole attribute name.</summary>
    <Fact>
    Public Sub AttributesAreReadByName()
        Dim styles As String = "<w:style w:type=" & Q & "paragraph" & Q & "><w:name w:val=" & Q & "Normal" & Q & "/></w:style>" &
                               "<w:style w:type=" & Q & "character" & Q & " w:styleId=" & Q & "Strong" & Q & ">" &
                               "<w:szCs w:val=" & Q & "28" & Q & "/><w:sz w:val=" & Q & "24" & Q & "/></w:style>"
        Assert.Equal("Strong", grabTagIfHasAttribute(styles, "<w:style", " w:styleId=", True, 1))
        Assert.Equal("24", grabTagIfHasAttribute(styles, "<w:sz", " w:val=" & Q, True, 1))
        Assert.Equal("<w:style w:type=" & Q & "character" & Q & " w:styleId=" & Q & "Strong" & Q & ">",
                     grabTagIfHasAttribute(styles, "<w:style", " w:styleId=", False, 1))
        Assert.Equal("", grabTagIfHasAttribute(styles, "<w:style", " w:default=", True, 1))
        Assert.Equal("mailto:ann@x.org", grabTagIfHasAttribute("<a href=" & Q & "mailto:ann@x.org" & Q & ">Ann</a>", "<a", " href=", True, 1))
        Assert.Equal("Calibri", grabTagIfHasAttribute("<a:minorFont><a:latin typeface=" & Q & "Calibri" & Q & " panose=" & Q & "020F" & Q & "/>", "<a:latin", " typeface=" & Q, True, 1))

        Dim span As String = "<span id=" & Q & "wf1" & Q & " class='hl' data-n=3 title=" & Q & "a b" & Q & ">"
        Assert.Equal("wf1", getAttributeByName(span, "id"))
        Assert.Equal("hl", getAttributeByName(span, "class"))
        Assert.Equal("3", getAttributeByName(span, "data-n"))
        Assert.Equal("a b", getAttributeByName(span, "title"))
        Assert.Equal("", getAttributeByName(span, "n"))
        Assert.Equal("", getAttributeByName(span, "lang"))
        Assert.Equal("FF0000", getAttributeByName("<w:color w:val=" & Q & "FF0000" & Q & " w:themeColor=" & Q & "accent1" & Q & "/>", "w:val"))
        Assert.Equal("abc", getAttributeByName("<input value=abc/>", "value"))
    End Sub

    ''' <summary>Tag removal as the scoring and word-list code use it: WFC tags (&amp;tA; and footnote
    ''' &amp;fA;) go but entities stay, DeleteTagsFromString takes only the kinds asked for, +Tools tags
    ''' "‹n›" go, and removeNonLiterals drops the punctuation of listOfNonLetters.</summary>
    <Fact>
    Public Sub TagsAndPunctuationAreRemovedByKind()
        Assert.Equal("Hello world &amp; more", removeWFCTags("&tA;Hello&tB; world&fA; &amp; more&tAB;"))
        Dim seg As String = "&pA;12&pB; &tA;items&tB; &fA;note&fB;"
        DeleteTagsFromString(seg, "p=")
        Assert.Equal("12 &tA;items&tB; &fA;note&fB;", seg)
        DeleteTagsFromString(seg, "f=")
        Assert.Equal("12 &tA;items&tB; note", seg)

        lessThan = "‹" : moreThan = "›"
        Assert.Equal("Click here now", removePlusToolsTags("‹1›Click ‹12›here‹13› now"))
        Assert.Equal("a ‹ b › c", removePlusToolsTags("a ‹ b › c"))

        initLinguisticVariables()
        Dim words As String = "l'été, (déjà) vu! 3/4 ""ok"" a–b"
        removeNonLiterals(words, listOfNonLetters)
        Assert.Equal("lété déjà vu 34 ok ab", words)
    End Sub

    ''' <summary>The target editor unwraps the glossary highlights (span ids starting with "wf") and
    ''' keeps every other span and all the text.</summary>
    <Fact>
    Public Sub RemoveTagByIdUnwrapsOnlyMatchingElements()
        Dim html As String = "<span id=" & Q & "wf1" & Q & " class=" & Q & "g" & Q & ">red</span> <span id=" & Q & "seg" & Q &
                             ">apple <span id=" & Q & "wf2" & Q & ">pie</span></span><span id=" & Q & "wf3" & Q & ">"
        removeTagById(html, "<span", "wf")
        Assert.Equal("red <span id=" & Q & "seg" & Q & ">apple pie</span>", html)
    End Sub

    ''' <summary>Entities become characters for word counts and TU parameters; WFC tags, which look
    ''' like entities, stay.</summary>
    <Fact>
    Public Sub HtmlEntitiesToTextDecodesEntitiesOnly()
        Dim s As String = "&lt;b&gt; caf&#233; &amp; &#xE9;&nbsp;x &tA;"
        htmlEntitiesToText(s)
        Assert.Equal("<b> café & é" & ChrW(160) & "x &tA;", s)
    End Sub

    ''' <summary>A grid cell is edited with its line breaks and tabs shown as arrows and turned back on
    ''' Enter; when the text already holds such an arrow, entities are used so it survives.</summary>
    <Fact>
    Public Sub UnprintablesSurviveTheEditRoundTrip()
        Dim original As String = "line1" & vbCrLf & "line2" & vbTab & "x" & ChrW(11) & "y"
        Dim cell As String = original
        editHadUnicodeArrows = False
        Assert.True(encodeUnprintables(cell))
        Assert.Equal("line1↲🡓line2⭾x⭹y", cell)
        Assert.False(editHadUnicodeArrows)
        decodeUnprintables(cell)
        Assert.Equal(original, cell)

        Dim withArrow As String = "see ↲" & vbLf & "next"
        cell = withArrow
        Assert.True(encodeUnprintables(cell))
        Assert.True(editHadUnicodeArrows)
        Assert.Equal("see ↲&#10;next", cell)
        decodeUnprintables(cell)
        Assert.Equal(withArrow, cell)
        editHadUnicodeArrows = False

        cell = "plain"
        Assert.False(encodeUnprintables(cell))
        Assert.Equal("plain", cell)
    End Sub

    ''' <summary>Search and replace hides the tags of a TU first (doReplacement): a regex replace of
    ''' "b" must not touch "&lt;b&gt;" or "&amp;tB;", and restoring gives the tags back unchanged.</summary>
    <Fact>
    Public Sub EscapedTagsAreSafeFromReplaceAndComeBack()
        Dim entry As String = "<b title=" & Q & "日本 b" & Q & ">bold</b> &tA;bib&tB; &amp; b"
        Dim escaped As String = entry
        escapeTagsInString(escaped)
        Assert.DoesNotContain("<", escaped)
        Assert.DoesNotContain("&t", escaped)
        Dim replaced As String = System.Text.RegularExpressions.Regex.Replace(escaped, "b", "B")
        restoreTagsInString(replaced)
        Assert.Equal("<b title=" & Q & "日本 b" & Q & ">Bold</b> &tA;BiB&tB; &amp; B", replaced)
        restoreTagsInString(escaped)
        Assert.Equal(entry, escaped)
    End Sub

    ''' <summary>Entry positions in a TMX block (startEntryTag "&lt;tu", endEntryTag "&lt;/tu&gt;"):
    ''' "&lt;tuv" is not an entry start, "&lt;/tuv&gt;" not an end; the block is cut after its last
    ''' complete entry as grabXMLheader does.</summary>
    <Fact>
    Public Sub EntryPositionsInATmxBlock()
        Dim block As String = "<tmx version=" & Q & "1.4" & Q & "><body>" & vbCrLf &
                              "<tu tuid=" & Q & "1" & Q & "><tuv xml:lang=" & Q & "en" & Q & "><seg>One</seg></tuv></tu>" & vbCrLf &
                              "<tu tuid=" & Q & "2" & Q & "><tuv xml:lang=" & Q & "en" & Q & "><seg>Two</seg></tuv></tu>" & vbCrLf &
                              "<tu tuid=" & Q & "3" & Q & "><tuv"
        Dim p1 As Integer = block.IndexOf("<tu tuid=" & Q & "1") + 1
        Dim p2 As Integer = block.IndexOf("<tu tuid=" & Q & "2") + 1
        Dim p3 As Integer = block.IndexOf("<tu tuid=" & Q & "3") + 1
        Dim e1 As Integer = block.IndexOf("</tu>") + 1
        Dim e2 As Integer = block.LastIndexOf("</tu>") + 1
        Dim saveStart As String = startEntryTag, saveEnd As String = endEntryTag
        Try
            startEntryTag = "<tu" : endEntryTag = "</tu>"
            Assert.Equal(p1, posStartTag(block, 1))
            Assert.Equal(p2, posStartTag(block, p1 + 6))
            Assert.Equal(e1, posEndTag(block, p1))
            Assert.Equal(e2, posEndTag(block, p2))
            Assert.Equal(p2, posRevStartTag(block, p2))
            Assert.Equal(p1, posRevStartTag(block, p2 - 1))
            Assert.Equal(p3, posRevStartTag(block, block.Length))
            Assert.Equal(0, posRevStartTag(block, p1 - 1))
            Assert.Equal(0, posRevStartTag(block, 0))
            Assert.Equal(e2, posRevEndTag(block, 0))
            Assert.Equal(e1, posRevEndTag(block, e2 - 1))
            Assert.EndsWith("<seg>Two</seg></tuv></tu>", wMid(block, 1, posRevEndTag(block, 0) + endEntryTag.Length - 1))
        Finally
            startEntryTag = saveStart : endEntryTag = saveEnd
        End Try
    End Sub

    ''' <summary>In a tab-delimited TXT block both entry tags are the line feed: each position is that
    ''' of a line feed, so an entry runs from the character after one line feed to the next.</summary>
    <Fact>
    Public Sub EntryPositionsInATxtBlock()
        Dim header As String = "%20240101~120000" & vbTab & "%User" & vbTab & "%en-US" & vbCrLf
        Dim line1 As String = "20240101~120000" & vbTab & "AB" & vbTab & "0" & vbTab & "en-US" & vbTab & "One" & vbTab & "fr-FR" & vbTab & "Un" & vbCrLf
        Dim line2 As String = "20240102~120000" & vbTab & "AB" & vbTab & "0" & vbTab & "en-US" & vbTab & "Two <b>" & vbTab & "fr-FR" & vbTab & "Deux" & vbCrLf
        Dim block As String = header & line1 & line2 & "2024010"
        Dim lf1 As Integer = header.Length
        Dim lf2 As Integer = lf1 + line1.Length
        Dim lf3 As Integer = lf2 + line2.Length
        Dim saveStart As String = startEntryTag, saveEnd As String = endEntryTag
        Try
            startEntryTag = vbLf : endEntryTag = vbLf
            Assert.Equal(lf1, posStartTag(block, 1))
            Assert.Equal(lf2, posStartTag(block, lf1 + 1))
            Assert.Equal(lf2, posEndTag(block, lf1 + 1))
            Assert.Equal(line1, wMid(block, lf1 + 1, posEndTag(block, lf1 + 1) - lf1))
            Assert.Equal(lf2, posRevStartTag(block, lf2))
            Assert.Equal(lf1, posRevStartTag(block, lf2 - 1))
            Assert.Equal(0, posRevStartTag(block, lf1 - 1))
            Assert.Equal(lf3, posRevEndTag(block, 0))
            Assert.Equal(lf2, posRevEndTag(block, lf3 - 1))
            Assert.Equal(0, posStartTag(block, lf3 + 1))
        Finally
            startEntryTag = saveStart : endEntryTag = saveEnd
        End Try
    End Sub

End Class
