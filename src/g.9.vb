Option Strict Off
Option Explicit On
Imports System.Drawing.Text
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Office.Core

Partial Public Module MachineTranslation

#Region "Token extraction logic HTML to OOXML"

    Public Sub collectTagsInRun(ByRef thisPreview As String, thisRun As String, ByRef prevRunHadStyle As Boolean, isSource As Integer)
        ' WHAT IT DOES: Extracts Open(HTML) Tokens/tags from a single <w:t> run and replaces the run with them in the preview string
        ' TAKES: thisPreview As String - reference to an HTML document string to accumulate the preview of Tokens and their tagElement
        ' TAKES: thisRun As String - single <w:r> run from the source main document
        ' prevRunHadStyle As Boolean - flag that indicates if this run and its immediate prior HTML siblings are of the same token purity level
        ' isSource As Integer - flag that determines if the tokens to be added are going to be source or target tokens
        ' RETURNS: thisPreview - Updated reference HTML document with Open HTML tokens added

        Dim thisTagElement As String
        ' Positions are kept 1-based (IndexOf + 1), so 0 means not found. They are passed to
        ' AppState.wMid as they are, and turned back into 0-based start indexes with -1.
        Dim mPos, ePos, e As Integer
        Dim openTags As String = vbNullString
        Dim closeTags As String = vbNullString
        Dim thisStyleRunTrace As String = vbNullString

        'Check if there is an embedded style in the run's style or the paragraph style, and take its HTML definition from the document styles catalog
        Dim thisStyleTemp As String

        Try

            ' Handling <w:rStyle> + <w:pStyle>
            For e = 0 To 1
                If e = 0 Then
                    thisStyleTemp = AppState.grabTagIfHasAttribute(thisRun, "<w:rStyle", " w:val=""", True, 1)
                Else
                    thisStyleTemp = AppState.grabTagIfHasAttribute(thisRun, "<w:pStyle", " w:val=""", True, 1)
                End If
                If thisStyleTemp.Length > 0 Then
                    ePos = AppState.catDocumentStyles.IndexOf("<" & thisStyleTemp & " ") + 1
                    If ePos > 0 Then
                        ePos = AppState.catDocumentStyles.IndexOf(" html=", ePos - 1) + 1
                        If ePos > 0 Then
                            ' Skips the 6 characters of " html=" and the one after them, so ePos
                            ' lands on the first character of the style's HTML value.
                            ePos = ePos + 7
                            mPos = AppState.catDocumentStyles.IndexOf(AppState.w34, ePos) + 1
                            thisStyleTemp = AppState.wMid(AppState.catDocumentStyles, ePos, mPos - ePos)
                        End If
                    End If
                    ' The pStyle pass runs second, so when both a run style and a paragraph style
                    ' are found, the paragraph style's value replaces the run style's.
                    If thisStyleTemp.Length > 0 Then thisStyleRunTrace = thisStyleTemp
                End If
            Next

            ' generate opening and closing tags
            For e = 0 To AppState.endOfHTMLtags
                'cycle through the number of Opening html tag elements set in main configuration
                If thisRun.IndexOf(AppState.prevFormats(e, 0), 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    'if html open element tag is found in the run
                    If openTags.IndexOf(AppState.prevFormats(e, 1)) + 1 = 0 Then
                        ' if the Open element is not already added then add it
                        openTags = openTags & AppState.prevFormats(e, 1)
                        closeTags = closeTags & AppState.prevFormats(e, 2)
                    End If
                End If
            Next
            For e = (AppState.endOfHTMLtags + 1) To 20
                'Cycle through all the special tags configured for this project
                If AppState.prevFormats(e, 0) Is Nothing Then Exit For
                ' Special rows must be contiguous after AppState.endOfHTMLtags. The scan stops at the
                ' first empty row or at a pattern of two characters or fewer, and never goes past
                ' row 20.
                If AppState.prevFormats(e, 0).Length <= 2 Then Exit For
                ' test whether the run actually has this tag
                mPos = thisRun.IndexOf(AppState.prevFormats(e, 0)) + 1
                If mPos > 0 Then ePos = thisRun.IndexOf(">", mPos - 1) + 1
                If mPos > 0 And ePos > 0 Then
                    ' A pattern ending in "/>" works as an on/off flag that adds fixed tags.
                    ' Clearing mPos keeps it out of the complex-tag path below.
                    If AppState.prevFormats(e, 0).IndexOf("/>") > -1 Then
                        openTags = openTags & AppState.prevFormats(e, 1)
                        closeTags = closeTags & AppState.prevFormats(e, 2)
                        mPos = 0
                    End If
                    If mPos > 0 Then
                        ' complex tag: add its value to the run style
                        processComplexTagsInRun(AppState.wMid(thisRun, mPos, ePos - mPos + 1), e, thisStyleRunTrace)
                    End If
                End If
            Next e

            thisTagElement = thisRun
            mPos = AppState.instrTag(1, thisTagElement, "<w:t", 1, False)
            If mPos = 0 Then mPos = AppState.instrTag(1, thisTagElement, "<w:r", 1, False)
            If mPos > 0 Then mPos = thisTagElement.IndexOf(">", mPos - 1) + 1
            ePos = thisTagElement.IndexOf("</w:t>") + 1
            If ePos = 0 Then ePos = thisTagElement.IndexOf("</w:r>") + 1
            If ePos > mPos Then
                thisTagElement = AppState.wMid(thisTagElement, mPos + 1, ePos - mPos - 1)
            End If

            ' Tags the paragraph already opens are removed from the run's lists so they are not
            ' doubled when the paragraph tags are put in front. Splitting on ">" leaves fragments
            ' such as "<sup", whose close tag "</sup>" is rebuilt by dropping the first character.
            If openTags.Length > 1 And AppState.paraOpeningTags.Length > 0 Then
                AppState.zh = openTags.Split(">")
                For e = 0 To AppState.zh.Length - 1
                    If AppState.zh(e).Trim.Length > 2 Then
                        If AppState.paraOpeningTags.IndexOf(AppState.zh(e).Trim, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                            openTags = AppState.wReplace(openTags, AppState.zh(e) & ">", "", 0, 0, 0)
                            closeTags = AppState.wReplace(closeTags, "</" & (AppState.wMid(AppState.zh(e), 2, -1)) & ">", "", 0, 0, 0)
                        End If
                    End If
                Next
            End If
            ' Paragraph tags are prepended so they always wrap the run's own tags.
            openTags = AppState.paraOpeningTags & openTags
            closeTags = AppState.paraClosingTags & closeTags

            ' Apply the Paragraph Style back to this open token elements
            ' Get document current paragraph style and compare to run style to give the priority to the run style
            thisTagElement = AppState.paragraphStyle
            If thisStyleRunTrace.IndexOf(" ;") > -1 Then thisStyleRunTrace = AppState.wReplace(thisStyleRunTrace, " ;", ";", 0, 0, 0)
            ' Every paragraph property whose name occurs in the run style is removed, so the run's
            ' value wins. Example: paragraph "color: red;font-size: 12;" with run "color: blue;"
            ' gives "font-size: 12;color: blue;". The name test is a case-insensitive substring
            ' match.
            If thisStyleRunTrace.Length > 3 And thisTagElement.Length > 3 Then
                AppState.zh = thisTagElement.Split(";")
                For e = 0 To AppState.zh.Length - 1
                    mPos = AppState.zh(e).IndexOf(":") + 1
                    If mPos > 1 Then
                        If thisStyleRunTrace.IndexOf(AppState.wMid(AppState.zh(e), 1, mPos - 1).Trim, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                            thisTagElement = AppState.wReplace(thisTagElement, AppState.zh(e).Trim & ";", "", 0, 0, 1)
                        End If
                    End If
                Next e
            End If
            thisStyleRunTrace = thisTagElement & thisStyleRunTrace

            ' Example: a docCSS holding "font-size: 22;" appends "font-size: 22;", semicolon
            ' included. With no size in docCSS, the fixed fallback below is used.
            If thisStyleRunTrace.IndexOf("font-size") = -1 Then
                ' grab document default font size if the style doesn't contain the font-size property
                mPos = AppState.docCSS.IndexOf("font-size") + 1
                If mPos > 0 Then ePos = AppState.docCSS.IndexOf(";", mPos - 1) + 1 Else ePos = 0
                If ePos > mPos Then
                    thisStyleRunTrace = thisStyleRunTrace & AppState.wMid(AppState.docCSS, mPos, ePos - mPos + 1)
                Else
                    thisStyleRunTrace = thisStyleRunTrace & "font-size: 19;"
                End If
            End If

            ' Get the text stored before the last "</w:t>" marker
            ePos = thisRun.LastIndexOf("</w:t>") + 1
            ' ePos - 2 is the 0-based index just before the "<" of the last "</w:t>". The backward
            ' search therefore finds the ">" that closes the opening <w:t> tag, and the text
            ' between them is the run's last text.
            If ePos > 0 Then mPos = thisRun.LastIndexOf(">", ePos - 1 - 1) + 1 Else mPos = 0
            If mPos > 0 And ePos > mPos Then
                thisTagElement = AppState.wMid(thisRun, mPos + 1, ePos - mPos - 1)
            Else
                thisTagElement = AppState.convertHTML2Text(thisRun)
            End If

            ' A font-size is always added above, so the text is always wrapped in a span.
            If thisStyleRunTrace.Length > 0 Then thisTagElement = "<span style=""" & thisStyleRunTrace & """>" & thisTagElement & "</span>"

            ' Add the opening and closing HTML tokens
            If openTags.Length > 0 Then thisTagElement = openTags & thisTagElement & closeTags

            ' The run must appear verbatim in the preview. Otherwise the replacement below changes
            ' nothing, and a break is raised when debugging.
            If thisPreview.IndexOf(thisRun) = -1 Then
                If AppState.isDebugger Then Debugger.Break()
            End If
            'The preview holds all the tokens, and it gets returned by reference
            thisPreview = AppState.wReplace(thisPreview, thisRun, thisTagElement, 0, 0, 0)

        Catch ex As Exception
            ' thisPreview is assigned only as the last step, so any exception leaves it unchanged.
            debugSub(ex)
        End Try
    End Sub

    Public Sub processComplexTagsInRun(ByVal thisCSS As String, ByVal i As Integer, ByRef theStyle As String)
        'WHAT IT DOES: Based on the complex element starting tag, extracts its value and adds the matching style property to theStyle
        ' TAKES: thisCSS - the tag found in the run
        '        i - index of the special tag in the configured formats
        '        theStyle - style string of the run, updated by reference
        Dim thisVal As String = ""
        Dim mPos, ePos As Integer

        ' For special rows, column 0 is the tag pattern and column 2 is the property text written
        ' into theStyle. Column 1 names the attribute to read; when it is empty, the first value
        ' between AppState.w34 markers is taken.
        If AppState.prevFormats(i, 1).Length > 0 Then
            ' find the attribute to be extracted
            mPos = thisCSS.IndexOf(AppState.prevFormats(i, 0).Trim) + 1
            If mPos < 1 Then mPos = 1
            ePos = thisCSS.IndexOf(">", mPos - 1) + 1
            If ePos = 0 Then ePos = thisCSS.Length
            thisVal = AppState.getAttributeByName(AppState.wMid(thisCSS, mPos, ePos - mPos + 1), AppState.prevFormats(i, 1).Trim)
        Else
            ' if there is no attribute required, then take the first quoted value of the tag
            mPos = thisCSS.IndexOf(AppState.w34) + 1
            If mPos > 0 Then ePos = thisCSS.IndexOf(AppState.w34, mPos) + 1
            If mPos > 0 And ePos > mPos Then
                thisVal = AppState.wMid(thisCSS, mPos + 1, ePos - mPos - 1)
            End If
        End If

        ' Case numbers count from the first special row after AppState.endOfHTMLtags. Offset 5, and any
        ' offset above 6, use the value as read.
        Select Case i - AppState.endOfHTMLtags - 1
            Case 0
                ' Underline
                thisVal = "underline"
            Case 1
                ' normalize the color definition
                If thisVal.Length < 2 Then thisVal = "yellow"
                ' A value with any digit gets a "#" prefix, e.g. "FF0000" becomes "#FF0000".
                ' Digit-free names such as "red" stay as they are.
                If thisVal Like "*[0123456789]*" Then thisVal = "#" & thisVal
            Case 2
                If thisVal Like "*[0123456789]*" Then thisVal = "#" & thisVal
            Case 3
                ' font family formatting found, change to web font
                thisVal = fontFamilyCSS(thisVal)
            Case 4
                ' Font-size: apply a -12% reduction to compensate
                ePos = CInt(AppState.wVal(thisVal, False) * 0.88)
                thisVal = CStr(ePos)
            Case 6
                'special cases: superscript and subscript
                If thisVal = "superscript" Then thisVal = "super"
                If thisVal = "subscript" Then thisVal = "sub"
        End Select

        ' Values containing spaces get single quotes, e.g. Times New Roman becomes 'Times New
        ' Roman'. Values that already hold an apostrophe are left alone.
        If thisVal.IndexOf(" ") > -1 Then If thisVal.IndexOf("'") = -1 Then thisVal = "'" & thisVal & "'"
        ' Values under two characters are not written. After the size reduction, a source size of
        ' 10 becomes "9" and is skipped.
        If thisVal.Length > 1 Then
            ' An existing property is cut from its name through its ";" and the new value is
            ' appended, so the complex tag's value overrides it. Example: removing "color:" from
            ' "color: red; font-size: 9; " leaves " font-size: 9; ".
            If theStyle.IndexOf(AppState.prevFormats(i, 2), 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                'special case: delete existing previous property to add an overriding complex property
                ePos = theStyle.IndexOf(AppState.prevFormats(i, 2)) + 1
                If ePos > 0 Then mPos = theStyle.IndexOf(";", ePos - 1) + 1
                If mPos > ePos And ePos > 0 Then
                    theStyle = AppState.wMid(theStyle, 1, ePos - 1) & AppState.wMid(theStyle, mPos + 1, -1)
                End If
            End If
            ' The append happens only when the property is absent, so a property that could not be
            ' cut above is kept and the new value is dropped.
            If theStyle.IndexOf(AppState.prevFormats(i, 2)) + 1 = 0 Then
                theStyle = theStyle & AppState.prevFormats(i, 2) & " " & thisVal & "; "
            End If
        End If
    End Sub
#End Region

#Region "MT Engine Channels - Reset and Translate"

    Public Async Sub httpGETreq(aText As String)
        ' WHAT IT DOES: Secure http GET request - Needs to be run as Async due to async in connection signature
        ' TAKES: mtChannel is a general publicly defined channel for all thread calls for MT connections
        '        aText to send via HTTP request to this MT connection
        ' keep the channel of this call to avoid cross-talk with other calls
        Dim bChannel As Integer = AppState.mtChannel

        Try
            ' The channel is fixed before the first Await because AppState.mtChannel can change while
            ' the request is pending. This is an Async Sub and cannot be awaited, so callers see
            ' the outcome only through bDataReturn and bStatus.
            Using Response As Http.HttpResponseMessage = Await AppState.flObject(bChannel).bHttpClient.GetAsync(aText)
                If Not Response Is Nothing Then
                    ' The response is disposed when the Using block ends, so the body has to be
                    ' read inside it.
                    AppState.flObject(bChannel).bDataReturn = Response.Content.ReadAsStringAsync().Result
                Else
                    AppState.flObject(bChannel).bDataReturn = ""
                End If
            End Using

        Catch ex As Exception
            ' On failure bDataReturn is Nothing and bStatus is -2, while a missing response gives
            ' "". Callers can therefore tell a failed request from an empty one. The channel's
            ' client is disposed here.
            AppState.flObject(bChannel).bStatus = -2
            httpClientDispose(bChannel)
            AppState.flObject(bChannel).bDataReturn = Nothing
            debugReport("Error in HTTP request: " & ex.StackTrace & AppState.w1310 & ex.ToString, "")
        End Try

    End Sub

    Public Async Sub httpPOSTreq(aUrl As String, aContent As Http.StringContent)
        ' WHAT IT DOES: Secure http POST request - Needs to be run as Async due to async in connection signature
        ' TAKES: mtChannel is a general publicly defined channel for all thread calls for MT connections
        ' keep the channel of this call to avoid cross-talk with other calls
        Dim bChannel As Integer = AppState.mtChannel

        Try
            Dim bReq As New Http.HttpRequestMessage(HttpMethod.Post, aUrl)
            bReq.Content = aContent
            ' Same contract as httpGETreq: bDataReturn ends as the body, as "", or as Nothing with
            ' bStatus -2.
            Using Response As Http.HttpResponseMessage = Await AppState.flObject(bChannel).bHttpClient.PostAsync(aUrl, aContent)
                If Not Response Is Nothing Then
                    AppState.flObject(bChannel).bDataReturn = Response.Content.ReadAsStringAsync().Result
                Else
                    AppState.flObject(bChannel).bDataReturn = ""
                End If
            End Using

        Catch ex As Exception
            AppState.flObject(bChannel).bStatus = -2
            httpClientDispose(bChannel)
            AppState.flObject(bChannel).bDataReturn = Nothing
            debugReport("Error in HTTP request: " & ex.StackTrace & AppState.w1310 & ex.ToString, "")
        End Try

    End Sub

    Public Sub resetMT(whichOne As String)
        ' WHAT IT DOES: Internal default channel parameters. These are default values that can be overwritten by selections made in the document configuration
        'TAKES: the engine name to reset, or an empty string to reset all channels

        Dim thisPrompt As String = ""
        Dim theKey As String = ""
        Dim transPromptDefault As String = "Professionally translate the following HTML text from {sl} to {tl}: {ss}"

        whichOne = whichOne.ToLower
        ' Each block runs when the lowercased argument occurs inside its engine name. An empty
        ' argument therefore matches every block, and a partial one such as "deep" matches both
        ' "deepl" and "deepseek".
        If "google".IndexOf(whichOne) > -1 Then
            AppState.mtChannel = 0
            ' The stored key is read before the definition is overwritten, so a user's key
            ' survives the reset. Channel 3 has no key field and keeps none.
            theKey = findIniParam(AppState.mtProperties(0).mtDef, "[key=", "]")
            AppState.mtProperties(0).mtDef = "[id=GT:Google][active=no][url=https://www.googleapis.com/language/translate/v2?key={apiKey}][json=translatedText][header=Content-Type: application/json\r\n][post={\n   ""source"": ""{sl}"", ""target"": ""{tl}"", ""format"": ""text"", ""q"": ""{ss}""\n}][key=" & theKey & "][tags=(Q#Q)][timeout=10s]"
        End If

        If "microsoft".IndexOf(whichOne) > -1 Then
            AppState.mtChannel = 1
            theKey = findIniParam(AppState.mtProperties(1).mtDef, "[key=", "]")
            AppState.mtProperties(1).mtDef = "[id=MS:Microsoft][active=no][url=https://api.cognitive.microsofttranslator.com/translate?api-version=3.0&from={sl}&to={tl}][json=text][header=Ocp-Apim-Subscription-Key: {apiKey}\r\nContent-Type: application/json\r\n][session=][post=&#91;{\n   ""textType"":""text"",""Text"":""{ss}""\n}&#93;][key=" & theKey & "][tags=(Q#Q)][timeout=10s]"
        End If

        If "deepl".IndexOf(whichOne) > -1 Then
            AppState.mtChannel = 2
            theKey = findIniParam(AppState.mtProperties(2).mtDef, "[key=", "]")
            AppState.mtProperties(2).mtDef = "[id=DL:deepL][url=https://api.deepl.com/v2/translate][post={""text"": &#91;""{ss}""&#93;, ""source_lang"": ""{SL}"", ""target_lang"": ""{TL}"", ""split_sentences"":""0"",""tag_handling"":""xml"",""tag_handling_version"":""v2""}][header=Authorization: DeepL-Auth-Key {apiKey}\r\nContent-Type: application/json][json=text][key=" & theKey & "][tags=<img src='#'>][timeout=10s]"
        End If

        If "worldlingo".IndexOf(whichOne) > -1 Then
            AppState.mtChannel = 3
            AppState.mtProperties(3).mtDef = "[id=WL:WorldLingo][active=no][url=https://www.worldlingo.com/api?wl_srclang={sl}&wl_trglang={tl}&wl_password=&wl_mimetype=text%2Fhtml&wl_data={ss}][tags=<img src='#'>][timeout=10s]"
        End If

        If "mymemory".IndexOf(whichOne) > -1 Then
            AppState.mtChannel = 4
            theKey = findIniParam(AppState.mtProperties(4).mtDef, "[key=", "]")
            AppState.mtProperties(4).mtDef = "[id=MY:MyMemory][active=no][url=https://mymemory.translated.net/api/get?de=your@address.com&mt=1&langpair={sl}|{tl}&of=json&q={ss}][json=translatedText][key=" & theKey & "][timeout=10s][tags=(Q#Q)]"
        End If

        If "modernmt".IndexOf(whichOne) > -1 Then
            AppState.mtChannel = 5
            theKey = findIniParam(AppState.mtProperties(5).mtDef, "[key=", "]")
            AppState.mtProperties(5).mtDef = "[id=MM:Modern MT][active=no][url=https://api.modernmt.eu/translate?source={sl}&target={tl}&q={ss}][header=MMT-ApiKey: {apiKey}][json=translation][key=" & theKey & "][timeout=10s][tags=(Q#Q)]"
        End If

        If "yandex".IndexOf(whichOne) > -1 Then
            AppState.mtChannel = 6
            theKey = findIniParam(AppState.mtProperties(6).mtDef, "[key=", "]")
            AppState.mtProperties(6).mtDef = "[id=YA:Yandex][active=no][url=https://translate.yandex.net/api/v1.5/tr/translate?lang={sl}-{tl}&key={apiKey}&text={ss}][json=text][key=" & theKey & "][timeout=10s][tags=(Q#Q)]"
        End If

        If "openai".IndexOf(whichOne) > -1 Then
            ' packed translation default prompt
            AppState.mtChannel = 7
            theKey = findIniParam(AppState.mtProperties(7).mtDef, "[key=", "]")
            AppState.mtProperties(7).mtDef = "[active=no][id=A1:ChatGPT][json=message,content][url=https://api.openai.com/v1/chat/completions] [session=][header=Content-Type:application/json\nAuthorization: Bearer {apiKey}][post={\n   ""model"": ""gpt-4o"", ""messages"":\n      &#91;{""role"": ""user"", ""content"": ""{prompt}""}&#93;\n}][key=" & theKey & "][timeout=20s][tags=<img src='#'>][prompt=" & transPromptDefault & "]"
        End If

        If "openai".IndexOf(whichOne) > -1 Then
            ' gender neutral preset
            AppState.mtChannel = 8
            ' The default prompt has a single colon, just before {ss}, so the preset text is
            ' inserted there, giving "... from {sl} to {tl}, using a gender-neutral speech ...:
            ' {ss}".
            thisPrompt = AppState.wReplace(transPromptDefault, ":", ", using a gender-neutral speech for diversity, equity, inclusiveness:", 0, 0, 0)
            AppState.mtProperties(8).mtDef = "[id=A2:GenderX][active=no][json=message,content][url=https://api.openai.com/v1/chat/completions] [session=][header=Content-Type:application/json\nAuthorization: Bearer {apiKey}][post={\n   ""model"": ""gpt-4o"", ""messages"":\n      &#91;{""role"": ""user"", ""content"": ""{prompt}""}&#93;\n}][key=" & theKey & "][timeout=20s][tags=<img src='#'>][prompt=" & thisPrompt & "]"
        End If

        If "openai".IndexOf(whichOne) > -1 Then
            ' casual speech preset
            AppState.mtChannel = 9
            thisPrompt = AppState.wReplace(transPromptDefault, ":", ", use casual speech:", 0, 0, 0)
            AppState.mtProperties(9).mtDef = "[id=A3:Casual][active=no][json=message,content][url=https://api.openai.com/v1/chat/completions] [session=][header=Content-Type:application/json\nAuthorization: Bearer {apiKey}][post={\n   ""model"": ""gpt-4o"", ""messages"":\n      &#91;{""role"": ""user"", ""content"": ""{prompt}""}&#93;\n}][key=" & theKey & "][timeout=20s][tags=<img src='#'>][prompt=" & thisPrompt & "]"
        End If

        If "claude".IndexOf(whichOne) > -1 Then
            AppState.mtChannel = 10
            theKey = findIniParam(AppState.mtProperties(10).mtDef, "[key=", "]")
            AppState.mtProperties(10).mtDef = "[id=CL:Anthropic][active=no][json=text,text][url=https://api.anthropic.com/v1/messages][session=][header=x-api-key:{apiKey}\nContent-Type: application/json\nanthropic-version: 2023-06-01][post={\n   ""model"": ""claude-sonnet-5"", ""messages"":\n      &#91;{""role"": ""user"", ""content"": ""{prompt}""}&#93;,\n   ""max_tokens"":1024\n}][timeout=20s][tags=<img src='#'>][key=" & theKey & "][prompt=" & transPromptDefault & "]"
        End If

        If "grok".IndexOf(whichOne) > -1 Then
            AppState.mtChannel = 11
            theKey = findIniParam(AppState.mtProperties(11).mtDef, "[key=", "]")
            AppState.mtProperties(11).mtDef = "[id=GR:Grok][active=no][json=message,content][header=Content-Type: application/json\nAuthorization: Bearer {apiKey}\naccept: application/json][url=https://api.x.ai/v1/chat/completions] [post={\n   ""messages"":\n      &#91;{""role"": ""user"", ""content"": ""{prompt}""}&#93;,\n   ""model"": ""grok-3"", ""temperature"": 0.2, ""max_tokens"": -1\n}][key=" & theKey & "][timeout=10s][tags=<img src='#'>][prompt=" & transPromptDefault & "]"
        End If

        If "deepseek".IndexOf(whichOne) > -1 Then
            AppState.mtChannel = 12
            theKey = findIniParam(AppState.mtProperties(12).mtDef, "[key=", "]")
            AppState.mtProperties(12).mtDef = "[id=DS:DeepSeek][active=no][json=message,content][header=Content-Type: application/json\nAuthorization: Bearer {apiKey}\naccept: application/json][url=https://api.deepseek.com/chat/completions] [post={\n   ""messages"":\n      &#91;{""role"": ""user"", ""content"": ""{prompt}""}&#93;,\n   ""model"": ""deepseek-chat"", ""temperature"": 0.2, ""max_tokens"": -1\n}][key=" & theKey & "][timeout=20s][tags=<img src='#'>][prompt=" & transPromptDefault & "]"
        End If

        ' Full reset: custom channels 13 to 19 lose their definitions, then each channel's parsed
        ' fields are cleared and reloaded. AppState.mtChannel is the loop counter, so it holds each
        ' channel number during its getMTparameters call.
        If whichOne.Length < 1 Then
            ' calling the sub with an empty name clears the custom channels
            For AppState.mtChannel = 13 To 19
                AppState.mtProperties(AppState.mtChannel).mtDef = ""
            Next
            ' now go get back the defaults
            For AppState.mtChannel = 0 To 19
                AppState.mtProperties(AppState.mtChannel).mtName = ""
                AppState.mtProperties(AppState.mtChannel).mtUrl = ""
                AppState.mtProperties(AppState.mtChannel).mtTimeOut = ""
                AppState.mtProperties(AppState.mtChannel).mtHeader = ""
                AppState.mtProperties(AppState.mtChannel).mtPost = ""
                AppState.mtProperties(AppState.mtChannel).mtSession = ""
                getMTparameters()
            Next
        Else
            ' Only the channel of the last matching block is reloaded here. With "deep", channels
            ' 2 and 12 both get new definitions, but only channel 12 has its URL cleared and its
            ' parameters read again.
            AppState.mtProperties(AppState.mtChannel).mtUrl = ""
            getMTparameters()
        End If

    End Sub

#End Region

End Module
