' Handles per-channel file loading for the form. isFilteredFile restores a saved filter file into
' singleBlock, dataBlock and the filter arrays. grabFileDetails fills the per-format tag markers
' in nCol, the block size and the languages. createColumns lays out the DataGridView from a
' comma-separated title/width/index list, and that list overwrites tuFields. setStartEndOfEntry
' and getEOLAfterEndOfTU scan dataBlock for entry bounds. All of them work on arrays indexed by
' fileChannel, with fnPtr(fileChannel, 3) as the format code that chooses each branch.
Imports System.Text

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' Returns 0 when there is no usable filter: no file name, deleteIt set, no filter file, or a
    ''' stale or short filter. Returns 2 when FilterIsApplied was already 1 and the stored block is
    ''' restored. Returns 1 when the filter file is valid but not flagged as applied, in which case
    ''' its state is cleared.
    ''' </summary>
    Function isFilteredFile(Optional ByVal deleteIt As Boolean = False) As Integer
        ' A file name shorter than 2 characters counts as no open file.
        If fileName(fileChannel, 0).Length < 2 Then Return 0
        Dim thePos As Integer
        Dim totalCharsInFile As Long = 0
        Dim theBlock As String
        Dim theFilter As String

        explainFilter()

        Dim FLTfname As String = makeFltFileName(fileName(fileChannel, 0))

        ' With deleteIt, fileExists is called with True on the filter file and all filter state is
        ' reset before returning 0.
        If deleteIt Then
            fileExists(FLTfname, True)
            resetsingleBlock()
            FilterIsApplied(fileChannel) = 0
            singleBlock = ""
            singleBlockPtr = ""
            Return 0
        Else
            If Not fileExists(FLTfname, False) Then
                resetsingleBlock()
                Return 0
            End If
        End If
        ' The binary file is closed while the filter file is read into singleBlock and is reopened
        ' after the pointer text is split off.
        closeBinaryFile()
        readFileIntoString(FLTfname, singleBlock, "")

        ' The marker divides the filter file: the text before it is the filtered data and the text
        ' after it is the pointer list. thePos is 1-based, so 0 means the marker was not found,
        ' and thePos + 12 is the first character after the 12-character marker.
        thePos = singleBlock.IndexOf("§END!OF!FLT§") + 1

        If thePos > 0 Then
            singleBlockPtr = wMid(singleBlock, thePos + 12)
            ' If the pointer text has no run of three w02 characters, four are prepended.
            If singleBlockPtr.IndexOf(w02 + w02 + w02) + 1 = 0 Then
                singleBlockPtr = w02 + w02 + w02 + w02 + singleBlockPtr
            End If
            singleBlock = wMid(singleBlock, 1, thePos - 1)
        Else
            singleBlockPtr = ""
        End If

        strBuildFilter = New StringBuilder(singleBlockPtr)
        openBinaryFile()

        ' Only the first 200 characters are searched for the header parameters.
        theBlock = wMid(singleBlock, 1, 200)

        theFilter = findIniParam(theBlock, "FileCharacters=", ";")
        If theFilter.Length > 0 Then totalCharsInFile = CLng(wVal(theFilter))

        theFilter = findIniParam(theBlock, "Filter=", ";")

        ' For local paths, the stored FileCharacters must lie within 1 of savedEOF; with savedEOF
        ' 5000, only 4999 to 5001 pass and anything else zeroes the count. For paths containing
        ' "://" the count is forced to 1, so this check is skipped.
        If fileName(fileChannel, 0).IndexOf("://") = -1 Then
            If totalCharsInFile < savedEOF - 1 Or totalCharsInFile > savedEOF + 1 Then
                totalCharsInFile = 0
            End If
        Else
            totalCharsInFile = 1
        End If

        ' A filter text under 10 characters or a failed size check discards the filter. The filter
        ' file goes to fileExists with True only when the header block is longer than 10
        ' characters.
        If theFilter.Length < 10 Or totalCharsInFile = 0 Then
            If theBlock.Length > 10 Then fileExists(FLTfname, True)
            resetsingleBlock()
            singleBlock = ""
            singleBlockPtr = ""
            Return 0
        End If

        If FilterIsApplied(fileChannel) = 1 Then
            dataBlock = singleBlock
            flObject(fileChannel).bFileLenChars = dataBlock.Length

            ' The line count is parsed from up to 12 characters after "("; thePos is 0-based, so
            ' thePos + 2 is the 1-based position just past the bracket. For example, "Concordance
            ' (123 lines)" yields the text "123 lines)".
            thePos = theFilter.IndexOf("(")
            If thePos > -1 Then
                linesInsingleBlock = wIntVal(wMid(theFilter, thePos + 2, 12))
            End If

            ' Slot 3 keeps the full filter text. Slot 2 keeps the name, cut by truncateStr at a
            ' double space and at "(" and then trimmed.
            findFilter(fileChannel, 3) = theFilter

            truncateStr(theFilter, "  ")
            truncateStr(theFilter, "(")
            findFilter(fileChannel, 2) = theFilter.Trim(allWhite)

            ' The type defaults to 1, and the substrings omit their first letter so either
            ' capitalisation matches. The later tests override the earlier ones, so "suspicious"
            ' (7) beats "redundant" (3), which beats "concordance" (2).
            typeOfFilter(fileChannel) = 1
            theFilter = theFilter.ToLower

            If theFilter.IndexOf("oncordance") > -1 Then
                typeOfFilter(fileChannel) = 2
            End If

            If theFilter.IndexOf("edundant") > -1 Then
                typeOfFilter(fileChannel) = 3
            End If

            If theFilter.IndexOf("uspicious") > -1 Then
                typeOfFilter(fileChannel) = 7
            End If

            FilterIsApplied(fileChannel) = 1

            Return 2

        Else
            ' A valid filter file that is not flagged as applied is dropped, and the caller gets
            ' 1.
            resetsingleBlock()
            singleBlock = ""
            singleBlockPtr = ""
            Return 1
        End If

    End Function

    ''' <summary>
    ''' Exits early when the channel status is 0 (also clearing startEntryTag) or when the file name
    ''' contains "://". Otherwise it sets the format label, the nCol tag markers, fileBlockSize and
    ''' the languages, then loads the language model.
    ''' </summary>
    Sub grabFileDetails()

        Dim g As Integer

        Dim oldLang As String = ""

        If flObject(fileChannel).bStatus = 0 Then startEntryTag = "" : Exit Sub

        If fileName(fileChannel, 0).IndexOf("://") > -1 Then Exit Sub

        ' Ensures tuFields has at least 11 slots before slots 0 and 1 are read below.
        If tuFields.Length < 4 Then ReDim tuFields(10)

        Select Case fnPtr(fileChannel, 3)

            Case 1, 2
                getTXTheaderDetails()

            Case 3, 4
                If flObject(fileChannel).bStatus = 0 Then Exit Sub

                ' Languages are requested when languageReset is set or either language is empty.
                ' busformReturn is primed to 1, and a value of 2 after getLanguages clears the
                ' file name and aborts.
                If languageReset Or flObject(fileChannel).bSourceLang.Length < 1 Or flObject(fileChannel).bTargetLang.Length < 1 Then
                    busformReturn = 1
                    getLanguages()
                    If busformReturn = 2 Then fileName(fileChannel, 0) = "" : Exit Sub
                End If

                ' tuFields here holds whatever earlier code left in it. A blank slot 1 falls back
                ' to fileUserInitials.
                fileDetails(2) = tuFields(0)

                If tuFields(1).Trim.Length > 0 Then
                    fileName(fileChannel, 5) = tuFields(1)
                Else
                    fileName(fileChannel, 5) = fileUserInitials
                End If

        End Select

        initAbbreviationsStopwords()

        Select Case fnPtr(fileChannel, 3)
            Case 1 : fileDetails(0) = "WFC TM"
            Case 2 : fileDetails(0) = "WFC Glo"

            Case 3 : fileDetails(0) = "TMX TM"
            Case 4 : fileDetails(0) = "TBX Glo"
            Case 5 : fileDetails(0) = "XLF DOC"

            Case 6 : fileDetails(0) = "WFS TM"
            Case 7 : fileDetails(0) = "WFS Glo"

        End Select

        ' nCol slots hold the marker strings for each grid column. For formats 1 and 2 only slots
        ' 0 to 6 are cleared, and the rest keep their previous values.
        If fnPtr(fileChannel, 3) = 1 Or fnPtr(fileChannel, 3) = 2 Then
            For g = 0 To 6
                nCol(fileChannel, g) = ""
            Next
        End If

        If fnPtr(fileChannel, 3) = 1 Then
            fileBlockSize = 180000
        End If

        If fnPtr(fileChannel, 3) = 2 Then
            fileBlockSize = 180000
        End If

        ' TBX
        If fnPtr(fileChannel, 3) = 4 Then
            ' For TBX, both term columns match "<term" and slot 21 holds the closing tag. Slots 2
            ' to 5 take a descrip marker for each non-empty descSel entry, and "z*!" fills slots 6
            ' to 20.
            nCol(fileChannel, 0) = "<term"
            nCol(fileChannel, 1) = "<term"
            nCol(fileChannel, 21) = "</term>"
            For g = 0 To 3
                If descSel(g).Length > 0 Then
                    nCol(fileChannel, 2 + g) = "<descrip type=" & w34 & descSel(g) & w34
                Else
                    nCol(fileChannel, 2 + g) = ""
                End If
            Next
            For g = 6 To 20
                nCol(fileChannel, g) = "z*!"
            Next
            fileBlockSize = 180000
        End If

        ' TMX
        If fnPtr(fileChannel, 3) = 3 Then

            ' For TMX, slots 0 to 2 are attribute prefixes, slots 3 and 5 match the source and
            ' target language attributes, slots 4 and 6 match their segments, slots 7 to 10 match
            ' the selected props, and slots 11 to 20 get "z*!".
            nCol(fileChannel, 0) = "creationdate="
            nCol(fileChannel, 1) = "creationid="
            nCol(fileChannel, 2) = "usagecount="
            nCol(fileChannel, 3) = "lang=" & w34 & flObject(fileChannel).bSourceLang & w34
            nCol(fileChannel, 4) = "<seg"
            nCol(fileChannel, 5) = "lang=" & w34 & flObject(fileChannel).bTargetLang & w34
            nCol(fileChannel, 6) = "<seg"
            For g = 0 To 3
                If propSel(g).Length > 0 Then
                    nCol(fileChannel, 7 + g) = "<prop type=" & w34 & propSel(g) & w34
                Else
                    nCol(fileChannel, 7 + g) = ""
                End If
            Next
            For g = 11 To 20
                nCol(fileChannel, g) = "z*!"
            Next
            fileBlockSize = 180000

        End If

        ' XLF
        If fnPtr(fileChannel, 3) = 5 Then
            ' XLF uses a block size of 20,000,000 against 180,000 for the other formats set here.
            nCol(fileChannel, 0) = "z*!"
            nCol(fileChannel, 1) = "<source"
            nCol(fileChannel, 2) = "<target"
            nCol(fileChannel, 21) = ""
            For g = 3 To 20
                nCol(fileChannel, g) = "z*!"
            Next
            fileBlockSize = 20000000
        End If

        ' A language starting with "xx" counts as unset. If it is still empty after getLanguages,
        ' "xx" is stored again, so the next call treats it as unset once more.
        If flObject(fileChannel).bSourceLang.IndexOf("xx") = 0 Then flObject(fileChannel).bSourceLang = ""
        If flObject(fileChannel).bTargetLang.IndexOf("xx") = 0 Then flObject(fileChannel).bTargetLang = ""

        If flObject(fileChannel).bSourceLang.Length < 1 Or flObject(fileChannel).bTargetLang.Length < 1 Then
            getLanguages()
            If flObject(fileChannel).bSourceLang.Length < 1 Then flObject(fileChannel).bSourceLang = "xx"
            If flObject(fileChannel).bTargetLang.Length < 1 Then flObject(fileChannel).bTargetLang = "xx"
        End If

        getLanguageModel()

        languageReset = False

    End Sub

    ''' <summary>
    ''' Builds cTitle as repeating triples of header, width fraction and index, then splits it into
    ''' tuFields. Column widths come from the saved pixel widths in xCol, scaled to fit DGV.Width,
    ''' or else from the fractions times DGV.Width.
    ''' </summary>
    Sub createColumns()

        Dim g, i, j As Integer
        Dim cTitle As String = ""
        Dim cSize As String = ""
        Dim xSum As Single
        Dim atEnd As Boolean

        ' When these three saved widths are all 0, atEnd makes every column use its fraction
        ' instead of xCol. XLF forces the same below.
        atEnd = (xCol(0, 0) = 0) And (xCol(1, 0) = 0) And (xCol(1, 1) = 0)

        ' blockEvents stays True during the layout and is reset on both exits.
        blockEvents = True

        ' With fewer than 2 rows, column 0 loses auto-size and sorting. With no columns at all
        ' there is nothing to lay out.
        If dgvRowCount < 2 Then
            If DGV.Columns.Count > 0 Then
                DGV.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                DGV.Columns(0).SortMode = DataGridViewColumnSortMode.NotSortable
                DGV.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            Else
                blockEvents = False
                Exit Sub
            End If
        End If

        ' These column counts and source/target indexes are defaults that the format branches
        ' below may overwrite.
        If fnPtr(fileChannel, 6) = 1 Then
            dgvColumnCount(fileChannel) = 7
            gridSourceIdx = 0
            gridTargetIdx = 1
        Else
            dgvColumnCount(fileChannel) = 5
            gridSourceIdx = 4
            gridTargetIdx = 6
        End If

        g = 0
        cTitle = ""

        DGV.DefaultCellStyle.Font = gridFont

        If dgvRowCount > 0 Then
            DGV.DefaultCellStyle.Font = gridFont
        End If

        g = 0

        If fnPtr(fileChannel, 3) = 5 Then
            atEnd = True
            If catShowNumbers Then
                ' For XLF, the "#" column gets width 0.039 when numbers are shown and 0.001
                ' otherwise.
                cTitle = "#,0.039,0,Source segment,0.477,1,Target segment,0.477,2,,,,,,,,,,,,"
                dgvColumnCount(fileChannel) = 3
                gridSourceIdx = 1
                gridTargetIdx = 2
                g = 1
            Else
                cTitle = "#,0.001,0,Source segment,0.49,0,Target segment,0.49,1,,,,,,,,,,,,"
                dgvColumnCount(fileChannel) = 3
                gridSourceIdx = 1
                gridTargetIdx = 2
            End If
        End If

        If fnPtr(fileChannel, 3) = 3 Then

            ' For TMX there are 7 fixed columns plus one per non-empty propSel, indexed g + 7. Two
            ' props give a count of 9. The trailing empty fields pad the list.
            cTitle = "Date,0.08,0,User,0.03,1,Cnt,0.02,2,SL,0.05,3,Source,0.18,4,TL,0.05,5,Target,0.18,6,"
            i = 0
            For g = 0 To 3
                If propSel(g).Length > 0 Then
                    cTitle &= propSel(g) & ",0.03," & g + 7 & ","
                    i += 1
                End If
            Next
            cTitle &= ",,,,,,,"
            dgvColumnCount(fileChannel) = 7 + i

        End If

        If fnPtr(fileChannel, 3) = 4 Then

            ' For TBX there are two term columns plus one 0.1 column per descriptor. With zero or
            ' one descriptor, the term widths become 0.32. The column count is 2 plus the number
            ' of descriptors.
            cTitle = "Source term,0.28,0,Target term,0.28,1,"
            i = 0
            For g = 0 To 3
                If descSel(g).Length > 0 Then
                    cTitle &= descSel(g) & ",0.1," & g + 2 & ","
                    i += 1
                End If
            Next
            If i = 0 Then cTitle = wReplace(cTitle, "0.28", "0.32")
            If i = 1 Then cTitle = wReplace(cTitle, "0.28", "0.32")

            cTitle &= ",,,,,,,"
            dgvColumnCount(fileChannel) = 2 + i
        End If

        If fnPtr(fileChannel, 3) = 1 Or fnPtr(fileChannel, 3) = 6 Then
            cTitle = "Date,0.1,0,User,0.03,1,Cnt,0.02,2,SL,0.05,3,Source,0.23,4,TL,0.05,5,Target,0.23,6,"
            cTitle &= "A2,0.03,7,A3,0.03,8,A4,0.03,9,A5,0.03,10,,,,,"
            dgvColumnCount(fileChannel) = 11

        End If

        ' Formats 2 and 7 set only the title and keep the column count chosen above.
        If fnPtr(fileChannel, 3) = 2 Or fnPtr(fileChannel, 3) = 7 Then
            cTitle = "Source term,0.32,0,Target term,0.32,1,Note,0.2,2,F1,0.05,3,F2,0.05,4,F3,0.05,5,,,,,,,"

        End If

        ' When no format matched, the first line of dataBlock is split on cTab and lowercased. The
        ' last field containing "source" or "target" sets each index; "id\tsource\ttarget" gives
        ' source 1 and target 2.
        If cTitle.Length < 2 And dataBlock.Length > 10 Then

            cTitle = "Col1,0.20,0,Col2,0.20,1,Col3,0.19,2,Col4,0.19,3,Col5,0.19,4,,,,,,,"
            i = dataBlock.IndexOf(w10, 3) + 1

            gridSourceIdx = 0
            gridTargetIdx = 1

            If i > 0 Then
                cSize = wMid(dataBlock, 1, i)
                trimWhiteSpaces(cSize)
                zg = cSize.ToLower.Split(cTab)
                For i = 0 To zg.Length - 1
                    If zg(i).IndexOf("source") > -1 Then gridSourceIdx = i
                    If zg(i).IndexOf("target") > -1 Then gridTargetIdx = i
                Next
            End If

            ' If both indexes are 0, the target falls back to column 1.
            If gridSourceIdx = 0 And gridTargetIdx = 0 Then
                gridSourceIdx = 0
                gridTargetIdx = 1
            End If

            If dgvColumnCount(fileChannel) = 2 And gridSourceIdx = 0 Then
                cTitle = "Source,0.49,0,Target,0.49,,,,,,,,,,,,"
                gridTargetIdx = 1
            End If

        End If

        ' From here tuFields holds the triples: the header is at i and the width fraction at i +
        ' 1.
        tuFields = cTitle.Split(CChar(","))

        ' In two-column mode (fnPtr slot 4 = 1) only the source and target columns are visible;
        ' otherwise every column is made visible before the extra ones are hidden below.
        For i = 0 To DGV.Columns.Count - 1
            If fnPtr(fileChannel, 4) = 1 Then
                DGV.Columns(i).Visible = (i = gridSourceIdx) Or (i = gridTargetIdx)
            Else
                If DGV.Columns(i).Visible = False Then DGV.Columns(i).Visible = True
            End If
        Next

        ' ADJUST COLUMN WIDTHS
        If fnPtr(fileChannel, 3) = 5 Then
            If catShowNumbers Then
                DGV.Columns(0).Visible = True
                If fnPtr(fileChannel, 7) = 0 Then getDocumentProgress()
                ' When fnPtr slot 7 exceeds 99, the number column narrows to 0.037.
                If fnPtr(fileChannel, 7) > 99 Then tuFields(1) = "0.037"
            End If
        End If

        For i = dgvColumnCount(fileChannel) To DGV.Columns.Count - 1
            If DGV.Columns(i).Visible Then DGV.Columns(i).Visible = False
        Next

        ' Saved two-column widths outside 10 to 1800 reset to half the grid; a DGV.Width of 802
        ' gives 400 each.
        If xCol(fileChannel, 20) < 10 Or xCol(fileChannel, 20) > 1800 Then xCol(fileChannel, 20) = CInt((DGV.Width - 2) / 2)
        If xCol(fileChannel, 21) < 10 Or xCol(fileChannel, 21) > 1800 Then xCol(fileChannel, 21) = CInt((DGV.Width - 2) / 2)

        If fnPtr(fileChannel, 4) = 1 And fnPtr(fileChannel, 3) <> 5 Then

            DGV.Columns(gridSourceIdx).HeaderText = "Source"
            DGV.Columns(gridTargetIdx).HeaderText = "Target"

            DGV.Columns(gridSourceIdx).Width = xCol(fileChannel, 20)
            DGV.Columns(gridTargetIdx).Width = xCol(fileChannel, 21)

        End If

        ' The first pass totals the widths: a saved xCol between 2 and 999 is used unless atEnd,
        ' otherwise the fraction (cut to 4 characters) times the width. xSum then becomes
        ' DGV.Width divided by that total, and a factor outside 0.25 to 4 falls back to 1. For
        ' example, width 1000 with a saved total of 800 gives 1.25, so a 200 px column becomes
        ' 250.
        xSum = 0
        g = 0
        For i = 0 To tuFields.Length - 2 Step 3
            If i > dgvColumnCount(fileChannel) * 3 Then Exit For
            tuFields(i + 1) = wMid(tuFields(i + 1), 1, 4)
            If Not atEnd And (xCol(fileChannel, g) > 1 And xCol(fileChannel, g) < 1000) Then
                xSum += xCol(fileChannel, g)
            Else
                xSum += CInt(DGV.Width * wVal(tuFields(i + 1)))
            End If
            g += 1
        Next
        If xSum > 0 Then xSum = DGV.Width / xSum
        If xSum < 0.25 Or xSum > 4.0 Then xSum = 1.0

        g = 0
        For i = 0 To tuFields.Length - 2 Step 3

            If i > dgvColumnCount(fileChannel) * 3 Then Exit For

            DGV.Columns(g).HeaderText = tuFields(i)

            ' Widths are applied only in multi-column mode or for XLF, with a minimum of 10 px.
            ' Computed widths are written back to xCol so the next layout reuses them.
            If fnPtr(fileChannel, 4) = 0 Or fnPtr(fileChannel, 3) = 5 Then

                If Not atEnd And (xCol(fileChannel, g) > 1 And xCol(fileChannel, g) < 1000) Then
                    j = CInt(xCol(fileChannel, g) * xSum)
                    If j < 10 Then j = 10
                    DGV.Columns(g).Width = j
                Else
                    xCol(fileChannel, g) = CInt(DGV.Width * wVal(tuFields(i + 1)) * xSum)
                    If xCol(fileChannel, g) < 10 Then xCol(fileChannel, g) = 10
                    DGV.Columns(g).Width = xCol(fileChannel, g)
                End If

            End If

            g += 1
            If g > DGV.Columns.Count - 1 Or g > dgvColumnCount(fileChannel) + 1 Then Exit For
        Next

        DGV.EnableHeadersVisualStyles = False

        ' Rows wrap only in two-column mode.
        If fnPtr(fileChannel, 4) = 1 Then
            DGV.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
        Else
            ' MultiColumn
            DGV.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False
        End If

        blockEvents = False

    End Sub

    ''' <summary>
    ''' Sets fndPos to the 1-based position of the first line break at or after fromPos in
    ''' dataBlock. A CR wins when it comes before the LF or when there is no LF, and lenOfEOF
    ''' becomes 2 when that CR sits directly before the LF. For example, CR at 50 and LF at 51 give
    ''' fndPos 50 and length 2. In tag mode, an earlier start tag ends the unit just before that
    ''' tag.
    ''' </summary>
    Sub getEOLAfterEndOfTU(ByVal theStr As String, ByVal fromPos As Integer, ByRef fndPos As Integer, ByRef lenOfEOF As Integer)
        Dim i As Integer

        ' TU without EOL !!!!!!!!
        ' "lang=xx<tuv>
        fndPos = dataBlock.IndexOf(w10, fromPos - 1) + 1
        lenOfEOF = 1
        i = dataBlock.IndexOf(w13, fromPos - 1) + 1
        If i > 0 And i < fndPos And fndPos > 0 Or fndPos = 0 Then
            If i = fndPos - 1 Then
                lenOfEOF = 2
            Else
                lenOfEOF = 1
            End If
            fndPos = i
        End If

        If fnPtr(fileChannel, 5) <> 0 Then
            i = posStartTag(dataBlock, fromPos)
            If i > 0 And i < fndPos And fndPos > 0 Or fndPos = 0 Then
                fndPos = i - 1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns "" for an XML declaration, for text containing the end tag, or for text where
    ''' instrTag finds the start tag. Otherwise it skips leading "&gt;" and whitespace, keeps the
    ''' text from the first "&lt;" to the last "&gt;", reduces doubled line breaks, spaces and tabs,
    ''' and wraps the result in w1310.
    ''' </summary>
    Function getXmlElements(ByVal theText As String) As String

        Dim i As Integer = 1
        Dim j As Integer
        Dim s As String = ""

        If theText.IndexOf("?xml version=") > -1 Or theText.IndexOf(endEntryTag) > -1 Then Return ""
        If theText.IndexOf(startEntryTag) > -1 Then
            If instrTag(1, theText, startEntryTag, 1) > 0 Then Return ""
        End If

        ' The i < Length guard stops the skip before the last character.
        Do While (">" & listOfWhiteSpaces).IndexOf(wMid(theText, i, 1)) > -1 And i < theText.Length
            i += 1
        Loop

        theText = wMid(theText, i)

        i = theText.IndexOf("<") + 1
        j = theText.LastIndexOf(">") + 1

        If i = 0 Or j = 0 Or j < i Then Return ""

        s = wMid(theText, i, j - i + 1)
        s = s.Trim(allWhite)

        If s.IndexOf(w1310 + w1310) > -1 Then s = wReplace(s, w1310 + w1310, w1310)
        If s.IndexOf("  ") > -1 Then s = wReplace(s, "  ", " ")
        If s.IndexOf(w09 + w09) > -1 Then s = wReplace(s, w09 + w09, w09)

        Return w1310 & s & w1310

    End Function

    ''' <summary>
    ''' Reads the entry starting at fnPtr(fileChannel, 9), a 1-based position in dataBlock. It
    ''' returns the text in theEntry and the end position in endPosInBlock, where 0 means no entry
    ''' and -1 means the filter found no further match. It also sets thisLinePtr and
    ''' thisLineIsSelected and adds to utf8Delta.
    ''' </summary>
    Sub setStartEndOfEntry(ByRef endPosInBlock As Integer, ByRef theEntry As String)

        Dim ePtrNow As Integer
        Dim i As Integer
        Dim thisCharPos As Integer

        ' fnPtr(fileChannel,9) = startPosInBlock

        If fnPtr(fileChannel, 9) < 1 Then fnPtr(fileChannel, 9) = 1
        ' A start at or past the block length yields no entry.
        If fnPtr(fileChannel, 9) >= dataBlock.Length Then
            theEntry = ""
            endPosInBlock = 0
            Exit Sub
        End If

        ' Marks where UTF-8 counting resumes, so each skipped or read character is added to
        ' utf8Delta only once.
        Dim startForUTF8Count As Integer = fnPtr(fileChannel, 9)

        If FilterIsApplied(fileChannel) = 2 And
            typeOfFilter(fileChannel) > 0 And
            typeOfFilter(fileChannel) < 3 Then

            ' =======================    Jump to next entry that passes filter

            If Not dataBlockPassesFilter() Then
                endPosInBlock = -1
                filterPointerBlock = -1
                theEntry = ""
                Exit Sub
            End If

            If fnPtr(fileChannel, 5) = 0 Then
                moveCursorOverWhiteSpaces(filterPointerBlock)
            End If

            ' When the filter jumps forward, the skipped text is added to utf8Delta for UTF-8
            ' files (bUnicode 3) other than XLF. The filter pointer then moves to the next start
            ' tag at least 6 characters on, or to 2 characters before the block end.
            If filterPointerBlock > fnPtr(fileChannel, 9) Then
                fnPtr(fileChannel, 9) = filterPointerBlock

                If flObject(fileChannel).bUnicode = 3 Then
                    If fnPtr(fileChannel, 3) <> 5 Then
                        If filterPointerBlock > startForUTF8Count Then
                            utf8Delta += diffUTF16toUTF8(wMid(dataBlock, startForUTF8Count, filterPointerBlock - startForUTF8Count))
                        End If
                        startForUTF8Count = fnPtr(fileChannel, 9)
                    End If
                End If

            End If

            i = posStartTag(dataBlock, filterPointerBlock + 6)

            If i > 0 Then
                filterPointerBlock = i
            Else
                filterPointerBlock = dataBlock.Length - 2
            End If

        End If

        If listOfWhiteSpaces.IndexOf(wMid(dataBlock, fnPtr(fileChannel, 9), 1)) > -1 Then
            moveCursorOverWhiteSpaces(fnPtr(fileChannel, 9))
        End If

        If fnPtr(fileChannel, 9) < 1 Or fnPtr(fileChannel, 9) > dataBlock.Length Then
            endPosInBlock = 0
            Exit Sub
        End If

        theEntry = ""

        ' Tag mode: the scan backs up 2 characters and finds the start tag. The end lies past
        ' endEntryTag, and a match before 1-based position 10 counts as none. The end then extends
        ' to whichever comes first: the next "<" or the line break after the tag.
        If fnPtr(fileChannel, 5) <> 0 Then

            If fnPtr(fileChannel, 9) > 2 Then fnPtr(fileChannel, 9) -= 2
            i = posStartTag(dataBlock, fnPtr(fileChannel, 9))
            If i < 1 Then endPosInBlock = 0 : Exit Sub

            fnPtr(fileChannel, 9) = i

            endPosInBlock = dataBlock.IndexOf(endEntryTag, fnPtr(fileChannel, 9) + 1) + 1
            If endPosInBlock < 10 Then
                endPosInBlock = 0
                Exit Sub
            End If

            endPosInBlock += endEntryTag.Length

            If fnPtr(fileChannel, 9) > dataBlock.Length Then fnPtr(fileChannel, 9) = dataBlock.Length

            ' Single-character EOL files look for LF first when they are LF-only and for CR first
            ' otherwise. Multi-character EOL files look for LF first.
            If fileEOL(fileChannel).Length = 1 Then
                If isOnlyLF(fileChannel) Then
                    ePtrNow = dataBlock.IndexOf(w10, endPosInBlock - 1) + 1
                    If ePtrNow = 0 Then
                        ePtrNow = dataBlock.IndexOf(w13, endPosInBlock - 1) + 1
                    End If
                Else
                    ePtrNow = dataBlock.IndexOf(w13, endPosInBlock - 1) + 1
                    If ePtrNow = 0 Then
                        ePtrNow = dataBlock.IndexOf(w10, endPosInBlock - 1) + 1
                    End If
                End If
            Else
                ePtrNow = dataBlock.IndexOf(w10, endPosInBlock - 1) + 1
                If ePtrNow = 0 Then
                    ePtrNow = dataBlock.IndexOf(w13, endPosInBlock - 1) + 1
                End If
            End If

            If ePtrNow = 0 Then ePtrNow = dataBlock.Length

            i = dataBlock.IndexOf("<", endPosInBlock - 1) + 1

            If i > 0 And i < ePtrNow Or ePtrNow = 0 Then
                endPosInBlock = i
            Else
                endPosInBlock = ePtrNow
            End If

            If endPosInBlock < 1 Then
                endPosInBlock = 0
                Exit Sub
            End If

        Else
            ' Line mode: beyond position 4, the start realigns to just after the first CR or LF
            ' found from 2 characters before it. With a start of 100 and a break at 99, the start
            ' stays at 100.
            If fnPtr(fileChannel, 9) > 4 Then

                ePtrNow = dataBlock.IndexOf(w10, fnPtr(fileChannel, 9) - 3) + 1
                i = dataBlock.IndexOf(w13, fnPtr(fileChannel, 9) - 3) + 1

                If i > 0 And i < ePtrNow - 1 Or ePtrNow < 1 Then
                    ePtrNow = i
                End If

                fnPtr(fileChannel, 9) = ePtrNow + 1

            End If

            If fnPtr(fileChannel, 9) > dataBlock.Length Then fnPtr(fileChannel, 9) = dataBlock.Length

            ' The end is the first CR or LF from the start, whichever comes earlier.
            endPosInBlock = dataBlock.IndexOf(w10, fnPtr(fileChannel, 9) - 1) + 1
            i = dataBlock.IndexOf(w13, fnPtr(fileChannel, 9) - 1) + 1
            If i > 0 And i < endPosInBlock Or endPosInBlock < 1 Then
                endPosInBlock = i
            End If

        End If

        If endPosInBlock < 1 Or
            endPosInBlock < fnPtr(fileChannel, 9) - 2 Or
            endPosInBlock > dataBlock.Length Then
            endPosInBlock = 0
        End If

        ' Entries longer than 2 characters include one break character. They include two when the
        ' file's EOL is multi-character, it is not LF-only, and the next character is also CR or
        ' LF. For example, start 10 and end 40 on CRLF give 32 characters.
        If endPosInBlock > fnPtr(fileChannel, 9) + 2 Then

            thisCharPos = 0
            If w1310.IndexOf(wMid(dataBlock, endPosInBlock, 1)) > -1 Then

                thisCharPos = 1
                If fileEOL(fileChannel).Length > 1 Then
                    If Not isOnlyLF(fileChannel) Then
                        If w1310.IndexOf(wMid(dataBlock, endPosInBlock + 1, 1)) > -1 Then
                            thisCharPos = 2
                        End If
                    End If
                End If
            End If
            theEntry = wMid(dataBlock, fnPtr(fileChannel, 9), endPosInBlock - fnPtr(fileChannel, 9) + thisCharPos)

        Else
            ' An empty or too-short entry moves the start on by 2 and pushes the end past it, so
            ' repeated calls keep advancing.
            theEntry = ""
            fnPtr(fileChannel, 9) += 2
            If endPosInBlock > 0 Then
                endPosInBlock += 2
                If endPosInBlock < fnPtr(fileChannel, 9) Then
                    endPosInBlock = fnPtr(fileChannel, 9) + 1
                End If
            End If
        End If

        ' If w03 appears after the first character with at least 3 more characters following, the
        ' line pointer is decoded from the two characters after the one that follows w03. The
        ' first code minus 33 is multiplied by 65501 when it is below 32700, and the second code
        ' minus 33 is added. Codes 35 and 40 give 131009. w03 followed by w04 marks the line as
        ' selected.
        i = theEntry.IndexOf(w03) + 1

        If i > 1 And theEntry.Length > i + 2 Then
            thisLineIsSelected = theEntry.IndexOf(w03 + w04) > -1
            thisLinePtr = wAscW(wMid(theEntry, i + 2, 1)) - 33
            If thisLinePtr < 32700 Then thisLinePtr *= 65501
            thisLinePtr += wAscW(wMid(theEntry, i + 3, 1)) - 33
        Else
            ' Without that marker, the pointer is the absolute file offset: the block pointer plus
            ' utf8Delta plus the 0-based start.
            thisLinePtr = flObject(fileChannel).bBlockPointer + utf8Delta + fnPtr(fileChannel, 9) - 1
            thisLineIsSelected = False
        End If

        If endPosInBlock > 0 Then
            If endPosInBlock <= fnPtr(fileChannel, 9) Then
                endPosInBlock = fnPtr(fileChannel, 9) + 2
            End If
        End If

        ' BUG FIX: <xx><yy><zz><term xx="aa">bb</term><term xx="cc">dd</term></zz></xx>
        '          <xx><yy><zz><term>bb</term></zz>
        '          ignores second term

        If fnPtr(fileChannel, 5) <> 0 Then
            ' In tag mode, an entry longer than 12 characters that ends with ">" gets w09 and
            ' w1310 appended, and endPosInBlock advances by 2.
            If theEntry.Length > 12 Then
                If ">".IndexOf(theEntry.Substring(theEntry.Length - 1, 1)) > -1 Then
                    theEntry &= w09 & w1310
                    endPosInBlock += 2
                End If
            End If

        End If

        ' Adds the UTF-8 size difference of the text read since the last count, for non-XLF UTF-8
        ' files.
        If fnPtr(fileChannel, 3) <> 5 Then
            If flObject(fileChannel).bUnicode = 3 Then
                If endPosInBlock - startForUTF8Count > 0 Then
                    utf8Delta += diffUTF16toUTF8(wMid(dataBlock, startForUTF8Count, endPosInBlock - startForUTF8Count))
                End If
            End If
        End If

    End Sub

End Class
