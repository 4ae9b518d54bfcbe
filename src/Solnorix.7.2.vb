Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading.Thread

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form


    Public Sub guessFileType()
        Dim i As Integer, j As Integer, ii As Integer, zType As String, s As String, p As String, k As Integer
        Dim a As Integer, m As Integer
        p = "" : zType = ""
        If M1.flObject(M1.fileChannel).bStatus = 0 Or M1.flObject(M1.fileChannel).bStatus < -1 Then Exit Sub

        M1.startEntryTag = M1.w10 : M1.endEntryTag = M1.w10
        M1.regExp(0) = "" : M1.regExp(2) = "" : M1.gridHeaderSize = 0 : M1.fileUTF8Header = False

        ' The filter flag is zeroed, so the test below clears dataBlock for every file except type
        ' 5. The saved value in k is put back further down.
        k = M1.FilterIsApplied(M1.fileChannel) : M1.FilterIsApplied(M1.fileChannel) = 0

        ' Only the tail of the name is searched. A 20-character name gives i = 12, so the search
        ' starts at index 11 and covers the last 9 characters.
        i = M1.fileName(M1.fileChannel, 0).Length - 8 : If i < 1 Then i = 1
        If M1.fileName(M1.fileChannel, 0).IndexOf(".ptxlf", i - 1, StringComparison.OrdinalIgnoreCase) > -1 Then M1.fnPtr(M1.fileChannel, 3) = 5

        If M1.FilterIsApplied(M1.fileChannel) < 1 And M1.fnPtr(M1.fileChannel, 3) <> 5 Then M1.dataBlock = ""

        For i = 0 To 3
            M1.propSel(i) = "" : M1.descSel(i) = ""
        Next i
        For i = 0 To 20
            M1.nCol(M1.fileChannel, i) = ""
        Next i
        For i = 0 To 5
            M1.dataBlockCache(i) = ""
        Next i
        readBinaryText(0, False)
        p = M1.singleBlock : zType = M1.singleBlockPtr
        resetsingleBlock()
        M1.singleBlock = p : M1.singleBlockPtr = zType

        M1.fileCR = M1.w1310
        i = 0 : j = 0
        ' Exiting here skips the restore of FilterIsApplied, so it stays 0, and fileCR stays CR
        ' LF.
        If M1.dataBlock.Length < 12 Then Exit Sub
        ' Counts up to 100 LF characters from index 9 on and checks the character before each. If
        ' more than half have no CR before them, fileCR becomes a bare LF. Example: 10 breaks with
        ' 6 bare gives 6 > 5, so LF.
        ii = M1.dataBlock.IndexOf(M1.w10, 9) + 1
        While i < 100 And ii > 1
            If M1.wMid(M1.dataBlock, ii - 1, 1) <> M1.w13 Then j += 1
            ii = M1.dataBlock.IndexOf(M1.w10, ii) + 1 : i += 1
        End While
        If j > (i / 2) Then M1.fileCR = M1.w10

        M1.FilterIsApplied(M1.fileChannel) = k

        ' Names containing "://" skip content sniffing. The type is forced to 6 unless it is
        ' already 6 or 7. Type 7 gets fnPtr 6 = 1 and 6 columns; type 6 gets 11.
        If M1.fileName(M1.fileChannel, 0).IndexOf("://") > -1 Then
            M1.fileBlockSize = 10001 : M1.fnPtr(M1.fileChannel, 5) = 0
            If M1.fnPtr(M1.fileChannel, 3) < 6 Or M1.fnPtr(M1.fileChannel, 3) > 7 Then M1.fnPtr(M1.fileChannel, 3) = 6
            If M1.fnPtr(M1.fileChannel, 3) = 7 Then M1.fnPtr(M1.fileChannel, 6) = 1 Else M1.fnPtr(M1.fileChannel, 6) = 0

            If M1.fnPtr(M1.fileChannel, 6) = 1 Then M1.dgvColumnCount(M1.fileChannel) = 6 Else M1.dgvColumnCount(M1.fileChannel) = 11
            M1.startEntryTag = M1.w10 : M1.endEntryTag = M1.w10
            Exit Sub
        End If

        ' Type, XML flag and fnPtr 6 are reset before the content tests, so the mapping after
        ' endOfTests sees only what these tests set.
        M1.fnPtr(M1.fileChannel, 3) = 0
        M1.fnPtr(M1.fileChannel, 5) = 0
        M1.fnPtr(M1.fileChannel, 6) = 0

        ' A file flagged with bUnicode 1 and no BOM is checked for UTF-8 content. On a match it is
        ' reread with bUnicode 3.
        If M1.flObject(M1.fileChannel).bUnicode = 1 And M1.flObject(M1.fileChannel).bBomSize = 0 Then
            isFileUTF8()
            If M1.fileDetails(1).IndexOf("utf8", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                M1.flObject(M1.fileChannel).bUnicode = 3 : readBinaryText(0, False)
                M1.fileDetails(1) = "UTF-8 (BOM-less)"
            End If
        End If

        If M1.dataBlock.Length < 1000 Then i = M1.dataBlock.Length Else i = 1000
        p = M1.dataBlock.Substring(0, i)

        ' XML is assumed only when a declaration and its closing "?>" appear within the first 1000
        ' characters.
        i = p.IndexOf("ml versio") : If i = -1 Then i = p.IndexOf("<xml ")
        If i = -1 Then i = p.IndexOf("<?xml ")
        If i > -1 Then i = p.IndexOf("?>", i)
        If i > -1 Then
            ' The three tests below run in turn, and a later match overwrites an earlier one. An
            ' XLIFF match jumps to endOfTests, so it skips the encoding check and the per-type
            ' setup.
            M1.fnPtr(M1.fileChannel, 5) = 1
            ' We may have a SDL TM
            If M1.dataBlock.IndexOf("</tuv>") > -1 Then
                If M1.dataBlock.IndexOf("</tu>") > -1 And M1.dataBlock.IndexOf("</seg>") > -1 Then
                    M1.fnPtr(M1.fileChannel, 3) = 3 : M1.startEntryTag = "<tu" : M1.endEntryTag = "</tu>" : M1.startOfSeg = "<seg"
                    M1.dgvColumnCount(M1.fileChannel) = 11
                End If
            End If
            ' ...or a concordance file with a XML structure
            If M1.dataBlock.IndexOf("</conceptEntry>") > -1 Or M1.dataBlock.IndexOf("</termEntry>") > -1 Then
                If M1.dataBlock.IndexOf("</term>") > -1 Then
                    M1.fnPtr(M1.fileChannel, 3) = 4 : M1.fnPtr(M1.fileChannel, 6) = 1 : M1.startEntryTag = "<conceptEntry" : M1.endEntryTag = "</conceptEntry>"
                    If M1.dataBlock.IndexOf("<termEntry") > -1 And M1.dataBlock.IndexOf("<conceptEntry") = -1 Then M1.startEntryTag = "<termEntry" : M1.endEntryTag = "</termEntry>"
                    M1.startOfSeg = "<term" : M1.dgvColumnCount(M1.fileChannel) = 6
                End If
            End If
            ' ... or a XLIFF file
            If M1.dataBlock.IndexOf("</trans-unit") > -1 And M1.dataBlock.IndexOf("<source") > -1 Then
                M1.fnPtr(M1.fileChannel, 3) = 5 : M1.startEntryTag = "<trans-unit" : M1.endEntryTag = "</trans-unit>" : M1.startOfSeg = "<source"
                M1.dgvColumnCount(M1.fileChannel) = 3

                ' The XLIFF is reread as one large block (limit 20000000) after the cache is
                ' cleared, and dataBlock too unless a filter is applied.
                M1.fileBlockSize = 20000000
                s = M1.grabTag(M1.dataBlock, "<file", 1, 1, 0)
                p = findIniParam(s, "source-language=", M1.w34)
                M1.userSourceLang = p
                p = findIniParam(s, "target-language=", M1.w34)
                M1.userTargetLang = p
                M1.flObject(M1.fileChannel).bSourceLang = M1.userSourceLang
                M1.flObject(M1.fileChannel).bTargetLang = M1.userTargetLang
                If M1.flObject(M1.fileChannel).bSourceLang.Length < 2 Or M1.flObject(M1.fileChannel).bTargetLang.IndexOf("xx") > -1 _
                    Or M1.flObject(M1.fileChannel).bTargetLang.Length < 2 Then getLanguages()
                M1.userSourceLang = M1.flObject(M1.fileChannel).bSourceLang : M1.userTargetLang = M1.flObject(M1.fileChannel).bTargetLang

                For i = 0 To 5
                    M1.dataBlockCache(i) = ""
                Next i
                If M1.FilterIsApplied(M1.fileChannel) < 1 Then M1.dataBlock = ""
                readBinaryText(0, True)
                GoTo endOfTests
            End If
        End If

        If M1.fnPtr(M1.fileChannel, 5) = 1 Then
            ' The header slice ends at the first of these markers found, tested in this order. If
            ' none is found, the first 1000 characters are used.
            i = M1.dataBlock.IndexOf("</tuv>") + 1 ' Trados TM
            If i = 0 Then i = M1.dataBlock.IndexOf("<martif") + 1 ' ...else test for TeaM
            If i = 0 Then i = M1.dataBlock.IndexOf("<tbx") + 1
            If i = 0 Then i = M1.dataBlock.IndexOf("<termEntry") + 1
            If i = 0 Then i = M1.dataBlock.IndexOf("<conceptEntry") + 1
            If i = 0 Then i = M1.dataBlock.IndexOf("<body") + 1
            If i = 0 Then i = M1.dataBlock.IndexOf("</header") + 1
            If i = 0 Then i = 1000

            p = M1.wMid(M1.dataBlock, 1, i) : ListReplace(p, "':"", =:=,= :=,"" :"", "":""", 0) : M1.fileUTF8Header = False

            j = p.IndexOf("datatype=""utf-8", 0, StringComparison.OrdinalIgnoreCase) + 1
            If j = 0 Then j = p.IndexOf("encoding=""utf-8", 0, StringComparison.OrdinalIgnoreCase) + 1
            If j > 0 And M1.flObject(M1.fileChannel).bUnicode = 1 Then M1.flObject(M1.fileChannel).bUnicode = 3 : M1.fileUTF8Header = True

            ' Reached only when the header declares UTF-8 but bUnicode is even. A file with
            ' bUnicode 1 was moved to the odd value 3 just above and never gets here.
            If j > 0 And (M1.flObject(M1.fileChannel).bUnicode Mod 2) = 0 Then
                s = M1.wMid(p, j, 200) : truncateStr(s, M1.w13, 0, 0) : truncateStr(s, (M1.w34 & " "), 0, 0)

                p = M1.fileName(M1.fileChannel, 0) & M1.w1310 & M1.w1310 & "specifies UTF-8 as encoding in its header, however, its encoding is UTF-16. See the header's extract here:"
                p = p & M1.w1310 & M1.w1310 & New String(" "c, 8) & "(...) " & s & " (...)"
                p = p & M1.w1310 & M1.w1310 & "Click 'Yes' to continue treating the file as UTF-16 (recommended), 'No' to abort, quit the application, and fix the problem."
                ' End stops the whole application at once after closing the file; nothing after it
                ' in this routine runs.
                If M1.WfMessageBox(p, 4, "Encoding problem detected") = DialogResult.No Then closeBinaryFile() : M1.startEntryTag = "" : End
                If j > 0 And M1.flObject(M1.fileChannel).bUnicode = 1 Then M1.flObject(M1.fileChannel).bUnicode = 3
            End If
        End If

        If M1.fnPtr(M1.fileChannel, 3) = 3 Then
            ' With no <body tag, IndexOf gives -1, so gridHeaderSize becomes 6.
            M1.gridHeaderSize = M1.dataBlock.IndexOf("<body", 0, StringComparison.OrdinalIgnoreCase) + 7
            M1.fnPtr(M1.fileChannel, 3) = 3 : M1.startEntryTag = "<tu" : M1.endEntryTag = "</tu>" : M1.startOfSeg = "<seg"
            M1.dgvColumnCount(M1.fileChannel) = 11

            ' Only a tab-separated list is taken: up to four entries, stopping at the first empty
            ' one. A single value without a tab is ignored, and "!EMPTY!" anywhere clears the
            ' list.
            p = M1.propSelected(M1.fileChannel) : If p.IndexOf("!EMPTY!") > -1 Then p = ""
            If p.IndexOf(M1.w09) > -1 Then
                M1.zh = p.Split(M1.cTab)
                For i = 0 To M1.zh.Length - 1
                    If M1.zh(i).Length < 1 Or i > 3 Then Exit For
                    M1.propSel(i) = M1.zh(i)
                Next i
            End If

            ' Collect or verify source/target language information:
            If M1.flObject(M1.fileChannel).bSourceLang Is Nothing Then M1.flObject(M1.fileChannel).bSourceLang = ""
            If M1.flObject(M1.fileChannel).bTargetLang Is Nothing Then M1.flObject(M1.fileChannel).bTargetLang = ""
            If M1.languageReset = False And (M1.flObject(M1.fileChannel).bSourceLang.Length < 2 Or M1.flObject(M1.fileChannel).bTargetLang.Length < 2) Then getLanguages()

        ElseIf M1.fnPtr(M1.fileChannel, 3) = 4 Then
            ' XML dictionary file from SDLX:
            M1.dgvColumnCount(M1.fileChannel) = 5 ' set most common value
            i = M1.dataBlock.IndexOf("<martif", 0, StringComparison.OrdinalIgnoreCase) + 1
            If i = 0 Then i = M1.dataBlock.IndexOf("<tbxHeader", 0, StringComparison.OrdinalIgnoreCase) + 1
            If i = 0 Then i = M1.dataBlock.IndexOf("<term", 0, StringComparison.OrdinalIgnoreCase) + 1
            ' gridHeaderSize is the 1-based position of the first match plus 6. If none of the
            ' three tags is found, it keeps the 0 set at the start.
            If i > 0 Then M1.gridHeaderSize = i + 6

            ' The conceptEntry branch leaves startOfSeg as the detection above set it.
            If M1.dataBlock.IndexOf("<termEntry", 0, StringComparison.OrdinalIgnoreCase) > -1 And _
                M1.dataBlock.IndexOf("<conceptEntry", 0, StringComparison.OrdinalIgnoreCase) = -1 Then
                M1.startEntryTag = "<termEntry" : M1.endEntryTag = "</termEntry>" : M1.startOfSeg = "<term"
            Else
                M1.startEntryTag = "<conceptEntry" : M1.endEntryTag = "</conceptEntry>"
            End If

            p = M1.descSelected(M1.fileChannel) : If p.IndexOf("!EMPTY!") > -1 Then p = ""
            If p.IndexOf(M1.w09) > -1 Then
                M1.zh = p.Split(M1.cTab)
                For i = 0 To M1.zh.Length - 1
                    If M1.zh(i).Length < 1 Or i > 3 Then Exit For
                    M1.descSel(i) = M1.zh(i)
                Next i
            End If

        ElseIf M1.fnPtr(M1.fileChannel, 3) = 0 Then
            M1.startEntryTag = M1.w10 : M1.endEntryTag = M1.w10

            i = 1 : moveCursorOverWhiteSpaces(i, 1) ' NB! TextBlock may begin with a control character
            M1.gridHeaderSize = M1.dataBlock.IndexOf(M1.w10, i + 8 - 1) + 1
            p = wReplace(M1.dataBlock, M1.w13, M1.w10, 0, 0, 0) : If p Is Nothing Then p = ""

            ' Large blocks are cut to about the first and last 25000 characters, each cut at a
            ' line break, so both ends of the file feed the statistics.
            If p.Length > 50000 Then   ' More lines, better statistical assumptions
                i = p.IndexOf(M1.w10, 24999) + 2
                ii = p.IndexOf(M1.w10, p.Length - 25000 - 1) + 2
                p = wMid(p, 1, i) & M1.w1310 & wMid(p, ii, -1)
            End If
            catTool.singleParagraphs(p, False, False)
            zh = (p & M1.w13).Split(M1.w13)

            p = "" : zType = ""
            i = 0 : j = 0 : k = 0 : m = 0

            ' Element 0 is skipped. j counts lines longer than 6 characters. k and m count lines
            ' of 2 fields and of 3 to 6 fields whose first field lacks "20". i counts lines of 7
            ' or more fields that look timestamped or carry the learned language codes.
            For ii = 1 To zh.Length - 1
                If zh(ii) Is Nothing Then zh(ii) = ""
                p = zh(ii) : trimWhiteSpaces(p, "", 0)

                If p.Length > 2 Then
                    If zh(ii).Length > 6 Then  ' WF Tmdb
                        j += 1 : trimWhiteSpaces(zh(ii), "", 0) : M1.tuFields = zh(ii).Split(M1.cTab)
                    Else
                        ' Short lines get a tab appended so they always split into at least two
                        ' fields.
                        M1.tuFields = (zh(ii) & M1.w09).Split(M1.cTab)
                    End If
                    If M1.tuFields.Length > 1 And M1.tuFields.Length < 7 Then
                        If M1.tuFields(0).IndexOf("20") = -1 Then
                            If M1.tuFields.Length > 2 Then m += 1 Else k += 1
                        End If
                    End If
                    If M1.tuFields.Length > 6 Then  ' at least two <tuv> segments
                        ' p holds the current trimmed line here, which is longer than 2
                        ' characters, so only zType gates this test. Only zType keeps its code
                        ' into later passes, because p is reloaded from the line at the top of
                        ' each pass.
                        If M1.tuFields(3).IndexOf("%") = -1 And (p.Length < 2 Or zType.Length < 2) And ii < 25 Then
                            If M1.tuFields(3).Length > 1 And M1.tuFields(3).Length < 7 And M1.tuFields(5).Length > 1 And M1.tuFields(5).Length < 7 Then
                                p = M1.tuFields(3).Substring(0, 2) : zType = M1.tuFields(5).Substring(0, 2)
                            End If
                        End If
                        a = 0
                        If M1.tuFields(0).Length > 7 And M1.tuFields(0).Length < 18 Then
                            If M1.tuFields(0) Like "*[=~]*" Or M1.tuFields(0).IndexOf("x0") > -1 Or M1.tuFields(0).IndexOf("xx") > -1 Then
                                a = 1 ' found a timecode
                            Else
                                If M1.tuFields(0).IndexOf("19") = 0 Or M1.tuFields(0).IndexOf("20") = 0 Then a = 1
                            End If
                        End If
                        If M1.tuFields(3).Length < 7 And M1.tuFields(5).Length < 7 And p.Length > 0 Then
                            If M1.tuFields(3).IndexOf(p, 0, StringComparison.OrdinalIgnoreCase) = 0 Or M1.tuFields(5).IndexOf(p, 0, StringComparison.OrdinalIgnoreCase) = 0 Then a = 1
                            If M1.tuFields(3).IndexOf(zType, 0, StringComparison.OrdinalIgnoreCase) = 0 Or M1.tuFields(5).IndexOf(zType, 0, StringComparison.OrdinalIgnoreCase) = 0 Then a = 1
                        End If
                        i += a
                    End If
                End If
                ' After 25 long lines, the scan jumps once to 40 elements before the end of M1.zh,
                ' provided it has more than 65. Raising j to 26 keeps the jump from repeating.
                If j = 25 Then
                    If M1.zh.Length > 65 Then ii = M1.zh.Length - 40 ' let's see the rest of the file
                    j += 1
                End If
                If j > 50 Then Exit For
            Next ii
            ' Small samples get a lower bar. With j = 6 and i = 2, i >= 2 sets i to 10, which
            ' clears 70%.
            If j < 10 And i >= (j / 3) Then i = 10 ' at least 1/3 of textblock paragraphs have a timecode
            If j < 5 And i > 0 Then i = 10 ' any timecode in a small file is a confident sign...

            ' Example: 40 long lines need more than 28 hits to count as type 1.
            If i > (j * 0.7) Then ' 70%
                M1.fnPtr(M1.fileChannel, 3) = 1 : M1.dgvColumnCount(M1.fileChannel) = 11
            Else
                M1.fnPtr(M1.fileChannel, 3) = 2 : M1.fnPtr(M1.fileChannel, 6) = 1 : M1.dgvColumnCount(M1.fileChannel) = 6

                ' Only the first two lines are searched for the header keys: first after a tab and
                ' "%", then after a tab and "!".
                i = M1.dataBlock.IndexOf(M1.w10, 9) + 1
                If i > 0 Then i = M1.dataBlock.IndexOf(M1.w10, i + 4 - 1) + 1

                If i > 0 Then
                    p = wMid(M1.dataBlock, 1, i) : zType = (M1.w09 & "%") : ii = 1
                    Do
                        i = p.IndexOf(zType & "L=") + 1
                        If i = 0 Then i = p.IndexOf(zType & "S=") + 1
                        If i = 0 Then i = p.IndexOf(zType & "Wordf", 0, StringComparison.OrdinalIgnoreCase) + 1
                        If i = 0 Then i = p.IndexOf(zType & "WFC", 0, StringComparison.OrdinalIgnoreCase) + 1
                        zType = (M1.w09 & "!")
                        If i > 0 Then Exit Do
                        ii += 1
                    Loop While ii <= 2
                End If
                ' Without header keys the grid gets 5 columns, or 2 when over 75% of long lines
                ' had two fields and under 40% had 3 to 6. With 40 lines that means k > 30 and m <
                ' 16.
                If i = 0 Then
                    M1.fnPtr(M1.fileChannel, 3) = 2 : M1.dgvColumnCount(M1.fileChannel) = 5 : M1.fnPtr(M1.fileChannel, 6) = 1
                    If k > (j * 0.75) And m < (j * 0.4) Then M1.dgvColumnCount(M1.fileChannel) = 2
                End If
                M1.flObject(M1.fileChannel).bSourceLang = "xx" : M1.flObject(M1.fileChannel).bTargetLang = "xx"
            End If
        End If
endOfTests:
        makeShortLang()

        If M1.fnPtr(M1.fileChannel, 3) = 3 Or M1.fnPtr(M1.fileChannel, 3) = 4 Or M1.fnPtr(M1.fileChannel, 3) = 5 Then
            M1.fnPtr(M1.fileChannel, 5) = 1 ' XML format
        Else
            M1.fnPtr(M1.fileChannel, 5) = 0 ' plain text format
        End If
        If M1.fnPtr(M1.fileChannel, 3) = 1 Then
            ' The "%L=" value (or "!L=" for type 2) is stored in fnPtr 7 only when it is longer
            ' than 7 characters and contains "0".
            p = findIniParam(M1.dataBlock, "%L=", M1.w09)
            If p.IndexOf("0") > -1 And p.Length > 7 Then M1.fnPtr(M1.fileChannel, 7) = wIntVal(p)
        End If
        If M1.fnPtr(M1.fileChannel, 3) = 2 Then
            p = findIniParam(M1.dataBlock, "!L=", M1.w09)
            If p.IndexOf("0") > -1 And p.Length > 7 Then M1.fnPtr(M1.fileChannel, 7) = wIntVal(p)
        End If
        ' This mapping runs last and wins. For type 2 it replaces the 5 or 2 columns picked in the
        ' plain-text branch with 6. Type 0 matches neither branch, so its column count and indexes
        ' stay as set earlier.
        If M1.fnPtr(M1.fileChannel, 3) = 2 Or M1.fnPtr(M1.fileChannel, 3) = 7 Or M1.fnPtr(M1.fileChannel, 3) = 4 Then
            M1.dgvColumnCount(M1.fileChannel) = 6
            M1.tuSourceIdx = 0 : M1.tuTargetIdx = 1
        Else
            If M1.fnPtr(M1.fileChannel, 3) = 5 Then M1.dgvColumnCount(M1.fileChannel) = 3 : M1.tuSourceIdx = 1 : M1.tuTargetIdx = 2
            If M1.fnPtr(M1.fileChannel, 3) = 1 Or M1.fnPtr(M1.fileChannel, 3) = 6 Or M1.fnPtr(M1.fileChannel, 3) = 3 Then ' WF extended format
                M1.tuSourceIdx = 4 : M1.tuTargetIdx = 6 : M1.dgvColumnCount(M1.fileChannel) = 12
            End If
        End If

    End Sub

    ''' <summary>
    ''' Resets the shared defaults, then applies the theme. A currentTheme other than 0, 1 or 2
    ''' leaves the theme colours from the previous call in place.
    ''' </summary>
    Public Sub setGridColor()

        ' Important notice: this is the only sub handling the root colors or colors shared
        ' by different objects (such as the concordance gray). Other color variables
        ' shouldn't be changed anywhere else in the code...

        M1.concordanceGrayColor = Color.FromArgb(255, 120, 120, 120)
        M1.editorBackgroundColor = Color.White
        M1.editorSourceColorBack = Color.Azure
        M1.editorTarget0ColorBack = Color.FromArgb(255, 225, 225, 225)  ' not translated
        M1.editorTargetFuzzyColorBack = Color.AntiqueWhite              ' 70-85% MT (SDLX)
        M1.editorTargetFuzzyColorBack = Color.LightGoldenrodYellow      ' 75-94%
        M1.editorTargetMTColorBack = Color.Bisque                       ' 85% MT (WF)
        M1.editorTarget100ColorBack = Color.FromArgb(255, 225, 254, 225) ' 0.96 green/95-99% fuzzy

        M1.editorTextForeColor = Color.Black
        M1.webSourceTerminology1 = htmlColor(Color.Turquoise)
        M1.webSourceTerminology2 = htmlColor(Color.LawnGreen)

        M1.termLightHighlight1 = "#C0FFEF" : M1.termLightHighlight2 = "#D0FFBC"
        M1.gridEditBackColor = Color.LightGoldenrodYellow

        Select Case M1.currentTheme

            Case 1  ' Night color theme
                M1.concordanceGrayColor = Color.LightGray
                M1.idleTabBackColor = Color.FromArgb(255, 1, 1, 1)
                M1.gridBackColor = Color.Black : M1.gridSelectedBackground = Color.FromArgb(40, 40, 120)
                M1.gridSelectionBackColor = Color.FromArgb(255, 230, 230, 230)
                M1.gridSelectionForeColor = Color.Black : M1.gridTextColor = Color.White
                M1.selectedTabBackColor = Color.FromArgb(80, 80, 80)
                M1.UItextColor = Color.FromArgb(230, 230, 230) : M1.highlightedTextBackground = Color.DarkGoldenrod
                DGV.ColumnHeadersDefaultCellStyle.BackColor = Color.Silver
                DGV.ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
                M1.buttonBackColor = Color.Black
                M1.dialogFormBackColor(0) = Color.FromArgb(20, 20, 75) : M1.dialogFormBackColor(1) = Color.FromArgb(70, 70, 140)
                M1.dialogControlBackColor = Color.Black : M1.dialogSecondBackColor = Color.FromArgb(45, 45, 45)
                M1.dialogInputForeColor = Color.White : M1.dialogInputBackColor = Color.Black
                M1.scrollButtonColor = Color.Black
                M1.gridEditBackColor = Color.LightBlue

            Case 2  ' Sandy color theme
                M1.idleTabBackColor = Color.Beige
                M1.selectedTabBackColor = Color.Bisque : M1.gridBackColor = Color.Wheat
                M1.gridSelectedBackground = Color.LightBlue
                M1.gridSelectionBackColor = Color.DarkOliveGreen
                M1.gridSelectionForeColor = Color.White : M1.gridTextColor = Color.FromArgb(80, 0, 0)
                M1.UItextColor = Color.FromArgb(70, 0, 0)
                M1.highlightedTextBackground = Color.DarkGoldenrod
                DGV.ColumnHeadersDefaultCellStyle.BackColor = Color.AntiqueWhite
                DGV.ColumnHeadersDefaultCellStyle.ForeColor = Color.DarkRed
                M1.buttonBackColor = Color.DarkKhaki
                M1.dialogFormBackColor(0) = Color.Azure : M1.dialogFormBackColor(1) = Color.FromArgb(170, 245, 245)
                M1.dialogControlBackColor = Color.Chocolate : M1.dialogSecondBackColor = Color.Wheat
                M1.dialogInputForeColor = Color.White : M1.dialogInputBackColor = Color.FromArgb(110, 38, 14)
                M1.scrollButtonColor = Color.DarkKhaki
                M1.gridEditBackColor = Color.Azure

            Case 0   ' Standard color theme
                M1.gridSelectedBackground = Color.FromArgb(180, 220, 220)
                M1.gridBackColor = Color.White : M1.gridSelectionBackColor = Color.FromArgb(220, 220, 220)
                M1.gridSelectionForeColor = Color.Black : M1.gridTextColor = Color.Black
                M1.selectedTabBackColor = Color.FromArgb(208, 208, 208)
                M1.idleTabBackColor = Color.FromArgb(254, 254, 254) : M1.UItextColor = Color.FromArgb(50, 50, 50)
                M1.highlightedTextBackground = Color.Yellow
                DGV.ColumnHeadersDefaultCellStyle.BackColor = Color.Black
                DGV.ColumnHeadersDefaultCellStyle.ForeColor = Color.Azure : M1.scrollButtonColor = Color.FromArgb(95, 95, 95)
                M1.buttonBackColor = Color.FromArgb(245, 245, 245)
                M1.dialogFormBackColor(1) = Color.Cornsilk : M1.dialogFormBackColor(0) = Color.FromArgb(170, 245, 245)
                M1.dialogInputForeColor = Color.Black : M1.dialogInputBackColor = Color.White
                M1.dialogControlBackColor = M1.dialogFormBackColor(0) : M1.dialogSecondBackColor = Color.Wheat

        End Select

        ' Example: a gridFontSize of 10 gives font-size:12px in bodyHTML.
        setFonts() 'This sub must be called first in order to set the gridFontSize and htmlFontsize variables

        M1.editorHTMLforecolor = htmlColor(M1.editorTextForeColor) : M1.webSourceBackHTMLColor = htmlColor(M1.editorSourceColorBack)

        ' The body background comes from idleTabBackColor, not gridBackColor; gridBackColor is
        ' used only by the table.
        M1.bodyHTML = "<body style=""padding: 8px; margin:0px; height:100%; zoom: 100%; background-color:" & htmlColor(M1.idleTabBackColor) & _
            "; color:" & htmlColor(M1.gridTextColor)
        M1.bodyHTML = M1.bodyHTML & "; font-size:" & CStr(M1.gridFontSize * 1.2) & "px; font-family:'Segoe UI','Geneva','Arial','Helvetica','Tahoma','Verdana','sans-serif';"">"
        M1.htmlDocTable = M1.htmlHeader & "</head>" & M1.bodyHTML & "<table id=""docTable"" width=""100%"" style=""background-color: " & htmlColor(M1.gridBackColor) & "; color: " & _
                htmlColor(M1.concordanceGrayColor) & "; border-collapse:collapse; padding:2px;"">"

        ' htmlDocTable was already built from the old htmlHeader above, so this style change
        ' reaches it only on a later call.
        If M1.fnPtr(M1.fileChannel, 3) = 5 Then
            ' Only a <style> tag of 11 to 23 characters is replaced.
            Dim cTag As String : cTag = M1.grabPairedTag(M1.htmlHeader, "<style", 1, 1, False)
            If cTag.Length > 10 And cTag.Length < 24 Then M1.htmlHeader = M1.wReplace(M1.htmlHeader, cTag, "<style type=""text/css"">.hl {background-color: yellow; color: black;}" & _
                  "button {color:red; border:none; background-color:transparent; text-align: center; font-weight: 750%; padding:0; user-select:none;}</style>", 0, 0, 0)
        End If
        ' These colours are fixed and do not follow the theme.
        With DataGridView2
            .RowsDefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
            .DefaultCellStyle.ForeColor = Color.DarkBlue : .DefaultCellStyle.BackColor = Color.Cornsilk
            .DefaultCellStyle.SelectionForeColor = Color.Cornsilk : .DefaultCellStyle.SelectionBackColor = Color.DarkBlue
            .RowsDefaultCellStyle.ForeColor = Color.DarkBlue : .RowsDefaultCellStyle.BackColor = Color.Cornsilk
            .RowsDefaultCellStyle.SelectionForeColor = Color.Cornsilk : .RowsDefaultCellStyle.SelectionBackColor = Color.DarkBlue
        End With

        ' Runs after every theme colour above has been assigned.
        setGridColorsAndFont(DGV)

    End Sub

    ' Measures the size of a text for rendering in a label of infinite size
    Public Function getTestSize(ByVal theText As String, Optional ByVal maximumWidth As Integer = -1, Optional maximumHeight As Integer = 600) As Size
        ' theText must not be Nothing, since reading .Length on it throws.
        With gridLabelTestSize
            ' Texts under 4 characters are measured by a fixed string of the same length: lengths
            ' 0 and 1 give "A", 2 gives "AL" and 3 gives "ALL". AutoSize and MaximumSize keep
            ' whatever the last longer call set.
            If theText.Length < 4 Then
                gridLabelTestSize.Text = "A".PadRight(theText.Length, "L"c)
            Else
                .AutoSize = True
                ' The default width also replaces any maximumHeight passed in with 48. The zero
                ' padding and missing border stay set for later calls.
                If maximumWidth = -1 Then
                    maximumWidth = 2800 : maximumHeight = 48 : .Padding = New Padding(0, 0, 0, 0) : .BorderStyle = BorderStyle.None
                End If
                .MaximumSize = New Size(maximumWidth, maximumHeight) : .Visible = True

                ' A trailing space drops the last two characters and adds ".": "abcd " (5) becomes
                ' "abc." (4).
                If theText(theText.Length - 1) = " " Then theText = theText.Substring(0, theText.Length - 2) & "."

                .Text = theText : .Visible = False
            End If
        End With
        Return gridLabelTestSize.Size
    End Function


End Class
