' Detects the format of the file open on the current channel, applies the colour theme, and
' measures text for the grid. guessFileType reads a first block with readBinaryText and works out
' the line-break style. It then tests the text in turn for a remote address, XML entry tags, a
' translation-unit layout and, failing those, tab-separated plain text. It records the outcome in
' shared AppState slots: fnPtr(channel, 3) as the format code, fnPtr(channel, 5) as the XML flag,
' plus entry tags, gridHeaderSize, column count and source/target field indices. setGridColor
' reads fnPtr(channel, 3) to adjust the HTML header, so its result depends on the format already
' found, and getTestSize sizes text with a hidden label.
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading.Thread

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Leaves its findings in AppState for the current channel. Codes 1 and 2 are tab-separated
    ''' text, 3, 4 and 5 are the XML entry layouts, and 6 or 7 apply to names containing "://". Once
    ''' the content tests start, XML that matches no tag set falls through to the plain-text scan,
    ''' so code 0 always ends as 1 or 2; the early exits leave the code as it was.
    ''' </summary>
    Public Sub guessFileType()
        Dim i As Integer, j As Integer, ii As Integer, zType As String, s As String, p As String, k As Integer
        Dim a As Integer, m As Integer
        p = "" : zType = ""
        ' Only a status of -1 or above 0 is analysed; 0 and anything below -1 return with all
        ' state untouched.
        If AppState.flObject(AppState.fileChannel).bStatus = 0 Or AppState.flObject(AppState.fileChannel).bStatus < -1 Then Exit Sub

        ' The default entry tags split on the w10 character; the XML branches below replace them.
        AppState.startEntryTag = AppState.w10 : AppState.endEntryTag = AppState.w10
        AppState.regExp(0) = "" : AppState.regExp(2) = "" : AppState.gridHeaderSize = 0 : AppState.fileUTF8Header = False

        ' The filter flag is held in k and zeroed during the first read, then restored once the
        ' line breaks have been counted.
        k = AppState.FilterIsApplied(AppState.fileChannel) : AppState.FilterIsApplied(AppState.fileChannel) = 0

        ' The start index of length minus 9, clamped to 0, limits the ".ptxlf" search to the last
        ' nine characters: a 20-character name is searched from index 11, and names of nine or
        ' fewer characters are searched whole.
        i = AppState.fileName(AppState.fileChannel, 0).Length - 8 : If i < 1 Then i = 1
        If AppState.fileName(AppState.fileChannel, 0).IndexOf(".ptxlf", i - 1, StringComparison.OrdinalIgnoreCase) > -1 Then AppState.fnPtr(AppState.fileChannel, 3) = 5

        ' Because the filter flag was just zeroed, this clears dataBlock for every name except one
        ' already marked as code 5, which keeps its text.
        If AppState.FilterIsApplied(AppState.fileChannel) < 1 And AppState.fnPtr(AppState.fileChannel, 3) <> 5 Then AppState.dataBlock = ""

        For i = 0 To 3
            AppState.propSel(i) = "" : AppState.descSel(i) = ""
        Next i
        For i = 0 To 20
            AppState.nCol(AppState.fileChannel, i) = ""
        Next i
        For i = 0 To 5
            AppState.dataBlockCache(i) = ""
        Next i
        ' The first read fills dataBlock; singleBlock and its pointer are saved around
        ' resetsingleBlock so the reset does not lose them.
        readBinaryText(0, False)
        p = AppState.singleBlock : zType = AppState.singleBlockPtr
        resetsingleBlock()
        AppState.singleBlock = p : AppState.singleBlockPtr = zType

        AppState.fileCR = AppState.w1310
        i = 0 : j = 0
        If AppState.dataBlock.Length < 12 Then Exit Sub
        ' Counts up to 100 w10 characters starting at index 9. ii is kept as a 1-based position,
        ' so wMid(…, ii - 1, 1) reads the character just before each one; IndexOf returning -1
        ' makes ii 0 and ends the loop.
        ii = AppState.dataBlock.IndexOf(AppState.w10, 9) + 1
        While i < 100 And ii > 1
            If AppState.wMid(AppState.dataBlock, ii - 1, 1) <> AppState.w13 Then j += 1
            ii = AppState.dataBlock.IndexOf(AppState.w10, ii) + 1 : i += 1
        End While
        ' When more than half of the sampled breaks lack a preceding w13, the bare w10 becomes the
        ' line break: 100 breaks with 51 bare gives 51 > 50.
        If j > (i / 2) Then AppState.fileCR = AppState.w10

        AppState.FilterIsApplied(AppState.fileChannel) = k

        ' A name containing "://" skips all content tests. Only codes 6 and 7 are allowed and
        ' anything else becomes 6; code 7 means fnPtr(channel, 6) = 1 with 6 columns, otherwise
        ' 11.
        If AppState.fileName(AppState.fileChannel, 0).IndexOf("://") > -1 Then
            AppState.fileBlockSize = 10001 : AppState.fnPtr(AppState.fileChannel, 5) = 0
            If AppState.fnPtr(AppState.fileChannel, 3) < 6 Or AppState.fnPtr(AppState.fileChannel, 3) > 7 Then AppState.fnPtr(AppState.fileChannel, 3) = 6
            If AppState.fnPtr(AppState.fileChannel, 3) = 7 Then AppState.fnPtr(AppState.fileChannel, 6) = 1 Else AppState.fnPtr(AppState.fileChannel, 6) = 0

            If AppState.fnPtr(AppState.fileChannel, 6) = 1 Then AppState.dgvColumnCount(AppState.fileChannel) = 6 Else AppState.dgvColumnCount(AppState.fileChannel) = 11
            AppState.startEntryTag = AppState.w10 : AppState.endEntryTag = AppState.w10
            Exit Sub
        End If

        ' Format code, XML flag and fnPtr(channel, 6) restart from 0 so each test below begins
        ' clean; a code 5 stored earlier is dropped here.
        AppState.fnPtr(AppState.fileChannel, 3) = 0
        AppState.fnPtr(AppState.fileChannel, 5) = 0
        AppState.fnPtr(AppState.fileChannel, 6) = 0

        ' A text flagged with bUnicode 1 and no byte-order mark is probed with isFileUTF8. If
        ' fileDetails(1) then names utf8, the flag switches to 3 and the file is read again before
        ' any tag search.
        If AppState.flObject(AppState.fileChannel).bUnicode = 1 And AppState.flObject(AppState.fileChannel).bBomSize = 0 Then
            isFileUTF8()
            If AppState.fileDetails(1).IndexOf("utf8", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                AppState.flObject(AppState.fileChannel).bUnicode = 3 : readBinaryText(0, False)
                AppState.fileDetails(1) = "UTF-8 (BOM-less)"
            End If
        End If

        ' The declaration search covers at most the first 1000 characters.
        If AppState.dataBlock.Length < 1000 Then i = AppState.dataBlock.Length Else i = 1000
        p = AppState.dataBlock.Substring(0, i)

        ' An XML declaration counts only if a "?>" follows one of the three markers; the format
        ' tests after it search the whole dataBlock.
        i = p.IndexOf("ml versio") : If i = -1 Then i = p.IndexOf("<xml ")
        If i = -1 Then i = p.IndexOf("<?xml ")
        If i > -1 Then i = p.IndexOf("?>", i)
        If i > -1 Then
            AppState.fnPtr(AppState.fileChannel, 5) = 1
            ' We may have a SDL TM
            If AppState.dataBlock.IndexOf("</tuv>") > -1 Then
                If AppState.dataBlock.IndexOf("</tu>") > -1 And AppState.dataBlock.IndexOf("</seg>") > -1 Then
                    AppState.fnPtr(AppState.fileChannel, 3) = 3 : AppState.startEntryTag = "<tu" : AppState.endEntryTag = "</tu>" : AppState.startOfSeg = "<seg"
                    AppState.dgvColumnCount(AppState.fileChannel) = 11
                End If
            End If
            ' ...or a concordance file with a XML structure
            If AppState.dataBlock.IndexOf("</conceptEntry>") > -1 Or AppState.dataBlock.IndexOf("</termEntry>") > -1 Then
                If AppState.dataBlock.IndexOf("</term>") > -1 Then
                    AppState.fnPtr(AppState.fileChannel, 3) = 4 : AppState.fnPtr(AppState.fileChannel, 6) = 1 : AppState.startEntryTag = "<conceptEntry" : AppState.endEntryTag = "</conceptEntry>"
                    If AppState.dataBlock.IndexOf("<termEntry") > -1 And AppState.dataBlock.IndexOf("<conceptEntry") = -1 Then AppState.startEntryTag = "<termEntry" : AppState.endEntryTag = "</termEntry>"
                    AppState.startOfSeg = "<term" : AppState.dgvColumnCount(AppState.fileChannel) = 6
                End If
            End If
            ' ... or a XLIFF file
            If AppState.dataBlock.IndexOf("</trans-unit") > -1 And AppState.dataBlock.IndexOf("<source") > -1 Then
                AppState.fnPtr(AppState.fileChannel, 3) = 5 : AppState.startEntryTag = "<trans-unit" : AppState.endEntryTag = "</trans-unit>" : AppState.startOfSeg = "<source"
                AppState.dgvColumnCount(AppState.fileChannel) = 3

                AppState.fileBlockSize = 20000000
                s = AppState.grabTag(AppState.dataBlock, "<file", 1, 1, 0)
                p = findIniParam(s, "source-language=", AppState.w34)
                AppState.userSourceLang = p
                p = findIniParam(s, "target-language=", AppState.w34)
                AppState.userTargetLang = p
                AppState.flObject(AppState.fileChannel).bSourceLang = AppState.userSourceLang
                AppState.flObject(AppState.fileChannel).bTargetLang = AppState.userTargetLang
                If AppState.flObject(AppState.fileChannel).bSourceLang.Length < 2 Or AppState.flObject(AppState.fileChannel).bTargetLang.IndexOf("xx") > -1 _
                    Or AppState.flObject(AppState.fileChannel).bTargetLang.Length < 2 Then getLanguages()
                AppState.userSourceLang = AppState.flObject(AppState.fileChannel).bSourceLang : AppState.userTargetLang = AppState.flObject(AppState.fileChannel).bTargetLang

                ' The cache is emptied and the file read again with the larger block size; the
                ' jump to endOfTests then skips the encoding check and the per-format setup below.
                For i = 0 To 5
                    AppState.dataBlockCache(i) = ""
                Next i
                If AppState.FilterIsApplied(AppState.fileChannel) < 1 Then AppState.dataBlock = ""
                readBinaryText(0, True)
                GoTo endOfTests
            End If
        End If

        ' For XML, the header excerpt ends at the first of these markers, tried in this order. i
        ' is a 1-based length, so a marker at index 300 takes 301 characters and no marker at all
        ' takes 1000.
        If AppState.fnPtr(AppState.fileChannel, 5) = 1 Then
            i = AppState.dataBlock.IndexOf("</tuv>") + 1 ' Trados TM
            If i = 0 Then i = AppState.dataBlock.IndexOf("<martif") + 1 ' ...else test for TeaM
            If i = 0 Then i = AppState.dataBlock.IndexOf("<tbx") + 1
            If i = 0 Then i = AppState.dataBlock.IndexOf("<termEntry") + 1
            If i = 0 Then i = AppState.dataBlock.IndexOf("<conceptEntry") + 1
            If i = 0 Then i = AppState.dataBlock.IndexOf("<body") + 1
            If i = 0 Then i = AppState.dataBlock.IndexOf("</header") + 1
            If i = 0 Then i = 1000

            p = AppState.wMid(AppState.dataBlock, 1, i) : ListReplace(p, "':"", =:=,= :=,"" :"", "":""", 0) : AppState.fileUTF8Header = False

            ' A utf-8 declaration on a text with bUnicode 1 switches it to 3 and sets
            ' fileUTF8Header.
            j = p.IndexOf("datatype=""utf-8", 0, StringComparison.OrdinalIgnoreCase) + 1
            If j = 0 Then j = p.IndexOf("encoding=""utf-8", 0, StringComparison.OrdinalIgnoreCase) + 1
            If j > 0 And AppState.flObject(AppState.fileChannel).bUnicode = 1 Then AppState.flObject(AppState.fileChannel).bUnicode = 3 : AppState.fileUTF8Header = True

            ' An even bUnicode combined with a utf-8 declaration triggers a warning. s holds up to
            ' 200 characters from the declaration, trimmed by truncateStr at w13 and at the
            ' quote-plus-space pair, for the message; answering No closes the file and ends the
            ' application.
            If j > 0 And (AppState.flObject(AppState.fileChannel).bUnicode Mod 2) = 0 Then
                s = AppState.wMid(p, j, 200) : truncateStr(s, AppState.w13, 0, 0) : truncateStr(s, (AppState.w34 & " "), 0, 0)

                p = AppState.fileName(AppState.fileChannel, 0) & AppState.w1310 & AppState.w1310 & "specifies UTF-8 as encoding in its header, however, its encoding is UTF-16. See the header's extract here:"
                p = p & AppState.w1310 & AppState.w1310 & New String(" "c, 8) & "(...) " & s & " (...)"
                p = p & AppState.w1310 & AppState.w1310 & "Click 'Yes' to continue treating the file as UTF-16 (recommended), 'No' to abort, quit the application, and fix the problem."
                If AppState.WfMessageBox(p, 4, "Encoding problem detected") = DialogResult.No Then closeBinaryFile() : AppState.startEntryTag = "" : End
                If j > 0 And AppState.flObject(AppState.fileChannel).bUnicode = 1 Then AppState.flObject(AppState.fileChannel).bUnicode = 3
            End If
        End If

        If AppState.fnPtr(AppState.fileChannel, 3) = 3 Then
            ' The grid header spans up to the "<body" index plus 7; without <body the value is 6.
            AppState.gridHeaderSize = AppState.dataBlock.IndexOf("<body", 0, StringComparison.OrdinalIgnoreCase) + 7
            AppState.fnPtr(AppState.fileChannel, 3) = 3 : AppState.startEntryTag = "<tu" : AppState.endEntryTag = "</tu>" : AppState.startOfSeg = "<seg"
            AppState.dgvColumnCount(AppState.fileChannel) = 11

            ' The saved property selection fills at most four propSel slots and stops at the first
            ' empty field. It is used only when it contains a tab, and "!EMPTY!" counts as no
            ' selection.
            p = AppState.propSelected(AppState.fileChannel) : If p.IndexOf("!EMPTY!") > -1 Then p = ""
            If p.IndexOf(AppState.w09) > -1 Then
                AppState.zh = p.Split(AppState.cTab)
                For i = 0 To AppState.zh.Length - 1
                    If AppState.zh(i).Length < 1 Or i > 3 Then Exit For
                    AppState.propSel(i) = AppState.zh(i)
                Next i
            End If

            ' Collect or verify source/target language information:
            If AppState.flObject(AppState.fileChannel).bSourceLang Is Nothing Then AppState.flObject(AppState.fileChannel).bSourceLang = ""
            If AppState.flObject(AppState.fileChannel).bTargetLang Is Nothing Then AppState.flObject(AppState.fileChannel).bTargetLang = ""
            ' Languages are requested only when languageReset is False and either code is shorter
            ' than two characters; Nothing is first turned into "" so the length checks can run.
            If AppState.languageReset = False And (AppState.flObject(AppState.fileChannel).bSourceLang.Length < 2 Or AppState.flObject(AppState.fileChannel).bTargetLang.Length < 2) Then getLanguages()

        ElseIf AppState.fnPtr(AppState.fileChannel, 3) = 4 Then
            ' XML dictionary file from SDLX:
            AppState.dgvColumnCount(AppState.fileChannel) = 5 ' set most common value
            ' The header size is the 1-based index of the first marker found plus 6; when none is
            ' present gridHeaderSize keeps the 0 set at the start.
            i = AppState.dataBlock.IndexOf("<martif", 0, StringComparison.OrdinalIgnoreCase) + 1
            If i = 0 Then i = AppState.dataBlock.IndexOf("<tbxHeader", 0, StringComparison.OrdinalIgnoreCase) + 1
            If i = 0 Then i = AppState.dataBlock.IndexOf("<term", 0, StringComparison.OrdinalIgnoreCase) + 1
            If i > 0 Then AppState.gridHeaderSize = i + 6

            ' Mirrors the earlier XML test: <termEntry> is used only when no <conceptEntry> exists
            ' anywhere in the block.
            If AppState.dataBlock.IndexOf("<termEntry", 0, StringComparison.OrdinalIgnoreCase) > -1 And _
                AppState.dataBlock.IndexOf("<conceptEntry", 0, StringComparison.OrdinalIgnoreCase) = -1 Then
                AppState.startEntryTag = "<termEntry" : AppState.endEntryTag = "</termEntry>" : AppState.startOfSeg = "<term"
            Else
                AppState.startEntryTag = "<conceptEntry" : AppState.endEntryTag = "</conceptEntry>"
            End If

            ' The same four-slot split as propSel, fed from the description selection into
            ' descSel.
            p = AppState.descSelected(AppState.fileChannel) : If p.IndexOf("!EMPTY!") > -1 Then p = ""
            If p.IndexOf(AppState.w09) > -1 Then
                AppState.zh = p.Split(AppState.cTab)
                For i = 0 To AppState.zh.Length - 1
                    If AppState.zh(i).Length < 1 Or i > 3 Then Exit For
                    AppState.descSel(i) = AppState.zh(i)
                Next i
            End If

        ElseIf AppState.fnPtr(AppState.fileChannel, 3) = 0 Then
            ' Reached for plain text and for XML that matched no tag set. gridHeaderSize is the
            ' 1-based position of the first w10 at or after position i + 8, where i is the first
            ' non-whitespace position, so the first line is treated as a header.
            AppState.startEntryTag = AppState.w10 : AppState.endEntryTag = AppState.w10

            i = 1 : moveCursorOverWhiteSpaces(i, 1) ' NB! TextBlock may begin with a control character
            AppState.gridHeaderSize = AppState.dataBlock.IndexOf(AppState.w10, i + 8 - 1) + 1
            ' After wReplace swaps w13 for w10, both break styles are sampled the same way.
            p = wReplace(AppState.dataBlock, AppState.w13, AppState.w10, 0, 0, 0) : If p Is Nothing Then p = ""

            ' Texts over 50000 characters are cut to about the first 25000 and the last 25000,
            ' each ending on a line boundary and joined with w1310, so the sample covers both ends
            ' of the file.
            If p.Length > 50000 Then   ' More lines, better statistical assumptions
                i = p.IndexOf(AppState.w10, 24999) + 2
                ii = p.IndexOf(AppState.w10, p.Length - 25000 - 1) + 2
                p = wMid(p, 1, i) & AppState.w1310 & wMid(p, ii, -1)
            End If
            catTool.singleParagraphs(p, False, False)
            ' The loop below starts at element 1, so element 0, the first line, never votes.
            zh = (p & AppState.w13).Split(AppState.w13)

            p = "" : zType = ""
            i = 0 : j = 0 : k = 0 : m = 0

            For ii = 1 To zh.Length - 1
                If zh(ii) Is Nothing Then zh(ii) = ""
                ' p is the trimmed line. Only lines longer than two characters are sampled, and
                ' only those longer than six count in j.
                p = zh(ii) : trimWhiteSpaces(p, "", 0)

                If p.Length > 2 Then
                    If zh(ii).Length > 6 Then  ' WF Tmdb
                        j += 1 : trimWhiteSpaces(zh(ii), "", 0) : AppState.tuFields = zh(ii).Split(AppState.cTab)
                    Else
                        ' Short lines get a trailing tab so the split yields at least two fields.
                        AppState.tuFields = (zh(ii) & AppState.w09).Split(AppState.cTab)
                    End If
                    ' Lines of 2 to 6 fields whose first field lacks "20" are tallied: three or
                    ' more fields in m, exactly two in k.
                    If AppState.tuFields.Length > 1 And AppState.tuFields.Length < 7 Then
                        If AppState.tuFields(0).IndexOf("20") = -1 Then
                            If AppState.tuFields.Length > 2 Then m += 1 Else k += 1
                        End If
                    End If
                    If AppState.tuFields.Length > 6 Then  ' at least two <tuv> segments
                        ' Within the first 25 elements, the first two characters of fields 3 and 5
                        ' are kept as codes once. This happens when both fields are 2 to 6
                        ' characters long and field 3 has no "%".
                        If AppState.tuFields(3).IndexOf("%") = -1 And (p.Length < 2 Or zType.Length < 2) And ii < 25 Then
                            If AppState.tuFields(3).Length > 1 And AppState.tuFields(3).Length < 7 And AppState.tuFields(5).Length > 1 And AppState.tuFields(5).Length < 7 Then
                                p = AppState.tuFields(3).Substring(0, 2) : zType = AppState.tuFields(5).Substring(0, 2)
                            End If
                        End If
                        a = 0
                        ' A line scores a = 1 when field 0 is 8 to 17 characters long and either
                        ' contains = or ~, "x0" or "xx", or starts with 19 or 20; "20190312~1403",
                        ' for example, scores. It also scores when fields 3 or 5, both under seven
                        ' characters, start with p or zType, and i sums the scores.
                        If AppState.tuFields(0).Length > 7 And AppState.tuFields(0).Length < 18 Then
                            If AppState.tuFields(0) Like "*[=~]*" Or AppState.tuFields(0).IndexOf("x0") > -1 Or AppState.tuFields(0).IndexOf("xx") > -1 Then
                                a = 1 ' found a timecode
                            Else
                                If AppState.tuFields(0).IndexOf("19") = 0 Or AppState.tuFields(0).IndexOf("20") = 0 Then a = 1
                            End If
                        End If
                        If AppState.tuFields(3).Length < 7 And AppState.tuFields(5).Length < 7 And p.Length > 0 Then
                            If AppState.tuFields(3).IndexOf(p, 0, StringComparison.OrdinalIgnoreCase) = 0 Or AppState.tuFields(5).IndexOf(p, 0, StringComparison.OrdinalIgnoreCase) = 0 Then a = 1
                            If AppState.tuFields(3).IndexOf(zType, 0, StringComparison.OrdinalIgnoreCase) = 0 Or AppState.tuFields(5).IndexOf(zType, 0, StringComparison.OrdinalIgnoreCase) = 0 Then a = 1
                        End If
                        i += a
                    End If
                End If
                ' After 25 long lines, the scan jumps once to 40 elements before the end of AppState.zh,
                ' provided it has more than 65. Raising j to 26 keeps the jump from repeating.
                If j = 25 Then
                    If AppState.zh.Length > 65 Then ii = AppState.zh.Length - 40 ' let's see the rest of the file
                    j += 1
                End If
                If j > 50 Then Exit For
            Next ii
            ' Worked case: 6 long lines with 2 scored gives 2 >= 2, so i becomes 10 and passes the
            ' 70% test. With fewer than five long lines, one score is enough.
            If j < 10 And i >= (j / 3) Then i = 10 ' at least 1/3 of textblock paragraphs have a timecode
            If j < 5 And i > 0 Then i = 10 ' any timecode in a small file is a confident sign...

            ' Example: j = 40 needs i above 28 to give code 1.
            If i > (j * 0.7) Then ' 70%
                AppState.fnPtr(AppState.fileChannel, 3) = 1 : AppState.dgvColumnCount(AppState.fileChannel) = 11
            Else
                ' Otherwise the file gets code 2 with fnPtr(channel, 6) = 1, and its languages are
                ' set to "xx" below.
                AppState.fnPtr(AppState.fileChannel, 3) = 2 : AppState.fnPtr(AppState.fileChannel, 6) = 1 : AppState.dgvColumnCount(AppState.fileChannel) = 6

                ' The marker search covers dataBlock up to the second w10 found at or after index
                ' 9, with the second at least four characters past the first.
                i = AppState.dataBlock.IndexOf(AppState.w10, 9) + 1
                If i > 0 Then i = AppState.dataBlock.IndexOf(AppState.w10, i + 4 - 1) + 1

                If i > 0 Then
                    p = wMid(AppState.dataBlock, 1, i) : zType = (AppState.w09 & "%") : ii = 1
                    ' Runs two passes: the first looks for tab-"%" followed by L=, S=, Wordf or
                    ' WFC, the second for tab-"!" with the same endings. The first hit leaves i
                    ' above 0 and stops the loop.
                    Do
                        i = p.IndexOf(zType & "L=") + 1
                        If i = 0 Then i = p.IndexOf(zType & "S=") + 1
                        If i = 0 Then i = p.IndexOf(zType & "Wordf", 0, StringComparison.OrdinalIgnoreCase) + 1
                        If i = 0 Then i = p.IndexOf(zType & "WFC", 0, StringComparison.OrdinalIgnoreCase) + 1
                        zType = (AppState.w09 & "!")
                        If i > 0 Then Exit Do
                        ii += 1
                    Loop While ii <= 2
                End If
                If i = 0 Then
                    AppState.fnPtr(AppState.fileChannel, 3) = 2 : AppState.dgvColumnCount(AppState.fileChannel) = 5 : AppState.fnPtr(AppState.fileChannel, 6) = 1
                    If k > (j * 0.75) And m < (j * 0.4) Then AppState.dgvColumnCount(AppState.fileChannel) = 2
                End If
                AppState.flObject(AppState.fileChannel).bSourceLang = "xx" : AppState.flObject(AppState.fileChannel).bTargetLang = "xx"
            End If
        End If
endOfTests:
        ' Runs on every path, including the jump from the trans-unit branch.
        makeShortLang()

        ' The XML flag is recomputed from the final code.
        If AppState.fnPtr(AppState.fileChannel, 3) = 3 Or AppState.fnPtr(AppState.fileChannel, 3) = 4 Or AppState.fnPtr(AppState.fileChannel, 3) = 5 Then
            AppState.fnPtr(AppState.fileChannel, 5) = 1 ' XML format
        Else
            AppState.fnPtr(AppState.fileChannel, 5) = 0 ' plain text format
        End If
        ' Codes 1 and 2 read a "%L=" or "!L=" value ending at a tab. Only a value longer than
        ' seven characters that contains "0" is converted with wIntVal into fnPtr(channel, 7).
        If AppState.fnPtr(AppState.fileChannel, 3) = 1 Then
            p = findIniParam(AppState.dataBlock, "%L=", AppState.w09)
            If p.IndexOf("0") > -1 And p.Length > 7 Then AppState.fnPtr(AppState.fileChannel, 7) = wIntVal(p)
        End If
        If AppState.fnPtr(AppState.fileChannel, 3) = 2 Then
            p = findIniParam(AppState.dataBlock, "!L=", AppState.w09)
            If p.IndexOf("0") > -1 And p.Length > 7 Then AppState.fnPtr(AppState.fileChannel, 7) = wIntVal(p)
        End If
        ' Sets the final layout per code: 2, 4 and 7 give 6 columns with source and target fields
        ' 0 and 1; 5 gives 3 columns with fields 1 and 2; 1, 3 and 6 give 12 columns with fields 4
        ' and 6. This replaces any column count set earlier.
        If AppState.fnPtr(AppState.fileChannel, 3) = 2 Or AppState.fnPtr(AppState.fileChannel, 3) = 7 Or AppState.fnPtr(AppState.fileChannel, 3) = 4 Then
            AppState.dgvColumnCount(AppState.fileChannel) = 6
            AppState.tuSourceIdx = 0 : AppState.tuTargetIdx = 1
        Else
            If AppState.fnPtr(AppState.fileChannel, 3) = 5 Then AppState.dgvColumnCount(AppState.fileChannel) = 3 : AppState.tuSourceIdx = 1 : AppState.tuTargetIdx = 2
            If AppState.fnPtr(AppState.fileChannel, 3) = 1 Or AppState.fnPtr(AppState.fileChannel, 3) = 6 Or AppState.fnPtr(AppState.fileChannel, 3) = 3 Then ' WF extended format
                AppState.tuSourceIdx = 4 : AppState.tuTargetIdx = 6 : AppState.dgvColumnCount(AppState.fileChannel) = 12
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every call first restores the shared base colours, then currentTheme 0, 1 or 2 sets the
    ''' grid, tab, dialog and header colours. Any other value leaves those theme fields unchanged.
    ''' </summary>
    Public Sub setGridColor()

        ' Important notice: this is the only sub handling the root colors or colors shared
        ' by different objects (such as the concordance gray). Other color variables
        ' shouldn't be changed anywhere else in the code...

        AppState.concordanceGrayColor = Color.FromArgb(255, 120, 120, 120)
        AppState.editorBackgroundColor = Color.White
        AppState.editorSourceColorBack = Color.Azure
        AppState.editorTarget0ColorBack = Color.FromArgb(255, 225, 225, 225)  ' not translated
        AppState.editorTargetFuzzyColorBack = Color.AntiqueWhite              ' 70-85% MT (SDLX)
        AppState.editorTargetFuzzyColorBack = Color.LightGoldenrodYellow      ' 75-94%
        AppState.editorTargetMTColorBack = Color.Bisque                       ' 85% MT (WF)
        AppState.editorTarget100ColorBack = Color.FromArgb(255, 225, 254, 225) ' 0.96 green/95-99% fuzzy

        AppState.editorTextForeColor = Color.Black
        ' The terminology highlights are stored as HTML colour strings rather than Color values.
        AppState.webSourceTerminology1 = htmlColor(Color.Turquoise)
        AppState.webSourceTerminology2 = htmlColor(Color.LawnGreen)

        AppState.termLightHighlight1 = "#C0FFEF" : AppState.termLightHighlight2 = "#D0FFBC"
        AppState.gridEditBackColor = Color.LightGoldenrodYellow

        Select Case AppState.currentTheme

            Case 1  ' Night color theme
                AppState.concordanceGrayColor = Color.LightGray
                AppState.idleTabBackColor = Color.FromArgb(255, 1, 1, 1)
                AppState.gridBackColor = Color.Black : AppState.gridSelectedBackground = Color.FromArgb(40, 40, 120)
                AppState.gridSelectionBackColor = Color.FromArgb(255, 230, 230, 230)
                AppState.gridSelectionForeColor = Color.Black : AppState.gridTextColor = Color.White
                AppState.selectedTabBackColor = Color.FromArgb(80, 80, 80)
                AppState.UItextColor = Color.FromArgb(230, 230, 230) : AppState.highlightedTextBackground = Color.DarkGoldenrod
                DGV.ColumnHeadersDefaultCellStyle.BackColor = Color.Silver
                DGV.ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
                AppState.buttonBackColor = Color.Black
                AppState.dialogFormBackColor(0) = Color.FromArgb(20, 20, 75) : AppState.dialogFormBackColor(1) = Color.FromArgb(70, 70, 140)
                AppState.dialogControlBackColor = Color.Black : AppState.dialogSecondBackColor = Color.FromArgb(45, 45, 45)
                AppState.dialogInputForeColor = Color.White : AppState.dialogInputBackColor = Color.Black
                AppState.scrollButtonColor = Color.Black
                AppState.gridEditBackColor = Color.LightBlue

            Case 2  ' Sandy color theme
                AppState.idleTabBackColor = Color.Beige
                AppState.selectedTabBackColor = Color.Bisque : AppState.gridBackColor = Color.Wheat
                AppState.gridSelectedBackground = Color.LightBlue
                AppState.gridSelectionBackColor = Color.DarkOliveGreen
                AppState.gridSelectionForeColor = Color.White : AppState.gridTextColor = Color.FromArgb(80, 0, 0)
                AppState.UItextColor = Color.FromArgb(70, 0, 0)
                AppState.highlightedTextBackground = Color.DarkGoldenrod
                DGV.ColumnHeadersDefaultCellStyle.BackColor = Color.AntiqueWhite
                DGV.ColumnHeadersDefaultCellStyle.ForeColor = Color.DarkRed
                AppState.buttonBackColor = Color.DarkKhaki
                AppState.dialogFormBackColor(0) = Color.Azure : AppState.dialogFormBackColor(1) = Color.FromArgb(170, 245, 245)
                AppState.dialogControlBackColor = Color.Chocolate : AppState.dialogSecondBackColor = Color.Wheat
                AppState.dialogInputForeColor = Color.White : AppState.dialogInputBackColor = Color.FromArgb(110, 38, 14)
                AppState.scrollButtonColor = Color.DarkKhaki
                AppState.gridEditBackColor = Color.Azure

            Case 0   ' Standard color theme
                AppState.gridSelectedBackground = Color.FromArgb(180, 220, 220)
                AppState.gridBackColor = Color.White : AppState.gridSelectionBackColor = Color.FromArgb(220, 220, 220)
                AppState.gridSelectionForeColor = Color.Black : AppState.gridTextColor = Color.Black
                AppState.selectedTabBackColor = Color.FromArgb(208, 208, 208)
                AppState.idleTabBackColor = Color.FromArgb(254, 254, 254) : AppState.UItextColor = Color.FromArgb(50, 50, 50)
                AppState.highlightedTextBackground = Color.Yellow
                DGV.ColumnHeadersDefaultCellStyle.BackColor = Color.Black
                DGV.ColumnHeadersDefaultCellStyle.ForeColor = Color.Azure : AppState.scrollButtonColor = Color.FromArgb(95, 95, 95)
                AppState.buttonBackColor = Color.FromArgb(245, 245, 245)
                AppState.dialogFormBackColor(1) = Color.Cornsilk : AppState.dialogFormBackColor(0) = Color.FromArgb(170, 245, 245)
                AppState.dialogInputForeColor = Color.Black : AppState.dialogInputBackColor = Color.White
                AppState.dialogControlBackColor = AppState.dialogFormBackColor(0) : AppState.dialogSecondBackColor = Color.Wheat

        End Select

        setFonts() 'This sub must be called first in order to set the gridFontSize and htmlFontsize variables

        ' HTML forms of the editor text and source background colours, derived after the theme is
        ' applied.
        AppState.editorHTMLforecolor = htmlColor(AppState.editorTextForeColor) : AppState.webSourceBackHTMLColor = htmlColor(AppState.editorSourceColorBack)

        ' The body style uses the idle tab colour and the grid text colour, with a font size of
        ' gridFontSize * 1.2 pixels, so a gridFontSize of 10 writes "12px".
        AppState.bodyHTML = "<body style=""padding: 8px; margin:0px; height:100%; zoom: 100%; background-color:" & htmlColor(AppState.idleTabBackColor) & _
            "; color:" & htmlColor(AppState.gridTextColor)
        AppState.bodyHTML = AppState.bodyHTML & "; font-size:" & CStr(AppState.gridFontSize * 1.2) & "px; font-family:'Segoe UI','Geneva','Arial','Helvetica','Tahoma','Verdana','sans-serif';"">"
        ' htmlDocTable joins htmlHeader, the body and an opening docTable table with the grid
        ' background and concordance-gray text; the table tag is left open.
        AppState.htmlDocTable = AppState.htmlHeader & "</head>" & AppState.bodyHTML & "<table id=""docTable"" width=""100%"" style=""background-color: " & htmlColor(AppState.gridBackColor) & "; color: " & _
                htmlColor(AppState.concordanceGrayColor) & "; border-collapse:collapse; padding:2px;"">"

        ' For code 5 only, a short <style element in htmlHeader, 11 to 23 characters as grabbed,
        ' is swapped for rules that style .hl highlights and buttons.
        If AppState.fnPtr(AppState.fileChannel, 3) = 5 Then
            Dim cTag As String : cTag = AppState.grabPairedTag(AppState.htmlHeader, "<style", 1, 1, False)
            If cTag.Length > 10 And cTag.Length < 24 Then AppState.htmlHeader = AppState.wReplace(AppState.htmlHeader, cTag, "<style type=""text/css"">.hl {background-color: yellow; color: black;}" & _
                  "button {color:red; border:none; background-color:transparent; text-align: center; font-weight: 750%; padding:0; user-select:none;}</style>", 0, 0, 0)
        End If
        ' DataGridView2 uses fixed colours whatever the theme.
        With DataGridView2
            .RowsDefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
            .DefaultCellStyle.ForeColor = Color.DarkBlue : .DefaultCellStyle.BackColor = Color.Cornsilk
            .DefaultCellStyle.SelectionForeColor = Color.Cornsilk : .DefaultCellStyle.SelectionBackColor = Color.DarkBlue
            .RowsDefaultCellStyle.ForeColor = Color.DarkBlue : .RowsDefaultCellStyle.BackColor = Color.Cornsilk
            .RowsDefaultCellStyle.SelectionForeColor = Color.Cornsilk : .RowsDefaultCellStyle.SelectionBackColor = Color.DarkBlue
        End With

        ' Applied last, once all AppState colour and font values are set.
        setGridColorsAndFont(DGV)

    End Sub

    ' Measures the size of a text for rendering in a label of infinite size
    Public Function getTestSize(ByVal theText As String, Optional ByVal maximumWidth As Integer = -1, Optional maximumHeight As Integer = 600) As Size
        ' Texts under four characters are replaced by "A" padded with "L" to the same length, with
        ' a minimum of one character ("" becomes "A", "ab" becomes "AL"). That branch leaves the
        ' label's size limits as they were.
        With gridLabelTestSize
            If theText.Length < 4 Then
                gridLabelTestSize.Text = "A".PadRight(theText.Length, "L"c)
            Else
                .AutoSize = True
                ' The default width of -1 also forces maximumHeight to 48 and removes padding and
                ' border; an explicit width keeps the given height and the label's current
                ' padding.
                If maximumWidth = -1 Then
                    maximumWidth = 2800 : maximumHeight = 48 : .Padding = New Padding(0, 0, 0, 0) : .BorderStyle = BorderStyle.None
                End If
                .MaximumSize = New Size(maximumWidth, maximumHeight) : .Visible = True

                ' A trailing space is replaced by a period, and the character before it is dropped
                ' too: "word " becomes "wor.".
                If theText(theText.Length - 1) = " " Then theText = theText.Substring(0, theText.Length - 2) & "."

                ' The label is visible while its limits change and hidden again once the text is
                ' set; the returned Size is read after this.
                .Text = theText : .Visible = False
            End If
        End With
        Return gridLabelTestSize.Size
    End Function


End Class
