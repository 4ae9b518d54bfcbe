' Two form methods keep the editor's search controls and the floating button panel (Panel1) in
' step with the current display mode, which is either the grid DGV or the web editor pair
' WebBrowserSource/WebBrowserTarget. showSearchBar switches searchReplaceIcon between a
' find-replace "§" glyph and a find loupe (a glyph or a theme image) and shows or hides the find
' icons and searchBox. setToolStrip places Panel1 beside the current grid row or above the web
' editor and lays out its numbered tButton controls and LabelQAtape. Two form fields let it skip
' repeated layout: toolStripStatus caches the last position key, and needsToRefreshToolStrip
' records which layout (1 grid, 2 web) was last built.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports System.Security.Cryptography
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Net.Mime.MediaTypeNames

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub showSearchBar(makeVisible As Boolean)

        ' The four find icons are touched only when their visibility actually changes.
        If findNextIcon.Visible <> makeVisible Then
            findNextIcon.Visible = makeVisible
            findPrevIcon.Visible = makeVisible
            findCaseIcon.Visible = makeVisible
            findWholeIcon.Visible = makeVisible
        End If

        If makeVisible Then
            ToolTip1.SetToolTip(searchReplaceIcon, "Find-replace (Ctrl+H)")
            searchBox.Visible = True
            searchBox.BringToFront()

            ' Visible can read False while the form's parent chain is hidden, so this test decides
            ' between loading the channel's saved findText and clearing the box.
            If findNextIcon.Visible Then
                searchBox.Text = findText(fileChannel)
            Else
                searchBox.Text = ""
            End If

            ' IndexOf returns -1 when the glyph is absent, so the +1 = 0 test means "not already
            ' showing §"; the image is dropped and the text is set only once.
            If searchReplaceIcon.Text.IndexOf("§") + 1 = 0 Then
                searchReplaceIcon.Image = Nothing
                searchReplaceIcon.Text = "§"
            End If

            If osType = 0 Then
                searchReplaceIcon.Font = gridFont
                searchReplaceIcon.Top = findNextIcon.Top
            End If
            ' The open path returns here, so the final visibility line below runs only when the
            ' bar is being hidden.
            Return
        End If

        ToolTip1.SetToolTip(searchReplaceIcon, "Find (Ctrl+F)")
        If osType = 0 Then
            If searchReplaceIcon.Text.IndexOf("⌕") + 1 = 0 Then
                searchReplaceIcon.Image = Nothing
                searchReplaceIcon.Text = "⌕"
                ' The glyph is raised in proportion to the font size above 10; for gridFontSize 14
                ' it sits CInt(4.4) = 4 pixels above findNextIcon, drawn at 1.1 times the grid
                ' font.
                searchReplaceIcon.Top = findNextIcon.Top - CInt((gridFontSize - 10) * 1.1)
                searchReplaceIcon.Font = New System.Drawing.Font(gridFontName, CType(gridFontSize * 1.1, Single), FontStyle.Regular)
            End If
        ElseIf searchReplaceIcon.Image Is Nothing Then
            ' Themes 0 and 2 use the plain loupe, and other themes pick one of two gray images by
            ' font size; the two-space text leaves room beside the image.
            If currentTheme = 0 Or currentTheme = 2 Then
                searchReplaceIcon.Image = My.Resources.loupe
            Else
                If gridFontSize < 11 Then
                    searchReplaceIcon.Image = My.Resources.loupe_gray
                Else
                    searchReplaceIcon.Image = My.Resources.loupeGray2
                End If
            End If
            searchReplaceIcon.Text = "  "
        Else
            searchReplaceIcon.Text = "  "
        End If
        searchReplaceIcon.Visible = Not WebBrowserTarget.Visible
    End Sub

    Public Sub setToolStrip()
        ' The panel is drawn only outside auto mode, when fnPtr(fileChannel, 3) is 5, the grid has
        ' at least two rows and display is not suspended.
        If autoMode <> 0 Or fnPtr(fileChannel, 3) <> 5 Or dgvRowCount < 2 Or suspendDisplay Then Return
        Dim pos, idx As Integer
        Dim factor As Integer = 1
        Dim buttonList As String
        Dim leftPos, nr As Integer
        Dim modelId As String
        ' In grid mode the panel's top is the sum of the heights of all rows above the current row
        ' fnPtr(fileChannel, 0), which is first clamped to 0 through dgvRowCount - 1.
        If Not WebBrowserTarget.Visible Then
            pos = DGV.Top + 1
            If Not (fnPtr(fileChannel, 0) < dgvRowCount - 1) Then fnPtr(fileChannel, 0) = dgvRowCount - 1
            If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
            For idx = 0 To fnPtr(fileChannel, 0) - 1
                pos = pos + DGV.Rows(idx).Height
            Next
            idx = fnPtr(fileChannel, 0)
            ' When column 0 holds more than two characters, tall rows (over 40 pixels) shift the
            ' panel 18 pixels lower; short rows keep the top but multiply the cache key by 10, so
            ' they yield a different key.
            If DGV.Rows(idx).Cells(0).Value.ToString().Length > 2 Then
                If DGV.Rows(idx).Height > 40 Then
                    pos = pos + 18
                Else
                    factor = 10
                End If
            End If
            Panel1.Top = pos
            ' Negating the grid value keeps grid keys apart from web keys; for DGV.Top 30 and two
            ' 20-pixel rows above, Panel1.Top is 71 and the key is -71, or -710 with factor 10.
            pos = pos * -1
        Else
            pos = WebBrowserTarget.Top
        End If
        pos = pos * factor
        ' An unchanged key means the panel is already in place, so no layout is redone.
        If toolStripStatus = pos Then Return
        toolStripStatus = pos
        leftPos = 0
        nr = 0
        modelId = ""
        If Not (fnPtr(fileChannel, 0) < dgvRowCount - 1) Then fnPtr(fileChannel, 0) = dgvRowCount - 1
        If fnPtr(fileChannel, 0) < 0 Then fnPtr(fileChannel, 0) = 0
        If Not WebBrowserTarget.Visible Then
            If DGV.Rows(fnPtr(fileChannel, 0)).Cells(0).Value.ToString().Length > 2 Then
                pos = 1
            Else
                pos = 0
            End If
            ' pos is reused as a one-pixel shift for rows with long column 0 text, and the panel
            ' sits against the right edge of the row-number column when numbers are shown.
            If catShowNumbers Then
                Panel1.Left = DGV.Left + DGV.Columns(0).Width - 20 - pos + 1
            Else
                Panel1.Left = DGV.Left - 19 - pos
            End If
            ' The single 18-pixel start button is set up once on entering grid layout; later grid
            ' calls only recolor it to match the row.
            If needsToRefreshToolStrip <> 1 Then
                LabelQAtape.Visible = False
                tButton0.Width = 18
                Panel1.BackColor = DGV.Rows(fnPtr(fileChannel, 0)).Cells(0).Style.BackColor
                ToolTip1.SetToolTip(tButton0, "Start translation (" & altKey & "+Down)")
                Panel1.Width = 18
                tButton0.Visible = True
                needsToRefreshToolStrip = 1
            End If
            Panel1.Visible = True
            tButton0.BackColor = DGV.Rows(fnPtr(fileChannel, 0)).Cells(0).Style.BackColor
            Panel1.BringToFront()
        End If
        If WebBrowserTarget.Visible Then
            If needsToRefreshToolStrip <> 2 Then
                ToolTip1.SetToolTip(tButton0, "Next segment (" & altKey & "+Down)")
                ' Buttons 0 to 8 are always listed; the trailing commas separate entries for the
                ' IndexOf checks below.
                buttonList = "0,1,2,3,4,5,6,7,8,"
                If showModels = 1 Then
                    nr = 9
                    leftPos = 0
                    For pos = 0 To 19
                        If MachineTranslation.isMTactive(pos) Then
                            ' Only active MT slots whose mtDef has a character from 1 to 5 at the
                            ' position wMid reads after "[id=" get a model button, numbered from 9
                            ' and capped at 13.
                            idx = mtProperties(pos).mtDef.IndexOf("[id=") + 1
                            If "12345".IndexOf(wMid(mtProperties(pos).mtDef, idx + 5, 1)) > -1 Then
                                modelId = MachineTranslation.findIniParam(mtProperties(pos).mtDef, "id=", "]")
                                MachineTranslation.truncateStr(modelId, " (", 0, 0)
                                With Panel1.Controls("tButton" & nr)
                                    .Text = wMid(modelId, 4, -1)
                                    .MinimumSize = New Size(24, 24)
                                End With
                                leftPos = leftPos + 1
                                buttonList = buttonList & nr & ","
                                nr = nr + 1
                            End If
                            If nr > 13 Then
                                Exit For
                            End If
                        End If
                    Next
                    ' leftPos counts the model buttons found here, and an "All" button (14) is
                    ' added only when there are at least two.
                    If leftPos > 1 Then
                        With tButton14
                            .Text = "All"
                            .MinimumSize = New Size(24, 24)
                            buttonList &= "14,"
                        End With
                    End If
                End If
                Panel1.Left = WebBrowserTarget.Left + 1
                ' And binds tighter than Or, so the list goes to listReplaceSpecial either without
                ' minimal setup and MT, or in minimal setup without minimal MT and without
                ' pretranslate on open.
                If Not catMinimalSetup And Not catUsesMT Or catMinimalSetup And Not catMinimalUsesMT And Not catPretranslateOnOpen Then MachineTranslation.listReplaceSpecial(buttonList, "µ7:", 0)
                Panel1.Height = 26
                leftPos = 1
                ' Buttons are laid left to right from x = 1: base buttons step 24, an 8-pixel gap
                ' precedes button 9, and autosized model buttons step their width plus 2; with no
                ' models the panel ends 1 + 9 × 24 = 217 wide.
                For pos = 0 To 14
                    If buttonList.IndexOf(CStr(pos)) > -1 Then
                        With Panel1.Controls("tButton" & pos)
                            If pos < 9 Or showModels = 1 Then
                                .Visible = True
                                If pos = 9 Then leftPos = leftPos + 8
                                .Left = leftPos
                                If pos < 9 Then
                                    .Width = 24
                                    nr = 24
                                    leftPos = leftPos + nr
                                Else
                                    .AutoSize = True
                                    nr = .Width
                                    .BackColor = Color.Silver
                                    leftPos = leftPos + (nr + 2)
                                End If
                                If pos < 9 Then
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
                                .BackColor = tButton6.BackColor
                                .Left = leftPos
                                .Visible = False
                            End If
                            .Top = 0
                            .Width = 24
                            .Height = 24
                        End With
                    End If
                Next
                Panel1.Width = leftPos
                With LabelQAtape
                    .ForeColor = Color.Red
                    .Padding = New Padding(0, 0, 0, 0)
                    .TextAlign = ContentAlignment.TopRight
                    ' The QA label either lies along the bottom of the target editor at 18 ×
                    ' gridFontSize / 10 pixels high (22 for size 12) or continues the panel's row
                    ' to 2 pixels short of the grid's right edge.
                    If fnPtr(fileChannel, 10) = 1 Or qaMinimalInTapeBottom Then
                        If fnPtr(fileChannel, 10) = 1 Then
                            .Width = DGV.Columns(2).Width - 2
                        Else
                            .Width = DGV.Columns(1).Width + DGV.Columns(2).Width - 10
                        End If
                        .Height = CInt(18 * gridFontSize / 10)
                        .Left = Panel1.Left
                    Else
                        .Left = Panel1.Left + Panel1.Width
                        .Height = tButton1.Height
                        .Padding = New Padding(0, 0, 0, 0)
                        .Width = DGV.Left + (DGV.Width - .Left) - 2
                    End If
                    .Text = ""
                    .Visible = True
                    .BringToFront()
                End With
                If fnPtr(fileChannel, 10) = 1 Then
                    Panel1.BackColor = webEditorTargetBackColor
                Else
                    Panel1.BackColor = editorSourceColorBack
                End If
                Panel1.Visible = True
                needsToRefreshToolStrip = 2
            End If
            ' Setting the key to 2 means a later web call is skipped by the cache check only if
            ' WebBrowserTarget.Top equals 2; otherwise the panel and label positions below are
            ' reapplied each time.
            toolStripStatus = 2
            Panel1.Top = WebBrowserSource.Top + 1
            If fnPtr(fileChannel, 10) = 1 Or qaMinimalInTapeBottom Then
                LabelQAtape.Top = WebBrowserTarget.Top + WebBrowserTarget.Height - LabelQAtape.Height - 1
                LabelQAtape.BackColor = webEditorTargetBackColor
            Else
                LabelQAtape.Top = WebBrowserSource.Top + 1
                LabelQAtape.BackColor = editorSourceColorBack
            End If
            Panel1.BringToFront()
        End If
    End Sub

End Class
