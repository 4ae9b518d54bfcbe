' Finds where a segment ends inside a paragraph, shows QA results either as a one-line strip or in
' a grid form, and carries out spoken commands found in the target segment. findSegmentInParagraph
' works alone and returns its result through posOfESP. QAformRefresh decides whether results go to
' QAtapeRefresh's strip or to the grid. It builds grid rows by filling the shared zg array before
' each call to QAformUpdateRow, and both routines read the tab-separated entries of QAreturns.
' dictationProcess fills dicCommands once, finds a trigger word followed by a command alias, and
' hands off to dictateRunAutoSuggest or dictateRunCommand; these rely on dictateDeleteCommand and
' on the shared targetSegmentInnerHTML and dicCall to strip the spoken command from the segment.
Partial Public Module catTool

    ''' <summary>
    ''' Sets posOfESP to the 1-based position where the segment starting at segStartPos ends. Break
    ''' characters are searched in parCopy, but the paragraph marker, the period test and the
    ''' trailing-whitespace trim read thePar, so positions found in one are applied to the other and
    ''' the two must line up character for character. theAbbreviations is looked up as ",word,", so
    ''' its first and last entries match only if the list begins and ends with a comma.
    ''' </summary>
    Public Sub findSegmentInParagraph(ByVal thePar As String, ByVal parCopy As String _
        , ByVal segStartPos As Integer, ByRef posOfESP As Integer, ByVal theAbbreviations As String)
        ' Any exception goes to debugSub, and posOfESP keeps whatever value it held at that
        ' moment.
        Try
            Dim locEnd As Integer, locBegin As Integer, locCounter As Integer, badbreak As Boolean
            Dim tempT As Integer, theAbb As String = "", tempT2 As Integer, algPos As Integer, ESPatBOPstillToCome As Integer
            Dim initPos As Integer

            ' A parCopy shorter than two characters is treated as missing, and the scan falls back
            ' to thePar.
            If parCopy.Length < 2 Then parCopy = thePar

            ' *** ovvia implementazione del case senza paragraph marks nel testo.
            posOfESP = thePar.Length + 1
            ' With paragraph markers in the text, the segment ends on the last character of the
            ' next "{pAr}" at or after segStartPos: for "abc{pAr}def" and segStartPos 1 the marker
            ' starts at 4 and posOfESP becomes 8, the closing brace; with no later marker the
            ' segment runs to the paragraph end.
            tempT = thePar.IndexOf("{pAr}")
            If tempT > -1 Then
                tempT2 = thePar.IndexOf("{pAr}", segStartPos - 1) + 1
                If tempT2 > 0 Then
                    posOfESP = tempT2 + 4
                Else
                    posOfESP = thePar.Length
                End If
                Return
            End If

            ' When segmenting only at paragraphs, the whole paragraph is one segment.
            If segmentAtParagraphs = True Then
                posOfESP = thePar.Length
                Exit Sub
            End If

            ' badbreak True means the candidate is accepted as a break: the tests below set it,
            ' and section 06 cuts only when it is True.
            badbreak = False
            ' Each break character in ListOfSegmentBreaks is scanned separately, and each scan
            ' stops at its first accepted break or the paragraph end. posOfESP keeps the smallest
            ' of these, so the earliest accepted break of any kind wins; with no break characters
            ' it stays at length + 1.
            For locCounter = 1 To ListOfSegmentBreaks.Length
                badbreak = False

                ' locEnd defaults to the paragraph length, the result when no occurrence of this
                ' character is accepted.
                locEnd = thePar.Length
                locBegin = segStartPos
                ' *** =============01=================================================
                Do While locBegin >= 1
                    ' pos after '.'
                    ESPatBOPstillToCome = (parCopy.IndexOf(wMid(ListOfSegmentBreaks, locCounter, 1), locBegin - 1) + 1)
                    ' An occurrence at position 1 or within the last three characters, or no
                    ' occurrence at all, ends this character's scan.
                    If ESPatBOPstillToCome < 2 Or ESPatBOPstillToCome > parCopy.Length - 3 Then Exit Do

                    ' *** testing the correctness of the end of sentence position
                    ' skip the ( space char )
                    algPos = ESPatBOPstillToCome + 1
                    ' Characters with codes below 8 right after the break are skipped, so algPos
                    ' lands on the first character past them, stopping at the paragraph end.
                    Do While wAscW(wMid(parCopy, algPos, 1)) < 8
                        If algPos >= parCopy.Length Then Exit Do
                        algPos += 1
                    Loop

                    ' if the ESP is at the very end of the paragraph it is a good break
                    If algPos > parCopy.Length - 2 Then
                        ' A break within two characters of the paragraph end is accepted.
                        badbreak = True
                    Else
                        ' if the ESP is followed by the softBreak, typically at AAR1 or AD, it is a good break.
                        If (softBreak.IndexOf(wMid(parCopy, ESPatBOPstillToCome, 1)) > -1 Or _
                            softBreak.IndexOf(wMid(parCopy, algPos, 1)) > -1 Or languageFamily(0) = 3) AndAlso ListOfSegmentBreaks.IndexOf("§") > -1 Then
                            ' Accepted when the break or the next character is a softBreak
                            ' character, or the language family is 3, but only if "§" is among the
                            ' break characters; algPos then steps back one so the cut falls one
                            ' place earlier.
                            badbreak = True
                            algPos -= 1
                        End If

                        If userSegmentBreak.IndexOf(wMid(parCopy, ESPatBOPstillToCome, 1)) > -1 Or _
                            userSegmentBreak.IndexOf(wMid(parCopy, algPos, 1)) > -1 Or languageFamily(0) = 3 Then
                            ' The same test against userSegmentBreak, without the "§" condition;
                            ' when both tests pass, algPos steps back twice.
                            badbreak = True
                            algPos -= 1
                        End If
                    End If

                    ' when segBreaks are only parBreaks...
                    If badbreak = False AndAlso (" " & w160).IndexOf(wMid(parCopy, algPos, 1)) > -1 Then
                        ' A break followed by a space or w160 is accepted outright when
                        ' languageRuleNoCaps(0) is set; otherwise the next visible character
                        ' decides.
                        If languageRuleNoCaps(0) = True Then
                            badbreak = True : algPos -= 1
                        Else
                            Dim alg As Integer
                            alg = algPos + 1
                            ' Appending a space makes an out-of-range Mid yield a space, whose
                            ' code 32 ends the skip of codes below 8.
                            Do While wAscW(wMid(parCopy, alg, 1) & " ") < 8
                                If alg >= parCopy.Length - 1 Then Exit Do
                                alg += 1
                            Loop
                            ' Accepted when ToUpper leaves the character unchanged, so capitals,
                            ' digits and punctuation accept and lower case rejects: ". The"
                            ' breaks, ". the" does not.
                            badBreak = (wMid(parCopy, alg, 1).ToUpper = wMid(parCopy, alg, 1))
                        End If
                    End If

                    ' *** =============02=================================================
                    ' se il breaking char e' il '.', testa se e' una parola chiave da proteggere.
                    If badbreak = True And ESPatBOPstillToCome > 1 _
                        And wMid(ListOfSegmentBreaks, locCounter, 1) = "." Then
                        ' Only a period gets the abbreviation check. tempT becomes the 1-based
                        ' position of the nearer of the last space or w20 before the period, or 0
                        ' if there is none.
                        tempT = parCopy.LastIndexOf(" ", ESPatBOPstillToCome - 1) + 1
                        tempT2 = parCopy.LastIndexOf(w20, ESPatBOPstillToCome - 1) + 1
                        If tempT2 > tempT Or tempT = 0 Then tempT = tempT2
                        initPos = 0
                        ' tempT contains the blank (if any) before the begin of the possible keyword.

                        If tempT > 0 And wMid(thePar, ESPatBOPstillToCome, 1) = "." _
                            And badbreak = True Then

                            ' Get the whole string betw (except last '.') algPos & tempT - 1 and put it in temp string.
                            If algPos - tempT - 1 > 0 Then
                                ' The word runs from just after that blank to algPos - 1, so when
                                ' algPos is just past the period the period is included: in "see
                                ' Dr. Smith" the blank is at 4, the period at 7 and algPos at 8,
                                ' giving "Dr.", with w06 and w20 characters then removed.
                                theAbb = wReplace(wMid(parCopy, tempT + 1, algPos - tempT - 1), w06, "", 0, 0, 0)
                                ' now some exoteric cleanings:
                                theAbb = wReplace(theAbb, w20, "", 0, 0, 0)
                            Else
                                ' With no room for a word, a fixed string is used, which the
                                ' lookup below tests like any other word.
                                theAbb = "lk!:io"
                            End If

                            ' *** Analisi del caso abbreviation fusa con First Name
                            tempT2 = parCopy.IndexOf(".", algPos - 1) + 1
                            If tempT < (parCopy.Length - 4) And tempT2 > 0 _
                                And tempT2 < (algPos + 5) Then
                                Zs1 = wReplace(wMid(parCopy, tempT + 1, tempT2 - tempT), w06, "", 0, 0, 0)
                                ' now some exoteric cleanings:
                                Zs1 = wReplace(Zs1, w20, "", 0, 0, 0)
                                If Zs1.Length > 0 And theAbbreviations.IndexOf("," & Zs1 & ",") > -1 Then
                                    algPos = tempT2 + 1
                                    theAbb = Zs1.Trim
                                End If
                            End If

                            If theAbbreviations Is Nothing Then theAbbreviations = ""
                            ' A listed abbreviation cancels the break.
                            If theAbbreviations.IndexOf("," & theAbb & ",") > -1 Then
                                badbreak = False

                                ' only if it's an Initial then bypass the initial
                                If "§A.§B.§C.§D.§E.§F.§G.§H.§I.§J.§K.§L.§M.§N.§O.§P.§Q.§R.§S.§T.§U.§V.§W.§X.§Y.§Z.§".IndexOf(theAbb) > -1 Then
                                    badbreak = True
                                    ' get the most forward blank  or TAB.
                                    initPos = parCopy.LastIndexOf(" ", tempT - 2) + 1
                                    tempT2 = parCopy.LastIndexOf(w06, tempT - 2) + 1
                                    If (tempT2 > 0 And tempT2 > initPos) Or initPos = 0 Then initPos = tempT2
                                    ' With no earlier blank, position 1 is used, so the check
                                    ' reads the second character.
                                    If initPos = 0 Then initPos = 1
                                    If theAbb.Length = 2 And "ABCDEFGHIJKLMNOPQRSTUVWXYZ".IndexOf(wMid(parCopy, initPos + 1, 1)) > -1 Then
                                        initPos = parCopy.IndexOf(" ", tempT) + 1
                                        tempT2 = parCopy.IndexOf(w06, tempT) + 1
                                        If tempT2 > 0 And tempT2 < initPos Then initPos = tempT2
                                        ' With no later blank, the check reads the last character.
                                        If initPos = 0 Then initPos = parCopy.Length - 1
                                        If "ABCDEFGHIJKLMNOPQRSTUVWXYZ".IndexOf(wMid(parCopy, initPos + 1, 1)) > -1 Then badbreak = False
                                    End If
                                    ' *********************************************************
                                End If
                            End If
                        End If
                    End If
                    ' ****************************************************************

                    ' *** =============06=================================================
                    If badbreak = True And algPos > segStartPos Then
                        If algPos > segStartPos _
                            AndAlso isTranslatable(wMid(parCopy, segStartPos, algPos - segStartPos)) = True Then
                            locEnd = algPos : Exit Do
                        End If
                    End If
                    ' ******************************************************

                    ' *** =============03=================================================
                    ' if punctuation char is not good, skip to next position
                    If algPos <= locBegin Then algPos = locBegin + 1
                    ' serve per avanzare di una posizione nella ricerca.
                    locBegin = algPos + 1
                    ' *** =============================================================
                Loop

                If locEnd < posOfESP Then posOfESP = locEnd
            Next

            ' Trailing whitespace in thePar is stepped back over, stopping at position 2 or at
            ' segStartPos.
            If posOfESP > 1 Then
                Do While listOfWhiteSpaces.IndexOf(wMid(thePar, posOfESP, 1)) > -1 And _
                    posOfESP > 2 And posOfESP > segStartPos
                    posOfESP -= 1
                Loop
            End If

            ' A result before segStartPos falls back to the full length of parCopy.
            If posOfESP < segStartPos Then posOfESP = parCopy.Length 'IMPORTANT.
        Catch vbEX As Exception : debugSub(vbEX)
        End Try
    End Sub

    ''' <summary>
    ''' Joins field 1 of each tab-separated QAreturns entry into one " ~ "-separated line in
    ''' LabelQAtape, shortening it when it passes a length limit.
    ''' </summary>
    Sub QAtapeRefresh()
        Dim locC As Integer = 0, locS As Integer
        Dim locSUB As String = ""
        ' QAreturns is created with 5000 entries on first use.
        If QAreturns Is Nothing Then resetStringArray(QAreturns, 5000, False)

        With Solnorix.LabelQAtape

            If .Visible = False Then .Visible = True

            ' crea la riga comprensiva di pipes
            For locC = 0 To QAreturns.Length - 1
                If QAreturns(locC) Is Nothing Then QAreturns(locC) = ""
                ' Entries of three characters or fewer are skipped among the first six and end the
                ' scan after that; longer entries need at least two tab-separated fields.
                If QAreturns(locC).Length > 3 Then
                    zh = QAreturns(locC).Split(cTab)
                    locSUB &= zh(1) & " ~ "
                Else
                    If locC > 5 Then Exit For
                End If
            Next

            ' The limit is 150 characters when fnPtr(fileChannel, 10) is 1, otherwise 300; past
            ' it, up to ten spans from gloArrow to "~§" are cut out.
            If fnPtr(fileChannel, 10) = 1 Then locC = 150 Else locC = 300
            If locSUB.Length > locC Then
                locC = locSUB.IndexOf(gloArrow) + 1
                locS = 0
                Do While locC > 0 And locS < 10
                    DeleteBetween(locSUB, gloArrow, "~§", 0, 0)
                    locC = locSUB.IndexOf(gloArrow) + 1
                    locS += 1
                Loop
            End If
            ' Leftover "Glo:" and "~§" markers are removed whether or not the line was shortened.
            ReplaceIfFound(locSUB, "Glo:", "", 0)
            ReplaceIfFound(locSUB, "~§", "", 0)
            If locSUB.Length > 4 Then
                ' A ", " in the last five characters, then a "~" in the last three, is cut off
                ' together with what follows: "A ~ B ~ " (8 characters) has "~" at 7, so the label
                ' shows "A ~ B ".
                locC = locSUB.LastIndexOf(", ") + 1
                If locC > locSUB.Length - 5 Then
                    locSUB = wMid(locSUB, 1, locC - 1)
                End If
                locC = locSUB.LastIndexOf("~") + 1
                If locC > locSUB.Length - 3 Then
                    locSUB = wMid(locSUB, 1, locC - 1)
                End If
            End If

            .Text = locSUB
        End With
    End Sub

    ''' <summary>
    ''' Fills QAform's grid from QAreturns. autoMode 6 goes straight to the grid. Otherwise, while
    ''' the browser target is visible, results may go to the strip instead: minimal setup shows only
    ''' the strip, or nothing. The grid is then used only when qaFullIPostIt is set.
    ''' </summary>
    Sub QAformRefresh()
        Dim locC As Integer, locB As Integer, locSUB As Integer = 0, locW As System.Windows.Forms.DataGridView
        Dim locColor As Color
        If autoMode = 6 Then GoTo itsatape
        If Solnorix.WebBrowserTarget.Visible Then
            If catMinimalSetup = True Then
                If catMinimalQAinTape = True Then
                    QAtapeRefresh()
                End If
                Exit Sub
            Else
                If qaFullInTape = True Then
                    QAtapeRefresh()
                    Exit Sub
                End If
            End If
        End If
        If qaFullIPostIt = False Then Exit Sub

itsatape:
        ' blockEvents stays set while the grid is rebuilt and is cleared at the end.
        blockEvents = True
        If QAform.IsHandleCreated = False Then QAform.Show()

        locW = QAform.dgvGlo
        ' autoMode 6 clears rows directly; other modes go through QAformClearDGV.
        If locW.Rows.Count > 0 Then
            blockEvents = True
            If autoMode = 6 Then
                locW.Rows.Clear()
            Else
                QAformClearDGV()
            End If
        End If

        locC = locW.Columns.Count

        If autoMode = 7 Then
            locColor = Color.FromArgb(243, 218, 108)
            QAform.Height = reZoom(200)
            QAform.Width = reZoom(200)
        Else
            locColor = idleTabBackColor
            QAform.Height = reZoom(200)
            QAform.Width = reZoom(200)
        End If
        ' Restyling happens only when BackColor differs from the target colour, so each look is
        ' applied once per change of mode.
        If QAform.BackColor <> locColor Then

            If autoMode = 7 Then
                QAform.BackColor = locColor
                ' The form background is also its TransparencyKey, so it shows through. The grid
                ' and Label2 use a colour one red unit off, which is not keyed out and stays
                ' visible.
                QAform.TransparencyKey = locColor

                locColor = Color.FromArgb(242, 218, 108)
                locW.BorderStyle = BorderStyle.None
                locW.RowsDefaultCellStyle.BackColor = locColor
                locW.RowsDefaultCellStyle.ForeColor = System.Drawing.Color.Black
                locW.DefaultCellStyle.SelectionBackColor = locColor
                locW.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black

                QAform.FormBorderStyle = FormBorderStyle.None
                QAform.ControlBox = False
                QAform.Text = ""
                QAform.Label1.AutoSize = False
                QAform.Label1.Width = 61
                QAform.Label1.Height = 29
                QAform.Label1.Image = My.Resources.postIt
                QAform.Label1.BorderStyle = BorderStyle.None
                QAform.Label1.Padding = New System.Windows.Forms.Padding(0)
                QAform.Label1.ImageAlign = ContentAlignment.MiddleCenter
                QAform.Label1.Text = ""
                ' Label1 holds the post-it image in the bottom-right corner of the client area.
                QAform.Label1.Top = QAform.ClientSize.Height - QAform.Label1.Height
                QAform.Label1.Left = QAform.ClientSize.Width - QAform.Label1.Width
                QAform.Label1.Visible = True
                QAform.Label1.BringToFront()

                locW.ScrollBars = ScrollBars.None
                locW.ReadOnly = True

                QAform.Text = ""
                ' Column 0 is hidden and column 1 fills the client width.
                locW.Columns(0).Visible = False
                locW.Columns(1).Width = QAform.ClientSize.Width
                locW.Width = QAform.ClientSize.Width
                locW.Height = QAform.ClientSize.Height
                locW.RowsDefaultCellStyle.Padding = New System.Windows.Forms.Padding(0)
                locW.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False

                ' Label2 covers the whole client area behind the grid in the cell colour.
                QAform.Label2.Top = 0
                QAform.Label2.Left = 0
                QAform.Label2.Width = QAform.ClientSize.Width
                QAform.Label2.Height = QAform.ClientSize.Height
                QAform.Label2.BackColor = locColor
                QAform.Label2.Visible = True
                QAform.Label2.SendToBack()

            Else
                ' The report look restores the border and control box, shows column 0 at 40
                ' pixels, and gives column 1 the grid width minus 68.
                QAform.FormBorderStyle = FormBorderStyle.Sizable
                QAform.ControlBox = True
                QAform.Label1.Visible = False
                QAform.Label2.Visible = False
                setGridColorsAndFont(QAform.dgvGlo)
                locW.DefaultCellStyle.SelectionBackColor = gridBackColor
                locW.DefaultCellStyle.SelectionForeColor = gridTextColor


                locW.ScrollBars = ScrollBars.Both

                QAform.Text = "QA report.       Click a segment number to reach it."
                locW.Columns(0).Visible = True
                locW.Columns(0).Width = 40
                locW.Columns(1).Width = locW.Width - 68
                locW.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
            End If
        Else
            ' With the post-it look already in place, the cell colour is still needed for the grid
            ' background set below.
            If autoMode = 7 Then locColor = Color.FromArgb(242, 218, 108)
        End If


        locW.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        locW.DefaultCellStyle.Font = uiFont

        locW.ColumnHeadersVisible = False
        locSUB = 0
        ' Rows are built until the first missing or near-empty entry, and an entry adds rows only
        ' with more than three tab-separated fields. zg is the shared row payload: QAformUpdateRow
        ' writes zg(0) to column 0 and zg(1) to column 1.
        For locC = 0 To QAreturns.Length - 1
            If QAreturns(locC) Is Nothing OrElse QAreturns(locC).Trim.Length < 3 Then Exit For
            QAreturns(locC) = wReplace(QAreturns(locC), "~§", "", 0, 0, 0)
            zh = QAreturns(locC).Split(cTab)

            If zh.Length > 3 Then
                ReDim zg(1)
                ' In autoMode 6 each entry gives three rows: a header from fields 0 and 2, with
                ' field 2 upper-cased up to its first colon, then fields 3 and 4 in the source and
                ' target colours, empty ones shown as "[empty!]". This mode reads five fields.
                If autoMode = 6 Then
                    zg(0) = w1310 & zh(0)
                    locB = zh(2).IndexOf(":") + 1
                    If locB > 0 Then
                        zh(2) = wMid(zh(2), 1, locB).ToUpper & wMid(zh(2), locB + 1, -1)
                    End If
                    zg(1) = w1310 & zh(2) & ": "
                Else
                    zg(0) = " "
                    zg(1) = zh(2)
                End If
                ' The cap is checked before each header. In autoMode 6 headers fall at rows 0, 3 …
                ' 18, so at most 21 rows; other modes stop after 12 rows through the check below.
                If locSUB > 19 Then Exit For
                QAformUpdateRow(locSUB)
                locSUB += 1

                If autoMode = 6 Then
                    If zh(3).Trim.Length < 1 Then zh(3) = "[empty!]"
                    zg(0) = ""
                    zg(1) = zh(3)
                    QAformUpdateRow(locSUB)
                    locW.Rows(locSUB).Cells(1).Style.BackColor = editorSourceColorBack
                    locW.Rows(locSUB).Cells(1).Style.ForeColor = editorTextForeColor
                    locSUB += 1

                    If zh(4).Trim.Length < 1 Then zh(4) = "[empty!]"
                    zg(0) = ""
                    zg(1) = zh(4)
                    QAformUpdateRow(locSUB)
                    locW.Rows(locSUB).Cells(1).Style.BackColor = editorTarget100ColorBack
                    locW.Rows(locSUB).Cells(1).Style.ForeColor = editorTextForeColor
                    locSUB += 1
                Else
                    If locSUB > 11 Then Exit For
                End If
            End If
        Next


        ' The post-it is sized by hand: non-client height plus 3 plus all row heights, capped at
        ' the client height. The form grows only when that total exceeds reZoom(200).
        If autoMode = 7 Then
            ' manual resize.

            If zg.Length < 2 Then ReDim zg(2)

            ' With no rows built, a single row says there is nothing to report.
            If locSUB < 1 Then
                If locW.Rows.Count < 1 Then
                    zg(0) = "" : zg(1) = "" : locW.Rows.Add(zg)
                End If
                locW.Rows(0).Cells(1).Value = "No QA checks to report"
            End If

            locSUB = QAform.Height - QAform.ClientSize.Height + 3

            For locC = 0 To locW.Rows.Count - 1
                locSUB += locW.Rows(locC).Height
            Next
            If locSUB > QAform.ClientSize.Height Then locSUB = QAform.ClientSize.Height
            locW.Height = locSUB
            If locSUB > reZoom(200) Then
                QAform.Height = locSUB + 4
            End If

        Else
            ' Autoresize
            QAform.BackColor = locColor
            locW.AutoResizeRows()
            ' Mono sizes a row to its text alone and draws no text that does not fit within the
            ' cell's margins: each row gets 4 px more.
            For locC = 0 To locW.Rows.Count - 1 : locW.Rows(locC).Height += 4 : Next
            ' The report takes its stored place and size, fitted to its rows (the form was shown
            ' before its title named it a report, so Shown placed it as the post-it).
            QAform.qaFormPosition()
            ' Column 0 is drawn underlined in a blue suited to the theme, and column 1 in the
            ' regular font.
            If currentTheme = 1 Then
                locW.Columns(0).DefaultCellStyle.ForeColor = Color.LightBlue
            Else
                locW.Columns(0).DefaultCellStyle.ForeColor = Color.DarkBlue
            End If
            locW.Columns(0).DefaultCellStyle.Font = New System.Drawing.Font(uiFont.Name, uiFont.Size, System.Drawing.FontStyle.Underline)
            locW.Columns(1).DefaultCellStyle.Font = New System.Drawing.Font(uiFont.Name, uiFont.Size, FontStyle.Regular)
        End If
        locW.BackgroundColor = locColor
        If locW.Rows.Count > 1 Then locW.CurrentCell = locW.Item(1, 1)

        locW = Nothing
        QAform.dgvGlo.CurrentCell = Nothing
        blockEvents = False
    End Sub

    ''' <summary>
    ''' Writes the shared zg pair into grid row rowID, overwriting the row when it exists and
    ''' appending otherwise, so callers fill zg first and pass the current row count for a new row.
    ''' </summary>
    Sub QAformUpdateRow(ByVal rowID As Integer)
        Dim locC As Integer = 0, locS As String = ""
        ' For "Terminology" or "proper" messages, the text after the first colon moves to the row
        ' Tag and the cell keeps the part before it: "Terminology: x" shows "Terminology" with Tag
        ' " x". Other rows get an empty Tag.
        If zg(1).IndexOf("Terminology") > -1 Then locC = 1
        If zg(1).IndexOf("proper") > -1 Then locC = 1

        ' Any failure while writing the row is ignored.
        Try

            If locC = 1 Then
                locC = zg(1).IndexOf(":") + 1
                If locC > 0 Then
                    locS = wMid(zg(1), locC + 1, -1)
                    zg(1) = wMid(zg(1), 1, locC - 1)
                End If
            End If

            If rowID < QAform.dgvGlo.Rows.Count Then
                QAform.dgvGlo.Rows(rowID).Cells(1).Value = zg(1)
                QAform.dgvGlo.Rows(rowID).Cells(0).Value = zg(0)

            Else
                QAform.dgvGlo.Rows.Add(zg)
            End If

            QAform.dgvGlo.Rows(rowID).Tag = locS
            ' Messages containing "Tag" are shown bold and red. In autoMode 7 the colour applies
            ' to the whole row; otherwise it applies only to column 1, which gets gridTextColor
            ' for other messages.
            If autoMode = 7 Then
                If zg(1).IndexOf("Tag") > -1 Then
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.Font = New System.Drawing.Font(uiFont.Name, uiFont.Size, System.Drawing.FontStyle.Bold)
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.ForeColor = System.Drawing.Color.Red
                Else
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.Font = uiFont
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.ForeColor = System.Drawing.Color.Black
                End If
            Else
                If zg(1).IndexOf("Tag") > -1 Then
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.Font = New System.Drawing.Font(uiFont.Name, uiFont.Size, System.Drawing.FontStyle.Bold)
                    QAform.dgvGlo.Item(1, rowID).Style.ForeColor = System.Drawing.Color.Red
                Else
                    QAform.dgvGlo.Rows(rowID).DefaultCellStyle.Font = uiFont
                    QAform.dgvGlo.Item(1, rowID).Style.ForeColor = gridTextColor
                End If
            End If

        Catch vbEX As Exception
            ' nulla.
        End Try
    End Sub

    ''' <summary>
    ''' On first use, parses allCommands ("name=value" pairs separated by "|") into dicCommands, at
    ''' most 50 rows, with two empty names after the last. Row 0's value is the trigger word; each
    ''' later row's value is a comma-separated list of aliases.
    ''' </summary>
    Public Sub dictationProcess()
        Dim locC As Integer, locB As Integer
        If dicCommands(0, 0).Length < 2 Then
            locB = 0
            For Each locS As String In allCommands.Split("|"c)
                locC = locS.IndexOf("=") + 1
                If locC > 0 Then
                    dicCommands(locB, 0) = wMid(locS, 1, locC - 1)
                    dicCommands(locB, 1) = wMid(locS, locC + 1, -1)
                    locB += 1
                End If
                If locB > 49 Then Exit For
            Next
            dicCommands(locB, 0) = ""
            dicCommands(locB + 1, 0) = ""
        End If
        '***** end setup ******

        targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
        dicTarget = targetSegmentInnerHTML
        ' The trigger is looked for case-insensitively in the segment's HTML and then again in its
        ' display text, so a trigger found only inside markup does nothing.
        locC = targetSegmentInnerHTML.IndexOf(dicCommands(0, 1), 0, StringComparison.OrdinalIgnoreCase) + 1
        If locC <> 0 Then
            targetAsSeenInBrowser = tagXLIFFSegment_To_Display(targetSegmentInnerHTML, 100, 0, False)
            locC = targetAsSeenInBrowser.IndexOf(dicCommands(0, 1), 0, StringComparison.OrdinalIgnoreCase) + 1
            If locC <> 0 Then
                ' cerca una call nella stringa dicDict non cancellata.

                vbBusy = True
                dicCall = ""
                ' Rows are tried in order until the first empty value. A row matches when the
                ' display text holds the trigger, then a space or ", ", then one of its aliases.
                For locC = 1 To 50
                    If dicCommands(locC, 1) Is Nothing OrElse dicCommands(locC, 1).Length < 1 Then Exit For
                    For Each locS As String In dicCommands(locC, 1).Split(","c)
                        If locS.Length > 0 And targetAsSeenInBrowser.IndexOf(dicCommands(0, 1) & " " & locS, 0, StringComparison.OrdinalIgnoreCase) > -1 _
                            Or targetAsSeenInBrowser.IndexOf(dicCommands(0, 1) & ", " & locS, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                            dicCall = locS : Exit For
                        End If
                    Next
                    ' A one-character command name is a digit or a letter. A digit picks that
                    ' autosuggest entry and then removes the spoken command, with dicCall holding
                    ' the digit; a letter removes the command first and then pastes the letter at
                    ' the cursor.
                    If dicCall.Length > 0 And dicCommands(locC, 0).Length = 1 Then
                        If "0123456789".IndexOf(dicCommands(locC, 0)) > -1 Then
                            dicCall = dicCommands(locC, 0)
                            dictateRunAutoSuggest(dicCall)
                            targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
                            dictateDeleteCommand(True)
                        End If
                        If "ABCDEFGHIJKLMNOPQRSTUVWXYZ".IndexOf(dicCommands(locC, 0)) > -1 Then
                            dictateDeleteCommand(True) ' vedi s-dictateRun
                            autoCompleteRootWord = ""
                            pasteTextAtCursor(dicCommands(locC, 0))
                            Solnorix.setActiveControl(True)
                            needToTestAutoSuggest = True
                        End If
                        Exit For
                    End If
                    ' Longer names run dictateRunCommand with the row number, so row 1 is command
                    ' 1, and so on.
                    If dicCall.Length > 0 Then
                        dictateRunCommand(locC)
                        Exit For
                    End If
                Next
            End If
        End If
        ' vbBusy is cleared and focus returned to the main control whether or not a command ran.
        vbBusy = False
        Solnorix.setActiveControl(True)
    End Sub
    ''' <summary>
    ''' Removes the spoken trigger and call from targetSegmentInnerHTML, leaving a space in
    ''' dictation mode and nothing otherwise, then pushes the trimmed HTML back through
    ''' updateSegmentInnerHTML. Callers reread the HTML before calling.
    ''' </summary>
    Public Sub dictateDeleteCommand(ByVal cursorToEnd As Boolean)                   ' al termine di dictateRun
        Dim locBlankString As String = ""

        If dictationMode = True Then
            locBlankString = " "
        End If

        ' When the joined "trigger call" text is not found, the trigger and the call are removed
        ' separately, each together with a neighbouring space.
        If ReplaceIfFound(targetSegmentInnerHTML, dicCommands(0, 1) & " " & dicCall, locBlankString, 1) = False Then
            ReplaceIfFound(targetSegmentInnerHTML, dicCommands(0, 1) & " ", locBlankString, 1)
            ReplaceIfFound(targetSegmentInnerHTML, " " & dicCommands(0, 1), locBlankString, 1)
            ReplaceIfFound(targetSegmentInnerHTML, dicCall & " ", locBlankString, 1)
            ReplaceIfFound(targetSegmentInnerHTML, " " & dicCall, locBlankString, 1)
        End If
        targetSegmentInnerHTML = targetSegmentInnerHTML.Trim
        Solnorix.myInvokeScript("updateSegmentInnerHTML", False, targetSegmentInnerHTML)
        ' END is sent only after the updated HTML has been pushed, with pauses and a refresh in
        ' between.
        If cursorToEnd = True Then
            waitMilliSeconds(100, False)
            Solnorix.Refresh()
            waitMilliSeconds(100, False)
            Solnorix.mySendKeys("{END}", False)
            waitMilliSeconds(5, False)
        End If
    End Sub
    ''' <summary>
    ''' Picks autosuggest row theNumber - 1, so "1" is the first row, and sends key 13 (Enter) to
    ''' accept it. A hidden list, or a number outside the rows, does nothing.
    ''' </summary>
    Public Sub dictateRunAutoSuggest(ByVal theNumber As Integer)
        If Solnorix.DataGridView2.Visible = True Then
            dgv2RowIdx = theNumber - 1
            If dgv2RowIdx > -1 And dgv2RowIdx < Solnorix.DataGridView2.Rows.Count Then
                Solnorix.DataGridView2.Rows(dgv2RowIdx).Selected = True
                Solnorix.processMutedKeys(13)
                waitMilliSeconds(5, False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Commands 1 and 2 strip the spoken command before their key is processed and without moving
    ''' the cursor; the others strip it afterwards and put the cursor at the end.
    ''' </summary>
    Public Sub dictateRunCommand(ByVal oneComm As Integer)
        If oneComm = 1 Or oneComm = 2 Then
            targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
            dictateDeleteCommand(False) ' NON deve posizionare cursore
        End If
        ' The codes are Windows virtual keys: 40 Down, 38 Up, 35 End, 88 X and 83 S. Command 6
        ' runs autocomplete with ChrW(249) as the root word and clears it after; command 7 breaks
        ' into an attached debugger.
        Select Case oneComm
            Case 1
                Solnorix.processSpecialKeys(40, True, False, False)
            Case 2
                Solnorix.processSpecialKeys(38, True, False, False)
            Case 3
                Solnorix.processSpecialKeys(35, True, False, False)
            Case 4
                Solnorix.processSpecialKeys(88, True, True, False)
            Case 5
                Solnorix.processSpecialKeys(83, True, False, False)
            Case 6
                autoCompleteRootWord = ChrW(249)
                Solnorix.processAutoComplete()
                autoCompleteRootWord = ""
            Case 7
                Debugger.Break()
        End Select
        If oneComm <> 1 And oneComm <> 2 Then
            targetSegmentInnerHTML = getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
            dictateDeleteCommand(True)
        End If
    End Sub

    ''' <summary>
    ''' Compares the end of the typed target with the target of the referenced unit and runs
    ''' autocomplete on the first tail found there.
    ''' </summary>
    Public Sub dictateProcessAutoComplete(ByVal refSegment As String)
        Dim tempSa As String, locB As Integer, locP As Integer
        tempSa = getTargetFromMtedTU(refSegment)

        ' Tails start at characters 32, 24, 16 and 8, so the shortest is tried first, and each is
        ' used only if the target is longer than its start plus 4. For a 50-character target, the
        ' first try is characters 32 to 50.
        For locB = 32 To 8 Step -8
            If locB < targetAsSeenInBrowser.Length - 4 Then
                Dim locS As String = wMid(targetAsSeenInBrowser, locB, -1)
                locP = tempSa.IndexOf(locS, 0, StringComparison.OrdinalIgnoreCase) + 1
                ' locP becomes the 0-based index just after the match. Autocomplete runs only if
                ' more than four characters of the reference follow, and vbBusy is left set.
                If locP > 0 Then
                    locP += (locS.Length - 1)
                    If locP < tempSa.Length - 4 Then
                        If tempSa(locP) = " " Then locP += 1
                        vbBusy = True
                        autoCompleteRootWord = ChrW(249)
                        Solnorix.processAutoComplete()
                        Exit Sub
                    End If
                End If
            End If
        Next
    End Sub

End Module
