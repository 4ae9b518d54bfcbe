' Works out the format of the file open on fileChannel and sets the form's theme colours.
' guessFileType reads a sample into dataBlock with readBinaryText and counts its line endings. It
' then tests the sample in order for a web address, XML translation-unit tags, XML term-entry
' tags, XML trans-unit tags, or else tab-separated lines whose field patterns are scored. The
' result goes into fnPtr(fileChannel, 3), the entry and segment tags, dgvColumnCount and the
' source and target field indices, all of them form-level state. setGridColor fills shared colour
' fields from currentTheme, builds the HTML body and table prefixes from those colours, and
' restyles both grids.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns nothing and reports only through shared fields. A status of 0 or below -1 leaves
    ''' every field untouched; a sample under 12 characters leaves the line-feed tags and the
    ''' emptied selection arrays set by the reset below.
    ''' </summary>
    Sub guessFileType()

        Dim pos, tuCount, countCR, newCR, newValue, twoFieldCount As Integer
        Dim strText, str2 As String
        strText = "" : str2 = ""

        If flObject(fileChannel).bStatus = 0 Or flObject(fileChannel).bStatus < -1 Then Exit Sub
        ' Line feed is the default entry delimiter; only a recognised XML layout replaces it.
        startEntryTag = w10 : endEntryTag = w10
        regExp(0) = "" : regExp(2) = ""
        gridHeaderSize = 0 : fileUTF8Header = False

        ' The filter value is saved and zeroed so the sample is read unfiltered; it is put back
        ' once the line-ending count is done.
        newValue = FilterIsApplied(fileChannel)         ' so that sample of mdf is not read with a filter
        FilterIsApplied(fileChannel) = 0
        ' Only the tail of the name is searched: for a 20-character name pos is 12 and the search
        ' starts at index 11. Names of 8 characters or fewer are clamped so the search starts at
        ' index 0.
        pos = fileName(fileChannel, 0).Length - 8   ' Store the file type
        If pos < 1 Then pos = 1
        If fileName(fileChannel, 0).IndexOf(".ptxlf", pos - 1, StringComparison.OrdinalIgnoreCase) > -1 Then fnPtr(fileChannel, 3) = 5

        ' With the filter just zeroed, dataBlock is kept only when the name marked the file as
        ' type 5.
        If FilterIsApplied(fileChannel) < 1 And fnPtr(fileChannel, 3) <> 5 Then dataBlock = ""
        For pos = 0 To 3 : propSel(pos) = "" : descSel(pos) = "" : Next pos    ' Reset the manual field declarations
        For pos = 0 To 20 : nCol(fileChannel, pos) = "" : Next pos  ' Reset the pre-prepared translation grid column selections
        For pos = 0 To 5 : dataBlockCache(pos) = "" : Next pos                  ' tu Reader's buffer

        readBinaryText(0, False)
        ' singleBlock and singleBlockPtr are saved before resetsingleBlock and restored after it,
        ' so the values from this read are kept.
        strText = singleBlock : str2 = singleBlockPtr
        resetsingleBlock()
        singleBlock = strText : singleBlockPtr = str2
        ' CR+LF is assumed unless the count below shows that most line feeds stand alone.
        fileCR = w1310

        countCR = 0 : tuCount = 0

        If dataBlock.Length < 12 Then Exit Sub  ' basic tests: if it is too short...
        ' tuCount counts line feeds not preceded by w13 and countCR counts every line feed, up to
        ' 100, starting after index 9. With 100 line feeds of which 60 are bare, 60 > 50 gives
        ' fileCR = w10. The loop ends when IndexOf returns -1, which makes pos 0.
        pos = dataBlock.IndexOf(w10, 9) + 1
        While countCR < 100 And pos > 1        ' Check the first 100 lines of the file to see which one is more frequent: 13 or 10
            If wMid(dataBlock, pos - 1, 1) <> w13 Then tuCount += 1
            countCR += 1 : pos = dataBlock.IndexOf(w10, pos) + 1
        End While
        If tuCount > (countCR / 2) Then fileCR = w10
        FilterIsApplied(fileChannel) = newValue

        ' An address containing "://" is treated as a web page. Its type is forced to 6 unless it
        ' is already 7, and the method returns before the typeKnown tail, so tuSourceIdx and
        ' tuTargetIdx are not set on this path.
        If fileName(fileChannel, 0).IndexOf("://") > -1 Then    'web page as file
            fileBlockSize = 10001 : fnPtr(fileChannel, 5) = 0
            If fnPtr(fileChannel, 3) < 6 Or fnPtr(fileChannel, 3) > 7 Then fnPtr(fileChannel, 3) = 6
            If fnPtr(fileChannel, 3) = 7 Then fnPtr(fileChannel, 6) = 1 Else fnPtr(fileChannel, 6) = 0
            If fnPtr(fileChannel, 6) = 1 Then dgvColumnCount(fileChannel) = 6 Else dgvColumnCount(fileChannel) = 11
            startEntryTag = w10 : endEntryTag = w10
            Exit Sub
        End If

        ' The type and flags are cleared here, so a type 5 taken from the name survives only if
        ' the trans-unit test below finds it again.
        fnPtr(fileChannel, 3) = 0 : fnPtr(fileChannel, 5) = 0 : fnPtr(fileChannel, 6) = 0
        ' A file marked as bUnicode 1 with no BOM is checked by isFileUTF8. If fileDetails(1) then
        ' names utf8, it becomes 3 and the sample is read again so that dataBlock is decoded that
        ' way.
        If flObject(fileChannel).bUnicode = 1 And flObject(fileChannel).bBomSize = 0 Then
            isFileUTF8()
            If fileDetails(1).IndexOf("utf8", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                flObject(fileChannel).bUnicode = 3
                readBinaryText(0, False)
                fileDetails(1) = "UTF-8 (BOM-less)"
            End If
        End If
        If dataBlock.Length < 1000 Then pos = dataBlock.Length Else pos = 1000
        strText = dataBlock.Substring(0, pos)
        ' Only the first 1000 characters are searched for a declaration. A match counts only if
        ' "?>" follows it; otherwise pos ends at -1 and none of the XML tests run.
        pos = strText.IndexOf("ml versio") : If pos = -1 Then pos = strText.IndexOf("<xml ")
        If pos = -1 Then pos = strText.IndexOf("<?xml ")
        If pos > -1 Then pos = strText.IndexOf("?>", pos)
        ' Xml document
        If pos > -1 Then
            fnPtr(fileChannel, 5) = 1
            ' All three closing tags must be in the sample to give type 3.
            If dataBlock.IndexOf("</tuv>") > -1 AndAlso (dataBlock.IndexOf("</tu>") > -1 And dataBlock.IndexOf("</seg>") > -1) Then
                fnPtr(fileChannel, 3) = 3
                startEntryTag = "<tu" : endEntryTag = "</tu>" : startOfSeg = "<seg"
                dgvColumnCount(fileChannel) = 11
            End If
            ' This test runs after the type 3 test, so a sample that passes both ends as type 4.
            ' The conceptEntry tags are used unless the sample holds termEntry and no
            ' conceptEntry.
            If (dataBlock.IndexOf("</conceptEntry>") > -1 Or dataBlock.IndexOf("</termEntry>") > -1) AndAlso dataBlock.IndexOf("</term>") > -1 Then
                fnPtr(fileChannel, 3) = 4
                fnPtr(fileChannel, 6) = 1
                startEntryTag = "<conceptEntry" : endEntryTag = "</conceptEntry>"
                If dataBlock.IndexOf("<termEntry") > -1 And dataBlock.IndexOf("<conceptEntry") = -1 Then startEntryTag = "<termEntry" : endEntryTag = "</termEntry>"
                startOfSeg = "<term" : dgvColumnCount(fileChannel) = 6
            End If

            If dataBlock.IndexOf("</trans-unit") > -1 And dataBlock.IndexOf("<source") > -1 Then
                fnPtr(fileChannel, 3) = 5
                startEntryTag = "<trans-unit" : endEntryTag = "</trans-unit>" : startOfSeg = "<source"
                dgvColumnCount(fileChannel) = 3
                fileBlockSize = 20000000
                str2 = grabTag(dataBlock, "<file", 1, 1, 0)
                strText = findIniParam(str2, "source-language=", w34)
                userSourceLang = strText
                strText = findIniParam(str2, "target-language=", w34)
                userTargetLang = strText
                flObject(fileChannel).bSourceLang = userSourceLang
                flObject(fileChannel).bTargetLang = userTargetLang
                If flObject(fileChannel).bSourceLang.Length < 2 Or flObject(fileChannel).bTargetLang.IndexOf("xx") > -1 Or flObject(fileChannel).bTargetLang.Length < 2 Then
                    getLanguages()
                End If
                userSourceLang = flObject(fileChannel).bSourceLang
                userTargetLang = flObject(fileChannel).bTargetLang
                For countCR = 0 To 5 : dataBlockCache(countCR) = "" : Next countCR
                If FilterIsApplied(fileChannel) < 1 Then dataBlock = ""
                readBinaryText(0, True)
                GoTo typeKnown
            End If
        End If

        ' The header extract runs up to the first marker found, taken as a 1-based position, or to
        ' 1000 characters if there is none.
        If fnPtr(fileChannel, 5) = 1 Then   ' check we are only to read UTF-8 if declared so in the header file
            countCR = dataBlock.IndexOf("</tuv>") + 1
            If countCR = 0 Then countCR = dataBlock.IndexOf("<martif") + 1
            If countCR = 0 Then countCR = dataBlock.IndexOf("<tbx") + 1
            If countCR = 0 Then countCR = dataBlock.IndexOf("<termEntry") + 1
            If countCR = 0 Then countCR = dataBlock.IndexOf("<conceptEntry") + 1
            If countCR = 0 Then countCR = dataBlock.IndexOf("<body") + 1
            If countCR = 0 Then countCR = dataBlock.IndexOf("</header") + 1
            If countCR = 0 Then countCR = 1000      ' by default, if for some reason no <header end has been found, then we look inside the first 1k characters of file..
            strText = wMid(dataBlock, 1, countCR)
            ListReplace(strText, "':"", =:=,= :=,"" :"", "":""", 0)
            fileUTF8Header = False
            ' A datatype or encoding attribute naming utf-8 turns bUnicode 1 into 3 and sets
            ' fileUTF8Header. An even bUnicode with that declaration is a conflict the user must
            ' confirm; answering No closes the file, and End stops the whole program.
            tuCount = strText.IndexOf("datatype=""utf-8", 0, StringComparison.OrdinalIgnoreCase) + 1
            If tuCount = 0 Then tuCount = strText.IndexOf("encoding=""utf-8", 0, StringComparison.OrdinalIgnoreCase) + 1
            If tuCount > 0 And flObject(fileChannel).bUnicode = 1 Then flObject(fileChannel).bUnicode = 3 : fileUTF8Header = True
            If tuCount > 0 And flObject(fileChannel).bUnicode Mod 2 = 0 Then
                ' The 200-character extract is cut at the first w13 and at the first closing quote
                ' followed by a space, so the message shows roughly the attribute alone.
                str2 = wMid(strText, tuCount, 200)
                truncateStr(str2, w13, 0, 0)
                truncateStr(str2, w34 & " ", 0, 0)
                strText = fileName(fileChannel, 0) & w1310 & w1310 & "specifies UTF-8 as encoding in its header, however, its encoding is UTF-16. See the header's extract here:"
                strText &= w1310 & w1310 & New String(" ", 8) & "(...) " & str2 & " (...)" & w1310 & w1310 & "Click 'Yes' to continue treating the file as UTF-16 (recommended), 'No' to abort, quit the application, and fix the problem."
                If WfMessageBox(strText, 4, "Encoding problem detected") = vbNo Then
                    closeBinaryFile() : startEntryTag = "" : End
                End If
                If tuCount > 0 And flObject(fileChannel).bUnicode = 1 Then flObject(fileChannel).bUnicode = 3
            End If
        End If

        If fnPtr(fileChannel, 3) = 3 Then   ' tmx
            ' gridHeaderSize is the 0-based index of "<body" plus 7: "<body" at index 500 gives
            ' 507. If the tag is missing, the -1 from IndexOf gives 6.
            gridHeaderSize = dataBlock.IndexOf("<body", 0, StringComparison.OrdinalIgnoreCase) + 7
            fnPtr(fileChannel, 3) = 3 : startEntryTag = "<tu" : endEntryTag = "</tu>" : startOfSeg = "<seg"
            dgvColumnCount(fileChannel) = 11
            ' Saved selections are tab-separated. At most four leading non-empty fields are copied
            ' into propSel, and copying stops at the first empty one. A value with no tab, or one
            ' containing "!EMPTY!", copies nothing.
            strText = propSelected(fileChannel)
            If strText.IndexOf("!EMPTY!") > -1 Then strText = ""
            If strText.IndexOf(w09) > -1 Then
                zh = strText.Split(cTab)
                For pos = 0 To zh.Length - 1
                    If zh(pos).Length < 1 Or pos > 3 Then Exit For
                    propSel(pos) = zh(pos)
                Next pos
            End If
            If flObject(fileChannel).bSourceLang Is Nothing Then flObject(fileChannel).bSourceLang = ""
            If flObject(fileChannel).bTargetLang Is Nothing Then flObject(fileChannel).bTargetLang = ""
            ' Languages are requested only when languageReset is off and either code is shorter
            ' than 2 characters.
            If Not languageReset And (flObject(fileChannel).bSourceLang.Length < 2 Or flObject(fileChannel).bTargetLang.Length < 2) Then getLanguages()

        ElseIf fnPtr(fileChannel, 3) = 4 Then   ' tbx
            ' This 5 is replaced by 6 in the typeKnown tail, which handles type 4.
            dgvColumnCount(fileChannel) = 5
            ' The header ends at the first of martif, tbxHeader or term, as a 1-based position
            ' plus 6. If none is found, gridHeaderSize stays 0.
            pos = dataBlock.IndexOf("<martif", 0, StringComparison.OrdinalIgnoreCase) + 1
            If pos = 0 Then pos = dataBlock.IndexOf("<tbxHeader", 0, StringComparison.OrdinalIgnoreCase) + 1    ' some files have no 'martif' tag
            If pos = 0 Then pos = dataBlock.IndexOf("<term", 0, StringComparison.OrdinalIgnoreCase) + 1   ' in rare cases, only terms come next with no starting tag, find end of header
            If pos > 0 Then gridHeaderSize = pos + 6

            If dataBlock.IndexOf("<termEntry", 0, StringComparison.OrdinalIgnoreCase) > -1 And _
                    dataBlock.IndexOf("<conceptEntry", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                ' Only this branch sets startOfSeg; the conceptEntry branch keeps the value set by
                ' the earlier detection.
                startEntryTag = "<termEntry" : endEntryTag = "</termEntry>" : startOfSeg = "<term"
            Else
                startEntryTag = "<conceptEntry" : endEntryTag = "</conceptEntry>"
            End If

            strText = descSelected(fileChannel)
            If strText.IndexOf("!EMPTY!") > -1 Then strText = ""
            If strText.IndexOf(w09) > -1 Then
                zh = strText.Split(cTab)
                For pos = 0 To zh.Length - 1
                    If zh(pos).Length < 1 Or pos > 3 Then Exit For
                    descSel(pos) = zh(pos)
                Next pos
            End If

        ElseIf fnPtr(fileChannel, 3) = 0 Then   ' try to guess .csv
            startEntryTag = w10 : endEntryTag = w10
            pos = 1 : moveCursorOverWhiteSpaces(pos, 1)
            ' The first line, after the whitespace skipped by moveCursorOverWhiteSpaces, is
            ' treated as a header. gridHeaderSize is the 1-based position of its line feed, or 0
            ' if there is none.
            gridHeaderSize = dataBlock.IndexOf(w10, pos + 8 - 1) + 1    ' discard the first line
            ' Carriage returns become line feeds. A sample over 50000 characters keeps a head and
            ' a tail cut at line feeds: for 80000 characters, the head ends after the first line
            ' feed at or past index 24999 and the tail starts after the first one at or past index
            ' 54999.
            strText = wReplace(dataBlock, w13, w10, 0, 0, 0)
            If strText Is Nothing Then strText = ""
            If strText.Length > 50000 Then
                pos = strText.IndexOf(w10, 24999) + 2       ' take the first 25000 and the last 25000 characters
                countCR = strText.IndexOf(w10, strText.Length - 25000 - 1) + 2
                strText = wMid(strText, 1, pos) & w1310 & wMid(strText, countCR, -1)
            End If
            catTool.singleParagraphs(strText, False, False)
            ' Element 0, the header line, is skipped because the loop starts at 1.
            zh = (strText & w13).Split(w13)
            strText = "" : str2 = ""
            pos = 0 : tuCount = 0 : twoFieldCount = 0 : newCR = 0
            For countCR = 1 To zh.Length - 1    ' first check the first 50 lines
                If zh(countCR) Is Nothing Then zh(countCR) = ""
                strText = zh(countCR) : trimWhiteSpaces(strText, "", 0)
                ' Lines of 2 trimmed characters or fewer are ignored. Lines over 6 characters are
                ' counted in tuCount. Shorter ones get a tab appended so they split into at least
                ' two fields, but they are not counted.
                If strText.Length > 2 Then
                    If zh(countCR).Length > 6 Then
                        tuCount += 1 : trimWhiteSpaces(zh(countCR), "", 0)
                        tuFields = zh(countCR).Split(cTab)
                    Else
                        tuFields = (zh(countCR) & w09).Split(cTab)
                    End If
                    ' Lines with 2 to 6 fields whose first field lacks "20" are tallied: 3 or more
                    ' fields go into newCR and exactly 2 go into twoFieldCount.
                    If tuFields.Length > 1 And tuFields.Length < 7 AndAlso tuFields(0).IndexOf("20") = -1 Then    '  2005 is probably a date not a tab
                        If tuFields.Length > 2 Then newCR += 1 Else twoFieldCount += 1
                    End If
                    If tuFields.Length > 6 Then
                        ' Within the first 24 lines, the first two characters of fields 3 and 5
                        ' are kept as prefixes once both are 2 to 6 characters long and field 3
                        ' has no "%". Those prefixes are then matched against later lines.
                        If tuFields(3).IndexOf("%") = -1 And (strText.Length < 2 Or str2.Length < 2) And countCR < 25 AndAlso (tuFields(3).Length > 1 And tuFields(3).Length < 7 And tuFields(5).Length > 1 And tuFields(5).Length < 7) Then strText = tuFields(3).Substring(0, 2) : str2 = tuFields(5).Substring(0, 2)
                        newValue = 0
                        ' A line with 7 or more fields scores 1 in either of two cases. First,
                        ' field 0 is 8 to 17 characters and contains = or ~, "x0" or "xx", or
                        ' starts with 19 or 20. Second, field 3 or field 5 starts with a kept
                        ' prefix. The variable pos sums the scores.
                        If tuFields(0).Length > 7 And tuFields(0).Length < 18 Then     ' pptl date test
                            If tuFields(0) Like "*[=~]*" Or tuFields(0).IndexOf("x0") > -1 Or tuFields(0).IndexOf("xx") > -1 Then
                                newValue = 1
                            ElseIf tuFields(0).IndexOf("19") = 0 Or tuFields(0).IndexOf("20") = 0 Then   ' in 1 case a .csv hasn't the expected format
                                newValue = 1
                            End If
                        End If
                        If tuFields(3).Length < 7 And tuFields(5).Length < 7 And strText.Length > 0 Then
                            If tuFields(3).IndexOf(strText, 0, StringComparison.OrdinalIgnoreCase) = 0 Or tuFields(5).IndexOf(strText, 0, StringComparison.OrdinalIgnoreCase) = 0 Then newValue = 1
                            If tuFields(3).IndexOf(str2, 0, StringComparison.OrdinalIgnoreCase) = 0 Or tuFields(5).IndexOf(str2, 0, StringComparison.OrdinalIgnoreCase) = 0 Then newValue = 1
                        End If
                        pos += newValue
                    End If
                End If
                ' After 25 counted lines, a sample of more than 65 lines jumps to its last 40.
                ' Raising tuCount to 26 makes the jump happen only once, and the loop stops after
                ' 50 counted lines.
                If tuCount = 25 Then
                    If zh.Length > 65 Then countCR = zh.Length - 40   ' ignore middle part
                    tuCount += 1
                End If
                If tuCount > 50 Then Exit For
            Next countCR
            ' Small samples are pushed towards type 1: under 10 counted lines with scores at a
            ' third or more, or under 5 with any score, sets pos to 10. An empty sample (0 and 0)
            ' also ends as type 1. Otherwise type 1 needs pos above 70% of tuCount: 40 lines with
            ' 30 scored gives 30 > 28, so type 1, while 20 scored gives type 2.
            If tuCount < 10 And pos >= tuCount / 3 Then pos = 10
            If tuCount < 5 And pos > 0 Then pos = 10
            If pos > tuCount * 0.7 Then
                fnPtr(fileChannel, 3) = 1
                dgvColumnCount(fileChannel) = 11    ' 11 = translation memory
            Else
                fnPtr(fileChannel, 3) = 2
                fnPtr(fileChannel, 6) = 1
                dgvColumnCount(fileChannel) = 6
                ' The type 2 path looks at the text up to the second line feed after index 9. It
                ' searches for a tab followed by %L=, %S=, %Wordf or %WFC, then repeats the search
                ' with ! in place of %.
                pos = dataBlock.IndexOf(w10, 9) + 1
                If pos > 0 Then pos = dataBlock.IndexOf(w10, pos + 4 - 1) + 1
                If pos > 0 Then
                    strText = wMid(dataBlock, 1, pos)
                    str2 = w09 & "%"
                    For countCR = 1 To 2
                        pos = strText.IndexOf(str2 & "L=") + 1
                        If pos = 0 Then pos = strText.IndexOf(str2 & "S=") + 1
                        If pos = 0 Then pos = strText.IndexOf(str2 & "Wordf", 0, StringComparison.OrdinalIgnoreCase) + 1
                        If pos = 0 Then pos = strText.IndexOf(str2 & "WFC", 0, StringComparison.OrdinalIgnoreCase) + 1
                        str2 = w09 & "!"
                        If pos > 0 Then Exit For
                    Next
                End If
                ' With no such marker, 5 columns are set, or 2 when over 75% of counted lines have
                ' two fields and under 40% have three or more. The typeKnown tail still sets every
                ' type 2 to 6 columns.
                If pos = 0 Then
                    fnPtr(fileChannel, 3) = 2
                    dgvColumnCount(fileChannel) = 5
                    fnPtr(fileChannel, 6) = 1
                    If twoFieldCount > (tuCount * 0.75) And newCR < (tuCount * 0.4) Then dgvColumnCount(fileChannel) = 2
                End If
                flObject(fileChannel).bSourceLang = "xx" : flObject(fileChannel).bTargetLang = "xx"
            End If
        End If

typeKnown:
        ' Flag 5 ends as 1 for types 3, 4 and 5 and as 0 for all others. This includes web pages
        ' reaching here, which never happens because that path returns early.
        makeShortLang()
        If fnPtr(fileChannel, 3) = 3 Or fnPtr(fileChannel, 3) = 4 Or fnPtr(fileChannel, 3) = 5 Then
            fnPtr(fileChannel, 5) = 1
        Else
            fnPtr(fileChannel, 5) = 0
        End If
        If fnPtr(fileChannel, 3) = 1 Then
            ' A tab-terminated %L= value, or !L= for type 2, is stored in fnPtr(fileChannel, 7)
            ' only when it is longer than 7 characters and contains "0".
            strText = findIniParam(dataBlock, "%L=", w09)
            If strText.IndexOf("0") > -1 And strText.Length > 7 Then fnPtr(fileChannel, 7) = wIntVal(strText)
        End If
        If fnPtr(fileChannel, 3) = 2 Then
            strText = findIniParam(dataBlock, "!L=", w09)
            If strText.IndexOf("0") > -1 And strText.Length > 7 Then fnPtr(fileChannel, 7) = wIntVal(strText)
        End If
        ' Types 2, 4 and 7 use fields 0 and 1 and return here. Type 5 uses fields 1 and 2.
        If fnPtr(fileChannel, 3) = 2 Or fnPtr(fileChannel, 3) = 7 Or fnPtr(fileChannel, 3) = 4 Then
            dgvColumnCount(fileChannel) = 6
            tuSourceIdx = 0 : tuTargetIdx = 1
            Exit Sub
        ElseIf fnPtr(fileChannel, 3) = 5 Then
            dgvColumnCount(fileChannel) = 3
            tuSourceIdx = 1 : tuTargetIdx = 2
        End If

        ' Types 1, 3 and 6 use fields 4 and 6 with 12 columns, replacing the 11 set during
        ' detection.
        If fnPtr(fileChannel, 3) = 1 Or fnPtr(fileChannel, 3) = 6 Or fnPtr(fileChannel, 3) = 3 Then
            tuSourceIdx = 4 : tuTargetIdx = 6 : dgvColumnCount(fileChannel) = 12
        End If

    End Sub

    ''' <summary>
    ''' Editor colours shared by every theme are set first, then the theme fields for currentTheme
    ''' 0, 1 or 2. Any other value leaves the theme fields as they were before the call.
    ''' </summary>
    Sub setGridColor()

        concordanceGrayColor = Color.FromArgb(255, 120, 120, 120)
        editorBackgroundColor = Color.White
        editorSourceColorBack = Color.Azure
        editorTarget0ColorBack = Color.FromArgb(255, 225, 225, 225)
        editorTargetFuzzyColorBack = Color.AntiqueWhite
        ' This second assignment is the value that stays in effect.
        editorTargetFuzzyColorBack = Color.LightGoldenrodYellow
        editorTargetMTColorBack = Color.Bisque
        editorTarget100ColorBack = Color.FromArgb(255, 225, 254, 225)
        editorTextForeColor = Color.Black

        webSourceTerminology1 = htmlColor(Color.Turquoise)
        webSourceTerminology2 = htmlColor(Color.LawnGreen)
        termLightHighlight1 = "#C0FFEF" : termLightHighlight2 = "#D0FFBC"
        gridEditBackColor = Color.LightGoldenrodYellow

        Select Case currentTheme '       Backgrounds: 0 solitaire 1 shades of blue 2 sand dunes
            Case 1
                concordanceGrayColor = Color.LightGray
                idleTabBackColor = Color.FromArgb(255, 1, 1, 1)
                gridBackColor = Color.Black
                gridSelectedBackground = Color.FromArgb(40, 40, 120)
                gridSelectionBackColor = Color.FromArgb(255, 230, 230, 230)
                gridSelectionForeColor = Color.Black
                gridTextColor = Color.White
                selectedTabBackColor = Color.FromArgb(80, 80, 80)
                UItextColor = Color.FromArgb(230, 230, 230)
                highlightedTextBackground = Color.DarkGoldenrod
                ResultsGrid.ColumnHeadersDefaultCellStyle.BackColor = Color.Silver
                ResultsGrid.ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
                buttonBackColor = Color.Black
                dialogFormBackColor(0) = Color.FromArgb(20, 20, 75)
                dialogFormBackColor(1) = Color.FromArgb(70, 70, 140)
                dialogControlBackColor = Color.Black
                dialogSecondBackColor = Color.FromArgb(45, 45, 45)
                dialogInputForeColor = Color.White
                dialogInputBackColor = Color.Black
                scrollButtonColor = Color.Black
                gridEditBackColor = Color.LightBlue

            Case 2
                idleTabBackColor = Color.Beige
                selectedTabBackColor = Color.Bisque
                gridBackColor = Color.Wheat
                gridSelectedBackground = Color.LightBlue
                gridSelectionBackColor = Color.DarkOliveGreen
                gridSelectionForeColor = Color.White
                gridTextColor = Color.FromArgb(80, 0, 0)
                UItextColor = Color.FromArgb(70, 0, 0)
                highlightedTextBackground = Color.DarkGoldenrod
                ResultsGrid.ColumnHeadersDefaultCellStyle.BackColor = Color.AntiqueWhite
                ResultsGrid.ColumnHeadersDefaultCellStyle.ForeColor = Color.DarkRed
                buttonBackColor = Color.DarkKhaki
                dialogFormBackColor(0) = Color.Azure
                dialogFormBackColor(1) = Color.FromArgb(170, 245, 245)
                dialogControlBackColor = Color.Chocolate
                dialogSecondBackColor = Color.Wheat
                dialogInputForeColor = Color.White
                dialogInputBackColor = Color.FromArgb(110, 38, 14)
                scrollButtonColor = Color.DarkKhaki
                gridEditBackColor = Color.Azure

            Case 0
                gridSelectedBackground = Color.FromArgb(180, 220, 220)
                gridBackColor = Color.White
                gridSelectionBackColor = Color.FromArgb(220, 220, 220)
                gridSelectionForeColor = Color.Black
                gridTextColor = Color.Black
                selectedTabBackColor = Color.FromArgb(208, 208, 208)
                idleTabBackColor = Color.FromArgb(254, 254, 254)
                UItextColor = Color.FromArgb(50, 50, 50)
                highlightedTextBackground = Color.Yellow
                ResultsGrid.ColumnHeadersDefaultCellStyle.BackColor = Color.Black
                ResultsGrid.ColumnHeadersDefaultCellStyle.ForeColor = Color.Azure
                scrollButtonColor = Color.FromArgb(95, 95, 95)
                buttonBackColor = Color.FromArgb(245, 245, 245)
                dialogFormBackColor(1) = Color.Cornsilk
                dialogFormBackColor(0) = Color.FromArgb(170, 245, 245)
                dialogInputForeColor = Color.Black
                dialogInputBackColor = Color.White
                dialogControlBackColor = dialogFormBackColor(0)
                dialogSecondBackColor = Color.Wheat
        End Select

        ' bodyHTML is built after setFonts and sizes text at gridFontSize times 1.2 pixels, so a
        ' size of 10 gives 12px.
        setFonts()
        editorHTMLforecolor = htmlColor(editorTextForeColor)
        webSourceBackHTMLColor = htmlColor(editorSourceColorBack)
        bodyHTML = "<body style=""padding: 8px; margin:0px; height:100%; zoom: 100%; background-color:" & htmlColor(idleTabBackColor) & "; color:" & htmlColor(gridTextColor)
        bodyHTML &= "; font-size:" & gridFontSize * 1.2 & "px; font-family:'Segoe UI','Geneva','Arial','Helvetica','Tahoma','Verdana','sans-serif';"">"

        ' htmlDocTable takes htmlHeader as it is now, so the style change below reaches only
        ' headers built later.
        htmlDocTable = htmlHeader & "</head>" & bodyHTML & "<table id=""docTable"" width=""100%"" style=""background-color: " & htmlColor(gridBackColor) & _
            "; color: " & htmlColor(concordanceGrayColor) & "; border-collapse:collapse; padding:2px;"">"

        ' The replacement runs only when the style tag is 11 to 23 characters long. After the
        ' change the tag is longer, so later calls leave it alone.
        If fnPtr(fileChannel, 3) = 5 Then       ' (could be moved elsewhere) style for replicating the vivid XLIFF grid in the doc view
            Dim styleTag As String = grabPairedTag(htmlHeader, "<style", 1, 1, False)
            If styleTag.Length > 10 And styleTag.Length < 24 Then htmlHeader = wReplace(htmlHeader, styleTag, "<style type=""text/css"">.hl {background-color: yellow; color: black;}button {color:red; border:none; background-color:transparent; text-align: center; font-weight: 750%; padding:0; user-select:none;}</style>", 0, 0, 0)
        End If

        ' DataGridView2 receives fixed colours that do not change with currentTheme.
        With DataGridView2
            .RowsDefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
            .DefaultCellStyle.ForeColor = System.Drawing.Color.DarkBlue
            .DefaultCellStyle.BackColor = System.Drawing.Color.Cornsilk
            .DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Cornsilk
            .DefaultCellStyle.SelectionBackColor = System.Drawing.Color.DarkBlue
            .RowsDefaultCellStyle.ForeColor = System.Drawing.Color.DarkBlue
            .RowsDefaultCellStyle.BackColor = System.Drawing.Color.Cornsilk
            .RowsDefaultCellStyle.SelectionForeColor = System.Drawing.Color.Cornsilk
            .RowsDefaultCellStyle.SelectionBackColor = System.Drawing.Color.DarkBlue
        End With

        ' ResultsGrid takes its theme colours and font from setGridColorsAndFont after the shared
        ' fields above are set.
        setGridColorsAndFont(ResultsGrid)

    End Sub

End Class
