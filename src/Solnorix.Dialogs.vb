''' <summary>
''' Main-form members that the editor and the dialogs reach on Solnorix: tabs, address bar,
''' scrolling to the ends of a file, filter description, live QA and MT setup.
''' </summary>
Partial Public Class Solnorix

    ' Names of the filter operators (filterOperator) and of the fields they test (filterField), as
    ' passFilter reads them. 5 and 6 take wildcards and regular expressions.
    Private ReadOnly filterOperatorNames() As String = {"contains", "does not contain", "begins with", "ends with", "is", "matches the wildcards", "matches the regex"}
    Private ReadOnly filterFieldNames() As String = {"the source", "the target", "the source or target", "the entry"}

    ''' <summary>
    ''' Chooses the MT engine of the minimal setup and says whether MT is active. In the minimal
    ''' setup the free engine is the one of channel catFreeMTidx (when above 0 and defined), named
    ''' by its [id=XX:Name]; otherwise the first usable engine of the settings is used.
    ''' </summary>
    Public Sub setCatMinimalMT()
        Dim theId As String
        If catMinimalSetup Then
            If catFreeMTidx > 0 And catFreeMTidx < 20 Then
                theId = findIniParam(mtProperties(catFreeMTidx).mtDef, "[id=", "]")
                If theId.IndexOf(":") > 1 Then
                    freeMTid = theId.Substring(0, theId.IndexOf(":"))
                    freeMTname = theId.Substring(theId.IndexOf(":") + 1)
                End If
            End If
            mtIsActive = catMinimalUsesMT And freeMTname.Length > 0
        Else
            mtIsActive = catUsesMT
            If catUsesMT Then mtIsActive = catTool.nextUsableMT(0)
        End If
    End Sub

    ''' <summary>
    ''' Gets the filter of the current file ready. A filter saved in findFilter(fileChannel, 0)
    ''' (separated by tabs: field, operator and operand of filter 1, AND or OR, then field,
    ''' operator and operand of filter 2) fills the filter slots (fileChannel and fileChannel + 10)
    ''' when no operand is set yet; the readable description goes into findFilter(fileChannel, 2),
    ''' e.g. "the source contains 'cat' AND the target does not contain 'chat'".
    ''' </summary>
    Public Sub explainFilter()
        Dim stored() As String
        Dim theNote As String = ""
        Dim second As Integer = fileChannel + 10
        If findFilter(fileChannel, 0) Is Nothing Then findFilter(fileChannel, 0) = ""
        If filterOperande(fileChannel) Is Nothing Then filterOperande(fileChannel) = ""
        If filterOperande(second) Is Nothing Then filterOperande(second) = ""

        If findFilter(fileChannel, 0).Length > 0 And filterOperande(fileChannel).Length = 0 Then
            stored = (findFilter(fileChannel, 0) & w09 & w09 & w09 & w09 & w09 & w09 & w09).Split(cTab)
            filterField(fileChannel) = wIntVal(stored(0))
            filterOperator(fileChannel) = wIntVal(stored(1))
            filterOperande(fileChannel) = stored(2)
            findFilter(fileChannel, 1) = stored(3) ' "AND", "OR" or "" (one condition)
            filterField(second) = wIntVal(stored(4))
            filterOperator(second) = wIntVal(stored(5))
            filterOperande(second) = stored(6)
            ' Operands holding commas are lists, except for wildcards and regex.
            filterIsList1 = filterOperator(fileChannel) < 5 And filterOperande(fileChannel).IndexOf(",") > -1
            filterIsList2 = filterOperator(second) < 5 And filterOperande(second).IndexOf(",") > -1
        End If

        If filterOperande(fileChannel).Length > 0 Then
            theNote = describeCondition(fileChannel)
            If filterOperande(second).Length > 0 Then
                If findFilter(fileChannel, 1) = "OR" Then theNote &= " OR " Else theNote &= " AND "
                theNote &= describeCondition(second)
            End If
        End If
        findFilter(fileChannel, 2) = theNote
    End Sub

    ' One condition in words: "<field> <operator> '<operand>'".
    Private Function describeCondition(ByVal theSlot As Integer) As String
        Dim theOperator As Integer = filterOperator(theSlot)
        Dim theField As Integer = filterField(theSlot)
        If theField < 0 Or theField > filterFieldNames.Length - 1 Then theField = filterFieldNames.Length - 1
        If theOperator < 0 Or theOperator > filterOperatorNames.Length - 1 Then theOperator = 0
        Return filterFieldNames(theField) & " " & filterOperatorNames(theOperator) & " '" & filterOperande(theSlot) & "'"
    End Function

    ''' <summary>
    ''' Draws the file tabs at the top of the window: one per open file (File 0 to 4) plus the
    ''' current tab when it is still empty. The current tab is highlighted, each tab shows its
    ''' file's icon and name, and its close mark (tabX) sits at its right end, hidden until hovered.
    ''' </summary>
    Public Sub drawTabs()
        Dim tabLeft As Integer = tabBack.Left + tabBack.Width + reZoom(8)
        Dim tabWidth As Integer
        Dim shownTabs As Integer = 0
        Dim theLabel As Label
        Dim theX As Label
        Dim theName As String
        Dim savedBlockEvents As Boolean = blockEvents

        ' The current tab's file is opened here when it is not open (OpenAnyFile closes it first):
        ' its type comes from its first block and its details from its header, so that its tab
        ' gets its icon and redrawEditor finds it ready to display.
        If flObject(fileChannel).bStatus = 0 And fileName(fileChannel, 0).Length > 1 Then
            ' A remote first block sets the block pointer to its own start (0); the tab's place
            ' (the ini's after a restart) is kept for redrawEditor, as a local read keeps it.
            Dim savedBlockPointer As Long = flObject(fileChannel).bBlockPointer
            openBinaryFile(False)
            guessFileType()
            grabFileDetails()
            flObject(fileChannel).bBlockPointer = savedBlockPointer
        End If

        blockEvents = True
        For i As Integer = 0 To 4
            If fileName(i, 0).Length > 0 Or i = fileChannel Then shownTabs += 1
        Next
        If shownTabs < 1 Then shownTabs = 1
        ' The tabs share the width left of the window icons, at most 220 pixels each.
        tabWidth = CInt((Me.ClientSize.Width - tabLeft - reZoom(140)) / shownTabs)
        If tabWidth > reZoom(220) Then tabWidth = reZoom(220)
        If tabWidth < reZoom(60) Then tabWidth = reZoom(60)

        tabBack.BackColor = idleTabBackColor
        tabBack.ForeColor = UItextColor
        tabBack.Visible = True
        ' The window icons sit in the room left right of the tabs, at the window's right end.
        iconClose.Left = Me.ClientSize.Width - iconClose.Width - reZoom(8)
        iconMax.Left = iconClose.Left - iconMax.Width - reZoom(2)
        iconMin.Left = iconMax.Left - iconMin.Width - reZoom(2)

        For i As Integer = 0 To 4
            theLabel = CType(Me.Controls("tabLabel" & i), Label)
            theX = CType(Me.Controls("tabX" & i), Label)
            If fileName(i, 0).Length > 0 Or i = fileChannel Then
                theName = fileName(i, 0)
                If theName.Length = 0 Then
                    theName = "New tab"
                ElseIf theName.IndexOf("://") > -1 Then
                    theName = theName.Substring(theName.LastIndexOf("/") + 1)
                    If theName.Length = 0 Then theName = fileName(i, 0)
                Else
                    theName = IO.Path.GetFileName(theName)
                End If
                With theLabel
                    .AutoSize = False
                    .Font = uiFont
                    .SetBounds(tabLeft, tabLabel0.Top, tabWidth - 1, reZoom(22))
                    .Text = "     " & theName
                    .AutoEllipsis = True
                    If i = fileChannel Then .BackColor = selectedTabBackColor Else .BackColor = idleTabBackColor
                    .ForeColor = UItextColor
                    .Visible = True
                End With
                If fileName(i, 0).Length > 0 Then setFunkyIcon(theLabel, fnPtr(i, 3)) Else theLabel.Image = Nothing
                With theX
                    .SetBounds(tabLeft + tabWidth - 1 - reZoom(17), tabLabel0.Top, reZoom(17), reZoom(22))
                    .BackColor = theLabel.BackColor
                    ' The mark is painted in the tab's colour until the mouse enters the tab.
                    .ForeColor = theLabel.BackColor
                    .Visible = True
                    .BringToFront()
                End With
                tabLeft += tabWidth
            Else
                theLabel.Visible = False
                theX.Visible = False
            End If
        Next
        ' The address bar's row (browse icon, address and search boxes, find icons, ☰) lies in the
        ' room redrawEditor leaves between the tabs and the grid, the address box in its middle.
        Dim barShift As Integer = tabLabel0.Top + tabLabel0.Height + (reZoom(39) - addressBox.Height) \ 2 - addressBox.Top
        For Each barControl As Control In {iconBrowse, addressBox, searchBox, findNextIcon, findPrevIcon, findCaseIcon, findWholeIcon, searchReplaceIcon, iconHamburger}
            barControl.Top += barShift
        Next
        blockEvents = savedBlockEvents
    End Sub

    ''' <summary>
    ''' Shows the current file in the address bar: its full path or URL with showFullPath,
    ''' otherwise its path shortened to 60 characters.
    ''' </summary>
    Public Sub setAddressBar(ByVal showFullPath As Boolean)
        Dim thePath As String = fileName(fileChannel, 0)
        If thePath Is Nothing Then thePath = ""
        If Not showFullPath And thePath.Length > 60 Then thePath = shortPathFile(thePath, 60)
        If addressBox.Text <> thePath Then addressBox.Text = thePath
        If dgvRowCount > 0 Then
            addressBox.BackColor = selectedTabBackColor
            addressBox.ForeColor = UItextColor
        End If
        addressBox.Visible = True
    End Sub

    ''' <summary>Shows the first page of the current file (or filter) with its first line selected.</summary>
    Public Sub scrollToStart()
        If flObject(fileChannel).bStatus = 0 Then Exit Sub
        flObject(fileChannel).bBlockPointer = 0
        fnPtr(fileChannel, 0) = 0
        fnPtr(fileChannel, 2) = 1
        fnPtr(fileChannel, 9) = 1
        allowGoToLastLine = False
        lastPageDisplayed = False
        ' A live filter keeps its results in singleBlock, which is shown from its start.
        If FilterIsApplied(fileChannel) = 0 Then dataBlock = ""
        displayEditorPage(True, False)
        fnPtr(fileChannel, 0) = 0
        If dgvRowCount > 0 Then selectCell(False)
    End Sub

    ''' <summary>
    ''' Moves to the last page of the current file: the last block is read and the page start is
    ''' set one screen of lines before its end. Unless onlyPointers (used while a page is being
    ''' displayed), the page is shown with its last line selected.
    ''' </summary>
    Public Sub scrollToEnd(ByVal onlyPointers As Boolean, Optional ByVal rowsThatFit As Integer = 0)
        Dim pageLines As Integer
        Dim lastStart As Long
        Dim pageStart As Integer
        If flObject(fileChannel).bStatus = 0 Then Exit Sub
        pageLines = 20
        ' As many lines as a page shows below the column headers (displayEditorPage counts them in).
        If dgvRowHeight > 0 Then pageLines = (gridMaxHeight - gridColumnHeaderHeight) \ dgvRowHeight
        If pageLines < 3 Then pageLines = 3
        If rowsThatFit > 0 Then pageLines = rowsThatFit

        If FilterIsApplied(fileChannel) > 0 And singleBlock.Length > 10 Then
            ' A filter's lines are all in singleBlock.
            flObject(fileChannel).bBlockPointer = 0
            dataBlock = singleBlock
        Else
            lastStart = flObject(fileChannel).bFileLenChars - fileBlockSize
            If lastStart < 0 Then lastStart = 0
            flObject(fileChannel).bBlockPointer = lastStart
            readBinaryText(lastStart, False)
        End If
        fnPtr(fileChannel, 9) = dataBlock.Length
        fnPtr(fileChannel, 2) = dataBlock.Length
        pageStart = moveLinesBackInBlock(pageLines, dataBlock.Length)
        If pageStart < 1 Then pageStart = 1
        fnPtr(fileChannel, 2) = pageStart
        fnPtr(fileChannel, 9) = pageStart
        allowGoToLastLine = True
        If onlyPointers Then Exit Sub

        displayEditorPage(False, True)
        ' Wrapped rows (two-column view) are taller than dgvRowHeight: a page that ran out of room
        ' before the file's end starts again as many units back as it could show.
        If LineAfterEndText.Length > 0 And dgvRowCount > 0 And (rowsThatFit = 0 Or dgvRowCount < rowsThatFit) Then scrollToEnd(False, dgvRowCount) : Exit Sub
        If dgvRowCount > 0 Then
            fnPtr(fileChannel, 0) = dgvRowCount - 1
            selectCell(False)
        End If
    End Sub

    ''' <summary>
    ''' Runs the QA checks on the segment being translated without asking anything, and shows
    ''' their results in the QA strip or window chosen in the settings.
    ''' </summary>
    Public Sub runLiveQA()
        qaID = 0
        catTool.runAllQA(False)
        catTool.QAformRefresh()
    End Sub

    ''' <summary>
    ''' Makes an AI request send thePrompt as it is: the {prompt} placeholder of the engine's POST
    ''' template (which would wrap the text in the translation prompt) becomes {ss}, filled with
    ''' the prepared prompt when the request is sent.
    ''' </summary>
    Public Sub updatePromptInPost(ByRef thePost As String, ByVal thePrompt As String)
        If thePost Is Nothing Or thePrompt Is Nothing Then Exit Sub
        If thePrompt.Length = 0 Then Exit Sub
        If thePost.IndexOf("{prompt}", StringComparison.OrdinalIgnoreCase) > -1 Then
            thePost = wReplace(thePost, "{prompt}", "{ss}", 0, 0, 1)
        End If
    End Sub

    ''' <summary>
    ''' Places an editing control over the current grid cell (row fnPtr(fileChannel, 0), column
    ''' fnPtr(fileChannel, 1)) with the given size, kept inside the grid and the window.
    ''' </summary>
    Public Sub positionObject(ByVal theObject As Control, ByVal theWidth As Integer, ByVal theHeight As Integer)
        Dim theRow As Integer = fnPtr(fileChannel, 0)
        Dim theColumn As Integer = fnPtr(fileChannel, 1)
        Dim cellArea As Rectangle
        Dim theLeft As Integer
        Dim theTop As Integer
        If theRow < 0 Or theRow > ResultsGrid.Rows.Count - 1 Then theRow = 0
        If theColumn < 0 Or theColumn > ResultsGrid.Columns.Count - 1 Then theColumn = 0
        If ResultsGrid.Rows.Count > 0 And ResultsGrid.Columns.Count > 0 Then
            cellArea = ResultsGrid.GetCellDisplayRectangle(theColumn, theRow, False)
        Else
            cellArea = New Rectangle(0, 0, theWidth, theHeight)
        End If
        theLeft = ResultsGrid.Left + cellArea.Left
        theTop = ResultsGrid.Top + cellArea.Top
        If theWidth > ResultsGrid.Width Then theWidth = ResultsGrid.Width
        If theHeight > ResultsGrid.Height Then theHeight = ResultsGrid.Height
        ' A box that would pass the grid's right or bottom edge is moved back inside.
        If theLeft + theWidth > ResultsGrid.Left + ResultsGrid.Width Then theLeft = ResultsGrid.Left + ResultsGrid.Width - theWidth
        If theTop + theHeight > ResultsGrid.Top + ResultsGrid.Height Then theTop = ResultsGrid.Top + ResultsGrid.Height - theHeight
        If theLeft < ResultsGrid.Left Then theLeft = ResultsGrid.Left
        If theTop < ResultsGrid.Top Then theTop = ResultsGrid.Top
        theObject.SetBounds(theLeft, theTop, theWidth, theHeight)
    End Sub

    ''' <summary>
    ''' Opens the settings dialog (F4 or the menu) on its first tab. Accepted settings are saved;
    ''' a theme or font change (reLoadUI) redraws the window with the new look.
    ''' </summary>
    Public Sub openSettingsDialog()
        HideModeless()
        busFormDialogTab = 0
        showBusForm("settings")
        ' OK in "New TM..." or "New glossary..." leaves the new file to the timer (-27), which a
        ' click on a cell of a document stops.
        If timerFunctionNumber = -27 Then Timer1.Start() : timerIsStarted = True
        If busformReturn = 2 And Not reLoadUI Then Exit Sub
        saveConfig()
        If reLoadUI Then
            setGridColor()
            drawTabs()
            redrawEditor()
            reLoadUI = False
        End If
    End Sub

End Class
