' Positions and dresses the editor's floating controls on the Solnorix form. getTestSize measures
' text by loading it into the hidden label gridLabelTestSize and reading back the size.
' showSearchBar switches the search icon between find and find-replace states, choosing a glyph or
' an image by osType and theme. setToolStrip places Panel1's button strip either beside the
' current ResultsGrid row or above the browser panes. It skips rebuilding by using toolStripStatus
' and needsToRefreshToolStrip (1 = grid layout built, 2 = browser layout built).
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Function getTestSize(ByVal theText As String, Optional maximumWidth As Integer = -1,
                         Optional maximumHeight As Integer = 600) As Size
        Dim k As Label = gridLabelTestSize
        ' Text under four characters is measured as "A" padded with "L" to its length (length 3
        ' gives "ALL"; PadRight never shortens, so empty text gives "A"). AutoSize and MaximumSize
        ' are left as a previous call set them.
        If theText.Length < 4 Then
            k.Text = "A".PadRight(theText.Length, "L"c)
            Return k.Size
        End If
        k.AutoSize = True
        ' A width of -1 selects single-line measuring: 2800 by 48 with no padding or border. Any
        ' maximumHeight passed by the caller is then overridden.
        If maximumWidth = -1 Then
            maximumWidth = 2800
            maximumHeight = 48
            k.Padding = New Padding(0)
            k.BorderStyle = BorderStyle.None
        End If
        k.MaximumSize = New Size(maximumWidth, maximumHeight)
        k.Visible = True
        ' Text ending in a space loses its last two characters and gains a period, so "ab c " is
        ' measured as "ab .".
        If theText.Chars(theText.length - 1) = " " Then theText = theText.substring(0, theText.length - 2) & "."
        k.Text = theText
        k.Visible = False
        k = Nothing
        ' The size is read after Text is set, while AutoSize fits the label within MaximumSize.
        Return gridLabelTestSize.Size
    End Function

    Sub showSearchBar(ByVal makeVisible As Boolean)
        Dim i As Integer

        ' The four find icons are toggled together, and only when their state differs from the
        ' request.
        If findNextIcon.Visible <> makeVisible Then findNextIcon.Visible = makeVisible : findPrevIcon.Visible = makeVisible : findCaseIcon.Visible = makeVisible : findWholeIcon.Visible = makeVisible
        If makeVisible Then
            ToolTip1.SetToolTip(searchReplaceIcon, "Find-replace (Ctrl+H)")
            searchBox.Visible = True
            searchBox.BringToFront()
            findNextIcon.BringToFront() : findPrevIcon.BringToFront() : findCaseIcon.BringToFront() : findWholeIcon.BringToFront()
            ' Restores the search text remembered for the current fileChannel.
            If findNextIcon.Visible Then searchBox.Text = findText(fileChannel) Else searchBox.Text = ""
            ' IndexOf returns -1 when the glyph is missing, so i is 0 only then. The glyph and
            ' image are replaced only in that case.
            i = searchReplaceIcon.Text.IndexOf("§") + 1
            If i = 0 Then searchReplaceIcon.Image = Nothing : searchReplaceIcon.Text = "§"
            If osType = 0 Then searchReplaceIcon.Font = gridFont : searchReplaceIcon.Top = findNextIcon.Top
            Exit Sub
        Else
            ToolTip1.SetToolTip(searchReplaceIcon, "Find (Ctrl+F)")
            ' When osType is 0, a text glyph is used. It is drawn 1.1 times larger and raised to
            ' match. With gridFontSize 12, Top moves up CInt(2.2) = 2 and the font becomes 13.2.
            If osType = 0 Then
                i = searchReplaceIcon.Text.IndexOf("⌕") + 1
                If i = 0 Then
                    searchReplaceIcon.Image = Nothing
                    searchReplaceIcon.Text = "⌕"
                    searchReplaceIcon.Top = findNextIcon.Top - CInt((gridFontSize - 10) * 1.1)
                    searchReplaceIcon.Font = New Font(gridFontName, CSng(gridFontSize * 1.1), FontStyle.Regular)
                End If
            Else
                If searchReplaceIcon.Image Is Nothing Then
                    ' Themes 0 and 2 get the plain loupe. Other themes get a gray image chosen by
                    ' font size.
                    If currentTheme = 0 Or currentTheme = 2 Then
                        searchReplaceIcon.Image = My.Resources.loupe
                    ElseIf gridFontSize < 11 Then
                        searchReplaceIcon.Image = My.Resources.loupe_gray
                    Else
                        searchReplaceIcon.Image = My.Resources.loupeGray2
                    End If
                    searchReplaceIcon.Text = "  "
                Else
                    searchReplaceIcon.Text = "  "
                End If
            End If
            ' The icon is hidden while the target browser is shown.
            searchReplaceIcon.Visible = Not WebBrowserTarget.Visible
        End If

    End Sub

    Sub setToolStrip()
        Dim linesVis, j, ANOS, k As Integer, rowNr As String, spaceShift As Integer, ikss As String, msID As Integer
        ' Runs only when autoMode is 0 and slot 3 for the channel is 5, and there are at least two
        ' rows.
        If autoMode <> 0 Or fnPtr(fileChannel, 3) <> 5 Then Exit Sub
        If dgvRowCount < 2 Or suspendDisplay Then Exit Sub
        ANOS = 1
        ' Builds a position signature. In grid mode it is the pixel top of the current row: grid
        ' top + 1 plus the heights of all rows above it. It is negated so it cannot equal the
        ' browser-mode signature, WebBrowserTarget.Top.
        If Not WebBrowserTarget.Visible Then
            linesVis = ResultsGrid.Top + 1
            If fnPtr(fileChannel, 0) >= dgvRowCount - 1 Then fnPtr(fileChannel, 0) = dgvRowCount - 1
            If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
            k = fnPtr(fileChannel, 0) - 1
            j = 0 : Do Until j > k
                linesVis = linesVis + ResultsGrid.Rows(j).Height
                j = j + 1
            Loop
            rowNr = fnPtr(fileChannel, 0)
            ' When the first cell holds more than two characters, a tall row (over 40 px) pushes
            ' the strip 18 px down. Otherwise ANOS becomes 10, which changes the signature and
            ' shifts the strip 10 px right at the Left calculation.
            If ResultsGrid.Rows(rowNr).Cells(0).Value.ToString.Length > 2 Then
                If ResultsGrid.Rows(rowNr).Height > 40 Then linesVis = linesVis + 18 Else ANOS = 10
            End If
            Panel1.Top = linesVis
            linesVis = linesVis * -1
        Else
            linesVis = WebBrowserTarget.Top
        End If
        linesVis = linesVis * ANOS
        ' An unchanged signature means the strip is already in place.
        If toolStripStatus = linesVis Then Exit Sub
        toolStripStatus = linesVis
        Dim ikx As Integer = 0, msCT As Integer = 0, ms As String = ""
        ' The clamp is repeated because the first one runs only in the grid branch.
        If fnPtr(fileChannel, 0) >= dgvRowCount - 1 Then fnPtr(fileChannel, 0) = dgvRowCount - 1
        If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
        If Not WebBrowserTarget.Visible Then
            rowNr = fnPtr(fileChannel, 0)
            If ResultsGrid.Rows(rowNr).Cells(0).Value.ToString.Length > 2 Then linesVis = 1 Else linesVis = 0
            ' With a row-number column 40 wide at grid left 0, a long first cell and ANOS 10, Left
            ' = 40 - 20 - 1 + 10 = 29.
            If catShowNumbers Then Panel1.Left = ResultsGrid.Left + ResultsGrid.Columns(0).Width - 20 - linesVis + ANOS Else Panel1.Left = ResultsGrid.Left - 19 - linesVis
            ' State 1 means the single grid button is already set up, so only visibility and
            ' colour are refreshed.
            If needsToRefreshToolStrip = 1 Then GoTo lll
            LabelQAtape.Visible = False
            tButton0.Width = 18 : Panel1.BackColor = ResultsGrid.Rows(rowNr).Cells(0).Style.BackColor
            ToolTip1.SetToolTip(tButton0, "Start translation (" & altKey & "+Down)")
            Panel1.Width = 18 : tButton0.Visible = True
            needsToRefreshToolStrip = 1
lll:        Panel1.Visible = True : tButton0.BackColor = ResultsGrid.Rows(rowNr).Cells(0).Style.BackColor
            Panel1.BringToFront()
            GoTo jj
        End If
        ' State 2 means the browser strip is already built, so only its vertical position is
        ' updated.
        If needsToRefreshToolStrip = 2 Then GoTo ii
        ToolTip1.SetToolTip(tButton0, "Next segment (" & altKey & "+Down)")
        ' ikss is a comma-separated list of button indexes to show. Buttons 0 to 8 are always
        ' listed.
        ikss = "0,1,2,3,4,5,6,7,8,"
        ' Scans engine slots 0 to 19. Each active engine whose definition has a digit 1 to 5 at
        ' the checked position after "[id=" labels the next button from tButton9. The id is cut at
        ' " (". The scan stops after tButton13, so at most five engine buttons appear.
        If showModels = 1 Then  ' populate MT toolstrip names
            msID = 9 : msCT = 0 : rowNr = 0
            Do
                If isMTactive(rowNr) Then
                    spaceShift = mtProperties(rowNr).mtDef.IndexOf("[id=") + 1
                    If "12345".IndexOf(wMid(mtProperties(rowNr).mtDef, spaceShift + 5, 1)) > -1 Then
                        ms = findIniParam(mtProperties(rowNr).mtDef, "id=", "]")
                        truncateStr(ms, " (", 0, 0)
                        With Panel1.Controls("tButton" & msID)
                            .Text = wMid(ms, 4, -1)
                            .MinimumSize = New Size(24, 24)
                            msCT += 1 : ikss &= msID & "," : msID += 1
                        End With
                    End If
                    If msID > 13 Then Exit Do
                End If
                rowNr += 1
            Loop While rowNr <= 19
            ' The "All" button (14) is added only when more than one engine button was filled.
            If msCT > 1 Then
                With tButton14
                    .Text = "All"
                    .MinimumSize = New Size(24, 24)
                    ikss &= "14,"
                End With
            End If
        End If
        Panel1.Left = WebBrowserTarget.Left + 1
        ' Covers a full setup without MT, or a minimal setup with neither MT nor
        ' pretranslate-on-open. Here ikss goes through listReplaceSpecial before the layout loop
        ' reads it.
        If Not catMinimalSetup And Not catUsesMT Or
                catMinimalSetup And Not catMinimalUsesMT And Not catPretranslateOnOpen Then
            listReplaceSpecial(ikss, "µ7:", 0)
        End If
        Panel1.Height = 26
        ' Lays buttons left to right from x = 1. Buttons 0 to 8 are 24 px wide. Engine buttons are
        ' auto-sized with a 2 px gap and an extra 8 px before button 9, so nine standard buttons
        ' end at 217 and button 9 starts at 225.
        ikx = 1 : rowNr = 0
        Do
            If ikss.IndexOf(rowNr) > -1 Then
                With Panel1.Controls("tButton" & rowNr)
                    If rowNr < 9 Or showModels = 1 Then
                        .Visible = True
                        If rowNr = 9 Then ikx += 8
                        .Left = ikx
                        If rowNr < 9 Then
                            .Width = 24 : msID = 24 : ikx += msID
                        Else
                            .AutoSize = True : msID = .Width : .BackColor = Color.Silver
                            ikx += msID + 2
                        End If
                        If rowNr < 9 Then
                            If fnPtr(fileChannel, 10) = 1 Then
                                .BackColor = webEditorTargetBackColor
                            Else
                                .BackColor = editorSourceColorBack
                            End If
                        Else
                            .BackColor = Color.FromArgb(210, 210, 210)
                        End If
                        .ForeColor = UItextColor
                    Else
                        .BackColor = tButton6.BackColor : .Left = ikx : .Visible = False
                    End If
                    .Top = 0 : .Width = 24 : .Height = 24
                End With
            End If
            rowNr += 1
        Loop While rowNr <= 14
        ' The panel width is the final running x position.
        Panel1.Width = ikx
        With LabelQAtape
            .ForeColor = Color.Red : .Padding = New Padding(0, 0, 0, 0) : .TextAlign = ContentAlignment.TopRight
            ' In web-editor mode, or with qaMinimalInTapeBottom, the QA label spans the column
            ' widths under the target pane. Its height scales with font size (size 12 gives 21.6
            ' px). Otherwise it fills the strip from Panel1's right edge to 2 px before the grid's
            ' right edge.
            If fnPtr(fileChannel, 10) = 1 Or qaMinimalInTapeBottom Then
                If fnPtr(fileChannel, 10) = 1 Then
                    .Width = ResultsGrid.Columns(2).Width - 2
                Else
                    .Width = ResultsGrid.Columns(1).Width + ResultsGrid.Columns(2).Width - 10
                End If
                .Height = 18 * gridFontSize / 10 : .Left = Panel1.Left
            Else
                .Left = Panel1.Left + Panel1.Width : .Height = tButton1.Height
                .Padding = New Padding(0, 0, 0, 0) : .Width = ResultsGrid.Left + (ResultsGrid.Width - .Left) - 2
            End If
            .Text = "" : .Visible = True : .BringToFront()
        End With
        If fnPtr(fileChannel, 10) = 1 Then
            Panel1.BackColor = webEditorTargetBackColor
        Else
            Panel1.BackColor = editorSourceColorBack
        End If
        Panel1.Visible = True
        needsToRefreshToolStrip = 2

' Runs on every browser-mode call. It puts the strip at the top of the source pane and puts the QA
' label where the layout above expects it.
ii:     toolStripStatus = 2
        Panel1.Top = WebBrowserSource.Top + 1
        If fnPtr(fileChannel, 10) = 1 Or qaMinimalInTapeBottom Then
            LabelQAtape.Top = WebBrowserTarget.Top + WebBrowserTarget.Height - LabelQAtape.Height - 1
            LabelQAtape.BackColor = webEditorTargetBackColor
        Else
            LabelQAtape.Top = WebBrowserSource.Top + 1
            LabelQAtape.BackColor = editorSourceColorBack
        End If
        Panel1.BringToFront()
jj:
    End Sub

End Class
