' Extends the main form with code that creates a new TXT, TMX or TBX file, highlights find and
' filter matches inside data-grid cells, lets the tab strip drag the window and open, switch or
' close document tabs, and drives the embedded browsers and an AI request. Most of it works
' through shared AppState arrays indexed by a channel: AppState.fileChannel picks the active tab's
' row in fnPtr and fileName, and row 22 serves as the working slot for a file being created.
' Mouse-down on a tab records offsets and sets isFormMouseDown, and mouse-move drags the form and
' tracks mouseMoved. The mouse-up handlers then use those values to tell a drag from a click
' before acting. The browser helpers all go through myInvokeScript, which picks the WebBrowser
' from AppState.whichBrowser, so callers set that field first and restore it afterwards.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region "Variables"

#End Region

#Region "Create new tmx,tbx,txt file"
    ''' <summary>
    ''' Builds the text of a new file in slot 22: a header, one starter entry and any closing tags.
    ''' It asks for a save path, writes the text through the binary-file routines, and then offers
    ''' to open the file in a tab or make it the active TM or glossary. It returns False only when
    ''' the save dialog gives back an empty name; every other path returns True. fnPtr(22, 5) picks
    ''' TXT (0) or the XML formats, and fnPtr(22, 6) picks the TM form (0) or the glossary form (1).
    ''' </summary>
    Public Overloads Function createNewFile() As Boolean
        Dim fileEnd As String = ""
        Dim EOL, folderPos As Integer
        Dim templateStr, templateName, PWtypeTxt As String
        Dim entryString As String
        Dim renewCM As Integer = -1
        Dim returnCode As Integer
        Dim currentChannel As Integer = AppState.fileChannel
        Dim newTMmidline, newGLOmidline As Boolean
        ' newTMmidline is captured before any channel switching, because fileChannel is changed
        ' below. It decides which set of prompts is shown after saving.
        newTMmidline = (AppState.fnPtr(AppState.fileChannel, 3) = 5)
        ' The current channel's column 6 is saved and temporarily overwritten with slot 22's
        ' value, so that createNewEntry builds an entry of the new file's kind. It is put back
        ' right after the entry is built.
        returnCode = AppState.fnPtr(AppState.fileChannel, 6)
        AppState.fnPtr(AppState.fileChannel, 6) = AppState.fnPtr(22, 6)

        ' fnPtr(22, 3) records the concrete format for the closing-tag step below: 1 for a TXT TM,
        ' 2 for a TXT glossary, 3 for TMX and 4 for TBX.
        If AppState.fnPtr(22, 5) = 0 Then
            If AppState.fnPtr(22, 6) = 1 Then
                AppState.fnPtr(22, 3) = 2
                templateName = "PlusTools_GLO.txt"
                fileEnd = AppState.makeTXTheader
            Else
                AppState.fnPtr(22, 3) = 1
                templateName = "PlusTools_TM.txt"
                fileEnd = AppState.makeTXTheader
            End If
            PWtypeTxt = "Solnorix Classic TXT file|*.txt"
        Else
            If AppState.fnPtr(22, 6) = 0 Then
                AppState.fnPtr(22, 3) = 3
                fileEnd = AppState.makeTMXheader
                PWtypeTxt = "Oasis TMX|*.tmx"
                templateName = "PlusTools_TM.tmx"
            Else
                AppState.fnPtr(22, 3) = 4
                fileEnd = AppState.makeTBXheader
                PWtypeTxt = "Oasis Term base|*.tbx"
                templateName = "PlusTools_GLO.tbx"
            End If
        End If

        ' The entry carries placeholder source and target texts and the user's initials, so the
        ' new file is never empty.
        entryString = createNewEntry(AppState.fileUserInitials, "Edit source text (press Enter)", "Edit target text (press Enter)")

        AppState.fnPtr(AppState.fileChannel, 6) = returnCode
        ' Layout is header, EOL, entry, EOL. TMX then gets body and tmx closing tags, TBX gets
        ' body, text and tbx closing tags, and TXT gets nothing more.
        fileEnd = fileEnd & AppState.fileEOL(AppState.fileChannel) & entryString & AppState.fileEOL(AppState.fileChannel)
        If AppState.fnPtr(22, 3) = 3 Then
            fileEnd = fileEnd & "</body>" & AppState.fileEOL(AppState.fileChannel) & "</tmx>" & AppState.fileEOL(AppState.fileChannel)
        ElseIf AppState.fnPtr(22, 3) = 4 Then
            fileEnd = fileEnd & "</body>" & AppState.fileEOL(AppState.fileChannel) & "</text>" & AppState.fileEOL(AppState.fileChannel) & "</tbx>" & AppState.fileEOL(AppState.fileChannel)
        End If
        ' saveFileAs returns the chosen path, or an empty string when the user gives none, which
        ' ends the function with False.
        templateName = saveFileAs(templateName, PWtypeTxt)

        If templateName.Length < 1 Then
            Return False
        End If

        ' Closes the file on the current channel and on the mtFnnb channel, and then leaves
        ' fileChannel set to 22. All later writes and fileEOL lookups therefore use slot 22 until
        ' the channel is restored at the end.
        closeBinaryFile()
        returnCode = 22
        AppState.fileChannel = AppState.mtFnnb
        closeBinaryFile()
        AppState.fileChannel = returnCode
        fileExists(templateName, True)
        ' Collapses doubled extensions, so "notes.tmx.tmx" becomes "notes.tmx".
        ListReplace(templateName, ".txt.txt:.txt,.tmx.tmx:.tmx,.tbx.tbx:.tbx", 1)
        ' EOL and folderPos are 1-based positions of the last dot and the last folder separator.
        ' An extension counts only when its dot comes after the separator, so a dot inside a
        ' folder name is ignored.
        EOL = templateName.LastIndexOf(".") + 1
        folderPos = templateName.LastIndexOf(AppState.folderSeparator) + 1
        If EOL > 0 And EOL > folderPos Then
            ' An extension other than .txt, .tmx or .tbx is replaced by the one that matches the
            ' format. For example, "C:\work\notes.doc" saved as TBX becomes "C:\work\notes.tbx". A
            ' name with no dot keeps its name unchanged.
            If ",.txt,.tmx,.tbx".IndexOf(AppState.wMid(templateName, EOL, -1), 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                templateName = AppState.wMid(templateName, 1, EOL - 1)
                If AppState.fnPtr(22, 5) = 0 Then
                    templateName = templateName & ".txt"
                Else
                    If AppState.fnPtr(22, 3) = 4 Then
                        templateName = templateName & ".tbx"
                    Else
                        templateName = templateName & ".tmx"
                    End If
                End If
            End If
        End If
        AppState.fileName(22, 0) = templateName
        templateStr = "Make the new TM~~" & templateName

        ' Glossary path. When newTMmidline is set, the file may become the critical glossary
        ' (whichGlo 0) or, failing that, the ancillary one (whichGlo 1). Otherwise the user may
        ' open it in a tab.
        If AppState.fnPtr(22, 6) = 1 Then
            templateStr = AppState.wReplace(templateStr, "TM", "glossary", 0, 0, 0)
            If newTMmidline Then
                EOL = 1
                If AppState.WfMessageBox(templateStr & "~~the new active critical glossary?", 4, "+Tools") = 6 Then
                    AppState.whichGlo = 0
                    AppState.catGlossaryFile(AppState.whichGlo) = AppState.fileName(22, 0)
                    AppState.userUsesGlo1 = True
                    newGLOmidline = True
                Else
                    If AppState.WfMessageBox(templateStr & "~~the new active ancillary glossary?", 4, "+Tools") = 6 Then
                        AppState.whichGlo = 1
                        AppState.catGlossaryFile(AppState.whichGlo) = AppState.fileName(22, 0)
                        AppState.userUsesGlo2 = True
                        newGLOmidline = True
                    End If
                End If
            Else
                If AppState.WfMessageBox(templateStr & AppState.fileName(22, 0) & "~~the current TM?", 4, "+Tools") = 6 Then
                    ' Opening in a tab adds a tab only while fewer than 5 exist, then targets the
                    ' last tab. With 5 tabs open, the file replaces the name in tab index 4.
                    If AppState.nbrTabs < 5 Then AppState.nbrTabs = AppState.nbrTabs + 1
                    renewCM = AppState.nbrTabs - 1
                    If renewCM < 0 Then renewCM = 0
                    AppState.fileChannel = renewCM
                    AppState.fileName(AppState.fileChannel, 0) = templateName
                    AppState.userUsesGlo1 = True
                    newGLOmidline = True
                End If
            End If
        Else
            If newTMmidline Then
                ' When newTMmidline is set, the new TM is offered as catTMfile only if its name
                ' does not contain ".tmx".
                If AppState.fileName(22, 0).IndexOf(".tmx", 0, StringComparison.OrdinalIgnoreCase) = -1 Then
                    If AppState.WfMessageBox(templateStr & "~~the active TM?", 4, "+Tools") = 6 Then
                        AppState.catTMfile = AppState.fileName(22, 0)
                        newGLOmidline = True
                    End If
                End If
            Else
                If AppState.WfMessageBox(templateStr & AppState.fileName(22, 0) & "~~the current file?", 4, "+Tools") = 6 Then
                    If AppState.nbrTabs < 5 Then AppState.nbrTabs = AppState.nbrTabs + 1
                    renewCM = AppState.nbrTabs - 1
                    If renewCM < 0 Then renewCM = 0
                    AppState.fileChannel = renewCM
                    AppState.fileName(AppState.fileChannel, 0) = templateName
                    AppState.userUsesTM = True
                End If
            End If
        End If
        AppState.fileName(22, 0) = templateName

        ' Sets the encoding code in flObject(22).bUnicode, which differs between the XML formats
        ' and TXT.
        If AppState.fnPtr(22, 5) = 1 Then
            AppState.flObject(22).bUnicode = 3
        Else
            AppState.flObject(22).bUnicode = -2
        End If
        ' Slot 22's format columns are reset to the same values whatever format was just built, so
        ' the chosen format survives only in the file name and in fileEnd.
        AppState.fnPtr(22, 6) = 1
        AppState.fnPtr(22, 5) = 0
        AppState.fnPtr(22, 3) = 2
        ' The write length is taken from the assembled text, so bFileLenChars must be set before
        ' openBinaryFile and writeBinaryText run on channel 22.
        AppState.flObject(22).bFileLenChars = fileEnd.Length
        ' EOL is reused here to keep busFormDialogTab for the adjustment at the end.
        EOL = AppState.busFormDialogTab
        openBinaryFile(True)
        writeBinaryText(0, fileEnd, False)
        closeBinaryFile()
        ' renewCM stays -1 unless the user agreed to open the file in a tab. In that case the tab
        ' is loaded; otherwise the channel active on entry is restored.
        returnCode = renewCM

        If returnCode > -1 Then
            AppState.fileChannel = returnCode
            OpenAnyFile()
        Else
            AppState.fileChannel = currentChannel
        End If
        ' Shifts the stored dialog tab by 100 when a TM or glossary was adopted, for example 3
        ' becomes 103.
        If newGLOmidline Then AppState.busFormDialogTab = EOL + 100
        createNewFile = True
    End Function

#End Region

#Region "Color text in DataGrid view"
    ''' <summary>
    ''' Paints each cell in three steps: the background, then rectangles behind occurrences of the
    ''' find text or filter words, then the content on top. It marks the event handled so the grid
    ''' does not paint the cell again. Each exit path that paints content also clears
    ''' AppState.blockEvents.
    ''' </summary>
    Private Sub DGV_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles DGV.CellPainting

        e.PaintBackground(e.CellBounds, True)

        ' Fast path with no highlighting: the find icon is hidden, automatic mode is on, a cell is
        ' being edited, or there is no find text.
        If findNextIcon.Visible = False Or AppState.autoMode > 0 Or AppState.dgvCellEditing <> 0 _
                Or AppState.findText(AppState.fileChannel).Length < 1 Then
            e.PaintContent(e.CellBounds)
            e.Handled = True
            AppState.blockEvents = False
            Exit Sub
        End If

        Dim idx1, idx2, removeTag, highlightFound As Integer
        highlightFound = 0
        Dim dgvCellText, dgvCellLine As String

        dgvCellText = DirectCast(e.Value, String)
        If dgvCellText Is Nothing = True Then
            Exit Sub
        End If
        ' First test for a highlight. The find text must occur in the cell. With whole-word search
        ' on and a find text without spaces, instrWholeWord must also return a 1-based position of
        ' at least 1.
        If dgvCellText.IndexOf(AppState.findText(AppState.fileChannel), 0, AppState.findCase(AppState.fileChannel)) > -1 Then
            highlightFound = 1
            If AppState.findWW(AppState.fileChannel) And AppState.findText(AppState.fileChannel).IndexOf(" ") + 1 = 0 Then
                If AppState.instrWholeWord(1, dgvCellText, AppState.findText(AppState.fileChannel), AppState.findCase(AppState.fileChannel)) < 1 Then highlightFound = 0
            End If
        End If

        ' In filter type 2, concordanceIndex limits which column may highlight: 0 allows the
        ' source only, 1 the target only, and 2 both.
        If AppState.typeOfFilter(AppState.fileChannel) = 2 Then
            Select Case AppState.concordanceIndex(AppState.fileChannel)
                Case 0
                    If e.ColumnIndex <> AppState.gridSourceIdx Then highlightFound = 0
                Case 1
                    If e.ColumnIndex <> AppState.gridTargetIdx Then highlightFound = 0
                Case 2
                    If e.ColumnIndex <> AppState.gridSourceIdx And e.ColumnIndex <> AppState.gridTargetIdx Then highlightFound = 0
            End Select
        End If

        ' When a type-2 filter is applied, the cell also counts as matched if any search word is
        ' found. The scan stops at the first Nothing or empty entry, which ends the list of words
        ' in use.
        If AppState.FilterIsApplied(AppState.fileChannel) > 0 And AppState.typeOfFilter(AppState.fileChannel) = 2 Then
            If AppState.searchWords Is Nothing Then createSearchWords()
            For idx1 = 0 To AppState.searchWords.Length - 1
                If AppState.searchWords(idx1) Is Nothing = True Then
                    Exit For
                End If
                If AppState.searchWords(idx1).Length < 1 Then
                    Exit For
                End If
                If dgvCellText.IndexOf(AppState.searchWords(idx1), 0, AppState.findCase(AppState.fileChannel)) > -1 Then
                    highlightFound = 1
                    If AppState.findWW(AppState.fileChannel) Then
                        If AppState.instrWholeWord(1, dgvCellText, AppState.searchWords(idx1), AppState.findCase(AppState.fileChannel)) < 1 Then highlightFound = 0
                    End If
                    Exit For
                End If
            Next idx1
        End If

        ' No highlighting while a modeless form, the progress bar or the bus form is showing, or
        ' while vbBusy is set.
        If AppState.modelessFormRunning <> 0 Or AppState.progressBarShown Or AppState.busFormShown Or AppState.vbBusy Then
            highlightFound = 0
        End If
        If highlightFound = 0 Then
            e.PaintContent(e.CellBounds)
            e.Handled = True
            AppState.blockEvents = False
            Exit Sub
        End If

        'Ok that's all for basic variables. Let's get to work.
        If e.RowIndex < 0 Or e.ColumnIndex < 0 Then
            Exit Sub
        End If
        ' With no search words yet, a one-element array is created so the word loop below has a
        ' bound.
        If AppState.searchWords Is Nothing Then
            AppState.searchWords = "<]@#!".Split(" "c)
        End If
        Dim r1 As New Rectangle
        Dim dgvRowCelLeft As String
        Dim idx3 As Integer
        Dim thiscellheight As Integer

        Dim paintBrush As New SolidBrush(AppState.highlightedTextBackground)
        dgvCellLine = ""
        dgvRowCelLeft = ""
        Dim searchWordLoop As Integer
        Dim searchWord As String = ""
        Dim theGraphics As Graphics = e.Graphics

        ' blockEvents stays True for the whole paint. finalizeCell returns True at once while it
        ' is set.
        AppState.blockEvents = True

        If dgvCellText.IndexOf(AppState.w1310) > -1 Then
            dgvCellText = dgvCellText.Replace(AppState.w1310, "")
        End If
        ' With fnPtr column 4 set to 1, the text is split into wrapped lines in gridCellLines.
        ' Otherwise the whole text becomes row 0, and row 1 is emptied so the line loop stops
        ' after one line.
        If AppState.fnPtr(AppState.fileChannel, 4) = 1 Then
            createArrayOfLines(dgvCellText, e.ColumnIndex, False)
        Else
            AppState.gridCellLines(0, 0) = dgvCellText
            AppState.gridCellLines(0, 1) = dgvCellText
            AppState.gridCellLines(1, 0) = ""
            AppState.gridCellLines(1, 1) = ""
        End If

        ' Without a type-2 filter, a single pass uses the trimmed find text. With one, each search
        ' word gets its own pass, up to ten words (indices 0 to 9), stopping at the first empty
        ' word.
        For searchWordLoop = 0 To AppState.searchWords.Length - 1

            If AppState.typeOfFilter(AppState.fileChannel) <> 2 Then
                searchWord = AppState.findText(AppState.fileChannel).Trim
                If searchWordLoop > 0 Then Exit For
            Else                                                                'Careful here
                searchWord = AppState.searchWords(searchWordLoop).Trim            'looping through an array of paint "things"
            End If

            If searchWordLoop > 9 Then Exit For    'giving up at ten search words, because what are the chances.
            If searchWord.Length < 1 Then Exit For

            If AppState.findWW(AppState.fileChannel) Then
                ' idx2 is a 1-based match position with 0 meaning none. Adding 1 to IndexOf keeps
                ' the same convention.
                idx2 = instrWholeWord(1, dgvCellText, searchWord, AppState.findCase(AppState.fileChannel))
            Else
                idx2 = dgvCellText.IndexOf(searchWord, 0, AppState.findCase(AppState.fileChannel)) + 1
            End If
            idx1 = 0
            AppState.paintLeftOver = ""
            Do While idx2 > 0

                ' Stops once the current line row is empty or past row 9, which bounds the loop to
                ' ten lines.
                If AppState.gridCellLines(idx1, 0).Length < 1 Or idx1 > 9 Then
                    Exit Do
                End If
                dgvCellLine = ""
                ' A leftover part of a match that spilled from the previous line is painted first
                ' on this line, before the search word itself.
                If AppState.paintLeftOver.Length > 0 Then
                    getTextXY(AppState.paintLeftOver, dgvCellLine, dgvRowCelLeft, idx1)
                    AppState.paintLeftOver = ""
                    removeTag = 0
                Else
                    getTextXY(searchWord, dgvCellLine, dgvRowCelLeft, idx1)
                End If
                If idx1 > 0 And AppState.fnPtr(AppState.fileChannel, 4) = 0 Then Exit Do

                r1.Y = e.CellBounds.Y + AppState.reZoom(5) + AppState.dgvLineHeightPixels * idx1
                r1.Height = AppState.dgvLineHeightPixels - 3
                ' Despite its name, thiscellheight is the pixel width of the text left of the
                ' match, which sets the rectangle's left edge. removeTag becomes the match's
                ' width.
                thiscellheight = TextRenderer.MeasureText(theGraphics, dgvRowCelLeft, AppState.gridFont, e.CellBounds.Size, TextFormatFlags.NoPrefix).Width
                If searchWordLoop > 0 Then
                    removeTag = TextRenderer.MeasureText(theGraphics, dgvCellLine, AppState.gridFont, e.CellBounds.Size, TextFormatFlags.NoPrefix).Width
                Else
                    ' For the first search word, the last measured text and its width are cached
                    ' in AppState, so repainting identical text skips measuring.
                    If AppState.wasMeasuredText = dgvCellLine Then
                        removeTag = AppState.wasMeasuredlength
                        AppState.wasMeasuredText = dgvCellLine
                    Else
                        removeTag = TextRenderer.MeasureText(theGraphics, dgvCellLine, AppState.gridFont, e.CellBounds.Size).Width
                        AppState.wasMeasuredText = dgvCellLine
                        AppState.wasMeasuredlength = removeTag
                    End If
                End If
                highlightFound = 1
                ' Overflow handling. In wrapped mode the width is cut back to the cell edge; for
                ' example, a left offset of 120, a match width of 60 and a cell width of 150 give
                ' an excess of 30, so the width becomes 30. In single-line mode the whole line
                ' band is filled instead, and no separate match rectangle is drawn.
                If thiscellheight + removeTag > e.CellBounds.Width Then
                    If AppState.fnPtr(AppState.fileChannel, 4) = 1 Then
                        idx3 = (thiscellheight + removeTag) - e.CellBounds.Width
                        removeTag = removeTag - idx3
                    Else
                        highlightFound = 0
                        r1.X = e.CellBounds.X + 3
                        r1.Width = e.CellBounds.Width - 5
                        If r1.Width < 1 Then
                            r1.Width = 1
                        End If
                        theGraphics.FillRectangle(paintBrush, r1)
                        'Exit Do is illegal because all lines must be blanked out.
                    End If
                End If

                If highlightFound = 1 Then
                    ' Nudges the rectangle 5 px left and narrows it by 0.7 of the font size; a
                    ' font size of 10 removes 7 px. A match near the left edge starts at 5 px with
                    ' 6 px less width.
                    If thiscellheight > 5 Then
                        r1.X = e.CellBounds.X + thiscellheight - 5
                        r1.Width = CInt(removeTag - AppState.gridFontSize * 0.7)
                    Else
                        r1.X = e.CellBounds.X + 5
                        r1.Width = removeTag - 6
                    End If
                    ' Fills only when the rectangle stays within the cell plus a 2 px tolerance,
                    ' so highlights never spill into neighbouring cells.
                    If r1.Top + r1.Height <= e.CellBounds.Top + e.CellBounds.Height + 2 _
                            And r1.Left + r1.Width <= e.CellBounds.Left + e.CellBounds.Width + 2 Then
                        theGraphics.FillRectangle(paintBrush, r1)
                    End If
                End If
                ' The next search starts one character after the current match start: a 1-based
                ' idx2 of 5 is used as a 0-based start index of 5. It does so only when no
                ' leftover part is waiting for the next line.
                If AppState.paintLeftOver.Length = 0 And idx2 > 0 Then
                    If AppState.findWW(AppState.fileChannel) Then
                        idx2 = instrWholeWord(idx2 + 1, dgvCellText, searchWord, AppState.findCase(AppState.fileChannel))
                    Else
                        idx2 = dgvCellText.IndexOf(searchWord, idx2 + 1 - 1, AppState.findCase(AppState.fileChannel)) + 1
                    End If
                End If
            Loop
        Next searchWordLoop
        paintBrush.Dispose()

        ' Content is painted after the rectangles so the text sits on top of the highlights.
        e.PaintContent(e.CellBounds)
        e.Handled = True
        AppState.blockEvents = False
    End Sub

#End Region

#Region "Tab Mouse-down, Mouse-Up stuff"

    ''' <summary>
    ''' Starts a possible drag from any tab control. It records the pointer's offset from the form
    ''' and from the preview companion, plus the start point that the mouse-up handlers compare
    ''' against.
    ''' </summary>
    Private Sub tab_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) _
        Handles tabLabel0.MouseDown, tabLabel1.MouseDown, tabLabel2.MouseDown, tabLabel3.MouseDown, tabLabel4.MouseDown, tabX0.MouseDown, _
         tabX1.MouseDown, tabX2.MouseDown, tabX3.MouseDown, tabX4.MouseDown, tabBack.MouseDown
        mouseOffPre.X = MousePosition.X - previewCompanion.Location.X
        mouseOffPre.Y = MousePosition.Y - previewCompanion.Location.Y
        mouseOffset.X = MousePosition.X - Me.Location.X
        mouseOffset.Y = MousePosition.Y - Me.Location.Y
        originalMouseOffset = MousePosition
        isFormMouseDown = True
    End Sub

    ''' <summary>
    ''' While the button is down, the form follows the pointer. The preview companion follows only
    ''' when it is shown and not floating. mouseMoved keeps the largest horizontal distance from the
    ''' start point.
    ''' </summary>
    Private Sub tab_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) _
        Handles tabLabel0.MouseMove, tabLabel1.MouseMove, tabLabel2.MouseMove, tabLabel3.MouseMove, tabLabel4.MouseMove, tabX0.MouseMove, _
         tabX1.MouseMove, tabX2.MouseMove, tabX3.MouseMove, tabX4.MouseMove, tabBack.MouseMove
        If isFormMouseDown = True Then
            Me.Left = MousePosition.X - mouseOffset.X
            Me.Top = MousePosition.Y - mouseOffset.Y
            If AppState.catShowPreviewCompanion And AppState.previewFloat = False Then
                previewCompanion.Left = MousePosition.X - mouseOffPre.X
                previewCompanion.Top = MousePosition.Y - mouseOffPre.Y
            End If
            If Math.Abs(MousePosition.X - originalMouseOffset.X) > mouseMoved Then mouseMoved = Math.Abs(MousePosition.X - originalMouseOffset.X)
        End If
    End Sub
#End Region

#Region "Finalize Cell and CheckPretranstlation"

    ''' <summary>
    ''' A True result tells the caller to stop what it was doing. While a job runs, it only brings
    ''' the bus form forward. It returns False when neither the segment browser nor the cell editor
    ''' is open. When the UI font is missing or events are blocked, it returns True with no message.
    ''' </summary>
    Public Function finalizeCell(ByVal showMessage As Boolean) As Boolean
        Dim win1 As String
        If AppState.theJob <> 0 Then
            If AppState.busFormShown Then
                If busForm.IsHandleCreated Then
                    busForm.BringToFront()
                    waitMilliSeconds(1, True)
                End If
            End If
            Return True
        End If

        If WebBrowserTarget.Visible = False And gridEditBox.Visible = False Then
            Return False
        End If
        If AppState.uiFont Is Nothing Or AppState.blockEvents Then
            Return True
        End If

        win1 = ""
        If WebBrowserTarget.Visible Then
            win1 = "A segment is opened. Please finalize and close it with " & AppState.altKey & "+End (Save) or Escape (Cancel)."
            showHelp(27, "", win1, 0, "")
            ' tButton5 turns yellow only during flashMessage and then takes tButton4's colour
            ' back.
            tButton5.BackColor = Color.Yellow
        End If
        If gridEditBox.Visible Then
            win1 = "A cell is opened for editing. Please finalize it with Enter (Save) or Escape (Cancel)."
            showHelp(32, "", win1, 0, "")
        End If
        flashMessage(win1)
        tButton5.BackColor = tButton4.BackColor
        setActiveControl(True)
        Return True
    End Function
    ''' <summary>
    ''' tabX_MouseUp and closeTab abort their action when this returns True.
    ''' </summary>
    Public Function checkPreMT() As Boolean
        ' True is returned only when pretranslation is running and the answer is 7. For any other
        ' answer the pretranslation state is cleared.
        If AppState.preTranslationRunning <> 0 Then
            If WfMessageBox("Document pretranslation is in progress, and this action would cancel it.~~" _
                            & "Do you want to cancel document pretranslation?", 4, "+Tools") = 7 Then
                Return True
            End If
            AppState.preTranslationRunning = 0
            AppState.sourceChunkToMT = ""
            AppState.originalDocToMT = ""
        End If
        Return False
    End Function
#End Region

#Region "tabX Mouse Control"
    ''' <summary>
    ''' Close button of a tab. It does nothing while pretranslation continues or a job runs. A
    ''' release after a horizontal drag of more than 5 px only ends the drag. -9999 in
    ''' originalMouseOffset.X marks that no drag start is pending.
    ''' </summary>
    Private Sub tabX_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles tabX0.MouseUp, tabX1.MouseUp, tabX2.MouseUp, tabX3.MouseUp, tabX4.MouseUp
        Dim theTabNbr As Integer
        If checkPreMT() Then
            Return
        End If
        If AppState.theJob <> 0 Then
            finalizeCell(False)
            Exit Sub
        End If
        Dim sense1 As Label = DirectCast(sender, Label)
        If isFormMouseDown Then
            If originalMouseOffset.X <> -9999 Then
                If mouseMoved > 5 Then
                    isFormMouseDown = False
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    Exit Sub
                End If
            End If
        End If
        ' The tab number comes from the control name after its 4-character prefix, so "tabX3"
        ' gives 3.
        theTabNbr = wIntVal(wMid(sense1.Name, 5, -1))
        closeTab(theTabNbr, sense1.Text)

        ' All companion forms are closed after any tab close, because they showed the previous
        ' document.
        closeForm(tmCompanion)
        closeForm(gloCompanion)
        closeForm(previewCompanion)
    End Sub

    ''' <summary>
    ''' Closes tab i, or adds a new tab when i equals nbrTabs or the label is "+". The drag state is
    ''' reset first so a later mouse-up is not taken as a drag.
    ''' </summary>
    Public Sub closeTab(ByVal i As Integer, ByVal myLabelText As String)
        Dim idx1 As Integer
        isFormMouseDown = False
        originalMouseOffset.X = -9999
        mouseMoved = 0
        ' For a tab whose fnPtr column 3 is 5, an open editor blocks closing. The user must then
        ' answer 0 or 6 to the confirmation, except on the "+" tab.
        If AppState.fnPtr(AppState.fileChannel, 3) = 5 Then
            If finalizeCell(True) Then
                Exit Sub
            End If
            If myLabelText <> "+" Then
                idx1 = showHelp(17, "", "Close this document?", 4, "")
                If idx1 <> 0 And idx1 <> 6 Then
                    Exit Sub
                End If
            End If
        End If
        closeBinaryFile()
        closeForm(previewCompanion)

        ' Adding a tab. It needs pretranslation not running, fewer than 5 tabs, and a previous tab
        ' whose file name has at least 2 characters. On success the new tab gets a fixed
        ' placeholder name and is opened.
        If i = AppState.nbrTabs Or myLabelText = "+" Then
            If checkPreMT() Then
                Exit Sub
            End If
            If AppState.nbrTabs >= 5 Then
                Exit Sub
            End If

            If i > 0 Then
                If AppState.fileName(i - 1, 0).Length < 2 Then
                    WfMessageBox("Please use an empty tab before creating a new one.", 0, "Creating a New tab")
                    i = -1
                End If
            End If
            If i > -1 Then
                AppState.nbrTabs = AppState.nbrTabs + 1
                closeBinaryFile()
                AppState.fileChannel = i
                AppState.fileName(AppState.fileChannel, 0) = "\\\"
                countReorganizeTabs()
                OpenAnyFile()
            End If
            Exit Sub
        End If

        ' An out-of-range index falls back to tab 0.
        If i < 0 Or i > 4 Then
            i = 0
        End If
        AppState.fileChannel = i
        Me.Controls("tabLabel" & i).Text = ""
        AppState.fileName(AppState.fileChannel, 0) = makeFileName("")
        AppState.fileName(AppState.fileChannel, 0) = ""
        AppState.startEntryTag = ""
        AppState.fnPtr(AppState.fileChannel, 3) = 0
        ' After clearing, the channel moves to the previous tab, or stays at 0, before the tabs
        ' are reorganised and that document is opened.
        AppState.fileChannel = AppState.fileChannel - 1
        If AppState.fileChannel < 0 Then
            AppState.fileChannel = 0
        End If
        countReorganizeTabs()
        OpenAnyFile()
    End Sub
    ''' <summary>
    ''' On the tab background, a move of more than 2 px on either axis counts as a drag, and the
    ''' release only ends it.
    ''' </summary>
    Private Sub tabBack_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tabBack.MouseUp
        If isFormMouseDown Then
            If originalMouseOffset.X <> -9999 Then
                If Math.Abs(MousePosition.X - originalMouseOffset.X) > 2 Or Math.Abs(MousePosition.Y - originalMouseOffset.Y) > 2 Then
                    isFormMouseDown = False
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    Exit Sub
                End If
            End If
        End If
        isFormMouseDown = False
    End Sub

    ''' <summary>
    ''' A right-click opens the tab's file in an external process. A left-click within the
    ''' close-button width of the right edge acts as a close. Any other left-click switches tabs
    ''' unless it ended a drag of more than 9 px.
    ''' </summary>
    Private Sub tabLabel_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles tabLabel0.MouseUp, tabLabel1.MouseUp, tabLabel2.MouseUp, tabLabel3.MouseUp, tabLabel4.MouseUp
        Dim theTabNbr As Integer
        ' Column 6 of fileName is used first, and column 0 replaces it when it is empty.
        Dim tempLocFilename As String = AppState.fileName(AppState.fileChannel, 6)

        If e.Button = MouseButtons.Right Then
            If tempLocFilename = Nothing Then
                tempLocFilename = ""
            End If
            If tempLocFilename.Length < 1 Then
                tempLocFilename = AppState.fileName(AppState.fileChannel, 0)
            End If
            isFormMouseDown = False
            originalMouseOffset.X = -9999
            mouseMoved = 0
            ' When osType is above 0, a leading "Z:" is removed and backslashes become forward
            ' slashes.
            If AppState.osType > 0 Then
                tempLocFilename = AppState.wReplace(tempLocFilename, "Z:", "", 0, 0, 1)
                tempLocFilename = AppState.wReplace(tempLocFilename, "\", "/", 0, 0, 0)
            End If
            Dim xy1 As Integer
            If AppState.fileName(AppState.fileChannel, 6).IndexOf(".docx", 0, StringComparison.OrdinalIgnoreCase) > -1 _
                And AppState.osType = 0 Then

                ' For a .docx document when osType is 0, the path is read from a marker in
                ' dataBlock. Up to 256 characters after the 7-character "<!--WFP" opener are taken
                ' and cut at "PFW-->".
                xy1 = AppState.dataBlock.IndexOf("<!--WFP") + 1
                If xy1 > 0 Then
                    tempLocFilename = wMid(AppState.dataBlock, xy1 + 7, 256)
                    truncateStr(tempLocFilename, "PFW-->", 0, 0)
                End If
                openProcess(tempLocFilename)
            Else
                openProcess(AppState.fileName(AppState.fileChannel, 0))
            End If
            Exit Sub
        End If
        If AppState.theJob <> 0 Then
            finalizeCell(True)
            Exit Sub
        End If

        Dim sense1 As Label = DirectCast(sender, Label)
        If e.X >= sense1.Width - tabX0.Width Then
            tabX_MouseUp(sender, e)
            Exit Sub
        End If

        If isFormMouseDown Then
            If originalMouseOffset.X <> -9999 Then
                If Math.Abs(MousePosition.X - originalMouseOffset.X) > 9 Or Math.Abs(MousePosition.Y - originalMouseOffset.Y) > 9 Then
                    isFormMouseDown = False
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    Exit Sub
                End If
            End If
        End If

        isFormMouseDown = False
        originalMouseOffset.X = -9999
        mouseMoved = 0
        HideModeless()
        ' Tab labels carry an 8-character prefix, so "tabLabel2" gives 2. Clicking the tab that is
        ' already active changes nothing.
        theTabNbr = wIntVal(wMid(sense1.Name, 9, -1))
        If AppState.fileChannel = theTabNbr Then
            Exit Sub
        End If
        tabIndexChange(theTabNbr)
    End Sub
#End Region

#Region "Check Links"
    Private Sub DGV_SelectionChanged(sender As Object, e As EventArgs) Handles DGV.SelectionChanged
    End Sub
#End Region

#Region "browser"

    ''' <summary>
    ''' Runs a JavaScript function in the browser named by AppState.whichBrowser; unknown names use
    ''' the target browser. It returns the result's text when returnIsNeeded is True, and "" in
    ''' every other case, including a missing document or a script error. isDoingEvents is raised
    ''' around the call and cleared on every exit.
    ''' </summary>
    Public Function myInvokeScript(scriptName As String, Optional returnIsNeeded As Boolean = False, Optional theParam As String = "") As String
        Dim htmlElement As Object
        Dim theBrowser As WebBrowser

        Select Case AppState.whichBrowser
            Case "Source"
                theBrowser = WebBrowserSource
            Case "Concordance"
                theBrowser = Concordance.WebBrowserConcordance
            Case "formPreview"
                theBrowser = previewCompanion.WebBrowserPreview
            Case "WebTrgWYSIWYG"
                theBrowser = WebTrgWYSIWYG
            Case Else
                theBrowser = WebBrowserTarget
        End Select

        If theBrowser Is Nothing Then Return ""
        If theBrowser.Document Is Nothing Then Return ""

        AppState.isDoingEvents = True          ' Have to protect this potential infinite loop by: Windows processes more events even if I do nothing here
        ' The argument array always has two slots with the second empty. It is passed only when
        ' theParam is not empty; otherwise the script is called with no arguments.
        Dim args(1) As String
        args(0) = theParam
        args(1) = ""
        Try
            If returnIsNeeded Then
                If theParam.Length > 0 Then
                    htmlElement = theBrowser.Document.InvokeScript(scriptName, args)
                Else
                    htmlElement = theBrowser.Document.InvokeScript(scriptName)
                End If
                AppState.isDoingEvents = False
                If htmlElement Is Nothing Then
                    Return ""
                Else
                    If htmlElement.ToString Is Nothing Then
                        Return ""
                    Else
                        Return htmlElement.ToString
                    End If
                End If
            Else
                If theParam.Length > 0 Then
                    theBrowser.Document.InvokeScript(scriptName, args)
                Else
                    theBrowser.Document.InvokeScript(scriptName)
                End If
                AppState.isDoingEvents = False
                Return ""
            End If
        Catch ex As Exception
            AppState.isDoingEvents = False
            ' Script errors are swallowed; a message appears only under the debugger.
            If AppState.isDebugger Then WfMessageBox("Error invoking javascript: " & scriptName, 0, "+Tools")
        End Try
        AppState.isDoingEvents = False
        Return ""
    End Function

    ''' <summary>
    ''' Returns the trimmed selection from the target browser, or from the source browser when the
    ''' target gives nothing or the source is already active. whichBrowser is restored before
    ''' returning.
    ''' </summary>
    Public Function grabSelectedTerm() As String
        Dim savedBrowser As String
        Dim retStr As String = ""
        savedBrowser = AppState.whichBrowser
        If WebBrowserTarget Is Nothing Then Return ""

        waitMilliSeconds(1, False)
        If AppState.whichBrowser <> "Source" Then
            AppState.whichBrowser = "Target"
            retStr = myInvokeScript("getSelTrg", True, "")
        End If
        If retStr.Length < 1 Then
            AppState.whichBrowser = "Source"
            retStr = myInvokeScript("getSelSrc", True, "")
        End If
        AppState.whichBrowser = savedBrowser
        trimWhiteSpaces(retStr, "", 0)
        Return retStr
    End Function

    ''' <summary>
    ''' Sends the selected source text, or the whole tag-free source segment, to an AI provider and
    ''' may paste the reply at the cursor. It saves the MT channel, the minimal-setup flag and the
    ''' slot's mtTUs value, and restores them after the loop.
    ''' </summary>
    Public Sub runAIterminology()
        Dim savedMinimal As Boolean
        Dim theMT, returnCode, savePointForCATool As Integer
        Dim saveUrl As String
        savedMinimal = AppState.catMinimalSetup
        savePointForCATool = AppState.mtChannel
        AppState.catClipText = grabSelectedTerm()
        ' A selection shorter than 2 characters counts as none. Answer 7 to the question stops;
        ' any other answer uses the whole source segment.
        If AppState.catClipText.Length < 2 Then
            returnCode = showHelp(42, "AI support", "Nothing is selected in the source segment.~~" _
                                  & "Ask AI to translate and explain the *entire* source segment?~~" _
                                  & "(if there is selected text, only that text will be translated and explained)", 4, "")
            If returnCode = 7 Then
                Exit Sub
            End If
            AppState.catClipText = removePlusToolsTags(sourceAsSeenInBrowser)
        End If

        If AppState.catMinimalSetup = False And AppState.skipAIform = False And AppState.theContext.Length > 1 Then
            showBusForm("AIterminology")
            If AppState.busformReturn = 2 Then
                Exit Sub
            End If
        End If

        ' The loop runs once per request. Only a busformReturn of 7 from the result form starts
        ' another round.
        Do While True
            setThisPrompt(False)
            AppState.mtProperties(22).mtMaxLength = -1
            ' Scans MT slots 0 to 13 for an "openai" or "anthropic" definition and stops at the
            ' first one marked "[active=yes". In minimal setup it stops at the first provider of
            ' either kind. Outside minimal setup, the first provider found is remembered in
            ' mtProperties(22).mtMaxLength as a fallback.
            For theMT = 0 To 13
                If AppState.mtProperties(theMT).mtDef.IndexOf("openai") > -1 Or AppState.mtProperties(theMT).mtDef.IndexOf("anthropic") > -1 Then
                    If AppState.catMinimalSetup = False And AppState.mtProperties(22).mtMaxLength = -1 Then AppState.mtProperties(22).mtMaxLength = theMT 'Take the first one if none other is found
                    If AppState.mtProperties(theMT).mtDef.IndexOf("[active=yes") > -1 Or AppState.catMinimalSetup Then
                        Exit For
                    End If
                End If
            Next theMT
            ' When the For loop finishes without a match, theMT is 14. Minimal setup then exits.
            ' Otherwise a one-time free trial is offered, minimal setup is switched on, and the
            ' remembered fallback is used. With no fallback, the flag is restored and the method
            ' exits.
            If theMT > 13 Then
                If AppState.catMinimalSetup Then
                    Exit Sub
                End If
                If AppState.giveFreeAIterm = False Then
                    If WfMessageBox("No AI provider was defined in Settings under ""Machine Translation"".~~" _
                                & "Note: in the the ""No-hassle / minimalist"" setup, AI is provided for free.~~" _
                                & "However, to try this feature for free now, click ""Yes"".", 4, "AI deep search") = 7 Then
                        Exit Sub
                    Else
                        AppState.giveFreeAIterm = True
                    End If
                End If
                AppState.catMinimalSetup = True
                theMT = AppState.mtProperties(22).mtMaxLength
                If theMT < 0 Then
                    AppState.catMinimalSetup = savedMinimal
                    Exit Sub
                End If
            End If

            ' The slot's URL is cleared and its parameters reloaded, the HTTP client disposed and
            ' status set to 1 before sending, so the request is built from fresh settings.
            AppState.mtChannel = theMT
            AppState.mtProperties(AppState.mtChannel).mtUrl = ""
            getMTparameters()
            httpClientDispose(AppState.mtChannel)
            AppState.MTstatus(AppState.mtChannel) = 1

            AppState.flObject(AppState.mtChannel).bDataReturn = Nothing
            AppState.targetDocAfterMT = ""

            saveUrl = AppState.mtTUs(AppState.mtChannel)
            updatePromptInPost(AppState.mtProperties(AppState.mtChannel).mtPost, AppState.thisPrompt)
            AppState.keepInlineHTMLinHTTPreply = True
            AppState.srcPreppedForMT = prepareTagsForMT(AppState.thisPrompt)
            AppState.MTstatus(AppState.mtChannel) = 1
            sendMachineTranslate()
            AppState.modelessFormRunning = 810
            AppState.mtChannel = theMT
            showProgressBar("Sit tight, the good stuff is coming.")
            AppState.keepInlineHTMLinHTTPreply = False   'no need to protect it any more.
            waitMilliSeconds(100, False)

            AppState.mtChannel = theMT
            ' An empty mtTUs for the channel means no reply arrived, so nothing is shown or
            ' pasted.
            If AppState.mtTUs(AppState.mtChannel).Length > 0 Then
                AppState.thisEntry = getTargetFromMtedTU(AppState.mtTUs(AppState.mtChannel))
                AppState.mtChannel = theMT
                AppState.thisEntry = AppState.wReplace(AppState.thisEntry, "\n", AppState.w1310, 0, 0, 0)
                AppState.busformReturn = 5
                showFilterTest("AIterminology")
                busFormClose()

                If AppState.busformReturn = 7 Then
                    AppState.mtTUs(AppState.mtChannel) = saveUrl
                    Continue Do
                End If

                AppState.whichBrowser = "Target"
                ' Only a busformReturn of 1 with a non-empty reply pastes it, padded with one
                ' space on each side.
                If AppState.busformReturn = 1 And AppState.thisEntry.Length > 0 Then
                    setActiveControl(True)
                    AppState.autoCompleteRootWord = ""
                    AppState.acListType = 2   'just to avoid "term found event"
                    pasteTextAtCursor(" " & AppState.thisEntry & " ")
                End If
            End If
            Exit Do
        Loop
        If AppState.progressBarShown Then
            closeForm(progressBar)
            AppState.progressBarShown = False
        End If
        ' The saved mtTUs value and freshly loaded parameters are put back, so the provider slot
        ' is left as it was before the request.
        AppState.mtTUs(AppState.mtChannel) = saveUrl
        AppState.mtProperties(AppState.mtChannel).mtUrl = ""
        getMTparameters()
        AppState.mtChannel = savePointForCATool
        AppState.thisPrompt = ""
        AppState.catClipText = ""
        AppState.catMinimalSetup = savedMinimal
    End Sub

#End Region

End Class
