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

End Class
