' Turns a machine-translation engine definition into per-channel settings, cuts the document into
' chunks sized for that engine, and builds and sends one HTTP request per segment. It also holds
' helpers for JSON escaping, combo selection, reading and writing XML headers, and file names.
' getMTparameters parses mtProperties(mtChannel).mtDef and ends by calling makeTagPlaceHolders.
' sendMachineTranslate reads those settings, calling getMTparameters when the URL is empty, fills
' the {sl}, {tl}, {prompt}, {ss}, {ts} and {apiKey} placeholders, escapes text with jsonEncode and
' passes the result to requestHTTP. All routines work on shared module state indexed by mtChannel
' and fileChannel, so both must be set before any call.
Option Strict Off
Option Explicit On
Imports System.Net

Partial Public Module MachineTranslation

    ''' <summary>
    ''' Parses the definition at most once per channel. A non-empty mtUrl means parsing already
    ''' happened, and a URL of a single space marks a definition without a usable URL. Nothing is
    ''' parsed until the source and target languages are each at least two characters long.
    ''' </summary>
    Public Sub getMTparameters()

        ' Positions in this routine are kept 1-based (IndexOf + 1), so 0 means "not found"; weKey
        ' is later reused as the loop index.
        Dim wsKey As Integer, weKey As Integer
        Dim zb As String = "", keyStr As String = ""

        Try
            If mtProperties(mtChannel).mtUrl.Length > 0 Then
                makeTagPlaceHolders()
                Exit Sub
            End If

            If flObject(fileChannel).bSourceLang.Length < 2 Or flObject(fileChannel).bTargetLang.Length < 2 Then Exit Sub

            ' Clears the fields so values from a previously selected engine cannot carry over.
            ' mtName and mtPrompt are not cleared here.
            mtProperties(mtChannel).mtUrl = ""
            mtProperties(mtChannel).mtJson = ""
            mtProperties(mtChannel).mtPost = ""
            mtProperties(mtChannel).mtHeader = ""
            mtProperties(mtChannel).mtApiKey = ""
            mtProperties(mtChannel).mtTimeOut = ""
            mtProperties(mtChannel).mtTagPlaceHolder = ""
            mtProperties(mtChannel).mtMaxLength = 600

            zb = mtProperties(mtChannel).mtDef

            ' substitute a saved key

            weKey = zb.IndexOf("[key=") + 1
            ' Example: with zb = "[url=a{apiKey}][key=XYZ]", weKey = 16 and wsKey = 24, so keyStr
            ' = wMid(zb, 21, 3) = "XYZ". Only keys of three or more characters are substituted
            ' into every {apiKey}. If there is no "[key=", wsKey stays 0 and nothing is extracted.
            If weKey > 0 Then wsKey = zb.IndexOf("]", weKey - 1) + 1
            If wsKey > weKey Then
                keyStr = wMid(zb, weKey + 5, wsKey - weKey - 5).Trim
            End If
            If keyStr.Length > 2 Then zb = wReplace(zb, "{apiKey}", keyStr, 0, 0, 0)

            ' Get the entries in the array for this URL selection

            wsKey = zb.IndexOf("[") + 1
            ' Drops any text before the first "[", but only when the definition does not already
            ' start with "[".
            If wsKey > 1 Then zb = wMid(zb, wsKey, -1)

            ' Removes spaces after each "]" so that, after the split, every entry begins with its
            ' "[name=" key.
            ListReplace(zb, "]   :],]  :],] :],", 0)
            zh = zb.Split("]"c)

            Dim nLim As Integer = zh.Length - 1
            For weKey = 0 To nLim
                If zh(weKey) Is Nothing Then zh(weKey) = ""
                ' "&#91;" and "&#93;" are restored to brackets only after the split, so escaped
                ' brackets inside a value do not break it into pieces.
                ListReplace(zh(weKey), "&#91;:[,&#93;:]", 0)
                zh(weKey) = zh(weKey).Trim

                wsKey = zh(weKey).IndexOf("=") + 1
                If wsKey > 0 Then
                    Select Case wMid(zh(weKey), 1, wsKey).ToLower
                        Case "[id="
                            mtProperties(mtChannel).mtName = wMid(zh(weKey), wsKey + 1, -1)
                            mtProperties(mtChannel).mtVisibleName = ""

                            ' In minimal setup, a name containing freeMTname (longer than two
                            ' characters) is shown as freeMTid:freeMTname. Otherwise, or when that
                            ' result is shorter than two characters, the visible name falls back
                            ' to mtName.
                            If catMinimalSetup AndAlso
                                (mtProperties(mtChannel).mtName.IndexOf(freeMTname, 0) > -1 And freeMTname.Length > 2) Then
                                mtProperties(mtChannel).mtVisibleName = freeMTid & ":" & freeMTname
                            End If
                            If mtProperties(mtChannel).mtVisibleName.Length < 2 Then mtProperties(mtChannel).mtVisibleName = mtProperties(mtChannel).mtName

                            truncateStr(mtProperties(mtChannel).mtName, ":", 0, 0)
                            truncateStr(mtProperties(mtChannel).mtVisibleName, ":", 0, 0)

                        Case "[url="
                            mtProperties(mtChannel).mtUrl = wMid(zh(weKey), wsKey + 1, -1)

                        Case "[json="
                            mtProperties(mtChannel).mtJson = wMid(zh(weKey), wsKey + 1, -1)

                            ' Patch the pre-v0.9.7.0 OpenAI setting.
                            If (mtProperties(mtChannel).mtDef.IndexOf("openai.com", 0, StringComparison.OrdinalIgnoreCase) > -1) AndAlso
                               mtProperties(mtChannel).mtJson.IndexOf("content") + 1 = 1 Then
                                ' For a definition naming that host, a JSON path that starts with
                                ' "content" is replaced by the two-level path "message,content".
                                mtProperties(mtChannel).mtJson = "message,content"
                            End If
                        Case "[post="
                            mtProperties(mtChannel).mtPost = wMid(zh(weKey), wsKey + 1, -1)

                            ' Make sure the XML does not have been manually hamstrung.
                            If mtProperties(mtChannel).mtDef.IndexOf("[protocol=SOAP]") > -1 And
                               mtProperties(mtChannel).mtPost.IndexOf("<?xml") = -1 And
                               mtProperties(mtChannel).mtPost.IndexOf("</soapenv:Body>", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                                ' Applies only when the definition declares SOAP and the post has
                                ' neither an XML declaration nor a closing Body tag. The post is
                                ' then replaced by a default envelope whose body is just the {ss}
                                ' source placeholder.
                                mtProperties(mtChannel).mtPost = "<?xml version=""1.0"" encoding=""utf-8""?>" &
                                "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"">" &
                                "<soapenv:Header/>" &
                                "<soapenv:Body>{ss}</soapenv:Body>" &
                                "</soapenv:Envelope>"
                            End If

                        Case "[header="
                            mtProperties(mtChannel).mtHeader = wMid(zh(weKey), wsKey + 1, -1)

                        Case "[timeout="
                            mtProperties(mtChannel).mtTimeOut = wMid(zh(weKey), wsKey + 1, -1)

                        Case "[key="
                            mtProperties(mtChannel).mtApiKey = wMid(zh(weKey), wsKey + 1, -1)
                            ' A key shorter than five characters is replaced by a built-in key,
                            ' but only in debug, "freeKey" or minimal-setup mode. The host checks
                            ' run in order, so when the definition names several hosts the last
                            ' match wins.
                            If (isDebugger Or trgPreppedForMT = "freeKey" Or catMinimalSetup) And mtProperties(mtChannel).mtApiKey.Length < 5 Then
                                If (mtProperties(mtChannel).mtDef.IndexOf(freeMTname, 0, StringComparison.OrdinalIgnoreCase) > -1 And freeMTname.Length > 1) Then mtProperties(mtChannel).mtApiKey = microsoftKey
                                If (mtProperties(mtChannel).mtDef.IndexOf("openai.com", 0, StringComparison.OrdinalIgnoreCase) > -1 And openAIkey.Length > 1) Then mtProperties(mtChannel).mtApiKey = openAIkey
                                If (mtProperties(mtChannel).mtDef.IndexOf("anthropic.com", 0, StringComparison.OrdinalIgnoreCase) > -1 And anthropicKey.Length > 1) Then mtProperties(mtChannel).mtApiKey = anthropicKey
                                If (mtProperties(mtChannel).mtDef.IndexOf("deepseek", 0, StringComparison.OrdinalIgnoreCase) > -1 And deepseekKey.Length > 1) Then mtProperties(mtChannel).mtApiKey = deepseekKey
                                If (mtProperties(mtChannel).mtDef.IndexOf("api.x.ai", 0, StringComparison.OrdinalIgnoreCase) > -1 And grokKey.Length > 1) Then mtProperties(mtChannel).mtApiKey = grokKey
                            End If

                        Case "[tags="
                            mtProperties(mtChannel).mtTagPlaceHolder = wMid(zh(weKey), wsKey + 1, -1)

                        Case "[prompt="
                            mtProperties(mtChannel).mtPrompt = wMid(zh(weKey), wsKey + 1, -1)

                    End Select
                End If
            Next weKey

            ' Runs after the loop so that a "[tags=" entry, if present, decides the placeholder
            ' instead of the default.
            makeTagPlaceHolders()

            ' A timeout shorter than two characters becomes "10s" before intTimeOut is derived
            ' from it with wVal.
            If mtProperties(mtChannel).mtTimeOut.Length < 2 Then mtProperties(mtChannel).mtTimeOut = "10s"
            mtProperties(mtChannel).intTimeOut = CInt(wVal(mtProperties(mtChannel).mtTimeOut, False))

            ' When neither the post nor the header contains {ss}, the text travels in the URL and
            ' the limit depends on the source language. Example: b2SrcLng "de" matches ",de" and
            ' gives 1200, "en" gives 1800, and anything else keeps 600. With {ss} in the body the
            ' limit is 4800.
            If (mtProperties(mtChannel).mtPost & mtProperties(mtChannel).mtHeader).IndexOf("{ss}", 0, System.StringComparison.OrdinalIgnoreCase) + 1 = 0 Then

                mtProperties(mtChannel).mtMaxLength = 600
                If (",fr,de,pt,es,nl,da,no,ro,tu,se,fi,lt,lv,ee,".IndexOf("," & flObject(fileChannel).b2SrcLng, 0, StringComparison.OrdinalIgnoreCase)) > -1 Then
                    mtProperties(mtChannel).mtMaxLength = 1200
                End If

                If (",en,ga,eu,it,id,cy".IndexOf("," & flObject(fileChannel).b2SrcLng, 0, StringComparison.OrdinalIgnoreCase)) > -1 Then
                    mtProperties(mtChannel).mtMaxLength = 1800
                End If
            Else
                mtProperties(mtChannel).mtMaxLength = 4800
            End If
            If mtProperties(mtChannel).mtMaxLength < 600 Then mtProperties(mtChannel).mtMaxLength = 600

            ' Correct a few URL mistakes that don't work.

            If mtProperties(mtChannel).mtUrl.IndexOf("yandex", 0, StringComparison.OrdinalIgnoreCase) > -1 AndAlso
                mtProperties(mtChannel).mtUrl.IndexOf("&format") = -1 Then _
                mtProperties(mtChannel).mtUrl = wReplace(mtProperties(mtChannel).mtUrl, "&key=", "&format=html&key=", 0, 0, 0)

            ' For this host, the URL is rewritten into the account-based path and parameters, with
            ' placeholders for the user's account values.
            If (mtProperties(mtChannel).mtUrl.IndexOf("worldlingo", 0, StringComparison.OrdinalIgnoreCase) > -1) Then _
                ListReplace(mtProperties(mtChannel).mtUrl, "lingo.com/api:lingo.com/YOUR_ACCOUNT_ID/api,&wl_password=:&de=user@mail.example&wl_password=YOUR_PASSWORD", 0)

            If mtProperties(mtChannel).mtUrl.Length < 1 Then mtProperties(mtChannel).mtUrl = " "

            ' Publicly offered free MT engines must use the license key.
            If mtProperties(mtChannel).mtDef.IndexOf(freeMTname, 0, StringComparison.OrdinalIgnoreCase) > -1 And catMinimalSetup And freeMTname.Length > 0 Then mtProperties(mtChannel).mtName = freeMTid

        Catch ex As Exception
            ' Settings assigned before a failure stay in place. If mtUrl was already set, later
            ' calls will not parse the definition again.
            debugSub(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The default placeholder is markup-like when the definition mentions html or xml anywhere
    ''' (case-insensitive), and parenthesised otherwise. A configured placeholder of two or more
    ''' characters is kept as it is.
    ''' </summary>
    Public Sub makeTagPlaceHolders()

        ' Prepare replacement tags for MT
        If mtProperties(mtChannel).mtTagPlaceHolder.Length < 2 Then
            If mtProperties(mtChannel).mtDef.IndexOf("html", 0, StringComparison.OrdinalIgnoreCase) > -1 Or mtProperties(mtChannel).mtDef.IndexOf("xml", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                mtProperties(mtChannel).mtTagPlaceHolder = "<img src='#'>"
            Else
                mtProperties(mtChannel).mtTagPlaceHolder = "(Q#Q)"
            End If
        End If

        ' Example: "<img src='#'>" gives the start tag "<i" and end tag ">", while "(Q#Q)" gives
        ' "(Q" and ")".
        aiStartTag(mtChannel) = wMid(mtProperties(mtChannel).mtTagPlaceHolder, 1, 2)
        aiEndTag(mtChannel) = wMid(mtProperties(mtChannel).mtTagPlaceHolder, mtProperties(mtChannel).mtTagPlaceHolder.Length, 1)

    End Sub
    ''' <summary>
    ''' Moves the front of originalDocToMT into sourceChunkToMT, cutting at the last "&lt;hr&gt;" or
    ''' "&lt;wbr&gt;" that keeps the chunk under mtMaxLength. When the URL carries {ss}, length is
    ''' measured after URL encoding. The rest of the document stays in originalDocToMT for the next
    ''' call.
    ''' </summary>
    Public Sub grabChunkOfDocumentToMT()
        Dim zb As Integer
        Dim hasPH As Boolean, ze As Integer

        If mtProperties(mtChannel).mtUrl.IndexOf("{ss}") > -1 Then hasPH = True

        ' A zero limit leaves both strings untouched.
        If mtProperties(mtChannel).mtMaxLength = 0 Then Exit Sub

        zb = mtProperties(mtChannel).mtMaxLength

        ' Acts as a clamp: the search starts no further than the end of the document.
        Do While zb > originalDocToMT.Length
            zb = originalDocToMT.Length
        Loop

        Do While ze < 512 And zb > 0
            Dim wPos As Integer = zb

            ' Each pass searches backward from before the previous cut point, so a chunk that is
            ' still too long is retried at an earlier break, for at most 512 passes. Example:
            ' limit 600 and a "<hr>" at index 549 give zb = 550 and a 553-character chunk ending
            ' with "<hr>".
            zb = originalDocToMT.LastIndexOf("<hr>", wPos - 1, StringComparison.OrdinalIgnoreCase) + 1
            Dim wco As Integer = originalDocToMT.LastIndexOf("<wbr>", wPos - 1, StringComparison.OrdinalIgnoreCase) + 1
            Dim wco1 As Integer
            ' The later of the two breaks is used, and "<wbr>" is also used when there is no
            ' "<hr>". wco1 is the length of the chosen tag, so the chunk ends with the whole tag.
            If wco > zb Or zb = 0 Then
                zb = wco
                wco1 = "<wbr>".Length
            Else
                wco1 = "<hr>".Length
            End If

            ' When no break exists beyond the first few characters, the entire remaining document
            ' becomes the chunk, even if it exceeds the limit.
            If zb < 10 Then
                sourceChunkToMT = originalDocToMT
                originalDocToMT = w09
                Exit Do
            End If

            sourceChunkToMT = wMid(originalDocToMT, 1, zb + wco1 - 1)

            Dim wNum As Integer
            If hasPH Then
                wNum = (WebUtility.UrlEncode(sourceChunkToMT)).Length
            Else
                wNum = sourceChunkToMT.Length
            End If
            ' Below the limit the chunk is accepted. After 512 failed passes the last, still
            ' oversized, chunk is used.
            If wNum < mtProperties(mtChannel).mtMaxLength Then Exit Do

            ze += 1
        Loop
        originalDocToMT = wMid(originalDocToMT, sourceChunkToMT.Length + 1, -1)
        ' Remainders or chunks shorter than two characters are replaced by w09 rather than left
        ' empty.
        If originalDocToMT.Length < 2 Then originalDocToMT = w09
        If sourceChunkToMT.Length < 2 Then sourceChunkToMT = w09

        If ze > 5000 Then WfMessageBox("problem in grabChunkOfDocumentToMT()", 0, "+Tools")

    End Sub

    ' Correctly escape a string for use in a JSON statement to return to the TM.
    Public Sub jsonEncode(ByRef theText As String)

        ' Backslashes directly followed by w34 or another backslash are overwritten with the w05
        ' marker, which is then stripped. The escaping below then adds each needed backslash
        ' exactly once, so text that was already escaped is not escaped twice.
        Dim wco As Integer = 0

        Do
            wco = theText.IndexOf("\", wco) + 1
            If wco = 0 Then Exit Do
            If wco < theText.Length AndAlso (w34 & "\").IndexOf(theText(wco)) <> -1 Then writeToString(theText, wco, 1, w05)
        Loop
        If theText.IndexOf(w05) > -1 Then theText = theText.Replace(w05, "")

        ListReplace(theText, w13 & ": ," & w11 & ": ," & w10 & ": ," & w09 & ":," & w08 & ":,  : ,\r\n\r\n:\n,\n\n:\n,\n:", 0)

        ' Backslashes are handled before w34. Otherwise the backslashes inserted for w34 would
        ' themselves be doubled. Example: a\b becomes a\\b.
        replaceIfNotPrecedeWith(theText, "\", "\") 'backslashes before backslashes
        replaceIfNotPrecedeWith(theText, w34, "\") 'backslashes before quotes

    End Sub

    ''' <summary>
    ''' Inserts char2 before each char1 that is not already preceded by char2, and always does so
    ''' when char1 is at position 0. After an insertion the index is moved onto char1 and the search
    ''' resumes after it, so an inserted character is never examined again.
    ''' </summary>
    Public Sub replaceIfNotPrecedeWith(ByRef theText As String, ByVal char1 As String, ByVal char2 As String)

        ' insert char2 before every instance of char1 that is
        ' not already preceded by char2

        Dim wi As Integer = theText.IndexOf(char1)
        Do While wi > -1
            If wi = 0 Then
                theText = char2 & theText
                wi += 1
            ElseIf theText(wi - 1) <> char2 Then
                theText = theText.Substring(0, wi) & char2 & theText.Substring(wi)
                wi += 1
            End If
            wi = theText.IndexOf(char1, wi + 1)
        Loop

    End Sub
    ''' <summary>
    ''' Builds and sends the request for the segment in srcPreppedForMT. Early exits skip the send,
    ''' the status update and the restore of mtChannel at the end.
    ''' </summary>
    Public Sub sendMachineTranslate()
        Dim triPostTag As Integer, prChannel As Integer
        Dim wnNode As String = ""
        Dim prCh As Integer = mtChannel
        Dim wmPrompt As String = ""
        Dim drPromptName As String = ""
        Dim wSoon As String = ""
        Dim wcUrl As String
        Dim wxPost As String = ""

        ' Send an MT query if srcPreppedForMT is not in the MT database

        If isMTable(srcPreppedForMT) = False Then
            ' For text that is not machine-translatable, status 1 in manual mode stores a generic
            ' TU as the result and moves to 3. Every other status becomes 0.
            If MTstatus(mtChannel) = 1 And autoMode = 0 Then
                mtTUs(mtChannel) = "MT " & mtProperties(mtChannel).mtName & " " & srcPreppedForMT & w03 & catTool.makeGenericTU(srcPreppedForMT, "X")
                MTstatus(mtChannel) = 3
            Else
                MTstatus(mtChannel) = 0
            End If
            Exit Sub
        End If

        ' verify url and post.  Re-read them if empty.
        If mtProperties(mtChannel).mtUrl.Length = 1 Then Exit Sub
        ' An empty URL triggers parsing. A single-space URL means parsing found no usable URL.
        If mtProperties(mtChannel).mtUrl.Length < 1 Then getMTparameters()
        If mtProperties(mtChannel).mtUrl.Length = 1 Then Exit Sub

        ' Prepare Url for this specific transaction
        wcUrl = mtProperties(mtChannel).mtUrl
        If wcUrl.IndexOf("{sl}", 0, StringComparison.OrdinalIgnoreCase) > -1 Or wcUrl.IndexOf("{tl}", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            makeLanguageCode(wcUrl, "{sl}", flObject(fileChannel).bSourceLang)
            makeLanguageCode(wcUrl, "{tl}", flObject(fileChannel).bTargetLang)
        End If

        ' Prepare post for this specific transaction
        wxPost = mtProperties(mtChannel).mtPost
        If wxPost.IndexOf("{prompt}", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            wmPrompt = mtProperties(mtChannel).mtPrompt
            ' The prompt goes in before the {sl}, {tl} and {ss} substitutions, so the placeholders
            ' in the default or configured prompt get filled as well.
            If wmPrompt.Length < 2 Then wmPrompt = "Professionally translate the following HTML text from {sl} to {tl}: {ss}"
            wxPost = wReplace(wxPost, "{prompt}", wmPrompt, 0, 0, 1)
        End If
        If wxPost.IndexOf("{sl}", 0, StringComparison.OrdinalIgnoreCase) > -1 Or wxPost.IndexOf("{tl}", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            makeLanguageCode(wxPost, "{sl}", flObject(fileChannel).bSourceLang)
            makeLanguageCode(wxPost, "{tl}", flObject(fileChannel).bTargetLang)
        End If

        ' Figure out the ID of the TU to be tagged later AND, for HTML, replace special codes.
        triPostTag = thisEntryXlfIdx.IndexOf(w34) + 1
        ' When the string contains no w34, the single quote is tried. Example: "<trans-unit
        ' id='u17' ..." gives triPostTag = 15, and the 12 characters after it truncate to "u17".
        If triPostTag = 0 Then triPostTag = thisEntryXlfIdx.IndexOf("'") + 1
        If triPostTag > 0 Then
            wnNode = wMid(thisEntryXlfIdx, triPostTag + 1, 12)
            truncateStr(wnNode, w34, 0, 0)
            truncateStr(wnNode, "'", 0, 0)
        End If

        ' Wrapping and tagging happen only when the source text goes into the URL or the post.
        If (wcUrl.IndexOf("{ss}") > 1) _
            Or (wxPost.IndexOf("{ss}") > -1) Then

            ' A placeholder starting with "<" means markup mode, where the source is wrapped in
            ' tags carrying the segment id. Example: id "u17" gives "<html id='u17'><body
            ' id='u17'>text</body></html>". Otherwise the marker "(Z0u17Y)" is appended.
            If mtProperties(mtChannel).mtTagPlaceHolder.IndexOf("<") + 1 = 1 Then

                wSoon = " id='" & wnNode & "'>"
                Dim wbxml As Integer = -1
                ' wbxml stays -1 unless catTagSetup is 3 with a placeholder longer than three
                ' characters. In that case it is 0 for "<img"/"<wbr" placeholders and 1 otherwise.
                ' Only setup 0 or wbxml 0 gets the HTML wrapper; everything else gets the XML one.
                If catTagSetup = 3 And mtProperties(mtChannel).mtTagPlaceHolder.Length > 3 Then
                    If ("<img,<wbr,").IndexOf(mtProperties(mtChannel).mtTagPlaceHolder.Substring(0, 4), 0) > -1 Then
                        wbxml = 0
                    Else
                        wbxml = 1
                    End If
                End If

                ' The characters in w160 and w34 become &nbsp; and &quot; before wrapping.
                ListReplace(srcPreppedForMT, w160 & ":&nbsp;," & w34 & ":&quot;", 0)

                If ((catTagSetup = 0) Or (wbxml = 0)) Then
                    srcPreppedForMT = _
                        "<html" & wSoon & "<body" & wSoon & srcPreppedForMT & "</body></html>"
                Else
                    srcPreppedForMT = _
                        "<?xml version='1.0'?><body" & wSoon & srcPreppedForMT & "</body>"
                End If
            Else
                srcPreppedForMT = srcPreppedForMT & "(Z0" & wnNode & "Y)"
            End If

            ' The URL receives the URL-encoded text before jsonEncode runs, so only the post and
            ' header get the JSON-escaped form.
            If wcUrl.IndexOf("{ss}") > -1 Then _
                wcUrl = wcUrl.Replace("{ss}", WebUtility.UrlEncode(srcPreppedForMT))

        End If
        jsonEncode(srcPreppedForMT)

        ' The target is escaped only when it has more than one character.
        If trgPreppedForMT.Length > 1 Then jsonEncode(trgPreppedForMT)

        ' prepare head by taking the session header if one is available.

        Dim wHead As String = ""
        ' A stored session header is preferred only when this channel has no HttpClient.
        ' Otherwise, or when no session exists, the configured header is used if it is longer than
        ' four characters.
        If flObject(mtChannel).bHttpClient Is Nothing And mtProperties(mtChannel).mtSession.Length > 4 Then wHead = mtProperties(mtChannel).mtSession
        If wHead.Length < 5 And mtProperties(mtChannel).mtHeader.Length > 4 Then wHead = mtProperties(mtChannel).mtHeader

        ' Replace the MT source text in the webService post
        ListReplace(wxPost, w13 & ":," & w11 & ":," & w10 & ":," & w09 & ":," & w08 & ":,  : ,\r:\n,\n\n:\n,\n:", 0)
        ReplaceIfFound(wHead, "{ss}", srcPreppedForMT, 0)

        ' Calculate a max_token value for OpenAI to half the character length of the source text plus 120
        '  This helps avoid large hallucinations as well as long shile queries
        Dim ws0 As Integer
        ' The value is rewritten only when "-1" appears in the 8 characters starting at the
        ' token's closing s, as in "max_tokens": -1. The new value is half the escaped source
        ' length plus 120. Example: 300 characters give 270, and 301 gives 150.5, which rounds to
        ' 150, so also 270.
        triPostTag = wxPost.LastIndexOf("""max_tokens""") + 1
        If triPostTag > 0 AndAlso wMid(wxPost, triPostTag + 10, 8).IndexOf("-1") + 1 = 0 Then triPostTag = 0
        If triPostTag > 2 Then
            ws0 = srcPreppedForMT.Length * 0.5
            ' The value ends at the next "," or "}", whichever comes first, and that delimiter is
            ' kept. Example: {"max_tokens": -1, "x":1} becomes {"max_tokens": 270, "x":1}.
            prChannel = wxPost.IndexOf(",", triPostTag - 1) + 1
            drPromptName = ","
            If prChannel = 0 Or (wxPost.IndexOf("}", triPostTag - 1) + 1) < prChannel Then
                prChannel = wxPost.IndexOf("}", triPostTag - 1) + 1
                drPromptName = "}"
            End If
            If prChannel > triPostTag Then wxPost = wMid(wxPost, 1, triPostTag - 1) &
                """max_tokens"": " & ws0 + 120 & drPromptName & wMid(wxPost, prChannel + 1, -1)
        End If

        ReplaceIfFound(wxPost, "{apiKey}", mtProperties(mtChannel).mtApiKey, 1)
        ReplaceIfFound(wHead, "{apiKey}", mtProperties(mtChannel).mtApiKey, 1)
        ' {ss} is filled after the max_tokens step, so the token count uses the escaped text
        ' length.
        If wxPost.IndexOf("{ss}") > -1 Then wxPost = wxPost.Replace("{ss}", srcPreppedForMT)

        ' Make sure the target text is wrapped in <html></html>
        If trgPreppedForMT.IndexOf("<html>") = -1 Then trgPreppedForMT = "<html><body>" & _
            escapeXML_HTML(trgPreppedForMT) & "</body></html>"
        ' The target is wrapped in html/body and escaped only when it lacks "<html>", and then
        ' fills {ts}.
        If wxPost.IndexOf("{ts}") > -1 Then wxPost = wxPost.Replace("{ts}", trgPreppedForMT)

        ' Collapses a backslash followed by two quote characters into a single escaped quote.
        If wxPost.IndexOf("\""""") > -1 Then wxPost = wxPost.Replace("\""""", "\""")

        ' Alter the header in the web transaction
        ' ================================================================= SEND HTTP 

        mtProperties(22).mtUrl = wcUrl
        ' Slot 22 keeps a copy of the last request; the header is copied before headRep is
        ' applied.
        mtProperties(22).mtPost = wxPost
        mtProperties(22).mtHeader = wHead

        ' The header copy used for sending has the headRep replacements applied.
        If wHead.Length > 2 Then ListReplace(wHead, headRep, 0) ' remove carriage returns used to separate commands

        flObject(mtChannel).bPreviousHeader = wHead
        requestHTTP(wcUrl, wHead, wxPost, True)

        ' Status 3, which is set elsewhere, becomes 4 in manual mode and 2 in auto mode. Every
        ' other status becomes 2. MTtimer records the send time in Unix seconds.
        If MTstatus(mtChannel) = 3 Then
            If autoMode = 0 Then
                MTstatus(mtChannel) = 4
            Else
                MTstatus(mtChannel) = 2
            End If
        Else
            MTstatus(mtChannel) = 2
        End If
        MTtimer(mtChannel) = DateTimeOffset.Now.ToUnixTimeSeconds

        mtChannel = prCh
    End Sub

    ''' <summary>
    ''' Selects the first non-empty item that is a case-insensitive prefix of theKey. Because items
    ''' are checked in order, the items "fr" then "fr-CA" with key "fr-CA" select "fr". With no
    ''' match the first item is selected, and an empty combo is left unchanged.
    ''' </summary>
    Public Sub selectInCombo(ByVal theCombo As ComboBox, ByVal theKey As String)

        Dim web As Integer
        Dim wea As Integer = 0

        For web = 0 To theCombo.Items.Count - 1
            If theKey.IndexOf(theCombo.Items(web).ToString, 0, StringComparison.OrdinalIgnoreCase) = 0 And theCombo.Items(web).ToString.Length > 0 Then
                theCombo.SelectedIndex = web
                wea = 1
                Exit For
            End If
        Next web

        If theCombo.Items.Count > 0 And wea = 0 Then
            theCombo.SelectedIndex = 0
        End If

    End Sub
    Public Function grabXMLheader() As String

        grabXMLheader = ""
        Dim wl As Long = 0
        readBinaryText(wl, True)

        ' Trims the shared dataBlock to end at the last entry end tag. Callers see this change
        ' even though the function only returns a string.
        Dim wbi As Integer = posRevEndTag(dataBlock, 0)
        If wbi > 0 Then dataBlock = wMid(dataBlock, 1, wbi + endEntryTag.Length - 1)
        grabXMLheader = dataBlock

        wbi = dataBlock.IndexOf("<body ", 0, StringComparison.OrdinalIgnoreCase) + 1
        Dim wbiHTML As Integer = dataBlock.IndexOf("<body>", 0, StringComparison.OrdinalIgnoreCase) + 1
        ' And binds tighter than Or, so the earlier of "<body " and "<body>" wins, or "<body>"
        ' alone when "<body " is absent. The header is the text before that point, provided it
        ' lies past position 10.
        If wbiHTML > 0 And wbiHTML < wbi Or wbi = 0 Then wbi = wbiHTML
        If wbi > 10 Then
            grabXMLheader = wMid(dataBlock, 1, wbi - 1)
            Exit Function
        End If

        Dim wbsEndTag As String = "</header>"
        ' Without a body, the header runs through "</header>", "</martifHeader>" or
        ' "</tbxHeader>", with the later checks taking priority. If none is found past position
        ' 10, the whole trimmed dataBlock is returned.
        If dataBlock.IndexOf("<martifHeader>") > -1 Then wbsEndTag = "</martifHeader>"
        If dataBlock.IndexOf("</tbxHeader>") > -1 Then wbsEndTag = "</tbxHeader>"
        wbi = grabXMLheader.IndexOf(wbsEndTag) + 1
        If wbi > 10 Then _
            grabXMLheader = wMid(dataBlock, 1, wbi + wbsEndTag.Length - 1)

    End Function

    Public Sub updateXMLheader()

        ' File type 5 rewrites the named file. Types 6 and 7 write nothing. Other types write
        ' dataBlock to the filter file only when the file has a status and a filter is applied.
        If fnPtr(fileChannel, 3) = 5 Then
            If fileName(fileChannel, 0).Length > 0 Then reWriteBinaryFile()
        ElseIf fnPtr(fileChannel, 3) <> 6 And fnPtr(fileChannel, 3) <> 7 And flObject(fileChannel).bStatus > 0 AndAlso FilterIsApplied(fileChannel) > 0 Then
            writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
        End If

    End Sub

    '*** make valid file name
    Public Function makeValidFileName(fileName As String) As String
        ' After shortening to 70 characters, "..." becomes "___" and each listed character becomes
        ' "_". Example: "a b:c?.txt" becomes "a_b_c_.txt". An empty result becomes "xx".
        Dim illegalChars As String
        illegalChars = "#%&{}\<>*?/$!'" & ChrW(34) & ":@+`|= "
        fileName = shortPathFile(fileName, 70)

        ReplaceIfFound(fileName, "...", "___", 0)
        Dim i As Integer
        For i = 1 To illegalChars.Length
            If fileName.IndexOf(wMid(illegalChars, i, 1)) > -1 Then _
                            fileName = wReplace(fileName, wMid(illegalChars, i, 1), "_", 0, 0, 0)
        Next
        If fileName.Length < 1 Then fileName = "xx"
        Return fileName
    End Function

End Module
