' Handles the events of the multipurpose busForm dialog, whose behaviour is chosen by the shared
' subDialog string and by AppState.busFormDialogName. A tab switch first pushes the controls of
' the tab being left into AppState through the build methods. It then picks the subDialog for the
' new tab and calls reDrawBusForm to lay out that page. Buttons, combo boxes and text boxes
' dispatch on subDialog to store values, reset defaults, run conversions or close the form with a
' code in AppState.busformReturn. AppState.blockEvents is set around changes made by code, so
' handlers fired by those changes return at once, and doNotCloseForm decides in the Closing
' handler whether Close really closes.
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports System.ComponentModel

Partial Public Class busForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs on every tab change: saves the tab being left (AppState.lastBusFormTab) with its build
    ''' method, maps the new index to a subDialog name and redraws. The new index is recorded as
    ''' lastBusFormTab last, ready for the next change.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        If Not TabControl1.Visible Then Exit Sub
        ' Ignores changes made before the form is shown and changes made by code that set
        ' blockEvents, such as the forced selection below.
        If AppState.busFormShown = False Or AppState.blockEvents = True Then Exit Sub

        AppState.blockEvents = True
        AppState.busFormDialogTab = TabControl1.SelectedIndex
        If AppState.busFormDialogName = "filter" Then
            ' When the current file name contains "://", only tab 1 is allowed. The selection is
            ' forced back to 1, and lastBusFormTab becomes -1 so the next change saves no tab,
            ' because -1 matches no case below. This path exits without redrawing.
            If AppState.fileName(AppState.fileChannel, 0).IndexOf("://") > -1 Then
                AppState.busFormDialogTab = 1
                AppState.lastBusFormTab = -1
                AppState.blockEvents = True
                TabControl1.SelectedIndex = 1
                AppState.blockEvents = False
                Exit Sub
            End If
            ' The tab being left is saved before subDialog changes, so its controls still hold
            ' that tab's values. For example, going from tab 0 to tab 2 calls buildFilterSetup and
            ' then sets subDialog to suspicious.
            Select Case AppState.lastBusFormTab
                Case 0 : buildFilterSetup()
                Case 1 : buildConcordanceSetup()
                Case 2 : buildSuspicious()
                Case 3 : buildRedundants()
            End Select
        End If

        If AppState.busFormDialogName = "filter" Then
            Select Case TabControl1.SelectedIndex
                Case 0 : subDialog = "filter"
                Case 1 : subDialog = "concordance"
                Case 2 : subDialog = "suspicious"
                Case 3 : subDialog = "redundants"
            End Select
        End If
        If AppState.busFormDialogName = "settings" Then
            ' A value of 5 in fnPtr column 3 selects the eight-tab layout, and any other value
            ' selects the five-tab layout. The same index then means different pages: index 2 is
            ' catMT here but stopwords below.
            If AppState.fnPtr(AppState.fileChannel, 3) = 5 Then
                ' Leaving tab 7 saves nothing, since no case covers it.
                Select Case AppState.lastBusFormTab
                    Case 0 : buildCATgeneral()
                    Case 1 : buildView()
                    Case 2 : buildCATMT()
                    Case 3 : buildCATTM()
                    Case 4 : buildCATglo()
                    Case 5 : buildCATqa()
                    Case 6 : buildCatDictate()
                End Select
                Select Case TabControl1.SelectedIndex
                    Case 0 : subDialog = "settings"
                    Case 1 : subDialog = "view"
                    Case 2 : subDialog = "catMT"
                    Case 3 : subDialog = "catTM"
                    Case 4 : subDialog = "catGlo"
                    Case 5 : subDialog = "catQA"
                    Case 6 : subDialog = "dictate"
                    Case 7 : subDialog = "catAgents"
                End Select
            Else
                Select Case AppState.lastBusFormTab
                    Case 0 : buildSettings()
                    Case 1 : buildView()
                    Case 2 : buildStopWords()
                    Case 3 : buildAbbreviations()
                    Case 4 : buildAnonyms()
                End Select
                Select Case TabControl1.SelectedIndex
                    Case 0 : subDialog = "settings"
                    Case 1 : subDialog = "view"
                    Case 2 : subDialog = "stopwords"
                    Case 3 : subDialog = "abbreviations"
                    Case 4 : subDialog = "anonymize"
                End Select
            End If
        End If
        ' blockEvents is released before reDrawBusForm, so the redraw runs with events live.
        AppState.blockEvents = False
        reDrawBusForm()
        AppState.blockEvents = False
        AppState.lastBusFormTab = TabControl1.SelectedIndex
    End Sub
    ''' <summary>
    ''' Shared by the three text boxes; what an edit does depends on subDialog, and edits made by
    ''' code while blockEvents is set are ignored.
    ''' </summary>
    Private Sub TextBox_TextChanged(sender As Object, e As System.EventArgs) Handles TextBox1.TextChanged, TextBox2.TextChanged, TextBox3.TextChanged
        Dim ctrl As TextBox
        If AppState.blockEvents = True Then Exit Sub
        Select Case subDialog
            Case "AIterminology"
                ctrl = sender
                ' Only TextBox1, the one of the three whose name contains 1, rebuilds the prompt
                ' from the clip text and the general prompt. TextBox3 is then filled with
                ' blockEvents set, so its own TextChanged returns at once.
                If ctrl.Name.IndexOf("1") > -1 Then
                    AppState.catClipText = TextBox1.Text
                    AppState.theGeneralPrompt = TextBox2.Text
                    AppState.setThisPrompt(False)
                    AppState.blockEvents = True
                    TextBox3.Text = AppState.thisPrompt
                    AppState.blockEvents = False
                End If

            ' For these pages every keystroke copies the current controls into AppState through
            ' the matching build method.
            Case "view" : buildView()
            Case "concordance" : buildConcordanceSetup()
            Case "filter" : buildFilterSetup()
        End Select
    End Sub
    ''' <summary>
    ''' Copies the source and target stopword lists from the two text boxes into AppState; the tab
    ''' handler calls it when the stopwords tab is left.
    ''' </summary>
    Public Sub buildStopWords()
        AppState.iniSourceStopWords = TextBox1.Text
        AppState.iniTargetStopWords = TextBox2.Text
    End Sub
    ''' <summary>
    ''' Stores the abbreviation lists: element 0 from TextBox1 and element 1 from TextBox2.
    ''' </summary>
    Public Sub buildAbbreviations()
        AppState.iniAbbreviations(0) = TextBox1.Text
        AppState.iniAbbreviations(1) = TextBox2.Text
    End Sub
    ''' <summary>
    ''' On confirmation, refills TextBox1 with the defaults for the source language of the current
    ''' file channel. langResources is read back through its second argument for stopwords and its
    ''' third for abbreviations, so txs1 goes in the slot for the list wanted and the other slot
    ''' gets a throwaway string.
    ''' </summary>
    Private Sub TextBox1_DoubleClick(sender As Object, e As EventArgs) Handles TextBox1.DoubleClick
        Dim txs1 As String = ""
        Dim txs2 As String

        If subDialog = "stopwords" Then
            ' A return of 1 from message style 1 is taken as confirmation.
            If AppState.WfMessageBox("Reset to default stopwords?", 1, "+Tools") = 1 Then
                txs2 = ""
                AppState.langResources(AppState.flObject(AppState.fileChannel).bSourceLang, txs1, txs2)
                TextBox1.Text = txs1
            End If
        End If
        If subDialog = "abbreviations" Then
            If AppState.WfMessageBox("Reset to default abbreviations?", 1, "+Tools") = 1 Then
                txs2 = ""
                AppState.langResources(AppState.flObject(AppState.fileChannel).bSourceLang, txs2, txs1)
                TextBox1.Text = txs1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same reset as the TextBox1 handler, but for the target language and TextBox2.
    ''' </summary>
    Private Sub TextBox2_DoubleClick(sender As Object, e As EventArgs) Handles TextBox2.DoubleClick
        Dim txs1 As String = ""
        Dim txs2 As String
        If subDialog = "stopwords" Then
            If AppState.WfMessageBox("Reset stopwords to default?", 1, "+Tools") = 1 Then
                txs2 = ""
                AppState.langResources(AppState.flObject(AppState.fileChannel).bTargetLang, txs1, txs2)
                TextBox2.Text = txs1
            End If
        End If
        If subDialog = "abbreviations" Then
            If AppState.WfMessageBox("Reset abbreviations to default?", 1, "+Tools") = 1 Then
                txs2 = ""
                AppState.langResources(AppState.flObject(AppState.fileChannel).bTargetLang, txs2, txs1)
                TextBox2.Text = txs1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shared by five combo boxes and skipped while blockEvents is set; the action depends on
    ''' subDialog, not on which combo box fired.
    ''' </summary>
    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles _
        ComboBox1.SelectedIndexChanged, ComboBox2.SelectedIndexChanged, ComboBox3.SelectedIndexChanged, ComboBox4.SelectedIndexChanged, ComboBox5.SelectedIndexChanged

        If AppState.blockEvents Then Exit Sub
        Select Case subDialog
            Case "catQA"
                ' Shows help text in Label2 for the chosen QA display mode. Only index 4 turns
                ' Label6 into a blue underlined link-style label; every other index clears and
                ' restyles Label6 afterwards.
                Select Case ComboBox1.SelectedIndex
                    Case 0 : Label2.Text = wReplace("Displays QA messages as they appear/disappear, when you edit the target segment." & "~~This option is not available with the *unrecommended* Left/Right ""Table"" view. ""Bottom of target segment"" is used instead.", "~", w1310)
                    Case 1 : Label2.Text = wReplace("Similar to ""bottom of source segment"".", "~", w1310)
                    Case 2 : Label2.Text = "The sticky note requires you to pay attention to it, but is less obtrusive than warnings sent when committing a segment."
                    Case 3 : Label2.Text = "With this option, you need to click ""OK"" to acknowledge QA messages. This can slow you down, but it's the safest way to apply QA."
                    Case 4 : Label2.Text = "The cool approach for low-pressure jobs!"
                        Label6.Text = "More info on eye health for translators"
                        Label6.ForeColor = Color.Blue
                        Label6.Font = New Font(AppState.gridFontName, AppState.uiFont.Size, FontStyle.Underline)

                    Case Else : Label2.Text = ""
                End Select
                If ComboBox1.SelectedIndex <> 4 Then
                    Label6.Text = ""
                    Label6.ForeColor = AppState.UItextColor
                    Label6.Font = AppState.gridFont
                End If
                Label2.TextAlign = Drawing.ContentAlignment.BottomLeft

            Case "filter"
                ' A filter change saves the filter controls, runs the test display, then redraws.
                buildFilterSetup()
                showTestFilter()
                reDrawBusForm()

            Case "view"
                ' A theme different from the current one is applied by saving the view, flagging
                ' reLoadUI and closing. doNotCloseForm is cleared first so the Closing handler
                ' lets the form go.
                If ComboBox2.SelectedIndex <> AppState.currentTheme Then
                    buildView()
                    AppState.reLoadUI = True
                    doNotCloseForm = False
                    Close()
                End If
                ' For osType 1 or 2, a font size change likewise saves the view and closes the
                ' form for a reload.
                If AppState.osType = 1 Or AppState.osType = 2 Then
                    If ComboBox1.SelectedIndex <> AppState.ptFontSize Then
                        buildView()
                        AppState.reLoadUI = True
                        doNotCloseForm = False
                        Close()
                    End If
                End If

            Case "CATconcordance"
                AppState.concordanceChoice = ComboBox1.SelectedIndex
                reDrawBusForm()
        End Select

    End Sub

    ''' <summary>
    ''' The third button's action depends on subDialog. Several cases close the form after setting
    ''' AppState.busformReturn; others keep it open by setting doNotCloseForm to True.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim intResults As Integer
        Dim intWidth As Integer
        Dim txsResults As String = ""
        Dim txs1 As String = ""
        doNotCloseForm = False

        If AppState.blockEvents Then Exit Sub
        Select Case subDialog
            Case "fixtags"
                AppState.busformReturn = 5
                Close()

            Case "dictate"
                ' IndexOf plus one equals 1 only when the target language code starts with en. For
                ' example, en-US gives 0+1=1 and keeps the English set, while fr-FR gives -1+1=0
                ' and selects the French sample after a notice.
                If AppState.flObject(AppState.fileChannel).bTargetLang.IndexOf("en", 0, StringComparison.OrdinalIgnoreCase) + 1 <> 1 Then
                    AppState.WfMessageBox("A sample is given for French. You may need to adapt it to your language.", 0, "+Tools")
                    intResults = 1
                End If
                Select Case intResults
                    Case 0
                        ' Commands are stored as pipe-separated Name=word entries, with
                        ' alternative recognised words separated by commas.
                        AppState.allCommands = "Prompt=stop|NextSegment=next|PreviousSegment=previous|CloseSegment=close,closed|DeleteTarget=delete,deletes|CopySource=copy|Placeable=place,plaice|Tag=tag,tagged|"
                        AppState.allCommands &= "0=zero|1=one|2=two,to|3=three,tree|4=four,for|5=five|6=six,sex|7=seven|8=eight,height,ate,hate|9=nine|"
                        AppState.allCommands &= "comma=,|semicolon=;|"
                    Case 1
                        AppState.allCommands = "Prompt=stop|NextSegment=suivant|PreviousSegment=précédent|CloseSegment=fermer,fermé|DeleteTarget=supprimer,supprimé,supprimait|CopySource=source,sources|Placeable=place|Tag=tag,tague|"
                        AppState.allCommands &= "virgule=,|point-virgule=;|"
                        AppState.allCommands &= "0=zéro|1=un,hein|2=deux,d'eux|3=trois|4=quatre|5=cinq|6=six|7=sept,set,Sète|8=huit|9=neuf|" &
                            "A=alpha,alfa|B=beta|C=charlie,charly|D=delta,|E=echo|F=foxtrot,fox-trot|G=golf,golfe|I=India|J=Juliet,juliette|" &
                            "K=kilo|l=lima|M=mike|N=november|O=Oscar|P=papa|Q=quebec|" &
                            "R=romeo|S=sierra|T=tango|U=uniform|V=victor|W=whisky|X=x-ray,xray|Z=zulu,zoulou"
                End Select
                reDrawBusForm()

            Case "settings"
                ' Loading another settings file makes it the active ini path, reloads the
                ' configuration and closes the form so the UI is rebuilt.
                txsResults = Solnorix.browseOpenFile("All +Tools setup|*.ini;|All files|*.*", "txt", "")
                If fileExists(txsResults) Then
                    AppState.iniPathFile = txsResults
                    AppState.reLoadUI = True
                    Solnorix.loadConfig()
                    Close()
                End If

            ' Both create pages save their fields, set the timer function number to -17 and the
            ' return code to 1, then close.
            Case "createTM", "createGLO"
                buildCreate()
                doNotCloseForm = False
                AppState.timerFunctionNumber = -17
                AppState.busformReturn = 1
                Close()

            Case "catMT"
                doNotCloseForm = True
                ' A list line must be selected. Its index becomes the MT channel, set to 0 when
                ' outside 0 to 20.
                If ListView1.SelectedItems.Count < 1 Then
                    AppState.WfMessageBox("Please select a line to customize.", 0, "+Tools")
                    Exit Sub
                End If
                AppState.mtChannel = ListView1.SelectedItems(0).Index
                If AppState.mtChannel < 0 Or AppState.mtChannel > 20 Then AppState.mtChannel = 0
                AppState.thisListLine = AppState.mtChannel
                ' The setup dialog runs through showFilterTest, and the line index is kept in
                ' thisListLine. After the redraw the same line is restored as the channel and
                ' reselected, with blockEvents set so the reselection fires no handler.
                AppState.showFilterTest("setupMT")
                AppState.filterDialog = ""
                reDrawBusForm()
                AppState.blockEvents = True
                AppState.mtChannel = AppState.thisListLine
                If AppState.thisListLine > -1 And AppState.thisListLine < ListView1.Items.Count Then ListView1.Items(AppState.thisListLine).Selected = True
                ListView1.Select()
                doNotCloseForm = True
                AppState.blockEvents = False

            Case "catAgents"
                doNotCloseForm = True
                If ListView1.SelectedItems.Count < 1 Then
                    AppState.WfMessageBox("Please select a line to customize.", 0, "+Tools")
                    Exit Sub
                End If
                ' Same flow as catMT but for agent channels, and without the 0 to 20 limit on the
                ' index.
                AppState.agChannel = ListView1.SelectedItems(0).Index
                AppState.thisListLine = AppState.agChannel
                AppState.showFilterTest("setupAgents")
                AppState.filterDialog = ""
                AppState.blockEvents = False
                reDrawBusForm()
                AppState.blockEvents = True
                AppState.agChannel = AppState.thisListLine
                If AppState.thisListLine > -1 And AppState.thisListLine < ListView1.Items.Count Then ListView1.Items(AppState.thisListLine).Selected = True
                ListView1.Select()
                doNotCloseForm = True
                AppState.blockEvents = False

            Case "anonymize"
                txsResults = Solnorix.browseOpenFile("TM files|*.txt;*.tmx|All files|*.*", "txt", "")
                ' Any path longer than two characters is accepted, and the first 4096 characters
                ' of the file are previewed in TextBox1.
                If txsResults.Length > 2 Then
                    AppState.fileOfAnonymous = txsResults
                    readFileIntoString(AppState.fileOfAnonymous, txs1)
                    TextBox1.Text = wMid(txs1, 1, 4096)
                End If

            Case "find"
                ' Saves the find and replace fields and runs the find dialog. Both text boxes are
                ' then reloaded from the per-channel find and replace strings.
                buildFindReplace()
                AppState.busFormDialogName = "find"
                AppState.showFilterTest("find")
                TextBox1.Text = AppState.FR_FindText(AppState.fileChannel)
                TextBox2.Text = AppState.FR_ReplaceText(AppState.fileChannel)

            Case "suspicious"
                ' Restores fixed default thresholds for suspicious segments and redraws so the
                ' page shows them.
                AppState.suspiciousMinimax = "5,2000"
                AppState.suspiciousSymbolRatioValue = 50
                AppState.suspiciousStopWordRatio = 15
                AppState.suspiciousLengthRatioValue = 50
                reDrawBusForm()

            Case "confirm"
                AppState.busformReturn = 6
                Close()

            ' Sends a numbered command, accepted only from 1 to 99, with <TAB> in the data
            ' replaced by a tab character. A status label and a scrolling result box are then laid
            ' out below the button.
            Case "wfserver"
                intResults = wIntVal(TextBox1.Text)
                txsResults = wReplace(TextBox2.Text, "<TAB>", w09)
                txs1 = txsResults
                If intResults < 1 Or intResults > 99 Then
                    AppState.WfMessageBox("Please provide a valid command number", 0, "+Tools")
                    Exit Sub
                End If
                txsResults = postCommandWFR(intResults, txs1)
                intWidth = ClientSize.Width - 20
                intResults = Button3.Top + Button3.Height + AppState.reZoom(6)
                ' Line breaks in the returned text are normalised before display.
                If txsResults.Length > 0 Then txsResults = wReplace(txsResults, w13, w1310)
                txs1 = "Command status (error code): " & CStr(AppState.cmdStatus)
                If txsResults.Length > 0 Then txs1 &= "     Returned data: " & CStr(txsResults.Length) & " characters"
                setCtrl(Label2, intResults + 2, -10, ClientSize.Width - AppState.reZoom(20), -19, txs1)
                intResults += AppState.reZoom(30)
                ' The result box takes the remaining height: the client height minus its top and a
                ' zoomed margin of 58.
                setCtrl(TextBox3, intResults + 2, -10, ClientSize.Width - AppState.reZoom(20), ClientSize.Height - intResults - AppState.reZoom(58), txsResults)
                TextBox3.Multiline = True
                TextBox3.WordWrap = False
                TextBox3.ScrollBars = System.Windows.Forms.ScrollBars.Both
                TextBox3.BackColor = Color.LightYellow
                TextBox3.Font = New Font(gridFontName, CSng(AppState.uiFont.Size * 0.9))
                ' tmTUs element 21 is shown on one line. Carriage returns become a visible arrow
                ' marker, line feeds are removed, and only the first 120 characters are used.
                AppState.tmTUs(21) = wReplace(AppState.tmTUs(21), w13, " ⮠  ")
                AppState.tmTUs(21) = wReplace(AppState.tmTUs(21), w10, "")
                setCtrl(Label3, Button1.Top + 2, -10, ClientSize.Width - AppState.reZoom(120), -19, wMid(AppState.tmTUs(21), 1, 120))
                doNotCloseForm = True
                Label3.ForeColor = BackColor

            Case "catTM"
                ' A chosen file becomes the TM; cancelling while a TM file exists offers to
                ' disable it instead.
                txsResults = Solnorix.browseOpenFile("WFC TM files|*.txt;*.tmx|All files|*.*", "txt", AppState.catTMfile)
                If txsResults Is Nothing Then txsResults = ""
                AppState.blockEvents = False
                If txsResults.Length > 0 Then
                    If thisFileType(txsResults) <> 2 Then
                        ' Style 4 returns 6 for Yes, and here Yes cancels the operation.
                        If AppState.WfMessageBox("This does not look like a Solnorix TM file.~~Cancel this operation?", 4, "+Tools") = 6 Then Exit Sub
                    End If
                    intResults = txsResults.IndexOf(".tmx", 0, StringComparison.OrdinalIgnoreCase)
                    Dim holdInitialFileChannel As Integer = AppState.fileChannel
                    ' The file is treated as TMX only when .tmx starts within the last five
                    ' characters. For example, a.tmx (length 5) gives index 1, which is greater
                    ' than -1, but x.tmx.bak (length 9) gives 1, which is not greater than 3.
                    If intResults > -1 And intResults > txsResults.Length - 6 Then
                        ' Conversion runs on channel 22 using the current file's languages. The
                        ' original channel is held in holdInitialFileChannel and restored
                        ' afterwards, and the converted file name is read from channel 9.
                        AppState.flObject(22).bSourceLang = AppState.flObject(AppState.fileChannel).bSourceLang
                        AppState.flObject(22).bTargetLang = AppState.flObject(AppState.fileChannel).bTargetLang
                        AppState.fileChannel = 22
                        makeShortLang()
                        AppState.fileName(AppState.fileChannel, 0) = AppState.makeFileName(txsResults)
                        AppState.fnPtr(AppState.fileChannel, 5) = 1                 'On File Handle 5, we load the TMX file
                        AppState.fnPtr(AppState.fileChannel, 6) = 0                 'On file Handle 6, we write converted TMX into a Solnorix compatible file
                        AppState.fnPtr(AppState.fileChannel, 3) = 3
                        openBinaryFile(False)
                        AppState.theJob = 9                          'We convert TMX to Solnorix format
                        Solnorix.processFile("Converting TMX to TXT")
                        txsResults = AppState.fileName(9, 0)
                    End If
                    AppState.fileChannel = holdInitialFileChannel
                    If txsResults.Length > 0 Then
                        AppState.catTMfile = txsResults
                        AppState.userUsesTM = True
                    End If
                    AppState.blockEvents = False
                    AppState.thisTMindex(0) = ""
                    openTMloadIndex()
                Else
                    If fileExists(AppState.catTMfile) Then
                        If AppState.WfMessageBox("Disable this TM?", 4, "+Tools") = 6 Then
                            AppState.catTMfile = ""
                            AppState.userUsesTM = False
                        End If
                    End If
                End If
                ' Returns to the settings page on tab 3, which is catTM in the eight-tab layout,
                ' and keeps the form open and in front.
                AppState.busFormDialogName = "settings"
                AppState.busFormDialogTab = 3
                reDrawBusForm()
                doNotCloseForm = True
                Me.BringToFront()

            Case "AIterminology"
                AppState.catClipText = TextBox1.Text
                ' Each reset is asked separately. The prompt is then rebuilt, and both boxes are
                ' refilled with blockEvents set so TextBox_TextChanged ignores the writes.
                If AppState.WfMessageBox("Reset the generic prompt?", 4, "+Tools") = 6 Then AppState.theGeneralPrompt = ""
                If AppState.WfMessageBox("Reset the context?", 4, "+Tools") = 6 Then AppState.theContext = ""
                AppState.setThisPrompt(True)
                AppState.blockEvents = True
                TextBox2.Text = AppState.theGeneralPrompt
                TextBox3.Text = AppState.thisPrompt
                AppState.blockEvents = False
        End Select
    End Sub

    ''' <summary>
    ''' The fourth button, dispatched on subDialog in the same way as Button3.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Dim txsResults As String = ""
        doNotCloseForm = False

        If AppState.blockEvents Then Exit Sub
        Select Case subDialog
            Case "WfMessageBox"
                Try
                    ' Any error while opening the help link is swallowed.
                    openProcess(AppState.msgBoxHelpLink)
                Catch ex As Exception
                End Try
            Case "catTM"
                ' Switches the same form to the create page: the tabs are hidden, subDialog is
                ' cleared, and the redraw builds the page for the new busFormDialogName. catGlo
                ' below does the same.
                AppState.fnPtr(AppState.fileChannel, 5) = 0
                AppState.busFormDialogName = "createTM"
                subDialog = ""
                TabControl1.Visible = False
                reDrawBusForm()
            Case "settings"
                txsResults = Solnorix.saveFileAs(AppState.applicationDir, "+Tools settings file|*.ini")
                If txsResults.Length > 0 Then
                    ' Appends .ini when the chosen name contains no .ini. The file channel is
                    ' saved around buildSettings and saveConfig and restored after them.
                    If txsResults.IndexOf(".ini", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then txsResults &= ".ini"
                    AppState.iniPathFile = txsResults
                    Dim intResults As Integer = AppState.fileChannel
                    buildSettings()
                    Solnorix.saveConfig()
                    AppState.fileChannel = intResults
                    reDrawBusForm()
                End If

            Case "CATconcordance"
                AppState.theGeneralPrompt = ""
                AppState.setThisPrompt(False)
                reDrawBusForm()

            Case "???settings"
                If AppState.fnPtr(AppState.fileChannel, 3) = 5 Then
                    AppState.showFilterTest("setupGlo")
                    reDrawBusForm()
                    AppState.blockEvents = False
                End If

            Case "catGlo"
                AppState.fnPtr(AppState.fileChannel, 5) = 0
                AppState.fnPtr(AppState.fileChannel, 6) = 1
                AppState.busFormDialogName = "createGLO"
                subDialog = ""
                TabControl1.Visible = False
                reDrawBusForm()

            Case "catMT"
                ' On confirmation the MT definitions are reset and saved; the form stays open
                ' either way.
                If AppState.WfMessageBox("Reset all TM engines definitions?~~The API keys are preserved.", 1, "+Tools") = 1 Then
                    resetMT("")
                    Solnorix.saveConfig()
                End If
                reDrawBusForm()
                AppState.blockEvents = False
                doNotCloseForm = True

            Case "filter"
                ' The test uses slot 10 of the filter arrays. Afterwards, when slot 12 differs
                ' from the tested text, a tooltip points to the right-click recall.
                AppState.filterOffset = 10
                AppState.filterOperator(AppState.filterOffset) = ComboBox4.SelectedIndex
                AppState.filterOperande(AppState.filterOffset) = TextBox2.Text
                AppState.showFilterTest("test")
                If AppState.filterOperande(AppState.filterOffset + 2) <> TextBox2.Text Then
                    busTool.SetToolTip(TextBox2, "Right-Click to paste the last expression you tested.")
                    Me.Refresh()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' In filter mode a right-click swaps the box text between two stored operands: TextBox1 uses
    ''' slots 0 and 2, and TextBox2 uses slots 10 and 12. Text equal to the higher slot is replaced
    ''' by the base slot; any other text gets the higher slot.
    ''' </summary>
    Private Sub TextBox_MouseDown(sender As Object, e As MouseEventArgs) Handles TextBox1.MouseDown, TextBox2.MouseDown
        Dim col As Integer = 0
        Dim ctrl As TextBox = sender
        Select Case subDialog
            Case "filter"
                If e.Button = Windows.Forms.MouseButtons.Right Then
                    If ctrl.Name.IndexOf("2") > -1 Then col = 10
                    AppState.blockEvents = True
                    If ctrl.Text = AppState.filterOperande(col + 2) Then
                        ctrl.Text = AppState.filterOperande(col)
                    Else
                        ctrl.Text = AppState.filterOperande(col + 2)
                    End If
                    ctrl.ContextMenu = New ContextMenu                                              'Quick hack to display the TextBx contextmenu instead of mine
                    AppState.blockEvents = False
                End If
        End Select
    End Sub
    ''' <summary>
    ''' For the TMX language list, checking more than four items warns once. wasResized acts as a
    ''' latch until the checked count drops below five.
    ''' </summary>
    Private Sub ListView1_MouseMove(sender As Object, e As MouseEventArgs) Handles ListView1.MouseMove
        Select Case subDialog
            Case "languagesTMX"
                If wasResized Then
                    If ListView1.CheckedItems.Count < 5 Then wasResized = False
                Else
                    If ListView1.CheckedItems.Count > 4 Then
                        AppState.WfMessageBox("Please check only 4 (four) items", 0, "+Tools")
                        wasResized = True
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Saves the form position and cancels the close while doNotCloseForm is True; handlers that
    ''' close the form clear it first.
    ''' </summary>
    Private Sub busForm_Closing(sender As Object, e As CancelEventArgs)
        AppState.currentFormFocus = ""
        AppState.busFormX = Left
        AppState.busFormY = Top
        If doNotCloseForm Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Hover help in Label2 for the glossary page buttons; the other pages leave Label2 unchanged.
    ''' </summary>
    Private Sub Button3_MouseEnter(sender As Object, e As EventArgs) Handles Button3.MouseEnter
        Select Case subDialog
            Case "catGlo" : Label2.Text = "This mission-critical glossary can be imposed by the client, as highly specialized jargon. " &
                "It's usually sent as a terminology list, a few hundred terms at most. " &
                "Right-click the button to simply copy-paste terms, or click to open a file on disk."
        End Select
    End Sub

    Private Sub Button4_MouseEnter(sender As Object, e As EventArgs) Handles Button4.MouseEnter
        Select Case subDialog
            Case "catGlo" : Label2.Text = "Create a new, empty glossary as a file on your disk."
        End Select
    End Sub

    Private Sub Button5_MouseEnter(sender As Object, e As EventArgs) Handles Button5.MouseEnter
        Select Case subDialog
            Case "catGlo" : Label2.Text = "This glossary is owned and managed by the translator. It's not used for QA. " &
                "It can be large in size, although one should remember that a glossary is not a dictionary, and if considered as such, can clog the tool and exhaust resources."
        End Select
    End Sub


End Class
