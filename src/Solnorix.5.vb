Option Strict Off
Option Explicit On
Imports Microsoft
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Net.Http
Imports System.Threading

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    'find mouse position relative to a control

    Public Sub processAutoComplete()
        'select the AutoComplete view, and fill it, if possible

        Dim zi, zj, ljj, closerPos, myWordCount As Integer
        Dim isJoint As Boolean
        Dim tempString As String

        Dim myIndex As Integer = 0

        tempString = ""
        getTextLeftOfCaret()
        If textLeftOfCaret.Length < 1 Then
            Exit Sub
        End If

        ACcache = w09   'reset cache to ad hoc terms

        'get the word to look for

        trimWhiteSpaces(autoCompleteRootWord, "(<[{’'-–", -1)
        If autoCompleteRootWord <> "ù" Then
            If autoCompleteRootWord.Length > 1 Then
                'a symbol in the 2nd position is OK, ex: "(Solnorix"
                If moreThan.IndexOf(wMid(autoCompleteRootWord, 2, 1)) > -1 Then
                    Exit Sub
                Else
                    If "<*/$".IndexOf(wMid(autoCompleteRootWord, 2, 1)) > -1 Then
                        autoCompleteRootWord = wMid(autoCompleteRootWord, 2, 1)
                    End If
                End If
            End If

            Dim wordStart As Integer = textLeftOfCaret.Length
            If wordStart > 0 Then
                'get the root word being typed
                If wordStart > 1 Then
                    ' Only the last two characters left of the caret are inspected, e.g. "the Va"
                    ' gives "Va"; after trimming the word borders, this becomes the root word.
                    tempString = wMid(textLeftOfCaret, wordStart - 1, 3).Trim
                Else
                    tempString = wMid(textLeftOfCaret, wordStart, 2)
                End If

                'any of these in the first position will release the popup
                trimWhiteSpaces(tempString, LeftWordBorder, -1)
                'and remove any of these in the last position
                'spaces are removed so that AC can be released with a space
                trimWhiteSpaces(tempString, RightWordBorder & "’'-–", 1)
            Else
                If DataGridView2.Visible Then Exit Sub
                acListType = 1
                showTUsinPopup(False)
                Exit Sub
            End If


            'release the popup if it's no longer relevant
            wordStart = tempString.Length
            myIndex = 0

            ' A root longer than two characters, or one emptied by trimming, means the word is
            ' finished. The popup is then closed unless it lists TUs or dictation mode finds
            ' dicCommands(0, 1) in the text.
            If wordStart < 1 Or wordStart > 2 Then
                If dictationMode Then   'prevent deactivation by the dictation suggestions
                    If textLeftOfCaret.IndexOf(dicCommands(0, 1), 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                        myIndex = 1
                    End If
                End If
                If Not (acListType = 1) And DataGridView2.Visible And myIndex = 0 Then
                    makeGridView2Visible(False)
                End If
                Exit Sub
            End If

            If wordStart > 1 Then
                If "<*/$".IndexOf(tempString.Chars(1)) > -1 Then
                    autoCompleteRootWord = tempString.Chars(1)
                End If
            End If

            If "<*/$".IndexOf(tempString.Chars(wordStart - 1)) > -1 Then
                autoCompleteRootWord = tempString.Chars(wordStart - 1)
            Else
                autoCompleteRootWord = tempString
            End If

            Timer1.Stop()
            timerIsStarted = False

            ' Exits before the done: label are only safe here because isGridBusy and vbBusy are
            ' not yet set; only blockEvents needs resetting.
            wordStart = autoCompleteRootWord.Length
            If wordStart < 1 Then
                blockEvents = False
                Exit Sub
            End If

            isGridBusy = True
            blockEvents = True

            'loads tags into AC drop list
            vbBusy = True
            ' A root ending in "<", "*" or "/" lists tags; "$" is not in this list and falls
            ' through to the glossary lookup.
            If "<*/".IndexOf(autoCompleteRootWord.Chars(wordStart - 1)) > -1 Then
                DataGridView2.Rows.Clear()
                myIndex = 0
                dgv2ColIdx = 1
                dgv2ItemCount = 0
                ' tagList is read from index 1 and stops at the first empty entry; only tags not
                ' yet present in the target are offered.
                For zi = 1 To 256
                    If tagList(zi, 0).Length < 1 Then Exit For
                    If targetAsSeenInBrowser.IndexOf(tagList(zi, 1)) + 1 = 0 Then
                        addToAC(lessThan & zi & moreThan)
                        myIndex = myIndex + 1
                    End If
                Next


                If myIndex > 0 Then
                    acListType = 2
                    getCursorCoordinates()
                    showPopup(0)
                    selectBestPlaceable()
                Else
                    makeGridView2Visible(False)
                    statusPrefix = "All source tags are in the target segment!"
                    updateStatusBar()
                    flashMessage(statusPrefix)
                End If
                ' A tag list skips the source-word lookup and the final popup step, since
                ' showPopup was already called above.
                GoTo done
            End If

            If DataGridView2.Visible Then
                If dictationMode = False Then
                    makeGridView2Visible(False)
                End If
            End If

            myIndex = 0
            acListType = 2
            dgv2ColIdx = 1
            dgv2ItemCount = 0
            ' isGlossaryPlaceable is called with increasing indexes until it fails. The grid is
            ' cleared only before the first hit, so a root with no glossary match leaves the
            ' previous rows in place.
            Do
                tempString = autoCompleteRootWord.ToLower
                If Not isGlossaryPlaceable(tempString, myIndex) Then Exit Do
                If myWordCount = 0 Then
                    DataGridView2.Rows.Clear()
                End If
                addToAC(tempString)
                myWordCount = myWordCount + 1
                myIndex = myIndex + 1
            Loop

        End If

        'retrieve terms from paired source doc, if conditions are met
        If (autoCompleteRootWord = "ù" Or
            (isPlaceable(autoCompleteRootWord, 0) And sourceAsSeenInBrowser.IndexOf(autoCompleteRootWord) > -1)) Then

            If autoCompleteRootWord = "ù" Then DataGridView2.Rows.Clear()

            ljj = 0
            ' Nine slots: the outer loop stops once more than six are used, and the inner loop
            ' never writes past the last slot.
            ReDim zh(8)
            For zi = 0 To srcWords.Length - 1
                If autoCompleteRootWord.Length < 1 Then Exit For
                If zi > srcRawWords.Length - 1 Then Exit For
                isJoint = False
                If srcWords(zi).IndexOf(autoCompleteRootWord) = 0 Then isJoint = True
                If autoCompleteRootWord = "ù" And (isPlaceable(srcWords(zi), 0)) Then isJoint = True
                If isJoint Then

                    'first item
                    tempString = srcRawWords(zi)
                    myIndex = tempString.Length + 10
                    If myIndex > 99 Then myIndex = 99

                    isJoint = True
                    ' With the "ù" root, words that start with a digit and end with a digit or a
                    ' non-letter are not offered.
                    If autoCompleteRootWord = "ù" AndAlso
                        ("0123456789".IndexOf(srcRawWords(zi).Chars(0)) > -1 And
                            (listOfNonLetters & "0123456789").IndexOf(srcRawWords(zi).Chars(srcRawWords(zi).Length - 1)) > -1) Then
                        isJoint = False
                    End If

                    ' ACcache starts with the ad hoc terms and each accepted phrase is appended as
                    ' " " & phrase & w09, so a case-insensitive search for " " & phrase drops
                    ' anything already listed.
                    If isJoint And ACcache.IndexOf(" " & tempString, 0, StringComparison.OrdinalIgnoreCase) = -1 Then
                        ACcache = ACcache & " " & tempString & w09
                        trimWhiteSpaces(tempString, ",;:.!", 1)
                        ' The score prefix is 110 minus (length + 10, capped at 99), so longer
                        ' phrases get smaller prefixes and sort first. For example, "Solnorix" (8
                        ' chars) is stored as "92Solnorix". The first two characters are removed
                        ' again when the rows are added.
                        zh(ljj) = (110 - myIndex) & tempString 'keep best matches on top
                        ljj = ljj + 1

                        ' Extend the match with up to six following source words. After an opening
                        ' bracket, words are joined until one ending in a closer is taken;
                        ' otherwise only words whose first character is unchanged by ToUpper and
                        ' is not one of the listed symbols are joined, and the first other word
                        ' stops the phrase.
                        For zj = zi + 1 To zi + 6
                            If zj > (srcRawWords.Length - 1) Then Exit For
                            If ljj > zh.Length - 1 Then Exit For
                            closerPos = 0
                            isJoint = False
                            If (srcRawWords(zj).Length > 0) Then
                                If "({[<".IndexOf(autoCompleteRootWord.Chars(0)) > -1 Then
                                    closerPos = srcRawWords(zj).Length
                                    isJoint = True
                                    ' closerPos stays non-zero only when the word ends in a
                                    ' closing bracket, which ends the phrase once it is added.
                                    If ")}]>".IndexOf(wMid(srcRawWords(zj), closerPos, 1)) = -1 Then closerPos = 0
                                Else
                                    If srcRawWords(zj).Substring(0, 1).ToUpper = srcRawWords(zj).Substring(0, 1) _
                                        AndAlso ("<>/\;:!?".IndexOf(srcRawWords(zj).Substring(0, 1)) = -1) Then

                                        isJoint = True
                                    End If
                                End If
                            End If

                            If isJoint = False Then Exit For

                            tempString = tempString & " " & srcRawWords(zj)
                            myIndex = tempString.Length + 10
                            If myIndex > 99 Then myIndex = 99
                            If ACcache.IndexOf(" " & tempString, 0, StringComparison.OrdinalIgnoreCase) = -1 Then

                                ACcache = ACcache & " " & tempString & w09
                                trimWhiteSpaces(tempString, ",;:.!", 1)
                                zh(ljj) = (110 - myIndex) & tempString 'keep best matches on top
                                ljj = ljj + 1

                            End If

                            If closerPos > 0 Then
                                Exit For
                            End If
                        Next

                        If ljj > 6 Then Exit For
                    End If
                End If
            Next

            If ljj > 0 Then
                'now fill ACT datagrid
                Array.Sort(zh, 0, ljj)
                DataGridView2.Rows.Clear()

                For zi = 0 To zh.Length - 1
                    If zh(zi) IsNot Nothing Then
                        If zh(zi).Length > 0 Then
                            zg = (w09 & wMid(zh(zi), 3) & w09 & wMid(zh(zi), 3)).Split(cTab)
                            If zg.Length > 2 Then ReDim Preserve zg(2)
                            ' The unnumbered term is kept in the tag of cell 0 because dictation
                            ' mode puts a number in front of the visible text in cell 1.
                            If dictationMode Then zg(1) = (myWordCount + 1) & w160 & zg(1) 'number it for dictation mode
                            DataGridView2.Rows.Add(zg)
                            DataGridView2.Rows(DataGridView2.Rows.Count - 1).Cells(0).Tag = wMid(zh(zi), 3)
                            myWordCount = myWordCount + 1
                        End If
                    End If
                Next
            End If

        End If

        If myWordCount > 0 Then
            acListType = 2
            getCursorCoordinates()
            showPopup(0)
            ' Reached only after at least one row was added, so row 0 exists.
            DataGridView2.Rows(0).Cells(1).Selected = True
        ElseIf dictationMode = False Then
            If DataGridView2.Visible Then
                makeGridView2Visible(False)
            End If
        End If

' Every path after the busy flags were set ends here, so the flags are cleared and focus is given
' back.
done:
        isGridBusy = False
        blockEvents = False
        vbBusy = False
        isPcom = False
        setActiveControl(False)
    End Sub

    ''' <summary>
    ''' Estimates the grid's height as the row count plus one, times the height of row 0. For
    ''' example, 5 rows of 22 px reach 132 px below the grid top. Returns True when that end lies
    ''' below the preview companion's top, measured from the form's top.
    ''' </summary>
    Function isPreviewBlockingAC() As Boolean
        'if preview tool is visible and under the AC grid, return TRUE

        Dim idx As Integer
        Dim relativePosition As Integer
        Dim rowCount As Integer

        If DataGridView2.Rows.Count < 1 Or previewCompanion.Visible = False Then
            isPreviewBlockingAC = False
            Exit Function
        End If

        'see if any part of AC is higher than preview companion
        relativePosition = previewCompanion.Top - Me.Top
        If relativePosition < DataGridView2.Top Then
            isPreviewBlockingAC = False
            Exit Function
        End If

        'see if the end of the AC is below the top of the preview companion
        idx = DataGridView2.Rows(0).Height
        rowCount = DataGridView2.Rows.Count + 1
        If DataGridView2.Top + (rowCount * idx) > relativePosition Then
            isPreviewBlockingAC = True
            Exit Function
        End If

        isPreviewBlockingAC = False
    End Function

    Public Sub dropShadow()

        'this label is a full-size shadow for any popup-type multi-line AC.
        '2800 is the maximum size it can take, due to Winforms limit of 'SafeTopLevelWindowHeight". Actually it is 2730.
        'Below that size, any resizing of the label will result with the growth of a solid gray block.
        'but even if the previous issue is corrected in the future releases, we still need to set a limit to the grid size.
        'Ad hoc sorting and glossary entries can take up to 200 rows.

        With gridLabelTestSize
            .AutoSize = False 'set this to false because damn vb7 insists on resizing back automatically after setting dimensions
            .Text = ""
            .MaximumSize = New System.Drawing.Size(2800, 2800)
            ' The shadow has the grid's size and is shifted 8 px right and down, so only an 8 px
            ' strip shows at the right and bottom.
            .Left = DataGridView2.Left + 8
            .Top = DataGridView2.Top + 8
            .Height = DataGridView2.Height
            .Width = DataGridView2.Width
            .BorderStyle = BorderStyle.None
            If currentTheme = 1 Then
                .BackColor = Color.FromArgb(90, 90, 90)
            Else
                .BackColor = Color.Silver
            End If

            .Visible = True
            .BringToFront()
        End With

        ' The grid is raised again after the shadow so the shadow stays behind it.
        DataGridView2.BringToFront()

    End Sub

    ''' <summary>
    ''' The AC grid is only ever shown while the browser target is visible; otherwise it is hidden
    ''' whatever makeVisible says.
    ''' </summary>
    Public Sub makeGridView2Visible(ByVal makeVisible As Boolean, Optional ByVal noStep As Boolean = False)
        'when making DGV Visible, only reposition it if it is needed
        Dim test As Integer

        test = DataGridView2.Rows.Count * 3 - 1
        If test < 1 Then test = 1

        If acListType = 1 Then test = test * 2

        If WebBrowserTarget.Visible Then

            If makeVisible Then
                DGV2isFront = False
                ' More than nine items ask the page for the wide AC layout.
                If dgv2ItemCount > 9 Then
                    myInvokeScript("turnOnACwide", False, "")
                Else
                    myInvokeScript("turnOnAC", False, "")
                End If
                DataGridView2.Visible = True
                dropShadow()
                DataGridView2.BringToFront()
            Else
                myInvokeScript("turnOffAC", False, "")
                acListType = 0
                If ToolStripStatusLabel1.Text.IndexOf("Date:") > -1 Then updateStatusBar()
                gridLabelTestSize.Visible = False
                ' dropShadow sets the border to None when showing, so it is put back here on hide.
                gridLabelTestSize.BorderStyle = BorderStyle.FixedSingle
                DataGridView2.Visible = False
            End If
            WebBrowserTarget.Select()
        Else
            DataGridView2.Visible = False
        End If

        If isACred And makeVisible = False Then 'restore AC text color, as needed
            DataGridView2.DefaultCellStyle.ForeColor = Color.DarkBlue
            DataGridView2.RowsDefaultCellStyle.ForeColor = Color.DarkBlue
            isACred = False
        End If
    End Sub

    Public Sub getCursorCoordinates()
        Dim localX As Integer, i As Integer, fontAdjuster As Integer
        ' The page script is expected to return "x y" relative to the browser; both values are
        ' offset by the browser's position on the form.
        Dim tempString As String = myInvokeScript("getCaretXY", True, "")

        If tempString Is Nothing Then tempString = ""
        webCursor.X = 0
        webCursor.Y = 0
        If tempString.Length > 2 And wIntVal(tempString) > 0 Then
            zh = tempString.Trim.Split(" "c)
            If zh.Length > 1 Then
                webCursor.X = wIntVal(zh(0)) + WebBrowserTarget.Left
                webCursor.Y = wIntVal(zh(1)) + WebBrowserTarget.Top + 4 'fake a drop of 4 units for cursor position's sake
            End If
        Else
            'if measurement fails, add textwidth estimate
            localX = textLeftOfCaret.Length * textCharWidth
            i = localX
            ' The estimate wraps by 80% of the browser width, at most eight times. For example,
            ' width 500 and 100 chars of width 7 give 700, which becomes 300.
            Do Until localX <= (WebBrowserTarget.Width * 0.8) Or fontAdjuster >= 8
                i = i - CInt(WebBrowserTarget.Width * 0.8)
                If i < 1 Then
                    localX = 1
                    Exit Do
                Else
                    localX = i
                    If i < (WebBrowserTarget.Width - 8) Then Exit Do
                End If
                fontAdjuster = fontAdjuster + 1
            Loop

            webCursor.X = WebBrowserTarget.Left + localX
            ' Without a measured caret, Y is placed 20 px above the browser's bottom edge.
            webCursor.Y = WebBrowserTarget.Top + WebBrowserTarget.Height - 20
        End If
    End Sub

    ''' <summary>
    ''' Scans columns 1 to 12, row by row, and selects the first cell whose text is not yet in the
    ''' target. A column is abandoned at its first empty cell.
    ''' </summary>
    Public Sub selectBestPlaceable()

        'when AC list drops in target popup, select the first possible tag.
        'This will spare the user an extra "Tab" click.
        With DataGridView2
            Dim idx, ljj, isPlaced As Integer
            Dim newBestOption As Boolean
            Dim myItem As String

            For ljj = 1 To 12
                For idx = 0 To .Rows.Count - 1
                    isPlaced = 1
                    If .Rows(idx).Cells(ljj).Value Is Nothing Then Exit For
                    myItem = .Rows(idx).Cells(ljj).Value.ToString
                    If myItem Is Nothing Then
                        myItem = "ùù"
                    End If
                    isPlaced = targetAsSeenInBrowser.IndexOf(myItem) + 1
                    If isPlaced = 0 Then
                        newBestOption = True
                        Exit For
                    End If
                Next idx

                If newBestOption Then Exit For
                If ljj > (.ColumnCount) Then
                    ljj = .ColumnCount - 1
                    Exit For
                End If
            Next

            'if all cells contain tags, just go with the first cell
            If idx > (.Rows.Count - 1) Then idx = 0

            If idx < (.Rows.Count) Then
                If .Rows(idx).Cells(ljj).Visible Then .Rows(idx).Cells(ljj).Selected = True
                dgv2RowIdx = idx
            End If

            'show mouse related to this control, in case of pervasive scroll
            originalMouseOffset.Y = idx
            originalMouseOffset.X = ljj
        End With
    End Sub

    Public Sub createSearchWords()
        'also used to search glossary terms in segments

        Dim idx As Integer
        Dim test1, test2 As String

        test1 = ""
        test2 = ""

        test2 = findConc(fileChannel)
        If test2.IndexOf("&") > -1 Then
            test2 = test2.Replace("&", "H")
        End If

        If test2.IndexOf(" ") > -1 Then

            ' Runs of up to four spaces end up as one.
            If test2.IndexOf("  ") > -1 Then
                If test2.IndexOf("   ") > -1 Then test2 = test2.Replace("   ", " ")
                test2 = test2.Replace("  ", " ")
            End If

            ' The phrase is joined with w06 so it survives the split as one entry, and
            ' searchWords(0) gets its spaces back. For example, "red car" gives "red car", "red",
            ' "car".
            test1 = test2.Replace(" ", w06)
            'treating a dash like a space
            If test2.IndexOf("-") > -1 Then
                test1 = test1.Replace("-", " ")
            End If

            searchWords = (test1 & " " & test2).Split(" "c)
            searchWords(0) = searchWords(0).Replace(w06, " ")
        Else
            If test2.Length > 0 Then
                searchWords = test2.Split(" "c)
            Else
                searchWords = Nothing
            End If
        End If

        If searchWords Is Nothing Then searchWords = test2.Split(" "c)
        If searchWords.Length < 1 Then
            ReDim Preserve searchWords(1)
        End If

        ' Callers can rely on no entry being Nothing.
        For idx = 0 To searchWords.Length - 1
            If searchWords(idx) = Nothing Then
                searchWords(idx) = ""
            End If
        Next

    End Sub

    Public Sub selectCell(Optional ByVal overrideExceptions As Boolean = False)
        'normally will not select anything if the system is busy.

        If overrideExceptions = False Then
            If isGridBusy Or dgvCellEditing <> 0 Then Exit Sub
        End If

        Dim backupBlockEvents As Boolean

        ' Events are blocked while the selection changes so selection handlers do not react; the
        ' caller's state is restored on every path.
        backupBlockEvents = blockevents
        blockEvents = True

        If dgvVerifySelectedLineColumn(False) Then
            Try
                If fnPtr(fileChannel, 0) < dgvRowCount And
                    fnPtr(fileChannel, 1) < ResultsGrid.ColumnCount Then
                    'this will never select a hidden cell
                    If ResultsGrid.Columns(fnPtr(fileChannel, 1)).Visible Then
                        ' The cell becomes the grid's current cell, which the key and mouse handlers read back.
                        ResultsGrid.CurrentCell = ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1))
                    End If
                End If

                blockEvents = False
            Catch ex As Exception
                blockEvents = backupBlockEvents
                Exit Sub
            End Try

            blockEvents = backupBlockEvents
            ' The status bar and scrollbar are refreshed only when no grid key is down and the
            ' caller had not blocked events.
            If isGridKeyDown = False And blockEvents = False Then
                updateStatusBar()
                setScroll()

                If fnPtr(fileChannel, 3) = 5 And WebBrowserTarget.Visible = False Then
                    'we are in Preview
                    WebBrowserTarget.Top += 1
                    setToolStrip()
                End If
            End If
        End If
        blockEvents = backupBlockEvents
    End Sub

    Public Sub notPossibleYet()

        Dim infoString As String = ""

        infoString = "This is not possible in restricted mode!"
        showHelp(0, "Not possible", infoString, 0, "")
        ToolStripStatusLabel1.Text = wReplace(infoString, w1310, " ", 0, 0, 0)

    End Sub

    ''' <summary>
    ''' Slot 9 holds the current file's variables while fileChannel points at the file being
    ''' appended. The channel and path are restored at the end, whether or not the append ran.
    ''' </summary>
    Public Sub appendTM(ByVal frmClipBoard As Boolean)
        Dim idx, errLine As Integer
        Dim mypath, tab3 As String
        Dim msg As String = ""
        Dim prevChan As Integer
        Dim tempFL, tempFN As Integer

        Dim thism As String = "Append a file"

        HideModeless()
        If fnPtr(fileChannel, 3) = 5 Or fnPtr(fileChannel, 3) = 6 Or fnPtr(fileChannel, 3) = 7 Then
            notPossibleYet()
            Exit Sub
        End If

        '...get the path
        prevChan = fileChannel
        tab3 = fileName(fileChannel, 0)
        If Not frmClipBoard Then
            mypath = browseOpenFile("WFC TM files|*.txt|TMX files|*.tmx|TBX files|*.tbx", "txt", "")
            If mypath.Length < 2 Then
                Exit Sub
            End If
        Else
            mypath = applicationDir & "Clipboard.tmp"
            thism = "Copying data from clipboard"
        End If

        '...check that the path is not that of an already opened file
        For idx = 0 To nbrTabs
            If String.Equals(fileName(idx, 0), mypath, StringComparison.InvariantCultureIgnoreCase) Then
                If idx = fileChannel Then
                    WfMessageBox("Sorry, a file cannot be appended to itself.", 0, "Appending a file")
                    Exit Sub
                End If
            End If
        Next

        closeBinaryFile() 'flush the buffer

        '...remember orig prefs
        tempFN = fnPtr(fileChannel, 6)
        tempFL = fnPtr(fileChannel, 5)

        '...empty cache buffers
        For idx = 0 To 5
            dataBlockCache(idx) = ""
        Next idx

        '...create new TM variables
        pushFileVariables(9, False)
        flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
        flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
        flObject(9).b2SrcLng = flObject(fileChannel).b2SrcLng
        flObject(9).b2TrgLng = flObject(fileChannel).b2TrgLng
        fileName(fileChannel, 0) = makeFileName(mypath)
        flObject(fileChannel).bStatus = 0

        openBinaryFile(False) 'remember that "seek" begins at 1, not 0

        dataBlock = ""
        guessFileType()
        grabFileDetails()

        If fnPtr(fileChannel, 6) <> tempFN Then
            WfMessageBox("TM content can only be added to a TM,~~and glossary content to a glossary!", 0, thism)
            ' errLine = -1 marks a refusal; each later step runs only while it is still 0.
            errLine = -1
        End If

        If fnPtr(fileChannel, 5) <> tempFL Then
            msg = "A conversion between TXT And XML will be made. Conversions keep:~"
            msg = msg & "~  • Source and target text (segments or terminology)."
            msg = msg & "~  • Date, User ID, language codes, if applicable."
            msg = msg & "~~But they lose:~"
            msg = msg & "~  • Tags, as well as metatags (aka ""attributes"")."
            If fnPtr(fileChannel, 5) <> tempFL Then
                msg = msg & "~~The receiving party will only receive TUs with matching language codes."
            Else
                If tab3.IndexOf("://") > -1 Then
                    msg = msg & "~~Note that WFS ignores received units where the first two letters of the language codes (case-insensitive) do not match."
                End If
            End If
            msg = msg & "~~"
        End If

        'verify characteristics of file 2
        If (flObject(fileChannel).bFileLenChars < 30 Or errLine < 0) AndAlso errLine >= 0 Then
            WfMessageBox("File too small.", 0, thism)
            errLine = -1
        End If

        'see if source language code matches target TM
        If (errLine = 0 And fnPtr(fileChannel, 6) = 0) Then
            If areStringsEqual(flObject(9).bSourceLang, flObject(fileChannel).bSourceLang, 1) <> 0 _
            Or areStringsEqual(flObject(9).bTargetLang, flObject(fileChannel).bTargetLang, 1) <> 0 Then
                msg = msg & "Warning: languages may not match!~~Current TM:   <big><b>" & flObject(9).bSourceLang & " &gt; " & flObject(9).bTargetLang & "</b></big>" _
                & "        Selected TM:   <big><b>" & flObject(fileChannel).bSourceLang & " > " & flObject(fileChannel).bTargetLang & "</b></big>~"
                msg = msg & "If you click ""Ok"", only TUs with compatible language codes will be added, if they are found.~~"
            End If
        End If

        'we finally get the confirmation
        If errLine = 0 Then
            If frmClipBoard Then
                msg = msg & "Please confirm that the clipboard will be added to the end of this file."
            Else
                msg = msg & "Please confirm that   [" & fileName(fileChannel, 3) & fileName(fileChannel, 4) & "]~~will be added to the end of the current file."
            End If

            If WfMessageBox(msg, 1, thism) <> 1 Then errLine = -1
        End If

        'launch command
        If errLine = 0 Then
            'transfer source and target codes, if needed
            If flObject(9).bSourceLang.Length > 0 And flObject(fileChannel).bSourceLang.Length < 1 Then flObject(fileChannel).bSourceLang = flObject(9).bSourceLang
            If flObject(fileChannel).bSourceLang.Length > 0 And flObject(9).bSourceLang.Length < 1 Then flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
            If flObject(9).bTargetLang.Length > 0 And flObject(fileChannel).bTargetLang.Length < 1 Then flObject(fileChannel).bTargetLang = flObject(9).bTargetLang
            If flObject(fileChannel).bTargetLang.Length > 0 And flObject(9).bTargetLang.Length < 1 Then flObject(9).bTargetLang = flObject(fileChannel).bTargetLang

            ' makeShortLang and fileName act on the current channel, so fileChannel points at slot
            ' 9 briefly, and slot 9 gets the original path back.
            idx = fileChannel
            fileChannel = 9
            makeShortLang()
            fileName(fileChannel, 0) = makeFileName(tab3)
            fileChannel = idx

            theJob = 11
            processEntireFile(thism)
            theJob = 0
        End If

        ' Runs even after a refusal or cancel, so the current tab reopens its own file.
        fileChannel = prevChan
        fileName(fileChannel, 0) = makeFileName(tab3)
        closeBinaryFile()
        flObject(fileChannel).bStatus = 0
        countReorganizeTabs()
        OpenAnyFile()

    End Sub

    Public Sub setScrollersVisible(ByVal makeVisible As Boolean)
        myScrollDown.Visible = makeVisible
        myScrollUp.Visible = makeVisible
        myScrollCursor.Visible = makeVisible
    End Sub

    Public Sub setScroll()
        Dim scrollCursorPos As Integer
        Dim tempLong As Long
        Dim tempFloat As Single

        If translationInProgress Or isGridKeyDown Then Exit Sub

        If dgvRowCount < 1 Or gridHeight < 10 Then
            'NO scroll bar
            setScrollersVisible(False)
            Exit Sub
        End If

        'Set the scroll bar's visibility (but only when necessary to minimize flicker)
        If myScrollCursor.Visible = False Then
            ' With the browser target in front, a hidden bar stays hidden and is not positioned.
            If WebBrowserTarget.Visible = True Then GoTo justExit
            setScrollersVisible(True)
        End If

        If fnPtr(fileChannel, 6) <> 0 Then
            tempFloat = CInt(flObject(fileChannel).bFileLenChars / 40)
        Else
            tempFloat = CInt(flObject(fileChannel).bFileLenChars / 500)
        End If

        '...check for ridiculous values
        If tempFloat < 1 Then
            tempFloat = 1
        End If

        tempFloat = CInt((dgvRowCount / tempFloat) * 100)

        'reduce the granularity of the scrollbar, to avoid flicker
        tempFloat = tempFloat / 5
        If tempFloat < 1 Then
            tempFloat = 1
        End If

        '...set the height of the controlling region
        myScrollHeight = ResultsGrid.Height - myScrollDown.Height - myScrollUp.Height

        '...the positioning goes always by how far it was scrolled, regardless of where
        'the cursor happened to be

        If FilterIsApplied(fileChannel) = 0 Then
            ' Unfiltered, the position is the row's offset minus the header size, as a share of
            ' file length. For example, offset 5000 in 10000 chars gives 50%, which puts the
            ' cursor halfway along the track minus its own height.
            tempLong = linePtr(fnPtr(fileChannel, 0), 0) - gridHeaderSize
        Else
            tempLong = linePtr(fnPtr(fileChannel, 0), 1)
        End If
        If tempLong < 0 Then
            tempLong = 0
        End If

        If FilterIsApplied(fileChannel) = 1 Then
            If flObject(fileChannel).bFileLenChars > 0 Then
                ' myScrollPercent keeps its previous value when the file length is 0.
                myScrollPercent = tempLong / flObject(fileChannel).bFileLenChars * 100
            End If

            scrollCursorPos = myScrollHeight * myScrollPercent / 100
            ' In the filtered view, the cursor's top tracks the percentage up to 50%; beyond that
            ' it is pulled up by its own height so it stays within the track.
            If myScrollPercent > 50 Then
                scrollCursorPos = scrollCursorPos - myScrollCursor.Height
            End If

            'make sure that the cursor is at the top of the scroller, on the first screen full
            If linePtr(fnPtr(fileChannel, 0), 0) < (gridHeaderSize + 100) Then scrollCursorPos = 0
        Else
            If flObject(fileChannel).bFileLenChars > 0 Then
                tempFloat = CInt(tempLong / flObject(fileChannel).bFileLenChars * 100)
            Else
                tempFloat = 1
            End If

            ' Values above 98% snap to the end so the last rows reach the bottom.
            If tempFloat > 98 Then tempFloat = 100
            scrollCursorPos = (myScrollHeight - myScrollCursor.Height) * tempFloat / 100
        End If

        ' Clamped to at least 2, and at most 2 past the track end minus the cursor height.
        If scrollCursorPos < 2 Then scrollCursorPos = 2
        If scrollCursorPos >= myScrollHeight - myScrollCursor.Height Then scrollCursorPos = myScrollHeight - myScrollCursor.Height + 2

        ' The cursor moves only when the new position falls outside its current span, which limits
        ' flicker.
        If (myScrollTop + scrollCursorPos) < myScrollCursor.Top Or (myScrollTop + scrollCursorPos) > (myScrollCursor.Top + myScrollCursor.Height) Then
            myScrollCursor.Top = (myScrollTop + scrollCursorPos)
        End If

        myScrollDown.Top = myScrollTop + myScrollHeight

justExit:
    End Sub

    Public Function fileAlreadyUsed(ByVal thisFile As String, ByVal showMessage As Boolean, ByVal exceptThisOne As Integer) As Boolean

        'returns true if the file is already used in another tab, except in a specified case.
        'in a specified case, it will always return FALSE. Useful for ignoring Manual search
        'and waiting for a separate confirmation.

        Dim idx As Integer

        ' Only tabs 0 to 7 are checked, paths containing "://" are skipped, and case is ignored.
        ' The tab exceptThisOne is skipped, but a match in any other tab still returns True.
        For idx = 0 To 7
            If fileName(idx, 0).IndexOf("://") = -1 And String.Compare(fileName(idx, 0), thisFile, True) = 0 Then
                If idx <> exceptThisOne Then
                    If showMessage Then
                        WfMessageBox(fileName(idx, 0) & "~~is already used or opened!", 16, "+Tools")
                    End If
                    fileAlreadyUsed = True
                    Exit Function
                End If
            End If
        Next

        fileAlreadyUsed = False
    End Function

    Public Sub wfsSearchReplace()
        modelessFormRunning = 1026
        showBusForm("Search-replace in a remote WFS file")
    End Sub

End Class
