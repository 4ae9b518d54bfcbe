Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>Shared state, names e..o: per-channel file data, find and filter settings, grid and
''' editor layout, MT engines, language lists and the flags of the keyboard and event handlers.</summary>
Partial Public Module AppState

    ' ---- Channels ----
    ' A channel is an index (0..22) into the per-file arrays: 0..4 the tabs (5 when all five are
    ' full), 5..10 saved positions (pushFileVariables), 7 the TM index name, 9 the output of a job,
    ' 10 a language copy, 13 the TM (mtFnnb),
    ' 11 the aligner, 12 the DOCX name, 20 pre-translation, 21 the document on disk, 22 a new file.
    ' MT engines use channels 0..19 of flObject for their HTTP clients.
    Public fileChannel As Integer                       ' channel of the current tab or file
    Public mtChannel As Integer                         ' MT engine / HTTP channel (0..19 engines, 20..22 special)
    Public mtChannelVigil As Integer                    ' engine polled next by the MT watch timer
    Public mtFnnb As Integer = 13                       ' channel reserved to the TM (5..10 keep saved positions)
    Public oMtChannel As Integer                        ' channel whose aligned cache takes the next MT pairs
    Public firstMTindex As Integer = 50                 ' first engine with a suggestion; 50 = none yet
    Public nbrTabs As Integer                           ' number of open tabs

    ' Per-channel pointers. Column: 0 grid row, 1 grid column, 2 start of the selected entry,
    ' 3 file type (1 TXT TM, 2 TXT glossary, 3 TMX, 4 TBX, 5 document ...), 5 1 = XML (TMX/TBX),
    ' 6 1 = glossary, 7 field specs, 9 position in the data block; 4, 8, 10, 11 flags.
    Public fnPtr(22, 11) As Integer
    ' Per-channel names: 0 path (or address), 2 folder, 3 name, 4 extension, 5 user initials,
    ' 6 translated DOCX.
    Public fileName(,) As String = newStringTable(22, 6)
    Public flObject(22) As FileChannelObject            ' open file / HTTP client of each channel
    Public mtProperties() As MtEngineProperties = newMtProperties(22) ' 0..19 engines, 20..22 work slots (22 = last request)
    Public fileEOL() As String = Enumerable.Repeat(ChrW(13) & ChrW(10), 23).ToArray() ' line end of each file
    Public isOnlyLF(22) As Boolean                      ' file uses bare LF line ends
    Public fileDetails() As String = Enumerable.Repeat("", 23).ToArray() ' 0 kind, 1 encoding, 2 header text
    Public FilterIsApplied(22) As Integer               ' 0 none, 1 result held in memory, 2 result in a filter file
    Public nCol(,) As String = newStringTable(22, 21)   ' tag or attribute read into each grid column

    ' ---- File reading ----
    Public fileBlockSize As Integer = 10001             ' characters read in one block
    Public fileCR As String = ChrW(13) & ChrW(10)       ' line end found in the file being opened
    Public fileUTF8Header As Boolean                    ' the file declares UTF-8 though it has no BOM
    Public fileLastTU As Integer                        ' 1 last entry reached, 2 end the translation at the last row
    Public endEntryTag As String = ""                   ' closing tag of an entry (</tu>, </termEntry> ... or LF)
    Public gridHeaderSize As Integer                    ' characters of the file header before the first entry
    Public isLastBlock As Boolean                       ' the block read is the last of the file
    Public linePtr(321, 2) As Long                      ' grid rows: 0 file position, 1 block position, 2 pixel top; row 320/321 scratch
    Public linesInsingleBlock As Integer                ' lines held by a filtered (single) block
    Public lastPageDisplayed As Boolean
    Public LineAfterEndText As String = ""              ' Tag of the row that did not fit on the page
    Public needToWrite9 As Boolean                      ' the output block of channel 9 must be written
    Public entriesToAdd As String = ""                  ' entries waiting to be posted to a web TM
    Public fileAllLanguages As String = ""              ' "src|trg|" languages offered for the file
    Public hasUnprintables As Boolean

    ' ---- Web TM connection ----
    Public fileURL As String = ""                       ' server address of a web TM
    Public fileSessionId As String = ""                 ' 8-character session id sent as "From:"
    Public nowTime As String = ""                       ' "/?now=..." cache breaker of the last request
    Public httpTimer As String = ""                     ' "HH:m" of the last status request
    Public headRep As String = ChrW(13) & ":"           ' ListReplace list: drop the CRs between header lines
    Public myMD5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()

    ' ---- User ----
    Public fileUserInitials As String = ""
    Public fileUserEmail As String = ""
    Public oldfileUserEmail As String = ""              ' e-mail as loaded, to see whether it changed
    Public fileUserID As String = ""
    Public iniMonth As Integer                          ' month of the last call home
    Public iniPathFile As String = ""                   ' settings file (PlusTools.ini)
    Public iniSourceStopWords As String = ""
    Public iniTargetStopWords As String = ""
    Public iniAbbreviations() As String = {"", ""}      ' 0 source, 1 target abbreviations
    Public fileOfAnonymous As String = ""               ' file with the names to anonymize
    Public listOfAnonymous As String = ""               ' comma-separated names to anonymize
    Public isDebugger As Boolean
    Public muteDebug As Boolean
    Public osType As Integer                            ' 0 Windows; 1, 2 the other systems of the OS dialog ("/" paths)
    Public isReallyMac As Boolean
    Public folderSeparator As String = "\"
    Public homeDocUrl As String = "https://www.toolvendor.example/"  ' help pages; callers add "#anchor"
    Public msgBoxHelpLink As String = ""                ' help address of the message box shown
    Public msgBoxTitle As String = ""
    Public msgBoxText As String = ""                    ' text of the message box (plain with ~ line breaks, or HTML)
    Public msgBoxButtons As Integer                     ' buttons of the next message box: 0 OK, 1, 3, 4 ...
    Public isInputBox As Boolean                        ' the message box asks for a text (title "INPUT...")
    Public edIdx As Integer                             ' userEducation slot of a "Skip" checkbox, 0 none
    Public msgResult As Integer                         ' answer of the last message box
    Public noButton As String = ""                      ' caption of the message box's No button, "" = default
    Public inputBoxDefault As String = ""               ' default text of the input box, and its answer
    Public filterDialog As String = ""                  ' layout of the filterTest dialog ("about", "setupMT" ...)
    Public filterTestPos As Point                       ' last position of the filterTest dialog
    Public lastBusFormDialog As String = ""
    Public lastBusFormTab As Integer = -1               ' tab whose entries are saved on the next change, -1 none
    Public modelessFormRunning As Integer               ' 0 none, 1 editor, 2 menu, 811, 1025 ... job in progress

    ' ---- Main window ----
    Public formLeft As Integer
    Public formTop As Integer
    Public formWidth As Integer
    Public formHeight As Integer
    Public noIconsOnTabs As Boolean

    ' ---- Find, replace, filter (per channel) ----
    Public findText() As String = Enumerable.Repeat("", 23).ToArray()
    Public findConc() As String = Enumerable.Repeat("", 23).ToArray()     ' concordance search
    Public FR_FindText() As String = Enumerable.Repeat("", 23).ToArray()
    Public FR_ReplaceText() As String = Enumerable.Repeat("", 23).ToArray()
    Public findCase() As StringComparison = Enumerable.Repeat(StringComparison.OrdinalIgnoreCase, 23).ToArray()
    Public findWW(22) As Boolean                        ' whole words
    Public findConcExact(22) As Boolean
    Public findSelected(22) As Boolean
    ' 0 filter expression, 1 "AND"/"OR" between the two filters, 2 note shown with the filter, 3 spare.
    Public findFilter(,) As String = newStringTable(22, 3)
    Public findPosInFile As Long                        ' file position of the last hit
    Public findReplaceAll As Boolean                    ' "no to all" / "yes to all" answered
    Public foundFindText As String = ""
    Public foundReplacedText As String = ""
    Public lastSearchDirection As Integer               ' 1 forward, -1 backward
    Public myRegex As Regex                             ' regex of the replace, Nothing for plain text
    ' Two filters: channel + 0 and channel + 10 (+2 for the second operand).
    Public filterOperande() As String = Enumerable.Repeat("", 40).ToArray()
    Public filterOperator(39) As Integer
    Public filterField(32) As Integer
    Public filterOffset As Integer                      ' 0 first filter, 10 second
    Public filterIsList1 As Boolean                     ' operand of filter 1 / 2 is a list
    Public filterIsList2 As Boolean
    Public filterError As Boolean
    Public filterList() As String = Enumerable.Repeat("", 23).ToArray()
    Public filterTestText() As String = Enumerable.Repeat("", 23).ToArray()
    Public filterFoundPointer As Integer
    Public filterPointerBlock As Integer                ' position in the filtered block, -1 none
    Public lastFilterFound As Boolean
    Public lastFilterInspectedBlock As Long             ' block pointer of the last block filtered
    Public lastCheckTags(,) As String = newStringTable(22, 1)

    ' ---- Export ----
    Public exportCSV As Boolean
    Public exportRemoveTags As Boolean
    Public exportSource As Boolean
    Public exportTarget As Boolean
    Public iBars As Integer                             ' extra progress bar steps

    ' ---- Grid ----
    Public gridFontName As String = "Segoe UI"
    Public gridFontSize As Single = 12
    Public gridFont As Font = New Font("Segoe UI", 12, FontStyle.Regular)
    Public gridCellLines(,) As String = newStringTable(12, 1) ' 0 line of the cell, 1 working copy
    Public gridColumnHeaderHeight As Integer
    Public gridHeight As Integer                        ' pixels of the rows shown
    Public gridMaxHeight As Integer
    Public gridMaxVisibleLines As Integer
    Public gridSourceIdx As Integer
    Public gridTargetIdx As Integer = 1
    Public gridBackColor As Color = Color.White
    Public gridEditBackColor As Color = Color.LightGoldenrodYellow
    Public gridSelectedBackground As Color = Color.FromArgb(180, 220, 220)
    Public gridSelectionBackColor As Color = Color.FromArgb(220, 220, 220)
    Public gridTextColor As Color = Color.Black
    Public gridSelectionForeColor As Color = Color.Black
    Public highlightedTextBackground As Color = Color.Yellow
    Public idleTabBackColor As Color = Color.FromArgb(254, 254, 254)
    Public isGridBusy As Boolean
    Public isGridKeyDown As Boolean
    Public isDisplaying As Boolean
    Public isFirstSegment As Integer
    Public editedCellText As String = ""
    Public editFreehand As String = ""                  ' text of the free-hand edit box
    Public editHadUnicodeArrows As Boolean
    Public myScrollTop As Integer                       ' own scroll bar: track top, height, thumb percent
    Public myScrollHeight As Integer = 100
    Public myScrollPercent As Integer

    ' ---- Editor (CAT) ----
    Public editorBackgroundColor As Color = Color.White
    Public editorSourceColorBack As Color = Color.Azure
    Public editorTarget0ColorBack As Color = Color.FromArgb(255, 225, 225, 225)
    Public editorTarget100ColorBack As Color = Color.FromArgb(255, 225, 254, 225)
    Public editorTargetFuzzyColorBack As Color = Color.LightGoldenrodYellow
    Public editorTargetMTColorBack As Color = Color.Bisque
    Public editorTextForeColor As Color = Color.Black
    Public editorHTMLforecolor As String = "#000000"    ' editorTextForeColor as HTML
    Public htmlHeader As String = "<!DOCTYPE html><html><head><meta http-equiv=""X-UA-Compatible"" content=""IE=edge""><meta charset=""utf-8""><style></style>"
    Public htmlDocTable As String = ""                  ' header, body and opening table of the companion views
    Public endOfHTMLtags As Integer = 1                 ' last row of the format table that is a plain HTML tag pair
    Public eKeyboardCode As Integer                     ' key code of the last key event
    Public keyTimerInSeconds As Double
    Public isCase As Integer                            ' F3 case cycle 0, 1, 2
    Public isACred As Boolean                           ' the autocomplete text is shown in red
    Public isDoingEvents As Boolean
    Public isEscape As Boolean
    Public isQuit As Boolean
    Public isPcom As Boolean                            ' a server command is running
    Public isPreviewKeyDown As Boolean
    Public isProcessCmdKey As Boolean
    Public isSendKeys As Boolean
    Public isRepairing As Boolean
    Public isWYSIWYG As Boolean
    Public isHandlerSource As Boolean                   ' document handlers attached to the browsers
    Public isHandlerTarget As Boolean
    Public isMathEquation As Boolean
    Public isLineBreakInParagraph As Boolean
    Public justPreview As Boolean
    Public needsFocusToTarget As Boolean
    Public needsToRefreshToolStrip As Integer           ' 0, 1 refreshing, 2 done
    Public needToTestAutoSuggest As Boolean
    Public manualMTquery As Boolean                     ' MT asked with F6
    Public maxCharInAC As Integer                       ' characters shown in an autocomplete row
    Public newTargetAsSeenInBrowser As String = ""
    Public oldTargetAsSeenInBrowser As String = ""
    Public oldPreviewTargetBrowser As String = ""
    Public oldQAtarget As String = ""
    Public originalWebTargetSegmentHTML As String = ""
    Public originalDocToMT As String = ""               ' document text still to send to MT
    Public entriesToHighlight() As String = Enumerable.Repeat("", 101).ToArray()
    Public foundEntries() As String = Enumerable.Repeat("", 101).ToArray()  ' glossary terms found in the source
    Public gloCandidates() As String = {"", ""}         ' per glossary: new term candidates
    Public gloArrow As String = " " & ChrW(8594) & " "  ' between a term and its translation in the lists
    Public gloAddToRemote As Boolean
    Public gloAddToCritical As Boolean
    Public gloAddToAuxiliary As Boolean
    Public giveFreeAIterm As Boolean
    Public noRet1 As String = ""                        ' ListReplace list of singleParagraphs, built once

    ' ---- Machine translation ----
    Public mtTUs() As String = Enumerable.Repeat("", 51).ToArray() ' suggestion of each engine; 22 F6 state, 23..42 saved, 50 none
    Public MTstatus(50) As Integer                      ' 0 idle, 1 asked, 3 answered, 4, 90 timeout, 91 empty, 92 error
    Public MTtimer(22) As Long                          ' Unix time of the request
    Public mtIsActive As Boolean
    Public mtIgnore100 As Boolean
    Public mtThreshold As Integer = 100
    Public makeMTsynchronous As Boolean
    Public isPretranslatedCache As Boolean
    Public keepInlineHTMLinHTTPreply As Boolean
    Public freeMTname As String = "Microsoft"           ' engine that may use the built-in key
    Public freeMTid As String = "MS"
    Public microsoftKey As String = ""                  ' built-in keys: not supplied
    Public openAIkey As String = ""
    Public grokKey As String = ""

    ' ---- Languages ----
    Public languageFamily() As Integer = {0, 0}         ' source, target: 3 = no spaces between words
    Public languageRuleNoCaps() As Boolean = {False, False}
    Public languageReset As Boolean
    Public languageTolerance As Integer = 6             ' characters of the language code compared (2 or 6)
    Public isAgglutinative As Boolean

    ' ---- Character lists (filled by initLinguisticVariables) ----
    Public lessThan As String = ""                      ' tag opener of the +Tools tags, set to "‹"
    Public moreThan As String = ""                      ' tag closer, "›"
    Public nonBreakingSpace As String = ChrW(160)
    Public oneChar As Char
    Public LeftParenthesis As String = ""
    Public LeftWordBorder As String = ""
    Public listOfAlphaNumerics As String = ""
    Public listOfApostrophes As String = ""
    Public listOfCurrencies As String = ""
    Public listOfDashes As String = ""
    Public listOfESP As String = ""                     ' end of segment / paragraph characters
    Public listOfHanEOS As String = ""                  ' CJK sentence ends
    Public listOfLetters As String = ""
    Public listOfNonLetters As String = ""
    Public listOfNonLettersWithNumbersSpace As String = ""
    Public listOfNumbers As String = ""
    Public listOfNumbersPlusPunctuation As String = ""
    Public listOfQuotes As String = ""
    Public ListOfSegmentBreaks As String = ".?!…:"
    Public listOfVarious As String = ""
    Public listOfWhiteSpaces As String = ""
    Public myRegexQAD As Regex                          ' quotes, apostrophes, dashes; Nothing until initialized

    ' ---- Timing ----
    Public lastStop As Long                             ' elapsed ms at start

    ''' <summary>A rows x cols table of empty strings (bounds are the last indexes).</summary>
    Private Function newStringTable(ByVal rows As Integer, ByVal cols As Integer) As String(,)
        Dim t(rows, cols) As String
        For r As Integer = 0 To rows
            For c As Integer = 0 To cols
                t(r, c) = ""
            Next
        Next
        Return t
    End Function

    ''' <summary>Engine slots whose texts start as "": the settings dialog and the MT code read them
    ''' before an engine's definition is parsed.</summary>
    Private Function newMtProperties(ByVal upper As Integer) As MtEngineProperties()
        Dim t(upper) As MtEngineProperties
        For i As Integer = 0 To upper
            With t(i)
                .mtDef = "" : .mtName = "" : .mtVisibleName = "" : .mtUrl = "" : .mtPost = "" : .mtHeader = ""
                .mtJson = "" : .mtApiKey = "" : .mtSession = "" : .mtPrompt = "" : .mtTagPlaceHolder = "" : .mtTimeOut = ""
            End With
        Next
        Return t
    End Function

End Module

''' <summary>What is open on one channel: the file streams or the HTTP client, and the file's
''' languages and encoding.</summary>
Public Structure FileChannelObject
    Public bStatus As Integer               ' 0 closed, above 0 open, -1 web connection, below -1 failed
    Public bStream As IO.FileStream
    Public bRead As IO.BinaryReader
    Public bWrite As IO.BinaryWriter
    Public bFileLenChars As Long            ' file length
    Public bBlockPointer As Long            ' file position of the block in dataBlock
    Public bNextBlockPointer As Long        ' file position after it
    Public bBomSize As Integer              ' 0, 2 or 3
    Public bUnicode As Integer              ' 1 ANSI, 2 UTF-16 LE, -2 UTF-16 BE, 3 UTF-8
    Public bSourceLang As String
    Public bTargetLang As String
    Public b2SrcLng As String               ' two-letter codes
    Public b2TrgLng As String
    Public bHttpClient As HttpClient
    Public bDataReturn As String            ' answer of an HTTP request
    Public bContentType As String
    Public bPreviousHeader As String
    Public bLastCall As Long                ' ticks of the last request
End Structure

''' <summary>One MT engine: its definition line and the fields read from it.</summary>
Public Structure MtEngineProperties
    Public mtDef As String                  ' "[id=..][url=..]..." as saved
    Public mtName As String
    Public mtVisibleName As String
    Public mtUrl As String
    Public mtPost As String
    Public mtHeader As String
    Public mtJson As String
    Public mtApiKey As String
    Public mtSession As String
    Public mtPrompt As String
    Public mtTagPlaceHolder As String
    Public mtTimeOut As String              ' as written, e.g. "10s"
    Public intTimeOut As Integer
    Public mtMaxLength As Integer
End Structure

''' <summary>Grid columns of the CAT view.</summary>
Public Enum iCol
    src = 1
    trg = 2
End Enum

''' <summary>Key codes the CAT code names.</summary>
Public Enum ioKey
    ESC = 27
    [END] = 35
End Enum
