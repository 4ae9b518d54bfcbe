Partial Public Module catTool

    Public Sub restTagsAfterMT(ByRef theSeg As String)

        Dim pos1, pos2, k As Integer
        Dim blank As String = " "
        Dim thisTagNumber As String = ""

        If theSeg.IndexOf("\u", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            decodeU_encoded(theSeg)
        End If

        If theSeg.IndexOf("html>", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            ReplaceIfFound(theSeg, "<html>", "", 1)
            ReplaceIfFound(theSeg, "</html>", "", 1)
        End If

        If theSeg.IndexOf("&nbsp;", 0, StringComparison.OrdinalIgnoreCase) > -1 Then theSeg = wReplace(theSeg, "&nbsp;", w160, 0, 0, 1)
        ' Blanks beside the markers are removed here, so the spacing around each restored tag
        ' comes only from its type digit.
        If theSeg.IndexOf(aiEndTag(mtChannel) & " ", 0, StringComparison.OrdinalIgnoreCase) > -1 Then theSeg = wReplace(theSeg, aiEndTag(mtChannel) & " ", aiEndTag(mtChannel), 0, 0, 0)
        If theSeg.IndexOf(" " & aiStartTag(mtChannel), 0, StringComparison.OrdinalIgnoreCase) > -1 Then theSeg = wReplace(theSeg, " " & aiStartTag(mtChannel), aiStartTag(mtChannel), 0, 0, 0)

        If mtProperties(mtChannel).mtTagPlaceHolder.Length > 1 Then
            pos1 = theSeg.IndexOf(aiStartTag(mtChannel))
            k = 0
            strBuild0 = New System.Text.StringBuilder(theSeg)

            Do While pos1 > -1
                pos2 = theSeg.IndexOf(aiEndTag(mtChannel), pos1)
                If pos2 > pos1 + aiStartTag(mtChannel).Length Then
                    ' Every non-digit from the type digit up to the character before the end tag
                    ' is marked with cTab in the builder copy and then stripped, so stray
                    ' characters inside a marker are dropped. The indexes stay valid because
                    ' theSeg itself does not change inside this loop.
                    For k = pos1 + 3 To pos2
                        If "0123456789".IndexOf(theSeg.Substring(k - 1, 1)) = -1 Then strBuild0(k - 1) = cTab
                    Next
                Else
                    Exit Do
                End If
                pos1 = theSeg.IndexOf(aiStartTag(mtChannel), pos1 + 2)
            Loop
            ' k is above 0 only if at least one marker was processed; otherwise theSeg is kept as
            ' it is.
            If k > 0 Then theSeg = strBuild0.ToString.Replace(cTab, "")
        End If

        pos1 = theSeg.IndexOf(aiStartTag(mtChannel))
        Do While pos1 > -1
            pos2 = theSeg.IndexOf(aiEndTag(mtChannel), pos1)
            ' A marker is accepted only when the end tag lies 4 to 6 characters after pos1. The
            ' type digit is at pos1+2 and the tag number at pos1+3. A leading "0" in the number is
            ' dropped, so digits "305" give type 3, number "5", and "212" give type 2, number
            ' "12".
            If pos2 > pos1 + 3 And pos2 - pos1 < 7 Then
                If theSeg.Substring(pos1 + 3, 1) = "0" Then
                    thisTagNumber = theSeg.Substring(pos1 + 4, 1)
                Else
                    thisTagNumber = theSeg.Substring(pos1 + 3, 2)
                End If
                ' Type 1 gives the bare tag, 2 adds a blank before it, 3 after it, and 4 on both
                ' sides. Any other type digit leaves the marker as it is.
                Select Case theSeg.Substring(pos1 + 2, 1)
                    Case "1"
                        ' String.Replace rewrites every copy of this marker text, not only the one
                        ' at pos1.
                        theSeg = theSeg.Replace(theSeg.Substring(pos1, pos2 - pos1 + 1), lessThan & thisTagNumber & moreThan)
                        Exit Select
                    Case "2"
                        theSeg = theSeg.Replace(theSeg.Substring(pos1, pos2 - pos1 + 1), blank & lessThan & thisTagNumber & moreThan)
                        Exit Select
                    Case "3"
                        theSeg = theSeg.Replace(theSeg.Substring(pos1, pos2 - pos1 + 1), lessThan & thisTagNumber & moreThan & blank)
                        Exit Select
                    Case "4"
                        theSeg = theSeg.Replace(theSeg.Substring(pos1, pos2 - pos1 + 1), blank & lessThan & thisTagNumber & moreThan & blank)
                        Exit Select
                End Select
            End If
            pos1 = theSeg.IndexOf(aiStartTag(mtChannel), pos1 + 1)
        Loop

        ' &gt; is only converted when &lt; is also present.
        If theSeg.IndexOf("&lt;", 0) > -1 Then
            theSeg = theSeg.Replace("&lt;", "<")
            theSeg = theSeg.Replace("&gt;", ">")
        End If
        ' Tag number 0 produces no tag. Digits "100" give type 1 and number "0", and the result is
        ' removed here.
        If theSeg.IndexOf(lessThan & "0" & moreThan) > -1 Then theSeg = theSeg.Replace(lessThan & "0" & moreThan, "")
        ' This is a single pass, so a run of four spaces becomes two, not one.
        If theSeg.IndexOf("  ") > -1 Then theSeg = theSeg.Replace("  ", " ")
    End Sub


    Public Function getBrowserSegmentInnerHTML(ByVal theBrowser As WebBrowser) As String
        Dim thecrpos, crpos, h As Integer
        Dim theNewHTML As String
        Dim CN As Integer

        ' Returns "" when there is no document, no element with id "segment", or any exception.
        If theBrowser.Document Is Nothing Then
            Return ""
        End If
        If theBrowser.Document.GetElementById("segment") Is Nothing Then
            Return ""
        End If

        Try
            theNewHTML = theBrowser.Document.GetElementById("segment").InnerHtml
            If theNewHTML Is Nothing Then theNewHTML = ""
            If theNewHTML.IndexOf("&") > -1 Or theNewHTML.IndexOf("<") > -1 Then
                ListReplace(theNewHTML, "&lt;:<,&gt;:>,<p>:,</p>:,<br>:,<br/>:", 1)
                If theNewHTML.Length > 3 Then
                    ' The search runs backwards from Length-3, so an "&nbsp;" ending in the last
                    ' two characters is not converted. The +1 makes the result 1-based, so 0 means
                    ' none was found.
                    thecrpos = CInt(theNewHTML.LastIndexOf("&nbsp;", theNewHTML.Length - 2 - 1)) + 1
                    Do Until thecrpos = 0
                        ' The marker has the same length as "&nbsp;", so the positions used by the
                        ' backward scan stay valid.
                        writeToString(theNewHTML, thecrpos, 6, "ùùùùùù") ' this should mark an internal, not-visible space
                        ' A match at position 1 has nothing before it, and searching again would
                        ' need a negative start index.
                        If thecrpos < 2 Then Exit Do
                        thecrpos = CInt(theNewHTML.LastIndexOf("&nbsp;", thecrpos - 1 - 1)) + 1
                    Loop
                    If theNewHTML.IndexOf("ùùùùùù") > -1 Then
                        theNewHTML = wReplace(theNewHTML, "ùùùùùù", " ", 0, 0, 0)
                    End If
                End If
            End If
            If theNewHTML IsNot Nothing Then
                Return theNewHTML
            End If

        Catch ex As Exception
            Return ""
        End Try

        Return ""

    End Function

    Public Sub addToAC(ByVal strU As String)
        Dim idx0 As Integer
        Dim idx As Integer
        blockEvents = True
        ' ACcache holds each item as " " & text & w09. Because the test is a case-insensitive
        ' substring search, a new item that is a prefix of an existing one is also skipped.
        If ACcache.IndexOf(" " & strU, 0, StringComparison.OrdinalIgnoreCase) = -1 Then
            ' In dictation mode the item starts with its row number and w160. pasteTextAtCursor
            ' only cuts this number when w160 sits at index 0 to 2, which covers numbers of up to
            ' two digits.
            If dictationMode Then strU = Solnorix.DataGridView2.Rows.Count + 1 & w160 & strU
            idx0 = dgv2ItemCount
            ACcache = ACcache & " " & strU & w09

            If strU.IndexOf("<") = 0 Then
                idx0 = Solnorix.DataGridView2.Rows.Add((w09 & strU).Split(cTab))
            Else
                idx = strU.IndexOf(gloArrow)
                If idx > -1 Then
                    ' When the text from index idx+3 on also begins the item, only the part before
                    ' the arrow is kept.
                    If strU.IndexOf(wMid(strU, idx + 4, -1)) = 0 Then
                        strU = wMid(strU, 1, idx)
                    End If
                    idx0 = Solnorix.DataGridView2.Rows.Add((w09 & strU).Split(cTab))
                Else
                    If acDoubleHeight = 3 And acListType = 1 Then
                        If strU.Length > charsPerLineInPopup * 2 Then
                            strU = wMid(strU, 1, CInt(charsPerLineInPopup * 2)) & "…"
                        End If
                    End If

                    ' From the eleventh item on, items fill extra columns of the first ten rows:
                    ' item 23 goes to row 3, column 3. A column is shown at width 48 the first
                    ' time it is used.
                    If dgv2ItemCount \ 10 > 0 Then ' If we use different DGV2 columns for different AC items of same type
                        idx0 = idx0 Mod 10
                        dgv2ColIdx = (dgv2ItemCount \ 10) + 1
                        If Solnorix.DataGridView2.Columns(dgv2ColIdx).Visible = False Then
                            Solnorix.DataGridView2.Columns(dgv2ColIdx).Visible = True
                            Solnorix.DataGridView2.Columns(dgv2ColIdx).Width = 48
                        End If
                        Solnorix.DataGridView2.Rows(idx0).Cells(dgv2ColIdx).Value = strU

                    Else
                        idx0 = Solnorix.DataGridView2.Rows.Add((w09 & strU).Split(cTab))

                    End If
                End If
            End If
            ' The Tag keeps the text as displayed, after any shortening above.
            Solnorix.DataGridView2.Rows(CInt(idx0)).Cells(dgv2ColIdx).Tag = strU
        End If
        ' The item is counted even when it is skipped as a duplicate, and this count decides the
        ' row and column of later items.
        dgv2ItemCount = dgv2ItemCount + 1
    End Sub

    Public Sub showPopup(ByVal ACidx As Integer)
        Dim lngth, i, j, k, m As Integer
        Dim lngth0 As Integer
        Dim lngth2 As Integer
        Dim longestStr, txt, thisTagIdx As String
        Dim gridSize0 As Size
        Dim DGV2 As System.Windows.Forms.DataGridView

        If autoMode Then Exit Sub

        txt = ""
        ' Starting from "W" keeps the measured width at least one character.
        longestStr = "W"
        'length in pixels that one character occupies
        If pixelsPerCharInPopup < 1 Then
            ' The width is measured once and reused while it is 1 or more. Language families above
            ' 2 get 1.7 times the measured width.
            pixelsPerCharInPopup = Solnorix.getTestSize("This string is testing the mean horizontal pixels per character. MMMM0000", -1, 600).Width / 74
            ' For Arabic with bold font DGV2: 9.34, DGV: 8.76
            If languageFamily(0) > 2 Or languageFamily(1) > 2 Then pixelsPerCharInPopup = pixelsPerCharInPopup * 1.7
        End If

        DGV2 = Solnorix.DataGridView2
        ' Find the longest string in all rows and define its length
        If DGV2.Rows.Count < 1 Then 'We have deleted everyting in DGV2, all rows are gone
            Solnorix.ToolStripStatusLabel1.Text = ""
            Exit Sub
        End If

        For i = 0 To DGV2.Rows.Count - 1
            txt = DGV2.Rows(CInt(i)).Cells(1).Value.ToString
            If txt Is Nothing Then txt = ""
            If txt.Length > longestStr.Length Then
                longestStr = txt
            End If
        Next
        ' And get the size of the longest string as a rectangle
        ' Note that we need the size with the forms String font (GridFontInherited)
        If acListType = 2 Then ' Concordance has no numbers and three columns
            DGV2.Columns(0).Visible = False
            DGV2.Columns(1).DefaultCellStyle.ForeColor = Color.DarkBlue
            If catShowNumbers Then
                m = reZoom(26)
            Else
                m = reZoom(4)
            End If
            DGV2.SelectionMode = DataGridViewSelectionMode.CellSelect
            If dgv2ColIdx < 2 Then
                gridSize0 = Solnorix.getTestSize(longestStr, Solnorix.WebBrowserTarget.Width + 2, 600)
            Else
                gridSize0 = New Size(0, 0)
                Solnorix.DataGridView2.Columns(1).Width = 48
                For k = 1 To 12
                    If k < DGV2.Columns.Count Then
                        If DGV2.Columns(k).Visible Then gridSize0.Width += DGV2.Columns(k).Width
                    End If
                    If k < DGV2.Rows.Count Then gridSize0.Height += DGV2.Rows(0).Height
                Next
            End If
            lngth0 = gridSize0.Width
            ' The popup shifts left so its right edge stays inside WebBrowserTarget, but it never
            ' goes left of x = 2.
            If webCursor.X + lngth0 > Solnorix.WebBrowserTarget.Left + Solnorix.WebBrowserTarget.Width Then
                webCursor.X = Solnorix.WebBrowserTarget.Left + Solnorix.WebBrowserTarget.Width - lngth0
            End If
            If webCursor.X < 2 Then webCursor.X = 2
            DGV2.Left = webCursor.X
            DGV2.Top = webCursor.Y
            DGV2.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False
        Else
            DGV2.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            DGV2.Columns(0).Visible = True
            DGV2.Columns(0).Width = CInt(textCharWidth * 3) + 6
            m = 28 * gridFontSize / 10
            If catRemoteTMactive Then m *= 1.1
            If Solnorix.tButton10.Visible Then m *= 1.6
            catTopOfAC = Solnorix.WebBrowserTarget.Top + Solnorix.WebBrowserTarget.Height + 8

            DGV2.Top = catTopOfAC - 24
            lngth = CInt(longestStr.Length * pixelsPerCharInPopup)
            DGV2.Left = Solnorix.DGV.Left + Solnorix.DGV.Columns(0).Width + 8
            If catShowNumbers Then
                lngth2 = Solnorix.DGV.Columns(0).Width
            Else
                lngth2 = 0 'if the numbering is off, we don`t have first column with numbers.
            End If
            lngth0 = Solnorix.DGV.Width - lngth2 - 32

            ' Text wider than the free width less 20 px wraps onto two lines at the full free
            ' width. Shorter text gets a popup just wide enough for it plus column 0 and 32 px.
            If lngth > lngth0 - 20 Then
                ' The ZZZZZZZZZZZZ0000000000000000000ZZZZZZZZZZZZZZZ string has to be split on two lines, while
                ' MMMMMMMMMMMM0000000000000000000MMMMMMMMMMMMMMMMMM string will fit within one line of same width
                acDoubleHeight = 2
                DGV2.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
            Else
                acDoubleHeight = 1
                lngth0 = DGV2.Columns(0).Width + lngth + 32 'the length plus the length of the first column and its left edge
            End If
        End If

        If lngth0 < 32 Then lngth0 = 32 ' and the right edge
        DGV2.Width = lngth0 'the full length with entire columns: (0) and width
        txt = DGV2.Rows(0).Cells(1).Value.ToString ' When we remove items in DGV2 the row(0) may not exist
        If txt Is Nothing Then txt = ""

        ' The tag browser is drawn in red. isACred records the current colour, so the styles are
        ' only reassigned when the colour changes.
        If acListType = 2 And (txt.IndexOf(lessThan) + 1) = 1 Then ' In case we show Tag Browser, only one column with tags
            If isACred = False Then
                DGV2.DefaultCellStyle.ForeColor = Color.Red
                DGV2.RowsDefaultCellStyle.ForeColor = Color.Red
                isACred = True
            End If
            DGV2.Columns(0).Visible = False
            If dgv2ItemCount < 10 Then DGV2.Columns(1).Width = lngth0 - 2 ' If we have just one big text width-2
        Else

            If isACred Then
                DGV2.DefaultCellStyle.ForeColor = Color.DarkBlue
                DGV2.RowsDefaultCellStyle.ForeColor = Color.DarkBlue
                isACred = False
            End If
        End If
        If acListType = 1 Then
            DGV2.Columns(1).Width = lngth0 - CInt(textCharWidth * 3) - 2
            isACred = False
        Else
            If dgv2ItemCount < 10 Then DGV2.Columns(1).Width = lngth0 - 2
        End If
        If acDoubleHeight > 1 And acListType = 1 Then
            lngth0 = lngth0 - m
            ' This is the character budget over acDoubleHeight lines once m is taken off. With
            ' width 600, m 28 and 8 px per character: 572 / 8 * 2 = 143, less 5 gives 138.
            maxCharInAC = CInt(lngth0 / pixelsPerCharInPopup * acDoubleHeight)
            maxCharInAC = maxCharInAC - 5 'to avoid abnormal length AutoCompleteItem

            For i = 0 To DGV2.Rows.Count - 1
                ' Rows holding the ChrW(&H2006) plus two spaces marker show a waiting text, and
                ' pasteTextAtCursor refuses to paste that marker.
                If DGV2.Rows(CInt(i)).Cells(1).Value.ToString.IndexOf(CStr(ChrW(&H2006)) & "  ") > -1 Then
                    txt = "Waiting for server…" & CStr(ChrW(&H2006)) & "  "
                Else
                    txt = Solnorix.getDgv2Tag(CInt(i), 0)
                End If
                If txt Is Nothing Then txt = ""
                ' Only the tag's 1-based characters from 7 up to just before w03 are kept. With
                ' w03 at index 20, lngth2 is 21 and characters 7 to 20 remain. When w03 is missing
                ' or at position 7 or less, the whole tag is shown.
                lngth2 = txt.IndexOf(w03) + 1
                If lngth2 > 7 Then txt = wMid(txt, 7, lngth2 - 7)

                If txt.Length < lngth0 / pixelsPerCharInPopup Then
                    DGV2.Rows(CInt(i)).Cells(1).Value = txt
                Else
                    If txt.Length < maxCharInAC Then
                        DGV2.Rows(CInt(i)).Cells(1).Value = txt
                    Else
                        DGV2.Rows(CInt(i)).Cells(1).Value = wMid(txt, 1, maxCharInAC) & "…"
                    End If
                End If
            Next
        End If
        k = DGV2.Rows.Count
        ' With fewer than ten rows, rows size to their content. From ten rows on, each row is
        ' fixed at 22 px without padding. The height is 4 plus all rows, at least 24: twelve rows
        ' give 4 + 12 * 22 = 268.
        If k < 10 Then
            DGV2.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            DGV2.AutoResizeRows() ' This procedure will autoresize the rows
        Else
            DGV2.RowsDefaultCellStyle.Padding = New Padding(0)
            DGV2.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            DGV2.AutoResizeRows() ' This procedure will autoresize the rows
        End If

        lngth2 = 4
        For i = 0 To DGV2.Rows.Count - 1
            If k > 9 Then DGV2.Rows(CInt(i)).Height = 22 ' Setting the height of each row
            lngth2 = lngth2 + DGV2.Rows(CInt(i)).Height
        Next
        If lngth2 < 24 Then lngth2 = 24

        DGV2.Height = lngth2
        Solnorix.makeGridView2Visible(True, False) ' This will either show or hide the DGV2 and the status bar dependent on the availability of items to be listed

        DGV2.FirstDisplayedScrollingRowIndex = 0
        ' Will show catTextFrom/To parameters in ToolStripStatusLabel1.Text
        If acDoubleHeight > 0 And acListType = 1 Then
            txt = Solnorix.getDgv2Tag(0, 0)
            lngth = txt.IndexOf(w03) + 1
            lngth2 = txt.IndexOf(w02) + 1
            ' The status text is the part of row 0's tag between w03 and w02 (or the end, when w02
            ' is absent), passed through getTUparams.
            If lngth2 = 0 Then lngth2 = txt.Length + 1
            If lngth > 7 Then
                txt = wMid(txt, lngth + 1, lngth2 - lngth - 1)
                txt = getTUparams(txt, False)
            End If
            Solnorix.ToolStripStatusLabel1.Text = txt
            statusBarIsTM = True
        Else
            Solnorix.ToolStripStatusLabel1.Text = ""
        End If
        Solnorix.setActiveControl(False)
        DGV2 = Nothing
        dgv2Column = 0
    End Sub

    Public Sub setSegmentColor(ByVal theTU As String)

        ' Set the backgroundcolor of the current target segment in the Browser
        If (theTU.IndexOf("MT ") + 1) = 1 Then catScore = catFuzzyThreshold
        ' Only the "MT " and "TM " prefixes set catScore; any other TU keeps the earlier score.
        ' "TM 100" counts as an exact match.
        If (theTU.IndexOf("TM ") + 1) = 1 Then
            catScore = catFuzzyThreshold
            If (theTU.IndexOf("TM 100") + 1) = 1 Then catScore = 100
        End If
        Dim b0 As Boolean
        ' Colours are checked in order: score above 99, then MT, then fuzzy. b0 is True only when
        ' the colour actually changes, so the QA widgets repaint only then. The no-match branch
        ' never sets b0.
        If targetAsSeenInBrowser.Length > 0 Or catScore >= catFuzzyThreshold Then
            If catScore > 99 Then
                If webTargetBackHTMLcolor <> htmlColor(editorTarget100ColorBack) Then
                    webTargetBackHTMLcolor = htmlColor(editorTarget100ColorBack)
                    webEditorTargetBackColor = editorTarget100ColorBack
                    b0 = True
                End If
            Else
                If (theTU.IndexOf("MT ") + 1) = 1 Then
                    If webTargetBackHTMLcolor <> htmlColor(editorTargetMTColorBack) Then
                        webTargetBackHTMLcolor = htmlColor(editorTargetMTColorBack)
                        webEditorTargetBackColor = editorTargetMTColorBack
                        b0 = True
                    End If
                Else
                    If webTargetBackHTMLcolor <> htmlColor(editorTargetFuzzyColorBack) Then
                        webTargetBackHTMLcolor = htmlColor(editorTargetFuzzyColorBack)
                        webEditorTargetBackColor = editorTargetFuzzyColorBack
                        b0 = True
                    End If
                End If
            End If
        Else
            webTargetBackHTMLcolor = htmlColor(editorTarget0ColorBack)
            webEditorTargetBackColor = editorTarget0ColorBack
        End If
        'if we are in QA mode we need to refresh the color in the label, and in the five tabs
        If fnPtr(fileChannel, 10) = 1 And b0 Then
            Solnorix.LabelQAtape.BackColor = webEditorTargetBackColor
            For i As Integer = 0 To 9
            Next
            Solnorix.Panel1.BackColor = webEditorTargetBackColor
        End If

    End Sub

    Public Sub pasteTextAtCursor(ByVal textToBePasted As String)
        Dim ACstartChar, theLen, caretVPosition, a As Integer
        Dim thishtml, leftOfCaret, lastpartOfTarget, theText As String
        Dim textToBeDeletedInTarget, firstpartOfTarget As String

        theText = ""
        textToBeDeletedInTarget = ""
        Dim fullPaste As Boolean = False
        If textToBePasted Is Nothing Then Exit Sub
        If blockEvents = True Then Exit Sub

        If textToBePasted.Length < 1 Or textToBePasted.IndexOf(ChrW(&H2006) & "  ") > -1 Then
            Exit Sub ' return makes no sense in WF widget
        End If
        If textToBePasted.IndexOf("&tA;") > -1 Then textToBePasted = convertWFCtagsToXLIFF(textToBePasted)

        theLen = textToBePasted.IndexOf(w160)
        If theLen > -1 Then
            ' This drops the row number that addToAC puts before w160. w160 itself remains and
            ' becomes "⚬", so "12" & w160 & "word" gives "⚬word".
            If theLen < 3 Then textToBePasted = textToBePasted.Substring(theLen) ' Remove first two characters, they are the number of the Autcomplete item
            ReplaceIfFound(textToBePasted, w160, "⚬", 0)
            If textToBePasted.Length < 1 Then Exit Sub
        End If
        'Also in case of TM segment
        If acListType = 1 Then
            If textToBePasted.IndexOf(ChrW(&H2006) & "  ") > -1 Then Exit Sub 'Don't paste this string in the case of fuzzy match searching # Wait
            ' The colour must be set first, because the HTML below is built with
            ' webTargetBackHTMLcolor. A TM item replaces the whole target instead of being pasted
            ' at the caret.
            setSegmentColor(thisCurrentPasteTU)
            webBrowserTargetHTML = tagXLIFFSegment_To_HTML(textToBePasted, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
            writeIntoWebBrowser(webBrowserTargetHTML, Solnorix.WebBrowserTarget)
            targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
            needsFocusToTarget = True
            Exit Sub
        End If
        '# Now we deal with catCache issues. First we clean the autoCompleteRootWord of tags, numbers and white spaces that block the search

        If autoCompleteRootWord.Length < 1 And textToBePasted.Length < 1 And Not dictationMode Then
            Exit Sub
        End If

        Solnorix.makeGridView2Visible(False, False)
        ' This is set before the script calls below and is not cleared here. This method returns
        ' at its start while the flag is True.
        blockEvents = True
        If textToBePasted = "⚬" Then 'Paste the terminator on caret and don`t call the SourceAC
            Solnorix.myInvokeScript("pasteHtmlAtCaret", False, textToBePasted)
            oldQAtarget = ""
            needsFocusToTarget = True
            Exit Sub
        End If
        If autoCompleteRootWord.Length > 0 Then
            If (lessThan & "</*>").IndexOf(autoCompleteRootWord.Substring(0, 1)) = -1 And autoCompleteRootWord.Length > 1 Then
                leftOfCaret = Solnorix.myInvokeScript("textLeftOfCaret", True, "")
                leftOfCaret = wReplace(leftOfCaret, "&nbsp;", "", 0, 0, 0)
                If leftOfCaret.Length > 0 Then
                    autoCompleteRootWord = leftOfCaret
                    truncateStr(autoCompleteRootWord, "(!§", 0, 0)
                    trimWhiteSpaces(autoCompleteRootWord, "", 1)
                    a = autoCompleteRootWord.LastIndexOf(" ") + 1
                    theLen = autoCompleteRootWord.LastIndexOf("'") + 1 'for French we add this condition
                    If theLen > a Then a = theLen
                    theLen = autoCompleteRootWord.LastIndexOf(Convert.ToChar(146).ToString) + 1 'for French we add this condition
                    If theLen > a Then a = theLen
                    caretVPosition = autoCompleteRootWord.LastIndexOf(lessThan) + 1
                    If caretVPosition = 0 Then caretVPosition = autoCompleteRootWord.LastIndexOf("<") + 1
                    If caretVPosition > 0 And caretVPosition > autoCompleteRootWord.Length - 2 Then a = autoCompleteRootWord.Length - 1
                    ' The root word becomes the text after the last space, apostrophe or character
                    ' 146, whichever comes latest: "the l'homme" gives "homme". When a tag opener
                    ' is among the last two characters, only the final character is kept.
                    autoCompleteRootWord = wMid(autoCompleteRootWord, a + 1, -1)
                End If
            End If
            ' Then we clean the textToBePasted
            If "ÿù".IndexOf(autoCompleteRootWord) > -1 Then 'Quotes used to mark language like for Arabic
                ' Roots found in "ÿù" are cleared so nothing is deleted. An "ù" root also gets a
                ' leading &nbsp; unless the text left of the caret already ends in a space.
                If autoCompleteRootWord = "ù" Then
                    If textLeftOfCaret(textLeftOfCaret.Length - 1) <> " " Then textToBePasted = "&nbsp;" & textToBePasted
                End If
                autoCompleteRootWord = ""
            Else ''if the source searched AC text is older than the target marked AC text (by typing or ongoing M-UP search), and if the source searched AC text is INCLUDED in the target marked AC text then the target marked AC text replaces the remaining characters of the source searched AC text.
                theLen = Math.Min(autoCompleteRootWord.Length, textToBePasted.Length)
                'The target marked text replaces (modulo its case) the corresponding searched source text, Except for ⚬ we don`t replace it, only add it
                If autoCompleteRootWord.IndexOf(textToBePasted.Substring(0, theLen), StringComparison.OrdinalIgnoreCase) = 0 Then
                    If textToBePasted <> "⚬" Then fullPaste = True
                End If
            End If
            If autoCompleteRootWord.Length > 0 Then

                'If the autoCompleteRootWord.Substring(0, 1) = yes
                'then the first infiniteBackspace is followed by a moveSelRight(1)
                If "({['’-–".IndexOf(autoCompleteRootWord.Substring(0, 1)) > -1 Then
                    Solnorix.myInvokeScript("moveSelRight", False, "")
                    If textToBePasted.IndexOf(moreThan) = -1 Then
                        ' Dropping the opening character from the root means one fewer backspace
                        ' or strip, so that character stays in place.
                        autoCompleteRootWord = wMid(autoCompleteRootWord, 2, -1)
                    End If
                End If

                ' The limit is fixed when the loop starts. The first character of
                ' autoCompleteRootWord never changes inside the loop, so the tag branch fires on
                ' the first pass or not at all.
                For ACstartChar = 1 To autoCompleteRootWord.Length
                    '###Pasting the target marked AC text on the source searched AC text, modulo TAG recovery###=================
                    'at each passage in the loop, it is verified if the first character of the searched AC text is a tag which also exists at
                    'the beginning of the marked AC text
                    'in this case (if the autoCompleteRootWord tasrts was a tag like begining of a ">" then the whileAC loop is exited in the
                    'else case ">" also is not added
                    If (lessThan & "*/<").IndexOf(autoCompleteRootWord.Substring(0, 1)) > -1 And textToBePasted.IndexOf(lessThan) > -1 Then
                        ' The loop variable is reused to hold the tag number read after the item's
                        ' first character. Exit For follows, so counting does not resume from it.
                        ACstartChar = wIntVal(wMid(textToBePasted, 2, -1)) 'the tag right of the caret is then recovered
                        textToBePasted = getWholeTagHTML(webBrowserSourceHTML, ACstartChar)
                        autoCompleteRootWord = ""
                        ' Do not use this approach in Click to Correct mode
                        If tagList(ACstartChar, 0).IndexOf("&lt;noBreak&gt;") = -1 Then
                            Solnorix.myInvokeScript("backspaceKey", False, "")
                        End If
                        Exit For
                    ElseIf textToBePasted.Length < 1 Or autoCompleteRootWord.Length < 1 Then
                        Exit For
                    Else
                        'If the AutoCompleteItem that we are pasting is overlapping the already typed portion of a word, we must delete
                        'the already typed characters: longest full-AC paste is one where AC replaces full word.
                        If Not fullPaste Then
                            'should the backspace be infinite in the case of a ligature as æ, Œ, etc.(two characters for one type) ?
                            'perhaps là presence of this ligature will be detected with replace the ligature by two caracters when setting the ACtext
                            If Not dictationMode Then Solnorix.myInvokeScript("backspaceKey", False, "")
                        Else
                            textToBePasted = wMid(textToBePasted, 2, -1)
                        End If
                    End If
                Next
            End If

        End If

        If dictationMode Then textToBePasted = "&nbsp;" & textToBePasted

        '### the AutoCompleteItem is then added in the TargetSegment
        targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget).Trim
        ' An empty target is written whole and the caret position is read again. Otherwise the
        ' item is inserted at the caret with a "§§" prefix.
        If targetSegmentInnerHTML.Length < 1 Then
            writeElementInnerHTML(Solnorix.WebBrowserTarget, textToBePasted)
            Solnorix.myInvokeScript("getCaretXY", False, "")
        Else
            Solnorix.myInvokeScript("pasteHtmlAtCaret", False, "§§" & textToBePasted)
        End If

        needsFocusToTarget = True
        oldQAtarget = ""
    End Sub

    Public Function getTagFromSource(ByVal theTag As String) As String
        Dim tagStartPos, tagLastPos As Integer
        tagLastPos = 0
        ' Returns the whole tag around the first occurrence of theTag, with a leading space, or ""
        ' when it is not found. For "ab<x id=3>c" and "id=3": start 6, "<" at 3, ">" at 10, giving
        ' " <x id=3>".
        tagStartPos = webBrowserSourceHTML.IndexOf(theTag) + 1
        If tagStartPos > 0 Then
            tagStartPos = webBrowserSourceHTML.LastIndexOf("<", tagStartPos - 1) + 1
            If tagStartPos > 0 Then tagLastPos = webBrowserSourceHTML.IndexOf(">", tagStartPos - 1) + 1
            If tagLastPos > tagStartPos And tagStartPos > 0 Then
                Return " " & wMid(webBrowserSourceHTML, tagStartPos, tagLastPos - tagStartPos + 1)
            End If
        End If
        Return ""
    End Function

    Public Sub createDefaultGlo()
        Dim defaultGlo As String

        fileName(fileChannel, 0) = makeFileName(catGlossaryFile(whichGlo))
        openBinaryFile(True)
        ' Flag 6 is raised only for this write and lowered after the file is closed.
        fnPtr(fileChannel, 6) = 1
        defaultGlo = makeTXTheader()
        ' The file holds the header, then one sample entry of three w09-separated fields.
        defaultGlo = defaultGlo & fileEOL(fileChannel) & "New glossary entry" & w09 & "Nouvelle entrée de glossaire" & w09 & "This is a sample glossary" & fileEOL(fileChannel)
        Dim x As Long = 0
        writeBinaryText(x, defaultGlo, False)
        closeBinaryFile()
        fnPtr(fileChannel, 6) = 0
    End Sub


    Public Sub openCatGlo()
        catGlossaryFile(whichGlo) = getGlossaryFileName()

        ' An empty name leaves catGlossaryFile(whichGlo) empty and the stored content unchanged.
        If catGlossaryFile(whichGlo).Length < 1 Then
            Exit Sub
        End If

        readFileIntoString(catGlossaryFile(whichGlo), CatGloContent(whichGlo), "")

        ' Just as a cautionary measure here because a <file>.glo may come from or simply be generated by some other TMS/TMX which becomes accessible as a GlossaryFile
        For k As Integer = 0 To 1
            ' The second pass shortens again the runs that the first pass has already cut.
            ReplaceIfFound(CatGloContent(whichGlo), w1310 & w1310, w1310, 0)
            ReplaceIfFound(CatGloContent(whichGlo), w09 & w09 & w09 & w09, w09 & w09, 0)
        Next

        StripMultipleSpaces(CatGloContent(whichGlo))

        If CatGloContent(whichGlo).Length > 0 Then
            ' Line breaks become w13 only, with one extra w13 at the end. The lower-case copy
            ' serves case-insensitive lookups.
            CatGloIndexCase(whichGlo) = wReplace(CatGloContent(whichGlo), w10, w13, 0, 0, 0) & w13
            CatGloIndex(whichGlo) = CatGloIndexCase(whichGlo).ToLower
        Else
            CatGloIndexCase(whichGlo) = ""
            CatGloIndex(whichGlo) = ""
        End If
        ' An index under two characters becomes three spaces.
        If CatGloIndex(whichGlo).Length < 2 Then CatGloIndex(whichGlo) = "   "

    End Sub

End Module
