Imports System.Text
Imports System.Windows.Forms

''' <summary>Opening a TM or glossary the way the browse icon and the drop handler do: the file's
''' units appear in ResultsGrid.</summary>
<Collection("Program")>
Public Class OpenFileTests
    Private ReadOnly fx As ProgramFixture

    Public Sub New(fx As ProgramFixture)
        Me.fx = fx
        fx.Messages.Clear()
    End Sub

    ''' <summary>Opens theFile in the current tab as iconBrowse_Click does. TMX and TBX files ask for
    ''' their languages (busForm "languagesTMX"): OK is clicked, keeping what the program found.</summary>
    Friend Shared Sub openAsUser(ByVal fx As ProgramFixture, ByVal theFile As String)
        fx.Answer = Function(f)
                        If Not TypeOf f Is busForm OrElse busFormDialogName <> "languagesTMX" Then Return False
                        DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()
                        Return True
                    End Function
        fx.Run(Sub()
                   closeBinaryFile()
                   fileName(fileChannel, 0) = theFile
                   flObject(fileChannel).bSourceLang = ""
                   flObject(fileChannel).bTargetLang = ""
                   fx.Main.userOpensFile(theFile)
               End Sub)
    End Sub

    ''' <summary>Writes theText into a new temp folder, opens it, checks the grid, and cleans up.</summary>
    Private Sub openAndCheck(ByVal fileTitle As String, ByVal writeIt As Action(Of String), ByVal check As Action)
        Dim dir As String = Path.Combine(Path.GetTempPath(), "PlusTools-open-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim thePath As String = Path.Combine(dir, fileTitle)
            writeIt(thePath)
            openAsUser(fx, thePath)
            check()
        Finally
            fx.Run(Sub() closeBinaryFile())
            Directory.Delete(dir, True)
        End Try
    End Sub

    Private Function cell(ByVal row As Integer, ByVal col As Integer) As String
        Return fx.RowText(row)(col)
    End Function

    ''' <summary>A TXT TM as the aligner writes it (makeTXTheader, one createNewEntry line per pair,
    ''' UTF-16): one row per unit, source and target in their columns, no message.</summary>
    <Fact>
    Public Sub TxtTmShowsItsUnits()
        openAndCheck("tm.txt",
            Sub(tmPath)
                fx.Run(Sub()
                           fnPtr(fileChannel, 3) = 1
                           fnPtr(fileChannel, 5) = 0
                           fnPtr(fileChannel, 6) = 0
                           fnPtr(fileChannel, 7) = 0
                           fileEOL(fileChannel) = w1310
                           flObject(fileChannel).bSourceLang = "en-US"
                           flObject(fileChannel).bTargetLang = "fr-FR"
                           fileUserInitials = "TT"
                           Dim tm As New StringBuilder(makeTXTheader() & w1310)
                           tm.Append(fx.Main.createNewEntry("TT", "The cat sleeps.", "Le chat dort."))
                           tm.Append(fx.Main.createNewEntry("TT", "Two dogs run.", "Deux chiens courent."))
                           tm.Append(fx.Main.createNewEntry("TT", "Good night.", "Bonne nuit."))
                           writeStringIntoFile(tmPath, tm.ToString)
                       End Sub)
            End Sub,
            Sub()
                Assert.Empty(fx.Messages)
                Assert.Equal(1, fnPtr(fileChannel, 3))
                Assert.Equal("en-US", flObject(fileChannel).bSourceLang)
                Assert.Equal("fr-FR", flObject(fileChannel).bTargetLang)
                Assert.Equal(3, fx.Run(Function() fx.Grid.RowCount))
                Assert.Equal("The cat sleeps.", cell(0, gridSourceIdx))
                Assert.Equal("Deux chiens courent.", cell(1, gridTargetIdx))
                Assert.Equal("Good night.", cell(2, gridSourceIdx))
                Assert.Equal("fr-FR", cell(2, 5))
            End Sub)
    End Sub

    ''' <summary>A TMX 1.4 TM (UTF-8 with BOM): the languages found in the file are proposed, and
    ''' each &lt;tu&gt; is a row with its user, languages and segments; the first unit's author is the file's.</summary>
    <Fact>
    Public Sub TmxTmShowsItsUnits()
        openAndCheck("tm.tmx",
            Sub(tmPath)
                File.WriteAllText(tmPath, String.Join(vbCrLf,
                    "<?xml version=""1.0"" encoding=""UTF-8""?>",
                    "<tmx version=""1.4"">",
                    "<header creationtool=""test"" creationtoolversion=""1"" segtype=""sentence"" o-tmf=""none"" adminlang=""en-US"" srclang=""en-US"" datatype=""plaintext""/>",
                    "<body>",
                    "<tu creationdate=""20240105T101500Z"" creationid=""AB"" usagecount=""2"">",
                    "<tuv xml:lang=""en-US""><seg>Salt and pepper</seg></tuv>",
                    "<tuv xml:lang=""de-DE""><seg>Salz und Pfeffer</seg></tuv>",
                    "</tu>",
                    "<tu creationdate=""20240106T111500Z"" creationid=""CD"">",
                    "<tuv xml:lang=""en-US""><seg>Open the door.</seg></tuv>",
                    "<tuv xml:lang=""de-DE""><seg>Öffne die Tür.</seg></tuv>",
                    "</tu>",
                    "</body>",
                    "</tmx>", ""), New UTF8Encoding(True))
            End Sub,
            Sub()
                Assert.Equal({"busForm: Languages of the file: languagesTMX"}, fx.Messages)
                Assert.Equal(3, fnPtr(fileChannel, 3))
                Assert.Equal("en-US", flObject(fileChannel).bSourceLang)
                Assert.Equal("de-DE", flObject(fileChannel).bTargetLang)
                Assert.Equal("AB", fileName(fileChannel, 5))
                Assert.Equal(2, fx.Run(Function() fx.Grid.RowCount))
                Dim first() As String = fx.RowText(0)
                Assert.Equal("AB", first(1))
                Assert.Equal("en-US", first(3))
                Assert.Equal("Salt and pepper", first(gridSourceIdx))
                Assert.Equal("de-DE", first(5))
                Assert.Equal("Salz und Pfeffer", first(gridTargetIdx))
                Assert.Equal("Öffne die Tür.", cell(1, gridTargetIdx))
            End Sub)
    End Sub

    ''' <summary>A TBX glossary (TBX v3 conceptEntry/langSec/termSec): one row per concept, source
    ''' term then target term.</summary>
    <Fact>
    Public Sub TbxGlossaryShowsItsTerms()
        openAndCheck("glossary.tbx",
            Sub(gloPath)
                File.WriteAllText(gloPath, String.Join(vbCrLf,
                    "<?xml version=""1.0"" encoding=""UTF-8""?>",
                    "<tbx type=""TBX-Basic"" style=""dca"" xml:lang=""en"" xmlns=""urn:iso:std:iso:30042:ed-2"">",
                    "<tbxHeader><fileDesc><sourceDesc><p>test</p></sourceDesc></fileDesc></tbxHeader>",
                    "<text>",
                    "<body>",
                    "<conceptEntry id=""c1"">",
                    "<langSec xml:lang=""en""><termSec><term>cat</term></termSec></langSec>",
                    "<langSec xml:lang=""fr""><termSec><term>chat</term></termSec></langSec>",
                    "</conceptEntry>",
                    "<conceptEntry id=""c2"">",
                    "<langSec xml:lang=""en""><termSec><term>dog</term></termSec></langSec>",
                    "<langSec xml:lang=""fr""><termSec><term>chien</term></termSec></langSec>",
                    "</conceptEntry>",
                    "<conceptEntry id=""c3"">",
                    "<langSec xml:lang=""en""><termSec><term>bird</term></termSec></langSec>",
                    "<langSec xml:lang=""fr""><termSec><term>oiseau</term></termSec></langSec>",
                    "</conceptEntry>",
                    "</body>",
                    "</text>",
                    "</tbx>", ""), New UTF8Encoding(True))
            End Sub,
            Sub()
                Assert.Equal({"busForm: Languages of the file: languagesTMX"}, fx.Messages)
                Assert.Equal(4, fnPtr(fileChannel, 3))
                Assert.Equal("en", flObject(fileChannel).bSourceLang)
                Assert.Equal("fr", flObject(fileChannel).bTargetLang)
                Assert.Equal(3, fx.Run(Function() fx.Grid.RowCount))
                Assert.Equal("cat", cell(0, gridSourceIdx))
                Assert.Equal("chat", cell(0, gridTargetIdx))
                Assert.Equal("oiseau", cell(2, gridTargetIdx))
            End Sub)
    End Sub

    ' ---- the file in a tab and its properties ----

    Private Const TmHeader As String = "%20240101~120000" & vbTab & "%TT" & vbTab & "%S=0000000000" & vbTab & "%en-US" & vbTab & "%L=0000000003" & vbTab & "%fr-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM"

    ''' <summary>Writes a TXT file (UTF-16) of theLines into dir.</summary>
    Private Shared Function writeTxt(ByVal dir As String, ByVal fileTitle As String, ParamArray theLines() As String) As String
        Dim thePath As String = Path.Combine(dir, fileTitle)
        File.WriteAllText(thePath, String.Join(vbCrLf, theLines) & vbCrLf, Encoding.Unicode)
        Return thePath
    End Function

    ''' <summary>A TXT TM line with a fixed date.</summary>
    Private Shared Function unit(ByVal src As String, ByVal trg As String) As String
        Return String.Join(vbTab, "20240101~120000", "TT", "0", "en-US", src, "fr-FR", trg, "", "", "", "")
    End Function

    ''' <summary>Runs test(dir) from the welcome page; dir is a temp folder, deleted after.</summary>
    Private Sub fromWelcomePageIn(ByVal test As Action(Of String))
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "PlusTools-open-" & Guid.NewGuid.ToString("N"))).FullName
        Try
            MainWindowTests.fromWelcomePage(fx, Sub() test(dir))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>A TXT TM of 200 units ("The 1." to "The 200."), more than a page.</summary>
    Private Shared Function twoHundredUnitTm(ByVal dir As String) As String
        Return writeTxt(dir, "tm.txt", {TmHeader}.Concat(Enumerable.Range(1, 200).Select(Function(n) unit("The " & n & ".", "Le " & n & "."))).ToArray)
    End Function

    ''' <summary>In the second tab, the file of the first tab typed into the address bar is refused,
    ''' and so are files of other types, also one whose extension begins a supported one (.doc):
    ''' the tab keeps its own file.</summary>
    <Fact>
    Public Sub RefusedOpenKeepsTheFileOfTheTab()
        fromWelcomePageIn(Sub(dir)
                              Dim a As String = writeTxt(dir, "a.txt", TmHeader, unit("The cat.", "Le chat."))
                              Dim b As String = writeTxt(dir, "b.txt", TmHeader, unit("The dog.", "Le chien."))
                              Dim bad As String = writeTxt(dir, "bad.xyz", TmHeader, unit("The bird.", "L'oiseau."))
                              Dim doc As String = writeTxt(dir, "bad.doc", TmHeader, unit("The fish.", "Le poisson."))
                              MainWindowTests.typeAddress(fx, a)
                              fx.Run(Sub() fx.Main.closeTab(1, "+"))
                              MainWindowTests.typeAddress(fx, b)
                              fx.Messages.Clear()
                              MainWindowTests.typeAddress(fx, a)
                              MainWindowTests.typeAddress(fx, bad)
                              MainWindowTests.typeAddress(fx, doc)
                              Assert.Equal(3, fx.Messages.Count)
                              Assert.Equal("WfDialog: +Tools: " & a & "~~is already used or opened!", fx.Messages(0))
                              Assert.StartsWith("WfDialog: Unsupported file type!", fx.Messages(1))
                              Assert.StartsWith("WfDialog: Unsupported file type!", fx.Messages(2))
                              Assert.Equal({a, b, "2", "1", "Le chien."}, fx.Run(Function() {fileName(0, 0), fileName(1, 0), CStr(nbrTabs), CStr(fileChannel), fx.RowText(0)(gridTargetIdx)}))
                          End Sub)
    End Sub

    ''' <summary>Runs test(dir) from the welcome page after a.txt to d.txt are opened in four tabs
    ''' (the + tab making each new one) and Ctrl+T is pressed; dir is a temp folder, deleted after.</summary>
    Private Sub inFifthTabMadeByCtrlT(ByVal test As Action(Of String))
        fromWelcomePageIn(Sub(dir)
                              For Each n As String In {"a", "b", "c", "d"}
                                  If n <> "a" Then fx.Run(Sub() fx.Main.closeTab(nbrTabs, "+"))
                                  MainWindowTests.typeAddress(fx, writeTxt(dir, n & ".txt", TmHeader, unit("The " & n & ".", "Le " & n & ".")))
                              Next
                              fx.Run(Sub() fx.Main.DGV_KeyDown(fx.Grid, New KeyEventArgs(Keys.Control Or Keys.T)))
                              fx.Messages.Clear()
                              test(dir)
                          End Sub)
    End Sub

    ''' <summary>Ctrl+T with four tabs open makes the fifth tab, and a file typed into the address
    ''' bar opens in it.</summary>
    <Fact>
    Public Sub FileOpensInTheFifthTabMadeByCtrlT()
        inFifthTabMadeByCtrlT(Sub(dir)
                                  MainWindowTests.typeAddress(fx, writeTxt(dir, "e.txt", TmHeader, unit("The e.", "Le e.")))
                                  Assert.Empty(fx.Messages)
                                  Assert.Equal({"5", "4", "Le e."}, fx.Run(Function() {CStr(nbrTabs), CStr(fileChannel), fx.RowText(0)(gridTargetIdx)}))
                              End Sub)
    End Sub

    ''' <summary>A file dropped on the window opens (through the timer) in the fifth tab that Ctrl+T
    ''' made with four files open.</summary>
    <Fact>
    Public Sub DroppedFileOpensInTheEmptyFifthTab()
        inFifthTabMadeByCtrlT(Sub(dir)
                                  Dim e As String = writeTxt(dir, "e.txt", TmHeader, unit("The e.", "Le e."))
                                  fx.Run(Sub()
                                             MainWindowTests.handle(fx.Main, "Control_DragDrop", fx.Main, New DragEventArgs(New DataObject(DataFormats.FileDrop, {e}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
                                             fx.Main.Timer1_Tick(Nothing, EventArgs.Empty)
                                         End Sub)
                                  Assert.Empty(fx.Messages)
                                  Assert.Equal({e, "5", "4", "Le e."}, fx.Run(Function() {fileName(4, 0), CStr(nbrTabs), CStr(fileChannel), fx.RowText(0)(gridTargetIdx)}))
                              End Sub)
    End Sub

    ''' <summary>The file properties as the ¦¦¦ icon shows them (its table, opened and closed
    ''' again), one "name=value" a row, and the status bar.</summary>
    Private Function properties() As String()
        Return fx.Run(Function()
                          MainWindowTests.handle(fx.Main, "filePropertiesIcon_Click", Nothing, EventArgs.Empty)
                          Dim rows As String() = DialogsTests.findControl(Of DataGridView)(fx.Main, "DataGridView2").Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(1).Value).Trim & "=" & CStr(r.Cells(2).Value)).ToArray
                          MainWindowTests.handle(fx.Main, "filePropertiesIcon_Click", Nothing, EventArgs.Empty)
                          Return rows.Concat({DialogsTests.findControl(Of Label)(fx.Main, "ToolStripStatusLabel1").Text}).ToArray
                      End Function)
    End Function

    ''' <summary>Each file opened shows its own properties: a TXT glossary opened after a TXT TM has
    ''' no date, and a TMX opened after it no line count yet (nor in the status bar).</summary>
    <Fact>
    Public Sub FilePropertiesAreThoseOfTheFileOpened()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "PlusTools-open-" & Guid.NewGuid.ToString("N"))).FullName
        Try
            openAsUser(fx, writeTxt(dir, "tm.txt", TmHeader, unit("The cat.", "Le chat."), unit("The dog.", "Le chien."), unit("Good night.", "Bonne nuit.")))
            Assert.Contains("Date created=20240101~120000", properties())
            openAsUser(fx, writeTxt(dir, "glossary.txt", "!Solnorix Glossary" & vbTab & "!TT" & vbTab & "!S=0000000000" & vbTab & "!en-US" & vbTab & "!L=0000000002" & vbTab & "!fr-FR" & vbTab & "!M=0000000000", "cat" & vbTab & "chat", "dog" & vbTab & "chien"))
            Assert.Contains("Date created=", properties())
            openAsUser(fx, writeTxt(dir, "tm.tmx", "<?xml version=""1.0"" encoding=""UTF-16""?>", "<tmx version=""1.4"">", "<header creationtool=""test"" segtype=""sentence"" o-tmf=""none"" adminlang=""en-US"" srclang=""en-US"" datatype=""plaintext""/>", "<body>",
                                    "<tu><tuv xml:lang=""en-US""><seg>The cat.</seg></tuv><tuv xml:lang=""fr-FR""><seg>Le chat.</seg></tuv></tu>", "</body>", "</tmx>"))
            Dim shown As String() = properties()
            Assert.Contains("Total lines=(unknown - F5:count)", shown)
            Assert.EndsWith("F5: count lines", shown.Last)
        Finally
            fx.Run(Sub() closeBinaryFile())
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>With the file properties of a TXT TM shown, a click on the tab of a TMX opens
    ''' that file in its grid.</summary>
    <Fact>
    Public Sub TabOfATmxOpensAfterTheFileProperties()
        fromWelcomePageIn(Sub(dir)
                              Dim tmx As String = writeTxt(dir, "b.tmx", "<?xml version=""1.0"" encoding=""UTF-16""?>", "<tmx version=""1.4"">", "<header creationtool=""test"" segtype=""sentence"" o-tmf=""none"" adminlang=""en-US"" srclang=""en-US"" datatype=""plaintext""/>", "<body>",
                                                           "<tu><tuv xml:lang=""en-US""><seg>The bird.</seg></tuv><tuv xml:lang=""fr-FR""><seg>L'oiseau.</seg></tuv></tu>", "</body>", "</tmx>")
                              MainWindowTests.typeAddress(fx, tmx)
                              fx.Run(Sub() fx.Main.closeTab(1, "+"))
                              MainWindowTests.typeAddress(fx, writeTxt(dir, "a.txt", TmHeader, unit("The cat.", "Le chat.")))
                              fx.Run(Sub()
                                         MainWindowTests.handle(fx.Main, "filePropertiesIcon_Click", Nothing, EventArgs.Empty)
                                         MainWindowTests.handle(fx.Main, "tabLabel_MouseUp", DialogsTests.findControl(Of Label)(fx.Main, "tabLabel0"), New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                                     End Sub)
                              Assert.Equal("L'oiseau.", fx.Run(Function() fx.RowText(0)(gridTargetIdx)))
                          End Sub)
    End Sub

    ''' <summary>A TM of more rows than a page typed into the address bar of the tab that held a
    ''' document (CatModeTests) shows all its columns, and Ctrl+End goes to its last unit.</summary>
    <Fact>
    Public Sub TmOpenedInTheTabOfADocumentBrowsesAsInAFreshTab()
        Using cat As New CatModeTests(fx)
            fromWelcomePageIn(Sub(dir)
                                  cat.openDoc()
                                  MainWindowTests.typeAddress(fx, twoHundredUnitTm(dir))
                                  Assert.Equal({"11", "The 200."}, fx.Run(Function()
                                                                               Dim shown As String = CStr(fx.Grid.Columns.Cast(Of DataGridViewColumn).Count(Function(c) c.Visible))
                                                                               fx.Main.DGV_KeyDown(fx.Grid, New KeyEventArgs(Keys.Control Or Keys.End))
                                                                               Return {shown, CStr(fx.Grid.Rows(fx.Grid.RowCount - 1).Cells(gridSourceIdx).Value)}
                                                                           End Function))
                              End Sub)
        End Using
    End Sub

    ''' <summary>In the two-column view (F2) of a TM of more rows than a page, opened in a fresh
    ''' tab, Ctrl+End selects its last unit too, though its rows are taller than dgvRowHeight.</summary>
    <Fact>
    Public Sub CtrlEndReachesTheLastUnitInTheTwoColumnView()
        fromWelcomePageIn(Sub(dir)
                              MainWindowTests.typeAddress(fx, twoHundredUnitTm(dir))
                              Assert.Equal({"1", "The 200."}, fx.Run(Function()
                                                                          fx.Main.DGV_KeyDown(fx.Grid, New KeyEventArgs(Keys.F2))
                                                                          fx.Main.DGV_KeyDown(fx.Grid, New KeyEventArgs(Keys.Control Or Keys.End))
                                                                          Return {CStr(fnPtr(fileChannel, 4)), CStr(fx.Grid.Rows(fnPtr(fileChannel, 0)).Cells(gridSourceIdx).Value)}
                                                                      End Function))
                          End Sub)
    End Sub

    ''' <summary>A document typed into the address bar of a TM's tab that shows a concordance
    ''' (Ctrl+Alt+C "777") opens without it: no filter, no concordance status, none kept for the ini.</summary>
    <Fact>
    Public Sub DocumentOpenedInTheTabOfAConcordanceHasNoFilter()
        Using cat As New CatModeTests(fx)
            fromWelcomePageIn(Sub(dir)
                                  MainWindowTests.typeAddress(fx, writeTxt(dir, "tm.txt", TmHeader, unit("Item 777.", "Article 777."), unit("The cat.", "Le chat.")))
                                  fx.Answer = Function(f)
                                                  If TypeOf f Is WfDialog Then fx.Reply(f, 1) : Return True
                                                  If Not TypeOf f Is busForm OrElse busFormDialogName <> "concordance" Then Return False
                                                  DirectCast(f.Controls.Find("TextBox1", True)(0), TextBox).Text = "777"
                                                  f.BeginInvoke(New Action(Sub() DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()))
                                                  Return True
                                              End Function
                                  fx.Run(Sub() fx.Main.DGV_KeyDown(fx.Grid, New KeyEventArgs(Keys.Control Or Keys.Alt Or Keys.C)))
                                  Assert.Equal({"1", "Item 777."}, fx.Run(Function() {CStr(fx.Grid.RowCount), fx.RowText(0)(gridSourceIdx)}))
                                  cat.openDoc()
                                  Assert.Equal({"0", "0", "", "Start translating"}, fx.Run(Function() {CStr(FilterIsApplied(fileChannel)), CStr(typeOfFilter(fileChannel)), findConc(fileChannel), DialogsTests.findControl(Of Label)(fx.Main, "ToolStripStatusLabel1").Text.Split(":"c)(0)}))
                              End Sub)
        End Using
    End Sub

    ''' <summary>The key-up of the Return that closed "Importing a document" reaches the address bar
    ''' while the document is still being imported: the document is imported once and opens.</summary>
    <Fact>
    Public Sub ReturnThatClosedADialogOfTheOpenDoesNotOpenAgain()
        Using cat As New CatModeTests(fx)
            fromWelcomePageIn(Sub(dir)
                                  Dim docx As String = Path.Combine(dir, "doc.docx")
                                  CatModeTests.writeDocx(docx)
                                  Dim box As TextBox = DialogsTests.findControl(Of TextBox)(fx.Main, "addressBox")
                                  Dim keyUpSent As Boolean = False
                                  fx.Answer = Function(f)
                                                  If TypeOf f Is WfDialog Then
                                                      ' The key-up reaches the main window once the dialog that its key-down closed is gone.
                                                      If msgBoxTitle.StartsWith("Importing") And Not keyUpSent Then keyUpSent = True : AddHandler f.Disposed, Sub() fx.Main.BeginInvoke(New Action(Sub() MainWindowTests.handle(fx.Main, "addressBox_KeyUp", box, New KeyEventArgs(Keys.Enter))))
                                                      fx.Reply(f, 1)
                                                      Return True
                                                  End If
                                                  If Not TypeOf f Is busForm OrElse busFormDialogName <> "preTranslate" Then Return False
                                                  DirectCast(f.Controls.Find("ComboBox1", True)(0), ComboBox).Text = "en"
                                                  DirectCast(f.Controls.Find("ComboBox2", True)(0), ComboBox).Text = "fr"
                                                  DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()
                                                  Return True
                                              End Function
                                  fx.Run(Sub()
                                             box.Text = docx
                                             MainWindowTests.handle(fx.Main, "addressBox_KeyUp", box, New KeyEventArgs(Keys.Enter))
                                         End Sub)
                                  Assert.Equal(1, fx.Messages.Where(Function(m) m.EndsWith("preTranslate")).Count)
                                  Assert.Equal({applicationDir & "doc.docx.ptxlf", "6"}, fx.Run(Function() {fileName(fileChannel, 0), CStr(fx.Grid.RowCount)}))
                              End Sub)
        End Using
    End Sub

End Class
