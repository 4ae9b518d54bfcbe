Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' The aligner: pairs a source text with its translation, both pasted into filterTest's "align"
''' dialog, and writes the pairs as a tab-delimited TM. filterTest leaves the job on channel 11:
''' languages in flObject(11), the texts in sourceAsSeenInBrowser / targetAsSeenInBrowser and the
''' TM's path in fileName(11, 0). alignTwoFiles starts the progress bar, whose timer runs
''' AlignFiles (modelessFormRunning 1027); afterAlign then opens the TM in a tab.
''' </summary>
Public Module Aligner

    ''' <summary>Scratch text shared with filterTest's dialogs and the segmenter.</summary>
    Public Zs1 As String = ""

    Private ReadOnly numberPattern As New Regex("\d+(?:[.,]\d+)*")
    Private ReadOnly tagPattern As New Regex("</?([A-Za-z][^\s>/]*)[^>]*>")

    ''' <summary>
    ''' Runs the alignment under the progress bar. busformReturn tells filterTest the outcome: 1
    ''' closes the dialog, 2 (Cancel in the progress bar) keeps it open.
    ''' </summary>
    Public Sub alignTwoFiles()
        modelessFormRunning = 1027
        showProgressBar("Aligning " & flObject(fileChannel).bSourceLang & " ~ " & flObject(fileChannel).bTargetLang)
        If busformReturn <> 2 Then busformReturn = 1
    End Sub

    ''' <summary>
    ''' Splits both texts into paragraphs, or into sentences when the content is not marked as
    ''' parallel, pairs them in order, and writes the TM in the program's TXT TM format.
    ''' </summary>
    Public Sub AlignFiles()
        Dim srcUnits As List(Of String) = splitParagraphs(sourceAsSeenInBrowser)
        Dim trgUnits As List(Of String) = splitParagraphs(targetAsSeenInBrowser)
        If Not alignIsParallel Then
            initAbbreviationsStopwords()
            srcUnits = splitSentences(srcUnits, abbreviationsFor(0))
            trgUnits = splitSentences(trgUnits, abbreviationsFor(1))
        End If
        If srcUnits.Count = 0 Or trgUnits.Count = 0 Then
            WfMessageBox("Nothing to align: one of the texts has no paragraphs.", 0, "+Tools")
            busformReturn = 2
            Exit Sub
        End If

        Dim pairs As List(Of String()) = pairUnits(srcUnits, trgUnits)
        If pairs Is Nothing Then Exit Sub           ' cancelled in the progress bar

        fnPtr(fileChannel, 3) = 1      ' TXT TM
        fnPtr(fileChannel, 5) = 0
        fnPtr(fileChannel, 6) = 0
        fileEOL(fileChannel) = w1310
        Dim tm As New StringBuilder(makeTXTheader())
        tm.Append(fileEOL(fileChannel))
        For Each pair As String() In pairs
            tm.Append(Solnorix.createNewEntry(fileUserInitials, flatten(pair(0)), flatten(pair(1))))
        Next
        Dim content As String = tm.ToString
        writeStringIntoFile(fileName(fileChannel, 0), content)
        busformReturn = 1
    End Sub

    ''' <summary>
    ''' After the align dialog: back to the channel that was active, then, when an aligned TM was
    ''' written, opens it in a new tab the way a dropped file is opened.
    ''' </summary>
    Public Sub afterAlign(ByVal previousChannel As Integer)
        Dim alignedTM As String = fileName(11, 0)
        fileChannel = previousChannel
        If busformReturn <> 1 Or alignedTM.Length < 1 Then
            ' With no file open, the welcome text (hidden by its "click here to align") comes back.
            If fileName(fileChannel, 0).Length < 2 Then Solnorix.showFirstHelp(True)
            Exit Sub
        End If
        If Not MachineTranslation.fileExists(alignedTM, False) Then Exit Sub
        fileName(11, 0) = ""
        If fileName(0, 0).Length < 4 Then nbrTabs = 0
        If nbrTabs > 4 And fileName(fileChannel, 0).Length > 0 Then
            WfMessageBox("The aligned TM is saved as~~" & alignedTM & "~~All 5 tabs are used: close one tab to open it.", 0, "+Tools")
            Exit Sub
        End If
        If nbrTabs > 0 Then
            If fileName(fileChannel, 0).Length > 0 Then
                fileChannel = nbrTabs
                nbrTabs += 1
            End If
        Else
            fileChannel = 0
            nbrTabs = 1
        End If
        MachineTranslation.closeBinaryFile()
        fileName(fileChannel, 0) = alignedTM
        flObject(fileChannel).bSourceLang = ""
        flObject(fileChannel).bTargetLang = ""
        Solnorix.userOpensFile(alignedTM)
    End Sub

    ''' <summary>The non-blank lines of a text, trimmed.</summary>
    Public Function splitParagraphs(ByVal theText As String) As List(Of String)
        Dim paras As New List(Of String)
        If theText Is Nothing Then Return paras
        For Each line As String In theText.Split(New String() {w1310, w13, w10}, StringSplitOptions.None)
            line = line.Trim(allWhite)
            If line.Length > 0 Then paras.Add(line)
        Next
        Return paras
    End Function

    ''' <summary>
    ''' Cuts each paragraph into sentences with the program's own segmentation rules
    ''' (catTool.findSegmentInParagraph, ListOfSegmentBreaks and the abbreviations list).
    ''' </summary>
    Public Function splitSentences(ByVal paras As List(Of String), ByVal theAbbreviations As String) As List(Of String)
        Dim sentences As New List(Of String)
        For Each par As String In paras
            Dim ind As Integer = 1
            Do While ind <= par.Length
                Dim endPos As Integer = par.Length + 1
                findSegmentInParagraph(par, par, ind, endPos, theAbbreviations)
                If endPos < ind Or endPos > par.Length Then endPos = par.Length
                Dim sentence As String = wMid(par, ind, endPos - ind + 1).Trim(allWhite)
                If sentence.Length > 0 Then sentences.Add(sentence)
                ind = endPos + 1
            Loop
        Next
        Return sentences
    End Function

    Private Function abbreviationsFor(ByVal side As Integer) As String
        If actingAbbreviations Is Nothing OrElse actingAbbreviations.Length <= side Then Return ""
        If actingAbbreviations(side) Is Nothing Then Return ""
        Return actingAbbreviations(side)
    End Function

    ''' <summary>Tabs and line breaks would break the TM's line format.</summary>
    Private Function flatten(ByVal theText As String) As String
        Return theText.Replace(w1310, " ").Replace(w13, " ").Replace(w10, " ").Replace(w09, " ").Trim
    End Function

    ''' <summary>
    ''' Pairs the units in order by dynamic programming over 1-1, 1-0, 0-1, 2-1 and 1-2 groups. A
    ''' group costs by how far its target length strays from the source length times the texts'
    ''' overall ratio; numbers and tags found on both sides make a pair cheaper, on one side only
    ''' dearer. Units left alone (1-0, 0-1) are not written. Nothing when Cancel is clicked in the
    ''' progress bar (busformReturn 2).
    ''' </summary>
    Public Function pairUnits(ByVal src As List(Of String), ByVal trg As List(Of String)) As List(Of String())
        Dim n As Integer = src.Count, m As Integer = trg.Count
        Dim srcLen As Integer = 0, trgLen As Integer = 0
        For Each s As String In src : srcLen += s.Length : Next
        For Each s As String In trg : trgLen += s.Length : Next
        Dim ratio As Double = If(srcLen > 0, trgLen / srcLen, 1.0)
        Dim srcAnchors(n - 1) As HashSet(Of String), trgAnchors(m - 1) As HashSet(Of String)
        For i As Integer = 0 To n - 1 : srcAnchors(i) = anchorsOf(src(i)) : Next
        For j As Integer = 0 To m - 1 : trgAnchors(j) = anchorsOf(trg(j)) : Next

        ' Only cells near the diagonal are computed: j within band of i * m / n.
        Dim band As Integer = Math.Max(30, Math.Abs(n - m) + 30)
        Dim width As Integer = 2 * band + 1
        Dim cost(n, width - 1) As Double
        Dim back(n, width - 1) As Byte
        Dim moves As Integer(,) = {{1, 1}, {1, 0}, {0, 1}, {2, 1}, {1, 2}}
        For i As Integer = 0 To n
            For k As Integer = 0 To width - 1
                cost(i, k) = Double.MaxValue
            Next
        Next
        cost(0, columnOf(0, 0, n, m, band)) = 0
        For i As Integer = 0 To n
            If i Mod 200 = 0 And n > 400 Then
                refreshProgressBar(CInt(i / n * 100), "Aligning: " & String.Format("{0:###,##0}", i) & " of " & String.Format("{0:###,##0}", n))
                If busformReturn = 2 Then Return Nothing
            End If
            Dim center As Integer = CInt(Math.Round(i * m / Math.Max(n, 1)))
            For j As Integer = Math.Max(0, center - band) To Math.Min(m, center + band)
                Dim k As Integer = columnOf(i, j, n, m, band)
                If cost(i, k) = Double.MaxValue Then Continue For
                For mv As Integer = 0 To 4
                    Dim i2 As Integer = i + moves(mv, 0), j2 As Integer = j + moves(mv, 1)
                    If i2 > n Or j2 > m Then Continue For
                    Dim k2 As Integer = columnOf(i2, j2, n, m, band)
                    If k2 < 0 Or k2 >= width Then Continue For
                    Dim c As Double = cost(i, k) + groupCost(src, trg, srcAnchors, trgAnchors, i, j, moves(mv, 0), moves(mv, 1), ratio)
                    If c < cost(i2, k2) Then
                        cost(i2, k2) = c
                        back(i2, k2) = CByte(mv)
                    End If
                Next
            Next
        Next

        Dim pairs As New List(Of String())
        Dim ci As Integer = n, cj As Integer = m
        If cost(n, columnOf(n, m, n, m, band)) = Double.MaxValue Then Return pairs
        Do While ci > 0 Or cj > 0
            Dim mv As Integer = back(ci, columnOf(ci, cj, n, m, band))
            Dim di As Integer = moves(mv, 0), dj As Integer = moves(mv, 1)
            If di > 0 And dj > 0 Then
                pairs.Add(New String() {String.Join(" ", src.GetRange(ci - di, di)), String.Join(" ", trg.GetRange(cj - dj, dj))})
            End If
            ci -= di
            cj -= dj
        Loop
        pairs.Reverse()
        Return pairs
    End Function

    Private Function columnOf(ByVal i As Integer, ByVal j As Integer, ByVal n As Integer, ByVal m As Integer, ByVal band As Integer) As Integer
        Return j - CInt(Math.Round(i * m / Math.Max(n, 1))) + band
    End Function

    Private Function groupCost(ByVal src As List(Of String), ByVal trg As List(Of String),
                               ByVal srcAnchors As HashSet(Of String)(), ByVal trgAnchors As HashSet(Of String)(),
                               ByVal i As Integer, ByVal j As Integer, ByVal di As Integer, ByVal dj As Integer, ByVal ratio As Double) As Double
        If di = 0 Or dj = 0 Then Return 6.0
        Dim ls As Integer = 0, lt As Integer = 0
        Dim sa As New HashSet(Of String), ta As New HashSet(Of String)
        For x As Integer = i To i + di - 1
            ls += src(x).Length
            sa.UnionWith(srcAnchors(x))
        Next
        For y As Integer = j To j + dj - 1
            lt += trg(y).Length
            ta.UnionWith(trgAnchors(y))
        Next
        Dim c As Double = Math.Abs(Math.Log((lt + 1) / (ls * ratio + 1))) * 2
        If di + dj > 2 Then c += 2.0
        Dim common As Integer = sa.Intersect(ta).Count
        c -= common * 2.0
        c += sa.Count - common + ta.Count - common
        Return c
    End Function

    ''' <summary>The numbers and tag names of a unit, which a translation keeps.</summary>
    Private Function anchorsOf(ByVal unit As String) As HashSet(Of String)
        Dim anchors As New HashSet(Of String)
        For Each mt As Match In numberPattern.Matches(unit)
            anchors.Add("#" & mt.Value.Replace(",", "").Replace(".", ""))
        Next
        For Each mt As Match In tagPattern.Matches(unit)
            anchors.Add("<" & mt.Groups(1).Value.ToLowerInvariant)
        Next
        Return anchors
    End Function

End Module
