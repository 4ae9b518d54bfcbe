' Converts document runs into HTML for a preview, and keeps the machine-translation channel
' definitions and their HTTP requests. collectTagsParagraph and collectTagsInRun check a run's
' markup against the prevFormats table. Simple markers become opening and closing tag strings, and
' markers with a value go to processComplexTagsInRun, which merges one CSS declaration into a
' style string passed ByRef. The paragraph pass fills the shared paraOpeningTags, paraClosingTags
' and paragraphStyle, and collectTagsInRun reads them, so a paragraph has to be collected before
' its runs. resetMT rebuilds entries in mtProperties, and the request subs store replies in
' flObject under the channel that mtChannel held at the call.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports PlusTools.My
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic
Imports Xceed.Document.NET
Imports VB = Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Net
Imports System.Net.Mail
Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Text.Json
Imports System.Text.Encoding
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Module MachineTranslation


    ''' <summary>
    ''' Adds the paragraph-level formatting found in thisRun to the shared paraOpeningTags,
    ''' paraClosingTags and paragraphStyle. Later runs of the same paragraph pick these up in
    ''' collectTagsInRun. thisPreview is not read here.
    ''' </summary>
    Public Sub collectTagsParagraph(thisPreview As String, thisRun As String)
        Dim i, j, k As Integer

        ' Rows 0..endOfHTMLtags hold simple markers: column 0 is the marker to find
        ' (case-insensitive), column 1 the opening tag and column 2 the closing tag. A tag already
        ' in paraOpeningTags is not added again, so one bold marker seen in several runs yields a
        ' single pair.
        For i = 0 To endOfHTMLtags
            If thisRun.IndexOf(prevFormats(i, 0), 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                If paraOpeningTags.IndexOf(prevFormats(i, 1)) + 1 = 0 Then
                    paraOpeningTags &= prevFormats(i, 1)
                    paraClosingTags &= prevFormats(i, 2)
                End If
            End If
        Next
        ' Rows after endOfHTMLtags hold markers that carry a value. The table is scanned only up
        ' to row 20 and stops at the first row whose marker is missing or no longer than 2
        ' characters.
        For i = endOfHTMLtags + 1 To 20
            If prevFormats(i, 0) Is Nothing OrElse prevFormats(i, 0).Length <= 2 Then Exit For
            ' j and k are 1-based (IndexOf + 1, 0 when missing); k is the first ">" at or after
            ' the marker, so the slice runs from the marker through its closing ">".
            j = thisRun.IndexOf(prevFormats(i, 0)) + 1
            If j > 0 Then k = thisRun.IndexOf(">", j - 1) + 1
            If j > 0 And k > j Then
                ' A self-closing marker has no value to parse, so its tags are added to the
                ' paragraph's tags once and j = 0 skips the parse.
                If prevFormats(i, 0).IndexOf("/>") > -1 Then
                    If paraOpeningTags.IndexOf(prevFormats(i, 1)) + 1 = 0 Then
                        paraOpeningTags &= prevFormats(i, 1)
                        paraClosingTags &= prevFormats(i, 2)
                    End If
                    j = 0
                End If
                ' Example: a marker at 0-based index 10 gives j = 11, and its ">" at index 25
                ' gives k = 26. That is a length of 26 - 11 + 1 = 16 characters, indexes 10
                ' through 25, merged into paragraphStyle.
                If j > 0 Then processComplexTagsInRun(wMid(thisRun, j, k - j + 1), i, paragraphStyle)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns through the shared safeLength, so callers must read it straight after the call. A
    ''' request that overruns is clamped, e.g. strLen 10, startAt 7, subStrLen 5 gives safeLength 3
    ''' and True. False is returned only when nothing is left (startAt 10 gives 0).
    ''' </summary>
    Public Function safeLenSubstr(strLen As Integer, startAt As Integer, subStrLen As Integer) As Boolean
        If startAt + subStrLen > strLen Then
            safeLength = strLen - startAt
            If safeLength > 0 Then Return True 'length can change
            'should never happen 
            If isDebugger Then WfMessageBox("safeLenSubstr() error", 0, "+Tools")
            Return False
        End If
        safeLength = subStrLen
        Return True
    End Function

    ''' <summary>
    ''' Convert this RUN into HTML: collect its formatting tags and styles and wrap its text in a SPAN with the 
    ''' opening and closing tags, then replace the RUN in the preview. 
    ''' </summary>
    Public Sub collectTagsInRun(ByRef thisPreview As String, thisRun As String, ByRef prevRunHadStyle As Boolean, isSource As Integer)
        Dim phrMiddle, txtP, apo, sty As String, i, j, k, iDocStyle As Integer
        Dim addConRun As String = ""
        Dim addClose As String = ""
        Dim addCSS As String = ""
        ' Any exception goes to debugSub and is not rethrown. If it happens before the final
        ' Replace, thisPreview is left unchanged.
        Try
            'check also for named styles
            For iDocStyle = 0 To 1
                ' Two passes: the run style (w:rStyle) first, then the paragraph style (w:pStyle),
                ' each read from its w:val attribute.
                If iDocStyle = 0 Then
                    txtP = grabTagIfHasAttribute(thisRun, "<w:rStyle", " w:val=""", True, 1)
                Else
                    txtP = grabTagIfHasAttribute(thisRun, "<w:pStyle", " w:val=""", True, 1)
                End If
                If txtP.Length > 0 Then
                    ' catDocumentStyles holds one entry per style as "<name ... html=...". The
                    ' trailing space after the name keeps a style from matching another name that
                    ' begins with it.
                    i = catDocumentStyles.IndexOf("<" & txtP & " ") + 1
                    If i > 0 Then
                        i = catDocumentStyles.IndexOf(" html=", i - 1) + 1
                        If i > 0 Then
                            'make up for the length of the key - don't process it 
                            i += 7 '" html="" =  7 characters
                            ' i now points at the first character of the value, and j at the
                            ' closing w34 delimiter (both 1-based), so j - i is the length of the
                            ' value.
                            j = catDocumentStyles.IndexOf(w34, i) + 1
                            txtP = wMid(catDocumentStyles, i, j - i)
                        End If
                    End If
                    ' The pStyle pass runs second, so a paragraph style's value replaces a run
                    ' style's value in addCSS.
                    If txtP.Length > 0 Then addCSS = txtP
                End If
            Next

            ' Same collection as in collectTagsParagraph, but into the run's own addConRun and
            ' addClose, so these tags wrap only this run.
            For i = 0 To endOfHTMLtags
                If thisRun.IndexOf(prevFormats(i, 0), 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    If addConRun.IndexOf(prevFormats(i, 1)) + 1 = 0 Then
                        addConRun &= prevFormats(i, 1)
                        addClose &= prevFormats(i, 2)
                    End If
                End If
            Next
            For i = endOfHTMLtags + 1 To 20
                If prevFormats(i, 0) Is Nothing OrElse prevFormats(i, 0).Length <= 2 Then Exit For
                j = thisRun.IndexOf(prevFormats(i, 0)) + 1
                If j > 0 Then k = thisRun.IndexOf(">", j - 1) + 1
                If j > 0 And k > 0 Then
                    If prevFormats(i, 0).IndexOf("/>") > -1 Then
                        addConRun &= prevFormats(i, 1)
                        addClose &= prevFormats(i, 2)
                        j = 0
                    End If
                    ' safeLenSubstr clamps the slice to the end of thisRun. Values from these
                    ' markers are merged into addCSS, not into the paragraph style.
                    If j > 0 AndAlso safeLenSubstr(thisRun.Length, j - 1, k - j + 1) Then processComplexTagsInRun(thisRun.Substring(j - 1, safeLength), i, addCSS)
                End If
            Next 'i

            phrMiddle = thisRun
            'simplify the tags in this RunText
            j = instrTag(1, phrMiddle, "<w:t", 1, False) - 1
            ' Text is taken between the end of the opening "<w:t...>" tag and "</w:t>". When there
            ' is no w:t element, the whole "<w:r...>" element is used instead.
            If j = -1 Then j = instrTag(1, phrMiddle, "<w:r", 1, False) - 1
            If j > -1 Then j = phrMiddle.IndexOf(">", j)

            k = phrMiddle.IndexOf("</w:t>")
            If k = -1 Then k = phrMiddle.IndexOf("</w:r>")
            ' Without a usable pair of bounds, phrMiddle keeps the whole run markup.
            If k > j And k < phrMiddle.Length Then
                phrMiddle = phrMiddle.Substring(j + 1, k - j - 1)
            End If

            ' Each run tag that is already in the paragraph tags is removed, because the paragraph
            ' tags are prefixed below. Example: addConRun "<b><i>" with paragraph "<b>" splits
            ' into "<b", "<i", "". The "<b" piece matches, leaving "<i>" and removing "</b>" from
            ' addClose.
            If addConRun.Length > 1 And paraOpeningTags.Length > 0 Then
                'sometimes a tag can be here AND in the paragraph because it was deteced inside the html comment at the beginning 
                'of this RUN, so remove the paragraph mark 
                zh = addConRun.Split(">")
                For i = 0 To zh.Length - 1
                    If zh(i).Trim().Length > 2 AndAlso paraOpeningTags.IndexOf(zh(i).Trim, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                        addConRun = addConRun.Replace(zh(i) & ">", "")
                        addClose = addClose.Replace("</" & wMid(zh(i), 2, -1) & ">", "")
                    End If
                Next
            End If

            ' Paragraph tags go outside the run tags, so one run's wrapper holds the whole
            ' paragraph formatting.
            addConRun = paraOpeningTags & addConRun
            addClose = paraClosingTags & addClose

            sty = paragraphStyle
            ' Normalising " ;" lets the property names in addCSS match the paragraph declarations
            ' below.
            If addCSS.IndexOf(" ;") > -1 Then addCSS = addCSS.Replace(" ;", ";")

            ' The run's CSS overrides the paragraph's. Example: sty "font-size: 19; color: red; "
            ' with addCSS "color: blue;" finds "color" in addCSS, drops "color: red;" from sty,
            ' and gives "font-size: 19; color: blue;".
            If addCSS.Length > 3 And sty.Length > 3 Then
                zh = sty.Split(";")
                For i = 0 To zh.Length - 1
                    j = zh(i).IndexOf(":")
                    If j > 0 And zh(i).Length > j Then
                        If addCSS.IndexOf(zh(i).Substring(0, j).Trim, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                            sty = wReplace(sty, zh(i).Trim & ";", "", 0, 0, 1)
                        End If
                    End If
                Next
            End If

            addCSS = sty & addCSS

            'ensure the 'font-size' is defined in or on the tag 
            If addCSS.IndexOf("font-size") = -1 Then
                ' The first font-size declaration in docCSS is copied through its semicolon.
                i = docCSS.IndexOf("font-size")
                Dim iSemiColon As Integer
                If i > -1 Then
                    iSemiColon = docCSS.IndexOf(";", i)
                Else
                    iSemiColon = -1
                End If
                If iSemiColon > i Then
                    addCSS &= docCSS.Substring(i, iSemiColon - i + 1)
                Else
                    '19 is the only UI entry for fontSize 
                    addCSS &= "font-size: 19;"
                End If
            End If

            'restore native HTML tags
            If phrMiddle.IndexOf("<w:") > -1 Or phrMiddle.IndexOf("</w:") > -1 Then phrMiddle = convertHTML2Text(phrMiddle)

            ' The text is wrapped in a SPAN first and the collected tags go around it, so the tags
            ' end up outside the SPAN.
            If addCSS.Length > 0 Then phrMiddle = "<span style=""" & addCSS & """>" & phrMiddle & "</span>"
            'if tags were collected also add opening and closing tags 
            If addConRun.Length > 0 Then phrMiddle = addConRun & phrMiddle & addClose

            If thisPreview.IndexOf(thisRun) = -1 Then
                If isDebugger Then WfMessageBox("error in collectTagsInRun", 0, "+Tools")
            End If
            ' String.Replace swaps every occurrence, so identical runs elsewhere in the preview
            ' are converted in the same call.
            thisPreview = thisPreview.Replace(thisRun, phrMiddle)

        Catch ex As Exception
            debugSub(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Grab the formatting information from this sub-RUN and add it to the paragraph SPAN 'style=' attributes 
    ''' </summary>
    ''' <param name="thisCSS">the part of the RUN that contains the required formatting information </param>
    ''' <param name="theStyle">the paragraph level SPAN 'style' attribute to add this CSS formatting to if it's not there already </param>
    Public Sub processComplexTagsInRun(thisCSS As String, i As Integer, ByRef theStyle As String)
        Dim format As String = ""
        Dim ii, j As Integer

        ' Column 1 has a different meaning in these rows: when it is set, it names the attribute
        ' to read from the marker's tag. Column 2 is the CSS property written into theStyle.
        If prevFormats(i, 1).Length > 0 Then
            'do it in 2 steps only... reliable for require
            ii = thisCSS.IndexOf(prevFormats(i, 0).Trim) + 1
            If ii < 1 Then ii = 1
            j = thisCSS.IndexOf(">", ii - 1) + 1
            ' With no closing ">", the attribute is read up to the end of thisCSS.
            If j = 0 Then j = thisCSS.Length
            format = getAttributeByName(wMid(thisCSS, ii, j - ii + 1), prevFormats(i, 1).Trim)
        Else
            ' With no attribute name, the value is the text between the first two w34 delimiters.
            ii = thisCSS.IndexOf(w34) + 1
            If ii > 0 Then j = thisCSS.IndexOf(w34, ii) + 1
            If ii > 0 And j > ii Then
                format = wMid(thisCSS, ii + 1, j - ii - 1)
            End If
        End If
        ' Cases are offsets from the first complex row. Offset 0 always writes "underline",
        ' whatever the markup value was. Offset 5 and anything beyond 6 pass the value through
        ' unchanged.
        Select Case i - endOfHTMLtags - 1
            Case 0
                format = "underline"
            Case 1 'highlight 
                ' A missing or one-character highlight value defaults to yellow. Any value with a
                ' digit is treated as a hex code, e.g. "FF0000" becomes "#FF0000", while "red"
                ' stays as it is.
                If format.Length < 2 Then format = "yellow"
                If format Like "*[0123456789]*" Then format = "#" & format
            Case 2 'colors
                If format Like "*[0123456789]*" Then format = "#" & format
            Case 3
                format = fontFamilyCSS(format)
            Case 4 'size 16pt = 21px 
                ' j is an Integer, so the scaled value is rounded: "24" becomes 24 * 0.88 = 21.12,
                ' stored as 21.
                j = wVal(format, False) * 0.88
                format = j
            Case 6  'advanced
                If format = "superscript" Then format = "super"
                If format = "subscript" Then format = "sub"
        End Select

        'ensure the font name has sigle quotes if it has spaces.  don't add it twice...
        If format.IndexOf(" ") > -1 AndAlso format.IndexOf("'") = -1 Then
            ' Quoting keeps a multi-word value such as a font family as one CSS token.
            format = "'" & format & "'"
        End If

        ' Values of 0 or 1 characters are dropped, so theStyle is left unchanged.
        If format.Length > 1 Then
            If theStyle.IndexOf(prevFormats(i, 2), 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                'if it's already there with a different value then remove it (like font-size, or font-family, background-color,...
                ii = theStyle.IndexOf(prevFormats(i, 2)) + 1
                If ii > 0 Then
                    'find the semicolon that starts from this position 
                    j = theStyle.IndexOf(";", ii - 1) + 1
                End If
                ' An existing declaration of this property is cut out from its name through the
                ' following semicolon, so the new value replaces it rather than being appended a
                ' second time.
                If j > ii And ii > 0 Then theStyle = wMid(theStyle, 1, ii - 1) & wMid(theStyle, j + 1, -1)
            End If

            If theStyle.IndexOf(prevFormats(i, 2)) + 1 = 0 Then
                theStyle &= prevFormats(i, 2) & " " & format & "; "
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the stored definitions of the channels whose names contain whichOne, keeping each
    ''' channel's current key. Matching is by substring, so "deep" resets both the DeepL and
    ''' DeepSeek channels. An empty whichOne is contained in every name and so resets them all.
    ''' </summary>
    Public Sub resetMT(whichOne As String)
        Dim keyName As String = ""
        Dim repStr As String = ""
        ' Placeholders in braces such as {sl}, {tl}, {ss} and {apiKey} are left unsubstituted in
        ' these definitions.
        Dim resetMTmodelPrompt As String = "Professionally translate the following HTML text from {sl} to {tl}: {ss}"

        ' Names are compared in lower case, so "Google" and "google" behave the same.
        whichOne = whichOne.ToLower

        If "google".IndexOf(whichOne) > -1 Then
            mtChannel = 0
            ' The existing key is read before the definition is overwritten and written back into
            ' the new one, so a reset does not lose the stored key.
            keyName = findIniParam(mtProperties(0).mtDef, "[key=", "]")
            ' Each definition is a sequence of "[name=value]" fields; the channel index is fixed
            ' per service and is left in mtChannel.
            mtProperties(0).mtDef = "" _
                & "[id=GT:Google]" _
                & "[active=no]" _
                & "[url=https://www.googleapis.com/language/translate/v2?key={apiKey}]" _
                & "[json=translatedText]" _
                & "[header=Content-Type: application/json\r\n]" _
                & "[post={\n   ""source"": ""{sl}"", ""target"": ""{tl}"", ""format"": ""text"", ""q"": ""{ss}""\n}]" _
                & "[key=" & keyName & "]" _
                & "[tags=(Q#Q)]" _
                & "[timeout=10s]"
        End If
        If "microsoft".IndexOf(whichOne) > -1 Then
            mtChannel = 1
            keyName = findIniParam(mtProperties(1).mtDef, "[key=", "]")
            ' A field runs from "[name=" to the next "]", as findIniParam reads it, so the literal
            ' JSON brackets in post bodies are written as &#91; and &#93;.
            mtProperties(1).mtDef = "" _
                & "[id=MS:Microsoft]" _
                & "[active=no]" _
                & "[url=https://api.cognitive.microsofttranslator.com/translate?api-version=3.0&from={sl}&to={tl}]" _
                & "[json=text]" _
                & "[header=Ocp-Apim-Subscription-Key: {apiKey}\r\nContent-Type: application/json\r\n]" _
                & "[session=]" _
                & "[post=&#91;{\n   ""textType"":""text"",""Text"":""{ss}""\n}&#93;]" _
                & "[key=" & keyName & "]" _
                & "[tags=(Q#Q)]" _
                & "[timeout=10s]"
        End If
        If "deepl".IndexOf(whichOne) > -1 Then
            mtChannel = 2
            keyName = findIniParam(mtProperties(2).mtDef, "[key=", "]")
            mtProperties(2).mtDef = "" _
                & "[id=DL:deepL]" _
                & "[url=https://api.deepl.com/v2/translate]" _
                & "[post={""text"": &#91;""{ss}""&#93;, ""source_lang"": ""{SL}"", ""target_lang"": ""{TL}"", ""split_sentences"":""0"",""tag_handling"":""xml"",""tag_handling_version"":""v2""}]" _
                & "[header=Authorization: DeepL-Auth-Key {apiKey}\r\nContent-Type: application/json]" _
                & "[json=text]" _
                & "[key=" & keyName & "]" _
                & "[tags=<img src='#'>]" _
                & "[timeout=10s]"
        End If
        If "worldlingo".IndexOf(whichOne) > -1 Then
            mtChannel = 3
            mtProperties(3).mtDef = "" _
                & "[id=WL:WorldLingo]" _
                & "[active=no]" _
                & "[url=https://www.worldlingo.com/api?wl_srclang={sl}&wl_trglang={tl}&wl_password=&wl_mimetype=text%2Fhtml&wl_data={ss}]" _
                & "[tags=<img src='#'>]" _
                & "[timeout=10s]"
            'https://www.worldlingo.com/api/?wl_srclang=en_US&wl_trglang=fr_FR&wl_password=&wl_mimetype=text%2Fhtml&wl_data=this%26nbsp%3BHello%20var%20Word
        End If
        If "mymemory".IndexOf(whichOne) > -1 Then
            mtChannel = 4
            keyName = findIniParam(mtProperties(4).mtDef, "[key=", "]")
            mtProperties(4).mtDef = "" _
                & "[id=MY:MyMemory]" _
                & "[active=no]" _
                & "[url=https://mymemory.translated.net/api/get?de=your@address.com&mt=1&langpair={sl}|{tl}&of=json&q={ss}]" _
                & "[json=translatedText]" _
                & "[key=" & keyName & "]" _
                & "[timeout=10s]" _
                & "[tags=(Q#Q)]"
        End If
        If "modernmt".IndexOf(whichOne) > -1 Then
            mtChannel = 5
            keyName = findIniParam(mtProperties(5).mtDef, "[key=", "]")
            mtProperties(5).mtDef = "" _
                & "[id=MM:Modern MT]" _
                & "[active=no]" _
                & "[url=https://api.modernmt.eu/translate?source={sl}&target={tl}&q={ss}]" _
                & "[header=MMT-ApiKey: {apiKey}]" _
                & "[json=translation]" _
                & "[key=" & keyName & "]" _
                & "[timeout=10s]" _
                & "[tags=(Q#Q)]"
        End If
        If "yandex".IndexOf(whichOne) > -1 Then
            mtChannel = 6
            keyName = findIniParam(mtProperties(6).mtDef, "[key=", "]")
            mtProperties(6).mtDef = "" _
                & "[id=YA:Yandex]" _
                & "[active=no]" _
                & "[url=https://translate.yandex.net/api/v1.5/tr/translate?lang={sl}-{tl}&key={apiKey}&text={ss}]" _
                & "[json=text]" _
                & "[key=" & keyName & "]" _
                & "[timeout=10s]" _
                & "[tags=(Q#Q)]"
        End If
        'ChatGPT 
        If "openai".IndexOf(whichOne) > -1 Then
            mtChannel = 7
            keyName = findIniParam(mtProperties(7).mtDef, "[key=", "]")
            mtProperties(7).mtDef = "" _
                & "[active=no]" _
                & "[id=A1:ChatGPT]" _
                & "[json=message,content]" _
                & "[url=https://api.openai.com/v1/chat/completions] " _
                & "[session=]" _
                & "[header=Content-Type:application/json\nAuthorization: Bearer {apiKey}]" _
                & "[post={\n   ""model"": ""gpt-4o"", ""messages"":\n      &#91;{""role"": ""user"", ""content"": ""{prompt}""}&#93;\n}]" _
                & "[key=" & keyName & "]" _
                & "[timeout=20s]" _
                & "[tags=<img src='#'>]" _
                & "[prompt=" & resetMTmodelPrompt & "]"
        End If
        If "openai".IndexOf(whichOne) > -1 Then
            mtChannel = 8
            ' The base prompt has one colon, just before {ss}, so the extra instruction lands
            ' ahead of the source text. keyName is not re-read for channels 8 and 9, so both reuse
            ' the key just read from channel 7.
            repStr = wReplace(resetMTmodelPrompt, ":", ", using a gender-neutral speech for diversity, equity, inclusiveness:", 0, 0, 0)
            mtProperties(8).mtDef = "" _
                & "[id=A2:GenderX]" _
                & "[active=no]" _
                & "[json=message,content]" _
                & "[url=https://api.openai.com/v1/chat/completions] " _
                & "[session=]" _
                & "[header=Content-Type:application/json\nAuthorization: Bearer {apiKey}]" _
                & "[post={\n   ""model"": ""gpt-4o"", ""messages"":\n      &#91;{""role"": ""user"", ""content"": ""{prompt}""}&#93;\n}]" _
                & "[key=" & keyName & "]" _
                & "[timeout=20s]" _
                & "[tags=<img src='#'>]" _
                & "[prompt=" & repStr & "]"
        End If
        'use casual speech
        If "openai".IndexOf(whichOne) > -1 Then
            mtChannel = 9
            repStr = wReplace(resetMTmodelPrompt, ":", ", use casual speech:", 0, 0, 0)
            mtProperties(9).mtDef = "" _
                & "[id=A3:Casual]" _
                & "[active=no]" _
                & "[json=message,content]" _
                & "[url=https://api.openai.com/v1/chat/completions] " _
                & "[session=]" _
                & "[header=Content-Type:application/json\nAuthorization: Bearer {apiKey}]" _
                & "[post={\n   ""model"": ""gpt-4o"", ""messages"":\n      &#91;{""role"": ""user"", ""content"": ""{prompt}""}&#93;\n}]" _
                & "[key=" & keyName & "]" _
                & "[timeout=20s]" _
                & "[tags=<img src='#'>]" _
                & "[prompt=" & repStr & "]"
        End If
        'Anthropic Claude 
        If "claude".IndexOf(whichOne) > -1 Then
            mtChannel = 10
            keyName = findIniParam(mtProperties(10).mtDef, "[key=", "]")
            mtProperties(10).mtDef = "" _
                & "[id=CL:Anthropic]" _
                & "[active=no]" _
                & "[json=text,text]" _
                & "[url=https://api.anthropic.com/v1/messages]" _
                & "[session=]" _
                & "[header=x-api-key:{apiKey}\nContent-Type: application/json\nanthropic-version: 2023-06-01]" _
                & "[post={\n   ""model"": ""claude-sonnet-5"", ""messages"":\n      &#91;{""role"": ""user"", ""content"": ""{prompt}""}&#93;,\n   ""max_tokens"":1024\n}]" _
                & "[timeout=20s]" _
                & "[tags=<img src='#'>]" _
                & "[key=" & keyName & "]" _
                & "[prompt=" & resetMTmodelPrompt & "]"
        End If

        'Grok - X1 MT model 
        If "grok".IndexOf(whichOne) > -1 Then
            mtChannel = 11
            keyName = findIniParam(mtProperties(11).mtDef, "[key=", "]")
            mtProperties(11).mtDef = "" _
                & "[id=GR:Grok]" _
                & "[active=no]" _
                & "[json=message,content]" _
                & "[header=Content-Type: application/json\nAuthorization: Bearer {apiKey}\naccept: application/json]" _
                & "[url=https://api.x.ai/v1/chat/completions] " _
                & "[post={\n   ""messages"":\n      &#91;{""role"": ""user"", ""content"": ""{prompt}""}&#93;,\n   ""model"": ""grok-3"", ""temperature"": 0.2, ""max_tokens"": -1\n}]" _
                & "[key=" & keyName & "]" _
                & "[timeout=10s]" _
                & "[tags=<img src='#'>]" _
                & "[prompt=" & resetMTmodelPrompt & "]"
        End If

        'deepseek
        If "deepseek".IndexOf(whichOne) > -1 Then
            mtChannel = 12
            keyName = findIniParam(mtProperties(12).mtDef, "[key=", "]")
            mtProperties(12).mtDef = "" _
                & "[id=DS:DeepSeek]" _
                & "[active=no]" _
                & "[json=message,content]" _
                & "[header=Content-Type: application/json\nAuthorization: Bearer {apiKey}\naccept: application/json]" _
                & "[url=https://api.deepseek.com/chat/completions] " _
                & "[post={\n   ""messages"":\n      &#91;{""role"": ""user"", ""content"": ""{prompt}""}&#93;,\n   ""model"": ""deepseek-chat"", ""temperature"": 0.2, ""max_tokens"": -1\n}]" _
                & "[key=" & keyName & "]" _
                & "[timeout=20s]" _
                & "[tags=<img src='#'>]" _
                & "[prompt=" & resetMTmodelPrompt & "]"
        End If

        ' A full reset also blanks channels 13 to 19. It then clears the parsed fields of all 20
        ' channels so that getMTparameters rebuilds them from the definitions.
        If whichOne.Length < 1 Then
            For mtChannel = 13 To 19
                mtProperties(mtChannel).mtDef = ""
            Next
            For mtChannel = 0 To 19
                mtProperties(mtChannel).mtName = ""
                mtProperties(mtChannel).mtUrl = ""
                mtProperties(mtChannel).mtTimeOut = ""
                mtProperties(mtChannel).mtHeader = ""
                mtProperties(mtChannel).mtPost = ""
                mtProperties(mtChannel).mtSession = ""
                getMTparameters()
            Next
        Else
            ' Only the channel left in mtChannel by the last matching block has its mtUrl cleared
            ' before getMTparameters runs.
            mtProperties(mtChannel).mtUrl = ""
            getMTparameters()
        End If
    End Sub

    ''' <summary>
    ''' Being an Async Sub, this returns to the caller at the first Await, and the result can only
    ''' be seen through the flObject fields of the channel. The channel is copied from mtChannel
    ''' before awaiting, so changing mtChannel during the request does not redirect the result.
    ''' </summary>
    Public Async Sub requestHttpAsyncGET(theUrl As String)
        ' set mtchannel before calling this sub 
        Dim channelIndex As Integer = mtChannel
        Try
            'MULTIPLE GET REQUESTS ON THE SAME URL DEADLOCK THE HANDLER! 
            Using response As HttpResponseMessage = Await flObject(channelIndex).bHttpClient.GetAsync(theUrl)
                ' GetAsync does not throw on an HTTP error status, so an error reply's body is
                ' stored in bDataReturn as well.
                If response IsNot Nothing Then
                    flObject(channelIndex).bDataReturn = response.Content.ReadAsStringAsync().Result
                Else
                    flObject(channelIndex).bDataReturn = ""
                End If
            End Using
        Catch ex As Exception
            ' On failure the channel is marked with status -2, its client is disposed, and
            ' bDataReturn becomes Nothing. Nothing marks an exception, while "" marks a missing
            ' response.
            flObject(channelIndex).bStatus = -2
            httpClientDispose(channelIndex)
            flObject(channelIndex).bDataReturn = Nothing
            debugReport("Error in HTTP request: " & ex.StackTrace & w1310 & ex.ToString, "")
        End Try
    End Sub

    ''' <summary>
    ''' Works like requestHttpAsyncGET but sends content as the request body. The channel is
    ''' captured from mtChannel at the call, and the reply or failure is reported through the same
    ''' flObject fields.
    ''' </summary>
    Public Async Sub requestHttpAsyncPOST(theUrl As String, content As StringContent)
        ' set mtchannel before calling this sub 
        Dim channelIndex As Integer = mtChannel
        Try
            Dim request As New HttpRequestMessage(HttpMethod.Post, theUrl)
            request.Content = content 'HttpContent object

            'MULTIPLE GET REQUESTS ON THE SAME URL DEADLOCK THE HANDLER! 
            Using response As HttpResponseMessage = Await flObject(channelIndex).bHttpClient.PostAsync(theUrl, content)
                ' The body is stored whatever the HTTP status, as PostAsync does not throw on an
                ' error status.
                If response IsNot Nothing Then
                    flObject(channelIndex).bDataReturn = response.Content.ReadAsStringAsync().Result
                Else
                    flObject(channelIndex).bDataReturn = ""
                End If
            End Using
        Catch ex As Exception
            ' Same failure marking as the GET sub: status -2, the client disposed, and bDataReturn
            ' set to Nothing.
            flObject(channelIndex).bStatus = -2
            httpClientDispose(channelIndex)
            flObject(channelIndex).bDataReturn = Nothing
            debugReport("Error in HTTP request: " & ex.StackTrace & w1310 & ex.ToString, "")
        End Try
    End Sub



End Module
