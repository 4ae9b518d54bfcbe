Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the automatic pass picked by autoMode (1 fuzzy fill, 2 pretranslate, 3 commit all, 6
    ''' QA, 99 end of QA). Each pass handles one segment and moves down. The loop ends on cancel, on
    ''' the last line, or when the position stops advancing. After that, grid layout and the UI are
    ''' restored, the block is saved and the binary file is rewritten.
    ''' </summary>
    Public Sub loopSegments()
        Dim theFoundPosition, iLoop As Integer

        Dim whichSegmentsAreEmpty, sleepCounter As Integer
        sleepCounter = 0
        '
        blockEvents = False
        vbBusy = False
        dgvCellEditing = 0
        busformReturn = 5                 ' 5 = continue where you left off.
        If flObject(fileChannel).bStatus = 0 Then
            openBinaryFile(False)
        End If
        docSourceXLIFF = ""
        statusPrefix = ""
        fileLastTU = 0
        ProgressBar1.Visible = False
        LabelProgress.Visible = False
        For mtChannel = 0 To 19
            If isMTactive(mtChannel) Then
                MTtimer(mtChannel) = 0
                flObject(mtChannel).bDataReturn = Nothing
                MTstatus(mtChannel) = 1
            End If
            ' We may as well do this now.
            mtTUs(mtChannel) = ""
            tmTUs(mtChannel) = ""
        Next
        sourceAsSeenInBrowser = ""
        targetAsSeenInBrowser = ""
        '
        If WebBrowserTarget.Visible = True Then
            makeGridView2Visible(False, False)
            If autoMode = 2 Or autoMode = 3 Or autoMode = 6 Then
                ' In browser mode, modes 2, 3 and 6 return here without looping. This path also
                ' skips the progress-bar close and the save steps at the end of this method.
                finalizeCell(True)
                autoMode = 0
                Exit Sub
            End If
        Else
            fnPtr(fileChannel, 4) = 0
            ResultsGrid.RowTemplate.Height = uiFont.Size * 2.7
            ResultsGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False
            suspendDisplay = False
            If autoMode <> 1 Then
                displayEditorPage(False, False)             ' call to add the "-" prefix.
            End If

            theFoundPosition = 0
            If autoMode = 2 Or autoMode = 3 Or autoMode = 6 Then
                blockEvents = False
                vbBusy = False
                scrollToStart()
                theFoundPosition = 1
            End If

            ' Translate to fuzzy (1) loads the row it starts on, so that row is tried too.
            If Not autoMode = 6 Then
                enterCellEdit()
            Else
                If theFoundPosition = 0 And Not autoMode = 1 Then scrollToStart()
            End If
            Refresh()
        End If
        '
        If autoMode = 1 Then
            ResultsGrid.Select()
            ResultsGrid.Focus()
            waitMilliSeconds(1, True)
        End If
        Do
            '
            suspendDisplay = True
            vbBusy = False                       ' allows rowEnter method to enact.
            ' Position before this pass moves down. It is compared after the arrow-down below to
            ' tell whether the pass advanced.
            whichSegmentsAreEmpty = fnPtr(fileChannel, 9)
            '
            If autoMode = 99 Then ' This is the end of Concord QA. 
                resetTwoDimStringArray(tagList, 0)
                resetTwoDimStringArray(regularTags, 0)
                resetTwoDimStringArray(tagList, 100)
                resetStringArray(tmTUs, -1, False)
                resetStringArray(mtTUs, -1, False)
                tmTUs(21) = ""         ' We want to ensure that both of the entries are "" - regardless of how many arguments were sent to resetStringArray.
                mtTUs(21) = ""         ' We want to ensure that both of the entries are "" - regardless of how many arguments were sent to resetStringArray.
                tmTUs(22) = ""         ' We want to ensure that both of the entries are "" - regardless of how many arguments were sent to resetStringArray.
                mtTUs(22) = ""         ' We want to ensure that both of the entries are "" - regardless of how many arguments were sent to resetStringArray.
                resetStringArray(foundEntries, -1, False)              ' clean up.
            End If
            '
            gloCandidates(0) = w04
            gloCandidates(1) = w04
            '
            qagloCandidates = ""                         ' we want clean start
            catListOfTMmatches = ""                      ' and we want to start an entirely new list of TMs each time
            catListOfTargets = w05
            catFoundTUs = 0
            acDoubleHeight = 0
            catTopRatedTU = 0
            '
            If autoMode = 6 Then                                          ' the ‘optimize as I go’ approach 
                currentSegmentID = ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(0).Value.ToString
                sourceAsSeenInBrowser = ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(gridSourceIdx).Value.ToString           ' grab the current source
                targetAsSeenInBrowser = ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(gridTargetIdx).Value.ToString           ' grab the current target
                If sourceAsSeenInBrowser.IndexOf(w13) > -1 Or targetAsSeenInBrowser.IndexOf(w13) > -1 Then
                    'If w13 is found in our segment, it is junk.- it was used for a specific tool within Heartsome TMEditor
                    ListReplace(sourceAsSeenInBrowser, w13 & "," & w10 & ":", 0)          ' clean up
                    ListReplace(targetAsSeenInBrowser, w13 & "," & w10 & ":", 0)          ' clean up
                End If
                sourceAsSeenInBrowser = sourceAsSeenInBrowser.Trim           ' This removes /cr and cleans up the string.
                targetAsSeenInBrowser = targetAsSeenInBrowser.Trim           ' This removes /cr and cleans up the string.
                oldQAtarget = targetAsSeenInBrowser                          ' we'll compare this later to make sure the user did not alter the translation during QA
                '
                qagloCandidates = ""                                         ' clean start
                ' get the glossary terms first
                ' build an array of founded words
                If qaVerifyTerminology Or qaVerifyProperNames Then getWordsFromString(sourceAsSeenInBrowser)

                If qaVerifyTerminology Then       ' do we want to verify terminology?
                    whichGlo = 0
                    Do                     ' loop through both glossaries and the TM
                        ' Minimal setup checks glossary 0 only, and only when catMinimalUsesGlo is
                        ' set. Otherwise a disabled glossary 1 is skipped and a disabled glossary
                        ' 2 ends the search.
                        If catMinimalSetup Then             ' check out of glossary setup
                            If catMinimalUsesGlo = False And whichGlo = 0 Then Exit Do
                            If whichGlo = 1 Then Exit Do
                        Else
                            If userUsesGlo1 = False And whichGlo = 0 Then whichGlo = 1
                            If userUsesGlo2 = False And whichGlo = 1 Then Exit Do
                        End If
                        '========================================================================================================================================
                        For iLoop = 0 To srcWords.Length - 1
                            ' Words of two characters or fewer are never looked up.
                            If srcWords(iLoop).Length > 2 Then
                                findWordInGlossary(iLoop)        ' build a list of targets for this word found in the source
                            End If
                        Next iLoop
                        whichGlo += 1
                    Loop Until whichGlo > 1
                End If
                '========================================================================================================================================
                runAllQA(False)
                autoMode = 6                                                 ' once through is enough
                ' Returns the line position to the start of the current segment after QA.
                fnPtr(fileChannel, 9) = linePtr(fnPtr(fileChannel, 0), 1)  ' back to the top of the segment
                scrollSmallDown()
            End If
            ' Translate to fuzzy tries the loaded row before it moves down, so its first pass stays.
            If autoMode = 4 Or autoMode = 2 Or autoMode = 3 Or (autoMode = 1 And sleepCounter > 0) Then
                processSpecialKeys(40, True, False, False)                          ' 40 = arrow down
                ' No movement alone ends the loop only when the status says end of file or
                ' fileLastTU is 2. Otherwise the next pass tries again.
                If fnPtr(fileChannel, 9) = whichSegmentsAreEmpty Then  ' if we're stuck in one place, we're done.
                    If statusPrefix.IndexOf("End of file!  ") > -1 Then Exit Do
                    If fileLastTU = 2 Then Exit Do                    ' fix the infinite loop.
                ElseIf fnPtr(fileChannel, 9) < whichSegmentsAreEmpty Then
                    If Not (autoMode = 1) Then Exit Do
                End If
            End If
            '
            If autoMode = 1 Then
                vbBusy = False
                ResultsGrid.Select()
                ResultsGrid.Focus()
                waitMilliSeconds(1, True)
                ' The three characters wMid takes from position 4 of the top TM entry are read as
                ' its score. A score below autoFuzzyThreshold, or a cancel (2), ends the fill.
                If wIntVal(wMid(tmTUs(0), 4, 3)) < autoFuzzyThreshold OrElse busformReturn = 2 Then
                    Exit Do
                Else
                    Dim thisTranslation As String = ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(2).Value.ToString
                    theFoundPosition = 0
                    ' A segment that already has a target is never overwritten. theFoundPosition
                    ' stays 0, so the block below is skipped.
                    If thisTranslation.Length < 1 Then
                        ' IndexOf returns -1 when w03 is missing, so this becomes 0 and the fill
                        ' is skipped.
                        theFoundPosition = tmTUs(0).IndexOf(w03) + 1
                        zh = wMid(tmTUs(0), theFoundPosition + 1, -1).Split(cTab)
                    End If
                    ' zh(6) is read below, so at least seven tab-separated fields are required.
                    If theFoundPosition > 0 And zh.Length > 6 Then

                        If zh.Length < 6 Then thisEntry = ""
                        If thisEntry Is Nothing Then thisEntry = ""
                        If thisEntry.Length < 2 Then theFoundPosition = 0
                        thisEntryBeforeEdit = thisEntry                  ' cache it
                        newTargetAsSeenInBrowser = convertWFCtagsToXLIFF(zh(6))  ' convert {12}tag{13}
                        ' A True result stops the whole run before anything is written to this
                        ' segment.
                        If verifyTags(False) Then Exit Do                          ' no widows, orphans or mis-matched TLF tags - line by line
                        insertTargetIntoThisEntry()
                        newTargetAsSeenInBrowser = removePlusToolsTags(newTargetAsSeenInBrowser)
                        If catShowNumbers = True Then
                            ' The target column shifts right by one when the number column is
                            ' shown.
                            theFoundPosition = 2
                        Else
                            theFoundPosition = 1
                        End If
                        setDGVcellValue(fnPtr(fileChannel, 0), theFoundPosition, newTargetAsSeenInBrowser)
                        updateLineInBlockAndDisk()
                    End If
                    ' The next pass moves down to the next row and loads it.
                End If
            End If
            suspendDisplay = False
            blockEvents = False
            vbBusy = False                       ' allows rowEnter method to enact.
            ' Repaints only on passes 0, 11, 22, and so on, to limit redraw cost on long files.
            If sleepCounter Mod 11 = 0 Then ResultsGrid.Refresh()

            suspendDisplay = False
            blockEvents = False
            vbBusy = False                       ' allows rowEnter method to enact.
            '
            If progressBarShown Then

                ' Updates at most once per minute-second key. For example, at 12:34:56 the key is
                ' "3456", and the update is skipped if timeStpProgress already holds it.
                If timeStpProgress.IndexOf(Date.Now.ToString("mmss")) + 1 = 0 Then
                    If flObject(fileChannel).bFileLenChars > 0 Then
                        ' Example: block pointer 4000 plus line offset 1000 in a 20000-character
                        ' file gives 25 (%). The zero-length check keeps this from dividing by
                        ' zero.
                        theFoundPosition = CInt((flObject(fileChannel).bBlockPointer + fnPtr(fileChannel, 9)) / flObject(fileChannel).bFileLenChars * 100)
                    Else
                        theFoundPosition = 0
                    End If
                    Dim progressText As String = "Line " & sleepCounter & "       " & theFoundPosition & "%"
                    refreshProgressBar(theFoundPosition, progressText)
                End If
            End If
            waitMilliSeconds(1, True)
            '
            '=====================================================================================================================================================================
            If busformReturn = 2 Or busformReturn = 7 Then       ' user cancelled the operation.
                If Not autoMode = 1 Then WfMessageBox("The operation was cancelled, but changes made before cancellation remain.", 0, "+Tools")
                ' -15 marks a cancel. The completion messages below check for it.
                sleepCounter = -15
                Exit Do
                '
            End If
            If weHitTheLastLine() Then
                endTranslation()
                fileLastTU = 0
                scrollToEnd(False)
                ResultsGrid.Refresh()
                ' -16 marks a normal finish at the last line.
                sleepCounter = -16
                Exit Do
            End If
            sleepCounter += 1
        Loop
        '
        If progressBarShown Then
            closeForm(My.Forms.progressBar)
            progressBarShown = False
        End If
        fnPtr(fileChannel, 4) = 1
        ResultsGrid.RowTemplate.Height = uiFont.Size * 2.7
        ResultsGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
        dgvCellEditing = 0
        displayEditorPage(True, False)          ' call to remove the - prefix.
        statusPrefix = ""
        WebBrowserTarget.Visible = False
        WebBrowserSource.Visible = False
        catShowHideUI()
        catSourceChars = 0
        '
        If autoMode = 1 Then
            autoMode = 0
            ' The synthetic key event is not sent after a cancel.
            If busformReturn <> 2 Then DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.Back Or Keys.Space Or Keys.Alt))

            busformReturn = 1
        End If

        ' autoMode 1 was already cleared above, so fuzzy fill never shows a completion message.
        If Not sleepCounter = -15 Then                           ' your editing session wasn't cancelled.
            If autoMode = 2 Then WfMessageBox("""Pretranslation"" has been completed", 0, "+Tools")
            If autoMode = 3 Then WfMessageBox("""Commit all"" has been completed", 0, "+Tools")
        End If
        ' Must come after the messages above, which read autoMode.
        autoMode = 0                                             ' we DON'T want to carry this notion forward!!!
        ' The dirty flag is raised only for this save and reset to 0 right after.
        catBlockIsDirty = 20
        saveBlockIfneeded(True)
        reWriteBinaryFile()
        catBlockIsDirty = 0
        suspendDisplay = False
        blockEvents = False
        vbBusy = False
    End Sub

    Public Sub setDGVcellValue(iRow As Integer, iCol As Integer, theValue As String)
        ' Out-of-range rows or columns are ignored without notice. A failed assignment is reported
        ' only when isDebugger is set.
        If iRow > -1 And iRow < dgvRowCount And iCol > -1 And iCol < ResultsGrid.Columns.Count Then
            Try
                ResultsGrid.Rows(iRow).Cells(iCol).Value = theValue
            Catch ex As Exception
                If isDebugger Then WfMessageBox("Error setting cell value", 0, "+Tools")
            End Try
        End If
    End Sub

    Public Sub updateOneRow()
        getTUfieldsReadyForDisplay()
        Try
            ' Writes to the current row, fnPtr(fileChannel, 0). The row Tag keeps the full entry
            ' alongside the displayed fields.
            ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(gridSourceIdx).Value = tuFields(tuSourceIdx)
            ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(gridTargetIdx).Value = tuFields(tuTargetIdx)
            ResultsGrid.Rows(fnPtr(fileChannel, 0)).Tag = thisEntry
        Catch ex As Exception
            If isDebugger Then WfMessageBox("Error cell value", 0, "+Tools")
        End Try
    End Sub

    ''' <summary>
    ''' theKey is ByRef. It is set to 0 when an arrow press past the first or last segment is
    ''' absorbed here, so the caller does not act on it.
    ''' </summary>
    Public Sub warnIfStartEndOfDocument(ByRef theKey As Integer)
        If statusPrefix.IndexOf("of file!  ") > -1 Or fileLastTU <> 0 Then
            If theKey = 40 Or theKey = 38 Then
                Dim stateOfPlay As Integer = 0      ' start with the assumption that the user did not press a key that moved the cursor after we moved to the last or first CELL
                ' fileLastTU 2 pairs with the down arrow at the last segment, and 1 with the up
                ' arrow at the first.
                If fileLastTU = 2 And theKey = 40 Then            ' 40 = down arrow key
                    stateOfPlay = 1
                End If
                If fileLastTU = 1 And theKey = 38 Then           ' 38 = up arrow key
                    stateOfPlay = 1
                End If
                If stateOfPlay = 1 Then
                    endTranslation()
                    ' The save hint appears only in manual mode, when moving down past the end,
                    ' and when the segment ID does not contain "1" in quotes.
                    If autoMode = 0 AndAlso currentSegmentID.IndexOf(Chr(34) & "1" & Chr(34)) + 1 = 0 AndAlso fileLastTU = 2 AndAlso Not theKey = 38 Then
                        statusPrefix = "If translation is complete, review your document; use " & ctrlKey & "+S to save the translated file. "
                    End If
                    theKey = 0
                    fileLastTU = 0
                End If
            End If
        End If
    End Sub

    Public Sub flashButton(theButton As Label)
        Dim initialButtonColor As System.Drawing.Color = theButton.BackColor
        ' The two saved values are used consistently below, so each dimension is restored to its
        ' own original value.
        Dim buttonHeight As Integer = theButton.Width
        Dim buttonWidth As Integer = theButton.Height
        theButton.BringToFront()
        ' Grows the label from 1x to 3x in 0.2 steps, then shrinks it back, repainting each step.
        For zz As Single = 1 To 3 Step 0.2
            theButton.Width = buttonHeight * zz
            theButton.Height = buttonWidth * zz
            waitMilliSeconds(1, True)
            theButton.Refresh()
        Next
        For zz As Single = 3 To 1 Step -0.2
            theButton.Width = buttonHeight * zz
            theButton.Height = buttonWidth * zz
            waitMilliSeconds(1, True)
            theButton.Refresh()
        Next
        ' Exact original size is set again, because Single steps may not land exactly on 1.
        theButton.Width = buttonHeight
        theButton.Height = buttonWidth
        theButton.BackColor = initialButtonColor
    End Sub

    Public Sub addTermsToGlossaries()
        '
        If tuFields(0).Length > 1 And tuFields(1).Length > 0 Then
            addTermsToGlossary()            ' this will add terms from the current segment to both glossaries
        End If

        If WebBrowserTarget.Visible = True Then           ' are we in Word mode?
            Dim preserveInnerHTML As String = getBrowserSegmentInnerHTML(WebBrowserTarget)
            Dim restorePrefill As Integer
            timedKeyCode = Keys.Escape      'Since the trigger could be Control, sending an escape>enter will ensure any completed entries get processed.
            busformReturn = 5
            endTranslation()
            timedKeyCode = 0
            restorePrefill = If(catPrefill = True, 1, 0)
            ' Prefill is turned off so enterCellEdit does not fill the cell. The earlier setting
            ' is carried in tmpCatPrefill, not back into catPrefill.
            catPrefill = False
            enterCellEdit()
            tmpCatPrefill = If(restorePrefill = 1, True, False)
            writeElementInnerHTML(WebBrowserTarget, preserveInnerHTML)
            setActiveControl(True)
        End If
    End Sub


End Class
