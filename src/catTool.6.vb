' Supports a machine-translation round trip for OpenXML paragraphs. segmentOpenXml splits a
' paragraph's XML into XLIFF trans-units, keeps the non-text markup in <!--WFX...XFW--> skeleton
' comments and, when pretranslation is on, passes segments to addToDocumentToTranslate and closes
' the paragraph in originalDocToMT with a '{1000+docParId}' marker. align2docs later uses those
' numbered markers to pair source lines with MT output, then appends the pairs to an alignment
' file and to cacheAliMT. findMatchesInAlignedTM looks up a normalized source segment in that
' cache to build an 'MT' TU line. Shared module state links the three: docId, docParId,
' cacheAliMT, mtTUs and strBuildAlign.
Partial Public Module catTool

    ''' <summary>
    ''' The result goes to mtTUs(mtChannel). It stays empty unless cacheAliMT(mtChannel) holds w10,
    ''' the normalized source, w09, then a target of at least two characters ended by w13.
    ''' </summary>
    Public Sub findMatchesInAlignedTM(ByVal srcSeg As String)
        ' Looking for a source TU in aligned files
        Dim theTarget As String = ""
        Dim retP1 As Integer
        Dim retP2 As Integer
        Dim sourceBackup As String = ""

        ' This is cleared first, so callers see an empty TU whenever no match is built below.
        mtTUs(mtChannel) = ""

        If srcSeg.IndexOf("&f") > -1 Then
            ReplaceIfFound(srcSeg, " ;", ";")
        End If

        SimpleQuotesDashesApostrophes(srcSeg)
        noWhiteSpaceInAround(srcSeg)

        If srcSeg.IndexOf("  ") > -1 Then
            StripMultipleSpaces(srcSeg)
        End If
        ' sourceBackup keeps the normalized text before the '&f' rewrite below, and it is what
        ' restoreTagsFromDoc receives.
        sourceBackup = srcSeg

        ' v is 1-based. Each pass skips one '&f', finds the next one and has writeToString put 'A'
        ' at v + 2, the character right after that marker, then moves past it. With four markers,
        ' only the 2nd and 4th are affected.
        Dim v As Integer = srcSeg.IndexOf("&f") + 1
        While v > 0
            v = srcSeg.IndexOf("&f", v + 2 - 1) + 1
            If v = 0 Then Exit While
            writeToString(srcSeg, v + 2, 1, "A")
            v = srcSeg.IndexOf("&f", v + 2 - 1) + 1
        End While

        ' Wrapping the key in w10 and w09 means srcSeg must match a whole delimited field, not
        ' just appear inside a longer source. Case is ignored, and indexSrc points at the w10.
        Dim indexSrc As Integer = cacheAliMT(mtChannel).IndexOf(w10 & srcSeg & w09, 0, StringComparison.OrdinalIgnoreCase) + 1
        retP1 = 0
        retP2 = 0
        If indexSrc > 0 Then
            ' retP1 is the w09 that ends the matched source; retP2 is the next w13, which ends the
            ' target field.
            retP1 = cacheAliMT(mtChannel).IndexOf(w09, indexSrc - 1) + 1
            If retP1 > 0 Then
                retP2 = cacheAliMT(mtChannel).IndexOf(w13, retP1 - 1, StringComparison.OrdinalIgnoreCase) + 1
            End If
        End If

        ' Example: retP1 = 20 and retP2 = 25 pass the test (25 > 22), and wMid takes the 4
        ' characters at positions 21 to 24 as the target.
        If indexSrc > 0 And retP1 > indexSrc + 1 And retP2 > retP1 + 2 Then
            theTarget = wMid(cacheAliMT(mtChannel), retP1 + 1, retP2 - retP1 - 1)
            trimWhiteSpaces(theTarget)
            restoreTagsFromDoc(sourceBackup, theTarget)

            If srcSeg.Length > 0 And theTarget.Length > 0 Then
                ' The name is loaded lazily. Any visible name not exactly two characters long
                ' becomes 'xx', so the TU always starts with 'MT ', two characters and a space.
                If mtProperties(mtChannel).mtVisibleName Is Nothing Then getMTparameters()
                If mtProperties(mtChannel).mtVisibleName.Length <> 2 Then
                    mtProperties(mtChannel).mtVisibleName = "xx"
                    mtProperties(mtChannel).mtName = "xx"
                End If
                If theTarget.IndexOf(w160) > -1 Then
                    theTarget = wReplace(theTarget, w160, "⚬")
                End If

                ' TU line built with just MT as user
                mtTUs(mtChannel) = "MT " & mtProperties(mtChannel).mtVisibleName & " " & theTarget & w03 & makeGenericTU(theTarget, "MT!")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds seven fields, each followed by w09: timestamp, theID, the literal '0', source
    ''' language, docSourceRaw, target language and theTarget. The source field comes from the
    ''' shared docSourceRaw at call time, not from a parameter.
    ''' </summary>
    Public Function makeGenericTU(ByVal theTarget As String, ByVal theID As String) As String
        ' returns a generic TU line with no source, just ID, date and theTarget
        Return Date.Now.ToString("yyyyMMdd~hhmmss") & w09 & theID & w09 & "0" & w09 & flObject(fileChannel).bSourceLang & w09 _
                & docSourceRaw & w09 & flObject(fileChannel).bTargetLang & w09 & theTarget & w09
    End Function

    ''' <summary>
    ''' First collapses break variants to single w13 breaks. Then it either deletes them
    ''' (noParagraphs), leaves them as w13 (reduceToJustCR) or expands each to w1310, and finally
    ''' reduces repeated spaces and trims. With noParagraphs set no w13 remains, so reduceToJustCR
    ''' has no effect.
    ''' </summary>
    Public Sub singleParagraphs(ByRef strT As String, Optional ByVal noParagraphs As Boolean = False, Optional ByVal reduceToJustCR As Boolean = False)
        ' noRet1 is built once and kept in shared state, and the length test detects the first
        ' call. The list is written as comma-separated find:replace pairs, with each § turned into
        ' w13: w13 w10, w10, w13 space w13 and w13 w13 all become w13, and two spaces become one.
        If noRet1.Length < 10 Then
            noRet1 = "§" & w10 & ":§," & w10 & ":§,§ §:§,§§:§,  : "
            noRet1 = noRet1.Replace("§", w13)
        End If

        ListReplace(strT, noRet1)

        If noParagraphs Then
            strT = strT.Replace(w13, "")
        End If
        If Not reduceToJustCR Then
            strT = strT.Replace(w13, w1310)
        End If

        StripMultipleSpaces(strT)
        strT = strT.Trim()
    End Sub

    ''' <summary>
    ''' Prepares MT text for alignment. It first keeps breaks as bare w13, then applies a second
    ''' list in which &lt;hr&gt; and &lt;wbr&gt; markers, with adjacent spaces or full stops, are
    ''' tightened or turned into w13, and space-separated w13 runs merge.
    ''' </summary>
    Public Sub removeMTParagraphs(ByRef strT As String)
        ' minimize any white spaces or punctuation sequence (including unicode spaces)
        singleParagraphs(strT, False, True)
        ' The list is written with {§], ]§{ and {^p}, which the three replacements turn into <hr>,
        ' <wbr> and w13 before ListReplace runs.
        Dim noRet As String = wReplace("{§] :{§],{§].:{^p},{§]:{^p}, ]§{:]§{,]§{ :]§{,.]§{.:{^p},.]§{:.{^p},]§{.:{^p},]§{:{^p},{^p}  {^p}:{^p},{^p},{^p} {^p}:{^p}", "{§]", "<hr>")
        noRet = wReplace(noRet, "]§{", "<wbr>")
        noRet = wReplace(noRet, "{^p}", w13)

        ListReplace(strT, noRet)

        ' Removes the ' . ' left before numbered markers such as ' . {1005}'. Digits 1 to 9 are
        ' tried in order, and the loop stops at the first digit with no match.
        For u As Integer = 1 To 9
            If strT.IndexOf(" . {" & u) > -1 Then
                strT = wReplace(strT, " . {" & u, " {" & u)
            Else
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks theString backwards over trailing '.', '?', '!', ':' and spaces, dropping them when
    ''' modelString's last character is not one of '.?!:'; the first other character ends the walk.
    ''' Example: model 'Hello' and target 'Bonjour ! ' give 'Bonjour', while model 'Hello.' leaves
    ''' the target as is.
    ''' </summary>
    Public Sub sameEndingPunctuation(ByVal modelString As String, ByRef theString As String)
        ' should come before removal of tags !!

        ' Is there post-tag punctuation that is not mirrored in the target string ? If so it is removed.
        Dim i As Integer
        Dim k As Integer
        k = modelString.Length
        If k < 3 Or theString.Length < 3 Then Exit Sub
        ' Index 1 is never examined, so at least the first character always survives.
        For i = theString.Length To 2 Step -1
            If ".?!: ".IndexOf(wMid(theString, i, 1)) > -1 Then
                If ".?!:".IndexOf(wMid(modelString, k, 1)) = -1 Then
                    writeToString(theString, i, 1, w05)
                End If
            Else
                Exit For
            End If
        Next
        ' Characters are first marked with w05 and then removed together, so positions stay valid
        ' during the backward walk. Any w05 already present in theString is removed too.
        If theString.IndexOf(w05) > -1 Then
            theString = wReplace(theString, w05, "")
        End If
    End Sub

    ''' <summary>
    ''' Pairs the source sent to MT with the MT output block by block, using paragraph markers '{n}'
    ''' with n = 1000 + docParId. Each block is split on w13 and lines are matched by index. Pairs
    ''' go into strBuildAlign as source, w09, target, w1310.
    ''' </summary>
    Public Sub align2docs(ByVal strSource As String, ByVal strTarget As String)
        ' Post-MT alignment
        Dim v As Integer = 0
        Dim indexT As Integer
        Dim indexS As Integer
        Dim vCount As Integer = 0
        Dim tempI As Integer
        Dim numLoc As Integer = 0
        Dim theSource As String = ""
        Dim backPair As String = ""
        Dim aliFile As String = ""

        ' A stored MT TU line is first reduced to its target text.
        If strTarget.IndexOf("MT ") = 0 Then strTarget = getTargetFromMtedTU(strTarget)

        removeMTParagraphs(strSource)
        convertJsonHTML(strSource)
        convertXml2Text(strSource, True)
        SimpleQuotesDashesApostrophes(strSource)

        removeMTParagraphs(strTarget)

        ' Finds the first target marker of four digits starting 1-9; its value minus 1000 becomes
        ' the starting docParId, so '{1005}' gives 5. With no such marker, docParId becomes 1.
        While vCount < 9999
            v = strTarget.IndexOf("{", v) + 1
            If v = 0 Then Exit While
            indexT = strTarget.IndexOf("}", v) + 1
            If indexT > v And indexT < v + 8 Then
                If wMid(strTarget, v + 1, 4) Like "[1-9][0-9][0-9][0-9]" Then
                    vCount = vCount + 1
                    tempI = wIntVal(wMid(strTarget, v + 1, 4))
                    If tempI > 999 And tempI < 9999 Then
                        docParId = tempI - 1000
                        Exit While
                    End If
                End If
            End If
        End While
        If vCount = 0 Then docParId = 1

        ' The marker before the starting one ('{1004}' for docParId 5) ends the previous block.
        ' Text starts 8 characters after its '{', past the six-character marker and the '. ' that
        ' segmentOpenXml writes after it.
        indexT = strSource.IndexOf("{" & docParId + 1000 - 1 & "}") + 1

        ' Without that marker the block starts near the beginning: position 2 in the source and 3
        ' in the target, values the main loop's guards (indexT > 1, vCount > 2) accept.
        If indexT = 0 Then
            ' could be on TU 1000 ? 6000 ?
            indexT = 2
        Else
            indexT = indexT + 8
        End If

        vCount = strTarget.IndexOf("{" & docParId + 1000 - 1 & "}") + 1

        If vCount = 0 Then
            vCount = 3
        Else
            vCount = vCount + 8
        End If

        ' Each pass takes the text between the previous marker and '{1000 + docParId}' in both
        ' strings. The only exit is numLoc passing 25, and numLoc grows only in the else branch
        ' when the source anchor is 0, so the loop ends after 26 such passes.
        While True
            If indexT > 1 Then
                indexS = strSource.IndexOf("{" & docParId + 1000 & "}", indexT - 1) + 1
            Else
                indexS = 0
            End If
            If vCount > 1 Then
                tempI = strTarget.IndexOf("{" & docParId + 1000 & "}", vCount - 1) + 1
            Else
                tempI = 0
            End If
            If indexS > 0 And tempI > 0 And indexT > 1 And vCount > 2 Then
                ' wMid is 1-based. The slice runs from indexT - 1 to just before the next marker,
                ' and a full stop within its first two characters is cut away together with
                ' anything before it.
                theSource = wMid(strSource, indexT - 1, indexS - indexT + 1)
                trimWhiteSpaces(theSource)
                v = theSource.IndexOf(".")
                If v > -1 And v < 2 Then theSource = theSource.Substring(v + 1)
                zh = theSource.Split(w13)

                If vCount > 4 Then
                    ' remove inconsistent paragraph division in target (full stop at the end of last line misplaced at the beginning of next text pass in source).
                    ' This code addresses a very specific cases, maybe not worth the effort in terms of CPU cycles. 
                    If wMid(strTarget, vCount - 4, 2).IndexOf(lessThan) > -1 Then vCount = vCount - 1
                End If
                ' The target slice starts at vCount - 2 and ends just before the marker at tempI.
                theSource = wMid(strTarget, vCount - 2, tempI - vCount + 1)

                v = theSource.IndexOf(".")
                If v > -1 And v < 2 Then theSource = theSource.Substring(v + 1)
                trimWhiteSpaces(theSource)
                zg = theSource.Split(w13)
                ' Lines are paired by position only. Extra lines on the longer side are dropped,
                ' and pairs where either side has one character or fewer are skipped; source lines
                ' A, B, C against target lines A', B' give at most two pairs.
                For v = 0 To zh.Length - 1
                    If v > zg.Length - 1 Then Exit For
                    trimWhiteSpaces(zh(v))
                    trimWhiteSpaces(zg(v))
                    If zh(v).Length > 1 And zg(v).Length > 1 Then
                        sameEndingPunctuation(zh(v), zg(v))
                        strBuildAlign.Append(zh(v) & w09 & zg(v) & w1310)
                    End If
                Next
                ' The next block starts 8 characters past each found marker, and the expected id
                ' moves up by one.
                indexT = indexS + 8
                vCount = tempI + 8
                docParId = docParId + 1
            Else
                ' On a miss, both positions are re-anchored at the current marker, searched from
                ' the start of each string, and the id moves on, so a gap in the numbering is
                ' stepped over.
                If indexT = 0 Then numLoc = numLoc + 1
                If numLoc > 25 Then Exit While
                indexT = strSource.IndexOf("{" & docParId + 1000 & "}") + 1
                vCount = strTarget.IndexOf("{" & docParId + 1000 & "}") + 1
                docParId = docParId + 1
            End If
        End While

        ' When the file is new or almost empty, a header line with the first two characters of
        ' freeMTname in upper case is added; freeMTname therefore needs at least two characters
        ' here.
        aliFile = makeAliFileName(fileName(fileChannel, 0))
        readFileIntoString(aliFile, backPair)
        If backPair.Length < 2 Then
            backPair = "+Tools post-MT alignment. " & freeMTname.Substring(0, 2).ToUpper() & w1310 & strBuildAlign.ToString
        Else
            backPair = backPair & w1310 & strBuildAlign.ToString()
        End If

        ' Above 1,000,000 characters, only the text from position 500,000 onward is kept, behind a
        ' fresh header.
        If backPair.Length > 1000000 Then
            backPair = "+Tools post-MT alignment. " & freeMTname.Substring(0, 2).ToUpper() & w1310 & wMid(backPair, 500000)
        End If

        writeStringIntoFile(aliFile, backPair)
        ' Both cache channels receive the whole file content, not just the pairs from this call,
        ' and strBuildAlign's full content is included.
        cacheAliMT(mtChannel) &= backPair
        cacheAliMT(oMtChannel) &= backPair
        isPretranslatedCache = True
    End Sub

    ''' <summary>
    ''' Overwrites each whole paired element that begins with one of the three prefixes with
    ''' blankCar repeated to the same length, so offsets in parCopy still match the original. The
    ''' prefix table is filled on first use.
    ''' </summary>
    Public Sub blankOutPairedTags(ByRef parCopy As String, ByVal blankCar As Char)
        Dim z As Integer = 0
        If pairedTagsArray(0) Is Nothing Then pairedTagsArray(0) = ""
        If pairedTagsArray(0).Length < 2 Then
            pairedTagsArray(0) = "<wp:positionH"
            pairedTagsArray(1) = "<wp:positionV"
            pairedTagsArray(2) = "<a:custGeom"
        End If
        For v As Integer = 0 To 2
            If parCopy.IndexOf(pairedTagsArray(v)) > -1 Then
                Dim theTag As String
                Dim startOfTag As Integer = 0

                theTag = grabPairedTag(parCopy, pairedTagsArray(v), startOfTag)

                ' grabPairedTag is called again from position 0 after each blanking. Replace
                ' blanks every identical copy at once. The loop ends on an empty result, and z,
                ' shared by all three prefixes, caps the total passes at 32000.
                While theTag.Length > 0 And z < 32000
                    If parCopy.IndexOf(theTag) > -1 Then
                        parCopy = parCopy.Replace(theTag, blankCar.ToString.PadRight(theTag.Length, blankCar))
                    End If
                    startOfTag = 0
                    theTag = grabPairedTag(parCopy, pairedTagsArray(v), startOfTag)
                    z = z + 1
                End While
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces the strT.Length characters starting at 1-based startFrom with an XML comment
    ''' holding strT. Inside it, '&lt;', softBreak, '&gt;', '=' and ':' are each swapped for a
    ''' single marker character, so the comment contains no markup.
    ''' </summary>
    Public Sub replaceField(ByRef thePar As String, ByVal strT As String, ByVal startFrom As Integer)
        ' Fields remains untranslatable when globbed.  It avoids offset by keeping field content in place.
        Dim theField As String
        ' This only shows a message under the debugger when strT already contains such a field
        ' comment.
        If strT.IndexOf("᚜") > -1 AndAlso strT.IndexOf("<!--᚜") > -1 And isDebugger Then WfMessageBox("replaceField() problem", 0, "+Tools")

        theField = strT.Replace("<", "ᚙ")
        If theField.IndexOf(softBreak) > -1 Then theField = theField.Replace(softBreak, "ᚘ")
        theField = theField.Replace(">", "ᚚ")
        theField = theField.Replace("=", "᚛")
        theField = theField.Replace(":", ChrW(&H169E))

        ' Clamping keeps the cut inside thePar. Example: with length 10, strT of 4 and startFrom
        ' 9, 9 + 3 > 10 moves startFrom to 5; any value below 1 becomes 1.
        If startFrom + strT.Length - 1 > thePar.Length Then
            startFrom = thePar.Length - strT.Length - 1
        End If
        If startFrom < 1 Then startFrom = 1

        thePar = thePar.Substring(0, startFrom - 1) & "<!--᚜" & theField & ChrW(&H169D) & "-->" & thePar.Substring(startFrom + strT.Length - 1)
    End Sub

    ''' <summary>
    ''' Overwrites every '&lt;...&gt;' span, brackets included, with w06 of equal length so parCopy
    ''' keeps its offsets. It stops at a '&lt;' with no later '&gt;' or at '&lt;&gt;'.
    ''' </summary>
    Public Sub blankOutAllTags(ByRef parCopy As String)
        Dim v As Integer
        Dim z As Integer

        v = parCopy.IndexOf("<") + 1
        While v > 0
            z = parCopy.IndexOf(">", v - 1) + 1
            If z <= v + 1 Then Exit While
            writeToString(parCopy, v, z - v + 1, w06.PadRight(z - v + 1, w06))
            v = parCopy.IndexOf("<", z - 1) + 1
        End While
    End Sub

    Public Sub stopThat()
        Debugger.Break()
    End Sub

    ''' <summary>
    ''' Turns one OpenXML paragraph into XLIFF. Each segment found by findSegmentInParagraph becomes
    ''' a trans-unit with a source and an empty target, and surrounding markup becomes skeleton
    ''' comments. If an exception is thrown, debugReport is called and segmentedPar keeps whatever
    ''' was built so far.
    ''' </summary>
    Public Sub segmentOpenXml(ByVal thePar As String, ByRef segmentedPar As String)

        Try


            Dim ind As Integer = 0
            Dim indexBack As Integer = 0
            Dim indXml As Integer
            Dim indTag As Integer = 0
            Dim hasTranslatable As Boolean
            Dim work As String = ""
            Dim par As Integer = 1
            Dim lastTagP As String = ""
            Dim translateP As String = ""
            Dim backP As String = ""
            Dim tagP As String = ""
            Dim tailTagP As String = ""

            thePar = thePar.Trim(allWhite)
            ' Line breaks inside the paragraph XML are removed entirely, so later searches see a
            ' single line.
            If thePar.IndexOf(w13) > -1 Or thePar.IndexOf(w10) > -1 Then
                singleParagraphs(thePar, True)
            End If

            tagP = thePar
            segmentedPar = ""
            Dim isUntranslatable As Boolean = False
            ' isLineBreakInParagraph is shared state. It is reset here and set when the paragraph
            ' holds a soft break, w11, <w:br/> or <w:tab/>.
            isLineBreakInParagraph = False

            If thePar.IndexOf(softBreak) > -1 Then isLineBreakInParagraph = True
            If thePar.IndexOf("<w:br/>") > -1 Then isLineBreakInParagraph = True
            If thePar.IndexOf(w11) > -1 Then isLineBreakInParagraph = True
            If thePar.IndexOf("<w:tab/>") > -1 Then isLineBreakInParagraph = True

            removeRedundantAttributes(thePar)
            indXml = instrTag(1, thePar, "<w:r", 1, False)

            indTag = 0
            If indXml > 0 Then indTag = instrTag(1, thePar, "<w:t", 1, False)
            ' A paragraph with no run, or with a run but no text element, is passed through whole
            ' as one skeleton comment and produces no trans-unit.
            If indTag = 0 Then
                segmentedPar = "<!--WFX" & thePar & "XFW-->" & w1310

                Exit Sub
            End If

            ' Markup before the first run becomes the first unit's leading skeleton.
            backP = thePar.Substring(0, indXml - 1)
            thePar = thePar.Substring(indXml - 1)

            ind = 1

            ' Everything after the last '</w:r>' before '</w:p>' goes to tailTagP and is emitted
            ' after all units; the + 6 steps past '</w:r>'.
            indXml = thePar.IndexOf("</w:p>", 2) + 1
            If indXml > 1 Then
                indTag = thePar.LastIndexOf("</w:r>", indXml - 1) + 1
                If indTag > 0 Then indXml = indTag + 6
                tailTagP = thePar.Substring(indXml - 1)
                thePar = thePar.Substring(0, indXml - 1)
            End If

            ReplaceIfFound(thePar, " >", ">")

            If Not isTranslatable(thePar) Then
                isUntranslatable = True
            Else
                ' work has the same length as thePar but with every tag blanked, so
                ' findSegmentInParagraph sees only text while its offsets still index thePar.
                work = thePar

                ' This double run is necessary. The first round blanks out all paired tags.
                blankOutPairedTags(work, w06)

                ' Then the remaining tags are all blanked out. <A ><B >Hello < / B >< / A > is converted into
                ' <     ><  >Hello <   ><    > and then (after redundance removal >if possible)
                ' <A>Hello < / A >
                blankOutAllTags(work)
            End If

            Dim upperR As Boolean = False
            While docId < 10000
                indexBack = thePar.Length + 1
                tagP = ""
                hasTranslatable = False
                If isUntranslatable = False Then
                    ' and indexBack indicates end of  ind first character of current translatable
                    'all work is blanked out except the first segment
                    findSegmentInParagraph(thePar, work, ind, indexBack, actingAbbreviations(0))
                    ' ind and indexBack are 1-based inclusive bounds, and a segment that is empty
                    ' or does not advance ends the paragraph.
                    If indexBack <= ind Or indexBack < 2 Then Exit While
                    tagP = wMid(thePar, ind, indexBack - ind + 1)

                    If tagP.IndexOf("{pAr}") > -1 Then tagP = tagP.Replace("{pAr}", "")

                    If tagP.IndexOf(softBreak) > -1 Then
                        tagP = wReplace(tagP, softBreak, "<br>")
                    End If

                    ' A user segment break is dropped from the source and recorded as a
                    ' '<userSegmentBreak>' tag in the skeleton after this unit.
                    If tagP.IndexOf(userSegmentBreak) > -1 Then
                        tagP = wReplace(tagP, userSegmentBreak, "")
                        lastTagP = "<userSegmentBreak>" & lastTagP ' alternatively the "&f" symbol is added
                    End If

                    If isTranslatable(tagP) Then
                        ' If the previous segment ended inside an open run, the skeleton closes
                        ' that run and reopens its start up to the end of its <w:t...> tag, and
                        ' w20 marks become run splits. This requires more than 12 characters
                        ' between '<w:r' and the end of the text tag.
                        indXml = instrRevTag(translateP, "<w:r")
                        indTag = instrRevTag(translateP, "</w:r>")
                        If indXml > 0 And indXml > indTag Then
                            indTag = instrTag(indXml, translateP, "<w:t")
                            If indTag > 0 Then indTag = translateP.IndexOf(">", indTag - 1) + 1
                            If indTag - indXml > 12 And indTag <= translateP.Length Then
                                backP = backP & "</w:t></w:r>" & translateP.Substring(indXml - 1, indTag - indXml + 1)
                                ReplaceIfFound(tagP, w20, "</w:t></w:r><w:r><w:t>")
                            End If
                        End If

                        ' Each w20 inside an open text element, with no '</w:t>' since the last
                        ' '<w:t ' or '<w:r ', becomes a close-and-reopen of the run. Any remaining
                        ' w20 are deleted afterwards.
                        indXml = tagP.IndexOf(w20) + 1
                        While indXml > 0
                            indTag = tagP.LastIndexOf("<w:t ", indXml - 1) + 1
                            If indTag = 0 Then indTag = tagP.LastIndexOf("<w:r ", indXml - 1) + 1
                            If indTag > 0 And indTag < indXml Then
                                If wMid(tagP, indTag, indXml - indTag).IndexOf("</w:t>") = -1 Then
                                    tagP = wMid(tagP, 1, indXml - 1) & "</w:t></w:r><w:r><w:t>" & wMid(tagP, indXml + 1)
                                End If
                            End If
                            indXml = indXml + 1
                            indXml = tagP.IndexOf(w20, indXml - 1) + 1
                        End While
                        ReplaceIfFound(tagP, w20, "")

                        indTag = 0
                        ' When no '<w:r' occurs from position 5, the segment lies in a single run.
                        ' Its opening markup goes to the skeleton, the text up to the last
                        ' '</w:t></w:r>' stays as source, and hasTranslatable emits that closing
                        ' pair after the unit.
                        If instrTag(5, tagP, "<w:r", 1, False) = 0 Then
                            indTag = instrTag(1, tagP, "<w:t", 1, False)
                            If indTag > 0 Then indTag = tagP.IndexOf(">", indTag - 1) + 1
                            If indTag > 0 Then
                                backP = backP & wMid(tagP, 1, indTag) & w1310
                                tagP = wMid(tagP, indTag + 1)
                                indXml = tagP.LastIndexOf("</w:t></w:r>") + 1
                                If indXml > 0 Then
                                    tagP = wMid(tagP, 1, indXml - 1)
                                    hasTranslatable = True
                                End If
                            End If
                        End If

                        ' catSourceHeadTag and catSourceTailTag go to the skeleton before and
                        ' after the unit. translateP keeps the pre-XLIFF text for the open-run
                        ' check on the next segment.
                        extractXmlHeadTailtags(tagP)
                        translateP = tagP
                        tagP = tagOpenXMLSegment_To_XLIFF(tagP)
                        If catSourceHeadTag.Length > 0 Then backP = backP & w1310 & catSourceHeadTag
                        If catSourceTailTag.Length > 0 Then lastTagP &= w1310 & catSourceTailTag
                    Else
                        isUntranslatable = True
                    End If
                Else
                    ' For an untranslatable paragraph, the whole remainder is one unit and the
                    ' loop exits after it.
                    tagP = thePar
                    ind = 1
                    indexBack = tagP.Length
                    ReplaceIfFound(tagP, w20, "")
                    translateP = tagP
                End If

                If backP.Length > 0 Then backP = "<!--WFX" & backP & "XFW-->"
                If lastTagP.Length > 0 Then lastTagP = "<!--WFX" & lastTagP & "XFW-->"

                ' Example: with docId 42 and par 1, an untranslatable unit gets id '42-1' and par
                ' becomes 2, while a translatable unit gets '42' and docId becomes 43.
                If isUntranslatable Then
                    backP = backP & "<trans-unit id=" & Chr(34) & docId & "-" & par & Chr(34) & ">" & w1310
                    par = par + 1
                Else
                    backP = backP & "<trans-unit id=" & Chr(34) & docId & Chr(34) & ">" & w1310
                    docId = docId + 1
                    catSourceChars = catSourceChars + convertHTML2Text(tagP).Length
                End If

                If isUntranslatable Then backP = backP.Replace("<trans-unit id=", "<trans-unit type=" & Chr(34) & "untranslatable" & Chr(34) & " id=")
                ' Within a unit the order is leading skeleton, source, empty target, then
                ' lastTagP, all before '</trans-unit>'.
                segmentedPar = segmentedPar & backP & "<source>" & tagP & "</source>" & w1310 & "<target></target>" & w1310 & lastTagP
                If catPretranslateOnOpen AndAlso Not isUntranslatable And tagP.Trim.Length > 1 Then
                    addToDocumentToTranslate(tagP)
                    upperR = True
                End If

                If hasTranslatable Then
                    segmentedPar = segmentedPar & "</trans-unit>" & w1310 & "<!--WFX</w:t></w:r>XFW-->" & w1310
                Else
                    segmentedPar = segmentedPar & "</trans-unit>" & w1310
                End If

                ' Whitespace after the segment is kept as its own skeleton comment, so the next
                ' unit starts on text.
                indexBack = indexBack + 1
                indXml = indexBack
                While listOfWhiteSpaces.IndexOf(wMid(thePar, indXml, 1)) > -1 And indXml < work.Length - 1
                    indXml = indXml + 1
                End While

                tagP = ""
                If indXml > indexBack And indXml < thePar.Length Then
                    segmentedPar = segmentedPar & "<!--WFX" & thePar.Substring(indexBack - 1, indXml - indexBack) & "XFW-->" & w1310
                    indexBack = indXml
                End If
                ' Otherwise the next segment starts at indexBack with empty skeleton buffers.
                If isUntranslatable Or indexBack > work.Length - 2 Then Exit While
                ind = indexBack
                backP = ""
                lastTagP = ""
            End While

            ' Closes the paragraph in originalDocToMT with the marker format align2docs searches
            ' for; docParId 7 writes ' {1007}. '. The marker is written only when a w13 occurs
            ' past position 4 and the marker is absent, but docParId advances whenever a segment
            ' was sent.
            If catPretranslateOnOpen Then
                If upperR Then
                    indTag = originalDocToMT.LastIndexOf(w13) + 1
                    If indTag > 4 AndAlso originalDocToMT.IndexOf("{" & docParId + 1000 & "}") = -1 Then
                        originalDocToMT = originalDocToMT & " {" & docParId + 1000 & "}. "
                    End If
                    docParId = docParId + 1
                End If
            End If

            If tailTagP.Length > 0 Then
                segmentedPar = segmentedPar & "<!--WFX" & tailTagP & "XFW-->" & w1310
            End If

        Catch ex As Exception
            debugReport("Error in Sub segmentOpenXml()")
        End Try
    End Sub

    ''' <summary>
    ''' Adds xml:space="preserve" to &lt;w:t&gt; start tags that lack an xml:space attribute,
    ''' walking forward through thePar. nas, set by grabTag, serves as the tag's position, and start
    ''' moves to nas + 5 after each tag.
    ''' </summary>
    Public Sub preserveSpacesInRuns(ByRef thePar As String)

        If thePar.IndexOf("<") = -1 Then Exit Sub

        Dim tagW As String = ""
        Dim start As Integer
        Dim nas As Integer
        Dim pos As Integer
        Dim z As Integer

        start = 1
        nas = 1

        ' In a paragraph with hyperlinks, the walk stops at a text tag whose run begins after
        ' start when a '<w:hyperlink' lies between start and that tag.
        Dim isHyperLinked As Boolean = thePar.IndexOf("<w:hyperlink") > -1
        While True
            tagW = grabTag(thePar, "<w:t", nas, start)
            ' Tags that already have xml:space are skipped without the exit tests, while z counts
            ' every pass.
            If tagW.IndexOf("xml:space=") > -1 Then
            Else
                If nas = 0 Or tagW.Length < 4 Or z > 32000 Then Exit While
                If isHyperLinked Then
                    ' If there is no hyperlink start between last <w:r> and <w:t>, then we are between two hyperlinks and we stop.
                    pos = instrRevTag(thePar, "<w:r", nas)
                    If pos > start And pos < nas Then
                        pos = thePar.IndexOf("<w:hyperlink", start - 1) + 1
                        If pos > 0 And pos < nas Then
                            Exit While
                        End If
                    End If
                End If
                ' A bare '<w:t>' gets the attribute before '>'; a tag with attributes gets it
                ' right after '<w:t '.
                If tagW = "<w:t>" Then
                    thePar = wReplace(thePar, tagW, wReplace(tagW, "<w:t>", "<w:t xml:space=" & Chr(34) & "preserve" & Chr(34) & ">", 0, 1, 0))
                Else
                    thePar = wReplace(thePar, tagW, wReplace(tagW, "<w:t ", "<w:t xml:space=" & Chr(34) & "preserve" & Chr(34) & " ", 0, 1, 0))
                End If
            End If
            start = nas + 5
            z = z + 1
        End While

    End Sub


End Module
