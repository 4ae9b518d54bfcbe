' Sets up the main form for the file open on the current channel (fileChannel) and moves data
' through shared form state indexed by that channel. The format code fnPtr(fileChannel, 3) selects
' the layout everywhere: 1 WFC TM, 2 WFC Glo, 3 TMX, 4 TBX, 5 XLF, 6 WFS TM, 7 WFS Glo. A saved
' filter file can replace dataBlock with its filtered lines before the grid is built. tuFields is
' shared: grabFileDetails reads a unit's fields from it, and createColumns overwrites it with the
' column layout, so details have to be read before the columns are built. The line and tag
' scanners work on dataBlock with 1-based positions.
Imports System.Text

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region "Defines"

#End Region
#Region "Declarations"

#End Region
#Region "Initialization"

    ''' <summary>
    ''' Shows the start-up screen (turnOn True) or removes it (False). The screen is built from
    ''' gridLabelTestSize and ToolStripStatusLabel1. The False branch restores the label's border,
    ''' grid font and image, which the True branch changes, then calls setBottomObjects to lay out
    ''' the bottom controls again.
    ''' </summary>
    Public Sub showFirstHelp(ByVal turnOn As Boolean)
        Dim cInst As String
        If Not turnOn Then
            gridLabelTestSize.Visible = False
            gridLabelTestSize.BorderStyle = Windows.Forms.BorderStyle.FixedSingle
            gridLabelTestSize.Font = gridFont
            gridLabelTestSize.Image = Nothing
            setBottomObjects()
            Exit Sub
        End If

        cInst = ""
        ResultsGrid.Visible = False
        ProgressBar1.Visible = False
        LabelProgress.Visible = False
        ' Centres the block on the client area, moved left by reZoom(280) and up by reZoom(180).
        ' The top is kept at least reZoom(20) below the address box and the left at least 60
        ' pixels, so on a small window the text starts under the address bar and not off-screen.
        Dim coordLeft As Integer = CInt(ClientSize.Width / 2) - reZoom(280)
        Dim coordTop As Integer = CInt(ClientSize.Height / 2) - reZoom(180)
        Dim coordTopLb As Integer = addressBox.Top + addressBox.Height + reZoom(20)
        If coordTop < coordTopLb Then coordTop = coordTopLb
        If coordLeft < 60 Then coordLeft = 60
        setCtrl(gridLabelTestSize, coordTop, coordLeft - 4, 240, -40, "Welcome  to  Solnorix +Tools  0.9.7.5!" & w1310, "", -1)
        ' Assigning to an Integer rounds the product. A gridFontSize of 9 gives 11.88, so 12; a
        ' size of 7 gives 9.24, so 9, which the next line raises to 11.
        Dim ctrlFontSize As Integer = gridFontSize * 1.32
        If ctrlFontSize < 10 Then ctrlFontSize += 2
        gridLabelTestSize.Font = New System.Drawing.Font(gridFontName, ctrlFontSize, FontStyle.Bold)
        If currentTheme = 1 Then
            gridLabelTestSize.ForeColor = Color.LightBlue
        Else
            gridLabelTestSize.ForeColor = Color.DarkBlue
        End If
        gridLabelTestSize.BorderStyle = Windows.Forms.BorderStyle.None
        gridLabelTestSize.TextAlign = Drawing.ContentAlignment.BottomLeft
        gridLabelTestSize.AllowDrop = True
        gridLabelTestSize.MaximumSize = New Size(1200, 100)
        gridLabelTestSize.AutoSize = True
        ' The instruction label goes 24 pixels below the welcome label's bottom edge, which is
        ' read after AutoSize has sized that label to its text (at most 1200 by 100).
        coordTop = gridLabelTestSize.Top + gridLabelTestSize.Height + 24
        ToolStripStatusLabel1.AllowDrop = True
        ToolStripStatusLabel1.AutoSize = True
        cInst += "Drag-drop here, or browse to open, a supported file,         (i)"
        cInst += w1310 & "or enter a  WFS HTTP  connection in the address bar,"
        cInst += w1310 & "or click here to align  two documents to create a TM."
        setCtrl(ToolStripStatusLabel1, coordTop, coordLeft, 340, 80, cInst, "", -1)
        ToolStripStatusLabel1.AutoSize = True
        ctrlFontSize = uiFont.Size * 1.2
        If ctrlFontSize < 10 Then ctrlFontSize += 2
        ToolStripStatusLabel1.Font = New System.Drawing.Font(uiFont.Name, ctrlFontSize, FontStyle.Regular)
        ' Both labels take the form's back colour so they blend into the themed background.
        gridLabelTestSize.BackColor = BackColor
        ToolStripStatusLabel1.BackColor = BackColor
        searchBox.Visible = False
    End Sub

    ''' <summary>
    ''' Returns 0 when there is no usable filter file for the current file, or it was just removed.
    ''' Returns 1 when a valid filter file exists but FilterIsApplied(fileChannel) is not 1. Returns
    ''' 2 when the filtered lines are loaded into dataBlock and the filter is marked applied. A file
    ''' name shorter than two characters counts as no file.
    ''' </summary>
    Public Function isFilteredFile(Optional ByVal deleteIt As Boolean = False) As Integer
        Dim tmpPtr As Integer
        Dim expectedChars As Long = 0

        If fileName(fileChannel, 0).Length < 2 Then Return 0
        explainFilter()

        Dim theHead As String
        Dim theFltName As String = makeFltFileName(fileName(fileChannel, 0))
        ' The deletion path calls fileExists with True on the filter file name, clears the filter
        ' buffers and the applied flag, and returns 0.
        If deleteIt Then
            MachineTranslation.fileExists(theFltName, True)
            resetsingleBlock()
            FilterIsApplied(fileChannel) = 0
            singleBlock = ""
            singleBlockPtr = ""
            Return 0
        End If

        If Not MachineTranslation.fileExists(theFltName, False) Then
            resetsingleBlock()
            ' The pointer list of another tab's filter does not select lines of this file.
            singleBlockPtr = ""
            Return 0
        End If

        ' The binary file is closed before the filter file is read into singleBlock and is
        ' reopened afterwards with openBinaryFile(False).
        MachineTranslation.closeBinaryFile()
        MachineTranslation.readFileIntoString(theFltName, singleBlock, "")

        ' The filter file holds the filtered lines, then the 12-character end marker, then the
        ' pointer list, and tmpPtr is the marker's 1-based position. Example: a marker at index
        ' 100 gives tmpPtr 101, so the list starts at position 113 and the lines are positions 1
        ' to 100.
        tmpPtr = singleBlock.IndexOf("§END!OF!FLT§") + 1
        If tmpPtr > 0 Then
            singleBlockPtr = wMid(singleBlock, tmpPtr + 12, -1)
            ' A list without three w02 in a row gets four w02 added in front, the same lead-in the
            ' rebuilt list below uses.
            If singleBlockPtr.IndexOf(w02 & w02 & w02) + 1 = 0 Then
                singleBlockPtr = w02 & w02 & w02 & w02 & singleBlockPtr
            End If
            singleBlock = wMid(singleBlock, 1, tmpPtr - 1)
        Else
            singleBlockPtr = ""
        End If
        ' A local filter's list is read again from its lines' markers (w03, then w04 selected or
        ' w05 not, and the two pointer characters), as its rows show them: the filter file written
        ' back from its lines alone (header update, deleted line) has lost it or an older selection.
        If fileName(fileChannel, 0).IndexOf("://") = -1 Then singleBlockPtr = w02 & w02 & w02 & w02 & String.Concat(RegularExpressions.Regex.Matches(singleBlock, w03 & "([" & w04 & w05 & "]..)").Cast(Of RegularExpressions.Match).Select(Function(m) m.Groups(1).Value))
        strBuildFilter = New StringBuilder(singleBlockPtr)

        MachineTranslation.openBinaryFile(False)
        ' Only the first 200 characters are searched for the FileCharacters= and Filter= entries,
        ' each ended by ";".
        theHead = wMid(singleBlock, 1, 200)
        Dim prevEntry As String = MachineTranslation.findIniParam(theHead, "FileCharacters=", ";")
        If prevEntry.Length > 0 Then expectedChars = wVal(prevEntry, False)

        prevEntry = MachineTranslation.findIniParam(theHead, "Filter=", ";")
        If fileName(fileChannel, 0).IndexOf("://") = -1 Then
            ' For a local file the recorded character count must be within one of savedEOF, or the
            ' filter is treated as stale. With savedEOF 5000, counts from 4999 to 5001 pass and
            ' 5003 fails. Files opened through an address always pass, with expectedChars 1.
            If expectedChars < savedEOF - 1 Or expectedChars > savedEOF + 1 Then expectedChars = 0
        Else
            expectedChars = 1
        End If

        ' A Filter= entry shorter than 10 characters, or a failed size check, drops the filter.
        ' fileExists is called with True only when the header is longer than 10 characters.
        If prevEntry.Length < 10 Or expectedChars = 0 Then
            If theHead.Length > 10 Then MachineTranslation.fileExists(theFltName, True)
            resetsingleBlock()
            singleBlock = ""
            singleBlockPtr = ""
            Return 0
        End If

        ' A valid filter that is not marked applied stays on disk, but its buffers are cleared and
        ' 1 is returned so the caller can see that it exists.
        If FilterIsApplied(fileChannel) <> 1 Then
            resetsingleBlock()
            singleBlock = ""
            singleBlockPtr = ""
            Return 1
        End If

        ' From here the filtered lines replace dataBlock, and the file length in characters
        ' follows them.
        dataBlock = singleBlock
        flObject(fileChannel).bFileLenChars = dataBlock.Length
        tmpPtr = prevEntry.IndexOf("(")
        ' tmpPtr is the 0-based index of "(", so tmpPtr + 2 is the 1-based position just after it,
        ' and up to 12 characters from there give the line count. Example: in "Concordance  (42
        ' lines)" the "(" is at index 13, so reading starts at position 15 with "42 lines)".
        If tmpPtr > -1 Then linesInsingleBlock = wIntVal(wMid(prevEntry, tmpPtr + 2, 12))
        ' findFilter(fileChannel, 3) keeps the whole entry. findFilter(fileChannel, 2) gets it
        ' after truncateStr cuts it at a double space and at "(", then trimmed.
        findFilter(fileChannel, 3) = prevEntry
        MachineTranslation.truncateStr(prevEntry, "  ", 0, 0)
        MachineTranslation.truncateStr(prevEntry, "(", 0, 0)
        findFilter(fileChannel, 2) = prevEntry.Trim(allWhite)
        typeOfFilter(fileChannel) = 1
        prevEntry = prevEntry.ToLower
        ' The type comes from words in the lower-cased name, and a later match overrides an
        ' earlier one; it stays 1 when none match.
        If prevEntry.IndexOf("oncordance") > -1 Then typeOfFilter(fileChannel) = 2
        If prevEntry.IndexOf("edundant") > -1 Then typeOfFilter(fileChannel) = 3
        If prevEntry.IndexOf("uspicious") > -1 Then typeOfFilter(fileChannel) = 7

        FilterIsApplied(fileChannel) = 1
        Return 2
    End Function

    ''' <summary>
    ''' Fills in the per-format details for the current channel: the type label, the tag patterns in
    ''' nCol, the block size and the source and target languages, and ends by loading the language
    ''' model. A channel with bStatus 0 only clears startEntryTag.
    ''' </summary>
    Public Sub grabFileDetails()
        Dim fld As Integer
        Dim kk As Integer

        If flObject(fileChannel).bStatus = 0 Then
            startEntryTag = ""
            Exit Sub
        End If

        ' Files opened through an address ("://") skip all format setup; their TXT header (in the
        ' first block, read by guessFileType) gives their languages, as a local TM's does.
        If fileName(fileChannel, 0).IndexOf("://") > -1 Then getTXTheaderDetails() : GoTo readXtras

        ' tuFields is widened to 11 entries when it has fewer than four, so the reads of
        ' tuFields(0) and tuFields(1) below stay in range.
        If tuFields.Length < 4 Then ReDim tuFields(10)

        Select Case fnPtr(fileChannel, 3)
            Case 1, 2
                getTXTheaderDetails()

            Case 3, 4
                If flObject(fileChannel).bStatus = 0 Then GoTo readXtras
                If languageReset Or flObject(fileChannel).bSourceLang.Length < 1 Or flObject(fileChannel).bTargetLang.Length < 1 Then
                    ' busformReturn is set to 1 before getLanguages runs. A value of 2 afterwards
                    ' clears the file name and leaves without any format setup.
                    busformReturn = 1
                    getLanguages()
                    If busformReturn = 2 Then
                        fileName(fileChannel, 0) = ""
                        Exit Sub
                    End If
                End If
                ' A TMX unit gives the date (0) and the user (1); a TBX entry gives terms there (0 source, 1
                ' target), and no date or user.
                If fnPtr(fileChannel, 3) = 3 Then fileDetails(2) = tuFields(0) Else fileDetails(2) = ""

                ' The user comes from the TMX unit when it is not blank. Otherwise, and always for
                ' TBX, it falls back to fileUserInitials.
                If fnPtr(fileChannel, 3) = 3 AndAlso tuFields(1).Trim.Length > 0 Then
                    fileName(fileChannel, 5) = tuFields(1)
                Else
                    fileName(fileChannel, 5) = fileUserInitials
                End If
        End Select

        initAbbreviationsStopwords()
        Select Case fnPtr(fileChannel, 3)
            Case 1
                fileDetails(0) = "WFC TM"
            Case 2
                fileDetails(0) = "WFC Glo"
            Case 3
                fileDetails(0) = "TMX TM"
            Case 4
                fileDetails(0) = "TBX Glo"
            Case 5
                fileDetails(0) = "XLF DOC"
            Case 6
                fileDetails(0) = "WFS TM"
            Case 7
                fileDetails(0) = "WFS Glo"
        End Select

        ' The WFC formats (1 and 2) use no tag patterns, so their first seven nCol entries are
        ' emptied.
        If fnPtr(fileChannel, 3) = 1 Or fnPtr(fileChannel, 3) = 2 Then
            For fld = 0 To 6
                nCol(fileChannel, fld) = ""
            Next fld
        End If

        If fnPtr(fileChannel, 3) = 1 Then
            fileBlockSize = 180000
        End If

        If fnPtr(fileChannel, 3) = 2 Then
            fileBlockSize = 180000
        End If

        ' For TBX, both term columns match on "<term" and share the closing "</term>" in slot 21.
        ' Slots 2 to 5 match the descrip types chosen in descSel, and an empty choice leaves its
        ' slot empty.
        If fnPtr(fileChannel, 3) = 4 Then
            nCol(fileChannel, 0) = "<term"
            nCol(fileChannel, 1) = "<term"
            nCol(fileChannel, 21) = "</term>"
            For kk = 0 To 3
                If descSel(kk).Length > 0 Then
                    nCol(fileChannel, 2 + kk) = "<descrip type=" & w34 & descSel(kk) & w34
                Else
                    nCol(fileChannel, 2 + kk) = ""
                End If
            Next kk

            ' Slots the format does not use are filled with "z*!", and the TMX and XLF branches
            ' below use the same filler.
            For fld = 6 To 20
                nCol(fileChannel, fld) = "z*!"
            Next fld

            fileBlockSize = 180000
        End If


        ' For TMX, slots 0 to 2 match unit attributes and slots 4 and 6 match "<seg". Slots 3 and
        ' 5 match the language attributes, and slots 7 to 10 match the prop types chosen in
        ' propSel. Slots 3 and 5 take the languages as they stand now, before the "xx" handling
        ' below.
        If fnPtr(fileChannel, 3) = 3 Then
            nCol(fileChannel, 0) = "creationdate="
            nCol(fileChannel, 1) = "creationid="
            nCol(fileChannel, 2) = "usagecount="
            nCol(fileChannel, 3) = "lang=" & w34 & flObject(fileChannel).bSourceLang & w34
            nCol(fileChannel, 4) = "<seg"
            nCol(fileChannel, 5) = "lang=" & w34 & flObject(fileChannel).bTargetLang & w34
            nCol(fileChannel, 6) = "<seg"
            For kk = 0 To 3
                If propSel(kk).Length > 0 Then
                    nCol(fileChannel, 7 + kk) = "<prop type=" & w34 & propSel(kk) & w34
                Else
                    nCol(fileChannel, 7 + kk) = ""
                End If
            Next kk

            For fld = 11 To 20
                nCol(fileChannel, fld) = "z*!"
            Next fld

            fileBlockSize = 180000
        End If

        ' XLF gets a block size of 20000000 characters, against 180000 for formats 1 to 4; formats
        ' 6 and 7 keep the current fileBlockSize.
        If fnPtr(fileChannel, 3) = 5 Then
            nCol(fileChannel, 0) = "z*!"
            nCol(fileChannel, 1) = "<source"
            nCol(fileChannel, 2) = "<target"
            nCol(fileChannel, 21) = ""

            For fld = 3 To 20
                nCol(fileChannel, fld) = "z*!"
            Next fld
            fileBlockSize = 20000000
        End If

        ' A language starting with "xx" counts as missing. If getLanguages still leaves one empty,
        ' it is set back to "xx", so neither language is empty when getLanguageModel runs.
        If flObject(fileChannel).bSourceLang.IndexOf("xx") = 0 Then flObject(fileChannel).bSourceLang = ""
        If flObject(fileChannel).bTargetLang.IndexOf("xx") = 0 Then flObject(fileChannel).bTargetLang = ""
        If flObject(fileChannel).bSourceLang.Length < 1 Or flObject(fileChannel).bTargetLang.Length < 1 Then
            getLanguages()
            If flObject(fileChannel).bSourceLang.Length < 1 Then flObject(fileChannel).bSourceLang = "xx"
            If flObject(fileChannel).bTargetLang.Length < 1 Then flObject(fileChannel).bTargetLang = "xx"
        End If
        MachineTranslation.getLanguageModel()
        languageReset = False

' Files opened through an address jump here right after their TXT header is read, so they skip the
' column, block size and language steps above.
readXtras:
    End Sub

    ''' <summary>
    ''' Builds the grid columns for the current channel from a layout string, sgName, split into
    ''' tuFields as triples of "header,width fraction,index". Widths come from saved pixel widths in
    ''' xCol where those are in range, or else from the fractions. They are then scaled so together
    ''' they fill the grid. blockEvents stays True while the grid changes.
    ''' </summary>
    Public Sub createColumns()
        Dim sgName As String = ""
        Dim capture As String = ""
        Dim colCount As Integer
        Dim colIdx As Integer
        Dim itemWidth As Integer
        Dim translWidth As Single
        Dim ctrlIdx As Integer
        Dim i As Integer
        Dim maxEl As Integer = 0
        ' The saved-widths test looks at xCol of channels 0 and 1, not fileChannel. When all three
        ' values are 0, every width is taken from the fractions.
        Dim xcolEmpty As Boolean = (xCol(0, 0) = 0) And (xCol(1, 0) = 0) And (xCol(1, 1) = 0)

        blockEvents = True
        ' With fewer than two rows, column 0 gets a fixed width and no sorting, and grid-wide
        ' auto-sizing is turned off. With no columns there is nothing to lay out, so blockEvents
        ' is released before leaving.
        If dgvRowCount < 2 Then
            If ResultsGrid.Columns.Count <= 0 Then
                blockEvents = False
                Exit Sub
            End If
            ResultsGrid.Columns(0).AutoSizeMode = Windows.Forms.DataGridViewAutoSizeColumnMode.None
            ResultsGrid.Columns(0).SortMode = Windows.Forms.DataGridViewColumnSortMode.NotSortable
            ResultsGrid.AutoSizeColumnsMode = Windows.Forms.DataGridViewAutoSizeColumnsMode.None
        End If

        ' Sets the default column count and source and target indexes from fnPtr(fileChannel, 6).
        ' Formats 2 and 7 keep these, since their branch below sets only sgName.
        If fnPtr(fileChannel, 6) = 1 Then
            dgvColumnCount(fileChannel) = 7
            gridSourceIdx = 0
            gridTargetIdx = 1
        Else
            dgvColumnCount(fileChannel) = 5
            gridSourceIdx = 4
            gridTargetIdx = 6
        End If
        sgName = ""
        ResultsGrid.DefaultCellStyle.Font = gridFont
        If dgvRowCount > 0 Then
            ResultsGrid.DefaultCellStyle.Font = gridFont
        End If

        i = 0
        ' XLF ignores saved widths. With catShowNumbers the number column gets 0.039 of the width.
        ' Otherwise it gets 0.001, which the four-character cut below turns into "0.00", so the
        ' column ends at the 10-pixel minimum.
        If fnPtr(fileChannel, 3) = 5 Then
            xcolEmpty = True
            If catShowNumbers Then
                sgName = "#,0.039,0,Source segment,0.477,1,Target segment,0.477,2,,,,,,,,,,,,"
                dgvColumnCount(fileChannel) = 3
                gridSourceIdx = 1
                gridTargetIdx = 2
                i = 1
            Else
                sgName = "#,0.001,0,Source segment,0.49,0,Target segment,0.49,1,,,,,,,,,,,,"
                dgvColumnCount(fileChannel) = 3
                gridSourceIdx = 1
                gridTargetIdx = 2
            End If

        End If

        ' TMX gets seven fixed columns plus one 0.03 column for each chosen prop; with two props
        ' set, dgvColumnCount is 9.
        If fnPtr(fileChannel, 3) = 3 Then
            sgName = "Date,0.08,0,User,0.03,1,Cnt,0.02,2,SL,0.05,3,Source,0.18,4,TL,0.05,5,Target,0.18,6,"
            colCount = 0
            For i = 0 To 3
                If propSel(i).Length > 0 Then
                    sgName += propSel(i) & ",0.03," & CStr(i + 7) & ","
                    colCount += 1
                End If
            Next i
            sgName += ",,,,,,,"
            dgvColumnCount(fileChannel) = 7 + colCount
        End If

        If fnPtr(fileChannel, 3) = 4 Then
            sgName = "Source term,0.28,0,Target term,0.28,1,"
            colCount = 0
            For i = 0 To 3
                If descSel(i).Length > 0 Then
                    sgName += descSel(i) & ",0.1," & CStr(i + 2) & ","
                    colCount += 1
                End If
            Next i
            ' With no descrip column, or just one, the two term columns widen from 0.28 to 0.32.
            If colCount = 0 Then sgName = wReplace(sgName, "0.28", "0.32", 0, 0, 0)
            If colCount = 1 Then sgName = wReplace(sgName, "0.28", "0.32", 0, 0, 0)
            sgName += ",,,,,,,"
            dgvColumnCount(fileChannel) = 2 + colCount
        End If

        If fnPtr(fileChannel, 3) = 1 Or fnPtr(fileChannel, 3) = 6 Then
            sgName = "Date,0.1,0,User,0.03,1,Cnt,0.02,2,SL,0.05,3,Source,0.23,4,TL,0.05,5,Target,0.23,6,A2,0.03,7,A3,0.03,8,A4,0.03,9,A5,0.03,10,,,,,"
            dgvColumnCount(fileChannel) = 11
        End If

        If fnPtr(fileChannel, 3) = 2 Or fnPtr(fileChannel, 3) = 7 Then
            sgName = "Source term,0.32,0,Target term,0.32,1,Note,0.2,2,F1,0.05,3,F2,0.05,4,F3,0.05,5,,,,,,,"
        End If

        ' With no known format and a non-trivial data block, five generic columns are used. The
        ' source and target indexes come from the tab-split first line, searched for w10 from
        ' index 3, and the last field containing "source" or "target" wins. Example:
        ' "id<tab>source<tab>target" gives source 1 and target 2.
        If sgName.Length < 2 And dataBlock.Length > 10 Then
            sgName = "Col1,0.20,0,Col2,0.20,1,Col3,0.19,2,Col4,0.19,3,Col5,0.19,4,,,,,,,"
            i = dataBlock.IndexOf(w10, 3) + 1
            gridSourceIdx = 0
            gridTargetIdx = 1
            If i > 0 Then
                capture = wMid(dataBlock, 1, i)
                MachineTranslation.trimWhiteSpaces(capture, "", 0)
                zg = capture.ToLower.Split(cTab)
                maxEl = zg.Length - 1
                For ctrlIdx = 0 To maxEl
                    If zg(ctrlIdx).IndexOf("source") > -1 Then gridSourceIdx = ctrlIdx
                    If zg(ctrlIdx).IndexOf("target") > -1 Then gridTargetIdx = ctrlIdx
                Next ctrlIdx
            End If
            ' If neither name was found, both indexes are still 0, so 0 and 1 are used.
            If gridSourceIdx = 0 And gridTargetIdx = 0 Then
                gridSourceIdx = 0
                gridTargetIdx = 1
            End If
            If dgvColumnCount(fileChannel) = 2 And gridSourceIdx = 0 Then
                sgName = "Source,0.49,0,Target,0.49,,,,,,,,,,,,"
                gridTargetIdx = 1
            End If
        End If
        tuFields = sgName.Split(","c)
        For ctrlIdx = 0 To ResultsGrid.Columns.Count - 1
            ' fnPtr(fileChannel, 4) = 1 shows only the source and target columns. Any other value
            ' makes every column visible before the extra ones are hidden below.
            If fnPtr(fileChannel, 4) = 1 Then
                ResultsGrid.Columns(ctrlIdx).Visible = ctrlIdx = gridSourceIdx Or ctrlIdx = gridTargetIdx
            Else
                If ResultsGrid.Columns(ctrlIdx).Visible = False Then ResultsGrid.Columns(ctrlIdx).Visible = True
            End If
        Next ctrlIdx

        If fnPtr(fileChannel, 3) = 5 And catShowNumbers Then
            ResultsGrid.Columns(0).Visible = True
            If fnPtr(fileChannel, 7) = 0 Then getDocumentProgress()
            ' Once fnPtr(fileChannel, 7) is above 99, the number column's fraction becomes 0.037.
            If fnPtr(fileChannel, 7) > 99 Then tuFields(1) = "0.037"
        End If

        For ctrlIdx = dgvColumnCount(fileChannel) To ResultsGrid.Columns.Count - 1
            If ResultsGrid.Columns(ctrlIdx).Visible = True Then ResultsGrid.Columns(ctrlIdx).Visible = False
        Next ctrlIdx

        ' Saved two-column widths outside 10 to 1800 are reset to half the grid width; a grid 1002
        ' pixels wide gives 500 each.
        If xCol(fileChannel, 20) < 10 Or xCol(fileChannel, 20) > 1800 Then xCol(fileChannel, 20) = CInt((ResultsGrid.Width - 2) / 2)
        If xCol(fileChannel, 21) < 10 Or xCol(fileChannel, 21) > 1800 Then xCol(fileChannel, 21) = CInt((ResultsGrid.Width - 2) / 2)
        If fnPtr(fileChannel, 4) = 1 And fnPtr(fileChannel, 3) <> 5 Then
            ResultsGrid.Columns(gridSourceIdx).HeaderText = "Source"
            ResultsGrid.Columns(gridTargetIdx).HeaderText = "Target"
            ResultsGrid.Columns(gridSourceIdx).Width = xCol(fileChannel, 20)
            ResultsGrid.Columns(gridTargetIdx).Width = xCol(fileChannel, 21)
        End If

        'normalize
        translWidth = 0
        colIdx = 0
        ' The first pass adds up the width each column would get. A saved xCol value from 2 to 999
        ' is used as it is; otherwise the width is the grid width times the fraction cut to four
        ' characters, so "0.477" becomes "0.47". The loop runs while i is at most dgvColumnCount *
        ' 3, so it covers dgvColumnCount + 1 triples.
        For i = 0 To tuFields.Length - 2 Step 3
            If i > dgvColumnCount(fileChannel) * 3 Then Exit For
            tuFields(i + 1) = wMid(tuFields(i + 1), 1, 4)
            If xcolEmpty = False And xCol(fileChannel, colIdx) > 1 And xCol(fileChannel, colIdx) < 1000 Then
                translWidth += xCol(fileChannel, colIdx)
            Else
                translWidth += CInt(ResultsGrid.Width * wVal(tuFields(i + 1), False))
            End If
            colIdx += 1
        Next i
        ' The scale is the grid width divided by that sum, and it falls back to 1 outside 0.25 to
        ' 4. Example: terms adding to 970 on a grid 1000 wide give a scale of about 1.03, so a
        ' 0.47 column gets about 485 pixels.
        If translWidth > 0 Then translWidth = ResultsGrid.Width / translWidth
        If translWidth < 0.25 Or translWidth > 4 Then translWidth = 1

        colIdx = 0
        For i = 0 To tuFields.Length - 2 Step 3
            If i > dgvColumnCount(fileChannel) * 3 Then Exit For

            ResultsGrid.Columns(colIdx).HeaderText = tuFields(i)
            ' Widths are applied only in the full view or for XLF. Widths computed from fractions
            ' are stored back in xCol, and no column goes under 10 pixels.
            If fnPtr(fileChannel, 4) = 0 Or fnPtr(fileChannel, 3) = 5 Then
                If xcolEmpty = False And xCol(fileChannel, colIdx) > 1 And xCol(fileChannel, colIdx) < 1000 Then
                    itemWidth = xCol(fileChannel, colIdx) * translWidth
                    If itemWidth < 10 Then itemWidth = 10
                    ResultsGrid.Columns(colIdx).Width = itemWidth
                Else
                    xCol(fileChannel, colIdx) = ResultsGrid.Width * wVal(tuFields(i + 1), False) * translWidth
                    If xCol(fileChannel, colIdx) < 10 Then xCol(fileChannel, colIdx) = 10
                    ResultsGrid.Columns(colIdx).Width = xCol(fileChannel, colIdx)
                End If
            End If

            colIdx += 1
            ' Stops once past the grid's last column or past dgvColumnCount + 1.
            If colIdx > ResultsGrid.Columns.Count - 1 Or colIdx > dgvColumnCount(fileChannel) + 1 Then
                Exit For
            End If
        Next

        ResultsGrid.EnableHeadersVisualStyles = False
        ' Text wraps in the two-column view only.
        If fnPtr(fileChannel, 4) = 1 Then
            ResultsGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
        Else
            ResultsGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False
        End If

        blockEvents = False
    End Sub


    ''' <summary>
    ''' Finds where the line starting at 1-based fromPos in dataBlock ends. fndPos gets the 1-based
    ''' position of the first w10, or of an earlier w13. lenOfEOF is 2 when w13 comes right before
    ''' w10, and 1 otherwise. fndPos is 0 when neither character occurs.
    ''' </summary>
    Public Sub getEOLAfterEndOfTU(ByVal theStr As String, ByVal fromPos As Integer, ByRef fndPos As Integer, ByRef lenOfEOF As Integer)
        Dim tmpPos As Integer

        fndPos = dataBlock.IndexOf(w10, fromPos - 1) + 1
        lenOfEOF = 1

        tmpPos = dataBlock.IndexOf(w13, fromPos - 1) + 1
        ' Example: for "ab" & w13 & w10 & "cd" from position 1, w10 is found at 4 and w13 at 3, so
        ' fndPos becomes 3 and lenOfEOF 2.
        If (tmpPos > 0 And tmpPos < fndPos And fndPos > 0) Or fndPos = 0 Then
            If tmpPos = fndPos - 1 Then
                lenOfEOF = 2
            Else
                lenOfEOF = 1
            End If
            fndPos = tmpPos
        End If

        ' When fnPtr(fileChannel, 5) is not 0, a start tag found by posStartTag before that line
        ' end, or with no line end at all, sets fndPos to one before the tag. lenOfEOF keeps its
        ' value in that case.
        If fnPtr(fileChannel, 5) <> 0 Then
            tmpPos = posStartTag(dataBlock, fromPos)
            If (tmpPos > 0 And tmpPos < fndPos And fndPos > 0) Or fndPos = 0 Then
                fndPos = tmpPos - 1
            End If
        End If

    End Sub


    ''' <summary>
    ''' Returns the markup in theText from the first "&lt;" to the last "&gt;", trimmed, with
    ''' doubled w1310, doubled spaces and doubled w09 replaced, and wrapped in w1310 on both sides.
    ''' Returns "" when the text holds an XML declaration or endEntryTag, an opening entry tag found
    ''' by instrTag, or no such run.
    ''' </summary>
    Public Function getXmlElements(ByVal theText As String) As String
        Dim indStart As Integer = 1
        Dim indStop As Integer
        Dim uuw As String = ""

        If theText.IndexOf("?xml version=") > -1 Or theText.IndexOf(endEntryTag) > -1 Then Return ""

        If theText.IndexOf(startEntryTag) > -1 Then
            ' Если имеется в наличии открывающий тэг, то это не конец блока, а начало.
            If instrTag(1, theText, startEntryTag, 1, False) > 0 Then Return ""
        End If

        ' Отбросим технические символы в начале строки, если таковые имеются.
        While (CStr(">" & listOfWhiteSpaces).IndexOf(wMid(theText, indStart, 1)) > -1 And indStart < theText.Length)
            indStart += 1
        End While

        theText = wMid(theText, indStart, -1)
        ' indStart and indStop are 1-based positions, and 0 means the character was not found.
        indStart = theText.IndexOf("<") + 1
        indStop = theText.LastIndexOf(">") + 1
        If indStart = 0 Or indStop = 0 Or indStop < indStart Then
            Return ""
        End If

        uuw = wMid(theText, indStart, indStop - indStart + 1)
        uuw = uuw.Trim(allWhite)
        If uuw.IndexOf(w1310 & w1310) > -1 Then uuw = wReplace(uuw, w1310 & w1310, w1310, 0, 0, 0)
        If uuw.IndexOf("  ") > -1 Then uuw = wReplace(uuw, "  ", " ", 0, 0, 0)
        If uuw.IndexOf(w09 & w09) > -1 Then uuw = wReplace(uuw, w09 & w09, w09, 0, 0, 0)
        Return w1310 & uuw & w1310
    End Function




#End Region
#Region "Fold 5"

#End Region
#Region "Nothing"

#End Region
End Class
