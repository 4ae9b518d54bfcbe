' RemoteTmServer: stands in for the remote TM server ("WFS") that the program opens with
' wf://ACCOUNT@HOST:PORT (wfs:// for https). It serves one tab-delimited TXT TM from disk, as the
' program writes them (UTF-16 LE or UTF-8, with BOM), for the commands the program's client
' (connectWFR, postCommandWFR, requestHTTP) sends:
'
'     mono RemoteTmServer.exe PORT TMFILE
'
' The account is the TM file's name without its extension (user.txt is account "user").
' Every request is a GET of "/?now=..&cmd=N[&para=..]" (or "&getstatus", "&getdata=N") with a
' "From:" header naming the session. Replies are plain text; an error is "[NN.text".
' Offsets are in the file's units: characters for UTF-16, bytes for UTF-8 (BOM not counted);
' a page is the text from the offset, as read from disk (the program skips a first part line).
' Each request is written to the console, one line each.
Imports System.Net

Module RemoteTmServer

    Private Class Session
        Public Status As String = ""
        Public Data As String = ""
    End Class

    Private tmFile As String
    Private account As String
    Private ReadOnly sessions As New Dictionary(Of String, Session)
    Private changes As Integer

    Function Main(args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: RemoteTmServer PORT TMFILE")
            Return 1
        End If
        tmFile = Path.GetFullPath(args(1))
        account = Path.GetFileNameWithoutExtension(tmFile)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Serving " & tmFile & " for account " & account & " on port " & args(0))
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim reply As String
            Try
                reply = answer(ctx.Request)
            Catch ex As Exception
                reply = "[9." & ex.Message
            End Try
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(reply)
            ctx.Response.ContentType = "text/plain; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Function

    ' The query's fields, decoded as the client encodes them (WebUtility.UrlEncode).
    Private Function queryFields(ByVal query As String) As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        For Each pair In query.TrimStart("?"c).Split("&"c)
            If pair.Length = 0 Then Continue For
            Dim eq As Integer = pair.IndexOf("="c)
            If eq < 0 Then fields(pair) = "" Else fields(pair.Substring(0, eq)) = WebUtility.UrlDecode(pair.Substring(eq + 1))
        Next
        Return fields
    End Function

    Private Function answer(ByVal request As HttpListenerRequest) As String
        Dim fields = queryFields(request.Url.Query)
        Dim sessionId As String = If(request.Headers("From"), "")
        Dim para As String = If(fields.ContainsKey("para"), fields("para"), "")
        Dim theSession As Session = Nothing
        sessions.TryGetValue(sessionId, theSession)
        Console.WriteLine(sessionId & " " & String.Join("&", fields.Where(Function(f) f.Key <> "now").Select(Function(f) f.Key & If(f.Value.Length > 0, "=" & f.Value.Replace(vbCr, "\r").Replace(vbLf, "\n"), ""))))

        If fields.ContainsKey("getstatus") Then
            Return If(theSession Is Nothing, "Not connected", theSession.Status)
        End If
        If fields.ContainsKey("getdata") Then
            If theSession Is Nothing Then Return "Not connected"
            Return nextChunk(theSession, CInt(Val(fields("getdata"))))
        End If
        If Not fields.ContainsKey("cmd") Then Return "[3.No command"
        Dim cmd As Integer = CInt(Val(fields("cmd")))

        Select Case cmd
            Case 22
                If Not String.Equals(para.Trim, account, StringComparison.OrdinalIgnoreCase) Then Return "[27.Account " & para & " does not exist"
                theSession = New Session With {.Status = "1.OK"}
                sessions(sessionId) = theSession
                Return theSession.Status
            Case 25
                sessions.Remove(sessionId)
                Return "1.OK"
        End Select
        If theSession Is Nothing Then Return "Not connected"

        Dim reply As String
        Select Case cmd
            Case 43
                reply = "1.OK"
            Case 1
                reply = counters()
            Case 26
                reply = page(para)
            Case 15
                theSession.Data = String.Concat(tmLines(readTm()).Skip(1).Where(Function(l) l.IndexOf(para.Trim, StringComparison.OrdinalIgnoreCase) > -1))
                reply = "1.OK"
            Case 80
                reply = search(para)
            Case 11
                reply = deleteEntry(para)
            Case 10
                reply = addEntries(para)
            Case Else
                reply = "[3.Unknown command " & cmd
        End Select
        theSession.Status = If(reply.StartsWith("["), reply, "1.OK")
        Return reply
    End Function

#Region "The TM file"

    Private isUtf8 As Boolean

    ' The file's text without its BOM; isUtf8 tells its encoding (UTF-16 LE otherwise).
    Private Function readTm() As String
        Dim bytes() As Byte = File.ReadAllBytes(tmFile)
        isUtf8 = Not (bytes.Length > 1 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HFE)
        If Not isUtf8 Then Return Encoding.Unicode.GetString(bytes, 2, bytes.Length - 2)
        If bytes.Length > 2 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then Return Encoding.UTF8.GetString(bytes, 3, bytes.Length - 3)
        Return Encoding.UTF8.GetString(bytes)
    End Function

    Private Sub writeTm(ByVal text As String)
        Dim enc As Encoding = If(isUtf8, New UTF8Encoding(True), New UnicodeEncoding(False, True))
        File.WriteAllBytes(tmFile, enc.GetPreamble().Concat(enc.GetBytes(text)).ToArray())
        changes += 1
    End Sub

    ' The length of a text in the file's units.
    Private Function units(ByVal text As String) As Integer
        Return If(isUtf8, Encoding.UTF8.GetByteCount(text), text.Length)
    End Function

    ' The lines of the text, each with its line break.
    Private Function tmLines(ByVal text As String) As List(Of String)
        Dim lines As New List(Of String)
        Dim start As Integer = 0
        For i As Integer = 0 To text.Length - 1
            If text(i) = vbLf OrElse (text(i) = vbCr AndAlso (i + 1 = text.Length OrElse text(i + 1) <> vbLf)) Then
                lines.Add(text.Substring(start, i + 1 - start))
                start = i + 1
            End If
        Next
        If start < text.Length Then lines.Add(text.Substring(start))
        Return lines
    End Function

    ' The file's line break: that of its first line, CRLF by default.
    Private Function lineBreak(ByVal lines As List(Of String)) As String
        If lines.Count = 0 OrElse lines(0).EndsWith(vbCrLf) Then Return vbCrLf
        If lines(0).EndsWith(vbLf) Then Return vbLf
        Return vbCr
    End Function

#End Region

#Region "Commands"

    ' Command 1: "status,unicode,changes,blockStart,blockEnd,undo,fileLength" (the length in
    ' bytes, BOM included), then the file's details.
    Private Function counters() As String
        Dim text As String = readTm()
        Dim fileLength As Long = New FileInfo(tmFile).Length
        Return String.Join(",", New Long() {1, If(isUtf8, 3, 2), changes, 0, units(text), 0, fileLength}) & vbCrLf &
            "IsUnicode=" & If(isUtf8, 4, 2) & vbCrLf & "TMFileFormat=" & If(isUtf8, "UTF8", "Unicode") & vbCrLf
    End Function

    ' Command 26, "blockSize,offset": the text from the offset, up to blockSize units, cut after its
    ' last line break unless it reaches the end; then CR and the position of its last unit.
    Private Function page(ByVal para As String) As String
        Dim parts() As String = (para & ",").Split(","c)
        Dim blockSize As Integer = CInt(Val(parts(0)))
        Dim offset As Long = CLng(Val(parts(1)))
        Dim text As String = readTm()
        Dim data() As Byte = If(isUtf8, Encoding.UTF8.GetBytes(text), Encoding.Unicode.GetBytes(text))
        Dim unitSize As Integer = If(isUtf8, 1, 2)
        Dim total As Long = data.Length \ unitSize
        Dim start As Long = Math.Max(0, Math.Min(offset, total))
        ' A UTF-8 offset inside a character moves on to the next one.
        Do While isUtf8 AndAlso start < total AndAlso (data(CInt(start)) And &HC0) = &H80
            start += 1
        Loop
        Dim finish As Long = Math.Min(start + Math.Max(blockSize, 1), total)
        If finish < total Then
            For i As Long = finish - 1 To start Step -1
                If data(CInt(i * unitSize)) = 10 AndAlso (unitSize = 1 OrElse data(CInt(i * unitSize + 1)) = 0) Then finish = i + 1 : Exit For
            Next
        End If
        Dim block As String = If(isUtf8, Encoding.UTF8, Encoding.Unicode).GetString(data, CInt(start * unitSize), CInt((finish - start) * unitSize))
        If block.Length = 0 Then Return ""
        If Not block.EndsWith(vbLf) AndAlso Not block.EndsWith(vbCr) Then block &= lineBreak(tmLines(text))
        Return block & vbCr & (start + units(block) - 1)
    End Function

    ' getdata=N: the next lines of the filter's result, up to N characters (one line at least);
    ' "" once all were handed out.
    Private Function nextChunk(ByVal theSession As Session, ByVal maxLength As Integer) As String
        Dim chunk As New StringBuilder
        For Each line In tmLines(theSession.Data)
            If chunk.Length > 0 AndAlso chunk.Length + line.Length > maxLength Then Exit For
            chunk.Append(line)
        Next
        theSession.Data = theSession.Data.Substring(chunk.Length)
        Return chunk.ToString
    End Function

    ' Command 80, "[-options;]start;text" (options: i ignores case, r searches backwards): the
    ' first line from the start (or the last one before it) holding the text, then its position.
    Private Function search(ByVal para As String) As String
        Dim options As String = ""
        If para.StartsWith("-") And para.IndexOf(";"c) > 0 Then
            options = para.Substring(1, para.IndexOf(";"c) - 1)
            para = para.Substring(para.IndexOf(";"c) + 1)
        End If
        If para.IndexOf(";"c) < 0 Then Return "[3.Bad parameter"
        Dim start As Long = CLng(Val(para.Substring(0, para.IndexOf(";"c))))
        Dim needle As String = para.Substring(para.IndexOf(";"c) + 1)
        Dim comparison As StringComparison = If(options.Contains("i"), StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        Dim lines = tmLines(readTm())
        Dim pos As Long = 0
        Dim hit As String = Nothing
        Dim hitPos As Long
        For Each line In lines
            Dim inRange As Boolean = If(options.Contains("r"), pos < start, pos >= start)
            If inRange AndAlso line.IndexOf(needle, comparison) > -1 Then
                hit = line : hitPos = pos
                If Not options.Contains("r") Then Exit For
            End If
            pos += units(line)
        Next
        If hit Is Nothing Then Return "[7.Not found"
        Return hit.TrimEnd(vbCr(0), vbLf(0)) & vbCrLf & hitPos
    End Function

    ' Command 11: removes the entry (the line equal to it, spaces aside).
    Private Function deleteEntry(ByVal entry As String) As String
        Dim lines = tmLines(readTm())
        Dim index As Integer = lines.FindIndex(Function(l) l.Trim = entry.Trim)
        If entry.Trim.Length = 0 Or index < 0 Then Return "[7.Entry not found"
        lines.RemoveAt(index)
        writeTm(String.Concat(lines))
        Return "1.OK"
    End Function

    ' Command 10: adds the entries (one a line) at the end of the file.
    Private Function addEntries(ByVal entries As String) As String
        Dim lines = tmLines(readTm())
        Dim eol As String = lineBreak(lines)
        Dim text As String = String.Concat(lines)
        If text.Length > 0 And Not text.EndsWith(eol) Then text &= eol
        For Each entry In tmLines(entries)
            If entry.Trim.Length > 0 Then text &= entry.TrimEnd(vbCr(0), vbLf(0)) & eol
        Next
        writeTm(text)
        Return "1.OK"
    End Function

#End Region

End Module
