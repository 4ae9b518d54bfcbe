' Maps configured language codes into machine-translation request strings, and reduces the HTTP
' replies those services send back to a stored translation unit. getLanguageList supplies one
' comma-delimited table. makeLanguageCode reads language names from it, and getLanguageModel reads
' each entry's trailing digit. getLanguageModel calls makeShortLang to fill the two-character
' b2SrcLng and b2TrgLng, which makeLanguageCode also reads for AI channels. getMachineTranslate
' consumes flObject(mtChannel).bDataReturn, strips escaping, JSON wrappers, HTML and entities, and
' uses instrJsonKey to walk configured JSON keys down to the translated text, which it stores in
' mtTUs with a status in MTstatus.
Partial Public Module MachineTranslation


  ''' <summary>
  ''' The table is one string with a leading comma. Each entry is a code, a space, a display name
  ''' and one trailing digit before the next comma, so a lookup searches for "," plus a code and
  ''' reads either the name or that last digit. Some codes appear more than once (fa-IR, nl-BE,
  ''' lo-LA, sb-DE), and a lookup only ever finds the first one.
  ''' </summary>
  Function getLanguageList() As String
    getLanguageList = ",ab-RU Abkhaz2,aa-ET Afar2,af-ZA Afrikaans1,ak Akan2,sq-SQ Albanian1,am-ET Amharic2,grc* Ancient Greek2,ar Arabic2,ar-AE Arabic (UAE)2,ar-BH Arabic (Bahrein)2," &
        "ar-DZ Arabic (Algeria)2,ar-EG Arabic (Egypt)2,ar-IQ Arabic (Iraq)2,ar-JO Arabic (Jordan)2,ar-KW Arabic (Kuwait)2,ar-LB Arabic (Lebanon)2,ar-LY Arabic (Lybia)2," &
        "ar-MA Arabic (Morocco)2,ar-OM Arabic (Oman)2,ar-QA Arabic (Quatar)2,ar-SA Arabic (Saudi Arabia)2,ar-SY Arabic (Syria)2,ar-TU Arabic (Tunisia)2,ar-YE Arabic (Yemen)2," &
        "hy-AM Armenian2,as-IN Assamese2,st-ES Asturian2,ae-IR Avestan2,ay-BO Aymara2,az-AZ Azerbaidjani2,ba-RU Bashkir2,eu-ES Basque0,be-BY Belarusian2,bn-IN Bengali2,al-IR Bhutani2,bh-IN Bihari2,bi-VU Bislama2," &
        "bs-BA Bosnian2,bs-BS Bosnian (Cyr.)2,br-FR Breton0,bg-BG Bulgarian2,my-BU Burmese2,ca-AD Catalan1,ch-US Chamorro2,ce-RU Chechen2,ny-MW Chichewa2,zh-CN Chinese PRC3,zh-HK Chinese HK3,zh-SG Chinese Sing3,zh-TW Chinese Taiwan3," &
        "cv-RU Chuvash2,kw-GB Cornish2,co-FR Corsican0,hr-BA Croatian (B. & H.)2,hr-HR Croatian (Croatia)2,cs-CZ Czech1,da-DK Danish1,rs-AF Dari2,dv-MV Dihevi (Maldives)2,dv-IN Divehi2,nl-BE Dutch (Belgium)0," &
        "nl-NL Dutch(Netherlands)0,dz-BT Dzongkha2,en English0,en-US English (USA)0,en-GB English (UK)0,en-AU English (Australia)0,en-BZ English (Belize)0,en-CA (Canada)0,en-IE English (Ireland)0," &
        "en-JM English (Jamaica)0,en-NZ English(New Zealand)0,en-TT English (Trinidad)0,en-ZA English(South Africa)0,eo-01 Esperanto0,et-EE Estonian1,fo-FO Faroese1,fa-IR Farsi2,fj-FJ Fijian1,fi-FI Finnish1,nl-BE Flemish1,fr French1,fr-FR French (France)1,fr-BE French (Belgium)1,fr-CA French (Canada)1,fr-CH French (Switzerland)1,fr-LU French (Luxembourg)1," &
        "fy-NL Frisian1,gl-ES Galician1,ka-GE Georgian2,de German1,de-DE German (Germany)1,de-AT German (Austria)1,de-LI German(Liechtenstein)1,de-LU German(Luxembourg)1,de-CH German(Switzerland)1,el-GR Greek2,kl-GL Greenlandic1,gn-PY Guarani2,gu-IN Gujarati2,ht-HT Haitian2," &
        "ha-NG Hausa2,he-IL Hebrew2,hz-01 Herero2,hi-IN Hindi2,ho-01 Hiri Motu2,hu-HU Hungarian1,is-IS Icelandic1,io-01 Ido2,id-ID Indonesian2,iu-CA Inuktitut2,ik-01 Inupiaq2,ga-IE Irish0,it-IT Italian (Italy)0,it-CH Italian(Switzerland)0,ja-JP Japanese3,jv-ID Javanese2," &
        "kl-01 Kalaallisut2,kn-IN Kannada2,ks-IN Kashmiri2,kk-KZ Kazakh2,km-KH Khmer2,kg-CG Kikongo1,rw-RW Kinyarwanda1,ky-KG Kirghiz2,sw-KE Kiswahili1,kv-01 Komi1,ok-IN Konkani1,ko-KR Korean2,ku-TR Kurdish2,lo-LA Lao1,lo-LA Laotian1,la-01 Latin0,lv-LV Latvian1,li-LU Limburgish1,ln-CG Lingala1,lt-LT Lithuanian1,lb-LU Luxembourgish1," &
        "mk-MK Macedonian2,mg-MG Malagasy2,ms-BN Malay (Brunei)2,ms-MY Malay (Malaysia)2,ml-IN Malayalam2,mt-MT Maltese2,gv-GB Manx2,mi-NZ Maori1,mr-IN Marathi2,mh-MH Marshallese1,mo-MD Moldavian2,mn-MN Mongolian2,la-ME Montenegrin1,na-NR Nauru1,nd-ZW Ndebele1,ng-NA Ndonga1,ne-NP Nepali2,ns-ZA Northern Sotho1,no-NO Norwegian1,oc-FR Occitan0,or-IN Oriya1," &
        "om-ET Oromo1,os-01 Ossetian2,pi-01 Pali2,pa-IN Panjabi/Punjabi2,fa-IR Persian2,pl-PL Polish1,pt-PT (Portugal)0,pt-BR Brazilian Portuguese1,ps-AF Pushto/Pashto2,qu-PE Quechua (Bolivia)1,qu-EC Quechua (Ecuador)1,qu-PE Quechua (Peru)1," &
        "rm-CH Rhaeto-Romance0,ro-RO Romanian1,rn-BI Rundi1,ru-RU Russian2,se-FI Sami (Finland)1,se-NO Sami (Norway)1,se-SE Sami (Sweden)1,sm-WS Samoan1,sg-CF Sango1,sa-IN Sanskrit2,sc-IT Sardinian0,gd-GB Scottish0,sr-BA Serbian (B & H)2,sr-YU Serbian (S & M)2,tn-ZA Setswana1,sn-SW Shona1,sd-PK Sindhi2,si-LK Singhalese2,si-IN Sinhalese2,sk-SK Slovak1,sl-SI Slovenian1," &
        "so-SO Somali1,sb-DE Sorbian2,sb-DE Sorbian2,es Spanish1,es-ES Spanish (Spain)1,es-AR Spanish (Argentina)1,es-BO Spanish (Bolivia)1,es-CL Spanish (Chile)1,es-CO Spanish (Colombia)1,es-CR Spanish (Costa Rica)1,es-DO Spanish (Dominican Rep.)1,es-EC Spanish (Ecuador)1,es-GT Spanish (Guatemala)1,es-HN Spanish (Honduras)1,es-MX Spanish (Mexico)1,es-NI Spanish (Nicaragua)1," &
        "es-PA Spanish (Panama)1,es-PE Spanish (Peru)1,es-PR Spanish (Puerto-Rico)1,es-PY Spanish (Paraguay)1,es-SV Spanish (El Salvador)2,es-UY Spanish (Uruguay)2,es-VE Spanish (Venezuela)2,pd-SD Sudanese2,su-IN Sundanese2,sw-KE Swahili (Kenya)1,sv-SE Swedish1,sv-FI Swedish (Finn)1,yr-TR Syriac2,tl-PH Tagalog1,ty-FR Tahitian1,tg-TJ Tajik2,ta-IN Tamil2,tt-RU Tatar2,te-IN Telugu2,et-ID Tetum2,th-TH Thai2,bo-CN Tibetan2,ti-ET Tigrinya1,to-TO Tonga1,ts-ZA Tsonga1,tn-BW Tswana1,tr-TR Turkish1,tk-TM Turkmen2,tw-01 Twi1,ug-01 Uighur2,uk-UA Ukrainian2,ur-PK Urdu2,ug-CN Uyghur2,uz-UZ Uzbek2,vi-VN Vietnamese1,vo-01 Volapük2,wa-BE Walloon1,cy-GB Welsh1,wo-01 Wolof2,xh-ZA Xhosa1,yi-01 Yiddish1,yo-NG Yoruba2,zu-ZA Zulu1,2,"
  End Function

  ''' <summary>
  ''' Case-insensitive substring test of a channel definition against four provider markers; any
  ''' single match returns True. makeLanguageCode uses it to choose language names over codes.
  ''' </summary>
  Function isAI(ByVal theDef As String) As Boolean
    If theDef.IndexOf("openai.com", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Or theDef.IndexOf("anthropic", 0, System.StringComparison.OrdinalIgnoreCase) > -1 _
        Or theDef.IndexOf("api.x.ai", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Or theDef.IndexOf("deepseek", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      isAI = True
    Else
      isAI = False
    End If
  End Function

  ''' <summary>
  ''' Fills the language slots of mtConnection in place. For channels where isAI holds, it
  ''' substitutes {sl} and {tl} with display names from getLanguageList and returns without using
  ''' theCode. Otherwise it turns theLanguage into a provider-specific code and replaces theCode
  ''' with it. Nothing changes when theLanguage is shorter than two characters.
  ''' </summary>
  Sub makeLanguageCode(ByRef mtConnection As String, ByVal theCode As String, theLanguage As String)
    Dim sl, ep As Integer, langList, shortCode As String
    langList = "" : shortCode = ""
    If theLanguage Is Nothing Then theLanguage = ""
    If theLanguage.Length >= 2 Then
      If isAI(mtProperties(mtChannel).mtDef) Then
        langList = getLanguageList()
        ' sl and ep are 1-based positions, hence the +1 on each IndexOf. Trace for "fr": sl lands
        ' on the comma of ",fr French1,", ep on the space after "fr", and the name runs from after
        ' the space to the next comma minus its final digit, giving "French".
        sl = langList.IndexOf("," & wMid(flObject(fileChannel).b2SrcLng, 1, 5), 0, System.StringComparison.OrdinalIgnoreCase) + 1
        If sl > 0 Then
          ep = langList.IndexOf(" ", sl - 1) + 1
          ' A space more than seven characters past the comma means the match did not land on a
          ' normal code, so the name is read from a fixed offset instead.
          If ep > sl + 7 Then ep = sl + 4
          If ep = 0 Then ep = sl
          shortCode = wMid(langList, ep + 1, 32)
          sl = shortCode.IndexOf(",") + 1
          ' sl - 2 drops both the comma and the trailing digit. Only 32 characters after the space
          ' are examined, so a longer name finds no comma and nothing is substituted.
          If sl > 0 Then shortCode = wMid(shortCode, 1, sl - 2) : mtConnection = wReplace(mtConnection, "{sl}", shortCode, 0, 0, 0)
        End If
        ' The target is matched on its first two characters only, so it lands on the first entry
        ' with that prefix; for example, "es" gives "Spanish" rather than a country variant.
        sl = langList.IndexOf("," & wMid(flObject(fileChannel).b2TrgLng, 1, 2), 0, System.StringComparison.OrdinalIgnoreCase) + 1
        If sl > 0 Then
          ep = langList.IndexOf(" ", sl - 1) + 1
          If ep > sl + 7 Then ep = sl + 4
          If ep = 0 Then ep = sl
          shortCode = wMid(langList, ep + 1, 32)
          sl = shortCode.IndexOf(",") + 1
          If sl > 0 Then shortCode = wMid(shortCode, 1, sl - 2) : mtConnection = wReplace(mtConnection, "{tl}", shortCode, 0, 0, 0)
        End If
        Exit Sub
      End If

      shortCode = wMid(theLanguage, 1, 2).ToLower
      Dim forZH_TW_HK As Boolean
      ' Any "tw" or "hk" anywhere in theLanguage, in any case, selects the traditional-script
      ' codes below.
      forZH_TW_HK = theLanguage.IndexOf("tw", System.StringComparison.OrdinalIgnoreCase) > -1 Or theLanguage.IndexOf("hk", 0, System.StringComparison.OrdinalIgnoreCase) > -1

      ' The provider checks run in this order, and later ones act on the code the earlier ones
      ' produced. For example, a worldlingo connection turns "zh" into "zh-CN", which is then
      ' found in its supported list and left unprefixed.
      If (mtConnection.IndexOf("google", System.StringComparison.OrdinalIgnoreCase) > -1 Or mtConnection.IndexOf("worldlingo", System.StringComparison.OrdinalIgnoreCase) > -1) And shortCode.IndexOf("zh", System.StringComparison.OrdinalIgnoreCase) > -1 Then
        shortCode = "zh-CN" : If forZH_TW_HK Then shortCode = "zh-TW"
      End If
      If mtConnection.IndexOf("microsoft", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
        ' Microsoft connections are also moved onto https before the code is inserted.
        ReplaceIfFound(mtConnection, "http:", "https:", 1)
        If shortCode.IndexOf("zh", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
          shortCode = "zh-CHS" : If forZH_TW_HK Then shortCode = "zh-CHT"
        End If
      End If
      If mtConnection.IndexOf("worldlingo", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
        ' Codes missing from this list get the "lwa_" prefix, so "fi" becomes "lwa_fi".
        If ",de,en,es,fr,it,pt,ru,ja,zh,zh-cn,zh-tw,ko,el,nl,ar,sv,".IndexOf("," & shortCode & ",", 0, System.StringComparison.OrdinalIgnoreCase) = -1 Then
          shortCode = "lwa_" & shortCode
        End If
      End If
      ' DeepL gets upper-case codes, so "de" becomes "DE".
      If mtConnection.IndexOf("deepl", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then shortCode = shortCode.ToUpper
      ReplaceIfFound(mtConnection, theCode, shortCode, 1)
    End If
  End Sub

  ''' <summary>
  ''' Padding with "xx" before cutting to two characters means Substring never runs short: an empty
  ''' language becomes "xx", and a one-letter "e" becomes "ex".
  ''' </summary>
  Sub makeShortLang()
    flObject(fileChannel).b2SrcLng = (flObject(fileChannel).bSourceLang & "xx").Substring(0, 2)
    flObject(fileChannel).b2TrgLng = (flObject(fileChannel).bTargetLang & "xx").Substring(0, 2)

  End Sub

  ''' <summary>
  ''' Sets per-file language traits for fileChannel: languageFamily from the table digit,
  ''' isAgglutinative, and languageRuleNoCaps for source (index 0) and target (index 1). It also
  ''' sets a larger fileBlockSize for URL sources. Calling makeShortLang first means it always works
  ''' on freshly cut two-character codes.
  ''' </summary>
  Sub getLanguageModel()
    'languageRuleNoCaps, isAgglutinative, fileBlockSize
    makeShortLang()
    Dim pps As Integer, langList As String
    Dim sloc, trloc As Integer
    langList = getLanguageList()
    ' 2 is kept when the code is missing from the table, as with "xx".
    languageFamily(0) = 2
    sloc = langList.IndexOf("," & flObject(fileChannel).b2SrcLng, 0, System.StringComparison.OrdinalIgnoreCase) + 1
    If sloc > 0 Then
      ' The next comma is searched from just past the two-letter code, and the character before it
      ' is the entry's digit. For "fr", pps lands on the comma after "French1", so
      ' languageFamily(0) = 1.
      pps = langList.IndexOf(",", sloc + 2 - 1) + 1
      If pps > 2 Then
        languageFamily(0) = wIntVal(wMid(langList, pps - 1, 1))
      End If
    End If
    trloc = langList.IndexOf("," & flObject(fileChannel).b2TrgLng, 0, System.StringComparison.OrdinalIgnoreCase) + 1
    languageFamily(1) = 2
    If trloc > 0 Then
      pps = langList.IndexOf(",", trloc + 2 - 1) + 1
      If pps > 2 Then
        languageFamily(1) = wIntVal(wMid(langList, pps - 1, 1))
      End If
    End If

    isAgglutinative = False
    ' The code is not comma-wrapped here, so this is a plain substring test inside ",de,fi,".
    If ",de,fi,".IndexOf(flObject(fileChannel).b2SrcLng) > -1 Then isAgglutinative = True
    If ",de,fi,".IndexOf(flObject(fileChannel).b2TrgLng) > -1 Then isAgglutinative = True
    ' fileBlockSize is only raised for names containing "://"; any other name leaves it at its
    ' current value.
    If fileName(fileChannel, 0).IndexOf("://") > -1 Then fileBlockSize = 64000

    languageRuleNoCaps(0) = False
    ' The code is comma-wrapped here, so only exactly ja, ko, zh, ar or fa sets the flag.
    If ",ja,ko,zh,ar,fa,".IndexOf("," & flObject(fileChannel).b2SrcLng & ",", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then languageRuleNoCaps(0) = True

    languageRuleNoCaps(1) = False
    If ",ja,ko,zh,ar,fa,".IndexOf("," & flObject(fileChannel).b2TrgLng & ",", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then languageRuleNoCaps(1) = True

  End Sub

  ''' <summary>
  ''' In minimal setup, a channel is active only when its definition contains freeMTname and that
  ''' name is non-empty. Otherwise, a definition still holding "id=XX:" or a URL still holding
  ''' "Please provide the URL" means inactive, and any other channel needs "[active=yes" in its
  ''' definition.
  ''' </summary>
  Function isMTactive(ByVal theChannel As Integer) As Boolean
    If catMinimalSetup Then
      isMTactive = mtProperties(theChannel).mtDef.IndexOf(freeMTname, 0, System.StringComparison.OrdinalIgnoreCase) > -1 And freeMTname.Length > 0
    Else
      If mtProperties(theChannel).mtDef.IndexOf("id=XX:") > -1 Or mtProperties(theChannel).mtUrl.IndexOf("Please provide the URL") > -1 Then
        isMTactive = False
      Else
        isMTactive = mtProperties(theChannel).mtDef.IndexOf("[active=yes") > -1
      End If
    End If
  End Function

  ''' <summary>
  ''' Reduces the reply for mtChannel to plain text in stages: entity and whitespace repair, an id
  ''' check against the current entry, JSON unescaping, a key-by-key descent, HTML unwrapping, and
  ''' then tag restoration. An absent or empty reply clears mtTUs(mtChannel) and exits early.
  ''' </summary>
  Sub getMachineTranslate()
    Dim thisRespond As String
    Dim pp As Integer
    Dim pp2 As Integer, endpp As Integer
    Dim xmlXbody As String = ""
    Dim jsonKey(6) As String : Dim xliffId As String = ""
    For pp = 0 To 5 : jsonKey(pp) = "" : Next pp
    If flObject(mtChannel).bDataReturn IsNot Nothing Then

      ' bDataReturn is cleared at once, so one reply is never parsed twice; Nothing means no reply
      ' arrived and is handled as a timeout.
      thisRespond = flObject(mtChannel).bDataReturn : flObject(mtChannel).bDataReturn = Nothing
      ' Status 91 marks an empty reply and is set before leaving.
      If thisRespond.Length < 1 Then debugReport("The HTTP response was empty.", "") : MTstatus(mtChannel) = 91 : mtTUs(mtChannel) = "" : Exit Sub
      If isDebugger Then debugReport("The HTTP response was: " & thisRespond, "")
    Else
      catTool.warnIfTimeout() : mtTUs(mtChannel) = "" : Exit Sub
    End If

    ' Rejoins entities split by a space before the semicolon, so "&lt ;" becomes "&lt;".
    If thisRespond.IndexOf(" ;") > -1 Then
      ListReplace(thisRespond, "&lt ;:&lt;,&gt ;:&gt;,&amp ;:&amp;,&quot ;:&quot;", 0)
    End If
    If thisRespond.IndexOf(w160 & ";") > -1 Then
      listReplaceSpecial(thisRespond, "&lt^160;:&lt;,&gt^160;:&gt;,&amp^160;:&amp;,&quot^160;:&quot;", 0)
    End If
    ' The repaired but otherwise raw reply is kept in mtProperties(22).mtName before the
    ' destructive clean-up that follows.
    mtProperties(22).mtName = thisRespond
    StripMultipleSpaces(thisRespond)
    convertJsonHTML(thisRespond)
    ' Each "find:replace" pair drops the literal html\n and \t sequences and the w34 html w34 key
    ' label, turns backticks into apostrophes, maps w09 to a space, removes w10 and w13, and
    ' closes spaces inside brackets and braces.
    ListReplace(thisRespond, w34 & "html\" & w34 & ":,html\n:,`:',''':,'':',\t:," & w09 & ": ," & w10 & w13 & ":," & w10 & ":," & w13 & ":,[ :[,{ :{, ]:], }:}", 0)
    If thisRespond.IndexOf("\u", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then catTool.decodeU_encoded(thisRespond)
    ' The id check runs only for placeholders starting with "<", "(", "{" or "[" and when autoMode
    ' is 0.
    If ("<({[".IndexOf(wMid(mtProperties(mtChannel).mtTagPlaceHolder, 1, 1)) > -1) And autoMode = 0 Then
      If thisRespond.IndexOf(" = ") > -1 Then '<ml id = 111111111>xx</ml id = 111111111>
        ListReplace(thisRespond, "ml id = :ml id=,dy id = :dy id=,", 0)
      End If
      ' xliffId is the text after the first w34 in thisEntryXlfIdx, or failing that the first
      ' apostrophe, cut at the first delimiter.
      pp = thisEntryXlfIdx.IndexOf(w34) + 1
      If pp = 0 Then pp = thisEntryXlfIdx.IndexOf("'") + 1
      If pp > 0 Then
        xliffId = wMid(thisEntryXlfIdx, pp + 1, -1)
        truncateStrList(xliffId, w34 & ",',> ", CompareMethod.Binary)
      End If
      pp = thisRespond.IndexOf("<html id=", 0, System.StringComparison.OrdinalIgnoreCase) + 1
      If pp = 0 Then pp = thisRespond.IndexOf("<body id=", 0, System.StringComparison.OrdinalIgnoreCase) + 1
      If pp = 0 Then pp = thisRespond.IndexOf("<?xml id=", 0, System.StringComparison.OrdinalIgnoreCase) + 1
      If pp > 0 Then
        ' "<html id=" and its siblings are nine characters, so pp + 9 is the first character after
        ' "="; an opening quote or space there is skipped. The id is read from at most 12
        ' characters.
        If ("' " & w34).IndexOf(wMid(thisRespond, pp + 9, 1)) > -1 Then pp = pp + 1
        xmlXbody = wMid(thisRespond, pp + 9, 12) : truncateStrList(xmlXbody, w34 & ",',> ", CompareMethod.Binary)
      Else
        ' With no id attribute, an id can come from a "(Z0...)" marker, which is also removed from
        ' the reply. The marker is used only when its closing parenthesis lies more than four
        ' characters past its start.
        pp = thisRespond.IndexOf("(Z0", 0, System.StringComparison.OrdinalIgnoreCase) + 1
        If pp > 0 Then endpp = thisRespond.IndexOf(")", pp - 1) + 1 Else endpp = 0
        If pp > 0 And endpp > pp + 4 Then
          xmlXbody = wMid(thisRespond, pp + 3, endpp - pp - 4)
          thisRespond = wReplace(thisRespond, wMid(thisRespond, pp, endpp - pp + 1), "", 0, 0, 0)
        End If
      End If

      ' A reply whose id does not contain the entry's id is discarded with status 1. The check is
      ' skipped when either id is empty.
      If xliffId.Length > 0 And xmlXbody.Length > 0 AndAlso xmlXbody.IndexOf(xliffId) = -1 Then MTstatus(mtChannel) = 1 : mtTUs(mtChannel) = "" : Exit Sub
    End If
    If mtProperties(mtChannel).mtJson.Length > 0 Then
      If thisRespond.IndexOf(": " & w34) > -1 Then thisRespond = wReplace(thisRespond, ": " & w34, ":" & w34, 0, 0, 0)
      If thisRespond.IndexOf(" :" & w34) > -1 Then thisRespond = wReplace(thisRespond, " :" & w34, ":" & w34, 0, 0, 0)

      ' For each w34 followed by " :", the space is overwritten with w06, unless the w34 is
      ' preceded by a backslash; all w06 are then removed in one pass. At most 32 matches are
      ' visited, and a match within the first two characters ends the scan.
      pp = thisRespond.IndexOf(w34 & " :") + 1 : pp2 = 0 : endpp = 0
      While pp > 2 And pp2 < 32
        If wMid(thisRespond, pp - 1, 1) <> "\" Then
          writeToString(thisRespond, pp + 1, 1, w06) : endpp = endpp + 1
        End If
        pp = thisRespond.IndexOf(w34 & " :", pp + 2 - 1) + 1 : pp2 = pp2 + 1
      End While
      If endpp > 0 Then thisRespond = wReplace(thisRespond, w06, "", 0, 0, 0)
    End If
    ' Non-JSON replies lose their first character; JSON replies instead have runs of four or three
    ' backslashes collapsed to one.
    If mtProperties(mtChannel).mtJson.Length < 1 Then
      thisRespond = wMid(thisRespond, 2, -1)
    Else
      If thisRespond.IndexOf("\\\\") > -1 Then thisRespond = wReplace(thisRespond, "\\\\", "\", 0, 0, 0)
      If thisRespond.IndexOf("\\\") > -1 Then thisRespond = wReplace(thisRespond, "\\\", "\", 0, 0, 0)
    End If

    If keepInlineHTMLinHTTPreply = False Then
      ListReplace(thisRespond, "\r:,\n:" & w10 & ",<p>:,</p>:,<br>:,<br/>:", 1)
      If thisRespond.IndexOf("\u00A0", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
        thisRespond = wReplace(thisRespond, "\u00A0", " ", 0, 0, 1)
      End If
    Else
      ReplaceIfFound(thisRespond, "\u00A0", "<br>", 1)
    End If

    ' jsonKey holds the descent path: the one or two comma-separated keys from mtJson, then three
    ' common names. With "data,translations" the walk is data, translations, translatedText,
    ' translated_text, translation. The first slot of one character or less ends the walk, so an
    ' empty mtJson means no walk.
    If mtProperties(mtChannel).mtJson.Length > 0 Then
      pp = mtProperties(mtChannel).mtJson.IndexOf(",") + 1
      If pp > 0 Then
        jsonKey(0) = wMid(mtProperties(mtChannel).mtJson, 1, pp - 1).Trim
        jsonKey(1) = wMid(mtProperties(mtChannel).mtJson, pp + 1, -1).Trim
        pp2 = 2
      Else
        jsonKey(0) = mtProperties(mtChannel).mtJson.Trim
        pp2 = 1
      End If
      jsonKey(pp2) = "translatedText"
      jsonKey(pp2 + 1) = "translated_text"
      jsonKey(pp2 + 2) = "translation"
    Else
      jsonKey(0) = ""
    End If
    pp2 = 0
    While jsonKey(pp2).Length > 1
      ' A found key narrows the reply to the text just past the key's closing w34 (position plus
      ' key length plus 2), and the next key is sought in that remainder. A missing key leaves the
      ' reply as is, though instrJsonKey may narrow it to an XML element's content.
      pp = instrJsonKey(thisRespond, jsonKey(pp2))
      If pp > 0 Then thisRespond = wMid(thisRespond, pp + jsonKey(pp2).Length + 2, -1).Trim
      pp2 = pp2 + 1
    End While
    If jsonKey(0).Length > 0 Then
      trimWhiteSpaces(thisRespond, ":'[]\{}" & w34, 0)
      ' A "json {" or "json{" wrapper is removed only when "json" appears within the first 11
      ' characters.
      pp = thisRespond.IndexOf("json") + 1
      If pp > 0 And pp < 12 Then
        ReplaceIfFound(thisRespond, "json {", "", 0)
        ReplaceIfFound(thisRespond, "json{", "", 0)
      End If
      ' The text is cut at the first w34 followed by "}" when it lies past the fourth character. A
      ' leading w34 plus "html" within the first 11 characters is skipped.
      pp = thisRespond.IndexOf(w34 & "}") + 1
      If pp > 4 Then thisRespond = wMid(thisRespond, 1, pp - 1)
      pp = thisRespond.IndexOf(w34 & "html", 0, System.StringComparison.OrdinalIgnoreCase) + 1
      If pp > 0 And pp < 12 Then thisRespond = wMid(thisRespond, pp + 5, -1)
      trimWhiteSpaces(thisRespond, ":'[]{}\" & w34, 0)
      ' The value ends at the first w34 not preceded by a backslash; a w34 in the very first
      ' position stops the scan with no cut. Escaped w34 are then unescaped.
      pp = thisRespond.IndexOf(w34) + 1
      pp2 = 0
      While pp > 0
        If pp = 1 Then Exit While
        If wMid(thisRespond, pp - 1, 1) <> "\" Then pp2 = pp : Exit While
        pp2 = 0
        pp = thisRespond.IndexOf(w34, pp) + 1
      End While
      If pp2 > 1 Then thisRespond = wMid(thisRespond, 1, pp2 - 1)
      thisRespond = wReplace(thisRespond, "\" & w34, w34, 0, 0, 0)
      trimWhiteSpaces(thisRespond, ":'[]{}\" & w34, 0)
    End If

    pp = 0
    ' The opening <html...> tag and the tag after it are cut only when the first ends within the
    ' first third of the text and the second ends before three quarters of it. The tag before the
    ' last "</html" is cut too, and the body or html element from grabPairedTag then replaces the
    ' reply.
    If thisRespond.IndexOf("<body", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Or thisRespond.IndexOf("<html", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      pp2 = thisRespond.IndexOf("<html", 0, System.StringComparison.OrdinalIgnoreCase) + 1
      Dim codeStart As Integer = 0
      If pp2 > 0 Then
        Dim codeEnd As Integer = thisRespond.IndexOf(">", pp2 - 1) + 1 : codeStart = 0
        If codeEnd > pp2 And codeEnd < thisRespond.Length / 3 Then codeStart = thisRespond.IndexOf("<", codeEnd - 1) + 1
        If codeStart > 0 Then codeStart = thisRespond.IndexOf(">", codeStart - 1) + 1
        If codeStart > thisRespond.Length * 0.75 Then codeStart = 0
        If codeStart > 0 Then
          thisRespond = wMid(thisRespond, codeStart + 1, -1)
          pp2 = thisRespond.LastIndexOf("</html", System.StringComparison.OrdinalIgnoreCase) + 1
          If pp2 > 1 Then pp2 = thisRespond.LastIndexOf("<", pp2 - 1 - 1) + 1
          If pp2 > 0 Then thisRespond = wMid(thisRespond, 1, pp2 - 1)
        End If
      End If
      xmlXbody = grabPairedTag(thisRespond, "<body", 1, 1, True)
      If xmlXbody.Length = 0 Then
        xmlXbody = grabPairedTag(thisRespond, "<html", 1, 1, True)
        If xmlXbody.Length > 0 Then thisRespond = xmlXbody
        ' pp = 1 records that no body was found, which forces the paragraph and entity pass below.
        pp = 1
      Else
        thisRespond = xmlXbody
      End If
    End If
    If pp = 1 Or mtProperties(mtChannel).mtDef.IndexOf("html", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
      ' Up to 256 "<p" tags found by grabTag are removed, then the four basic entities are
      ' decoded.
      pp2 = 0 : While pp2 < 256 And Not keepInlineHTMLinHTTPreply
        xmlXbody = grabTag(thisRespond, "<p", 1, 1, 1)
        If xmlXbody.Length < 3 Then Exit While
        thisRespond = wReplace(thisRespond, xmlXbody, "", 0, 0, 0)
        pp2 = pp2 + 1
      End While
      ListReplace(thisRespond, "&quot;:" & w34 & ",&amp;:&,&lt;:<,&gt;:>", 0)
    End If
    If Not keepInlineHTMLinHTTPreply Then
      pp = thisRespond.IndexOf(w10 & "Note") + 1 '\nNote that
      ' On the anthropic.com channel, a w10 followed by "Note" that lies past the middle of the
      ' text is dropped along with everything after it.
      If pp > thisRespond.Length / 2 + 2 And mtProperties(mtChannel).mtDef.IndexOf("anthropic.com", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then thisRespond = wMid(thisRespond, 1, pp - 1)
      If thisRespond.IndexOf(w10) > -1 Then thisRespond = wReplace(thisRespond, w10, "", 0, 0, 0)
      thisRespond = catTool.restoreTagsAfterMT(thisRespond)
      trimWhiteSpaces(thisRespond, "", 0)
      convertXml2Text(thisRespond, True)
      ' A remaining ">" leads to full HTML-to-text conversion only when the text also contains the
      ' placeholder's opening characters or "<b".
      If thisRespond.IndexOf(">", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
        ' Up to the first three characters of mtTagPlaceHolder are tested, and an empty one is skipped.
        If (mtProperties(mtChannel).mtTagPlaceHolder.Length > 0 AndAlso thisRespond.IndexOf(wMid(mtProperties(mtChannel).mtTagPlaceHolder, 1, 3), 0, System.StringComparison.OrdinalIgnoreCase) > -1) _
            Or thisRespond.IndexOf("<b", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
          thisRespond = convertHTML2Text(thisRespond)
        End If
      End If
    End If
    ' An empty result becomes one space, which the length test before storage rejects, so mtTUs
    ' keeps its earlier value.
    If thisRespond.Length < 1 Then thisRespond = " "

    If autoMode = 0 Then MTstatus(mtChannel) = 3

    debugReport("After analysis, the HTTP response was reduced to: " & thisRespond, "")
    ' Codes above 89 become readable messages. This only applies when autoMode is nonzero, since
    ' autoMode 0 has just set status 3.
    If MTstatus(mtChannel) > 89 Then
      If MTstatus(mtChannel) = 91 Then thisRespond = "The server's response was empty." & ChrW(&H2006) & "  "
      If MTstatus(mtChannel) = 90 Then thisRespond = "The server timed out." & ChrW(&H2006) & "  "
      If MTstatus(mtChannel) = 92 Then thisRespond = "There was an HTTP error." & ChrW(&H2006) & "  "
    End If
    If thisRespond.Length > 1 Then
      ' The first channel to produce a result is recorded while firstMTindex still holds 50.
      If firstMTindex = 50 Then firstMTindex = mtChannel
      ' The stored entry is "MT ", the visible name, a space and the text, followed by w03 and the
      ' generic TU built from the same text.
      mtTUs(mtChannel) = "MT " & mtProperties(mtChannel).mtVisibleName & " " & thisRespond & w03 & catTool.makeGenericTU(thisRespond, "MT!")
    End If
  End Sub

  ''' <summary>
  ''' Returns the 1-based position of the key written between w34 marks, or written with an escaped
  ''' closing w34. For an XML-style &lt;key&gt; element, it instead narrows theMTedSeg in place to
  ''' the text after the opening tag, cut by truncateStr at the closing tag, and returns 0 so the
  ''' caller does not cut again.
  ''' </summary>
  Function instrJsonKey(ByRef theMTedSeg As String, ByVal theKey As String) As Integer
    instrJsonKey = theMTedSeg.IndexOf(w34 & theKey & w34, 0, System.StringComparison.OrdinalIgnoreCase) + 1
    If instrJsonKey = 0 Then instrJsonKey = theMTedSeg.IndexOf(w34 & theKey & "\" & w34, 0, System.StringComparison.OrdinalIgnoreCase) + 1

    If instrJsonKey = 0 Then
      instrJsonKey = theMTedSeg.IndexOf("<" & theKey & ">") + 1
      If instrJsonKey > 0 Then
        theMTedSeg = wMid(theMTedSeg, instrJsonKey + theKey.Length + 2, -1)
        truncateStr(theMTedSeg, "</" & theKey & ">", 0, 0)
      End If
      instrJsonKey = 0
    End If
  End Function

  ''' <summary>
  ''' Returns the value of the first listed key found as w34 key w34 ":" in theText, matched
  ''' case-insensitively, or "" when none matches. The split keys are held in the shared zh. A key
  ''' not found as written is retried without underscores, so "translated_text" becomes
  ''' "translatedtext", and that stripped form stays in zh.
  ''' </summary>
  Function getJsonKey(ByVal theText As String, ByVal possibleKeys As String) As String
    zh = possibleKeys.Split(","c) : Dim p6 As Integer = 0 : Dim pp As Integer
    If theText.IndexOf("\" & w34) > -1 Then theText = theText.Replace("\" & w34, w34)
    If theText.IndexOf(w34 & " :") > -1 Then theText = theText.Replace(w34 & " :", w34 & ":")
    For p6 = 0 To zh.Length - 1
      pp = 0 : pp = theText.IndexOf(w34 & zh(p6) & w34 & ":", 0, System.StringComparison.OrdinalIgnoreCase) + 1
      If pp = 0 Then
        zh(p6) = zh(p6).Replace("_", "")
        pp = theText.IndexOf(w34 & zh(p6) & w34 & ":", 0, System.StringComparison.OrdinalIgnoreCase) + 1
      End If

      If pp > 0 And pp < theText.Length Then
        ' Adding 4 to pp plus the key length steps over the key's two w34, the colon and the
        ' value's opening w34; the value is then cut at its next w34.
        possibleKeys = wMid(theText, pp + zh(p6).Length + 4, -1)
        truncateStr(possibleKeys, w34, 0, 0)
        getJsonKey = possibleKeys
        Exit Function
      End If
    Next p6
    getJsonKey = ""

  End Function


End Module
