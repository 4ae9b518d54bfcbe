Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Whole-file processing helpers: file names of the work files, the temporary output of
''' processFile (channel 9), the pattern filter and the suspicious-TU test, the analysis counters,
''' anonymization, tab bookkeeping, the current TU of the grid, and the updates sent to a web TM.
''' </summary>
Partial Public Module AppState

#Region "File names"

    ''' <summary>
    ''' Cleans a path and splits it into the name parts of fileChannel: fileName(fileChannel, 1) the
    ''' name with its extension, (2) the folder with its final separator, (3) the name without
    ''' extension, (4) the extension with its dot. The cleaned path is returned for
    ''' fileName(fileChannel, 0). An empty path clears the parts. Part 5 (initials) and 6 (the
    ''' translated document) are left alone.
    ''' Example: "C:\tm\big.tmx" gives "big.tmx", "C:\tm\", "big", ".tmx".
    ''' </summary>
    Public Function makeFileName(ByVal thePath As String) As String
        Dim k As Integer
        Dim sepPos As Integer
        Dim dotPos As Integer
        If thePath Is Nothing Then thePath = ""
        thePath = thePath.Trim(allWhite)
        ' A name pasted or dropped with its quotes loses them.
        If thePath.Length > 1 AndAlso thePath.StartsWith(w34) AndAlso thePath.EndsWith(w34) Then
            thePath = wMid(thePath, 2, thePath.Length - 2).Trim(allWhite)
        End If
        For k = 1 To 4
            fileName(fileChannel, k) = ""
        Next
        If thePath.Length < 1 Then Return ""
        ' Local paths use "\" or "/", web TMs ("://") use "/".
        sepPos = Math.Max(thePath.LastIndexOf("\"), thePath.LastIndexOf("/")) + 1
        fileName(fileChannel, 2) = wMid(thePath, 1, sepPos)
        fileName(fileChannel, 1) = wMid(thePath, sepPos + 1, -1)
        dotPos = fileName(fileChannel, 1).LastIndexOf(".") + 1
        ' A leading dot (".hidden") is part of the name, not an extension.
        If dotPos > 1 Then
            fileName(fileChannel, 3) = wMid(fileName(fileChannel, 1), 1, dotPos - 1)
            fileName(fileChannel, 4) = wMid(fileName(fileChannel, 1), dotPos, -1)
        Else
            fileName(fileChannel, 3) = fileName(fileChannel, 1)
        End If
        Return thePath
    End Function

    ''' <summary>
    ''' The filter file of a TM: the filtered lines, a "§END!OF!FLT§" marker and the pointer list,
    ''' saved in the settings folder under the TM's name, a checksum of its full path and ".flt".
    ''' Web TMs ("://") and local files both get a local name, e.g. "C:\tm\big.tmx" gives
    ''' applicationDir &amp; "big.tmx_1a2b3c4d.flt".
    ''' </summary>
    Public Function makeFltFileName(ByVal theFileName As String) As String
        Dim sepPos As Integer
        Dim fullName As String
        If theFileName Is Nothing Then theFileName = ""
        theFileName = theFileName.Trim(allWhite)
        If theFileName.Length < 1 Then Return ""
        fullName = theFileName
        sepPos = Math.Max(theFileName.LastIndexOf("\"), theFileName.LastIndexOf("/")) + 1
        theFileName = wMid(theFileName, sepPos + 1, -1)
        ' Characters a file name cannot hold (from a web address) become "_".
        For Each c As Char In Path.GetInvalidFileNameChars()
            If theFileName.IndexOf(c) > -1 Then theFileName = theFileName.Replace(c, "_"c)
        Next
        If theFileName.Length < 1 Then theFileName = "webTM"
        Return applicationDir & theFileName & "_" & pathChecksum(fullName) & ".flt"
    End Function

    ' A short fixed checksum of a path, so two TMs of the same name in different folders get
    ' different filter files (the same path always gives the same value).
    Private Function pathChecksum(ByVal thePath As String) As String
        Dim sum As UInteger = 2166136261UI
        For Each ch As Char In thePath.ToLower()
            sum = CUInt((CULng(sum Xor CUInt(AscW(ch))) * 16777619UL) And &HFFFFFFFFUL)
        Next
        Return sum.ToString("x8")
    End Function

    ''' <summary>
    ''' Shortens a path for a message to at most maxLength characters: the start of the path, "..."
    ''' and the end, which holds the file name. A path that fits is returned unchanged.
    ''' Example with 20: "C:\Users\me\Documents\jobs\file.docx" gives "C:\Use...s\file.docx".
    ''' </summary>
    Public Function shortPathFile(ByVal thePath As String, ByVal maxLength As Integer) As String
        Dim headLen As Integer
        Dim tailLen As Integer
        If thePath Is Nothing Then Return ""
        If maxLength < 5 Or thePath.Length <= maxLength Then Return thePath
        ' The tail gets the larger share, so the file name stays readable.
        tailLen = (maxLength - 3) \ 2 + (maxLength - 3) Mod 2
        headLen = maxLength - 3 - tailLen
        Return wLeft(thePath, headLen) & "..." & wRight(thePath, tailLen)
    End Function

    ''' <summary>The two language codes used in the names of the minimal-setup files, e.g. "en-fr".</summary>
    Private Function minimalLanguagePair() As String
        Dim src As String = userSourceLang
        Dim trg As String = userTargetLang
        If src Is Nothing OrElse src.Length < 2 Then src = flObject(fileChannel).bSourceLang
        If trg Is Nothing OrElse trg.Length < 2 Then trg = flObject(fileChannel).bTargetLang
        If src Is Nothing OrElse src.Length < 2 Then src = "xx"
        If trg Is Nothing OrElse trg.Length < 2 Then trg = "xx"
        Return (wMid(src, 1, 2) & "-" & wMid(trg, 1, 2)).ToLower()
    End Function

    ''' <summary>
    ''' The TM of the minimal CAT setup: a TXT TM in the settings folder, one per language pair,
    ''' e.g. applicationDir &amp; "MinimalTM_en-fr.txt". openTMloadIndex creates it with a header when
    ''' it does not exist.
    ''' </summary>
    Public Function getMinimalTM() As String
        If applicationDir.Length < 1 Then Return ""
        Return applicationDir & "MinimalTM_" & minimalLanguagePair() & ".txt"
    End Function

    ''' <summary>
    ''' The glossary file of slot whichGlo. In the minimal setup it is the glossary of the settings
    ''' folder for the language pair (applicationDir &amp; "MinimalGlossary_en-fr.txt"); otherwise it
    ''' is the file chosen by the user, catGlossaryFile(whichGlo), "" when none.
    ''' </summary>
    Public Function getGlossaryFileName() As String
        If catMinimalSetup Then
            If applicationDir.Length < 1 Then Return ""
            Return applicationDir & "MinimalGlossary_" & minimalLanguagePair() & ".txt"
        End If
        If whichGlo < 0 Or whichGlo > catGlossaryFile.Length - 1 Then Return ""
        If catGlossaryFile(whichGlo) Is Nothing Then Return ""
        Return catGlossaryFile(whichGlo).Trim(allWhite)
    End Function

    ''' <summary>
    ''' Creates the output file of processFile on channel 9, empty, with the encoding of the source
    ''' (same BOM), and opens it for writing. The kind of output is given by newExt:
    ''' ".tmp": a work copy beside the source (folder, name, theExt, ".tmp", e.g. "big.tmx.tmp"),
    ''' which processFile renames to the source once done (the source becomes ".bak");
    ''' ".clip": the +Tools clipboard, applicationDir &amp; "Clipboard.tmp", which Paste reads; a custom
    ''' export (job 12) goes to "clipboard.tmp" plus theExt (the source extension, or ".csv" or ".txt");
    ''' any other extension: the converted file beside the source with that extension, e.g. ".TMX";
    ''' an existing file is overwritten only when the user agrees.
    ''' Returns False when the file cannot be created or the user cancels.
    ''' </summary>
    Public Function createTMPfile(ByVal theExt As String, ByVal newExt As String) As Boolean
        Dim thePath As String
        Dim srcChannel As Integer = fileChannel
        Dim bom() As Byte = New Byte() {}
        Dim outUnicode As Integer
        If theExt Is Nothing Then theExt = ""
        If newExt Is Nothing Then newExt = ""

        Select Case newExt.ToLower()
            Case ".tmp"
                thePath = fileName(srcChannel, 2) & fileName(srcChannel, 3) & theExt & ".tmp"
                ' A rewrite of the source takes its format, so a TMX or TBX gets its footer.
                fnPtr(9, 5) = fnPtr(srcChannel, 5) : fnPtr(9, 6) = fnPtr(srcChannel, 6)
            Case ".clip"
                ' The copied lines (job 5) are the file that Paste (appendTM) reads.
                thePath = applicationDir & "Clipboard.tmp"
                If theJob = 12 Then
                    ' The export has no source extension: it is a table, comma- or tab-separated, with no footer.
                    fnPtr(9, 5) = 0
                    If theExt.Length < 2 Then
                        If exportCSV Then theExt = ".csv" Else theExt = ".txt"
                    End If
                    thePath = applicationDir & "clipboard.tmp" & theExt
                End If
            Case Else
                thePath = fileName(srcChannel, 2) & fileName(srcChannel, 3) & newExt
                If thePath.Equals(fileName(srcChannel, 0), StringComparison.OrdinalIgnoreCase) Then
                    thePath = fileName(srcChannel, 2) & fileName(srcChannel, 3) & "_converted" & newExt
                End If
                If Not My.Forms.Solnorix.warnIfFileExistsProceed(thePath) Then Return False
        End Select
        If thePath.Length < 3 Then Return False

        ' Channel 9 may still hold the output of the previous job.
        fileChannel = 9
        closeBinaryFile()
        fileExists(thePath, True)
        fileName(9, 0) = makeFileName(thePath)
        fileName(9, 5) = fileName(srcChannel, 5)
        fileEOL(9) = fileEOL(srcChannel)
        isOnlyLF(9) = isOnlyLF(srcChannel)

        ' The output keeps the encoding of the source: its BOM is written first. UTF-16 is written
        ' little-endian (writeBinaryText writes no other), the other encodings as UTF-8.
        outUnicode = flObject(srcChannel).bUnicode
        Select Case outUnicode
            Case 2, -2
                bom = New Byte() {255, 254}
                outUnicode = 2
            Case 3
                If flObject(srcChannel).bBomSize = 3 Then bom = New Byte() {239, 187, 191}
        End Select
        Try
            File.WriteAllBytes(thePath, bom)
        Catch ex As Exception
            debugSub(ex)
            fileChannel = srcChannel
            WfMessageBox("The file~~" & shortPathFile(thePath, 80) & "~~could not be created.", 0, "+Tools")
            Return False
        End Try
        ' An empty file (or one holding only its BOM) is not inspected by openBinaryFile, which
        ' would also pad a tiny UTF-16 file with spaces: the encoding is set once it is open.
        flObject(9).bUnicode = 1
        flObject(9).bBomSize = 0
        openBinaryFile(True)
        flObject(9).bUnicode = outUnicode
        flObject(9).bBomSize = bom.Length
        flObject(9).bFileLenChars = 0
        flObject(9).bBlockPointer = 0
        fileChannel = srcChannel
        Return flObject(9).bStatus > 0
    End Function

#End Region

#Region "Jobs of processFile"

    ''' <summary>
    ''' Builds myRegex from the find text of the replace (FR_FindText), case-sensitive when the
    ''' find is set to match case. An invalid expression is reported, myRegex is Nothing and vbBusy
    ''' is cleared, which stops the caller; the replace's output that the caller armed (channel 9)
    ''' is then closed and deleted, so the next job does not take it for its own.
    ''' </summary>
    Public Sub setupRegex()
        Dim srcChannel As Integer = fileChannel
        myRegex = Nothing
        Try
            If findCase(fileChannel) = StringComparison.Ordinal Then
                myRegex = New Regex(FR_FindText(fileChannel))
            Else
                myRegex = New Regex(FR_FindText(fileChannel), RegexOptions.IgnoreCase)
            End If
        Catch ex As Exception
            myRegex = Nothing
            vbBusy = False
            WfMessageBox("There is an error in the Regex find expression:~~" & FR_FindText(fileChannel) & "~~It cannot be executed.", 0, "+Tools")
            If writeBuilder(9) Then
                readBuilder = False : writeBuilder(9) = False
                fileChannel = 9 : closeBinaryFile() : fileChannel = srcChannel
                fileExists(fileName(9, 0), True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Anonymizes a text field of a TU (reorganize with anonymizeFile) with the options of the
    ''' anonymize dialog: anonymousFigures replaces each digit with "0", anonymousEmails replaces
    ''' e-mail addresses with "anonymous@anonymous.com", anonymousInList replaces every name of
    ''' listOfAnonymous (comma-separated) found as a whole word with "XXX". Tags and entities
    ''' (&lt;...&gt;, &amp;...;) are left as they are, so markup stays valid.
    ''' </summary>
    Public Sub anonymize(ByRef theText As String)
        Dim names() As String
        Dim oneName As String
        Dim pos As Integer
        If theText Is Nothing OrElse theText.Length < 1 Then Exit Sub

        If anonymousEmails AndAlso theText.IndexOf("@") > -1 Then
            theText = Regex.Replace(theText, "[A-Za-z0-9._%+\-]+@[A-Za-z0-9\-]+(\.[A-Za-z0-9\-]+)+", "anonymous@anonymous.com")
        End If

        If anonymousInList AndAlso listOfAnonymous.Trim(allWhite).Length > 0 Then
            names = listOfAnonymous.Split(","c)
            For Each oneName In names
                oneName = oneName.Trim(allWhite)
                If oneName.Length < 2 Then Continue For
                pos = instrWholeWord(1, theText, oneName, StringComparison.OrdinalIgnoreCase)
                Do While pos > 0
                    theText = wMid(theText, 1, pos - 1) & "XXX" & wMid(theText, pos + oneName.Length, -1)
                    pos = instrWholeWord(pos + 3, theText, oneName, StringComparison.OrdinalIgnoreCase)
                Loop
            Next
        End If

        If anonymousFigures Then
            Dim sb As New StringBuilder(theText.Length)
            Dim inMarkup As Char = ChrW(0)
            For Each ch As Char In theText
                ' Digits inside a tag or an entity (&#160;) are markup, not figures.
                If inMarkup = ChrW(0) Then
                    If ch = "<"c Then
                        inMarkup = ">"c
                    ElseIf ch = "&"c Then
                        inMarkup = ";"c
                    End If
                ElseIf ch = inMarkup Or (inMarkup = ";"c And (ch = " "c Or ch = "<"c)) Then
                    inMarkup = ChrW(0)
                End If
                If inMarkup = ChrW(0) AndAlso Char.IsDigit(ch) Then
                    sb.Append("0"c)
                Else
                    sb.Append(ch)
                End If
            Next
            theText = sb.ToString
        End If
    End Sub

    ' Sources already counted in the current analysis (job 2), for the repetitions row, and
    ' whether the TM index was loaded for it.
    Private analysisSeen As New HashSet(Of String)
    Private analysisTMloaded As Boolean

    ''' <summary>
    ''' Adds one source segment to analysisCounters (job 2 of processFile). Rows: 7 repetitions
    ''' (the same source met before in this file), then the best TM match: 5 = 100%, 1 = 95-99%,
    ''' 2 = 85-94%, 3 = 75-84%, 4 = 50-74%, 0 = no match. Columns: 0 characters, 1 words, 2 tags,
    ''' 6 segments. processFile zeroes the counters before the first segment, which also starts a
    ''' new list of repetitions.
    ''' </summary>
    Public Sub addToAnalysis(ByVal theSource As String)
        Dim plain As String
        Dim row As Integer = 0
        Dim nbTags As Integer = 0
        Dim nbWords As Integer
        Dim score As Integer = 0
        Dim k As Integer
        Dim savedChannel As Integer
        Dim newRun As Boolean = True
        Dim displayedTag As String
        If theSource Is Nothing Then Exit Sub

        ' All segment counters at 0: this is the first segment of a new analysis.
        For k = 0 To 9
            If analysisCounters(k, 6) <> 0 Then newRun = False
        Next
        If newRun Then
            analysisSeen.Clear()
            analysisTMloaded = False
        End If

        ' Tags are counted, then removed: an inline code (<ph>, <bpt>, <ept>, <it>) whole with the
        ' markup it holds, other XML tags (<g id="1">), the WFC tags shown as {1} and the
        ' displayed tags lessThan ... moreThan.
        nbTags = Regex.Matches(theSource, "<(ph|bpt|ept|it)\b[^>]*>.*?</\1>|<[/A-Za-z][^>]*>").Count + Regex.Matches(theSource, "\{[0-9]+\}").Count
        plain = Regex.Replace(theSource, "<(ph|bpt|ept|it)\b[^>]*>.*?</\1>|<[/A-Za-z][^>]*>", " ")
        plain = Regex.Replace(plain, "\{[0-9]+\}", " ")
        If lessThan.Length > 0 AndAlso moreThan.Length > 0 AndAlso plain.IndexOf(lessThan) > -1 Then
            displayedTag = Regex.Escape(lessThan) & "[^" & Regex.Escape(moreThan) & "]*" & Regex.Escape(moreThan)
            nbTags += Regex.Matches(plain, displayedTag).Count
            plain = Regex.Replace(plain, displayedTag, " ")
        End If
        htmlEntitiesToText(plain)
        plain = plain.Replace(w160, " ")
        StripMultipleSpaces(plain)
        plain = plain.Trim(allWhite)
        If plain.Length < 1 And nbTags = 0 Then Exit Sub
        nbWords = plain.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Length

        If analysisSeen.Contains(plain.ToLower()) Then
            row = 7
        Else
            analysisSeen.Add(plain.ToLower())
            If plain.Length > 0 AndAlso ((catMinimalSetup And catMinimalUsesTM) Or ((Not catMinimalSetup) And userUsesTM)) Then
                ' The TM index is loaded once per analysis.
                If newRun Or Not analysisTMloaded Then
                    openTMloadIndex()
                    analysisTMloaded = True
                End If
                ' In job 2 wrapWeHaveAHit only keeps the best score (catTopRatedTU); the matches
                ' are not listed. getTMmatches works on the TM channel.
                savedChannel = fileChannel
                fileChannel = mtFnnb
                catTopRatedTU = 0
                catFoundTUs = 0
                catScore = 0
                scanTMcache = New String(" "c, 10000)
                scanTMidx = 2
                ' The source as the editor's lookup makes it: with its tags (&tA;), which the
                ' scoring looks for, and without them for the lookup, both stripped of numbers.
                docSourceRawWithTags = convertXLIFFtagsToWFC(tagXLIFFSegment_To_Display(theSource, 0, 0, False))
                stripDownSegmentNoTagsNoNumbers(docSourceRawWithTags, True, 0)
                docSourceRawNoTags = plain
                stripDownSegmentNoTagsNoNumbers(docSourceRawNoTags, False, 0)
                getTMmatches(False)
                score = catTopRatedTU
                fileChannel = savedChannel
            End If
            Select Case score
                Case Is >= 100 : row = 5
                Case Is >= 95 : row = 1
                Case Is >= 85 : row = 2
                Case Is >= 75 : row = 3
                Case Is >= 50 : row = 4
                Case Else : row = 0
            End Select
        End If
        analysisCounters(row, 0) += plain.Length
        analysisCounters(row, 1) += nbWords
        analysisCounters(row, 2) += nbTags
        analysisCounters(row, 6) += 1
    End Sub

    ''' <summary>
    ''' Number of concordance terms (conc, built from findConc) found in thisEntry, 0 to 9. The
    ''' CAT concordance's table filter writes 9 - concOccurs in front of each hit, so the lines
    ''' holding the most terms sort first. Terms are searched as in dataBlockPassesFilter: without
    ''' their last three characters above 7 characters, without the last one from 4 to 7.
    ''' </summary>
    Public Function concOccurs() As Integer
        Dim n As Integer = 0
        Dim term As String
        If thisEntry Is Nothing Then Return 0
        If conc Is Nothing Then
            ' Built as dataBlockPassesFilter builds it: the words of findConc, or the whole text
            ' when it starts with a quote or the search is exact.
            conc = findConc(fileChannel).Split(" "c)
            If findConc(fileChannel).IndexOf(w34) = 0 Or findConcExact(fileChannel) Then conc = New String() {findConc(fileChannel)}
        End If
        For Each term In conc
            If term Is Nothing OrElse term.Length < 1 Then Exit For
            If term.Length > 7 Then
                term = wMid(term, 1, term.Length - 3)
            ElseIf term.Length > 3 Then
                term = wMid(term, 1, term.Length - 1)
            End If
            If thisEntry.IndexOf(term, StringComparison.OrdinalIgnoreCase) > -1 Then n += 1
        Next
        If n > 9 Then n = 9
        Return n
    End Function

#End Region

#Region "Pattern filter and suspicious TUs"

    ' The filter operators, as listed in the operator combo boxes of the filter dialog (ComboBox2
    ' for filter 1, ComboBox4 for filter 2) and stored in filterOperator: 0 contains, 1 does not
    ' contain, 2 begins with, 3 ends with, 4 is (the whole text), 5 matches wildcards (the whole
    ' text; * any text, ? one character), 6 matches a regular expression (anywhere). Only 6 can
    ' be in error.
    ' The fields, as listed in ComboBox1 / ComboBox3 and stored in filterField: 0 source,
    ' 1 target, 2 source or target, 3 anywhere in the entry.
    ' Filter 1 uses the slots fileChannel (operator, operand, field), filter 2 fileChannel + 10;
    ' findFilter(fileChannel, 1) holds how they combine, "AND" or "OR".

    ' Expressions of operators 5 and 6 already compiled, by operator and text.
    Private filterRegexCache As New Dictionary(Of String, Regex)
    ' Operands split into list items, by list slot (0 filter 1, 100 filter 2).
    Private filterListCache As New Dictionary(Of Integer, String())

    ''' <summary>
    ''' True when the entry passes filter 1 and, when filter 2 has an operand, filter 2 too (or
    ''' either of them, when findFilter(fileChannel, 1) is "OR").
    ''' </summary>
    Private Function passesFilters(ByVal theEntry As String) As Boolean
        Dim passes As Boolean = passFilter(theEntry, 0, 0, filterIsList1, 1)
        If filterOperande(fileChannel + 10).Length > 0 Then
            If findFilter(fileChannel, 1) = "OR" Then
                passes = passes Or passFilter(theEntry, 10, 100, filterIsList2, 1)
            Else
                passes = passes And passFilter(theEntry, 10, 100, filterIsList2, 1)
            End If
        End If
        Return passes
    End Function

    ''' <summary>
    ''' True when the text passes the filter held at fileChannel + opOffset (0 filter 1, 10 filter
    ''' 2). When the text is a whole entry (a tab-delimited line or an XML unit, already split into
    ''' tuFields), the field chosen for the filter is tested; any other text (the sample of the
    ''' filter dialog) is tested as it is, from position startPos. With isList, the operand is a
    ''' comma-separated list: the text passes when one item matches (for "does not contain" when
    ''' none does); the items are kept at list slot listOffset. Comparisons ignore case, and a
    ''' no-break space counts as a space. An expression in error sets filterError and fails.
    ''' </summary>
    Public Function passFilter(ByVal theText As String, ByVal opOffset As Integer, ByVal listOffset As Integer,
                               ByVal isList As Boolean, ByVal startPos As Integer) As Boolean
        Dim slot As Integer = fileChannel + opOffset
        Dim op As Integer = filterOperator(slot)
        Dim operand As String = filterOperande(slot)
        Dim items() As String = Nothing
        Dim item As String
        Dim hit As Boolean
        Dim isEntry As Boolean
        Dim texts() As String
        Dim k As Integer
        If operand Is Nothing OrElse operand.Length < 1 Then Return True
        If theText Is Nothing Then theText = ""

        ' A whole entry is tested on the field of the filter; the sample typed in the filter
        ' dialog is tested as it is.
        isEntry = Not busFormShown AndAlso tuFields IsNot Nothing AndAlso tuFields.Length > 0 AndAlso
                  (theText.IndexOf(w09) > -1 OrElse theText.TrimStart(allWhite).StartsWith("<"))
        If isEntry Then
            texts = filterFieldTexts(filterField(slot), theText)
        ElseIf startPos > 1 Then
            texts = New String() {wMid(theText, startPos, -1)}
        Else
            texts = New String() {theText}
        End If
        For k = 0 To texts.Length - 1
            If texts(k).IndexOf(w160) > -1 Then texts(k) = texts(k).Replace(w160, " ")
        Next
        If operand.IndexOf(w160) > -1 Then operand = operand.Replace(w160, " ")

        If isList And op < 5 Then
            If Not filterListCache.TryGetValue(listOffset, items) OrElse
               String.Join(",", items) <> operand Then
                items = operand.Split(","c)
                filterListCache(listOffset) = items
            End If
        Else
            items = New String() {operand}
        End If

        Try
            hit = False
            For Each item In items
                ' List items are trimmed; a single operand keeps its spaces ("cat " is not "cat").
                If items.Length > 1 Then item = item.Trim(allWhite)
                If item.Length < 1 Then Continue For
                For Each oneText As String In texts
                    Select Case op
                        Case 0, 1
                            hit = oneText.IndexOf(item, StringComparison.OrdinalIgnoreCase) > -1
                        Case 2
                            hit = oneText.TrimStart(allWhite).StartsWith(item, StringComparison.OrdinalIgnoreCase)
                        Case 3
                            hit = oneText.TrimEnd(allWhite).EndsWith(item, StringComparison.OrdinalIgnoreCase)
                        Case 4
                            hit = String.Equals(oneText.Trim(allWhite), item.Trim(allWhite), StringComparison.OrdinalIgnoreCase)
                        Case 5
                            hit = filterRegex(op, item).IsMatch(oneText.Trim(allWhite))
                        Case 6
                            hit = filterRegex(op, item).IsMatch(oneText)
                    End Select
                    If hit Then Exit For
                Next
                If hit Then Exit For
            Next
        Catch ex As Exception
            ' An invalid expression: the dialog reports it.
            filterError = True
            Return False
        End Try
        If op = 1 Then Return Not hit
        Return hit
    End Function

    ' The texts a filter applies to, in the entry just split into tuFields: the source, the
    ' target, both (each tested on its own), or the whole entry.
    Private Function filterFieldTexts(ByVal theField As Integer, ByVal theEntry As String) As String()
        Dim src As String = ""
        Dim trg As String = ""
        If tuSourceIdx > -1 And tuSourceIdx < tuFields.Length Then src = tuFields(tuSourceIdx)
        If tuTargetIdx > -1 And tuTargetIdx < tuFields.Length Then trg = tuFields(tuTargetIdx)
        If src Is Nothing Then src = ""
        If trg Is Nothing Then trg = ""
        Select Case theField
            Case 0 : Return New String() {src}
            Case 1 : Return New String() {trg}
            Case 2 : Return New String() {src, trg}
            Case Else : Return New String() {theEntry}
        End Select
    End Function

    ' The compiled expression of a wildcard (5) or regex (6) operand, case-insensitive.
    Private Function filterRegex(ByVal op As Integer, ByVal operand As String) As Regex
        Dim key As String = CStr(op) & w09 & operand
        Dim rx As Regex = Nothing
        If filterRegexCache.TryGetValue(key, rx) Then Return rx
        If op = 5 Then
            ' The whole text must match: * is any text and ? one character; everything else is
            ' literal ("*cat*" holds "cat", "cat*" begins with it).
            rx = New Regex("^" & Regex.Escape(operand).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Else
            rx = New Regex(operand, RegexOptions.IgnoreCase)
        End If
        filterRegexCache(key) = rx
        Return rx
    End Function

    ''' <summary>
    ''' Quick test of a whole block (dataBlockPassesFilter) for the pattern filter: True when an
    ''' operand of a "contains" filter (operator 0) occurs in theText at or after startPos.
    ''' filterFoundPointer is set to the 1-based position of the first occurrence, so the caller
    ''' can start reading at the entry holding it. With escapedText, the text is the raw XML of a
    ''' TMX/TBX file, where the operand is also searched with its characters escaped (&amp;amp;,
    ''' &amp;lt;, &amp;gt;). A filter that cannot be searched as plain text (another operator, or a
    ''' second filter combined with OR that is not a "contains") passes, with the pointer at
    ''' startPos.
    ''' </summary>
    Public Function foundFilter(ByVal theText As String, ByVal startPos As Integer, ByVal escapedText As Boolean) As Boolean
        Dim best As Integer = 0
        Dim slot As Integer
        If theText Is Nothing Then theText = ""
        If startPos < 1 Then startPos = 1
        If startPos > theText.Length Then Return False
        filterFoundPointer = startPos
        If filterOperator(fileChannel) <> 0 Then Return True
        best = firstOperandPosition(theText, startPos, fileChannel, filterIsList1, escapedText)
        ' With OR, a line may pass on filter 2 alone.
        slot = fileChannel + 10
        If findFilter(fileChannel, 1) = "OR" AndAlso filterOperande(slot).Length > 0 Then
            If filterOperator(slot) <> 0 Then Return True
            Dim second As Integer = firstOperandPosition(theText, startPos, slot, filterIsList2, escapedText)
            If second > 0 And (best = 0 Or second < best) Then best = second
        End If
        If best < 1 Then Return False
        filterFoundPointer = best
        Return True
    End Function

    ' 1-based position of the first operand (or list item) of the filter at slot, 0 when none.
    Private Function firstOperandPosition(ByVal theText As String, ByVal startPos As Integer, ByVal slot As Integer,
                                          ByVal isList As Boolean, ByVal escapedText As Boolean) As Integer
        Dim items() As String
        Dim best As Integer = 0
        Dim pos As Integer
        Dim item As String
        Dim escaped As String
        If filterOperande(slot).Length < 1 Then Return startPos
        If isList Then
            items = filterOperande(slot).Split(","c)
        Else
            items = New String() {filterOperande(slot)}
        End If
        For Each item In items
            If items.Length > 1 Then item = item.Trim(allWhite)
            If item.Length < 1 Then Continue For
            pos = theText.IndexOf(item, startPos - 1, StringComparison.OrdinalIgnoreCase) + 1
            If escapedText AndAlso fnPtr(fileChannel, 5) <> 0 Then
                escaped = item.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
                If escaped <> item Then
                    Dim pos2 As Integer = theText.IndexOf(escaped, startPos - 1, StringComparison.OrdinalIgnoreCase) + 1
                    If pos2 > 0 And (pos = 0 Or pos2 < pos) Then pos = pos2
                End If
            End If
            ' A no-break space in the file matches a space of the operand.
            If pos = 0 AndAlso item.IndexOf(" ") > -1 Then
                pos = theText.IndexOf(item.Replace(" ", w160), startPos - 1, StringComparison.OrdinalIgnoreCase) + 1
            End If
            If pos > 0 And (best = 0 Or pos < best) Then best = pos
        Next
        Return best
    End Function

    ''' <summary>
    ''' The suspicious-TU test (filter type 7) on the entry split into tuFields, with the options
    ''' of the suspicious dialog. A TU is suspicious when one active test fails:
    ''' suspiciousLength: source or target shorter than suspiciousMinimum or longer than
    ''' suspiciousMaximum characters; suspiciousLengthRatio: source and target lengths differ by
    ''' more than suspiciousLengthRatioValue % of the longer; suspiciousStopWords: more than
    ''' suspiciousStopWordRatio % of the target words are stop words of the source language (or of
    ''' the source words, stop words of the target language), a sign of an untranslated or
    ''' swapped unit; suspiciousSymbolRatio: more than suspiciousSymbolRatioValue % of a text is
    ''' not letters or spaces; suspiciousIdentical: source and target are the same;
    ''' suspiciousRunFilter: the TU passes the pattern filter of the file.
    ''' theReason gets what was found, theAdvice what to check (both shown in the status bar).
    ''' </summary>
    Public Function isSuspiciousTU(ByRef theReason As String, ByRef theAdvice As String) As Boolean
        Dim src As String = ""
        Dim trg As String = ""
        Dim reasons As New List(Of String)
        Dim advices As New List(Of String)
        Dim ratio As Integer
        If tuFields Is Nothing Then Return False
        If tuSourceIdx > -1 And tuSourceIdx < tuFields.Length Then src = tuFields(tuSourceIdx)
        If tuTargetIdx > -1 And tuTargetIdx < tuFields.Length Then trg = tuFields(tuTargetIdx)
        If src Is Nothing Then src = ""
        If trg Is Nothing Then trg = ""
        src = suspiciousPlainText(src)
        trg = suspiciousPlainText(trg)

        If suspiciousLength Then
            If src.Length < suspiciousMinimum Or trg.Length < suspiciousMinimum Then
                reasons.Add("Text shorter than " & suspiciousMinimum & " characters")
                advices.Add("check for a missing or truncated text")
            ElseIf src.Length > suspiciousMaximum Or trg.Length > suspiciousMaximum Then
                reasons.Add("Text longer than " & suspiciousMaximum & " characters")
                advices.Add("check for merged units")
            End If
        End If

        If suspiciousLengthRatio AndAlso (src.Length > 0 Or trg.Length > 0) Then
            ' The difference is counted on the longer text: 40 and 100 characters differ by 60%.
            ratio = 100 - CInt(Math.Min(src.Length, trg.Length) / Math.Max(src.Length, trg.Length) * 100)
            If ratio > suspiciousLengthRatioValue Then
                reasons.Add("Length difference " & ratio & "%")
                advices.Add("check for an incomplete translation")
            End If
        End If

        If suspiciousStopWords Then
            ratio = Math.Max(stopWordRatio(trg, iniSourceStopWords), stopWordRatio(src, iniTargetStopWords))
            If ratio > suspiciousStopWordRatio Then
                reasons.Add("Stop words of the other language: " & ratio & "%")
                advices.Add("check for an untranslated or reversed unit")
            End If
        End If

        If suspiciousSymbolRatio Then
            ratio = Math.Max(symbolRatio(src), symbolRatio(trg))
            If ratio > suspiciousSymbolRatioValue Then
                reasons.Add("Symbols and figures: " & ratio & "%")
                advices.Add("check for codes or garbage")
            End If
        End If

        If suspiciousIdentical AndAlso src.Length > 0 AndAlso
           String.Equals(src.Trim(allWhite), trg.Trim(allWhite), StringComparison.OrdinalIgnoreCase) Then
            reasons.Add("Source and target are identical")
            advices.Add("check for an untranslated unit")
        End If

        If suspiciousRunFilter AndAlso filterOperande(fileChannel).Length > 0 Then
            If passesFilters(joinArray(tuFields, w09)) Then
                reasons.Add("Matches the filter")
                advices.Add("check the filtered text")
            End If
        End If

        If reasons.Count = 0 Then Return False
        theReason = String.Join("; ", reasons)
        theAdvice = "Suspicious TU: " & String.Join("; ", advices) & "."
        Return True
    End Function

    ' The text of a field without tags and entities, no-break spaces as spaces, trimmed.
    Private Function suspiciousPlainText(ByVal theText As String) As String
        theText = Regex.Replace(theText, "<[/A-Za-z][^>]*>", "")
        theText = Regex.Replace(theText, "\{[0-9]+\}", "")
        theText = theText.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", w34).Replace("&apos;", "'").Replace("&nbsp;", " ").Replace("&amp;", "&")
        theText = theText.Replace(w160, " ")
        Return theText.Trim(allWhite)
    End Function

    ' Percentage of the words of theText found in a stop word list (words separated by commas,
    ' spaces or line breaks).
    Private Function stopWordRatio(ByVal theText As String, ByVal theList As String) As Integer
        Dim words() As String
        Dim stops As HashSet(Of String)
        Dim n As Integer = 0
        If theList Is Nothing OrElse theList.Trim(allWhite).Length < 1 Then Return 0
        words = Regex.Split(theText.ToLower(), "[^\p{L}\p{N}']+")
        stops = New HashSet(Of String)(theList.ToLower().Split(New Char() {","c, " "c, ChrW(13), ChrW(10), ChrW(9), ";"c}, StringSplitOptions.RemoveEmptyEntries))
        Dim total As Integer = 0
        For Each w As String In words
            If w.Length < 1 Then Continue For
            total += 1
            If stops.Contains(w) Then n += 1
        Next
        If total < 3 Then Return 0
        Return CInt(n / total * 100)
    End Function

    ' Percentage of the characters of theText that are neither letters nor white space.
    Private Function symbolRatio(ByVal theText As String) As Integer
        Dim n As Integer = 0
        If theText.Length < 1 Then Return 0
        For Each ch As Char In theText
            If Not (Char.IsLetter(ch) Or Char.IsWhiteSpace(ch)) Then n += 1
        Next
        Return CInt(n / theText.Length * 100)
    End Function

#End Region

#Region "Tabs"

    ''' <summary>
    ''' Recounts the open tabs after one was closed (its fileName(n, 0) cleared) or a new one was
    ''' opened (fileName(n, 0) = "\\\"), and closes the gaps: the tabs after an empty slot move down
    ''' one slot with everything that belongs to their file (names, pointers, open stream, search
    ''' and filter settings, column widths). fileChannel follows its tab. nbrTabs becomes the number
    ''' of tabs 0 to 4 that hold a file.
    ''' </summary>
    Public Sub countReorganizeTabs()
        Dim i As Integer
        Dim j As Integer
        For i = 0 To 3
            If fileName(i, 0).Length < 1 Then
                ' The next used slot comes down into this one.
                For j = i + 1 To 4
                    If fileName(j, 0).Length > 0 Then Exit For
                Next
                If j > 4 Then Exit For
                swapTabs(i, j)
                ' The active tab moves with its file; an active empty slot shows the file that
                ' takes its place.
                If fileChannel = j Then fileChannel = i
            End If
        Next
        nbrTabs = 0
        For i = 0 To 4
            If fileName(i, 0).Length > 0 Then nbrTabs = i + 1
        Next
        ' A closed last tab leaves fileChannel on an empty slot: the last open tab is shown.
        If fileChannel < 0 Or fileChannel > 4 Then fileChannel = 0
        If nbrTabs > 0 AndAlso fileName(fileChannel, 0).Length < 1 Then fileChannel = nbrTabs - 1
    End Sub

    ' Exchanges everything that belongs to the files of tabs a and b.
    Private Sub swapTabs(ByVal a As Integer, ByVal b As Integer)
        swapRows(fileName, a, b)
        swapRows(fnPtr, a, b)
        swapRows(nCol, a, b)
        swapRows(findFilter, a, b)
        swapRows(xCol, a, b)
        swapItems(flObject, a, b)
        swapItems(fileEOL, a, b)
        swapItems(isOnlyLF, a, b)
        swapItems(FilterIsApplied, a, b)
        swapItems(findText, a, b)
        swapItems(findConc, a, b)
        swapItems(FR_FindText, a, b)
        swapItems(FR_ReplaceText, a, b)
        swapItems(findCase, a, b)
        swapItems(findWW, a, b)
        swapItems(findConcExact, a, b)
        swapItems(findSelected, a, b)
        swapItems(typeOfFilter, a, b)
        swapItems(replaceRegex, a, b)
        swapItems(redStart, a, b)
        swapItems(doReplaceIdx, a, b)
        swapItems(concordanceIndex, a, b)
        swapItems(dgvColumnCount, a, b)
        swapItems(propSelected, a, b)
        swapItems(descSelected, a, b)
        ' Both filters of a tab: slots n and n + 10.
        swapItems(filterOperande, a, b)
        swapItems(filterOperande, a + 10, b + 10)
        swapItems(filterOperator, a, b)
        swapItems(filterOperator, a + 10, b + 10)
        swapItems(filterField, a, b)
        swapItems(filterField, a + 10, b + 10)
    End Sub

    Private Sub swapItems(Of T)(ByVal theArray() As T, ByVal a As Integer, ByVal b As Integer)
        Dim keep As T = theArray(a)
        theArray(a) = theArray(b)
        theArray(b) = keep
    End Sub

    Private Sub swapRows(Of T)(ByVal theArray(,) As T, ByVal a As Integer, ByVal b As Integer)
        Dim k As Integer
        Dim keep As T
        For k = 0 To theArray.GetUpperBound(1)
            keep = theArray(a, k)
            theArray(a, k) = theArray(b, k)
            theArray(b, k) = keep
        Next
    End Sub

#End Region

#Region "The current TU and the CAT document"

    ''' <summary>
    ''' Loads the TU of the current grid row (fnPtr(fileChannel, 0)) into thisEntry, from the row's
    ''' Tag, splits it into tuFields and sets thisLinePtr to its file position. False when the row
    ''' does not exist or holds no TU.
    ''' </summary>
    Public Function goGetOneTU() As Boolean
        Dim row As Integer = fnPtr(fileChannel, 0)
        Dim grid As DataGridView = My.Forms.Solnorix.ResultsGrid
        thisEntry = ""
        If row < 0 Or row >= grid.Rows.Count Then Return False
        If grid.Rows(row).Tag Is Nothing Then Return False
        thisEntry = grid.Rows(row).Tag.ToString
        If thisEntry.Length < 2 Then Return False
        If row <= linePtr.GetUpperBound(0) Then thisLinePtr = linePtr(row, 0)
        Return lineStatusAndSplit(thisEntry, True) > 0
    End Function

    ''' <summary>
    ''' The file's own line (TXT, without its line end) or unit (XML, up to its end tag) of
    ''' theEntry, a line of a filter: the two characters after w03 and the selection mark give its
    ''' place in the file, returned in filePos. bFileLenChars is left at the file's length.
    ''' </summary>
    Public Function lineAtFilterMarker(ByVal theEntry As String, ByRef filePos As Long) As String
        Dim pos As Integer = theEntry.IndexOf(w03)
        Dim diskLine As String = ""
        filePos = AscW(theEntry.Chars(pos + 2)) - 33
        If filePos < 32700 Then filePos *= 65501&
        filePos += AscW(theEntry.Chars(pos + 3)) - 33
        RefreshLenOfFile()
        readBinaryTextRaw(filePos, CInt(Math.Min(flObject(fileChannel).bFileLenChars - filePos, pos * 4 + 1000)), diskLine)
        If fnPtr(fileChannel, 5) = 0 Then Return diskLine.Split(ChrW(13), ChrW(10))(0)
        Return diskLine.Substring(0, diskLine.IndexOf(endEntryTag, StringComparison.Ordinal) + endEntryTag.Length)
    End Function

    ''' <summary>
    ''' Writes the CAT document (fnPtr(fileChannel, 3) = 5, held whole in dataBlock) to its file when
    ''' catBlockIsDirty is set, then clears the flag. With updateCounters, the progress counters of
    ''' the document header (&lt;!--WFN...) are brought up to date first (on save, close and quit; the
    ''' timed autosave skips them). A filtered TM is written to its filter file instead.
    ''' </summary>
    Public Sub saveBlockIfneeded(ByVal updateCounters As Boolean)
        If catBlockIsDirty = 0 Then Exit Sub
        If fileName(fileChannel, 0).Length < 2 Or fileName(fileChannel, 0).IndexOf("://") > -1 Then
            catBlockIsDirty = 0
            Exit Sub
        End If
        If fnPtr(fileChannel, 3) = 5 Then
            ' As readBinaryText does, singleBlock stands in when dataBlock does not hold the
            ' document; a text without trans-units is never written over it.
            If dataBlock.IndexOf("<trans-unit") = -1 AndAlso singleBlock.IndexOf("<trans-unit") > -1 Then dataBlock = singleBlock
            If dataBlock.IndexOf("<trans-unit") = -1 Then
                catBlockIsDirty = 0
                Exit Sub
            End If
            If updateCounters Then updateXlfCounters(dataBlock)
            writeBuilder(fileChannel) = False
            reWriteBinaryFile()
            singleBlock = dataBlock
        ElseIf FilterIsApplied(fileChannel) > 0 And dataBlock.Length > 10 Then
            writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
        End If
        catBlockIsDirty = 0
    End Sub

    ''' <summary>
    ''' Puts the translation newTargetAsSeenInBrowser (as displayed, with ‹n› tags) into the
    ''' &lt;target&gt; of the current trans-unit thisEntry, converted back to the XLIFF of the document;
    ''' a unit without &lt;target&gt; gets one after its &lt;/source&gt;. tuFields follows.
    ''' </summary>
    Public Sub insertTargetIntoThisEntry()
        Dim theTarget As String
        Dim startPos As Integer
        Dim endPos As Integer
        If thisEntry Is Nothing OrElse thisEntry.Length < 2 Then Exit Sub
        theTarget = untagHTMLtoXLIFF(newTargetAsSeenInBrowser, 0)
        startPos = instrTag(1, thisEntry, "<target", 1, True)
        If startPos > 0 AndAlso wMid(thisEntry, startPos - 1, 1) = "/" Then
            ' <target/> becomes <target>...</target>
            startPos = instrTag(1, thisEntry, "<target", 1, False)
            endPos = thisEntry.IndexOf(">", startPos - 1) + 1
            thisEntry = wMid(thisEntry, 1, endPos - 2).TrimEnd() & ">" & theTarget & "</target>" & wMid(thisEntry, endPos + 1, -1)
        ElseIf startPos > 0 Then
            endPos = thisEntry.IndexOf("</target>", startPos, StringComparison.OrdinalIgnoreCase) + 1
            If endPos < 1 Then Exit Sub
            thisEntry = wMid(thisEntry, 1, startPos) & theTarget & wMid(thisEntry, endPos, -1)
        Else
            endPos = thisEntry.IndexOf("</source>", StringComparison.OrdinalIgnoreCase) + 1
            If endPos < 1 Then Exit Sub
            endPos += "</source>".Length
            thisEntry = wMid(thisEntry, 1, endPos - 1) & w1310 & "<target>" & theTarget & "</target>" & wMid(thisEntry, endPos, -1)
        End If
        If tuFields IsNot Nothing AndAlso tuTargetIdx > -1 AndAlso tuTargetIdx < tuFields.Length Then tuFields(tuTargetIdx) = theTarget
    End Sub

    ''' <summary>
    ''' After thisEntry of the current row was changed (it was thisEntryBeforeEdit): replaces it in
    ''' dataBlock and in the row's Tag, then writes it to the file. The CAT document is rewritten
    ''' whole; in a TM or glossary the line is overwritten in place when its length is unchanged,
    ''' otherwise the old line is blanked and the new one inserted at its position (at the end of
    ''' the file for a line of a filter).
    ''' </summary>
    Public Sub updateLineInBlockAndDisk()
        Dim pos As Integer
        Dim row As Integer = fnPtr(fileChannel, 0)
        Dim grid As DataGridView = My.Forms.Solnorix.ResultsGrid
        Dim filePos As Long
        Dim oldLen As Integer
        Dim newLen As Integer
        Dim blank As String
        If thisEntry Is Nothing Or thisEntryBeforeEdit Is Nothing Then Exit Sub
        If thisEntryBeforeEdit.Length < 2 Then Exit Sub
        If areStringsEqual(thisEntryBeforeEdit, thisEntry, 0) = 0 Then Exit Sub

        pos = dataBlock.IndexOf(thisEntryBeforeEdit) + 1
        If pos > 0 Then dataBlock = wMid(dataBlock, 1, pos - 1) & thisEntry & wMid(dataBlock, pos + thisEntryBeforeEdit.Length, -1)
        If row > -1 And row < grid.Rows.Count Then grid.Rows(row).Tag = thisEntry

        If fnPtr(fileChannel, 3) = 5 Then
            If pos < 1 Then Exit Sub
            singleBlock = dataBlock
            catBlockIsDirty = 1
            saveBlockIfneeded(False)
        ElseIf fileName(fileChannel, 0).IndexOf("://") > -1 Then
            updateInWFS(thisEntryBeforeEdit, thisEntry, True)
        ElseIf FilterIsApplied(fileChannel) = 1 And thisEntryBeforeEdit.IndexOf(w03) > 2 Then
            ' A line of a filter, whose block is in memory: the two characters after w03 and the
            ' selection mark hold the line's place in the file. That line (with the tabs at its end
            ' that the filter trimmed from a TXT line), or that XML unit, is blanked in the file and
            ' the edited one added at the end, so the places of the other lines stay right; the
            ' block, the pointer lists and the row get the new place.
            pos = thisEntryBeforeEdit.IndexOf(w03)
            Dim filterLen As Long = flObject(fileChannel).bFileLenChars
            Dim edited As String = thisEntry
            Dim lastChar As String = ""
            Dim newLine As String = thisEntry.Substring(0, thisEntry.IndexOf(w03))
            FilterIsApplied(fileChannel) = 0 ' the file itself is read and written
            Dim diskLine As String = lineAtFilterMarker(thisEntryBeforeEdit, filePos)
            If fnPtr(fileChannel, 5) = 0 Then newLine &= diskLine.Substring(Math.Min(pos, diskLine.Length))
            writeBinaryText(filePos, New String(" "c, diskLine.Length + diffUTF16toUTF8(diskLine)), False)
            filePos = endOfFilePtr()
            readBinaryTextRaw(filePos - 1, 1, lastChar)
            If lastChar <> w10 And fnPtr(fileChannel, 5) = 0 Then newLine = fileEOL(fileChannel) & newLine
            newLine &= fileEOL(fileChannel)
            My.Forms.Solnorix.insertLineAtPointer(newLine, filePos)
            ' The new place: after the line end put first, or, in an XML file, before the footer.
            If lastChar <> w10 And fnPtr(fileChannel, 5) = 0 Then filePos += fileEOL(fileChannel).Length
            If fnPtr(fileChannel, 5) <> 0 Then
                RefreshLenOfFile()
                Dim unitAndFooter As String = newLine & addFooter()
                filePos = endOfFilePtr() - unitAndFooter.Length - diffUTF16toUTF8(unitAndFooter)
            End If
            FilterIsApplied(fileChannel) = 1
            flObject(fileChannel).bFileLenChars = filterLen
            Dim oldPlace As String = thisEntryBeforeEdit.Substring(pos + 2, 2)
            Dim newPlace As String = ChrW(CInt(filePos \ 65501 + 33)) & ChrW(CInt(filePos Mod 65501 + 33))
            thisEntry = edited.Replace(w03 & thisEntryBeforeEdit.Chars(pos + 1) & oldPlace, w03 & thisEntryBeforeEdit.Chars(pos + 1) & newPlace)
            singleBlock = singleBlock.Replace(thisEntryBeforeEdit.Substring(0, pos + 4), thisEntry.Substring(0, thisEntry.IndexOf(w03) + 4)).Replace(w04 & oldPlace, w04 & newPlace)
            dataBlock = singleBlock
            singleBlockPtr = singleBlockPtr.Replace(w04 & oldPlace, w04 & newPlace)
            strBuildFilter.Replace(w04 & oldPlace, w04 & newPlace)
            If row > -1 And row < grid.Rows.Count Then grid.Rows(row).Tag = thisEntry
        ElseIf row > -1 And row <= linePtr.GetUpperBound(0) Then
            filePos = linePtr(row, 0)
            oldLen = thisEntryBeforeEdit.Length + diffUTF16toUTF8(thisEntryBeforeEdit)
            newLen = thisEntry.Length + diffUTF16toUTF8(thisEntry)
            If oldLen = newLen Then
                writeBinaryText(filePos, thisEntry, False)
            Else
                blank = New String(" "c, oldLen)
                writeBinaryText(filePos, blank, False)
                My.Forms.Solnorix.insertLineAtPointer(thisEntry & fileEOL(fileChannel), filePos)
            End If
            For pos = 0 To 5
                dataBlockCache(pos) = ""
            Next
        End If
        thisEntryBeforeEdit = thisEntry
    End Sub

    ''' <summary>
    ''' Segments again the XML of the paragraphs in theXml, from position startPos, as a document is
    ''' segmented on import: each &lt;w:p&gt; paragraph goes through segmentOpenXml, and the
    ''' trans-units it returns are added to strBuild0; the text between paragraphs is kept as a
    ''' +Tools comment (&lt;!--WFX...XFW--&gt;). The caller empties strBuild0 first.
    ''' </summary>
    Public Sub loopToCollectAllSegments(ByVal theXml As String, ByVal startPos As Integer)
        Dim parStart As Integer
        Dim parEnd As Integer
        Dim between As String
        Dim segmented As String = ""
        If theXml Is Nothing Then Exit Sub
        If startPos < 1 Then startPos = 1
        If strBuild0 Is Nothing Then strBuild0 = New StringBuilder("")
        parStart = instrTag(startPos, theXml, "<w:p", 1, False)
        Do While parStart > 0
            between = wMid(theXml, startPos, parStart - startPos)
            If between.Trim(allWhite).Length > 0 Then strBuild0.Append("<!--WFX" & between & "XFW-->" & w1310)
            parEnd = theXml.IndexOf("</w:p>", parStart - 1, StringComparison.OrdinalIgnoreCase) + 1
            If parEnd < 1 Then parEnd = theXml.Length - 5
            segmented = ""
            segmentOpenXml(wMid(theXml, parStart, parEnd + 6 - parStart), segmented)
            strBuild0.Append(segmented)
            startPos = parEnd + 6
            parStart = instrTag(startPos, theXml, "<w:p", 1, False)
        Loop
        ' A text without paragraph (plain text) is one paragraph.
        between = wMid(theXml, startPos, -1)
        If between.Trim(allWhite).Length > 0 Then
            If strBuild0.Length = 0 Then
                segmented = ""
                segmentOpenXml(between, segmented)
                strBuild0.Append(segmented)
            Else
                strBuild0.Append("<!--WFX" & between & "XFW-->" & w1310)
            End If
        End If
    End Sub

#End Region

#Region "Web TMs"

    ' Server commands: delete one entry of a TXT web TM, of a TBX one (add: 10 and 52).
    Private Const wfsDeleteTxt As Integer = 11
    Private Const wfsDeleteTbx As Integer = 53

    ' True when the file of fileChannel is a web TBX (its entries are posted with the TBX commands).
    Private Function isWebTBX() As Boolean
        Return fnPtr(fileChannel, 6) <> 0 Or fnPtr(fileChannel, 3) = 7
    End Function

    ''' <summary>Deletes one entry (as read from the server) from the web TM of fileChannel.</summary>
    Public Sub deleteWFSEntry(ByVal theEntry As String)
        If theEntry Is Nothing Then Exit Sub
        theEntry = theEntry.Trim(allWhite)
        If theEntry.Length < 3 Then Exit Sub
        If isWebTBX() Then
            postCommandWFR(wfsDeleteTbx, theEntry)
        Else
            postCommandWFR(wfsDeleteTxt, theEntry)
        End If
        For k As Integer = 0 To 5
            dataBlockCache(k) = ""
        Next
    End Sub

    ''' <summary>
    ''' Replaces an entry of the web TM of fileChannel: the old entry is deleted on the server and
    ''' the new one is queued in entriesToAdd, which the caller posts in batches (commands 10/52).
    ''' With postNow the queue is posted at once.
    ''' </summary>
    Public Sub updateInWFS(ByVal oldEntry As String, ByVal newEntry As String, ByVal postNow As Boolean)
        If newEntry Is Nothing Then newEntry = ""
        deleteWFSEntry(oldEntry)
        newEntry = newEntry.Trim(allWhite)
        If newEntry.Length > 3 Then entriesToAdd &= newEntry & fileEOL(fileChannel)
        If postNow And entriesToAdd.Length > 0 Then
            If isWebTBX() Then
                postCommandWFR(52, entriesToAdd)
            Else
                postCommandWFR(10, entriesToAdd)
            End If
            entriesToAdd = ""
            ' The server's file changed: its length is asked again (in characters for UTF-16, as
            ' when it was opened), so that the last block is still known as the last.
            Dim theReply As String = ""
            getServerCounters(theReply)
            If flObject(mtChannel).bUnicode = 2 Then flObject(mtChannel).bFileLenChars /= 2
        End If
    End Sub

#End Region

#Region "MT test"

    ''' <summary>
    ''' Tests the MT engine of mtChannel as it is set up (the Test button of the MT setup): theText,
    ''' or when empty the source of the open segment, or a sample sentence, is sent to the engine,
    ''' the progress bar waits for the answer, and the source with the translation (or the reply of
    ''' the server when there is none) is shown in the companion window "mtThisSegment". The
    ''' suggestion the channel held before is kept.
    ''' </summary>
    Public Sub mtThisSegment(Optional ByVal theText As String = "")
        Dim thisChannel As Integer = mtChannel
        Dim holdMyTU As String = mtTUs(thisChannel)
        Dim holdDialog As String = busFormDialogName
        Dim theResult As String = ""
        Dim theName As String
        If theText Is Nothing Then theText = ""
        If theText.Trim(allWhite).Length < 1 Then theText = sourceAsSeenInBrowser
        If theText.Trim(allWhite).Length < 1 Then theText = "This sentence tests the machine translation engine."

        ' The definition just edited is read again, with a fresh connection.
        mtProperties(mtChannel).mtUrl = ""
        getMTparameters()
        httpClientDispose(mtChannel)
        MTstatus(mtChannel) = 1
        flObject(mtChannel).bDataReturn = Nothing
        mtTUs(mtChannel) = ""

        srcPreppedForMT = catTool.prepareTagsForMT(theText)
        trgPreppedForMT = ""
        sendMachineTranslate()

        ' The progress bar runs waitForMTgetResult (810) until the answer comes or 60 s pass.
        mtChannel = thisChannel
        modelessFormRunning = 810
        theName = mtProperties(mtChannel).mtVisibleName
        If theName Is Nothing OrElse theName.Length < 1 Then theName = mtProperties(mtChannel).mtName
        If theName Is Nothing Then theName = ""
        showProgressBar("Testing " & theName)
        modelessFormRunning = 0
        mtChannel = thisChannel

        If mtTUs(mtChannel).Length > 0 Then theResult = getTargetFromMtedTU(mtTUs(mtChannel))
        If theResult.Length < 1 Then
            ' No translation: what the server answered explains why.
            theResult = flObject(mtChannel).bDataReturn
            If theResult Is Nothing OrElse theResult.Length < 1 Then theResult = "No answer from the engine."
            theResult = "<span style=""color:red"">" & WebUtility.HtmlEncode(theResult) & "</span>"
        Else
            theResult = WebUtility.HtmlEncode(theResult)
        End If
        thisEntry = "<p><b>Source</b><br>" & WebUtility.HtmlEncode(theText) & "</p>" &
                    "<p><b>" & WebUtility.HtmlEncode(theName) & "</b><br>" & theResult & "</p>"
        catTool.openCompanion(tmCompanion, "mtThisSegment")

        mtTUs(mtChannel) = holdMyTU
        MTstatus(mtChannel) = 1
        busFormDialogName = holdDialog
    End Sub

#End Region

End Module
