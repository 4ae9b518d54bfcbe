Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Xml

''' <summary>The conversions between TXT, TMX, TBX and the document XLIFF (src/AppState.Formats.vb),
''' run on a channel set up as guessFileType/grabFileDetails leave it for an open file.</summary>
Public Class FormatsTests

    Private Const Ch As Integer = 2
    Private Shared ReadOnly T As String = ChrW(9)
    Private Shared ReadOnly CrLf As String = ChrW(13) & ChrW(10)

    ' The main form's default instance on this thread, as module code reaches it (My.Forms is Friend).
    Private Shared Function mainForm() As Solnorix
        Dim myProject As Type = GetType(AppState).Assembly.GetType("PlusTools.My.MyProject")
        Dim forms As Object = myProject.GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Return CType(forms.GetType().GetProperty("Solnorix").GetValue(forms), Solnorix)
    End Function

    ' Closes any modal dialog that the code under test opens (a WinForms timer ticks inside the
    ' dialog's message loop), so that a failure cannot hang the run.
    Private Class DialogGuard
        Implements IDisposable
        Private WithEvents ticker As New Timer With {.Interval = 2000}
        Public Shown As Boolean
        Public Sub New()
            ticker.Start()
        End Sub
        Private Sub closeDialogs(sender As Object, e As EventArgs) Handles ticker.Tick
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                If f.Modal Then Shown = True : f.Close()
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            ticker.Stop() : ticker.Dispose()
        End Sub
    End Class

    ' The channel as an open file of the given kind: "tm", "glo" (TXT), "tmx", "tbx", "xlf".
    Private Shared Sub openChannel(ByVal kind As String, Optional ByVal src As String = "en-US", Optional ByVal trg As String = "fr-FR")
        initLinguisticVariables()
        fileChannel = Ch
        flObject(Ch).bSourceLang = src : flObject(Ch).bTargetLang = trg
        flObject(Ch).bUnicode = 3 : flObject(Ch).bStatus = 1 : flObject(Ch).bFileLenChars = 0
        fileName(Ch, 0) = "" : fileName(Ch, 5) = ""
        fileEOL(Ch) = CrLf
        fileUserInitials = "AB"
        For k As Integer = 0 To 3 : propSel(k) = "" : descSel(k) = "" : Next
        theJob = 0 : singleBlockPtr = "" : FilterIsApplied(Ch) = 0 : languageReset = False
        dataBlock = "" : tuMalFormed = 0 : tuLngError = 0 : tbxEntryNbr = 0
        fnPtr(Ch, 7) = 0 : fnPtr(Ch, 8) = 0
        fnPtr(Ch, 5) = If(kind = "tmx" Or kind = "tbx" Or kind = "xlf", 1, 0)
        fnPtr(Ch, 6) = If(kind = "glo" Or kind = "tbx", 1, 0)
        tuSourceIdx = 4 : tuTargetIdx = 6
        Select Case kind
            Case "tm" : fnPtr(Ch, 3) = 1 : startEntryTag = w10 : endEntryTag = w10
            Case "glo" : fnPtr(Ch, 3) = 2 : startEntryTag = w10 : endEntryTag = w10 : tuSourceIdx = 0 : tuTargetIdx = 1
            Case "tmx" : fnPtr(Ch, 3) = 3 : startEntryTag = "<tu" : endEntryTag = "</tu>"
            Case "tbx" : fnPtr(Ch, 3) = 4 : startEntryTag = "<conceptEntry" : endEntryTag = "</conceptEntry>" : tuSourceIdx = 0 : tuTargetIdx = 1
            Case "xlf" : fnPtr(Ch, 3) = 5 : startEntryTag = "<trans-unit" : endEntryTag = "</trans-unit>" : tuSourceIdx = 1 : tuTargetIdx = 2
        End Select
    End Sub

    Private Shared Function tabs(ParamArray fields() As String) As String
        Return String.Join(T, fields)
    End Function

    ' Writes the file to a temporary folder and opens it as the program does (Solnorix.5:
    ' openBinaryFile, guessFileType, grabFileDetails) with the languages not known yet, then checks.
    Private Shared Sub openLikeTheProgram(ByVal doc As String, ByVal ext As String, ByVal check As Action)
        Dim thePath As String = Path.Combine(Path.GetTempPath(), "PlusTools-fmt-" & Guid.NewGuid.ToString("N") & ext)
        Try
            File.WriteAllText(thePath, doc, New Text.UTF8Encoding(True))
            fileName(Ch, 0) = thePath
            flObject(Ch).bStatus = 0
            flObject(Ch).bSourceLang = "" : flObject(Ch).bTargetLang = ""
            propSelected(Ch) = "" : descSelected(Ch) = ""
            openBinaryFile(False)
            dataBlock = ""
            mainForm().guessFileType()
            grabDetails()
            check()
        Finally
            closeBinaryFile()
            fileName(Ch, 0) = ""
            File.Delete(thePath)
        End Try
    End Sub

    ' grabFileDetails as the open routine calls it (a dialog would mean the languages were not read).
    Private Shared Sub grabDetails()
        Using guard As New DialogGuard
            mainForm().grabFileDetails()
            Assert.False(guard.Shown, "a dialog asked for the languages")
        End Using
    End Sub

    ' The XML file made by the convert job: header, entries, and the footer of channel 9.
    Private Shared Function xmlFileOf(ByVal header As String, ByVal entries As String) As String
        Dim src As Integer = fileChannel
        fileChannel = 9
        fileEOL(9) = CrLf
        Dim footer As String = addFooter()
        fileChannel = src
        Return header & CrLf & entries & footer
    End Function

    ''' <summary>The first line of a new TXT TM or glossary carries languages, user and counters
    ''' that the open routine reads back; the header is not an entry of the grid.</summary>
    <Fact>
    Public Sub TxtHeaderIsReadBackWhenTheFileIsOpened()
        openChannel("tm")
        fileName(Ch, 5) = "JD"
        flObject(Ch).bFileLenChars = 1234
        fnPtr(Ch, 7) = 12 : fnPtr(Ch, 8) = 3
        Dim header As String = makeTXTheader()
        Dim f() As String = header.Split(ChrW(9))
        Assert.Matches("^%\d{8}~\d{6}$", f(0))
        Assert.Equal({"%JD", "%S=0000001234", "%en-US", "%L=0000000012", "%fr-FR", "%M=0000000003", "%Solnorix Classic TM"}, f.Skip(1).ToArray)
        Assert.Equal(0, lineStatusAndSplit(header & CrLf, True))

        fileName(Ch, 5) = "" : fnPtr(Ch, 7) = 0 : fnPtr(Ch, 8) = 0
        flObject(Ch).bSourceLang = "" : flObject(Ch).bTargetLang = ""
        dataBlock = header & CrLf & mainForm().createNewEntry("AB", "Hello", "Bonjour")
        fileDetails(0) = "" : fileDetails(2) = ""
        grabDetails()
        Assert.Equal({"WFC TM", f(0).Substring(1), "en-US", "fr-FR", "JD"}, {fileDetails(0), fileDetails(2), flObject(Ch).bSourceLang, flObject(Ch).bTargetLang, fileName(Ch, 5)})
        Assert.Equal({12, 3}, {fnPtr(Ch, 7), fnPtr(Ch, 8)})

        ' A glossary header ("!", no date) gives back the languages that guessFileType set to "xx",
        ' and no date (not the one of the file read before).
        openChannel("glo", "de-DE", "it-IT")
        fnPtr(Ch, 7) = 2
        header = makeTXTheader()
        f = header.Split(ChrW(9))
        Assert.Equal({"!Solnorix Glossary", "!AB", "!S=0000000000", "!de-DE", "!L=0000000002", "!it-IT", "!M=0000000000"}, f)
        Assert.Equal(0, lineStatusAndSplit(header, True))

        flObject(Ch).bSourceLang = "xx" : flObject(Ch).bTargetLang = "xx"
        fnPtr(Ch, 7) = 0 : fileDetails(2) = "20240101~120000"
        dataBlock = ChrW(&HFEFF) & header & CrLf & tabs("Hund", "cane", "", "", "", "") & CrLf
        grabDetails()
        Assert.Equal({"WFC Glo", "de-DE", "it-IT", ""}, {fileDetails(0), flObject(Ch).bSourceLang, flObject(Ch).bTargetLang, fileDetails(2)})
        Assert.Equal(2, fnPtr(Ch, 7))
    End Sub

    ''' <summary>A new entry (Solnorix.createNewEntry) in a TXT TM, TXT glossary, TMX or TBX has the
    ''' file's format and splits into the fields the grid shows; lines that are not entries are
    ''' told apart, and the filter marker after an entry is ignored.</summary>
    <Fact>
    Public Sub NewEntrySplitsIntoTheGridFields()
        openChannel("tm")
        Dim e As String = mainForm().createNewEntry("AB", "Hello", "Bonjour")
        Assert.Equal(1, lineStatusAndSplit(e, True))
        Assert.Equal({"AB", "0", "en-US", "Hello", "fr-FR", "Bonjour"}, tuFields.Skip(1).Take(6).ToArray)
        Assert.Equal({e.IndexOf("Hello"), e.IndexOf("Bonjour")}, {xCol(10, 4), xCol(10, 6)})
        Assert.Equal(1, lineStatusAndSplit(tabs("20240101~101010", "AB", "0", "en-US", "Hi", "fr-FR", "Salut") & ChrW(3) & ChrW(4) & "xy", True))
        Assert.Equal("Salut", tuFields(6))
        Assert.Equal(0, lineStatusAndSplit(T & T & CrLf, True))
        Assert.Equal(2, lineStatusAndSplit(tabs("Hello", "Bonjour"), True))
        Assert.Equal(2, lineStatusAndSplit(tabs("20240101~101010", "AB", "0", "en-US", "", "fr-FR", ""), True))

        openChannel("glo")
        e = mainForm().createNewEntry("AB", "chat", "cat")
        Assert.Equal(tabs("chat", "cat", "", "", "", "", "") & CrLf, e)
        Assert.Equal(1, lineStatusAndSplit(e, True))
        Assert.Equal({"chat", "cat", ""}, tuFields.Take(3).ToArray)
        Assert.Equal(2, lineStatusAndSplit(tabs(" ", "cat"), True))

        openChannel("tmx")
        e = mainForm().createNewEntry("AB", "Tom & Jerry <b>", "Tom et Jerry")
        Assert.Contains("<seg>Tom &amp; Jerry &lt;b&gt;</seg>", e)
        Assert.Equal(1, lineStatusAndSplit(e, True))
        Assert.Equal({"AB", "0", "en-US", "Tom &amp; Jerry &lt;b&gt;", "fr-FR", "Tom et Jerry"}, tuFields.Skip(1).Take(6).ToArray)
        Assert.Equal("<tu", startEntryTag)

        openChannel("tbx")
        e = mainForm().createNewEntry("AB", "chat", "cat")
        Assert.StartsWith("<conceptEntry ", e)
        Assert.Equal(1, lineStatusAndSplit(e, True))
        Assert.Equal({"chat", "cat"}, tuFields.Take(2).ToArray)
        Assert.Equal(4, fnPtr(Ch, 3))
    End Sub

    ''' <summary>Convert job (processFile job 9): a TXT TM line becomes a TMX unit with languages,
    ''' date, user, count and attribute, XML characters escaped, and comes back unchanged.</summary>
    <Fact>
    Public Sub TxtTmLineToTmxUnitAndBack()
        openChannel("tm")
        Dim line As String = tabs("20230105~093000", "JD", "7", "en-US", "Fish & chips < 5 €", "fr-FR", "Poisson ""frites"" > 5 €", "x1", "", "", "")
        Dim ok As Integer = -1
        Dim tu As String = makeTMXtuFromWFC(line & CrLf, True, ok)
        Assert.Equal(1, ok)
        Dim x As XElement = XElement.Parse(tu)
        Assert.Equal({"20230105T093000Z", "JD", "7"}, {CStr(x.Attribute("creationdate")), CStr(x.Attribute("creationid")), CStr(x.Attribute("usagecount"))})
        Assert.Equal({"en-US", "fr-FR"}, x.Elements("tuv").Select(Function(v) CStr(v.Attribute(XNamespace.Xml + "lang"))).ToArray)
        Assert.Equal({"Fish & chips < 5 €", "Poisson ""frites"" > 5 €"}, x.Elements("tuv").Select(Function(v) CStr(v.Element("seg"))).ToArray)
        Dim prop As XElement = x.Element("prop")
        Assert.Equal("x1", CStr(prop))

        ' The header and a line without source make no unit; only the bad line counts.
        Assert.Equal("", makeTMXtuFromWFC(makeTXTheader(), True, ok))
        Assert.Equal(0, tuMalFormed)
        Assert.Equal("", makeTMXtuFromWFC(tabs("20230105~093000", "JD", "0", "en-US", "", "fr-FR", "Seul"), True, ok))
        Assert.Equal(0, ok)
        Assert.Equal(1, tuMalFormed)

        ' Back, with the prop chosen as the first attribute column (as the open TMX offers it).
        openChannel("tmx")
        propSel(0) = CStr(prop.Attribute("type"))
        Assert.Equal(line & CrLf, splitTMXGetColsAndWfcTxt(tu, ok))
        Assert.Equal(1, ok)
    End Sub

    ''' <summary>TMX to TXT: source and target are found by language whatever their order, inline
    ''' codes go, entities and character references are restored, line breaks and tabs inside a
    ''' segment do not break the line, and a unit without target is counted and skipped.</summary>
    <Fact>
    Public Sub TmxUnitToTxtLineByLanguage()
        openChannel("tmx", "en-US", "fr-FR")
        propSel(0) = "client"
        Dim tu As String = "<tu changedate=""20240301T101500Z"" creationid=""Ann &amp; Bo"">" & CrLf &
            "<prop type=""client"">ACME &amp; Co</prop>" & CrLf &
            "<tuv xml:lang=""FR-FR""><seg>Le &lt;chat&gt;" & CrLf & "<bpt i=""1"">&lt;b&gt;</bpt>noir<ept i=""1"">&lt;/b&gt;</ept>" & T & "<hi>&quot;x&quot;</hi><ph/></seg></tuv>" & CrLf &
            "<tuv lang=""en-us""><seg>The &apos;black&apos; cat&#x2019;s &#233;clat &amp;#38;</seg></tuv>" & CrLf & "</tu>"
        Dim ok As Integer = -1
        Dim back As String = splitTMXGetColsAndWfcTxt(tu, ok)
        Assert.Equal(1, ok)
        Assert.Equal(tabs("20240301~101500", "Ann & Bo", "0", "en-us", "The 'black' cat’s éclat &#38;", "FR-FR", "Le <chat> noir ""x""", "ACME & Co", "", "", "") & CrLf, back)

        Dim noTarget As String = "<tu><tuv xml:lang=""en-US""><seg>Only source</seg></tuv><tuv xml:lang=""fr-FR""><seg></seg></tuv></tu>"
        Assert.Equal("", splitTMXGetColsAndWfcTxt(noTarget, ok))
        Assert.Equal(0, ok)
        Assert.Equal(1, tuLngError)
    End Sub

    ''' <summary>Convert job: a TXT glossary line becomes a TBX concept entry (note and field as
    ''' descrip) and comes back as the same line.</summary>
    <Fact>
    Public Sub TxtGlossaryLineToTbxEntryAndBack()
        openChannel("glo")
        Dim line As String = tabs("chat", "cat", "a small & <furry> animal", "zoology", "", "")
        Dim ok As Integer = -1
        Dim entry As String = makeTBXentry(line & CrLf, True, ok)
        Assert.Equal(1, ok)
        Dim x As XElement = XElement.Parse(entry)
        Assert.Equal({"conceptEntry", "c1"}, {x.Name.LocalName, CStr(x.Attribute("id"))})
        Dim descrips = x.Elements("descrip").ToList
        Assert.Equal({"definition", "x-F1"}, descrips.Select(Function(d) CStr(d.Attribute("type"))).ToArray)
        Assert.Equal("a small & <furry> animal", CStr(descrips(0)))
        Dim langSecs = x.Elements("langSec").ToList
        Assert.Equal({"en-US", "fr-FR"}, langSecs.Select(Function(l) CStr(l.Attribute(XNamespace.Xml + "lang"))).ToArray)
        Assert.Equal({"chat", "cat"}, langSecs.Select(Function(l) CStr(l.Element("termSec").Element("term"))).ToArray)

        Assert.Equal("", makeTBXentry(makeTXTheader(), True, ok))
        Assert.Equal(0, tuMalFormed)
        Assert.Equal("", makeTBXentry(tabs("", "cat"), True, ok))
        Assert.Equal(1, tuMalFormed)

        openChannel("tbx")
        descSel(0) = "definition" : descSel(1) = "x-F1"
        Assert.Equal(line & CrLf, splitTBXGetColsAndWfcTxt(entry, ok))
        Assert.Equal(1, ok)
    End Sub

    ''' <summary>The older TBX form (martif: termEntry/langSet/tig): entries are read by language,
    ''' the first synonym taken, and new entries and the footer keep that form.</summary>
    <Fact>
    Public Sub OlderTermEntryFormIsReadAndKept()
        openChannel("tbx", "en", "de")
        startEntryTag = "<termEntry" : endEntryTag = "</termEntry>"
        descSel(0) = "definition"
        Dim entry As String = "<termEntry id=""7""><descrip type=""definition"">man&#x2019;s friend</descrip>" &
            "<langSet xml:lang=""de""><tig><term>Hund</term></tig></langSet>" &
            "<langSet xml:lang=""en""><tig><term>dog</term></tig><tig><term>hound</term></tig></langSet></termEntry>"
        Dim ok As Integer
        Assert.Equal(tabs("dog", "Hund", "man’s friend", "", "", "") & CrLf, splitTBXGetColsAndWfcTxt(entry, ok))
        Assert.Equal(1, lineStatusAndSplit(entry, True))
        Assert.Equal("dog", tuFields(0))

        ' A new entry while such a file is open (its block in dataBlock).
        startEntryTag = "<termEntry"
        dataBlock = "<martif type=""TBX""><text><body>" & entry & "</body></text></martif>"
        Dim e As String = mainForm().createNewEntry("AB", "cat", "Katze")
        Dim x As XElement = XElement.Parse(e)
        Assert.Equal("termEntry", x.Name.LocalName)
        Assert.Equal({"cat", "Katze"}, x.Elements("langSet").Select(Function(l) CStr(l.Element("tig").Element("term"))).ToArray)
        Assert.Equal(1, lineStatusAndSplit(e, True))
        Assert.Equal("Katze", tuFields(1))
        Assert.Equal("</body>" & CrLf & "</text>" & CrLf & "</martif>" & CrLf, addFooter())
    End Sub

    ''' <summary>Convert job TXT TM to TMX: header, unit and footer form a well-formed TMX that the
    ''' program's open routine takes as a TMX TM with its languages.</summary>
    <Fact>
    Public Sub ConvertedTmxIsWellFormedAndOpensAsTmx()
        openChannel("tm")
        fileName(Ch, 5) = "JD"
        Dim ok As Integer
        Dim header As String = mainForm().makeFileHeader()
        Dim doc As String = xmlFileOf(header, makeTMXtuFromWFC(tabs("20230105~093000", "JD", "0", "en-US", "One & two", "fr-FR", "Un & deux"), True, ok))
        Dim xd As New XmlDocument
        xd.LoadXml(doc)
        Dim root As XmlElement = xd.DocumentElement
        Assert.Equal({"tmx", "1.4"}, {root.Name, root.GetAttribute("version")})
        Dim hd As XmlElement = CType(root.SelectSingleNode("header"), XmlElement)
        For Each required As String In {"creationtool", "creationtoolversion", "segtype", "o-tmf", "adminlang", "datatype"}
            Assert.NotEqual("", hd.GetAttribute(required))
        Next
        Assert.Equal({"en-US", "JD"}, {hd.GetAttribute("srclang"), hd.GetAttribute("creationid")})
        Assert.Equal(1, root.SelectNodes("body/tu").Count)
        Assert.Equal("Un & deux", root.SelectSingleNode("body/tu/tuv[@xml:lang='fr-FR']/seg", New XmlNamespaceManager(xd.NameTable)).InnerText)

        openLikeTheProgram(doc, ".tmx", Sub()
            Assert.Equal({3, 1, 0}, {fnPtr(Ch, 3), fnPtr(Ch, 5), fnPtr(Ch, 6)})
            Assert.Equal({"<tu", "TMX TM", "en-US", "fr-FR"}, {startEntryTag, fileDetails(0), flObject(Ch).bSourceLang, flObject(Ch).bTargetLang})
        End Sub)
    End Sub

    ''' <summary>Convert job TMX to TXT: the header and lines make a TXT TM that the program's
    ''' open routine takes as such, with its languages.</summary>
    <Fact>
    Public Sub ConvertedTxtTmOpensAsTxtTm()
        openChannel("tmx")
        Dim ok As Integer
        Dim header As String = mainForm().makeFileHeader()
        Dim doc As String = header & CrLf & splitTMXGetColsAndWfcTxt("<tu><tuv xml:lang=""en-US""><seg>Two &amp; three</seg></tuv><tuv xml:lang=""fr-FR""><seg>Deux</seg></tuv></tu>", ok)
        openLikeTheProgram(doc, ".txt", Sub()
            Assert.Equal({1, 0, 0}, {fnPtr(Ch, 3), fnPtr(Ch, 5), fnPtr(Ch, 6)})
            Assert.Equal({"WFC TM", "en-US", "fr-FR"}, {fileDetails(0), flObject(Ch).bSourceLang, flObject(Ch).bTargetLang})
            Assert.Equal(1, lineStatusAndSplit(doc.Split(ChrW(10))(1), True))
            Assert.Equal({"Two & three", "Deux"}, {tuFields(4), tuFields(6)})
        End Sub)
    End Sub

    ''' <summary>Convert job TXT glossary to TBX: header, entry and footer form a well-formed TBX
    ''' that the program's open routine takes as a TBX glossary with its languages.</summary>
    <Fact>
    Public Sub ConvertedTbxIsWellFormedAndOpensAsTbx()
        openChannel("glo")
        Dim ok As Integer
        Dim header As String = mainForm().makeFileHeader()
        Dim doc As String = xmlFileOf(header, makeTBXentry(tabs("chat", "cat", "pet", "", "", ""), True, ok))
        Dim xd As New XmlDocument
        xd.LoadXml(doc)
        Dim ns As New XmlNamespaceManager(xd.NameTable)
        ns.AddNamespace("t", "urn:iso:std:iso:30042:ed-2")
        Dim root As XmlElement = xd.DocumentElement
        Assert.Equal({"tbx", "en-US"}, {root.LocalName, root.GetAttribute("xml:lang")})
        Dim terms As XmlNodeList = root.SelectNodes("t:text/t:body/t:conceptEntry/t:langSec/t:termSec/t:term", ns)
        Assert.Equal(2, terms.Count)
        Assert.Equal("cat", terms(1).InnerText)

        openLikeTheProgram(doc, ".tbx", Sub()
            Assert.Equal({4, 1, 1}, {fnPtr(Ch, 3), fnPtr(Ch, 5), fnPtr(Ch, 6)})
            Assert.Equal({"<conceptEntry", "TBX Glo", "en-US", "fr-FR"}, {startEntryTag, fileDetails(0), flObject(Ch).bSourceLang, flObject(Ch).bTargetLang})
        End Sub)
    End Sub

    ''' <summary>An edited grid cell goes back into its entry: TXT fields by tab, XML fields in place
    ''' with the rest of the entry untouched.</summary>
    <Fact>
    Public Sub EditedFieldGoesBackIntoTheEntry()
        openChannel("tm")
        thisEntry = tabs("20230105~093000", "JD", "0", "en-US", "Hello", "fr-FR", "Bonjour") & CrLf
        lineStatusAndSplit(thisEntry, True)
        tuFields(6) = "Salut"
        Assert.Equal(tabs("20230105~093000", "JD", "0", "en-US", "Hello", "fr-FR", "Salut") & CrLf, insertFieldIntoTU(6))

        openChannel("tmx")
        Dim tuHead As String = "<tu creationdate=""20230105T093000Z"" creationid=""JD"">" & CrLf & "<tuv xml:lang=""en-US""><seg>Hello</seg></tuv>" & CrLf & "<tuv xml:lang=""fr-FR""><seg>"
        thisEntry = tuHead & "Bonjour</seg></tuv>" & CrLf & "</tu>" & CrLf
        lineStatusAndSplit(thisEntry, True)
        tuFields(6) = "Salut &amp; toi"
        Assert.Equal(tuHead & "Salut &amp; toi</seg></tuv>" & CrLf & "</tu>" & CrLf, insertFieldIntoTU(6))
        tuFields(1) = "ZZ"
        Assert.Equal(thisEntry.Replace("creationid=""JD""", "creationid=""ZZ"""), insertFieldIntoTU(1))
        ' A prop column that the unit does not have leaves it as it is.
        tuFields(7) = "new"
        Assert.Equal(thisEntry, insertFieldIntoTU(7))

        openChannel("tbx")
        thisEntry = "<conceptEntry id=""c1""><langSec xml:lang=""en-US""><termSec><term>chat</term></termSec></langSec><langSec xml:lang=""fr-FR""><termSec><term>cat</term></termSec></langSec></conceptEntry>"
        lineStatusAndSplit(thisEntry, True)
        tuFields(1) = "kitty"
        Assert.Equal(thisEntry.Replace(">cat<", ">kitty<"), insertFieldIntoTU(1))
    End Sub

    ' Word paragraphs: a bold word and an entity; two sentences in one run.
    Private Const wordDoc As String = "<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" &
        "<w:p><w:pPr><w:jc w:val=""left""/></w:pPr><w:r><w:t>Hello </w:t></w:r><w:r><w:rPr><w:b/></w:rPr><w:t>bold</w:t></w:r>" &
        "<w:r><w:t xml:space=""preserve""> world &amp; more.</w:t></w:r></w:p><w:p/><w:p><w:r><w:t>First sentence here. Second one follows!</w:t></w:r></w:p>" &
        "<w:sectPr/></w:body></w:document>"

    ' The translator's work on a text.
    Private Shared Function translated(ByVal theText As String) As String
        Return theText.Replace("Hello", "Bonjour").Replace("bold", "gras").Replace("world &amp; more", "monde &amp; plus").Replace("First sentence here", "Une phrase").Replace("Second one follows", "Une autre suit")
    End Function

    Private Shared Function docToXliff() As String
        openChannel("xlf")
        initAbbreviationsStopwords()
        docId = 1 : catPretranslateOnOpen = False
        Dim xlf As String = wordDoc
        XML_to_XLIFF(xlf, 0, "C:\docs\a.docx")
        Return xlf
    End Function

    ''' <summary>Open a DOCX part as XLIFF and save it back: header and units are well formed, and
    ''' the XML comes back as it was (text elements keep their spaces), or with the translation.</summary>
    <Fact>
    Public Sub WordParagraphToXliffAndBack()
        Dim xlf As String = docToXliff()
        ' The .ptxlf is written part by part and never closed, so its pieces are checked alone.
        Dim fileTag As XElement = XElement.Parse(Regex.Match(xlf, "<file [^>]*>").Value.Replace(">", "/>"))
        Assert.Equal({"en-US", "fr-FR"}, {CStr(fileTag.Attribute("source-language")), CStr(fileTag.Attribute("target-language"))})
        Dim units = Regex.Matches(xlf, "<trans-unit .*?</trans-unit>", RegexOptions.Singleline)
        Assert.Equal(3, units.Count)
        Dim source As XElement = XElement.Parse(units(0).Value).Element("source")
        Assert.Equal("Hello bold world & more.", String.Concat(source.Nodes.OfType(Of XText).Select(Function(n) n.Value)))
        Assert.Equal(4, source.Elements("ph").Count)
        Assert.Equal("Second one follows!", CStr(XElement.Parse(units(2).Value).Element("source")))

        ' Saving joins the file on one line first (MachineTranslation.createTranslatedDocx).
        Dim expected As String = wordDoc.Replace("<w:t>", "<w:t xml:space=""preserve"">")
        Dim back As String = xlf.Replace(CrLf, "")
        XLIFF_to_XML(back)
        Assert.Equal(expected, back)

        back = Regex.Replace(xlf, "<source>(.*?)</source>\s*<target></target>",
            Function(m) "<source>" & m.Groups(1).Value & "</source><target>" & translated(m.Groups(1).Value) & "</target>").Replace(CrLf, "")
        XLIFF_to_XML(back)
        Assert.Equal(translated(expected), back)
    End Sub

    ''' <summary>The segment editor: XLIFF tags are shown as ‹n› and as tag buttons, and the edited
    ''' HTML goes back to XLIFF with the same tags, text escaped, and back to the same OpenXML.</summary>
    <Fact>
    Public Sub SegmentTagsSurviveTheEditor()
        Dim xlf As String = docToXliff()
        Dim src As String = xlf.Substring(xlf.IndexOf("<source>") + 8)
        src = src.Substring(0, src.IndexOf("</source>"))
        Dim display As String = tagXLIFFSegment_To_Display(src, 100, 1, False)
        ' The run around the text stays in the segment (catTool.extractXmlHeadTailtags keeps it
        ' when tags stand inside).
        Assert.Equal("‹1›Hello ‹2›bold‹3› world &amp; more.‹4›", display)
        Assert.Equal("‹2›", tagList(102, 1))
        Assert.Equal("<ph id=""2"">&lt;/w:t&gt;&lt;/w:r&gt;&lt;w:r&gt;&lt;w:rPr&gt;&lt;w:b/&gt;&lt;/w:rPr&gt;&lt;w:t&gt;</ph>", tagList(102, 0))
        Assert.Equal("Hello bold world &amp; more.", tagXLIFFSegment_To_Display(src, 100, -1, False))

        Dim page As String = tagXLIFFSegment_To_HTML(display, 100, "black", "white", False)
        Dim inner As String = page.Substring(page.IndexOf(">", page.IndexOf("<div id=""segment""")) + 1)
        inner = inner.Substring(0, inner.IndexOf("</div>"))
        Assert.Contains("<button id=""t1"" contenteditable=""false"">‹1›</button>", inner)
        ' The translator edits the text around the tag buttons and types "x < y" (innerHTML form).
        Dim edited As String = inner.Replace("Hello", "Bonjour&nbsp;x &lt; y").Replace("bold", "<span>gras</span>")
        Dim trg As String = untagHTMLtoXLIFF(edited, 100)
        Assert.Equal(src.Replace("Hello", "Bonjour" & ChrW(160) & "x &lt; y").Replace("bold", "gras"), trg)
        Assert.Equal(untagXLIFF_to_XML(src, False).Replace("Hello", "Bonjour" & ChrW(160) & "x &lt; y").Replace("bold", "gras"), untagXLIFF_to_XML(trg, False))
    End Sub

End Class
