' Builds the language codes and names that go into machine-translation request templates, and
' turns a raw translation server reply into the text stored as an MT suggestion. getLanguageList
' supplies one comma-separated table of a code, a name and a trailing digit per entry.
' makeLanguageCode searches it for language names when the engine definition is an AI endpoint,
' and getLanguageModel reads the digit as each side's language family. makeShortLang must run
' before these lookups, because they read the two-letter b2SrcLng and b2TrgLng it writes into the
' flObject entry at fileChannel; getLanguageModel calls it first. getMachineTranslate consumes the
' reply stored for mtChannel, cleans it, extracts the translation through the configured JSON keys
' with instrJsonKey, and leaves its result in mtTUs and MTstatus.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Imports System.Security
Imports System.Net.Mail

Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Partial Module MachineTranslation

    ''' <summary>
    ''' Every entry is preceded by a comma and has the form "code Name" with a single digit glued to
    ''' the end of the name, so callers find an entry by searching for "," plus a code prefix and
    ''' read the name or digit up to the next comma; the final ",2," ends the table with a comma.
    ''' </summary>
    Public Function getLanguageList() As String
        Dim xLang As String = ",ab-RU Abkhaz2,aa-ET Afar2,af-ZA Afrikaans1,ak Akan2,sq-SQ Albanian1,am-ET Amharic2,grc* Ancient Greek2,ar Arabic2,ar-AE Arabic (UAE)2,ar-BH Arabic (Bahrein)2,ar-DZ Arabic (Algeria)2,ar-EG Arabic (Egypt)2,ar-IQ Arabic (Iraq)2,ar-JO Arabic (Jordan)2,ar-KW Arabic (Kuwait)2,ar-LB Arabic (Lebanon)2,ar-LY Arabic (Lybia)2,ar-MA Arabic (Morocco)2,ar-OM Arabic (Oman)2,ar-QA Arabic (Quatar)2,ar-SA Arabic (Saudi Arabia)2,ar-SY Arabic (Syria)2,ar-TU Arabic (Tunisia)2,ar-YE Arabic (Yemen)2,hy-AM Armenian2,as-IN Assamese2,st-ES Asturian2,ae-IR Avestan2,ay-BO Aymara2,az-AZ Azerbaidjani2,ba-RU Bashkir2,eu-ES Basque0,be-BY Belarusian2,bn-IN Bengali2,al-IR Bhutani2,bh-IN Bihari2,bi-VU Bislama2,bs-BA Bosnian2,bs-BS Bosnian (Cyr.)2,br-FR Breton0,bg-BG Bulgarian2,my-BU Burmese2,ca-AD Catalan1,ch-US Chamorro2,ce-RU Chechen2,ny-MW Chichewa2,zh-CN Chinese PRC3,zh-HK Chinese HK3,zh-SG Chinese Sing3,zh-TW Chinese Taiwan3,cv-RU Chuvash2,kw-GB Cornish2,co-FR Corsican0,hr-BA Croatian (B. & H.)2,hr-HR Croatian (Croatia)2,cs-CZ Czech1,da-DK Danish1,rs-AF Dari2,dv-MV Dihevi (Maldives)2,dv-IN Divehi2,nl-BE Dutch (Belgium)0,nl-NL Dutch(Netherlands)0,dz-BT Dzongkha2,en English0,en-US English (USA)0,en-GB English (UK)0,en-AU English (Australia)0,en-BZ English (Belize)0,en-CA (Canada)0,en-IE English (Ireland)0,en-JM English (Jamaica)0,en-NZ English(New Zealand)0,en-TT English (Trinidad)0,en-ZA English(South Africa)0,eo-01 Esperanto0,et-EE Estonian1,fo-FO Faroese1,fa-IR Farsi2,fj-FJ Fijian1,fi-FI Finnish1,nl-BE Flemish1,fr French1,fr-FR French (France)1,fr-BE French (Belgium)1,fr-CA French (Canada)1,fr-CH French (Switzerland)1,fr-LU French (Luxembourg)1,"
        xLang &= "fy-NL Frisian1,gl-ES Galician1,ka-GE Georgian2,de German1,de-DE German (Germany)1,de-AT German (Austria)1,de-LI German(Liechtenstein)1,de-LU German(Luxembourg)1,de-CH German(Switzerland)1,el-GR Greek2,kl-GL Greenlandic1,gn-PY Guarani2,gu-IN Gujarati2,ht-HT Haitian2,ha-NG Hausa2,he-IL Hebrew2,hz-01 Herero2,hi-IN Hindi2,ho-01 Hiri Motu2,hu-HU Hungarian1,is-IS Icelandic1,io-01 Ido2,id-ID Indonesian2,iu-CA Inuktitut2,ik-01 Inupiaq2,ga-IE Irish0,it-IT Italian (Italy)0,it-CH Italian(Switzerland)0,ja-JP Japanese3,jv-ID Javanese2,kl-01 Kalaallisut2,kn-IN Kannada2,ks-IN Kashmiri2,kk-KZ Kazakh2,km-KH Khmer2,kg-CG Kikongo1,rw-RW Kinyarwanda1,ky-KG Kirghiz2,sw-KE Kiswahili1,kv-01 Komi1,ok-IN Konkani1,ko-KR Korean2,ku-TR Kurdish2,lo-LA Lao1,lo-LA Laotian1,la-01 Latin0,lv-LV Latvian1,li-LU Limburgish1,ln-CG Lingala1,lt-LT Lithuanian1,lb-LU Luxembourgish1,mk-MK Macedonian2,mg-MG Malagasy2,ms-BN Malay (Brunei)2,ms-MY Malay (Malaysia)2,ml-IN Malayalam2,mt-MT Maltese2,gv-GB Manx2,mi-NZ Maori1,mr-IN Marathi2,mh-MH Marshallese1,mo-MD Moldavian2,mn-MN Mongolian2,la-ME Montenegrin1,na-NR Nauru1,nd-ZW Ndebele1,ng-NA Ndonga1,ne-NP Nepali2,ns-ZA Northern Sotho1,no-NO Norwegian1,oc-FR Occitan0,or-IN Oriya1,om-ET Oromo1,os-01 Ossetian2,pi-01 Pali2,pa-IN Panjabi/Punjabi2,fa-IR Persian2,pl-PL Polish1,pt-PT (Portugal)0,pt-BR Brazilian Portuguese1,ps-AF Pushto/Pashto2,qu-PE Quechua (Bolivia)1,qu-EC Quechua (Ecuador)1,qu-PE Quechua (Peru)1,"
        xLang &= "rm-CH Rhaeto-Romance0,ro-RO Romanian1,rn-BI Rundi1,ru-RU Russian2,se-FI Sami (Finland)1,se-NO Sami (Norway)1,se-SE Sami (Sweden)1,sm-WS Samoan1,sg-CF Sango1,sa-IN Sanskrit2,sc-IT Sardinian0,gd-GB Scottish0,sr-BA Serbian (B & H)2,sr-YU Serbian (S & M)2,tn-ZA Setswana1,sn-SW Shona1,sd-PK Sindhi2,si-LK Singhalese2,si-IN Sinhalese2,sk-SK Slovak1,sl-SI Slovenian1,so-SO Somali1,sb-DE Sorbian2,sb-DE Sorbian2,es Spanish1,es-ES Spanish (Spain)1,es-AR Spanish (Argentina)1,es-BO Spanish (Bolivia)1,es-CL Spanish (Chile)1,es-CO Spanish (Colombia)1,es-CR Spanish (Costa Rica)1,es-DO Spanish (Dominican Rep.)1,es-EC Spanish (Ecuador)1,es-GT Spanish (Guatemala)1,es-HN Spanish (Honduras)1,es-MX Spanish (Mexico)1,es-NI Spanish (Nicaragua)1,es-PA Spanish (Panama)1,es-PE Spanish (Peru)1,es-PR Spanish (Puerto-Rico)1,es-PY Spanish (Paraguay)1,es-SV Spanish (El Salvador)2,es-UY Spanish (Uruguay)2,es-VE Spanish (Venezuela)2,pd-SD Sudanese2,su-IN Sundanese2,sw-KE Swahili (Kenya)1,sv-SE Swedish1,sv-FI Swedish (Finn)1,yr-TR Syriac2,tl-PH Tagalog1,ty-FR Tahitian1,tg-TJ Tajik2,ta-IN Tamil2,tt-RU Tatar2,te-IN Telugu2,et-ID Tetum2,th-TH Thai2,bo-CN Tibetan2,ti-ET Tigrinya1,to-TO Tonga1,ts-ZA Tsonga1,tn-BW Tswana1,tr-TR Turkish1,tk-TM Turkmen2,tw-01 Twi1,ug-01 Uighur2,uk-UA Ukrainian2,ur-PK Urdu2,ug-CN Uyghur2,uz-UZ Uzbek2,vi-VN Vietnamese1,vo-01 Volapük2,wa-BE Walloon1,cy-GB Welsh1,wo-01 Wolof2,xh-ZA Xhosa1,yi-01 Yiddish1,yo-NG Yoruba2,zu-ZA Zulu1,2,"
        Return xLang
    End Function

    ''' <summary>
    ''' Matching is a case-insensitive substring test on the whole definition string, so any of the
    ''' four markers anywhere in it makes the engine count as AI.
    ''' </summary>
    Public Function isAI(ByVal theDef As String) As Boolean
        If theDef.IndexOf("openai.com", 0, StringComparison.OrdinalIgnoreCase) > -1 Or theDef.IndexOf("anthropic", 0, StringComparison.OrdinalIgnoreCase) > -1 Or theDef.IndexOf("api.x.ai", 0, StringComparison.OrdinalIgnoreCase) > -1 Or theDef.IndexOf("deepseek", 0, StringComparison.OrdinalIgnoreCase) > -1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' mtConnection is edited in place; a language shorter than two characters (Nothing counts as
    ''' empty) leaves it untouched.
    ''' </summary>
    Public Sub makeLanguageCode(ByRef mtConnection As String, theCode As String, theLanguage As String)
        Dim idx As Integer, idx2 As Integer, aa As String = "", da As String = ""
        If theLanguage Is Nothing Then theLanguage = ""
        If theLanguage.Length < 2 Then Return
        ' For AI engines the placeholders {sl} and {tl} get full language names taken from the
        ' table, theCode is not substituted, and the method returns early.
        If isAI(mtProperties(mtChannel).mtDef) Then
            aa = getLanguageList()
            ' idx is the 1-based position of the matching comma; for "de" it finds ",de German1,"
            ' because that entry comes before ",de-DE".
            idx = aa.IndexOf("," & wMid(flObject(fileChannel).b2SrcLng, 1, 5), 0, StringComparison.OrdinalIgnoreCase) + 1
            If idx > 0 Then
                idx2 = aa.IndexOf(" ", idx - 1) + 1
                ' If the first space is more than seven characters past the comma, the name is
                ' assumed to start four characters after the comma.
                If idx2 > idx + 7 Then idx2 = idx + 4
                If idx2 = 0 Then idx2 = idx
                ' Traced for "de": the 32 characters after the space start with "German1,de-DE",
                ' the comma is the 8th character, and keeping idx - 2 = 6 characters gives
                ' "German", so the trailing family digit is dropped.
                da = wMid(aa, idx2 + 1, 32)
                idx = da.IndexOf(",") + 1
                If idx > 0 Then
                    da = wMid(da, 1, idx - 2)
                    mtConnection = wReplace(mtConnection, "{sl}", da, 0, 0, 0)
                End If
            End If
            ' The target lookup uses only the first two characters of b2TrgLng, so for "zh" it
            ' always finds the first Chinese entry, "zh-CN Chinese PRC3", and yields "Chinese
            ' PRC".
            idx = aa.IndexOf("," & wMid(flObject(fileChannel).b2TrgLng, 1, 2), 0, StringComparison.OrdinalIgnoreCase) + 1
            If idx > 0 Then
                idx2 = aa.IndexOf(" ", idx - 1) + 1
                If idx2 > idx + 7 Then idx2 = idx + 4
                If idx2 = 0 Then idx2 = idx
                da = wMid(aa, idx2 + 1, 32)
                idx = da.IndexOf(",") + 1
                If idx > 0 Then
                    da = wMid(da, 1, idx - 2)
                    mtConnection = wReplace(mtConnection, "{tl}", da, 0, 0, 0)
                End If
            End If
            Return
        End If
        ' Non-AI engines get a lowercase two-letter code by default, which the provider-specific
        ' rules below may widen or reformat.
        da = wMid(theLanguage, 1, 2).ToLower
        ' Any "tw" or "hk" in the full language selects the traditional-script Chinese variant
        ' below.
        Dim isTW As Boolean = theLanguage.IndexOf("tw", StringComparison.OrdinalIgnoreCase) > -1 Or theLanguage.IndexOf("hk", 0, StringComparison.OrdinalIgnoreCase) > -1
        If (mtConnection.IndexOf("google", StringComparison.OrdinalIgnoreCase) > -1 Or mtConnection.IndexOf("worldlingo", StringComparison.OrdinalIgnoreCase) > -1) And da.IndexOf("zh", StringComparison.OrdinalIgnoreCase) > -1 Then
            da = "zh-CN"
            If isTW Then da = "zh-TW"
        End If
        ' A Microsoft URL is also switched from http to https, and its Chinese codes become zh-CHS
        ' or zh-CHT; this runs after the Google rule, so a URL naming both ends with the Microsoft
        ' form.
        If mtConnection.IndexOf("microsoft", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            ReplaceIfFound(mtConnection, "http:", "https:", 1)
            If da.IndexOf("zh", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                da = "zh-CHS"
                If isTW Then da = "zh-CHT"
            End If
        End If
        If mtConnection.IndexOf("worldlingo", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            ' Codes missing from the listed set get a "lwa_" prefix, so "fi" becomes "lwa_fi"
            ' while "zh-cn" passes unchanged.
            If ",de,en,es,fr,it,pt,ru,ja,zh,zh-cn,zh-tw,ko,el,nl,ar,sv,".IndexOf("," & da & ",", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then da = "lwa_" & da
        End If
        ' For DeepL, "de" becomes "DE" and "zh-TW" becomes "ZH-TW".
        If mtConnection.IndexOf("deepl", 0, StringComparison.OrdinalIgnoreCase) > -1 Then da = da.ToUpper
        ReplaceIfFound(mtConnection, theCode, da, 1)
    End Sub

    ''' <summary>
    ''' Padding with "xx" before taking two characters means an empty or Nothing language yields
    ''' "xx" and a one-letter value "d" yields "dx", so both fields always hold exactly two
    ''' characters.
    ''' </summary>
    Public Sub makeShortLang()
        flObject(fileChannel).b2SrcLng = (flObject(fileChannel).bSourceLang & "xx").Substring(0, 2)
        flObject(fileChannel).b2TrgLng = (flObject(fileChannel).bTargetLang & "xx").Substring(0, 2)
    End Sub

    ''' <summary>
    ''' Both families default to 2 when the two-letter code is not in the table, as happens for
    ''' "xx".
    ''' </summary>
    Public Sub getLanguageModel()
        Dim idx As Integer, aa As String = "", idx2 As Integer
        makeShortLang()
        aa = getLanguageList()
        languageFamily(0) = 2 : idx = aa.IndexOf("," & flObject(fileChannel).b2SrcLng, 0, StringComparison.OrdinalIgnoreCase) + 1
        If idx > 0 Then
            ' The search for the closing comma starts inside the code, so idx2 - 1 is the trailing
            ' digit; for ",zh-CN Chinese PRC3," this reads 3.
            idx2 = aa.IndexOf(",", idx + 2 - 1) + 1
            If idx2 > 2 Then languageFamily(0) = wIntVal(wMid(aa, idx2 - 1, 1))
        End If
        idx = aa.IndexOf("," & flObject(fileChannel).b2TrgLng, 0, StringComparison.OrdinalIgnoreCase) + 1
        languageFamily(1) = 2
        If idx > 0 Then
            idx2 = aa.IndexOf(",", idx + 2 - 1) + 1
            If idx2 > 2 Then languageFamily(1) = wIntVal(wMid(aa, idx2 - 1, 1))
        End If
        isAgglutinative = False
        ' The codes are searched in ",de,fi," without commas around them, so only "de" or "fi" on
        ' either side can match a real two-letter code.
        If ",de,fi,".IndexOf(flObject(fileChannel).b2SrcLng) > -1 Or ",de,fi,".IndexOf(flObject(fileChannel).b2TrgLng) > -1 Then isAgglutinative = True
        ' A file name containing "://" switches fileBlockSize to 64000.
        If fileName(fileChannel, 0).IndexOf("://") > -1 Then fileBlockSize = 64000
        languageRuleNoCaps(0) = False
        ' languageRuleNoCaps is set per side, index 0 for source and 1 for target, for ja, ko, zh,
        ' ar and fa only.
        If ",ja,ko,zh,ar,fa,".IndexOf("," & flObject(fileChannel).b2SrcLng & ",", 0, StringComparison.OrdinalIgnoreCase) > -1 Then languageRuleNoCaps(0) = True
        languageRuleNoCaps(1) = False
        If ",ja,ko,zh,ar,fa,".IndexOf("," & flObject(fileChannel).b2TrgLng & ",", 0, StringComparison.OrdinalIgnoreCase) > -1 Then languageRuleNoCaps(1) = True
    End Sub

    Public Function isMTactive(ByVal theChannel As Integer) As Boolean
        ' In minimal setup only freeMTname decides; the length test is needed because IndexOf of
        ' an empty string returns 0, which would otherwise report every engine as active.
        If catMinimalSetup Then Return mtProperties(theChannel).mtDef.IndexOf(freeMTname, 0, StringComparison.OrdinalIgnoreCase) > -1 And freeMTname.Length > 0
        ' An unfilled id of XX or the URL prompt text still present disables the engine before the
        ' "[active=yes" flag, which is matched case-sensitively, is consulted.
        If mtProperties(theChannel).mtDef.IndexOf("id=XX:") > -1 Or mtProperties(theChannel).mtUrl.IndexOf("Please provide the URL") > -1 Then Return False
        Return mtProperties(theChannel).mtDef.IndexOf("[active=yes") > -1
    End Function

    ''' <summary>
    ''' The reply is read from flObject(mtChannel).bDataReturn and cleared at once, so each reply is
    ''' processed only once; every exit leaves mtTUs for the channel empty or filled with a new
    ''' entry.
    ''' </summary>
    Public Sub getMachineTranslate()
        Dim locPos As Integer, idx As Integer = 0, jdx As Integer, thisResponse As String
        Dim theTagID As String = ""
        Dim theTagFullLoc As String = ""
        ' Slots 0 to 5 are cleared, and the key loop below stops at the first slot shorter than
        ' two characters; at most slots 0 to 4 are ever filled, so an empty slot always ends it.
        Dim possibleLocKeys(6) As String
        locPos = 0
        Do While locPos <= 5
            possibleLocKeys(locPos) = ""
            locPos += 1
        Loop
        If flObject(mtChannel).bDataReturn IsNot Nothing Then
            thisResponse = flObject(mtChannel).bDataReturn : flObject(mtChannel).bDataReturn = Nothing
            If thisResponse.Length < 1 Then
                debugReport("The HTTP response was empty.", "")
                MTstatus(mtChannel) = 91 : mtTUs(mtChannel) = "" : Return
            End If
            If isDebugger Then debugReport("The HTTP response was: " & thisResponse, "")
        Else
            ' A missing reply is handed to catTool.warnIfTimeout, and MTstatus is left unchanged.
            catTool.warnIfTimeout() : mtTUs(mtChannel) = "" : Return
        End If
        ' This repairs entities split by a space before the semicolon, e.g. "&lt ;" becomes
        ' "&lt;".
        If thisResponse.IndexOf(" ;") > -1 Then ListReplace(thisResponse, "&lt ;:&lt;,&gt ;:&gt;,&amp ;:&amp;,&quot ;:&quot;", 0)
        If thisResponse.IndexOf(w160 & ";") > -1 Then listReplaceSpecial(thisResponse, "&lt^160;:&lt;,&gt^160;:&gt;,&amp^160;:&amp;,&quot^160;:&quot;", 0)
        ' The reply, with split entities repaired but otherwise raw, is kept in
        ' mtProperties(22).mtName.
        mtProperties(22).mtName = thisResponse
        StripMultipleSpaces(thisResponse)
        convertJsonHTML(thisResponse)
        ' Pairs are "from:to", as in the entity list above: "html\" and "html\n" prefixes are
        ' dropped, "`" and "''" become one quote, "\t" and w10 and w13 are removed, w09 becomes a
        ' space, and spaces just inside brackets and braces are closed up.
        ListReplace(thisResponse, """html\"":,html\n:,`:',''':,'':',\t:," & w09 & ": ," & w10 & w13 & ":," & w10 & ":," & w13 & ":,[ :[,{ :{, ]:], }:}", 0)
        If thisResponse.IndexOf("\u", 0, StringComparison.OrdinalIgnoreCase) > -1 Then catTool.decodeU_encoded(thisResponse)
        ' When the tag placeholder starts with a bracket character and autoMode is 0, the reply's
        ' id is checked against the current entry before anything else is done with it.
        If "<({[".IndexOf(wMid(mtProperties(mtChannel).mtTagPlaceHolder, 1, 1)) > -1 And autoMode = 0 Then
            If thisResponse.IndexOf(" = ") > -1 Then
                ListReplace(thisResponse, "ml id = :ml id=,dy id = :dy id=,", 0)
            End If
            ' theTagID is the text after the first w34 in thisEntryXlfIdx, or after the first
            ' single quote if there is none, cut at the next quote, comma, ">" or space.
            idx = thisEntryXlfIdx.IndexOf(w34) + 1
            If idx = 0 Then idx = thisEntryXlfIdx.IndexOf("'") + 1
            If idx > 0 Then theTagID = wMid(thisEntryXlfIdx, idx + 1, -1) : truncateStrList(theTagID, w34 & ",',> ", CompareMethod.Binary)
            idx = thisResponse.IndexOf("<html id=", 0, StringComparison.OrdinalIgnoreCase) + 1
            If idx = 0 Then idx = thisResponse.IndexOf("<body id=", 0, StringComparison.OrdinalIgnoreCase) + 1
            If idx = 0 Then idx = thisResponse.IndexOf("<?xml id=", 0, StringComparison.OrdinalIgnoreCase) + 1
            If idx > 0 Then
                ' Nine characters are skipped to pass "<html id=", "<body id=" or "<?xml id=",
                ' plus one more when a quote or space follows; up to 12 characters are then taken
                ' and cut at the first quote, comma, ">" or space.
                If ("' " & w34).IndexOf(wMid(thisResponse, idx + 9, 1)) > -1 Then idx += 1
                theTagFullLoc = wMid(thisResponse, idx + 9, 12) : truncateStrList(theTagFullLoc, w34 & ",',> ", CompareMethod.Binary)
            Else
                idx = thisResponse.IndexOf("(Z0", 0, StringComparison.OrdinalIgnoreCase) + 1
                If idx > 0 Then jdx = thisResponse.IndexOf(")", idx - 1) + 1 Else jdx = 0
                ' The location is the text after "(Z0" up to but not including the character just
                ' before ")"; the whole "(Z0...)" marker is then removed from the reply so it
                ' cannot reach the translation.
                If idx > 0 And jdx > idx + 4 Then theTagFullLoc = wMid(thisResponse, idx + 3, jdx - idx - 4) : thisResponse = wReplace(thisResponse, wMid(thisResponse, idx, jdx - idx + 1), "", 0, 0, 0)
            End If
            If theTagID.Length > 0 And theTagFullLoc.Length > 0 Then
                ' If the reply's location does not contain the current entry's id, the reply is
                ' discarded with status 1.
                If theTagFullLoc.IndexOf(theTagID) = -1 Then MTstatus(mtChannel) = 1 : mtTUs(mtChannel) = "" : Return
            End If
        End If
        If mtProperties(mtChannel).mtJson.Length > 0 Then
            If thisResponse.IndexOf(": """) > -1 Then thisResponse = wReplace(thisResponse, ": """, ":""", 0, 0, 0)
            If thisResponse.IndexOf(" :""") > -1 Then thisResponse = wReplace(thisResponse, " :""", ":""", 0, 0, 0)
            idx = thisResponse.IndexOf(""" :") + 1 : jdx = 0 : locPos = 0
            ' Each unescaped `" :` has its space overwritten with w06 rather than deleted, so the
            ' positions used by the next search stay valid; all markers are removed afterwards.
            ' The scan stops after 32 hits or at a match in the first two characters.
            Do While idx > 2 And jdx < 32
                If wMid(thisResponse, idx - 1, 1) <> "\" Then writeToString(thisResponse, idx + 1, 1, w06) : locPos += 1
                idx = thisResponse.IndexOf(""" :", idx + 2 - 1) + 1 : jdx += 1
            Loop
            If locPos > 0 Then thisResponse = wReplace(thisResponse, w06, "", 0, 0, 0)
        End If
        If mtProperties(mtChannel).mtJson.Length < 1 Then
            ' Without JSON keys the reply's first character is dropped.
            thisResponse = wMid(thisResponse, 2, -1)
        Else
            ' Runs of three or four backslashes collapse to a single one, so escaped backslashes
            ' in JSON are reduced before the values are extracted.
            If thisResponse.IndexOf("\\\\") > -1 Then thisResponse = wReplace(thisResponse, "\\\\", "\", 0, 0, 0)
            If thisResponse.IndexOf("\\\") > -1 Then thisResponse = wReplace(thisResponse, "\\\", "\", 0, 0, 0)
        End If
        If Not keepInlineHTMLinHTTPreply Then
            ' Literal "\n" escapes become real w10 breaks here, since raw w10 characters were
            ' removed earlier; the later "Note" test depends on these.
            ListReplace(thisResponse, "\r:,\n:" & w10 & ",<p>:,</p>:,<br>:,<br/>:", 1)
            If thisResponse.IndexOf("\u00A0", 0, StringComparison.OrdinalIgnoreCase) > -1 Then thisResponse = wReplace(thisResponse, "\u00A0", " ", 0, 0, 1)
        Else
            ' With inline HTML kept, an escaped no-break space is turned into "<br>" instead of a
            ' space.
            ReplaceIfFound(thisResponse, "\u00A0", "<br>", 1)
        End If
        If mtProperties(mtChannel).mtJson.Length > 0 Then
            ' mtJson holds one key or two comma-separated keys, and the three common names
            ' translatedText, translated_text and translation are always appended after them.
            idx = mtProperties(mtChannel).mtJson.IndexOf(",") + 1
            If idx > 0 Then
                possibleLocKeys(0) = wMid(mtProperties(mtChannel).mtJson, 1, idx - 1).Trim
                possibleLocKeys(1) = wMid(mtProperties(mtChannel).mtJson, idx + 1, -1).Trim : jdx = 2
            Else
                possibleLocKeys(0) = mtProperties(mtChannel).mtJson.Trim : jdx = 1
            End If
            possibleLocKeys(jdx) = "translatedText" : possibleLocKeys(jdx + 1) = "translated_text" : possibleLocKeys(jdx + 2) = "translation"
        Else
            possibleLocKeys(0) = ""
        End If
        locPos = 0
        ' Keys are applied in order and each successful match narrows the reply to what follows
        ' that key, so a later key is only searched inside the value of an earlier one.
        Do While possibleLocKeys(locPos).Length > 1
            idx = instrJsonKey(thisResponse, possibleLocKeys(locPos))
            ' idx + key length + 2 is the character just after the key's closing quote, usually
            ' the colon, which the trimming below removes.
            If idx > 0 Then thisResponse = wMid(thisResponse, idx + possibleLocKeys(locPos).Length + 2, -1).Trim
            locPos += 1
        Loop
        If possibleLocKeys(0).Length > 0 Then
            trimWhiteSpaces(thisResponse, ":'[]\{}""", 0)
            ' A "json {" or "json{" prefix is removed when "json" appears within the first eleven
            ' characters.
            idx = thisResponse.IndexOf("json") + 1
            If idx > 0 And idx < 12 Then
                ReplaceIfFound(thisResponse, "json {", "", 0)
                ReplaceIfFound(thisResponse, "json{", "", 0)
            End If
            ' The value is cut at the first `"}` that lies past position 4.
            idx = thisResponse.IndexOf("""}") + 1
            If idx > 4 Then thisResponse = wMid(thisResponse, 1, idx - 1)
            idx = thisResponse.IndexOf("""html", 0, StringComparison.OrdinalIgnoreCase) + 1
            If idx > 0 And idx < 12 Then thisResponse = wMid(thisResponse, idx + 5, -1)
            trimWhiteSpaces(thisResponse, ":'[]{}\""", 0)
            idx = thisResponse.IndexOf(w34) + 1 : jdx = 0
            Do While idx > 0
                If idx > 1 Then
                    If wMid(thisResponse, idx - 1, 1) <> "\" Then
                        jdx = idx : Exit Do
                    End If
                Else
                    Exit Do
                End If
                jdx = 0 : idx = thisResponse.IndexOf(w34, idx) + 1
            Loop
            If jdx > 1 Then thisResponse = wMid(thisResponse, 1, jdx - 1)
            thisResponse = wReplace(thisResponse, "\""", w34, 0, 0, 0)
            trimWhiteSpaces(thisResponse, ":'[]{}\""", 0)
        End If
        idx = 0 : theTagID = ""
        ' When the reply contains a whole HTML page, the tag that follows "<html ...>" is skipped
        ' and the last tag before "</html" is cut off, and the body or html element is then
        ' extracted.
        If thisResponse.IndexOf("<body", 0, StringComparison.OrdinalIgnoreCase) > -1 Or thisResponse.IndexOf("<html", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            jdx = thisResponse.IndexOf("<html", 0, StringComparison.OrdinalIgnoreCase) + 1
            locPos = 0
            If jdx > 0 Then
                'first cleanup pure HTML
                idx = thisResponse.IndexOf(">", jdx - 1) + 1
                ' The "<html" tag must close within the first third of the reply, and the tag
                ' after it must end before three quarters of its length, or no cut is made.
                If idx > jdx And idx < thisResponse.Length / 3 Then locPos = thisResponse.IndexOf("<", idx - 1) + 1
                If locPos > 0 Then locPos = thisResponse.IndexOf(">", locPos - 1) + 1
                If locPos > thisResponse.Length * 0.75 Then locPos = 0
                If locPos > 0 Then
                    thisResponse = wMid(thisResponse, locPos + 1, -1)
                    jdx = thisResponse.LastIndexOf("</html", StringComparison.OrdinalIgnoreCase) + 1
                    If jdx > 1 Then jdx = thisResponse.LastIndexOf("<", jdx - 1 - 1) + 1
                    If jdx > 0 Then thisResponse = wMid(thisResponse, 1, jdx - 1)
                End If
            End If
            theTagID = grabPairedTag(thisResponse, "<body", 1, 1, True)
            If theTagID.Length = 0 Then
                theTagID = grabPairedTag(thisResponse, "<html", 1, 1, True)
                If theTagID.Length > 0 Then thisResponse = theTagID
                ' idx = 1 marks that no body element was found, which forces the paragraph-tag
                ' removal and entity decoding below even when the engine definition does not
                ' mention html.
                idx = 1
            Else
                thisResponse = theTagID
            End If
        End If
        If idx = 1 Or mtProperties(mtChannel).mtDef.IndexOf("html", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            idx = 0
            ' At most 256 "<p" tags are removed, one per pass, and nothing is removed while inline
            ' HTML is kept.
            Do While idx < 256 And Not keepInlineHTMLinHTTPreply
                theTagID = grabTag(thisResponse, "<p", 1, 1, 1)
                If theTagID.Length < 3 Then Exit Do
                thisResponse = wReplace(thisResponse, theTagID, "", 0, 0, 0)
                idx += 1
            Loop
            ListReplace(thisResponse, "&quot;:" & w34 & ",&amp;:&,&lt;:<,&gt;:>", 0)
        End If
        If Not keepInlineHTMLinHTTPreply Then
            idx = thisResponse.IndexOf(w10 & "Note") + 1
            ' For Anthropic engines, a line starting "Note" that begins past the middle is dropped
            ' together with everything after it; in a 100-character reply a "Note" at position 60
            ' is past 52 and is cut.
            If idx > thisResponse.Length / 2 + 2 And mtProperties(mtChannel).mtDef.IndexOf("anthropic.com", 0, StringComparison.OrdinalIgnoreCase) > -1 Then thisResponse = wMid(thisResponse, 1, idx - 1)
            If thisResponse.IndexOf(w10) > -1 Then thisResponse = wReplace(thisResponse, w10, "", 0, 0, 0)
            thisResponse = catTool.restoreTagsAfterMT(thisResponse)
            trimWhiteSpaces(thisResponse, "", 0)
            convertXml2Text(thisResponse, True)
            If thisResponse.IndexOf(">", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                ' Up to the first three characters of mtTagPlaceHolder are tested, and an empty one is skipped.
                If (mtProperties(mtChannel).mtTagPlaceHolder.Length > 0 AndAlso thisResponse.IndexOf(wMid(mtProperties(mtChannel).mtTagPlaceHolder, 1, 3), 0, StringComparison.OrdinalIgnoreCase) > -1) Or thisResponse.IndexOf("<b", 0, StringComparison.OrdinalIgnoreCase) > -1 Then thisResponse = convertHTML2Text(thisResponse)
            End If
        End If
        ' An empty result becomes one space, which fails the length test below, so no new MT entry
        ' is stored for it.
        If thisResponse.Length < 1 Then thisResponse = " "
        ' Because status 3 is set here whenever autoMode is 0, the error texts below can only
        ' replace the reply when autoMode is nonzero.
        If autoMode = 0 Then MTstatus(mtChannel) = 3
        debugReport("After analysis, the HTTP response was reduced to: " & thisResponse, "")
        If MTstatus(mtChannel) > 89 Then
            If MTstatus(mtChannel) = 91 Then thisResponse = "The server's response was empty." & ChrW(&H2006) & "  "
            If MTstatus(mtChannel) = 90 Then thisResponse = "The server timed out." & ChrW(&H2006) & "  "
            If MTstatus(mtChannel) = 92 Then thisResponse = "There was an HTTP error." & ChrW(&H2006) & "  "
        End If
        If thisResponse.Length > 1 Then
            ' While firstMTindex still holds 50, it takes the first channel that produces a
            ' result.
            If firstMTindex = 50 Then firstMTindex = mtChannel
            ' The stored entry is "MT ", the engine's visible name, a space and the text, then w03
            ' and the generic unit built by catTool.makeGenericTU.
            mtTUs(mtChannel) = "MT " & mtProperties(mtChannel).mtVisibleName & " " & thisResponse & w03 & catTool.makeGenericTU(thisResponse, "MT!")
        End If
    End Sub

    ''' <summary>
    ''' Returns the 1-based position of the quoted key, case-insensitively, also accepting a
    ''' backslash-escaped closing quote. An XML-style &lt;key&gt; instead narrows theMTedSeg in
    ''' place to the element's content and returns 0, so the caller does no further slicing.
    ''' </summary>
    Public Function instrJsonKey(ByRef theMTedSeg As String, ByVal theKey As String) As Integer
        Dim idx As Integer = theMTedSeg.IndexOf(w34 & theKey & w34, 0, StringComparison.OrdinalIgnoreCase) + 1
        If idx = 0 Then idx = theMTedSeg.IndexOf(w34 & theKey & "\" & w34, 0, StringComparison.OrdinalIgnoreCase) + 1
        If idx = 0 Then
            ' For key "translation", "<translation>Hallo</translation>" leaves theMTedSeg as
            ' "Hallo"; this tag search is case-sensitive, unlike the quoted form.
            idx = theMTedSeg.IndexOf("<" & theKey & ">") + 1
            If idx > 0 Then theMTedSeg = wMid(theMTedSeg, idx + theKey.Length + 2, -1) : truncateStr(theMTedSeg, "</" & theKey & ">", 0, 0)
            idx = 0
        End If
        Return idx
    End Function


    ''' <summary>
    ''' Returns the string value of the first key in the comma-separated list that occurs as
    ''' `"key":`, or an empty string when none does.
    ''' </summary>
    Public Function getJsonKey(ByVal theText As String, ByVal possibleKeys As String) As String
        zh = possibleKeys.Split(","c)
        If theText.IndexOf("\" & w34) > -1 Then theText = wReplace(theText, "\" & w34, w34, 0, 0, 0)
        If theText.IndexOf(w34 & " :") > -1 Then theText = wReplace(theText, w34 & " :", w34 & ":", 0, 0, 0)
        Dim jdx As Integer, idx As Integer
        For idx = 0 To zh.Length - 1
            jdx = 0
            ' A key not found as written is retried with underscores removed, so "translated_text"
            ' also matches "translatedtext"; the stripped form stays in zh.
            jdx = theText.IndexOf(w34 & zh(idx) & w34 & ":", 0, StringComparison.OrdinalIgnoreCase) + 1
            If jdx = 0 Then
                zh(idx) = wReplace(zh(idx), "_", "", 0, 0, 0)
                jdx = theText.IndexOf(w34 & zh(idx) & w34 & ":", 0, StringComparison.OrdinalIgnoreCase) + 1
            End If
            ' The value starts at jdx + key length + 4, past the quote, key, quote, colon and
            ' opening quote: in `{"translated_text":"Hola"}` that is position 21, and cutting at
            ' the next quote returns "Hola".
            If jdx > 0 Then possibleKeys = wMid(theText, jdx + zh(idx).Length + 4, -1) : truncateStr(possibleKeys, w34, 0, 0) : Return possibleKeys
        Next
        Return ""
    End Function

End Module
