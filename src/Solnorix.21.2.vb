' Runs a concordance search, keeps the segment editor's HTML in order and handles deferred
' keystrokes for the main translation form. All of this works through form-wide fields rather than
' parameters. runCatConcordance points the shared reading state (fileChannel, dataBlock,
' tuSourceIdx, entry tags, block size) at the mtFnnb channel and collects matches from a filtered
' file and an optional remote memory into strBuild1. It renders them as an HTML table, with
' highlightTerm marking the search words, and then puts the reading state back. repairHTMLsegment
' normalizes the target segment's HTML and writes it back through page scripts, while
' processTimedKeyCode runs timer-deferred keys and uses amongPlaceables to decide whether the
' autocomplete grid stays up.
Imports System.Text
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Runtime.InteropServices
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Drawing.Text

Partial Public Class Solnorix

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rendering needs conc to hold the split search words. Only the input-box branch below
    ''' refreshes conc, so in the bus-form branch it keeps whatever value it already had.
    ''' </summary>
    Public Sub runCatConcordance()
        Try

            Dim IdxOfFirstSegment, Idx, XXX As Integer, wrkRow As String = "", wrkTU As String = "", wrkSingleBlockPtr As String = "", tmResult As String
            Dim concStyleLeft As String
            Dim concStyleSource As String
            Dim concStyleTarget As String
            Dim sourceIdx, targetIdx As Integer

            ' The column indexes are saved so they can be restored after the concordance switches
            ' them to 4 and 6, the source and target fields of the tab-separated result rows.
            sourceIdx = tuSourceIdx
            targetIdx = tuTargetIdx
            ' Three cell styles are built for each result: a gray label cell, then source and
            ' target cells in the editor's source and 100% target background colors. Each style
            ' starts by closing the previous row, so rows can simply be appended one after
            ' another.
            concStyleLeft = "</td></tr><tr><td style="" color:" & htmlColor(concordanceGrayColor) & ";"">"
            catClipText = grabSelectedTerm()
            concStyleSource = "</td></tr><tr><td style=""background-color:" & htmlColor(editorSourceColorBack) & "; color:" & editorHTMLforecolor & ";"">"
            concStyleTarget = "</td></tr><tr><td style=""background-color:" & htmlColor(editorTarget100ColorBack) & "; color:" & editorHTMLforecolor & ";"">"

            ' With the bus form already up, the words come from an input box prefilled with the
            ' last search, or a sample phrase when that is under 2 characters. An answer under 3
            ' characters cancels. Otherwise the bus form is opened to collect the search.
            If busFormShown Then
                If catTestConcordance.Length < 2 Then catTestConcordance = "the and width"
                inputBoxDefault = catTestConcordance
                WfMessageBox("Provide a few common words", 1, "INPUTConcordance search")
                If inputBoxDefault.Length < 3 Then Exit Sub
                catTestConcordance = inputBoxDefault
                findConc(fileChannel) = catTestConcordance
                ' The words are split on single spaces, so "the and width" yields three terms,
                ' each highlighted separately later.
                conc = findConc(fileChannel).Split(" "c)
            Else
                showBusForm("CATconcordance")
            End If

            ' A busformReturn of 2 cancels, and so does an empty search. Both stop before any
            ' shared state is changed.
            If busformReturn = 2 Or findConc(fileChannel).Length < 1 Then Exit Sub

            ' The active channel's buffers and block pointer are copied here and written back at
            ' the end, because the steps in between reassign these shared fields.
            wrkRow = dataBlock
            wrkTU = singleBlock
            wrkSingleBlockPtr = singleBlockPtr

            ' The mtFnnb channel is set up as an 11-column result grid starting at pointer 1. Its
            ' entries are delimited by the w10 character instead of trans-unit tags.
            dgvColumnCount(mtFnnb) = 11
            fnPtr(mtFnnb, 3) = 1
            fnPtr(mtFnnb, 5) = 0
            fnPtr(mtFnnb, 6) = 0

            tuSourceIdx = 4
            tuTargetIdx = 6
            startEntryTag = w10
            endEntryTag = w10

            ' Search options and language codes are copied from the active channel, so the search
            ' on mtFnnb uses the same words and settings.
            findConc(mtFnnb) = findConc(fileChannel)
            concordanceIndex(mtFnnb) = concordanceIndex(fileChannel)
            findConcExact(mtFnnb) = findConcExact(fileChannel)

            flObject(mtFnnb).bSourceLang = flObject(fileChannel).bSourceLang
            flObject(mtFnnb).b2SrcLng = flObject(fileChannel).b2SrcLng

            flObject(mtFnnb).bTargetLang = flObject(fileChannel).bTargetLang
            flObject(mtFnnb).b2TrgLng = flObject(fileChannel).b2TrgLng
            ' Filter type 2 and a 180000 block size apply during the scan. Both are reset in the
            ' cleanup below.
            typeOfFilter(mtFnnb) = 2
            fileBlockSize = 180000
            dataBlock = ""
            singleBlock = ""

            Dim OldFileNumber As Integer

            OldFileNumber = fileChannel
            ' strBuild1 starts as a single space, so the later length tests (10 or more) pass only
            ' once real results have been added.
            strBuild1 = New StringBuilder(" ")

            ' The local search runs only when mtFnnb has a file name. fileChannel points at mtFnnb
            ' while runFilterOnFile runs and is put back from OldFileNumber later.
            If fileName(mtFnnb, 0).Length > 0 Then
                fileChannel = mtFnnb
                runFilterOnFile()
            End If

            ' For the remote lookup, the channel is restored first so findConc(fileChannel) reads
            ' the user's search. mtChannel is borrowed for the connection and restored afterwards.
            ' The remote result is appended after a w1310 separator when local results exist;
            ' otherwise it replaces the placeholder.
            If catRemoteTM.Length > 0 And catRemoteTMactive Then
                fileChannel = OldFileNumber
                Dim mtChannelSave = mtChannel
                mtChannel = getFileNumberToDisk()
                ' A connection is opened only when the channel has no HTTP client yet. The channel
                ' number is fetched again after opening.
                If flObject(mtChannel).bHttpClient Is Nothing Then openWFSconnection()
                mtChannel = getFileNumberToDisk()
                tmResult = postCommandWFR(15, findConc(fileChannel))
                If strBuild1.Length > 10 Then
                    strBuild1 = New StringBuilder(strBuild1.ToString & w1310 & tmResult)
                Else
                    strBuild1 = New StringBuilder(tmResult)
                End If
                mtChannel = mtChannelSave
            End If

            ' A length under 10 means neither source added a usable row.
            If strBuild1.Length < 10 Then
                WfMessageBox("Sorry, nothing found for " & findConc(fileChannel), 0, "+Tools")
            Else
                ' The w10 characters are dropped, the text is split into rows on w13, and the rows
                ' are sorted before the table is built.
                thisEntry = strBuild1.ToString.Replace(w10, "")
                zh = thisEntry.Split(CType(w13, Char))
                Array.Sort(zh)
                thisEntry = htmlHeader & "</head>"
                thisEntry &= bodyHTML & "<table id=""docTable"" style="" width:100%;""><tr><td>"

                Dim filterTabLeftMargin As String = "<div style=""overflow: hidden; height:100%; display:inline-block; position:relative;"">"

                For IdxOfFirstSegment = 0 To zh.Length - 1
                    If zh(IdxOfFirstSegment) IsNot Nothing Then
                        ' Everything from the w03 character on is cut off. Substring(0, Idx - 1)
                        ' also drops the character just before it, and a w03 at positions 0 to 2
                        ' leaves the row unchanged.
                        Idx = zh(IdxOfFirstSegment).IndexOf(CChar(w03))
                        If Idx > 2 Then zh(IdxOfFirstSegment) = zh(IdxOfFirstSegment).Substring(0, Idx - 1)
                        ' A row counts only if it is longer than 7 characters and has a w09
                        ' character at or after position 7.
                        If zh(IdxOfFirstSegment).Length > 7 Then
                            If zh(IdxOfFirstSegment).IndexOf(w09, 7) > -1 Then
                                ' w09x12 is appended before the split on cTab, padding the field
                                ' list that the reads of fields 0, 1, 4 and 6 rely on. Rows with
                                ' an empty source or target are skipped.
                                tuFields = (zh(IdxOfFirstSegment) & w09x12).Split(cTab)
                                If tuFields(4).Length > 0 And tuFields(6).Length > 0 Then
                                    For XXX = 0 To conc.Length - 1
                                        ' concordanceIndex chooses where words are marked: 0 marks
                                        ' the source only, 1 the target only, 2 both. Any other
                                        ' value leaves the row unmarked.
                                        Select Case concordanceIndex(fileChannel)
                                            Case 0
                                                highlightTerm(tuFields(4), conc(XXX))
                                            Case 1
                                                highlightTerm(tuFields(6), conc(XXX))
                                            Case 2
                                                highlightTerm(tuFields(4), conc(XXX))
                                                highlightTerm(tuFields(6), conc(XXX))
                                        End Select

                                    Next
                                    ' Each result becomes four rows. The first is a label (field 0
                                    ' from its second character, a tilde, then field 1), then the
                                    ' source row, the target row and a blank spacer row.
                                    thisEntry &= concStyleLeft & wMid(tuFields(0), 2) & " ~ " & tuFields(1)
                                    thisEntry &= concStyleSource & filterTabLeftMargin & tuFields(4) & "</div>"
                                    thisEntry &= concStyleTarget & filterTabLeftMargin & tuFields(6) & "</div>"
                                    thisEntry &= "</td></tr><tr><td>&nbsp;</td></tr>"
                                End If
                            End If
                        End If
                    End If
                Next IdxOfFirstSegment
                thisEntry &= "</table></div></body></html>"

                ' Internal tags are converted to XLIFF form. If any lessThan markup remains, it is
                ' turned into input elements for display.
                thisEntry = catTool.convertWFCtagsToXLIFF(thisEntry)
                If thisEntry.IndexOf(lessThan) > -1 Then
                    thisEntry = convertXLIFFtagsToInputs(thisEntry)
                End If

                ' Events are re-enabled before the Concordance form appears. An existing window is
                ' refreshed and brought to the front; a new one is sized to match the DGV grid.
                blockEvents = False
                If Concordance.IsHandleCreated Then
                    Concordance.formRefresh()
                    Concordance.BringToFront()
                Else
                    Concordance.Show()
                    Concordance.Height = DGV.Height
                    Concordance.Width = DGV.Width
                    Concordance.Refresh()
                End If

            End If

            ' At this point fileChannel is mtFnnb if only the local search ran, or the original
            ' channel if the remote lookup ran. This line clears the filter type of that channel.
            typeOfFilter(fileChannel) = 0

            fileChannel = OldFileNumber

            dataBlock = wrkRow
            singleBlock = wrkTU
            singleBlockPtr = wrkSingleBlockPtr
            ' savedEOF and strBuildFilter are rebuilt from the restored channel and block pointer.
            savedEOF = flObject(fileChannel).bFileLenChars

            strBuildFilter = New StringBuilder(singleBlockPtr)

            ' Most of these are reset to fixed trans-unit values (3 grid columns, trans-unit tags,
            ' a 20000000 block size). Only the two column indexes come from saved copies.
            dgvColumnCount(fileChannel) = 3
            tuSourceIdx = sourceIdx
            tuTargetIdx = targetIdx
            startEntryTag = "<trans-unit"
            endEntryTag = "</trans-unit>"
            startOfSeg = "<source"
            fileBlockSize = 20000000
        Catch ex As Exception
            debugSub(ex)
        End Try
    End Sub 'runCatConcordance

    ''' <summary>
    ''' Wraps each qualifying occurrence of theTerm in theSeg with a span of class hl, working in
    ''' 1-based positions where A is 0 when nothing is found. Exact mode uses ordinal whole-word
    ''' matching; otherwise any case-insensitive substring counts. The highlight runs from the match
    ''' start to the next space or "&amp;", or to the segment end, so a partial match marks the rest
    ''' of the word.
    ''' </summary>
    Public Sub highlightTerm(ByRef theSeg As String, theTerm As String)
        Try
            Dim A As Integer, XXX As Integer

            ' Empty terms, such as those produced by double spaces in the search, are skipped.
            If String.IsNullOrEmpty(theTerm) Then Exit Sub

            If findConcExact(fileChannel) Then
                A = instrWholeWord(1, theSeg, theTerm, StringComparison.Ordinal)
            Else
                A = theSeg.IndexOf(theTerm, 0, StringComparison.OrdinalIgnoreCase) + 1
            End If

            While A > 0
                ' XXX is the 1-based position of the next space at or after the match, and y is
                ' the next "&". Whichever of the two is found first ends the highlight.
                XXX = theSeg.IndexOf(" ", A - 1) + 1
                Dim y As Integer = theSeg.IndexOf("&", A - 1) + 1
                If (y > 0 And y < XXX) Or (XXX = 0) Then XXX = y
                ' A match that is not at the very start must follow a character listed in
                ' RightWordBorder. Otherwise it is not wrapped, but the search still continues
                ' from XXX.
                If A > 1 Then
                    If RightWordBorder.IndexOf(theSeg.Substring(A - 2, 1)) = -1 Then
                        A = 0
                    End If
                End If
                If XXX = 0 Then XXX = theSeg.Length + 1

                ' Example: for "a cat sat" and the term "cat", A is 3 and XXX is 6. If the space
                ' before "cat" is in RightWordBorder, the result is "a <span class=hl>cat</span>
                ' sat".
                If (A > 0) And (XXX > A) Then
                    theSeg = theSeg.Substring(0, A - 1) & "<span class=hl>" &
                    theSeg.Substring(A - 1, XXX - A) & "</span>" & theSeg.Substring(XXX - 1)
                    ' The two tags add 22 characters. Adding 20 moves the next search start
                    ' (0-based 25 in the example) to the "n" of "</span>", past the wrapped word,
                    ' so the same word is not matched again.
                    XXX += 20
                End If
                If findConcExact(fileChannel) Then
                    A = instrWholeWord(XXX, theSeg, theTerm, StringComparison.Ordinal)
                Else
                    A = theSeg.IndexOf(theTerm, XXX - 1, StringComparison.OrdinalIgnoreCase) + 1
                End If
            End While

        Catch ex As Exception
            debugSub(ex)
        End Try

    End Sub 'highlightTerm

    ''' <summary>
    ''' Toggles the filter view of the current channel. If finalizeCell returns True, the toggle
    ''' does not happen.
    ''' </summary>
    Private Sub Button1_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Button1.MouseUp

        If finalizeCell(False) Then Exit Sub

        HideModeless()
        dgvKeyPressed = False

        ' Leaving a filter maps the first filtered row (fnPtr column 0) through linePtr into
        ' backFromFilter, keeps that row's grid source text, resets the single block and clears
        ' the filter type.
        If FilterIsApplied(fileChannel) <> 0 Then
            Dim wJ = fnPtr(fileChannel, 0)
            backFromFilter = linePtr(wJ, 0)
            ' The row text is read only when the row index is below dgvRowCount.
            If wJ < dgvRowCount And tuSourceIdx < DGV.Columns.Count Then
                backFromFilterText = DGV.Rows(wJ).Cells(gridSourceIdx).Value.ToString
            End If
            resetsingleBlock()
            typeOfFilter(fileChannel) = 0
        Else
            ' Turning the filter on sets FilterIsApplied to 1. The single block is reset unless
            ' isFilteredFile reports 2.
            FilterIsApplied(fileChannel) = 1
            If isFilteredFile(False) <> 2 Then resetsingleBlock()
            backFromFilter = 0
        End If

        redrawEditor()
        updateStatusBar()

    End Sub

    ''' <summary>
    ''' On first display with no rows loaded, OpenAnyFile runs and the bus-form flag is cleared.
    ''' </summary>
    Private Sub Solnorix_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

        If dgvRowCount < 1 Then
            OpenAnyFile()
            setActiveControl(False)
            busFormShown = False
        End If

    End Sub 'Solnorix_Shown

    ''' <summary>
    ''' Enter and Escape are suppressed here so they do not reach the edit box itself; their actions
    ''' run in KeyUp.
    ''' </summary>
    Private Sub gridEditBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles gridEditBox.KeyDown

        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
        End If
        If e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
        End If

    End Sub

    Private Sub gridEditBox_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles gridEditBox.KeyUp


        ' dgvKeyPressed makes this handler skip exactly one KeyUp after the flag is set elsewhere,
        ' and the handler clears the flag itself.
        If dgvKeyPressed Then
            dgvKeyPressed = False
            Exit Sub
        End If

        If e.KeyCode = Keys.Enter Then
            editedCellText = gridEditBox.Text
            ' The "⚬" symbol is replaced by w160 in both the edited text and the original text, so
            ' the comparison below sees both in the same form.
            decodeUnprintables(editedCellText)
            ReplaceIfFound(editedCellText, "⚬", w160, 0)
            ReplaceIfFound(thisCellText, "⚬", w160, 0)

            trimWhiteSpaces(editedCellText, "", 0)
            ' Only changed text is escaped and committed through afterEditEntry, followed by a
            ' page redraw. Unchanged text just closes the box.
            If editedCellText <> thisCellText Then
                editedCellText = escapeXML_HTML(editedCellText)
                afterEditEntry(True)
                displayEditorPage(True, False)
            End If

            ' Enter and Escape end the same way: restore the selection color, hide the box, resume
            ' display, update the UI and reset dgvCellEditing. Escape commits nothing.
            DGV.DefaultCellStyle.SelectionBackColor = gridSelectionBackColor
            gridEditBox.Visible = False
            suspendDisplay = False
            catShowHideUI()
            setActiveControl(False)
            dgvCellEditing = 0
        End If 'keycode enter

        If e.KeyCode = Keys.Escape Then
            DGV.DefaultCellStyle.SelectionBackColor = gridSelectionBackColor
            gridEditBox.Visible = False
            suspendDisplay = False
            catShowHideUI()
            setActiveControl(False)
            dgvCellEditing = 0
        End If 'keycode Escape

    End Sub 'gridEditBox_KeyUp

    ''' <summary>
    ''' Rewrites a segment's HTML in place and, if anything changed, pushes it back into the
    ''' browser's "segment" element with the caret saved. An empty argument means the segment is
    ''' read from WebBrowserTarget. A non-empty argument only has its links processed and then
    ''' returns early.
    ''' </summary>
    Public Sub repairHTMLsegment(ByRef thisSegment As String)
        Dim A As Integer, wrkV As Integer = 0, wrkV2 As Integer = 0, wrkSegment = "", wrkText As String = ""
        Dim wrkTag As String
        Dim wrkFlag As Integer = 0, wrkStart As Integer = 0, wrkLen As Integer = 0, tagPos As Integer
        Dim wrkNewTag As String = ""

        ' isRepairing blocks re-entry while a repair runs. It is cleared on both exit paths after
        ' this point, including after an exception.
        If isWYSIWYG Or isRepairing Then Exit Sub
        isRepairing = True

        Dim hasChanged As Boolean

        Try

            If thisSegment.Length < 1 Then
                thisSegment = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
            Else
                wrkFlag = -16 'serves as a flag to indicate that segment to be repaired is not from the Browser
            End If

            ' Each <a> element with an href is replaced by the string grabTagIfHasAttribute
            ' returns, with everything through "mailto:" removed. The loop runs while the grabbed
            ' element exceeds 10 characters and A stays positive.
            If thisSegment.IndexOf("<a ", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                wrkSegment = grabPairedTag(thisSegment, "<a", A, 1, False)
                While wrkSegment.Length > 10 And A > 0
                    wrkText = grabTagIfHasAttribute(wrkSegment, "<a", " href=", True, 1)
                    wrkV = wrkText.IndexOf("mailto:") + 1
                    If wrkV > 0 Then wrkText = wMid(wrkText, wrkV + 7)
                    thisSegment = wReplace(thisSegment, wrkSegment, wrkText, 0, 0, 0)
                    hasChanged = True
                    A += 1
                    wrkSegment = grabPairedTag(thisSegment, "<a", A, 1, False)
                End While
            End If

            ' Caller-supplied segments stop here; the dictation, tag and table steps apply only to
            ' the browser segment.
            If wrkFlag = -16 Then
                isRepairing = False
                Exit Sub
            End If

            ' Only the first matching spoken punctuation command in dicCommands rows 15 to 50 is
            ' applied per call. The scan also stops at the first row whose replacement is empty.
            If dictationMode Then
                'insert punctuation signs dictated as " period "
                A = 15
                While (dicCommands(A, 1).Length > 0)
                    If ",;:.!?".IndexOf(dicCommands(A, 1)) > -1 Then
                        If thisSegment.IndexOf(dicCommands(A, 0), 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                            thisSegment = wReplace(thisSegment, dicCommands(A, 0), dicCommands(A, 1), 0, 0, 1)
                            hasChanged = True
                            Exit While
                        End If
                    End If
                    A += 1
                    If A > 50 Then Exit While
                End While

                If thisSegment.IndexOf(" ") = 0 Then
                    thisSegment = thisSegment.Substring(1)
                    hasChanged = True
                End If
                ' Spaces before commas are marked with w05 instead of being deleted, so the comma
                ' positions used by this scan stay valid. The marks are removed in a single pass
                ' after the loop.
                A = thisSegment.IndexOf(",")
                While (A > -1)
                    If A > 1 Then
                        If thisSegment.Substring(A - 2, 1) = " " Then
                            writeToString(thisSegment, A - 1, 1, w05)
                        End If
                    End If
                    ' An uppercase letter two characters after a comma is lowercased unless
                    ' docSourceRaw contains a space plus the four characters after the comma. For
                    ' example, in "yes, The" the "T" is lowercased unless that text appears in the
                    ' source.
                    If A < thisSegment.Length - 3 Then
                        If listOfLetters.ToUpper.IndexOf(thisSegment(A + 2)) > -1 Then 'not followed by lowercase word
                            wrkText = " " & thisSegment.Substring(A + 1, 4)
                            If (docSourceRaw.IndexOf(wrkText) = -1) Then 'not a proper noun
                                writeToString(thisSegment, A + 3, 1, thisSegment.Substring(A + 2, 1).ToLower) 'make preposition lowercase
                            End If
                            hasChanged = True
                        End If
                    End If
                    A = thisSegment.IndexOf(",", A + 1)
                End While
                If thisSegment.IndexOf(w05) > -1 Then
                    thisSegment = thisSegment.Replace(w05, "")
                    hasChanged = True
                End If
            End If 'dictationMode

            ' Short lessThan to moreThan runs are wrapped in non-editable buttons. This happens
            ' only when some lessThan is followed by a digit from 1 to 9, and at most 99
            ' occurrences are examined.
            If thisSegment.IndexOf(lessThan) > -1 Then
                If thisSegment Like "*" & lessThan & "[1-9]*" Then 'avoid highlighting symbols like "<50ppm"
                    wrkTag = "<button id=""tùù"" contenteditable=""false"">''</button>"
                    A = thisSegment.IndexOf(lessThan)
                    wrkV2 = 0
                    While (A > -1) And (wrkV2 < 99)
                        wrkNewTag = ""
                        wrkV = thisSegment.IndexOf(moreThan, A)
                        ' A run qualifies when the moreThan starts less than 4 characters after
                        ' the lessThan, and the window of up to 8 characters starting 4 before it
                        ' holds no literal ">". The button id is "t" plus the loop counter, so the
                        ' ids count examined occurrences, not wrapped ones.
                        If (wrkV > A) And (wrkV < A + 4) Then
                            wrkStart = wrkV - 4
                            If wrkStart < 0 Then wrkStart = 0
                            If wrkStart + 7 < thisSegment.Length Then
                                wrkLen = 8
                            Else
                                wrkLen = thisSegment.Length - wrkStart
                            End If
                            If (thisSegment.Substring(wrkStart, wrkLen).IndexOf(">") = -1) Then
                                wrkNewTag = thisSegment.Substring(wrkStart, wrkLen)
                                wrkNewTag = wrkTag.Replace("''", thisSegment.Substring(A, wrkV - A + 1))
                                wrkNewTag = wrkNewTag.Replace("ùù", CStr(wrkV2))
                                thisSegment = thisSegment.Substring(0, A) & wrkNewTag & thisSegment.Substring(wrkV + 1)
                                hasChanged = True
                            Else
                                wrkNewTag = ""
                            End If
                            wrkV = 0
                        End If
                        wrkV2 += 1
                        ' The scan resumes after the inserted button, or 2 characters further when
                        ' nothing was wrapped, searching from one position before that point.
                        If wrkNewTag.Length > 2 Then
                            A = A + wrkNewTag.Length
                        Else
                            A = A + 2
                        End If
                        If A < thisSegment.Length Then
                            A = thisSegment.IndexOf(lessThan, A - 1)
                        Else
                            A = -1
                        End If
                    End While
                End If
            End If

            ' StartFragment and EndFragment are the comment markers of the Windows HTML clipboard
            ' format, and they are removed from pasted content.
            If thisSegment.IndexOf("<!--StartFragment-->") > -1 Then
                thisSegment = thisSegment.Replace("<!--StartFragment-->", "")
                ReplaceIfFound(thisSegment, "<!--EndFragment-->", "", 0)
                hasChanged = True
            End If

            ' Each table is replaced by the content of its first cell, from after the first "<td"
            ' tag's ">" to the next "</td>". tagPos is reset so the first table is always taken
            ' next. A table with an empty first cell stays as it is, and the 16-pass limit then
            ' ends the loop.
            If thisSegment.IndexOf("<table", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                wrkV2 = 0
                tagPos = 0
                wrkSegment = grabPairedTag(thisSegment, "<table", tagPos, 1, False)
                While wrkSegment.Length > 0 And wrkV2 < 16
                    wrkV = instrTag(1, wrkSegment, "<td", 1, False)
                    A = 0
                    If wrkV > 0 Then wrkV = wrkSegment.IndexOf(">", wrkV - 1) + 1
                    If wrkV > 0 Then A = wrkSegment.IndexOf("</td>", wrkV - 1, StringComparison.OrdinalIgnoreCase) + 1
                    If A > wrkV + 1 Then
                        thisSegment = wReplace(thisSegment, wrkSegment, wMid(wrkSegment, wrkV + 1, A - wrkV - 1), 0, 0, 1)
                        hasChanged = True
                    End If

                    wrkV2 += 1
                    tagPos = 0
                    wrkSegment = grabPairedTag(thisSegment, "<table", tagPos, 1, False)
                End While
            End If

            ' Divs are unwrapped down to the text before their first "</div>". wrkV2 is both the
            ' count passed to grabPairedTag and the loop limit. It takes the values 1, 5, 9 and
            ' 13, so at most four divs are unwrapped, and the loop also ends at the first div that
            ' cannot be unwrapped.
            If thisSegment.IndexOf("<div", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                wrkV2 = 1
                tagPos = 0
                wrkSegment = grabPairedTag(thisSegment, "<div", tagPos, wrkV2, False)
                While wrkSegment.Length > 0 And wrkV2 < 16
                    wrkV = wrkSegment.IndexOf(">") + 1
                    A = wrkSegment.IndexOf("</div>", wrkV - 1, StringComparison.OrdinalIgnoreCase) + 1
                    If wrkV > 0 And A > wrkV + 1 Then
                        thisSegment = wReplace(thisSegment, wrkSegment, wMid(wrkSegment, wrkV + 1, A - wrkV - 1), 0, 0, 0)
                        hasChanged = True
                    Else
                        Exit While
                    End If

                    wrkV2 += 4
                    tagPos = 0
                    wrkSegment = grabPairedTag(thisSegment, "<div", tagPos, wrkV2, False)
                End While
            End If

            ' Whole HTML, STYLE, HEAD and SCRIPT elements are deleted together with their content,
            ' up to 16 of each kind.
            For Each wrkTag In "<HTML <STYLE <HEAD <SCRIPT".Split(" "c)
                If thisSegment.IndexOf(wrkTag, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    wrkV2 = 0
                    tagPos = 0
                    wrkSegment = grabPairedTag(thisSegment, wrkTag, tagPos, 1, False)
                    While wrkSegment.Length > 0 And wrkV2 < 16
                        thisSegment = wReplace(thisSegment, wrkSegment, "", 0, 0, 0)
                        hasChanged = True

                        wrkV2 += 1
                        tagPos = 0
                        wrkSegment = grabPairedTag(thisSegment, wrkTag, tagPos, 1, False)
                    End While
                End If
            Next

            ' Other tags are removed, except the button, span and input tags on the allow list.
            removeNonPlusToolsTags(thisSegment, hasChanged, ",<button,</button,<span,</span,<input,")
            If thisSegment.IndexOf(w13) > -1 Then
                ReplaceIfFound(thisSegment, w13, "", 0)
                hasChanged = True
            End If
            If thisSegment.IndexOf(w10) > -1 Then
                ReplaceIfFound(thisSegment, w10, "", 0)
                hasChanged = True
            End If

            ' A trailing space makes the page run its endOfSegNbsp script. A trailing ">" does the
            ' same, but only when osType is above 0 or a debugger is attached.
            If thisSegment.Length > 0 Then
                If thisSegment.LastIndexOf(" ") = thisSegment.Length - 1 Then
                    myInvokeScript("endOfSegNbsp", False, "")
                End If
            End If
            If thisSegment.Length > 2 And (osType > 0 Or isDebugger) Then
                If ">".IndexOf(thisSegment(thisSegment.Length - 1)) > -1 Then
                    myInvokeScript("endOfSegNbsp", False, "")
                End If
            End If
            ' The caret is read before the rewrite: it arrives 1-based from the script and is
            ' stored 0-based, never below 0. The new HTML is then set through
            ' updateSegmentInnerHTML, and timerFunctionNumber is left at -23 for the timer.
            If hasChanged Then
                If WebBrowserTarget.Document.GetElementById("segment") IsNot Nothing Then
                    wrkText = myInvokeScript("getCaret", True, "")
                    sCaret = wIntVal(wrkText) - 1
                    If sCaret < 1 Then sCaret = 0
                    myInvokeScript("updateSegmentInnerHTML", False, thisSegment)
                    timerFunctionNumber = -23
                End If
            End If

        Catch ex As Exception
            debugSub(ex)
        End Try

        isRepairing = False

    End Sub 'repairHTMLsegment

    ''' <summary>
    ''' Sends a Backspace only when the last character to the left of the caret equals theChar.
    ''' Nothing happens when there is no text to the left.
    ''' </summary>
    Public Sub webDeleteCharacterBeforeCursorIf(theChar As String)

        getTextLeftOfCaret()

        If textLeftOfCaret.Length > 0 Then
            If CStr(textLeftOfCaret.Chars(textLeftOfCaret.Length - 1)) = theChar Then
                mySendKeys("{BACKSPACE}", False)
                setActiveControl(True)
            End If
        End If
    End Sub 'webDeleteCharacterBeforeCursorIf

    ''' <summary>
    ''' Returns True when the autocomplete grid should stay up. That is the case when a capitalized
    ''' root is absent from the source, or appears where the match's own first character is in
    ''' LeftWordBorder. Otherwise a root of 1 or 2 characters counts only if a glossary candidate
    ''' list longer than 4 characters contains w04 followed by the root, ignoring case; a null root
    ''' is treated as empty and returns False.
    ''' </summary>
    Public Function amongPlaceables() As Boolean 'in the gloCandidates

        If autoCompleteRootWord Is Nothing Then autoCompleteRootWord = ""
        If autoCompleteRootWord.Length < 1 Then Return False

        ' Char.ToUpper also returns digits and punctuation unchanged, so roots starting with those
        ' take this branch too.
        If Char.ToUpper(autoCompleteRootWord.Chars(0)) = autoCompleteRootWord.Chars(0) Then
            'begins with capital letter: must be at the beginning of a word in the source
            Dim i As Integer = sourceAsSeenInBrowser.IndexOf(autoCompleteRootWord)
            If i = -1 Then
                Return True
            End If
            ' The loop stops before the last index, so a match that starts there is not examined.
            While i > -1 And i < sourceAsSeenInBrowser.Length - 1
                If LeftWordBorder.IndexOf(sourceAsSeenInBrowser.Chars(i)) > -1 Then
                    Return True
                End If
                i = sourceAsSeenInBrowser.IndexOf(autoCompleteRootWord, i + 1)
            End While
        End If
        'gloCandidates = source mentioned in the EXTERNAL GLOSSARY

        If autoCompleteRootWord.Length < 3 Then
            'only a 2 character match
            If gloCandidates(0) Is Nothing Then gloCandidates(0) = ""
            If gloCandidates(0).Length > 4 Then
                If gloCandidates(0).IndexOf(w04 & autoCompleteRootWord, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    Return True
                End If
            End If
            If gloCandidates(1) Is Nothing Then gloCandidates(1) = ""
            If gloCandidates(1).Length > 4 Then
                If gloCandidates(1).IndexOf(w04 & autoCompleteRootWord, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function 'amongPlaceables

    ''' <summary>
    ''' Shrinks the browser by one pixel, refreshes it and then restores the width, so the control
    ''' is both resized and repainted.
    ''' </summary>
    Public Sub refreshCompanion(ByVal theBrowser As WebBrowser)
        Dim w As Integer = theBrowser.Width
        theBrowser.Width -= 1
        theBrowser.Refresh()
        theBrowser.Width = w
    End Sub

    ''' <summary>
    ''' Runs keys that the timer deferred. Codes 38 and 40 (Up and Down) run at once with the timer
    ''' restarted at 149 ms. Codes from 1000 to 9999 are keys offset by 1000 that go through the
    ''' autocomplete checks and processMutedKeys, and 27 (Escape) is handled last.
    ''' </summary>
    Public Sub processTimedKeyCode()
        Dim savedFileNb As Integer, tmpX As Integer

        If " 38 40 ".IndexOf(" " & timedKeyCode & " ") > -1 Then
            ' mtChannel is saved around processSpecialKeys and restored afterwards. timedKeyCode
            ' ends as -2, so the later branches do not fire in this call.
            savedFileNb = mtChannel
            Timer1.Stop()
            timerIsStarted = False
            timerFunctionNumber = 0
            processSpecialKeys(timedKeyCode, True, False, False)
            vbBusy = False
            blockEvents = False
            isPcom = False
            timedKeyCode = 0
            Timer1.Interval = 149
            Timer1.Start()
            timerIsStarted = True
            mtChannel = savedFileNb
            timedKeyCode = -2
        End If
        If timedKeyCode > 999 And timedKeyCode < 10000 Then

            Timer1.Stop()
            timerIsStarted = False
            timerFunctionNumber = 0
            timedKeyCode -= 1000

            If DataGridView2.Visible Then
                'hide the autocomplete grid
                If DataGridView2.SelectedCells.Count > 0 Then
                    ' tmpX 0 keeps the grid, while 1 or 2 let an arrow key close it. Codes 31 to
                    ' 40 always end as 2, overriding the 1 set for acListType 2 or Right (39). For
                    ' example, Left (37) gives 2, which also refreshes the root from the page's
                    ' getLastTwoChars script.
                    tmpX = 0
                    If acListType = 2 Then tmpX = 1 'grid is up: shift+up must use the grid
                    If timedKeyCode = 39 Then tmpX = 1 'shift+Right: ONLY grid
                    If timedKeyCode > 30 And timedKeyCode < 41 Then tmpX = 2

                    If autoCompleteRootWord.Length < 1 Or tmpX = 2 Then
                        autoCompleteRootWord = myInvokeScript("getLastTwoChars", True, "").Trim
                    End If

                    savedFileNb = autoCompleteRootWord.Length
                    ' An empty root becomes "ÿ", so the last-character check below always has a
                    ' character to read.
                    If savedFileNb < 1 Then
                        autoCompleteRootWord = "ÿ"
                        savedFileNb = 1
                    End If
                    ' A root ending in "<", "/" or "*" keeps the grid, and so does Up or Down when
                    ' acListType is 1.
                    If "</*".IndexOf(autoCompleteRootWord.Chars(savedFileNb - 1)) > -1 Then
                        tmpX = 0
                    End If
                    If acListType = 1 And " 38 40 ".IndexOf(" " & timedKeyCode & " ") > -1 Then
                        tmpX = 0
                    End If

                    ' For arrow keys, the grid is hidden unless amongPlaceables returns True for
                    ' the current root.
                    If " 37 38 39 40 ".IndexOf(" " & timedKeyCode & " ") > -1 And tmpX > 0 Then
                        If Not amongPlaceables() Then
                            makeGridView2Visible(False, False)
                        End If
                    End If

                    ' Focus goes back to the target browser, and the grid's current cell is
                    ' remembered in dgvCell.
                    ActiveControl = WebBrowserTarget
                    WebBrowserTarget.Select()
                    If DataGridView2.CurrentCell IsNot Nothing Then
                        dgvCell.Y = DataGridView2.CurrentCell.RowIndex
                        dgvCell.X = DataGridView2.CurrentCell.ColumnIndex
                    End If
                End If

            End If 'displayautocompletegrid

            processMutedKeys(timedKeyCode)

            setActiveControl(True)
            vbBusy = False
            blockEvents = False
            isPcom = False
            timedKeyCode = 0
        End If 'keydown1000

        ' Escape first hides the autocomplete grid. Only when the grid is already hidden does it
        ' ask to close the segment unsaved, and Yes ends the translation and clears fileLastTU. In
        ' every case timerFunctionNumber becomes -37.
        If timedKeyCode = 27 Then
            If DataGridView2.Visible Then
                makeGridView2Visible(False, False)
            Else

                Timer1.Stop()
                timerIsStarted = False
                timerFunctionNumber = 0

                tmpX = showHelp(26, "Escape key pressed", "The Escape key in an opened segment~closes it without committing/saving it." &
                                    "~~Close this segment?", MsgBoxStyle.YesNo, "")
                If tmpX = MsgBoxResult.Yes Then
                    catTool.endTranslation()
                    fileLastTU = 0
                End If

            End If
            timerFunctionNumber = -37

        End If 'keydown 27
    End Sub 'processTimedKeyCode

End Class 'Solnorix
