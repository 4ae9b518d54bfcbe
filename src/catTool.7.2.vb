' Prepares the grid-based segment editor and moves document text to and from machine translation.
' addToDocumentToTranslate collects cleaned paragraphs into originalDocToMT. preMachineTranslate
' sends that text in chunks on MT channel 20 and gathers the results in targetDocAfterMT. Once the
' source text is used up, it calls align2docs, which pairs the numbered {1000+n} markers in source
' and target and stores tab-separated pairs in a cache file and in cacheAliMT.
' findMatchesInAlignedTM later looks up a segment in cacheAliMT and puts its tags back with
' restoreTagsFromDoc. strBuildAlign must be created before align2docs appends to it;
' preMachineTranslate does this.
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions

Partial Public Module catTool

    ''' <summary>
    ''' Builds previewHTMLroot the first time it is found empty and warns once about differing
    ''' language pairs. In auto mode it then opens the translation unit directly. Otherwise it first
    ''' pads and enlarges the current grid row and lays the two web browsers over it.
    ''' </summary>
    Public Sub CATLoad()
        Dim aa, i, pInt, x As Integer
        Dim tabId1 As String = ""
        Dim tSpan As String = ""
        Dim zoomVal As String = ""

        pInt = 0
        ' The preview markup is built only while previewHTMLroot is empty, so later calls reuse
        ' it. The table tag it opens is not closed here.
        If previewHTMLroot = "" Then
            previewHTMLroot = "<html style=" & Chr(34) & "height:95%; width:95%;" & Chr(34) & ">"
            previewHTMLroot = previewHTMLroot & "<head><script type='text/javascript'>function getTableHeight() {var rect=document.getElementById('docTable').getClientRects(); var i=rect[0].bottom - rect[0].top; return i;}</script></head>"

            zoomVal = 88 + (ptFontSize * 4)
            zoomVal = "zoom: " & zoomVal
            tabId1 = docCSS
            ' DeleteBetween works on the copy in tabId1, so docCSS itself is never changed here.
            ' The font size then comes only from the zoom value.
            DeleteBetween(tabId1, "font-size", ";", 0, 0)
            previewHTMLroot = previewHTMLroot & "<body style=" & Chr(34) & "margin: 0px; padding:0px; " & tabId1 & zoomVal & "%;" & Chr(34) & ">"
            If paragraphStyle Is Nothing Then
                paragraphStyle = ""
            End If
            If paragraphStyle.Length > 0 Then
                zoomVal = " style=" & Chr(34) & paragraphStyle & w34
            Else
                zoomVal = " style=" & Chr(34)
            End If
            previewHTMLroot = previewHTMLroot & "<table id=" & Chr(34) & "docTable" & Chr(34) & zoomVal & " width:100%; " & Chr(34) & ">"

            previewHTMLroot = previewHTMLroot & "<tr><td style=" & Chr(34) & "border-spacing: 0; border-collapse: collapse; width:100%; padding: 8px,15px,0px,8px;" & Chr(34) & " id=sEgSoUrCe>" & "<hr></td></tr>"

        End If
        translationInProgress = True
        ' thisTMindex(1) is forced to at least two characters (two Chr(1)) when it is Nothing or
        ' shorter.
        If thisTMindex(1) Is Nothing Then thisTMindex(1) = Chr(1).ToString() & Chr(1).ToString()
        If thisTMindex(1).Length < 2 Then
            thisTMindex(1) = Chr(1).ToString() & Chr(1).ToString()
        End If

        'Check that the MT engine is from a compatible language
        '======================================================
        aa = 0
        ' IndexOf(...)+1 <> 1 means the first two letters of the user's code do not start the
        ' engine's code, compared without case. For example, "en-US" against "EN..." matches at
        ' index 0, so aa stays 0.
        If userSourceLang.Length > 1 And flObject(mtFnnb).bSourceLang.IndexOf(wMid(userSourceLang, 1, 2), 0, StringComparison.OrdinalIgnoreCase) + 1 <> 1 Then
            aa = 1
        End If

        If userTargetLang.Length > 1 And flObject(mtFnnb).bTargetLang.IndexOf(wMid(userTargetLang, 1, 2), 0, StringComparison.OrdinalIgnoreCase) + 1 <> 1 Then
            aa = 1
        End If

        ' wasLngWarned is only set here, never cleared, so the message appears at most once while
        ' it stays True.
        If aa = 1 And wasLngWarned = False Then
            wasLngWarned = True
            tabId1 = flObject(mtFnnb).bSourceLang & " > " & flObject(mtFnnb).bTargetLang
            tabId1 = tabId1.Trim()
            tSpan = userSourceLang & " > " & userTargetLang
            tSpan = tSpan.Trim()
            ' " > " alone is 3 characters, so the message needs real codes on both sides. For
            ' example, "en > de" is 7 characters and passes.
            If tSpan.Length > 6 And tabId1.Length > 6 Then
                WfMessageBox("The current Translation Memory's language codes: " & tabId1 & "~~are different from the XLIFF document's language codes: " & tSpan & ".~~This is not a big problem with +Tools. However, you may want to correct that later.", 0, "+Tools")
            End If
        End If

        If autoMode <> 0 Then
            openTranslationUnit()
        Else
            With Solnorix.DGV
                webTuRatio = 0
                ' fnPtr(fileChannel, 0) is used as the current row index. The longer of source and
                ' target is kept, and pInt records which column it came from.
                tabId1 = .Rows(fnPtr(fileChannel, 0)).Cells(gridSourceIdx).Value.ToString
                tSpan = .Rows(fnPtr(fileChannel, 0)).Cells(gridTargetIdx).Value.ToString
                pInt = gridSourceIdx
                If tSpan.Length > tabId1.Length Then
                    tabId1 = tSpan
                    pInt = gridTargetIdx
                End If
                If tabId1.IndexOf(w1310) > -1 Then tabId1 = wReplace(tabId1, w1310, "", 0, 0, 0)
                ' fnPtr(fileChannel, 10) = 1 selects the side-by-side layout (threshold 70). Any
                ' other value stacks source over target (threshold 140).
                If fnPtr(fileChannel, 10) = 1 Then
                    aa = 70
                Else
                    aa = 140
                End If

                If tabId1.Length > aa Or fnPtr(fileChannel, 10) = 1 Then
                    tabId1 = tabId1 & textBlankLine
                    If tabId1.Length > 768 Then tabId1 = tabId1 & textBlankLine
                End If
                If fnPtr(fileChannel, 10) = 1 Then
                    .Rows(fnPtr(fileChannel, 0)).Cells(pInt).Value = tabId1 & textBlankLine & textBlankLine & textBlankLine
                Else
                    .Rows(fnPtr(fileChannel, 0)).Cells(pInt).Value = tabId1 & textBlankLine & textBlankLine & textBlankLine & textBlankLine
                End If
                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                .AutoResizeRows()
                'Repositioniere den Webbrowser im Raster
                aa = 0
                ' Column 0's width shifts the browsers only when numbers are shown. Otherwise the
                ' column is hidden and the offset stays 0.
                If catShowNumbers = True Then
                    aa = .Columns(0).Width
                Else
                    .Columns(0).Visible = False
                End If
                Solnorix.WebBrowserSource.Left = .Left + aa + 1
                If fnPtr(fileChannel, 10) = 1 Then aa = aa + .Columns(1).Width
                Solnorix.WebBrowserTarget.Left = .Left + aa + 1

                aa = .Rows(fnPtr(fileChannel, 0)).Height
                ' With Option Strict Off, aa/2 is a Double rounded back to even. For example,
                ' 101/2 = 50.5 becomes 50, so each browser is 49 high.
                If fnPtr(fileChannel, 10) <> 1 Then aa = aa / 2
                Solnorix.WebBrowserSource.Height = aa - 1
                Solnorix.WebBrowserTarget.Height = aa - 1

                ' The top is found by adding the heights of every row above the current one,
                ' starting just below the column header.
                pInt = .Top + gridColumnHeaderHeight + 1
                For x = 0 To fnPtr(fileChannel, 0) - 1
                    pInt = pInt + .Rows(x).Height
                Next
                Solnorix.WebBrowserSource.Top = pInt
                ' When stacked, the target browser starts aa-1 pixels below the source browser,
                ' directly under it.
                If fnPtr(fileChannel, 10) <> 1 Then pInt = pInt + (aa - 1)
                Solnorix.WebBrowserTarget.Top = pInt
                ' Both browsers span columns 1 and 2, less 2 pixels. Side by side, they each take
                ' half.
                aa = .Columns(1).Width + .Columns(2).Width - 2
                If fnPtr(fileChannel, 10) = 1 Then aa = aa / 2
                Solnorix.WebBrowserSource.Width = aa
                Solnorix.WebBrowserTarget.Width = aa
                Solnorix.WebBrowserSource.Visible = True
                Solnorix.WebBrowserTarget.Visible = True
                Solnorix.WebBrowserSource.BringToFront()
                Solnorix.WebBrowserTarget.BringToFront()
            End With
            ' Events are unblocked before openTranslationUnit runs.
            blockEvents = False

            openTranslationUnit()
        End If
    End Sub

    ''' <summary>
    ''' Cleans a string from its tags 
    ''' by overwriting each tag (up to 999 of them) with filler characters
    ''' </summary>
    ''' <param name="theSeg">Target or source segment to be cleaned</param>
    Public Sub simpleDeletetags(ByRef theSeg As String)
        ' Positions are 1-based (IndexOf+1). Each tag is overwritten with an equal-length run of
        ' w06, so the string length and later positions do not change. For example, in "a<b>c" the
        ' three characters of "<b>" are overwritten. The loop stops at a "<" with no later ">" or
        ' after 999 tags.
        Dim x1, y As Integer
        Dim tgCount As Integer = 0
        x1 = theSeg.IndexOf("<") + 1
        Do While x1 > 0 And tgCount < 999
            'go to the end of the tag
            y = theSeg.IndexOf(">", x1 - 1) + 1
            If y > x1 Then
                writeToString(theSeg, x1, y - x1 + 1, w06.PadRight(y - x1 + 1, CChar(w06)))
            Else
                Exit Sub
            End If
            x1 = theSeg.IndexOf("<", y - 1) + 1
            tgCount = tgCount + 1
        Loop
    End Sub

    ''' <summary>
    ''' Converts single-digit tags such as "&lt;5&gt;" into lessThan 5 moreThan. "&lt;12&gt;" is
    ''' left alone, because its "&gt;" is not within two positions of the "&lt;".
    ''' </summary>
    Public Sub changeHTMLtoLessMore(ByRef theSeg As String)
        Dim aa, i As Integer
        aa = theSeg.IndexOf("<") + 1
        While aa > 0
            If aa > 0 Then
                i = theSeg.IndexOf(">", aa - 1) + 1
            Else
                i = 0
            End If
            If i > aa And i < aa + 3 Then
                If "0123456789".IndexOf(wMid(theSeg, aa + 1, 1)) > -1 Then
                    writeToString(theSeg, aa, 1, lessThan)
                    writeToString(theSeg, i, 1, moreThan)
                End If

            End If
            ' Searching from the 0-based index aa starts just past the current "<", so the next
            ' tag is found.
            aa = theSeg.IndexOf("<", aa) + 1
            i = 0
        End While

    End Sub

    ''' <summary>
    ''' Head tags are copied only while docSeg starts with lessThan and its first moreThan is within
    ''' 4 characters. Once a tag is prefixed, mtSeg starts with lessThan and the next pass exits, so
    ''' at most one head tag is added. A tag whose first three characters already occur in mtSeg is
    ''' skipped but still removed from docSeg.
    ''' </summary>
    Public Sub restoreTagsFromDoc(ByVal docSeg As String, ByRef mtSeg As String)

        '===================================================================================================
        'Restore tags in mtSeg, starting from the tags found in the same-length original segment - docSeg -
        '===================================================================================================

        Dim aa, i As Integer

        changeHTMLtoLessMore(mtSeg)
        Do While docSeg.IndexOf(lessThan) + 1 = 1
            i = docSeg.IndexOf(moreThan) + 1
            If i > 0 And i < 5 Then
                If mtSeg.IndexOf(lessThan) + 1 <> 1 Then
                    If wMid(docSeg, i + 1, 1) = " " Then i = i + 1
                    If mtSeg.IndexOf(wMid(docSeg, 1, 3)) = -1 Then
                        mtSeg = wMid(docSeg, 1, i) & mtSeg
                    End If
                    docSeg = wMid(docSeg, i + 1, -1)
                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If
            docSeg = docSeg.Trim

        Loop
        ' Tail tags are handled while moreThan is one of the last two characters of docSeg. The
        ' last lessThan must lie beyond position 3 and within the last six characters. A space
        ' just before it is carried along. Each pass shortens docSeg, so the loop ends.
        aa = docSeg.LastIndexOf(moreThan) + 1
        While aa > docSeg.Length - 2
            i = docSeg.LastIndexOf(lessThan) + 1
            If i > 3 And i > docSeg.Length - 7 Then
                If wMid(docSeg, i - 1, 1) = " " Then i = i - 1
                If mtSeg.IndexOf(wMid(docSeg, i, 3)) = -1 Then
                    mtSeg = mtSeg & wMid(docSeg, i, -1)
                End If

                docSeg = wMid(docSeg, 1, i - 1)
            Else
                Exit While
            End If
            docSeg = docSeg.Trim()
            aa = docSeg.LastIndexOf(moreThan) + 1

        End While

        mtSeg = mtSeg.Trim

    End Sub

    ''' <summary>
    ''' The head run may contain text between tags only if isTranslatable rejects it. For example,
    ''' for "&lt;b&gt;&lt;i&gt;Hello&lt;/i&gt;&lt;/b&gt;", if isTranslatable accepts "Hello",
    ''' availTo becomes 6 and z becomes 12. The head is then "&lt;b&gt;&lt;i&gt;", the tail
    ''' "&lt;/i&gt;&lt;/b&gt;", and theSeg "Hello".
    ''' </summary>
    Public Sub extractXmlHeadTailtags(ByRef theSeg As String)

        '==========================================================================
        'Given a source segment, extract the surrounding XML tags
        'Return the truncated segment and the CAT variables replacing the two tags
        '==========================================================================

        Dim availTo, x, y, z As Integer
        Dim ss As String
        theSeg = theSeg.Trim
        catSourceHeadTag = ""
        catSourceTailTag = ""
        'Check the beginning of the segment
        availTo = theSeg.IndexOf("<") + 1
        ' A head is looked for only when the segment begins with "<". availTo ends as the position
        ' of the head's last ">".
        If availTo = 0 Or availTo > 1 Then
            availTo = 0
        Else
            While availTo > 0
                y = theSeg.IndexOf(">", availTo - 1) + 1
                If y = 0 Then Exit While
                x = theSeg.IndexOf("<", y - 1) + 1
                ' A later "<" right after ">" (x = y+1) means the tags are adjacent, so the run
                ' continues. A gap of text ends the head only when that text is translatable. With
                ' no further "<", the head ends at y.
                If x = 0 Or x > y + 1 Then
                    If x > (y + 1) Then
                        ss = wMid(theSeg, y + 1, x - y - 1)
                        If isTranslatable(ss) Then
                            availTo = y
                            Exit While
                        End If
                    End If
                    If x = 0 Then
                        availTo = y
                        Exit While
                    End If
                End If
                availTo = x
            End While
        End If
        'Check the end of the segment
        z = theSeg.LastIndexOf(">") + 1
        ' A tail is looked for only when ">" is the last character. The backward walk never
        ' crosses availTo, so head and tail cannot overlap.
        If z = 0 Or z < theSeg.Length Then
            z = 0
        Else
            z = theSeg.Length
            While z > availTo
                x = theSeg.LastIndexOf("<", z - 1) + 1
                If x = 0 Or x <= availTo Then
                    z = theSeg.Length
                    Exit While
                Else
                    y = theSeg.LastIndexOf(">", x - 1) + 1
                    If x - y > 1 Then
                        ss = wMid(theSeg, y + 1, x - y - 1)
                        If isTranslatable(ss) Then
                            If x < availTo Then x = availTo
                            z = x
                            Exit While
                        End If
                    End If
                    If y <= availTo Or y = 0 Then
                        If x < availTo Then x = availTo
                        z = x
                        Exit While
                    End If
                End If
                z = y
            End While
        End If
        x = theSeg.IndexOf("<", availTo) + 1
        If x > 0 And x < z Then
            Exit Sub
        End If
        If availTo > 0 Then catSourceHeadTag = wMid(theSeg, 1, availTo)
        If z > 0 Then catSourceTailTag = wMid(theSeg, z, -1)
        ' Head or tail strings of 2 characters or fewer stay in theSeg.
        If catSourceHeadTag.Length > 2 Then theSeg = wMid(theSeg, catSourceHeadTag.Length + 1, -1)
        If catSourceTailTag.Length > 2 Then theSeg = wMid(theSeg, 1, theSeg.Length - catSourceTailTag.Length)

    End Sub

    ''' <summary>
    ''' Ensure that a text to be machine translated
    ''' contains final paragraph marks, so that the MT
    ''' result holds paragraph marks at the correct location
    ''' </summary>
    ''' <param name="theText">String to be completed with a final abbrev. (2014 06 07)</param>
    Public Sub addParagraphsMarksToMT(ByRef theText As String)
        ' Finds the last of . ? ! : and ChrW(12290); the "Or aa = 0" lets a later kind replace a
        ' missing one. For example, "Done." ends in punctuation, so " <hr>. " is appended. "Hello
        ' world" has none, so ". <wbr>. " is appended. removeMTParagraphs turns these markers back
        ' into paragraph marks.
        Dim aa, i As Integer
        aa = theText.Length
        If aa < 2 Then
            Exit Sub
        End If
        trimWhiteSpaces(theText, "", 0)
        aa = theText.LastIndexOf(".") + 1
        i = theText.LastIndexOf("?") + 1
        If i > aa Or aa = 0 Then
            aa = i

        End If
        i = theText.LastIndexOf("!") + 1
        If i > aa Or aa = 0 Then aa = i
        i = theText.LastIndexOf(":") + 1
        If i > aa Or aa = 0 Then aa = i
        i = theText.LastIndexOf(ChrW(12290).ToString) + 1
        If i > aa Or aa = 0 Then aa = i
        If aa > theText.Length - 3 Then
            theText = theText & " <hr>. " & w1310
        Else
            theText = theText & ". <wbr>. " & w1310
        End If

        ReplaceIfFound(theText, w11, "<br>", 0)
    End Sub


    Public Sub addToDocumentToTranslate(ByVal theParagraph As String)
        Dim aa As Integer

        ' Drops everything up to the end of the first "<w:p" opening tag found by instrTag.
        If instrTag(1, theParagraph, "<w:p", 1, False) > 0 Then
            aa = instrTag(1, theParagraph, "<w:p", 1, False)
            aa = theParagraph.IndexOf(">", aa) + 1
            If aa > 0 Then theParagraph = wMid(theParagraph, aa + 1, -1)

        End If

        theParagraph = tagXLIFFSegment_To_Display(theParagraph, 0, 0, True)

        theParagraph = theParagraph.Trim
        aa = 0
        ' Numbered placeholders from 0 upward become spaces. The loop stops at the first missing
        ' number, so with 0, 1 and 3 present, "3" stays.
        Do
            If theParagraph.IndexOf(lessThan & aa & moreThan) > -1 Then
                theParagraph = theParagraph.Replace(lessThan & aa & moreThan, " ")
            Else
                Exit Do
            End If
            aa = aa + 1
        Loop Until aa > 256
        StripMultipleSpaces(theParagraph)
        trimWhiteSpaces(theParagraph, "", 0)

        If theParagraph.Length < 2 Then Exit Sub


        ' A paragraph already present, followed by a space, is not added again.
        ' addParagraphsMarksToMT still runs on the whole accumulated text, adding a marker at each
        ' call.
        If originalDocToMT.IndexOf(theParagraph & " ") = -1 Then
            originalDocToMT = originalDocToMT & theParagraph & " "
        End If
        addParagraphsMarksToMT(originalDocToMT)

    End Sub

    ''' <summary>
    ''' Channel 20 is reserved for pretranslation. The MT flag is saved in srcXML, forced True for
    ''' the request and restored afterwards.
    ''' </summary>
    Public Sub preMachineTranslate(ByVal isSynchronous As Boolean)

        '=========================================================================================
        'Send some small chunks of the original doc to be pre-translated
        'It could be also resent other smallish chunks, which may be cached if already translated
        '=========================================================================================

        Dim textProgress As Integer
        Dim glo As Integer = 0
        Dim xmlTr As String
        Dim srcXML As Boolean

        If catMinimalSetup Then
            srcXML = catMinimalUsesMT
            catMinimalUsesMT = True
        Else
            srcXML = catUsesMT
            catUsesMT = True
        End If

        Try
            ' docToTranslateBackup keeps the full text from the first call. It is the source for
            ' alignment and the basis of the progress figure.
            If docToTranslateBackup.Length < 1 Then docToTranslateBackup = originalDocToMT
            ' Any status other than 2 starts a new request with the next chunk. Status 2 collects
            ' the result and stores each new target text once.
            If MTstatus(20) <> 2 Then
                grabChunkOfDocumentToMT()
                mtTUs(20) = ""
                MTstatus(20) = 1
                MTtimer(20) = 0
                srcPreppedForMT = ""
                trgPreppedForMT = ""
                mtChannel = 20
                doMachineTranslate(False)
            Else
                MTtimer(20) = DateTimeOffset.Now.ToUnixTimeSeconds()
                mtTUs(20) = ""
                mtChannel = 20
                doMachineTranslate(False)
                mtChannel = 20
                If mtTUs(20).Length > 0 Then
                    xmlTr = getTargetFromMtedTU(mtTUs(20))
                    If targetDocAfterMT.IndexOf(xmlTr & " ") = -1 Then
                        targetDocAfterMT = targetDocAfterMT & xmlTr & " "
                    End If
                    ' In autoMode 7 the flag is restored and the routine returns before alignment
                    ' and progress reporting.
                    If autoMode = 7 Then
                        If catMinimalSetup Then
                            catMinimalUsesMT = srcXML
                        Else
                            catUsesMT = srcXML
                        End If
                        Exit Sub
                    End If
                    ' When both the remaining document and the current chunk are under 2
                    ' characters, pretranslation ends. strBuildAlign is recreated before
                    ' align2docs appends to it, and the buffers are cleared. Otherwise the status
                    ' goes back to 1 so the next chunk is sent.
                    If originalDocToMT.Length < 2 And sourceChunkToMT.Length < 2 Then
                        MTstatus(mtChannel) = 0
                        strBuildAlign = New System.Text.StringBuilder(w1310 & w1310)
                        align2docs(docToTranslateBackup, targetDocAfterMT)
                        targetDocAfterMT = ""
                        originalDocToMT = ""
                        sourceChunkToMT = ""
                        preTranslationRunning = 0
                        statusPrefix = "Pretranslation (" & mtProperties(mtChannel).mtVisibleName & "): 100%"
                    Else
                        MTstatus(20) = 1
                    End If
                End If
            End If
            'pretranslate   
            If catMinimalSetup Then
                catMinimalUsesMT = srcXML
            Else
                catUsesMT = srcXML
            End If
            If originalDocToMT.Length > 2 Then
                blockEvents = True
                ' For example, with 999 characters backed up and 250 remaining, 250/1000*100 = 25
                ' gives 75, shown as 74%.
                textProgress = 100 - CType((CType(originalDocToMT.Length, Double) / CType(docToTranslateBackup.Length + 1, Double) * 100), Integer)
                statusPrefix = "Pretranslation (" & mtProperties(mtChannel).mtVisibleName & "): " & textProgress - 1 & "%"
                Solnorix.ToolStripStatusLabel1.Text = statusPrefix
                blockEvents = False
            End If
        Catch ux As Exception
            debugReport("Error in preMachineTranslate()", "")

        End Try


    End Sub

    ''' <summary>
    ''' Shows the seconds elapsed since MTtimer(mtChannel) against mtTimeOut. Status 90 is set once
    ''' the wait exceeds intTimeOut+1 and mtProperties(22).mtUrl is not empty. For example,
    ''' intTimeOut 30 triggers at 32 seconds. Auto modes 2 and 7 skip the check.
    ''' </summary>
    Public Sub warnIfTimeout()
        Dim wait As Long
        If autoMode = 2 Or autoMode = 7 Then Exit Sub

        'CHECK IF THERE IS A TIMEOUT
        wait = DateTimeOffset.Now.ToUnixTimeSeconds() - MTtimer(mtChannel)
        Solnorix.ToolStripStatusLabel1.Text = mtProperties(mtChannel).mtVisibleName & ": " & wait & "/" & CStr(mtProperties(mtChannel).mtTimeOut)
        If wait > mtProperties(mtChannel).intTimeOut + 1 Then
            If mtProperties(22).mtUrl.Length > 0 Then
                statusPrefix = mtProperties(mtChannel).mtVisibleName & " TIMEOUT! "
                Solnorix.ToolStripStatusLabel1.Text = statusPrefix
                MTstatus(mtChannel) = 90
            End If
        End If
    End Sub
    ''' <summary>
    ''' Check if there is an exact macthing segment in the cache translation 
    ''' </summary>
    Public Sub findMatchesInAlignedTM(srcSeg As String)
        Dim mtTest As String = ""
        Dim m1, aa1, aa2 As Integer
        Dim tTest As String = ""

        mtTUs(mtChannel) = ""
        ' srcSeg is a local copy. tTest keeps the normalized text before the "&f" edits below, so
        ' the tags are restored from that version.
        If srcSeg.IndexOf("&f") > -1 Then
            ReplaceIfFound(srcSeg, " ;", ";", 0)
        End If
        SimpleQuotesDashesApostrophes(srcSeg)
        noWhiteSpaceInAround(srcSeg)

        If srcSeg.IndexOf("  ") > -1 Then StripMultipleSpaces(srcSeg)

        tTest = srcSeg
        m1 = srcSeg.IndexOf("&f") + 1
        ' Skips the first "&f" and overwrites the character after every second one (the 2nd, 4th,
        ' ...) with "A".
        Do While m1 > 0
            m1 = srcSeg.IndexOf("&f", m1 + 1) + 1
            If m1 = 0 Then Exit Do
            writeToString(srcSeg, m1 + 2, 1, "A")
            m1 = srcSeg.IndexOf("&f", m1 + 1) + 1
        Loop
        ' The cache is searched without case for w10, the source and w09. The target runs from
        ' that w09 to the next w13 and must be at least 2 characters long (m1 > aa2+2).
        aa1 = cacheAliMT(mtChannel).IndexOf(w10 & srcSeg & w09, 0, StringComparison.OrdinalIgnoreCase) + 1
        aa2 = 0
        m1 = 0
        If aa1 > 0 Then
            aa2 = cacheAliMT(mtChannel).IndexOf(w09, aa1 - 1) + 1
            If aa2 > 0 Then
                m1 = cacheAliMT(mtChannel).IndexOf(w13, aa2 - 1, StringComparison.OrdinalIgnoreCase) + 1
            End If
        End If
        If aa1 > 0 And aa2 > aa1 + 1 And m1 > aa2 + 2 Then
            mtTest = wMid(cacheAliMT(mtChannel), aa2 + 1, m1 - aa2 - 1)
            trimWhiteSpaces(mtTest, "", 0)
            restoreTagsFromDoc(tTest, mtTest)
            If srcSeg.Length > 0 And mtTest.Length > 0 Then
                If mtProperties(mtChannel).mtVisibleName Is Nothing Then getMTparameters()
                ' Any visible name that is not exactly 2 characters is replaced with "xx" before
                ' the result line is built.
                If mtProperties(mtChannel).mtVisibleName.Length <> 2 Then
                    mtProperties(mtChannel).mtVisibleName = "xx"
                    mtProperties(mtChannel).mtName = "xx"
                End If
                If mtTest.IndexOf(w160) > -1 Then mtTest = wReplace(mtTest, w160, "⚬", 0, 0, 0)
                mtTUs(mtChannel) = "MT " & mtProperties(mtChannel).mtVisibleName & " " & mtTest & w03 & makeGenericTU(mtTest, "MT!")

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one tab-separated record with a trailing tab. The fields are: a timestamp formatted
    ''' yyyyMMdd~hhmmss (hh is the 12-hour clock), the ID, "0", the file's source language,
    ''' docSourceRaw, the target language and the target.
    ''' </summary>
    Public Function makeGenericTU(theTarget As String, theID As String) As String
        Return Date.Now.ToString("yyyyMMdd~hhmmss") & w09 & theID & w09 & "0" & w09 & flObject(fileChannel).bSourceLang & w09 & docSourceRaw & w09 & flObject(fileChannel).bTargetLang & w09 & theTarget & w09

    End Function


    Public Sub singleParagraphs(ByRef strT As String, Optional noParagraphs As Boolean = False, Optional reduceToJustCR As Boolean = False)
        'Converts various formats to one paragraph mark {^p}

        '=========================================================
        'Find {^p}, :{^p},{^p},{^p} ,  : ,  , and so on; clean up
        '=========================================================
        If noRet1.Length < 10 Then
            ' The replacement list is built only while noRet1 is shorter than 10 characters, with
            ' each § swapped for w13.
            noRet1 = "§" & w10 & ":§," & w10 & ":§,§ §:§,§§:§,  : "
            noRet1 = noRet1.Replace("§", w13)
        End If
        ListReplace(strT, noRet1, 0)
        ' noParagraphs removes every w13 first, so the w1310 replacement that follows has nothing
        ' left to change.
        If noParagraphs Then strT = strT.Replace(w13, "")
        If Not reduceToJustCR Then strT = strT.Replace(w13, w1310)
        StripMultipleSpaces(strT)
        strT = strT.Trim

    End Sub

    Public Sub removeMTParagraphs(ByRef strT As String)

        '===========================================================================
        'Clean-up potential annoying paragraphs in the MT result
        'When paragraphs are not required by the user, just replace with 1310 chars
        '===========================================================================

        Dim jj As Integer
        Dim re2, re11, re12 As String

        singleParagraphs(strT, False, True)
        ' The two placeholders share §, but their bracket order differs, so they are swapped for
        ' <hr> and <wbr> separately. {^p} is replaced last.
        re2 = "{§] :{§],{§].:{^p},{§]:{^p}, ]§{:]§{,]§{ :]§{,.]§{.:{^p},.]§{:.{^p},]§{.:{^p},]§{:{^p},{^p}  {^p}:{^p},{^p},{^p} {^p}:{^p}"
        re11 = wReplace(re2, "{§]", "<hr>", 0, 0, 0)
        re12 = wReplace(re11, "]§{", "<wbr>", 0, 0, 0)
        re12 = wReplace(re12, "{^p}", w13, 0, 0, 0)
        ListReplace(strT, re12, 0)
        ' Removes " . " before "{1" to "{9", stopping at the first digit not found. " . {3"
        ' remains if no " . {2" exists.
        For jj = 1 To 9
            If strT.IndexOf(" . {" & jj) > -1 Then
                strT = wReplace(strT, " . {" & jj, " {" & jj, 0, 0, 0)
            Else
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' When the model does not end in . ? ! or :, the trailing run of those characters and spaces
    ''' in theString is marked with w05 and then removed. For example, the model "Hello" turns
    ''' "Hallo. " into "Hallo". Position 1 is never touched.
    ''' </summary>
    Public Sub sameEndingPunctuation(modelString As String, ByRef theString As String)
        Dim xD As Integer
        Dim lngBatch As Integer = modelString.Length
        Dim tsLng As Integer

        If lngBatch < 3 Or theString.Length < 3 Then Exit Sub
        tsLng = theString.Length
        For xD = tsLng To 2 Step -1
            If ".?!: ".IndexOf(wMid(theString, xD, 1)) > -1 Then
                If ".?!:".IndexOf(wMid(modelString, lngBatch, 1)) = -1 Then
                    writeToString(theString, xD, 1, w05)
                End If

            Else
                Exit For
            End If
        Next
        ' Removes every w05 in theString, including any that were there before.
        If theString.IndexOf(w05) > -1 Then theString = wReplace(theString, w05, "", 0, 0, 0)
    End Sub
    Public Sub align2docs(strSource As String, strTarget As String)
        Dim sPtr As Integer
        Dim dx, sEnd, tPtr, tEnd, y, paraInt, paraCount As Integer
        Dim cc As Integer = 0
        Dim paraString, cacheFile, fileTrans As String
        sPtr = 0
        tEnd = 0
        paraInt = 0
        paraCount = 0
        paraString = ""
        cacheFile = ""
        fileTrans = ""

        ' An MT result line starting with "MT " is reduced to its target text first.
        If strTarget.IndexOf("MT ") = 0 Then strTarget = getTargetFromMtedTU(strTarget)
        removeMTParagraphs(strSource)
        '1.1 Convert json to original html and original html to normal text
        convertJsonHTML(strSource)
        convertXml2Text(strSource, True)
        SimpleQuotesDashesApostrophes(strSource)

        removeMTParagraphs(strTarget)
        '3 Find next translation exchange

        'from here on BOTH files need doing
        While paraCount < 9999
            sPtr = strTarget.IndexOf("{", sPtr) + 1
            If sPtr = 0 Then Exit While
            sEnd = strTarget.IndexOf("}", sPtr) + 1
            If sEnd > sPtr And sEnd < sPtr + 8 Then
                If wMid(strTarget, sPtr + 1, 4) Like "[1-9][0-9][0-9][0-9]" Then
                    paraCount = paraCount + 1
                    paraInt = wIntVal(wMid(strTarget, sPtr + 1, 4))
                    If paraInt > 999 And paraInt < 9999 Then
                        docParId = paraInt - 1000
                        Exit While
                    End If
                End If
            End If
        End While
        If paraCount = 0 Then docParId = 1

        sEnd = strSource.IndexOf("{" & docParId + 1000 - 1 & "}") + 1
        If sEnd = 0 Then
            sEnd = 2
        Else
            sEnd = sEnd + 8
        End If
        paraCount = strTarget.IndexOf("{" & docParId + 1000 - 1 & "}") + 1
        If paraCount = 0 Then
            paraCount = 3
        Else
            paraCount = paraCount + 8
        End If

        'as long as we can match both files. If this fails, SKIP WHOLE FILE. NO MATES 4 IT
        'the live sync+auto exchange must then always be constant
        While True
            If sEnd > 1 Then
                tEnd = strSource.IndexOf("{" & docParId + 1000 & "}", sEnd - 1) + 1
            Else
                tEnd = 0
            End If
            If paraCount > 1 Then
                tPtr = strTarget.IndexOf("{" & docParId + 1000 & "}", paraCount - 1) + 1
            Else
                tPtr = 0
            End If

            ' The text before marker {docParId+1000} in each document is split at w13. Lines are
            ' paired by index up to the shorter list, and lines of 1 character or fewer are
            ' skipped. A "." within the first two characters is dropped.
            If tEnd > 0 And tPtr > 0 And sEnd > 1 And paraCount > 2 Then
                'we have same sourcetext and translation. Insert paragraph
                'Copy from source, they have styles
                paraString = wMid(strSource, sEnd - 1, tEnd - sEnd + 1)
                trimWhiteSpaces(paraString, "", 0)
                y = paraString.IndexOf(".")
                If y > -1 And y < 2 Then
                    paraString = paraString.Substring(y + 1)
                End If

                zh = paraString.Split(CType(w13, Char))
                'get to px BACK if paraCount >4 and the same string is hit again
                If paraCount > 4 Then
                    If wMid(strTarget, paraCount - 4, 2).IndexOf(lessThan) > -1 Then
                        paraCount = paraCount - 1
                    End If
                End If
                paraString = wMid(strTarget, paraCount - 2, tPtr - paraCount + 1)
                y = paraString.IndexOf(".")
                If y > -1 And y < 2 Then
                    paraString = paraString.Substring(y + 1)
                End If
                trimWhiteSpaces(paraString, "", 0)
                zg = paraString.Split(CType(w13, Char))
                For dx = 0 To zh.Length - 1
                    If dx > zg.Length - 1 Then Exit For
                    trimWhiteSpaces(zh(dx), "", 0)
                    trimWhiteSpaces(zg(dx), "", 0)
                    If zh(dx).Length > 1 And zg(dx).Length > 1 Then
                        sameEndingPunctuation(zh(dx), zg(dx))
                        strBuildAlign.Append(zh(dx) & w09 & zg(dx) & w1310)
                    End If
                Next dx
                sEnd = tEnd + 8
                paraCount = tPtr + 8
                docParId = docParId + 1
            Else
                'paragraph count out of sync?
                If sEnd = 0 Then
                    cc = cc + 1
                End If
                If cc > 25 Then
                    Exit While
                Else
                    sEnd = strSource.IndexOf("{" & docParId + 1000 & "}") + 1
                    paraCount = strTarget.IndexOf("{" & docParId + 1000 & "}") + 1
                End If
                docParId = docParId + 1
            End If
        End While
        '7.1 Save file
        cacheFile = makeAliFileName(fileName(fileChannel, 0))
        readFileIntoString(cacheFile, fileTrans, "")
        ' A new cache gets a header with the first two letters of freeMTname in upper case. Above
        ' 1,000,000 characters, only the text from character 500000 onward is kept, under a new
        ' header.
        If fileTrans.Length < 2 Then
            fileTrans = "+Tools post-MT alignment. " & freeMTname.Substring(0, 2).ToUpper() & w1310 & strBuildAlign.ToString
        Else
            fileTrans = fileTrans & w1310 & strBuildAlign.ToString
        End If
        If fileTrans.Length > 1000000 Then
            fileTrans = "+Tools post-MT alignment. " & freeMTname.Substring(0, 2).ToUpper() & w1310 & wMid(fileTrans, 500000, -1)
        End If
        writeStringIntoFile(cacheFile, fileTrans)
        ' The whole file text, earlier content included, is added to the cache of both mtChannel
        ' and oMtChannel.
        cacheAliMT(mtChannel) = cacheAliMT(mtChannel) & fileTrans

        cacheAliMT(oMtChannel) = cacheAliMT(oMtChannel) & fileTrans
        isPretranslatedCache = True

    End Sub

    ''' <summary>
    ''' Blank out DrawingML tags, so that they do not pollute the XML formatting tags chain
    ''' </summary>
    Public Sub blankOutPairedTags(ByRef parCopy As String, blankCar As Char)

        Dim loopLevel As Integer = 0
        Dim pt1 As Integer = 0
        Dim pt2 As Integer
        Dim skippedTag As String = ""

        ' The default list is filled only when slot 0 is empty, and the loop reads slots 0 to 2
        ' only.
        If pairedTagsArray(0) Is Nothing Then pairedTagsArray(0) = ""
        If pairedTagsArray(0).Length < 2 Then
            pairedTagsArray(0) = "<wp:positionH"
            pairedTagsArray(1) = "<wp:positionV"
            pairedTagsArray(2) = "<a:custGeom"
        End If

        pt2 = 0
        Do
            If parCopy.IndexOf(pairedTagsArray(pt2)) > -1 Then
                skippedTag = grabPairedTag(parCopy, pairedTagsArray(pt2), 0, 1, False)
                ' Each element returned by grabPairedTag is replaced with an equal-length run of
                ' blankCar, so the length and offsets of parCopy stay the same. loopLevel is
                ' shared by all three tags and caps the total passes at 32000.
                Do While skippedTag.Length > 0 And loopLevel < 32000
                    If parCopy.IndexOf(skippedTag) > -1 Then
                        parCopy = wReplace(parCopy, skippedTag, blankCar.ToString.PadRight(skippedTag.Length, blankCar), 0, 0, 0)

                    End If
                    skippedTag = grabPairedTag(parCopy, pairedTagsArray(pt2), 0, 1, False)
                    loopLevel = loopLevel + 1
                Loop
            End If
            pt2 = pt2 + 1
        Loop Until pt2 > 2
    End Sub

End Module
