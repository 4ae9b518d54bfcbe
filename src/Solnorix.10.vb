' Rebuilds the editor screen for the current file channel. It adjusts the character tables used
' for segment breaks to the language pair, then measures grid row heights by filling ResultsGrid
' with sample rows. It sizes the grid and the custom scroll bar and loads the current page through
' displayEditorPage. When fnPtr(fileChannel, 3) equals 5, a separate branch hides column headers,
' pulls document styles and CSS out of comment markers in dataBlock, loads MT alignment caches and
' the glossary and TM indexes, and shows the progress bar. setBottomObjects and setLabelProgress
' then place the status labels, companion check boxes and progress label below the grid, while
' refreshTranslationProgress fills the bar. The shared blockEvents flag is set True repeatedly
' during layout and cleared only near the end of redrawEditor.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form


    Public Sub redrawEditor()
        If vbBusy And blockEvents And isPcom Then _
        Exit Sub

        Dim i, col, fLen, tab As Integer
        Dim s As String = ""

        showModels = 0
        previewHTMLroot = ""

        If languageFamily(0) > 2 Or languageFamily(1) > 2 Or i = 1 Then
            ' The ideographic full stop works as a marker that the Han additions are already in
            ' ListOfSegmentBreaks, so these tables are extended only once until the Else branch
            ' strips listOfHanEOS out again.
            If ListOfSegmentBreaks.IndexOf("。") = -1 Then
                ListOfSegmentBreaks += listOfHanEOS
                listOfApostrophes = listOfApostrophes.Substring(0, 3)
                listOfVarious = listOfVarious.Substring(0, 1)
                writeToString(listOfNonLetters, 27, 1, "'")
                writeToString(listOfNonLetters, 37, 1, "'")
                writeToString(listOfNonLetters, 40, 2, "''")

                ' s is a 1024-space scratch buffer. col is the 1-based position of the next
                ' character to write, so after the loop and the middle dot col is 66.
                s = New String(" "c, 1024)
                col = 1
                For i = 12288 To 12351 : writeToString(s, col, 1, Convert.ToChar(i).ToString) : col += 1 : Next
                writeToString(s, col, 1, Convert.ToChar(12539).ToString) : col += 1 'japanese middle dot @ EOS
                ' ChrW maps a negative argument to 65536 plus that value, so this loop walks the
                ' 255 code points downward from 65535.
                For i = -1 To -255 Step -1

                    sVar = ChrW(i).ToString
                    ' Only characters whose lower and upper case forms are identical are kept, so
                    ' letters with case in this range never enter the non-letter list.
                    If sVar.ToLower = sVar.ToUpper Then
                        writeToString(s, col, 1, sVar)
                        col += 1
                    End If
                Next

                ' col is one past the last written character, so col - 1 is the count of
                ' characters collected. For example, 64 + 1 + 20 kept symbols gives col 86 and a
                ' length of 85.
                If col > 0 And col < listOfNonLetters.Length Then listOfNonLetters &= s.Substring(0, col - 1)
                listOfNonLetters = listOfNonLetters & wMid(s, 1, col) + Convert.ToChar(12288).ToString + listOfHanEOS + listOfESP
                listOfNonLettersWithNumbersSpace = listOfNonLetters + listOfNumbers + " "
            End If

        Else

            ' For other language pairs the Han end-of-sentence characters are removed from all
            ' three lists. This also lets the check at the top of the If branch trigger again
            ' later.
            ReplaceIfFound(listOfNonLetters, listOfHanEOS, "", 0)
            ReplaceIfFound(ListOfSegmentBreaks, listOfHanEOS, "", 0)
            ReplaceIfFound(listOfNonLettersWithNumbersSpace, listOfHanEOS, "", 0)
        End If

        ToolStripStatusLabel1.Tag = ""
        ToolStripStatusLabel2.Tag = ""
        ToolStripStatusLabel1.Cursor = Cursors.Default

        ' Full setup uses catUsesMT and minimal setup uses catMinimalUsesMT. In full setup the
        ' value is then replaced by the answer from catTool.nextUsableMT.
        mtIsActive = (Not catMinimalSetup And catUsesMT) Or (catMinimalSetup And catMinimalUsesMT)

        uiRatio = uiFont.Size / 10

        ' The UI scale is the font size over 10, and anything outside 0.5–2 falls back to 1. A
        ' 25-point font would give 2.5 and is reset to 1.
        If uiRatio < 0.5 Or uiRatio > 2 Then uiRatio = 1

        If Not catMinimalSetup And catUsesMT Then mtIsActive = catTool.nextUsableMT(0)

        blockEvents = True

        ' Only channels 0–7 are accepted. Any other value is forced to 0 before it indexes
        ' fileName and fnPtr.
        If fileChannel < 0 Or fileChannel > 7 Then fileChannel = 0

        ' Names containing "@" skip the disk check. Any other name that no longer exists is
        ' replaced by makeFileName("").
        If fileName(fileChannel, 0).IndexOf("@", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
            If Not fileExists(fileName(fileChannel, 0), False) Then fileName(fileChannel, 0) = makeFileName("")
        End If

        blockEvents = True
        ' tab is the top edge shared by the grid and the scroll-up button: 39 zoomed pixels below
        ' the tab label.
        tab = tabLabel0.Top + tabLabel0.Height + reZoom(39)

        pixelsPerCharInPopup = 0
        charsPerLineInPopup = 0
        myScrollCursor.Width = reZoom(12)

        fileLastTU = 0

        With ResultsGrid
            .AllowDrop = True
            .Top = tab
            .Left = 23
            .Width = Me.ClientSize.Width - .Left - myScrollCursor.Width - 4
            .RowHeadersVisible = False
            .DataSource = Nothing
            blockEvents = True
            .Rows.Clear()

            blockEvents = True
            ' A throwaway sample row is added so the grid has cells whose heights can be measured
            ' before the real page is loaded.
            .Rows.Add("|gU".Split(cTab))
            .Columns(1).Visible = True
            ' Builds a tab-separated sample row. Each "-" is replaced by w1310 and each "_" by
            ' w09, and the result fills row 1 for height measurement.
            s = wReplace("Ag-|Ag-|Ag-|-|-|-|-|-|-§_Ag-|Ag-|Ag-|-|-|-|-|-|-§_ _ _ _ _ _ _ _ _ _ _", "-", w1310, 0, 0, 0)
            s = wReplace(s, "_", w09, 0, 0, 0)
            blockEvents = True
            .Rows.Add(s.Split(cTab))
            .Rows.Add(s.Split(cTab))
            For col = 0 To .Columns.Count - 1 : .Columns(col).Visible = True : Next
            .DefaultCellStyle.Font = gridFont
            .RowsDefaultCellStyle.Font = gridFont
            ' Template row height is 2.7 times the grid font size. A 10-point font gives 27
            ' pixels.
            .RowTemplate.Height = gridFont.Size * 2.7
            .Visible = True
            ResultsGrid.AllowUserToResizeRows = False
            ResultsGrid.AllowUserToDeleteRows = False
            ResultsGrid.AllowUserToAddRows = False
            ResultsGrid.AllowUserToOrderColumns = False
            ResultsGrid.AllowUserToResizeColumns = Not (fnPtr(fileChannel, 3) = 5)
            .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .AutoResizeRows()
            For i = 0 To .Columns.Count - 1
                If fnPtr(fileChannel, 3) = 5 And i = 0 Then
                    ResultsGrid.Columns(0).DefaultCellStyle.Padding = New Padding(0, 2, 0, 2)
                    ResultsGrid.Columns(0).CellTemplate.Style.Font = uiSmallFont
                    ResultsGrid.Columns(0).CellTemplate.Style.Padding = New Padding(0, 2, 0, 2)
                Else
                    ResultsGrid.Columns(i).CellTemplate.Style.Font = gridFont
                    ResultsGrid.Columns(i).CellTemplate.Style.Padding = New Padding(2, 2, 2, 2)
                End If
            Next

            ' The rows are cleared and re-added after the cell templates change, so the measured
            ' heights reflect the new fonts and padding.
            blockEvents = True
            .Rows.Clear()
            blockEvents = True
            .Rows.Add("|gU".Split(cTab))
            .Rows.Add(s.Split(cTab))
            .AutoResizeRows()
            ' Row 1's auto-sized height, minus the 4 pixels of top and bottom padding, is divided
            ' by 10. A 154-pixel row gives 15 pixels per line.
            dgvLineHeightPixels = (.Rows(1).Height - 4) / 10

            .Visible = False
            dgvRowHeight = .Rows(0).Height

            ' Auto-sizing is switched off once the measurement is done. The grid stays hidden
            ' until it is shown again after createColumns.
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            .BackgroundColor = selectedTabBackColor

            With DataGridView2 'NUMBER Row
                .CellBorderStyle = DataGridViewCellBorderStyle.None
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
                .DefaultCellStyle.Font = uiFont
                .RowsDefaultCellStyle.Padding = New Padding(2)
                .RowTemplate.Height = uiFont.Size * 2.7
                .Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                If .Rows.Count < 1 Then .Rows.Add("A|g|".Split("|"c))
                If .Rows.Count > 0 Then .RowsDefaultCellStyle.Font = uiFont


                With .Columns(0).CellTemplate.Style
                    .Font = uiSmallFont
                    .Padding = New Padding(0, 2, 0, 2)
                    .ForeColor = Color.DarkBlue
                    .SelectionForeColor = Color.Yellow
                End With
            End With

            With DGVshadow
                If .Rows.Count < 1 Then .Rows.Add("A|g|".Split("|"c))
                If .Rows.Count > 0 Then .RowsDefaultCellStyle.Font = gridFont
                .CellBorderStyle = ResultsGrid.CellBorderStyle
                ' DGVshadow copies ResultsGrid's borders, style and padding so rows measured in it
                ' wrap the same way as in the visible grid.
                .DefaultCellStyle = ResultsGrid.DefaultCellStyle
                .Padding = ResultsGrid.Padding
                .DefaultCellStyle.Font = gridFont
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
            End With

            If dgvLineHeightPixels < 10 Then dgvLineHeightPixels = reZoom(15)

            If dgvRowHeight < 10 Then dgvRowHeight = reZoom(28)
            ' This uses gridColumnHeaderHeight as left by the previous call, because it is updated
            ' only below. Example: client height 800, tab 100, header 25 and 30 zoomed pixels
            ' gives 645; divided by 28 that is 23 lines, clamped to 6–50.
            col = Me.ClientSize.Height - tab - gridColumnHeaderHeight - reZoom(30)
            gridMaxVisibleLines = col / dgvRowHeight
            If gridMaxVisibleLines > 50 Then gridMaxVisibleLines = 50
            If gridMaxVisibleLines < 6 Then gridMaxVisibleLines = 6

            ' With headers hidden, fnPtr(fileChannel, 4) is set to 1. That drops one more visible
            ' row in the height calculation that follows.
            If fnPtr(fileChannel, 3) = 5 Then
                .ColumnHeadersVisible = False
                gridColumnHeaderHeight = 0
                fnPtr(fileChannel, 4) = 1
            Else
                .ColumnHeadersVisible = True
                gridMaxVisibleLines -= 1
                gridColumnHeaderHeight = .ColumnHeadersHeight
            End If
        End With


        ' Example: 23 lines with 28-pixel rows gives 644 pixels, or 616 when fnPtr(fileChannel, 4)
        ' is 1.
        If fnPtr(fileChannel, 4) = 1 Then gridMaxHeight = dgvRowHeight * (gridMaxVisibleLines - 1) Else gridMaxHeight = dgvRowHeight * gridMaxVisibleLines

        ResultsGrid.Height = gridMaxHeight
        blockEvents = True
        ' The form height is recorded only in the normal window state, so maximized or minimized
        ' sizes are never stored.
        If Me.WindowState = FormWindowState.Normal Then formHeight = Me.Height

        blockEvents = True


        addressBox.Visible = True
        addressBox.BringToFront()
        iconHamburger.BringToFront()
        searchBox.Visible = (nbrTabs > 0)
        If nbrTabs < 1 Then addressBox.Text = "" : searchBox.Text = ""
        blockEvents = True

        col = Me.ClientSize.Width - 16
        myScrollTop = tab + myScrollUp.Height
        myScrollHeight = 100

        setCtrl(myScrollCursor, myScrollTop + 2, Me.ClientSize.Width - myScrollCursor.Width - 2, -12, -36, "", "", -1)
        myScrollCursor.BackColor = scrollButtonColor
        myScrollUp.ForeColor = scrollButtonColor
        myScrollUp.BackColor = selectedTabBackColor
        myScrollDown.ForeColor = scrollButtonColor
        myScrollDown.BackColor = selectedTabBackColor

        myScrollUp.Left = myScrollCursor.Left
        myScrollDown.Left = myScrollCursor.Left
        myScrollUp.Top = tab
        myScrollUp.Visible = True
        myScrollDown.Visible = True
        myScrollUp.Font = New Font(gridFontName, 14)

        myScrollDown.Font = New Font(gridFontName, 14, FontStyle.Regular)
        myScrollCursor.BringToFront()

        If fnPtr(fileChannel, 3) = 5 Then
            ' The remote TM is switched off while its setting still holds the "URL:PORT" or
            ' "tmName:passWord" placeholder text.
            If catRemoteTMactive = True AndAlso (catRemoteTM.IndexOf("URL:PORT") > -1 Or catRemoteTM.IndexOf("tmName:passWord") > -1) Then catRemoteTMactive = False

            Button1.Visible = False

        Else
            Button1.Visible = False

        End If

        col = 0

        ' The file length is saved and isFilteredFile is queried only when fnPtr(fileChannel, 3)
        ' is not 5 and filter state 2 is not set. col keeps that result for the filter button
        ' decision further down.
        If fnPtr(fileChannel, 3) <> 5 And FilterIsApplied(fileChannel) <> 2 Then

            ProgressBar1.Visible = False
            LabelProgress.Visible = False
            savedEOF = flObject(fileChannel).bFileLenChars

            col = isFilteredFile(False)

            xCol(0, 0) = 0
            xCol(1, 0) = 0
            xCol(1, 1) = 0

        Else
            singleBlockPtr = ""
        End If

        createColumns()

        If findFilter(fileChannel, 0).Length > 0 Then explainFilter()

        blockEvents = True

        ResultsGrid.Visible = True
        thisEntryXlfIdx = ""


        If fileName(fileChannel, 0).Length > 0 Then
            blockEvents = True

            equalizeColumns(0, tuSourceIdx)
            blockEvents = True

            ' When returning from a filter view, the block pointer is restored and then moved back
            ' 200 or 600 characters, four times that if fnPtr(fileChannel, 5) is set. Example:
            ' 5000 with fnPtr 6 = 0 and fnPtr 5 = 1 gives 5000 − 2400 = 2600.
            If backFromFilter > 0 Then
                flObject(fileChannel).bBlockPointer = backFromFilter
                fnPtr(fileChannel, 2) = 1
                fnPtr(fileChannel, 9) = 1
                If fnPtr(fileChannel, 6) > 0 Then fLen = 200 Else fLen = 600
                If fnPtr(fileChannel, 5) > 0 Then fLen = fLen * 4
                flObject(fileChannel).bBlockPointer -= fLen
            End If

            ' All six page cache slots are emptied so displayEditorPage reads fresh data.
            For fLen = 0 To 5 : dataBlockCache(fLen) = "" : Next

            If FilterIsApplied(fileChannel) < 1 Then
                dataBlock = ""
            Else
                ' A filtered single block is reused only when it holds more than 10 characters.
                ' Otherwise the page is read from the file.
                If singleBlock.Length > 10 Then dataBlock = singleBlock Else dataBlock = ""
            End If

            toolStripStatus = 0
            displayEditorPage(True, False)
            ' The saved search text is located only after the page is displayed. backFromFilter is
            ' then reset so this happens once.
            If backFromFilter > 0 Then findTextInPage(backFromFilterText) : backFromFilter = 0
        End If


        ' col becomes 2 when a filtered block is present, giving the label "Show unfiltered".
        ' Otherwise col is 1 and the label is "Show filtered". The button sits 34 and 161 zoomed
        ' pixels in from the bottom-right corner.
        If col > 0 Or FilterIsApplied(fileChannel) <> 0 Then

            If singleBlock.Length > 10 And FilterIsApplied(fileChannel) > 0 Then
                col = 2
            Else
                col = 1
            End If

            i = Me.ClientSize.Height - reZoom(34)
            fLen = Me.ClientSize.Width - reZoom(161)

            If col = 1 Then
                s = "Show filtered"
            Else
                s = "Show unfiltered"
            End If
            setCtrl(Button1, i, fLen, -140, -29, s, "F8 toggles filtered/unfiltered", -1)
            If osType = 0 Then Button1.BackColor = gridSelectedBackground : Button1.ForeColor = gridTextColor
            Button1.BringToFront()
        Else
            If fnPtr(fileChannel, 3) <> 5 Then Button1.Visible = False
        End If

        If fnPtr(fileChannel, 3) = 5 AndAlso Panel1.Width > 32 Then setToolStrip()

        setGridColor()

        ' The file name is normalized through makeFileName after the page is shown. A result
        ' shorter than 2 characters, or an empty grid, leaves the window empty with first-run
        ' help.
        fileName(fileChannel, 0) = makeFileName(fileName(fileChannel, 0))

        If fileName(fileChannel, 0).Length < 2 Or ResultsGrid.Rows.Count = 0 Then

            emptyWindow(False)
            showFirstHelp(True)
        Else
            ' The file properties icon is placed a quarter of the way down the grid.
            col = tab + CInt(gridMaxHeight * 0.25)
            If fnPtr(fileChannel, 3) <> 5 Then
                setCtrl(iconFileProperties, col, 0, -24, -24, "¦¦¦", "File properties", 0)
                iconFileProperties.BackColor = selectedTabBackColor

            Else
                iconFileProperties.Visible = False
            End If

            emptyWindow(True)
        End If

        setAddressBar(True)
        setActiveControl(False)

        CheckBox1.Visible = False
        CheckBox2.Visible = False
        CheckBox3.Visible = False

        ' The progress bar is a tenth of the form width, at least 120 pixels, and is right-aligned
        ' with the grid's right edge.
        col = Me.Width / 10
        If col < 120 Then col = 120

        fLen = ResultsGrid.Left + ResultsGrid.Width - col
        setCtrl(ProgressBar1, Me.ClientSize.Height - reZoom(29), fLen, col, -23, "", "", -1)

        LabelProgress.Height = ProgressBar1.Height


        ProgressBar1.BackColor = SystemColors.ControlLight
        ProgressBar1.ForeColor = Color.Black
        If fnPtr(fileChannel, 3) = 5 Then

            ' IndexOf + 1 turns the position into the 1-based index used by wMid, and the text
            ' starts after the 7-character "<!--WFS" marker. Example: marker at 1 and "SFW-->" at
            ' 20 gives 12 characters from position 8.
            col = dataBlock.IndexOf("<!--WFS") + 1
            fLen = 0
            If col > 0 Then fLen = dataBlock.IndexOf("SFW-->") + 1

            If fLen > col + 11 Then
                catDocumentStyles = wMid(dataBlock, col + 7, (fLen - col - 7))
            End If

            col = dataBlock.IndexOf("<!--WFC") + 1
            ' The closing marker search starts at the opening marker's 0-based position. If col is
            ' 0, fLen keeps its old value, so the And col > 0 test guards the extraction.
            If col > 0 Then fLen = dataBlock.IndexOf("CFW-->", col - 1) + 1

            If col > 0 And fLen > col + 10 Then
                docCSS = wMid(dataBlock, col + 7, (fLen - col - 7))
            End If

            If ResultsGrid.Visible Then
                ' For each of the 20 MT channels that is active, the alignment file is read into
                ' that channel's cache. Any cache longer than 10 characters marks the document as
                ' pretranslated.
                For mtChannel = 0 To 19
                    If isMTactive(mtChannel) Then

                        s = catTool.makeAliFileName(fileName(fileChannel, 0))

                        If fileExists(s, False) Then
                            readFileIntoString(s, cacheAliMT(mtChannel), "")
                        Else

                            ' If no file matches, the channel's mtName is swapped for "WF" while
                            ' the name is rebuilt, then restored. Slot 21 serves as the holding
                            ' place and is overwritten.
                            mtProperties(21).mtName = mtProperties(mtChannel).mtName
                            mtProperties(mtChannel).mtName = "WF"


                            s = catTool.makeAliFileName(fileName(fileChannel, 0))

                            If fileExists(s, False) Then readFileIntoString(s, cacheAliMT(mtChannel), "")
                            mtProperties(mtChannel).mtName = mtProperties(21).mtName
                        End If

                        If cacheAliMT(mtChannel).Length > 10 Then isPretranslatedCache = True
                    End If

                Next

                catTool.openGlossaryLoadIndex(-1)
                catTool.openTMloadIndex()
                ' Only the minute of the hour (0–59) is stored.
                catLastSave = Date.Now.Minute

                If catProgress = True Then
                    ProgressBar1.Visible = True
                    LabelProgress.Visible = True
                    getDocumentProgress()
                    refreshTranslationProgress()
                    repaintProgressBar1 = True

                End If
                Timer1.Start()
                timerIsStarted = True
            Else
                ProgressBar1.Visible = False
                LabelProgress.Visible = False
            End If

        Else

            ProgressBar1.Visible = False
            LabelProgress.Visible = False
            Panel1.Visible = False
            If ResultsGrid.Visible Then ProgressBar1.Left = ResultsGrid.Left + ResultsGrid.Width

        End If

        addressBox.BackColor = selectedTabBackColor
        searchBox.BackColor = selectedTabBackColor
        iconBrowse.BackColor = selectedTabBackColor


        blockEvents = True

        col = Me.ClientSize.Height - 67

        fLen = ResultsGrid.Left - 1

        setCtrl(TrackBar1, col, 0, fLen, 60, "", "", -1)

        TrackBar1.Visible = False
        TrackBar1.Value = ptFontSize
        TrackBar1.BackColor = selectedTabBackColor

        TrackBar1.SendToBack()

        ' Events are re-enabled only here, after every control has been laid out.
        blockEvents = False

        If ResultsGrid.Visible Then ResultsGrid.Select()


        setBottomObjects()
        setLabelProgress()

        If ResultsGrid.Rows.Count = 0 And Not gridLabelTestSize.Visible Then
            emptyWindow(False)
            showFirstHelp(True)
        End If

        tButton0.Left = 0
        tButton0.Top = 0
        tButton0.Height = 24
        tButton0.Width = 18
        Panel1.Height = 24
        needsToRefreshToolStrip = 0
        ' An open segment is reopened only when savedSegment names this channel.
        If savedSegment = fileChannel Then popSegmentOpen()

    End Sub


    ''' <summary>
    ''' The label is placed 2 pixels below the bar's top and 4 pixels shorter, so it sits inside the
    ''' bar. refreshTranslationProgress tests for that exact offset to decide whether to call this
    ''' again.
    ''' </summary>
    Public Sub setLabelProgress()

        If fnPtr(fileChannel, 3) = 5 And catProgress = True And ProgressBar1.Visible Then

            LabelProgress.Top = ProgressBar1.Top + 2

            Dim s As String = fnPtr(fileChannel, 7) & " segments, " & catEmptyTargets & " are untranslated. Click for more stats."
            ToolTip1.SetToolTip(LabelProgress, s)
            ToolTip1.SetToolTip(ProgressBar1, s)
            LabelProgress.AutoSize = False
            LabelProgress.Font = uiSmallFont
            LabelProgress.Height = ProgressBar1.Height - 4
            LabelProgress.TextAlign = ContentAlignment.MiddleCenter
            LabelProgress.Visible = True
            LabelProgress.BringToFront()

        Else

            LabelProgress.Visible = False

        End If

    End Sub


    Public Sub refreshTranslationProgress()

        ' Progress is computed only when fnPtr(fileChannel, 3) is 5 and autoMode is 0.
        If fnPtr(fileChannel, 3) <> 5 Or autoMode <> 0 Then Exit Sub

        ' Counts are recomputed when either is zero. The source count is raised to at least the
        ' translated count, which keeps the ratio at or below 1.
        If catSourceChars = 0 Or catTranslatedChars = 0 Then
            getDocumentProgress()
            If catSourceChars < catTranslatedChars Then catSourceChars = catTranslatedChars
        End If

        Dim p, k As Integer
        If catSourceChars > 0 Then

            ' Assigning the Double to an Integer rounds it. Any ratio strictly between 0.9 and
            ' 0.999 shows as 99, so 95% shows 99 and 0.85 shows 85.
            p = catTranslatedChars / catSourceChars * 100
            If (catTranslatedChars / catSourceChars) > 0.9 And (catTranslatedChars / catSourceChars) < 0.999 Then p = 99
            If p > ProgressBar1.Maximum Then p = ProgressBar1.Maximum
            If p < 0 Then p = 0
            ProgressBar1.Value = p
        Else

            p = 0
            ProgressBar1.Value = 0
        End If

        ProgressBar1.Visible = True
        If Not LabelProgress.Visible Or Not LabelProgress.Top = ProgressBar1.Top + 2 Then setLabelProgress()

        LabelProgress.Text = p & "%"
        ' k is the left edge that centers the label on the bar.
        k = ProgressBar1.Left + CInt(ProgressBar1.Width / 2 - LabelProgress.Width / 2)

        ' Below 20% the label is centered, and from 20 to 49 it sits at the bar's right end on the
        ' bar's own color. From 50 to 90 it sits 20 pixels in from the left, and above 90 it is
        ' centered, both on green.
        If p < 50 Then

            LabelProgress.BackColor = ProgressBar1.BackColor
            LabelProgress.ForeColor = Color.Black
            If p < 20 Then
                LabelProgress.Left = k
            Else
                LabelProgress.Left = ProgressBar1.Left + ProgressBar1.Width - LabelProgress.Width - 10
            End If
        Else
            If p > 90 Then
                LabelProgress.Left = k
            Else
                LabelProgress.Left = ProgressBar1.Left + 20
            End If

            LabelProgress.BackColor = Color.Green
            LabelProgress.ForeColor = Color.White

        End If

    End Sub


    Public Sub setBottomObjects()

        ' With the grid hidden, the status labels stay visible only while gridLabelTestSize is
        ' shown.
        If Not ResultsGrid.Visible Then

            Button1.Visible = False
            ProgressBar1.Visible = False
            LabelProgress.Visible = False

            If Not gridLabelTestSize.Visible Then
                ToolStripStatusLabel1.Visible = False
                ToolStripStatusLabel2.Visible = False
                Exit Sub

            End If
        Else

            gridLabelTestSize.Font = gridFont

            Dim t, v, f As Integer

            If ResultsGrid.Visible Then
                t = ResultsGrid.Top + ResultsGrid.Height + reZoom(5)
            Else
                t = Me.ClientSize.Height - reZoom(36)
            End If

            ' The status label fills from 5 zoomed pixels below the grid to 5 above the client
            ' bottom, over 70% of the client width.
            v = Me.ClientSize.Height - t - reZoom(5)

            setCtrl(ToolStripStatusLabel1, t, ResultsGrid.Left, Me.ClientSize.Width * 0.7, v, "", "", -1)

            ToolStripStatusLabel1.AutoSize = False
            ToolStripStatusLabel1.TextAlign = ContentAlignment.BottomLeft
            ToolStripStatusLabel1.BackColor = selectedTabBackColor
            ToolStripStatusLabel1.ForeColor = UItextColor


            If fnPtr(fileChannel, 3) = 5 Then

                ToolStripStatusLabel2.Visible = False

                ' The right edge for the check boxes is the grid's right edge, moved left by the
                ' progress bar width when progress is shown.
                f = ResultsGrid.Left + ResultsGrid.Width

                If catProgress = True Then
                    f -= ProgressBar1.Width
                Else
                    ProgressBar1.Visible = False
                    LabelProgress.Visible = False
                End If

                t = Me.ClientSize.Height - reZoom(29)

                blockEvents = True

                If windowIsMaximized = True Then
                    CheckBox1.Visible = False
                    CheckBox2.Visible = False
                    CheckBox3.Visible = False
                Else
                    ' The boxes are laid out right to left from f: Glo first, then TM 5 zoomed
                    ' pixels to its left, then the preview box 10 zoomed pixels further left. Each
                    ' uses its auto-sized width.
                    setCtrl(CheckBox2, t, f, -30, -27, "Glo", "Opens/closes a floating window displaying the current segment's Terminology", -1)
                    CheckBox2.AutoSize = True
                    CheckBox2.Checked = catShowGlossaryCompanion
                    CheckBox2.BackColor = selectedTabBackColor

                    CheckBox2.Left = f - CheckBox2.Width

                    setCtrl(CheckBox1, t, f, -30, -27, "TM", "Opens/closes a floating window displaying the current segment's TM matches", -1)
                    CheckBox1.AutoSize = True
                    CheckBox1.Checked = catShowTMcompanion
                    CheckBox1.BackColor = selectedTabBackColor

                    CheckBox1.Left = CheckBox2.Left - reZoom(5) - CheckBox1.Width

                    setCtrl(CheckBox3, t, f, -30, -27, "  ", "WYSIWYG segment in a floating window. (Tap " & ctrlKey & " for in-segment WYSIWYG display)", -1)
                    ' When osType is above 0, the preview box shows an eye image matching theme 1
                    ' or the default. Otherwise it shows an eye character as text.
                    If osType > 0 Then
                        CheckBox3.Text = "  "
                        If currentTheme = 1 Then CheckBox3.Image = My.Resources.eye_dark Else CheckBox3.Image = My.Resources.eye
                    Else
                        CheckBox3.Image = Nothing
                        CheckBox3.Text = "👁"
                    End If
                    CheckBox3.AutoSize = True

                    CheckBox3.Left = CheckBox1.Left - CheckBox3.Width - reZoom(10)
                    CheckBox3.BackColor = selectedTabBackColor
                    CheckBox3.Checked = catShowPreviewCompanion
                    CheckBox1.BringToFront()
                    CheckBox2.BringToFront()
                    CheckBox3.BringToFront()

                End If
            Else

                ' In other cases the second status label fills the space right of the first,
                ' ending 22 zoomed pixels short of the client edge.
                f = Me.ClientSize.Width - reZoom(22) - ToolStripStatusLabel1.Left - ToolStripStatusLabel1.Width
                t = ToolStripStatusLabel1.Left + ToolStripStatusLabel1.Width

                setCtrl(ToolStripStatusLabel2, ToolStripStatusLabel1.Top, t, f, ToolStripStatusLabel1.Height, "", "", -1)
            End If

            ToolStripStatusLabel2.ForeColor = UItextColor
            ToolStripStatusLabel2.BackColor = selectedTabBackColor
        End If

    End Sub

End Class
