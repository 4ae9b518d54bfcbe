Imports System.Text
Imports System.Windows.Forms

''' <summary>The jobs of the main grid run as a user runs them, through the handlers the keys and
''' clicks reach: editing a cell of a UTF-16 TXT TM (click, Enter, text, Enter), browsing a
''' 20,000-entry TM one line at a time (Down/Up), copying filtered lines and pasting them into
''' another TM (Ctrl+C, Ctrl+V), converting a TBX to TXT (Ctrl+Alt+T). Files are checked on disk.</summary>
<Collection("Program")>
Public Class GridJobsTests
    Private ReadOnly fx As ProgramFixture
    Private Shared ReadOnly T As String = ChrW(9)
    Private Shared ReadOnly CrLf As String = ChrW(13) & ChrW(10)
    Private Const TmHeader As String = "%20240105~101500" & vbTab & "%AB" & vbTab & "%S=0000000000" & vbTab & "%en-US" & vbTab & "%L=0000000000" & vbTab & "%fr-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM"
    Private Shared ReadOnly pairs As String()() = {
        New String() {"The cat sleeps.", "Le chat dort."},
        New String() {"Two cats run.", "Deux chats."},
        New String() {"Good night.", "Bonne nuit."},
        New String() {"Open the door.", "Ouvrez la porte."},
        New String() {"Thank you.", "Merci."}}

    Public Sub New(fx As ProgramFixture)
        Me.fx = fx
        fx.Messages.Clear()
    End Sub

    ' ---- helpers ----

    ' A TXT TM line of 12 fields: stamp, user, usage, languages and texts, five empty attributes.
    Private Shared Function tmLine(ByVal user As String, ByVal src As String, ByVal trg As String) As String
        Return String.Join(T, "20240105~101500", user, "0", "en-US", src, "fr-FR", trg, "", "", "", "", "")
    End Function

    Private Shared Function tmText(ByVal user As String, ByVal units As IEnumerable(Of String())) As String
        Return TmHeader & CrLf & String.Concat(units.Select(Function(u) tmLine(user, u(0), u(1)) & CrLf))
    End Function

    ' The lines of a UTF-16 file, the header first.
    Private Shared Function fileLines(ByVal thePath As String) As String()
        Return File.ReadAllText(thePath, Encoding.Unicode).TrimEnd(ChrW(13), ChrW(10)).Split({CrLf}, StringSplitOptions.None)
    End Function

    ''' <summary>A temp folder for one test; every tab is closed, the filter dropped and the
    ''' folder deleted afterwards.</summary>
    Private Sub inTempDir(ByVal test As Action(Of String))
        Dim dir As String = Path.Combine(Path.GetTempPath(), "PlusTools-grid-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            test(dir)
        Finally
            fx.Run(Sub()
                       For i As Integer = 0 To 4
                           fileChannel = i
                           FilterIsApplied(i) = 0
                           typeOfFilter(i) = 0
                           closeBinaryFile()
                           fileName(i, 0) = ""
                       Next
                       fileChannel = 0
                       singleBlock = ""
                       singleBlockPtr = ""
                       dataBlock = ""
                       countReorganizeTabs()
                   End Sub)
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>Opens theFile in the current tab as the browse icon does (OpenFileTests).</summary>
    Private Sub openAsUser(ByVal theFile As String)
        OpenFileTests.openAsUser(fx, theFile)
        fx.Messages.Clear()
    End Sub

    ' The five-unit UTF-16 TM of the edit tests, opened.
    Private Function openFiveUnitTm(ByVal dir As String) As String
        Dim tm As String = Path.Combine(dir, "tm.txt")
        File.WriteAllText(tm, tmText("AB", pairs), Encoding.Unicode)
        openAsUser(tm)
        Return tm
    End Function

    ' A UTF-8 TMX of the first four units, opened.
    Private Function openFourUnitTmx(ByVal dir As String) As String
        Dim tmx As String = Path.Combine(dir, "tm.tmx")
        File.WriteAllText(tmx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & CrLf & "<tmx version=""1.4"">" & CrLf & "<header srclang=""en-US""/>" & CrLf & "<body>" & CrLf &
                          String.Concat(pairs.Take(4).Select(Function(u) "<tu><tuv xml:lang=""en-US""><seg>" & u(0) & "</seg></tuv><tuv xml:lang=""fr-FR""><seg>" & u(1) & "</seg></tuv></tu>" & CrLf)) &
                          "</body>" & CrLf & "</tmx>" & CrLf, New UTF8Encoding(True))
        openAsUser(tmx)
        Return tmx
    End Function

    ' The targets of a TMX file, read as XML (which fails if the file is no longer XML).
    Private Shared Function tmxTargets(ByVal tmx As String) As String()
        Dim xd As New Xml.XmlDocument
        xd.Load(tmx)
        Return xd.SelectNodes("/tmx/body/tu/tuv[2]/seg").Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText).ToArray
    End Function

    ' A private handler of the main form, called as its event calls it.
    Private Sub handler(ByVal theName As String, ByVal sender As Object, ByVal e As EventArgs)
        GetType(Solnorix).GetMethod(theName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(fx.Main, {sender, e})
    End Sub

    ' A control of the main form (its designer field is Friend: read by reflection).
    Private Function control(Of TControl As Control)(ByVal theName As String) As TControl
        Return DirectCast(GetType(Solnorix).GetProperty(theName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(fx.Main), TControl)
    End Function

    ' A key pressed and released in the grid: DGV_KeyDown, then DGV_KeyUp. The target web editor,
    ' which the designer leaves visible and which takes every key but Ctrl+S, is hidden first.
    ' (released elsewhere when keyUp is False). byGrid: the key as Mono's grid gets it, whose
    ' OnKeyDown raises KeyDown and then moves its current cell for the key itself.
    Private Sub gridKey(ByVal theKey As Keys, Optional ByVal keyUp As Boolean = True, Optional ByVal byGrid As Boolean = False)
        control(Of Control)("WebBrowserTarget").Visible = False
        If byGrid Then
            GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(fx.Grid, {New KeyEventArgs(theKey)})
        Else
            fx.Main.DGV_KeyDown(fx.Grid, New KeyEventArgs(theKey))
        End If
        If keyUp Then handler("DGV_KeyUp", fx.Grid, New KeyEventArgs(theKey))
    End Sub

    ' A click on a grid cell: the cell becomes current and DGV_MouseUp reads it.
    Private Sub clickCell(ByVal row As Integer, ByVal col As Integer)
        fx.Grid.CurrentCell = fx.Grid.Rows(row).Cells(col)
        handler("DGV_MouseUp", fx.Grid, New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
    End Sub

    ''' <summary>Click on a target cell, Enter, the new text, Enter (the cell edit box).</summary>
    Private Sub editCell(ByVal row As Integer, ByVal newText As String)
        fx.Run(Sub()
                   clickCell(row, tuTargetIdx)
                   gridKey(Keys.Enter, False)
                   Dim box As TextBox = control(Of TextBox)("gridEditBox")
                   Assert.True(box.Visible)
                   ' The key-up of the Enter that opened the box reaches the box first.
                   handler("gridEditBox_KeyUp", box, New KeyEventArgs(Keys.Enter))
                   box.Text = newText
                   handler("gridEditBox_KeyDown", box, New KeyEventArgs(Keys.Enter))
                   handler("gridEditBox_KeyUp", box, New KeyEventArgs(Keys.Enter))
                   Assert.False(box.Visible)
               End Sub)
    End Sub

    ' Filter "o" (Ctrl+L), then the target of its first hit ("Two cats run.") edited twice.
    Private Sub editFirstHitOfFilterTwice()
        fx.Answer = answerFilter("o")
        fx.Run(Sub() gridKey(Keys.Control Or Keys.L))
        editCell(0, "Deux chats courent vite.")
        editCell(0, "Deux chats courent.")
    End Sub

    Private Function gridTargets() As String()
        Return fx.Run(Function() fx.Grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(tuTargetIdx).Value)).ToArray)
    End Function

    ' Answers the WfDialogs of a job by their title and text: 1 OK, 6 Yes, 7 No, 0 cancel.
    Private Sub answer(ByVal reply As Func(Of String, Integer))
        fx.Answer = Function(f)
                        If Not TypeOf f Is WfDialog Then Return False
                        Dim r As Integer = reply(msgBoxTitle & ": " & msgBoxText)
                        If r > 0 Then fx.Reply(f, r) : Return True
                        Return False
                    End Function
    End Sub

    ' ---- edit, insert, delete ----

    ''' <summary>Editing a target cell of a UTF-16 TM: the line is replaced whole on disk (all 12
    ''' fields, one line), the grid shows the new text, and so does the file opened again; a
    ''' longer and a shorter text both.</summary>
    <Fact>
    Public Sub EditedCellReplacesItsLineWhole()
        inTempDir(Sub(dir)
                      Dim tm As String = openFiveUnitTm(dir)
                      editCell(1, "Deux chats courent.")
                      editCell(3, "Porte.")
                      Assert.Empty(fx.Messages)
                      Assert.Equal({"Le chat dort.", "Deux chats courent.", "Bonne nuit.", "Porte.", "Merci."}, gridTargets())

                      ' The old lines are blanked (spaces), the new ones have all their fields.
                      Dim units = fileLines(tm).Skip(1).Where(Function(l) l.Trim.Length > 0).ToArray
                      Assert.Equal({tmLine("AB", "The cat sleeps.", "Le chat dort."), tmLine("AB", "Two cats run.", "Deux chats courent."), tmLine("AB", "Good night.", "Bonne nuit."),
                                    tmLine("AB", "Open the door.", "Porte."), tmLine("AB", "Thank you.", "Merci.")}, units)

                      openAsUser(tm)
                      Assert.Equal({"Le chat dort.", "Deux chats courent.", "Bonne nuit.", "Porte.", "Merci."}, gridTargets())
                  End Sub)
    End Sub

    ''' <summary>Ctrl+Enter edits the whole unit (busForm "Edit the unit", OK): the entry the edit
    ''' replaces is kept apart from the new one, so the new line is saved whole and shown.</summary>
    <Fact>
    Public Sub FreeEditOfAUnitIsSaved()
        inTempDir(Sub(dir)
                      Dim tm As String = openFiveUnitTm(dir)
                      fx.Answer = Function(f)
                                      If Not TypeOf f Is busForm OrElse busFormDialogName <> "http" Then Return False
                                      Dim box As TextBox = DirectCast(f.Controls.Find("TextBox1", True)(0), TextBox)
                                      box.Text = box.Text.Replace("Good night.", "Good night, all.")
                                      f.BeginInvoke(New Action(Sub() DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()))
                                      Return True
                                  End Function
                      fx.Run(Sub()
                                 clickCell(2, tuSourceIdx)
                                 gridKey(Keys.Control Or Keys.Enter)
                             End Sub)
                      Assert.Equal({"busForm: Edit the unit: http"}, fx.Messages)
                      Assert.Equal(tmLine("AB", "Good night, all.", "Bonne nuit."), fileLines(tm).Skip(1).Where(Function(l) l.Trim.Length > 0).ElementAt(2))
                      Assert.Equal("Good night, all.", fx.RowText(2)(tuSourceIdx))
                  End Sub)
    End Sub

    ''' <summary>Editing a target cell of a TMX with a longer text keeps the unit inside the body:
    ''' the file stays XML with its four units (the edited one last, before the end of the body).</summary>
    <Fact>
    Public Sub EditedTmxUnitStaysInsideTheBody()
        inTempDir(Sub(dir)
                      Dim tmx As String = openFourUnitTmx(dir)
                      editCell(1, "Deux chats courent vite.")
                      Assert.Equal({"Le chat dort.", "Bonne nuit.", "Ouvrez la porte.", "Deux chats courent vite."}, tmxTargets(tmx))
                  End Sub)
    End Sub

    ''' <summary>Insert on the third row of a UTF-8 TM, a source with accents typed, OK: the new
    ''' entry stands before that row, and the row keeps its line whole (its date too).</summary>
    <Fact>
    Public Sub InsertedEntryWithAccentsKeepsTheNextLineOfAUtf8Tm()
        inTempDir(Sub(dir)
                      Dim tm As String = Path.Combine(dir, "tm.txt")
                      File.WriteAllText(tm, tmText("AB", pairs), New UTF8Encoding(True))
                      openAsUser(tm)
                      fx.Answer = Function(f)
                                      If Not TypeOf f Is WfDialog Then Return False
                                      DialogsTests.findControl(Of TextBox)(f, "TextBox1").Text = "Crème brûlée à point"
                                      DialogsTests.findControl(Of Button)(f, "ButtonOK").PerformClick()
                                      Return True
                                  End Function
                      fx.Run(Sub()
                                 clickCell(2, tuSourceIdx)
                                 gridKey(Keys.Insert)
                             End Sub)
                      Dim units = File.ReadAllText(tm, Encoding.UTF8).Split({CrLf}, StringSplitOptions.None).Where(Function(l) l.Trim.Length > 0).ToArray
                      Assert.Contains(vbTab & "Crème brûlée à point" & vbTab, units(3))
                      Assert.Equal(tmLine("AB", "Good night.", "Bonne nuit."), units(4))
                  End Sub)
    End Sub

    ' ---- browse ----

    ''' <summary>Down on the last visible row of a 20,000-entry TM moves the page one line, the
    ''' rows keep their height and text, and Down walks on line by line across the ends of the
    ''' blocks read from the file (the first at about line 1,900); Up walks back to the first line.</summary>
    <Fact>
    Public Sub DownAndUpWalkALargeFileLineByLine()
        inTempDir(Sub(dir)
                      Dim tm As String = Path.Combine(dir, "big.txt")
                      File.WriteAllText(tm, tmText("AB", Enumerable.Range(1, 20000).Select(Function(i) New String() {"Source sentence number " & i & ".", "Phrase cible numero " & i & "."})), Encoding.Unicode)
                      openAsUser(tm)
                      Const steps As Integer = 4000
                      Dim failure As String = fx.Run(Function()
                                                         clickCell(0, tuSourceIdx)
                                                         Dim rowHeight As Integer = fx.Grid.Rows(0).Height
                                                         For i As Integer = 1 To steps
                                                             gridKey(Keys.Down)
                                                             Dim r As Integer = fnPtr(fileChannel, 0)
                                                             If fx.Grid.CurrentCell.RowIndex <> r Then Return "Down " & i & ": current row " & fx.Grid.CurrentCell.RowIndex & ", stored " & r
                                                             If CStr(fx.Grid.Rows(r).Cells(tuSourceIdx).Value) <> "Source sentence number " & (i + 1) & "." Then Return "Down " & i & ": " & CStr(fx.Grid.Rows(r).Cells(tuSourceIdx).Value)
                                                             If fx.Grid.Rows(0).Height <> rowHeight Then Return "Down " & i & ": row height " & fx.Grid.Rows(0).Height & " instead of " & rowHeight
                                                         Next
                                                         For i As Integer = steps - 1 To 0 Step -1
                                                             gridKey(Keys.Up)
                                                             Dim r As Integer = fnPtr(fileChannel, 0)
                                                             If CStr(fx.Grid.Rows(r).Cells(tuSourceIdx).Value) <> "Source sentence number " & (i + 1) & "." Then Return "Up to " & (i + 1) & ": " & CStr(fx.Grid.Rows(r).Cells(tuSourceIdx).Value)
                                                         Next
                                                         Return ""
                                                     End Function)
                      Assert.Equal("", failure)
                      Assert.Empty(fx.Messages)
                  End Sub)
    End Sub

    ' ---- copy and paste through the +Tools clipboard ----

    ''' <summary>Ctrl+C on a filter ("source contains o") writes the +Tools clipboard; Ctrl+V in
    ''' another UTF-16 TM adds the copied units after its last line: no empty line, no marker, each
    ''' unit one line with its fields, and the grid shows them.</summary>
    <Fact>
    Public Sub CopiedLinesArePastedIntoAnotherTm()
        inTempDir(Sub(dir)
                      Dim tm As String = Path.Combine(dir, "tm.txt")
                      Dim other As String = Path.Combine(dir, "other.txt")
                      File.WriteAllText(tm, tmText("AB", pairs), Encoding.Unicode)
                      File.WriteAllText(other, tmText("CD", {New String() {"Blue sky.", "Ciel bleu."}}), Encoding.Unicode)
                      Dim clip As String = fx.Run(Function() applicationDir & "Clipboard.tmp")
                      Try
                          openAsUser(tm)
                          fx.Answer = answerFilter("o")
                          fx.Run(Sub() gridKey(Keys.Control Or Keys.L))
                          answer(Function(m) If(m.Contains("new tab"), 7, 0))
                          fx.Run(Sub() gridKey(Keys.Control Or Keys.C))
                          Assert.Contains("4 lines were copied to the clipboard.", fx.Messages.Last)
                          Assert.True(File.Exists(clip))
                          ' F8 disengages the filter.
                          fx.Run(Sub() gridKey(Keys.F8))

                          openAsUser(other)
                          answer(Function(m) 1)
                          fx.Run(Sub() gridKey(Keys.Control Or Keys.V))
                          Assert.Contains("Copying data from clipboard: done: 4 lines were added from~~Clipboard.tmp~~to~~other.txt.", fx.Messages.Last)

                          Dim lines() As String = fileLines(other)
                          Assert.Equal(6, lines.Length)
                          Assert.Equal(tmLine("CD", "Blue sky.", "Ciel bleu."), lines(1))
                          Dim copied = pairs.Skip(1).ToArray
                          For k As Integer = 0 To 3
                              Assert.Equal(tmLine("AB", copied(k)(0), copied(k)(1)).Split(ChrW(9)).Take(7).ToArray, lines(k + 2).Split(ChrW(9)).Take(7).ToArray)
                              Assert.Equal(-1, lines(k + 2).IndexOfAny({ChrW(0), ChrW(3)}))
                          Next
                          Assert.Equal({"Blue sky.", "Two cats run.", "Good night.", "Open the door.", "Thank you."},
                                       fx.Run(Function() fx.Grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(tuSourceIdx).Value)).ToArray))
                      Finally
                          File.Delete(clip)
                      End Try
                  End Sub)
    End Sub

    ' ---- conversion TBX to TXT ----

    ''' <summary>Ctrl+Alt+T on a TBX glossary: the TXT glossary's header holds the user's initials
    ''' and the two languages, its lines the term pairs.</summary>
    <Fact>
    Public Sub TbxConvertsToTxtWithTheUserInTheHeader()
        inTempDir(Sub(dir)
                      Dim tbx As String = Path.Combine(dir, "glo.tbx")
                      Dim entry = Function(id As String, src As String, trg As String) "<conceptEntry id=""" & id & """>" & CrLf &
                                      "<langSec xml:lang=""en-US""><termSec><term>" & src & "</term></termSec></langSec>" & CrLf &
                                      "<langSec xml:lang=""fr-FR""><termSec><term>" & trg & "</term></termSec></langSec>" & CrLf & "</conceptEntry>" & CrLf
                      File.WriteAllText(tbx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & CrLf &
                                        "<tbx type=""TBX-Basic"" style=""dca"" xml:lang=""en-US"" xmlns=""urn:iso:std:iso:30042:ed-2"">" & CrLf &
                                        "<tbxHeader><fileDesc><sourceDesc><p>test</p></sourceDesc></fileDesc></tbxHeader>" & CrLf &
                                        "<text>" & CrLf & "<body>" & CrLf & entry("c1", "tree", "arbre") & entry("c2", "house", "maison") &
                                        "</body>" & CrLf & "</text>" & CrLf & "</tbx>" & CrLf, New UTF8Encoding(True))
                      Dim initials As String = fx.Run(Function() fileUserInitials)
                      Try
                          fx.Run(Sub() fileUserInitials = "EF")
                          openAsUser(tbx)
                          answer(Function(m) If(m.Contains("new tab"), 7, 0))
                          fx.Run(Sub() gridKey(Keys.Control Or Keys.Alt Or Keys.T))
                          Assert.Contains("2 lines were converted from~~glo.tbx~~to:~~glo.txt.", fx.Messages.Last)
                          Dim lines() As String = File.ReadAllText(Path.Combine(dir, "glo.txt")).TrimStart(ChrW(&HFEFF)).Split({CrLf}, StringSplitOptions.RemoveEmptyEntries)
                          Dim header() As String = lines(0).Split(ChrW(9))
                          Assert.Equal({"!Solnorix Glossary", "!EF", "!en-US", "!fr-FR"}, {header(0), header(1), header(3), header(5)})
                          Assert.Equal({"tree" & T & "arbre", "house" & T & "maison"}, lines.Skip(1).Select(Function(l) String.Join(T, l.Split(ChrW(9)).Take(2))).ToArray)
                      Finally
                          fx.Run(Sub() fileUserInitials = initials)
                      End Try
                  End Sub)
    End Sub

    ' ---- markup of a TXT cell, Page Up at the end, copy of the selected lines, paste into UTF-8 ----

    ''' <summary>A cell of a TXT TM edited with markup and an ampersand keeps them raw in the
    ''' line, as the TM's own tags are, and the grid shows them so.</summary>
    <Fact>
    Public Sub EditedTxtCellKeepsItsMarkupRaw()
        inTempDir(Sub(dir)
                      Dim tm As String = openFiveUnitTm(dir)
                      editCell(1, "Deux <b>chats</b> & co.")
                      Assert.Equal(tmLine("AB", "Two cats run.", "Deux <b>chats</b> & co."), fileLines(tm).Skip(1).Where(Function(l) l.Trim.Length > 0).ElementAt(1))
                      Assert.Equal("Deux <b>chats</b> & co.", gridTargets()(1))
                  End Sub)
    End Sub

    ' A 20,000-entry TM, "Crate 00001 holds café crème." the first source: UTF-8 writes 4 bytes
    ' more than its characters in each line.
    Private Function openBigTm(ByVal dir As String, ByVal theEncoding As Encoding) As String
        Dim tm As String = Path.Combine(dir, "big.txt")
        File.WriteAllText(tm, tmText("AB", Enumerable.Range(1, 20000).Select(Function(i) New String() {"Crate " & i.ToString("00000") & " holds café crème.", "La caja " & i & " lleva café."})), theEncoding)
        openAsUser(tm)
        Return tm
    End Function

    ' Searches theText in the big TM (the search box, Return), as a user does after Ctrl+F.
    Private Sub searchFor(ByVal theText As String)
        Dim box As TextBox = control(Of TextBox)("searchBox")
        box.Text = theText
        handler("searchBox_KeyUp", box, New KeyEventArgs(Keys.Return))
    End Sub

    ' The number of the big TM's entry shown in a grid row ("Crate 01862 ..." gives 1862).
    Private Function crateNumber(ByVal row As Integer) As Integer
        Return CInt(CStr(fx.Grid.Rows(row).Cells(tuSourceIdx).Value).Substring(6, 5))
    End Function

    ''' <summary>Page Up after Ctrl+End on a 20,000-entry TM shows the page before the last; in an
    ''' ANSI TM (no BOM) Ctrl+End reaches the last entry, each block being read from its own offset.</summary>
    <Fact>
    Public Sub PageUpAfterCtrlEndMovesBack()
        inTempDir(Sub(dir)
                      openBigTm(dir, Encoding.GetEncoding(28591))
                      Assert.Equal(20000, fx.Run(Function()
                                                     clickCell(0, tuSourceIdx)
                                                     gridKey(Keys.Control Or Keys.End, True, True)
                                                     Return crateNumber(fnPtr(fileChannel, 0))
                                                 End Function))
                      openBigTm(dir, Encoding.Unicode)
                      Dim firstRows As String() = fx.Run(Function()
                                                             clickCell(0, tuSourceIdx)
                                                             gridKey(Keys.Control Or Keys.End, True, True)
                                                             Dim atEnd As String = CStr(fx.Grid.Rows(0).Cells(tuSourceIdx).Value)
                                                             gridKey(Keys.PageUp)
                                                             Return {atEnd, CStr(fx.Grid.Rows(0).Cells(tuSourceIdx).Value)}
                                                         End Function)
                      Assert.NotEqual(firstRows(0), firstRows(1))
                      Assert.Empty(fx.Messages)
                  End Sub)
    End Sub

    ''' <summary>Ctrl+End shows as many rows as a page holds below the column headers, so the grid
    ''' need not scroll its first row away to show its selected last row, and Page Up then shows
    ''' the page that reaches the end page's first entry.</summary>
    <Fact>
    Public Sub EndPageHoldsAsManyRowsAsThePageBeforeIt()
        inTempDir(Sub(dir)
                      openBigTm(dir, New UTF8Encoding(True))
                      Dim seen As Integer() = fx.Run(Function()
                                                         clickCell(0, tuSourceIdx)
                                                         gridKey(Keys.Control Or Keys.End, True, True)
                                                         Dim atEnd As Integer() = {fx.Grid.RowCount, crateNumber(0)}
                                                         gridKey(Keys.PageUp, True, True)
                                                         Return {atEnd(0), atEnd(1), fx.Grid.RowCount, crateNumber(fx.Grid.RowCount - 1)}
                                                     End Function)
                      Assert.Equal(seen(2), seen(0))
                      Assert.InRange(seen(3), seen(1) - 1, seen(1))
                  End Sub)
    End Sub

    ''' <summary>The program closed on the last page of a large TM (Ctrl+End) rewrites the TM's
    ''' header from its own first line: the stamp, user and languages stay in their fields. The
    ''' rewrite stops before the first entry, also when that entry is dated 19xx.</summary>
    <Fact>
    Public Sub ClosingOnTheLastPageKeepsTheHeader()
        inTempDir(Sub(dir)
                      Dim tm As String = openBigTm(dir, Encoding.Unicode)
                      fx.Run(Sub()
                                 clickCell(0, tuSourceIdx)
                                 gridKey(Keys.Control Or Keys.End, True, True)
                             End Sub)
                      reopenAfterClosing(tm)
                      Dim header As String() = fileLines(tm)(0).Split(ChrW(9))
                      Assert.Equal({"%20240105~101500", "%AB", "%en-US", "%fr-FR"}, {header(0), header(1), header(3), header(5)})
                      Dim oldUnit As String = tmLine("AB", "Old cat.", "Vieux chat.").Replace("20240105", "19991231")
                      Dim old As String = Path.Combine(dir, "old.txt")
                      File.WriteAllText(old, TmHeader & CrLf & oldUnit & CrLf & tmText("AB", pairs).Substring(TmHeader.Length + 2), Encoding.Unicode)
                      openAsUser(old)
                      reopenAfterClosing(old)
                      Assert.Equal(oldUnit, fileLines(old)(1))
                  End Sub)
    End Sub

    ''' <summary>Page Down after a search hit near the end of the first block read of a UTF-8 TM
    ''' (its page runs into the next block) shows the entries after the page.</summary>
    <Fact>
    Public Sub PageDownAfterASearchGoesOnInAUtf8Tm()
        inTempDir(Sub(dir)
                      openBigTm(dir, New UTF8Encoding(True))
                      Dim numbers As Integer() = fx.Run(Function()
                                                            ' Entry 1867 is the one cut by the end of the first block.
                                                            searchFor("Crate 01862")
                                                            Dim lastShown As Integer = crateNumber(fx.Grid.RowCount - 1)
                                                            clickCell(0, tuSourceIdx)
                                                            gridKey(Keys.PageDown)
                                                            Return {lastShown, crateNumber(0)}
                                                        End Function)
                      Assert.True(numbers(0) > 1867, String.Join(" ", numbers))
                      Assert.InRange(numbers(1), numbers(0), numbers(0) + 1)
                  End Sub)
    End Sub

    ''' <summary>Page Up after Page Down took the page past the end of the first block read (a page
    ''' read from its own start) shows the page before it. The keys go through the grid, whose own
    ''' Page Down selects the last row under Mono.</summary>
    <Fact>
    Public Sub PageUpAfterPagingPastTheFirstBlockMovesBack()
        inTempDir(Sub(dir)
                      openBigTm(dir, New UTF8Encoding(True))
                      Dim firstShown As New List(Of Integer)
                      fx.Run(Sub()
                                 searchFor("Crate 01845")
                                 clickCell(0, tuSourceIdx)
                                 For Each theKey In {Keys.PageDown, Keys.PageDown, Keys.PageUp}
                                     gridKey(theKey, True, True)
                                     firstShown.Add(crateNumber(0))
                                 Next
                             End Sub)
                      Assert.Equal(firstShown(0), firstShown(2))
                  End Sub)
    End Sub

    ' Filter theText (Ctrl+L), then its second hit unticked (click, Space).
    Private Sub filterWithItsSecondLineUnticked(ByVal theText As String)
        fx.Answer = answerFilter(theText)
        fx.Run(Sub() gridKey(Keys.Control Or Keys.L))
        fx.Run(Sub()
                   clickCell(1, tuSourceIdx)
                   gridKey(Keys.Space)
               End Sub)
    End Sub

    ' Ctrl+Del, OK to "Delete all selected".
    Private Sub deleteSelected()
        answer(Function(m) If(m.Contains("Delete all selected"), 1, 0))
        fx.Run(Sub() gridKey(Keys.Control Or Keys.Delete))
    End Sub

    ' Filter "o" (Ctrl+L), its second hit unticked (click, Space), Ctrl+C, No to the new tab.
    Private Sub copyFilterWithItsSecondLineUnticked()
        filterWithItsSecondLineUnticked("o")
        fx.Messages.Clear()
        answer(Function(m) If(m.Contains("new tab"), 7, 0))
        fx.Run(Sub() gridKey(Keys.Control Or Keys.C))
    End Sub

    ''' <summary>Ctrl+C on a filter copies only the selected lines: a line unticked with Space
    ''' is left out of the +Tools clipboard, also when the filter comes back after a restart.</summary>
    <Fact>
    Public Sub CopyOfAFilterLeavesOutUntickedLines()
        inTempDir(Sub(dir)
                      Dim tm As String = openFiveUnitTm(dir)
                      Dim clip As String = fx.Run(Function() applicationDir & "Clipboard.tmp")
                      Try
                          copyFilterWithItsSecondLineUnticked()
                          Assert.Contains("3 lines were copied to the clipboard.", fx.Messages.Last)
                          Dim copied As String = File.ReadAllText(clip)
                          Assert.Equal({True, False, True, True}, {"Two cats run.", "Good night.", "Open the door.", "Thank you."}.Select(Function(s) copied.Contains(s)).ToArray)
                          ' The filter comes back after a restart with the same rows selected.
                          reopenAfterClosing(tm)
                          fx.Run(Sub() gridKey(Keys.Control Or Keys.C))
                          Assert.Contains("3 lines were copied to the clipboard.", fx.Messages.Last)
                      Finally
                          File.Delete(clip)
                      End Try
                  End Sub)
    End Sub

    ' The program closed (closeAll) and tm opened again, as after a restart.
    Private Sub reopenAfterClosing(ByVal tm As String)
        fx.Run(Sub()
                   fx.Main.closeAll()
                   applicationIsClosing = False : isQuit = False : isEscape = False
               End Sub)
        openAsUser(tm)
    End Sub

    ''' <summary>Ctrl+Del on a filter that comes back after a restart deletes the rows shown as
    ''' selected: the row unticked with Space before the program closed stays in the file.</summary>
    <Fact>
    Public Sub DeleteSelectedOfAFilterAfterARestartKeepsItsUntickedRow()
        inTempDir(Sub(dir)
                      Dim tm As String = openFiveUnitTm(dir)
                      filterWithItsSecondLineUnticked("o")
                      reopenAfterClosing(tm)
                      deleteSelected()
                      Assert.Equal({"The cat sleeps.", "Good night."}, fileLines(tm).Skip(1).Where(Function(l) l.Trim.Length > 0).Select(Function(l) l.Split(ChrW(9))(4)))
                  End Sub)
    End Sub

    ''' <summary>F8 twice (Show unfiltered, Show filtered) keeps a row unticked with Space: it
    ''' comes back white, and Ctrl+Del keeps it.</summary>
    <Fact>
    Public Sub UntickedRowStaysUntickedAfterF8Twice()
        inTempDir(Sub(dir)
                      Dim tm As String = openFiveUnitTm(dir)
                      filterWithItsSecondLineUnticked("o")
                      fx.Run(Sub() gridKey(Keys.F8))
                      fx.Run(Sub() gridKey(Keys.F8))
                      deleteSelected()
                      Assert.Equal({"The cat sleeps.", "Good night."}, fileLines(tm).Skip(1).Where(Function(l) l.Trim.Length > 0).Select(Function(l) l.Split(ChrW(9))(4)))
                  End Sub)
    End Sub

    ''' <summary>Ctrl+Del in a filter of a 20,000-entry TM, its two first rows alone selected
    ''' (Ctrl+B, Space): those two are deleted and counted, every other entry stays, also those
    ''' that lie across two read blocks.</summary>
    <Fact>
    Public Sub DeleteSelectedInALargeTmDeletesOnlyTheSelectedRows()
        inTempDir(Sub(dir)
                      Dim tm As String = Path.Combine(dir, "depot.txt")
                      Dim sources() As String = Enumerable.Range(0, 20000).Select(Function(n) "Record " & n.ToString("00000") & " of the depot.").ToArray
                      File.WriteAllText(tm, tmText("AB", sources.Select(Function(s) New String() {s, "x"})), Encoding.Unicode)
                      openAsUser(tm)
                      fx.Answer = answerFilter("777")
                      fx.Run(Sub() gridKey(Keys.Control Or Keys.L))
                      fx.Run(Sub()
                                 gridKey(Keys.Control Or Keys.B)
                                 clickCell(0, tuSourceIdx) : gridKey(Keys.Space)
                                 clickCell(1, tuSourceIdx) : gridKey(Keys.Space)
                             End Sub)
                      deleteSelected()
                      Assert.Contains("2 lines were deleted.", String.Join(" | ", fx.Messages))
                      Assert.Equal(sources.Where(Function(s) s.IndexOf(" 00777 ") + s.IndexOf(" 01777 ") = -2), fileLines(tm).Skip(1).Where(Function(l) l.Trim.Length > 0).Select(Function(l) l.Split(ChrW(9))(4)))
                  End Sub)
    End Sub

    ''' <summary>Space on one row of a filter unticks that row alone, also where another row's
    ''' place in the file is written with a character that a culture-sensitive search takes for
    ''' its own (places 1244 and 7542: U+04FD and U+1D97); Ctrl+Del then keeps it.</summary>
    <Fact>
    Public Sub SpaceUnticksOnlyItsOwnRow()
        inTempDir(Sub(dir)
                      Dim text As New Text.StringBuilder(TmHeader & CrLf)
                      Dim filler As String = tmLine("AB", "Filler ", "x") & CrLf
                      For Each place As Integer In {1244, 7542}
                          Do While place - text.Length > 2 * filler.Length : text.Append(filler) : Loop
                          text.Append(tmLine("AB", "Filler ".PadRight(7 + place - text.Length - filler.Length, "."c), "x") & CrLf)
                          text.Append(tmLine("AB", "The river " & place, "x") & CrLf)
                      Next
                      Dim tm As String = Path.Combine(dir, "rivers.txt")
                      File.WriteAllText(tm, text.ToString, Encoding.Unicode)
                      openAsUser(tm)
                      filterWithItsSecondLineUnticked("river")
                      Assert.Equal({1244L, 7542L}, fx.Run(Function() {linePtr(0, 0), linePtr(1, 0)}))
                      deleteSelected()
                      Dim sources = fileLines(tm).Skip(1).Select(Function(l) l.Split(ChrW(9))(4)).Where(Function(s) s.StartsWith("The river"))
                      Assert.Equal({"The river 7542"}, sources)
                  End Sub)
    End Sub

    ''' <summary>Space in a filter draws the current row again at once, in its new colour: the
    ''' user sees the tick without moving to another row.</summary>
    <Fact>
    Public Sub SpaceInAFilterRedrawsItsRowAtOnce()
        inTempDir(Sub(dir)
                      openFiveUnitTm(dir)
                      fx.Answer = answerFilter("o")
                      fx.Run(Sub() gridKey(Keys.Control Or Keys.L))
                      Dim painted As New List(Of Integer)
                      Dim onPaint As DataGridViewRowPrePaintEventHandler = Sub(s, e) painted.Add(e.RowIndex)
                      fx.Run(Sub()
                                 clickCell(1, tuSourceIdx)
                                 Application.DoEvents()
                                 AddHandler fx.Grid.RowPrePaint, onPaint
                                 gridKey(Keys.Space)
                                 Application.DoEvents()
                                 RemoveHandler fx.Grid.RowPrePaint, onPaint
                             End Sub)
                      Assert.Contains(1, painted)
                  End Sub)
    End Sub

    ''' <summary>Ctrl+R after Ctrl+C on a filter reverses the selection of the same filter: its
    ''' lines are still shown, with no "no data" message.</summary>
    <Fact>
    Public Sub ReverseSelectionAfterCopyKeepsTheFilter()
        inTempDir(Sub(dir)
                      Dim tm As String = openFiveUnitTm(dir)
                      Try
                          copyFilterWithItsSecondLineUnticked()
                          fx.Messages.Clear()
                          fx.Run(Sub() gridKey(Keys.Control Or Keys.R))
                          Assert.Empty(fx.Messages)
                          Assert.Equal(4, fx.Run(Function() fx.Grid.RowCount))
                      Finally
                          File.Delete(fx.Run(Function() applicationDir & "Clipboard.tmp"))
                      End Try
                  End Sub)
    End Sub

    ''' <summary>A TM opened in a new tab beside a filtered tab, its first entry at the same place
    ''' in its file as the filter's first hit, shows all its entries.</summary>
    <Fact>
    Public Sub TmOpenedBesideAFilteredTabShowsAllItsEntries()
        inTempDir(Sub(dir)
                      MainWindowTests.fromWelcomePage(fx, Sub()
                                                              Dim rivers As String = Path.Combine(dir, "rivers.txt")
                                                              File.WriteAllText(rivers, tmText("AB", {New String() {"The river is wide.", "a"}, New String() {"Good night.", "b"}, New String() {"Riverbanks flood.", "c"}}), Encoding.Unicode)
                                                              MainWindowTests.typeAddress(fx, rivers)
                                                              fx.Answer = answerFilter("river")
                                                              fx.Run(Sub() gridKey(Keys.Control Or Keys.L))
                                                              fx.Run(Sub() fx.Main.closeTab(nbrTabs, "+"))
                                                              Dim other As String = Path.Combine(dir, "other.txt")
                                                              File.WriteAllText(other, tmText("AB", {New String() {"The river is wide.", "a"}, New String() {"Blue sky.", "b"}, New String() {"Red sun.", "c"}}), Encoding.Unicode)
                                                              MainWindowTests.typeAddress(fx, other)
                                                              Assert.Equal(3, fx.Run(Function() fx.Grid.RowCount))
                                                          End Sub)
                  End Sub)
    End Sub

    ''' <summary>A filter on the source of an entry whose target is empty shows that entry (the
    ''' filter hands on its line with the empty fields at its end trimmed).</summary>
    <Fact>
    Public Sub FilterShowsAnEntryWithAnEmptyTarget()
        inTempDir(Sub(dir)
                      Dim tm As String = Path.Combine(dir, "tm.txt")
                      File.WriteAllText(tm, tmText("AB", pairs.Concat({New String() {"Empty target.", ""}})), Encoding.Unicode)
                      openAsUser(tm)
                      fx.Answer = answerFilter("Empty")
                      fx.Run(Sub() gridKey(Keys.Control Or Keys.L))
                      Assert.Equal({"Empty target."}, fx.Run(Function() fx.Grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(tuSourceIdx).Value)).ToArray))
                  End Sub)
    End Sub

    ''' <summary>Ctrl+V into a UTF-8 TM with a BOM adds the copied lines right after its last
    ''' line, with no NUL bytes or empty line between.</summary>
    <Fact>
    Public Sub PasteIntoUtf8TmAddsAfterTheLastLine()
        inTempDir(Sub(dir)
                      Dim tm As String = openFiveUnitTm(dir)
                      Dim other As String = Path.Combine(dir, "other.txt")
                      File.WriteAllText(other, tmText("CD", {New String() {"Blue sky.", "Ciel bleu."}}), New UTF8Encoding(True))
                      Dim clip As String = fx.Run(Function() applicationDir & "Clipboard.tmp")
                      Try
                          fx.Answer = answerFilter("cat")
                          fx.Run(Sub() gridKey(Keys.Control Or Keys.L))
                          answer(Function(m) If(m.Contains("new tab"), 7, 0))
                          fx.Run(Sub() gridKey(Keys.Control Or Keys.C))
                          fx.Run(Sub() gridKey(Keys.F8))
                          openAsUser(other)
                          answer(Function(m) 1)
                          fx.Run(Sub() gridKey(Keys.Control Or Keys.V))
                          Dim lines() As String = File.ReadAllText(other, Encoding.UTF8).TrimEnd(ChrW(13), ChrW(10)).Split({CrLf}, StringSplitOptions.None)
                          Assert.Equal({"Blue sky.", "The cat sleeps.", "Two cats run."}, lines.Skip(1).Select(Function(l) l.Split(ChrW(9)).ElementAtOrDefault(4)).ToArray)
                      Finally
                          File.Delete(clip)
                      End Try
                  End Sub)
    End Sub

    ''' <summary>A target edited twice in a filter (Ctrl+L): the grid shows the new text, the line
    ''' in the file is blanked and the edited one, with all its fields, added at the end, and the
    ''' other lines are left as they were.</summary>
    <Fact>
    Public Sub CellEditedInAFilterReplacesItsLine()
        inTempDir(Sub(dir)
                      Dim tm As String = openFiveUnitTm(dir)
                      editFirstHitOfFilterTwice()
                      Assert.Equal({"Deux chats courent.", "Bonne nuit.", "Ouvrez la porte.", "Merci."}, gridTargets())
                      Assert.Equal({tmLine("AB", "The cat sleeps.", "Le chat dort."), tmLine("AB", "Good night.", "Bonne nuit."), tmLine("AB", "Open the door.", "Ouvrez la porte."),
                                    tmLine("AB", "Thank you.", "Merci."), tmLine("AB", "Two cats run.", "Deux chats courent.")}, fileLines(tm).Skip(1).Where(Function(l) l.Trim.Length > 0).ToArray)
                  End Sub)
    End Sub

    ''' <summary>A target of a TMX edited twice in a filter: the file stays XML with its four
    ''' units, the edited one last, before the end of the body.</summary>
    <Fact>
    Public Sub CellEditedInATmxFilterKeepsTheFile()
        inTempDir(Sub(dir)
                      Dim tmx As String = openFourUnitTmx(dir)
                      editFirstHitOfFilterTwice()
                      Assert.Equal({"Le chat dort.", "Bonne nuit.", "Ouvrez la porte.", "Deux chats courent."}, tmxTargets(tmx))
                  End Sub)
    End Sub

    ''' <summary>Del on a line of a filter (Ctrl+L, Yes) in a TM of 7-field lines blanks that line
    ''' alone: the next line is whole, the row leaves the filter, and F8 shows the other lines.</summary>
    <Fact>
    Public Sub DeleteInAFilterBlanksOnlyItsLine()
        inTempDir(Sub(dir)
                      Dim tm As String = Path.Combine(dir, "tm.txt")
                      Dim lines = pairs.Select(Function(u) String.Join(T, "20240105~101500", "AB", "0", "en-US", u(0), "fr-FR", u(1))).ToArray
                      File.WriteAllText(tm, TmHeader & CrLf & String.Join(CrLf, lines) & CrLf, Encoding.Unicode)
                      openAsUser(tm)
                      deleteFirstHitOfFilter()
                      Assert.Equal({"Bonne nuit.", "Ouvrez la porte.", "Merci."}, gridTargets())
                      Assert.Equal(lines.Where(Function(l, i) i <> 1), fileLines(tm).Skip(1).Where(Function(l) l.Trim.Length > 0))
                      fx.Run(Sub() gridKey(Keys.F8))
                      Assert.Equal({"Le chat dort.", "Bonne nuit.", "Ouvrez la porte.", "Merci."}, gridTargets())
                  End Sub)
    End Sub

    ''' <summary>Del on a unit of a TMX filter blanks that unit alone: the file stays XML with the
    ''' other three units, and the filter shows its two other rows once.</summary>
    <Fact>
    Public Sub DeleteInATmxFilterKeepsTheFile()
        inTempDir(Sub(dir)
                      Dim tmx As String = openFourUnitTmx(dir)
                      deleteFirstHitOfFilter()
                      Assert.Equal({"Bonne nuit.", "Ouvrez la porte."}, gridTargets())
                      Assert.Equal({"Le chat dort.", "Bonne nuit.", "Ouvrez la porte."}, tmxTargets(tmx))
                  End Sub)
    End Sub

    ' Filter "o" (Ctrl+L), then its first hit ("Two cats run.") clicked, Del and Yes.
    Private Sub deleteFirstHitOfFilter()
        fx.Answer = answerFilter("o")
        fx.Run(Sub() gridKey(Keys.Control Or Keys.L))
        answer(Function(m) If(m.StartsWith("Delete the current line?"), 6, 0))
        fx.Run(Sub()
                   clickCell(0, tuSourceIdx)
                   gridKey(Keys.Delete)
               End Sub)
    End Sub

    ''' <summary>Ctrl+Alt+C (concordance) on a TM shows each hit's own line, its stamp without the
    ''' relevance digit that sorts the CAT concordance, and Ctrl+C copies the lines so.</summary>
    <Fact>
    Public Sub ConcordanceShowsAndCopiesTheHitsOwnLines()
        inTempDir(Sub(dir)
                      openFiveUnitTm(dir)
                      Dim clip As String = fx.Run(Function() applicationDir & "Clipboard.tmp")
                      Dim saved = fx.Run(Function() (findConc(0), concordanceIndex(0), findConcExact(0)))
                      Try
                          fx.Answer = Function(f)
                                          If Not TypeOf f Is busForm OrElse busFormDialogName <> "concordance" Then Return False
                                          DirectCast(f.Controls.Find("TextBox1", True)(0), TextBox).Text = "cat"
                                          f.BeginInvoke(New Action(Sub() DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()))
                                          Return True
                                      End Function
                          fx.Run(Sub() gridKey(Keys.Control Or Keys.Alt Or Keys.C))
                          Assert.Equal({"20240105~101500", "20240105~101500"}, fx.Run(Function() fx.Grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)).ToArray))
                          answer(Function(m) If(m.Contains("new tab"), 7, 0))
                          fx.Run(Sub() gridKey(Keys.Control Or Keys.C))
                          Assert.Contains(CrLf & String.Join(T, "20240105~101500", "AB", "0", "en-US", "The cat sleeps."), File.ReadAllText(clip))
                      Finally
                          fx.Run(Sub()
                                     findConc(0) = saved.Item1 : concordanceIndex(0) = saved.Item2 : findConcExact(0) = saved.Item3
                                 End Sub)
                          File.Delete(clip)
                      End Try
                  End Sub)
    End Sub

    ''' <summary>Answers the filter dialog (Ctrl+L): theText as the condition, then OK.</summary>
    Friend Shared Function answerFilter(ByVal theText As String) As Func(Of Form, Boolean)
        Return Function(f)
                   If Not TypeOf f Is busForm OrElse busFormDialogName <> "filter" Then Return False
                   DirectCast(f.Controls.Find("TextBox1", True)(0), TextBox).Text = theText
                   f.BeginInvoke(New Action(Sub() DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()))
                   Return True
               End Function
    End Function



End Class
