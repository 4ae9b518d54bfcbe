Imports System.IO.Compression
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports System.Windows.Forms

''' <summary>CAT mode on a 6-paragraph DOCX (one bold run, "Press 5 buttons now.") opened en -> fr,
''' with the CAT TM of the minimal setup (MinimalTM_en-fr.txt): the keys pressed on the document
''' grid and the ☰ menu rows (processDGVcellMouseUp), checked in the grid and in the files.</summary>
<Collection("Program")>
Public Class CatModeTests
    Implements IDisposable

    Private ReadOnly fx As ProgramFixture
    Private ReadOnly docDir As String = Path.Combine(Path.GetTempPath(), "PlusTools-cat-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly keep As (fuzzy As Integer, mt As Integer, copySource As Boolean, withMT As Boolean, sourceLang As String, targetLang As String)

    Private Shared ReadOnly Paragraphs As String() = {
        "<w:r><w:t>The cat sleeps on the mat.</w:t></w:r>",
        "<w:r><w:t>Open the door slowly.</w:t></w:r>",
        "<w:r><w:t>Close the red window carefully.</w:t></w:r>",
        "<w:r><w:t>Press 5 buttons now.</w:t></w:r>",
        "<w:r><w:t xml:space=""preserve"">Read the </w:t></w:r><w:r><w:rPr><w:b/></w:rPr><w:t>manual</w:t></w:r><w:r><w:t xml:space=""preserve""> first.</w:t></w:r>",
        "<w:r><w:t>This sentence has no match at all.</w:t></w:r>"}

    ' The TM: two exact matches, one fuzzy (92%) and, as its last entry, "Press 5 buttons now." with
    ' a 6 in its target.
    Private Shared ReadOnly TmPairs As String()() = {
        ({"The cat sleeps on the mat.", "Le chat dort sur le tapis."}),
        ({"Open the door slowly.", "Ouvrez la porte lentement."}),
        ({"Close the red windows carefully.", "Fermez les fenetres rouges avec soin."}),
        ({"Press 5 buttons now.", "Appuyez sur 6 boutons maintenant."})}

    Public Sub New(fx As ProgramFixture)
        Me.fx = fx
        fx.Messages.Clear()
        Directory.CreateDirectory(docDir)
        keep = (autoFuzzyThreshold, mtThreshold, catCopySource, catPretranslateToolWithMT, userSourceLang, userTargetLang)
    End Sub

    ''' <summary>Closes the open segment, the document, the TM and the report windows.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        closeSegment()
        fx.Run(Sub()
                   For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(w) TypeOf w Is QAform Or TypeOf w Is Concordance).ToList
                       f.Close()
                   Next
                   closeBinaryFile()
                   fileName(fileChannel, 0) = ""
                   fnPtr(fileChannel, 3) = 0
                   fnPtr(fileChannel, 5) = 0
                   Dim theChannel As Integer = fileChannel
                   fileChannel = mtFnnb
                   closeBinaryFile()
                   fileName(mtFnnb, 0) = ""
                   fileChannel = theChannel
                   thisTMindex(0) = ""
                   thisTMindex(1) = Nothing
                   fx.Grid.Rows.Clear()
                   dgvRowCount = 0
                   autoFuzzyThreshold = keep.fuzzy
                   mtThreshold = keep.mt
                   catCopySource = keep.copySource
                   catPretranslateToolWithMT = keep.withMT
                   ' The languages chosen when the document opened.
                   userSourceLang = keep.sourceLang
                   userTargetLang = keep.targetLang
               End Sub)
        For Each f In Directory.GetFiles(fx.AppDir).Where(Function(p) p.Contains("MinimalTM_en-fr.") Or p.EndsWith(".ptxlf"))
            File.Delete(f)
        Next
        Directory.Delete(docDir, True)
    End Sub

    Friend Shared Sub writeDocx(ByVal docPath As String)
        Using zip As ZipArchive = ZipFile.Open(docPath, ZipArchiveMode.Create)
            Dim parts As New Dictionary(Of String, String) From {
                {"[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/></Types>"},
                {"_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""word/document.xml""/></Relationships>"},
                {"word/document.xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" & String.Concat(Paragraphs.Select(Function(p) "<w:p>" & p & "</w:p>")) & "<w:sectPr/></w:body></w:document>"}}
            For Each part In parts
                Using w As New StreamWriter(zip.CreateEntry(part.Key).Open(), New UTF8Encoding(False))
                    w.Write(part.Value)
                End Using
            Next
        End Using
    End Sub

    Private ReadOnly Property tmPath As String
        Get
            Return Path.Combine(fx.AppDir, "MinimalTM_en-fr.txt")
        End Get
    End Property

    ''' <summary>The CAT TM as the program writes a TXT TM (UTF-16, a header line).</summary>
    Private Sub seedTM()
        Dim tm As New StringBuilder("%20260101~120000" & vbTab & "%TT" & vbTab & "%S=0000000000" & vbTab & "%en" & vbTab & "%L=0000000000" & vbTab & "%fr" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & vbCrLf)
        For Each pair In TmPairs
            tm.Append("20260101~120000" & vbTab & "TT" & vbTab & "0" & vbTab & "en" & vbTab & pair(0) & vbTab & "fr" & vbTab & pair(1) & vbTab & vbTab & vbTab & vbTab & vbTab & vbCrLf)
        Next
        File.WriteAllText(tmPath, tm.ToString, Encoding.Unicode)
    End Sub

    ''' <summary>Opens the DOCX as userOpensFile does: languages en -> fr, the import notice read.</summary>
    Friend Function openDoc() As String
        Dim docPath As String = Path.Combine(docDir, "six.docx")
        writeDocx(docPath)
        seedTM()
        fx.Answer = Function(f)
                        If TypeOf f Is busForm AndAlso busFormDialogName = "preTranslate" Then
                            DirectCast(f.Controls.Find("ComboBox1", True)(0), ComboBox).Text = "en"
                            DirectCast(f.Controls.Find("ComboBox2", True)(0), ComboBox).Text = "fr"
                            DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()
                            Return True
                        End If
                        If TypeOf f Is WfDialog Then fx.Reply(f, 1) : Return True
                        Return False
                    End Function
        openAsUser(docPath, 6)
        fx.Messages.Clear()
        Return docPath
    End Function

    ''' <summary>Opens a file as the browse icon does (userOpensFile); theRows units show.</summary>
    Private Sub openAsUser(ByVal thePath As String, ByVal theRows As Integer)
        fx.Run(Sub()
                   closeBinaryFile()
                   fileName(fileChannel, 0) = thePath
                   fx.Main.userOpensFile(thePath)
               End Sub)
        Assert.Equal(theRows, fx.Run(Function() fx.Grid.RowCount))
    End Sub

    ' A pass that never ends fails the test instead of holding the run.
    Private Sub runOrFail(ByVal action As Action)
        Dim job As Task = Task.Run(Sub() fx.Run(action))
        If Not job.Wait(TimeSpan.FromSeconds(120)) Then Throw New TimeoutException("The pass did not end.")
        If job.Exception IsNot Nothing Then Throw job.Exception.InnerException
    End Sub

    ''' <summary>Presses a key on the document grid (DGV_KeyDown); dialogs get OK unless answer says otherwise.</summary>
    Private Sub key(ByVal k As Keys, Optional ByVal answer As Func(Of Form, Boolean) = Nothing)
        fx.Answer = If(answer, AddressOf answerOK)
        runOrFail(Sub() fx.Main.DGV_KeyDown(fx.Grid, New KeyEventArgs(k)))
    End Sub

    ''' <summary>Chooses a row of the ☰ menu as its click handler does.</summary>
    Friend Sub menu(ByVal theRow As String, Optional ByVal answer As Func(Of Form, Boolean) = Nothing)
        fx.Answer = If(answer, AddressOf answerOK)
        runOrFail(Sub()
                      theDGV2key = theRow
                      GetType(Solnorix).GetMethod("processDGVcellMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fx.Main, Nothing)
                  End Sub)
    End Sub

    Private Function answerOK(ByVal f As Form) As Boolean
        If Not TypeOf f Is WfDialog Then Return False
        fx.Reply(f, 1)
        Return True
    End Function

    ''' <summary>The threshold asked by ☰ Translate to fuzzy: 70.</summary>
    Private Function thresholdAt70(ByVal f As Form) As Boolean
        If Not TypeOf f Is WfDialog Then Return False
        If msgBoxText = "Fuzzy threshold" Then f.Controls.Find("TextBox1", True)(0).Text = "70"
        fx.Reply(f, 1)
        Return True
    End Function

    ''' <summary>The pretranslation dialog: threshold 70, the source copied where there is no match.</summary>
    Private Function pretranslationAt70(ByVal f As Form) As Boolean
        Return pretranslationAt70(f, False)
    End Function

    ''' <summary>The pretranslation dialog at threshold 70, where there is no match the source copied
    ''' or, withMT, machine translation used.</summary>
    Friend Function pretranslationAt70(ByVal f As Form, ByVal withMT As Boolean) As Boolean
        If TypeOf f Is WfDialog Then Return answerOK(f)
        If Not TypeOf f Is busForm Then Return False
        f.Controls.Find("TextBox1", True)(0).Text = "70"
        DirectCast(f.Controls.Find("CheckBox1", True)(0), CheckBox).Checked = Not withMT
        DirectCast(f.Controls.Find("CheckBox2", True)(0), CheckBox).Checked = withMT
        DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()
        Return True
    End Function

    ''' <summary>Escape in the open segment (its timed key): closes it without saving, back to the grid.
    ''' The first Escape closes the suggestion list when it is shown.</summary>
    Private Sub closeSegment()
        fx.Answer = Function(f)
                        If Not TypeOf f Is WfDialog Then Return False
                        fx.Reply(f, 6)
                        Return True
                    End Function
        fx.Run(Sub()
                   For i As Integer = 1 To 2
                       If Not fx.Main.Controls.Find("WebBrowserTarget", True)(0).Visible Then Exit For
                       timedKeyCode = 27
                       fx.Main.processTimedKeyCode()
                       timedKeyCode = 0
                   Next
               End Sub)
    End Sub

    ''' <summary>F9 from the first row at threshold 70, back on the grid afterwards.</summary>
    Private Sub translateToFuzzy()
        autoFuzzyThreshold = 70
        key(Keys.F9)
        closeSegment()
    End Sub

    Friend Function gridTargets() As String()
        Return Enumerable.Range(0, fx.Run(Function() fx.Grid.RowCount)).Select(Function(i) fx.RowText(i)(gridTargetIdx)).ToArray
    End Function

    Private Shared Function targetsIn(ByVal xliff As String) As String()
        Return Regex.Matches(xliff, "<target>(.*?)</target>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray
    End Function

    Friend Function workFileTargets() As String()
        Return targetsIn(File.ReadAllText(Path.Combine(fx.AppDir, "six.docx.ptxlf")))
    End Function

    Private Function tmSources() As String()
        Return File.ReadAllLines(tmPath, Encoding.Unicode).Skip(1).Where(Function(l) l.Length > 0).Select(Function(l) l.Split(ChrW(9))(4)).ToArray
    End Function

    Private Shared ReadOnly FilledToFuzzy As String() = {"Le chat dort sur le tapis.", "Ouvrez la porte lentement.", "Fermez les fenetres rouges avec soin.", "Appuyez sur 6 boutons maintenant.", "", ""}

    ''' <summary>The opened document leaves the focus on its grid: the WYSIWYG preview browsers show
    ''' only with the preview, so setActiveControl does not hand the keys to them.</summary>
    <Fact>
    Public Sub KeysReachTheDocumentGrid()
        openDoc()
        fx.Run(Sub() fx.Main.setActiveControl(False))
        Assert.False(fx.Run(Function() fx.Main.Controls.Find("WebTrgWYSIWYG", True)(0).Visible))
        Assert.False(fx.Run(Function() fx.Main.Controls.Find("WebSrcWYSIWYG", True)(0).Visible))
        Assert.Same(fx.Grid, fx.Run(Function() fx.Main.ActiveControl))
    End Sub

    ''' <summary>F9: from the row it starts on, every segment at or above the threshold gets its TM
    ''' target, in the grid and the .ptxlf work file, up to the first one below it (row 5).</summary>
    <Fact>
    Public Sub TranslateToFuzzyFillsEverySegmentAtTheThreshold()
        openDoc()
        translateToFuzzy()
        Assert.Equal(FilledToFuzzy, gridTargets())
        Assert.Equal(FilledToFuzzy.Take(4).Concat({"", ""}), workFileTargets())
        Assert.Equal(0, autoMode)
    End Sub

    ''' <summary>☰ Translate to fuzzy on an XLIFF file: the threshold asked, the .xlf written back
    ''' with its targets.</summary>
    <Fact>
    Public Sub TranslateToFuzzyFromTheMenuWritesTheXliffBack()
        Dim xlf As String = Path.Combine(docDir, "four.xlf")
        Dim sources As String() = {"The cat sleeps on the mat.", "Open the door slowly.", "Press 5 buttons now.", "This sentence has no match at all."}
        File.WriteAllText(xlf, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<xliff version=""1.2"" xmlns=""urn:oasis:names:tc:xliff:document:1.2"">" & vbCrLf &
            "<file original=""four.txt"" source-language=""en"" target-language=""fr"" datatype=""plaintext"">" & vbCrLf & "<body>" & vbCrLf &
            String.Concat(sources.Select(Function(t, i) "<trans-unit id=""" & (i + 1) & """>" & vbCrLf & "<source>" & t & "</source>" & vbCrLf & "<target></target>" & vbCrLf & "</trans-unit>" & vbCrLf)) &
            "</body>" & vbCrLf & "</file>" & vbCrLf & "</xliff>" & vbCrLf, New UTF8Encoding(False))
        seedTM()
        fx.Answer = AddressOf answerOK
        openAsUser(xlf, 4)
        menu("Translate to fuzzy", AddressOf thresholdAt70)
        closeSegment()
        Dim filled As String() = {"Le chat dort sur le tapis.", "Ouvrez la porte lentement.", "Appuyez sur 6 boutons maintenant.", ""}
        Assert.Equal(70, autoFuzzyThreshold)
        Assert.Equal(filled, gridTargets())
        Assert.Equal(filled, targetsIn(File.ReadAllText(xlf)))
    End Sub

    ''' <summary>Row 3 clicked, ☰ Translate to fuzzy at 70: segments 3 and 4 filled, the run stops at
    ''' segment 5 and opens it (the open segment is the grid's current row).</summary>
    <Fact>
    Public Sub TranslateToFuzzyOpensTheSegmentWhereItStops()
        openDoc()
        fx.Run(Sub()
                   fx.Grid.CurrentCell = fx.Grid.Rows(2).Cells(gridSourceIdx)
                   MainWindowTests.handle(fx.Main, "DGV_Click", fx.Grid, EventArgs.Empty)
               End Sub)
        menu("Translate to fuzzy", AddressOf thresholdAt70)
        Assert.Equal({"", "", "Fermez les fenetres rouges avec soin.", "Appuyez sur 6 boutons maintenant.", "", ""}, gridTargets())
        Assert.Equal({4, 4, 2}, fx.Run(Function() {fx.Grid.CurrentCell.RowIndex, fnPtr(fileChannel, 0), dgvCellEditing}))
    End Sub

    ''' <summary>☰ Pretranslate: targets from the TM at the threshold of the dialog (numbers taken
    ''' from the source, as the suggestion shows them), the source copied where there is no match.</summary>
    <Fact>
    Public Sub PretranslateFillsFromTheTMAndCopiesTheSource()
        openDoc()
        menu("Pretranslate", AddressOf pretranslationAt70)
        Assert.Equal({"busForm: Pretranslation: getFuzzyThreshold", "WfDialog: +Tools: ""Pretranslation"" has been completed"}, fx.Messages)
        Assert.Equal({"Le chat dort sur le tapis.", "Ouvrez la porte lentement.", "Fermez les fenetres rouges avec soin.", "Appuyez sur 5 boutons maintenant.",
                      "‹1›Read the ‹2›manual‹3› first.‹4›", "This sentence has no match at all."}, gridTargets())
        Dim targets As String() = workFileTargets()
        Assert.Equal("Appuyez sur 5 boutons maintenant.", targets(3))
        Assert.Contains("&lt;w:b/&gt;", targets(4))
        Assert.Equal("This sentence has no match at all.", targets(5))
    End Sub

    ''' <summary>☰ Pretranslate with the QA display "Pop-up warnings": the QA window, never shown,
    ''' has no notes to clear, and the pass ends as with the other displays.</summary>
    <Fact>
    Public Sub PretranslateEndsWithPopUpWarnings()
        Dim keepTape As Boolean = qaFullInTape
        qaFullInTape = False : qaFullPopupWarnings = True
        Try
            openDoc()
            menu("Pretranslate", AddressOf pretranslationAt70)
            Assert.Equal("WfDialog: +Tools: ""Pretranslation"" has been completed", fx.Messages.Last)
            Assert.Equal("Le chat dort sur le tapis.", gridTargets()(0))
        Finally
            qaFullInTape = keepTape : qaFullPopupWarnings = False
        End Try
    End Sub

    ''' <summary>Alt+Down in segment 1 with the QA display "Pop-up warnings": its target without
    ''' the source's full stop brings up the warnings, and Yes keeps the segment open. With
    ''' "Sticky note" nothing is asked; with the warnings again, No moves on (Alt+Down, Alt+Up).</summary>
    <Fact>
    Public Sub AltDownAsksAboutTheWarningsOfTheSegment()
        Dim keepQA As (Boolean, Boolean, Boolean, Boolean) = (qaFullInTape, qaFullIPostIt, catMinimalSetup, qaVerifyPunctuation)
        qaFullInTape = False : qaFullPopupWarnings = True
        Try
            openDoc()
            key(Keys.Return)
            catMinimalSetup = False : qaVerifyPunctuation = True
            altArrow(Keys.Down, 6)
            Assert.Equal({"WfDialog: QA: Diff. ending punctuation" & vbCrLf & "~Do you want to go back to the segment?"}, fx.Messages)
            Assert.Equal({0, 2}, fx.Run(Function() {fnPtr(fileChannel, 0), dgvCellEditing}))
            qaFullPopupWarnings = False : qaFullIPostIt = True
            fx.Messages.Clear()
            altArrow(Keys.Down, 6)
            Assert.Empty(fx.Messages)
            Assert.Equal(1, fx.Run(Function() fnPtr(fileChannel, 0)))
            qaFullPopupWarnings = True : qaFullIPostIt = False
            altArrow(Keys.Down, 7)
            Assert.Equal(2, fx.Run(Function() fnPtr(fileChannel, 0)))
            altArrow(Keys.Up, 7)
            Assert.Equal({1, 2}, fx.Run(Function() {fnPtr(fileChannel, 0), fx.Messages.Count}))
        Finally
            qaFullPopupWarnings = False
            qaFullInTape = keepQA.Item1 : qaFullIPostIt = keepQA.Item2 : catMinimalSetup = keepQA.Item3 : qaVerifyPunctuation = keepQA.Item4
        End Try
    End Sub

    ''' <summary>Alt+Down or Alt+Up from the open segment (its timed key), its target typed without
    ''' the final full stop; a question gets theAnswer.</summary>
    Private Sub altArrow(ByVal theKey As Keys, ByVal theAnswer As Integer)
        fx.Answer = Function(f)
                        If Not TypeOf f Is WfDialog Then Return False
                        fx.Reply(f, theAnswer)
                        Return True
                    End Function
        fx.Run(Sub()
                   targetAsSeenInBrowser = "Texte sans point final"
                   timedKeyCode = theKey
                   fx.Main.processTimedKeyCode()
                   timedKeyCode = 0
               End Sub)
    End Sub

    ''' <summary>Ctrl+F3 after Ctrl+F5: the translated segments the TM does not hold yet, the last
    ''' one included, are added to the TM file; exact matches already there are not added again.</summary>
    <Fact>
    Public Sub CommitAddsTheTranslatedSegmentsToTheTM()
        openDoc()
        key(Keys.Control Or Keys.F5, AddressOf pretranslationAt70)
        fx.Messages.Clear()
        key(Keys.Control Or Keys.F3)
        Assert.Equal({"WfDialog: +Tools: Commit all segments to the current TM, if they don't exist there yet?", "WfDialog: +Tools: ""Commit all"" has been completed"}, fx.Messages)
        Dim lines As String() = File.ReadAllLines(tmPath, Encoding.Unicode).Skip(1 + TmPairs.Length).ToArray
        Assert.Equal({"Close the red window carefully.", "Press 5 buttons now.", "&tA;Read the &tB;manual&tC; first.&tD;", "This sentence has no match at all."},
                     lines.Select(Function(l) l.Split(ChrW(9))(4)))
        Assert.Equal({"Fermez les fenetres rouges avec soin.", "Appuyez sur 5 boutons maintenant.", "&tA;Read the &tB;manual&tC; first.&tD;", "This sentence has no match at all."},
                     lines.Select(Function(l) l.Split(ChrW(9))(6)))
        Assert.All(lines, Sub(l) Assert.Equal({"en", "fr"}, {l.Split(ChrW(9))(3), l.Split(ChrW(9))(5)}))
    End Sub

    ''' <summary>Ctrl+Q: the number check reports "5" in the source against "6" in the target of
    ''' segment 4, and the report window takes its stored width, its height fitted to its rows.</summary>
    <Fact>
    Public Sub QaReportsTheNumberMismatch()
        openDoc()
        translateToFuzzy()
        fx.Messages.Clear()
        key(Keys.Control Or Keys.Q)
        Assert.Empty(fx.Messages)
        Dim rows As String() = QAreturns.Take(qaID).ToArray
        Assert.Single(rows)
        Assert.Equal({"4", " 6 5 ", "Untranslatable  6 5 ", "Press 5 buttons now.", "Appuyez sur 6 boutons maintenant."}, rows(0).Split(ChrW(9)))
        Dim report As System.Drawing.Rectangle = fx.Run(Function() Application.OpenForms.OfType(Of QAform).Single.Bounds)
        Assert.Equal(companionsPos(10), report.Width)
        Assert.True(report.Height >= 250, "QA report height " & report.Height)
    End Sub

    ''' <summary>F5 on the document grid runs Analyze document: the report counts the six segments
    ''' against the CAT TM.</summary>
    <Fact>
    Public Sub F5AnalyzesTheDocument()
        openDoc()
        key(Keys.F5)
        Dim report As String = fx.Run(Function() thisEntry)
        Assert.Contains("<b>ANALYSIS REPORT</b>", report)
        Assert.Contains("Translation Memory: " & tmPath, report)
        Assert.Contains("<tr><td>Total</td><td align=right>6</td>", report)
        Assert.True(fx.Run(Function() Application.OpenForms.OfType(Of Concordance).Any(Function(c) c.Visible)))
    End Sub

    ''' <summary>F5, then the Analysis window closed (its ✕): the document grid takes the keys
    ''' again.</summary>
    <Fact>
    Public Sub KeysGoBackToTheGridWhenTheAnalysisIsClosed()
        openDoc()
        key(Keys.F5)
        fx.Run(Sub() Application.OpenForms.OfType(Of Concordance).Single.Close())
        Assert.True(fx.Run(Function() fx.Grid.Focused))
    End Sub

    ''' <summary>☰ Save translated file after F9: NAME_fr.docx beside the document, its
    ''' word/document.xml holding the targets.</summary>
    <Fact>
    Public Sub SaveTranslatedFileFromTheMenu()
        openDoc()
        translateToFuzzy()
        fx.Messages.Clear()
        ' No tag check before saving.
        menu("Save translated file", Function(f)
                                         If Not TypeOf f Is WfDialog Then Return False
                                         fx.Reply(f, 7)
                                         Return True
                                     End Function)
        Dim saved As String = Path.Combine(docDir, "six_fr.docx")
        Assert.True(File.Exists(saved))
        Dim xml As String
        Using zip As ZipArchive = ZipFile.OpenRead(saved)
            Using r As New StreamReader(zip.GetEntry("word/document.xml").Open())
                xml = r.ReadToEnd
            End Using
        End Using
        For Each target In FilledToFuzzy.Take(4)
            Assert.Contains(">" & target & "<", xml)
        Next
        Assert.Contains("<w:b/>", xml)
    End Sub

    ''' <summary>The number check of the QA: a number of the source missing from the target is
    ''' reported even when it is the only one.</summary>
    <Fact>
    Public Sub NumberCheckReportsASingleMissingNumber()
        fx.Run(Sub()
                   Dim savedID As Integer = qaID
                   currentSegmentID = "9"
                   Try
                       Assert.True(verifyPlaceables("Press 5 buttons now.", "Appuyez sur les boutons maintenant.", False))
                       Assert.StartsWith("9" & vbTab & " 5 ", QAreturns(qaID - 1))
                       Assert.False(verifyPlaceables("Press 5 buttons now.", "Appuyez sur 5 boutons maintenant.", False))
                   Finally
                       qaID = savedID
                   End Try
               End Sub)
    End Sub

    ''' <summary>F4, Glossaries, "New glossary..." saved (No to its questions), then F5: the
    ''' document keeps its own format flags and the analysis ends.</summary>
    <Fact>
    Public Sub AnalyzeEndsAfterANewGlossaryFromTheSettings()
        openDoc()
        Dim flags As Integer() = fx.Run(Function() {fnPtr(fileChannel, 5), fnPtr(fileChannel, 6)})
        Dim glossary As String = Path.Combine(docDir, "new-glo.txt")
        Dim clicked As Boolean = False
        fx.Answer = Function(f)
                        If SettingsNewTmTests.answerSaveAs(f, glossary) Then Return True
                        If TypeOf f Is WfDialog Then fx.Reply(f, 7) : Return True
                        If Not TypeOf f Is busForm OrElse clicked Then Return False
                        clicked = True
                        DialogsTests.findControl(Of Button)(f, "Button4").PerformClick()
                        DialogsTests.findControl(Of Button)(f, "Button1").PerformClick()
                        Return True
                    End Function
        fx.Run(Sub()
                   busFormDialogTab = 4
                   showBusForm("settings")
                   If timerFunctionNumber = -27 Then fx.Main.processTimerFunctionNumber()
               End Sub)
        Assert.True(File.Exists(glossary), String.Join(" | ", fx.Messages))
        Assert.Equal(flags, fx.Run(Function() {fnPtr(fileChannel, 5), fnPtr(fileChannel, 6)}))
        key(Keys.F5)
        Assert.Contains("<tr><td>Total</td><td align=right>6</td>", fx.Run(Function() thisEntry))
    End Sub

    ''' <summary>F5 bands the segments as Pretranslate matches them: after Ctrl+F5 and Ctrl+F3 the TM
    ''' holds all six, "Press 5 buttons now." and the bold run's unit (its four inline codes as
    ''' &amp;tA; to &amp;tD;) among them, so all are 100%; the four codes are four tags and no text.
    ''' The Total row is the sum of the rows (the no-match row all 0), and Chars/Word is its
    ''' characters by its words.</summary>
    <Fact>
    Public Sub AnalyzeBandsExactMatchesAndCountsInlineCodesAsTags()
        openDoc()
        key(Keys.Control Or Keys.F5, AddressOf pretranslationAt70)
        key(Keys.Control Or Keys.F3)
        key(Keys.F5)
        ' Segments in 100%, 95-99%, 85-94%, 75-84%, 50-74%, no match.
        Assert.Equal({6, 0, 0, 0, 0, 0}, {5, 1, 2, 3, 4, 0}.Select(Function(r) analysisCounters(r, 6)))
        ' Characters, words and tags of the six sources.
        Assert.Equal({154, 30, 4}, {0, 1, 2}.Select(Function(c) analysisCounters(5, c)))
        Dim report As String = fx.Run(Function() thisEntry)
        Assert.Contains("<tr><td>Total</td><td align=right>6</td><td align=right>30</td><td align=right>154</td><td align=right>100</td><td align=right>4</td>", report)
        Assert.Contains("<tr><td>Chars/Word</td><td align=right>5.13</td>", report)
    End Sub

    ''' <summary>Ctrl+F3 run a second time adds nothing: the units the first run added are found
    ''' in the TM.</summary>
    <Fact>
    Public Sub CommitRunTwiceAddsTheUnitsOnce()
        openDoc()
        key(Keys.Control Or Keys.F5, AddressOf pretranslationAt70)
        key(Keys.Control Or Keys.F3)
        Dim once As String() = File.ReadAllLines(tmPath, Encoding.Unicode)
        key(Keys.Control Or Keys.F3)
        Assert.Equal(once, File.ReadAllLines(tmPath, Encoding.Unicode))
    End Sub

    ''' <summary>Ctrl+Q: every row of the QA report draws its text (a dark pixel in its text cell):
    ''' the check, the source and the target of the segment.</summary>
    <Fact>
    Public Sub QaReportDrawsTheTextOfItsRows()
        openDoc()
        translateToFuzzy()
        key(Keys.Control Or Keys.Q)
        fx.Run(Sub()
                   Dim grid As DataGridView = DialogsTests.findControl(Of DataGridView)(Application.OpenForms.OfType(Of QAform).Single, "dgvGlo")
                   Using shot As New System.Drawing.Bitmap(grid.Width, grid.Height)
                       grid.DrawToBitmap(shot, New System.Drawing.Rectangle(0, 0, grid.Width, grid.Height))
                       For i As Integer = 0 To grid.Rows.Count - 1
                           Dim cell As System.Drawing.Rectangle = grid.GetCellDisplayRectangle(1, i, False)
                           Assert.True(Enumerable.Range(cell.Top, cell.Height).Any(Function(y) Enumerable.Range(cell.Left, cell.Width - 2).Any(Function(x) shot.GetPixel(x, y).GetBrightness < 0.3)),
                                       "no text drawn in row " & i & ": " & grid.Rows(i).Cells(1).Value.ToString)
                       Next
                   End Using
               End Sub)
    End Sub

    ''' <summary>Ctrl+Alt+C with only "Search the target" ticked: "chat" is in the target of a TM
    ''' entry (not in any source), and the concordance window shows it.</summary>
    <Fact>
    Public Sub ConcordanceSearchesTheTargetOnly()
        openDoc()
        concordanceOnChat()
        Assert.Equal({"busForm: CATconcordance: CATconcordance"}, fx.Messages)
        Assert.True(fx.Run(Function() Application.OpenForms.OfType(Of Concordance).Any(Function(c) c.Visible)))
    End Sub

    ''' <summary>Ctrl+Alt+C: the hit shows its whole target, its last character too.</summary>
    <Fact>
    Public Sub ConcordanceShowsTheWholeTarget()
        openDoc()
        concordanceOnChat()
        Assert.Contains("sur le tapis.</div>", fx.Run(Function() thisEntry))
    End Sub

    ''' <summary>Ctrl+Alt+C on "chat" with only "Search the target" ticked; the dialog's choices are
    ''' put back afterwards.</summary>
    Private Sub concordanceOnChat()
        ' The dialog's choices stay with the document's channel and the TM's (mtFnnb).
        Dim channels As Integer() = {fileChannel, mtFnnb}
        Dim saved = channels.Select(Function(c) (concordanceIndex(c), findConc(c), findConcExact(c), typeOfFilter(c))).ToArray
        Try
            key(Keys.C Or Keys.Control Or Keys.Alt, Function(f)
                                                        If Not TypeOf f Is busForm OrElse busFormDialogName <> "CATconcordance" Then Return False
                                                        DialogsTests.findControl(Of TextBox)(f, "TextBox1").Text = "chat"
                                                        DialogsTests.findControl(Of CheckBox)(f, "CheckBox1").Checked = False
                                                        DialogsTests.findControl(Of CheckBox)(f, "CheckBox2").Checked = False
                                                        DialogsTests.findControl(Of CheckBox)(f, "CheckBox3").Checked = True
                                                        DialogsTests.findControl(Of Button)(f, "Button1").PerformClick()
                                                        Return True
                                                    End Function)
        Finally
            For i As Integer = 0 To 1
                concordanceIndex(channels(i)) = saved(i).Item1 : findConc(channels(i)) = saved(i).Item2 : findConcExact(channels(i)) = saved(i).Item3 : typeOfFilter(channels(i)) = saved(i).Item4
            Next
        End Try
    End Sub

    ''' <summary>The opened document's first segment is as high as the others, so its text is drawn
    ''' (a dark pixel in its source cell).</summary>
    <Fact>
    Public Sub FirstSegmentIsAsHighAsTheOthersAndDrawsItsText()
        openDoc()
        fx.Run(Sub()
                   Dim grid As DataGridView = fx.Grid
                                      Assert.Equal(grid.Rows(1).Height, grid.Rows(0).Height)
                   Using shot As New System.Drawing.Bitmap(grid.Width, grid.Height)
                       grid.DrawToBitmap(shot, New System.Drawing.Rectangle(0, 0, grid.Width, grid.Height))
                       Dim cell As System.Drawing.Rectangle = grid.GetCellDisplayRectangle(gridSourceIdx, 0, False)
                       Assert.True(Enumerable.Range(cell.Top, cell.Height).Any(Function(y) Enumerable.Range(cell.Left, cell.Width - 2).Any(Function(x) shot.GetPixel(x, y).GetBrightness < 0.3)))
                   End Using
               End Sub)
    End Sub

End Class
