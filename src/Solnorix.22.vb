' Handles part of the main form's interaction: an animated file-properties panel in DataGridView2,
' find-option toggles, drag-and-drop opening of files, creation of a new TXT, TMX or TBX file, a
' custom scroll thumb, and marking of search hits in ResultsGrid. Most state lives in AppState and
' in per-tab arrays indexed by fileChannel (fnPtr, fileName, flObject, findCase, findWW), so each
' handler reads and changes the settings of the current tab. Work that must run after an event
' returns is passed to Timer1 with a timerFunctionNumber code, as file drops and Enter in
' DataGridView2 do. DGV_CellPainting calls getTextXY for each hit, and the two share gridCellLines
' and paintLeftOver to carry a phrase that wraps onto the next line.
Partial Public Class Solnorix

    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Toggles the DataGridView2 panel. Closing shrinks it in 25-pixel steps. Opening fills it with
    ''' name/value rows for the current tab's file and grows it from a 1x1 box placed just above the
    ''' properties icon. Passing True while the panel is already open (modelessFormRunning = 4)
    ''' still closes it, so callers can pass the opposite of that state, as filePropertiesIcon_Click
    ''' does. modelessFormRunning becomes 4 on open and 0 on close.
    ''' </summary>
    Public Sub showHideFileProperties(openIt As Boolean)    ' file properties in grid view type
        ' isGridKeyDown is held True during the work and put back to its saved value on both
        ' paths.
        Dim lastState As Boolean = AppState.isGridKeyDown
        Dim newHeight As Integer = 0
        Dim fileProperties As String = ""
        Dim lineCount As String = ""
        AppState.isGridKeyDown = True
        With DataGridView2
            If Not openIt Or AppState.modelessFormRunning = 4 Then ' close file properties 
                ' Each step repaints ResultsGrid so the area the panel uncovers is redrawn during
                ' the shrink.
                For newWidth = .Width To 1 Step -25
                    .Width = newWidth
                    ResultsGrid.Refresh()
                Next newWidth
                .Visible = False
                AppState.modelessFormRunning = 0
                isGridKeyDown = lastState
            Else
                ' Column 0 is hidden, so only the name (1) and value (2) columns show, and rows
                ' keep the fixed height set below.
                .Columns(0).Visible = False
                .Columns(1).Visible = True
                .Columns(2).Visible = True
                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
                HideModeless()
                ' Rows are built only when the channel's bStatus is set; otherwise the panel is
                ' left as it was and only the key state is restored.
                If AppState.flObject(AppState.fileChannel).bStatus Then
                    Dim nbr As Int64
                    Dim checkEOL As String
                    Dim newWidth As Integer
                    ' A name without '://' takes the local-file branch. One containing it shows
                    ' the prepared text in fileDetails(3) and gets a wider panel: 491 instead of
                    ' 351, both passed through reZoom.
                    If AppState.fileName(AppState.fileChannel, 0).IndexOf("://") = -1 Then
                        ' The text is a ';'-separated list of 'name=value' segments that is split
                        ' into rows below. 'Header=' and 'File specs=' give rows with an empty
                        ' value, and '; = ;' gives a blank spacer row.
                        fileProperties = "Header="
                        fileProperties &= ";    Date created=" & AppState.fileDetails(2)
                        fileProperties &= ";    Created by=" & AppState.fileName(AppState.fileChannel, 5)
                        fileProperties &= ";    Source lang.=" & AppState.flObject(AppState.fileChannel).bSourceLang
                        fileProperties &= ";    Target lang.=" & AppState.flObject(AppState.fileChannel).bTargetLang
                        fileProperties &= ";    Format=" & AppState.fileDetails(0)
                        fileProperties &= "; = ;File specs="
                        ' nbr counts characters, and when bUnicode is 2 it is doubled to bytes. It
                        ' is then divided by 1024000 and shown with two decimals. Example:
                        ' 1,536,000 characters at bUnicode 2 give 3,072,000 and '3.00 Mb'.
                        nbr = AppState.flObject(AppState.fileChannel).bFileLenChars
                        If AppState.flObject(AppState.fileChannel).bUnicode = 2 Then nbr *= 2
                        fileProperties &= ";    File size=" & String.Format("{0:###,###0.00}", nbr / 1024000) & " Mb;"
                        fileProperties &= ";    Encoding=" & AppState.fileDetails(1) & ", "
                        ' The tab's line end is matched against w10 and w13; any other value is
                        ' reported as CR+LF.
                        checkEOL = AppState.fileEOL(AppState.fileChannel)
                        If checkEOL = AppState.w10 Then
                            fileProperties &= "LF only"
                        Else
                            If checkEOL = AppState.w13 Then
                                fileProperties &= "CR only"
                            Else
                                fileProperties &= "CR+LF"
                            End If
                        End If
                        ' A stored total of 0 means the lines have not been counted yet, so the
                        ' text points to F5 instead of showing 0.
                        If AppState.fnPtr(AppState.fileChannel, 7) = 0 Then
                            lineCount = "(unknown - F5:count)"
                        Else
                            lineCount = String.Format("{0:#,##0}", AppState.fnPtr(AppState.fileChannel, 7))
                        End If
                        fileProperties &= ";    Total lines=" & lineCount & ";"
                        ' The selected-lines row appears only while a filter is applied
                        ' (FilterIsApplied = 1), and fnPtr slot 8 follows the same rule that 0
                        ' means unknown.
                        If AppState.FilterIsApplied(AppState.fileChannel) = 1 Then
                            If AppState.fnPtr(AppState.fileChannel, 8) = 0 Then
                                lineCount = "(unknown)"
                            Else
                                lineCount = String.Format("{0:#,##0}", AppState.fnPtr(AppState.fileChannel, 8))
                            End If
                            fileProperties &= ";    Select. lines=" & lineCount & ";"
                        End If
                        newWidth = reZoom(351)
                    Else
                        fileProperties = wReplace(AppState.fileDetails(3), "SVersion", "WFS version", 0, 0, 0)
                        newWidth = reZoom(491)
                    End If
                    ' The columns split the panel 30/70. With newWidth 351 they get 105 and 246
                    ' pixels, after the implicit conversion to Integer rounds 105.3 and 245.7.
                    .Columns(1).Width = newWidth * 0.3
                    .Columns(2).Width = newWidth * 0.7
                    ' This closing '; = ;' ensures at least one segment holds '=', so at least one
                    ' row exists and the sizing code below can read Rows(0).
                    fileProperties &= "; = ;"
                    zh = fileProperties.Split(";")
                    .Rows.Clear()
                    .ShowCellToolTips = False
                    Dim cnt As Integer = 0
                    ' tuFields is shrunk to four slots for the rows here and given back its fields
                    ' after, since other code uses them.
                    Dim keepFields() As String = tuFields
                    ReDim tuFields(3)
                    For idx = 0 To zh.Length - 1
                        ' nbr is the 1-based position of the first '=', or 0 when there is none.
                        ' Segments without '=', such as the empty text between ';;', add no row,
                        ' and cnt counts only the rows added.
                        nbr = zh(idx).IndexOf("=") + 1
                        If nbr > 0 Then
                            tuFields(0) = ""
                            tuFields(1) = wMid(zh(idx), 1, nbr - 1)
                            tuFields(2) = wMid(zh(idx), nbr + 1, -1)
                            .Rows.Add(tuFields)
                            ' Row height follows the UI font: a 10-point font gives 23 pixels.
                            .Rows(cnt).Height = uiFont.Size * 2.3
                            cnt += 1
                        End If
                    Next idx
                    tuFields = keepFields
                    ' nbr first holds the panel's top, 16 pixels above the properties icon. It is
                    ' then reused for the full height: the row count times the first row's height,
                    ' plus 4.
                    nbr = iconFileProperties.Top - 16
                    .Left = ResultsGrid.Left
                    .Visible = True
                    .RowsDefaultCellStyle.Padding = New Padding(1)
                    .BringToFront()
                    .Top = nbr
                    ' The panel starts as a 1x1 box so the loop below can grow it from there.
                    .Height = 1
                    .Width = 1
                    If .Rows.Count > 0 Then
                        .Height = cnt * .Rows(0).Height + 4
                        nbr = cnt * .Rows(0).Height + 4
                    End If
                    ' Width grows by 16 pixels per step, with a 1 ms wait and a refresh between
                    ' steps. Height gains one row per step and is pulled back to nbr before each
                    ' gain, so it can exceed the full height by one row until the final sizing.
                    ' Example: newWidth 351 gives widths 1, 17, ... 321, which is 21 steps.
                    For idx = 1 To newWidth - 15 Step 16
                        .Width = idx
                        If newHeight > nbr Then newHeight = nbr
                        newHeight += .Rows(0).Height
                        .Height = newHeight
                        MachineTranslation.waitMilliSeconds(1, True)
                        .Refresh()
                    Next idx
                    ' The exact width and height are set after the loop, because its last step
                    ' stops short of them.
                    .Width = newWidth
                    .Height = nbr
                    .TabStop = False
                    .Refresh()
                    ' Marks the panel as open and moves keyboard focus to it. It also clears the
                    ' ResultsGrid current cell and the panel's selection, so no row shows as
                    ' selected.
                    AppState.modelessFormRunning = 4
                    Me.ActiveControl = DataGridView2
                    ResultsGrid.CurrentCell = Nothing
                    .ClearSelection()
                End If
                isGridKeyDown = lastState
            End If
        End With
    End Sub
    ''' <summary>
    ''' Both find icons send a synthesized key combination to DGV_KeyDown on ResultsGrid, so the
    ''' search runs through the same code as the keyboard. The two handlers differ only in the key
    ''' bits they pass.
    ''' </summary>
    Private Sub findNext_Click(sender As Object, e As EventArgs) Handles findNextIcon.Click
        HideModeless()
        DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.Back Or Keys.Control Or Keys.Space))
    End Sub
    Private Sub findPrev_Click(sender As Object, e As EventArgs) Handles findPrevIcon.Click
        HideModeless()
        DGV_KeyDown(ResultsGrid, New KeyEventArgs(Keys.RButton Or Keys.MButton Or Keys.Control Or Keys.Space))
    End Sub
    Private Sub findCase_Click(sender As Object, e As EventArgs) Handles findCaseIcon.Click
        HideModeless()
        ' The per-tab comparison flips between OrdinalIgnoreCase and Ordinal, and any other stored
        ' value becomes OrdinalIgnoreCase. A single border on the icon marks case-sensitive
        ' search. getTextXY and DGV_CellPainting pass this value to IndexOf.
        If AppState.findCase(AppState.fileChannel) = StringComparison.OrdinalIgnoreCase Then
            AppState.findCase(AppState.fileChannel) = StringComparison.Ordinal
            findCaseIcon.BorderStyle = BorderStyle.FixedSingle
        Else
            AppState.findCase(AppState.fileChannel) = StringComparison.OrdinalIgnoreCase
            findCaseIcon.BorderStyle = BorderStyle.None
        End If
    End Sub
    Private Sub findWholeIcon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles findWholeIcon.Click
        HideModeless()
        ' Whole-word mode is a per-tab flag, and the icon gets a border while it is on. While the
        ' flag is on, the painting code checks hits with instrWholeWord.
        AppState.findWW(AppState.fileChannel) = Not AppState.findWW(AppState.fileChannel)
        If AppState.findWW(AppState.fileChannel) Then
            findWholeIcon.BorderStyle = BorderStyle.FixedSingle
        Else
            findWholeIcon.BorderStyle = BorderStyle.None
        End If
    End Sub
    Private Sub Control_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles gridLabelTestSize.DragEnter, ToolStripStatusLabel1.DragEnter, ToolStripStatusLabel2.DragEnter, ResultsGrid.DragEnter, Me.DragEnter
        ' The form is activated as soon as a drag enters. Only file lists are accepted; anything
        ' else keeps the default effect, so the drop is refused.
        Activate()
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy ' show it's ok to drag here
        End If
    End Sub
    Private Sub Control_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles gridLabelTestSize.DragDrop, ToolStripStatusLabel1.DragDrop, ToolStripStatusLabel2.DragDrop, ResultsGrid.DragDrop, Me.DragDrop
        ' The dropped files are opened by the timer (-121), once the drop has returned.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' The paths are kept in the shared zh array, which processDragDrop reads when the
            ' timer fires.
            zh = CType(e.Data.GetData(DataFormats.FileDrop), String())
            timerFunctionNumber = -121
            Timer1.Start()
            timerIsStarted = True
        End If
    End Sub
    Public Sub processDragDrop()
        ' Drops are ignored while WebBrowserTarget is visible. Only the first path in zh is
        ' handled, because the loop ends with Exit For after one file. The timer is stopped first
        ' so the drop is not processed again.
        If Not WebBrowserTarget.Visible Then
            For Each s As String In zh
                Timer1.Stop()
                timerIsStarted = False
                ' At most five tabs; an empty current tab is reused. The check comes before any file is closed.
                If nbrTabs > 4 And fileName(fileChannel, 0).Length > 0 Then
                    WfMessageBox("All 5 tabs are used.~~Please close one tab to make space for the new file.", 0, "+Tools")
                    Exit Sub
                End If
                addressBox.Text = s
                MachineTranslation.closeBinaryFile()
                HideModeless()
                modelessFormRunning = 0
                iconBrowse.ForeColor = UItextColor
                ' A first-tab name shorter than 4 characters counts as no open tabs, so the file
                ' goes to channel 0 as the only tab. Otherwise a new channel is taken only when
                ' the current tab already holds a file, and an empty current tab is reused.
                ' Example: nbrTabs 2 with channel 1 filled gives channel 2 and nbrTabs 3.
                If fileName(0, 0).Length < 4 Then nbrTabs = 0
                If nbrTabs > 0 Then
                    If fileName(fileChannel, 0).Length > 0 Then
                        fileChannel = nbrTabs
                        nbrTabs += 1
                    End If
                Else
                    fileChannel = 0
                    nbrTabs = 1
                End If
                Me.BringToFront()
                ' The source language is cleared before opening, so it is not carried over from
                ' whatever the channel held before.
                flObject(fileChannel).bSourceLang = ""
                userOpensFile(s)
                Exit For
            Next
        End If
    End Sub
    ''' <summary>
    ''' The file is assembled in memory on scratch channel 22, which takes the current tab's line
    ''' ending, and is written once under the chosen path. Afterwards either the new file opens in a
    ''' tab, or the original channel is restored and the TM or glossary in use is reloaded. The
    ''' format comes from channel 22's fnPtr slots 5 and 6, which are read here and not set.
    ''' </summary>
    Public Sub createNewFile()
        'Create new file (TMX, TBX, TXT) according to the file type set by the user with button/click or menu.
        Dim currentFileChannel As Integer = fileChannel
        Dim canBeDefault As Boolean
        Dim tempo As String = ""
        Dim currentLine As String
        Dim messageText As String
        Dim bptr As Integer
        Dim suggestedFileName As String = ""
        Dim fileSaved As String = ""
        Dim filter As String = ""
        Dim indexInArray As Integer = -1
        canBeDefault = fnPtr(fileChannel, 3) = 5  ' drawn from button click else menu choose text file type
        fileEOL(22) = fileEOL(fileChannel)
        fileChannel = 22
        ' The header counts the new file's own entry and marks, not those of the file made before.
        fnPtr(fileChannel, 7) = 1
        fnPtr(fileChannel, 8) = 0
        ' Slot 5 = 0 gives TXT: slot 6 = 1 marks a glossary (slot 3 = 2), and any other value a TM
        ' (slot 3 = 1). Any other slot 5 value gives TMX when slot 6 = 0 (slot 3 = 3), and TBX
        ' otherwise (slot 3 = 4).
        If fnPtr(fileChannel, 5) = 0 Then
            If fnPtr(fileChannel, 6) = 1 Then
                fnPtr(fileChannel, 3) = 2
                suggestedFileName = "PlusTools_GLO.txt"
                tempo = makeTXTheader()
            Else
                fnPtr(fileChannel, 3) = 1
                suggestedFileName = "PlusTools_TM.txt"
                tempo = makeTXTheader()
            End If
            filter = "Solnorix Classic TXT file|*.txt"
        Else
            If fnPtr(fileChannel, 6) = 0 Then
                fnPtr(fileChannel, 3) = 3
                tempo = makeTMXheader()
                filter = "Oasis TMX|*.tmx"
                suggestedFileName = "PlusTools_TM.tmx"
            Else
                fnPtr(fileChannel, 3) = 4
                tempo = makeTBXheader()
                filter = "Oasis Term base|*.tbx"
                suggestedFileName = "PlusTools_GLO.tbx"
            End If
        End If
        ' One starter entry with placeholder source and target text follows the header, each part
        ' ended by the channel's line ending. Only slot 5 = 1 adds a footer.
        currentLine = createNewEntry(fileUserInitials, "Edit source text (press Enter)", "Edit target text (press Enter)")
        tempo &= fileEOL(fileChannel) & currentLine & fileEOL(fileChannel)
        If fnPtr(fileChannel, 5) = 1 Then tempo &= addFooter()
        ' The TXT header's size is the new file's, known only now: UTF-16 as written below, with
        ' the BOM that openBinaryFile puts first (one unit). The header keeps its width.
        If fnPtr(fileChannel, 5) = 0 Then
            ' Example: a 300-character body gives bFileLenChars 301. Only the first line is
            ' replaced, since everything from the first line end onward is kept.
            flObject(fileChannel).bUnicode = -2
            flObject(fileChannel).bFileLenChars = tempo.Length + 1
            tempo = makeTXTheader() & tempo.Substring(tempo.IndexOf(fileEOL(fileChannel)))
        End If
        ' An empty return means no path was chosen, and nothing is written.
        fileSaved = saveFileAs(suggestedFileName, filter)
        If fileSaved.Length >= 1 Then
            ' Channel 22 and the mtFnnb channel are both closed before writing, and fileChannel
            ' returns to 22 for the writes below.
            MachineTranslation.closeBinaryFile()
            fileChannel = mtFnnb
            MachineTranslation.closeBinaryFile()
            fileChannel = 22
            MachineTranslation.fileExists(fileSaved, True)
            ' Doubled extensions such as '.tmx.tmx' are collapsed first.
            MachineTranslation.ListReplace(fileSaved, ".txt.txt:.txt,.tmx.tmx:.tmx,.tbx.tbx:.tbx", 1)
            ' If the name has an extension after the last folder separator and it is not .txt,
            ' .tmx or .tbx, it is replaced with the one the format needs. For example, 'terms.csv'
            ' saved as TBX becomes 'terms.tbx'. A name with no dot is kept as given.
            bptr = fileSaved.LastIndexOf(".")
            If bptr > 0 And bptr > fileSaved.LastIndexOf(folderSeparator) Then
                If ",.txt,.tmx,.tbx".IndexOf(fileSaved.Substring(bptr), 0, StringComparison.OrdinalIgnoreCase) = -1 Then
                    fileSaved = fileSaved.Substring(0, bptr)
                    If fnPtr(fileChannel, 5) = 0 Then
                        fileSaved &= ".txt"
                    Else
                        If fnPtr(fileChannel, 3) = 4 Then
                            fileSaved &= ".tbx"
                        Else
                            fileSaved &= ".tmx"
                        End If
                    End If
                End If
            End If
            fileName(fileChannel, 0) = fileSaved
            messageText = "Make the new TM~~" & fileSaved
            Dim newFileIsConfigured As Boolean = False
            ' For a glossary, 'TM' in the prompt becomes 'glossary'. The first question that
            ' returns 6 sets the file as the critical glossary (whichGlo 0) or the ancillary one
            ' (whichGlo 1). The ancillary question is asked only after the critical one is
            ' refused.
            If fnPtr(fileChannel, 6) = 1 Then
                messageText = wReplace(messageText, "TM", "glossary", 0, 0, 0)
                ' offer to change active critical or ancillary glossary only when creating a file from New button
                If fnPtr(fileChannel, 5) = 0 And canBeDefault Then
                    If WfMessageBox(messageText & "~~the new active critical glossary?", 4, "+Tools") = 6 Then
                        whichGlo = 0
                        catGlossaryFile(whichGlo) = fileName(fileChannel, 0)
                        userUsesGlo1 = True
                        newFileIsConfigured = True
                    Else
                        If WfMessageBox(messageText & "~~the new active ancillary glossary?", 4, "+Tools") = 6 Then
                            whichGlo = 1
                            catGlossaryFile(whichGlo) = fileName(fileChannel, 0)
                            userUsesGlo2 = True
                            newFileIsConfigured = True
                        End If
                    End If
                End If
            Else
                ' A TM can be made active only when creation started from the button and the name
                ' holds no '.tmx', so TMX-named files are not offered.
                If canBeDefault And fileName(fileChannel, 0).IndexOf(".tmx", 0, StringComparison.OrdinalIgnoreCase) = -1 Then
                    If WfMessageBox(messageText & "~~the active TM?", 4, "+Tools") = 6 Then
                        catTMfile = fileName(fileChannel, 0)
                        userUsesTM = True
                        newFileIsConfigured = True
                    End If
                End If
            End If
            ' Opening in a tab is offered only when the file was not made active and fewer than 5
            ' tabs are open. On 6, nbrTabs grows by one and the new last slot takes the path;
            ' example: nbrTabs 2 becomes 3, and slot 2 is used. Otherwise indexInArray stays -1.
            If Not newFileIsConfigured And nbrTabs < 5 Then
                If WfMessageBox("Open " & fileName(fileChannel, 0) & "~~in view/edit mode?", 4, "+Tools") = 6 Then
                    If nbrTabs < 11 Then nbrTabs += 1
                    indexInArray = nbrTabs - 1
                    If indexInArray < 0 Then indexInArray = 0
                    fileName(indexInArray, 0) = fileSaved
                End If
            End If
            fileName(fileChannel, 0) = fileSaved
            ' The write settings describe the new file: bBomSize is set to 0 when slot 5 is 1,
            ' bUnicode is -2 (UTF-16) for TXT, and bFileLenChars is the final text length.
            ' busFormDialogTab is saved in bptr before the write.
            If fnPtr(fileChannel, 5) = 1 Then
                flObject(fileChannel).bUnicode = 3
                flObject(fileChannel).bBomSize = 0 ' not the BOM of a file made before
            Else
                flObject(fileChannel).bUnicode = -2
            End If
            flObject(fileChannel).bFileLenChars = tempo.Length
            bptr = busFormDialogTab
            ' Opening, writing the whole text at offset 0 and closing run in that order on channel
            ' 22.
            MachineTranslation.openBinaryFile(True)
            MachineTranslation.writeBinaryText(0, tempo, False)
            MachineTranslation.closeBinaryFile()
            ' With a tab chosen, that channel is opened normally, with busFormDialogTab reset to
            ' 0.
            If indexInArray > -1 Then
                fileChannel = indexInArray
                busFormDialogTab = 0
                OpenAnyFile()
            Else
                fileChannel = currentFileChannel
                If canBeDefault Then fnPtr(fileChannel, 3) = 5   ' restore it
                ' The TM channel was closed for the writing: the TM in use is opened again, and a TM
                ' made active is loaded (indexed) at once, as Browse TM loads it, so it is searched;
                ' a glossary made active is loaded too, so terms are added to its content.
                If newFileIsConfigured And fnPtr(22, 6) = 0 Then thisTMindex(0) = ""
                If canBeDefault Then openTMloadIndex()
                If newFileIsConfigured And fnPtr(22, 6) = 1 Then catTool.openGlossaryLoadIndex(whichGlo)
            End If
            ' When the file was made active, busFormDialogTab becomes its saved value plus 100.
            ' Otherwise it keeps what the branch above left.
            If newFileIsConfigured Then busFormDialogTab = bptr + 100
        End If
    End Sub
#Region "Catch events"
    Private Sub dataGridView2_Keydown(sender As Object, e As KeyEventArgs) Handles DataGridView2.KeyDown
        ' While WebBrowserTarget is visible, keys are swallowed and focus is moved by
        ' setActiveControl(False). The key code plus 1000 is stored in timedKeyCode.
        If WebBrowserTarget.Visible Then
            e.SuppressKeyPress = True
            setActiveControl(False)
            timedKeyCode = e.KeyCode + 1000
        Else
            ' Enter reads the panel through getDGV2key, hides the panel, and leaves function -313
            ' to Timer1 so it runs after the key event returns. Escape only closes the panel, and
            ' other keys pass through.
            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
                getDGV2key()
                timerFunctionNumber = -313
                makeGridView2Visible(False, False)
                Timer1.Start()
                timerIsStarted = True
            End If
            If e.KeyCode = Keys.Escape Then
                e.SuppressKeyPress = True
                HideModeless()
            End If
        End If
    End Sub
    Private Sub filePropertiesIcon_Click(sender As Object, e As EventArgs) Handles iconFileProperties.Click
        ' Opens the properties panel when it is not open (state 4), and closes it when it is.
        showHideFileProperties(Not (modelessFormRunning = 4))
    End Sub
    ''' <summary>
    ''' Flips the tab's fnPtr slot 4 between 0 and 1; DGV_CellPainting reads this flag to decide
    ''' whether to split cell text into lines. The editor is then redrawn, with the file variables
    ''' pushed before the redraw and popped after it. Nothing happens while WebBrowserTarget or
    ''' gridEditBox is visible, or when slot 3 is 5.
    ''' </summary>
    Private Sub changeColumns()
        Dim showLockIconAgain As Boolean
        If Not (WebBrowserTarget.Visible Or gridEditBox.Visible) Then ' exit if keystroke absorbed as command or not available (user judgment)
            ' The search bar's visibility is read before the redraw and restored after it, and
            ' suspendDisplay and blockEvents are cleared at the end.
            showLockIconAgain = findNextIcon.Visible
            If fnPtr(fileChannel, 3) <> 5 Then
                If fnPtr(fileChannel, 4) = 0 Then
                    fnPtr(fileChannel, 4) = 1
                Else
                    fnPtr(fileChannel, 4) = 0
                End If
                pushFileVariables(9, False)
                redrawEditor()
                popFileVariables(9, False)
                displayEditorPage(True, False)
                showSearchBar(showLockIconAgain)
                suspendDisplay = False
                blockEvents = False
            End If
        End If
    End Sub
    Private Sub MouseDownOutside(sender As Object, e As MouseEventArgs) Handles searchReplaceIcon.MouseDown, findPrevIcon.MouseDown, findNextIcon.MouseDown
        HideModeless()
    End Sub
    ''' <summary>
    ''' Starts a thumb drag. The offset between the pointer and the thumb's top is kept, so the
    ''' thumb does not jump to the pointer.
    ''' </summary>
    Private Sub MyScrollCursorMouseDown(sender As Object, e As MouseEventArgs) Handles myScrollCursor.MouseDown
        If Not WebBrowserTarget.Visible Then
            Dim nbr As Integer
            HideModeless()
            isCursorMouseDown = True
            mouseCursorOffset = Cursor.Position.Y - Me.Top - myScrollCursor.Top
            ' The label is sized once for '100%', its widest text, and then fixed so its width
            ' does not change as the percentage changes. It is placed just left of the thumb.
            LabelProgress.Text = "100%"
            LabelProgress.AutoSize = True
            nbr = LabelProgress.Width
            LabelProgress.AutoSize = False
            LabelProgress.Width = nbr
            LabelProgress.Left = myScrollCursor.Left - nbr - 2
            LabelProgress.Visible = True
            LabelProgress.ForeColor = UItextColor
            LabelProgress.BackColor = idleTabBackColor
        End If
    End Sub
    Private Sub myScrollCursor_MouseMove(sender As Object, e As MouseEventArgs) Handles myScrollCursor.MouseMove
        If Not WebBrowserTarget.Visible Then
            With CType(sender, Label)
                If isCursorMouseDown Then
                    Dim mouseY As Integer = Cursor.Position.Y - Me.Top
                    Dim topOfCursor As Integer = mouseY - .Top
                    ' Moves of less than 3 pixels since the last handled one are ignored, which
                    ' limits repaints.
                    If Math.Abs(topOfCursor - oldTopOfCursor) >= 3 Then
                        oldTopOfCursor = topOfCursor
                        ' The thumb is clamped to the track: its top no higher than myScrollTop +
                        ' 2, and its bottom no lower than myScrollTop + myScrollHeight + 2.
                        If mouseY - mouseCursorOffset < myScrollTop + 2 Then
                            mouseY = myScrollTop + mouseCursorOffset + 2
                        End If
                        If mouseY + myScrollCursor.Height - mouseCursorOffset > myScrollTop + myScrollHeight + 2 Then
                            mouseY = myScrollTop + myScrollHeight + mouseCursorOffset - myScrollCursor.Height + 2
                        End If
                        myScrollCursor.Top = mouseY - mouseCursorOffset
                        ' Above 50%, the thumb height is taken off the track so the lowest
                        ' position reaches 100; at or below 50%, the full track height is used.
                        ' The previous value picks the formula. Example: with myScrollTop 100,
                        ' myScrollHeight 400 and a 40-pixel thumb, mouseY 460 in the upper half
                        ' gives 360 / 360 = 100%, and mouseY 200 in the lower half gives 100 / 400
                        ' = 25%.
                        If myScrollPercent > 50 Then
                            If myScrollHeight - myScrollCursor.Height > 0 Then
                                myScrollPercent = (mouseY - myScrollTop) / (myScrollHeight - myScrollCursor.Height) * 100
                            End If
                        Else
                            If myScrollHeight > 0 Then
                                myScrollPercent = (mouseY - myScrollTop) / myScrollHeight * 100
                            End If
                        End If
                        ' Any value above 98 is kept and shown as 100.
                        If myScrollPercent > 98 Then myScrollPercent = 100
                        LabelProgress.Top = myScrollCursor.Top - 18
                        LabelProgress.Text = myScrollPercent & "%"
                    End If
                End If
            End With
        End If
    End Sub
    Private Sub myScrollCursorMouseUp(sender As Object, e As MouseEventArgs) Handles myScrollCursor.MouseUp
        ' Nothing is done when finalizeCell(False) returns True. Releasing a drag scrolls the view
        ' once through myScrollbarScroll, rather than on every move.
        If Not finalizeCell(False) Then
            If Not WebBrowserTarget.Visible Then
                If isCursorMouseDown Then
                    isCursorMouseDown = False
                    myScrollbarScroll()
                End If
                ' The label returns to translation progress only when it sits above the progress
                ' bar, catProgress is on and slot 3 is 5. Otherwise setLabelProgress resets it.
                If LabelProgress.Top < ProgressBar1.Top + 2 And catProgress And fnPtr(fileChannel, 3) = 5 Then
                    refreshTranslationProgress()
                Else
                    setLabelProgress()
                End If
            End If
        End If
    End Sub
    Private Sub DGV_MouseUp(sender As Object, e As MouseEventArgs) Handles ResultsGrid.MouseUp
        ' While theJob is set, a mouse-up only finalizes the edited cell. Otherwise the y position
        ' is kept in dgvMouseY. If events are not blocked and a cell is current, the selection is
        ' checked and the track bar and panels are hidden.
        If theJob Then
            finalizeCell(False)
        Else
            dgvMouseY = e.Y
            If Not blockEvents Then
                If ResultsGrid.CurrentCell IsNot Nothing Then
                    dgvVerifySelectedLineColumn(True)
                    If TrackBar1.Visible Then TrackBar1.Visible = False
                    HideModeless()
                    blockEvents = False
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Finds the next unmarked hit of searchExpression in gridCellLines, where column 0 holds each
    ''' displayed line and column 1 a working copy. The whole expression is tried first on lines
    ''' from 0 up to the first empty line (at most 10). If it is absent, the last word is dropped
    ''' and the search repeats. A hit is overwritten in column 1 with w06 padding so the next call
    ''' finds the following one. foundExpression returns the hit, strFromLeft the text left of it,
    ''' and lnNb its line.
    ''' </summary>
    Public Sub getTextXY(searchExpression As String, ByRef foundExpression As String, ByRef strFromLeft As String, ByRef lnNb As Integer)
        Dim ptr1 As Integer
        Dim ptr3 As Integer
        Dim ptr4 As Integer
        Dim selectionLen As Integer
        Dim nbrWords As Integer
        Dim selection As String = ""
        Dim isFound As Boolean = False
        lnNb = 0
        Try
            ptr3 = searchExpression.Length + 1
            Do While ptr3 > 0
                selection = searchExpression.Substring(0, ptr3 - 1)
                lnNb = 0
                Do
                    If findWW(fileChannel) Then
                        ptr1 = instrWholeWord(1, gridCellLines(lnNb, 1), selection, findCase(fileChannel))
                    Else
                        ptr1 = gridCellLines(lnNb, 1).IndexOf(selection, 0, findCase(fileChannel)) + 1
                    End If
                    If ptr1 > 0 And nbrWords > 0 Then
                        If ptr1 >= gridCellLines(lnNb, 1).Length - selection.Length Then
                            ptr4 = gridCellLines(lnNb + 1, 1).IndexOf(searchExpression.Substring(ptr3), 0, findCase(fileChannel)) + 1
                            If ptr4 = 0 Or ptr4 > 3 Then ptr1 = 0
                        Else
                            ptr1 = 0
                        End If
                    End If
                    If ptr1 > 0 Then
                        selectionLen = selection.Length
                        ' The hit is clipped when it runs past the end of the displayed line.
                        If ptr1 - 1 + selectionLen > gridCellLines(lnNb, 0).Length Then selectionLen = gridCellLines(lnNb, 0).Length - ptr1
                        foundExpression = gridCellLines(lnNb, 0).Substring(ptr1 - 1, selectionLen)
                        strFromLeft = gridCellLines(lnNb, 0).Substring(0, ptr1 - 1)
                        gridCellLines(lnNb, 1) = wReplace(gridCellLines(lnNb, 1), selection, w06.PadRight(selectionLen, w06), 1, 1, 1)
                        isFound = True
                        ' For a wrapped phrase, the dropped words go to paintLeftOver, which
                        ' DGV_CellPainting marks on the next line.
                        If ptr3 < searchExpression.Length Then
                            paintLeftOver = searchExpression.Substring(ptr3).Trim
                        End If
                        Exit Do
                    End If
                    lnNb += 1
                Loop Until gridCellLines(lnNb, 0).Length < 1 Or lnNb > 9
                ' ptr3 becomes one past the last space before the current end, so the next
                ' selection drops one word: 'red car' (ptr3 8) gives ptr3 4 and 'red'. With no
                ' space left, ptr3 is 0 and the search ends.
                ptr3 = selection.LastIndexOf(" ", ptr3 - 2) + 1
                nbrWords += 1
                If isFound Then Exit Do
            Loop
        Catch ex As Exception
            ' Any exception goes to debugSub, and lnNb and the outputs keep what was set before
            ' it.
            MachineTranslation.debugSub(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Paints ResultsGrid cells with the find text or concordance words marked. The background is
    ''' painted first, highlight rectangles are filled behind each hit, and the text is painted on
    ''' top. Cells are painted plainly when the search bar is hidden, autoMode is on, a cell is
    ''' being edited or there is no find text.
    ''' </summary>
    Private Sub DGV_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles ResultsGrid.CellPainting
        Dim ctr As Integer
        Dim show As Integer = 0
        e.PaintBackground(e.CellBounds, True)
        ' begin highlight watchword stings
        If Not findNextIcon.Visible Or autoMode > 0 Or dgvCellEditing <> 0 Or findText(fileChannel).Length < 1 Then
            e.PaintContent(e.CellBounds)
            e.Handled = True
            blockEvents = False
            Exit Sub
        End If
        Dim value As String = DirectCast(e.Value, String)
        Dim ptr3 As Integer
        Dim ptr2 As Integer
        Dim lnNb As Integer
        Dim selection As String = ""
        Dim whichOne As String = ""
        Dim highlightArea As Rectangle
        Dim leftOver As String = ""
        Dim selectionWidth As Integer
        Dim strFromLeftLen As Integer
        Dim drawingSurface As Graphics
        ' show decides whether to mark. The find text must appear in the cell, checked as a whole
        ' word only when whole-word mode is on and the text has no space. A concordance filter
        ' (typeOfFilter 2) limits marks to the source column (index 0), the target column (1) or
        ' both (2).
        If value IsNot Nothing Then
            If value.IndexOf(findText(fileChannel), 0, findCase(fileChannel)) > -1 Then
                show = 1
                If findWW(fileChannel) And findText(fileChannel).IndexOf(" ") + 1 = 0 Then
                    If instrWholeWord(1, value, findText(fileChannel), findCase(fileChannel)) < 1 Then
                        show = 0
                    End If
                End If
            End If
            If typeOfFilter(fileChannel) = 2 Then
                Select Case concordanceIndex(fileChannel)
                    Case 0
                        If Not e.ColumnIndex = gridSourceIdx Then show = 0
                    Case 1
                        If Not e.ColumnIndex = gridTargetIdx Then show = 0
                    Case 2
                        If Not (e.ColumnIndex = gridSourceIdx Or e.ColumnIndex = gridTargetIdx) Then show = 0
                End Select
            End If
            ' With a concordance filter applied, a hit on any search word also turns marking on;
            ' words are read up to the first empty slot. The first matching word decides,
            ' including its whole-word check.
            If FilterIsApplied(fileChannel) > 0 And typeOfFilter(fileChannel) = 2 Then
                If searchWords Is Nothing Then createSearchWords()
                For idx = 0 To searchWords.Length - 1
                    If searchWords(idx) Is Nothing Then
                        Exit For
                    Else
                        If searchWords(idx).Length < 1 Then
                            Exit For
                        Else
                            If value.IndexOf(searchWords(idx), 0, findCase(fileChannel)) > -1 Then
                                show = 1
                                If findWW(fileChannel) Then
                                    If instrWholeWord(1, value, searchWords(idx), findCase(fileChannel)) < 1 Then
                                        show = 0
                                    End If
                                End If
                                Exit For
                            End If
                        End If
                    End If
                Next idx
            End If
            ' Marks are left off while any panel, progress bar, busy form or busy flag is up.
            If modelessFormRunning <> 0 Or progressBarShown Or busFormShown Or vbBusy Then
                show = 0
            End If
            If show = 0 Then
                e.PaintContent(e.CellBounds)
                e.Handled = True
                blockEvents = False
                Exit Sub
            End If
            If e.RowIndex >= 0 And e.ColumnIndex >= 0 Then
                ' A placeholder list is made when no search words exist, so the loop below has an
                ' entry to read.
                If searchWords Is Nothing Then
                    searchWords = "<]@#!".Split(" "c)
                End If
                highlightArea = New Rectangle()
                leftOver = ""
                whichOne = ""
                selection = ""
                drawingSurface = e.Graphics
                blockEvents = True
                If value.IndexOf(w1310) > -1 Then value = value.Replace(w1310, "")
                If fnPtr(fileChannel, 4) = 1 Then
                    createArrayOfLines(value, e.ColumnIndex, False)
                Else
                    gridCellLines(0, 0) = value
                    gridCellLines(0, 1) = value
                    gridCellLines(1, 0) = ""
                    gridCellLines(1, 1) = ""
                End If
                Dim highlightBrush As New SolidBrush(highlightedTextBackground)
                ' In concordance mode each search word is marked, up to 10; otherwise only the
                ' find text is. An empty trimmed word ends the loop.
                For ctr = 0 To searchWords.Length - 1
                    If typeOfFilter(fileChannel) = 2 Then
                        selection = searchWords(ctr).Trim
                    Else
                        selection = findText(fileChannel).Trim
                        If ctr > 0 Then Exit For
                    End If
                    If ctr > 9 Or selection.Length < 1 Then Exit For
                    If findWW(fileChannel) Then
                        ptr2 = instrWholeWord(1, value, selection, findCase(fileChannel))
                    Else
                        ptr2 = value.IndexOf(selection, 0, findCase(fileChannel)) + 1
                    End If
                    lnNb = 0
                    paintLeftOver = ""
                    ' ptr2 is the 1-based position of the current hit in the cell text, and each
                    ' round asks getTextXY where that hit sits on screen. A pending paintLeftOver
                    ' is placed before the next hit, so the second part of a wrapped phrase is
                    ' marked too.
                    Do While ptr2 > 0
                        If gridCellLines(lnNb, 0).Length < 1 Or lnNb > 9 Then Exit Do
                        leftOver = ""
                        If paintLeftOver.Length > 0 Then
                            getTextXY(paintLeftOver, leftOver, whichOne, lnNb)
                            paintLeftOver = ""
                            strFromLeftLen = 0
                        Else
                            getTextXY(selection, leftOver, whichOne, lnNb)
                        End If
                        If lnNb > 0 And
                            fnPtr(fileChannel, 4) = 0 Then Exit Do
                        ' The rectangle sits on the hit's line: the cell top, plus a zoomed
                        ' 5-pixel margin, plus the line index times the line height. Here whichOne
                        ' holds the text left of the hit and leftOver the hit itself, in the order
                        ' getTextXY returns them.
                        highlightArea.Y = e.CellBounds.Y + reZoom(5) + dgvLineHeightPixels * lnNb
                        highlightArea.Height = dgvLineHeightPixels - 3
                        selectionWidth = TextRenderer.MeasureText(drawingSurface, whichOne, gridFont, e.CellBounds.Size, TextFormatFlags.NoPrefix).Width
                        If ctr > 0 Then
                            strFromLeftLen = TextRenderer.MeasureText(drawingSurface, leftOver, gridFont, e.CellBounds.Size, TextFormatFlags.NoPrefix).Width
                        Else
                            ' The width is reused when the last measured text is this same
                            ' one, which saves a MeasureText call for the first search word.
                            If wasMeasuredText = leftOver Then
                                strFromLeftLen = wasMeasuredlength
                                wasMeasuredText = leftOver
                            Else
                                strFromLeftLen = TextRenderer.MeasureText(drawingSurface, leftOver, gridFont, e.CellBounds.Size).Width
                                wasMeasuredText = leftOver
                                wasMeasuredlength = strFromLeftLen
                            End If
                        End If
                        show = 1
                        ' When the marked area passes the cell's right edge, line mode shortens
                        ' the mark by the overflow. Single-line mode instead fills the whole cell
                        ' width minus margins and skips the normal mark.
                        If (selectionWidth + strFromLeftLen) > e.CellBounds.Width Then
                            If fnPtr(fileChannel, 4) = 1 Then
                                ptr3 = (selectionWidth + strFromLeftLen) - e.CellBounds.Width
                                strFromLeftLen = strFromLeftLen - ptr3
                            Else
                                show = 0
                                highlightArea.X = e.CellBounds.X + 3
                                highlightArea.Width = e.CellBounds.Width - 5
                                If highlightArea.Width < 1 Then
                                    highlightArea.Width = 1
                                End If
                                drawingSurface.FillRectangle(highlightBrush, highlightArea)
                            End If
                        End If
                        If show = 1 Then
                            ' The mark starts at the width of the text to its left, less 5 pixels,
                            ' and is narrowed by 0.7 of the font size. When the left text is at
                            ' most 5 pixels wide, the mark starts 5 pixels into the cell. It is
                            ' drawn only if it stays within 2 pixels of the cell bounds.
                            If selectionWidth > 5 Then
                                highlightArea.X = e.CellBounds.X + selectionWidth - 5
                                highlightArea.Width = strFromLeftLen - gridFontSize * 0.7
                            Else
                                highlightArea.X = e.CellBounds.X + 5
                                highlightArea.Width = strFromLeftLen - 6
                            End If
                            If (highlightArea.Top + highlightArea.Height <= e.CellBounds.Top + e.CellBounds.Height + 2) _
                                And (highlightArea.Left + highlightArea.Width <= e.CellBounds.Left + e.CellBounds.Width + 2) Then
                                drawingSurface.FillRectangle(highlightBrush, highlightArea)
                            End If
                        End If
                        ' The next hit is searched from just after the current one's start.
                        ' Example: in 'ab ab' the hits are at 1 and 4; then the search returns 0
                        ' and the loop ends. While a wrapped part is pending, ptr2 stays put so
                        ' that part is drawn first.
                        If paintLeftOver.Length = 0 And ptr2 > 0 Then
                            If findWW(fileChannel) Then
                                ptr2 = instrWholeWord(ptr2 + 1, value, selection, findCase(fileChannel))
                            Else
                                ptr2 = value.IndexOf(selection, ptr2 + 1 - 1, findCase(fileChannel)) + 1
                            End If
                        End If
                    Loop
                Next ctr
                highlightBrush.Dispose()
                ' The text is painted last so it shows over the marks, and Handled stops the
                ' grid's own painting of the cell.
                e.PaintContent(e.CellBounds)
                e.Handled = True
                blockEvents = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Pressing a tab or its close label records the pointer's start position and its offsets from
    ''' the preview companion and from the form, for moving both while isFormMouseDown is set.
    ''' </summary>
    Private Sub tab_MouseDown(sender As Object, e As MouseEventArgs) Handles tabLabel0.MouseDown, tabBack.MouseDown, tabX0.MouseDown, tabLabel1.MouseDown, tabX1.MouseDown, tabLabel2.MouseDown, tabX2.MouseDown, tabLabel3.MouseDown, tabX3.MouseDown, tabLabel4.MouseDown, tabX4.MouseDown
        mouseOffPre.X = Cursor.Position.X - previewCompanion.Location.X
        mouseOffPre.Y = Cursor.Position.Y - previewCompanion.Location.Y
        mouseOffset.X = Cursor.Position.X - Me.Location.X
        mouseOffset.Y = Cursor.Position.Y - Me.Location.Y
        originalMouseOffset = System.Windows.Forms.Cursor.Position
        isFormMouseDown = True
    End Sub
#End Region
End Class
