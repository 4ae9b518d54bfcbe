' Turns OpenXML paragraph and run markup held in the XLIFF text of dataBlock into HTML previews of
' the current source and target segments. collectAllStyles and compressStyle first reduce the
' document styles to compact "<styleId html="css"/>" lines, using the tag table that
' initializeOpenXmlFormats builds in prevFormats. getParagraphStyles later reads those lines back
' to build paragraph CSS and wrapper tags. XLIFF2HTML finds the segment in dataBlock, reduces it
' to w: runs, lets the run collectors add formatting, strips the remaining OpenXML tags, and
' stores the result for the WYSIWYG browsers or for a preview page. Module-level state carries
' data between these calls, so the format table must exist first, and several methods build it
' lazily.
Partial Public Module MachineTranslation

    ''' <summary>
    ''' Returns the XLIFF text of the paragraph holding the current grid row's trans-unit, widened
    ''' by iNeighbors paragraphs on each side. whichSeg 0 keeps only what comes before the first
    ''' run, 1 drops targets and 2 drops sources. The result is empty when the unit is not found or
    ''' the span is too short.
    ''' </summary>
    Public Function getCurrentParagraph(ByVal iNeighbors As Integer, ByVal whichSeg As Integer) As String
        Dim j, zg, t3, t4 As Integer
        Dim t1, t2 As String
        t1 = Solnorix.DGV.Rows(fnPtr(fileChannel, 0)).Tag.ToString
        ' The trans-unit opening tag, cut before its ">", is the search key. j is its 1-based
        ' position, and a missing key gives 0, which the check below also rejects.
        t2 = grabTag(t1, "<trans-unit", zg, 1, 0)
        truncateStr(t2, ">", 0, 0)
        j = dataBlock.IndexOf(t2) + 1
        If j < 10 Then Return ""
        t3 = j
        ' Each pass moves j back to the previous "<w:p" start and t3 forward to the next "</w:p>",
        ' adding one paragraph on each side. With iNeighbors 0 the loop does not run, t3 stays
        ' equal to j, and the length check below returns "".
        For t4 = 1 To 1 + iNeighbors - 1
            If j > 10 Then
                ' The search starts four characters before j, so a paragraph start found at j in
                ' an earlier pass is passed over.
                zg = instrRevTag(dataBlock, "<w:p", j - 4)
                If zg > 0 Then j = zg
            End If
            If t3 > 10 Then
                ' The 0-based start t3+3 is the 1-based position t3+4, which lies past a "</w:p>"
                ' found at t3, so each pass reaches a new closing tag.
                zg = dataBlock.IndexOf("</w:p>", t3 + 4 - 1) + 1
                If zg > 0 Then t3 = zg
            End If
        Next
        ' A span under eight characters cannot hold a paragraph. Display suspension is lifted here
        ' because no text will be shown.
        If t3 < j + 8 Then
            suspendDisplay = False
            Return ""
        End If
        ' The extra 6 covers the "</w:p>" that starts at t3. For example, j=100 and t3=500 give
        ' length 406, ending on that tag's ">".
        t2 = wMid(dataBlock, j, t3 - j + 6)
        If whichSeg = 0 Then
            zg = instrTag(1, t2, "<w:r", 0, False)
            If zg > 0 Then t2 = wMid(t2, 1, zg - 1)
        End If
        If whichSeg = 1 Then removeSourcesOrTargetsFromXLF(t2, "<target")
        If whichSeg = 2 Then removeSourcesOrTargetsFromXLF(t2, "<source")
        Return t2
    End Function

    ''' <summary>
    ''' Blanks every theTag element (for example "&lt;target" through "&lt;/target&gt;") in thatPar,
    ''' then removes the blanks in a single pass at the end.
    ''' </summary>
    Public Sub removeSourcesOrTargetsFromXLF(ByRef thatPar As String, ByVal theTag As String)
        Dim t1, t2 As Integer
        t1 = instrTag(1, thatPar, theTag, 1, False)
        Do While t1 > 0
            ' The closing tag name is built by dropping the "<", so "<target" becomes "</target>".
            ' The search runs from the start of the text, which works because closing tags already
            ' handled are overwritten and no longer match.
            t2 = thatPar.IndexOf("</" & wMid(theTag, 2, -1) & ">") + 1
            If t2 > t1 Then
                ' The 9 extra characters are the length of "</target>" and "</source>", so the
                ' span ends on the closing ">". Filling it with the same number of w06 characters
                ' leaves all later positions unchanged while the loop keeps searching.
                writeToString(thatPar, t1, t2 - t1 + 9, w06.PadRight(t2 - t1 + 9, CType(w06, Char)))
            End If
            t1 = instrTag(t1 + 2, thatPar, theTag, 1, False)
        Loop
        If thatPar.IndexOf(w06) > -1 Then thatPar = wReplace(thatPar, w06, "", 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Replaces catDocumentStyles with compact entries for only those styles that thisContent
    ''' references through w:pStyle or w:rStyle. Each style is added once, in order of first use.
    ''' After this call, catDocumentStyles holds the compressStyle form, which getParagraphStyles
    ''' expects.
    ''' </summary>
    Public Sub collectAllStyles(ByVal thisContent As String)
        Dim startPos, totAttributes, partlyDone As Integer
        Dim thisAttr, thisStyleName, allStyles As String
        Dim j, j2 As Integer
        allStyles = ""
        ' Pass 0 collects paragraph style references and pass 1 collects run style references.
        ' Each pass scans the content from its start.
        For totAttributes = 0 To 1
            partlyDone = 0
            Do
                If totAttributes = 0 Then
                    partlyDone = thisContent.IndexOf("<w:pStyle ", partlyDone + 3 - 1) + 1
                Else
                    partlyDone = thisContent.IndexOf("<w:rStyle ", partlyDone + 3 - 1) + 1
                End If
                If partlyDone = 0 Then Exit Do
                ' The value starts 8 characters after startPos, the length of ' w:val="'. The
                ' slice starts one character earlier and ends on the closing quote at j, so it
                ' keeps both quotes. Example: startPos=10 and value Heading1 give j=26 and a
                ' 10-character quoted id.
                startPos = thisContent.IndexOf(" w:val=""", partlyDone - 1) + 1
                j = thisContent.IndexOf("""", startPos + 8 - 1) + 1
                If j > startPos + 3 And startPos > 0 Then
                    thisAttr = wMid(thisContent, startPos + 7, j - startPos - 6)
                    If j - startPos + 3 > 3 Then
                        ' The id is matched with its quotes, so a shorter id such as "Heading1"
                        ' cannot match inside "Heading10".
                        j = catDocumentStyles.IndexOf(" w:styleId=" & thisAttr) + 1
                        If j > 0 Then
                            j = catDocumentStyles.LastIndexOf("<w:style", j - 1) + 1
                            ' The whole w:style element is taken from its opening through the 10
                            ' characters of "</w:style>".
                            j2 = catDocumentStyles.IndexOf("</w:style>", j - 1) + 1
                            If j2 > j Then
                                thisAttr = wMid(catDocumentStyles, j, j2 - j + 10)
                                thisStyleName = grabTagIfHasAttribute(thisAttr, "<w:style", " w:styleId=", True, 1)
                                ' allStyles already holds compressed entries of the form "<styleId
                                ' html=...", so this test skips styles that are already present.
                                If allStyles.IndexOf("<" & thisStyleName & " ") = -1 Then
                                    compressStyle(thisAttr)
                                    allStyles = allStyles & thisAttr & w1310
                                End If
                            End If
                        End If
                    End If
                Else
                    Exit Do
                End If
            Loop
        Next
        catDocumentStyles = allStyles
    End Sub

    ''' <summary>
    ''' Rewrites one w:style element in place as a single line "&lt;styleId html="css"/&gt;"
    ''' followed by w1310. Tags not in the format table are dropped, attributes the table does not
    ''' allow are removed, and the remaining tags are turned into CSS.
    ''' </summary>
    Public Sub compressStyle(ByRef thisStyle As String)
        ' In VB, a Nothing string compares equal to "", so an unfilled table also triggers
        ' initialization here.
        If prevFormats(0, 0) = "" Then initializeOpenXmlFormats()
        Dim startPos, zg, zgz, i, thisAttribute As Integer
        Dim thisOpenXmlTag, thisAttributeTotal As String
        ' The search starts at index 3, which skips the "<" of the opening w:style tag. The check
        ' below stops before the last tag, so the closing "</w:style>" is never rewritten.
        startPos = thisStyle.IndexOf("<", 3) + 1
        Do While startPos > 0
            If thisStyle.IndexOf("<", startPos + 4 - 1) + 1 = 0 Then Exit Do
            zg = thisStyle.IndexOf(" ", startPos - 1) + 1
            zgz = thisStyle.IndexOf(">", startPos - 1) + 1
            ' The tag name ends at the first space or ">", whichever comes first. "<w:sz
            ' w:val=..." gives "<w:sz " and "<w:b/>" gives "<w:b/>", which matches how the table
            ' entries are spelled.
            If zgz > 0 And zgz < zg Or zg = 0 Then zg = zgz
            If zg > startPos + 1 And zgz > startPos + 2 Then
                ' The two digits before a match in allOpenXmlFormatsList give the table row.
                ' Example: in ",00<w:b/>,01<w:i/>," the entry "<w:i/>" is found at 13, and the two
                ' characters starting at 11 read "01".
                thisAttribute = allOpenXmlFormatsList.IndexOf(wMid(thisStyle, startPos, zg - startPos + 1)) + 1
                If thisAttribute = 0 Then ' remove the entry if it is not recognized 
                    writeToString(thisStyle, startPos, zgz - startPos + 1, w06.PadRight(zgz - startPos + 1, CType(w06, Char)))
                Else ' remove the unnecessary attributes and export the compressed tag 
                    thisOpenXmlTag = wMid(thisStyle, startPos, zgz - startPos + 1)
                    ' wReplace changes every copy of this exact tag text in the style, not only
                    ' the copy at startPos.
                    thisStyle = wReplace(thisStyle, thisOpenXmlTag, compressAttribute(thisOpenXmlTag, wIntVal(wMid(allOpenXmlFormatsList, thisAttribute - 2, 2))), 0, 0, 0)
                End If
            End If
            startPos = thisStyle.IndexOf("<", startPos + 4 - 1) + 1
        Loop
        ' This also removes the w06 blanks that compressAttribute left inside the kept tags.
        thisStyle = wReplace(thisStyle, w06, "", 0, 0, 0)
        thisAttributeTotal = ""
        ' The table is scanned until its first empty entry. For each tag present,
        ' processComplexTagsInRun receives thisAttributeTotal, and the font checks below then test
        ' that string for CSS property names.
        For i = 0 To 249
            If prevFormats(i, 0) Is Nothing Then prevFormats(i, 0) = ""
            If prevFormats(i, 0).Length < 2 Then Exit For
            If thisStyle.IndexOf(prevFormats(i, 0)) > -1 Then processComplexTagsInRun(thisStyle, i, thisAttributeTotal)
        Next i
        ' A style with w:rFonts but no collected font-family takes the family from docCSS, with
        ' the font-size declaration of docCSS removed.
        If thisStyle.IndexOf("w:rFonts") > -1 Then ' add font-family if not already added 
            If thisAttributeTotal.IndexOf("font-family") = -1 Then
                thisOpenXmlTag = docCSS
                DeleteBetween(thisOpenXmlTag, "font-size", ";", 0, 0)
                thisAttributeTotal = thisAttributeTotal & " " & thisOpenXmlTag
                If thisAttributeTotal.IndexOf("font-size") = -1 Then ' if no font size specified, adds it. 
                    thisOpenXmlTag = grabTagIfHasAttribute(thisStyle, "<w:sz", " w:val=""", True, 1)
                    ' The w:sz value is scaled by 0.88. For example, 24 gives CInt(21.12)=21. A
                    ' result below 5 is replaced by 19.
                    i = CInt(0.88 * wVal(thisOpenXmlTag, False))
                    If i < 5 Then i = 19
                    thisAttributeTotal = thisAttributeTotal & " font-size: " & i & "; "
                End If
            End If
        End If
        thisOpenXmlTag = grabTagIfHasAttribute(thisStyle, "<w:style", "w:styleId=", True, 1)
        ' The style id becomes the tag name, which is the key collectAllStyles and
        ' getParagraphStyles search for.
        thisStyle = "<" & thisOpenXmlTag & " html=""" & thisAttributeTotal & """/>" & w1310
    End Sub

    ''' <summary>
    ''' Returns theAttribute with every attribute whose name is not in prevFormats(i, 1) overwritten
    ''' by w06 characters. The caller removes those characters afterwards.
    ''' </summary>
    Public Function compressAttribute(ByVal theAttribute As String, i As Integer) As String
        Dim zg, zgz, zgt As Integer
        Dim thisAttribute As String
        zg = 0
        Do
            zg = theAttribute.IndexOf(" ", zg) + 1
            If zg > 0 Then
                zgz = theAttribute.IndexOf(""" ", zg + 3 - 1) + 1
                zgt = theAttribute.IndexOf(">", zg + 3 - 1) + 1
                ' An attribute ends just before the next '" ' or, when ">" comes first, just
                ' before the ">". This way the last attribute of "<w:sz w:val="24"/>" stops before
                ' "/>".
                If zgt > 0 And zgt < zgz Or zgz = 0 Then zgz = zgt - 1
                If zgz > zg Then
                    thisAttribute = wMid(theAttribute, zg + 1, zgz - zg - 1)
                    zgt = thisAttribute.IndexOf("=") + 1
                    If zgt > 0 Then thisAttribute = wMid(thisAttribute, 1, zgt - 1)
                    ' The test is a substring search in the allowed name. For the rFonts row,
                    ' "w:ascii" is blanked and "w:hAnsi" is kept.
                    If prevFormats(i, 1).IndexOf(thisAttribute) + 1 = 0 Then ' attribute is not recognized 
                        writeToString(theAttribute, zg, zgz - zg + 1, w06.PadRight(zgz - zg + 1, CType(w06, Char)))
                    End If
                    zg = zgz - 1
                Else
                    zg = zg + 2
                End If
            Else
                Exit Do
            End If
        Loop
        Return theAttribute
    End Function

    ''' <summary>
    ''' Appends each "name:value" of theNewStyle whose name does not yet appear in theStyle, so
    ''' existing values win. Example: "color:red; " with "color:blue;font-size:21" gives "color:red;
    ''' font-size:21; ".
    ''' </summary>
    Public Sub addStyleIfNeeded(ByRef theStyle As String, ByVal theNewStyle As String)
        Dim i, zg, t3 As Integer
        zh = theNewStyle.Split(";"c)
        For zg = 0 To zh.Length - 1
            t3 = zh(zg).IndexOf(":") + 1
            If t3 > 0 Then
                If theStyle.IndexOf(wMid(zh(zg), 1, t3 - 1)) + 1 = 0 Then
                    theStyle = theStyle & zh(zg) & "; "
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the paragraph's CSS in paragraphStyle and its wrapper tags in paraOpeningTags and
    ''' paraClosingTags from the paragraph properties in thisContent. Callers clear paragraphStyle
    ''' first, because this method only adds to it.
    ''' </summary>
    Public Sub getParagraphStyles(ByVal thisContent As String)
        Dim zg, i, j As Integer
        Dim t1, t2, t3 As String
        t2 = ""
        t3 = ""
        paragraphStyleList = ""
        t1 = grabTagIfHasAttribute(thisContent, "<w:pStyle", " w:val=""", True, 1)
        If t1.Length = 0 Then t1 = grabTagIfHasAttribute(thisContent, "<w:rStyle", " w:val=""", True, 1)
        If t1.Length > 0 Then ' found paragraph style 
            t2 = ""
            ' This looks up the compact "<styleId html="..."/>" line that collectAllStyles stored.
            zg = catDocumentStyles.IndexOf("<" & t1 & " ") + 1
            If zg > 0 Then
                zg = catDocumentStyles.IndexOf(" html=", zg - 1) + 1
                If zg > 0 Then
                    ' Adding 7 skips the characters of ' html="', so zg lands on the first CSS
                    ' character.
                    zg = zg + 7
                    i = catDocumentStyles.IndexOf(w34, zg) + 1
                    If i > zg Then t2 = wMid(catDocumentStyles, zg, i - zg)
                End If
            End If
            If t2.Length > 0 Then addStyleIfNeeded(paragraphStyle, t2)
        End If
        ' Table rows up to endOfHTMLtags map to HTML tags such as <b>. Here they are appended
        ' without checking for duplicates, unlike in collectTagsParagraph.
        For zg = 0 To endOfHTMLtags
            If thisContent.IndexOf(prevFormats(zg, 0), StringComparison.OrdinalIgnoreCase) > -1 Then
                paraOpeningTags = paraOpeningTags & prevFormats(zg, 1)
                paraClosingTags = paraClosingTags & prevFormats(zg, 2)
            End If
        Next
        For zg = endOfHTMLtags + 1 To 20
            If prevFormats(zg, 0) Is Nothing Then Exit For
            If prevFormats(zg, 0).Length > 2 Then
                i = thisContent.IndexOf(prevFormats(zg, 0)) + 1
                If i > 0 Then j = thisContent.IndexOf(">", i - 1) + 1
                If i > 0 And j > 0 Then
                    ' Self-closing rows such as "<w:strike/>" add HTML tags. Setting i to 0 keeps
                    ' them from also being treated as CSS.
                    If prevFormats(zg, 0).IndexOf("/>") > -1 Then ' if tag is single, add it to all paragraph 
                        paraOpeningTags = paraOpeningTags & prevFormats(zg, 1)
                        paraClosingTags = paraClosingTags & prevFormats(zg, 2)
                        i = 0
                    End If
                    If i > 0 Then processComplexTagsInRun(wMid(thisContent, i, j - i + 1), zg, paragraphStyle)
                End If
            Else
                Exit For
            End If
        Next
        ' When the paragraph has run properties, collectTagsParagraph collects their CSS into a
        ' cleared paragraphStyle. Any property that also exists in the saved style t3 then gets
        ' its value in t3 replaced.
        t1 = grabPairedTag(thisContent, "<w:rPr", 0, 1, False)
        If t1.Length > 0 Then
            t3 = paragraphStyle
            paragraphStyle = ""
            t2 = thisContent
            collectTagsParagraph(t2, t1)
            If paragraphStyle.Length > 0 Then
                zh = paragraphStyle.Split(";"c)
                For zg = 0 To zh.Length - 1
                    ' Appending ":" ensures the split always has an element 1. For example, "bold"
                    ' gives "bold" and an empty value, and the length test then skips it.
                    AppState.zg = (zh(zg) & ":").Split(":"c)
                    If AppState.zg(0).Trim.Length > 2 And AppState.zg(1).Trim.Length > 2 Then
                        i = findCssProperty(t3, AppState.zg(0).Trim)
                        If i > 0 Then
                            j = t3.IndexOf(";", i - 1) + 1
                            ' The declaration is replaced from the property name up to, but not
                            ' including, its ";".
                            t3 = wMid(t3, 1, i - 1) & AppState.zg(0) & ":" & AppState.zg(1) & wMid(t3, j, -1)
                        End If
                    End If
                Next
            End If
            ' The run-level declarations are placed before the updated paragraph style.
            paragraphStyle = paragraphStyle & t3
        End If
    End Sub

    ''' <summary>
    ''' Returns the 1-based position of theName as a whole property name, ignoring case, or 0 when
    ''' not found. Matches preceded by a letter, digit or "-" are skipped. Example: "color" in
    ''' "background-color:red; color:blue" gives 23.
    ''' </summary>
    Private Function findCssProperty(ByVal theStyle As String, ByVal theName As String) As Integer
        Dim p As Integer = theStyle.IndexOf(theName, StringComparison.OrdinalIgnoreCase)
        Do While p > 0
            Dim c As Char = theStyle(p - 1)
            If Not (Char.IsLetterOrDigit(c) OrElse c = "-"c) Then Exit Do
            p = theStyle.IndexOf(theName, p + 1, StringComparison.OrdinalIgnoreCase)
        Loop
        Return p + 1
    End Function

    Public Sub initializeOpenXmlFormats()
        ' this sub collects translation-relevant openXML formatting tags into array prevFormats()
        Dim ik As Integer = 0
        ' Each row holds the OpenXML tag text to match in column 0. Simple rows hold the HTML
        ' opening and closing tags in columns 1 and 2. Other rows hold the single attribute to
        ' keep in column 1 and the CSS property it feeds in column 2.
        prevFormats(0, 0) = "<w:b/>"
        prevFormats(0, 1) = "<b>"
        prevFormats(0, 2) = "</b>"
        ik = ik + 1
        prevFormats(ik, 0) = "<w:i/>"
        prevFormats(ik, 1) = "<i>"
        prevFormats(ik, 2) = "</i>"
        ik = ik + 1
        ' endOfHTMLtags is 1, the last simple row (bold and italic). The loops in
        ' getParagraphStyles and collectTagsParagraph split the table at this row.
        endOfHTMLtags = ik - 1
        prevFormats(ik, 0) = "<w:u " ' underline 
        prevFormats(ik, 1) = "w:val"
        prevFormats(ik, 2) = "text-decoration:"
        ik = ik + 1
        prevFormats(ik, 0) = "<w:highlight "
        prevFormats(ik, 1) = "w:val"
        prevFormats(ik, 2) = "background-color:"
        ik = ik + 1
        prevFormats(ik, 0) = "<w:color " ' foreground color 
        prevFormats(ik, 1) = "w:val"
        prevFormats(ik, 2) = "color:"
        ik = ik + 1
        prevFormats(ik, 0) = "<w:rFonts " ' the font-family in the font attribute of the CSS 
        prevFormats(ik, 1) = "w:hAnsi"
        prevFormats(ik, 2) = "font-family:"
        ik = ik + 1
        prevFormats(ik, 0) = "<w:sz " ' font size 
        prevFormats(ik, 1) = "w:val"
        prevFormats(ik, 2) = "font-size:"
        ik = ik + 1
        prevFormats(ik, 0) = "<w:jc " ' justification 
        prevFormats(ik, 1) = "w:val"
        prevFormats(ik, 2) = "text-align:"
        ik = ik + 1
        prevFormats(ik, 0) = "<w:vertAlign " ' vertical alignment = superscript or subscript 
        prevFormats(ik, 1) = "w:val"
        prevFormats(ik, 2) = "vertical-align:"
        ik = ik + 1 ' shading 
        prevFormats(ik, 0) = "<w:shd "
        prevFormats(ik, 1) = "w:fill"
        prevFormats(ik, 2) = "background-color:"
        ik = ik + 1 ' strikethrough 
        ' The strike rows hold HTML tags like the simple rows, but they sit after endOfHTMLtags.
        ' The later loops recognize them by the "/>" in the tag text.
        prevFormats(ik, 0) = "<w:strike/>"
        prevFormats(ik, 1) = "<del>"
        prevFormats(ik, 2) = "</del>"
        ik = ik + 1
        prevFormats(ik, 0) = "<w:dstrike/>"
        prevFormats(ik, 1) = "<del>"
        prevFormats(ik, 2) = "</del>"
        ik = ik + 1
        ' The list looks like ",00<w:b/>,01<w:i/>,02<w:u ,...". compressStyle reads a row number
        ' from the two digits before a matched tag.
        allOpenXmlFormatsList = ","
        For ik = 0 To 256
            If prevFormats(ik, 0) Is Nothing Then Exit For
            If prevFormats(ik, 0).Length < 2 Then Exit For
            allOpenXmlFormatsList = allOpenXmlFormatsList & CStr(ik).PadLeft(2, "0"c) & prevFormats(ik, 0) & ","
        Next
    End Sub

    ''' <summary>
    ''' Switches into inline WYSIWYG preview. It renders both segments into the WebSrcWYSIWYG and
    ''' WebTrgWYSIWYG browsers, hides DataGridView2 while they are shown, and moves focus to the
    ''' target preview.
    ''' </summary>
    Public Sub showPreviewInSegment()
        isWYSIWYG = True
        targetSegmentInnerHTML = Solnorix.WebBrowserTarget.Document.GetElementById("segment").InnerHtml
        If targetSegmentInnerHTML Is Nothing Then targetSegmentInnerHTML = ""
        ' checkTags runs only when the source holds tag buttons, the target holds none, and the
        ' target is not empty.
        If sourceSegmentInnerHTML.IndexOf("<button", StringComparison.OrdinalIgnoreCase) > -1 And _
        targetSegmentInnerHTML.IndexOf("<button", StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
            If targetSegmentInnerHTML.Length > 0 Then
                checkTags()
            End If
        End If
        ' The source preview is rebuilt only when it is missing. Because isWYSIWYG is already
        ' True, XLIFF2HTML returns before it touches previewHTML.
        If srcSegmentWYSIWYG.Length < 2 Then
            previewHTML = ""
            XLIFF2HTML(0, sourceSegmentInnerHTML)
        End If
        XLIFF2HTML(1, targetSegmentInnerHTML)
        ' Tag "X" records that the grid was visible, so that unShowPreviewInSegment can show it
        ' again.
        If Solnorix.DataGridView2.Visible Then
            Solnorix.DataGridView2.Tag = "X"
            Solnorix.makeGridView2Visible(False, False)
        Else
            Solnorix.DataGridView2.Tag = ""
        End If
        writeElementInnerHTML(Solnorix.WebSrcWYSIWYG, srcSegmentWYSIWYG)
        writeElementInnerHTML(Solnorix.WebTrgWYSIWYG, trgSegmentWYSIWYG)
        Solnorix.WebSrcWYSIWYG.Visible = True
        Solnorix.WebSrcWYSIWYG.BringToFront()
        Solnorix.WebTrgWYSIWYG.Visible = True
        Solnorix.WebTrgWYSIWYG.BringToFront()
        whichBrowser = "WebTrgWYSIWYG"
        currentFormFocus = "WebTrgWYSIWYG"
        needsFocusToTarget = False
        Solnorix.setActiveControl(True)
        Solnorix.myInvokeScript("sFocus2", False, "")
    End Sub

    ''' <summary>
    ''' Leaves WYSIWYG preview and restores the grid and focus. Apart from clearing isWYSIWYG, it
    ''' does nothing unless the preview browsers are visible.
    ''' </summary>
    Public Sub unShowPreviewInSegment()
        isWYSIWYG = False
        If Solnorix.WebSrcWYSIWYG.Visible Then
            Solnorix.WebSrcWYSIWYG.Visible = False
            Solnorix.WebTrgWYSIWYG.Visible = False
            If Solnorix.DataGridView2.Tag.ToString = "X" Then
                Solnorix.makeGridView2Visible(True, False)
                Solnorix.DataGridView2.Tag = ""
            End If
            whichBrowser = "Target"
            currentFormFocus = "Solnorix"
            Solnorix.setActiveControl(True)
            needsFocusToTarget = True
        End If
    End Sub

    ''' <summary>
    ''' Replaces the inner HTML of the element with id "segment". Nothing is written while no
    ''' document is loaded. Any error, such as a missing element, is caught, and a message appears
    ''' only when isDebugger is set.
    ''' </summary>
    Public Sub writeElementInnerHTML(ByVal theBrowser As System.Windows.Forms.WebBrowser, ByVal theText As String)
        Try
            If theBrowser.Document Is Nothing Then Return
            theBrowser.Document.GetElementById("segment").InnerHtml = theText
        Catch ex As Exception
            If isDebugger Then WfMessageBox("Error writing innerHTML", 0, "+Tools")
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Converts one segment to HTML. isSource 0 reads the source from dataBlock and also rebuilds
    ''' paragraphStyle. isSource 1 converts the edited target HTML. The result goes to
    ''' srcSegmentWYSIWYG or trgSegmentWYSIWYG, and outside WYSIWYG mode it is also placed into
    ''' previewHTML.
    ''' </summary>
    Public Sub XLIFF2HTML(ByVal isSource As Integer, ByVal thisSegment As String)
        Dim t1, t2, zg, zgz As Integer
        Dim t3, t4 As String
        Dim doInside As Boolean
        Try
            If thisSegment.Length < 1 Then
                If isSource = 0 Then
                    If isDebugger Then WfMessageBox("problem", 0, "+Tools")
                End If
                Return
            End If
            If prevFormats(0, 0) = "" Then initializeOpenXmlFormats()
            ' zg and zgz bound the unedited entry in dataBlock, with zgz just past its end.
            zg = dataBlock.IndexOf(thisEntryBeforeEdit) + 1
            zgz = zg + thisEntryBeforeEdit.Length
            t1 = zg
            If t1 = 0 Then
                If isDebugger Then WfMessageBox("problem", 0, "+Tools")
                Return
            End If
            If isSource = 0 Then
                t1 = instrRevTag(dataBlock, "<w:p", zg)
                ' The paragraph start may be raw or escaped as "&lt;w:p ". Whichever is nearer to
                ' the entry wins.
                t2 = dataBlock.LastIndexOf("&lt;w:p ", zg - 1) + 1
                If t2 > t1 Or t1 = 0 Then t1 = t2
                If t1 = 0 Then
                    If isDebugger Then WfMessageBox("problem", 0, "+Tools")
                    Return
                End If
                t3 = wMid(dataBlock, t1, zgz - t1)
                t3 = untagXLIFF_to_XML(t3, False)
                ListReplace(t3, "&nbsp;: ," & w1310 & " :," & w1310 & ":,<!--WFX:,XFW-->:,<!--WFC:,CFW-->:,<!--WFN:,NFW-->:,<!--WFP:,PFW-->:", 0)
                removeSourcesOrTargetsFromXLF(t3, "<target")
                ' Only the text before the first run, which holds the paragraph properties, is
                ' passed to getParagraphStyles.
                t2 = instrTag(1, t3, "<w:r", 1, False)
                If t2 = 0 Then
                    If isDebugger Then WfMessageBox("problem", 0, "+Tools")
                    Return
                End If
                t3 = wMid(t3, 1, t2 - 1)
                paragraphStyle = ""
                getParagraphStyles(t3)
                ReplaceIfFound(paragraphStyle, " ;", ";", 0)
            End If
            t2 = dataBlock.LastIndexOf("</w:r>", zg - 1) + 1
            t1 = dataBlock.LastIndexOf("&lt;/w:r&gt;", zg - 1) + 1
            If t1 > t2 Or t2 = 0 Then t2 = t1
            If t2 = 0 Then t2 = zg
            ' The segment text ends at the next trans-unit, or at the end of the entry when none
            ' follows.
            t2 = instrTag(zgz, dataBlock, "<trans-unit", 1, False)
            If t2 = 0 Then t2 = zgz
            If isSource = 1 Then
                t3 = untagHTMLtoXLIFF(thisSegment, 0)
            Else
                t3 = wMid(dataBlock, zg, t2 - zg)
                removeSourcesOrTargetsFromXLF(t3, "<target")
                t3 = untagHTMLtoXLIFF(t3, 0)
            End If
            t3 = untagXLIFF_to_XML(t3, False)
            removeProtections(t3)
            catTool.preserveSpacesInRuns(t3)
            ' Only the first paragraph is kept, and field instruction text is removed before the
            ' runs are read.
            truncateStr(t3, "</w:p>", 0, 0)
            If t3.IndexOf("</w:instrText>") > -1 Then
                DeleteBetween(t3, "<w:instrText", "</w:instrText>", 0, 0)
            End If
            removeTagsOtherThanW(t3)
            zg = instrTag(1, t3, "<w:r", 1, False)
            ' If the text does not start with a run, for example when it begins with plain words,
            ' it is wrapped in an opening run so that every character lies inside "<w:r>".
            If zg > 4 Or zg = 0 Then t3 = "<w:r><w:t>" & t3
            zg = t3.LastIndexOf("</w:r>") + 1
            ' When "</w:r>" ends the text, its 1-based position is length-5. For example, a length
            ' of 100 puts it at 95, so nothing is appended.
            If zg = 0 Or zg < t3.Length - 5 Then t3 = t3 & "</w:t></w:r>"
            zg = 1
            ' Each run from "<w:r" through its "</w:r>" is passed to collectTagsInRun together
            ' with the whole text t3.
            Do
                zg = instrTag(zg, t3, "<w:r", 1, False)
                If zg = 0 Then Exit Do
                zgz = t3.IndexOf("</w:r>", zg - 1) + 1
                If zgz > zg Then
                    collectTagsInRun(t3, wMid(t3, zg, zgz - zg + 6), doInside, isSource)
                Else
                    Exit Do
                End If
                zg = zg + 1
            Loop
            ' When a w06 character sits inside an open span, the span is closed before each w06
            ' and its opening tag is repeated after it.
            zg = t3.IndexOf(w06) + 1
            If zg > 0 Then
                t1 = t3.LastIndexOf("<span ", zg - 1, StringComparison.OrdinalIgnoreCase) + 1
                If t1 > 0 Then
                    t2 = t3.IndexOf("</span>", t1 - 1, StringComparison.OrdinalIgnoreCase) + 1
                    If t2 = 0 Or t2 > zg Then
                        t2 = t3.IndexOf(">", t1 - 1) + 1
                        If t2 > t1 Then
                            t4 = wMid(t3, t1, t2 - t1 + 1)
                        Else
                            t4 = ""
                        End If
                        t3 = wReplace(t3, w06, "</span>" & w06 & t4, 0, 0, 0)
                    End If
                End If
            End If
            removeOpenXmlTags(t3)
            If isSource = 0 Then
                srcSegmentWYSIWYG = t3
                ' The source preview shows a prompt instead of the segment while the target
                ' browser is hidden.
                If Not Solnorix.WebBrowserTarget.Visible Then srcSegmentWYSIWYG = "Open a segment to see the preview"
            Else
                trgSegmentWYSIWYG = t3
            End If
            ' In WYSIWYG mode, or when catShowPreviewInSegment is set, the preview page is not
            ' updated.
            If isWYSIWYG Or catShowPreviewInSegment Then Return
            If previewHTML = "" Then
                previewHTML = previewHTMLroot
                previewHTML = previewHTML & "<tr><td style=""border-spacing: 0; border-collapse: collapse; width:100%; padding: 8px,15px,0px,8px;"" id=sEgTaRgET>&nbsp;</td></tr></table></body></html>"
                If currentTheme = 1 Then
                    previewHTML = wReplace(previewHTML, " black;", " white;", 0, 0, 0)
                End If
            End If
            zg = previewHTML.IndexOf("sEgSoUrCe") + 1
            If zg > 0 And isSource = 0 Then
                t1 = previewHTML.IndexOf("</td>", zg - 1, StringComparison.OrdinalIgnoreCase) + 1
                ' The kept prefix runs through the 9 characters of the marker plus one more, the
                ' ">" closing its td tag. The old cell content up to "</td>" is then replaced by
                ' the segment.
                If t1 > zg And zg > 0 Then previewHTML = wMid(previewHTML, 1, zg + 9) & srcSegmentWYSIWYG & "<hr>" & wMid(previewHTML, t1, -1)
            End If
            zg = previewHTML.IndexOf("sEgTaRgET") + 1
            If zg > 0 And isSource = 1 Then
                t1 = previewHTML.IndexOf("</td>", zg - 1, StringComparison.OrdinalIgnoreCase) + 1
                If t1 > zg And zg > 0 Then previewHTML = wMid(previewHTML, 1, zg + 9) & trgSegmentWYSIWYG & wMid(previewHTML, t1, -1)
            End If
        Catch ex As Exception
            debugSub(ex)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Replaces every tag starting with "&lt;w:" or "&lt;/w:" by spaces, then collapses repeated
    ''' spaces. All other HTML is left as it is.
    ''' </summary>
    Public Sub removeOpenXmlTags(ByRef thisPreview As String)
        Dim zg, zgz As Integer
        zg = 1
        Do
            zg = thisPreview.IndexOf("<", zg - 1) + 1
            If zg = 0 Then Exit Do
            zgz = thisPreview.IndexOf(">", zg - 1) + 1
            If zgz <= zg Then Exit Do
            If "<w:".IndexOf(wMid(thisPreview, zg, 3)) > -1 Or "</w:".IndexOf(wMid(thisPreview, zg, 4)) > -1 Then
                writeToString(thisPreview, zg, zgz - zg + 1, w05.PadRight(zgz - zg + 1, CType(w05, Char)))
            End If
            zg = zgz
        Loop
        If thisPreview.IndexOf(w05) > -1 Then
            thisPreview = wReplace(thisPreview, w05, " ", 0, 0, 0)
            StripMultipleSpaces(thisPreview)
        End If
    End Sub

    ''' <summary>
    ''' Does the opposite of removeOpenXmlTags: tags not starting with "&lt;w:" or "&lt;/w:" become
    ''' spaces, spaces are collapsed, and the result is trimmed.
    ''' </summary>
    Public Sub removeTagsOtherThanW(ByRef thisPreview As String)
        Dim zg, zgz As Integer
        zg = 1
        Do
            zg = thisPreview.IndexOf("<", zg - 1) + 1
            If zg = 0 Then Exit Do
            zgz = thisPreview.IndexOf(">", zg - 1) + 1
            If zgz <= zg Then Exit Do
            If "<w:".IndexOf(wMid(thisPreview, zg, 3)) = -1 And "</w:".IndexOf(wMid(thisPreview, zg, 4)) = -1 Then
                writeToString(thisPreview, zg, zgz - zg + 1, w05.PadRight(zgz - zg + 1, CType(w05, Char)))
            End If
            zg = zgz
        Loop
        If thisPreview.IndexOf(w05) > -1 Then
            thisPreview = wReplace(thisPreview, w05, " ", 0, 0, 0)
            StripMultipleSpaces(thisPreview)
        End If
        thisPreview = thisPreview.Trim
    End Sub

    ''' <summary>
    ''' Wraps numbered tags 1, 2, 3 and so on, each between lessThan and moreThan, in non-editable
    ''' buttons with ids t1, t2 and so on. The scan stops at the first number that is missing or
    ''' already wrapped, so tags 1, 2 and 4 wrap only 1 and 2.
    ''' </summary>
    Public Function convertXLIFFtagsToInputs(theSeg As String) As String
        Dim t1 As String
        For zg As Integer = 1 To 99
            t1 = lessThan & zg & moreThan
            If theSeg.IndexOf(t1) > -1 And theSeg.IndexOf(t1 & "</button>", StringComparison.OrdinalIgnoreCase) + 1 = 0 Then ' add only once 
                theSeg = wReplace(theSeg, t1, "<button id=""t" & zg & """ contenteditable=""false"">" & t1 & "</button>", 0, 0, 1)
            Else
                Exit For
            End If
        Next
        Return theSeg
    End Function

    ''' <summary>
    ''' Adds the formatting of one run-properties string to the module state. Simple rows and
    ''' self-closing rows add HTML tags once each. Other rows add CSS to paragraphStyle through
    ''' processComplexTagsInRun.
    ''' </summary>
    Public Sub collectTagsParagraph(ByVal thisPreview As String, ByVal thisRun As String)
        Dim zg, t1, t2 As Integer
        For zg = 0 To endOfHTMLtags
            If thisRun.IndexOf(prevFormats(zg, 0), StringComparison.OrdinalIgnoreCase) > -1 Then
                ' Checking paraOpeningTags first keeps one tag from wrapping the paragraph twice.
                If paraOpeningTags.IndexOf(prevFormats(zg, 1)) + 1 = 0 Then ' this avoids adding the same tag more than once 
                    paraOpeningTags = paraOpeningTags & prevFormats(zg, 1)
                    paraClosingTags = paraClosingTags & prevFormats(zg, 2)
                End If
            End If
        Next
        For zg = endOfHTMLtags + 1 To 20
            If prevFormats(zg, 0) Is Nothing Then Exit For
            If prevFormats(zg, 0).Length > 2 Then
                t1 = thisRun.IndexOf(prevFormats(zg, 0)) + 1
                If t1 > 0 Then t2 = thisRun.IndexOf(">", t1 - 1) + 1
                If t1 > 0 And t2 > t1 Then
                    If prevFormats(zg, 0).IndexOf("/>") > -1 Then ' if tag is single, add it to all paragraph 
                        If paraOpeningTags.IndexOf(prevFormats(zg, 1)) + 1 = 0 Then
                            paraOpeningTags = paraOpeningTags & prevFormats(zg, 1)
                            paraClosingTags = paraClosingTags & prevFormats(zg, 2)
                        End If
                        t1 = 0
                    End If
                    If t1 > 0 Then processComplexTagsInRun(wMid(thisRun, t1, t2 - t1 + 1), zg, paragraphStyle)
                End If
            Else
                Exit For
            End If
        Next
    End Sub

End Module
