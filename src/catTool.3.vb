' Turns machine-translation output back into editor markup, reads the target segment's HTML from
' the browser control, builds and lays out the autocomplete grid, pastes a chosen suggestion into
' the target editor and writes a sample glossary file. All of these routines share module-level
' state rather than passing it around: the grid counters and cache (dgv2ItemCount, dgv2ColIdx,
' ACcache), the list mode (acListType, acDoubleHeight), blockEvents and the current channels.
' addToAC fills grid rows and bumps dgv2ItemCount, and showPopup later reads those rows and that
' count to size and place the grid. pasteTextAtCursor relies on setSegmentColor and
' getBrowserSegmentInnerHTML to redraw the target and refresh the cached segment HTML.
Imports System.Text

Partial Public Module catTool
    ''' <summary>
    ''' Returns the restored segment and also writes it back through ByRef, so both the caller's
    ''' variable and the result hold the same text.
    ''' </summary>
    Public Function restoreTagsAfterMT(ByRef theSeg As String) As String
        ' Both statements sit inside the single-line If, so a Nothing input leaves the caller's
        ' variable as "" and returns "".
        If theSeg Is Nothing Then theSeg = "" : Return ""
        If theSeg.IndexOf("<wbr>") > -1 Or theSeg.IndexOf("<hr>") > -1 Then
            'with automated tags we may find two HR in the same segment, which of course will cause Trados disaster 
            theSeg = theSeg.Replace("<hr>", "<wbrhr>")
            Dim strArr() As String = theSeg.Split(New String() {"wbr"}, StringSplitOptions.RemoveEmptyEntries)
            theSeg = "" : strBuild3 = New StringBuilder("")
            For hri As Integer = 0 To strArr.Length - 1
                ' Each piece is restored on its own (the array element is passed ByRef), so the
                ' whole-string Replace calls in restTagsAfterMT only reach placeholders inside
                ' that piece; strBuild3 is a shared module builder reset just above.
                restTagsAfterMT(strArr(hri))
                strBuild3.Append(If(hri > 0, "wbr", "") & strArr(hri))
            Next
            theSeg = strBuild3.ToString.Replace("<wbrhr>", "<hr>")
        Else
            restTagsAfterMT(theSeg)
        End If
        ' Collapses doubled spaces left by the blanks that placeholder types 2–4 insert around
        ' restored tags.
        ReplaceIfFound(theSeg, "  ", " ", 0)
        Return theSeg
    End Function
    ''' <summary>
    ''' Rewrites the MT placeholders (aiStartTag/aiEndTag of the current mtChannel) into lessThan
    ''' &amp; code &amp; moreThan tags; the spacing around each tag is encoded by the placeholder's
    ''' third character.
    ''' </summary>
    Public Sub restTagsAfterMT(ByRef theSeg As String)
        Dim tagStart As Integer
        Dim tagEnd As Integer
        Dim blank As String = " "
        Dim theCode As String = ""
        Dim n As Integer
        If theSeg.IndexOf("\u", 0, StringComparison.OrdinalIgnoreCase) > -1 Then decodeU_encoded(theSeg)
        If theSeg.IndexOf("html>", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            ReplaceIfFound(theSeg, "<html>", "", 1)
            ReplaceIfFound(theSeg, "</html>", "", 1)
        End If
        If theSeg.IndexOf("&nbsp;", 0, StringComparison.OrdinalIgnoreCase) > -1 Then theSeg = wReplace(theSeg, "&nbsp;", w160, 0, 0, 1)

        ' Spaces the engine put after an end marker or before a start marker are dropped; any
        ' wanted blank is put back later from the placeholder's type digit.
        If theSeg.IndexOf(aiEndTag(mtChannel) & " ", 0, StringComparison.OrdinalIgnoreCase) > -1 Then theSeg = wReplace(theSeg, aiEndTag(mtChannel) & " ", aiEndTag(mtChannel), 0, 0, 0)

        If theSeg.IndexOf(" " & aiStartTag(mtChannel), 0, StringComparison.OrdinalIgnoreCase) > -1 Then theSeg = wReplace(theSeg, " " & aiStartTag(mtChannel), aiStartTag(mtChannel), 0, 0, 0)

        ' Only for channels with a multi-character placeholder setting: every non-digit character
        ' inside a placeholder is marked with cTab in the builder and then removed, leaving just
        ' the marker and its digits.
        If mtProperties(mtChannel).mtTagPlaceHolder.Length > 1 Then
            tagStart = theSeg.IndexOf(aiStartTag(mtChannel))
            n = 0
            strBuild0 = New StringBuilder(theSeg)
            Do Until tagStart = -1
                tagEnd = theSeg.IndexOf(aiEndTag(mtChannel), tagStart)
                ' Stops the cleanup when no end marker follows or it is too close to hold any
                ' digits.
                If tagEnd <= tagStart + aiStartTag(mtChannel).Length Then Exit Do
                ' n - 1 runs over the characters from tagStart + 2 up to just before the end
                ' marker; only those positions are examined.
                For n = tagStart + 3 To tagEnd
                    If "0123456789".IndexOf(theSeg.Substring(n - 1, 1)) = -1 Then strBuild0(n - 1) = cTab
                Next
                tagStart = theSeg.IndexOf(aiStartTag(mtChannel), tagStart + 2)
            Loop
            ' n stays 0 when no start marker was found, so the string is rebuilt only if at least
            ' one placeholder was scanned; any cTab already in the text is removed too.
            If n > 0 Then theSeg = strBuild0.ToString.Replace(cTab, "")
        End If

        tagStart = theSeg.IndexOf(aiStartTag(mtChannel))
        Do Until tagStart = -1
            tagEnd = theSeg.IndexOf(aiEndTag(mtChannel), tagStart)
            ' Only placeholders spanning 5 to 7 characters are converted; others are left as they
            ' stand and the search moves on.
            If tagEnd > tagStart + 3 And tagEnd - tagStart < 7 Then
                ' A leading zero gives a one-digit code, otherwise two digits are taken, e.g.
                ' characters "0","7" give code "7" while "1","2" give "12".
                If theSeg.Substring(tagStart + 3, 1) = "0" Then
                    theCode = theSeg.Substring(tagStart + 4, 1)
                Else
                    theCode = theSeg.Substring(tagStart + 3, 2)
                End If
                ' The type digit chooses spacing: 1 none, 2 blank before, 3 blank after, 4 both.
                Select Case theSeg.Substring(tagStart + 2, 1)
                    Case "1"
                        ' String.Replace swaps every identical copy of this placeholder in one go,
                        ' not just the one found.
                        theSeg = theSeg.Replace(theSeg.Substring(tagStart, tagEnd - tagStart + 1), lessThan & theCode & moreThan)
                    Case "2"
                        theSeg = theSeg.Replace(theSeg.Substring(tagStart, tagEnd - tagStart + 1), blank & lessThan & theCode & moreThan)
                    Case "3"
                        theSeg = theSeg.Replace(theSeg.Substring(tagStart, tagEnd - tagStart + 1), lessThan & theCode & moreThan & blank)
                    Case "4"
                        theSeg = theSeg.Replace(theSeg.Substring(tagStart, tagEnd - tagStart + 1), blank & lessThan & theCode & moreThan & blank)
                End Select
            End If
            ' Searching resumes one character past the old start in the already-rewritten string,
            ' so shorter replacements are not skipped.
            tagStart = theSeg.IndexOf(aiStartTag(mtChannel), tagStart + 1)
        Loop
        ' &gt; is decoded only when &lt; also occurs.
        If theSeg.IndexOf("&lt;", 0) > -1 Then
            theSeg = theSeg.Replace("&lt;", "<")
            theSeg = theSeg.Replace("&gt;", ">")
        End If
        ' A restored tag with code 0 is removed entirely.
        If theSeg.IndexOf(lessThan & "0" & moreThan) > -1 Then theSeg = theSeg.Replace(lessThan & "0" & moreThan, "")
        If theSeg.IndexOf("  ") > -1 Then theSeg = theSeg.Replace("  ", " ")
    End Sub
    ''' <summary>
    ''' Returns the inner HTML of the element with id "segment", or "" when there is no document, no
    ''' such element, or any exception occurs.
    ''' </summary>
    Public Function getBrowserSegmentInnerHTML(ByVal theBrowser As WebBrowser) As String
        Dim pos As Integer
        If theBrowser.Document Is Nothing Then Return ""
        If theBrowser.Document.GetElementById("segment") Is Nothing Then Return ""
        Try
            Dim strHTML As String = theBrowser.Document.GetElementById("segment").InnerHtml
            If strHTML Is Nothing Then strHTML = ""
            If strHTML.IndexOf("&") > -1 Or strHTML.IndexOf("<") > -1 Then
                ' Each comma-separated pair is old:new, so &lt;/&gt; are decoded and <p>, </p>,
                ' <br> and <br/> are removed.
                ListReplace(strHTML, "&lt;:<,&gt;:>,<p>:,</p>:,<br>:,<br/>:", 1)
                If strHTML.Length > 3 Then
                    ' pos is 1-based. Each &nbsp; is overwritten, scanning backwards, by a marker
                    ' of the same six-character length, so earlier positions stay valid. The
                    ' markers become single spaces at the end.
                    pos = strHTML.LastIndexOf("&nbsp;", strHTML.Length - 2 - 1) + 1
                    Do While pos > 0
                        writeToString(strHTML, pos, 6, "ùùùùùù")
                        ' A marker at position 1 ends the scan, because searching from pos - 2
                        ' would pass a negative start index.
                        If pos < 2 Then Exit Do
                        pos = strHTML.LastIndexOf("&nbsp;", pos - 1 - 1) + 1
                    Loop
                    If strHTML.IndexOf("ùùùùùù") > -1 Then strHTML = wReplace(strHTML, "ùùùùùù", " ", 0, 0, 0)
                End If
            End If
            Return strHTML
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Adds one suggestion to the autocomplete grid unless ACcache already holds it; dgv2ItemCount
    ''' is increased either way, so duplicates still use up a slot.
    ''' </summary>
    Public Sub addToAC(ByVal strU As String)
        Dim js As Integer
        ' Sets blockEvents without clearing it; pasteTextAtCursor exits while it is True.
        blockEvents = True
        ' The cache is one string of entries, each written as " " & text & w09, so a
        ' case-insensitive substring search serves as the duplicate test.
        If ACcache.IndexOf(" " & strU, 0, StringComparison.OrdinalIgnoreCase) = -1 Then
            Dim dgv2Row As Integer
            ' In dictation mode the text gets a prefix of the next row number and w160;
            ' pasteTextAtCursor strips such a prefix when w160 appears within the first three
            ' characters.
            If dictationMode Then strU = Solnorix.DataGridView2.Rows.Count + 1 & w160 & strU
            dgv2Row = dgv2ItemCount
            ACcache &= " " & strU & w09
            If strU.IndexOf("<") = 0 Then
                ' Text starting with "<" always gets its own new row; the w09 prefix is split on
                ' cTab to give the row's cell values.
                dgv2Row = Solnorix.DataGridView2.Rows.Add((w09 & strU).Split(cTab))
            Else
                js = strU.IndexOf(gloArrow)
                If js > -1 Then
                    ' If the text starts with the part that follows the gloArrow, only the part
                    ' before the arrow is kept.
                    If strU.IndexOf(wMid(strU, js + 4, -1)) = 0 Then strU = wMid(strU, 1, js)
                    dgv2Row = Solnorix.DataGridView2.Rows.Add((w09 & strU).Split(cTab))
                Else
                    If acDoubleHeight = 3 And acListType = 1 Then
                        ' In triple-height type-1 lists, long text is cut to two popup lines plus
                        ' an ellipsis.
                        If strU.Length > charsPerLineInPopup * 2 Then strU = wMid(strU, 1, CInt(charsPerLineInPopup * 2)) & "…"
                    End If
                    ' From the tenth item on, items fill further columns of the existing ten rows:
                    ' item 23 goes to row 3, column 3, and the column is shown at width 48 the
                    ' first time it is used.
                    If dgv2ItemCount \ 10 > 0 Then
                        dgv2Row = dgv2ItemCount Mod 10
                        dgv2ColIdx = dgv2ItemCount \ 10 + 1
                        If Solnorix.DataGridView2.Columns.Item(dgv2ColIdx).Visible = False Then
                            Solnorix.DataGridView2.Columns.Item(dgv2ColIdx).Visible = True
                            Solnorix.DataGridView2.Columns.Item(dgv2ColIdx).Width = 48
                        End If
                        Solnorix.DataGridView2.Rows.Item(dgv2Row).Cells(dgv2ColIdx).Value = strU
                    Else
                        dgv2Row = Solnorix.DataGridView2.Rows.Add((w09 & strU).Split(cTab))
                    End If
                End If
            End If
            ' The full text is kept in the cell Tag; for newly added rows dgv2ColIdx is whatever
            ' an earlier call left, so the Tag lands in that column.
            Solnorix.DataGridView2.Rows.Item(dgv2Row).Cells(dgv2ColIdx).Tag = strU
        End If
        dgv2ItemCount += 1
    End Sub
    ''' <summary>
    ''' Sizes, places and shows the autocomplete grid from the rows already filled, and puts the
    ''' first entry's TU details in the status bar; does nothing unless autoMode is 0.
    ''' </summary>
    Public Sub showPopup(ByVal ACidx As Integer)
        If autoMode = 0 Then
            Dim strU As String = ""
            Dim n, popupWidth, maxCharInColumn, js As Integer
            Dim iCon As Integer
            Dim datWidest As String = "W"
            Dim dummySize As Size
            Dim dgv2 As DataGridView
            ' Pixels per character is measured once from a sample string's width divided by 74 and
            ' scaled by 1.7 when either language family is above 2; later calls reuse the stored
            ' value.
            If pixelsPerCharInPopup < 1 Then
                dummySize = Solnorix.getTestSize("This string is testing the mean horizontal pixels per character. MMMM0000", -1, 600)
                pixelsPerCharInPopup = dummySize.Width / 74
                If languageFamily(0) > 2 Or languageFamily(1) > 2 Then pixelsPerCharInPopup *= 1.7
            End If
            dgv2 = Solnorix.DataGridView2
            If dgv2.Rows.Count < 1 Then
                Solnorix.ToolStripStatusLabel1.Text = ""
                Exit Sub
            End If
            ' The longest cell text in column 1 (at least "W") drives the width estimate.
            For n = 0 To dgv2.Rows.Count - 1
                strU = dgv2.Rows.Item(n).Cells(1).Value.ToString
                If strU Is Nothing Then strU = ""
                If strU.Length > datWidest.Length Then
                    datWidest = strU
                End If
            Next
            If acListType = 2 Then
                dgv2.Columns(0).Visible = False
                dgv2.Columns(1).DefaultCellStyle.ForeColor = Drawing.Color.DarkBlue
                If catShowNumbers Then
                    js = reZoom(26)
                Else
                    js = reZoom(4)
                End If
                dgv2.SelectionMode = DataGridViewSelectionMode.CellSelect
                ' A single-column list is sized by measuring the widest text; a multi-column list
                ' adds up the visible column widths, and each loop step below the row count adds
                ' the first row's height.
                If dgv2ColIdx < 2 Then
                    dummySize = Solnorix.getTestSize(datWidest, Solnorix.WebBrowserTarget.Width + 2, 600)
                Else
                    dummySize = New Size(0, 0)
                    Solnorix.DataGridView2.Columns(1).Width = 48
                    For n = 1 To 12
                        If n < dgv2.Columns.Count Then
                            If dgv2.Columns.Item(n).Visible Then dummySize.Width += dgv2.Columns.Item(n).Width
                        End If
                        If n < dgv2.Rows.Count Then dummySize.Height += dgv2.Rows.Item(0).Height
                    Next
                End If
                popupWidth = dummySize.Width
                ' Keeps the popup inside the target browser's right edge and at least 2 pixels
                ' from the left.
                If (webCursor.X + popupWidth > Solnorix.WebBrowserTarget.Left + Solnorix.WebBrowserTarget.Width) Then
                    webCursor.X = Solnorix.WebBrowserTarget.Left + Solnorix.WebBrowserTarget.Width - popupWidth
                End If
                If webCursor.X < 2 Then webCursor.X = 2
                dgv2.Left = webCursor.X
                dgv2.Top = webCursor.Y
                dgv2.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False
            Else
                dgv2.SelectionMode = DataGridViewSelectionMode.FullRowSelect
                dgv2.Columns(0).Visible = True
                dgv2.Columns(0).Width = CInt(textCharWidth * 3) + 6
                ' js is a margin scaled from the grid font size, enlarged when remote TM is active
                ' or tButton10 is shown; it is subtracted from the width when truncating
                ' double-height text.
                js = CInt(28.0F * gridFontSize / 10.0F)
                If catRemoteTMactive Then js = CInt(js * 1.1)
                If Solnorix.tButton10.Visible Then js = CInt(js * 1.6)
                ' Type-1 lists sit just below the target browser and line up with the results
                ' grid's second column.
                catTopOfAC = Solnorix.WebBrowserTarget.Top + Solnorix.WebBrowserTarget.Height + 8
                dgv2.Top = catTopOfAC - 24
                n = CInt(datWidest.Length * pixelsPerCharInPopup)
                dgv2.Left = Solnorix.ResultsGrid.Left + Solnorix.ResultsGrid.Columns.Item(0).Width + 8
                If catShowNumbers Then popupWidth = Solnorix.ResultsGrid.Columns.Item(0).Width Else popupWidth = 0
                popupWidth = Solnorix.ResultsGrid.Width - popupWidth - 32
                ' Wrapping is chosen when the estimated text width does not fit: with a 600-pixel
                ' results grid, a 40-pixel number column shown and 7 pixels per char, popupWidth
                ' is 528, so 60 chars (420 px) stay on one line and the popup shrinks to fit them.
                If n > popupWidth - 20 Then
                    acDoubleHeight = 2
                    dgv2.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
                Else
                    acDoubleHeight = 1
                    popupWidth = dgv2.Columns.Item(0).Width + n + 32
                End If
            End If
            If popupWidth < 32 Then popupWidth = 32
            dgv2.Width = popupWidth
            strU = dgv2.Rows.Item(0).Cells(1).Value.ToString
            If strU Is Nothing Then strU = ""
            ' A type-2 list whose first entry starts with lessThan is drawn in red; isACred stops
            ' the colours from being reassigned on every call.
            If acListType = 2 And (strU.IndexOf(lessThan) + 1) = 1 Then
                If isACred = False Then
                    dgv2.DefaultCellStyle.ForeColor = Drawing.Color.Red
                    dgv2.RowsDefaultCellStyle.ForeColor = Drawing.Color.Red
                    isACred = True
                End If
                dgv2.Columns(0).Visible = False
                If dgv2ItemCount < 10 Then dgv2.Columns(1).Width = popupWidth - 2
            Else
                If isACred Then
                    dgv2.DefaultCellStyle.ForeColor = Drawing.Color.DarkBlue
                    dgv2.RowsDefaultCellStyle.ForeColor = Drawing.Color.DarkBlue
                    isACred = False
                End If
            End If
            If acListType = 1 Then
                dgv2.Columns(1).Width = popupWidth - CInt(textCharWidth * 3) - 2
                isACred = False
            Else
                If dgv2ItemCount < 10 Then dgv2.Columns.Item(1).Width = popupWidth - 2
            End If
            ' For wrapped type-1 lists each row is cut to fit: e.g. 500 pixels at 5 per char and
            ' double height give 200 - 5 = 195 characters before an ellipsis is added.
            If acDoubleHeight > 1 And acListType = 1 Then
                popupWidth -= js
                maxCharInAC = CInt(popupWidth / pixelsPerCharInPopup * acDoubleHeight)
                maxCharInAC -= 5
                For n = 0 To dgv2.Rows.Count - 1
                    ' Rows still holding the waiting marker show a fixed message; other rows are
                    ' rebuilt from their stored Tag.
                    If dgv2.Rows(n).Cells(1).Value.ToString.IndexOf(ChrW(&H2006) & "  ") > -1 Then
                        strU = "Waiting for server…" & ChrW(&H2006) & "  "
                    Else
                        strU = Solnorix.getDgv2Tag(n, 0)
                    End If
                    If strU Is Nothing Then strU = ""
                    ' When w03 sits past position 7, the text shown is only characters 7 up to
                    ' just before w03.
                    maxCharInColumn = strU.IndexOf(w03) + 1
                    If maxCharInColumn > 7 Then strU = wMid(strU, 7, maxCharInColumn - 7)
                    If strU.Length < popupWidth / pixelsPerCharInPopup Then
                        dgv2.Rows(n).Cells(1).Value = strU
                    Else
                        If strU.Length < maxCharInAC Then
                            dgv2.Rows(n).Cells(1).Value = strU
                        Else
                            dgv2.Rows(n).Cells(1).Value = wMid(strU, 1, maxCharInAC) & "…"
                        End If
                    End If
                Next
            End If
            iCon = dgv2.Rows.Count
            ' Short lists size rows to their content; lists of ten or more use fixed 22-pixel rows
            ' with no padding.
            If iCon < 10 Then
                dgv2.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                dgv2.AutoResizeRows()
            Else
                dgv2.RowsDefaultCellStyle.Padding = New System.Windows.Forms.Padding(0)
                dgv2.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
                dgv2.AutoResizeRows()
            End If
            js = 4
            For n = 0 To dgv2.Rows.Count - 1
                If iCon > 9 Then dgv2.Rows(n).Height = 22
                js += dgv2.Rows(n).Height
            Next
            ' Height is 4 plus all row heights, never below 24.
            If js < 24 Then js = 24
            dgv2.Height = js
            Solnorix.makeGridView2Visible(True, False)
            dgv2.FirstDisplayedScrollingRowIndex = 0
            ' For type-1 lists the status bar shows the first row's text between w03 and w02 (or
            ' the end) after getTUparams, and statusBarIsTM records that it now holds TM data.
            If acDoubleHeight > 0 And acListType = 1 Then
                strU = Solnorix.getDgv2Tag(0, 0)
                n = strU.IndexOf(w03) + 1 : js = strU.IndexOf(w02) + 1
                If js = 0 Then js = strU.Length + 1
                If n > 7 Then
                    strU = wMid(strU, n + 1, js - n - 1)
                    strU = getTUparams(strU, False)
                End If
                Solnorix.ToolStripStatusLabel1.Text = strU
                statusBarIsTM = True
            Else
                Solnorix.ToolStripStatusLabel1.Text = ""
            End If
            Solnorix.setActiveControl(False)
            dgv2 = Nothing : dgv2Column = 0
        End If
    End Sub
    ''' <summary>
    ''' Picks the target editor background from the match type: 100% TM, MT or fuzzy when there is
    ''' target text or the score reaches the threshold, else the zero-match colour.
    ''' </summary>
    Public Sub setSegmentColor(ByVal theTU As String)
        Dim chgColor As Boolean
        ' The "MT " and "TM " prefixes reset catScore to the fuzzy threshold, and "TM 100" sets it
        ' to 100; any other text keeps the score left by earlier code.
        If (theTU.IndexOf("MT ") + 1) = 1 Then catScore = catFuzzyThreshold
        If (theTU.IndexOf("TM ") + 1) = 1 Then
            catScore = catFuzzyThreshold
            If (theTU.IndexOf("TM 100") + 1) = 1 Then catScore = 100
        End If
        ' chgColor becomes True only when the HTML colour actually changes, so the panels below
        ' are repainted only then.
        If targetAsSeenInBrowser.Length > 0 Or catScore >= catFuzzyThreshold Then
            If catScore > 99 Then
                If webTargetBackHTMLcolor <> htmlColor(editorTarget100ColorBack) Then
                    webTargetBackHTMLcolor = htmlColor(editorTarget100ColorBack)
                    webEditorTargetBackColor = editorTarget100ColorBack
                    chgColor = True
                End If
            ElseIf (theTU.IndexOf("MT ") + 1) = 1 Then
                If webTargetBackHTMLcolor <> htmlColor(editorTargetMTColorBack) Then
                    webTargetBackHTMLcolor = htmlColor(editorTargetMTColorBack)
                    webEditorTargetBackColor = editorTargetMTColorBack
                    chgColor = True
                End If
            Else
                If webTargetBackHTMLcolor <> htmlColor(editorTargetFuzzyColorBack) Then
                    webTargetBackHTMLcolor = htmlColor(editorTargetFuzzyColorBack)
                    webEditorTargetBackColor = editorTargetFuzzyColorBack
                    chgColor = True
                End If
            End If
        Else
            ' The zero-match branch always assigns the colour but never sets chgColor, so the
            ' panels are not repainted here.
            webTargetBackHTMLcolor = htmlColor(editorTarget0ColorBack)
            webEditorTargetBackColor = editorTarget0ColorBack
        End If
        If fnPtr(fileChannel, 10) = 1 And chgColor Then
            Solnorix.LabelQAtape.BackColor = webEditorTargetBackColor
            Solnorix.Panel1.BackColor = webEditorTargetBackColor
        End If
    End Sub
    ''' <summary>
    ''' Inserts the chosen suggestion into the target editor, either replacing the whole segment
    ''' (type-1 lists) or completing the word left of the caret.
    ''' </summary>
    Public Sub pasteTextAtCursor(ByVal textToBePasted As String)

        Dim temp As String = ""
        Dim rootLength As Integer
        Dim pos2 As Integer
        Dim pos1, pos0 As Integer
        Dim removeLastChar As Boolean = False

        If textToBePasted Is Nothing Or blockEvents Then Exit Sub
        ' Empty text or text containing the "waiting for server" marker is never pasted.
        If textToBePasted.Length < 1 Or textToBePasted.IndexOf(ChrW(&H2006) & "  ") > -1 Then Exit Sub
        If textToBePasted.IndexOf("&tA;") > -1 Then textToBePasted = convertWFCtagsToXLIFF(textToBePasted)
        pos2 = textToBePasted.IndexOf(w160)
        If pos2 > -1 Then
            ' A w160 within the first three characters marks a row-number prefix; everything
            ' before it is dropped and the w160 itself becomes "⚬", e.g. "12" & w160 & "chat"
            ' yields "⚬chat".
            If pos2 < 3 Then textToBePasted = textToBePasted.Substring(pos2)
            ReplaceIfFound(textToBePasted, w160, "⚬", 0) : If textToBePasted.Length < 1 Then Exit Sub
        End If
        ' Type-1 lists replace the whole target segment: it is recoloured, rebuilt as HTML,
        ' written to the browser and its inner HTML cached again.
        If acListType = 1 Then ' GridView1
            If textToBePasted.IndexOf(ChrW(&H2006) & "  ") > -1 Then Exit Sub
            setSegmentColor(thisCurrentPasteTU)
            webBrowserTargetHTML = tagXLIFFSegment_To_HTML(textToBePasted, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
            Call writeIntoWebBrowser(webBrowserTargetHTML, Solnorix.WebBrowserTarget)
            targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
            needsFocusToTarget = True
            Exit Sub
        End If

        If autoCompleteRootWord.Length < 1 And textToBePasted.Length < 1 And dictationMode = False Then
            Exit Sub
        End If

        ' The popup is hidden and blockEvents set before any script call, so further paste events
        ' are ignored meanwhile.
        Solnorix.makeGridView2Visible(False, False) : blockEvents = True
        If textToBePasted = "⚬" Then
            Solnorix.myInvokeScript("pasteHtmlAtCaret", False, textToBePasted)
            oldQAtarget = ""
            needsFocusToTarget = True
            Exit Sub
        End If

        If autoCompleteRootWord.Length > 0 Then
            ' Unless the root begins with a tag character, it is rebuilt from the live text left
            ' of the caret, taking the part after the last space or apostrophe.
            If Not (lessThan & "</*>").IndexOf(autoCompleteRootWord.Substring(0, 1)) > -1 And autoCompleteRootWord.Length > 1 Then
                temp = Solnorix.myInvokeScript("textLeftOfCaret", True, "")
                temp = wReplace(temp, "&nbsp;", "", 0, 0, 0)
                If temp.Length > 0 Then
                    autoCompleteRootWord = temp
                    truncateStr(autoCompleteRootWord, "(!§", 0, 0)
                    trimWhiteSpaces(autoCompleteRootWord, "", 1)
                    pos2 = autoCompleteRootWord.LastIndexOf(" ") + 1
                    pos1 = autoCompleteRootWord.LastIndexOf("'") + 1
                    ' Example: "le chat l'ani" has its last space at 8 and the apostrophe at 10,
                    ' so the root becomes "ani".
                    If pos1 > pos2 Then pos2 = pos1 ' French typographic apostrophe
                    pos1 = autoCompleteRootWord.LastIndexOf(Convert.ToChar(146).ToString) + 1
                    If pos1 > pos2 Then pos2 = pos1
                    pos0 = autoCompleteRootWord.LastIndexOf(lessThan) + 1
                    If pos0 = 0 Then pos0 = autoCompleteRootWord.LastIndexOf("<") + 1
                    ' If a tag opener is among the last two characters, the root is cut to the
                    ' last character only.
                    If pos0 > 0 And pos0 > autoCompleteRootWord.Length - 2 Then pos2 = autoCompleteRootWord.Length - 1
                    autoCompleteRootWord = wMid(autoCompleteRootWord, pos2 + 1, -1)
                End If
            End If
            ' A root of "ÿ" or "ù" is cleared instead of matched; for "ù" a non-breaking space is
            ' added when the caret text does not already end in a space.
            If "ÿù".IndexOf(autoCompleteRootWord) > -1 Then
                If autoCompleteRootWord = "ù" Then
                    If textLeftOfCaret(textLeftOfCaret.Length - 1) <> " " Then textToBePasted = "&nbsp;" & textToBePasted
                End If
                autoCompleteRootWord = ""
            Else
                ' removeLastChar is set when the suggestion starts with the typed root, ignoring
                ' case: root "cha" and text "Chat" compare "Cha", so the typed letters are later
                ' cut from the suggestion instead of being deleted.
                rootLength = Math.Min(autoCompleteRootWord.Length, textToBePasted.Length)
                If autoCompleteRootWord.IndexOf(textToBePasted.Substring(0, rootLength), StringComparison.OrdinalIgnoreCase) = 0 Then
                    If textToBePasted <> "⚬" Then removeLastChar = True
                End If
            End If
            If autoCompleteRootWord.Length > 0 Then
                ' An opening bracket, quote or dash is skipped by moving the selection right, and
                ' dropped from the root unless the text holds a moreThan.
                If "({['’-–".IndexOf(autoCompleteRootWord.Substring(0, 1)) > -1 Then
                    Solnorix.myInvokeScript("moveSelRight", False, "")
                    If textToBePasted.IndexOf(moreThan) = -1 Then autoCompleteRootWord = wMid(autoCompleteRootWord, 2, -1)
                End If
            End If
            ' Each root character is removed once, either from the front of the suggestion ("chat"
            ' to "t" for root "cha") or by a backspace in the editor outside dictation mode.
            For k As Integer = 1 To autoCompleteRootWord.Length
                If (lessThan & "*/<").IndexOf(autoCompleteRootWord.Substring(0, 1)) > -1 And textToBePasted.IndexOf(lessThan) > -1 Then
                    ' For a tag suggestion the number after its first character picks the whole
                    ' tag from the source HTML; tagList entries marked noBreak skip the backspace.
                    k = wIntVal(wMid(textToBePasted, 2, -1))
                    textToBePasted = getWholeTagHTML(webBrowserSourceHTML, k)
                    autoCompleteRootWord = ""
                    If tagList(k, 0).IndexOf("&lt;noBreak&gt;") = -1 Then
                        Solnorix.myInvokeScript("backspaceKey", False, "")
                    End If
                    Exit For
                Else
                    If textToBePasted.Length < 1 Then
                        Exit For
                    ElseIf autoCompleteRootWord.Length < 1 Then
                        Exit For
                    Else
                        If removeLastChar Then
                            textToBePasted = wMid(textToBePasted, 2, -1)
                        Else
                            If dictationMode = False Then Solnorix.myInvokeScript("backspaceKey", False, "")
                        End If
                    End If
                End If
            Next
        End If
        If dictationMode Then textToBePasted = "&nbsp;" & textToBePasted
        targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget).Trim
        ' An empty segment is written directly and the caret position requested; otherwise the
        ' text goes in at the caret with a "§§" prefix.
        If targetSegmentInnerHTML.Length < 1 Then
            writeElementInnerHTML(Solnorix.WebBrowserTarget, textToBePasted)
            Solnorix.myInvokeScript("getCaretXY", False, "")
        Else
            Solnorix.myInvokeScript("pasteHtmlAtCaret", False, "§§" & textToBePasted)
        End If
        needsFocusToTarget = True : oldQAtarget = ""
    End Sub
    ''' <summary>
    ''' Returns a space plus the whole "&lt;...&gt;" element of the source HTML that contains
    ''' theTag, or "" when it is not found: for "ab&lt;g id=5&gt;x" and "id=5" the result is " &lt;g
    ''' id=5&gt;".
    ''' </summary>
    Public Function getTagFromSource(ByVal theTag As String) As String
        Dim pos1 As Integer
        Dim pos2 As Integer = 0
        pos1 = webBrowserSourceHTML.IndexOf(theTag) + 1
        If pos1 > 0 Then
            ' Positions are kept 1-based for wMid, hence the +1 and -1 around the .NET index
            ' calls.
            pos1 = webBrowserSourceHTML.LastIndexOf("<", pos1 - 1) + 1
            If pos1 > 0 Then pos2 = webBrowserSourceHTML.IndexOf(">", pos1 - 1) + 1
            If pos2 > pos1 And pos1 > 0 Then
                Return " " & wMid(webBrowserSourceHTML, pos1, pos2 - pos1 + 1)
            End If
        End If
        Return ""
    End Function
    Public Sub createDefaultGlo()
        ' The channel must be flagged for writing between opening and writing, and reset to input
        ' after closing, because fnPtr(fileChannel, 6) is shared channel state.
        fileName(fileChannel, 0) = makeFileName(catGlossaryFile(whichGlo))
        openBinaryFile(True)
        fnPtr(fileChannel, 6) = 1 ' the channel is now used for WRITING
        Dim strLine As String = makeTXTheader()
        ' After the header comes one sample entry of three w09-separated fields, each line ended
        ' with the channel's EOL.
        strLine &= fileEOL(fileChannel) & "New glossary entry" & w09 & "Nouvelle entrée de glossaire" & w09 & "This is a sample glossary" & fileEOL(fileChannel)
        writeBinaryText(0, strLine, False) : closeBinaryFile()
        fnPtr(fileChannel, 6) = 0 'reset opening mode as INPUT
    End Sub
End Module
