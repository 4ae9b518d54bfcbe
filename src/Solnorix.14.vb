Imports System.Net.Http

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the position of the next start tag in dataBlock, found by posStartTag, whose first
    ''' 100 characters do not contain "untranslatable" (case-sensitive). Tags that do contain it are
    ''' skipped by searching again from them. A result of zero or less from posStartTag ends the
    ''' search with 0, so 0 means there is no further usable unit.
    ''' </summary>
    Public Function getNextValidTransUnit(ByVal iPos As Integer) As Integer
        Dim thisIdx As Integer
        Do
            ' The +10 offset starts each search past the tag just found, so the same tag is never
            ' returned twice.
            thisIdx = posStartTag(dataBlock, iPos + 10)
            If thisIdx <= 0 Then
                Return 0
            ElseIf wMid(dataBlock, thisIdx, 100).IndexOf("untranslatable") = -1 Then
                Exit Do
            Else
                iPos = thisIdx
            End If
        Loop
        Return thisIdx
    End Function

    ''' <summary>
    ''' Reports whether the unit at slot 9 of fnPtr is the last translatable one. It walks forward
    ''' entry by entry from 10 past that slot, for at most 256 entries. Every exit writes the saved
    ''' pointer back into slot 9, so the caller's position is the same whatever the result.
    ''' </summary>
    Public Function weHitTheLastLine() As Boolean
        Dim oldPointer, currPos, loopCount, retCode, currTagEnd As Integer

        oldPointer = fnPtr(fileChannel, 9)
        fnPtr(fileChannel, 9) += 10
        ' Reaching 256 entries, or a zero pointer, ends the loop and returns False.
        Do While fnPtr(fileChannel, 9) > 0 And loopCount < 256
            Dim tempBlock As String = ""
            setStartEndOfEntry(currPos, tempBlock)
            ' A zero currPos or a zero pointer after setStartEndOfEntry means no further entry was
            ' found. Only here can the result be True: getNextValidTransUnit must find no unit
            ' after the old position, and thisIsTheLastBlock must also agree.
            If currPos = 0 Or fnPtr(fileChannel, 9) = 0 Then
                If getNextValidTransUnit(oldPointer + 10) = 0 AndAlso thisIsTheLastBlock() Then
                    fnPtr(fileChannel, 9) = oldPointer
                    Return True
                End If
                fnPtr(fileChannel, 9) = oldPointer
                Return False
            End If
            retCode = lineStatusAndSplit(tempBlock, True)
            ' A status of 1 ends the scan with False only from the third entry on. loopCount is
            ' still 0 and 1 for the first two entries, so they are passed over even when they
            ' return 1.
            If retCode = 1 And loopCount > 1 Then
                fnPtr(fileChannel, 9) = oldPointer
                Return False
            End If
            If currTagEnd = 1 Then
                fnPtr(fileChannel, 9) = oldPointer
                Return False
            End If
            loopCount += 1

            ' The pointer always grows. If currPos lies past it, it jumps to currPos + 4,
            ' otherwise it steps by 4. Example: pointer 500 and currPos 620 give 624; currPos 480
            ' gives 504.
            If currPos > fnPtr(fileChannel, 9) Then
                fnPtr(fileChannel, 9) = currPos + 4
            Else
                fnPtr(fileChannel, 9) += 4
            End If
            currPos = fnPtr(fileChannel, 9)
        Loop
        fnPtr(fileChannel, 9) = oldPointer
        Return False
    End Function

    '------SolnoRix procedures----------

    Public Sub findShowWFSunit(ByVal theTU As String, ByVal thePtr As Integer)
        ' Shows a unit in the editor. The text to look for is the source field of theTU, or its
        ' target field when the source is shorter than 2 characters. A negative thePtr is replaced
        ' by a position taken from the reply of MachineTranslation.postCommandWFR. The page is
        ' then loaded around that position, and findTextInPage selects the matching cell.
        Dim tPos As Integer
        Dim val As String = ""
        Dim lookFor As String

        ' Filtered views are refused with a message before any state is changed.
        If FilterIsApplied(fileChannel) > 0 Then
            WfMessageBox("This is not available in filtered mode.", MsgBoxStyle.OkOnly, "+Tools")
            Exit Sub
        End If
        zh = (theTU & w09x12).Split(cTab)
        lookFor = zh(tuSourceIdx)
        If lookFor.Length < 2 Then lookFor = zh(tuTargetIdx)
        If thePtr < 0 Then
            If fnPtr(fileChannel, 6) <> 0 Then
                val = MachineTranslation.postCommandWFR(8, theTU)
            Else
                val = MachineTranslation.postCommandWFR(8, theTU)
            End If
            ' tPos is the 1-based position of the first w13 in the reply, or 0 when there is none.
            ' Only a w13 past the fourth character is accepted, and the number read from the text
            ' after it becomes the pointer.
            tPos = val.IndexOf(w13) + 1
            If tPos > 4 Then
                thePtr = wIntVal(wMid(val, tPos + 1, -1))
            End If
        End If
        ' If no pointer could be obtained, the view scrolls to the end instead of showing a unit.
        If thePtr < 0 Then
            scrollToEnd(False)
            Exit Sub
        End If
        ' The block pointer is set 100 before the unit and the view is moved back 4 lines, so the
        ' page shown starts before the unit.
        flObject(fileChannel).bBlockPointer = thePtr - 100
        fnPtr(fileChannel, 2) = 1
        moveBackInFileNbrOfLines(4)
        displayEditorPage(False, False)
        findTextInPage(lookFor)
    End Sub

    ''' <summary>
    ''' Selects the grid cell containing cellToFind. It temporarily sets this tab's search to a
    ''' case-insensitive, non-whole-word search for that text, then runs FoundText on each row's Tag
    ''' and that row's cells. The caller's search text, case, whole-word flag and find-next icon
    ''' visibility are saved first and put back afterwards. blockEvents is left False.
    ''' </summary>
    Public Sub findTextInPage(ByVal cellToFind As String)
        Dim x As Integer
        Dim y As Integer
        Dim csComp As StringComparison = findCase(fileChannel)
        Dim isWw As Boolean = findWW(fileChannel)
        Dim temptext As String = findText(fileChannel)
        Dim hasNext As Boolean = findNextIcon.Visible

        findCase(fileChannel) = StringComparison.OrdinalIgnoreCase
        findWW(fileChannel) = False
        findText(fileChannel) = cellToFind
        blockEvents = False

        For y = 0 To dgvRowCount - 1
            ' Only the first row whose Tag matches is used, and its first matching cell sets
            ' column slot 1. If the Tag matches but no cell does, the inner loop ends with x equal
            ' to ColumnCount, so column 0 is chosen. Either way the row loop stops here.
            If FoundText(ResultsGrid.Rows(y).Tag.ToString, 1, False) > 0 Then
                For x = 0 To ResultsGrid.ColumnCount - 1
                    If FoundText(ResultsGrid.Rows(y).Cells(x).Value.ToString, 1, False) > 0 Then
                        fnPtr(fileChannel, 1) = x
                        Exit For
                    End If
                Next x
                If x <= ResultsGrid.ColumnCount - 1 Then
                    Exit For
                Else
                    fnPtr(fileChannel, 1) = 0
                    Exit For
                End If
            End If
        Next y
        ' After a For loop that runs to the end, y equals dgvRowCount, so this is true only when a
        ' row matched. Otherwise row slot 0 keeps its old value for selectCell.
        If y <= dgvRowCount - 1 Then
            fnPtr(fileChannel, 0) = y
        End If
        findText(fileChannel) = temptext
        findWW(fileChannel) = isWw
        findNextIcon.Visible = hasNext

        findCase(fileChannel) = csComp
        selectCell(False)
    End Sub

    ''' <summary>
    ''' Does nothing while the window is maximized. The limits are the sums of the working-area
    ''' widths and heights of all screens, raised to at least 1000 by 700. When no size is stored
    ''' (both zero), the window gets 80% of the primary screen at 25,25; for example, 1920 by 1080
    ''' gives 1536 by 864. sanitizeSizes then checks the four values under the name "Main".
    ''' </summary>
    Public Sub sanityMainWidthHeight()
        Dim idx As Integer

        If windowIsMaximized = False Then
            screenMaxWidth = 0
            screenMaxHeight = 0
            For idx = 0 To Screen.AllScreens.Count - 1
                screenMaxWidth = screenMaxWidth + Screen.AllScreens(idx).WorkingArea.Width
                screenMaxHeight = screenMaxHeight + Screen.AllScreens(idx).WorkingArea.Height
            Next idx
            If screenMaxWidth < 1000 Then screenMaxWidth = 1000
            If screenMaxHeight < 700 Then screenMaxHeight = 700
            If formWidth = 0 And formHeight = 0 Then
                formWidth = CInt(Screen.PrimaryScreen.Bounds.Width * 0.8)
                formHeight = CInt(Screen.PrimaryScreen.Bounds.Height * 0.8)
                formLeft = 25
                formTop = 25
            End If

            sanitizeSizes(formLeft, formTop, formWidth, formHeight, "Main")
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole configuration as one string of key=value lines separated by w1310 and
    ''' writes it to iniPathFile. It then writes a second file in applicationDir that records that
    ''' path. The tab loop reuses the global fileChannel and closes each tab's binary file. For that
    ''' reason the current channel and dataBlock are saved first and restored, with the binary file
    ''' reopened, at the end.
    ''' </summary>
    Public Sub saveConfig()
        Dim mfi As String
        Dim x, y As Integer
        Dim theKey, theFile, ityp, tst As String
        Dim tempDataBlock As String
        Dim savedChannel As Integer

        theKey = ""
        ityp = ""
        theFile = ""
        tst = ""

        savedChannel = fileChannel
        tempDataBlock = dataBlock
        mfi = "[Solnorix +Tools]"
        formLeft = Me.Left
        formTop = Me.Top

        ' Width and height are only taken when the window is not maximized, so the stored size
        ' stays the normal-window size saved next to the maximized flag.
        windowIsMaximized = (WindowState = FormWindowState.Maximized)
        If windowIsMaximized = False Then
            formWidth = Me.Width
            formHeight = Me.Height
        End If
        sanityMainWidthHeight()

        Dim currDateTime As DateTime = DateTime.Now
        x = currDateTime.Month

        ' Once the month differs from iniMonth, or areStringsEqual gives a nonzero result for the
        ' current and old email, a request carrying the email and user ID goes out through
        ' MachineTranslation. mtChannel is 21 during the call and 0 after it, followed by a 10 ms
        ' wait.
        If (iniMonth <> currDateTime.Month) Or areStringsEqual(fileUserEmail, oldfileUserEmail, 1) <> 0 Then
            ityp = "https://www.toolvendor.example/ptHome.php?me=" + fileUserEmail + "&my=" + fileUserID
            Dim SomeContent As New System.Net.Http.StringContent("")
            mtChannel = 21
            MachineTranslation.httpClientDispose(21)
            MachineTranslation.requestHTTP(ityp, "", "", True)
            mtChannel = 0
            MachineTranslation.waitMilliSeconds(10, False)
        End If

        mfi += w1310 + "CurrentTab=" + fileChannel.ToString
        ' x still holds the current month here; it is stored after the "µ" for the month
        ' comparison above.
        mfi += w1310 + "UserInitials,Email=" + fileUserInitials + "," + fileUserEmail + "µ" + x.ToString + "," + fileUserID
        mfi += w1310 + "Content_FontName,Size=" + winGridFontName + "," + winGridFontSize.ToString
        mfi += w1310 + "CurrentTheme=" + currentTheme.ToString
        mfi += w1310 + "EndOfSegmentPunctuations=" + ListOfSegmentBreaks
        mfi += w1310 + "FuzzyThreshold=" + catFuzzyThreshold.ToString
        mfi += w1310

        ' The loop runs the global fileChannel over every tab, so all the per-channel arrays below
        ' read that tab's values.
        For fileChannel = 0 To nbrTabs - 1
            MachineTranslation.closeBinaryFile()
            theKey = w1310 + "File#" + (fileChannel + 1).ToString
            theFile = fileName(fileChannel, 0)
            ' For a path with "://" and "@", the text between the colon found from index 7 on and
            ' the "@" is taken as a password. It is masked as ":*****@" in PathName and written to
            ' Pwd encoded by wfEncrypt in mode 1. Starting at index 7 passes the colon of "://"
            ' for schemes shorter than seven characters.
            If theFile.IndexOf("://") > -1 And theFile.IndexOf("@") > -1 Then
                y = theFile.IndexOf(":", 7) + 1
                ityp = ""
                tst = ""
                If y > 0 Then
                    ityp = wMid(theFile, y + 1, -1)
                    MachineTranslation.truncateStr(ityp, "@", 0, 0)
                    If ityp.Length > 0 Then
                        tst = ":*****@"
                        theFile = wReplace(theFile, ":" & ityp & "@", tst, 0, 0, 0)
                        ityp = wfEncrypt(ityp, 1)
                    End If
                End If
                mfi += theKey + "PathName=" + theFile

                ' Pwd always ends in "z%M", and holds only that when no password text was found.
                ityp += "z%M"
                mfi += theKey + "Pwd=" + ityp

            Else
                mfi += theKey + "PathName=" + fileName(fileChannel, 0)
            End If
            mfi += theKey + "FileType=" + fnPtr(fileChannel, 3).ToString
            If fileName(fileChannel, 6).IndexOf(".docx", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                mfi += theKey + "TranslatedFile=" + fileName(fileChannel, 6)
            End If
            mfi += theKey + "FileSpecs=" + fnPtr(fileChannel, 7).ToString + ","

            If flObject(fileChannel).bSourceLang.Length > 1 And flObject(fileChannel).bTargetLang.Length > 1 Then
                mfi += theKey + "Languages=" + flObject(fileChannel).bSourceLang + "," + flObject(fileChannel).bTargetLang
            End If
            ' These comma fields hold slots 2, 9, 4 and 10 in that order, after the block pointer
            ' and row and column slots 0 and 1. Their position is their meaning.
            theFile = "," + fnPtr(fileChannel, 2).ToString + "," + fnPtr(fileChannel, 9).ToString + "," + fnPtr(fileChannel, 4).ToString + "," + fnPtr(fileChannel, 10).ToString

            mfi += theKey + "CurrentSelection=" + flObject(fileChannel).bBlockPointer.ToString + "," + fnPtr(fileChannel, 0).ToString + "," + fnPtr(fileChannel, 1).ToString + theFile

            mfi += theKey + "ColumnWidths="
            ' Exactly 22 column widths, each followed by a comma.
            For x = 0 To 21
                mfi += xCol(fileChannel, x).ToString + ","
            Next x

            ' "1" is match case on, as loadConfig reads it back.
            If findCase(fileChannel) = StringComparison.Ordinal Then
                theFile = "1,"
            Else
                theFile = "0,"
            End If
            addBooleanToString(theFile, findWW(fileChannel))
            addBooleanToString(theFile, replaceRegex(fileChannel))
            theFile += typeOfFilter(fileChannel).ToString + ","
            addBooleanToString(theFile, findConcExact(fileChannel))
            theFile += doReplaceIdx(fileChannel).ToString + ","
            theFile += concordanceIndex(fileChannel).ToString + ","
            mfi += theKey + "FindSetup=" + theFile
            mfi += theKey + "FindFilter=" + findFilter(fileChannel, 0)
            mfi += theKey + "FindReplaceText=" + FR_FindText(fileChannel)
            mfi += theKey + "ReplaceText=" + FR_ReplaceText(fileChannel)
            mfi += theKey + "Concordance=" + findConc(fileChannel)
            mfi += theKey + "SearchText=" + findText(fileChannel)
            mfi += theKey + "SelectedProps=" + propSelected(fileChannel)
            mfi += theKey + "SelectedDescs=" + descSelected(fileChannel)
            mfi += w1310
        Next

        mfi += w1310 + "LanguageTolerance=" + languageTolerance.ToString
        mfi += w1310 + "AdminPassword=" + adminPassword

        ' TranslationTool is one positional comma list. The fixed 0 in the middle and the three
        ' trailing commas keep every field at a fixed index.
        theFile = userSourceLang + "," + userTargetLang + ","
        addBooleanToString(theFile, catMinimalSetup)
        theFile += catFreeMTidx.ToString + ","
        addBooleanToString(theFile, catMinimalUsesMT)
        addBooleanToString(theFile, catMinimalUsesTM)
        addBooleanToString(theFile, catMinimalUsesGlo)
        addBooleanToString(theFile, catUsesMT)
        addBooleanToString(theFile, userUsesTM)
        addBooleanToString(theFile, userUsesGlo1)
        addBooleanToString(theFile, catPretranslateOnOpen)
        addBooleanToString(theFile, segmentAtParagraphs)
        addBooleanToString(theFile, mtIgnore100)
        addBooleanToString(theFile, autoTags)
        addBooleanToString(theFile, catMinimalMTOneByOne)
        addBooleanToString(theFile, catPretranslateToolWithMT)
        addBooleanToString(theFile, catCopySource)
        theFile += osType.ToString + ","
        addBooleanToString(theFile, userUsesAgents)
        addBooleanToString(theFile, noIconsOnTabs)
        addBooleanToString(theFile, dictationMode)
        addBooleanToString(theFile, False)
        theFile += catTagSetup.ToString + ","
        addBooleanToString(theFile, userUsesGlo2)
        theFile += concordanceChoice.ToString + ","
        addBooleanToString(theFile, alignWrap)
        addBooleanToString(theFile, alignIsParallel)
        theFile += ptFontSize.ToString + "," + autoFuzzyThreshold.ToString + "," + mtThreshold.ToString + ",,,"
        mfi += w1310 + "TranslationTool=" + theFile

        theFile = catRemoteTM + ","
        addBooleanToString(theFile, catRemoteTMactive)
        addBooleanToString(theFile, userUsesRemoteGlossary)
        addBooleanToString(theFile, gloAddToRemote)
        addBooleanToString(theFile, gloAddToCritical)
        addBooleanToString(theFile, gloAddToAuxiliary)
        mfi += w1310 + "TranslationToolRemoteTM=" + theFile

        theFile = ""
        addBooleanToString(theFile, qaFullOnlyReports)
        addBooleanToString(theFile, catSpellcheck)
        addBooleanToString(theFile, qaVerifyTags)
        addBooleanToString(theFile, qaVerifyPlaceables)
        addBooleanToString(theFile, qaVerifyPunctuation)
        addBooleanToString(theFile, qaVerifyLengths)
        addBooleanToString(theFile, qaVerifyProperNames)
        addBooleanToString(theFile, qaVerifyFirstLetter)
        addBooleanToString(theFile, qaVerifyTerminology)
        addBooleanToString(theFile, qaVerifyBlockList)
        addBooleanToString(theFile, catMinimalQAinTape)
        addBooleanToString(theFile, qaFullInTape)
        addBooleanToString(theFile, qaFullPopupWarnings)
        addBooleanToString(theFile, qaFullIPostIt)
        addBooleanToString(theFile, qaMinimalInTapeBottom)
        mfi += w1310 + "QAsetup=" + theFile

        theFile = ""
        addBooleanToString(theFile, catShowNumbers)
        addBooleanToString(theFile, catShowTags)
        ' A fixed "1," occupies the third field of CatToolView.
        theFile += "1,"
        addBooleanToString(theFile, catProgress)
        addBooleanToString(theFile, catPrefill)
        addBooleanToString(theFile, catHideToolBar)
        mfi += w1310 + "CatToolView=" + theFile

        mfi += w1310 + "CatTranslationMemory=" + catTMfile
        mfi += w1310 + "CatTranslatorGlossary=" + catGlossaryFile(1)
        mfi += w1310 + "CatClientGlossary=" + catGlossaryFile(0)

        If catShowTMcompanion Then theFile = "1," Else theFile = "0,"
        addBooleanToString(theFile, catShowGlossaryCompanion)
        addBooleanToString(theFile, catShowPreviewCompanion)
        addBooleanToString(theFile, previewFloat)
        mfi += w1310 + "ShowCompanions=" + theFile

        theFile = ""
        ' 21 companion position values are written, each ending in a comma.
        For x = 0 To 20
            theFile = theFile + companionsPos(x).ToString + ","
        Next x
        mfi += w1310 + "CompanionLTWH=" + theFile

        ' Up to 20 MT definitions are written, skipping empty ones. Outside a debugger,
        ' ReplaceIfFound puts "{apiKey}" in place of microsoftKey in each definition before it is
        ' written.
        For x = 0 To 19
            If mtProperties(x).mtDef.Length > 0 Then
                If isDebugger = False Then
                    MachineTranslation.ReplaceIfFound(mtProperties(x).mtDef, microsoftKey, "{apiKey}", 0)
                End If
                mfi += w1310 + "MT_Web" + (x + 1).ToString + "=" + mtProperties(x).mtDef
            End If
        Next x

        mfi += w1310 + "AnonymousFile=" + fileOfAnonymous

        theFile = ""
        addBooleanToString(theFile, anonymousFigures)
        addBooleanToString(theFile, anonymousEmails)
        addBooleanToString(theFile, anonymousInList)
        mfi += w1310 + "AnonymousFigures,Emails,InList=" + theFile
        theFile = ""

        addBooleanToString(theFile, redSourceTarget)
        addBooleanToString(theFile, redCase)
        addBooleanToString(theFile, redNumbers)
        addBooleanToString(theFile, redYoungest)
        addBooleanToString(theFile, redPassFilter)
        mfi += w1310 + "RedundantTarget,Case,Numbers,Youngest,PassFilter=" + theFile

        ' For each Suspicious key, the key text is appended first, then the flag field, then its
        ' value.
        mfi += w1310 + "SuspiciousLength,Maximum,Minimum="
        theFile = ""
        addBooleanToString(theFile, suspiciousLength)
        theFile += suspiciousMinimax
        mfi += theFile

        mfi += w1310 + "SuspiciousLengthRatio,Value="
        theFile = ""
        addBooleanToString(theFile, suspiciousLengthRatio)
        theFile = theFile + suspiciousLengthRatioValue.ToString
        mfi += theFile

        mfi += w1310 + "SuspiciousStopWords,Ratio="
        theFile = ""
        addBooleanToString(theFile, suspiciousStopWords)
        theFile = theFile + suspiciousStopWordRatio.ToString
        mfi += theFile

        mfi += w1310 + "SuspiciousSymbolRatio,Value="
        theFile = ""
        addBooleanToString(theFile, suspiciousSymbolRatio)
        theFile = theFile + suspiciousSymbolRatioValue.ToString
        mfi += theFile

        mfi += w1310 + "SuspiciousRunFilter,Identical="
        theFile = ""
        addBooleanToString(theFile, suspiciousRunFilter)
        addBooleanToString(theFile, suspiciousIdentical)
        mfi += theFile

        mfi += w1310 + "ReorganizeRemoveTags="
        theFile = ""
        addBooleanToString(theFile, reorganizeRemoveTags)
        mfi += theFile

        theFile = formLeft.ToString + "," + formTop.ToString + "," + formWidth.ToString + "," + formHeight.ToString + ","
        addBooleanToString(theFile, windowIsMaximized)
        mfi += w1310 + "ApplicationLeft,Top,Width,Height,Maximized=" + theFile
        mfi += w1310 + "MainDialogLeft,Top=" + busFormX.ToString + "," + busFormY.ToString
        theFile = filterTestPos.X.ToString + "," + filterTestPos.Y.ToString
        mfi += w1310 + "SearchReplaceLeft,Top=" + theFile
        ' Only non-empty entries among the 21 recent files are written, keeping their own numbers,
        ' so the numbering can have gaps.
        For x = 0 To 20
            If recentFiles(x).Length > 0 Then mfi += w1310 + "RecentFile" + (x + 1).ToString + "=" + recentFiles(x)
        Next x
        mfi += w1310 + "RegexSampleText=" + regexSample
        mfi += w1310 + "DictationCommands=" + allCommands
        ' The name list is flattened to one comma-separated line, and the stop-word and
        ' abbreviation lists below turn both w13 and w10 into commas.
        MachineTranslation.ReplaceIfFound(listOfAnonymous, w1310, ",", 0)
        MachineTranslation.ReplaceIfFound(listOfAnonymous, w10, "", 0)
        mfi += w1310 + "AnonymizationNameList=" + listOfAnonymous + w1310
        mfi += w1310 + "SourceStopWords=" + iniSourceStopWords.Replace(w13, ",").Replace(w10, ",")
        mfi += w1310 + "TargetStopWords=" + iniTargetStopWords.Replace(w13, ",").Replace(w10, ",")
        mfi += w1310 + "SourceAbbreviations=" + iniAbbreviations(0).Replace(w13, ",").Replace(w10, ",")
        mfi += w1310 + "TargetAbbreviations=" + iniAbbreviations(1).Replace(w13, ",").Replace(w10, ",")
        mfi += w1310 + "TestMtSourceSentence=" + catTestMtSourceSentence + w1310
        mfi += w1310 + "TestMtTargetSentence=" + catTestMtTargetSentence + w1310
        mfi += w1310 + "TestConcordance=" + catTestConcordance + w1310
        ' These two keys have no leading w1310; they rely on the w1310 that ends the line before.
        mfi += "AIsearchPrompt=" + theGeneralPrompt + w1310
        mfi += "AIsearchContext=" + theContext + w1310

        MachineTranslation.writeStringIntoFile(iniPathFile, mfi + w1310)
        ' The second file holds the ini path, the 51 userEducation values joined without
        ' separators, and the user languages.
        mfi = "CurrentSetup=" + iniPathFile + w1310
        theFile = ""
        For y = 0 To 50
            theFile += userEducation(y).ToString
        Next
        mfi += "CancellableMessages=" + theFile + w1310
        mfi += "Languages=" + userSourceLang + "," + userTargetLang + w1310

        MachineTranslation.writeStringIntoFile(applicationDir + "PlusTools.cfg", mfi + w1310)

        fileChannel = savedChannel
        ' A saved channel above 5 falls back to 0 before the file is reopened. dataBlock is put
        ' back after openBinaryFile, and copied to singleBlock when slot 3 holds file type 5.
        If fileChannel > 5 Then fileChannel = 0
        MachineTranslation.openBinaryFile(False)
        dataBlock = tempDataBlock
        If fnPtr(fileChannel, 3) = 5 Then
            singleBlock = dataBlock
        End If
    End Sub

    ''' <summary>
    ''' Parks the segment being edited so popSegmentOpen can reopen it. It stops the timer and
    ''' pushes the file variables under 8. The caret and the segment's inner HTML are read from the
    ''' target browser before catTool.endTranslation closes the segment.
    ''' </summary>
    Public Sub pushOpenSegment()
        Timer1.Stop()
        timerIsStarted = False
        pushFileVariables(8, False)
        savedTarget = myInvokeScript("getCaret", True, "")
        ' Makes the caret zero-based: "5" becomes 4, and any negative result becomes 0.
        sCaret = wIntVal(savedTarget) - 1
        If sCaret < 1 Then sCaret = 0
        savedTarget = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)

        ' timedKeyCode holds Escape only for the endTranslation call and is cleared right after
        ' it. savedSegment records which tab was parked.
        timedKeyCode = Keys.Escape
        savedSegment = fileChannel
        catTool.endTranslation()
        timedKeyCode = 0

        MachineTranslation.ListReplace(savedTarget, w13 + ":," + w10 + ":," + w09 + ":", 0)
        savedTarget = savedTarget.Trim
    End Sub

    ''' <summary>
    ''' Reverses pushOpenSegment. It pops the variables stored under 8 and sets savedSegment to -1.
    ''' When FindInPageByPointer finds the line of row slot 0, it enters edit mode and writes back
    ''' the saved HTML, then the caret. If the line is not found, nothing is restored.
    ''' </summary>
    Public Sub popSegmentOpen()
        popFileVariables(8, False)
        savedSegment = -1
        If FindInPageByPointer(linePtr(fnPtr(fileChannel, 0), 0)) Then
            enterCellEdit()
            ' An empty target is sent as the literal "emptYString" instead of an empty argument.
            If savedTarget.Length < 1 Then savedTarget = "emptYString"
            myInvokeScript("updateSegmentInnerHTML", False, savedTarget)
            myInvokeScript("setCaret", False, sCaret.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Reversibly scrambles text. A positive decrypt turns each character into a pair: a key
    ''' character 33 + r, then the character plus r. r is the current millisecond divided by 100 and
    ''' rounded (0 to 10), plus 32 at even positions. Mode 1 scrambles, then mode 2 scrambles that
    ''' result again and puts four time-based characters in front. Negative modes undo this. Errors
    ''' are reported and whatever was built so far is returned.
    ''' </summary>
    Public Function wfEncrypt(ByVal strT As String, ByVal decrypt As Integer) As String
        Dim x As Integer

        Dim StrTT As String = ""
        Dim StrTChar As Integer = 0
        Dim rnd As Integer = 0

        Try

            If decrypt > 0 Then
                For x = 1 To strT.Length
                    StrTChar = wAscW(wMid(strT, x, 1))
                    rnd = CInt(DateTime.Now.Millisecond / 100)
                    If x Mod 2 = 0 Then
                        rnd = 32 + rnd
                    End If
                    ' Example: 'A' (65) at an odd position with r = 3 gives codes 36 and 68.
                    ' Decoding takes 36 − 33 = 3, then 68 − 3 = 65. At an even position r becomes
                    ' 35, giving 68 and 100.
                    StrTT += Convert.ToChar(33 + rnd).ToString + Convert.ToChar(StrTChar + rnd).ToString
                Next x
                ' Mode 2 returns here. Mode 1 output therefore has two scrambled layers, four
                ' characters per original, behind a four-character prefix.
                If decrypt > 1 Then
                    For rnd = 1 To 4
                        StrTChar = 33 + CInt(DateTime.Now.Millisecond / 100)
                        If rnd = 1 Then
                            StrTChar = 33 + CInt(DateTime.Now.Millisecond / 100)
                        End If
                        If rnd = 4 Then
                            StrTChar = 97 + CInt(DateTime.Now.Millisecond / 100)
                        End If
                        StrTT = Convert.ToChar(StrTChar).ToString + StrTT
                    Next

                    Return StrTT
                End If

                StrTT = wfEncrypt(StrTT, 2)


            Else
                ' Only mode -1 skips the four-character prefix. It decodes the outer layer, then
                ' calls mode -2 for the inner one.
                If decrypt = -1 Then strT = wMid(strT, 5, -1)
                ' Characters are read as key/value pairs, and an odd last character is ignored.
                ' Decoded codes outside the tested range become a space.
                For x = 1 To strT.Length - 1 Step 2
                    StrTChar = wAscW(wMid(strT, x, 1)) - 33
                    rnd = wAscW(wMid(strT, x + 1, 1)) - StrTChar
                    If rnd > -32769 And rnd < 65536 Then
                        StrTT += Convert.ToChar(rnd).ToString
                    Else
                        StrTT += " "
                    End If
                Next x

                If decrypt < -1 Then Return StrTT

                StrTT = wfEncrypt(StrTT, -2)

            End If
        Catch ex As Exception
            MachineTranslation.debugReport("wfEncrypt", "")
        End Try

        Return StrTT

    End Function

    ''' <summary>
    ''' Appends "1," or "0,", so each flag becomes one positional field ending in a comma.
    ''' </summary>
    Public Sub addBooleanToString(ByRef strT As String, ByVal theBool As Boolean)
        If theBool Then
            strT += "1,"
        Else
            strT += "0,"
        End If
    End Sub

    ''' <summary>
    ''' Restores defaults for part of the CAT and QA settings. Only the glossary at index whichGlo
    ''' is cleared. Settings not listed here, such as qaFullPopupWarnings, keep their values.
    ''' </summary>
    Public Sub resetCATsettings()
        catProgress = True
        catMinimalUsesMT = True
        autoTags = True
        catMinimalUsesTM = True
        catTMfile = ""
        catGlossaryFile(whichGlo) = ""

        catPrefill = True
        catSpellcheck = True
        catMinimalQAinTape = True
        qaFullOnlyReports = False

        qaVerifyTags = True
        qaVerifyBlockList = True
        qaVerifyFirstLetter = True
        qaVerifyLengths = True
        qaVerifyPlaceables = True
        qaVerifyPunctuation = True
        qaVerifyTerminology = True
        qaVerifyProperNames = True
        qaFullInTape = True

        catTagSetup = 0
        catShowTMcompanion = False
        catShowTags = True
        catShowGlossaryCompanion = False
        catShowPreviewCompanion = False
        catShowNumbers = True
        catRemoteTM = ""
        catRemoteTMactive = False
        userUsesRemoteGlossary = False
        gloAddToRemote = False

        ' Default end-of-segment characters that are saved as EndOfSegmentPunctuations.
        ListOfSegmentBreaks = ".?!…:"
        segmentAtParagraphs = False
    End Sub

End Class
