Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>Tag and markup helpers: finding XML/HTML tags, +Tools tags (‹1›), WFC tags (&amp;tA;),
''' entities, and the conversions between them.</summary>
Partial Public Module AppState

    ' ============================================================================================
    ' Finding tags. Positions are 1-based; 0 means "not found".
    ' ============================================================================================

    ''' <summary>True when the character after a match of tagName ends the tag name, so that "&lt;w:r"
    ''' finds "&lt;w:r&gt;" and "&lt;w:r w:rsidR=..." but not "&lt;w:rPr".</summary>
    Private Function stTagNameEndsAt(ByVal theText As String, ByVal afterPos As Integer, ByVal tagName As String) As Boolean
        ' Only a tag name that ends in a name character can run on into a longer name ("<w:r" into
        ' "<w:rPr"); "</w:r>", "<w:t " or a line feed match as they are.
        Dim lastChar As Char = tagName(tagName.Length - 1)
        If Not (Char.IsLetterOrDigit(lastChar) OrElse lastChar = ":"c OrElse lastChar = "-"c OrElse lastChar = "_"c) Then Return True
        If afterPos >= theText.Length Then Return True
        Dim enders As String = " >/" & ControlChars.Tab & ControlChars.Cr & ControlChars.Lf
        Return enders.IndexOf(theText(afterPos)) > -1
    End Function

    ''' <summary>1-based position of the tag tagName (e.g. "&lt;w:r", "&lt;trans-unit") in theText at or
    ''' after startPos, as a whole tag name; 0 when absent. compareMode 1 ignores case. With
    ''' returnTagEnd, the position of the "&gt;" that closes the tag is returned instead.</summary>
    Public Function instrTag(ByVal startPos As Integer, ByVal theText As String, ByVal tagName As String,
                             Optional ByVal compareMode As Integer = 1, Optional ByVal returnTagEnd As Boolean = False) As Integer
        If theText Is Nothing OrElse tagName Is Nothing OrElse tagName.Length = 0 Then Return 0
        If startPos < 1 Then startPos = 1
        Dim cmp As StringComparison = If(compareMode = 1, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        Dim pos As Integer = startPos - 1
        Do While pos <= theText.Length - tagName.Length
            Dim hit As Integer = theText.IndexOf(tagName, pos, cmp)
            If hit < 0 Then Return 0
            If stTagNameEndsAt(theText, hit + tagName.Length, tagName) Then
                If Not returnTagEnd Then Return hit + 1
                Return theText.IndexOf(">", hit, StringComparison.Ordinal) + 1
            End If
            pos = hit + 1
        Loop
        Return 0
    End Function

    ''' <summary>1-based position of the last tag tagName (as a whole tag name) that starts at or before
    ''' startPos (0 or less: anywhere in the text); 0 when absent. Case is ignored.</summary>
    Public Function instrRevTag(ByVal theText As String, ByVal tagName As String, Optional ByVal startPos As Integer = 0) As Integer
        If theText Is Nothing OrElse tagName Is Nothing OrElse tagName.Length = 0 OrElse theText.Length = 0 Then Return 0
        Dim pos As Integer
        ' LastIndexOf wants the whole match before its start index, so the index is moved to where a
        ' tag starting at startPos would end.
        If startPos < 1 Then pos = theText.Length - 1 Else pos = Math.Min(startPos - 1 + tagName.Length - 1, theText.Length - 1)
        Do While pos >= 0
            Dim hit As Integer = theText.LastIndexOf(tagName, pos, StringComparison.OrdinalIgnoreCase)
            If hit < 0 Then Return 0
            If stTagNameEndsAt(theText, hit + tagName.Length, tagName) Then Return hit + 1
            If hit = 0 Then Return 0
            pos = hit - 1 + tagName.Length - 1
        Loop
        Return 0
    End Function

    ' ============================================================================================
    ' Entries of an XML file in dataBlock (startEntryTag / endEntryTag, e.g. "<trans-unit" and
    ' "</trans-unit>", "<tu" and "</tu>"). Positions are 1-based; 0 means "not found".
    ' ============================================================================================

    ''' <summary>Position of the first entry start tag (startEntryTag, as a whole tag name: "&lt;tu"
    ''' does not find "&lt;tuv") at or after fromPos.</summary>
    Public Function posStartTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        If startEntryTag Is Nothing OrElse startEntryTag.Length = 0 Then Return 0
        Return instrTag(fromPos, theText, startEntryTag, 1, False)
    End Function

    ''' <summary>Position of the last entry start tag that starts at or before thePos; 0 when there is
    ''' none or thePos is below 1.</summary>
    Public Function posRevStartTag(ByVal theText As String, ByVal thePos As Integer) As Integer
        If startEntryTag Is Nothing OrElse startEntryTag.Length = 0 OrElse thePos < 1 Then Return 0
        Return instrRevTag(theText, startEntryTag, thePos)
    End Function

    ''' <summary>Position of the first entry end tag (endEntryTag) at or after fromPos.</summary>
    Public Function posEndTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        If endEntryTag Is Nothing OrElse endEntryTag.Length = 0 Then Return 0
        Return instrTag(fromPos, theText, endEntryTag, 1, False)
    End Function

    ''' <summary>Position of the last entry end tag that starts at or before thePos; thePos 0 (or less)
    ''' searches the whole text, so the block can be cut after its last complete entry.</summary>
    Public Function posRevEndTag(ByVal theText As String, ByVal thePos As Integer) As Integer
        If endEntryTag Is Nothing OrElse endEntryTag.Length = 0 Then Return 0
        Return instrRevTag(theText, endEntryTag, thePos)
    End Function

    ''' <summary>The whole opening tag (from "&lt;" to its "&gt;") of the first tag tagName at or after
    ''' startPos; foundPos gets its 1-based position. "" and foundPos 0 when there is none. compareMode 1
    ''' ignores case.</summary>
    Public Function grabTag(ByVal theText As String, ByVal tagName As String, ByRef foundPos As Integer,
                            Optional ByVal startPos As Integer = 1, Optional ByVal compareMode As Integer = 0) As String
        foundPos = instrTag(startPos, theText, tagName, compareMode, False)
        If foundPos = 0 Then Return ""
        Dim e As Integer = theText.IndexOf(">", foundPos - 1 + tagName.Length - 1, StringComparison.Ordinal)
        If e < 0 Then foundPos = 0 : Return ""
        Return theText.Substring(foundPos - 1, e - foundPos + 2)
    End Function

    ''' <summary>The element tagName ("&lt;a", "&lt;div", "&lt;w:rPr" ...) that opens at or after startPos,
    ''' from its opening tag to its matching closing tag (nested elements of the same name are skipped).
    ''' With innerOnly, only the content between the two tags. foundPos gets the 1-based position of
    ''' the opening tag. "" and foundPos 0 when there is no complete element. Case is ignored.</summary>
    Public Function grabPairedTag(ByVal theText As String, ByVal tagName As String, ByRef foundPos As Integer,
                                  Optional ByVal startPos As Integer = 1, Optional ByVal innerOnly As Boolean = False) As String
        foundPos = 0
        If theText Is Nothing OrElse tagName Is Nothing Then Return ""
        tagName = tagName.Trim
        If tagName.EndsWith(">", StringComparison.Ordinal) Then tagName = tagName.Substring(0, tagName.Length - 1)
        If tagName.Length < 2 Then Return ""
        Dim openPos As Integer = instrTag(startPos, theText, tagName, 1, False)
        If openPos = 0 Then Return ""
        Dim openEnd As Integer = theText.IndexOf(">", openPos - 1 + tagName.Length - 1, StringComparison.Ordinal) + 1
        If openEnd = 0 Then Return ""
        If theText(openEnd - 2) = "/"c Then
            ' A self-closing element has no content.
            foundPos = openPos
            If innerOnly Then Return ""
            Return theText.Substring(openPos - 1, openEnd - openPos + 1)
        End If
        Dim closeName As String = "</" & tagName.Substring(1)
        Dim depth As Integer = 1
        Dim scan As Integer = openEnd + 1
        Dim closePos As Integer
        Do
            closePos = instrTag(scan, theText, closeName, 1, False)
            If closePos = 0 Then Return ""
            Dim nextOpen As Integer = instrTag(scan, theText, tagName, 1, False)
            If nextOpen > 0 AndAlso nextOpen < closePos Then
                ' A nested element of the same name opens first, unless it closes itself.
                Dim nestEnd As Integer = theText.IndexOf(">", nextOpen - 1, StringComparison.Ordinal) + 1
                If nestEnd > 0 AndAlso theText(nestEnd - 2) <> "/"c Then depth += 1
                scan = If(nestEnd > 0, nestEnd + 1, nextOpen + 1)
            Else
                depth -= 1
                scan = closePos + 1
            End If
        Loop While depth > 0
        Dim closeEnd As Integer = theText.IndexOf(">", closePos - 1, StringComparison.Ordinal) + 1
        If closeEnd = 0 Then Return ""
        foundPos = openPos
        If innerOnly Then Return theText.Substring(openEnd, closePos - openEnd - 1)
        Return theText.Substring(openPos - 1, closeEnd - openPos + 1)
    End Function

    ''' <summary>The value of attribute attrName (written as in the tag, e.g. " w:val=""" or " href=")
    ''' in the first tag tagName, at or after startPos, that holds it; with returnValue False, the
    ''' whole opening tag instead. "" when no such tag has the attribute.</summary>
    Public Function grabTagIfHasAttribute(ByVal theText As String, ByVal tagName As String, ByVal attrName As String,
                                          Optional ByVal returnValue As Boolean = True, Optional ByVal startPos As Integer = 1) As String
        If theText Is Nothing OrElse attrName Is Nothing OrElse attrName.Length = 0 Then Return ""
        Dim pos As Integer
        Dim theTag As String = grabTag(theText, tagName, pos, startPos, 1)
        Do While pos > 0
            Dim a As Integer = theTag.IndexOf(attrName, StringComparison.OrdinalIgnoreCase)
            If a > -1 Then
                If Not returnValue Then Return theTag
                Return stReadAttributeValue(theTag, a + attrName.Length, attrName)
            End If
            theTag = grabTag(theText, tagName, pos, pos + 1, 1)
        Loop
        Return ""
    End Function

    ''' <summary>Reads an attribute value starting at index valuePos (0-based) of theTag, just after
    ''' attrText: between quotes, or up to a space, "/" or "&gt;" when unquoted.</summary>
    Private Function stReadAttributeValue(ByVal theTag As String, ByVal valuePos As Integer, ByVal attrText As String) As String
        Dim quote As Char = ChrW(0)
        If attrText.EndsWith("""", StringComparison.Ordinal) OrElse attrText.EndsWith("'", StringComparison.Ordinal) Then
            quote = attrText(attrText.Length - 1)
        Else
            If valuePos < theTag.Length AndAlso theTag(valuePos) = "="c Then valuePos += 1
            If valuePos < theTag.Length AndAlso (theTag(valuePos) = """"c OrElse theTag(valuePos) = "'"c) Then
                quote = theTag(valuePos)
                valuePos += 1
            End If
        End If
        If valuePos >= theTag.Length Then Return ""
        Dim e As Integer
        If quote <> ChrW(0) Then
            e = theTag.IndexOf(quote, valuePos)
        Else
            e = theTag.IndexOfAny({" "c, ">"c, ControlChars.Tab}, valuePos)
            If e > valuePos AndAlso theTag(e - 1) = "/"c AndAlso theTag(e) = ">"c Then e -= 1
        End If
        If e < 0 Then e = theTag.Length
        Return theTag.Substring(valuePos, e - valuePos)
    End Function

    ''' <summary>The content of the first element tagName whose opening tag holds attrText (e.g. the
    ''' "&lt;div" with "id=""segment"", quotes optional as the browser writes them); "" when none.</summary>
    Public Function grabInnerPairedTagWithAttribute(ByVal theText As String, ByVal tagName As String, ByVal attrText As String) As String
        If theText Is Nothing OrElse attrText Is Nothing Then Return ""
        Dim bareAttr As String = attrText.Replace("""", "").Replace("'", "")
        Dim pos As Integer
        Dim start As Integer = 1
        Do
            Dim openTag As String = grabTag(theText, tagName, pos, start, 1)
            If pos = 0 Then Return ""
            If openTag.IndexOf(attrText, StringComparison.OrdinalIgnoreCase) > -1 OrElse
               openTag.Replace("""", "").Replace("'", "").IndexOf(bareAttr, StringComparison.OrdinalIgnoreCase) > -1 Then
                Dim elementPos As Integer
                Return grabPairedTag(theText, tagName, elementPos, pos, True)
            End If
            start = pos + 1
        Loop
    End Function

    ''' <summary>The tag button of tag number tagNumber in the source HTML ("&lt;button id=""t1"" ...&gt;‹1›
    ''' &lt;/button&gt;"), whole, ready to paste into the target; the plain +Tools tag when the source has
    ''' no such button.</summary>
    Public Function getWholeTagHTML(ByVal theHTML As String, ByVal tagNumber As Integer) As String
        Dim plainTag As String = lessThan & tagNumber & moreThan
        If theHTML Is Nothing OrElse theHTML.Length = 0 Then Return plainTag
        Dim m As Match = Regex.Match(theHTML, "id=[""']?t" & tagNumber & "(?![0-9])", RegexOptions.IgnoreCase)
        Do While m.Success
            Dim b As Integer = theHTML.LastIndexOf("<button", m.Index, StringComparison.OrdinalIgnoreCase)
            If b > -1 AndAlso theHTML.IndexOf(">", b, StringComparison.Ordinal) > m.Index Then
                Dim e As Integer = theHTML.IndexOf("</button>", m.Index, StringComparison.OrdinalIgnoreCase)
                If e > -1 Then Return theHTML.Substring(b, e + 9 - b)
            End If
            m = m.NextMatch
        Loop
        Return plainTag
    End Function

    ''' <summary>The value of attribute attrName (e.g. "w:val") in the tag text theTag; "" when absent.</summary>
    Public Function getAttributeByName(ByVal theTag As String, ByVal attrName As String) As String
        If theTag Is Nothing OrElse attrName Is Nothing OrElse attrName.Length = 0 Then Return ""
        Dim m As Match = Regex.Match(theTag, "(?:^|[\s<])" & Regex.Escape(attrName) & "\s*=", RegexOptions.IgnoreCase)
        If Not m.Success Then Return ""
        Return stReadAttributeValue(theTag, m.Index + m.Length, "=")
    End Function

    ' ============================================================================================
    ' Removing tags
    ' ============================================================================================

    ''' <summary>The text without its WFC tags: "&amp;tA;" style tags (&amp;t plus one character plus ;) and
    ''' footnote tags "&amp;fA;".</summary>
    Public Function removeWFCTags(ByVal theString As String) As String
        If theString Is Nothing Then Return ""
        If theString.IndexOf("&", StringComparison.Ordinal) = -1 Then Return theString
        Return Regex.Replace(theString, "&[tf][^;\s&]{1,2};", "")
    End Function

    ''' <summary>The text without its +Tools tags (lessThan, tag number, moreThan: "‹1›", "‹12›").</summary>
    Public Function removePlusToolsTags(ByVal theString As String) As String
        If theString Is Nothing Then Return ""
        If lessThan.Length = 0 OrElse moreThan.Length = 0 OrElse theString.IndexOf(lessThan, StringComparison.Ordinal) = -1 Then Return theString
        Dim lt As String = Regex.Escape(lessThan), gt As String = Regex.Escape(moreThan)
        Return Regex.Replace(theString, lt & "[^\s" & lt.Replace("]", "\]") & gt.Replace("]", "\]") & "]{1,8}" & gt, "")
    End Function

    ''' <summary>Removes from an HTML segment every tag whose name is not in allowedTags, a
    ''' comma-delimited list with commas at both ends (",&lt;button,&lt;/button,&lt;span,"); the content
    ''' between the tags stays. hasChanged is set to True when a tag was removed (never reset).</summary>
    Public Sub removeNonPlusToolsTags(ByRef theSegment As String, ByRef hasChanged As Boolean, ByVal allowedTags As String)
        If theSegment Is Nothing OrElse theSegment.IndexOf("<", StringComparison.Ordinal) = -1 Then Exit Sub
        If allowedTags Is Nothing Then allowedTags = ""
        Dim removed As Boolean = False
        theSegment = Regex.Replace(theSegment, "<[^<>]*>",
            Function(m)
                Dim e As Integer = m.Value.IndexOfAny({" "c, ">"c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, 1)
                If e > 2 AndAlso m.Value(e - 1) = "/"c Then e -= 1
                Dim tagName As String = m.Value.Substring(0, If(e > 0, e, m.Value.Length))
                If allowedTags.IndexOf("," & tagName & ",", StringComparison.OrdinalIgnoreCase) > -1 Then Return m.Value
                removed = True
                Return ""
            End Function)
        If removed Then hasChanged = True
    End Sub

    ''' <summary>Unwraps every element tagName whose id starts with idPrefix (e.g. the glossary
    ''' highlights "&lt;span id=""wf"" ...&gt;"): the opening and closing tags go, the content stays.</summary>
    Public Sub removeTagById(ByRef theString As String, ByVal tagName As String, ByVal idPrefix As String)
        If theString Is Nothing OrElse theString.Length = 0 Then Exit Sub
        Dim pos As Integer
        Dim start As Integer = 1
        Dim guard As Integer = 0
        Do While guard < 32000
            guard += 1
            Dim openTag As String = grabTag(theString, tagName, pos, start, 1)
            If pos = 0 Then Exit Do
            Dim idValue As String = getAttributeByName(openTag, "id")
            If idValue.StartsWith(idPrefix, StringComparison.OrdinalIgnoreCase) Then
                Dim elementPos As Integer
                Dim whole As String = grabPairedTag(theString, tagName, elementPos, pos, False)
                If elementPos = pos Then
                    Dim inner As String = grabPairedTag(theString, tagName, elementPos, pos, True)
                    theString = theString.Substring(0, pos - 1) & inner & theString.Substring(pos - 1 + whole.Length)
                Else
                    ' No closing tag: only the opening tag is taken out.
                    theString = theString.Remove(pos - 1, openTag.Length)
                End If
                start = pos
            Else
                start = pos + 1
            End If
        Loop
    End Sub

    ''' <summary>Deletes the WFC-style tags of the kinds listed in tagKinds, one letter per kind: "tf"
    ''' deletes "&amp;tA;" and footnote "&amp;fA;" tags, "p=" the "&amp;pA;" number placeholders.</summary>
    Public Sub DeleteTagsFromString(ByRef theString As String, ByVal tagKinds As String)
        If theString Is Nothing OrElse tagKinds Is Nothing Then Exit Sub
        If theString.IndexOf("&", StringComparison.Ordinal) = -1 Then Exit Sub
        Dim kinds As String = New String(tagKinds.Where(Function(c) Char.IsLetter(c)).ToArray)
        If kinds.Length = 0 Then Exit Sub
        theString = Regex.Replace(theString, "&[" & Regex.Escape(kinds) & "][^;\s&]{1,2};", "")
    End Sub

    ''' <summary>Deletes from theString every character listed in theList (e.g. listOfNonLetters).</summary>
    Public Sub removeNonLiterals(ByRef theString As String, ByVal theList As String)
        If theString Is Nothing OrElse theList Is Nothing OrElse theList.Length = 0 Then Exit Sub
        Dim sb As New StringBuilder(theString.Length)
        For Each c As Char In theString
            If theList.IndexOf(c) = -1 Then sb.Append(c)
        Next
        theString = sb.ToString
    End Sub

    ''' <summary>Takes out the protection comments that the XLIFF of a document keeps around its raw
    ''' XML ("&lt;!--WFX" ... "XFW--&gt;", and the WFC/WFN/WFP kinds), raw or escaped, leaving the XML.</summary>
    Public Sub removeProtections(ByRef thePar As String)
        If thePar Is Nothing OrElse thePar.Length = 0 Then Exit Sub
        If thePar.IndexOf("FW--", StringComparison.Ordinal) = -1 AndAlso thePar.IndexOf("!--WF", StringComparison.Ordinal) = -1 Then Exit Sub
        thePar = Regex.Replace(thePar, "(<|&lt;)!--WF[A-Z]|[A-Z]FW--(>|&gt;)", "")
    End Sub

    ''' <summary>Drops from an OpenXML paragraph the attributes Word writes for its own bookkeeping
    ''' (w:rsid..., w14:paraId, w14:textId), which split identical runs apart.</summary>
    Public Sub removeRedundantAttributes(ByRef thePar As String)
        If thePar Is Nothing OrElse thePar.Length = 0 Then Exit Sub
        thePar = Regex.Replace(thePar, "\s(?:w:rsid[A-Za-z]*|w14:paraId|w14:textId)=""[^""]*""", "")
    End Sub

    ' ============================================================================================
    ' Conversions
    ' ============================================================================================

    ''' <summary>Plain text of an HTML/XML fragment: tags removed (a tag button keeps its visible text),
    ''' entities decoded (&amp;nbsp; gives w160).</summary>
    Public Function convertHTML2Text(ByVal theHTML As String) As String
        If theHTML Is Nothing Then Return ""
        Dim s As String = theHTML
        If s.IndexOf("<", StringComparison.Ordinal) > -1 Then s = Regex.Replace(s, "<[^<>]*>", "")
        If s.IndexOf("&", StringComparison.Ordinal) > -1 Then s = System.Net.WebUtility.HtmlDecode(s)
        Return s
    End Function

    ''' <summary>The target segment as the translator sees it: the tag buttons become their visible
    ''' +Tools tags, "&lt;br&gt;" becomes softBreak, other markup is dropped and entities are decoded.</summary>
    Public Function convertHtmlTagsToVisibleTags(ByVal theHTML As String) As String
        If theHTML Is Nothing Then Return ""
        Dim s As String = theHTML
        If s.IndexOf("<", StringComparison.Ordinal) > -1 Then
            s = Regex.Replace(s, "<br\s*/?>", softBreak, RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<[^<>]*>", "")
        End If
        If s.IndexOf("&", StringComparison.Ordinal) > -1 Then s = System.Net.WebUtility.HtmlDecode(s)
        Return s
    End Function

    ''' <summary>Decodes the HTML entities of theString in place ("&amp;lt;" gives "&lt;", "&amp;#233;" gives "é").</summary>
    Public Sub htmlEntitiesToText(ByRef theString As String)
        If theString Is Nothing OrElse theString.IndexOf("&", StringComparison.Ordinal) = -1 Then Exit Sub
        theString = System.Net.WebUtility.HtmlDecode(theString)
    End Sub

    ''' <summary>Makes the line breaks and tabs of a grid cell visible for editing: CR ↲, LF 🡓, vertical
    ''' tab (soft break) ⭹, tab ⭾. When the text already holds one of these arrows, numeric entities
    ''' (&amp;#13; ...) are used instead and editHadUnicodeArrows is set. True when anything changed.</summary>
    Public Function encodeUnprintables(ByRef theString As String) As Boolean
        If theString Is Nothing OrElse theString.Length = 0 Then Return False
        If theString.IndexOfAny({ControlChars.Cr, ControlChars.Lf, ChrW(11), ControlChars.Tab}) = -1 Then Return False
        If theString.IndexOf("↲", StringComparison.Ordinal) > -1 OrElse theString.IndexOf("🡓", StringComparison.Ordinal) > -1 OrElse theString.IndexOf("⭹", StringComparison.Ordinal) > -1 OrElse theString.IndexOf("⭾", StringComparison.Ordinal) > -1 Then
            editHadUnicodeArrows = True
            theString = theString.Replace(ControlChars.Cr, "&#13;").Replace(ControlChars.Lf, "&#10;").Replace(ChrW(11), "&#11;").Replace(ControlChars.Tab, "&#9;")
        Else
            theString = theString.Replace(ControlChars.Cr, "↲").Replace(ControlChars.Lf, "🡓").Replace(ChrW(11), "⭹").Replace(ControlChars.Tab, "⭾")
        End If
        Return True
    End Function

    ''' <summary>Reverses encodeUnprintables on the edited text: the arrows (or, when
    ''' editHadUnicodeArrows is set, the numeric entities) become CR, LF, vertical tab and tab again.</summary>
    Public Sub decodeUnprintables(ByRef theString As String)
        If theString Is Nothing OrElse theString.Length = 0 Then Exit Sub
        If editHadUnicodeArrows Then
            theString = theString.Replace("&#13;", ControlChars.Cr).Replace("&#10;", ControlChars.Lf).Replace("&#11;", ChrW(11)).Replace("&#9;", ControlChars.Tab)
        Else
            theString = theString.Replace("↲", ControlChars.Cr).Replace("🡓", ControlChars.Lf).Replace("⭹", ChrW(11)).Replace("⭾", ControlChars.Tab)
        End If
    End Sub

    ''' <summary>Turns the JSON escapes of markup in a JSON reply back into characters: \u003c &lt;,
    ''' \u003e &gt;, \u0026 &amp;, \u0027 ', \u0022 and \" ", \u003d =, \/ /. Other escapes (\n, \u00A0)
    ''' stay for the caller.</summary>
    Public Sub convertJsonHTML(ByRef theString As String)
        If theString Is Nothing OrElse theString.IndexOf("\", StringComparison.Ordinal) = -1 Then Exit Sub
        theString = Regex.Replace(theString, "\\u00(3c|3e|26|27|22|3d)", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)).ToString, RegexOptions.IgnoreCase)
        theString = theString.Replace("\""", """").Replace("\/", "/")
    End Sub

    ''' <summary>Text of an XML (TMX/XLIFF) segment: the inline native-code elements (bpt, ept, ph, it,
    ''' ut) go with their content, the other inline tags (g, x, bx, ex, mrk, hi, sub) go and leave their
    ''' content; with decodeEntities, the XML entities then become characters.</summary>
    Public Sub convertXml2Text(ByRef theString As String, Optional ByVal decodeEntities As Boolean = True)
        If theString Is Nothing OrElse theString.Length = 0 Then Exit Sub
        If theString.IndexOf("<", StringComparison.Ordinal) > -1 Then
            theString = Regex.Replace(theString, "<(bpt|ept|ph|it|ut)\b[^>]*?/>", "", RegexOptions.IgnoreCase)
            theString = Regex.Replace(theString, "<(bpt|ept|ph|it|ut)\b[^>]*>.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            theString = Regex.Replace(theString, "</?(g|x|bx|ex|mrk|hi|sub)\b[^>]*>", "", RegexOptions.IgnoreCase)
        End If
        If decodeEntities AndAlso theString.IndexOf("&", StringComparison.Ordinal) > -1 Then
            theString = Regex.Replace(theString, "&#x([0-9a-fA-F]{1,6});", Function(m) Char.ConvertFromUtf32(CInt(Math.Min(Convert.ToInt32(m.Groups(1).Value, 16), &H10FFFF))))
            theString = Regex.Replace(theString, "&#([0-9]{1,7});", Function(m) Char.ConvertFromUtf32(CInt(Math.Min(CLng(m.Groups(1).Value), &H10FFFF))))
            theString = theString.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", """").Replace("&apos;", "'").Replace("&amp;", "&")
        End If
    End Sub

    ''' <summary>Lookup form of a segment: every kind of white space inside (tabs, line breaks, no-break
    ''' and thin spaces) becomes a plain space, zero-width characters go, and none is left around it.</summary>
    Public Sub noWhiteSpaceInAround(ByRef theString As String)
        If theString Is Nothing Then theString = "" : Exit Sub
        Dim sb As New StringBuilder(theString.Length)
        For Each c As Char In theString
            Select Case AscW(c)
                Case &H200B, &H200C, &H200D, &HFEFF
                    ' zero-width characters are dropped
                Case Else
                    If Char.IsWhiteSpace(c) Then sb.Append(" "c) Else sb.Append(c)
            End Select
        Next
        theString = sb.ToString.Trim
    End Sub

    ' ============================================================================================
    ' Protecting tags during a search and replace
    ' ============================================================================================

    ''' <summary>Hides the tags of a TU (XML tags and WFC tags) from a search and replace: each tag is
    ''' written between two w05 with its characters moved to the private-use area, so no search text
    ''' can match inside it. restoreTagsInString reverses it. Callers run it only on text without w05.</summary>
    Public Sub escapeTagsInString(ByRef theString As String)
        If theString Is Nothing OrElse theString.Length = 0 Then Exit Sub
        If theString.IndexOf("<", StringComparison.Ordinal) = -1 AndAlso theString.IndexOf("&", StringComparison.Ordinal) = -1 Then Exit Sub
        theString = Regex.Replace(theString, "<[^<>]*>|&[tf][^;\s&]{1,2};",
            Function(m)
                Dim sb As New StringBuilder(m.Length + 2)
                sb.Append(w05)
                For Each c As Char In m.Value
                    If AscW(c) < &H1900 Then sb.Append(ChrW(&HE000 + AscW(c))) Else sb.Append(c)
                Next
                sb.Append(w05)
                Return sb.ToString
            End Function)
    End Sub

    ''' <summary>Puts back the tags hidden by escapeTagsInString.</summary>
    Public Sub restoreTagsInString(ByRef theString As String)
        If theString Is Nothing OrElse theString.IndexOf(w05, StringComparison.Ordinal) = -1 Then Exit Sub
        Dim marker As String = Regex.Escape(w05)
        theString = Regex.Replace(theString, marker & "([^" & marker & "]*)" & marker,
            Function(m)
                Dim sb As New StringBuilder(m.Length)
                For Each c As Char In m.Groups(1).Value
                    If AscW(c) >= &HE000 AndAlso AscW(c) < &HE000 + &H1900 Then sb.Append(ChrW(AscW(c) - &HE000)) Else sb.Append(c)
                Next
                Return sb.ToString
            End Function)
    End Sub

End Module
