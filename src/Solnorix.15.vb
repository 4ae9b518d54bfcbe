' Rebuilds the form's settings state at start-up or reload, then fills it from the ini text found
' at iniPathFile. loadConfig first clears the shared arrays, per-tab find state and MT slots and
' seeds fixed tables. It then reads the per-tab keys File#1 to File#5 and the global keys through
' findIniParam, padding each comma list so that fixed indexes exist. A near-empty ini (under 10
' characters) with reLoadUI off asks the user for an OS choice. A longer one restores every option
' and builds the address-box autocompletion. Both paths end with the same checks on user ID,
' window size, debug flag, MT slots and thresholds.
Imports System.IO
Imports System.Text

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Sub loadConfig()
        Dim theText As String = ""
        Dim param As String = ""
        Dim paramValue As String = ""
        Dim decodedPwd As String = ""
        Dim iNo As Integer
        Dim fileNo As Integer
        Dim tabNo As Integer
        Dim rNo As Integer

        ' getAppDirs and the small default ptFontSize apply only when no ini path is known yet; a
        ' saved TranslationTool value later replaces ptFontSize.
        isFirstSegment = 1
        If iniPathFile.Length < 1 Then
            ptFontSize = 2
            getAppDirs()
        End If
        resetCATsettings()

        ' The resets run before any read, so a reload starts from emptied arrays instead of the
        ' previous session's tab data.
        resetTwoDimStringArray(fileName, 0)
        resetTwoDimStringArray(tagList, 0)
        resetTwoDimStringArray(nCol, 0)
        resetTwoDimStringArray(tagHiddenList, 0)
        resetTwoDimStringArray(tagWysi, 0)
        resetTwoDimStringArray(gridCellLines, 0)
        resetTwoDimStringArray(xmlChunks, 0)
        resetTwoDimStringArray(regularTags, 0)
        resetTwoDimStringArray(findFilter, 0)
        resetTwoDimStringArray(lastCheckTags, 0)
        resetStringArray(cacheAliMT, -1, False)
        resetStringArray(catGlossaryFile, -1, False)
        resetStringArray(CatGloIndex, -1, False)
        resetStringArray(wxmlTags, -1, False)
        resetStringArray(filterList, -1, False)
        resetStringArray(tmTUs, -1, False)
        resetStringArray(mtTUs, -1, False)
        resetStringArray(foundEntries, -1, False)
        resetStringArray(propList, -1, False)
        resetStringArray(propSelected, -1, False)
        resetStringArray(propSel, -1, False)
        resetStringArray(descList, -1, False)
        resetStringArray(descSelected, -1, False)
        resetStringArray(descSel, -1, False)
        resetStringArray(QAreturns, 5000, False)
        resetStringArray(findText, -1, False)
        resetStringArray(FR_FindText, -1, False)
        resetStringArray(findConc, -1, False)
        resetStringArray(FR_ReplaceText, -1, False)
        resetStringArray(filterOperande, -1, False)
        resetStringArray(regExp, -1, False)
        resetStringArray(filterTestText, -1, False)
        resetStringArray(recentFiles, -1, False)


        ' Clears all 23 MT and language slots, though the MT_Web reload further down fills only
        ' slots 0 to 19, so slots 20 to 22 stay empty here.
        For rNo = 0 To 22 ' Maximum number of servers;
            mtProperties(rNo).mtDef = ""
            mtProperties(rNo).mtName = ""
            mtProperties(rNo).mtJson = ""
            mtProperties(rNo).mtPost = ""
            mtProperties(rNo).mtUrl = ""
            mtProperties(rNo).mtSession = ""
            flObject(rNo).bSourceLang = ""
            flObject(rNo).bTargetLang = ""
            flObject(rNo).b2SrcLng = ""
            flObject(rNo).b2TrgLng = ""
        Next


        webTargetBackHTMLcolor = htmlColor(editorTarget0ColorBack)
        ' allWhite gets ten entries built from cTab, the w-constants, a space and character codes.
        allWhite(0) = cTab
        allWhite(1) = CChar(w10)
        allWhite(2) = CChar(w13)
        allWhite(3) = Convert.ToChar(0)
        allWhite(4) = " "
        allWhite(5) = CChar(w160)
        allWhite(6) = CChar(w11)
        allWhite(7) = CChar(w12)
        allWhite(8) = Convert.ToChar(14)
        allWhite(9) = Convert.ToChar(14)
        ' redYoungest starts True, but when the restore block runs it is overwritten from the
        ' RedundantTarget key and becomes False if that field is missing.
        redYoungest = True

        ' Each split of ",,," yields four empty strings, so zg and zh hold valid four-element
        ' arrays before any ini value is parsed into them.
        zg = ",,,".Split(",")
        zh = ",,,".Split(",")

        ' Each row pairs the opening tag to look for with a part name. Header and footer rows
        ' share one tag across three names each, so only the name column tells them apart.
        xmlChunks(0, 0) = "<w:document"
        xmlChunks(0, 1) = "document"
        xmlChunks(1, 0) = "<w:endnotes"
        xmlChunks(1, 1) = "endnotes"
        xmlChunks(2, 0) = "<w:footnotes"
        xmlChunks(2, 1) = "footnotes"
        xmlChunks(3, 0) = "<w:comments"
        xmlChunks(3, 1) = "comments"
        xmlChunks(4, 0) = "<w:hdr"
        xmlChunks(4, 1) = "header1"
        xmlChunks(5, 0) = "<w:hdr"
        xmlChunks(5, 1) = "header2"
        xmlChunks(6, 0) = "<w:hdr"
        xmlChunks(6, 1) = "header3"
        xmlChunks(7, 0) = "<w:ftr"
        xmlChunks(7, 1) = "footer1"
        xmlChunks(8, 0) = "<w:ftr"
        xmlChunks(8, 1) = "footer2"
        xmlChunks(9, 0) = "<w:ftr"
        xmlChunks(9, 1) = "footer3"

        strBuild0 = New StringBuilder("")
        strBuild3 = New StringBuilder("")
        strBuildAlign = New StringBuilder("")
        strBuildFilter = New StringBuilder(w02 & w02 & w02 & w02)

        startEntryTag = ""
        endEntryTag = ""
        fileAllLanguages = ""
        fileUserInitials = ""
        resetStringArray(tuFields, 30, False)
        singleBlockPtr = ""

        ' Every one of the 23 channels starts with line end w1310, no filter applied, empty find
        ' texts and case-insensitive search; the per-tab ini keys below then overwrite channels 0
        ' to 4 only.
        For fileChannel = 0 To 22
            fileEOL(fileChannel) = w1310
            FilterIsApplied(fileChannel) = False
            findConc(fileChannel) = ""
            fileName(fileChannel, 0) = ""
            fileName(fileChannel, 1) = ""
            fileName(fileChannel, 2) = ""
            fileName(fileChannel, 3) = ""
            findText(fileChannel) = ""
            FR_FindText(fileChannel) = ""
            findFilter(fileChannel, 0) = ""
            findFilter(fileChannel, 1) = ""
            findFilter(fileChannel, 2) = ""
            findFilter(fileChannel, 3) = ""
            FR_ReplaceText(fileChannel) = ""
            filterOperande(fileChannel) = ""
            findCase(fileChannel) = StringComparison.OrdinalIgnoreCase
        Next
        ' theText holds the whole ini; every findIniParam call below searches it by key, with an
        ' empty default.
        readFileIntoString(iniPathFile, theText, "")

        ' nbrTabs counts the PathName keys found, but channels keep their numbers: with File#1 and
        ' File#3 set, nbrTabs is 2 while channels 0 and 2 hold names and channel 1 stays empty.
        nbrTabs = 0
        For fileChannel = 0 To 4
            iNo = fileChannel + 1
            param = "File#" & iNo
            paramValue = findIniParam(theText, param & "PathName=", "")
            If paramValue.Length > 0 Then
                ' Values containing '>' are cut through truncateStr, first at three spaces and
                ' then at '>', before makeFileName builds the stored name.
                If paramValue.IndexOf(">") > -1 Then
                    truncateStr(paramValue, "   ", 0, 0)
                    truncateStr(paramValue, ">", 0, 0)
                End If
                fileName(fileChannel, 0) = makeFileName(paramValue)
                nbrTabs += 1
            End If
        Next

        ' Only a near-empty ini (under 10 characters) on a fresh load reaches this dialog; a text
        ' of exactly 10 characters takes neither this branch nor the restore branch below.
        If theText.Length < 10 And Not reLoadUI Then
            rNo = 0
            If rNo = 0 Then
                showBusForm("OS")
                ' We set user's choices;
                osType = 0
                ' busformReturn 5 maps to osType 1, 6 maps to osType 2, and any other reply to 0;
                ' busformReturn is then set back to 1.
                If busformReturn = 5 Then
                    osType = 1
                End If
                If busformReturn = 6 Then
                    osType = 2
                End If
                busformReturn = 1
            End If
        End If ' User has NO existing init file;

        ' Setting Column Widths;
        fileChannel = 0
        ' Restoring runs for an ini longer than 10 characters on a fresh load. With reLoadUI set,
        ' this whole block is skipped, and the values cleared above are not re-read here.
        If theText.Length > 10 And Not reLoadUI Then
            For tabNo = 0 To 4
                fileNo = tabNo + 1
                param = "File#" & fileNo
                paramValue = findIniParam(theText, param & "ColumnWidths=", "")
                If paramValue.Length > 0 Then
                    zh = paramValue.Split(","c)
                    ' Up to 22 widths are taken per tab: "120,80,60" gives xCol(tab,0..2) = 120,
                    ' 80, 60 and leaves higher columns as they were.
                    For iNo = 0 To (zh.Length - 1)
                        If iNo > 21 Or iNo > (zh.Length - 1) Then
                            Exit For
                        End If
                        xCol(tabNo, iNo) = wIntVal(zh(iNo))
                    Next

                End If

                ' The Pwd key is read only for a path containing both character sequences tested
                ' here. After truncateStr trims it, wfEncrypt with True yields the text that
                ' replaces the "*****" placeholder inside fileName(tab, 0).
                If fileName(tabNo, 0).IndexOf(Convert.ToChar(58) & Convert.ToChar(47) & Convert.ToChar(47), StringComparison.OrdinalIgnoreCase) > -1 And fileName(tabNo, 0).IndexOf(Convert.ToChar(64).ToString, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    paramValue = findIniParam(theText, param & "Pwd=", "")
                    truncateStr(paramValue, CStr(Convert.ToChar(122).ToString + Convert.ToChar(37).ToString + Convert.ToChar(77).ToString), 0, 0)
                    decodedPwd = wfEncrypt(paramValue, True)
                    fileName(tabNo, 0) = wReplace(fileName(tabNo, 0), "*****", decodedPwd, 0, 0, 0)

                End If
                ' fnPtr columns filled for a tab: 3 from FileType, 7 from the first FileSpecs
                ' field, and 0, 1, 2, 9, 4 and 10 from CurrentSelection fields 1 to 6.
                fnPtr(tabNo, 3) = wIntVal(findIniParam(theText, param & "FileType=", ""))

                ' TranslatedFile;
                paramValue = findIniParam(theText, param & "TranslatedFile=", "")
                fileName(tabNo, 6) = ""
                ' A translated file is kept only if its path contains ".docx" and fileExists
                ' confirms it; otherwise column 6 stays empty.
                If paramValue.IndexOf(".docx", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    If fileExists(paramValue, False) Then
                        fileName(tabNo, 6) = paramValue
                    End If
                End If
                paramValue = findIniParam(theText, param & "FileSpecs=", "")
                ' Appending two commas means even an empty FileSpecs gives three elements, so the
                ' length test passes every time and zh(0) is read.
                zh = (paramValue & ",,").Split(Convert.ToChar(44))
                If (zh.Length - 1) > 0 Then
                    fnPtr(tabNo, 7) = wIntVal(zh(0))
                End If
                paramValue = findIniParam(theText, param & "Languages=", "")
                ' Without a comma the tab keeps empty languages; for the current tab these are
                ' later filled from userSourceLang and userTargetLang.
                If paramValue.IndexOf(",") > -1 Then
                    zh = paramValue.Split(Convert.ToChar(44))
                    flObject(tabNo).bSourceLang = zh(0)
                    flObject(tabNo).bTargetLang = zh(1)
                End If

                ' Current block loaded in grid;
                paramValue = findIniParam(theText, param & "CurrentSelection=", "")
                ' Ten padding commas guarantee at least eleven fields, so zh(6) exists even for an
                ' empty or short CurrentSelection.
                zh = (paramValue & ",,,,,,,,,,").Split(Convert.ToChar(44))
                flObject(tabNo).bBlockPointer = CLng(wVal(zh(0), False))
                ' A negative block pointer and negative fnPtr columns 2 and 9 are raised to 0.
                ' Column 4 is forced to 0 unless it is exactly 0 or 1, while column 10 is taken
                ' unchecked.
                If flObject(tabNo).bBlockPointer < 0 Then
                    flObject(tabNo).bBlockPointer = 0
                End If
                fnPtr(tabNo, 0) = wIntVal(zh(1))
                fnPtr(tabNo, 1) = wIntVal(zh(2))

                fnPtr(tabNo, 2) = wIntVal(zh(3))
                If fnPtr(tabNo, 2) < 0 Then
                    fnPtr(tabNo, 2) = 0
                End If
                fnPtr(tabNo, 9) = wIntVal(zh(4))
                If fnPtr(tabNo, 9) < 0 Then
                    fnPtr(tabNo, 9) = 0
                End If
                fnPtr(tabNo, 4) = wIntVal(zh(5))
                fnPtr(tabNo, 10) = wIntVal(zh(6))
                If fnPtr(tabNo, 4) < 0 Or fnPtr(tabNo, 4) > 1 Then
                    fnPtr(tabNo, 4) = 0
                End If
                paramValue = findIniParam(theText, param & "FindSetup=", "")
                zh = (paramValue & ",,,,,,,,,,").Split(Convert.ToChar(44))
                ' Field 0 equal to "1" makes searches case-sensitive. Fields 1, 2 and 4 count as
                ' true when they contain a "1" anywhere, so "01" also turns them on. Fields 3, 5
                ' and 6 use only their first three characters.
                If zh(0) = "1" Then
                    findCase(tabNo) = StringComparison.Ordinal
                Else
                    findCase(tabNo) = StringComparison.OrdinalIgnoreCase
                End If
                findWW(tabNo) = Convert.ToBoolean(zh(1).IndexOf("1") > -1)
                replaceRegex(tabNo) = Convert.ToBoolean(zh(2).IndexOf("1") > -1)
                typeOfFilter(tabNo) = wIntVal(wMid(zh(3), 1, 3))
                findConcExact(tabNo) = Convert.ToBoolean(zh(4).IndexOf("1") > -1)
                doReplaceIdx(tabNo) = wIntVal(wMid(zh(5), 1, 3))
                ' A tab without a stored field (no FindSetup) searches the whole unit.
                If zh(5).Length = 0 Then doReplaceIdx(tabNo) = 99
                concordanceIndex(tabNo) = wIntVal(wMid(zh(6), 1, 3))

                ' The find filter and concordance text are trimmed; the find, replace and search
                ' texts are kept exactly as stored.
                findFilter(tabNo, 0) = findIniParam(theText, param & "FindFilter=", "")
                findFilter(tabNo, 0) = findFilter(tabNo, 0).Trim()
                FR_FindText(tabNo) = findIniParam(theText, param & "FindReplaceText=", "")
                FR_ReplaceText(tabNo) = findIniParam(theText, param & "ReplaceText=", "")
                findConc(tabNo) = findIniParam(theText, param & "Concordance=", "").Trim()
                findText(tabNo) = findIniParam(theText, param & "SearchText=", "")
                propSelected(tabNo) = findIniParam(theText, param & "SelectedProps=", "")
                descSelected(tabNo) = findIniParam(theText, param & "SelectedDescs=", "")
            Next ' tabNo

            paramValue = findIniParam(theText, "ShowCompanions=", "")
            zh = (paramValue & ",,,,,,,,,,,,,,,,,").Split(Convert.ToChar(44))
            catShowTMcompanion = Convert.ToBoolean(zh(0) = "1")
            catShowGlossaryCompanion = Convert.ToBoolean(zh(1) = "1")
            catShowPreviewCompanion = Convert.ToBoolean(zh(2) = "1")
            previewFloat = Convert.ToBoolean(zh(3) = "1")

            paramValue = findIniParam(theText, "QAsetup=", "")
            zh = (paramValue & ",,,,,,,,,,,,,,,,,").Split(Convert.ToChar(44))
            qaFullOnlyReports = Convert.ToBoolean(zh(0) = "1")
            catSpellcheck = Convert.ToBoolean(zh(1) = "1")
            qaVerifyTags = Convert.ToBoolean(zh(2) = "1")
            qaVerifyPlaceables = Convert.ToBoolean(zh(3) = "1")
            qaVerifyPunctuation = Convert.ToBoolean(zh(4) = "1")
            qaVerifyLengths = Convert.ToBoolean(zh(5) = "1")
            qaVerifyProperNames = Convert.ToBoolean(zh(6) = "1")
            qaVerifyFirstLetter = Convert.ToBoolean(zh(7) = "1")
            qaVerifyTerminology = Convert.ToBoolean(zh(8) = "1")
            qaVerifyBlockList = Convert.ToBoolean(zh(9) = "1")
            catMinimalQAinTape = Convert.ToBoolean(zh(10) = "1")
            qaFullInTape = Convert.ToBoolean(zh(11) = "1")
            qaFullPopupWarnings = Convert.ToBoolean(zh(12) = "1")
            qaFullIPostIt = Convert.ToBoolean(zh(13) = "1")
            qaMinimalInTapeBottom = Convert.ToBoolean(zh(14) = "1")
            paramValue = findIniParam(theText, "CompanionLTWH=", "")
            ' CompanionLTWH is padded with 23 commas so that zg(0) to zg(20) exist; all 21
            ' positions are read, and missing ones reach wIntVal as empty strings.
            zg = (paramValue & ",,,,,,,,,,,,,,,,,,,,,,,").Split(Convert.ToChar(44))
            For rNo = 0 To 20
                companionsPos(rNo) = wIntVal(zg(rNo))
            Next

            adminPassword = findIniParam(theText, "AdminPassword=", "")
            fileOfAnonymous = findIniParam(theText, "AnonymousFile=", "")
            paramValue = findIniParam(theText, "AnonymousFigures,Emails,InList=", "")
            zh = (paramValue & ",,,").Split(Convert.ToChar(44))
            anonymousFigures = Convert.ToBoolean(zh(0) = "1")
            anonymousEmails = Convert.ToBoolean(zh(1) = "1")
            anonymousInList = Convert.ToBoolean(zh(2) = "1")

            paramValue = findIniParam(theText, "LanguageTolerance=", "")
            languageTolerance = wIntVal(paramValue)
            ' Only 2 is kept as a tolerance; any other value becomes 6.
            If languageTolerance <> 2 Then
                languageTolerance = 6
            End If
            fileUserInitials = findIniParam(theText, "UserInitials,Email=", "")
            ' The value is split at its commas, also when the initials before the first one are
            ' empty; the third field, the user ID, is optional.
            If fileUserInitials.IndexOf(",") > -1 Then
                zh = fileUserInitials.Split(",")
                fileUserInitials = zh(0)
                fileUserEmail = zh(1)
                If zh.Length > 2 Then
                    fileUserID = zh(2)
                End If
            End If

            ' A "µ" in the email separates a trailing number: "xµ7" leaves fileUserEmail as "x"
            ' and sets iniMonth to 7. oldfileUserEmail then records the email as loaded.
            If Not fileUserEmail.IndexOf("µ") = -1 Then
                zh = fileUserEmail.Split("µ"c)
                fileUserEmail = zh(0)
                iniMonth = wIntVal(zh(1))
            End If
            oldfileUserEmail = fileUserEmail
            ListOfSegmentBreaks = findIniParam(theText, "EndOfSegmentPunctuations=", "")
            paramValue = findIniParam(theText, "FuzzyThreshold=", "")
            catFuzzyThreshold = wIntVal(paramValue)
            ' Thresholds outside 50 to 99 fall back to 75, so a stored 40 or 100 gives 75.
            If catFuzzyThreshold < 50 Or catFuzzyThreshold > 99 Then
                catFuzzyThreshold = 75
            End If

            paramValue = findIniParam(theText, "CatToolView=", "")
            ' CatToolView needs more than 3 characters; a shorter value leaves the five view flags
            ' untouched rather than clearing them.
            If paramValue.Length > 3 Then
                zh = (paramValue & ",,,,,,").Split(Convert.ToChar(44))
                catShowNumbers = Convert.ToBoolean(zh(0) = "1")
                catShowTags = Convert.ToBoolean(zh(1) = "1")
                ' 2 is minimal, always in the past => No need to pick this one!!! This frees a slot!;
                catProgress = Convert.ToBoolean(zh(3) = "1")
                catPrefill = Convert.ToBoolean(zh(4) = "1")
                catHideToolBar = Convert.ToBoolean(zh(5) = "1")
            End If

            paramValue = findIniParam(theText, "RedundantTarget,Case,Numbers,Youngest,PassFilter=", "")
            zh = (paramValue & ",,,,,,,").Split(Convert.ToChar(44))
            redSourceTarget = Convert.ToBoolean(zh(0) = "1")
            redCase = Convert.ToBoolean(zh(1) = "1")
            redNumbers = Convert.ToBoolean(zh(2) = "1")
            redYoungest = Convert.ToBoolean(zh(3) = "1")
            redPassFilter = Convert.ToBoolean(zh(4) = "1")

            paramValue = findIniParam(theText, "SuspiciousLengthRatio,Value=", "")
            zh = (paramValue & ",,").Split(Convert.ToChar(44))
            suspiciousLengthRatio = Convert.ToBoolean(zh(0) = "1")
            suspiciousLengthRatioValue = wIntVal(zh(1))

            paramValue = findIniParam(theText, "SuspiciousStopWords,Ratio=", "")
            zh = (paramValue & ",,").Split(Convert.ToChar(44))
            suspiciousStopWords = Convert.ToBoolean(zh(0) = "1")
            suspiciousStopWordRatio = wIntVal(zh(1))

            paramValue = findIniParam(theText, "SuspiciousLength,Maximum,Minimum=", "")
            zh = (paramValue & ",,").Split(Convert.ToChar(44))
            suspiciousLength = Convert.ToBoolean(zh(0) = "1")
            suspiciousMinimum = wIntVal(zh(1))
            suspiciousMaximum = wIntVal(zh(2))
            ' The raw min,max text is kept as well, because the limits are parsed again from it
            ' after initLinguisticVariables.
            suspiciousMinimax = zh(1) & "," & zh(2)

            paramValue = findIniParam(theText, "SuspiciousSymbolRatio,Value=", "")
            zh = (paramValue & ",,").Split(Convert.ToChar(44))
            suspiciousSymbolRatio = Convert.ToBoolean(zh(0) = "1")
            suspiciousSymbolRatioValue = wIntVal(zh(1))

            paramValue = findIniParam(theText, "SuspiciousRunFilter,Identical=", "")
            zh = (paramValue & ",,").Split(Convert.ToChar(44))
            suspiciousRunFilter = Convert.ToBoolean(zh(0) = "1")
            suspiciousIdentical = Convert.ToBoolean(zh(1) = "1")

            paramValue = findIniParam(theText, "ReorganizeRemoveTags=", "")
            ' Unlike the other keys, this one is split at cTab after appending w09x12, and only
            ' its first field is used.
            zh = (paramValue & w09x12).Split(cTab)
            reorganizeRemoveTags = Convert.ToBoolean(zh(0) = "1")

            paramValue = findIniParam(theText, "ApplicationLeft,Top,Width,Height,Maximized=", "")
            zh = (paramValue & ",,,,").Split(Convert.ToChar(44))
            formLeft = wIntVal(zh(0))
            formTop = wIntVal(zh(1))
            formWidth = wIntVal(zh(2))
            formHeight = wIntVal(zh(3))
            windowIsMaximized = Convert.ToBoolean(zh(4) = "1")
            paramValue = findIniParam(theText, "MainDialogLeft,Top=", "")
            zh = (paramValue & ",,").Split(",")
            busFormX = wIntVal(zh(0))
            busFormY = wIntVal(zh(1))
            paramValue = findIniParam(theText, "SearchReplaceLeft,Top=", "")
            zh = (paramValue & ",,").Split(",")
            filterTestPos.X = wIntVal(zh(0))
            filterTestPos.Y = wIntVal(zh(1))

            listOfAnonymous = findIniParam(theText, "AnonymizationNameList=", "")
            iniSourceStopWords = findIniParam(theText, "SourceStopWords=", "")
            iniTargetStopWords = findIniParam(theText, "TargetStopWords=", "")
            iniAbbreviations(0) = findIniParam(theText, "SourceAbbreviations=", "")
            iniAbbreviations(1) = findIniParam(theText, "TargetAbbreviations=", "")

            allCommands = findIniParam(theText, "DictationCommands=", "")
            paramValue = findIniParam(theText, "RegexSampleText=", "")
            If paramValue.Length > 1 Then
                regexSample = paramValue
            End If
            catTestMtSourceSentence = findIniParam(theText, "TestMtSourceSentence=", "")
            catTestMtTargetSentence = findIniParam(theText, "TestMtTargetSentence=", "")
            catTestConcordance = findIniParam(theText, "TestConcordance=", "")

            rNo = 0
            For iNo = 0 To 20
                ' Recent files are read in order, and reading stops at the first missing number:
                ' with RecentFile1 and RecentFile2 set but RecentFile3 absent, a RecentFile4 is
                ' ignored.
                param = findIniParam(theText, "RecentFile" & CStr(iNo + 1) & "=", "")
                If param.Length > 0 Then
                    recentFiles(rNo) = param
                    rNo += 1
                Else
                    Exit For
                End If
            Next

            singleBlock = ""
            ' fileChannel is the loop variable here. isFilteredFile(True) therefore runs with
            ' fileChannel set to each of channels 0 to 5 whose path contains the sequence tested.
            ' fileChannel is reassigned from CurrentTab afterwards.
            For fileChannel = 0 To 5
                If fileName(fileChannel, 0).IndexOf(Convert.ToChar(58) & Convert.ToChar(47) & Convert.ToChar(47)) > -1 Then
                    isFilteredFile(True)
                End If

            Next

            theGeneralPrompt = findIniParam(theText, "AIsearchPrompt=", "")
            theContext = findIniParam(theText, "AIsearchContext=", "")
            param = findIniParam(theText, "TranslationTool=", "")
            ' TranslationTool needs a comma at index 3 or later, and 30 padding commas make zh(0)
            ' to zh(29) safe to read; field 21 is not read. Source and target language are taken
            ' only when not already set, while osType from field 17 replaces the current value.
            If param.Length > 3 AndAlso param.IndexOf(",", 3) > -1 Then
                zh = (param & ",,,,,,,,,,,,,,,,,,,,,,,,,,,,,,").Split(Convert.ToChar(44))
                If userSourceLang.Length < 1 Then userSourceLang = zh(0)
                If userTargetLang.Length < 1 Then userTargetLang = zh(1)
                catMinimalSetup = Convert.ToBoolean(zh(2) = "1")
                catFreeMTidx = wIntVal(zh(3))
                catMinimalUsesMT = Convert.ToBoolean(zh(4) = "1")
                catMinimalUsesTM = Convert.ToBoolean(zh(5) = "1")
                catMinimalUsesGlo = Convert.ToBoolean(zh(6) = "1")
                catUsesMT = Convert.ToBoolean(zh(7) = "1")
                userUsesTM = Convert.ToBoolean(zh(8) = "1")
                userUsesGlo1 = Convert.ToBoolean(zh(9) = "1")
                catPretranslateOnOpen = Convert.ToBoolean(zh(10) = "1")
                segmentAtParagraphs = Convert.ToBoolean(zh(11) = "1")
                mtIgnore100 = Convert.ToBoolean(zh(12) = "1")
                autoTags = Convert.ToBoolean(zh(13) = "1")
                catMinimalMTOneByOne = Convert.ToBoolean(zh(14) = "1")
                catPretranslateToolWithMT = Convert.ToBoolean(zh(15) = "1")
                catCopySource = Convert.ToBoolean(zh(16) = "1")
                osType = wIntVal(zh(17))
                userUsesAgents = Convert.ToBoolean(zh(18) = "1")
                noIconsOnTabs = Convert.ToBoolean(zh(19) = "1")
                dictationMode = Convert.ToBoolean(zh(20) = "1")
                catTagSetup = wIntVal(zh(22))
                userUsesGlo2 = Convert.ToBoolean(zh(23) = "1")
                concordanceChoice = wIntVal(zh(24))
                alignWrap = Convert.ToBoolean(zh(25) = "1")
                alignIsParallel = Convert.ToBoolean(zh(26) = "1")
                ptFontSize = wIntVal(zh(27))
                autoFuzzyThreshold = wIntVal(zh(28))
                mtThreshold = wIntVal(zh(29))

            End If

            param = findIniParam(theText, "CatTranslationMemory=", "")
            ' Memory and glossary paths are accepted only if the file exists. Glossary slot 1
            ' takes the translator glossary and slot 0 the client glossary.
            If fileExists(param, False) Then
                catTMfile = param
            End If
            param = findIniParam(theText, "CatTranslatorGlossary=", "")
            If fileExists(param, False) Then
                catGlossaryFile(1) = param
            End If
            param = findIniParam(theText, "CatClientGlossary=", "")
            If fileExists(param, False) Then
                catGlossaryFile(0) = param
            End If
            param = findIniParam(theText, "TranslationToolRemoteTM=", "")
            If param.Length > 3 Then
                If param.IndexOf(",", 3) > -1 Then
                    zh = (param & ",,,,,").Split(Convert.ToChar(44))
                    catRemoteTM = zh(0)
                    catRemoteTMactive = zh(1) = "1"
                    userUsesRemoteGlossary = Convert.ToBoolean(zh(2) = "1")
                    gloAddToRemote = Convert.ToBoolean(zh(3) = "1")
                    gloAddToCritical = Convert.ToBoolean(zh(4) = "1")
                    gloAddToAuxiliary = Convert.ToBoolean(zh(5) = "1")
                End If
            End If

            ' Table of MT Engines;
            For rNo = 0 To 19
                ' Reload only those used by user;
                If theText.IndexOf("MT_Web" & CStr(rNo + 1) & "=") > -1 Then
                    ' MT_Web1 fills slot 0; slots whose key is absent keep the empty mtDef set at
                    ' the start.
                    mtProperties(rNo).mtDef = findIniParam(theText, "MT_Web" & CStr(rNo + 1) & "=", "")
                End If
            Next rNo

            fileChannel = wIntVal(findIniParam(theText, "CurrentTab=", ""))

            ' The tab index is clamped to the loaded tabs: CurrentTab=4 with nbrTabs 2 gives 1.
            ' With nbrTabs 0 the upper clamp yields -1, which the next test lifts back to 0.
            If fileChannel < 0 Then fileChannel = 0
            If fileChannel > nbrTabs - 1 Then fileChannel = nbrTabs - 1
            If fileChannel < 0 Then fileChannel = 0
            If fileChannel < 0 Or fileChannel > 4 Then fileChannel = 0

            initLinguisticVariables()
            ' Reapplying the stored limits after initLinguisticVariables keeps the ini values in
            ' suspiciousMinimum and suspiciousMaximum.
            If suspiciousMinimax.IndexOf(",") > 0 Then
                zh = suspiciousMinimax.Split(",")
                suspiciousMinimum = wIntVal(zh(0))
                suspiciousMaximum = wIntVal(zh(1))
            End If
            ' All three at zero means the suspicious-segment keys were absent or zero, so a full
            ' default set is installed.
            If suspiciousMinimum = 0 And suspiciousMaximum = 0 And suspiciousStopWordRatio = 0 Then
                suspiciousMaximum = 2000
                suspiciousMinimum = 10
                suspiciousSymbolRatioValue = 50
                suspiciousStopWordRatio = 15
                suspiciousLengthRatioValue = 50
                suspiciousMinimax = "5,2000"
            End If

            ' Only the current tab inherits the user languages when its own are empty; other tabs
            ' keep what the ini gave them, and makeShortLang runs after this fill.
            If flObject(fileChannel).bSourceLang.Length < 1 Then
                flObject(fileChannel).bSourceLang = userSourceLang
            End If
            If flObject(fileChannel).bTargetLang.Length < 1 Then
                flObject(fileChannel).bTargetLang = userTargetLang
            End If

            makeShortLang()
            currentTheme = wIntVal(findIniParam(theText, "CurrentTheme=", ""))
            param = findIniParam(theText, "Content_FontName,Size=", "")
            zh = (param & ",,").Split(",")
            gridFontName = zh(0)
            gridFontSize = CSng(wVal(zh(1), False))
            ' Font name and size are copied to the win fields before setFonts, so both pairs hold
            ' the same values at this point.
            winGridFontName = gridFontName
            winGridFontSize = gridFontSize
            setFonts()

            ' ENDING the loading of wfInit file;

            blockEvents = False

            ' The address box autocompletion is rebuilt only when osType is not 1 and isReallyMac
            ' is False.
            If Not osType = 1 And Not isReallyMac Then
                Dim autosuggest As New AutoCompleteStringCollection()
                addressBox.AutoCompleteSource = AutoCompleteSource.None
                addressBox.AutoCompleteSource = AutoCompleteSource.CustomSource
                addressBox.AutoCompleteCustomSource.Clear()
                tabNo = 0
                param = w09
                Try
                    ' Up to ten recent files are added. param collects them as a list in which
                    ' each name is followed by w09 and the whole list starts with w09, so folder
                    ' files already listed are skipped by exact match below.
                    For rNo = 0 To 9
                        If rNo < recentFiles.Length Then
                            If recentFiles(rNo).Length > 0 Then
                                autosuggest.Add(recentFiles(rNo))
                                tabNo += 1
                                param &= recentFiles(rNo) & w09
                            End If
                        End If
                    Next
                Catch ex As Exception
                    rNo = 0
                End Try

                ' The folder to list is the current tab's, else the first of tabs 0 to 5 with a
                ' folder longer than one character, else applicationDir, else the process base
                ' directory.
                theText = getFolderFromFile(fileName(fileChannel, 0))
                If theText.Length < 1 Then
                    For iNo = 0 To 5
                        theText = getFolderFromFile(fileName(iNo, 0))
                        If theText.Length > 1 Then
                            Exit For
                        End If
                    Next
                End If
                If theText.Length < 1 Then theText = applicationDir
                If theText.Length < 1 Then theText = AppDomain.CurrentDomain.BaseDirectory
                autosuggest.Add("xx")
                Try
                    ' If listing that folder throws, applicationDir is listed instead.
                    zh = Directory.GetFiles(theText)
                Catch ex As Exception
                    zh = Directory.GetFiles(applicationDir)
                End Try
                ' tabNo is reset so the cap counts only folder files; the loop stops once more
                ' than 30 have been added, allowing at most 31.
                tabNo = 0
                For Each filePath As String In zh
                    If tabNo > 30 Then Exit For
                    ' The sum works as an OR. With neither ".tbx" nor ".docx" it is -1+1-1 = -1.
                    ' With only ".docx" at index p it is p, and with only ".tbx" at q it is q. So
                    ' paths naming .txt, .tmx, .tbx or .docx pass.
                    If filePath.IndexOf(".txt", 0, StringComparison.OrdinalIgnoreCase) > -1 Or filePath.IndexOf(".tmx", 0, StringComparison.OrdinalIgnoreCase) > -1 Or filePath.IndexOf(".tbx", 0, StringComparison.OrdinalIgnoreCase) + 1 + filePath.IndexOf(".docx", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                        ' rNo is the index two characters before the last dot, and a "_" just
                        ' before that drops the file. For "report_fr.tmx" the dot is at 9, so rNo
                        ' is 7 and the "_" at 6 excludes it.
                        rNo = filePath.LastIndexOf(".") + 1 - 3
                        If rNo > 5 Then
                            If filePath.IndexOf("_", rNo - 1) + 1 = rNo Then
                                filePath = ""
                            End If
                        End If
                        If filePath.Length > 0 And param.IndexOf(filePath & w09, 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                            autosuggest.Add(filePath)
                            tabNo += 1
                        End If
                    End If
                Next
                If autosuggest.Count > 0 Then
                    autosuggest(0).Remove(0, 1)
                End If

                If autosuggest.Count > 0 Then
                    Try
                        ' Assignment failures are caught, and a message appears only when
                        ' isDebugger is set.
                        addressBox.AutoCompleteCustomSource = autosuggest
                    Catch ex As Exception
                        If isDebugger Then WfMessageBox("Error in AddressBox AutoSuggest", 0, "+Tools")
                    End Try

                End If
                autosuggest = Nothing
            End If

        End If ' theText.Length>10;

        ' This covers the first-run path, where the restore block and its initLinguisticVariables
        ' call were skipped.
        If myRegexQAD Is Nothing Or listOfNonLetters.Length < 10 Then
            initLinguisticVariables()
        End If

        ' When the initials have at least two non-blank characters and fileUserID does not start
        ' with their first two letters in upper case, the ID is rebuilt. Initials "jd" with email
        ' "xyz" give "jd", then "y" from PadLeft(2,"A").Substring(1,1), so the ID becomes "JDY".
        If fileUserInitials.Trim().Length > 1 Then
            If Not fileUserID.IndexOf(fileUserInitials.Substring(0, 2).ToUpper()) = 0 Then
                fileUserID = fileUserInitials.Trim()
                If fileUserID.Length < 2 Then
                    fileUserID &= fileUserEmail.Substring(0, 1)
                End If
                If fileUserID.Length < 3 Then
                    fileUserID &= fileUserEmail.PadLeft(2, "A"c).Substring(1, 1)
                End If
                fileUserID = fileUserID.ToUpper()
            End If
        End If

        ' An ID that is still blank gets three letters from listOfLetters, at indexes 0 to 23
        ' taken from the current millisecond mod 24. The 2 ms wait between picks makes repeated
        ' letters less likely.
        If fileUserID.Trim().Length < 1 And listOfLetters.Length > 10 Then
            For iNo = 1 To 3
                rNo = DateTime.Now.Millisecond Mod 24
                fileUserID &= listOfLetters.Substring(rNo, 1)
                waitMilliSeconds(2, False)
            Next
            fileUserID = fileUserID.ToUpper()
        End If


        ' Setting Main Win Size:
        sanityMainWidthHeight()
        ' sanityMainWidthHeight runs before the stored size and position are applied to the form.
        Me.Width = formWidth
        Me.Height = formHeight
        Me.Left = formLeft
        Me.Top = formTop


        ' Quick Debug Access;
        If fileUserInitials.IndexOf("debuggeR") > -1 Then
            ' The marker is matched case-sensitively within the initials. Without it,
            ' dictationMode is forced off, overriding TranslationTool field 20.
            isDebugger = True
            If Not tabLabel0.Visible Then
                fileExists(applicationDir & "debug.txt", True)
            End If
        Else
            dictationMode = False
        End If

        For rNo = 0 To 19
            ' Every mtUrl of slots 0 to 19 is cleared before setCatMinimalMT runs.
            mtProperties(rNo).mtUrl = ""
        Next
        setCatMinimalMT()

        ' Repeated here so that the range also holds on the first-run path, where FuzzyThreshold
        ' was never read.
        If catFuzzyThreshold < 50 Or catFuzzyThreshold > 99 Then
            catFuzzyThreshold = 75
        End If
        ' A maximum not above the minimum, or below 10, resets both limits: minimum 10 with
        ' maximum 5 becomes 2 and 2000.
        If suspiciousMaximum <= suspiciousMinimum Or suspiciousMaximum < 10 Then
            suspiciousMinimum = 2
            suspiciousMaximum = 2000
        End If
        ' When the first three MT definitions together have fewer than 10 characters, minimal
        ' setup is switched on and resetMT("") runs.
        If mtProperties(0).mtDef.Length + mtProperties(1).mtDef.Length + mtProperties(2).mtDef.Length < 10 Then
            catMinimalSetup = True
            resetMT("")
        End If

    End Sub

End Class
