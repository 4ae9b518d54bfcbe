' Supplies the editor form's autocomplete popup, plus search-word building, grid cell selection,
' appending a TM or glossary file, the custom scroll bar and a duplicate-file check.
' processAutoComplete reads the text left of the caret and picks a root word. It fills
' DataGridView2 with source tags missing from the target, or with glossary terms and source words
' and phrases that begin with the root. It then positions the popup through getCursorCoordinates
' and catTool.showPopup, or hides it through makeGridView2Visible. While the grid is rebuilt,
' isGridBusy, blockEvents and vbBusy stay raised, and they are cleared at one shared exit label.
' appendTM points the current file channel at the chosen file to check its type and languages,
' keeps the current file's settings in slot 9, and then restores the channel and reopens the file.
Imports System.IO
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region "    Fields    "

#End Region

#Region "    Autocomplete    "

    ''' <summary>
    ''' The special root word "ù" skips the caret-fragment analysis and goes straight to listing
    ''' placeable source words. Otherwise the fragment decides between tag completion and glossary
    ''' or source-word completion. n counts the rows added across both lists.
    ''' </summary>
    Sub processAutoComplete()
        Dim tempStr As String
        Dim L As Integer
        Dim i As Integer = 0
        Dim j As Integer
        Dim k As Integer
        Dim n As Integer
        Dim bracketLen As Integer
        Dim bOK As Boolean
        Dim xInsertedWords As String = ""

        getTextLeftOfCaret()
        If textLeftOfCaret.Length < 1 Then Exit Sub
        ' ACcache is reset on each run; each candidate is then appended as " text" followed by
        ' w09, and a case-insensitive lookup in it keeps duplicate candidates out of the list.
        ACcache = w09

        MachineTranslation.trimWhiteSpaces(autoCompleteRootWord, "(<[{’'-–", -1)

        If autoCompleteRootWord <> "ù" Then
            If autoCompleteRootWord.Length > 1 Then
                If (moreThan.IndexOf(wMid(autoCompleteRootWord, 2, 1)) > -1) Then Exit Sub
                If ("<*/$".IndexOf(wMid(autoCompleteRootWord, 2, 1)) > -1) Then autoCompleteRootWord = wMid(autoCompleteRootWord, 2, 1)
            End If

            ' The fragment is at most the last two characters before the caret (wMid is 1-based
            ' here): for "see do" it is "do", and for a one-character text it is that character,
            ' before word-border trimming.
            L = textLeftOfCaret.Length
            If L > 0 Then
                If L > 1 Then
                    xInsertedWords = wMid(textLeftOfCaret, L - 1, 3).Trim
                Else
                    xInsertedWords = wMid(textLeftOfCaret, L, 2)
                End If
                MachineTranslation.trimWhiteSpaces(xInsertedWords, LeftWordBorder, -1)
                MachineTranslation.trimWhiteSpaces(xInsertedWords, RightWordBorder & "’'-–", 1)
            Else
                If DataGridView2.Visible = False Then
                    acListType = 1
                    catTool.showTUsinPopup(False)
                    If DataGridView2.Visible Then Exit Sub
                End If
                Exit Sub
            End If
            L = xInsertedWords.Length

            i = 0
            ' Only a one- or two-character fragment triggers completion. Otherwise the popup is
            ' hidden, unless it is a type 1 list or dictation mode finds the first dictation
            ' command in the text.
            If (L < 1) Or (L > 2) Then
                If (dictationMode) Then
                    If textLeftOfCaret.IndexOf(dicCommands(0, 1), 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                        i = 1
                    End If
                End If
                If (acListType <> 1) And DataGridView2.Visible And (i = 0) Then makeGridView2Visible(False)
                Exit Sub
            End If

            If L > 1 Then
                If ("<*/$".IndexOf(xInsertedWords.Chars(1)) > -1) Then autoCompleteRootWord = xInsertedWords.Chars(1)
            End If

            If ("<*/$".IndexOf(xInsertedWords.Chars(L - 1)) > -1) Then
                autoCompleteRootWord = xInsertedWords.Chars(L - 1)
            Else
                autoCompleteRootWord = xInsertedWords
            End If
            ' The timer is stopped so that it cannot fire while the grid is being rebuilt.
            Timer1.Stop()
            timerIsStarted = False

            L = autoCompleteRootWord.Length
            If L < 1 Then
                blockEvents = False
                Exit Sub
            End If

            ' These flags stay raised until the killac label clears them, on every path that gets
            ' this far.
            isGridBusy = True
            blockEvents = True
            vbBusy = True


            ' A root ending in "<", "*" or "/" asks for tags; "$" is missing from this list, so it
            ' goes on to the glossary path instead.
            If ("<*/".IndexOf(autoCompleteRootWord.Chars(L - 1)) > -1) Then
                'tag autocomplete:
                DataGridView2.Rows.Clear()
                i = 0
                dgv2ColIdx = 1
                dgv2ItemCount = 0
                ' tagList is read from index 1 and stops at the first empty name in column 0. A
                ' tag whose column 1 text is missing from the target is offered as lessThan, its
                ' index and moreThan, so a missing tag 3 shows as lessThan & "3" & moreThan.
                For L = 1 To 256
                    If (tagList(L, 0).Length < 1) Then Exit For
                    If (targetAsSeenInBrowser.IndexOf(tagList(L, 1)) + 1 = 0) Then
                        catTool.addToAC(lessThan & CStr(L) & moreThan)
                        i += 1
                    End If
                Next

                ' selectBestPlaceable highlights the first offered cell whose text is not yet in
                ' the target.
                If i > 0 Then
                    acListType = 2
                    getCursorCoordinates()
                    catTool.showPopup(0)
                    selectBestPlaceable()
                Else
                    makeGridView2Visible(False)
                    statusPrefix = "All source tags are in the target segment!"
                    updateStatusBar()
                    flashMessage(statusPrefix)
                End If

                ' The jump skips both word lists but still goes through the shared flag reset.
                GoTo killac
            End If

            If DataGridView2.Visible Then
                If Not dictationMode Then
                    makeGridView2Visible(False)
                End If
            End If

            'place-able glossary terms.
            i = 0
            acListType = 2
            dgv2ColIdx = 1
            dgv2ItemCount = 0
            ' The i-th placeable glossary match for the lower-cased root is asked for until an
            ' index yields none. The grid is cleared only before the first row, so earlier rows
            ' stay when nothing matches.
            Do
                tempStr = autoCompleteRootWord.ToLower
                bOK = isGlossaryPlaceable(tempStr, i)
                If bOK Then
                    If n = 0 Then DataGridView2.Rows.Clear()
                    catTool.addToAC(tempStr)
                    n += 1
                Else
                    Exit Do
                End If
                i += 1
            Loop
        End If

        ' Source words are listed for "ù", or when the root is placeable and also occurs in the
        ' source text.
        If autoCompleteRootWord = "ù" Or (isPlaceable(autoCompleteRootWord, 0) And (sourceAsSeenInBrowser.IndexOf(autoCompleteRootWord) > -1)) Then
            If autoCompleteRootWord = "ù" Then
                DataGridView2.Rows.Clear()
            End If
            j = 0
            ' zh has 13 slots. The word loop stops only once j passes 6, and one word adds at most
            ' 1 + 6 candidates, so j never exceeds 13.
            zh = New String(12) {}
            ' srcWords and srcRawWords run in parallel and the loop stops at the shorter one.
            ' srcWords is matched at its start, and the raw form is what gets offered.
            For i = 0 To srcWords.Length - 1
                If autoCompleteRootWord.Length < 1 Then Exit For
                If i > srcRawWords.Length - 1 Then Exit For
                bOK = False
                If srcWords(i).IndexOf(autoCompleteRootWord) = 0 Then bOK = True
                If (autoCompleteRootWord = "ù") And isPlaceable(srcWords(i), 0) Then bOK = True
                If bOK Then
                    tempStr = srcRawWords(i)
                    L = Math.Max(12, Math.Min(99, tempStr.Length + 10))
                    bOK = True

                    If autoCompleteRootWord = "ù" Then
                        ' For "ù", a word that starts with a digit and ends in a digit or a
                        ' listOfNonLetters character is left out.
                        If "0123456789".IndexOf(srcRawWords(i).Chars(0)) > -1 And (listOfNonLetters & "0123456789").IndexOf(srcRawWords(i).Chars(srcRawWords(i).Length - 1)) > -1 Then
                            bOK = False
                        End If
                    End If

                    If bOK And (ACcache.IndexOf(" " & tempStr, 0, StringComparison.OrdinalIgnoreCase) = -1) Then
                        ACcache &= " " & tempStr & w09
                        MachineTranslation.trimWhiteSpaces(tempStr, ",;:.!", 1)
                        ' The prefix orders candidates for Array.Sort, longest first. L is the
                        ' length plus 10, kept between 12 and 99. For example, "Windows" (7 chars) becomes
                        ' "94Windows", and any candidate of 89 chars or more gets "12". The text
                        ' is read back from the third character on.
                        zh(j) = CStr(111 - L) & tempStr
                        j += 1
                        ' Up to six following raw words are added, each adding a longer phrase.
                        ' When the root opens with a bracket, any non-empty word is added and the
                        ' run stops after one that ends in a closing bracket. Otherwise the word
                        ' must start with a character that ToUpper leaves unchanged and that is
                        ' not one of "<>/\;:!?". For root "(a" and words "(see", "page", "4)", the
                        ' phrases are "(see page" and "(see page 4)".
                        For k = i + 1 To i + 6
                            If k > srcRawWords.Length - 1 Then Exit For
                            bracketLen = 0
                            bOK = False
                            If (srcRawWords(k).Length > 0) Then
                                If ("({[<".IndexOf(autoCompleteRootWord(0)) > -1) Then
                                    bracketLen = srcRawWords(k).Length
                                    bOK = True
                                    If (")}]>".IndexOf(wMid(srcRawWords(k), bracketLen, 1)) = -1) Then bracketLen = 0
                                Else
                                    If (srcRawWords(k).Substring(0, 1).ToUpper = srcRawWords(k).Substring(0, 1)) Then
                                        If ("<>/\;:!?".IndexOf(srcRawWords(k).Substring(0, 1)) = -1) Then bOK = True
                                    End If
                                End If
                            End If
                            If bOK Then
                                tempStr &= " " & srcRawWords(k)
                                L = Math.Min(99, tempStr.Length + 10)
                                If ACcache.IndexOf(" " & tempStr, 0, StringComparison.OrdinalIgnoreCase) = -1 Then
                                    ACcache &= " " & tempStr & w09
                                    MachineTranslation.trimWhiteSpaces(tempStr, ",;:.!", 1)
                                    zh(j) = CStr(111 - L) & tempStr
                                    j += 1
                                End If
                            Else
                                Exit For
                            End If
                            If bracketLen > 0 Then Exit For
                        Next
                        If j > 6 Then Exit For
                    End If
                End If
            Next

            ' Only the first j slots are sorted, so the prefixes put longer phrases first.
            If j > 0 Then
                ' The candidates found are sorted, and empty slots are skipped below.
                Array.Sort(zh, 0, j)

                DataGridView2.Rows.Clear()
                For i = 0 To zh.Length - 1
                    If zh(i) IsNot Nothing AndAlso zh(i).Length > 0 Then
                        ' wMid from position 3 drops the two-digit sort prefix. The cells are
                        ' built by splitting on cTab, and only the first three are kept.
                        zg = (w09 & wMid(zh(i), 3, -1) & w09 & wMid(zh(i), 3, -1)).Split(cTab)
                        If zg.Length > 2 Then
                            ReDim Preserve zg(2)
                        End If
                        If dictationMode Then
                            ' In dictation mode rows are numbered from n + 1, so the numbers go on
                            ' after any glossary rows.
                            zg(1) = CStr(n + 1) & w160 & zg(1)
                        End If
                        DataGridView2.Rows.Add(zg)
                        ' The Tag on cell 0 keeps the unprefixed candidate text.
                        DataGridView2.Rows(DataGridView2.Rows.Count - 1).Cells(0).Tag = wMid(zh(i), 3, -1)
                        n += 1
                    End If
                Next
            End If
        End If

        If n > 0 Then
            acListType = 2
            getCursorCoordinates()
            catTool.showPopup(0)
            DataGridView2.Rows(0).Cells(1).Selected = True
        Else
            If Not dictationMode Then
                If DataGridView2.Visible Then
                    makeGridView2Visible(False)
                End If
            End If
        End If

' This is the shared exit: every completed path clears the busy flags here and restores the active
' control.
killac:
        isGridBusy = False
        blockEvents = False
        vbBusy = False
        isPcom = False
        setActiveControl(False)

    End Sub

    ''' <summary>
    ''' Reports whether the popup's bottom, its top plus (rows + 1) row heights, would fall below
    ''' previewCompanion's top, measured from the form's top. With grid top 100, 4 rows of 20 and a
    ''' preview at 180, y = 200 and the result is True.
    ''' </summary>
    Function isPreviewBlockingAC() As Boolean
        Dim cellsInThumbRail As Integer
        Dim rowH As Integer
        Dim y As Integer
        Dim z As Integer
        If DataGridView2.Rows.Count < 1 Or Not previewCompanion.Visible Then Return False
        z = previewCompanion.Top - Me.Top
        If z < DataGridView2.Top Then Return False

        rowH = CInt(DataGridView2.Rows(0).Height)
        cellsInThumbRail = CInt(DataGridView2.Rows.Count) + 1
        y = CInt(DataGridView2.Top) + cellsInThumbRail * rowH
        If y > z Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Draws a shadow with gridLabelTestSize, a border-less label the size of the grid and shifted
    ''' 8 pixels right and down. It is darker for theme 1, and the grid is brought in front of it
    ''' afterwards.
    ''' </summary>
    Sub dropShadow()
        With gridLabelTestSize
            .AutoSize = False
            .Text = ""
            .MaximumSize = New Size(2800, 2800)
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
        DataGridView2.BringToFront()
    End Sub

    ''' <summary>
    ''' Script calls and the shadow are used only while WebBrowserTarget is shown; otherwise the
    ''' grid is simply hidden. Hiding also resets acListType to 0, and focus goes back to the
    ''' browser.
    ''' </summary>
    Sub makeGridView2Visible(ByVal makeVisible As Boolean, Optional noStep As Boolean = False)
        Dim L As Integer
        L = DataGridView2.Rows.Count * 3 - 1
        If L < 1 Then L = 1
        If acListType = 1 Then L *= 2
        If WebBrowserTarget.Visible Then
            If makeVisible Then
                DGV2isFront = False
                ' More than nine items choose the wide popup script.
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
                ' A status bar showing "Date:" is refreshed when the popup closes.
                If ToolStripStatusLabel1.Text.IndexOf("Date:") > -1 Then
                    updateStatusBar()
                End If
                gridLabelTestSize.Visible = False
                gridLabelTestSize.BorderStyle = BorderStyle.FixedSingle
                DataGridView2.Visible = False
            End If
            WebBrowserTarget.Select()
        Else
            DataGridView2.Visible = False
        End If
        ' Red popup text is turned back to dark blue once the popup is hidden.
        If isACred And Not makeVisible Then
            DataGridView2.DefaultCellStyle.ForeColor = Color.DarkBlue
            DataGridView2.RowsDefaultCellStyle.ForeColor = Color.DarkBlue
            isACred = False
        End If
    End Sub

    ''' <summary>
    ''' Sets webCursor from the page script's "x y" reply, offset by the browser control's position
    ''' and moved 4 pixels lower. Without a usable reply it estimates X from the character count
    ''' times textCharWidth.
    ''' </summary>
    Sub getCursorCoordinates()
        Dim xScriptReturnString As String

        xScriptReturnString = myInvokeScript("getCaretXY", True, "")
        If xScriptReturnString Is Nothing Then xScriptReturnString = ""

        webCursor.X = 0
        webCursor.Y = 0
        If (xScriptReturnString.Length > 2) And (wIntVal(xScriptReturnString) > 0) Then
            ' zh is a shared buffer; processAutoComplete calls this only after it has finished
            ' adding rows from zh.
            zh = xScriptReturnString.Trim.Split(" ")
            If zh.Length > 1 Then
                webCursor.X = wIntVal(zh(0)) + WebBrowserTarget.Left
                webCursor.Y = wIntVal(zh(1)) + WebBrowserTarget.Top + 4
            End If
        Else
            Dim TargetCursorIdx As Integer = CInt(textLeftOfCaret.Length * textCharWidth)
            Dim TargetCursorIdx2 As Integer = TargetCursorIdx
            Dim i As Integer = 0
            ' The estimated X wraps back by 80% of the browser width, at most 8 times. With width
            ' 500 and 700 pixels of text, 700 - 400 = 300, which is under 492, so X = Left + 300.
            Do While TargetCursorIdx > WebBrowserTarget.Width * 0.8 And i < 8
                TargetCursorIdx2 -= CInt(WebBrowserTarget.Width * 0.8)
                If TargetCursorIdx2 < 1 Then
                    TargetCursorIdx = 1
                    Exit Do
                Else
                    TargetCursorIdx = TargetCursorIdx2
                End If
                If TargetCursorIdx2 < WebBrowserTarget.Width - 8 Then
                    Exit Do
                End If
                i += 1
            Loop
            webCursor.X = WebBrowserTarget.Left + TargetCursorIdx
            ' With no script coordinates, the popup sits 20 pixels above the browser's bottom
            ' edge.
            webCursor.Y = WebBrowserTarget.Top + WebBrowserTarget.Height - 20
        End If

    End Sub

    ''' <summary>
    ''' Scans the columns from 1 upward and, in each, the rows until a cell's text is not found in
    ''' the target. It selects that cell and keeps its row in dgv2RowIdx and its row and column in
    ''' originalMouseOffset.
    ''' </summary>
    Sub selectBestPlaceable()
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim dtItem As Boolean
        Dim temp As String

        With DataGridView2
            k = 1
            Do
                For i = 0 To .Rows.Count - 1
                    j = 1
                    If .Rows(i).Cells(k).Value Is Nothing Then Exit For
                    temp = .Rows(i).Cells(k).Value.ToString
                    If temp Is Nothing Then temp = "ùù"
                    j = targetAsSeenInBrowser.IndexOf(temp) + 1
                    If j = 0 Then
                        dtItem = True
                        Exit For
                    End If
                Next
                If dtItem Then Exit Do
                If k > .ColumnCount Then
                    k = .ColumnCount - 1
                    Exit Do
                End If
                k += 1
            Loop While k <= 12
            ' When every row was already placed, i has run past the last row and falls back to row
            ' 0.
            If i > .Rows.Count - 1 Then i = 0
            If (i < .Rows.Count) Then
                If .Rows(i).Cells(k).Visible Then
                    .Rows(i).Cells(k).Selected = True
                End If
                dgv2RowIdx = i
            End If

            originalMouseOffset.Y = i
            originalMouseOffset.X = k
        End With
    End Sub

#End Region

#Region "    Searching    "

    ''' <summary>
    ''' Builds searchWords from the findConc query, with "&amp;" turned into "H" and runs of spaces
    ''' shortened.
    ''' </summary>
    Sub createSearchWords()
        Dim i As Integer
        Dim tempString As String = ""
        Dim zString As String = ""
        zString = findConc(fileChannel)
        If zString.IndexOf("&") > -1 Then zString = zString.Replace("&", "H")

        If zString.IndexOf(" ") > -1 Then
            If zString.IndexOf("  ") > -1 Then
                If zString.IndexOf("   ") > -1 Then
                    zString = zString.Replace("   ", " ")
                End If
                zString = zString.Replace("  ", " ")
            End If
            ' The phrase is joined with w06 in place of spaces before the split, and element 0 is
            ' turned back into spaces. For "big dog" the list becomes the phrase, then "big" and
            ' "dog".
            tempString = zString.Replace(" ", w06)
            If zString.IndexOf("-") > -1 Then
                tempString = tempString.Replace("-", " ")
            End If
            searchWords = (tempString & " " & zString).Split(" ")
            searchWords(0) = searchWords(0).Replace(w06, " ")
        Else
            If zString.Length > 0 Then
                searchWords = zString.Split(" ")
            Else
                searchWords = Nothing
            End If
        End If

        If searchWords Is Nothing Then searchWords = zString.Split(" ")
        ' The loop below turns any Nothing entry into an empty string, so callers get no null
        ' entries.
        If searchWords.Length < 1 Then ReDim Preserve searchWords(1)
        For i = 0 To searchWords.Length - 1
            If searchWords(i) = Nothing Then searchWords(i) = ""
        Next

    End Sub

    Sub wfsSearchReplace()
        modelessFormRunning = 1026
        showBusForm("Search-replace in a remote WFS file")
    End Sub

#End Region

    ''' <summary>
    ''' Selects the grid cell at the row and column stored in fnPtr(fileChannel, 0) and
    ''' (fileChannel, 1). It does nothing while the grid is busy or a cell is being edited, unless
    ''' overrideExceptions is set.
    ''' </summary>
    Sub selectCell(Optional overrideExceptions As Boolean = False)
        Dim prevState As Boolean

        If Not overrideExceptions Then
            If isGridBusy Then Exit Sub
            If dgvCellEditing <> 0 Then Exit Sub
        End If
        prevState = blockEvents
        ' Events are blocked while selecting, so selection handlers do not react to this change;
        ' the caller's state is restored on each exit.
        blockEvents = True

        If Not dgvVerifySelectedLineColumn(False) Then
            blockEvents = prevState
            Exit Sub
        End If
        Try
            If fnPtr(fileChannel, 0) < dgvRowCount And fnPtr(fileChannel, 1) < DGV.ColumnCount Then
                If DGV.Columns(fnPtr(fileChannel, 1)).Visible Then
                    DGV.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1)).Selected = True
                End If
            End If
            blockEvents = False
        Catch ex As Exception
            blockEvents = prevState
            Exit Sub
        End Try

        blockEvents = prevState

        ' The status bar and scroll bar are refreshed only when no grid key is held and events
        ' were not already blocked by the caller.
        If Not isGridKeyDown And Not blockEvents Then
            updateStatusBar()
            setScroll()
            If fnPtr(fileChannel, 3) = 5 Then
                If Not WebBrowserTarget.Visible Then
                    WebBrowserTarget.Top += 1
                    setToolStrip()
                End If
            End If
        End If

        blockEvents = prevState
    End Sub

#Region "    TM    "

    ''' <summary>
    ''' Shows the restricted-mode notice in a help box and on the status bar, with w1310 replaced by
    ''' spaces there.
    ''' </summary>
    Sub notPossibleYet()
        Dim tempStr As String = ""
        tempStr = ("This is not possible in restricted mode!")
        showHelp(0, "Not possible", tempStr, 0, "")
        ToolStripStatusLabel1.Text = wReplace(tempStr, w1310, " ", 0, 0, 0)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Appends a chosen file, or the clipboard through Clipboard.tmp, to the end of the current
    ''' file. m tracks the outcome: 0 goes on and -1 cancels. The current channel is always restored
    ''' to n and reopened at the end.
    ''' </summary>
    Sub appendTM(frmClipBoard As Boolean)
        Dim m As Integer = 0
        Dim n As Integer
        Dim i As Integer
        Dim fileName2Append As String
        Dim tempStr As String = ""
        Dim callerTitle As String = "Append a file"
        Dim oldFileType As Integer
        Dim cbtl As Integer
        Dim targetFile As String

        HideModeless()

        ' Files of type 5, 6 or 7 in fnPtr(fileChannel, 3) cannot take an append.
        If (fnPtr(fileChannel, 3) = 5) Or (fnPtr(fileChannel, 3) = 6) Or (fnPtr(fileChannel, 3) = 7) Then
            notPossibleYet()
            Exit Sub
        End If

        n = fileChannel
        fileName2Append = fileName(fileChannel, 0)
        If Not frmClipBoard Then
            targetFile = browseOpenFile("WFC TM files|*.txt|TMX files|*.tmx|TBX files|*.tbx", "txt", "")
            If targetFile.Length < 2 Then Exit Sub
        Else
            targetFile = applicationDir & "Clipboard.tmp"
            callerTitle = ("Copying data from clipboard")
        End If

        ' An open tab with the same name blocks the append only when it is the current channel.
        For i = 0 To nbrTabs
            If String.Equals(fileName(i, 0), targetFile, StringComparison.InvariantCultureIgnoreCase) Then
                If (i = fileChannel) Then
                    WfMessageBox("Sorry, a file cannot be appended to itself.", 0, "Appending a file")
                    Exit Sub
                End If
            End If
        Next
        MachineTranslation.closeBinaryFile()
        ' The type (fnPtr 6) and format (fnPtr 5) are recorded before the channel is pointed at
        ' the new file, so that the two can be compared.
        oldFileType = fnPtr(fileChannel, 6)
        cbtl = fnPtr(fileChannel, 5)
        For i = 0 To 5
            dataBlockCache(i) = ""
        Next
        pushFileVariables(9, False)
        flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
        flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
        flObject(9).b2SrcLng = flObject(fileChannel).b2SrcLng
        flObject(9).b2TrgLng = flObject(fileChannel).b2TrgLng
        ' The current channel is opened on the chosen file so that guessFileType and
        ' grabFileDetails describe the file to append.
        fileName(fileChannel, 0) = makeFileName(targetFile)
        flObject(fileChannel).bStatus = 0
        MachineTranslation.openBinaryFile(False)
        dataBlock = ""
        guessFileType()
        grabFileDetails()
        If fnPtr(fileChannel, 6) <> oldFileType Then
            WfMessageBox("TM content can only be added to a TM,~~and glossary content to a glossary!", 0, callerTitle)
            m = -1
        End If

        ' A differing fnPtr 5 value means a TXT/XML conversion, so the confirmation text warns
        ' about what is kept and what is lost.
        If fnPtr(fileChannel, 5) <> cbtl Then
            tempStr = ("A conversion between TXT And XML will be made. Conversions keep:~")
            tempStr &= "~  • Source and target text (segments or terminology)."
            tempStr &= "~  • Date, User ID, language codes, if applicable."
            tempStr &= "~~But they lose:~"
            tempStr &= "~  • Tags, as well as metatags (aka ""attributes"")."
            If fnPtr(fileChannel, 5) <> cbtl Then
                tempStr &= ("~~The receiving party will only receive TUs with matching language codes.")
            Else
                If fileName2Append.IndexOf("://") > -1 Then
                    tempStr &= ("~~Note that WFS ignores received units where the first two letters of the language codes (case-insensitive) do not match.")
                End If
            End If
            tempStr &= "~~"
        End If

        ' Files under 30 characters are refused, unless a type mismatch already cancelled the
        ' append.
        If flObject(fileChannel).bFileLenChars < 30 Or m < 0 Then
            If Not m < 0 Then
                WfMessageBox("File too small.", 0, callerTitle)
                m = -1
            End If
        End If

        ' For TMs (type 0), mismatched language pairs add a warning to the confirmation.
        If m = 0 And fnPtr(fileChannel, 6) = 0 Then
            If areStringsEqual(flObject(9).bSourceLang, flObject(fileChannel).bSourceLang, 1) <> 0 Or areStringsEqual(flObject(9).bTargetLang, flObject(fileChannel).bTargetLang, 1) <> 0 Then
                tempStr &= ("Warning: languages may not match!~~Current TM:   <big><b>") & flObject(9).bSourceLang & " &gt; " & flObject(9).bTargetLang & "</b></big>        Selected TM:   <big><b>" & flObject(fileChannel).bSourceLang & " > " & flObject(fileChannel).bTargetLang & "</b></big>~"
                tempStr &= ("If you click ""Ok"", only TUs with compatible language codes will be added, if they are found.~~")
            End If
        End If

        If m = 0 Then
            If frmClipBoard Then
                tempStr &= ("Please confirm that the clipboard will be added to the end of this file.")
            Else
                tempStr &= "Please confirm that   [" & fileName(fileChannel, 3) & fileName(fileChannel, 4) & "]~~will be added to the end of the current file."
            End If
            If WfMessageBox(tempStr, 1, callerTitle) <> 1 Then
                m = -1
            End If
        End If

        If m = 0 Then
            ' A language that is empty on one side is filled from the other, so both sides carry
            ' the same codes into processEntireFile.
            If flObject(9).bSourceLang.Length > 0 And flObject(fileChannel).bSourceLang.Length < 1 Then flObject(fileChannel).bSourceLang = flObject(9).bSourceLang
            If flObject(fileChannel).bSourceLang.Length > 0 And flObject(9).bSourceLang.Length < 1 Then flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
            If flObject(9).bTargetLang.Length > 0 And flObject(fileChannel).bTargetLang.Length < 1 Then flObject(fileChannel).bTargetLang = flObject(9).bTargetLang
            If flObject(fileChannel).bTargetLang.Length > 0 And flObject(9).bTargetLang.Length < 1 Then flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
            m = fileChannel
            ' makeShortLang and the original file name are applied to slot 9, then the channel
            ' switches back for the job 11 run.
            fileChannel = 9
            MachineTranslation.makeShortLang()
            fileName(fileChannel, 0) = makeFileName(fileName2Append)
            fileChannel = m
            theJob = 11
            processEntireFile(callerTitle)
            theJob = 0
        End If
        fileChannel = n
        fileName(fileChannel, 0) = makeFileName(fileName2Append)
        MachineTranslation.closeBinaryFile()
        flObject(fileChannel).bStatus = 0
        countReorganizeTabs()
        OpenAnyFile()

    End Sub

#End Region

    Sub setScrollersVisible(makeVisible As Boolean)
        myScrollDown.Visible = makeVisible
        myScrollUp.Visible = makeVisible
        myScrollCursor.Visible = makeVisible
    End Sub

    ''' <summary>
    ''' Moves myScrollCursor to mirror where the current row lies in the file's character length. It
    ''' does nothing during translation or a held grid key, and it hides the scrollers when there
    ''' are no rows.
    ''' </summary>
    Sub setScroll()
        Dim a As Single
        Dim d As Integer
        Dim rs As Long
        If translationInProgress Then Exit Sub
        If isGridKeyDown Then Exit Sub
        If (dgvRowCount < 1) Or (gridHeight < 10) Then
            setScrollersVisible(False)
            Exit Sub
        End If
        If Not myScrollCursor.Visible Then
            If Not WebBrowserTarget.Visible Then
                setScrollersVisible(True)
            Else
                Exit Sub
            End If
        End If

        If fnPtr(fileChannel, 6) <> 0 Then
            a = CInt(flObject(fileChannel).bFileLenChars / 40)
        Else
            a = CInt(flObject(fileChannel).bFileLenChars / 500)
        End If
        If a < 1 Then a = 1
        a = CInt(dgvRowCount / a * 100)
        a = a / 5
        If a < 1 Then a = 1
        myScrollHeight = DGV.Height - myScrollDown.Height - myScrollUp.Height
        If FilterIsApplied(fileChannel) = 0 Then
            ' rs is the current row's character offset: column 0 minus the header size without a
            ' filter, column 1 with one.
            rs = linePtr(fnPtr(fileChannel, 0), 0) - gridHeaderSize
        Else
            rs = linePtr(fnPtr(fileChannel, 0), 1)
        End If
        If rs < 0 Then rs = 0
        ' With a filter, the position is a percentage of the file length. It is shifted up by the
        ' cursor height past 50% and pinned to 0 near the file start.
        If FilterIsApplied(fileChannel) = 1 Then
            If flObject(fileChannel).bFileLenChars > 0 Then
                myScrollPercent = CInt(rs / flObject(fileChannel).bFileLenChars * 100)
            End If
            d = CInt(myScrollHeight * myScrollPercent / 100)
            If myScrollPercent > 50 Then d -= myScrollCursor.Height
            If linePtr(fnPtr(fileChannel, 0), 0) < gridHeaderSize + 100 Then d = 0
        Else
            If flObject(fileChannel).bFileLenChars > 0 Then
                a = CInt(rs / flObject(fileChannel).bFileLenChars * 100)
            Else
                a = 1
            End If
            ' Without a filter, the percentage spans the track minus the cursor. For rs 5000 of
            ' 20000, a track of 400 and a cursor of 20, d = 380 * 25 / 100 = 95.
            If a > 98 Then a = 100
            d = CInt((myScrollHeight - myScrollCursor.Height) * a / 100)
        End If
        If d < 2 Then d = 2
        If d >= myScrollHeight - myScrollCursor.Height Then d = myScrollHeight - myScrollCursor.Height + 2
        ' The cursor moves only when the new spot lies outside its current span, which keeps it
        ' from jittering on small steps.
        If myScrollTop + d < myScrollCursor.Top Or myScrollTop + d > myScrollCursor.Top + myScrollCursor.Height Then myScrollCursor.Top = myScrollTop + d
        myScrollDown.Top = myScrollTop + myScrollHeight
    End Sub

#Region "    Miscellaneous    "

    ''' <summary>
    ''' Checks slots 0 to 7 for a case-insensitive match of thisFile, skipping remote names
    ''' containing "://" and the slot exceptThisOne. It can show a message before returning True.
    ''' </summary>
    Function fileAlreadyUsed(thisFile As String, showMessage As Boolean, exceptThisOne As Integer) As Boolean
        Dim i As Integer
        For i = 0 To 7
            If fileName(i, 0).IndexOf("://") = -1 Then
                If String.Compare(fileName(i, 0), thisFile, True) = 0 Then
                    If Not i = exceptThisOne Then
                        If showMessage Then
                            WfMessageBox(fileName(i, 0) & "~~is already used or opened!", 16, "+Tools")
                        End If
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function

#End Region

End Class
