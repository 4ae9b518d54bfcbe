' Machine translation for the current channel. getMTparameters parses the bracketed engine
' definition in mtProperties(mtChannel).mtDef into URL, post, header, key, timeout, tag
' placeholder and a maximum request length. grabChunkOfDocumentToMT then cuts originalDocToMT into
' sourceChunkToMT pieces under that length. sendMachineTranslate fills the placeholders in the
' URL, post and header templates with the escaped source and target and hands them to requestHTTP.
' It loads the parameters itself when the URL is empty. The module also selects combo box items
' and extracts or rewrites the XML header of the open file through the shared dataBlock.
Imports System.Net

Partial Public Module MachineTranslation

    '*** read MT parameters
    Public Sub getMTparameters()
        Dim i As Integer

        Try
            Dim x As Integer
            Dim s, t As String
            s = "" : t = ""
            ' A non-empty URL means the definition was already parsed, so only the tag markers are
            ' refreshed. A URL of one space also counts as loaded.
            If mtProperties(mtChannel).mtUrl.Length > 0 Then
                makeTagPlaceHolders()
                Exit Sub
            End If ' already loaded
            ' Both file languages need at least two characters before anything is reset, so with
            ' no language pair an earlier configuration stays in place.
            If flObject(fileChannel).bSourceLang.Length < 2 Or
               flObject(fileChannel).bTargetLang.Length < 2 Then Exit Sub
            mtProperties(mtChannel).mtUrl = ""
            mtProperties(mtChannel).mtJson = ""
            mtProperties(mtChannel).mtPost = ""
            mtProperties(mtChannel).mtHeader = ""
            mtProperties(mtChannel).mtApiKey = ""
            mtProperties(mtChannel).mtTimeOut = ""
            mtProperties(mtChannel).mtTagPlaceHolder = ""
            mtProperties(mtChannel).mtMaxLength = 600
            s = mtProperties(mtChannel).mtDef
            ' i is the 1-based position of "[key=" and x is the 1-based position of the next "]".
            ' The value between them replaces every {apiKey} in the definition before it is split,
            ' but only if it is longer than two characters.
            i = s.IndexOf("[key=") + 1
            If i > 0 Then x = s.IndexOf("]", i - 1) + 1
            If x > i Then t = wMid(s, i + 5, x - i - 5).Trim()
            If t.Length > 2 Then s = wReplace(s, "{apiKey}", t, 0, 0, 0)
            i = s.IndexOf("[") + 1
            ' Text before the first "[" is dropped. When the definition already starts with "[", i
            ' is 1 and nothing is cut.
            If i > 1 Then s = wMid(s, i, -1)
            ' Spaces after each "]" are collapsed first, so the entries produced by the split
            ' start directly with "[".
            ListReplace(s, "]   :],]  :],] :],", 0)
            ' For example, "[id=A][url=U][timeout=20s]" splits into "[id=A", "[url=U",
            ' "[timeout=20s" and a final empty entry. The empty entry has no "=" and is skipped.
            zh = s.Split("]"c)
            ' loop to split parameters an load them
            For i = 0 To zh.Length - 1
                If zh(i) Is Nothing Then zh(i) = ""
                ' "&#91;" and "&#93;" become brackets only after the split, so a value can contain
                ' brackets without ending its entry.
                ListReplace(zh(i), "&#91;:[,&#93;:]", 0)
                zh(i) = zh(i).Trim()
                x = zh(i).IndexOf("=") + 1
                If x > 0 Then
                    ' The key is taken in lower case up to and including the first "=", so "[URL="
                    ' matches "[url=". The value is everything after that "=", so it may itself
                    ' contain "=".
                    s = wMid(zh(i), 1, x).ToLower()
                    Select Case s
                        Case "[id="
                            mtProperties(mtChannel).mtName = wMid(zh(i), x + 1, -1)
                            mtProperties(mtChannel).mtVisibleName = ""
                            If catMinimalSetup Then
                                If mtProperties(mtChannel).mtName.IndexOf(freeMTname) > -1 And freeMTname.Length > 2 Then _
                                    mtProperties(mtChannel).mtVisibleName = freeMTid & ":" & freeMTname
                            End If
                            If mtProperties(mtChannel).mtVisibleName.Length < 2 Then _
                                mtProperties(mtChannel).mtVisibleName = mtProperties(mtChannel).mtName
                            ' Both names pass through truncateStr at ":" after the visible name
                            ' has been built from the full id.
                            truncateStr(mtProperties(mtChannel).mtName, ":", 0, 0)
                            truncateStr(mtProperties(mtChannel).mtVisibleName, ":", 0, 0)
                        Case "[url="
                            mtProperties(mtChannel).mtUrl = wMid(zh(i), x + 1, -1)
                        Case "[json="
                            mtProperties(mtChannel).mtJson = wMid(zh(i), x + 1, -1)
                            ' For definitions that mention this host, a JSON path starting with
                            ' "content" is replaced by the path "message,content".
                            If mtProperties(mtChannel).mtDef.IndexOf("openai.com", StringComparison.OrdinalIgnoreCase) > -1 Then
                                If mtProperties(mtChannel).mtJson.IndexOf("content") + 1 = 1 Then _
                                    mtProperties(mtChannel).mtJson = "message,content"
                            End If
                        Case "[post="
                            mtProperties(mtChannel).mtPost = wMid(zh(i), x + 1, -1)
                            ' For SOAP definitions, a post with neither an XML declaration nor a
                            ' closing soapenv:Body is replaced by a full envelope. The envelope's
                            ' body is just the {ss} source placeholder.
                            If mtProperties(mtChannel).mtDef.IndexOf("[protocol=SOAP]") > -1 And mtProperties(mtChannel).mtPost.IndexOf("<?xml") = -1 And mtProperties(mtChannel).mtPost.IndexOf("</soapenv:Body>", StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                                mtProperties(mtChannel).mtPost = "<?xml version=""1.0"" encoding=""utf-8""?><soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""><soapenv:Header/><soapenv:Body>{ss}</soapenv:Body></soapenv:Envelope>"
                            End If
                        Case "[header="
                            mtProperties(mtChannel).mtHeader = wMid(zh(i), x + 1, -1)
                        Case "[timeout="
                            mtProperties(mtChannel).mtTimeOut = wMid(zh(i), x + 1, -1)
                        Case "[key="
                            mtProperties(mtChannel).mtApiKey = wMid(zh(i), x + 1, -1)
                            ' A key shorter than five characters is filled from a built-in key,
                            ' chosen by the host named in the definition, in debug, free-key or
                            ' minimal-setup mode. The checks run in order, so when several hosts
                            ' appear the last matching one wins.
                            If (isDebugger Or trgPreppedForMT = "freeKey" Or catMinimalSetup) And mtProperties(mtChannel).mtApiKey.Length < 5 Then
                                If mtProperties(mtChannel).mtDef.IndexOf(freeMTname, StringComparison.OrdinalIgnoreCase) > -1 And freeMTname.Length > 1 Then _
                                    mtProperties(mtChannel).mtApiKey = microsoftKey
                                If mtProperties(mtChannel).mtDef.IndexOf("openai.com", StringComparison.OrdinalIgnoreCase) > -1 And openAIkey.Length > 1 Then _
                                    mtProperties(mtChannel).mtApiKey = openAIkey
                                If mtProperties(mtChannel).mtDef.IndexOf("anthropic.com", StringComparison.OrdinalIgnoreCase) > -1 And anthropicKey.Length > 1 Then _
                                    mtProperties(mtChannel).mtApiKey = anthropicKey
                                If mtProperties(mtChannel).mtDef.IndexOf("deepseek", StringComparison.OrdinalIgnoreCase) > -1 And deepseekKey.Length > 1 Then _
                                    mtProperties(mtChannel).mtApiKey = deepseekKey
                                If mtProperties(mtChannel).mtDef.IndexOf("api.x.ai", StringComparison.OrdinalIgnoreCase) > -1 And grokKey.Length > 1 Then _
                                    mtProperties(mtChannel).mtApiKey = grokKey
                            End If
                        Case "[tags="
                            mtProperties(mtChannel).mtTagPlaceHolder = wMid(zh(i), x + 1, -1)
                        Case "[prompt="
                            mtProperties(mtChannel).mtPrompt = wMid(zh(i), x + 1, -1)
                    End Select
                End If
            Next
            makeTagPlaceHolders()
            ' The default timeout is "10s". intTimeOut keeps the numeric value that wVal reads
            ' from the text.
            If mtProperties(mtChannel).mtTimeOut.Length < 2 Then _
                        mtProperties(mtChannel).mtTimeOut = "10s"
            mtProperties(mtChannel).intTimeOut = CInt(wVal(mtProperties(mtChannel).mtTimeOut, False))
            ' detect languages-specific max length
            If (mtProperties(mtChannel).mtPost & mtProperties(mtChannel).mtHeader).IndexOf("{ss}", StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                mtProperties(mtChannel).mtMaxLength = 600
                If ",fr,de,pt,es,nl,da,no,ro,tu,se,fi,lt,lv,ee,".IndexOf("," & flObject(fileChannel).b2SrcLng, StringComparison.OrdinalIgnoreCase) > -1 Then _
                    mtProperties(mtChannel).mtMaxLength = 1200
                If ",en,ga,eu,it,id,cy".IndexOf("," & flObject(fileChannel).b2SrcLng, StringComparison.OrdinalIgnoreCase) > -1 Then _
                    mtProperties(mtChannel).mtMaxLength = 1800
            Else
                mtProperties(mtChannel).mtMaxLength = 4800
            End If
            If mtProperties(mtChannel).mtMaxLength < 600 Then _
                mtProperties(mtChannel).mtMaxLength = 600
            If mtProperties(mtChannel).mtUrl.IndexOf("yandex", StringComparison.OrdinalIgnoreCase) > -1 Then
                If mtProperties(mtChannel).mtUrl.IndexOf("&format") = -1 Then _
                    mtProperties(mtChannel).mtUrl = wReplace(mtProperties(mtChannel).mtUrl, "&key=", "&format=html&key=", 0, 0, 0)
            End If
            If mtProperties(mtChannel).mtUrl.IndexOf("worldlingo", StringComparison.OrdinalIgnoreCase) > -1 Then _
                ListReplace(mtProperties(mtChannel).mtUrl,
                            "lingo.com/api" & ":" & "lingo.com/YOUR_ACCOUNT_ID/api," &
                            "&wl_password=" & ":" & "&de=contact@translator.example&wl_password=YOUR_PASSWORD", 0)
            ' An empty URL is stored as one space. sendMachineTranslate treats a URL of length 1
            ' as nothing to send and returns early.
            If mtProperties(mtChannel).mtUrl.Length < 1 Then _
                mtProperties(mtChannel).mtUrl = " "
            ' In minimal setup, the internal name of the built-in free engine becomes freeMTid,
            ' overriding the id parsed above.
            If mtProperties(mtChannel).mtDef.IndexOf(freeMTname, StringComparison.OrdinalIgnoreCase) > -1 And catMinimalSetup And freeMTname.Length > 0 Then
                mtProperties(mtChannel).mtName = freeMTid
            End If

        Catch ex As Exception
            debugSub(ex)
        End Try

    End Sub

    '*** prepare the placesholder tags to find more easily and repose them
    Public Sub makeTagPlaceHolders()

        ' With no placeholder configured, definitions mentioning html or xml get an image tag, so
        ' tags survive markup-aware engines. All others get a plain text marker.
        If mtProperties(mtChannel).mtTagPlaceHolder.Length < 2 Then
            If mtProperties(mtChannel).mtDef.IndexOf("html", StringComparison.OrdinalIgnoreCase) > -1 Or _
               mtProperties(mtChannel).mtDef.IndexOf("xml", StringComparison.OrdinalIgnoreCase) > -1 Then
                mtProperties(mtChannel).mtTagPlaceHolder = "<img src='#'>"
            Else
                mtProperties(mtChannel).mtTagPlaceHolder = "(Q#Q)"
            End If
        End If
        ' The first two characters and the last character serve as start and end markers. For
        ' example, "(Q#Q)" gives "(Q" and ")", and "<img src='#'>" gives "<i" and ">".
        aiStartTag(mtChannel) = wMid(mtProperties(mtChannel).mtTagPlaceHolder, 1, 2)
        aiEndTag(mtChannel) = wMid(mtProperties(mtChannel).mtTagPlaceHolder, mtProperties(mtChannel).mtTagPlaceHolder.Length, 1)

    End Sub

    '*** cut the doc in chunks < MT allowed request size
    Public Sub grabChunkOfDocumentToMT() ' originalDocToMT >> sourceChunkToMT
        Dim doEncode As Boolean
        Dim i, j, tagLen As Integer

        Dim t, tt As Integer
        doEncode = False
        ' A URL carrying {ss} holds the text URL-encoded, so chunk sizes are measured after
        ' encoding, which can only grow the text.
        If mtProperties(mtChannel).mtUrl.IndexOf("{ss}") > -1 Then doEncode = True
        If mtProperties(mtChannel).mtMaxLength = 0 Then Exit Sub

        j = mtProperties(mtChannel).mtMaxLength
        If j > originalDocToMT.Length Then j = originalDocToMT.Length

        ' Each pass moves j back to the later of the last "<hr>" or "<wbr>" before the previous
        ' cut. This shrinks the chunk until it fits mtMaxLength.
        For tt = 0 To 511
            If j < 1 Then Exit For
            t = j
            ' LastIndexOf searches backwards from index t-1. Adding 1 turns the result into a
            ' 1-based start position, so 0 means the tag was not found.
            j = originalDocToMT.LastIndexOf("<hr>", t - 1, StringComparison.OrdinalIgnoreCase) + 1
            t = originalDocToMT.LastIndexOf("<wbr>", t - 1, StringComparison.OrdinalIgnoreCase) + 1
            If t > j Or j = 0 Then
                j = t
                tagLen = "<wbr>".Length
            Else
                tagLen = "<hr>".Length
            End If
            ' A boundary in the first nine characters, or none at all, means no usable cut point
            ' remains. The whole remaining document becomes the chunk.
            If j < 10 Then
                sourceChunkToMT = originalDocToMT
                originalDocToMT = w09
                Exit For
            End If
            ' The chunk ends after the boundary tag. For example, with mtMaxLength 600 and "<wbr>"
            ' starting at index 549, j is 550, the chunk is 554 characters long and is accepted
            ' because 554 < 600.
            sourceChunkToMT = wMid(originalDocToMT, 1, j + tagLen - 1)
            If doEncode Then
                i = WebUtility.UrlEncode(sourceChunkToMT).Length
            Else
                i = sourceChunkToMT.Length
            End If
            If i < mtProperties(mtChannel).mtMaxLength Then
                Exit For
            End If
        Next

        ' The characters just taken are removed from the front, so the next call continues where
        ' this chunk ended.
        originalDocToMT = wMid(originalDocToMT, sourceChunkToMT.Length + 1, -1)
        If originalDocToMT.Length < 2 Then originalDocToMT = w09
        If sourceChunkToMT.Length < 2 Then sourceChunkToMT = w09
        If tt > 5000 Then WfMessageBox("problem in grabChunkOfDocumentToMT()", 0, "+Tools")
    End Sub

    Public Sub jsonEncode(ByRef theText As String) ' appplicable also for XML payload
        Dim j As Integer
        j = 0
        ' A backslash that is already escaping w34 or another backslash is marked with w05 and
        ' then removed. This way the escaping step at the end does not double existing escapes.
        Do
            j = theText.IndexOf("\", j) + 1
            If j = 0 Then Exit Do
            ' proceed just 2 char protect from changes
            If (w34 + "\").IndexOf(wMid(theText, j + 1, 1)) + 1 = 0 Then
            Else
                writeToString(theText, j, 1, w05)
            End If
        Loop
        If theText.IndexOf(w05) > -1 Then theText = wReplace(theText, w05, "", 0, 0, 0)
        ' Each comma-separated pair is "from:to". Control characters become spaces or vanish,
        ' double spaces shrink, and literal "\r\n" and "\n" sequences are reduced.
        ListReplace(theText, w13 & ": ," & w11 & ": ," & w10 & ": ," & w09 & ":," & w08 & ":,  : ," &
                    "\r\n\r\n:\n,\n\n:\n,\n:", 0)
        ' Each backslash, and each w34, gets a backslash in front unless one is already there.
        replaceIfNotPrecedeWith(theText, "\", "\")
        replaceIfNotPrecedeWith(theText, w34, "\")
    End Sub

    Public Sub replaceIfNotPrecedeWith(ByRef theText As String, char1 As String, char2 As String)
        ' double substitute to avoid repetitions
        Dim j As Integer
        j = theText.IndexOf(char1) + 1
        ' j is the 1-based position of char1. Each match not preceded by char2 is overwritten with
        ' the w06 marker. The marker is expanded to char2 & char1 only after the scan, so inserted
        ' characters are never scanned again.
        Do Until j = 0
            If wMid(theText, j - 1, 1) <> char2 Then
                writeToString(theText, j, 1, w06)
            End If
            j = theText.IndexOf(char1, j) + 1
        Loop
        If theText.IndexOf(w06) > -1 Then theText = wReplace(theText, w06, char2 & char1, 0, 0, 0)
    End Sub

    '*** prepare the MT request and send it
    Public Sub sendMachineTranslate()
        Dim s As String
        Dim j, h, k As Integer
        Dim i As Integer
        Dim msg, newline, theUrl, thePost, theHeader As String
        s = ""
        ' i saves mtChannel so it can be restored after requestHTTP.
        i = mtChannel

        msg = "" : newline = "" : theUrl = "" : thePost = "" : theHeader = ""
        ' Text that is not translatable is not sent. When MTstatus is 1 outside auto mode, a
        ' generic unit is stored in mtTUs and the status becomes 3. Otherwise the status is reset
        ' to 0.
        If Not isMTable(srcPreppedForMT) Then
            If MTstatus(mtChannel) = 1 And autoMode = 0 Then
                mtTUs(mtChannel) = "MT " & mtProperties(mtChannel).mtName & " " & srcPreppedForMT & w03 & catTool.makeGenericTU(srcPreppedForMT, "X")
                MTstatus(mtChannel) = 3
            Else : MTstatus(mtChannel) = 0
            End If
            Exit Sub
        End If

        If mtProperties(mtChannel).mtUrl.Length = 1 Then Exit Sub ' non-clickble tool only
        If mtProperties(mtChannel).mtUrl.Length < 1 Then getMTparameters()
        If mtProperties(mtChannel).mtUrl.Length = 1 Then Exit Sub ' not properly loaded

        ' get components
        theUrl = mtProperties(mtChannel).mtUrl
        If theUrl.IndexOf("{sl}", StringComparison.OrdinalIgnoreCase) > -1 Or
           theUrl.IndexOf("{tl}", StringComparison.OrdinalIgnoreCase) > -1 Then
            makeLanguageCode(theUrl, "{sl}", flObject(fileChannel).bSourceLang)
            makeLanguageCode(theUrl, "{tl}", flObject(fileChannel).bTargetLang)
        End If
        thePost = mtProperties(mtChannel).mtPost
        If thePost.IndexOf("{prompt}", StringComparison.OrdinalIgnoreCase) > -1 Then
            msg = mtProperties(mtChannel).mtPrompt
            If msg.Length < 2 Then _
                msg = "Professionally translate the following HTML text" &
                      " from {sl} to {tl}: {ss}"
            ' A post using {prompt} gets the configured prompt, or a default one. The {sl}, {tl}
            ' and {ss} placeholders inside the prompt are filled by the replacements that follow.
            thePost = wReplace(thePost, "{prompt}", msg, 0, 0, 1)
        End If
        If thePost.IndexOf("{sl}", StringComparison.OrdinalIgnoreCase) > -1 Or
           thePost.IndexOf("{tl}", StringComparison.OrdinalIgnoreCase) > -1 Then
            makeLanguageCode(thePost, "{sl}", flObject(fileChannel).bSourceLang)
            makeLanguageCode(thePost, "{tl}", flObject(fileChannel).bTargetLang)
        End If

        ' The id is the text after the first double quote, or else after the first apostrophe, in
        ' thisEntryXlfIdx. It is limited to 12 characters and cut at the closing quote.
        j = thisEntryXlfIdx.IndexOf(w34) + 1
        If j = 0 Then j = thisEntryXlfIdx.IndexOf("'") + 1
        If j > 0 Then
            newline = wMid(thisEntryXlfIdx, j + 1, 12)
            truncateStr(newline, w34, 0, 0)
            truncateStr(newline, "'", 0, 0)
        End If

        If theUrl.IndexOf("{ss}") > 1 Or thePost.IndexOf("{ss}") > -1 Then
            ' Markup placeholders cause the source to be wrapped in an HTML or XML document whose
            ' id attribute carries the entry id. Otherwise a "(Z0id Y)" marker with the id is
            ' appended to the text.
            If mtProperties(mtChannel).mtTagPlaceHolder.IndexOf("<") + 1 = 1 Then
                s = " id='" & newline & "'>"
                j = -1
                If catTagSetup = 3 Then
                    If "<img,<wbr,".IndexOf(wMid(mtProperties(mtChannel).mtTagPlaceHolder, 1, 4)) > -1 Then
                        j = 0
                    Else
                        j = 1
                    End If
                End If
                ListReplace(srcPreppedForMT, w160 & ":&nbsp;," & w34 & ":&quot;", 0)
                ' HTML is used when catTagSetup is 0, or when it is 3 and the placeholder starts
                ' with "<img" or "<wbr". Every other case uses the XML body.
                If catTagSetup = 0 Or j = 0 Then
                    srcPreppedForMT = "<html" & s & "<body" & s & srcPreppedForMT & "</body></html>"
                Else
                    srcPreppedForMT = "<?xml version='1.0'?><body" & s & srcPreppedForMT & "</body>"
                End If
            Else
                srcPreppedForMT = srcPreppedForMT & "(Z" & "0" & newline & "Y)"
            End If
            ' The URL receives the wrapped source URL-encoded, before jsonEncode escapes it for
            ' the body.
            If theUrl.IndexOf("{ss}") > -1 Then theUrl = wReplace(theUrl, "{ss}", WebUtility.UrlEncode(srcPreppedForMT), 0, 0, 0)
        End If
        jsonEncode(srcPreppedForMT)
        If trgPreppedForMT.Length > 1 Then _
           jsonEncode(trgPreppedForMT)

        ' A stored session header is used only when this channel has no HTTP client. The
        ' configured header is the fallback when the session header has fewer than five
        ' characters.
        If flObject(mtChannel).bHttpClient Is Nothing And mtProperties(mtChannel).mtSession.Length > 4 Then
            theHeader = mtProperties(mtChannel).mtSession
        End If

        If theHeader.Length < 5 And mtProperties(mtChannel).mtHeader.Length > 4 Then
            theHeader = mtProperties(mtChannel).mtHeader
        End If
        ListReplace(thePost, w13 & ":," & w11 & ":," & w10 & ":," & w09 & ":," & w08 & ":,  : ,\r:\n,\n\n:\n,\n:", 0)
        ReplaceIfFound(theHeader, "{ss}", srcPreppedForMT, 0)

        ' j is the 1-based position of the opening quote of "max_tokens". The limit is rewritten
        ' only when the eight characters from j+10 contain "-1".
        j = thePost.LastIndexOf("""max_tokens""") + 1
        If j > 0 Then
            If wMid(thePost, j + 10, 8).IndexOf("-1") + 1 = 0 Then j = 0
        End If
        If j > 2 Then
            ' The new limit is half the prepared source length plus 120. For example, a
            ' 400-character source gives "max_tokens": 320. The comma or closing brace that
            ' followed the old value is kept as the delimiter.
            h = CInt(srcPreppedForMT.Length * 0.5)
            k = thePost.IndexOf(",", j - 1) + 1
            s = ","
            If k = 0 Or thePost.IndexOf("}", j - 1) + 1 < k Then
                k = thePost.IndexOf("}", j - 1) + 1
                s = "}"
            End If
            If k > j Then
                thePost = wMid(thePost, 1, j - 1) & """max_tokens"": " & (h + 120) & s & wMid(thePost, k + 1, -1)
            End If
        End If

        ReplaceIfFound(thePost, "{apiKey}", mtProperties(mtChannel).mtApiKey, 1)
        ReplaceIfFound(theHeader, "{apiKey}", mtProperties(mtChannel).mtApiKey, 1)

        If thePost.IndexOf("{ss}") > -1 Then thePost = wReplace(thePost, "{ss}", srcPreppedForMT, 0, 0, 0)
        ' A target without "<html>" is escaped and wrapped, so {ts} always receives an HTML
        ' document.
        If trgPreppedForMT.IndexOf("<html>") = -1 Then _
           trgPreppedForMT = "<html><body>" & escapeXML_HTML(trgPreppedForMT) & "</body></html>"
        If thePost.IndexOf("{ts}") > -1 Then thePost = wReplace(thePost, "{ts}", trgPreppedForMT, 0, 0, 0)
        If thePost.IndexOf("\""""") > -1 Then thePost = wReplace(thePost, "\""""", "\""", 0, 0, 0)

        ' Entry 22 keeps a copy of the request, with the header as it was before the headRep
        ' replacements.
        mtProperties(22).mtUrl = theUrl
        mtProperties(22).mtPost = thePost
        mtProperties(22).mtHeader = theHeader
        If theHeader.Length > 2 Then ListReplace(theHeader, headRep, 0)

        flObject(mtChannel).bPreviousHeader = theHeader
        requestHTTP(theUrl, theHeader, thePost, True)

        ' A request sent after status 3 moves to 4 outside auto mode. Every other case ends in
        ' status 2, and MTtimer records the send time in Unix seconds.
        If MTstatus(mtChannel) = 3 Then
            If autoMode = 0 Then
                MTstatus(mtChannel) = 4
            Else
                MTstatus(mtChannel) = 2
            End If
        Else : MTstatus(mtChannel) = 2
        End If
        MTtimer(mtChannel) = DateTimeOffset.Now.ToUnixTimeSeconds()
        mtChannel = i ' restore channel
    End Sub

    '*** Select an item in a combo based on its contents
    Public Sub selectInCombo(theCombo As ComboBox, theKey As String)
        Dim i, j As Integer
        j = 0
        For i = 0 To theCombo.Items.Count - 1
            ' An item matches when the key starts with its text, compared case-insensitively. The
            ' first match in list order wins. For example, with items "Ab" and "Abc" and the key
            ' "Abc x", "Ab" is selected. With no match, the first item is selected.
            If theKey.IndexOf(theCombo.Items.Item(i).ToString, StringComparison.OrdinalIgnoreCase) + 1 = 1 And
               theCombo.Items.Item(i).ToString.Length > 0 Then
                theCombo.SelectedIndex = i
                j = 1 : Exit For
            End If
        Next
        If theCombo.Items.Count > 0 And j = 0 Then theCombo.SelectedIndex = 0
    End Sub

    '*** preparsing expect tags in the first line
    Public Function grabXMLheader() As String
        Dim x, y As Integer
        Dim t As String
        Dim s As String
        s = "" : t = ""

        Dim pfp As Long
        pfp = 0
        ' dataBlock is read from the start of the file and cut after the last entry end tag that
        ' posRevEndTag finds.
        readBinaryText(pfp, True)

        x = posRevEndTag(dataBlock, 0)
        If x > 0 Then dataBlock = wMid(dataBlock, 1, x + endEntryTag.Length - 1)

        s = dataBlock
        x = dataBlock.IndexOf("<body ", 0, StringComparison.OrdinalIgnoreCase) + 1
        y = dataBlock.IndexOf("<body>", 0, StringComparison.OrdinalIgnoreCase) + 1
        ' And binds tighter than Or here, so x becomes the earlier of the "<body " and "<body>"
        ' positions, or y when "<body " is absent.
        If y > 0 And y < x Or x = 0 Then x = y
        ' The header is everything before the body tag. Without a body beyond position 10, the
        ' text up to and including a header closing tag is used. If neither is found, the whole
        ' block is returned.
        If x > 10 Then
            s = wMid(dataBlock, 1, x - 1)
        Else
            t = "</header>"
            If dataBlock.IndexOf("<martifHeader>") > -1 Then t = "</martifHeader>"
            If dataBlock.IndexOf("</tbxHeader>") > -1 Then t = "</tbxHeader>"
            x = s.IndexOf(t) + 1
            If x > 10 Then s = wMid(dataBlock, 1, x + t.Length - 1)
        End If
        Return s
    End Function

    '*** preparsing expect tags in the first line
    Public Sub updateXMLheader()

        If fnPtr(fileChannel, 3) = 5 Then '  xlz = zipped xlf
            If fileName(fileChannel, 0).Length > 0 Then _
               reWriteBinaryFile()
            Exit Sub
        End If

        If fnPtr(fileChannel, 3) = 6 Or fnPtr(fileChannel, 3) = 7 Or flObject(fileChannel).bStatus <= 0 Then Exit Sub ' only works with dual file (xlf and original)

        ' With a filter applied, dataBlock is written to the filtered file name. In every other
        ' case nothing is written.
        If FilterIsApplied(fileChannel) > 0 Then ' original is a filtered file
            ' it exists only if the original is unique format and no filter
            writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
            Exit Sub
        End If
    End Sub


End Module
