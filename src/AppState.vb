''' <summary>The program's shared state: the variables, constants and types that every form and module reads.</summary>
Partial Public Module AppState

    ' ---- Keys and characters ----
    Public Const cTab As Char = ChrW(9)                 ' tab as a Char, for Split and Trim lists
    Public Const ctrlKey As String = "Ctrl"             ' shortcut labels shown in menus, tooltips and the status bar
    Public Const altKey As String = "Alt"
    ' Whitespace trimmed from fields: tab, LF, CR, NUL, space, no-break space, VT, FF; slot 9 is
    ' swapped by trimWhiteSpaces for one extra character.
    Public allWhite() As Char = {ChrW(9), ChrW(10), ChrW(13), ChrW(0), " "c, ChrW(160), ChrW(11), ChrW(12), ChrW(14), ChrW(14)}
    Public alternateCharsColon As String = ""           ' stand-ins for ":" and "," while a list is parsed
    Public alternateCharsComma As String = ""

    ' ---- Application ----
    Public applicationDir As String = ""                ' settings folder, always ending in a separator
    Public applicationIsClosing As Boolean
    Public cancelQuit As Boolean
    Public adminPassword As String = ""
    Public currentTheme As Integer                      ' 0 solitaire, 1 dark blue, 2 sand dunes
    Public currentFormFocus As String = ""              ' name of the form that holds the focus
    Public currentTab As Integer
    Public currentFont As Integer = -1                  ' font list row that filterTest selects when shown, -1 none
    Public blockEvents As Boolean                       ' True while code changes controls, so handlers skip
    Public doNotCloseForm As Boolean                    ' set while a dialog must refuse to close
    Public buttonDefaultBackColor As Color = SystemColors.Control
    Public buttonDefaultForeColor As Color = SystemColors.ControlText
    ' Theme colours, set by setGridColor.
    Public buttonBackColor As Color = Color.FromArgb(245, 245, 245)
    Public dialogFormBackColor(2) As Color              ' 0 current, 1 alternate, 2 saved while swapped
    Public dialogControlBackColor As Color = SystemColors.Control
    Public dialogSecondBackColor As Color = Color.Wheat
    Public dialogInputForeColor As Color = Color.Black
    Public dialogInputBackColor As Color = Color.White
    Public concordanceGrayColor As Color = Color.FromArgb(120, 120, 120)
    Public bodyHTML As String = ""                      ' opening body tag of the HTML views, set with the theme
    Public altTimerInSeconds As Double                  ' time of day (s) the Ctrl key went down, 0 when none
    Public dragTimerInSeconds As Double
    Public byteArray1() As Byte
    Public byteArray2() As Byte
    Public boxXY As Size                                ' size of the free-hand edit box

    ' ---- Automation ----
    Public autoMode As Integer                          ' an AutoModesEnum value or another job number (1..7, 99)
    Public busformReturn As Integer                     ' answer of the last dialog (1 OK, 2 Cancel, 5, 6, 7 ...)
    Public busFormDialogName As String = ""
    Public busFormDialogTab As Integer                  ' tab to open; +100 when the new file was configured
    Public busFormShown As Boolean
    Public busFormX As Integer                          ' last dialog position
    Public busFormY As Integer
    Public cmdStatus As String = ""                     ' status returned by the last server command
    Public agChannel As Integer                         ' agent selected in the list

    ' ---- File data ----
    Public dataBlock As String = ""                     ' the block of the file being read or written
    Public dataBlockSaved As String = ""
    ' Reader cache: 0, 2, 4 hold blocks; 1, 3, 5 the " pointer+channel " keys of those blocks.
    Public dataBlockCache() As String = {"", "", "", "", "", ""}
    Public backFromFilter As Long                       ' line pointer to return to after a filter
    Public backFromFilterText As String = ""
    Public allowGoToLastLine As Boolean
    Public askFixUnescaped As Boolean
    Public anonymizeFile As Boolean
    Public anonymousFigures As Boolean
    Public anonymousEmails As Boolean
    Public anonymousInList As Boolean
    ' Per-tab (fileChannel 0..22) settings.
    Public doReplaceIdx() As Integer = Enumerable.Repeat(99, 23).ToArray()    ' field searched by Replace (99 = whole unit)
    Public concordanceIndex(22) As Integer              ' 0 source, 1 target, 2 both
    Public dgvColumnCount(22) As Integer
    Public descSelected() As String = Enumerable.Repeat("", 23).ToArray()
    Public descSel() As String = {"", "", "", ""}       ' up to four TBX descrip types
    Public descList() As String = Enumerable.Repeat("", 258).ToArray()
    Public analysisCounters(10, 10) As Integer          ' rows: match bands (10 = totals); cols: 0 chars, 1 words, 2 tags, 6 segments
    Public conc() As String                             ' concordance terms, built when Nothing

    ' ---- Grids ----
    Public dgvRowCount As Integer
    Public dgvRowHeight As Integer
    Public dgvLineHeightPixels As Integer
    Public dgvCellEditing As Integer                    ' 0 none, 1 grid editor, 2 browser editor
    Public dgvKeyPressed As Boolean
    Public dgvCell As Point                             ' X column, Y row of DataGridView2
    Public dgv2RowIdx As Integer
    Public dgv2Column As Integer
    Public dgv2ColIdx As Integer = 1
    Public dgv2ItemCount As Integer

    ' ---- Companions ----
    Public companionsPos(20) As Integer                 ' left, top, width, height of the companion forms
    Public companionIsRefreshing As Boolean
    Public companionRec As Integer

    ' ---- Autocomplete ----
    Public ACcache As String = ""                       ' " entry" & tab list of offered phrases
    Public acListType As Integer                        ' 0 none, 1 MT list, 2 autosuggest
    Public acDoubleHeight As Integer
    Public autoCompleteRootWord As String = ""
    Public charsPerLineInPopup As Single

    ' ---- CAT settings ----
    Public catMinimalSetup As Boolean
    Public catMinimalUsesMT As Boolean = True
    Public catMinimalUsesTM As Boolean = True
    Public catMinimalUsesGlo As Boolean
    Public catMinimalMTOneByOne As Boolean
    Public catMinimalQAinTape As Boolean = True
    Public catUsesMT As Boolean
    Public catFreeMTidx As Integer
    Public catPretranslateOnOpen As Boolean
    Public catPretranslateToolWithMT As Boolean
    Public catCopySource As Boolean
    Public catTagSetup As Integer
    Public catFuzzyThreshold As Integer = 75
    Public autoFuzzyThreshold As Integer = 100
    Public autoTags As Boolean = True
    Public alignWrap As Boolean
    Public alignIsParallel As Boolean
    Public concordanceChoice As Integer
    Public dictationMode As Boolean
    Public allCommands As String = ""                   ' dictation commands "key=spoken,forms|..."
    ' 52 rows: row 0 the wake word, then up to 50 commands and 2 blank end rows; column 0 key, 1 spoken forms
    Public dicCommands(,) As String = newStringTable(51, 1)
    Public dicCall As String = ""
    Public dicTarget As String = ""
    Public catProgress As Boolean = True
    Public catPrefill As Boolean = True
    Public catSpellcheck As Boolean = True
    Public catShowNumbers As Boolean = True
    Public catShowTags As Boolean = True
    Public catHideToolBar As Boolean
    Public catShowTMcompanion As Boolean
    Public catShowGlossaryCompanion As Boolean
    Public catShowPreviewCompanion As Boolean
    Public catShowPreviewInSegment As Boolean
    Public catTMfile As String = ""
    Public catGlossaryFile() As String = {"", ""}       ' 0 client glossary, 1 translator glossary
    Public CatGloContent() As String = {"", ""}
    Public CatGloIndex() As String = {"", ""}           ' lower-case index of CatGloIndexCase
    Public CatGloIndexCase() As String = {"", ""}
    Public catGloautoFuzzyThreshold As Boolean
    Public catRemoteTM As String = ""
    Public catRemoteTMactive As Boolean
    Public catRemoteInitialTU As String = ""
    Public catTestMtSourceSentence As String = ""
    Public catTestMtTargetSentence As String = ""
    Public catTestConcordance As String = ""
    Public actingAbbreviations() As String = {"", ""}   ' comma lists of abbreviations in force
    ' Fallback API keys for MT engines whose definition has none; empty: the user gives his own key.
    Public anthropicKey As String = ""
    Public deepseekKey As String = ""

    ' ---- CAT session ----
    Public catBlockIsDirty As Integer                   ' > 0 when the block must be saved (111: copy back)
    Public catLastSave As Integer                       ' minute of the last save
    Public catClipText As String = ""
    Public catDocumentStyles As String = ""
    Public catEmptyTargets As Integer
    Public catSourceChars As Integer
    Public catTranslatedChars As Integer
    Public catFoundTUs As Integer
    Public catScore As Integer
    Public catProposedTarget As String = ""            ' target of the best TM unit found
    Public catTopRatedTU As Integer
    Public catSegLength As Integer
    Public catSignatureLength As Integer
    Public catModels As Integer                         ' number of models in a plain unit
    Public catWidestModel As Integer
    Public catMTOneByOne As Boolean
    Public catWasPrefilled As Boolean
    Public catTopOfAC As Integer
    Public catListOfTargets As String = ""
    Public catListOfRemoteTargets As String = ""
    Public catListOfTMmatches As String = ""
    Public catSourceHeadTag As String = ""
    Public catSourceTailTag As String = ""
    Public cacheTUs As String = ""
    Public cacheAliMT() As String = Enumerable.Repeat("", 23).ToArray()   ' aligned MT pairs per MT channel
    Public aiStartTag() As String = Enumerable.Repeat("", 23).ToArray()   ' tag placeholder ends per MT channel
    Public aiEndTag() As String = Enumerable.Repeat("", 23).ToArray()
    Public allOpenXmlFormatsList As String = ""         ' ",NNformat,..." of the document's formats
    Public clickedInTarget As Boolean
    Public currentSegmentID As String = ""
    Public currentMTid As String = ""
    Public currentPlaceable As Integer
    Public deleteTargetState As Integer                 ' cycle of Delete target: 0 off, 1..4
    Public deletedTargetOriginal As String = ""
    Public deletedTargetNoTags As String = ""
    Public deletedTargetOnlyTags As String = ""
    Public deletedCopyTarget As String = ""
    Public docId As Integer = 1
    Public docParId As Integer = 1
    Public docCSS As String = ""
    Public docSourceNoTags As String = ""
    Public docSourceRaw As String = ""
    Public docSourceRawNoTags As String = ""
    Public docSourceRawNoTagsNoNumbers As String = ""
    Public docSourceRawWithTags As String = ""
    Public docSourceToScore As String = ""
    Public docSourceWFCTags As String = ""
    Public docSourceXLIFF As String = ""
    Public docTargetRaw As String = ""
    Public docTargetWFC As String = ""
    Public docTargetXLIFF As String = ""
    Public docToTranslateBackup As String = ""

End Module

''' <summary>Values of autoMode that the code names.</summary>
Public Enum AutoModesEnum
    parseDoc = -2       ' a whole document goes through MT, one segment a line
    none = 0            ' interactive editing
    exitCAT = 6         ' leaving the CAT mode
End Enum

''' <summary>Jobs that Timer1 runs through timerFunctionNumber.</summary>
Public Enum TimerFunctions
    ver_QAblocks = -37  ' after a segment closes: give the focus back to the grid
End Enum

''' <summary>Theme values of currentTheme.</summary>
Public Enum DarkAndLight
    dark = 1
End Enum
