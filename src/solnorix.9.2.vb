' Rebuilds the editor window's layout for the current file channel. redrawEditor adjusts the
' punctuation and segment-break lists to the language pair and measures row and line heights from
' sample grid rows. It then sizes the grid, scroll buttons and bottom controls and loads the page.
' When fnPtr(fileChannel, 3) is 5 it also loads the embedded document styles, pretranslated
' caches, glossary, TM and progress. setBottomObjects lays out the status labels and check boxes
' under the grid for both redrawEditor and showFirstHelp, which swaps the grid for a welcome
' screen. redrawEditor sets the shared blockEvents flag to False only once, just before the grid
' is selected.
Option Strict Off
Option Explicit On
Imports System
Imports System.Windows.Forms


Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub redrawEditor()
        Dim z As Integer, y As Integer, x As Integer
        Dim j As Integer, i As Integer
        Dim ss As String, str As String

        If (vbBusy And blockEvents And isPcom) Then Exit Sub

        showModels = 0
        previewHTMLroot = ""
        ' When either languageFamily entry exceeds 2, the Han end-of-sentence marks and extra
        ' non-letter characters are added, and the check for 。 in ListOfSegmentBreaks keeps a
        ' later redraw from appending them a second time. Otherwise the Else branch strips
        ' listOfHanEOS back out of the three lists.
        If languageFamily(0) > 2 Or languageFamily(1) > 2 Or z = 1 Then
            If ListOfSegmentBreaks.IndexOf("。") = -1 Then
                ListOfSegmentBreaks &= listOfHanEOS
                listOfApostrophes = listOfApostrophes.Substring(0, 3)
                listOfVarious = listOfVarious.Substring(0, 1)
                writeToString(listOfNonLetters, &H1B, 1, "'")
                writeToString(listOfNonLetters, &H25, 1, "'")
                writeToString(listOfNonLetters, &H28, 2, "''")
                ' ss is a 1024-space buffer filled one character at a time, with j holding the
                ' next write position.
                ss = New String(" "c, 1024)
                j = 1
                i = &H3000
                ' Writes the 64 code points from &H3000 through &H303F into the buffer.
                Do
                    writeToString(ss, j, 1, Convert.ToChar(i).ToString)
                    j += 1
                    i += 1
                Loop Until i > &H303F
                writeToString(ss, j, 1, Convert.ToChar(12539).ToString)
                j += 1
                i = -1
                ' Walks ChrW codes -1 down to -255 and keeps only characters whose lower-case and
                ' upper-case forms are equal, that is, characters without case.
                Do
                    sVar = ChrW(i).ToString
                    If sVar.ToLower = sVar.ToUpper Then
                        writeToString(ss, j, 1, sVar)
                        j += 1
                    End If
                    i += -1
                Loop Until i < -255
                If j > 0 And j < listOfNonLetters.Length Then listOfNonLetters &= ss.Substring(0, j - 1)
                ' The numbers-and-space list is rebuilt right after listOfNonLetters grows, so the
                ' two stay in step.
                listOfNonLetters &= wMid(ss, 1, j) & Convert.ToChar(&H3000).ToString & listOfHanEOS & listOfESP
                listOfNonLettersWithNumbersSpace = listOfNonLetters & listOfNumbers & " "
            End If
        Else
            ReplaceIfFound(listOfNonLetters, listOfHanEOS, "", 0)
            ReplaceIfFound(ListOfSegmentBreaks, listOfHanEOS, "", 0)
            ReplaceIfFound(listOfNonLettersWithNumbersSpace, listOfHanEOS, "", 0)
        End If

        ToolStripStatusLabel1.Tag = ""
        ToolStripStatusLabel2.Tag = ""
        ToolStripStatusLabel1.Cursor = Cursors.Default
        ' mtIsActive follows the setup mode: catUsesMT in the full setup, catMinimalUsesMT in the
        ' minimal one. In the full setup the value is then replaced by what nextUsableMT reports,
        ' with its search starting from 0.
        mtIsActive = (Not catMinimalSetup And catUsesMT) Or (catMinimalSetup And catMinimalUsesMT)
        ' uiRatio scales from a 10-point UI font, so a size of 12 gives 1.2. Any result outside
        ' 0.5 to 2 falls back to 1.
        uiRatio = uiFont.Size / 10
        If uiRatio < 0.5 Or uiRatio > 2 Then uiRatio = 1

        If Not catMinimalSetup And catUsesMT Then
            j = 0
            mtIsActive = nextUsableMT(j)
        End If

        blockEvents = True

        ' fileName, fnPtr and flObject are indexed by channel, so a channel outside 0 to 7 is
        ' reset to 0 before any lookup.
        If fileChannel < 0 Or fileChannel > 7 Then fileChannel = 0
        ' A name containing @ is kept as it is. Any other name whose file cannot be found is
        ' replaced with makeFileName("").
        If fileName(fileChannel, 0).IndexOf("@", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
            If Not fileExists(fileName(fileChannel, 0), False) Then fileName(fileChannel, 0) = makeFileName("")
        End If
        blockEvents = True

        ' y is the top of the grid area, reZoom(39) below the tab label. The grid, the scroll
        ' buttons and the file-properties icon are all placed from it.
        y = tabLabel0.Top + tabLabel0.Height + reZoom(39)
        pixelsPerCharInPopup = 0
        charsPerLineInPopup = 0
        myScrollCursor.Width = reZoom(12)
        fileLastTU = 0

        ' The grid is filled with sample rows so that styles and row heights can be measured
        ' before the real page is loaded.
        With DGV
            .AllowDrop = True
            .Top = y
            .Left = 23
            .Width = Me.ClientSize.Width - .Left - myScrollCursor.Width - 4
            .RowHeadersVisible = False
            .DataSource = Nothing
            blockEvents = True
            .Rows.Clear()
            blockEvents = True
            .Rows.Add("|gU".Split(cTab))
            .Columns(1).Visible = True
            ' The sample text uses - and _ as placeholders, which are replaced with w1310 and w09.
            ' Each sample cell then holds several lines of Ag text whose height can be measured.
            str = wReplace("Ag-|Ag-|Ag-|-|-|-|-|-|-§_Ag-|Ag-|Ag-|-|-|-|-|-|-§_ _ _ _ _ _ _ _ _ _ _", "-", w1310, 0, 0, 0)
            ss = wReplace(str, "_", w09, 0, 0, 0)
            blockEvents = True
            .Rows.Add(ss.Split(cTab))
            .Rows.Add(ss.Split(cTab))
            For j = 0 To .Columns.Count - 1
                .Columns(j).Visible = True
            Next
            .DefaultCellStyle.Font = gridFont
            .RowsDefaultCellStyle.Font = gridFont
            ' The row template height is 2.7 times the font's point size, so a 10-point font gives
            ' 27 pixels.
            .RowTemplate.Height = gridFont.Size * 2.7
            .Visible = True
        End With

        With Me.DGV
            .AllowUserToResizeRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToAddRows = False
            .AllowUserToOrderColumns = False
            ' Column resizing and the column-0 styling below both depend on whether
            ' fnPtr(fileChannel, 3) is 5. In that case column 0 uses uiSmallFont and no side
            ' padding.
            .AllowUserToResizeColumns = (fnPtr(fileChannel, 3) <> 5)
            .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .AutoResizeRows()
            For z = 0 To .Columns.Count - 1
                If fnPtr(fileChannel, 3) = 5 And z = 0 Then
                    DGV.Columns(0).DefaultCellStyle.Padding = New Padding(0, 2, 0, 2)
                    DGV.Columns(0).CellTemplate.Style.Font = uiSmallFont
                    DGV.Columns(0).CellTemplate.Style.Padding = New Padding(0, 2, 0, 2)
                Else
                    DGV.Columns(z).CellTemplate.Style.Font = gridFont
                    DGV.Columns(z).CellTemplate.Style.Padding = New Padding(2, 2, 2, 2)
                End If
            Next
            ' The sample rows are rebuilt after the column styles change, so the measured heights
            ' reflect the final fonts and padding.
            blockEvents = True
            .Rows.Clear()
            blockEvents = True
            .Rows.Add("|gU".Split(cTab))
            .Rows.Add(ss.Split(cTab))
            .AutoResizeRows()
            ' Line height comes from the multi-line sample row: its height less 4 pixels, divided
            ' by 10, so a 154-pixel row gives 15. Row 0 supplies the single-row height.
            dgvLineHeightPixels = (.Rows(1).Height - 4) / 10
            ' Once measured, the grid is hidden and row autosizing is turned off. It is made
            ' visible again before the page is displayed.
            .Visible = False
            dgvRowHeight = .Rows(0).Height

            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            .BackgroundColor = selectedTabBackColor
        End With

        With Me.DataGridView2
            .CellBorderStyle = DataGridViewCellBorderStyle.None
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .DefaultCellStyle.Font = uiFont
            .RowsDefaultCellStyle.Padding = New Padding(2)
            .RowTemplate.Height = uiFont.Size * 2.7
            .Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            ' An empty DataGridView2 gets a placeholder row of three cells, A, g and empty, so
            ' that row fonts can be applied to it.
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
            .CellBorderStyle = DGV.CellBorderStyle
            ' DGVshadow takes the main grid's border style, default cell style and padding, but
            ' keeps autosized, wrapped rows.
            .DefaultCellStyle = DGV.DefaultCellStyle
            .Padding = DGV.Padding
            .DefaultCellStyle.Font = gridFont
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
        End With

        ' Measurements under 10 pixels count as failed and are replaced with zoomed defaults of 15
        ' and 28.
        If dgvLineHeightPixels < 10 Then dgvLineHeightPixels = reZoom(15)
        If dgvRowHeight < 10 Then dgvRowHeight = reZoom(28)

        ' The visible line count is the space below y, less the header and a reZoom(30) margin,
        ' divided by the row height and clamped to 6 through 50. With 560 pixels and 28-pixel rows
        ' it is 20.
        z = Me.ClientSize.Height - y - gridColumnHeaderHeight - reZoom(30)
        gridMaxVisibleLines = z / dgvRowHeight
        If gridMaxVisibleLines > 50 Then gridMaxVisibleLines = 50
        If gridMaxVisibleLines < 6 Then gridMaxVisibleLines = 6

        ' When fnPtr(fileChannel, 3) is 5, headers are hidden and fnPtr(fileChannel, 4) is forced
        ' to 1. Otherwise one line is given up to the header row.
        If fnPtr(fileChannel, 3) = 5 Then
            DGV.ColumnHeadersVisible = False
            gridColumnHeaderHeight = 0
            fnPtr(fileChannel, 4) = 1
        Else
            DGV.ColumnHeadersVisible = True
            gridMaxVisibleLines -= 1
            gridColumnHeaderHeight = DGV.ColumnHeadersHeight
        End If
        ' With fnPtr(fileChannel, 4) at 1 the grid is one row shorter, so 20 lines of 28 pixels
        ' give 532 pixels instead of 560.
        If fnPtr(fileChannel, 4) = 1 Then
            gridMaxHeight = dgvRowHeight * (gridMaxVisibleLines - 1)
        Else
            gridMaxHeight = dgvRowHeight * gridMaxVisibleLines
        End If
        DGV.Height = gridMaxHeight
        blockEvents = True
        ' formHeight is recorded only in the Normal state, so a maximized or minimized height
        ' never overwrites it.
        If WindowState = FormWindowState.Normal Then formHeight = Me.Height

        blockEvents = True
        addressBox.Visible = True
        addressBox.BringToFront()
        searchBox.Visible = (nbrTabs > 0)
        If nbrTabs < 1 Then
            addressBox.Text = ""
            searchBox.Text = ""
        End If

        blockEvents = True
        z = Me.ClientSize.Width - 16

        ' The custom scroll bar starts just under the up button. Its cursor is aligned to the
        ' right edge of the client area, and both buttons are lined up with the cursor.
        myScrollTop = y + myScrollUp.Height
        myScrollHeight = 100
        setCtrl(myScrollCursor, myScrollTop + 2, Me.ClientSize.Width - myScrollCursor.Width - 2, -12, -36, "", "", -1)
        myScrollCursor.BackColor = scrollButtonColor
        myScrollUp.ForeColor = scrollButtonColor
        myScrollUp.BackColor = selectedTabBackColor
        myScrollDown.ForeColor = scrollButtonColor
        myScrollDown.BackColor = selectedTabBackColor
        myScrollUp.Left = myScrollCursor.Left
        myScrollDown.Left = myScrollCursor.Left
        myScrollUp.Top = y
        myScrollUp.Visible = True
        myScrollDown.Visible = True
        myScrollUp.Font = New Drawing.Font(gridFontName, 14)
        myScrollDown.Font = New Drawing.Font(gridFontName, 14, FontStyle.Regular)
        myScrollCursor.BringToFront()
        If fnPtr(fileChannel, 3) = 5 Then
            If catRemoteTMactive Then
                ' A remote TM whose setting still contains the template text URL:PORT or
                ' tmName:passWord is switched off.
                If catRemoteTM.IndexOf("URL:PORT") > -1 Or catRemoteTM.IndexOf("tmName:passWord") > -1 Then catRemoteTMactive = False
            End If
            Button1.Visible = False
        Else
            Button1.Visible = False
        End If

        z = 0
        ' Unless fnPtr(fileChannel, 3) is 5 or FilterIsApplied returns 2, the end-of-file length
        ' is saved and isFilteredFile is called. Its result in z later decides whether the filter
        ' toggle button is shown.
        If fnPtr(fileChannel, 3) <> 5 And FilterIsApplied(fileChannel) <> 2 Then
            ProgressBar1.Visible = False
            LabelProgress.Visible = False
            savedEOF = flObject(fileChannel).bFileLenChars
            z = isFilteredFile(False)
            xCol(0, 0) = 0
            xCol(1, 0) = 0
            xCol(1, 1) = 0
        Else
            singleBlockPtr = ""
        End If

        createColumns()
        If findFilter(fileChannel, 0).Length > 0 Then explainFilter()

        blockEvents = True
        DGV.Visible = True
        thisEntryXlfIdx = ""
        If fileName(fileChannel, 0).Length > 0 Then
            blockEvents = True
            equalizeColumns(0, tuSourceIdx)
            blockEvents = True

            ' On return from a filter view, the block pointer is set to backFromFilter and moved
            ' back by x. x is 200, or 600 when fnPtr(fileChannel, 6) is not positive, and is
            ' multiplied by 4 when fnPtr(fileChannel, 5) is positive, giving at most 2400.
            If backFromFilter > 0 Then
                flObject(fileChannel).bBlockPointer = backFromFilter
                fnPtr(fileChannel, 2) = 1
                fnPtr(fileChannel, 9) = 1
                If fnPtr(fileChannel, 6) > 0 Then
                    x = 200
                Else
                    x = 600
                End If
                If fnPtr(fileChannel, 5) > 0 Then x = x * 4
                flObject(fileChannel).bBlockPointer -= x
            End If

            ' All six dataBlockCache slots, 0 to 5, are emptied before the page is displayed.
            x = 0
            Do
                dataBlockCache(x) = ""
                x += 1
            Loop Until x > 5
            ' Without a filter, dataBlock is cleared. With a filter, singleBlock is reused only
            ' when it holds more than 10 characters.
            If FilterIsApplied(fileChannel) < 1 Then
                dataBlock = ""
            Else
                If singleBlock.Length > 10 Then dataBlock = singleBlock Else dataBlock = ""
            End If
            toolStripStatus = 0
            displayEditorPage(True, False)
            ' After the page is shown, the text from before leaving the filter is searched for
            ' again. backFromFilter is then reset to 0, so the rewind happens only once.
            If backFromFilter > 0 Then
                findTextInPage(backFromFilterText)
                backFromFilter = 0
            End If
        End If

        ' z now picks the toggle label. It is 2 (Show unfiltered) when a filter is applied and
        ' singleBlock holds more than 10 characters, otherwise 1 (Show filtered).
        If z > 0 Or FilterIsApplied(fileChannel) <> 0 Then
            If singleBlock.Length > 10 And (FilterIsApplied(fileChannel) > 0) Then z = 2 Else z = 1
            j = Me.ClientSize.Height - reZoom(34)
            i = Me.ClientSize.Width - reZoom(161)
            If z = 1 Then ss = "Show filtered" Else ss = "Show unfiltered"
            setCtrl(Button1, j, i, -140, -29, ss, "F8 toggles filtered/unfiltered", -1)
            If osType = 0 Then
                Button1.BackColor = gridSelectedBackground
                Button1.ForeColor = gridTextColor
            End If
            Button1.BringToFront()

        Else
            If fnPtr(fileChannel, 3) <> 5 Then Button1.Visible = False
        End If

        If fnPtr(fileChannel, 3) = 5 Then
            If Panel1.Width > 32 Then setToolStrip()
        End If

        setGridColor()

        ' A name shorter than 2 characters, or an empty grid, brings up the welcome screen.
        ' Otherwise the properties icon is placed a quarter of the grid height below the grid top,
        ' except when fnPtr(fileChannel, 3) is 5.
        fileName(fileChannel, 0) = makeFileName(fileName(fileChannel, 0))
        If fileName(fileChannel, 0).Length < 2 Or DGV.Rows.Count = 0 Then
            emptyWindow(False)
            showFirstHelp(True)
        Else
            z = y + CInt(gridMaxHeight * 0.25)
            If fnPtr(fileChannel, 3) <> 5 Then
                setCtrl(iconFileProperties, z, 0, -24, -24, "¦¦¦", "File properties", 0)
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
        ' to the grid's right edge. A 900-pixel form gives 120 and a 1600-pixel form gives 160.
        z = Me.Width / 10
        If z < 120 Then z = 120

        i = DGV.Left + DGV.Width - z
        setCtrl(ProgressBar1, ClientSize.Height - reZoom(29), i, z, -23, "", "", -1)
        LabelProgress.Height = ProgressBar1.Height
        ProgressBar1.BackColor = SystemColors.ControlLight
        ProgressBar1.ForeColor = Color.Black

        If fnPtr(fileChannel, 3) = 5 Then
            '####   <!--WFS  and  'SFW-->  contain a comprehensive stylesheet of the pre-tags
            z = dataBlock.IndexOf("<!--WFS") + 1
            i = 0
            If z > 0 Then i = dataBlock.IndexOf("SFW-->") + 1
            ' z is the 1-based position of <!--WFS, so z + 7 is the first character after the
            ' marker. The styles are taken only when the closing marker lies more than 11
            ' characters later. With the marker at 1 and SFW--> at 30, the 22 characters starting
            ' at 8 are taken.
            If i > z + 11 Then
                catDocumentStyles = wMid(dataBlock, z + 7, i - z - 7)
            End If
            '<!--WFC    and 'CFW-->  contain  the  CSS  of the doc
            z = dataBlock.IndexOf("<!--WFC") + 1
            ' The closing CSS marker is searched from the opening marker onward. The z > 0 test on
            ' the next line stops an i left over from the styles search from being used when
            ' <!--WFC is absent.
            If z > 0 Then i = dataBlock.IndexOf("CFW-->", z - 1) + 1
            If z > 0 And i > z + 10 Then docCSS = wMid(dataBlock, z + 7, i - z - 7)

            If DGV.Visible Then
                '#####  pre-edited ali.txt files, which are there only when pretranslating a document, can be loaded here........
                For mtChannel = 0 To 19
                    ' For each active channel, the aligned file is looked up under the channel's
                    ' own mtName first and then under WF. Slot 21 of mtProperties holds the real
                    ' name while it is swapped out, and the name is restored afterwards.
                    If isMTactive(mtChannel) Then
                        str = makeAliFileName(fileName(fileChannel, 0))
                        If fileExists(str, False) Then
                            readFileIntoString(str, cacheAliMT(mtChannel), "")
                        Else
                            mtProperties(21).mtName = mtProperties(mtChannel).mtName
                            mtProperties(mtChannel).mtName = "WF"
                            str = makeAliFileName(fileName(fileChannel, 0))
                            If fileExists(str, False) Then
                                readFileIntoString(str, cacheAliMT(mtChannel), "")
                            End If
                            mtProperties(mtChannel).mtName = mtProperties(21).mtName
                        End If
                        ' Any cache longer than 10 characters marks the document as pretranslated.
                        If cacheAliMT(mtChannel).Length > 10 Then isPretranslatedCache = True
                    End If
                Next
                openGlossaryLoadIndex(-1)
                openTMloadIndex()
                ' catLastSave holds only the minute of the hour, 0 to 59.
                catLastSave = Now.Minute
                '###################################   end of pretranslating doc
                If catProgress Then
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
            If DGV.Visible Then ProgressBar1.Left = DGV.Left + DGV.Width
        End If

        addressBox.BackColor = selectedTabBackColor
        searchBox.BackColor = selectedTabBackColor
        iconBrowse.BackColor = selectedTabBackColor


        blockEvents = True

        ' The TrackBar is placed 67 pixels above the client bottom, as wide as the space left of
        ' the grid. It starts hidden behind other controls, with ptFontSize as its value.
        z = Me.ClientSize.Height - 67
        i = DGV.Left - 1
        setCtrl(TrackBar1, z, 0, i, 60, "", "", -1)
        TrackBar1.Visible = False
        TrackBar1.Value = ptFontSize
        TrackBar1.BackColor = selectedTabBackColor
        TrackBar1.SendToBack()
        ' This is the only place redrawEditor lets events through again. setBottomObjects, called
        ' next, sets blockEvents back to True when fnPtr(fileChannel, 3) is 5.
        blockEvents = False
        If DGV.Visible Then DGV.Select()
        setBottomObjects()
        setLabelProgress()

        ' If the grid ended up empty and the welcome label is not already showing, the welcome
        ' screen is brought up.
        If DGV.Rows.Count = 0 And gridLabelTestSize.Visible = False Then
            emptyWindow(False)
            showFirstHelp(True)
        End If
        tButton0.Left = 0
        tButton0.Top = 0
        tButton0.Height = 24
        tButton0.Width = 18

        Panel1.Height = 24
        needsToRefreshToolStrip = 0

        ' An open segment is restored only when savedSegment refers to this channel.
        If savedSegment = fileChannel Then popSegmentOpen()

    End Sub

    ''' <summary>
    ''' Places LabelProgress 2 pixels below the progress bar's top and 4 pixels shorter. Its tooltip
    ''' gives the segment count from fnPtr(fileChannel, 7) and catEmptyTargets. In every other case
    ''' the label is hidden.
    ''' </summary>
    Public Sub setLabelProgress()           'can be easily modified to do other than progress, but keep the same name
        Dim s As String

        If fnPtr(fileChannel, 3) = 5 And catProgress And ProgressBar1.Visible Then
            LabelProgress.Top = ProgressBar1.Top + 2
            s = fnPtr(fileChannel, 7) & " segments, " & catEmptyTargets & " are untranslated. Click for more stats."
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

    ''' <summary>
    ''' Computes the translated share of source characters and writes it into ProgressBar1 and
    ''' LabelProgress. It runs only when fnPtr(fileChannel, 3) is 5 and autoMode is 0.
    ''' </summary>
    Public Sub refreshTranslationProgress()

        Dim tpc As Integer, tpc2 As Integer

        If fnPtr(fileChannel, 3) = 5 And autoMode = 0 Then

            ' A zero in either count triggers a recount. The source count is then raised to at
            ' least the translated count, so the ratio cannot exceed 1.
            If catSourceChars = 0 Or catTranslatedChars = 0 Then
                getDocumentProgress()
                If catSourceChars < catTranslatedChars Then catSourceChars = catTranslatedChars
            End If
            If catSourceChars > 0 Then
                ' Ratios above 0.9 and below 0.999 show 99, so 950 of 1000 characters reads 99%
                ' rather than 95%, while 1000 of 1000 reads 100. The result is then clamped to the
                ' bar's range.
                tpc = (catTranslatedChars / catSourceChars) * 100
                If ((catTranslatedChars / catSourceChars) > 0.9 And (catTranslatedChars / catSourceChars) < 0.999) Then tpc = 99
                If tpc > ProgressBar1.Maximum Then tpc = ProgressBar1.Maximum
                If tpc < 0 Then tpc = 0
                ProgressBar1.Value = tpc
            Else
                tpc = 0
                ProgressBar1.Value = 0
            End If
            ProgressBar1.Visible = True
            ' The label is laid out again when it is hidden or when its top no longer matches the
            ' 2-pixel offset that setLabelProgress uses.
            If LabelProgress.Visible = False Or LabelProgress.Top <> ProgressBar1.Top + 2 Then setLabelProgress()
            LabelProgress.Text = tpc & "%"
            tpc2 = ProgressBar1.Left + CInt(ProgressBar1.Width / 2 - LabelProgress.Width / 2)
            ' Below 50 the label shows black text on the bar's back colour: centred under 20,
            ' otherwise 10 pixels from the right end. From 50 up it is white on green: 20 pixels
            ' from the left up to 90, and centred above 90.
            If tpc < 50 Then
                LabelProgress.BackColor = ProgressBar1.BackColor
                LabelProgress.ForeColor = Color.Black
                If tpc < 20 Then
                    LabelProgress.Left = tpc2
                Else
                    LabelProgress.Left = ProgressBar1.Left + ProgressBar1.Width - LabelProgress.Width - 10
                End If
            Else
                If tpc > 90 Then LabelProgress.Left = tpc2 Else LabelProgress.Left = ProgressBar1.Left + 20
                LabelProgress.BackColor = Color.Green
                LabelProgress.ForeColor = Color.White
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lays out the controls under the grid, and hides them when the grid is hidden. The status
    ''' labels are left alone while the welcome label is visible, because showFirstHelp puts its
    ''' instructions in ToolStripStatusLabel1.
    ''' </summary>
    Public Sub setBottomObjects()
        Dim tpc As Integer

        If DGV.Visible = False Then
            Button1.Visible = False
            ProgressBar1.Visible = False
            LabelProgress.Visible = False
            If gridLabelTestSize.Visible Then Exit Sub
            ToolStripStatusLabel1.Visible = False
            ToolStripStatusLabel2.Visible = False
            Exit Sub
        End If

        gridLabelTestSize.Font = gridFont

        ' Status label 1 starts 5 zoomed pixels below the grid, takes 70% of the client width and
        ' reaches down to 5 pixels above the bottom.
        If DGV.Visible Then tpc = DGV.Top + DGV.Height + reZoom(5) Else tpc = Me.ClientSize.Height - reZoom(36)
        Dim h As Integer
        h = Me.ClientSize.Height - tpc - reZoom(5)
        setCtrl(ToolStripStatusLabel1, tpc, DGV.Left, Me.ClientSize.Width * 0.7, h, "", "", -1)
        ToolStripStatusLabel1.AutoSize = False
        ToolStripStatusLabel1.TextAlign = ContentAlignment.BottomLeft
        ToolStripStatusLabel1.BackColor = selectedTabBackColor
        ToolStripStatusLabel1.ForeColor = UItextColor

        ' When fnPtr(fileChannel, 3) is 5, h becomes the right edge available to the check boxes.
        ' It is the grid's right edge, less the progress bar width when progress is shown.
        If fnPtr(fileChannel, 3) = 5 Then
            ToolStripStatusLabel2.Visible = False
            h = DGV.Left + DGV.Width
            If catProgress Then h -= ProgressBar1.Width Else ProgressBar1.Visible = False : LabelProgress.Visible = False
            tpc = Me.ClientSize.Height - reZoom(29)
            blockEvents = True
            If windowIsMaximized Then
                CheckBox1.Visible = False
                CheckBox2.Visible = False
                CheckBox3.Visible = False
            Else
                ' The boxes are laid out right to left: Glo ends at h, TM sits 5 zoomed pixels
                ' left of it, and the preview box sits 10 pixels left of TM. Each Left is set
                ' after AutoSize, so the measured width is used.
                setCtrl(CheckBox2, tpc, h, -30, -27, "Glo", "Opens/closes a floating window displaying the current segment's Terminology", -1)
                CheckBox2.AutoSize = True
                CheckBox2.Checked = catShowGlossaryCompanion
                CheckBox2.BackColor = selectedTabBackColor
                CheckBox2.Left = h - CheckBox2.Width

                setCtrl(CheckBox1, tpc, h, -30, -27, "TM", "Opens/closes a floating window displaying the current segment's TM matches", -1)
                CheckBox1.AutoSize = True
                CheckBox1.Checked = catShowTMcompanion
                CheckBox1.BackColor = selectedTabBackColor
                CheckBox1.Left = CheckBox2.Left - reZoom(5) - CheckBox1.Width

                setCtrl(CheckBox3, tpc, h, -30, -27, "  ", "WYSIWYG segment in a floating window. (Tap " & ctrlKey & " for in-segment WYSIWYG display)", -1)
                ' With osType above 0, the preview box shows the eye image that matches
                ' currentTheme. Otherwise it shows an eye character and no image.
                If osType > 0 Then
                    CheckBox3.Text = "  "
                    If currentTheme = 1 Then Me.CheckBox3.Image = My.Resources.eye_dark Else Me.CheckBox3.Image = My.Resources.eye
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
            ' Otherwise status label 2 fills the width from label 1's right edge to 22 zoomed
            ' pixels short of the client's right side.
            h = Me.ClientSize.Width - reZoom(22) - ToolStripStatusLabel1.Left - ToolStripStatusLabel1.Width
            tpc = ToolStripStatusLabel1.Left + ToolStripStatusLabel1.Width
            setCtrl(ToolStripStatusLabel2, ToolStripStatusLabel1.Top, tpc, h, ToolStripStatusLabel1.Height, "", "", -1)
        End If
        ToolStripStatusLabel2.ForeColor = UItextColor
        ToolStripStatusLabel2.BackColor = selectedTabBackColor
    End Sub

    ''' <summary>
    ''' Passing False hides the welcome label, restores its border and grid font, and runs
    ''' setBottomObjects again to put the status labels back. Passing True hides the grid and turns
    ''' gridLabelTestSize and ToolStripStatusLabel1 into a welcome screen.
    ''' </summary>
    Public Sub showFirstHelp(turnOn As Boolean)

        If turnOn = False Then
            gridLabelTestSize.Visible = False
            gridLabelTestSize.BorderStyle = BorderStyle.FixedSingle
            gridLabelTestSize.Font = gridFont
            gridLabelTestSize.Image = Nothing
            setBottomObjects()
            Exit Sub
        End If

        Dim s As String = ""
        DGV.Visible = False
        ProgressBar1.Visible = False
        LabelProgress.Visible = False

        Dim i As Integer
        ' The heading is placed 280 zoomed pixels left of the centre and 180 above it. It is never
        ' higher than 20 pixels under the address box, and never left of 60.
        Dim leftPos As Integer = CInt(Me.ClientSize.Width / 2) - reZoom(280)
        i = CInt(Me.ClientSize.Height / 2) - reZoom(180)
        Dim j As Integer = addressBox.Top + addressBox.Height + reZoom(20)
        If i < j Then i = j
        If leftPos < 60 Then leftPos = 60
        setCtrl(gridLabelTestSize, i, leftPos - 4, 240, -40, "Welcome  to  Solnorix +Tools  0.9.7.4!" & w1310, "", -1)

        ' The heading size is 1.32 times the grid font size, rounded to an integer, and results
        ' under 10 get 2 more. A size-7 font gives 9 and then 11.
        i = gridFontSize * 1.32
        If i < 10 Then i += 2
        gridLabelTestSize.Font = New Drawing.Font(gridFontName, i, FontStyle.Bold)
        If currentTheme = 1 Then
            gridLabelTestSize.ForeColor = Color.LightBlue
        Else
            gridLabelTestSize.ForeColor = Color.DarkBlue
        End If
        gridLabelTestSize.BorderStyle = BorderStyle.None
        gridLabelTestSize.TextAlign = ContentAlignment.BottomLeft

        gridLabelTestSize.AllowDrop = True
        ' AutoSize with a 1200 by 100 maximum lets the label grow to fit its text while keeping it
        ' within that box.
        gridLabelTestSize.MaximumSize = New Size(1200, 100)
        gridLabelTestSize.AutoSize = True

        ' The instructions go 24 pixels below the heading's bottom, which is read after AutoSize
        ' has set the heading's final height.
        i = gridLabelTestSize.Top + gridLabelTestSize.Height + 24
        ToolStripStatusLabel1.AllowDrop = True
        ToolStripStatusLabel1.AutoSize = True
        s &= "Drag-drop here, or browse to open, a supported file,         (i)"
        s &= w1310 & "or enter a  WFS HTTP  connection in the address bar,"
        s &= w1310 & "or click here to align  two documents to create a TM."

        setCtrl(ToolStripStatusLabel1, i, leftPos, 340, 80, s, "", -1)
        ToolStripStatusLabel1.AutoSize = True
        ' The instruction font is 1.2 times the UI font size, with the same plus-2 rule for
        ' results under 10.
        j = uiFont.Size * (1.2)
        If j < 10 Then j += 2
        ToolStripStatusLabel1.Font = New Drawing.Font(uiFont.Name, j, FontStyle.Regular)

        ' Both labels take the form's back colour, so they blend into the empty window.
        gridLabelTestSize.BackColor = Me.BackColor
        ToolStripStatusLabel1.BackColor = Me.BackColor
        searchBox.Visible = False
    End Sub
End Class
