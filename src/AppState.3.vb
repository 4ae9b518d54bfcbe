''' <summary>Shared state, names p..z: control characters, per-tab settings, CAT session text,
''' QA and "suspicious" filter settings, scratch lists and the user interface state.</summary>
Partial Public Module AppState

    ' ---- Characters as strings (wNN is the character with code NN) ----
    Public Const w01 As String = ChrW(1)                ' marker before TM index positions
    Public Const w02 As String = ChrW(2)                ' pointer list padding, stands in for ">"
    Public Const w03 As String = ChrW(3)                ' separates a suggestion from its unit
    Public Const w04 As String = ChrW(4)                ' "line selected" flag in a filter pointer
    Public Const w05 As String = ChrW(5)                ' placeholder, removed after a rewrite
    Public Const w06 As String = ChrW(6)
    Public Const w07 As String = ChrW(7)
    Public Const w08 As String = ChrW(8)
    Public Const w09 As String = ChrW(9)                ' tab
    Public Const w10 As String = ChrW(10)               ' line feed
    Public Const w11 As String = ChrW(11)               ' vertical tab (Word's manual line break)
    Public Const w12 As String = ChrW(12)               ' form feed
    Public Const w13 As String = ChrW(13)               ' carriage return
    Public Const w16 As String = ChrW(16)
    Public Const w19 As String = ChrW(19)
    Public Const w20 As String = ChrW(20)
    Public Const w21 As String = ChrW(21)
    Public Const w34 As String = ChrW(34)               ' double quote
    Public Const w160 As String = ChrW(160)             ' no-break space
    Public Const w1310 As String = ChrW(13) & ChrW(10)  ' CR+LF
    ' Twelve tabs, appended before a Split so that fields 0 to 12 always exist.
    Public Const w09x12 As String = w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09 & w09
    ' One blank line (CR+LF and a no-break space) added to a grid cell to make the row taller;
    ' restoreCellHeight takes it out again.
    Public Const textBlankLine As String = w1310 & w160
    ' A soft line break inside a paragraph (Unicode LINE SEPARATOR): shown as <br>, and a
    ' sentence end followed by it is a good segment break.
    Public Const softBreak As String = ChrW(&H2028)
    ' The break the user puts in a paragraph to force a new segment (Unicode PARAGRAPH
    ' SEPARATOR). It stands for the paragraph marks while a paragraph is re-split.
    Public Const userSegmentBreak As String = ChrW(&H2029)

    ' ---- Scratch lists shared by many routines ----
    Public zh() As String = {"", "", "", ""}
    Public zg() As String = {"", "", "", ""}
    Public zl1 As Integer                               ' scratch percentage in filterTest

    ' ---- Settings file ----
    Public ptCopyright As String = ""
    Public ptFontSize As Integer = 2                    ' CAT font size step (TrackBar1 value)
    Public recentFiles() As String = Enumerable.Repeat("", 21).ToArray()  ' RecentFile1..21
    Public regexSample As String = ""                   ' sample text of the regex tester
    Public reLoadUI As Boolean                          ' the settings dialog asks for a new layout
    Public windowIsMaximized As Boolean
    Public winGridFontName As String = ""               ' grid font saved for the next start
    Public winGridFontSize As Single
    Public screenMaxWidth As Integer                    ' sum of the screens' working areas
    Public screenMaxHeight As Integer
    Public userEducation(50) As Integer                 ' flags of the messages the user can switch off ("CancellableMessages")
    Public userSourceLang As String = ""
    Public userTargetLang As String = ""
    Public userUsesTM As Boolean
    Public userUsesGlo1 As Boolean                      ' client glossary
    Public userUsesGlo2 As Boolean                      ' translator glossary
    Public userUsesRemoteGlossary As Boolean
    Public userUsesAgents As Boolean
    Public theGeneralPrompt As String = ""              ' AI search prompt
    Public theContext As String = ""                    ' AI search context
    Public thisPrompt As String = ""
    Public skipAIform As Boolean
    Public segmentAtParagraphs As Boolean
    Public previewFloat As Boolean                      ' preview companion floats free of the main form
    Public showModels As Integer                        ' 0 not counted, 1 show model names, 2 counted

    ' ---- QA ----
    Public qaFullOnlyReports As Boolean
    Public qaFullInTape As Boolean = True
    Public qaFullPopupWarnings As Boolean
    Public qaFullIPostIt As Boolean
    Public qaMinimalInTapeBottom As Boolean
    Public qaVerifyTags As Boolean = True
    Public qaVerifyPlaceables As Boolean = True
    Public qaVerifyPunctuation As Boolean = True
    Public qaVerifyLengths As Boolean = True
    Public qaVerifyProperNames As Boolean = True
    Public qaVerifyFirstLetter As Boolean = True
    Public qaVerifyTerminology As Boolean = True
    Public qaVerifyBlockList As Boolean = True
    Public qaOnlyTags As Boolean                        ' the QA run checks the tags only
    Public qaID As Integer                              ' next free row of QAreturns
    Public QAreturns() As String = Enumerable.Repeat("", 5001).ToArray()  ' segment id, check, detail, source, target (tab-separated)
    Public qaTotalWarnings As String = ""               ' one warning a line
    Public qaReportedPlaceables As String = ""
    Public qagloCandidates As String = ""               ' glossary targets expected in the translation, w05-separated
    Public qaTimerInSeconds As Double                   ' time of day (s) of the last QA run

    ' ---- Redundant and suspicious filters ----
    Public redSourceTarget As Boolean
    Public redCase As Boolean
    Public redNumbers As Boolean
    Public redYoungest As Boolean = True
    Public redPassFilter As Boolean
    Public redStart(22) As Long                         ' block pointer where a capped run stopped; the next run starts there
    Public redundantIndex As String = ""                ' 9-character records of the redundancy scan
    Public suspiciousLengthRatio As Boolean
    Public suspiciousLengthRatioValue As Integer
    Public suspiciousStopWords As Boolean
    Public suspiciousStopWordRatio As Integer
    Public suspiciousLength As Boolean
    Public suspiciousMinimum As Integer                 ' all three at 0: loadConfig applies the defaults
    Public suspiciousMaximum As Integer
    Public suspiciousMinimax As String = ""             ' "minimum,maximum"
    Public suspiciousSymbolRatio As Boolean
    Public suspiciousSymbolRatioValue As Integer
    Public suspiciousRunFilter As Boolean
    Public suspiciousIdentical As Boolean

    ' ---- Per-tab (fileChannel 0..22) ----
    Public typeOfFilter(22) As Integer                  ' 1 filter, 2 concordance, 3 redundant, 7 suspicious
    Public replaceRegex(22) As Boolean                  ' Replace uses a regular expression
    Public writeBuilder(22) As Boolean                  ' output goes to strBuild1 instead of the file
    Public propSelected() As String = Enumerable.Repeat("", 23).ToArray()  ' TMX prop types shown, tab-separated
    Public xCol(22, 21) As Integer                      ' column widths (row 10: field offsets of the found line)
    Public propSel() As String = {"", "", "", ""}       ' up to four TMX prop types
    Public propList() As String = Enumerable.Repeat("", 258).ToArray()  ' 257 = "X" during a simulated save

    ' ---- Reading and processing a file ----
    Public theJob As Integer                            ' the batch job running (0 none)
    Public thisEntry As String = ""                     ' the unit being processed
    Public thisEntryBeforeEdit As String = ""
    Public thisEntryXlfIdx As String = ""               ' id marker of the XLIFF unit
    Public tuFields() As String = Enumerable.Repeat("", 31).ToArray()    ' fields of the unit
    Public tuSourceIdx As Integer                       ' source field in tuFields
    Public tuTargetIdx As Integer
    Public tuLngError As Integer                        ' units not imported for a language mismatch
    Public tuMalFormed As Integer
    Public tbxEntryNbr As Integer
    Public tmSourceRaw As String = ""                   ' source of the TM unit being scored
    Public tmTargetRaw As String = ""                   ' its target
    Public singleBlock As String = ""                   ' filtered result block
    Public singleBlockPtr As String = ""                ' pointer list of the filtered lines
    Public startEntryTag As String = ""                 ' "<tu", "<termEntry", "<trans-unit" or a line feed
    Public startOfSeg As String = ""                    ' "<seg", "<term" or "<source"
    Public strBuild0 As New System.Text.StringBuilder("")
    Public strBuild1 As New System.Text.StringBuilder("")
    Public strBuild3 As New System.Text.StringBuilder("")
    Public strBuildAlign As New System.Text.StringBuilder("")
    Public strBuildFilter As New System.Text.StringBuilder(w02 & w02 & w02 & w02)
    Public readBuilder As Boolean                       ' the block is read from strBuild0
    Public processedLineCnt As Integer
    Public processFailedOrCancelled As Boolean
    Public processThisLine As Boolean
    Public replacementsMade As Integer
    Public reorganizeRemoveTags As Boolean
    Public reorganizeReverseFile As Boolean
    Public xmlOutsideUnitElements As String = ""
    Public savedEOF As Long                             ' file length kept across a filter
    Public savedGridCntLines As Integer
    Public safeLength As Integer                        ' length clamped by safeLenSubstr
    Public utf8Delta As Long                            ' UTF-8 bytes beyond the UTF-16 length so far
    Public utf8Search As String = ""
    Public thisLinePtr As Long                          ' file position of the current line
    Public thisLineIsSelected As Boolean
    Public thisPointerBeforeEdit As Long
    Public securityWarning As String = ""
    Public timeStpProgress As String = ""               ' "mmss" of the last progress update
    ' Column 0 the OpenXML run property, 1 the HTML opening tag or attribute name, 2 the closing
    ' tag or CSS property.
    Public prevFormats(,) As String = newStringTable(256, 2)
    ' Parts of a .docx: column 0 the opening tag, column 1 the part name.
    Public xmlChunks(,) As String = newStringTable(9, 1)
    Public paragraphStyle As String = ""
    Public paraOpeningTags As String = ""
    Public paraClosingTags As String = ""
    Public pairedTagsArray() As String = {"", "", ""}
    Public wxmlTags() As String = Enumerable.Repeat("", 100).ToArray()
    Public regExp() As String = {"", "", ""}
    Public regexUTF8 As String = ""                     ' Like pattern, built once with 66 characters

    ' ---- Search ----
    Public searchWords() As String                      ' words of the search, Nothing until built
    Public thisCol As Integer
    Public thisLine As Integer
    Public warnIfHitHidden As Boolean
    Public paintLeftOver As String = ""
    Public wasMeasuredText As String = ""
    Public wasMeasuredlength As Integer
    Public RightParenthesis As String = ""              ' set with the other character lists
    Public RightWordBorder As String = ""
    Public theWordBorder As String = ""

    ' ---- Grid ----
    Public thisCellText As String = ""
    Public thisRawCellText As String = ""
    Public suspendDisplay As Boolean
    Public statusPrefix As String = ""
    Public statusBarIsTM As Boolean
    Public toolStripStatus As Integer
    Public wasDisplayed As Boolean
    Public wasFlashed As Boolean
    Public theDGV2key As String = ""                    ' text of the clicked DataGridView2 cell
    Public savedSegment As Integer = -1                 ' tab whose segment was kept open
    Public savedTarget As String = ""

    ' ---- CAT: segment in the browsers ----
    Public sourceAsSeenInBrowser As String = ""
    Public targetAsSeenInBrowser As String = ""
    Public sourceInBrowserHighlighted As String = ""
    Public sourceSegmentInnerHTML As String = ""
    Public targetSegmentInnerHTML As String = ""
    Public webBrowserSourceHTML As String = ""
    Public webBrowserTargetHTML As String = ""
    Public webSourceAsInBrowser As String = ""
    Public srcSegmentWYSIWYG As String = ""
    Public trgSegmentWYSIWYG As String = ""
    Public previewHTML As String = ""
    Public previewHTMLroot As String = ""               ' preview page header, built once
    Public srcHasTags As Boolean
    Public textLeftOfCaret As String = ""
    Public thisChar As String = ""
    Public prevChar As String = ""
    Public sCaret As Integer                            ' caret position in the target
    Public webCursor As Point
    Public prevWebCursor As Point
    Public whichBrowser As String = ""                  ' "Source", "Target" or "WebTrgWYSIWYG"
    Public timedKeyCode As Integer                      ' key waiting for the timer (0 none)
    Public thisPreviewKeyHasNoKeyUpEvent As Boolean
    Public textCharWidth As Single = 7                  ' pixels per character in the target editor
    Public pixelsPerCharInPopup As Double               ' measured once
    Public thisCurrentPasteTU As String = ""
    Public tmpCatPrefill As Boolean
    Public Untick As Boolean                            ' Undo may clear the machine translation
    Public userInformed As Boolean
    Public segmentIsClosing As Integer

    ' ---- CAT: matches, MT and terms ----
    Public tmTUs() As String = Enumerable.Repeat("", 51).ToArray()  ' TM suggestions; 22 F6 state, 23..42 saved, 50 none
    ' Index of the TM: 0 as read from disk, 1 entries added since. Slot 1 stays Nothing until
    ' the index is opened (catTools loads it when it finds Nothing there).
    Public thisTMindex() As String = {"", Nothing}
    Public scanTMcache As String = New String(" "c, 10000)  ' " signature " and " position " already scanned
    Public scanTMidx As Integer = 2                     ' next free place in scanTMcache
    Public tmWasQueried As Boolean
    Public remoteTMwasQueried As Boolean
    Public preFetchSource As String = ""
    Public srcPreppedForMT As String = ""
    Public trgPreppedForMT As String = ""
    Public sourceChunkToMT As String = ""
    Public targetDocAfterMT As String = ""
    Public preTranslationRunning As Integer             ' 0 off, 1 running, 2 ending
    Public translationInProgress As Boolean
    Public urlCache As String = ""                      ' tab-separated URLs already checked
    Public srcWords() As String = {}
    Public srcRawWords() As String = {}
    Public segHasNumbers As Boolean
    Public sourcePlaceables(,) As String = newStringTable(299, 2)
    Public totalPlaceables As Integer
    Public tagList(,) As String = newStringTable(299, 1)   ' rows 1.. source tags, 100 + n target tags
    Public tagHiddenList(,) As String = newStringTable(299, 1)
    Public tagWysi(,) As String = newStringTable(299, 1)
    Public regularTags(,) As String = newStringTable(99, 3)   ' paired tags; columns rank and rank + 1
    Public whichGlo As Integer                          ' 0 client glossary, 1 translator glossary
    Public wasLngWarned As Boolean
    Public wasWarnedForTags As Boolean
    Public webTuRatio As Double

    ' ---- Colours ----
    Public selectedTabBackColor As Color = Color.FromArgb(208, 208, 208)
    Public scrollButtonColor As Color = Color.FromArgb(95, 95, 95)
    Public UItextColor As Color = Color.FromArgb(50, 50, 50)
    Public webEditorTargetBackColor As Color = Color.FromArgb(225, 225, 225)
    Public webTargetBackHTMLcolor As String = ""
    Public webSourceBackHTMLColor As String = ""
    Public webSourceTerminology1 As String = ""         ' HTML colours of the glossary hits
    Public webSourceTerminology2 As String = ""
    Public termLightHighlight1 As String = "#C0FFEF"
    Public termLightHighlight2 As String = "#D0FFBC"

    ' ---- Fonts ----
    Public uiFont As Font                               ' Nothing until setFonts; Nothing means no UI set up yet
    Public uiSmallFont As Font
    Public uiRatio As Single = 1                        ' uiFont size / 10

    ' ---- Busy state, progress and timer ----
    Public vbBusy As Boolean
    Public progressBarShown As Boolean
    Public progressBarCaption As String = ""
    Public progressTitle As String = ""                 ' caption of the progress bar form
    Public timerIsStarted As Boolean
    Public timerFunctionNumber As Integer               ' what the next Timer1 tick does
    Public timeNow As Stopwatch = Stopwatch.StartNew()  ' time since start, for the logs
    Public thisListLine As Integer = -1                 ' list line to select again in busForm
    Public yesButton As String = ""                     ' caption of WfDialog's Yes button, "" for the default

End Module

''' <summary>autoMode values that dgvVerifySelectedLineColumn and scrollPageOneLineDown test: None is
''' interactive editing; Simple and Mid are values no job sets, so every automatic pass (1 to 7, 99)
''' keeps the row it moved to.</summary>
Public Enum xlfAutoTextChars
    None = 0
    Simple = -1
    Mid = -3
End Enum

''' <summary>Commands posted to a remote file through postCommandWFR.</summary>
Public Enum xlfCallBack
    COMMAND_INSERT_ONE_ENTRY = 10
    COMMAND_INSERTNEW_MT_ENTRY = 52
End Enum

''' <summary>flObject().bStatus of a channel without an open file.</summary>
Public Enum xlfFileStatus
    FileClosed = 0
End Enum
