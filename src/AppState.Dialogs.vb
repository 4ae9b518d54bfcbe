Imports System.Text.RegularExpressions

''' <summary>
''' The program's own dialogs (message, confirm and input box, help, progress bar, busForm and
''' filterTest) and the helpers that lay out their controls.
''' </summary>
Partial Public Module AppState

    ' One tooltip serves every control placed by setCtrl.
    Private ctrlToolTip As ToolTip

    ' Set when the document progress bar on the main form must be redrawn.
    Public repaintProgressBar1 As Boolean

#Region "Message boxes"

    ''' <summary>
    ''' Shows a message, confirm or input box and returns the answer: 1 OK, 2 Cancel, 6 Yes, 7 No
    ''' (-16 after a right-click on OK). theButtons follows MsgBoxStyle: 0 OK, 1 OK/Cancel,
    ''' 3 Yes/No/Cancel, 4 Yes/No; icon bits are ignored. "~" in theText is a line break. A title
    ''' starting with "INPUT" makes an input box: the typed text comes back in inputBoxDefault,
    ''' which also holds the text shown at first.
    ''' </summary>
    Public Function WfMessageBox(ByVal theText As String, Optional ByVal theButtons As Integer = 0, Optional ByVal theTitle As String = "+Tools") As Integer
        If theText Is Nothing Then theText = ""
        If theTitle Is Nothing Then theTitle = ""
        If inputBoxDefault Is Nothing Then inputBoxDefault = ""
        msgBoxText = theText
        msgBoxTitle = theTitle
        ' Only the button part of the style is used: 16 (critical) etc. give a plain OK box.
        msgBoxButtons = theButtons And 7
        If msgBoxButtons <> 1 And msgBoxButtons <> 3 And msgBoxButtons <> 4 Then msgBoxButtons = 0
        ' The dialog clears doNotCloseForm to be able to close; the form that asked keeps its own.
        Dim callerKeepsOpen As Boolean = doNotCloseForm
        Dim theDialog As New WfDialog
        Try
            ' OK pressed with the keyboard closes the dialog through its DialogResult, without the
            ' mouse handler that records the answer: it is recorded here the same way.
            If theDialog.ShowDialog() = DialogResult.OK Then
                If theDialog.ButtonOK.Text.IndexOf("yes", 0, StringComparison.OrdinalIgnoreCase) > -1 Then busformReturn = 6 Else busformReturn = 1
                If theTitle.IndexOf("INPUT") = 0 Then inputBoxDefault = theDialog.TextBox1.Text
                If edIdx > 0 AndAlso theDialog.CheckBox1.Visible Then
                    If theDialog.CheckBox1.Checked Then userEducation(edIdx) = 1 Else userEducation(edIdx) = 0
                End If
            ElseIf theTitle.IndexOf("INPUT") = 0 Then
                ' A cancelled input box gives no text (under Mono the form closes before its
                ' Cancel handler clears it).
                inputBoxDefault = ""
            End If
        Finally
            theDialog.Dispose()
        End Try
        msgBoxButtons = 0
        doNotCloseForm = callerKeepsOpen
        Return busformReturn
    End Function

    ''' <summary>
    ''' Lays out a dialog's message label and its three buttons (OK/Yes, No, Cancel), right-aligned
    ''' at the bottom of the form. A button with an empty text is hidden. With isMessage the label
    ''' shows msgBoxText ("~" as line break) and, unless keepFormSize, the form is sized to fit the
    ''' message and the buttons.
    ''' </summary>
    Public Sub myMessageBox(ByVal theForm As Form, ByVal theLabel As Label, ByVal okButton As Button, ByVal noButton As Button, ByVal cancelButton As Button,
                            ByVal okText As String, ByVal noText As String, ByVal cancelText As String,
                            Optional ByVal keepFormSize As Boolean = True, Optional ByVal isMessage As Boolean = False)
        Dim margin As Integer = reZoom(10)
        Dim buttonHeight As Integer = reZoom(30)
        Dim titleHeight As Integer = 0
        Dim textSize As Size = New Size(0, 0)
        Dim buttons() As Button = {okButton, noButton, cancelButton}
        Dim texts() As String = {okText, noText, cancelText}
        Dim buttonsWidth As Integer = 0
        Dim widest As Integer = 0
        Dim theFont As Font = uiFont
        If theFont Is Nothing Then theFont = theForm.Font

        For i As Integer = 0 To 2
            If texts(i) Is Nothing Then texts(i) = ""
            If buttons(i) Is Nothing Then Continue For
            buttons(i).Text = texts(i)
            buttons(i).Font = theFont
            buttons(i).Height = buttonHeight
            buttons(i).Width = Math.Max(reZoom(80), TextRenderer.MeasureText(texts(i).Replace("&", ""), theFont).Width + reZoom(24))
            buttons(i).Visible = texts(i).Length > 0
            If buttons(i).Visible Then
                buttonsWidth += buttons(i).Width + margin
                If buttons(i).Width > widest Then widest = buttons(i).Width
            End If
        Next

        If isMessage Then
            Dim shownText As String = msgBoxText
            If shownText Is Nothing Then shownText = ""
            shownText = shownText.Replace("~", vbCrLf)
            ' HTML messages are shown in a browser; their size is estimated from the bare text.
            If shownText.IndexOf("<p", StringComparison.OrdinalIgnoreCase) > -1 Or shownText.IndexOf("<li>", StringComparison.OrdinalIgnoreCase) > -1 Or shownText.IndexOf("<b", StringComparison.OrdinalIgnoreCase) > -1 Then
                shownText = Regex.Replace(shownText, "<(br|/p|/li|li|p)\b[^>]*>", vbCrLf, RegexOptions.IgnoreCase)
                shownText = Regex.Replace(shownText, "<[^>]*>", "")
                shownText = shownText.Replace("&nbsp;", " ")
            End If
            If msgBoxText.Length > 120 AndAlso uiSmallFont IsNot Nothing Then theFont = uiSmallFont
            titleHeight = reZoom(25)
            Dim maxWidth As Integer = CInt(Screen.PrimaryScreen.WorkingArea.Width * 0.6)
            textSize = TextRenderer.MeasureText(shownText, theFont, New Size(maxWidth, 0), TextFormatFlags.WordBreak)
            With theLabel
                .AutoSize = False
                .Font = theFont
                .Text = shownText
                .Size = New Size(textSize.Width + reZoom(6), textSize.Height + reZoom(6))
            End With
        End If

        If Not keepFormSize Then
            Dim formWidth As Integer
            Dim formHeight As Integer
            If isInputBox Then
                ' The input box stacks OK and Cancel on the right and puts the text box at the bottom.
                formWidth = Math.Max(reZoom(400), theLabel.Width + reZoom(6) + widest + margin * 3)
                formHeight = titleHeight + Math.Max(theLabel.Height + reZoom(6), buttonHeight * 2 + margin * 3) + reZoom(44)
                formHeight = Math.Max(formHeight, theForm.ClientSize.Height)
                theLabel.Width = formWidth - widest - margin * 3
            Else
                formWidth = Math.Max(reZoom(300), Math.Max(theLabel.Width + reZoom(12), buttonsWidth + margin))
                formHeight = titleHeight + 6 + theLabel.Height + margin + reZoom(42)
                If formHeight < reZoom(120) Then formHeight = reZoom(120)
            End If
            ' The form never grows beyond the screen.
            formWidth = Math.Min(formWidth, Screen.PrimaryScreen.WorkingArea.Width - 20)
            formHeight = Math.Min(formHeight, Screen.PrimaryScreen.WorkingArea.Height - 20)
            theForm.ClientSize = New Size(formWidth, formHeight)
        End If

        ' Cancel sits rightmost, then No, then OK.
        Dim xPos As Integer = theForm.ClientSize.Width - margin
        Dim yPos As Integer = theForm.ClientSize.Height - reZoom(38)
        For i As Integer = 2 To 0 Step -1
            If buttons(i) Is Nothing OrElse Not buttons(i).Visible Then Continue For
            xPos -= buttons(i).Width
            buttons(i).Left = xPos
            buttons(i).Top = yPos
            buttons(i).BringToFront()
            xPos -= margin
        Next
    End Sub

    ''' <summary>
    ''' Shows a help or question box. A positive helpIdx adds a "Skip next time" box (stored in
    ''' userEducation); once skipped, the box is not shown and 0 is returned. With a URL, an OK box
    ''' gets a Help button that opens it. Returns the answer as WfMessageBox does.
    ''' </summary>
    Public Function showHelp(ByVal helpIdx As Integer, ByVal theTitle As String, ByVal theText As String, Optional ByVal theButtons As Integer = 0, Optional ByVal helpUrl As String = "") As Integer
        Dim theAnswer As Integer
        If helpIdx > 0 AndAlso helpIdx <= userEducation.GetUpperBound(0) AndAlso userEducation(helpIdx) = 1 Then Return 0
        If theTitle Is Nothing OrElse theTitle.Length = 0 Then theTitle = "+Tools"
        If helpUrl Is Nothing Then helpUrl = ""
        If helpIdx > 0 AndAlso helpIdx <= userEducation.GetUpperBound(0) Then edIdx = helpIdx Else edIdx = 0
        If helpUrl.Length > 0 And (theButtons And 7) = 0 Then noButton = "&Help"
        theAnswer = WfMessageBox(theText, theButtons, theTitle)
        If noButton = "&Help" Then
            noButton = ""
            If theAnswer = 7 Then openProcess(helpUrl)
        End If
        edIdx = 0
        Return theAnswer
    End Function

#End Region

#Region "Layout of controls"

    ''' <summary>Scales a size in pixels with the UI font (uiRatio, 1 for a 10 pt font).</summary>
    Public Function reZoom(ByVal thePixels As Double) As Integer
        If uiRatio <= 0 Then Return CInt(thePixels)
        Return CInt(thePixels * uiRatio)
    End Function

    ''' <summary>
    ''' Places and shows a control. A negative top, left, width or height is a size before zoom
    ''' (-10 gives reZoom(10)); a positive one is used as it is. The text is set, "~" in the tooltip
    ''' is a line break, and isVisible = 0 leaves the control hidden. A check box starts unchecked.
    ''' </summary>
    Public Sub setCtrl(ByVal theControl As Control, ByVal theTop As Integer, ByVal theLeft As Integer, ByVal theWidth As Integer, ByVal theHeight As Integer,
                       Optional ByVal theText As String = "", Optional ByVal theToolTip As String = "", Optional ByVal isVisible As Integer = -1)
        If theControl Is Nothing Then Exit Sub
        If theTop < 0 Then theTop = reZoom(-theTop)
        If theLeft < 0 Then theLeft = reZoom(-theLeft)
        If theWidth < 0 Then theWidth = reZoom(-theWidth)
        If theHeight < 0 Then theHeight = reZoom(-theHeight)
        If theText Is Nothing Then theText = ""
        If theToolTip Is Nothing Then theToolTip = ""
        With theControl
            .SetBounds(theLeft, theTop, theWidth, theHeight)
            If TypeOf theControl Is CheckBox Then CType(theControl, CheckBox).Checked = False
            If Not (TypeOf theControl Is ListView Or TypeOf theControl Is ProgressBar Or TypeOf theControl Is TrackBar) Then .Text = theText
            .Visible = isVisible <> 0
        End With
        If ctrlToolTip Is Nothing Then
            ctrlToolTip = New ToolTip
            ctrlToolTip.AutoPopDelay = 10000
        End If
        If theToolTip.Trim.Length > 0 Then
            ctrlToolTip.SetToolTip(theControl, theToolTip.Replace("~", vbCrLf))
        Else
            ctrlToolTip.SetToolTip(theControl, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Gives a form and its controls the UI font and the theme colours; with hideAll every control
    ''' is hidden, so that the caller shows only those its layout needs.
    ''' </summary>
    Public Sub resetControls(ByVal theForm As Form, ByVal hideAll As Boolean)
        If uiFont Is Nothing Then MachineTranslation.setFonts()
        theForm.Font = uiFont
        theForm.BackColor = dialogFormBackColor(0)
        theForm.ForeColor = UItextColor
        For Each theControl As Control In theForm.Controls
            resetOneControl(theControl)
            If hideAll Then theControl.Visible = False
        Next
    End Sub

    Private Sub resetOneControl(ByVal theControl As Control)
        theControl.Font = uiFont
        If TypeOf theControl Is TextBox Or TypeOf theControl Is ComboBox Or TypeOf theControl Is ListView Or TypeOf theControl Is ListBox Then
            theControl.BackColor = dialogInputBackColor
            theControl.ForeColor = dialogInputForeColor
            If TypeOf theControl Is TextBox Then
                ' Only the "password" layout masks its text box; the other layouts show their text.
                DirectCast(theControl, TextBox).UseSystemPasswordChar = False
                DirectCast(theControl, TextBox).PasswordChar = Nothing
            End If
        ElseIf TypeOf theControl Is Button Then
            theControl.BackColor = buttonBackColor
            theControl.ForeColor = UItextColor
        ElseIf TypeOf theControl Is Label Or TypeOf theControl Is CheckBox Or TypeOf theControl Is RadioButton Then
            theControl.ForeColor = UItextColor
        End If
        For Each child As Control In theControl.Controls
            resetOneControl(child)
        Next
    End Sub

    ''' <summary>Focuses a text box, selecting all its text or putting the caret at its end.</summary>
    Public Sub selectTextBox(ByVal theBox As TextBox, Optional ByVal selectAll As Boolean = True)
        theBox.Focus()
        If selectAll Then
            theBox.SelectAll()
        Else
            theBox.SelectionStart = theBox.TextLength
            theBox.SelectionLength = 0
        End If
    End Sub

    ''' <summary>
    ''' Keeps a stored form position and size usable: at least 200 x 120 (main form 600 x 400), at
    ''' most the screens' size, and the form's top-left part on a screen.
    ''' </summary>
    Public Sub sanitizeSizes(ByRef theLeft As Integer, ByRef theTop As Integer, ByRef theWidth As Integer, ByRef theHeight As Integer, ByVal formName As String)
        Dim desktop As Rectangle = SystemInformation.VirtualScreen
        Dim minWidth As Integer = 200
        Dim minHeight As Integer = 120
        Dim maxWidth As Integer = screenMaxWidth
        Dim maxHeight As Integer = screenMaxHeight
        If formName = "Main" Then minWidth = 600 : minHeight = 400
        If maxWidth < minWidth Then maxWidth = desktop.Width
        If maxHeight < minHeight Then maxHeight = desktop.Height
        If theWidth < minWidth Then theWidth = minWidth
        If theHeight < minHeight Then theHeight = minHeight
        If theWidth > maxWidth Then theWidth = maxWidth
        If theHeight > maxHeight Then theHeight = maxHeight
        ' At least 100 pixels of the form must stay reachable, title bar included.
        If theLeft + theWidth < desktop.Left + 100 Or theLeft > desktop.Right - 100 Then theLeft = desktop.Left + 25
        If theTop < desktop.Top Or theTop > desktop.Bottom - 100 Then theTop = desktop.Top + 25
    End Sub

    ''' <summary>Fills a combo box from a "|"-separated list ("a|b|c|"); empty items are skipped.</summary>
    Public Sub populateComboBox(ByVal theCombo As ComboBox, ByVal theList As String)
        theCombo.Items.Clear()
        For Each theItem As String In theList.Split("|"c)
            If theItem.Trim.Length > 0 Then theCombo.Items.Add(theItem.Trim)
        Next
    End Sub

    ''' <summary>Fills a single-column list view from a "|"-separated list; empty items are skipped.</summary>
    Public Sub populateListView(ByVal theList As ListView, ByVal theItems As String)
        theList.BeginUpdate()
        If theList.Columns.Count = 0 Then theList.Columns.Add("", theList.ClientSize.Width - 4)
        For Each theItem As String In theItems.Split("|"c)
            If theItem.Length > 0 Then theList.Items.Add(theItem)
        Next
        theList.EndUpdate()
    End Sub

#End Region

#Region "Dialog forms"

    ''' <summary>
    ''' Opens busForm as a modal dialog laid out for dialogName ("settings", "find", "filter",
    ''' "OS", ...). The answer comes back in busformReturn; busFormDialogTab tells which tab was used.
    ''' </summary>
    Public Sub showBusForm(ByVal dialogName As String)
        Dim savedBlockEvents As Boolean = blockEvents
        busFormDialogName = dialogName
        busFormShown = False
        blockEvents = False
        Try
            If busForm.IsHandleCreated Then busForm.Close()
            busForm.ShowDialog()
        Catch ex As Exception
            debugSub(ex)
        End Try
        busFormShown = False
        blockEvents = savedBlockEvents
    End Sub

    ''' <summary>
    ''' Opens filterTest as a modal dialog laid out for dialogName ("about", "confirm", "newEntry",
    ''' "glossary", "setupMT", ...). The answer comes back in busformReturn.
    ''' </summary>
    Public Sub showFilterTest(ByVal dialogName As String)
        filterDialog = dialogName
        Try
            If filterTest.IsHandleCreated Then filterTest.Close()
            ' filterTest builds its controls in its Load (InitializeComponent), when its window
            ' already exists. Under Mono, ShowInTaskbar changing there recreates the window inside
            ' Load, which runs Load again and leaves a second window tied to this instance: once
            ' the instance is disposed, that window still gets paint messages (ObjectDisposed-
            ' Exception, which ends the main form's thread). Set beforehand, as the designer sets
            ' it, it does not change in Load, and the window is created once.
            filterTest.ShowInTaskbar = False
            filterTest.ShowDialog()
        Catch ex As Exception
            debugSub(ex)
        End Try
        currentFormFocus = ""
    End Sub

    ''' <summary>
    ''' Shows the progress bar dialog with theTitle. While it is open it runs the pending job
    ''' (theJob, modelessFormRunning or autoMode) and closes itself; Cancel sets busformReturn to 2,
    ''' which marks the job as cancelled.
    ''' </summary>
    Public Sub showProgressBar(ByVal theTitle As String)
        progressTitle = theTitle
        msgBoxTitle = theTitle              ' progressBar hands it to processFile as the job description
        processFailedOrCancelled = False
        Dim theOwner As Form = Solnorix
        Try
            ' A closed modal form is only hidden, and its Load (which starts the job timer) runs
            ' once per instance: the earlier instance is disposed so that a new one runs this job.
            progressBar.Dispose()
            ' The job closes and disposes the bar from inside the bar's own timer (processFile)
            ' and may then show its result message, after which Mono's modal loop never returns.
            ' So the bar is shown over the disabled main form, and this waits until it is gone.
            Dim theBar As Form = progressBar
            theOwner.Enabled = False
            theBar.Show()
            Do While Not theBar.IsDisposed AndAlso theBar.Visible
                Application.DoEvents()
                Threading.Thread.Sleep(1)
            Loop
        Catch ex As Exception
            debugSub(ex)
        Finally
            theOwner.Enabled = True
        End Try
        progressBarShown = False
        If busformReturn = 2 Then processFailedOrCancelled = True
    End Sub

    ''' <summary>
    ''' Moves the progress bar to thePercent (0 to 100) with theCaption under it, or shows the
    ''' caption in the status bar when the progress dialog is not open, and lets a Cancel click
    ''' through (busformReturn 2 marks the job as cancelled).
    ''' </summary>
    Public Sub refreshProgressBar(ByVal thePercent As Integer, ByVal theCaption As String)
        If theCaption Is Nothing Then theCaption = ""
        If thePercent < 0 Then thePercent = 0
        If thePercent > 100 Then thePercent = 100
        If progressBarShown AndAlso progressBar.IsHandleCreated Then
            progressBar.ProgressBar1.Value = thePercent
            If theCaption.Length > 0 Then progressBar.Label1.Text = theCaption
            progressBar.Refresh()
        ElseIf theCaption.Length > 0 Then
            Solnorix.ToolStripStatusLabel1.Text = theCaption
            Solnorix.ToolStripStatusLabel1.Invalidate()
        End If
        Application.DoEvents()
        If busformReturn = 2 Then processFailedOrCancelled = True
    End Sub

    ''' <summary>
    ''' Sorts the entries of the redundant-TU filter (singleBlock, one entry per w07) into zh, so
    ''' that identical entries follow each other. The empty item after the last w07 sorts first.
    ''' </summary>
    Public Sub sortRedundants()
        refreshProgressBar(10, "Sorting")
        zh = singleBlock.Split(CChar(w07))
        Array.Sort(zh, StringComparer.Ordinal)
        refreshProgressBar(100, "Sorted")
    End Sub

#End Region

#Region "Saved file positions"

    ' The entry, its fields and the data block saved with the position (withEntry).
    Private savedEntry(22) As String
    Private savedFields(22)() As String
    Private savedBlock(22) As String

    ''' <summary>
    ''' Copies the position of the current file (its fnPtr pointers and block pointer) to channel
    ''' theSlot, so that popFileVariables(theSlot) can go back to it. The copy is that channel's
    ''' own fnPtr: a job puts results there to outlast the pop (processFile copies the line counts
    ''' to fnPtr(5, 7) and fnPtr(5, 8)), and channel 9, the output of a job, so takes the format of
    ''' the current file. withEntry also saves thisEntry, tuFields and dataBlock.
    ''' </summary>
    Public Sub pushFileVariables(ByVal theSlot As Integer, Optional ByVal withEntry As Boolean = False)
        If theSlot < 0 Or theSlot > 22 Then Exit Sub
        For i As Integer = 0 To 11
            fnPtr(theSlot, i) = fnPtr(fileChannel, i)
        Next
        flObject(theSlot).bBlockPointer = flObject(fileChannel).bBlockPointer
        If withEntry Then
            savedEntry(theSlot) = thisEntry
            If tuFields Is Nothing Then savedFields(theSlot) = Nothing Else savedFields(theSlot) = CType(tuFields.Clone(), String())
            savedBlock(theSlot) = dataBlock
        End If
    End Sub

    ''' <summary>Puts back in the current file the position kept in channel theSlot by
    ''' pushFileVariables(theSlot).</summary>
    Public Sub popFileVariables(ByVal theSlot As Integer, Optional ByVal withEntry As Boolean = False)
        If theSlot < 0 Or theSlot > 22 Then Exit Sub
        For i As Integer = 0 To 11
            fnPtr(fileChannel, i) = fnPtr(theSlot, i)
        Next
        flObject(fileChannel).bBlockPointer = flObject(theSlot).bBlockPointer
        If withEntry Then
            If savedEntry(theSlot) IsNot Nothing Then thisEntry = savedEntry(theSlot)
            If savedFields(theSlot) IsNot Nothing Then tuFields = CType(savedFields(theSlot).Clone(), String())
            If savedBlock(theSlot) IsNot Nothing Then dataBlock = savedBlock(theSlot)
        End If
    End Sub

#End Region

#Region "Settings helpers"

    ''' <summary>
    ''' Checks a file name typed by the user: no character that a file name cannot hold, and an
    ''' existing folder. Unless canCreate, the file must exist. Tells the user why it is refused.
    ''' </summary>
    Public Function isValidFileName(ByVal theName As String, ByVal canCreate As Boolean) As Boolean
        Dim theFolder As String
        Dim theFile As String
        If theName Is Nothing Then theName = ""
        theName = theName.Trim
        Try
            theFile = IO.Path.GetFileName(theName)
            theFolder = IO.Path.GetDirectoryName(theName)
        Catch ex As Exception
            WfMessageBox(theName & "~~is not a valid file name.", 0, "+Tools")
            Return False
        End Try
        If theFile.Length < 1 Or theFile.IndexOfAny(IO.Path.GetInvalidFileNameChars()) > -1 Then
            WfMessageBox(theName & "~~is not a valid file name.", 0, "+Tools")
            Return False
        End If
        If theFolder IsNot Nothing AndAlso theFolder.Length > 0 AndAlso Not IO.Directory.Exists(theFolder) Then
            WfMessageBox("The folder~~" & theFolder & "~~does not exist.", 0, "+Tools")
            Return False
        End If
        If Not canCreate AndAlso Not IO.File.Exists(theName) Then
            WfMessageBox(theName & "~~was not found.", 0, "+Tools")
            Return False
        End If
        Return True
    End Function

    ''' <summary>Switches MT engine theChannel on or off: its definition gets [active=yes] or [active=no].</summary>
    Public Sub toggleActiveMT(ByVal theChannel As Integer, ByVal isActive As Boolean)
        Dim theDef As String = mtProperties(theChannel).mtDef
        Dim newFlag As String
        Dim flagStart As Integer
        Dim flagEnd As Integer
        If theDef Is Nothing Then theDef = ""
        If isActive Then newFlag = "[active=yes]" Else newFlag = "[active=no]"
        flagStart = theDef.IndexOf("[active=", StringComparison.OrdinalIgnoreCase)
        If flagStart > -1 Then
            flagEnd = theDef.IndexOf("]", flagStart)
            If flagEnd = -1 Then flagEnd = theDef.Length - 1
            theDef = theDef.Substring(0, flagStart) & newFlag & theDef.Substring(flagEnd + 1)
        Else
            ' A definition without the flag gets it after its [id=...] part, or in front.
            flagStart = theDef.IndexOf("[id=")
            If flagStart > -1 Then flagEnd = theDef.IndexOf("]", flagStart) Else flagEnd = -1
            If flagEnd > -1 Then
                theDef = theDef.Substring(0, flagEnd + 1) & newFlag & theDef.Substring(flagEnd + 1)
            Else
                theDef = newFlag & theDef
            End If
        End If
        mtProperties(theChannel).mtDef = theDef
    End Sub

    ''' <summary>
    ''' Gives the default stop words and abbreviations of a language (a code such as "en" or
    ''' "fr-FR"), as comma lists. A language without lists gives "".
    ''' </summary>
    Public Sub langResources(ByVal theLanguage As String, ByRef stopWords As String, ByRef abbreviations As String)
        Dim twoLetters As String = ""
        If theLanguage IsNot Nothing Then twoLetters = theLanguage.Trim.ToLower
        If twoLetters.Length > 2 Then twoLetters = twoLetters.Substring(0, 2)
        Select Case twoLetters
            Case "en"
                stopWords = "a,an,and,are,as,at,be,by,for,from,has,he,in,is,it,its,of,on,or,that,the,this,to,was,were,will,with"
                abbreviations = "Mr.,Mrs.,Ms.,Dr.,Prof.,Sr.,Jr.,St.,vs.,etc.,e.g.,i.e.,No.,Inc.,Ltd.,Co.,Corp.,Fig.,Jan.,Feb.,Mar.,Apr.,Aug.,Sept.,Oct.,Nov.,Dec."
            Case "fr"
                stopWords = "au,aux,avec,ce,ces,dans,de,des,du,elle,en,est,et,il,je,la,le,les,leur,lui,mais,ne,nous,on,ou,par,pas,pour,qu,que,qui,sa,se,ses,son,sur,un,une,vous"
                abbreviations = "M.,MM.,Mme.,Mlle.,Dr.,Pr.,St.,Ste.,etc.,p.ex.,cf.,env.,av.,bd.,chap.,fig.,janv.,févr.,avr.,juil.,sept.,oct.,nov.,déc."
            Case "de"
                stopWords = "aber,als,am,an,auf,aus,bei,das,dass,dem,den,der,des,die,ein,eine,einem,einen,einer,es,für,im,in,ist,mit,nicht,oder,sich,sie,und,von,zu,zum,zur"
                abbreviations = "Hr.,Fr.,Dr.,Prof.,St.,z.B.,bzw.,usw.,d.h.,ca.,Nr.,vgl.,ggf.,evtl.,inkl.,u.a.,Abb.,Jan.,Feb.,Apr.,Aug.,Sept.,Okt.,Nov.,Dez."
            Case "es"
                stopWords = "a,al,como,con,de,del,el,en,es,la,las,lo,los,no,o,para,pero,por,que,se,su,sus,un,una,y"
                abbreviations = "Sr.,Sra.,Srta.,Dr.,Dra.,D.,Dña.,etc.,p.ej.,pág.,núm.,aprox.,Avda.,fig.,ene.,feb.,abr.,ago.,sept.,oct.,nov.,dic."
            Case "it"
                stopWords = "a,al,alla,che,con,da,del,della,di,e,il,in,la,le,lo,ma,non,per,si,su,un,una"
                abbreviations = "Sig.,Dott.,Prof.,ecc.,es.,pag.,n.,fig.,gen.,feb.,apr.,ago.,sett.,ott.,nov.,dic."
            Case "pt"
                stopWords = "a,ao,com,da,das,de,do,dos,e,em,mas,na,no,não,o,os,para,por,que,se,um,uma"
                abbreviations = "Sr.,Sra.,Dr.,Dra.,etc.,p.ex.,pág.,fig.,jan.,fev.,abr.,ago.,set.,out.,nov.,dez."
            Case "nl"
                stopWords = "aan,als,bij,de,den,der,dat,die,een,en,het,in,is,met,niet,of,om,op,te,van,voor,zijn"
                abbreviations = "dhr.,mevr.,dr.,prof.,bijv.,enz.,o.a.,d.w.z.,nr.,blz.,fig.,jan.,feb.,apr.,aug.,sept.,okt.,nov.,dec."
            Case Else
                stopWords = ""
                abbreviations = ""
        End Select
    End Sub

    ''' <summary>
    ''' Builds thisPrompt, the request sent to the AI for the selected text (catClipText): the
    ''' general prompt (a default one when empty or on reset), the languages and the context.
    ''' </summary>
    Public Sub setThisPrompt(ByVal resetPrompt As Boolean)
        Dim sourceLang As String = flObject(fileChannel).bSourceLang
        Dim targetLang As String = flObject(fileChannel).bTargetLang
        If theGeneralPrompt Is Nothing Then theGeneralPrompt = ""
        If theContext Is Nothing Then theContext = ""
        If catClipText Is Nothing Then catClipText = ""
        If resetPrompt Or theGeneralPrompt.Trim.Length < 2 Then
            theGeneralPrompt = "Translate the following text, explain its meaning, and give the best translations as a terminology entry."
        End If
        If sourceLang Is Nothing OrElse sourceLang.Length < 2 Then sourceLang = userSourceLang
        If targetLang Is Nothing OrElse targetLang.Length < 2 Then targetLang = userTargetLang
        thisPrompt = theGeneralPrompt.Trim
        If sourceLang.Length > 1 And targetLang.Length > 1 Then thisPrompt &= " Source language: " & sourceLang & ". Target language: " & targetLang & "."
        If theContext.Trim.Length > 1 Then thisPrompt &= " Context: " & theContext.Trim & "."
        thisPrompt &= " Text: " & catClipText
    End Sub

    ''' <summary>Gives a grid the grid font and the theme colours (cells, selection, headers, background).</summary>
    Public Sub setGridColorsAndFont(ByVal theGrid As DataGridView)
        If gridFont Is Nothing Then MachineTranslation.setFonts()
        With theGrid
            .Font = gridFont
            .BackgroundColor = gridBackColor
            .GridColor = idleTabBackColor
            .DefaultCellStyle.Font = gridFont
            .DefaultCellStyle.BackColor = gridBackColor
            .DefaultCellStyle.ForeColor = gridTextColor
            .DefaultCellStyle.SelectionBackColor = gridSelectionBackColor
            .DefaultCellStyle.SelectionForeColor = gridSelectionForeColor
            .RowsDefaultCellStyle.Font = gridFont
            .RowsDefaultCellStyle.BackColor = gridBackColor
            .RowsDefaultCellStyle.ForeColor = gridTextColor
            .RowsDefaultCellStyle.SelectionBackColor = gridSelectionBackColor
            .RowsDefaultCellStyle.SelectionForeColor = gridSelectionForeColor
            .ColumnHeadersDefaultCellStyle.Font = uiFont
            .EnableHeadersVisualStyles = False
        End With
    End Sub

#End Region

#Region "Editing, languages and server"

    ''' <summary>
    ''' Saves an edited entry into the block and the file. fromEditor: the edit comes from an
    ''' editor, that is the target segment of a document (CAT mode: read from the target browser
    ''' and put into the unit) or a grid cell (editedCellText into field fnPtr(fileChannel, 1));
    ''' otherwise thisEntry already holds the whole new entry, and thisEntryBeforeEdit (set by the
    ''' caller) the one it replaces. The caller redisplays the page.
    ''' The automatic passes over a document have no browser: Commit all (autoMode 3) adds the
    ''' unit to the TM, Pretranslation (autoMode 2) fills its empty target from the TM match at
    ''' mtThreshold, else from MT when catPretranslateToolWithMT is ticked, or with the source when
    ''' catCopySource is ticked.
    ''' </summary>
    Public Sub afterEditEntry(ByVal fromEditor As Boolean)
        Dim targetColumn As Integer
        msgResult = 0
        If flObject(fileChannel).bStatus = 0 Then Exit Sub
        If thisEntry Is Nothing Then thisEntry = ""
        If fromEditor Then
            thisEntryBeforeEdit = thisEntry
            If fnPtr(fileChannel, 3) = 5 Then
                ' Document mode: only a segment opened in the browsers has a target to save.
                If docSourceXLIFF.Length < 1 Then Exit Sub
                If autoMode = 3 Then
                    commitUnitToTM()
                    Exit Sub
                ElseIf autoMode = 2 Then
                    ' Below the threshold, the MT asked for the segment (leverageUnit) is awaited:
                    ' the first engine that answers (firstMTindex) gives the target.
                    Dim mtCh As Integer = 0
                    While wIntVal(wMid(tmTUs(0), 4, 3)) < mtThreshold And catPretranslateToolWithMT And mtIsActive And firstMTindex = 50 AndAlso catTool.nextUsableMT(mtCh)
                        catTool.waitForMTgetResult(mtCh)
                        mtCh += 1
                    End While
                    If wIntVal(wMid(tmTUs(0), 4, 3)) >= mtThreshold Then
                        targetSegmentInnerHTML = Solnorix.makeTargetSegment(tmTUs(0))
                    ElseIf catPretranslateToolWithMT And firstMTindex <> 50 AndAlso mtTUs(firstMTindex).Length > 4 Then
                        targetSegmentInnerHTML = Solnorix.makeTargetSegment(mtTUs(firstMTindex))
                    ElseIf catCopySource Then
                        targetSegmentInnerHTML = docSourceXLIFF
                    Else
                        Exit Sub
                    End If
                    If targetSegmentInnerHTML.Length < 1 Then Exit Sub
                ElseIf Solnorix.WebBrowserTarget.Visible Then
                    ' Pop-up warnings: the segment's QA runs as it is committed. Yes to going back
                    ' (busformReturn exitCAT) leaves it open and unsaved.
                    If qaFullPopupWarnings And autoMode = 0 Then
                        qaTotalWarnings = "" : qaID = 0
                        catTool.runAllQA(True)
                        If qaTotalWarnings.Length > 0 Then msgResult = WfMessageBox(qaTotalWarnings & "~Do you want to go back to the segment?", vbYesNo, "QA")
                        qaTotalWarnings = ""
                        If msgResult = vbYes Then Exit Sub
                    End If
                    targetSegmentInnerHTML = catTool.getBrowserSegmentInnerHTML(Solnorix.WebBrowserTarget)
                Else
                    Exit Sub
                End If
                newTargetAsSeenInBrowser = untagHTMLtoXLIFF(targetSegmentInnerHTML, 0)
                insertTargetIntoThisEntry()
                ' The target column moves right by one when the number column is shown.
                If catShowNumbers Then targetColumn = 2 Else targetColumn = 1
                Solnorix.setDGVcellValue(fnPtr(fileChannel, 0), targetColumn, removePlusToolsTags(convertHtmlTagsToVisibleTags(targetSegmentInnerHTML)))
            Else
                If tuFields Is Nothing Then Exit Sub
                If fnPtr(fileChannel, 1) < 0 Or fnPtr(fileChannel, 1) > tuFields.Length - 1 Then Exit Sub
                tuFields(fnPtr(fileChannel, 1)) = editedCellText
                ' The edit box escapes its text; a TXT line keeps markup raw, as createNewEntry writes it.
                If fnPtr(fileChannel, 5) = 0 Then ListReplace(tuFields(fnPtr(fileChannel, 1)), "&quot;:"",&gt;:>,&lt;:<,&amp;:&", 0)
                thisEntry = insertFieldIntoTU(fnPtr(fileChannel, 1))
            End If
        End If
        If thisEntry = thisEntryBeforeEdit And Not fromEditor Then Exit Sub
        updateLineInBlockAndDisk()
        ' The page of a TM or glossary, held while the cell was edited, is shown again by the caller.
        If fnPtr(fileChannel, 3) <> 5 Then suspendDisplay = False
    End Sub

    ''' <summary>
    ''' Adds the current unit of the document (source and translation with the TM's {n} tags, as
    ''' CATLoad made them) at the end of the CAT TM, unless it has no translation or the TM holds
    ''' it already (the best match, tmTUs(0), is 100% with the same target).
    ''' </summary>
    Private Sub commitUnitToTM()
        Dim savedChannel As Integer = fileChannel
        Dim savedBlock As String = dataBlock
        Dim savedEntry As String = thisEntry
        Dim endPtr As Long
        Dim lastChar As String = ""
        Dim newEntry As String
        If docTargetWFC.Trim(allWhite).Length < 1 Then Exit Sub
        If wIntVal(wMid(tmTUs(0), 4, 3)) = 100 Then
            ' makeTargetSegment splits the TM entry of the match into zh, its target with the tags
            ' turned to XLIFF, as the unit's target is turned for the comparison.
            Solnorix.makeTargetSegment(tmTUs(0))
            If zh.Length > 6 AndAlso zh(6) = convertWFCtagsToXLIFF(docTargetWFC) Then Exit Sub
        End If
        fileChannel = mtFnnb
        If flObject(fileChannel).bStatus < 1 Then openBinaryFile(False)
        RefreshLenOfFile()
        endPtr = endOfFilePtr()
        newEntry = Solnorix.createNewEntry(fileUserInitials, docSourceWFCTags, docTargetWFC)
        ' A TM whose last line has no line end (a new TM is its header alone) gets one first.
        readBinaryTextRaw(endPtr - 1, 1, lastChar)
        If lastChar <> w10 Then newEntry = fileEOL(fileChannel) & newEntry
        Solnorix.insertLineAtPointer(newEntry, endPtr)
        ' The TM index gets the signature the lookup makes of this source, with the place of the
        ' unit's line (after the line end put first), so the next lookup finds the unit.
        SegmentSignatureTM(docSourceRawNoTags.ToLower(), endPtr + If(lastChar <> w10, fileEOL(fileChannel).Length, 0))
        thisTMindex(1) &= w02 & strBuild3.ToString()
        RefreshLenOfFile()
        fileChannel = savedChannel
        dataBlock = savedBlock
        thisEntry = savedEntry
    End Sub

    ''' <summary>
    ''' Fills the stop words and abbreviations of the current file's languages where the settings
    ''' have none, and sets the abbreviation lists used to split sentences (",Dr.,Mr.," form):
    ''' actingAbbreviations 0 for the source, 1 for the target.
    ''' </summary>
    Public Sub initAbbreviationsStopwords()
        Dim sourceStops As String = ""
        Dim sourceAbbreviations As String = ""
        Dim targetStops As String = ""
        Dim targetAbbreviations As String = ""
        langResources(flObject(fileChannel).bSourceLang, sourceStops, sourceAbbreviations)
        langResources(flObject(fileChannel).bTargetLang, targetStops, targetAbbreviations)
        If iniSourceStopWords Is Nothing OrElse iniSourceStopWords.Trim.Length = 0 Then iniSourceStopWords = sourceStops
        If iniTargetStopWords Is Nothing OrElse iniTargetStopWords.Trim.Length = 0 Then iniTargetStopWords = targetStops
        If iniAbbreviations(0) Is Nothing OrElse iniAbbreviations(0).Trim.Length = 0 Then iniAbbreviations(0) = sourceAbbreviations
        If iniAbbreviations(1) Is Nothing OrElse iniAbbreviations(1).Trim.Length = 0 Then iniAbbreviations(1) = targetAbbreviations
        For side As Integer = 0 To 1
            ' Lines, tabs and spaces become commas, so every abbreviation stands between commas.
            Dim theList As String = "," & iniAbbreviations(side) & ","
            theList = theList.Replace(vbCr, ",").Replace(vbLf, ",").Replace(vbTab, ",").Replace(" ", ",")
            Do While theList.IndexOf(",,") > -1
                theList = theList.Replace(",,", ",")
            Loop
            actingAbbreviations(side) = theList
        Next
    End Sub

    ' Command that asks the server for the counters of the file opened in the session.
    Private Const wfsCountersCommand As Integer = 1

    ''' <summary>
    ''' Asks the remote (WFS) server for the counters of the file of the session on mtChannel and
    ''' returns the whole reply in theReply. Its first line holds, separated by commas: status,
    ''' encoding (bUnicode), changes, block start, block end, undo count and the file length
    ''' (bFileLenChars); the file details ("TMFileFormat=", "IsUnicode=" ...) follow.
    ''' </summary>
    Public Sub getServerCounters(ByRef theReply As String)
        Dim firstLine As String
        Dim counters() As String
        theReply = postCommandWFR(wfsCountersCommand, "")
        If theReply Is Nothing Then theReply = ""
        firstLine = theReply
        If firstLine.IndexOfAny(New Char() {ChrW(13), ChrW(10)}) > -1 Then firstLine = firstLine.Substring(0, firstLine.IndexOfAny(New Char() {ChrW(13), ChrW(10)}))
        counters = firstLine.Split(","c)
        If counters.Length > 6 Then
            If wIntVal(counters(1)) > 0 Then flObject(mtChannel).bUnicode = wIntVal(counters(1))
            flObject(mtChannel).bFileLenChars = CLng(wVal(counters(6), False))
        End If
    End Sub

    ''' <summary>
    ''' Gets the source and target languages of the current file. Missing ones are read from the
    ''' file itself (TMX srclang and xml:lang, XLIFF source-language and target-language, TBX
    ''' xml:lang); when one is still missing, or languageReset asks for it, the user chooses them
    ''' (the list offered starts with fileAllLanguages). Returns True when both are known.
    ''' </summary>
    Public Function getLanguages() As Boolean
        Dim sourceLang As String = flObject(fileChannel).bSourceLang
        Dim targetLang As String = flObject(fileChannel).bTargetLang
        Dim langs As New List(Of String)
        Dim thePos As Integer
        Dim theCode As String
        If sourceLang Is Nothing OrElse sourceLang.IndexOf("xx") = 0 Then sourceLang = ""
        If targetLang Is Nothing OrElse targetLang.IndexOf("xx") = 0 Then targetLang = ""

        If dataBlock.Length > 0 And (sourceLang.Length < 2 Or targetLang.Length < 2) Then
            If sourceLang.Length < 2 Then sourceLang = languageAttribute(dataBlock, "srclang=")
            If sourceLang.Length < 2 Then sourceLang = languageAttribute(dataBlock, "source-language=")
            If targetLang.Length < 2 Then targetLang = languageAttribute(dataBlock, "target-language=")
            ' Every xml:lang of the block, in order: the first one that is not the source is the
            ' target.
            thePos = dataBlock.IndexOf("xml:lang=", StringComparison.OrdinalIgnoreCase)
            Do While thePos > -1 And langs.Count < 50
                theCode = languageAttribute(dataBlock.Substring(thePos), "xml:lang=")
                If theCode.Length > 1 AndAlso Not langs.Contains(theCode) Then langs.Add(theCode)
                thePos = dataBlock.IndexOf("xml:lang=", thePos + 9, StringComparison.OrdinalIgnoreCase)
            Loop
            If sourceLang.Length < 2 And langs.Count > 0 Then sourceLang = langs(0)
            If targetLang.Length < 2 Then
                For Each theCode In langs
                    If String.Compare(theCode, sourceLang, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        targetLang = theCode
                        Exit For
                    End If
                Next
            End If
        End If
        flObject(fileChannel).bSourceLang = sourceLang
        flObject(fileChannel).bTargetLang = targetLang
        ' The first unit of a TMX or TBX block is left split in tuFields: grabFileDetails takes
        ' the file's date and author from its fields 0 and 1.
        If (fnPtr(fileChannel, 3) = 3 Or fnPtr(fileChannel, 3) = 4) And endEntryTag.Length > 2 Then
            thePos = dataBlock.IndexOf(endEntryTag, StringComparison.Ordinal)
            If thePos > -1 Then simpleSplitAnyLineToFields(dataBlock.Substring(0, thePos + endEntryTag.Length))
        End If

        If languageReset Or sourceLang.Length < 2 Or targetLang.Length < 2 Then
            busformReturn = 1
            showBusForm("languagesTMX")
            If flObject(fileChannel).bSourceLang Is Nothing Then flObject(fileChannel).bSourceLang = ""
            If flObject(fileChannel).bTargetLang Is Nothing Then flObject(fileChannel).bTargetLang = ""
            If busformReturn = 2 Then Return False
        End If
        sourceLang = flObject(fileChannel).bSourceLang
        targetLang = flObject(fileChannel).bTargetLang
        If sourceLang.Length > 1 Then flObject(fileChannel).b2SrcLng = sourceLang.Substring(0, 2).ToLower
        If targetLang.Length > 1 Then flObject(fileChannel).b2TrgLng = targetLang.Substring(0, 2).ToLower
        Return sourceLang.Length > 1 And targetLang.Length > 1
    End Function

    ' The value of the first attribute theAttribute (e.g. "srclang=") in theText, without quotes.
    Private Function languageAttribute(ByVal theText As String, ByVal theAttribute As String) As String
        Dim thePos As Integer = theText.IndexOf(theAttribute, StringComparison.OrdinalIgnoreCase)
        Dim theEnd As Integer
        Dim quoteChar As Char
        If thePos = -1 Then Return ""
        thePos += theAttribute.Length
        If thePos >= theText.Length Then Return ""
        quoteChar = theText(thePos)
        If quoteChar <> """"c And quoteChar <> "'"c Then Return ""
        theEnd = theText.IndexOf(quoteChar, thePos + 1)
        If theEnd = -1 Or theEnd - thePos > 20 Then Return ""
        Return theText.Substring(thePos + 1, theEnd - thePos - 1).Trim
    End Function

#End Region

End Module
