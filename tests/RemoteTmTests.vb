Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms

''' <summary>A TM on the remote TM server (WFS), opened as wf://user@127.0.0.1:PORT through the
''' program's own client (connectWFR, postCommandWFR), against the stand-in of stubs/RemoteTmServer
''' started on a free loopback port for each test.</summary>
<Collection("Program")>
Public Class RemoteTmTests
    Implements IDisposable

    Private ReadOnly fx As ProgramFixture
    Private ReadOnly dir As String
    Private ReadOnly tmPath As String
    Private ReadOnly port As Integer
    Private ReadOnly server As Process
    ' The requests the stand-in received, one a line ("<session> cmd=N&para=...").
    Private ReadOnly requests As New List(Of String)

    Public Sub New(fx As ProgramFixture)
        Me.fx = fx
        fx.Messages.Clear()
        dir = Path.Combine(Path.GetTempPath(), "PlusTools-wfs-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        tmPath = Path.Combine(dir, "user.txt")
        File.WriteAllText(tmPath, txtTm(300), New UnicodeEncoding(False, True))
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim exe As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/RemoteTmServer/bin/Debug/net48/RemoteTmServer.exe"))
        server = New Process With {.StartInfo = New ProcessStartInfo("mono", """" & exe & """ " & port & " """ & tmPath & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}}
        Dim started As New Threading.ManualResetEventSlim(False)
        AddHandler server.OutputDataReceived, Sub(s, e)
                                                   If e.Data Is Nothing Then Exit Sub
                                                   SyncLock requests
                                                       If e.Data.StartsWith("Serving") Then started.Set() Else requests.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        server.Start()
        server.BeginOutputReadLine()
        Assert.True(started.Wait(TimeSpan.FromSeconds(30)), "The stand-in did not start.")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            fx.Run(Sub()
                       closeBinaryFile()
                       fx.Main.resetsingleBlock()
                       FilterIsApplied(fileChannel) = 0
                       typeOfFilter(fileChannel) = 0
                       findConc(fileChannel) = ""
                       fileName(fileChannel, 0) = ""
                       fnPtr(fileChannel, 3) = 0
                       flObject(fileChannel).bStatus = 0
                       fx.Main.OpenAnyFile()
                   End Sub)
        Finally
            server.Kill()
            server.WaitForExit(5000)
            Directory.Delete(dir, True)
        End Try
    End Sub

    Private Const TxtHeader As String = "%20240105~101500" & vbTab & "%TT" & vbTab & "%S=0000000000" & vbTab & "%en-US" & vbTab & "%L=0000000000" & vbTab & "%fr-FR" & vbTab & "%M=0000000000" & vbTab & "%Solnorix Classic TM"

    Private Shared Function source(ByVal n As Integer) As String
        Return "Sentence number " & n.ToString("000") & " about cats."
    End Function

    ' A TXT TM of count units (UTF-16, as the program writes it): the nth unit's source is source(n).
    Private Shared Function txtTm(ByVal count As Integer) As String
        Dim tm As New StringBuilder(TxtHeader & vbCrLf)
        For n As Integer = 1 To count
            tm.Append("20240105~101500" & vbTab & "TT" & vbTab & "0" & vbTab & "en-US" & vbTab & source(n) & vbTab & "fr-FR" & vbTab & "Phrase numéro " & n.ToString("000") & " sur les chats." & vbTab & vbTab & vbTab & vbTab & vbTab & vbCrLf)
        Next
        Return tm.ToString
    End Function

    ' The requests the stand-in received so far.
    Private Function received() As List(Of String)
        SyncLock requests
            Return requests.ToList
        End SyncLock
    End Function

    ' Opens wf://ACCOUNT@127.0.0.1:PORT as a typed address is opened (userOpensFile, the tab's
    ' languages cleared), the "Remote file" form answered with OK (translation memory server).
    Private Sub openRemote(ByVal theAccount As String)
        Dim url As String = "wf://" & theAccount & "@127.0.0.1:" & port
        fx.Answer = Function(f)
                        If Not TypeOf f Is busForm OrElse busFormDialogName <> "password" Then Return False
                        DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()
                        Return True
                    End Function
        fx.Run(Sub()
                   closeBinaryFile()
                   fileName(fileChannel, 0) = url
                   flObject(fileChannel).bSourceLang = "" : flObject(fileChannel).bTargetLang = ""
                   fx.Main.userOpensFile(url)
               End Sub)
    End Sub

    ' Presses a key in the main grid (DGV_KeyDown, the handler of the grid's shortcuts).
    Private Sub pressKey(ByVal theKey As Keys)
        fx.Run(Sub() fx.Main.DGV_KeyDown(fx.Grid, New KeyEventArgs(theKey)))
    End Sub

    ' Runs a private key handler of the main form (searchBox_KeyUp, gridEditBox_KeyUp ...).
    Private Sub handler(ByVal theName As String, ByVal theKey As Keys)
        fx.Run(Sub() GetType(Solnorix).GetMethod(theName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(fx.Main, New Object() {fx.Main, New KeyEventArgs(theKey)}))
    End Sub

    Private Function control(Of T As Control)(ByVal theName As String) As T
        Return fx.Run(Function() DirectCast(GetType(Solnorix).GetProperty(theName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(fx.Main), T))
    End Function

    ' The source texts of the grid rows.
    Private Function gridSources() As List(Of String)
        Return fx.Run(Function() fx.Grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(gridSourceIdx).Value)).ToList)
    End Function

    ''' <summary>Paging (PageDown) through the remote TM, UTF-16 or UTF-8 (whose offsets are bytes):
    ''' each unit is shown once, up to the last one.</summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub OpenedRemoteTmShowsEachUnitOnceWhilePagingToTheEnd(ByVal utf8 As Boolean)
        If utf8 Then File.WriteAllText(tmPath, txtTm(300), New UTF8Encoding(True))
        openRemote("user")
        Assert.Equal({"busForm: Remote file: password"}, fx.Messages)
        Dim seen As New List(Of String)(gridSources())
        Assert.Equal(source(1), seen(0))
        For page As Integer = 1 To 40
            If seen.Last = source(300) Then Exit For
            pressKey(Keys.PageDown)
            Dim rows = gridSources()
            Assert.Equal(rows.Count, rows.Distinct.Count)
            ' A page starts with the last row of the page before.
            seen.AddRange(If(rows(0) = seen.Last, rows.Skip(1), rows))
        Next
        Assert.Equal(Enumerable.Range(1, 300).Select(Function(n) source(n)), seen)
        Assert.Contains(received(), Function(r) r.EndsWith(" cmd=22&para=user"))
        ' Opened again from the last page, it is shown from its start.
        openRemote("user")
        Assert.Equal(source(1), gridSources()(0))
    End Sub

    ''' <summary>Ctrl+End, then Page Up (pressed and released) back to the first unit: each unit is
    ''' shown, none skipped (the earlier block read going back holds the place of the page).</summary>
    <Fact>
    Public Sub PageUpFromTheEndShowsEachUnit()
        openRemote("user")
        pressKey(Keys.Control Or Keys.End)
        Dim seen As New List(Of String)(gridSources())
        ' The last page shown (it ends with unit 300 when the grid has as many lines as the page).
        Dim lastShown As Integer = Enumerable.Range(1, 300).First(Function(n) source(n) = seen.Last)
        For page As Integer = 1 To 40
            If seen(0) = source(1) Then Exit For
            pressKey(Keys.PageUp)
            handler("DGV_KeyUp", Keys.PageUp)
            seen.InsertRange(0, gridSources().Except(seen).ToList)
        Next
        Assert.Equal(Enumerable.Range(1, lastShown).Select(Function(n) source(n)), seen)
    End Sub

    ''' <summary>Page Up back to the start of a UTF-8 TM whose block going back is read from the
    ''' middle of unit 3: the walk goes on in the earlier block from where it stopped, and ends on
    ''' the first page at the file's start.</summary>
    <Fact>
    Public Sub PageUpFromTheStartOfABlockReachesTheFirstPage()
        File.WriteAllText(tmPath, TxtHeader & vbCrLf & String.Concat(Enumerable.Range(1, 345).Select(Function(n) String.Join(vbTab, "20240105~101500", "AB", "0", "en-US", "Pier " & n.ToString("000") & " is open to walkers today.", "fr-FR", "Steg " & n.ToString("000") & " ist heute für Spaziergänger offen.", "", "", "", "", "") & vbCrLf)), New UTF8Encoding(True))
        openRemote("user")
        For Each k In Enumerable.Repeat(Keys.PageDown, 6).Concat(Enumerable.Repeat(Keys.PageUp, 6))
            pressKey(k)
            handler("DGV_KeyUp", k)
        Next
        Assert.StartsWith("Pier 001 ", gridSources()(0))
    End Sub

    ''' <summary>The remote TM typed into the tab that held a document (CatModeTests) browses as in a
    ''' fresh tab: all its columns, not the document's two (the view the ini keeps for the tab), and
    ''' not the document's line count in the status.</summary>
    <Fact>
    Public Sub RemoteTmOpenedInTheTabOfADocumentShowsAllItsColumns()
        Using cat As New CatModeTests(fx)
            cat.openDoc()
            openRemote("user")
            Dim shown As String() = fx.Run(Function() {CStr(fx.Grid.Columns.Cast(Of DataGridViewColumn).Count(Function(c) c.Visible)), CStr(fnPtr(fileChannel, 4)), DialogsTests.findControl(Of Label)(fx.Main, "ToolStripStatusLabel1").Text})
            Assert.Equal({"11", "0"}, shown.Take(2))
            Assert.DoesNotMatch("\d lines", shown(2))
        End Using
    End Sub

    ''' <summary>Ctrl+End, then the program closed (closeAll saves the ini) and started again
    ''' (loadConfig, then the tab's file opened as the start opens it): the last page comes back,
    ''' not a page read from the TM's start.</summary>
    <Fact>
    Public Sub RemoteTmReopensAtItsPlaceAfterARestart()
        openRemote("user")
        pressKey(Keys.Control Or Keys.End)
        Dim lastPage As List(Of String) = gridSources()
        fx.Run(Sub()
                   ' The tab is counted as the address bar counts it, so the ini keeps it.
                   countReorganizeTabs()
                   Try
                       fx.Main.closeAll()
                   Finally
                       applicationIsClosing = False : isQuit = False : isEscape = False
                   End Try
                   fx.Main.loadConfig()
                   fx.Main.OpenAnyFile()
               End Sub)
        Assert.Equal(lastPage, gridSources())
    End Sub

    <Fact>
    Public Sub UnknownAccountGivesTheProgramsMessage()
        openRemote("bob")
        Assert.Contains(fx.Messages, Function(m) m.Contains("Account bob does not exist."))
        Assert.Equal(0, fx.Run(Function() fx.Grid.RowCount))
    End Sub

    <Fact>
    Public Sub ConcordanceFilterShowsTheServersMatchingUnits()
        openRemote("user")
        fx.Answer = GridJobsTests.answerFilter("number 29")
        pressKey(Keys.Control Or Keys.L)
        Assert.Equal(Enumerable.Range(290, 10).Select(Function(n) source(n)), gridSources())
        Assert.Contains(received(), Function(r) r.EndsWith(" cmd=15&para=number 29"))
        ' F8 leaves the filter: the TM's units again.
        pressKey(Keys.F8)
        Assert.Equal(0, fx.Run(Function() FilterIsApplied(fileChannel)))
        Assert.Contains(gridSources(), Function(t) Not t.Contains("number 29"))
    End Sub

    <Fact>
    Public Sub SearchFindsAUnitOnALaterPage()
        openRemote("user")
        fx.Run(Sub() control(Of TextBox)("searchBox").Text = "number 250")
        handler("searchBox_KeyUp", Keys.Return)
        Assert.Contains(received(), Function(r) r.Contains(" cmd=80&para=-id;") And r.EndsWith(";number 250"))
        Assert.Equal(source(250), fx.RowText(fx.Run(Function() fnPtr(fileChannel, 0)))(gridSourceIdx))
    End Sub

    ''' <summary>A search hit near the end of the TM (the block read from there is moved back to
    ''' hold the end), in the last page and in the last unit: the page starts with the found
    ''' unit, selected, then the units after it, each once.</summary>
    <Theory>
    <InlineData(333, False)>
    <InlineData(340, True)>
    Public Sub SearchShowsAHitNearTheEnd(ByVal n As Integer, ByVal utf8 As Boolean)
        File.WriteAllText(tmPath, txtTm(340), If(utf8, New UTF8Encoding(True), CType(New UnicodeEncoding(False, True), Text.Encoding)))
        openRemote("user")
        fx.Run(Sub() control(Of TextBox)("searchBox").Text = "number " & n)
        handler("searchBox_KeyUp", Keys.Return)
        Assert.Equal(Enumerable.Range(n, 341 - n).Select(Function(i) source(i)), gridSources())
        Assert.Equal(source(n), fx.RowText(fx.Run(Function() fnPtr(fileChannel, 0)))(gridSourceIdx))
    End Sub

    ''' <summary>A target cell saved (afterEditEntry, as the grid's edit box saves it): the old
    ''' entry is deleted on the server (command 11) and the new one added (command 10), in the
    ''' server's file.</summary>
    <Fact>
    Public Sub EditedTargetIsReplacedInTheServersFile()
        openRemote("user")
        editThirdTarget()
        Dim onDisk As String = File.ReadAllText(tmPath)
        Assert.Contains(vbTab & source(3) & vbTab & "fr-FR" & vbTab & "Phrase modifiée." & vbCrLf, onDisk)
        Assert.DoesNotContain("Phrase numéro 003", onDisk)
        Assert.Equal(301, onDisk.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Length)
        Assert.Contains(received(), Function(r) r.Contains(" cmd=11&para=20240105~101500" & vbTab & "TT"))
        Assert.Empty(fx.Messages.Skip(1))
    End Sub

    ' The target of the third row saved as "Phrase modifiée." (afterEditEntry, as the grid's edit
    ' box saves it).
    Private Sub editThirdTarget()
        fx.Run(Sub()
                   fnPtr(fileChannel, 0) = 2
                   thisEntry = fx.Grid.Rows(2).Tag.ToString
                   lineStatusAndSplit(thisEntry, True)
                   ' The target column: field 6 of a TXT TM line.
                   fnPtr(fileChannel, 1) = 6
                   editedCellText = "Phrase modifiée."
                   afterEditEntry(True)
               End Sub)
    End Sub

    ''' <summary>Ctrl+End after an edit of a UTF-8 remote TM, which made the file shorter and moved
    ''' the entry to its end: the last page ends with the edited entry.</summary>
    <Fact>
    Public Sub CtrlEndAfterAnEditOfAUtf8TmReachesTheEnd()
        File.WriteAllText(tmPath, txtTm(345), New UTF8Encoding(True))
        openRemote("user")
        editThirdTarget()
        pressKey(Keys.Control Or Keys.Home)
        pressKey(Keys.Control Or Keys.End)
        Assert.Equal({source(344), source(345), source(3)}, gridSources().Skip(gridSources().Count - 3))
    End Sub

    ''' <summary>Insert, a source typed, OK: the entry added on the server (command 10) carries the
    ''' TM's languages, as a local Insert writes them.</summary>
    <Fact>
    Public Sub InsertedEntryCarriesTheTmsLanguages()
        openRemote("user")
        fx.Answer = Function(f)
                        If Not TypeOf f Is WfDialog Then Return False
                        DialogsTests.findControl(Of TextBox)(f, "TextBox1").Text = "A new cat."
                        DialogsTests.findControl(Of Button)(f, "ButtonOK").PerformClick()
                        Return True
                    End Function
        pressKey(Keys.Insert)
        Assert.Contains(vbTab & "en-US" & vbTab & "A new cat." & vbTab & "fr-FR" & vbTab, File.ReadAllText(tmPath))
    End Sub

    <Fact>
    Public Sub SendCommandShowsTheServersReplyAndStatus()
        openRemote("user")
        Dim replyText As String = ""
        Dim statusText As String = ""
        fx.Answer = Function(f)
                        If Not TypeOf f Is busForm OrElse busFormDialogName <> "wfserver" Then Return False
                        DirectCast(f.Controls.Find("TextBox1", True)(0), TextBox).Text = "1"
                        DirectCast(f.Controls.Find("Button3", True)(0), Button).PerformClick()
                        replyText = f.Controls.Find("TextBox3", True)(0).Text
                        statusText = f.Controls.Find("Label2", True)(0).Text
                        Return True
                    End Function
        pressKey(Keys.Control Or Keys.Alt Or Keys.T)
        Dim fileLength As Long = New FileInfo(tmPath).Length
        Assert.StartsWith("1,2,0,0,", replyText)
        ' The dialog shows each CR of the reply as a line break.
        Assert.Contains("," & fileLength & vbCrLf & vbLf & "IsUnicode=2", replyText)
        Assert.Contains("Command status (error code): 1.OK", statusText)
    End Sub

    ' Opens the remote TM, runs closing and tells whether its session logged out (command 25).
    Private Function logsOut(ByVal closing As Action) As Boolean
        openRemote("user")
        Dim session As String = received().Last.Split(" "c)(0)
        Dim before As Integer = received().Count
        closing()
        Return received().Skip(before).Contains(session & " cmd=25")
    End Function

    <Fact>
    Public Sub ClosingTheTabLogsOutOfTheServer()
        Assert.True(logsOut(Sub() pressKey(Keys.Control Or Keys.W)))
    End Sub

    <Fact>
    Public Sub CloseAllLogsOutOfTheServer()
        Try
            Assert.True(logsOut(Sub() fx.Run(Sub() fx.Main.closeAll())))
        Finally
            fx.Run(Sub()
                       applicationIsClosing = False
                       isQuit = False
                       isEscape = False
                   End Sub)
        End Try
    End Sub

End Class
