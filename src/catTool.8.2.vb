' Splits OpenXML (Word) paragraph markup into XLIFF-style trans-unit blocks and keeps everything
' that isn't translatable inside <!--WFX ... XFW--> comments, so the paragraph can later be
' rebuilt. segmentOpenXml drives the process. It moves the markup before the first run and after
' the last run aside, and builds a same-length copy with the tags blanked by blankOutAllTags. It
' then calls findSegmentInParagraph over and over to find each sentence end. The module-level
' state it shares includes docId, docParId, catSourceChars, originalDocToMT,
' isLineBreakInParagraph and the head and tail tags. Helpers in the same module hide a field
' inside a marker comment, add xml:space="preserve" to text elements and refresh the QA label
' text.
Option Strict Off
Option Explicit On

Partial Public Module catTool

    ''' <summary>
    ''' Replaces strT.Length characters of thePar, starting at 1-based startFrom, with a comment
    ''' that holds strT bracketed by two marker characters; inside it, "&lt;", "&gt;", "=", ":" and
    ''' softBreak are swapped for other marker characters so the field no longer reads as markup.
    ''' Example: thePar "ab&lt;w:t&gt;x", strT "&lt;w:t&gt;", startFrom 3 keeps "ab", inserts the
    ''' comment, then keeps "x" from position 8.
    ''' </summary>
    Public Sub replaceField(ByRef thePar As String, ByVal strT As String, ByVal startFrom As Integer)
        ' In the debugger only, a message is shown when strT already holds the opening marker
        ' right after "<!--", meaning the text was wrapped before.
        If strT.IndexOf(Convert.ToChar(&H169C).ToString) > -1 Then
            If strT.IndexOf("<!--" & Convert.ToChar(&H169C).ToString) > -1 And isDebugger Then
                WfMessageBox("replaceField() problem", 0, "+Tools")
            End If
        End If
        Dim strT2 As String = wReplace(strT, "<", Convert.ToChar(&H1699).ToString, 0, 0, 0)
        If strT2.IndexOf(softBreak) > -1 Then strT2 = wReplace(strT2, softBreak, Convert.ToChar(&H1698).ToString, 0, 0, 0)
        strT2 = wReplace(strT2, ">", Convert.ToChar(&H169A).ToString, 0, 0, 0)
        strT2 = wReplace(strT2, "=", Convert.ToChar(&H169B).ToString, 0, 0, 0)
        strT2 = wReplace(strT2, ":", Convert.ToChar(&H169E).ToString, 0, 0, 0)
        ' With startFrom 0 or 1 the field sits at the very start, so no prefix of thePar is kept.
        If startFrom < 2 Then
            'use replaceField(myString, "<w:t>abc</w:t>", pos)
            thePar = "<!--" & Convert.ToChar(&H169C).ToString & strT2 & Convert.ToChar(&H169D).ToString & "-->" _
            & wMid(thePar, startFrom + strT.Length, -1)
        Else
            thePar = wMid(thePar, 1, startFrom - 1) _
            & "<!--" & Convert.ToChar(&H169C).ToString & strT2 _
            & Convert.ToChar(&H169D).ToString & "-->" & wMid(thePar, startFrom + strT.Length, -1)

        End If

    End Sub

    ''' <summary>
    ''' Overwrites every "&lt;...&gt;" span, brackets included, with w06 characters of the same
    ''' length, so the copy keeps thePar's positions while tags can no longer match text searches.
    ''' Example: "a&lt;b&gt;c" has "&lt;b&gt;" at 2..4, which becomes three w06 characters.
    ''' </summary>
    Public Sub blankOutAllTags(ByRef parCopy As String)
        'Blank out all tags
        Dim pos As Integer = parCopy.IndexOf("<") + 1
        Dim pos2 As Integer
        While pos > 0
            pos2 = parCopy.IndexOf(">", pos - 1) + 1
            ' The scan ends at a "<" with no ">" at least two places later, such as "<>" or an
            ' unclosed tag, leaving the rest untouched.
            If pos2 > pos + 1 Then
                writeToString(parCopy, pos, pos2 - pos + 1, w06.PadRight(pos2 - pos + 1, CChar(w06)))
            Else
                Exit Sub
            End If
            ' The search resumes at the closing bracket, which has already been blanked, so it
            ' finds the next tag.
            pos = parCopy.IndexOf("<", pos2 - 1) + 1
        End While
    End Sub

    ''' <summary>
    ''' Breaks into an attached debugger when called.
    ''' </summary>
    Public Sub stopThat()
        System.Diagnostics.Debugger.Break()
    End Sub

    ''' <summary>
    ''' Builds segmentedPar as a sequence of WFX comments and trans-unit blocks, each with a
    ''' &lt;source&gt; and an empty &lt;target&gt;. Translatable units consume docId; untranslatable
    ''' ones are numbered from docId by translatableSegments. Positions are 1-based and refer to
    ''' thePar after the leading markup is cut; parCopy is the same text with tags blanked, so
    ''' indexes found in parCopy apply to thePar.
    ''' </summary>
    Public Sub segmentOpenXml(ByVal thePar As String, ByRef segmentedPar As String)
        Try
            Dim sourceStartPos As Integer = 0
            Dim textStartPos As Integer = 0
            Dim runStartPos As Integer
            Dim textStartPos2 As Integer = 0
            Dim hasFormatting As Boolean
            Dim parCopy As String = ""
            Dim translatableSegments As Integer = 1
            Dim addToMt As Boolean = False
            Dim srcSegmentCopy As String = ""
            Dim segmentSource As String = ""
            Dim runStart As String = ""
            Dim endTag As String = ""
            Dim runEnd As String = ""
            Dim isUntranlatable As Boolean


            ' Paragraphs containing w13 or w10 are first passed through singleParagraphs.
            thePar = thePar.Trim(allWhite)
            If thePar.IndexOf(w13) > -1 Or thePar.IndexOf(w10) > -1 Then singleParagraphs(thePar, True, False)
            srcSegmentCopy = thePar
            segmentedPar = ""
            isUntranlatable = False

            ' isLineBreakInParagraph is module-level and reset here, so it reflects only this
            ' paragraph: softBreak, <w:br/>, w11 or <w:tab/> set it.
            isLineBreakInParagraph = False
            If thePar.IndexOf(softBreak) > -1 Then
                isLineBreakInParagraph = True
            End If
            If thePar.IndexOf("<w:br/>") > -1 Then
                isLineBreakInParagraph = True
            End If
            If thePar.IndexOf(w11) > -1 Then
                isLineBreakInParagraph = True
            End If
            If thePar.IndexOf("<w:tab/>") > -1 Then
                isLineBreakInParagraph = True
            End If

            removeRedundantAttributes(thePar)

            ' instrTag returns a 1-based position or 0; a <w:t is looked for only when a run
            ' exists.
            runStartPos = instrTag(1, thePar, "<w:r", 1, False)
            textStartPos2 = 0
            If runStartPos > 0 Then
                textStartPos2 = instrTag(1, thePar, "<w:t", 1, False)
            End If

            ' A paragraph without runs or text becomes a single WFX comment with no trans-unit,
            ' and docId does not change.
            If textStartPos2 = 0 Then 'no text in paragraph
                segmentedPar = "<!--WFX" & thePar & "XFW-->" & w1310
                Exit Sub
            End If

            ' runStart keeps the paragraph opening and its properties before the first run; from
            ' here on thePar begins at the first run.
            runStart = thePar.Substring(0, runStartPos - 1)
            thePar = thePar.Substring(runStartPos - 1)
            sourceStartPos = 1

            'get last part of string separated from translatable text
            runStartPos = thePar.IndexOf("</w:p>", 2) + 1
            ' When "</w:p>" is found, the cut is made right after the last "</w:r>" before it, or
            ' at "</w:p>" itself if there is none; runEnd keeps that tail and is emitted after all
            ' units.
            If runStartPos > 1 Then 'check that it is still the first paragraph
                textStartPos2 = thePar.LastIndexOf("</w:r>", runStartPos - 1) + 1
                If textStartPos2 > 0 Then
                    runStartPos = textStartPos2 + "</w:r>".Length
                End If
                runEnd = thePar.Substring(runStartPos - 1)
                thePar = thePar.Substring(0, runStartPos - 1)
            End If
            replaceIfFound(thePar, " >", ">", 0)

            ' An untranslatable paragraph produces one untranslatable unit; otherwise parCopy is
            ' built with paired tags and then all remaining tags blanked, keeping the length of
            ' thePar.
            If Not isTranslatable(thePar) Then
                isUntranlatable = True
            Else
                parCopy = thePar
                blankOutPairedTags(parCopy, CChar(w06))
                blankOutAllTags(parCopy)
            End If

            addToMt = False
            ' Each pass emits one trans-unit; the loop leaves when no segment end lies beyond the
            ' start, after an untranslatable unit, or when the end of parCopy is reached.
            While docId < 10000
                textStartPos = thePar.Length + 1
                srcSegmentCopy = ""
                hasFormatting = False
                If Not isUntranlatable Then
                    ' textStartPos receives the 1-based position of the segment's last character.
                    findSegmentInParagraph(thePar, parCopy, sourceStartPos, textStartPos, actingAbbreviations(0))
                    If textStartPos <= sourceStartPos Or textStartPos < 2 Then
                        Exit While
                    End If
                    ' The segment is inclusive at both ends: start 1 and end 20 give 20
                    ' characters.
                    srcSegmentCopy = wMid(thePar, sourceStartPos, textStartPos - sourceStartPos + 1)
                    If srcSegmentCopy.IndexOf("{pAr}") > -1 Then
                        'internal note saved as {nOt}{/nOt} or {pAr} paragraph group.
                        srcSegmentCopy = srcSegmentCopy.Replace("{pAr}", "")
                    End If
                    If srcSegmentCopy.IndexOf(softBreak) > -1 Then
                        srcSegmentCopy = wReplace(srcSegmentCopy, softBreak, "<br>", 0, 0, 0)
                    End If
                    ' The user break is removed from the source but kept in the trailing WFX
                    ' comment through endTag.
                    If srcSegmentCopy.IndexOf(userSegmentBreak) > -1 Then
                        srcSegmentCopy = wReplace(srcSegmentCopy, userSegmentBreak, "", 0, 0, 0)
                        endTag = "<userSegmentBreak>" & endTag
                    End If
                    If isTranslatable(srcSegmentCopy) Then
                        ' segmentSource holds the previous pass's OpenXML segment. If its last
                        ' "<w:r" opens after its last "</w:r>", that segment ended inside a run,
                        ' so runStart closes the run and reopens it with the same markup. This
                        ' happens only when that opening spans more than 12 characters; a bare
                        ' "<w:r><w:t>" gives 9.
                        runStartPos = instrRevTag(segmentSource, "<w:r", 0)

                        textStartPos2 = instrRevTag(segmentSource, "</w:r>", 0)
                        If runStartPos > 0 And runStartPos > textStartPos2 Then
                            textStartPos2 = instrTag(runStartPos, segmentSource, "<w:t", 1, False)
                            If textStartPos2 > 0 Then textStartPos2 = segmentSource.IndexOf(">", textStartPos2 - 1) + 1
                            If textStartPos2 - runStartPos > 12 Then
                                runStart &= "</w:t></w:r>" & wMid(segmentSource, runStartPos, textStartPos2 - runStartPos + 1)
                                replaceIfFound(srcSegmentCopy, w20, "</w:t></w:r><w:r><w:t>", 0)
                            End If
                        End If
                        'Insert missing run codes around w:p     </w:r><w:r></w:r>
                        runStartPos = srcSegmentCopy.IndexOf(w20) + 1
                        While runStartPos > 0
                            textStartPos2 = srcSegmentCopy.LastIndexOf("<w:t ", runStartPos - 1) + 1
                            If textStartPos2 = 0 Then textStartPos2 = srcSegmentCopy.LastIndexOf("<w:r ", runStartPos - 1) + 1
                            If textStartPos2 > 0 And textStartPos2 < runStartPos Then
                                If wMid(srcSegmentCopy, textStartPos2, runStartPos - textStartPos2).IndexOf("</w:t>") = -1 Then
                                    srcSegmentCopy = wMid(srcSegmentCopy, 1, runStartPos - 1) & "</w:t></w:r><w:r><w:t>" _
                                     & wMid(srcSegmentCopy, runStartPos + 1, -1)
                                End If
                            End If
                            runStartPos += 1
                            runStartPos = srcSegmentCopy.IndexOf(w20, runStartPos - 1) + 1
                        End While
                        replaceIfFound(srcSegmentCopy, w20, "", 0)

                        textStartPos2 = 0
                        ' A second "<w:r" found from position 5 means the segment spans runs. With
                        ' one run, its opening markup up to the <w:t ...> ">" moves into runStart
                        ' and the final </w:t></w:r> is dropped; hasFormatting makes the closing
                        ' be re-emitted after the unit.
                        If instrTag(5, srcSegmentCopy, "<w:r", 1, False) = 0 Then 'pos is > 0 if two runs are present in a segment
                            textStartPos2 = instrTag(1, srcSegmentCopy, "<w:t", 1, False)
                            If textStartPos2 > 0 Then
                                textStartPos2 = srcSegmentCopy.IndexOf(">", textStartPos2 - 1) + 1
                            End If
                            If textStartPos2 > 0 Then
                                runStart &= wMid(srcSegmentCopy, 1, textStartPos2) & w1310
                                srcSegmentCopy = wMid(srcSegmentCopy, textStartPos2 + 1, -1)
                                'This gets the last sentence of a paragraph.
                                runStartPos = srcSegmentCopy.LastIndexOf("</w:t></w:r>") + 1
                                If runStartPos > 0 Then
                                    'drop </w:t></w:r> from end of sentence
                                    srcSegmentCopy = wMid(srcSegmentCopy, 1, runStartPos - 1)
                                    hasFormatting = True
                                End If
                            End If
                        End If

                        extractXmlHeadTailtags(srcSegmentCopy)


                        ' The OpenXML form is kept before the conversion for the run check on the
                        ' next pass.
                        segmentSource = srcSegmentCopy
                        'convert to XLIFF
                        srcSegmentCopy = tagOpenXMLSegment_To_XLIFF(srcSegmentCopy)

                        ' The head and tail tags that extractXmlHeadTailtags set aside are moved
                        ' into the WFX comments around the unit.
                        If catSourceHeadTag.Length > 0 Then runStart &= w1310 & catSourceHeadTag
                        If catSourceTailTag.Length > 0 Then endTag &= w1310 & catSourceTailTag
                    Else
                        isUntranlatable = True
                    End If

                Else
                    ' An untranslatable paragraph becomes one unit holding all of thePar, with w20
                    ' removed.
                    srcSegmentCopy = thePar
                    sourceStartPos = 1
                    textStartPos = srcSegmentCopy.Length
                    replaceIfFound(srcSegmentCopy, w20, "", 0)
                    segmentSource = srcSegmentCopy
                End If
                ' These are wrapped before the trans-unit opening is appended, so the <trans-unit>
                ' tag itself stays outside the comment.
                If runStart.Length > 0 Then
                    runStart = "<!--WFX" & runStart & "XFW-->"
                End If
                If endTag.Length > 0 Then
                    endTag = "<!--WFX" & endTag & "XFW-->"

                End If
                ' Example: with docId 42, untranslatable units get ids "42-1", "42-2" and docId
                ' stays at 42; a translatable unit gets "42", raises docId to 43 and adds its
                ' plain-text length to catSourceChars.
                If isUntranlatable Then
                    runStart &= "<trans-unit id=""" & docId & "-" & translatableSegments & """>" & w1310
                    translatableSegments += 1
                Else
                    runStart &= "<trans-unit id=""" & docId & """>" & w1310
                    docId += 1 'It only increases the count of translatable segment Id
                    catSourceChars += convertHTML2Text(srcSegmentCopy).Length
                End If
                If isUntranlatable Then runStart = runStart.Replace("<trans-unit id=", "<trans-unit type=""untranslatable"" id=")
                segmentedPar &= runStart & "<source>" & srcSegmentCopy & "</source>" & w1310 _
                & "<target></target>" & w1310 & endTag


                ' Only translatable sources longer than one character after trimming are queued
                ' for machine translation.
                If catPretranslateOnOpen Then
                    If Not isUntranlatable And srcSegmentCopy.Trim.Length > 1 Then
                        addToDocumentToTranslate(srcSegmentCopy)
                        addToMt = True
                    End If
                End If

                If hasFormatting Then
                    segmentedPar &= "</trans-unit>" & w1310 & "<!--WFX</w:t></w:r>XFW-->" & w1310
                Else
                    segmentedPar &= "</trans-unit>" & w1310
                End If

                ' Whitespace after the segment goes into its own WFX comment, outside any unit.
                ' Example: the segment ends at 20 and positions 21–22 are spaces, so the comment
                ' holds 2 characters and the next segment starts at 23.
                textStartPos += 1
                runStartPos = textStartPos
                While listOfWhiteSpaces.IndexOf(wMid(thePar, runStartPos, 1)) > -1 And runStartPos < parCopy.Length - 1
                    runStartPos += 1
                End While
                srcSegmentCopy = ""
                If runStartPos > textStartPos Then
                    segmentedPar &= "<!--WFX" & wMid(thePar, textStartPos, runStartPos - textStartPos) & "XFW-->" & w1310 ' put blank spaces after translatable segment
                    textStartPos = runStartPos
                End If
                If isUntranlatable Or textStartPos > parCopy.Length - 2 Then
                    Exit While
                End If
                sourceStartPos = textStartPos
                runStart = ""
                endTag = ""

            End While
            ' Once per paragraph that queued text, a " {n}. " marker with n = docParId + 1000
            ' (docParId 5 gives {1005}) is appended if absent. This happens only when the last w13
            ' in originalDocToMT lies past position 4; docParId advances either way.
            If catPretranslateOnOpen Then
                If addToMt Then
                    textStartPos2 = originalDocToMT.LastIndexOf(w13) + 1
                    If textStartPos2 > 4 Then
                        If originalDocToMT.IndexOf("{" & docParId + 1000 & "}") = -1 Then
                            originalDocToMT &= " {" & docParId + 1000 & "}. "
                        End If
                    End If
                    docParId += 1
                End If
            End If

            If runEnd.Length > 0 Then segmentedPar &= "<!--WFX" & runEnd & "XFW-->" & w1310

        Catch ex As Exception
            debugReport("Error in Sub segmentOpenXml()", "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds xml:space="preserve" to each &lt;w:t&gt; tag that has no xml:space attribute, so Word
    ''' keeps leading and trailing spaces in the text.
    ''' </summary>
    Public Sub preserveSpacesInRuns(ByRef thePar As String)
        If thePar.IndexOf("<") = -1 Then Exit Sub
        Dim pos As Integer
        Dim pos2 As Integer
        Dim i As Integer
        Dim pos3 As Integer
        Dim tag As String = ""
        Dim isHiperlink As Boolean
        pos = 1
        pos2 = 1
        ' When the paragraph has a hyperlink, the routine stops at the first text tag whose run
        ' lies after a <w:hyperlink opening since pos, leaving that tag and all later ones
        ' unchanged.
        isHiperlink = thePar.IndexOf("<w:hyperlink") > -1

        While 1 = 1
            tag = grabTag(thePar, "<w:t", pos2, pos, 0)
            If tag.IndexOf("xml:space=") = -1 Then
                ' The loop stops when grabTag finds no further tag (pos2 0 or a tag shorter than 4
                ' characters) or after 32000 passes.
                If pos2 = 0 Or tag.Length < 4 Or i > 32000 Then Exit Sub
                If isHiperlink Then
                    'check if the run belongs to the hyperlink
                    pos3 = instrRevTag(thePar, "<w:r", pos2)
                    If pos3 > pos And pos3 < pos2 Then
                        pos3 = thePar.IndexOf("<w:hyperlink", pos - 1) + 1
                        If pos3 > 0 And pos3 < pos2 Then Exit Sub
                    End If
                End If
                ' If tag contains "xml:space=" then it is OK
                If tag = "<w:t>" Then
                    ' The edited tag replaces every occurrence of the same tag text in thePar, not
                    ' just the one found.
                    thePar = wReplace(thePar, tag, wReplace(tag, "<w:t>", "<w:t xml:space=""preserve"">", 0, 1, 0), 0, 0, 0)
                Else
                    thePar = wReplace(thePar, tag, wReplace(tag, "<w:t ", "<w:t xml:space=""preserve"" ", 0, 1, 0), 0, 0, 0)
                End If
            End If
            ' The next search starts 5 characters past this tag's start, beyond "<w:t".
            pos = pos2 + 5

            i += 1

        End While
    End Sub
    ''' <summary>
    ''' Sets posOfESP to the 1-based position of the last character of the sentence starting at
    ''' segStartPos. For each break character, parCopy is scanned for a candidate that the rules
    ''' below accept; the smallest accepted end over all break characters wins. Trailing whitespace
    ''' is then trimmed off.
    ''' </summary>
    Public Sub findSegmentInParagraph(ByVal thePar As String, ByVal parCopy As String, ByVal segStartPos As Integer, ByRef posOfESP As Integer, ByVal theAbbreviations As String)
        'The end of the translatable segment is the end of translatable sentence
        'or when the next tag after the end of a sentence is CR or space plus CR.
        Try


            Dim j, k As Integer
            Dim isAllTranslatable As Boolean
            Dim pos, pos2, pos3, x, posPrev, posAfter As Integer
            Dim parWord As String = ""

            ' An empty or one-character copy falls back to thePar, with tags left in place.
            If parCopy.Length < 2 Then parCopy = thePar
            posOfESP = thePar.Length + 1

            ' "{pAr}" markers override the sentence rules: the segment ends on the last character
            ' of the next marker (pos + 4), or at the end of the paragraph when none follows.
            If thePar.IndexOf("{pAr}") > -1 Then
                pos = thePar.IndexOf("{pAr}", segStartPos - 1) + 1
                If pos > 0 Then
                    posOfESP = pos + 4
                Else
                    posOfESP = thePar.Length
                End If
                Exit Sub
            End If

            If segmentAtParagraphs Then posOfESP = thePar.Length : Exit Sub

            isAllTranslatable = False

            For x = 1 To ListOfSegmentBreaks.Length
                isAllTranslatable = False
                j = thePar.Length
                k = segStartPos
                While 1 = 1
                    If k < 1 Then Exit While
                    ' A break character at position 1 or within the last three characters ends the
                    ' search for that character.
                    pos = parCopy.IndexOf(wMid(ListOfSegmentBreaks, x, 1), k - 1) + 1
                    If pos < 2 Or pos > parCopy.Length - 3 Then 'No punctuation found for a translatable sentence.
                        Exit While
                    End If
                    pos2 = pos + 1
                    ' The characters after the break whose wAscW value is below 8 are skipped to
                    ' reach the real next character.
                    While wAscW(wMid(parCopy, pos2, 1)) < 8
                        If pos2 >= parCopy.Length Then Exit While
                        pos2 += 1
                    End While
                    ' A break with nothing after it but those characters, within the last two
                    ' positions, always ends the sentence.
                    If pos2 > parCopy.Length - 2 Then
                        isAllTranslatable = True
                    Else
						' A soft or user break at or right after the break character, or language
						' family 3, ends the sentence; pos2 steps back so the next character is
						' excluded. For soft breaks this applies only when "§" is in
						' ListOfSegmentBreaks.
						If softBreak.IndexOf(wMid(parCopy, pos, 1)) > -1 _
						Or softBreak.IndexOf(wMid(parCopy, pos2, 1)) > -1 _
						Or (languageFamily(0) = 3) Then
							If ListOfSegmentBreaks.IndexOf("§") > -1 Then
		                        isAllTranslatable = True
								pos2 -= 1
							End If
						End If
                        If userSegmentBreak.IndexOf(wMid(parCopy, pos, 1)) > -1 _
                        Or userSegmentBreak.IndexOf(wMid(parCopy, pos2, 1)) > -1 _
                        Or (languageFamily(0) = 3) Then
                            isAllTranslatable = True
                            pos2 -= 1
                        End If
                    End If

                    ' Otherwise a space or w160 must follow. Under the no-caps rule that is
                    ' enough. Otherwise the next character must equal its upper case: "end. The"
                    ' ends a sentence but "see. the" does not, and digits also pass.
                    If Not isAllTranslatable Then
                        If (" " & w160).IndexOf(wMid(parCopy, pos2, 1)) > -1 Then '
                            If languageRuleNoCaps(0) Then
                                isAllTranslatable = True
                                pos2 -= 1
                            Else
                                posAfter = pos2 + 1
                                While wAscW(wMid(parCopy, posAfter, 1) & " ") < 8
                                    If posAfter >= parCopy.Length - 1 Then Exit While
                                    posAfter += 1
                                End While
								isAllTranslatable = wMid(parCopy, posAfter, 1).ToUpper = wMid(parCopy, posAfter, 1)
                            End If
                        End If
                    End If

                    ' For a period, the word is taken back to the last space or w20, with w06 and
                    ' w20 stripped. theAbbreviations is searched as ",word,". When another period
                    ' follows within five places, as in "e.g.", the longer span is tried first
                    ' and, if listed, the end moves past it.
                    If isAllTranslatable And pos > 1 And wMid(ListOfSegmentBreaks, x, 1) = "." Then
                        pos3 = parCopy.LastIndexOf(" ", pos - 1) + 1
                        posAfter = parCopy.LastIndexOf(w20, pos - 1) + 1
                        If posAfter > pos3 Or pos3 = 0 Then pos3 = posAfter
                        posPrev = 0
                        If pos3 > 0 And wMid(thePar, pos, 1) = "." And isAllTranslatable Then
                            ' it may not work when: pos3 > 8 And wMid(parCopy, pos3 - 8, 9) = "</w:r><w:r"
                            If pos2 - pos3 - 1 > 0 Then
                                parWord = wReplace(wMid(parCopy, pos3 + 1, pos2 - pos3 - 1), w06, "", 0, 0, 0)
                                parWord = wReplace(parWord, w20, "", 0, 0, 0)
                            Else
                                parWord = "lk!:io"
                            End If
                            posAfter = parCopy.IndexOf(".", pos2 - 1) + 1
                            If pos3 < parCopy.Length - 4 And posAfter > 0 And posAfter < pos2 + 5 Then
                                Aligner.Zs1 = wReplace(wMid(parCopy, pos3 + 1, posAfter - pos3), w06, "", 0, 0, 0)
                                Aligner.Zs1 = wReplace(Aligner.Zs1, w20, "", 0, 0, 0)
                                If Aligner.Zs1.Length > 0 And theAbbreviations.IndexOf("," & Aligner.Zs1 & ",") > -1 Then
                                    pos2 = posAfter + 1
                                    parWord = Aligner.Zs1.Trim
                                End If
                            End If

                            If theAbbreviations Is Nothing Then
                                theAbbreviations = ""
                            End If
                            ' A listed abbreviation blocks the break unless it is a single capital
                            ' initial. Such an initial still breaks unless the words before and
                            ' after it are both capitalised, so "said John F. Kennedy" stays one
                            ' sentence.
                            If theAbbreviations.IndexOf("," & parWord & ",") > -1 Then
                                isAllTranslatable = False 'May be an abbreviation if it is one letter long
                                If "§A.§B.§C.§D.§E.§F.§G.§H.§I.§J.§K.§L.§M.§N.§O.§P.§Q.§R.§S.§T.§U.§V.§W.§X.§Y.§Z.§".IndexOf(parWord) > -1 Then
                                    isAllTranslatable = True
                                    posPrev = parCopy.LastIndexOf(" ", pos3 - 2) + 1
                                    posAfter = parCopy.LastIndexOf(w06, pos3 - 2) + 1
                                    If posAfter > 0 And posAfter > posPrev Or posPrev = 0 Then posPrev = posAfter
                                    If posPrev = 0 Then posPrev = 1
                                    If parWord.Length = 2 And "ABCDEFGHIJKLMNOPQRSTUVWXYZ".IndexOf(wMid(parCopy, posPrev + 1, 1)) > -1 Then
                                        'this part do not work from the beginning of a sentence after a period.
                                        posPrev = parCopy.IndexOf(" ", pos3) + 1
                                        posAfter = parCopy.IndexOf(w06, pos3) + 1
                                        If posAfter > 0 And posAfter < posPrev Then posPrev = posAfter
                                        If posPrev = 0 Then posPrev = parCopy.Length - 1
                                        If "ABCDEFGHIJKLMNOPQRSTUVWXYZ".IndexOf(wMid(parCopy, posPrev + 1, 1)) > -1 Then isAllTranslatable = False
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' An accepted end counts only if the text from segStartPos up to it passes
                    ' isTranslatable; otherwise the search continues after it.
                    If isAllTranslatable And pos2 > segStartPos Then
                        'only calls isTranslatable() when isAllTranslatable  and pos2 > segStartPos (end of segment greater that segment start)
                        If isTranslatable(wMid(parCopy, segStartPos, pos2 - segStartPos)) Then
                            j = pos2
                            Exit While
                        End If
                    End If
                    'end of translatable sentence found.Now get the next sentence

                    If pos2 <= k Then pos2 = k + 1
                    ' k always moves forward at least one place past the previous start, so the
                    ' inner loop cannot revisit the same break.
                    k = pos2 + 1

                End While
                ' The earliest end over all break characters is kept.
                If j < posOfESP Then posOfESP = j
            Next

            ' Whitespace is trimmed backwards, but never past segStartPos or below position 3.
            If posOfESP > 1 Then
                While listOfWhiteSpaces.IndexOf(wMid(thePar, posOfESP, 1)) > -1 And posOfESP > 2 And posOfESP > segStartPos
                    posOfESP -= 1
                End While
            End If
            ' An end before the start means the rest of the paragraph is taken.
            If posOfESP < segStartPos Then
                posOfESP = parCopy.Length
            End If
        Catch ex As Exception
            debugSub(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds Solnorix.LabelQAtape from QAreturns, joining the second tab-separated field of each
    ''' entry longer than 3 characters with " ~ ". Scanning ends at the first shorter entry past
    ''' index 5.
    ''' </summary>
    Public Sub QAtapeRefresh()
        Dim i As Integer = 0
        Dim newQAtp As String = ""

        'Avoids an index error when Excel closes without saving.
        If QAreturns Is Nothing Then resetStringArray(QAreturns, 5000, False)
        With Solnorix.LabelQAtape
            If Not .Visible Then .Visible = True
            For i = 0 To QAreturns.Length - 1
                If QAreturns(i) Is Nothing Then QAreturns(i) = ""
                If QAreturns(i).Length > 3 Then
                    zh = QAreturns(i).Split(cTab)
                    newQAtp &= zh(1) & " ~ "
                Else
                    If i > 5 Then Exit For
                End If
            Next

            ' The length limit is 150 characters when fnPtr(fileChannel, 10) is 1, otherwise 300.
            If fnPtr(fileChannel, 10) = 1 Then
                i = 150
            Else
                i = 300
            End If
            ' Above the limit, up to 10 passes delete the text from gloArrow to "~§" to shorten
            ' the list.
            If newQAtp.Length > i Then 'Display a maximum of, at least, tree guesses with more than one letter.
                i = newQAtp.IndexOf(gloArrow) + 1
                Dim loop1 As Integer = 0
                While i > 0 And loop1 < 10
                    ' DeleteBetween won't work if gloArrow Is more than one character
                    DeleteBetween(newQAtp, gloArrow, "~§", 0, 0)
                    i = newQAtp.IndexOf(gloArrow) + 1
                    loop1 += 1
                End While
            End If
            replaceIfFound(newQAtp, "Glo:", "", 0)
            replaceIfFound(newQAtp, "~§", "", 0)
            ' A trailing ", " within the last four characters, or a "~" within the last two, is
            ' cut off. Example: "a ~ b ~ " (8 characters) has "~" at 7, so the text becomes "a ~ b
            ' ".
            If newQAtp.Length > 4 Then
                i = newQAtp.LastIndexOf(", ") + 1
                If i > newQAtp.Length - 5 Then newQAtp = wMid(newQAtp, 1, i - 1)
                i = newQAtp.LastIndexOf("~") + 1
                If i > newQAtp.Length - 3 Then newQAtp = wMid(newQAtp, 1, i - 1)
            End If
            .Text = newQAtp
        End With

    End Sub

End Module
