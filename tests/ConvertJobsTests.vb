Imports System.Text
Imports System.Windows.Forms
Imports System.Xml

''' <summary>The whole-file jobs of processFile run as the menu starts them: conversion (job 9,
''' Ctrl+Alt+T) and adding lines to another file (job 11, appendTM from Ctrl+V). The output file is
''' checked on disk and opened again in ResultsGrid.</summary>
<Collection("Program")>
Public Class ConvertJobsTests
    Private ReadOnly fx As ProgramFixture
    Private Shared ReadOnly T As String = ChrW(9)
    Private Shared ReadOnly CrLf As String = ChrW(13) & ChrW(10)
    Private Const TxtTmHeader As String = "%20240105~101500" & vbTab & "%AB" & vbTab & "%S=0000000000" & vbTab & "%en-US" & vbTab & "%L=0000000000" & vbTab & "%fr-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM"
    Private Const TxtGloHeader As String = "!Solnorix Glossary" & vbTab & "!AB" & vbTab & "!S=0000000000" & vbTab & "!en-US" & vbTab & "!L=0000000000" & vbTab & "!fr-FR" & vbTab & "!M=0000000000"

    Public Sub New(fx As ProgramFixture)
        Me.fx = fx
        fx.Messages.Clear()
    End Sub

    ' ---- helpers ----

    ''' <summary>A temp folder for one test, deleted with every tab the test opened.</summary>
    Private Sub inTempDir(ByVal test As Action(Of String))
        Dim dir As String = Path.Combine(Path.GetTempPath(), "PlusTools-conv-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            test(dir)
        Finally
            fx.Run(Sub()
                       ' Every tab the test opened (the job may open one) is closed.
                       For i As Integer = 0 To 4
                           fileChannel = i
                           closeBinaryFile()
                           fileName(i, 0) = ""
                       Next
                       fileChannel = 0
                       countReorganizeTabs()
                   End Sub)
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>Answers the dialogs of a job: the languages of a TMX/TBX (busForm languagesTMX: OK),
    ''' and a WfDialog by reply(title and text) (1 OK, 6 Yes, 7 No, 0 cancel).</summary>
    Private Sub answer(ByVal reply As Func(Of String, Integer))
        fx.Answer = Function(f)
                        If TypeOf f Is busForm AndAlso busFormDialogName = "languagesTMX" Then
                            DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()
                            Return True
                        End If
                        If TypeOf f Is WfDialog Then
                            Dim r As Integer = reply(msgBoxTitle & ": " & msgBoxText)
                            If r > 0 Then fx.Reply(f, r) : Return True
                        End If
                        Return False
                    End Function
    End Sub

    ''' <summary>Opens theFile in the current tab as iconBrowse_Click does (languages: OK).</summary>
    Private Sub openAsUser(ByVal theFile As String)
        answer(Function(m) 0)
        fx.Run(Sub()
                   closeBinaryFile()
                   fileName(fileChannel, 0) = theFile
                   flObject(fileChannel).bSourceLang = ""
                   flObject(fileChannel).bTargetLang = ""
                   fx.Main.userOpensFile(theFile)
               End Sub)
        fx.Messages.Clear()
    End Sub

    ''' <summary>Presses a key in the main grid (DGV_KeyDown), as the menu entries do. The target web
    ''' editor, shown only while a CAT segment is edited, is hidden first: the designer leaves it
    ''' visible, and DGV_KeyDown ignores every key but Ctrl+S while it is visible.</summary>
    Private Sub pressKey(ByVal theKey As Keys)
        ' An exception in the job (run by the progress bar's timer) reaches Application.ThreadException
        ' and leaves the progress bar open: it is kept, the bar closed, and the test fails with it.
        Dim failure As Exception = Nothing
        Dim onError As Threading.ThreadExceptionEventHandler = Sub(sender, e)
                                                                    failure = e.Exception
                                                                    For Each pb In Application.OpenForms.OfType(Of progressBar).ToList : pb.Close() : Next
                                                                End Sub
        fx.Run(Sub()
                   AddHandler Application.ThreadException, onError
                   ' Under Mono, processFile's closeForm(progressBar) disposes the bar inside its own
                   ' modal loop, and the next dialog (the job's "done" message) then leaves that
                   ' loop running for ever (reported). Clearing progressBarShown once the bar is
                   ' open (before its 100 ms job timer) keeps it until its timer closes it.
                   Dim keepBar As New Timer With {.Interval = 10}
                   AddHandler keepBar.Tick, Sub(sender, e)
                                                If Application.OpenForms.OfType(Of progressBar).Any(Function(b) b.Visible) Then progressBarShown = False
                                            End Sub
                   keepBar.Start()
                   Try
                       Dim browser As Control = DirectCast(GetType(Solnorix).GetProperty("WebBrowserTarget", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(fx.Main), Control)
                       browser.Visible = False
                       fx.Main.DGV_KeyDown(fx.Grid, New KeyEventArgs(theKey))
                   Finally
                       keepBar.Dispose()
                       RemoveHandler Application.ThreadException, onError
                   End Try
               End Sub)
        If failure IsNot Nothing Then Throw New Exception("The job failed: " & failure.ToString, failure)
    End Sub

    ''' <summary>The menu entry "Convert to ..." (Ctrl+Alt+T) on the current tab.</summary>
    Private Sub convertFromMenu(ByVal reply As Func(Of String, Integer))
        answer(reply)
        pressKey(Keys.Control Or Keys.Alt Or Keys.T)
    End Sub

    Private Function rows() As String()()
        Return fx.Run(Function() Enumerable.Range(0, fx.Grid.RowCount).ToArray).Select(Function(i) fx.RowText(i)).ToArray
    End Function

    Private Shared Function tmLine(ByVal src As String, ByVal trg As String) As String
        Return String.Join(T, "20240105~101500", "AB", "0", "en-US", src, "fr-FR", trg, "", "", "", "") & CrLf
    End Function

    Private Shared Function gloLine(ByVal src As String, ByVal trg As String) As String
        Return String.Join(T, src, trg, "", "", "", "") & CrLf
    End Function

    Private Shared Sub writeUtf8(ByVal thePath As String, ByVal text As String)
        File.WriteAllText(thePath, text, New UTF8Encoding(True))
    End Sub

    Private Shared Function tmxDoc(ParamArray units() As String) As String
        Return String.Join(CrLf,
            "<?xml version=""1.0"" encoding=""UTF-8""?>",
            "<tmx version=""1.4"">",
            "<header creationtool=""test"" creationtoolversion=""1"" segtype=""sentence"" o-tmf=""none"" adminlang=""en-US"" srclang=""en-US"" datatype=""plaintext""/>",
            "<body>") & CrLf & String.Join(CrLf, units) & CrLf & "</body>" & CrLf & "</tmx>" & CrLf
    End Function

    Private Shared Function tu(ByVal src As String, ByVal trgLang As String, ByVal trg As String) As String
        Return "<tu creationdate=""20240105T101500Z"" creationid=""AB""><tuv xml:lang=""en-US""><seg>" & src &
               "</seg></tuv><tuv xml:lang=""" & trgLang & """><seg>" & trg & "</seg></tuv></tu>"
    End Function

    ' ---- conversion, job 9 ----

    ''' <summary>TXT TM to TMX from the menu: the TMX beside the source holds one unit per line with
    ''' the file's languages (an empty target kept as an empty seg), the user is offered the new tab,
    ''' and the new tab shows the units.</summary>
    <Fact>
    Public Sub TxtTmConvertsToTmxAndOpensInANewTab()
        inTempDir(Sub(dir)
                      Dim src As String = Path.Combine(dir, "tm.txt")
                      writeUtf8(src, TxtTmHeader & CrLf & tmLine("The cat sleeps.", "Le chat dort.") & tmLine("Salt & pepper", "Sel & poivre") & tmLine("Open the door.", "") & tmLine("Good night.", "Bonne nuit."))
                      openAsUser(src)
                      Assert.Equal(4, fx.Run(Function() fx.Grid.RowCount))
                      convertFromMenu(Function(m) If(m.Contains("new tab"), 6, 0))

                      Dim tmx As String = Path.Combine(dir, "tm.TMX")
                      Assert.True(File.Exists(tmx), String.Join(" | ", fx.Messages))
                      Dim xd As New XmlDocument
                      xd.Load(tmx)
                      Dim hd As XmlElement = CType(xd.SelectSingleNode("/tmx/header"), XmlElement)
                      Assert.Equal("en-US", hd.GetAttribute("srclang"))
                      Dim units As XmlNodeList = xd.SelectNodes("/tmx/body/tu")
                      Assert.Equal(4, units.Count)
                      Dim segs = units.Cast(Of XmlNode).Select(Function(u) String.Join("|", u.SelectNodes("tuv").Cast(Of XmlElement).Select(Function(v) v.GetAttribute("xml:lang") & "=" & v.SelectSingleNode("seg").InnerText))).ToArray
                      Assert.Equal({"en-US=The cat sleeps.|fr-FR=Le chat dort.", "en-US=Salt & pepper|fr-FR=Sel & poivre", "en-US=Open the door.|fr-FR=", "en-US=Good night.|fr-FR=Bonne nuit."}, segs)

                      Assert.Equal(1, fx.Messages.Count)
                      Assert.Contains("Converting to TMX: done: 4 lines were converted from~~tm.txt~~to:~~tm.TMX.", fx.Messages(0))
                      Assert.Contains("Do you want to open it in a new tab?", fx.Messages(0))
                      Assert.Equal(tmx, fx.Run(Function() fileName(fileChannel, 0)))
                      Assert.Equal(3, fx.Run(Function() fnPtr(fileChannel, 3)))
                      Dim grid = rows()
                      Assert.Equal(4, grid.Length)
                      Assert.Equal({"The cat sleeps.", "Le chat dort."}, {grid(0)(gridSourceIdx), grid(0)(gridTargetIdx)})
                      Assert.Equal({"Open the door.", ""}, {grid(2)(gridSourceIdx), grid(2)(gridTargetIdx)})
                  End Sub)
    End Sub

    ''' <summary>TMX to TXT: a unit without target text is counted and not converted; the TXT
    ''' TM gets the header with the languages and one line per converted unit, and the count says 2.</summary>
    <Fact>
    Public Sub TmxConvertsToTxtWithoutTheUnitLackingTarget()
        inTempDir(Sub(dir)
                      Dim src As String = Path.Combine(dir, "tm.tmx")
                      writeUtf8(src, tmxDoc(tu("The cat sleeps.", "fr-FR", "Le chat dort."), tu("Open the door.", "fr-FR", ""), tu("Good night.", "fr-FR", "Bonne nuit.")))
                      openAsUser(src)
                      Assert.Equal({"en-US", "fr-FR"}, fx.Run(Function() {flObject(fileChannel).bSourceLang, flObject(fileChannel).bTargetLang}))
                      convertFromMenu(Function(m) If(m.Contains("new tab"), 6, 0))

                      Dim txt As String = Path.Combine(dir, "tm.txt")
                      Assert.True(File.Exists(txt), String.Join(" | ", fx.Messages))
                      Dim lines() As String = File.ReadAllText(txt).Split({CrLf}, StringSplitOptions.RemoveEmptyEntries)
                      Assert.Equal(3, lines.Length)
                      Dim header() As String = lines(0).Split(ChrW(9))
                      Assert.Equal({"%en-US", "%fr-FR"}, {header(3), header(5)})
                      Assert.Equal({"en-US", "The cat sleeps.", "fr-FR", "Le chat dort."}, lines(1).Split(ChrW(9)).Skip(3).Take(4).ToArray)
                      Assert.Equal({"en-US", "Good night.", "fr-FR", "Bonne nuit."}, lines(2).Split(ChrW(9)).Skip(3).Take(4).ToArray)
                      Assert.Contains("Converting to TXT: done: 2 lines were converted from~~tm.tmx~~to:~~tm.txt.", fx.Messages(0))

                      Assert.Equal(1, fx.Run(Function() fnPtr(fileChannel, 3)))
                      Dim grid = rows()
                      Assert.Equal(2, grid.Length)
                      Assert.Equal({"The cat sleeps.", "Le chat dort."}, {grid(0)(gridSourceIdx), grid(0)(gridTargetIdx)})
                      Assert.Equal({"Good night.", "Bonne nuit."}, {grid(1)(gridSourceIdx), grid(1)(gridTargetIdx)})
                  End Sub)
    End Sub

    ''' <summary>TXT glossary to TBX: the two languages are asked (OK keeps the file's), each term
    ''' pair is a conceptEntry with its langSecs; "No" to the new tab leaves the glossary open.</summary>
    <Fact>
    Public Sub TxtGlossaryConvertsToTbx()
        inTempDir(Sub(dir)
                      Dim src As String = Path.Combine(dir, "glo.txt")
                      writeUtf8(src, TxtGloHeader & CrLf & gloLine("cat", "chat") & gloLine("dog", "chien"))
                      openAsUser(src)
                      Assert.Equal(2, fx.Run(Function() fnPtr(fileChannel, 3)))
                      convertFromMenu(Function(m) If(m.Contains("new tab"), 7, 1))

                      Assert.Equal(3, fx.Messages.Count)
                      Assert.StartsWith("WfDialog: Exporting to TBX: Source language", fx.Messages(0))
                      Assert.StartsWith("WfDialog: Exporting to TBX: Taret language", fx.Messages(1))
                      Assert.Contains("2 lines were converted from~~glo.txt~~to:~~glo.TBX.", fx.Messages(2))
                      Dim xd As New XmlDocument
                      xd.Load(Path.Combine(dir, "glo.TBX"))
                      Dim ns As New XmlNamespaceManager(xd.NameTable)
                      ns.AddNamespace("t", xd.DocumentElement.NamespaceURI)
                      Dim entries As XmlNodeList = xd.SelectNodes("//t:conceptEntry", ns)
                      Assert.Equal(2, entries.Count)
                      Dim terms = entries.Cast(Of XmlNode).Select(Function(c) String.Join("|", c.SelectNodes("t:langSec", ns).Cast(Of XmlElement).Select(Function(l) l.GetAttribute("xml:lang") & "=" & l.SelectSingleNode(".//t:term", ns).InnerText))).ToArray
                      Assert.Equal({"en-US=cat|fr-FR=chat", "en-US=dog|fr-FR=chien"}, terms)
                      Assert.Equal(src, fx.Run(Function() fileName(fileChannel, 0)))
                  End Sub)
    End Sub

    ''' <summary>An existing output file is overwritten only after OK: Cancel leaves it as it was
    ''' and converts nothing; OK replaces it with the converted TM.</summary>
    <Fact>
    Public Sub ExistingOutputIsReplacedOnlyWhenConfirmed()
        inTempDir(Sub(dir)
                      Dim src As String = Path.Combine(dir, "tm.txt")
                      Dim tmx As String = Path.Combine(dir, "tm.TMX")
                      writeUtf8(src, TxtTmHeader & CrLf & tmLine("The cat sleeps.", "Le chat dort."))
                      File.WriteAllText(tmx, "old")
                      openAsUser(src)
                      convertFromMenu(Function(m) 0)
                      Assert.Equal(1, fx.Messages.Count)
                      Assert.Contains("tm.TMX~~already exists.", fx.Messages(0))
                      Assert.Equal("old", File.ReadAllText(tmx))

                      fx.Messages.Clear()
                      convertFromMenu(Function(m) If(m.Contains("already exists"), 1, 7))
                      Assert.Equal(2, fx.Messages.Count)
                      Assert.Contains("1 lines were converted", fx.Messages(1))
                      Dim xd As New XmlDocument
                      xd.Load(tmx)
                      Assert.Equal("Le chat dort.", xd.SelectSingleNode("/tmx/body/tu/tuv[2]/seg").InnerText)
                  End Sub)
    End Sub

    ' ---- adding lines to another file, job 11 ----

    ''' <summary>The +Tools clipboard file, which Ctrl+V (menu "Paste from clipboard") appends.</summary>
    Private Function clipboardFile() As String
        Return fx.Run(Function() applicationDir & "Clipboard.tmp")
    End Function

    ''' <summary>Ctrl+V appends a TMX to the open TXT TM through job 11: units of the TM's pair are
    ''' added as TXT lines, a unit of the reversed pair is turned round, one of another pair is left
    ''' out; the grid shows the new lines after the old one.</summary>
    <Fact>
    Public Sub PastedTmxUnitsAreAddedToTheTxtTm()
        inTempDir(Sub(dir)
                      ' The receiving TM in the program's own TXT encoding, UTF-16 (see the report on UTF-8).
                      Dim src As String = Path.Combine(dir, "tm.txt")
                      File.WriteAllText(src, TxtTmHeader & CrLf & tmLine("The cat sleeps.", "Le chat dort."), Encoding.Unicode)
                      writeUtf8(clipboardFile(), tmxDoc(tu("Good night.", "fr-FR", "Bonne nuit."), tu("Open the door.", "de-DE", "Öffne die Tür."),
                                                        "<tu><tuv xml:lang=""fr-FR""><seg>Merci.</seg></tuv><tuv xml:lang=""en-US""><seg>Thanks.</seg></tuv></tu>"))
                      Try
                          openAsUser(src)
                          answer(Function(m) 1)
                          pressKey(Keys.Control Or Keys.V)
                          Assert.Equal(3, fx.Messages.Count)
                          Assert.Contains("Paste all lines from the clipboard?", fx.Messages(0))
                          Assert.Contains("The receiving party will only receive TUs with matching language codes.", fx.Messages(1))
                          Assert.Contains("done: 2 lines were added from~~Clipboard.tmp~~to~~tm.txt.", fx.Messages(2))
                          ' (The added lines are separated by empty lines: reported.)
                          Assert.Equal(-1, File.ReadAllText(src).IndexOf(ChrW(0)))
                          Dim lines() As String = File.ReadAllText(src).Split({CrLf}, StringSplitOptions.None).Where(Function(l) l.Trim.Length > 0).ToArray
                          Assert.Equal(4, lines.Length)
                          Assert.Equal({"en-US", "Good night.", "fr-FR", "Bonne nuit."}, lines(2).Split(ChrW(9)).Skip(3).Take(4).ToArray)
                          Assert.Equal({"en-US", "Thanks.", "fr-FR", "Merci."}, lines(3).Split(ChrW(9)).Skip(3).Take(4).ToArray)
                          Dim grid = rows()
                          Assert.Equal({"The cat sleeps.", "Good night.", "Thanks."}, grid.Select(Function(r) r(gridSourceIdx)).ToArray)
                      Finally
                          File.Delete(clipboardFile())
                      End Try
                  End Sub)
    End Sub

    ''' <summary>A glossary is not added to a TM: the program's message, the TM unchanged.</summary>
    <Fact>
    Public Sub GlossaryIsNotAddedToATm()
        inTempDir(Sub(dir)
                      Dim src As String = Path.Combine(dir, "tm.txt")
                      Dim tmText As String = TxtTmHeader & CrLf & tmLine("The cat sleeps.", "Le chat dort.")
                      writeUtf8(src, tmText)
                      writeUtf8(clipboardFile(), TxtGloHeader & CrLf & gloLine("cat", "chat") & gloLine("dog", "chien"))
                      Try
                          openAsUser(src)
                          answer(Function(m) If(m.Contains("Paste all"), 1, 0))
                          pressKey(Keys.Control Or Keys.V)
                          Assert.Equal({"WfDialog: +Tools: Paste all lines from the clipboard?",
                                        "WfDialog: Copying data from clipboard: TM content can only be added to a TM,~~and glossary content to a glossary!"}, fx.Messages)
                          Assert.Equal(tmText, File.ReadAllText(src).TrimStart(ChrW(&HFEFF)))
                          Assert.Equal(1, fx.Run(Function() fx.Grid.RowCount))
                      Finally
                          File.Delete(clipboardFile())
                      End Try
                  End Sub)
    End Sub

End Class
