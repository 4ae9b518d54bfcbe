Imports PlusTools.Aligner

Public Class AlignerTests

    Private Shared Function paragraphs(ParamArray lines() As String) As String
        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>The align job as filterTest leaves it on channel 11: two parallel texts become a TXT
    ''' TM whose header and entries the program's own TM reader takes.</summary>
    <Fact>
    Public Sub AlignFilesWritesParallelParagraphsAsATxtTm()
        Dim tmPath As String = Path.Combine(Path.GetTempPath(), "PlusTools-align-" & Guid.NewGuid.ToString("N") & ".txt")
        fileChannel = 11
        flObject(11).bSourceLang = "en-US"
        flObject(11).bTargetLang = "fr-FR"
        fileName(11, 0) = tmPath
        fileUserInitials = "TT"
        alignIsParallel = True
        sourceAsSeenInBrowser = paragraphs("The first paragraph has 3 apples.", "", "A second one, much longer than the first, talks about bold things.", "Third: 2024.")
        targetAsSeenInBrowser = paragraphs("Le premier paragraphe a 3 pommes.", "Un deuxième, bien plus long que le premier, parle de choses grasses.", "Troisième : 2024.")
        Try
            AlignFiles()
            Assert.Equal(1, busformReturn)
            Dim lines() As String = File.ReadAllLines(tmPath).Where(Function(l) l.Length > 0).ToArray
            Assert.Equal(4, lines.Length)
            Dim header() As String = lines(0).Split(ControlChars.Tab)
            Assert.StartsWith("%", header(0))
            Assert.Equal("%en-US", header(3))
            Assert.Equal("%fr-FR", header(5))
            Dim third() As String = lines(3).Split(ControlChars.Tab)
            Assert.Equal("en-US", third(3))
            Assert.Equal("Third: 2024.", third(4))
            Assert.Equal("fr-FR", third(5))
            Assert.Equal("Troisième : 2024.", third(6))
        Finally
            File.Delete(tmPath)
        End Try
    End Sub

    ''' <summary>A sentence that only one side has does not shift the pairs after it: the pairs keep
    ''' their order, and the sentences sharing a number stand in one pair.</summary>
    <Fact>
    Public Sub PairUnitsKeepsOrderPastASentenceOnlyOneSideHas()
        Dim src As New List(Of String) From {"One short line.", "The invoice 4711 is due in May.", "Thanks for reading."}
        Dim trg As New List(Of String) From {"Une ligne courte.", "Cette phrase n'existe que dans la traduction et elle est assez longue.", "La facture 4711 est due en mai.", "Merci de votre lecture."}
        Dim pairs As List(Of String()) = pairUnits(src, trg)
        Assert.Equal("One short line.", pairs(0)(0))
        Assert.Equal("Une ligne courte.", pairs(0)(1))
        Dim invoice As String() = pairs.Single(Function(p) p(0).Contains("4711"))
        Assert.Contains("La facture 4711", invoice(1))
        Assert.Equal("Thanks for reading.", pairs.Last()(0))
        Assert.Equal("Merci de votre lecture.", pairs.Last()(1))
    End Sub

    ''' <summary>Without "Content is parallel" the paragraphs are cut into sentences by the program's
    ''' segmentation rules.</summary>
    <Fact>
    Public Sub SplitSentencesCutsAtSegmentBreaks()
        Dim units As List(Of String) = splitSentences(splitParagraphs("First sentence here. Second one follows! Third?"), "")
        Assert.Equal(3, units.Count)
        Assert.Equal("Second one follows!", units(1))
    End Sub

End Class
