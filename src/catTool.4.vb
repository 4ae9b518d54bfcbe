' Loads glossaries and TM indexes into AppState, and scores TM units against the current document
' segment. openGlossaryLoadIndex chooses which glossaries to load and calls openCatGlo for each
' one, passing the choice through AppState.whichGlo. openTMloadIndex keeps the in-memory or
' on-disk .ltx index when its stored TM length still fits the TM file; otherwise it rebuilds the
' index with processEntireFile and writes it through updateTMIndex. ScanTmIndex looks a segment
' signature up in thisTMindex(0) and then thisTMindex(1), decodes TM file positions, reads each
' candidate unit and hands it to wrapWeHaveAHit, which scores it with WeHaveAHit and records the
' hit. The loading routines switch AppState.fileChannel to a working channel (9, 7 or mtFnnb) and
' set the caller's channel back before they finish.
Option Strict Off
Option Explicit On

Partial Public Module catTool

    ''' <summary>
    ''' Reads the glossary file for the slot in AppState.whichGlo into CatGloContent, tidies its
    ''' whitespace, and builds two lookup copies from it: CatGloIndexCase keeps the original case
    ''' and CatGloIndex is lowercased. openGlossaryLoadIndex sets whichGlo before each call.
    ''' </summary>
    Public Sub openCatGlo()
        ' Input: AppState.whichGlo
        ' Output: glossary content in AppState.CatGloContent(AppState.whichGlo) and its index in AppState.CatGloIndex(AppState.whichGlo)

        AppState.catGlossaryFile(AppState.whichGlo) = AppState.getGlossaryFileName()

        ' The file name is stored before this test, so a deleted name leaves catGlossaryFile empty
        ' while the slot's old content and index stay as they were.
        If AppState.catGlossaryFile(AppState.whichGlo).Length < 1 Then Exit Sub ' happens when Glo file name is deleted

        MachineTranslation.readFileIntoString(AppState.catGlossaryFile(AppState.whichGlo), AppState.CatGloContent(AppState.whichGlo), "")

        Dim i As Integer
        ' Each pass shortens runs of doubled w1310 to single ones and runs of four w09 to two, so
        ' running the pair twice shortens longer runs further than a single pass would.
        For i = 0 To 1
            MachineTranslation.ReplaceIfFound(AppState.CatGloContent(AppState.whichGlo), AppState.w1310 & AppState.w1310, AppState.w1310, 0)
            MachineTranslation.ReplaceIfFound(AppState.CatGloContent(AppState.whichGlo), AppState.w09 & AppState.w09 & AppState.w09 & AppState.w09, AppState.w09 & AppState.w09, 0)
        Next i
        MachineTranslation.StripMultipleSpaces(AppState.CatGloContent(AppState.whichGlo))

        If AppState.CatGloContent(AppState.whichGlo).Length > 0 Then

            ' Every w10 becomes w13 and a final w13 is appended, so each glossary line, including
            ' the last, ends in w13 in both index copies.
            AppState.CatGloIndexCase(AppState.whichGlo) = AppState.wReplace(AppState.CatGloContent(AppState.whichGlo), AppState.w10, AppState.w13, 0, 0, 0) & AppState.w13
            AppState.CatGloIndex(AppState.whichGlo) = AppState.CatGloIndexCase(AppState.whichGlo).ToLower
        Else
            AppState.CatGloIndexCase(AppState.whichGlo) = ""
            AppState.CatGloIndex(AppState.whichGlo) = ""
        End If
        ' An index shorter than two characters is replaced by three spaces, so CatGloIndex is
        ' never empty after a load, even for an empty file.
        If AppState.CatGloIndex(AppState.whichGlo).Length < 2 Then AppState.CatGloIndex(AppState.whichGlo) = "   "

    End Sub

    ''' <summary>
    ''' oneGlo selects glossary 0, glossary 1, or both when it is -1. Work is done on channel 9, and
    ''' the caller's fileChannel is put back on both exit paths.
    ''' </summary>
    Public Sub openGlossaryLoadIndex(oneGlo As Integer)
        ' if oneGlo = -1 load all the glossaries that are enabled
        Dim savedFchannel = AppState.fileChannel ' save the calling file channel
        AppState.fileChannel = 9

        ' In minimal setup only glossary 0 can load, because the test at the glossary 1 branch
        ' requires Not catMinimalSetup. Nothing loads unless catMinimalUsesGlo is set.
        If AppState.catMinimalSetup = True Then
            If AppState.catMinimalUsesGlo = False Then
                AppState.fileChannel = savedFchannel
                Return ' exit sub
            End If
        Else
            ' Not minimal, save AppState.whichGlo
            Dim swhichglo = AppState.whichGlo

            ' A default glossary is created only when the user enables that glossary, its file is
            ' missing, oneGlo is not -1, and the stored name is longer than 2 characters. The
            ' plain And operators evaluate both of their sides, while AndAlso skips the right
            ' part. A call with oneGlo = 1 can therefore also create glossary 0.
            If (AppState.userUsesGlo1 = True And MachineTranslation.fileExists(AppState.catGlossaryFile(0), False) = False) AndAlso ((oneGlo <> -1) And (AppState.catGlossaryFile(0).Length > 2)) Then
                ' create a default glossary
                AppState.whichGlo = 0
                createDefaultGlo()
            End If

            If (AppState.userUsesGlo2 = True And MachineTranslation.fileExists(AppState.catGlossaryFile(1), False) = False) AndAlso ((oneGlo <> -1) And (AppState.catGlossaryFile(1).Length > 2)) Then
                ' create a default glossary
                AppState.whichGlo = 1
                createDefaultGlo()
            End If

            ' createDefaultGlo works on whichever slot whichGlo names, so the caller's value is
            ' restored before the loads below set it again.
            AppState.whichGlo = swhichglo ' Restore AppState.whichGlo

        End If

        ' In minimal setup execution only reaches here when catMinimalUsesGlo is True, so glossary
        ' 0 then loads even if userUsesGlo1 is False.
        If (oneGlo = 0 Or oneGlo = -1) AndAlso ((AppState.userUsesGlo1 = True) Or AppState.catMinimalUsesGlo = True) Then
            AppState.whichGlo = 0
            openCatGlo()
        End If

        If (oneGlo = 1 Or oneGlo = -1) AndAlso ((AppState.userUsesGlo2 = True) And Not AppState.catMinimalSetup) Then
            AppState.whichGlo = 1
            openCatGlo()
        End If
        AppState.fileChannel = savedFchannel    ' restore AppState.fileChannel

    End Sub

    ''' <summary>
    ''' Flow: pick the TM file name, make sure the file exists and its languages are known, then
    ''' accept the current index when its recorded TM length matches. Otherwise the .ltx file is
    ''' tried, and as a last resort the index is rebuilt and saved.
    ''' </summary>
    Public Sub openTMloadIndex()
        ' Prepare the variables for indexing a TM, create the index if the index file does not exist
        '
        ' Input: AppState.catMinimalSetup, AppState.catMinimalUsesTM are used for the translate minimal
        ' Input: AppState.userUsesTM is used for the full +Tools
        '
        ' Output: AppState.thisTMindex()
        Dim savedDataBlock As String = AppState.dataBlock
        ' savedFchannel is assigned only after the early exits, so it keeps 0 until then,
        ' including the case where an exception happens first.
        Dim savedFchannel As Integer
        Dim tlen As Long
        Dim minimalTMfileName As String = ""
        Try
            If AppState.catMinimalSetup = True Then
                If AppState.catMinimalUsesTM = False Then Exit Sub ' no TM
            Else
                If AppState.userUsesTM = False Then Exit Sub ' no TM
            End If

            If AppState.catMinimalSetup = True And AppState.catMinimalUsesTM = True Then
                minimalTMfileName = AppState.getMinimalTM()
            Else
                minimalTMfileName = AppState.catTMfile
            End If

            ' An empty TM name switches the matching TM flag off, so later calls leave at the
            ' first checks without trying again.
            If minimalTMfileName.Length < 1 Then
                If AppState.catMinimalSetup = True Then
                    AppState.catMinimalUsesTM = False
                Else
                    AppState.userUsesTM = False
                End If
                Return
            End If

            savedFchannel = AppState.fileChannel
            ' copy the language details of the calling file channel to the TM channel
            AppState.flObject(AppState.mtFnnb).bSourceLang = AppState.flObject(AppState.fileChannel).bSourceLang
            AppState.flObject(AppState.mtFnnb).bTargetLang = AppState.flObject(AppState.fileChannel).bTargetLang
            AppState.flObject(AppState.mtFnnb).b2SrcLng = AppState.flObject(AppState.fileChannel).b2SrcLng
            AppState.flObject(AppState.mtFnnb).b2TrgLng = AppState.flObject(AppState.fileChannel).b2TrgLng

            AppState.fileChannel = AppState.mtFnnb ' the channel reserved to the TM

            If MachineTranslation.fileExists(minimalTMfileName, False) = False Then
                ' In minimal setup a missing TM is created as a new file holding only the
                ' makeTXTheader text, written at offset 0.
                If AppState.catMinimalSetup = True Then
                    AppState.fnPtr(AppState.fileChannel, 6) = 0
                    AppState.fileName(AppState.fileChannel, 0) = AppState.makeFileName(minimalTMfileName) ' the new file 
                    MachineTranslation.openBinaryFile(True)
                    Dim sform As String = AppState.makeTXTheader()
                    tlen = 0L
                    MachineTranslation.writeBinaryText(tlen, sform, False)
                    MachineTranslation.closeBinaryFile()
                Else
                    AppState.userUsesTM = False ' Desabilita TM
                End If

            End If
            AppState.fileChannel = savedFchannel ' reset AppState.fileChannel to caller
            ' thisTMindex(1) is given at least two w01 characters, so the IndexOf and Length calls
            ' on it in ScanTmIndex and updateTMIndex never see Nothing.
            If AppState.thisTMindex(1) Is Nothing Then AppState.thisTMindex(1) = AppState.w01 & AppState.w01
            If AppState.thisTMindex(1).Length < 2 Then AppState.thisTMindex(1) = AppState.w01 & AppState.w01

            ' Set the file to be read
            AppState.fileChannel = AppState.mtFnnb
            AppState.fileName(AppState.mtFnnb, 0) = AppState.makeFileName(minimalTMfileName)

            MachineTranslation.openBinaryFile(True) ' open for Read only

            ' The TM header is read only when the channel still lacks a source or target language
            ' after the copy above.
            If AppState.flObject(AppState.fileChannel).bSourceLang.Length < 1 Or AppState.flObject(AppState.fileChannel).bTargetLang.Length < 1 Then
                Dim sform As String
                tlen = 0L
                MachineTranslation.readBinaryText(tlen, True)
                AppState.getTXTheaderDetails()

                ' If the header has no languages either, fileAllLanguages is rebuilt as a
                ' '|'-separated list: the user's languages first, then a separator row, then each
                ' entry of getLanguageList longer than 4 characters, with its first two characters
                ' moved to the end after a space.
                If AppState.flObject(AppState.fileChannel).bSourceLang.Length < 1 Or AppState.flObject(AppState.fileChannel).bTargetLang.Length < 1 Then

                    AppState.fileAllLanguages = ""
                    If AppState.userSourceLang.Length > 1 Then AppState.fileAllLanguages = AppState.fileAllLanguages & AppState.userSourceLang & "|"
                    If AppState.userTargetLang.Length > 1 Then AppState.fileAllLanguages = AppState.fileAllLanguages & AppState.userTargetLang & "|"
                    If AppState.fileAllLanguages.Length > 0 Then AppState.fileAllLanguages = AppState.fileAllLanguages & "= = = = = = = = = = = |"

                    sform = MachineTranslation.getLanguageList()
                    AppState.zh = sform.Split(","c)
                    Dim i As Integer
                    For i = 0 To AppState.zh.Length - 1
                        If AppState.zh(i).Length > 4 Then
                            AppState.fileAllLanguages = AppState.fileAllLanguages & AppState.wMid(AppState.zh(i), 3, AppState.zh(i).Length - 3) & " " & AppState.wMid(AppState.zh(i), 1, 2) & "|"
                        End If
                    Next i
                    AppState.getLanguages()
                End If
            End If

            ' The first 11 characters of the index hold the TM length in characters at indexing
            ' time. The index counts as current when that value is above 10 and within 5 of
            ' bFileLenChars, e.g. 50000 against a file of 50003 passes, but 50006 does not.
            tlen = AppState.wVal(AppState.wMid(AppState.thisTMindex(0), 1, 11), False) ' contains the number of bytes when the TM was indexed
            If tlen > AppState.flObject(AppState.mtFnnb).bFileLenChars - 6L And tlen < AppState.flObject(AppState.mtFnnb).bFileLenChars + 6L And tlen > 10L Then

                ' Restore original datablock
                AppState.dataBlock = savedDataBlock

                AppState.fileChannel = savedFchannel ' reset AppState.fileChannel to calling file channel
                AppState.popFileVariables(AppState.fileChannel, False)

                Return ' the index is fine, return
            End If

            'Read the .ltx index file of the TM
            AppState.fileChannel = 7

            ' The index file name is the TM name with ".txt" replaced by ".ltx", using a
            ' case-insensitive search; any other name is used unchanged.
            If minimalTMfileName.IndexOf(".txt", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
                AppState.fileName(7, 0) = AppState.wReplace(minimalTMfileName, ".txt", ".ltx", 0, 0, 1)
            Else
                AppState.fileName(7, 0) = minimalTMfileName
            End If

            Dim areFilesOkNow As Boolean = MachineTranslation.fileExists(AppState.fileName(7, 0), False)
            ' When no .ltx file exists, thisTMindex(0) keeps its current text, and the length test
            ' below is simply repeated on it.
            If areFilesOkNow = True Then MachineTranslation.readFileIntoString(AppState.fileName(7, 0), AppState.thisTMindex(0), "")

            ' Padding with spaces makes sure an empty or very short index still yields an
            ' 11-character slice for wVal.
            tlen = AppState.wVal(AppState.wMid(AppState.thisTMindex(0) & " ".PadRight(12, " "c), 1, 11), False)
            If tlen > 1L And tlen > AppState.flObject(AppState.mtFnnb).bFileLenChars - 6L And tlen < AppState.flObject(AppState.mtFnnb).bFileLenChars + 6L And tlen > 10L Then
                AppState.fileName(7, 0) = ""

                ' Restore original datablock
                AppState.dataBlock = savedDataBlock

                AppState.fileChannel = savedFchannel ' reset AppState.fileChannel to calling file channel
                AppState.popFileVariables(AppState.fileChannel, False)

                Return ' the idx file is ok, return
            End If

            ' The TM is reopened on its own channel before indexing, because channel 7 was used
            ' for the .ltx name and fileChannel was changed.
            AppState.fileChannel = AppState.mtFnnb
            AppState.fileName(AppState.mtFnnb, 0) = AppState.makeFileName(minimalTMfileName)
            MachineTranslation.openBinaryFile(True) ' open for Read only

            AppState.FilterIsApplied(AppState.fileChannel) = 0 ' reset the flag

            ' build the index
            AppState.theJob = 7
            My.Forms.Solnorix.processEntireFile("Indexing the TM")
            If AppState.strBuild1 Is Nothing Then
                AppState.thisTMindex(0) = ""
            Else
                AppState.thisTMindex(0) = AppState.strBuild1.ToString
            End If

            ' Writes the new index to disk with its 40-character length-and-version header in
            ' front, so the next call can accept it without rebuilding.
            updateTMIndex()

            ' After saving, the secondary index is reset to two Chr(1) characters.
            AppState.thisTMindex(1) = Convert.ToChar(1) & Convert.ToChar(1)
            AppState.RefreshLenOfFile()

        Catch ex As Exception
            ' Errors are only shown while debugging. Execution then continues to the restore steps
            ' below, so dataBlock and fileChannel are still reset.
            If AppState.isDebugger Then AppState.WfMessageBox("error in openTMloadindex", 0, "+Tools")
        End Try

        ' Restore original datablock
        AppState.dataBlock = savedDataBlock

        AppState.fileChannel = savedFchannel ' reset AppState.fileChannel to calling file channel
        AppState.popFileVariables(AppState.fileChannel, False)

    End Sub

    ''' <summary>
    ''' Writes thisTMindex(0) to the .ltx file next to the TM. The text starts with a 40-character
    ''' header that openTMloadIndex reads back: the TM length in characters in positions 1–10, and
    ''' the marker "v.702 " starting at position 34.
    ''' </summary>
    Public Sub updateTMIndex()
        'Create or update the index file of CatTM.txt as catTM.ltx
        Dim ispos As Integer
        Dim indexInfo As String = ""
        Dim minimalTMfileName As String = ""
        ' A missing secondary index becomes two Chr(1) characters. This is only 2 long, so the
        ' append test below skips it.
        If AppState.thisTMindex(1) Is Nothing Then AppState.thisTMindex(1) = Convert.ToChar(1) & Convert.ToChar(1)
        If AppState.catMinimalSetup = True And AppState.catMinimalUsesTM = True Then
            minimalTMfileName = AppState.getMinimalTM()
        Else
            minimalTMfileName = AppState.catTMfile
        End If

        If minimalTMfileName.Length < 1 Then Exit Sub

        'Save AppState.thisTMindex() into a file, AppState.thisTMindex(1) is appended to AppState.thisTMindex(0)
        Dim savedFchannel As Integer = AppState.fileChannel   ' save calling file channel
        AppState.fileChannel = AppState.mtFnnb

        ' The length is refreshed while fileChannel is the TM channel, so the bFileLenChars
        ' recorded in the header describes the TM as it is now.
        AppState.RefreshLenOfFile()
        ' The secondary index is appended to the main one only when it holds more than its
        ' two-character start. It is not cleared here.
        If AppState.thisTMindex(1).Length > 2 Then AppState.thisTMindex(0) &= AppState.thisTMindex(1)
        AppState.fileChannel = 7
        If minimalTMfileName.IndexOf(".txt", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
            AppState.fileName(7, 0) = AppState.wReplace(minimalTMfileName, ".txt", ".ltx", 0, 0, 1)
        Else
            AppState.fileName(7, 0) = minimalTMfileName
        End If

        ' Example: a TM of 123456 characters gives "123456" padded to 10 characters in positions
        ' 1–10, blanks up to 33, and "v.702 " from 34.
        indexInfo = " ".PadRight(40, " "c)
        AppState.writeToString(indexInfo, 1, 10, CStr(AppState.flObject(AppState.mtFnnb).bFileLenChars).PadRight(10, " "c))
        AppState.writeToString(indexInfo, 34, 10, "v.702 ")
        ispos = AppState.thisTMindex(0).IndexOf("v.") + 1
        ' A "v." found at 1-based positions 33–36 means a header is already present, so it is
        ' overwritten in place. Otherwise the header is added to the front.
        If ispos > 32 And ispos < 37 Then ' its there
            AppState.writeToString(AppState.thisTMindex(0), 1, 40, indexInfo)
        Else ' add the file length and version to the index
            AppState.thisTMindex(0) = indexInfo & AppState.thisTMindex(0)
        End If
        MachineTranslation.writeStringIntoFile(AppState.fileName(7, 0), AppState.thisTMindex(0))
        AppState.fileName(7, 0) = ""

        AppState.fileChannel = savedFchannel ' reset AppState.fileChannel to calling file channel

    End Sub

    ''' <summary>
    ''' Scores tmUnit against the current segment through WeHaveAHit and keeps hits at or above
    ''' catFuzzyThreshold. tmPtr is the unit's position in the TM file, as computed by ScanTmIndex.
    ''' </summary>
    Public Sub wrapWeHaveAHit(ByRef tmUnit As String, tmPtr As Long)
        WeHaveAHit(tmUnit)
        If AppState.catScore < AppState.catFuzzyThreshold Then Exit Sub
        AppState.catFoundTUs = AppState.catFoundTUs + 1
        If AppState.theJob <> 2 Then
            ' Each list entry is 111 minus the score, w09, the proposed target, w03, the unit,
            ' w09, w02, the file position and w04. The number falls as the score rises, e.g. 100
            ' gives 11 and 75 gives 36.
            AppState.catListOfTMmatches &= CStr(111 - AppState.catScore) & AppState.w09 & AppState.catProposedTarget & AppState.w03 & _
                                  tmUnit & AppState.w09 & AppState.w02 & CStr(tmPtr) & AppState.w04 ' tmPtr lets us pick up the translated target
            AppState.cacheTUs &= AppState.tmSourceRaw & AppState.w09 & AppState.catProposedTarget & AppState.w09
        End If
        ' catTopRatedTU is only ever raised here, so tmTargetRaw keeps the best target seen since
        ' catTopRatedTU was last lowered elsewhere.
        If AppState.catScore > AppState.catTopRatedTU Then
            ' always keep the top rated result
            AppState.tmTargetRaw = AppState.catProposedTarget
            AppState.catTopRatedTU = AppState.catScore
        End If
    End Sub

    ''' <summary>
    ''' Parses a tab-separated TM unit (field 4 is the source, field 6 the target) and sets
    ''' catScore, catProposedTarget, tmSourceRaw and tmTargetRaw. The score is 100 for a match at
    ''' the start of the text, otherwise a chunk-overlap score capped at 99. Missing tags then cost
    ''' points, and a small bonus can be added.
    ''' </summary>
    Public Sub WeHaveAHit(ByRef tmUnit As String)
        Dim ispos As Integer
        Dim ptr As Integer = 0
        Dim ptrtab As Integer
        Dim k As Integer
        '  on entry AppState.catScore = 0
        Dim tempScore As Integer = 0
        Dim tempScore2 As Integer = 0
        Dim searchForward As Integer
        Dim segProp As Integer
        Dim segSource As String = ""
        Dim segSource2 As String = ""
        Dim oldtmUnit As String = ""

        AppState.catProposedTarget = ""
        AppState.tmTargetRaw = ""  ' Let's keep this var initialized
        AppState.catScore = 0 ' initialize to not hit
        AppState.tmSourceRaw = ""  ' Let's keep this var initialized

        ' A w09 within the first three characters marks a leading prefix. The prefix is dropped up
        ' to the first w10 (or else w13) when that break lies within the first 7 characters.
        ispos = tmUnit.IndexOf(AppState.w09) + 1
        If ispos > 0 And ispos < 4 Then
            ptr = tmUnit.IndexOf(AppState.w10) + 1
            If ptr = 0 Then ptr = tmUnit.IndexOf(AppState.w13) + 1
            If ptr > 0 And ptr < 8 Then tmUnit = AppState.wMid(tmUnit, ptr + 1, -1)

        End If

        If tmUnit.IndexOf("&nbsp;") > -1 Then
            tmUnit = AppState.wReplace(tmUnit, "&nbsp;", AppState.w160, 0, 0, 0)
        End If
        oldtmUnit = tmUnit

        AppState.zh = tmUnit.Split(AppState.cTab)

        ' Units with fewer than 7 fields, or with field 6 missing, leave catScore at 0 and produce
        ' no hit.
        If AppState.zh.Length >= 7 AndAlso AppState.zh(4) IsNot Nothing Then

            segSource = AppState.zh(4).Trim(AppState.allWhite)

            If AppState.zh(6) IsNot Nothing Then
                AppState.tmTargetRaw = AppState.zh(6).Trim(AppState.allWhite) 'trims tabs cr lf and any spaces
                segSource2 = AppState.tmTargetRaw
                If segSource.IndexOf("&nbsp;") > -1 Then
                    segSource = AppState.wReplace(segSource, "&nbsp;", AppState.w160, 0, 0, 0)
                End If
                ' Here we have a TU to be scored
                If segSource.Length < 1 Or segSource2.Length < 1 Then Exit Sub

                AppState.tmSourceRaw = segSource ' raw TM Source

                If tmUnit.IndexOf("&tA") > -1 Or tmUnit.IndexOf("&fA") > -1 Then ' see if we have WFC tags to remove for scoring
                    tmUnit = AppState.removeWFCTags(tmUnit)
                End If

                ' The source is stripped of tags and numbers, while the target keeps its tags with
                ' rank 2. segHasNumbers therefore ends up describing the target, because the
                ' second call resets it.
                stripDownSegmentNoTagsNoNumbers(segSource, False, 0)
                If segSource.IndexOf(";") > -1 Then
                    AppState.DeleteTagsFromString(segSource, "p=")
                End If
                stripDownSegmentNoTagsNoNumbers(segSource2, True, 2)
                If segSource2.IndexOf(";") > -1 Then
                    AppState.DeleteTagsFromString(segSource, "p=")
                End If

                ' A case-insensitive IndexOf result of 0 means segSource begins with
                ' docSourceToScore, which scores 100. An empty docSourceToScore also gives 0,
                ' because String.IndexOf returns 0 for an empty string.
                If segSource.IndexOf(AppState.docSourceToScore, 0, System.StringComparison.OrdinalIgnoreCase) + 1 = 1 Then
                    tempScore = 100
                    AppState.catScore = 100
                    AppState.catProposedTarget = segSource2
                ElseIf (segSource.Length < 3 Or AppState.docSourceToScore.Length < 3) AndAlso AppState.areStringsEqual(segSource, AppState.docSourceToScore, 1) = 0 Then
                    tempScore = 100
                    AppState.catScore = 100
                Else
                    ' at this point segSource is stripped
                    ptrtab = ptr
                    ptrtab = tmUnit.IndexOf(AppState.w09, ptrtab) + 1
                    If ptrtab > 0 Then ptr = tmUnit.IndexOf(AppState.w09, ptrtab) + 1
                    If ptr = 0 Then ptr = tmUnit.Length + 1 ' set ptr to the end of tmUnit if none

                    ' Chunk size is one seventh of the stripped source, at least 2. Example: 35
                    ' characters give 5-character chunks at positions 1, 6, …, 31, which is 7
                    ' chunks worth 21 points. If 5 of them occur in the document segment, the
                    ' score is 15/21*100 = 71.
                    searchForward = CInt(segSource.Length / 7)
                    If searchForward < 2 Then searchForward = 2 ' ultra short segments
                    'Advance forward 
                    k = 1
                    segProp = 0
                    Do
                        segProp += 3
                        If AppState.docSourceToScore.IndexOf(AppState.wMid(segSource, k, searchForward), 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
                            tempScore += 3
                        End If
                        k += searchForward
                    Loop While k <= segSource.Length - 2
                    If segProp > 0 Then
                        tempScore = CInt(tempScore / segProp * 100)
                    Else
                        tempScore = 0
                    End If
                    k = 1
                    segProp = 0
                    'Do the reverse
                    Do
                        segProp += 3
                        If segSource.IndexOf(AppState.wMid(AppState.docSourceToScore, k, searchForward), 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
                            tempScore2 += 3
                        End If
                        k += searchForward
                    Loop While k <= AppState.docSourceToScore.Length - 2
                    If segProp > 0 Then
                        tempScore2 = CInt(tempScore2 / segProp * 100)
                    Else
                        tempScore2 = 0
                    End If
                    ' The two directions are averaged. For example, 71 and 80 give CInt(75.5) =
                    ' 76, because CInt rounds halves to the even number.
                    tempScore = CInt((tempScore + tempScore2) / 2)
                    If tempScore > 99 Then tempScore = 99 ' a fuzzy match is never an exact match
                End If

                ' restore the tags that calling program expects
                AppState.zh = (oldtmUnit & AppState.w09 & AppState.w09).Split(AppState.cTab)
                If AppState.zh.Length < 6 Then ReDim Preserve AppState.zh(6)
                If oldtmUnit.IndexOf("&") > -1 Then ' see if tags are missing and lower score
                    ' Each "&t" or "&f" tag in the TM source whose 4-character code is not in
                    ' docSourceRawWithTags costs one point.
                    ptr = AppState.zh(4).IndexOf("&t", 0) + 1
                    Do While ptr > 0
                        If Not AppState.docSourceRawWithTags.IndexOf(AppState.wMid(AppState.zh(4), ptr, 4)) > -1 Then
                            tempScore -= 1 ' penalize for 1 point
                        End If
                        ptr = AppState.zh(4).IndexOf("&t", ptr + 2 - 1) + 1
                    Loop
                    ptr = AppState.zh(4).IndexOf("&f", 0) + 1
                    Do While ptr > 0
                        If Not AppState.docSourceRawWithTags.IndexOf(AppState.wMid(AppState.zh(4), ptr, 4)) > -1 Then
                            tempScore -= 1 ' penalize for 1 point
                        End If
                        ptr = AppState.zh(4).IndexOf("&f", ptr + 2 - 1) + 1
                    Loop
                End If
                ' When the document segment has paired tags, each of the 100 regularTags rows
                ' marked "&p" whose code is absent from the unit costs one point.
                If AppState.docSourceRawWithTags.IndexOf("&p") > -1 Then
                    ' penalize the paired tags that are missing in the TU
                    For ptr = 0 To 99
                        If AppState.regularTags(ptr, 1).IndexOf("&p") > -1 Then ' &p only
                            If oldtmUnit.IndexOf(AppState.regularTags(ptr, 0)) = -1 Then
                                tempScore -= 1 ' penalize for 1 point
                            End If
                        End If
                    Next
                End If

                ' A hit needs the threshold, fewer than 50 units already found (wrapWeHaveAHit
                ' counts them), and a non-empty target. The proposed target is the raw field 6,
                ' not the stripped one.
                If tempScore >= AppState.catFuzzyThreshold And AppState.catFoundTUs < 50 And segSource2.Length > 0 Then ' max 50 translation units
                    If tempScore > 100 Then tempScore = 100
                    AppState.catScore = tempScore
                    AppState.catProposedTarget = AppState.zh(6) ' the target of the TU
                    If AppState.theJob <> 2 Then substituteNumbers("&p", AppState.zh(6))
                    If AppState.catProposedTarget.IndexOf("&tA") > -1 Then
                        AppState.catProposedTarget = convertWFCtagsToXLIFF(AppState.catProposedTarget)
                    End If
                    tmUnit = oldtmUnit
                    ' Bonus points are given only when this target is not yet in
                    ' catListOfTMmatches and the score is below 92. Up to 3 points come from the
                    ' first, middle and last thirds of the source. For example, a 30-character
                    ' source tests the 10-character pieces starting at 1, 10 and 20.
                    If AppState.catListOfTMmatches.IndexOf(AppState.w09 & AppState.catProposedTarget & AppState.w03, 0, System.StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                        If AppState.catScore < 92 Then
                            segProp = CInt(segSource.Length / 3)
                            If AppState.docSourceToScore.IndexOf(AppState.wMid(segSource, 1, segProp), 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
                                tempScore += 1
                            End If
                            If AppState.docSourceToScore.IndexOf(AppState.wMid(segSource, segProp, segProp), 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
                                tempScore += 1
                            End If
                            If AppState.docSourceToScore.IndexOf(AppState.wMid(segSource, segProp * 2, segProp), 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
                                tempScore += 1
                            End If
                            AppState.catScore = tempScore
                        End If
                    End If
                End If
            End If ' If zh(6) IsNot Nothing Then

        End If ' If zh.Length >= 7 Then
    End Sub

    ''' <summary>
    ''' Looks for a number from the TM source inside the target, treating the separators in charX as
    ''' spaces on both sides. It returns the 1-based position of the match, or 0 if there is none.
    ''' On a match MemSourceNumber is replaced by the target's original text at that spot.
    ''' </summary>
    Public Function NumericFoundIn(ByVal MemTarget As String, ByRef MemSourceNumber As String) As Integer
        Dim ContigMemTraget As String = ""
        Dim sSource As String
        Dim i As Integer
        Dim ret As Integer
        Dim ic As Integer
        Dim charX As String = ""

        charX = ", .:  -/" & AppState.w160

        ' Could probably be speedier by first verifying if the whole segment is a number

        If Not MemSourceNumber Like "*[,.:/" & AppState.w160 & "]*" Then

            If MemSourceNumber.IndexOf("-") = -1 Then
                Return 0
            End If
        End If

        sSource = MemSourceNumber

        Dim flag = False
        i = 1
        ' Every separator in the source copy becomes a space. Example: "1.000,50" becomes "1 000
        ' 50".
        For Each c As Char In sSource
            If charX.IndexOf(c) > -1 Then
                AppState.writeToString(sSource, i, 1, " ")
                flag = True
            End If
            i += 1
        Next c

        If flag = False Then Return 0

        ContigMemTraget = MemTarget
        flag = False
        i = 1
        For Each c As Char In charX
            ic = 0
            ' Each separator character is blanked at most 16 times in the target. The space entry
            ' in charX always uses up all 16 passes, because replacing a space with a space never
            ' removes it.
            Do While MemTarget.IndexOf(c) > -1 And ic < 16 ' remove multiples up to 16 times
                AppState.writeToString(MemTarget, (MemTarget.IndexOf(c)) + 1, 1, " ")
                ic += 1
                flag = True
            Loop
            i += 1
        Next

        If flag = False Then Return 0

        ' Example: the target "Total 1 000,50 EUR" becomes "Total 1 000 50 EUR" and matches at 7.
        ' MemSourceNumber is then set to "1 000,50", taken from the untouched copy with the
        ' source's length.
        ret = (MemTarget.IndexOf(sSource)) + 1
        If ret > 0 Then MemSourceNumber = AppState.wMid(ContigMemTraget, ret, MemSourceNumber.Length)

        Return ret

    End Function

    ''' <summary>
    ''' With On Error Resume Next, any failing statement (for example a Substring out of range) is
    ''' skipped and the loop goes on with whatever values are left. The loop runs at most 1801 times
    ''' and stops after 601 scored hits.
    ''' </summary>
    Public Sub ScanTmIndex(ByVal segSignature As String)
        On Error Resume Next
        ' Looks up the signature of a segment in the TM indexes AppState.thisTMindex(0) and AppState.thisTMindex(1)
        ' Each plausible position is read from the TM file and scored by wrapWeHaveAHit()
        Dim idxp As Integer  ' TMindexPointer
        Dim ptrIdxTemp As Integer
        Dim Seg2CopProp As Integer
        Dim idxL As Integer = 0 ' the index being scanned
        Dim idxsp As Integer
        Dim segHayPos As Long
        Dim valueok As Integer
        Dim prop As Double
        Dim cycleIdxLimit As Integer
        Dim mxCycles As Integer
        Dim segHayTotal As String = ""
        Dim segHayDistance As String = ""
        Dim segHayStarts As Integer
        Dim scanCycles As Integer
        Dim foundNeedle As Integer

        If segSignature.Length < 2 Then Exit Sub ' nothing to search for
        scanCycles = 0
        cycleIdxLimit = 1800
        mxCycles = 600

        ' scanTMcache records each scanned signature and each accepted index position, so repeated
        ' calls skip them. Once scanTMidx reaches 9990, no further scans run at all.
        If AppState.scanTMcache.IndexOf(" " & segSignature & " ") > -1 Or AppState.scanTMidx >= 9990 Then ' already scanned, nothing is done
            Exit Sub
        End If
        ' do not scan the same segSignature twice
        AppState.writeToString(AppState.scanTMcache, AppState.scanTMidx, 0, segSignature)
        AppState.scanTMidx += segSignature.Length + 2 ' increment the cache pointer

        idxp = 1
        Do
            ' idxp is the 1-based place to continue searching. Each match moves it past the
            ' signature, and when index 0 has no more matches the search moves on to index 1.
            idxsp = AppState.thisTMindex(idxL).IndexOf(segSignature, idxp - 1) + 1
            If idxsp = 0 Then
                If idxL = 1 Then
                    Exit Sub
                Else
                    idxp = 1
                    idxL = 1
                    idxsp = AppState.thisTMindex(1).IndexOf(segSignature, idxp - 1) + 1 ' restart in the second index

                End If
            End If
            If idxsp < 1 Then
                Exit Sub ' string not found anywhere in the index
            End If
            ' valueok is the 1-based position of the w01 marker that ends the matched entry. The
            ' three characters after it hold the TM position and the packed lengths.
            valueok = AppState.thisTMindex(idxL).IndexOf(AppState.w01, idxsp - 1) + 1
            segHayPos = 0
            idxp = idxsp + (segSignature.Length)

            If AppState.scanTMcache.IndexOf(" " & CStr(valueok) & " ") > -1 Then ' position already scanned
                valueok = 0
            End If

            If valueok > 1 And valueok < AppState.thisTMindex(idxL).Length - 2 Then
                ' The code of the third character after the w01 marker (the last of the entry,
                ' so the last entry of the index has no more) is split in two. The high byte is
                ' compared with catSignatureLength and the low byte with catSegLength, so 2565
                ' gives 10 and 5.
                ptrIdxTemp = AppState.wAscW(AppState.thisTMindex(idxL).Substring(valueok + 2, 1))
                Seg2CopProp = ptrIdxTemp \ 256
                ' Signatures shorter than 8 characters allow a difference of 2 from the stored
                ' signature length, longer ones a difference of 8. For example, 6 against 9 is
                ' rejected and 12 against 19 is kept.
                If AppState.catSignatureLength < 8 Then
                    If Math.Abs(AppState.catSignatureLength - Seg2CopProp) > 2 Then
                        idxsp = 0
                        valueok = 0
                    End If
                ElseIf Math.Abs(AppState.catSignatureLength - Seg2CopProp) > 8 Then
                    idxsp = 0
                    valueok = 0
                End If

                ' The segment-length ratio is checked only when the stored signature length is
                ' below 4. It must lie within 0.65–1.35, or within 0.5–2 when both lengths are
                ' below 3. For example, 10 against 5 is rejected, while 2 against 1 is kept.
                If valueok > 0 And Seg2CopProp < 4 Then
                    Seg2CopProp = ptrIdxTemp Mod 256 ' remainder
                    If Seg2CopProp > 0 Then        ' compare the proportions
                        prop = AppState.catSegLength / Seg2CopProp
                        If prop < 0.65 Or prop > 1.35 Then
                            If AppState.catSegLength < 3 And Seg2CopProp < 3 Then
                                If prop < 0.5 Or prop > 2 Then
                                    idxsp = 0
                                    valueok = 0
                                End If
                            Else
                                idxsp = 0
                                valueok = 0
                            End If
                        End If
                    End If
                End If
            Else
                idxsp = 0
                valueok = 0
            End If

            If valueok > 1 Then
                ' The position is decoded only when the marker is less than 33 characters after
                ' the match. Two characters give (code−33)*65501 + (code−33); codes 35 and 133,
                ' for example, give 2*65501 + 100 = 131102.
                If valueok < idxsp + 33 Then
                    segHayPos = (AppState.wAscW(AppState.thisTMindex(idxL).Substring(valueok, 1)) - 33) * 65501
                    segHayPos += AppState.wAscW(AppState.thisTMindex(idxL).Substring(valueok + 1, 1)) - 33
                End If
            End If

            prop = 0
            ' A position must be above 10 and less than 1000 characters past the TM length before
            ' the entry is compared any further.
            If segHayPos > 10 And segHayPos < AppState.flObject(AppState.mtFnnb).bFileLenChars + 1000L Then
                ptrIdxTemp = idxsp
                ' For a signature whose first character has code 2, the entry is taken to start at
                ' the preceding w02, not at the match.
                If AppState.wAscW(segSignature) = 2 Then
                    ptrIdxTemp = AppState.thisTMindex(idxL).LastIndexOf(AppState.w02, idxsp - 1) + 1
                End If
                Seg2CopProp = valueok - ptrIdxTemp
                If idxsp > 0 And Seg2CopProp > 0 And Seg2CopProp < 40 Then
                    If AppState.wAscW(AppState.thisTMindex(idxL).Substring(idxsp - 1, 1)) = 2 Then
                        idxsp += 1
                    End If
                    If AppState.wAscW(AppState.thisTMindex(idxL).Substring(idxsp + Seg2CopProp - 2, 1)) = 1 Then
                        Seg2CopProp -= 1
                    End If
                    ' prop is the shorter length divided by the longer one of the stored entry and
                    ' the signature. It must exceed 0.6, so 5 against 8 (0.625) passes and 4
                    ' against 8 fails.
                    If Seg2CopProp > 0 Then
                        If Seg2CopProp <= AppState.catSignatureLength Then
                            prop = Seg2CopProp / AppState.catSignatureLength
                        Else
                            prop = AppState.catSignatureLength / Seg2CopProp
                        End If
                    End If
                End If

                ' Character overlap: signature characters found in the entry plus entry characters
                ' found in the signature, divided by the sum of both lengths, minus the length
                ' difference over that sum. For example, "abcde" against "abcdf" gives 8/10 = 0.8.
                If prop > 0.6 Then
                    segHayDistance = AppState.thisTMindex(idxL).Substring(idxsp, Seg2CopProp)
                    prop = 0
                    ptrIdxTemp = 0
                    Seg2CopProp = 1
                    For Each c As Char In segSignature
                        If segHayDistance.IndexOf(c) > -1 Then
                            ptrIdxTemp += 1
                        End If
                        Seg2CopProp += 1
                    Next c
                    Seg2CopProp = 1
                    For Each c As Char In segHayDistance
                        If segSignature.IndexOf(c) > -1 Then
                            ptrIdxTemp += 1
                        End If
                        Seg2CopProp += 1
                    Next c
                    Seg2CopProp = Seg2CopProp + AppState.catSignatureLength - 1
                    prop = ptrIdxTemp / Seg2CopProp

                    ' correct for the difference in length
                    ptrIdxTemp = Math.Abs(AppState.catSignatureLength - segHayDistance.Length)
                    If ptrIdxTemp > 0 Then
                        prop -= ptrIdxTemp / Seg2CopProp
                    End If

                    If AppState.catSignatureLength < 6 Then
                        If prop < 0.4 Then prop = 0
                    ElseIf prop < 0.5 Then
                        prop = 0
                    End If
                End If
            End If
            ' The accepted position is recorded in the cache, and up to 1000 characters are read
            ' starting 24 before it. If no w10 appears after offset 47, the read is repeated with
            ' 32000 characters.
            If prop > 0 Then
                ' do not scan the same position twice
                AppState.writeToString(AppState.scanTMcache, AppState.scanTMidx, 0, " " & CStr(valueok) & " ")
                AppState.scanTMidx += CStr(valueok).Length + 2

                segHayPos -= 24
                MachineTranslation.readBinaryTextRaw(segHayPos, 1000, segHayTotal)
                If (segHayTotal.IndexOf(AppState.w10, 47) + 1) = 0 Then
                    MachineTranslation.readBinaryTextRaw(segHayPos, 32000, segHayTotal)
                End If
                ' move to the start of the TU
                segHayStarts = segHayTotal.IndexOf(AppState.w10 & "2") + 1
                If segHayStarts > 0 And segHayStarts < 64 Then
                    segHayTotal = AppState.wMid(segHayTotal, segHayStarts + 1, -1)
                    segHayPos += segHayStarts
                End If
                If segHayStarts = 0 Then
                    segHayStarts = segHayTotal.IndexOf(AppState.w10) + 1
                    If segHayStarts > 0 And segHayStarts < 8 Then
                        segHayTotal = AppState.wMid(segHayTotal, segHayStarts + 1, -1)
                        segHayPos += segHayStarts
                    End If
                End If
                ' skip leading white space
                segHayStarts = 1
                While (AppState.w1310 & AppState.w09 & " " & AppState.w160).IndexOf(AppState.wMid(segHayTotal, segHayStarts, 1)) > -1 And segHayStarts < 32
                    If "0123456789xX".IndexOf(AppState.wMid(segHayTotal, segHayStarts, 1)) > -1 Then Exit While
                    segHayStarts += 1
                    segHayPos += 1
                End While
                If segHayStarts > 1 Then
                    segHayTotal = AppState.wMid(segHayTotal, segHayStarts, -1)
                End If

                ' find the end of the TU
                Seg2CopProp = segHayTotal.IndexOf(AppState.w10, 23) + 1
                segHayStarts = segHayTotal.IndexOf(AppState.w13, 23) + 1
                If segHayStarts > 0 And segHayStarts < Seg2CopProp Or segHayStarts = 0 Then Seg2CopProp = segHayStarts

                If Seg2CopProp > 1 Then
                    ' Only text that starts with "2" or "1" is passed on for scoring.
                    If segHayTotal.IndexOf("2") + 1 = 1 Or segHayTotal.IndexOf("1") + 1 = 1 Then
                        wrapWeHaveAHit(AppState.wMid(segHayTotal, 1, Seg2CopProp - 1), segHayPos)

                        foundNeedle += 1

                        If foundNeedle > mxCycles Then
                            Exit Sub
                        End If
                    End If
                End If
            End If
            scanCycles += 1
        Loop While scanCycles <= cycleIdxLimit
    End Sub

    ''' <summary>
    ''' Normalizes a segment for fuzzy scoring. It collapses double spaces, simplifies quotes,
    ''' dashes and apostrophes when myRegexQAD matches, caps the length, removes tags unless
    ''' keepTags is set, and removes numbers through makeSegRawNoNumbers. segHasNumbers is reset on
    ''' every call, so it describes only the last segment passed in.
    ''' </summary>
    Public Sub stripDownSegmentNoTagsNoNumbers(ByRef theSeg As String, Optional keepTags As Boolean = False, Optional theRank As Integer = 0)

        AppState.segHasNumbers = False ' initialisations
        If theSeg Is Nothing Then
            theSeg = ""
            Exit Sub
        End If
        ' homogenize, get rid of double whitespaces
        While theSeg.IndexOf("  ") > -1
            theSeg = AppState.wReplace(theSeg, "  ", " ", 0, 0, 0)
        End While
        ' Avoid NULL string
        If theSeg Is Nothing Then
            theSeg = ""
            Exit Sub
        End If

        If theSeg.Length < 1 Then Exit Sub


        ' A regex failure is only reported, and the segment goes on without the quote
        ' simplification.
        Try
            If AppState.myRegexQAD.Match(theSeg).Success Then
                MachineTranslation.SimpleQuotesDashesApostrophes(theSeg)
            End If
        Catch ex As Exception
            MachineTranslation.debugReport("stripDownSegmentNoTagsNoNumbers() Regex error", "")

        End Try
        ' Segments longer than 1024 characters keep only their first 512, which limits the cost of
        ' the chunk loops in WeHaveAHit.
        If theSeg.Length > 1024 Then theSeg = AppState.wMid(theSeg, 1, 512)
        If theSeg.IndexOf(AppState.lessThan) > -1 And Not keepTags Then
            theSeg = AppState.removePlusToolsTags(theSeg)
        End If

        If theSeg.IndexOf("&t") > -1 Then
            ' The "&t#;" and "&t9;" codes become spaces even when keepTags is set; other WFC tags
            ' are removed only without keepTags.
            If theSeg.IndexOf("&t#;") > -1 Then theSeg = AppState.wReplace(theSeg, "&t#;", " ", 0, 0, 0)
            If theSeg.IndexOf("&t9;") > -1 Then theSeg = AppState.wReplace(theSeg, "&t9;", " ", 0, 0, 0)
            If Not keepTags Then theSeg = AppState.removeWFCTags(theSeg)
        End If

        If theSeg.IndexOf("&f") > -1 Then                  ' footnote begin and end
            AppState.DeleteTagsFromString(theSeg, "f=")
        End If

        If theSeg.IndexOf("&p") > -1 Then                  ' paired tags
            AppState.DeleteTagsFromString(theSeg, "p=")
        End If
        ' If the first char of the segment is a digit we will always remove all the digits.
        If AppState.listOfNumbers.IndexOf(AppState.wMid(theSeg, 1, 1)) > -1 Then
            AppState.segHasNumbers = True
            theSeg = makeSegRawNoNumbers(theSeg, keepTags, theRank)
        Else
            If theSeg Like "*[0123456789]*" Then
                AppState.segHasNumbers = True
                theSeg = makeSegRawNoNumbers(theSeg, keepTags, theRank)
            End If

        End If

    End Sub


End Module
