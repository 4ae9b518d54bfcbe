' Prepares translation segments and gathers match candidates for them. It masks numbers with
' lettered placeholders, collects translation-memory matches from a local index and from a remote
' channel into the shared tmTUs slots, and places two web browser controls over the current grid
' row. It also moves short tags between a document segment and a machine-translated one, and feeds
' a whole document to machine translation through channel 20. The routines pass results through
' module-level state rather than return values: tmTUs, cacheTUs, catListOfTMmatches, regularTags,
' originalDocToMT, targetDocAfterMT, and the per-channel MTstatus, MTtimer and mtTUs arrays.
' getTMmatches reads catFoundTUs, catTopRatedTU and catScore after each ScanTmIndex call to decide
' whether to keep scanning. addToDocumentToTranslate builds up originalDocToMT, whose remaining
' length preMachineTranslate uses for progress and for detecting completion.
Option Strict Off

Partial Public Module catTool

    ''' <summary>
    ''' Replaces each run of digits found outside a lessThan/moreThan span with a placeholder,
    ''' optionally recording each pair in regularTags: the original goes in column rank and the
    ''' placeholder in column rank + 1. The loop walks the unmodified characters, so ttCount is a
    ''' 1-based position in the original text. shift tracks how far theSeg has grown or shrunk so
    ''' far. Example: replacing "12" with "&amp;pA;" adds 4 - 2 = 2 to shift, and the next search
    ''' starts two characters later in the modified string.
    ''' </summary>
    Public Function makeSegRawNoNumbers(ByVal theSeg As String, ByVal recordTags As Boolean, ByVal rank As Integer) As String
        Dim ttCount As Integer = 1
        Dim innerTag As String = ""
        Dim tagCounter As Integer = 0
        Dim nestingDepth As Integer = 0
        Dim skipStuff As Boolean
        Dim originalSeg As String = theSeg
        Dim shift As Integer = 0
        Dim foundAt As Integer

        For Each tt As Char In theSeg
            ' nestingDepth holds how many characters of the current number remain, so digits
            ' already absorbed into a placeholder are not matched again.
            If nestingDepth < 1 Then
                ' Characters between a lessThan and a moreThan mark are skipped, so digits inside
                ' those markers stay untouched.
                If lessThan.IndexOf(tt) > -1 Then skipStuff = True
                If moreThan.IndexOf(tt) > -1 Then skipStuff = False
                If skipStuff = False AndAlso listOfNumbers.IndexOf(tt) > -1 Then
                    innerTag = tt
                    nestingDepth = 1
                    ' Extends the number over the following characters of the original segment for
                    ' as long as they belong to listOfNumbersPlusPunctuation. Each extra character
                    ' raises nestingDepth, so the outer loop will skip it.
                    For Each cc As Char In wMid(originalSeg, ttCount + 1, -1)
                        If listOfNumbersPlusPunctuation.IndexOf(cc) = -1 Then Exit For
                        innerTag &= cc
                        nestingDepth += 1
                    Next
                    trimWhiteSpaces(innerTag, "-.,:/", 0)
                    ' Searches from the original position adjusted by shift, so an identical
                    ' number earlier in the segment is not the one replaced.
                    foundAt = theSeg.IndexOf(innerTag, ttCount - 1 + shift)
                    If foundAt > -1 Then
                        ' Placeholders are lettered from character code 65 upward: the first
                        ' number becomes "&pA;", the second "&pB;". Only the occurrence at this
                        ' number's position is replaced.
                        theSeg = theSeg.Substring(0, foundAt) & "&p" & Convert.ToChar(65 + tagCounter).ToString & ";" & theSeg.Substring(foundAt + innerTag.Length)
                        shift += 4 - innerTag.Length
                        If recordTags Then
                            regularTags(tagCounter, rank + 1) = "&p" & Convert.ToChar(65 + tagCounter).ToString & ";"
                            regularTags(tagCounter, rank) = innerTag
                        End If
                        tagCounter += 1
                    End If
                    ' Stops masking once more than 30 numbers have been replaced. Any remaining
                    ' digits are left as they are.
                    If tagCounter > 30 Then Exit For
                End If
            End If
            If nestingDepth > 0 Then nestingDepth -= 1
            ttCount += 1
        Next

        ' Clears the two regularTags slots just past the last one written, when they are
        ' non-empty, so that entries left by an earlier, longer call don't read as part of this
        ' segment's list.
        If recordTags And tagCounter < 30 Then
            If regularTags(tagCounter, rank).Length > 0 Then
                regularTags(tagCounter, rank) = ""
                regularTags(tagCounter + 1, rank) = ""
            End If
            If regularTags(tagCounter, rank + 1).Length > 0 Then
                regularTags(tagCounter, rank + 1) = ""
                regularTags(tagCounter + 1, rank + 1) = ""
            End If
        End If

        Return theSeg
    End Function

    ''' <summary>
    ''' Asks the remote service on mtChannel for matches, splits glossary terms off the reply, and
    ''' stores each usable match as an "RT" entry in the first free tmTUs slots. Every exit after
    ''' the first status check resets fileBlockSize.
    ''' </summary>
    Public Sub getRemoteTMmatches(ByRef remoteGlossaryTerms As String)
        Dim z As Integer
        Dim bk As Integer
        Dim matchid As String = ""

        If flObject(mtChannel).bStatus < -1 Then Exit Sub
        ' Opens the connection lazily. The client and status are checked again because opening can
        ' leave the channel unusable.
        If flObject(mtChannel).bHttpClient Is Nothing Then openWFSconnection()

        If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Then
            fileBlockSize = 20000000
            Exit Sub
        End If

        matchid = postCommandWFR(5, docSourceWFCTags)
        ' The reply carries matches, optionally followed by w16 and the glossary terms. bk is the
        ' 1-based position of that separator, or 0 when there is none.
        bk = matchid.IndexOf(w16) + 1
        If bk > 0 Then
            remoteGlossaryTerms = wMid(matchid, bk + 1, -1)
            matchid = wMid(matchid, 1, bk - 1)
        End If

        bk = 0
        z = 0
        ' Finds the first empty slot among 0 to 22. If all are filled, bk stays 0.
        Do Until z > 22
            If tmTUs(z).Length < 1 Then
                bk = z
                Exit Do
            End If
            z += 1
        Loop
        catListOfRemoteTargets = w09
        ' A reply that begins with "000", or that is 16 characters or shorter, is treated as
        ' carrying no matches.
        If matchid.IndexOf("000") + 1 <> 1 And matchid.Length > 16 Then
            matchid = wReplace(matchid, w10, "", 0, 0, 0)
            ' Records are separated by w13. Each has a 3-character prefix followed by
            ' tab-separated fields, of which field 6 is used as the target text.
            zh = matchid.Split(CChar(w13))
            For z = 0 To zh.Length - 1
                wIntVal(wMid(zh(z), 1, 3))
                zg = wMid(zh(z), 4, -1).Split(cTab)

                ' Only the first record is kept, and only while catRemoteInitialTU is empty, so
                ' the caller has to clear it between segments.
                If catRemoteInitialTU.Length < 1 Then catRemoteInitialTU = wMid(zh(z), 4, -1)

                If zg.Length > 6 Then
                    ' Records with fewer than seven fields are skipped. The stored form is "RT",
                    ' the 3-character prefix, the converted target, w03, and then the whole record
                    ' body.
                    tmTUs(bk) = "RT " & wMid(zh(z), 1, 3) & convertWFCtagsToXLIFF(zg(6)) & w03 & wMid(zh(z), 4, -1)
                    bk += 1
                    ' The list starts with w09 and every target is followed by w09, so any target
                    ' can be looked up as w09 & target & w09.
                    catListOfRemoteTargets &= zg(6) & w09
                End If
            Next
        End If
        fileBlockSize = 20000000
    End Sub

    ''' <summary>
    ''' Matches the current source against the local TM index. SegmentSignatureTM builds a signature
    ''' of the lowercased text into strBuild3. The whole signature is scanned first, then
    ''' overlapping windows of it, and then possibly its tail. Finally the sorted entries of
    ''' catListOfTMmatches are turned into deduplicated "TM" entries in tmTUs.
    ''' </summary>
    Public Sub getTMmatches(ByVal onlyExact As Boolean)
        Dim y As Integer
        Dim x As Integer
        Dim z As Integer
        Dim step1 As Integer
        Dim f As Integer
        Dim fullRes As String = ""
        Dim downSignature As String = ""
        Dim onlyScan As String = ""
        Dim doSave As Boolean = True

        docSourceToScore = docSourceRawNoTags
        If docSourceToScore.Length < 1 Then Exit Sub
        catSegLength = docSourceToScore.Length
        If docSourceToScore.IndexOf("⚬") > -1 Then docSourceToScore = wReplace(docSourceToScore, "⚬", " ", 0, 0, 0)

        SegmentSignatureTM(docSourceToScore.ToLower, -1L)
        fullRes = strBuild3.ToString
        catSignatureLength = fullRes.Length
        ' A signature shorter than 2 characters is not looked up.
        If catSignatureLength < 2 Then Exit Sub
        If docSourceToScore.IndexOf("&") > -1 Then stripDownSegmentNoTagsNoNumbers(docSourceToScore, False, 2)

        ' A 2-character signature is scanned twice, once with the w01 end marker and once with the
        ' w02 start marker, the same markers the window scan adds. doSave = False then skips the
        ' window scan.
        If catSignatureLength = 2 Then
            ScanTmIndex(fullRes & w01)
            ScanTmIndex(w02 & fullRes)
            doSave = False
        Else
            ScanTmIndex(fullRes)
        End If
        ' With onlyExact, only the whole-signature scan runs, whether or not it fills slot 0.
        If onlyExact And tmTUs(0).Length > 0 Then Exit Sub
        If catTopRatedTU > 90 AndAlso catFoundTUs > 10 Then doSave = False
        If onlyExact Then Exit Sub
        ' Sets window length y and step x from the signature length. Example: length 20 gives y =
        ' 2 + CInt(4) = 6, which is within the 4 to 12 clamp, and x = 6 - 3 = 3.
        Select Case fullRes.Length
            Case 1, 2
                y = 1
                x = 1
            Case 3
                y = 2
                x = 1
            Case 4, 5
                y = 2
                x = 2
            Case 6, 7
                y = 3
                x = 2
            Case 8
                y = 4
                x = 2
            Case Else
                y = 2 + CInt(fullRes.Length / 5)
                If y > 12 Then y = 12
                If y < 4 Then y = 4
                x = y - y \ 2
        End Select
        z = 1
        ' Example for length 8 (y = 4, x = 2): windows start at 1, 3 and 5. The window at 5 covers
        ' characters 5 to 8, and because 5 + 4 > 8 it gets w01. The window at 7 would need 11 <= 9
        ' and is not scanned.
        Do While z + y <= fullRes.Length + 1 And doSave
            onlyScan = wMid(fullRes, z, y)
            If z + y > fullRes.Length Then onlyScan &= w01
            If z = 1 Then onlyScan = w02 & onlyScan
            ScanTmIndex(onlyScan)
            If onlyExact And tmTUs(0).Length > 0 Then Exit Sub
            z += x
            ' Stops early once there are enough results, either many high-rated ones or more than
            ' 100 in all.
            If catFoundTUs > 12 AndAlso (catTopRatedTU > 94 And catFoundTUs > 49 OrElse catFoundTUs > 100) Then Exit Do
            If z > fullRes.Length * 0.75 And catScore > 95 Then Exit Do
        Loop
        ' When results are few and weak, one more scan covers the last y - CInt(y * 0.49)
        ' characters. Example: y = 6 gives 6 - 3 = 3. For y of 1 or 2 the result is 1, and the
        ' scan is skipped.
        If catScore < 80 And catFoundTUs < 2 Then
            z = y - CInt(y * 0.49)
            If z > 1 Then
                onlyScan = wRight(fullRes, z) & w01
                ScanTmIndex(onlyScan)
            End If
        End If

        If catListOfTMmatches.IndexOf(w04) > -1 Then
            y = 0
            z = 0
            ' y becomes the first empty slot among 0 to 9. If all are filled, it stays 0.
            Do Until z > 9
                If tmTUs(z).Length < 1 Then
                    y = z
                    Exit Do
                End If
                z += 1
            Loop

            zh = catListOfTMmatches.Split(CChar(w04))
            ' Entries are sorted as strings, so their 3-character leading number sets the order.
            ' At most the first ten are converted.
            Array.Sort(zh)

            For f = 0 To zh.Length - 1
                If f > 9 Then Exit For
                If zh(f).Length > 5 Then
                    ' Entry layout: 3-digit number, signature up to w03, then tab-separated fields
                    ' up to w02 or the end. z is the 1-based position of w03, and it must be past
                    ' the number for the entry to count.
                    z = zh(f).IndexOf(w03) + 1
                    If z > 4 Then
                        If zh(f).IndexOf(w160) > -1 Then zh(f) = wReplace(zh(f), w160, "⚬", 0, 0, 0)
                        downSignature = wMid(zh(f), 4, z - 4)
                        ' The shown score is the absolute difference from 111. Example: "011"
                        ' gives |11 - 111| = 100.
                        x = wVal(wMid(zh(f), 1, 3), False) - 111
                        step1 = zh(f).IndexOf(w02) + 1
                        ' When no w02 follows w03, the fields run to the end of the entry.
                        If step1 < z Then step1 = zh(f).Length + 1
                        zg = (wMid(zh(f), z + 1, step1 - z - 1) & w09x12).Split(cTab)
                        ' cacheTUs keeps its content across calls, so a unit with the same fields
                        ' 6 and 4 that was already listed is skipped. The lookup relies on each
                        ' stored key ending in w09, which serves as the leading delimiter of the
                        ' next key.
                        If cacheTUs.IndexOf(w09 & zg(6) & w06 & zg(4) & w09) = -1 Then
                            tmTUs(y) = "TM " & CStr(Math.Abs(x)).PadLeft(3) & convertWFCtagsToXLIFF(downSignature) & w03 & wMid(zh(f), z + 1, -1)
                            cacheTUs &= zg(6) & w06 & zg(4) & w09
                            y += 1
                        End If
                    End If
                End If
            Next f
        End If
        ' Reorders the slots filled here together with any that were already present.
        sortTMresults()
    End Sub

    ''' <summary>
    ''' Prepares editing of the current grid row. It builds the preview HTML header once and warns
    ''' once about mismatched language codes. Outside auto mode it then pads the row with blank
    ''' lines so that it grows, and positions the source and target browsers over it before opening
    ''' the unit.
    ''' </summary>
    Public Sub CATLoad()
        Dim z As Integer
        Dim y As Integer
        Dim chunkLength As Integer = 0
        Dim bigChunk As String = ""
        Dim fontSize As String = ""

        ' Built only while empty and reused afterwards. Zoom is 88 + ptFontSize × 4 percent, so
        ' ptFontSize 3 gives 100. font-size is removed from docCSS so that the zoom alone sets the
        ' size.
        If previewHTMLroot = "" Then
            previewHTMLroot = "<html style=""height:95%; width:95%;""><head>" & _
            "<script type='text/javascript'>function getTableHeight() {var rect=document.getElementById('docTable').getClientRects(); " & _
            "var i=rect[0].bottom - rect[0].top; return i;}</script></head>"

            z = 88 + ptFontSize * 4
            fontSize = "zoom: " & z
            bigChunk = docCSS
            DeleteBetween(bigChunk, "font-size", ";", 0, 0)
            previewHTMLroot &= "<body style=""margin: 0px; padding:0px; " & bigChunk & fontSize & "%;"">"

            If paragraphStyle Is Nothing Then paragraphStyle = ""
            If paragraphStyle.Length > 0 Then
                fontSize = " style=""" & paragraphStyle & w34
            Else
                fontSize = " style="""
            End If
            previewHTMLroot &= "<table id=""docTable""" & fontSize & " width:100%; "">"
            previewHTMLroot &= "<tr><td style=""border-spacing: 0; border-collapse: collapse; width:100%; padding: 8px,15px,0px,8px;"" id=sEgSoUrCe><hr></td></tr>"
        End If

        translationInProgress = True
        ' Gives thisTMindex(1) two code-1 characters when it is missing or shorter than 2.
        If thisTMindex(1) Is Nothing Then thisTMindex(1) = Convert.ToChar(1).ToString & Convert.ToChar(1).ToString
        If thisTMindex(1).Length < 2 Then thisTMindex(1) = Convert.ToChar(1).ToString & Convert.ToChar(1).ToString
        y = 0
        ' A mismatch is flagged when the first two letters of the user's code do not start the
        ' TM's code, ignoring case. "en-US" against "EN-GB" does not count as a mismatch.
        If userSourceLang.Length > 1 And flObject(mtFnnb).bSourceLang.IndexOf(wMid(userSourceLang, 1, 2), 0, StringComparison.OrdinalIgnoreCase) + 1 <> 1 Then y = 1
        If userTargetLang.Length > 1 And flObject(mtFnnb).bTargetLang.IndexOf(wMid(userTargetLang, 1, 2), 0, StringComparison.OrdinalIgnoreCase) + 1 <> 1 Then y = 1
        If y = 1 And wasLngWarned = False Then
            wasLngWarned = True
            fontSize = flObject(mtFnnb).bSourceLang & " > " & flObject(mtFnnb).bTargetLang
            fontSize = fontSize.Trim
            bigChunk = userSourceLang & " > " & userTargetLang
            bigChunk = bigChunk.Trim
            ' wasLngWarned is already set, so no further warning appears even when this one is
            ' suppressed. The message shows only when both language pairs are longer than 6
            ' characters, that is, when codes exist on both sides of " > ".
            If bigChunk.Length > 6 And fontSize.Length > 6 Then _
               WfMessageBox("The current Translation Memory's language codes: " & fontSize & _
                       "~~are different from the XLIFF document's language codes: " & bigChunk & _
                       "." & "~~This is not a big problem with +Tools. However, you may want to correct that later.", 0, "+Tools")
        End If

        If autoMode <> 0 Then
            openTranslationUnit()
            Exit Sub
        End If

        Dim ResultsGrid As DataGridView = Solnorix.ResultsGrid

        webTuRatio = 0

        ' Row fnPtr(fileChannel, 0) is the current one. The longer of its source and target text
        ' becomes the base, and chunkLength temporarily holds the column it is written back to.
        fontSize = ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(gridSourceIdx).Value.ToString
        bigChunk = ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(gridTargetIdx).Value.ToString
        chunkLength = gridSourceIdx
        If bigChunk.Length > fontSize.Length Then
            fontSize = bigChunk
            chunkLength = gridTargetIdx
        End If
        If fontSize.IndexOf(w1310) > -1 Then fontSize = wReplace(fontSize, w1310, "", 0, 0, 0)

        ' fnPtr(fileChannel, 10) = 1 puts the browsers side by side, with full row height and half
        ' the width each. Any other value stacks them, with half the height each. Texts longer
        ' than 70 or 140 characters get extra blank lines.
        If fnPtr(fileChannel, 10) = 1 Then z = 70 Else z = 140
        If fontSize.Length > z Or fnPtr(fileChannel, 10) = 1 Then
            fontSize &= textBlankLine
            If fontSize.Length > 768 Then fontSize &= textBlankLine
        End If

        If fnPtr(fileChannel, 10) = 1 Then
            ' The trailing blank lines enlarge the row through AutoResizeRows, which gives the
            ' browsers room.
            ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(chunkLength).Value = fontSize & textBlankLine & textBlankLine & textBlankLine
        Else
            ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(chunkLength).Value = fontSize _
                & textBlankLine & textBlankLine & textBlankLine & textBlankLine
        End If
        ResultsGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        ResultsGrid.AutoResizeRows()

        y = 0
        If catShowNumbers Then
            y = ResultsGrid.Columns(0).Width
        Else
            ResultsGrid.Columns(0).Visible = False
        End If
        Solnorix.WebBrowserSource.Left = ResultsGrid.Left + y + 1
        If fnPtr(fileChannel, 10) = 1 Then y += ResultsGrid.Columns(1).Width
        Solnorix.WebBrowserTarget.Left = ResultsGrid.Left + y + 1
        y = ResultsGrid.Rows(fnPtr(fileChannel, 0)).Height
        If fnPtr(fileChannel, 10) <> 1 Then y /= 2
        Solnorix.WebBrowserSource.Height = y - 1
        Solnorix.WebBrowserTarget.Height = y - 1
        ' The top is the grid top plus the header height plus the heights of all rows above the
        ' current one.
        chunkLength = ResultsGrid.Top + gridColumnHeaderHeight + 1
        For z = 0 To fnPtr(fileChannel, 0) - 1
            chunkLength += ResultsGrid.Rows(z).Height
        Next
        Solnorix.WebBrowserSource.Top = chunkLength
        If fnPtr(fileChannel, 10) <> 1 Then chunkLength += (y - 1)
        Solnorix.WebBrowserTarget.Top = chunkLength

        ' The browsers span columns 1 and 2 less 2 pixels, and each takes half of that when side
        ' by side.
        y = ResultsGrid.Columns(1).Width + ResultsGrid.Columns(2).Width - 2
        If fnPtr(fileChannel, 10) = 1 Then y /= 2
        Solnorix.WebBrowserSource.Width = y
        Solnorix.WebBrowserTarget.Width = y

        Solnorix.WebBrowserSource.Visible = True
        Solnorix.WebBrowserTarget.Visible = True
        Solnorix.WebBrowserSource.BringToFront()
        Solnorix.WebBrowserTarget.BringToFront()
        ResultsGrid = Nothing
        blockEvents = False
        openTranslationUnit()
    End Sub

    ''' <summary>
    ''' Overwrites each "&lt;...&gt;" span, brackets included, with w06 repeated to the same length,
    ''' so the string's length and positions stay unchanged. Example: in "a&lt;br&gt;c" the 4
    ''' characters from position 2 are replaced. The loop stops at an unclosed "&lt;" or after 999
    ''' tags.
    ''' </summary>
    Public Sub simpleDeletetags(ByRef theSeg As String)
        Dim tstart As Integer = theSeg.IndexOf("<") + 1
        Dim tend As Integer
        Dim loops As Integer = 0

        Do While tstart > 0 And loops < 999
            tend = theSeg.IndexOf(">", tstart - 1) + 1
            If tend <= tstart Then Exit Do
            writeToString(theSeg, tstart, tend - tstart + 1, w06.PadRight(tend - tstart + 1, CChar(w06)))
            tstart = theSeg.IndexOf("<", tend - 1) + 1
            loops += 1
        Loop
    End Sub

    ''' <summary>
    ''' Converts only single-digit tags: "&gt;" has to be two positions after "&lt;", and the
    ''' character between has to be a digit. "&lt;3&gt;" becomes lessThan, 3, moreThan, while
    ''' "&lt;12&gt;" is left as it is.
    ''' </summary>
    Public Sub changeHTMLtoLessMore(ByRef theSeg As String)
        Dim x As Integer = theSeg.IndexOf("<") + 1
        Dim y As Integer
        Do While x > 0
            If x > 0 Then
                y = theSeg.IndexOf(">", x - 1) + 1
            Else
                y = 0
            End If
            If y > x And y < x + 3 AndAlso "0123456789".IndexOf(wMid(theSeg, x + 1, 1)) > -1 Then
                writeToString(theSeg, x, 1, lessThan)
                writeToString(theSeg, y, 1, moreThan)
            End If
            x = theSeg.IndexOf("<", x) + 1
            y = 0
        Loop
    End Sub

    ''' <summary>
    ''' Copies the short placeholder tags at the start and end of docSeg onto mtSeg when mtSeg lacks
    ''' them. A tag is compared by its first three characters and is carried over together with an
    ''' adjacent space.
    ''' </summary>
    Public Sub restoreTagsFromDoc(ByVal docSeg As String, ByRef mtSeg As String)
        Dim x As Integer
        Dim y As Integer

        changeHTMLtoLessMore(mtSeg)

        ' A leading tag is taken only if moreThan appears within the first 4 characters. The loop
        ' stops once mtSeg already begins with a tag.
        Do While docSeg.IndexOf(lessThan) + 1 = 1
            y = docSeg.IndexOf(moreThan) + 1
            If y > 0 And y < 5 Then
                If mtSeg.IndexOf(lessThan) + 1 = 1 Then Exit Do
                If wMid(docSeg, y + 1, 1) = " " Then y += 1
                If mtSeg.IndexOf(wMid(docSeg, 1, 3)) = -1 Then mtSeg = wMid(docSeg, 1, y) & mtSeg
                docSeg = wMid(docSeg, y + 1, -1)
            Else
                Exit Do
            End If
            docSeg = docSeg.Trim
        Loop

        ' A trailing tag is taken while moreThan sits at one of the last two positions and its
        ' lessThan starts within the last six characters, after position 3.
        x = docSeg.LastIndexOf(moreThan) + 1
        Do While x > docSeg.Length - 2
            y = docSeg.LastIndexOf(lessThan) + 1
            If y <= 3 Or y <= docSeg.Length - 7 Then Exit Do
            If wMid(docSeg, y - 1, 1) = " " Then y -= 1
            If mtSeg.IndexOf(wMid(docSeg, y, 3)) = -1 Then mtSeg &= wMid(docSeg, y, -1)
            docSeg = wMid(docSeg, 1, y - 1)
            docSeg = docSeg.Trim
            x = docSeg.LastIndexOf(moreThan) + 1
        Loop
        mtSeg = mtSeg.Trim
    End Sub

    ''' <summary>
    ''' Moves leading and trailing markup into catSourceHeadTag and catSourceTailTag and strips it
    ''' from theSeg, but only when no "&lt;" remains between them. Example, assuming isTranslatable
    ''' accepts "Hello": "&lt;b&gt;Hello&lt;/b&gt;" gives head "&lt;b&gt;", tail "&lt;/b&gt;" and
    ''' theSeg "Hello".
    ''' </summary>
    Public Sub extractXmlHeadTailtags(ByRef theSeg As String)
        Dim start0 As Integer
        Dim start2 As Integer
        Dim end0 As Integer
        Dim end1 As Integer
        theSeg = theSeg.Trim
        catSourceHeadTag = ""
        catSourceTailTag = ""

        start0 = theSeg.IndexOf("<") + 1
        If start0 <> 0 And start0 <= 1 Then
            ' Walks forward tag by tag, also passing over gaps whose text is not translatable.
            ' start0 ends on the ">" that closes the head.
            Do While start0 > 0
                start2 = theSeg.IndexOf(">", start0 - 1) + 1
                If start2 = 0 Then Exit Do
                end1 = theSeg.IndexOf("<", start2 - 1) + 1
                If end1 = 0 Or end1 > start2 + 1 Then
                    If end1 > start2 + 1 AndAlso isTranslatable(wMid(theSeg, start2 + 1, end1 - start2 - 1)) Then
                        start0 = start2
                        Exit Do
                    ElseIf end1 = 0 Then
                        start0 = start2
                        Exit Do
                    End If
                End If
                start0 = end1
            Loop
        Else
            start0 = 0
        End If

        end1 = theSeg.LastIndexOf(">") + 1
        If end1 = 0 Or end1 < theSeg.Length - 0 Then
            end0 = 0
        Else
            end0 = theSeg.Length
            ' Walks backward without crossing start0, so head and tail never overlap. When no
            ' translatable gap is found, end0 falls back to the length, which gives a
            ' one-character tail that the length check below ignores.
            Do While end0 > start0
                start2 = theSeg.LastIndexOf("<", end0 - 1) + 1
                If start2 = 0 Or start2 <= start0 Then
                    end0 = theSeg.Length
                    Exit Do
                End If
                end1 = theSeg.LastIndexOf(">", start2 - 1) + 1
                If start2 - end1 > 1 AndAlso isTranslatable(wMid(theSeg, end1 + 1, start2 - end1 - 1)) Then
                    If start2 < start0 Then start2 = start0
                    end0 = start2
                    Exit Do
                ElseIf end1 <= start0 Or end1 = 0 Then
                    If start2 < start0 Then start2 = start0
                    end0 = start2
                    Exit Do
                Else
                    end0 = end1
                End If
            Loop
        End If

        start2 = theSeg.IndexOf("<", start0) + 1
        ' Markup in the middle cancels the split: both tags stay empty and theSeg is only trimmed.
        If start2 > 0 And start2 < end0 Then Exit Sub

        If start0 > 0 Then catSourceHeadTag = wMid(theSeg, 1, start0)
        If end0 > 0 Then catSourceTailTag = wMid(theSeg, end0, -1)
        If catSourceHeadTag.Length > 2 Then theSeg = wMid(theSeg, catSourceHeadTag.Length + 1, -1)
        If catSourceTailTag.Length > 2 Then theSeg = wMid(theSeg, 1, theSeg.Length - catSourceTailTag.Length)
    End Sub

    ''' <summary>
    ''' Appends a paragraph marker followed by w1310. The marker is " &lt;hr&gt;. " when the last
    ''' sentence-ending mark (., ?, !, :, or the character with code 12290) lies within the final
    ''' three characters, and ". &lt;wbr&gt;. " otherwise. Example: "Hello world." ends its mark at
    ''' 12 &gt; 9, so it gets " &lt;hr&gt;. ". w11 then becomes "&lt;br&gt;".
    ''' </summary>
    Public Sub addParagraphsMarksToMT(ByRef theText As String)
        Dim rank1 As Integer = theText.Length
        If rank1 < 2 Then Exit Sub

        trimWhiteSpaces(theText, "", 0)
        rank1 = theText.LastIndexOf(".") + 1
        Dim rank2 As Integer = theText.LastIndexOf("?") + 1
        ' The "rank1 = 0" test lets a later mark win when no earlier mark was found.
        If rank2 > rank1 Or rank1 = 0 Then rank1 = rank2
        rank2 = theText.LastIndexOf("!") + 1
        If rank2 > rank1 Or rank1 = 0 Then rank1 = rank2
        rank2 = theText.LastIndexOf(":") + 1
        If rank2 > rank1 Or rank1 = 0 Then rank1 = rank2
        rank2 = theText.LastIndexOf(Convert.ToChar(12290).ToString) + 1
        If rank2 > rank1 Or rank1 = 0 Then rank1 = rank2
        If rank1 > theText.Length - 3 Then
            theText &= " <hr>. " & w1310
        Else
            theText &= ". <wbr>. " & w1310
        End If
        ReplaceIfFound(theText, w11, "<br>", 0)
    End Sub

    ''' <summary>
    ''' Strips a leading "&lt;w:p...&gt;" opening, converts the paragraph for display, and removes
    ''' placeholders, then appends the text once to originalDocToMT followed by a space.
    ''' </summary>
    Public Sub addToDocumentToTranslate(ByVal theParagraph As String)
        Dim rank As Integer

        If instrTag(1, theParagraph, "<w:p", 1, False) > 0 Then
            rank = instrTag(1, theParagraph, "<w:p", 1, False)
            rank = theParagraph.IndexOf(">", rank) + 1
            If rank > 0 Then theParagraph = wMid(theParagraph, rank + 1, -1)
        End If
        theParagraph = tagXLIFFSegment_To_Display(theParagraph, 0, 0, True)
        theParagraph = theParagraph.Trim
        ' Placeholders are removed in order from 0 and stop at the first missing number, so
        ' without a 0 placeholder none are removed.
        For rank = 0 To 256
            If theParagraph.IndexOf(lessThan & rank & moreThan) > -1 Then
                theParagraph = theParagraph.Replace(lessThan & rank & moreThan, " ")
            Else
                Exit For
            End If
        Next
        StripMultipleSpaces(theParagraph)
        trimWhiteSpaces(theParagraph, "", 0)
        If theParagraph.Length < 2 Then Exit Sub
        If originalDocToMT.IndexOf(theParagraph & " ") = -1 Then originalDocToMT &= theParagraph & " "
        addParagraphsMarksToMT(originalDocToMT)
    End Sub

    ''' <summary>
    ''' Runs pretranslation in steps on channel 20. When MTstatus(20) is not 2, it takes the next
    ''' chunk and starts a request. When it is 2, it collects mtTUs(20) and appends the target. Once
    ''' no source remains, it aligns the full source with the collected target and resets. The MT
    ''' usage flag is forced on and then restored.
    ''' </summary>
    Public Sub preMachineTranslate(ByVal isSynchronous As Boolean)
        Dim percentAdvance As Integer
        Dim grabbedTarget As String
        Dim savedState As Boolean

        If catMinimalSetup Then
            savedState = catMinimalUsesMT
            catMinimalUsesMT = True
        Else
            savedState = catUsesMT
            catUsesMT = True
        End If

        Try
            ' The full source is saved on the first call, so alignment and progress keep working
            ' from the whole document.
            If docToTranslateBackup.Length < 1 Then docToTranslateBackup = originalDocToMT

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
                MTtimer(20) = DateTimeOffset.Now.ToUnixTimeSeconds
                mtTUs(20) = ""
                mtChannel = 20
                doMachineTranslate(False)
                mtChannel = 20
                If mtTUs(20).Length > 0 Then
                    grabbedTarget = getTargetFromMtedTU(mtTUs(20))
                    If targetDocAfterMT.IndexOf(grabbedTarget & " ") = -1 Then targetDocAfterMT &= grabbedTarget & " "
                    If autoMode = 7 Then
                        If catMinimalSetup Then catMinimalUsesMT = savedState Else catUsesMT = savedState
                        Exit Sub
                    ElseIf originalDocToMT.Length > 1 Or sourceChunkToMT.Length > 1 Then
                        MTstatus(20) = 1
                    Else
                        MTstatus(mtChannel) = 0
                        strBuildAlign = New Text.StringBuilder(w1310 & w1310)
                        align2docs(docToTranslateBackup, targetDocAfterMT)
                        targetDocAfterMT = ""
                        originalDocToMT = ""
                        sourceChunkToMT = ""
                        preTranslationRunning = 0
                        statusPrefix = "Pretranslation (" & mtProperties(mtChannel).mtVisibleName & "): 100%"
                    End If
                End If
            End If
            If catMinimalSetup Then
                catMinimalUsesMT = savedState
            Else
                catUsesMT = savedState
            End If

            'update status bar
            If originalDocToMT.Length > 2 Then
                blockEvents = True
                ' Progress is 100 minus the remaining share, and the +1 avoids dividing by zero.
                ' Example: total 999 with 250 left gives 100 - 25 = 75, shown as 74%.
                percentAdvance = 100 - CInt(originalDocToMT.Length / (docToTranslateBackup.Length + 1) * 100)
                statusPrefix = "Pretranslation (" & mtProperties(mtChannel).mtVisibleName & "): " & CStr(percentAdvance - 1) & "%"
                Solnorix.ToolStripStatusLabel1.Text = statusPrefix
                blockEvents = False
            End If
        Catch ex As Exception
            debugReport("Error in preMachineTranslate()", "")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the seconds elapsed since MTtimer(mtChannel) against the channel's timeout. Past
    ''' intTimeOut + 1 seconds, and only when mtProperties(22).mtUrl is set, it marks the channel
    ''' with status 90. Example: 32 seconds against a 30-second timeout counts as a timeout. Auto
    ''' modes 2 and 7 skip this check.
    ''' </summary>
    Public Sub warnIfTimeout()
        Dim intTimer As Long

        If autoMode = 2 Or autoMode = 7 Then Exit Sub
        intTimer = DateTimeOffset.Now.ToUnixTimeSeconds - MTtimer(mtChannel)
        Solnorix.ToolStripStatusLabel1.Text = mtProperties(mtChannel).mtVisibleName & _
            ": " & CStr(intTimer) & "/" & mtProperties(mtChannel).mtTimeOut
        If intTimer > mtProperties(mtChannel).intTimeOut + 1 AndAlso mtProperties(22).mtUrl.Length > 0 Then
            statusPrefix = mtProperties(mtChannel).mtVisibleName & " TIMEOUT! "
            Solnorix.ToolStripStatusLabel1.Text = statusPrefix
            MTstatus(mtChannel) = 90
        End If
    End Sub

End Module
