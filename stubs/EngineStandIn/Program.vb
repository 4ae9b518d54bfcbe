' EngineStandIn: stands in for the online engines that +Tools calls for machine translation and AI
' (DeepL, an OpenAI-style chat completion as used by the MT engine A1 and the AI agents, and
' MyMemory), so that the MT setup Test, MT in the CAT editor and "AI deep search" can be run on
' this machine. It answers from a file, never with a fixed text.
'
'     mono EngineStandIn.exe PORT FILE
'
' FILE is a TXT TM or glossary as +Tools writes them (tab-delimited, UTF-16 or UTF-8 with BOM):
' a TM line is "date, user, n, source language, source, target language, target, ...", a glossary
' line is "source term, target term, note, ...". It listens on http://127.0.0.1:PORT/ and answers:
'
'   POST .../v2/translate         (DeepL) JSON "text" (a list or one text), "source_lang",
'                                 "target_lang"; header "Authorization: DeepL-Auth-Key <key>";
'                                 reply {"translations":[{"text":...}]}
'   POST .../chat/completions     (OpenAI) header "Authorization: Bearer <key>"; messages[0].content
'                                 holds the instruction, then the <html><body> text; reply
'                                 {"choices":[{"message":{"content":...}}]}
'   GET  .../api/get?langpair=sl|tl&q=text   (MyMemory) reply {"responseData":{"translatedText":...}}
'
' The key is not checked (any key the user typed is taken), but a request without the key header
' is refused as the engine would. The text received is translated from FILE: a run of text found
' whole as a source gets its target, otherwise each word (or longest run of words) found as a
' source is replaced, unknown words are kept. Markup is kept as received: tags, &entities; and the
' "(Z0...Y)" id marker that +Tools adds to plain-text queries.
Imports System.Web.Script.Serialization

Module EngineStandIn

    Private ReadOnly sources As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private longestSource As Integer = 1
    Private ReadOnly markup As New Regex("<[^>]*>|\(Z0[^)]*\)|&[#A-Za-z0-9]+;")
    Private ReadOnly word As New Regex("\w[\w'’-]*")
    Private ReadOnly languageCode As New Regex("^[A-Za-z]{2,3}([-_][A-Za-z0-9]{2,4})?$")
    Private ReadOnly json As New JavaScriptSerializer()

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: mono EngineStandIn.exe PORT FILE")
            Return 1
        End If
        readFile(args(1))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("EngineStandIn: " & sources.Count & " sources from " & args(1) & ", on http://127.0.0.1:" & args(0) & "/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                answer(context)
            Catch ex As Exception
                reply(context, 400, "{""error"":{""message"":" & quote(ex.Message) & "}}")
            End Try
        Loop
    End Function

    ''' <summary>Reads the source/target pairs of a TXT TM or glossary (the BOM gives the encoding).</summary>
    Private Sub readFile(ByVal path As String)
        For Each line As String In File.ReadAllLines(path)
            If line.StartsWith("%") Then Continue For           ' TM header
            Dim f() As String = line.Split(ControlChars.Tab)
            Dim src As String, trg As String
            If f.Length >= 7 AndAlso languageCode.IsMatch(f(3)) AndAlso languageCode.IsMatch(f(5)) Then
                src = f(4) : trg = f(6)
            ElseIf f.Length >= 2 Then
                src = f(0) : trg = f(1)
            Else
                Continue For
            End If
            src = src.Trim : trg = trg.Trim
            If src.Length = 0 Or trg.Length = 0 Or sources.ContainsKey(src) Then Continue For
            sources(src) = trg
            longestSource = Math.Max(longestSource, word.Matches(src).Count)
        Next
    End Sub

    Private Sub answer(ByVal context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim path As String = request.Url.AbsolutePath.TrimEnd("/"c)
        Dim authorization As String = If(request.Headers("Authorization"), "")
        Dim body As String = ""
        If request.HasEntityBody Then
            Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
        End If
        Console.WriteLine(request.HttpMethod & " " & request.Url.PathAndQuery)

        If path.EndsWith("/v2/translate") And request.HttpMethod = "POST" Then
            If Not hasKey(authorization, "DeepL-Auth-Key ") Then
                reply(context, 403, "{""message"":""Forbidden: no DeepL-Auth-Key""}")
                Exit Sub
            End If
            Dim req As Dictionary(Of String, Object) = json.DeserializeObject(body)
            Dim texts As IEnumerable(Of Object) = If(TypeOf req("text") Is String, {req("text")}, req("text"))
            Dim sl As String = If(req.ContainsKey("source_lang"), CStr(req("source_lang")), "")
            reply(context, 200, "{""translations"":[" &
                  String.Join(",", texts.Select(Function(t) "{""detected_source_language"":" & quote(sl.ToUpper) & ",""text"":" & quote(translate(CStr(t))) & "}")) & "]}")

        ElseIf path.EndsWith("/chat/completions") And request.HttpMethod = "POST" Then
            If Not hasKey(authorization, "Bearer ") Then
                reply(context, 401, "{""error"":{""message"":""You didn't provide an API key.""}}")
                Exit Sub
            End If
            Dim req As Dictionary(Of String, Object) = json.DeserializeObject(body)
            Dim content As String = CStr(req("messages")(0)("content"))
            ' The instruction ends where the text starts: at <html, or else after its last ": ".
            Dim start As Integer = content.IndexOf("<html", StringComparison.OrdinalIgnoreCase)
            If start < 0 And content.LastIndexOf(": ") > -1 Then start = content.LastIndexOf(": ") + 2
            reply(context, 200, "{""id"":""chatcmpl-standin"",""object"":""chat.completion"",""choices"":[{""index"":0,""message"":{""role"":""assistant"",""content"":" &
                  quote(translate(content.Substring(Math.Max(start, 0)))) & "},""finish_reason"":""stop""}]}")

        ElseIf path.EndsWith("/api/get") And request.HttpMethod = "GET" Then
            Dim q As String = queryValue(request.Url.Query, "q")
            reply(context, 200, "{""responseData"":{""translatedText"":" & quote(translate(q)) & ",""match"":1},""responseStatus"":200}")

        Else
            reply(context, 404, "{""error"":{""message"":""No such route: " & request.HttpMethod & " " & path & """}}")
        End If
    End Sub

    Private Function hasKey(ByVal authorization As String, ByVal scheme As String) As Boolean
        Return authorization.StartsWith(scheme, StringComparison.OrdinalIgnoreCase) AndAlso authorization.Substring(scheme.Length).Trim.Length > 0
    End Function

    ''' <summary>The value of one query parameter, decoded as UTF-8 ("+" is a space).</summary>
    Private Function queryValue(ByVal query As String, ByVal name As String) As String
        For Each pair As String In query.TrimStart("?"c).Split("&"c)
            Dim eq As Integer = pair.IndexOf("="c)
            If eq > 0 AndAlso pair.Substring(0, eq) = name Then Return Uri.UnescapeDataString(pair.Substring(eq + 1).Replace("+", " "))
        Next
        Return ""
    End Function

    ''' <summary>Translates the runs of text between the markup, which is kept as it came.</summary>
    Function translate(ByVal text As String) As String
        Dim out As New StringBuilder()
        Dim pos As Integer = 0
        For Each m As Match In markup.Matches(text)
            out.Append(translateRun(text.Substring(pos, m.Index - pos)))
            out.Append(m.Value)
            pos = m.Index + m.Length
        Next
        out.Append(translateRun(text.Substring(pos)))
        Return out.ToString()
    End Function

    ''' <summary>A run found whole gets its target; otherwise word by word, longest match first.</summary>
    Private Function translateRun(ByVal run As String) As String
        Dim core As String = run.Trim()
        If core.Length = 0 Then Return run
        Dim target As String = Nothing
        If sources.TryGetValue(core, target) Then
            Dim at As Integer = run.IndexOf(core)
            Return run.Substring(0, at) & target & run.Substring(at + core.Length)
        End If
        Dim words As MatchCollection = word.Matches(run)
        Dim out As New StringBuilder()
        Dim pos As Integer = 0
        Dim i As Integer = 0
        While i < words.Count
            out.Append(run, pos, words(i).Index - pos)
            Dim n As Integer = Math.Min(longestSource, words.Count - i)
            While n > 1
                Dim last As Match = words(i + n - 1)
                If sources.TryGetValue(run.Substring(words(i).Index, last.Index + last.Length - words(i).Index), target) Then Exit While
                n -= 1
            End While
            If n = 1 AndAlso Not sources.TryGetValue(words(i).Value, target) Then target = words(i).Value
            out.Append(target)
            pos = words(i + n - 1).Index + words(i + n - 1).Length
            i += n
        End While
        out.Append(run.Substring(pos))
        Return out.ToString()
    End Function

    ''' <summary>A JSON string: quotes, backslashes and control characters escaped.</summary>
    Private Function quote(ByVal text As String) As String
        Dim out As New StringBuilder("""")
        For Each c As Char In text
            Select Case c
                Case """"c : out.Append("\""")
                Case "\"c : out.Append("\\")
                Case ControlChars.Lf : out.Append("\n")
                Case ControlChars.Cr : out.Append("\r")
                Case ControlChars.Tab : out.Append("\t")
                Case Else
                    If AscW(c) < 32 Then out.Append("\u" & AscW(c).ToString("x4")) Else out.Append(c)
            End Select
        Next
        Return out.Append("""").ToString()
    End Function

    Private Sub reply(ByVal context As HttpListenerContext, ByVal status As Integer, ByVal jsonText As String)
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(jsonText)
        context.Response.StatusCode = status
        context.Response.ContentType = "application/json; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.KeepAlive = False
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

End Module
