' Pumps Windows messages for a timed wait while freezing a set of shared busy flags, and builds an
' HTML preview of the open segment from the Word paragraph XML held in dataBlock. Style handling
' runs in two phases: collectAllStyles reduces catDocumentStyles to the referenced styles, each
' rewritten by compressStyle into a "<id html=...>" line, and getParagraphStyles later reads that
' html attribute back. The prevFormats table and allOpenXmlFormatsList come from
' initializeOpenXmlFormats, which compressStyle and XLIFF2HTML call lazily when prevFormats(0, 0)
' is empty. showPreviewInSegment runs XLIFF2HTML for source and target and writes the results into
' the two preview browsers, and unShowPreviewInSegment hides them again.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Threading
Imports System.Net.Http
Imports System.IO.Compression
Imports System.Security.Cryptography

Partial Public Module MachineTranslation

    Public Sub waitMilliSeconds(ByVal mSecs As Integer, Optional ByVal noBlock As Boolean = False)

        ' Reentrancy guard: a nested call made from inside Application.DoEvents returns at once,
        ' and so does any call made while isProcessCmdKey is set.
        If isDoingEvents Or isProcessCmdKey Then Exit Sub
        isDoingEvents = True
        Dim wasStarted = timerIsStarted
        Dim count As Integer = 0
        Dim tme As Double

        'do here only once:
        Dim currCh = mtChannel
        Dim iCh = fileChannel
        Dim isPc = isPcom
        Dim isBlk = blockEvents
        Dim isGrd = isGridBusy
        Dim isKey = isGridKeyDown
        Dim vbBs = vbBusy
        Dim isCmd = isProcessCmdKey
        Dim isPrv = isPreviewKeyDown
        ' Deadline in milliseconds since midnight: 864,000,000,000 ticks make one day, and
        ' dividing by 10,000 turns ticks into milliseconds. For example, mSecs = 200 at
        ' 10:00:00.000 gives 36,000,000 + 200 = 36,000,200. If the deadline passes midnight, the
        ' clock value restarts from zero and only the count cap ends the loop.
        tme = (DateTime.Now.Ticks Mod 864000000000) / 10000 + mSecs

        Do
            ' Flags are forced again on every pass because handlers run by DoEvents may change
            ' them. noBlock clears them so queued UI work can proceed; otherwise they are all set
            ' to True so handlers that test them stay out.
            If noBlock Then
                isPcom = False
                blockEvents = False
                isGridKeyDown = False
                isGridBusy = False
                vbBusy = False
                isProcessCmdKey = False
                isPreviewKeyDown = False
            Else
                isPcom = True
                blockEvents = True
                isGridKeyDown = True
                isGridBusy = True
                vbBusy = True
                isProcessCmdKey = True
                isPreviewKeyDown = True
            End If

            ' Handlers may switch channels during DoEvents, so the channels saved at entry are put
            ' back on every pass.
            fileChannel = iCh
            mtChannel = currCh
            ' Timer1 is stopped on every pass if it was running at entry, so its ticks do not fire
            ' during the wait; it is restarted after the loop.
            If wasStarted Then Solnorix.Timer1.Stop()

            Application.DoEvents()

            count += 1
            ' After the first 12 passes, every tenth pass (21, 31, 41…) sleeps 1 ms so a long wait
            ' does not spin the CPU. The loop ends at the deadline, after 100,000 passes, or after
            ' one pass when mSecs = 1.
            If count > 12 Then
                If count Mod 10 = 1 Then System.Threading.Thread.Sleep(1)
            End If

        Loop Until (DateTime.Now.Ticks Mod 864000000000) / 10000 > tme OrElse count > 100000 Or mSecs = 1


        ' Every flag and channel is restored to its value at entry, whatever the loop set it to.
        isPcom = isPc
        blockEvents = isBlk
        isGridKeyDown = isKey
        vbBusy = vbBs
        isGridBusy = isGrd
        isProcessCmdKey = isCmd
        isPreviewKeyDown = isPrv
        fileChannel = iCh
        mtChannel = currCh
        isDoingEvents = False
        If wasStarted Then
            Solnorix.Timer1.Start()
            timerIsStarted = True
        End If

    End Sub


    Public Function getCurrentParagraph(ByVal iNeighbors As Integer, ByVal whichSeg As Integer) As String

        'whichSeg = 0 (currently open seg, as in dataBlock), 1 (target), 2 (source)
        Dim u As Integer, i As Integer, k As Integer, j As Integer, tmpStr As String
        ' The row tag of the grid row that fnPtr(fileChannel, 0) selects holds that row's
        ' trans-unit XML.
        Dim w As String = Solnorix.ResultsGrid.Rows(fnPtr(fileChannel, 0)).Tag.ToString

        ' The row's <trans-unit tag, after truncateStr with ">", is the search key. k is its
        ' 1-based position in dataBlock, so not found (0) or a position under 10 returns an empty
        ' string.
        tmpStr = grabTag(w, "<trans-unit", u, 1, 0)
        truncateStr(tmpStr, ">", 0, 0)
        k = dataBlock.IndexOf(tmpStr) + 1
        If k < 10 Then Return ""

        Dim h As Integer = k
        ' The first pass moves k back to the nearest "<w:p" found by instrRevTag and h forward to
        ' the next "</w:p>", which gives the enclosing paragraph. Each further pass adds one more
        ' paragraph on each side.
        For i = 1 To iNeighbors

            If k > 10 Then
                u = instrRevTag(dataBlock, "<w:p", k - 4)
                If u > 0 Then k = u
            End If
            If h > 10 Then
                u = dataBlock.IndexOf("</w:p>", h + 4 - 1) + 1
                If u > 0 Then h = u
            End If
        Next

        ' With iNeighbors = 0, h equals k, so this branch returns empty; it also clears
        ' suspendDisplay.
        If h < k + 8 Then
            suspendDisplay = False
            Return ""
        End If

        ' The extra 6 keeps the closing "</w:p>" of the last paragraph.
        tmpStr = wMid(dataBlock, k, h - k + 6)

        ' For whichSeg 0, only the text before the first run tag is kept.
        If whichSeg = 0 Then
            u = instrTag(1, tmpStr, "<w:r", 0, False)
            If u > 0 Then tmpStr = wMid(tmpStr, 1, u - 1)
        End If

        ' whichSeg 1 strips <target> elements and whichSeg 2 strips <source> elements from the
        ' extracted text.
        If whichSeg = 1 Then removeSourcesOrTargetsFromXLF(tmpStr, "<target")
        If whichSeg = 2 Then removeSourcesOrTargetsFromXLF(tmpStr, "<source")

        Return tmpStr

    End Function
    Public Sub removeSourcesOrTargetsFromXLF(ByRef thatPar As String, ByVal theTag As String)

        Dim u As Integer = instrTag(1, thatPar, theTag, 1, False)
        Dim i As Integer

        Do While u > 0
            ' The closing tag is built by dropping the "<", so "<target" gives "</target>". Both
            ' closing tags are 9 characters long, which the + 9 covers. For example, u = 5 and i =
            ' 40 blank out 44 characters, positions 5 to 48.
            i = thatPar.IndexOf("</" + wMid(theTag, 2, -1) + ">") + 1
            ' The element is overwritten with w06 filler of the same length rather than deleted,
            ' so u and later positions stay valid while the loop runs. All filler is removed after
            ' the loop.
            If i > u Then writeToString(thatPar, u, i - u + 9, w06.PadRight(i - u + 9, CChar(w06)))
            u = instrTag(u + 2, thatPar, theTag, 1, False)
        Loop
        If thatPar.IndexOf(w06) > -1 Then thatPar = wReplace(thatPar, w06, "", 0, 0, 0)

    End Sub
    Public Sub collectAllStyles(ByVal thisContent As String)

        Dim thisStyleId As String, thisStyle As String
        Dim e As Integer, l As Integer, c As Integer, n As Integer, allContents = ""

        ' Pass 0 collects paragraph style references and pass 1 run style references; a style tag
        ' without a w:val ends that pass.
        For i = 0 To 1
            e = 0
            Do
                If i = 0 Then
                    e = thisContent.IndexOf("<w:pStyle ", e + 3 - 1) + 1
                Else
                    e = thisContent.IndexOf("<w:rStyle ", e + 3 - 1) + 1
                End If
                If e = 0 Then Exit Do
                l = thisContent.IndexOf(" w:val=""", e - 1) + 1
                c = thisContent.IndexOf(ChrW(34), l + 8 - 1) + 1

                If c > l + 3 And l > 0 Then

                    ' l + 7 is the opening quote of the value, and c - l - 6 reaches the closing
                    ' quote. thisStyle therefore keeps its quotes, and the styleId search below
                    ' matches only the whole quoted id.
                    thisStyle = wMid(thisContent, l + 7, c - l - 6)

                    If c - l + 3 > 3 Then

                        n = catDocumentStyles.IndexOf(" w:styleId=" + thisStyle) + 1
                        If n > 0 Then
                            ' The search moves back to the enclosing <w:style and then forward to
                            ' its "</w:style>"; the + 10 keeps that 10-character closing tag.
                            n = catDocumentStyles.LastIndexOf("<w:style", n - 1) + 1
                            c = catDocumentStyles.IndexOf("</w:style>", n - 1) + 1
                            If c > n Then

                                thisStyle = wMid(catDocumentStyles, n, c - n + 10)
                                thisStyleId = grabTagIfHasAttribute(thisStyle, "<w:style", " w:styleId=", True, 1)

                                ' allContents holds compressed entries that begin "<id ", so each
                                ' referenced style is added once, however often it is referenced.
                                If allContents.IndexOf("<" & thisStyleId & " ") = -1 Then

                                    compressStyle(thisStyle)
                                    allContents = allContents & thisStyle & w1310

                                End If

                            End If
                        End If
                    End If

                Else
                    Exit Do
                End If

            Loop
        Next
        ' After this, catDocumentStyles holds no <w:style> elements, only compressed lines, so a
        ' second call on the same list finds no styles to copy.
        catDocumentStyles = allContents

    End Sub
    Public Sub compressStyle(ByRef thisStyle As String)

        If prevFormats(0, 0) = "" Then initializeOpenXmlFormats()

        ' Starting the search at index 3 skips the <w:style tag itself. The loop stops when no
        ' later "<" exists, so the final closing tag is never processed.
        Dim y As Integer = thisStyle.IndexOf("<", 3) + 1, n As Integer, m As Integer, u As Integer
        Dim thisTag As String, compressedTag As String
        Do Until y = 0
            If thisStyle.IndexOf("<", y + 4 - 1) + 1 = 0 Then Exit Do
            n = thisStyle.IndexOf(" ", y - 1) + 1
            m = thisStyle.IndexOf(">", y - 1) + 1

            ' n marks the end of the tag name, at the first space or ">", whichever comes first.
            ' "<w:b/>" is therefore looked up whole, and "<w:sz w:val=..." is looked up as "<w:sz
            ' ".
            If (m > 0 And m < n) Or n = 0 Then n = m
            If n > y + 1 And m > y + 2 Then

                u = (allOpenXmlFormatsList.IndexOf(wMid(thisStyle, y, n - y + 1)) + 1)

                ' Tags not in allOpenXmlFormatsList are blanked with w06 filler, which is removed
                ' after the loop.
                If u = 0 Then
                    WriteToString(thisStyle, y, m - y + 1, w06.PadRight(m - y + 1, CChar(w06)))
                Else

                    thisTag = wMid(thisStyle, y, m - y + 1)
                    ' The two digits in front of the match are the prevFormats row. For example,
                    ' ",06<w:sz ," gives row 6.
                    n = wIntVal(wMid(allOpenXmlFormatsList, u - 2, 2))

                    compressedTag = compressAttribute(thisTag, n)
                    ' wReplace changes every identical copy of the tag, not only the one at y.
                    thisStyle = wReplace(thisStyle, thisTag, compressedTag, 0, 0, 0)

                End If
            End If
            y = thisStyle.IndexOf("<", y + 4 - 1) + 1
        Loop

        thisStyle = wReplace(thisStyle, w06, "", 0, 0, 0)
        thisTag = ""

        y = 0
        ' Each prevFormats row found in the style is handed to processComplexTagsInRun with
        ' thisTag, which then holds the collected CSS. The scan stops at the first empty row or
        ' after row 249.
        Do
            If prevFormats(y, 0) Is Nothing Then prevFormats(y, 0) = ""
            If prevFormats(y, 0).Length < 2 Then Exit Do

            If thisStyle.IndexOf(prevFormats(y, 0)) > -1 Then
                processComplexTagsInRun(thisStyle, y, thisTag)
            End If
            y += 1
        Loop Until y > 249

        ' If the style sets fonts but no font-family was produced, docCSS without its font-size is
        ' appended as the default.
        If thisStyle.IndexOf("w:rFonts") > -1 AndAlso (thisTag.IndexOf("font-family") = -1) Then

            compressedTag = docCSS ' default style
            DeleteBetween(compressedTag, "font-size", ";", 0, 0)
            thisTag = thisTag & " " & compressedTag ' default font familty '

            If thisTag.IndexOf("font-size") = -1 Then

                compressedTag = grabTagIfHasAttribute(thisStyle, "<w:sz", " w:val=""", True, 1)
                ' The w:sz value is scaled by 0.88 and stored as an Integer. For example, 24 gives
                ' 21.12, stored as 21. Values under 5, including a missing size, fall back to 19.
                y = wVal(compressedTag, False) * 0.88 ' default size
                If y < 5 Then y = 19
                thisTag = thisTag & " font-size: " & y & "; "
            End If
        End If

        compressedTag = grabTagIfHasAttribute(thisStyle, "<w:style", "w:styleId=", True, 1)
        ' The output form "<styleId html="css"/>" is what collectAllStyles checks for duplicates
        ' and what getParagraphStyles reads back.
        thisStyle = "<" + compressedTag + " html=""" + thisTag + """/>" & w1310

    End Sub

    Public Function compressAttribute(ByVal theAttribute As String, ByVal i As Integer) As String

        'theAttribute = e.g. « <w:u w:val="wave" w:color="auto" w:percent="23" w:font="serif"/> »
        'i in prevFormats(i, 0) is the index that corresponds to this tag in array prevFormats()

        Dim u As Integer = 0, k As Integer, y As Integer, thisAttrib As String

        Do
            ' Each space starts an attribute. Its end k is the next quote-space pair, or the
            ' character before ">" when that comes first or no pair is left.
            u = theAttribute.IndexOf(" ", u) + 1   ' first attribute
            If u > 0 Then
                k = theAttribute.IndexOf(ChrW(34) + " ", u + 3 - 1) + 1
                y = theAttribute.IndexOf(">", u + 3 - 1) + 1
                If (y > 0 And y < k) Or k = 0 Then k = y - 1
                If k > u Then
                    thisAttrib = wMid(theAttribute, u + 1, k - u - 1)
                    y = thisAttrib.IndexOf("=") + 1
                    If y > 0 Then thisAttrib = wMid(thisAttrib, 1, y - 1)
                    ' Attributes whose names are not in the row's allowed list, prevFormats(i, 1),
                    ' are blanked with w06. In the example above, only w:val survives. The caller
                    ' removes the filler.
                    If (prevFormats(i, 1).IndexOf(thisAttrib) + 1) = 0 Then
                        WriteToString(theAttribute, u, k - u + 1, w06.PadRight(k - u + 1, CChar(w06)))
                    End If

                    ' The search resumes just before the end of this attribute, so the next space
                    ' found starts the next attribute.
                    u = k - 1
                Else
                    u = u + 2 ' OK.  DO NOT COMMENT
                End If
            End If
        Loop Until u <= 0

        Return theAttribute

    End Function
    Public Sub addStyleIfNeeded(ByRef theStyle As String, ByVal theNewStyle As String)

        'theNewStyle is either another style (e.g. etSecondParagraph), or some direct-formatting,
        'e.g. color:red; font-weight: bold,...

        zh = theNewStyle.Split(";")

        ' zh is shared at module level, so each call overwrites its previous contents.
        Dim i As Integer, n As Integer
        For i = 0 To zh.Length - 1
            n = zh(i).IndexOf(":")
            ' The text before the colon, less its final character, is the presence test. For
            ' example, "color:red" appends only if "colo" is not already in theStyle.
            If n > 0 And n < zh(i).Length Then
                'add style only if it is not already present '
                If theStyle.IndexOf(zh(i).Substring(0, n - 1)) = -1 Then theStyle = theStyle + zh(i) + "; "
            End If
        Next

    End Sub

    Public Sub getParagraphStyles(ByVal thisContent As String)

        Dim i As Integer, p = ""
        Dim k As Integer, c As Integer, q As Integer, thisStyle As String

        ' The style id comes from the paragraph style and falls back to the run style.
        thisStyle = grabTagIfHasAttribute(thisContent, "<w:pStyle", " w:val=""", True, 1)
        If thisStyle.Length = 0 Then thisStyle = grabTagIfHasAttribute(thisContent, "<w:rStyle", " w:val=""", True, 1)


        If thisStyle.Length > 0 Then

            p = ""
            ' The lookup finds the "<id " line that compressStyle wrote. k + 7 skips ' html="',
            ' and the value runs up to the next quote.
            k = catDocumentStyles.IndexOf("<" & thisStyle & " ") + 1
            If k > 0 Then
                k = catDocumentStyles.IndexOf(" html=", k - 1) + 1
                If k > 0 Then
                    'we found a translated style
                    k = k + 7
                    c = catDocumentStyles.IndexOf(w34, k) + 1
                    If c > k Then

                        'we found a translated style
                        p = wMid(catDocumentStyles, k, c - k)

                    End If
                End If
            End If

            ' paragraphStyle accumulates across calls; XLIFF2HTML clears it before calling.
            If p.Length > 0 Then addStyleIfNeeded(paragraphStyle, p)

        End If

        ' Rows 0 to endOfHTMLtags are plain tags that add an HTML open and close pair.
        ' paraOpeningTags and paraClosingTags are appended to and never reset here.
        For i = 0 To endOfHTMLtags
            If thisContent.IndexOf(prevFormats(i, 0), 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                paraOpeningTags = paraOpeningTags + prevFormats(i, 1)
                paraClosingTags = paraClosingTags + prevFormats(i, 2)
            End If
        Next

        ' Attribute rows are read only up to row 20. Self-closing ones such as strike add their
        ' HTML pair; the others pass their full tag to processComplexTagsInRun.
        For i = endOfHTMLtags + 1 To 20
            If prevFormats(i, 0) Is Nothing OrElse prevFormats(i, 0).Length <= 2 Then Exit For

            k = thisContent.IndexOf(prevFormats(i, 0)) + 1

            If k > 0 Then c = thisContent.IndexOf(">", k - 1) + 1
            If k > 0 And c > 0 Then
                If prevFormats(i, 0).IndexOf("/>") > -1 Then
                    ' self-closing tag
                    paraOpeningTags = paraOpeningTags + prevFormats(i, 1)
                    paraClosingTags = paraClosingTags + prevFormats(i, 2)
                    k = 0
                End If
                If k > 0 Then processComplexTagsInRun(wMid(thisContent, k, c - k + 1), i, paragraphStyle)
            End If
        Next

        'look for direct formatting:
        Dim openingTag = "<w:rPr"
        Dim thisIndex = 0, rPrPairedTag = grabPairedTag(thisContent, openingTag, thisIndex, 1, False)

        If rPrPairedTag.Length > 0 Then

            ' collectTagsParagraph fills a cleared paragraphStyle with the direct <w:rPr>
            ' properties, and the style-derived properties are kept aside in allProperties.
            Dim allProperties = paragraphStyle
            paragraphStyle = "" : collectTagsParagraph(thisContent, rPrPairedTag)

            If paragraphStyle.Length > 0 Then
                zh = paragraphStyle.Split(";")

                For i = 0 To zh.Length - 1
                    ' Appending ":" guarantees zg(1) exists even when a piece has no colon.
                    zg = (zh(i) & ":").Split(":")
                    If zg(0).Trim.Length > 2 And zg(1).Trim.Length > 2 Then

                        k = allProperties.IndexOf(zg(0).Trim, 0, StringComparison.OrdinalIgnoreCase)
                        ' Matches inside a longer name are skipped. For example, searching "color"
                        ' passes over the "color" in "background-color" because it follows a "-".
                        Do While k > 0 AndAlso (Char.IsLetterOrDigit(allProperties(k - 1)) OrElse allProperties(k - 1) = "-"c)
                            k = allProperties.IndexOf(zg(0).Trim, k + 1, StringComparison.OrdinalIgnoreCase)
                        Loop
                        If k > -1 Then

                            c = allProperties.IndexOf(";", k)
                            If c < k Then c = k

                            ' The direct value replaces the style value in place, up to its ";".
                            allProperties = allProperties.Substring(0, k) & zg(0) & ":" & zg(1) & allProperties.Substring(c)

                        End If
                    End If
                Next
            End If

            ' The result is the direct properties followed by the style properties with any
            ' overridden values replaced.
            paragraphStyle = paragraphStyle & allProperties
        End If

    End Sub
    Public Sub initializeOpenXmlFormats()

        Dim k As Integer = 0

        ' Column 0 is the OpenXML tag prefix. Column 1 is the HTML open tag or the attribute to
        ' read, and column 2 is the HTML close tag or the CSS property.
        prevFormats(0, 0) = "<w:b/>" : prevFormats(0, 1) = "<b>" : prevFormats(0, 2) = "</b>"
        k = k + 1
        prevFormats(k, 0) = "<w:i/>" : prevFormats(k, 1) = "<i>" : prevFormats(k, 2) = "</i>"
        k = k + 1
        ' endOfHTMLtags = 1 marks rows 0 and 1 as plain HTML pairs.
        endOfHTMLtags = k - 1
        prevFormats(k, 0) = "<w:u " : prevFormats(k, 1) = "w:val" : prevFormats(k, 2) = "text-decoration:"
        k = k + 1
        prevFormats(k, 0) = "<w:highlight " : prevFormats(k, 1) = "w:val" : prevFormats(k, 2) = "background-color:"
        k = k + 1
        prevFormats(k, 0) = "<w:color " : prevFormats(k, 1) = "w:val" : prevFormats(k, 2) = "color:"
        k = k + 1
        prevFormats(k, 0) = "<w:rFonts " : prevFormats(k, 1) = "w:hAnsi" : prevFormats(k, 2) = "font-family:"
        k = k + 1
        prevFormats(k, 0) = "<w:sz " : prevFormats(k, 1) = "w:val" : prevFormats(k, 2) = "font-size:"
        k = k + 1
        prevFormats(k, 0) = "<w:jc " : prevFormats(k, 1) = "w:val" : prevFormats(k, 2) = "text-align:"
        k = k + 1
        prevFormats(k, 0) = "<w:vertAlign " : prevFormats(k, 1) = "w:val" : prevFormats(k, 2) = "vertical-align:"
        k = k + 1
        prevFormats(k, 0) = "<w:shd " : prevFormats(k, 1) = "w:fill" : prevFormats(k, 2) = "background-color:"
        k = k + 1
        prevFormats(k, 0) = "<w:strike/>" : prevFormats(k, 1) = "<del>" : prevFormats(k, 2) = "</del>"
        k = k + 1
        prevFormats(k, 0) = "<w:dstrike/>" : prevFormats(k, 1) = "<del>" : prevFormats(k, 2) = "</del>"
        k = k + 1

        ' The resulting list is ",00<w:b/>,01<w:i/>,02<w:u ,…", with the two-digit row number in
        ' front of each tag, which compressStyle reads back.
        allOpenXmlFormatsList = ","
        For k = 0 To 256
            If prevFormats(k, 0) Is Nothing Then Exit For
            If prevFormats(k, 0).Length < 2 Then Exit For
            allOpenXmlFormatsList = allOpenXmlFormatsList & CStr(k).PadLeft(2, "0") & prevFormats(k, 0) & ","
        Next

    End Sub

    Public Sub showPreviewInSegment()

        isWYSIWYG = True

        ' The live target HTML is read from the browser's "segment" element.
        targetSegmentInnerHTML = Solnorix.WebBrowserTarget.Document.GetElementById("segment").InnerHtml
        If targetSegmentInnerHTML Is Nothing Then targetSegmentInnerHTML = ""

        ' When the source contains <button> placeholders and a non-empty target has none,
        ' checkTags runs first.
        If sourceSegmentInnerHTML.IndexOf("<button", 0, StringComparison.OrdinalIgnoreCase) > -1 And targetSegmentInnerHTML.IndexOf("<button", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 And targetSegmentInnerHTML.Length > 0 Then
            checkTags()
        End If

        ' The source is converted only when no cached source preview exists, and previewHTML is
        ' reset at that point. The target is converted on every call.
        If srcSegmentWYSIWYG.Length < 2 Then
            previewHTML = "" : XLIFF2HTML(0, sourceSegmentInnerHTML)
        End If
        XLIFF2HTML(1, targetSegmentInnerHTML)

        ' DataGridView2 is hidden during the preview. Tag "X" tells unShowPreviewInSegment to show
        ' it again.
        If Solnorix.DataGridView2.Visible Then
            Solnorix.DataGridView2.Tag = "X"
            Solnorix.makeGridView2Visible(False, False)
        Else
            Solnorix.DataGridView2.Tag = ""
        End If

        writeElementInnerHTML(Solnorix.WebSrcWYSIWYG, srcSegmentWYSIWYG)
        writeElementInnerHTML(Solnorix.WebTrgWYSIWYG, trgSegmentWYSIWYG)

        Solnorix.WebSrcWYSIWYG.Visible = True : Solnorix.WebSrcWYSIWYG.BringToFront()
        Solnorix.WebTrgWYSIWYG.Visible = True : Solnorix.WebTrgWYSIWYG.BringToFront()
        whichBrowser = "WebTrgWYSIWYG"
        currentFormFocus = "WebTrgWYSIWYG" : needsFocusToTarget = False
        Solnorix.setActiveControl(True)
        Solnorix.myInvokeScript("sFocus2", False, "")

    End Sub
    Public Sub unShowPreviewInSegment()

        isWYSIWYG = False

        ' Restoring happens only when the source preview is visible, so repeated calls do nothing.
        If Solnorix.WebSrcWYSIWYG.Visible Then
            Solnorix.WebSrcWYSIWYG.Visible = False : Solnorix.WebTrgWYSIWYG.Visible = False
            If Solnorix.DataGridView2.Tag.ToString = "X" Then
                Solnorix.makeGridView2Visible(True, False) : Solnorix.DataGridView2.Tag = ""
            End If
            whichBrowser = "Target"
            currentFormFocus = "Solnorix"
            Solnorix.setActiveControl(True)
            needsFocusToTarget = True
        End If
    End Sub
    Public Sub writeElementInnerHTML(ByVal theBrowser As WebBrowser, ByVal theText As String)

        Try
            ' Without a loaded document the write is skipped; errors are swallowed and shown only
            ' under the debugger.
            If theBrowser.Document IsNot Nothing Then
                theBrowser.Document.GetElementById("segment").InnerHtml = theText
            End If

        Catch ex As Exception
            If isDebugger Then WfMessageBox("Error writing innerHTML", 0, "+Tools")
        End Try

    End Sub

    Public Sub XLIFF2HTML(ByVal isSource As Integer, ByVal thisSegment As String)

        'thisSegment represents an XLIFF trans-unit in the main editing window (english, french) '

        Try
            If thisSegment.Length < 1 Then
                If isSource = 0 Then If isDebugger Then WfMessageBox("problem", 0, "+Tools")
                Exit Sub
            End If

            Dim j As Integer, n As Integer, m As Integer, i As Integer, thisPar As String, openingSpan As String

            If prevFormats(0, 0) = "" Then initializeOpenXmlFormats()

            ' i is the 1-based start of the entry in dataBlock and n is just past its end; the
            ' method exits when the entry is not found.
            i = dataBlock.IndexOf(thisEntryBeforeEdit) + 1
            n = i + thisEntryBeforeEdit.Length

            j = i
            If j < 1 Then
                If isDebugger Then WfMessageBox("problem", 0, "+Tools")
                Exit Sub
            End If

            If isSource = 0 Then

                j = instrRevTag(dataBlock, "<w:p", i)
                m = dataBlock.LastIndexOf("&lt;w:p ", i - 1) + 1
                ' The paragraph start is whichever is nearer: a literal <w:p or an escaped
                ' "&lt;w:p ".
                If (m > j) Or j = 0 Then j = m
                If j < 1 Then
                    If isDebugger Then WfMessageBox("problem", 0, "+Tools")
                    Exit Sub
                End If

                thisPar = dataBlock.Substring(j - 1, n - j)
                thisPar = untagXLIFF_to_XML(thisPar, False)
                ' ListReplace normalises &nbsp;, line breaks and the <!--WF..--> marker comments
                ' in one pass.
                ListReplace(thisPar, "&nbsp;: ," & w1310 & " :," & w1310 & ":,<!--WFX:,XFW-->:,<!--WFC:,CFW-->:,<!--WFN:,NFW-->:,<!--WFP:,PFW-->:", 0)

                removeSourcesOrTargetsFromXLF(thisPar, "<target")

                ' Only the text before the first run is kept, which is the paragraph properties
                ' that getParagraphStyles turns into paragraphStyle and the paragraph tag strings.
                j = instrTag(1, thisPar, "<w:r", 1, False)
                If j < 1 Then
                    If isDebugger Then WfMessageBox("problem", 0, "+Tools")
                    Exit Sub
                End If
                thisPar = thisPar.Substring(0, j - 1)

                paragraphStyle = ""
                getParagraphStyles(thisPar)
                ReplaceIfFound(paragraphStyle, " ;", ";", 0)

            End If

            j = dataBlock.LastIndexOf("</w:r>", i - 1) + 1
            m = dataBlock.LastIndexOf("&lt;/w:r&gt;", i - 1) + 1
            If (m > j) Or j = 0 Then j = m '' probably unnecessary
            If j = 0 Then j = i
            ' The span ends at the next <trans-unit after the entry, or at the entry's end when
            ' there is none.
            j = instrTag(n, dataBlock, "<trans-unit", 1, False)
            If j = 0 Then j = n

            ' The target comes from the live HTML. The source comes from the dataBlock span with
            ' its <target> elements removed.
            If isSource = 1 Then
                thisPar = untagHTMLtoXLIFF(thisSegment, 0)
            Else

                thisPar = dataBlock.Substring(i - 1, j - i)
                removeSourcesOrTargetsFromXLF(thisPar, "<target")

                thisPar = untagHTMLtoXLIFF(thisPar, 0)
            End If

            thisPar = untagXLIFF_to_XML(thisPar, False)

            removeProtections(thisPar)

            catTool.preserveSpacesInRuns(thisPar)

            'truncate the last unwanted tags:
            truncateStr(thisPar, "</w:p>", 0, 0)
            ' Field instruction text is removed so it does not appear as visible text.
            If thisPar.IndexOf("</w:instrText>") > -1 Then DeleteBetween(thisPar, "<w:instrText", "</w:instrText>", 0, 0)

            removeTagsOtherThanW(thisPar)
            j = instrTag(1, thisPar, "<w:r", 1, False)
            ' Bare text is wrapped into a run. For example, "Hello</w:t></w:r>" gets "<w:r><w:t>"
            ' in front; a missing trailing "</w:r>" gets a closing pair.
            If j > 4 Or j = 0 Then thisPar = "<w:r><w:t>" & thisPar
            j = thisPar.LastIndexOf("</w:r>") + 1
            If j = 0 Or j < thisPar.Length - 5 Then thisPar = thisPar & "</w:t></w:r>"

            Dim isLastInRun As Boolean

            'loop thru all the runs to collect all the tags in each run '
            i = 1
            ' Each run is passed to collectTagsInRun, which rewrites thisPar. i + 1 then moves the
            ' search past that run's start.
            Do

                i = instrTag(i, thisPar, "<w:r", 1, False)
                If i = 0 Then Exit Do
                n = thisPar.IndexOf("</w:r>", i - 1) + 1
                If n <= i Then Exit Do
                collectTagsInRun(thisPar, wMid(thisPar, i, n - i + 6), isLastInRun, isSource)
                i += 1

            Loop

            j = thisPar.IndexOf(w06) + 1

            If j > 0 Then ' unterminated tag – "continues to next page '

                ' If a <span opened before the marker is not closed before it, the span is closed
                ' before the marker and reopened after it so the HTML stays nested.
                i = thisPar.LastIndexOf("<span ", j - 1, StringComparison.OrdinalIgnoreCase) + 1
                If i > 0 Then
                    n = thisPar.IndexOf("</span>", i - 1, StringComparison.OrdinalIgnoreCase) + 1
                    If n = 0 Or n > j Then
                        m = thisPar.IndexOf(">", i - 1) + 1
                        If m > i Then openingSpan = thisPar.Substring(i - 1, m - i + 1) Else openingSpan = ""

                        thisPar = thisPar.Replace(w06, "</span>" & w06 & openingSpan)
                    End If
                End If
            End If

            removeOpenXmlTags(thisPar)


            If isSource = 0 Then
                srcSegmentWYSIWYG = thisPar
                If Solnorix.WebBrowserTarget.Visible = False Then srcSegmentWYSIWYG = "Open a segment to see the preview"
            Else
                trgSegmentWYSIWYG = thisPar
            End If

            ' In WYSIWYG mode, or when catShowPreviewInSegment is set, the preview table is not
            ' updated.
            If isWYSIWYG Then Exit Sub
            If catShowPreviewInSegment Then Exit Sub

            If previewHTML = "" Then

                previewHTML = previewHTMLroot
                previewHTML = previewHTML + "<tr><td style=""border-spacing: 0; border-collapse: collapse; width:100%; padding: 8px,15px,0px,8px;"" id=sEgTaRgET>&nbsp;</td></tr></table></body></html>"

                If currentTheme = DarkAndLight.dark Then previewHTML = wReplace(previewHTML, " black;", " white;", 0, 0, 0)

            End If

            j = previewHTML.IndexOf("sEgSoUrCe")

            If j > -1 And isSource = 0 Then
                i = previewHTML.IndexOf("</td>", j, StringComparison.OrdinalIgnoreCase)
                ' Skipping j + 10 keeps the 9-character marker and the ">" after it; the cell
                ' content up to "</td>" is replaced, and the source is followed by <hr>.
                If j < i Then previewHTML = previewHTML.Substring(0, j + 10) + srcSegmentWYSIWYG + "<hr>" + previewHTML.Substring(i)
            End If
            j = previewHTML.IndexOf("sEgTaRgET")

            If j > -1 And isSource = 1 Then
                i = previewHTML.IndexOf("</td>", j, StringComparison.OrdinalIgnoreCase)
                If j < i Then previewHTML = previewHTML.Substring(0, j + 10) + trgSegmentWYSIWYG + previewHTML.Substring(i)
            End If

        Catch ex As Exception : debugSub(ex)

        End Try

    End Sub

    Public Sub removeOpenXmlTags(ByRef thisPreview As String)

        If thisPreview.IndexOf("<w:") = -1 And thisPreview.IndexOf("</w:") = -1 Then Exit Sub

        Dim i As Integer, j As Integer = 1

        Do
            j = thisPreview.IndexOf("<", j - 1) + 1
            If j = 0 Then Exit Do

            i = thisPreview.IndexOf(">", j - 1) + 1
            If i <= j Then Exit Do

            ' A "<w:" or "</w:" tag is cut out and j stays where it is, so the next tag is found
            ' at the same spot.
            If "<w:".IndexOf(thisPreview.Substring(j - 1, 3)) > -1 Or "</w:".IndexOf(Mid(thisPreview, j, 4)) > -1 Then
                thisPreview = thisPreview.Substring(0, j - 1) & thisPreview.Substring(i)
            Else
                j = i
            End If
        Loop
        If thisPreview.IndexOf("  ") > -1 Then StripMultipleSpaces(thisPreview)

    End Sub
    Public Sub removeTagsOtherThanW(ByRef thisPreview As String)

        Dim i As Integer, j As Integer = 1

        Do
            j = thisPreview.IndexOf("<", j - 1) + 1
            If j = 0 Then Exit Do
            i = thisPreview.IndexOf(">", j - 1) + 1
            If i <= j Then Exit Do

            ' Each tag other than a w: tag is overwritten with w05 of the same length. The filler
            ' later becomes spaces, and runs of spaces are collapsed, so "a<b>c" ends as "a c".
            If "<w:".IndexOf(wMid(thisPreview, j, 3)) = -1 And "</w:".IndexOf(wMid(thisPreview, j, 4)) = -1 Then
                WriteToString(thisPreview, j, i - j + 1, w05.PadRight(i - j + 1, CChar(w05)))
            End If

            j = i
        Loop

        If thisPreview.IndexOf(w05) > -1 Then
            thisPreview = wReplace(thisPreview, w05, " ", 0, 0, 0)
            StripMultipleSpaces(thisPreview)
        End If

        thisPreview = thisPreview.Trim

    End Sub

    Public Function convertXLIFFtagsToInputs(ByVal theSeg As String) As String

        Dim k As Integer = 1, thisTag As String
        Do
            thisTag = lessThan & k & moreThan

            ' Placeholders are numbered from 1 and each is wrapped once in a non-editable button
            ' with id "t" plus its number. The loop stops at the first number that is missing or
            ' already wrapped, and after 99.
            If theSeg.IndexOf(thisTag) > -1 And theSeg.IndexOf(thisTag & "</button>", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then

                theSeg = wReplace(theSeg, thisTag, "<button id=""t" & k & """ contenteditable=""false"">" & thisTag & "</button>", 0, 0, 1)
                k = k + 1

            Else : Exit Do
            End If
        Loop Until k > 99

        Return theSeg

    End Function

End Module
