Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms

''' <summary>Whole-file jobs of processFile as the menu starts them: reorganize (job 3), custom
''' export (job 12) and find-replace over the whole file (job 13, Ctrl+H).
''' Each job runs as the menu runs it, in the progress bar (processEntireFile).</summary>
<Collection("Program")>
Public Class ReorganizeExportTests
    Private ReadOnly fx As ProgramFixture
    Private Shared ReadOnly T As String = ChrW(9)

    Public Sub New(fx As ProgramFixture)
        Me.fx = fx
        fx.Messages.Clear()
    End Sub

    Private Const Header As String = "%20240101~120000" & vbTab & "%TT" & vbTab & "%S=0000000000" & vbTab & "%en-US" & vbTab &
        "%L=0000000003" & vbTab & "%fr-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM"

    ''' <summary>A TXT TM line with a fixed date.</summary>
    Private Shared Function unit(ByVal src As String, ByVal trg As String, Optional ByVal srcLang As String = "en-US", Optional ByVal trgLang As String = "fr-FR") As String
        Return String.Join(T, "20240101~120000", "TT", "0", srcLang, src, trgLang, trg, "", "", "", "")
    End Function

    Private Shared Function tmx(ParamArray units() As String) As String()
        Dim lines As New List(Of String) From {
            "<?xml version=""1.0"" encoding=""UTF-8""?>", "<tmx version=""1.4"">",
            "<header creationtool=""test"" creationtoolversion=""1"" segtype=""sentence"" o-tmf=""none"" adminlang=""en-US"" srclang=""en-US"" datatype=""plaintext""/>",
            "<body>"}
        For Each u In units
            lines.Add(u)
        Next
        lines.Add("</body>")
        lines.Add("</tmx>")
        Return lines.ToArray
    End Function

    Private Shared Function tu(ByVal src As String, ByVal trg As String) As String
        Return "<tu creationdate=""20240105T101500Z"" creationid=""AB""><tuv xml:lang=""en-US""><seg>" & src &
               "</seg></tuv><tuv xml:lang=""de-DE""><seg>" & trg & "</seg></tuv></tu>"
    End Function

    ''' <summary>Writes the lines (TXT: UTF-16, TMX: UTF-8 with BOM; CRLF) into a new temp folder,
    ''' opens the file as the browse icon does, runs the test and cleans up.</summary>
    Friend Sub withFile(ByVal fileTitle As String, ByVal lines() As String, ByVal test As Action(Of String))
        Dim dir As String = Path.Combine(Path.GetTempPath(), "PlusTools-reorg-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim thePath As String = Path.Combine(dir, fileTitle)
            File.WriteAllText(thePath, String.Join(vbCrLf, lines) & vbCrLf, If(fileTitle.EndsWith(".txt"), Encoding.Unicode, New UTF8Encoding(True)))
            fx.Answer = Function(f)
                            If Not TypeOf f Is busForm OrElse busFormDialogName <> "languagesTMX" Then Return False
                            click(f, "Button1")
                            Return True
                        End Function
            fx.Run(Sub()
                       closeBinaryFile()
                       fileName(fileChannel, 0) = thePath
                       flObject(fileChannel).bSourceLang = ""
                       flObject(fileChannel).bTargetLang = ""
                       fx.Main.userOpensFile(thePath)
                   End Sub)
            fx.Messages.Clear()
            test(thePath)
        Finally
            fx.Run(Sub() closeBinaryFile())
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>A control of a form as its code sees it: the designer field (Friend, read by
    ''' reflection); filterTest runs InitializeComponent at each Load, so older copies linger.</summary>
    Friend Shared Function control(ByVal f As Form, ByVal theName As String) As Control
        Return DirectCast(f.GetType().GetProperty(theName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(f), Control)
    End Function

    Private Shared Sub click(ByVal f As Form, ByVal button As String)
        DirectCast(control(f, button), Button).PerformClick()
    End Sub

    Private Shared Sub check(ByVal f As Form, ByVal box As String, ByVal value As Boolean)
        Dim c As Control = control(f, box)
        If TypeOf c Is CheckBox Then DirectCast(c, CheckBox).Checked = value Else DirectCast(c, RadioButton).Checked = value
    End Sub

    ''' <summary>Answers the busForm dialog dialogName as the user would (setIt, then OK), and the
    ''' replace confirmation (filterTest "confirm") with confirmButton: Button1 replace, Button4 all,
    ''' Button2 cancel.</summary>
    Private Sub answer(ByVal dialogName As String, ByVal setIt As Action(Of Form), Optional ByVal confirmButton As String = "Button1")
        fx.Answer = Function(f)
                        If TypeOf f Is busForm AndAlso busFormDialogName = dialogName Then
                            setIt(f)
                            click(f, "Button1")
                            Return True
                        End If
                        If TypeOf f Is filterTest AndAlso filterDialog = "confirm" Then
                            ' filterTest swallows the first close after its layout (cancelClosing):
                            ' here the user's click closes it.
                            GetType(filterTest).GetField("cancelClosing", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(f, False)
                            click(f, confirmButton)
                            Return True
                        End If
                        Return False
                    End Function
    End Sub

    ''' <summary>Runs job theJob as the menu does: in the progress bar (processEntireFile).</summary>
    Private Sub runJob(ByVal job As Integer, ByVal description As String)
        fx.Run(Sub()
                   theJob = job
                   fx.Main.processEntireFile(description)
                   theJob = 0
               End Sub)
    End Sub

    ''' <summary>Menu "Reorganize" (processDGVcellMouseUp): the dialog, job 3, the file opened again.</summary>
    Private Sub reorganize(ByVal setIt As Action(Of Form))
        answer("reorganize", setIt)
        fx.Run(Sub()
                   theJob = 0
                   showBusForm("reorganize")
               End Sub)
        If busformReturn <> 1 And busformReturn <> 6 Then Exit Sub
        runJob(3, "Reorganizing file")
        fx.Run(Sub() fx.Main.OpenAnyFile())
    End Sub

    ''' <summary>Menu "Custom export": the dialog, then job 12.</summary>
    Private Sub export(ByVal setIt As Action(Of Form))
        answer("customExport", setIt)
        fx.Run(Sub() showBusForm("customExport"))
        If busformReturn <> 1 And busformReturn <> 6 Then Exit Sub
        runJob(12, "custom export")
    End Sub

    ''' <summary>Ctrl+H (searchReplaceIcon_Click): the find dialog (field: index in the list of
    ''' a TM, 0 whole unit, 5 source, 7 target), its checks, then job 13 with findText set to the find text.</summary>
    Private Sub replace(ByVal find As String, ByVal replaceWith As String, ByVal field As Integer,
                        ByVal matchCase As Boolean, ByVal wholeWords As Boolean, ByVal isRegex As Boolean,
                        Optional ByVal confirmButton As String = "Button1")
        answer("find", Sub(f)
                           control(f, "TextBox1").Text = find
                           control(f, "TextBox2").Text = replaceWith
                           check(f, "CheckBox1", matchCase)
                           check(f, "CheckBox3", isRegex)
                           If Not isRegex Then check(f, "CheckBox2", wholeWords)
                           DirectCast(control(f, "ComboBox1"), ComboBox).SelectedIndex = field
                       End Sub, confirmButton)
        fx.Run(Sub()
                   busformReturn = 1
                   busFormDialogName = ""
                   showBusForm("find")
               End Sub)
        If busformReturn <> 1 Then Exit Sub
        answer("find", Sub(f)
                       End Sub, confirmButton)
        fx.Run(Sub()
                   Dim myFind As String = findText(fileChannel)
                   findText(fileChannel) = FR_FindText(fileChannel)
                   theJob = 13
                   fx.Main.processEntireFile("Find-replace")
                   theJob = 0
                   findText(fileChannel) = myFind
               End Sub)
    End Sub

    ''' <summary>The lines of a file (encoding from its BOM), without empty ones.</summary>
    Private Shared Function linesOf(ByVal thePath As String) As String()
        Return File.ReadAllText(thePath).Split({vbCrLf}, StringSplitOptions.None).Where(Function(l) l.Length > 0).ToArray
    End Function

    ''' <summary>The units of a TXT TM (lines after the header and its tab padding).</summary>
    Private Shared Function unitsOf(ByVal thePath As String) As String()
        Return linesOf(thePath).Skip(1).Where(Function(l) l.Trim(ChrW(9)).Length > 0).ToArray
    End Function

    Private Function cell(ByVal row As Integer, ByVal col As Integer) As String
        Return fx.RowText(row)(col)
    End Function

    ' ---- reorganize, job 3 ----

    ''' <summary>Reorganize with "Remove the tags" and "Swap source and target": each unit loses
    ''' its &amp;tN; tags and has its languages and texts swapped; the old file is kept as .bak; the
    ''' reopened file shows the swapped units and its header the new count.</summary>
    <Fact>
    Public Sub ReorganizeRemovesTagsAndSwapsLanguages()
        Dim original() As String = {Header, unit("The cat &t1;sleeps&t2;.", "Le chat &t1;dort&t2;."), unit("Two dogs.", "Deux chiens.")}
        withFile("tm.txt", original,
            Sub(tmPath)
                reorganize(Sub(f)
                               check(f, "CheckBox1", False)
                               check(f, "CheckBox2", True)
                               check(f, "CheckBox3", True)
                           End Sub)
                Assert.Equal({"busForm: Reorganize: reorganize"}, fx.Messages)
                Assert.True(reorganizeRemoveTags And reorganizeReverseFile And Not anonymizeFile)
                ' The swapped units are joined again from their fields, five empty ones at the end.
                Assert.Equal({unit("Le chat dort.", "The cat sleeps.", "fr-FR", "en-US") & T, unit("Deux chiens.", "Two dogs.", "fr-FR", "en-US") & T}, unitsOf(tmPath))
                Assert.Contains("%L=0000000002", linesOf(tmPath)(0))
                Assert.Equal(original, linesOf(tmPath & ".bak"))
                Assert.Equal(2, fx.Run(Function() fx.Grid.RowCount))
                Assert.Equal("Le chat dort.", cell(0, gridSourceIdx))
                Assert.Equal("Two dogs.", cell(1, gridTargetIdx))
            End Sub)
    End Sub

    ''' <summary>Reorganize with "Anonymize" (figures, e-mails and the listed names, as set in the
    ''' anonymize dialog) and no other option: figures become 0, addresses and names are replaced,
    ''' runs of spaces shrink to one.</summary>
    <Fact>
    Public Sub ReorganizeAnonymizesAndStripsSpaces()
        Dim keep = (anonymousFigures, anonymousEmails, anonymousInList, listOfAnonymous)
        Try
            anonymousFigures = True : anonymousEmails = True : anonymousInList = True : listOfAnonymous = "Smith, Paris"
            withFile("tm.txt", {Header, unit("Call Smith on 555-1234.", "Appelez Smith au 555-1234."), unit("Mail jo@example.com in Paris", "Écrivez à jo@example.com à Paris"), unit("Two  dogs   run.", "Deux  chiens.")},
                Sub(tmPath)
                    reorganize(Sub(f)
                                   check(f, "CheckBox1", True)
                                   check(f, "CheckBox2", False)
                                   check(f, "CheckBox3", False)
                               End Sub)
                    ' The reorganized units lose their empty last fields (trimTU).
                    Assert.Equal({unit("Call XXX on 000-0000.", "Appelez XXX au 000-0000.").TrimEnd(ChrW(9)),
                                  unit("Mail anonymous@anonymous.com in XXX", "Écrivez à anonymous@anonymous.com à XXX").TrimEnd(ChrW(9)),
                                  unit("Two dogs run.", "Deux chiens.").TrimEnd(ChrW(9))}, unitsOf(tmPath))
                End Sub)
        Finally
            anonymousFigures = keep.anonymousFigures : anonymousEmails = keep.anonymousEmails
            anonymousInList = keep.anonymousInList : listOfAnonymous = keep.listOfAnonymous
        End Try
    End Sub

    ''' <summary>The reorganize dialog cancelled from the menu: nothing runs, the file is untouched
    ''' and no backup appears.</summary>
    <Fact>
    Public Sub ReorganizeCancelledLeavesTheFile()
        Dim original() As String = {Header, unit("The  cat.", "Le  chat.")}
        withFile("tm.txt", original,
            Sub(tmPath)
                fx.Run(Sub()
                           theDGV2key = "Reorganize"
                           GetType(Solnorix).GetMethod("processDGVcellMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fx.Main, Nothing)
                       End Sub)
                Assert.Equal({"busForm: Reorganize: reorganize"}, fx.Messages)
                Assert.Equal(original, linesOf(tmPath))
                Assert.False(File.Exists(tmPath & ".bak"))
            End Sub)
    End Sub

    ''' <summary>Reorganize with no option keeps the empty target of a unit: the unit is written with
    ''' its seven fields, and the reopened file shows it.</summary>
    <Fact>
    Public Sub ReorganizeKeepsAnEmptyTarget()
        withFile("tm.txt", {Header, unit("The cat.", "Le chat."), unit("Empty target here.", "")},
            Sub(tmPath)
                reorganize(Sub(f)
                               check(f, "CheckBox1", False)
                               check(f, "CheckBox2", False)
                               check(f, "CheckBox3", False)
                           End Sub)
                Assert.Equal(unit("Empty target here.", "").TrimEnd(ChrW(9)) & T, unitsOf(tmPath)(1))
                Assert.Equal(2, fx.Run(Function() fx.Grid.RowCount))
                Assert.Equal("Empty target here.", cell(1, gridSourceIdx))
            End Sub)
    End Sub

    ' ---- custom export, job 12 ----

    ''' <summary>Custom export of source and target as CSV without tags: one line per unit in the
    ''' +Tools clipboard (clipboard.tmp.csv), fields with a comma or a quote quoted, and the message
    ''' names the file.</summary>
    <Fact>
    Public Sub ExportWritesCsvWithoutTags()
        withFile("tm.txt", {Header, unit("The cat, &t1;asleep&t2;.", "Le ""chat"" dort."), unit("Two dogs.", "Deux chiens.")},
            Sub(tmPath)
                export(Sub(f)
                           check(f, "CheckBox1", True)
                           check(f, "CheckBox2", True)
                           check(f, "CheckBox3", True)
                           check(f, "RadioButton2", True)
                       End Sub)
                Dim outPath As String = Path.Combine(fx.AppDir, "clipboard.tmp.csv")
                Assert.Equal({"""The cat, asleep."",""Le """"chat"""" dort.""", "Two dogs.,Deux chiens."}, linesOf(outPath))
                Assert.Equal(2, fx.Messages.Count)
                Assert.StartsWith("WfDialog: custom export (all lines): done: 2 lines were exported to~~clipboard.tmp.csv.~~Folder:~" & fx.AppDir, fx.Messages(1))
                File.Delete(outPath)
            End Sub)
    End Sub

    ''' <summary>Custom export of the target only from a TMX, tags removed: the text of each target
    ''' segment, inline codes dropped and entities decoded, in clipboard.tmp.txt.</summary>
    <Fact>
    Public Sub ExportTargetOnlyFromTmx()
        withFile("tm.tmx", tmx(tu("Salt <bpt i=""1"">&lt;b&gt;</bpt>and<ept i=""1"">&lt;/b&gt;</ept> pepper", "Salz <bpt i=""1"">&lt;b&gt;</bpt>und<ept i=""1"">&lt;/b&gt;</ept> Pfeffer &amp; Öl"),
                               tu("Open the door.", "Öffne die Tür.")),
            Sub(tmPath)
                export(Sub(f)
                           check(f, "CheckBox1", False)
                           check(f, "CheckBox2", True)
                           check(f, "CheckBox3", True)
                       End Sub)
                Assert.False(exportSource Or exportCSV)
                Dim outPath As String = Path.Combine(fx.AppDir, "clipboard.tmp.txt")
                Assert.Equal({"Salz und Pfeffer & Öl", "Öffne die Tür."}, linesOf(outPath))
                File.Delete(outPath)
            End Sub)
    End Sub

    ''' <summary>Custom export after a Replace in a TMX, of the TMX itself and then of a TXT TM:
    ''' each export holds its entries alone, with no footer of the TMX job before it.</summary>
    <Fact>
    Public Sub ExportAfterATmxReplaceEndsWithItsLastEntry()
        Dim outPath As String = Path.Combine(fx.AppDir, "clipboard.tmp.txt")
        Dim sourceAndTarget As Action(Of Form) = Sub(f)
                                                     check(f, "CheckBox1", True)
                                                     check(f, "CheckBox2", True)
                                                     check(f, "RadioButton1", True)
                                                 End Sub
        withFile("tm.tmx", tmx(tu("The cat.", "Die Katze."), tu("A dog.", "Ein Hund.")),
            Sub(tmPath)
                replace("cat", "bird", 0, False, False, False)
                export(sourceAndTarget)
                Assert.Equal({"The bird." & T & "Die Katze.", "A dog." & T & "Ein Hund."}, linesOf(outPath))
            End Sub)
        withFile("tm.txt", {Header, unit("Two dogs.", "Deux chiens.")},
            Sub(tmPath)
                export(sourceAndTarget)
                Assert.Equal({"Two dogs." & T & "Deux chiens."}, linesOf(outPath))
            End Sub)
        File.Delete(outPath)
    End Sub

    ' ---- find-replace over the file, job 13 ----

    ''' <summary>Ctrl+H, replace "chat" by "chien" in the target, "replace all" at the first
    ''' confirmation: every target changes, sources do not; the message counts lines examined and
    ''' replaced; the old file is kept as .bak.</summary>
    <Fact>
    Public Sub ReplaceAllInTheTarget()
        withFile("tm.txt", {Header, unit("The chat room.", "Le chat dort."), unit("Two dogs.", "Deux chiens."), unit("A cat.", "Un chat.")},
            Sub(tmPath)
                replace("chat", "chien", 7, False, False, False)
                Assert.Equal({unit("The chat room.", "Le chien dort."), unit("Two dogs.", "Deux chiens."), unit("A cat.", "Un chien.")}, unitsOf(tmPath))
                Assert.Equal({"busForm: find: find", "filterTest: Confirm replacement", "filterTest: Confirm replacement",
                              "WfDialog: Find-replace: done: 3 lines were examined.~~Replacements occurred in 2 lines."}, fx.Messages)
                Assert.True(File.Exists(tmPath & ".bak"))
            End Sub)
    End Sub

    ''' <summary>The replace options: match case skips other cases, whole words skips a word inside
    ''' another, a regular expression replaces with its groups, in the whole unit; an empty
    ''' replacement removes adjacent matches too.</summary>
    <Fact>
    Public Sub ReplaceHonoursCaseWholeWordsAndRegex()
        withFile("tm.txt", {Header, unit("Cat and cat.", "Chat et chat."), unit("A catalog.", "Un catalogue."), unit("Buzz.", "Bzz.")},
            Sub(tmPath)
                replace("cat", "dog", 5, True, True, False)
                Assert.Equal({unit("Cat and dog.", "Chat et chat."), unit("A catalog.", "Un catalogue."), unit("Buzz.", "Bzz.")}, unitsOf(tmPath))
                replace("(\w+) et (\w+)", "$2 & $1", 0, False, False, True)
                Assert.Equal({unit("Cat and dog.", "chat & Chat."), unit("A catalog.", "Un catalogue."), unit("Buzz.", "Bzz.")}, unitsOf(tmPath))
                replace("z", "", 0, False, False, False)
                Assert.Equal({unit("Cat and dog.", "chat & Chat."), unit("A catalog.", "Un catalogue."), unit("Bu.", "B.")}, unitsOf(tmPath))
            End Sub)
    End Sub

    ''' <summary>Cancel at the confirmation: the whole replace is cancelled, the file keeps its
    ''' text, and the message says so.</summary>
    <Fact>
    Public Sub ReplaceCancelledKeepsTheFile()
        Dim original() As String = {Header, unit("The cat.", "Le chat."), unit("A cat.", "Un chat.")}
        withFile("tm.txt", original,
            Sub(tmPath)
                replace("cat", "dog", 5, False, False, False, "Button2")
                Assert.Equal(original.Skip(1).ToArray, unitsOf(tmPath))
                Assert.Equal("WfDialog: Find-replace: done: The entire operation was cancelled.~~No replacements were made.", fx.Messages.Last)
                Assert.Equal(2, fx.Run(Function() fx.Grid.RowCount))
                Assert.Equal("The cat.", cell(0, gridSourceIdx))
            End Sub)
    End Sub

    ''' <summary>A regular expression in error: the job stops with the message, the file is left,
    ''' no output of the replace is left beside it, and the next job (F5, the count) counts the
    ''' file and leaves it as it was.</summary>
    <Fact>
    Public Sub ReplaceWithABadRegexStops()
        Dim original() As String = {Header, unit("The cat.", "Le chat.")}
        withFile("tm.txt", original,
            Sub(tmPath)
                replace("(cat", "dog", 0, False, False, True)
                Assert.Contains("WfDialog: +Tools: There is an error in the Regex find expression:~~(cat~~It cannot be executed.", fx.Messages)
                Assert.Equal(original.Skip(1).ToArray, unitsOf(tmPath))
                Assert.False(File.Exists(tmPath & ".tmp"))
                fx.Messages.Clear()
                fx.Run(Sub() fx.Main.DGV_KeyDown(fx.Grid, New KeyEventArgs(Keys.F5)))
                Assert.StartsWith("WfDialog: +Tools: Approximately 1 lines found.", fx.Messages.Last)
                Assert.Equal(original.Skip(1).ToArray, unitsOf(tmPath))
            End Sub)
    End Sub

    ''' <summary>Replace in a TMX and in a TBX (martif): each file keeps its header, its units and
    ''' its end tags after the last one, only the replaced text changed.</summary>
    <Fact>
    Public Sub ReplaceInATmxOrTbxKeepsItWhole()
        withFile("tm.tmx", tmx(tu("The cat.", "Die Katze."), tu("A dog.", "Ein Hund.")),
            Sub(tmPath)
                replace("cat", "bird", 0, False, False, False)
                Assert.Equal(tmx(tu("The bird.", "Die Katze."), tu("A dog.", "Ein Hund.")), linesOf(tmPath))
            End Sub)
        Dim entry As Func(Of String, String) = Function(term) "<termEntry><langSet xml:lang=""en""><tig><term>" & term & "</term></tig></langSet><langSet xml:lang=""de""><tig><term>Katze</term></tig></langSet></termEntry>"
        Dim tbx As Func(Of String, String()) = Function(term) {"<?xml version=""1.0"" encoding=""UTF-8""?>", "<martif type=""TBX"" xml:lang=""en"">", "<martifHeader><fileDesc><sourceDesc><p>t</p></sourceDesc></fileDesc></martifHeader>",
                                                               "<text>", "<body>", entry(term), entry("dog"), "</body>", "</text>", "</martif>"}
        withFile("gl.tbx", tbx("cat"),
            Sub(gloPath)
                replace("cat", "bird", 0, False, False, False)
                Assert.Equal(tbx("bird"), linesOf(gloPath))
            End Sub)
    End Sub

End Class
