' Runs one dialog form whose controls are reused by many dialog variants, selected by the
' subDialog string. Button1_Click copies and checks the control values for the current variant,
' mostly into shared variables indexed by fileChannel, and uses the build* helpers for the larger
' variants. It closes the form unless busformReturn was set to 2. Button2_Click resets filter and
' fix-up state and closes, except that the createTM and createGLO variants switch the same form to
' the settings dialog and redraw it. The shared blockEvents flag makes a click that arrives while
' it is set do nothing, and several paths release it before leaving.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO
Imports t = System.Threading
Partial Public Class busForm
    Inherits Form

    ''' <summary>
    ''' Chooses the branch taken in both click handlers; Button2_Click clears it when it turns a
    ''' create dialog into the settings dialog.
    ''' </summary>
    Dim subDialog As String
    ''' <summary>
    ''' In the "http" variant, a click that arrives while this is set is consumed: the flag is
    ''' cleared and the handler returns without storing anything or closing.
    ''' </summary>
    Dim isBusKeyDown As Boolean
    ''' <summary>
    ''' What each control holds depends on subDialog; for example, TextBox1 is the find text for
    ''' "find", the e-mail address for settings and the keywords for concordance.
    ''' </summary>
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents Button1 As Button
    Friend WithEvents RadioButton1 As RadioButton
    Friend WithEvents RadioButton2 As RadioButton
    Friend WithEvents TextBox2 As TextBox
    Friend WithEvents CheckBox2 As CheckBox
    Friend WithEvents CheckBox3 As CheckBox
    Friend WithEvents CheckBox4 As CheckBox
    Friend WithEvents ComboBox1 As ComboBox
    Friend WithEvents ComboBox2 As ComboBox
    Friend WithEvents ComboBox3 As ComboBox
    Friend WithEvents TextBox3 As TextBox
    ''' <summary>
    ''' testFilter sets a tooltip on TextBox1 through this component.
    ''' </summary>
    Friend WithEvents busTool As ToolTip
    Friend WithEvents ListView1 As ListView
    Friend WithEvents TextBox4 As TextBox
    Friend WithEvents RadioButton3 As RadioButton
    ''' <summary>
    ''' busformReturn and doNotCloseForm are set before the blockEvents test, so even an ignored
    ''' click leaves them at 2 and False.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        doNotCloseForm = False
        busformReturn = 2
        If blockEvents Then Exit Sub
        blockEvents = True
        ' The current channel's filter type goes back to 0 on every non-blocked cancel, whatever
        ' the variant.
        typeOfFilter(fileChannel) = 0
        askFixUnescaped = False
        Select Case subDialog
            Case "WfMessageBox"
                busformReturn = 7
            Case "createTM"
                busformReturn = 5
                ' A create dialog is not closed on cancel; the form switches to the channel held
                ' in fnPtr(22, 8) and redraws as the settings dialog on tab 3 (TM) or tab 4
                ' (glossary).
                fileChannel = fnPtr(22, 8)
                busFormDialogName = "settings"
                subDialog = ""
                blockEvents = False
                busFormDialogTab = 3
                reDrawBusForm()
                doNotCloseForm = True
                Exit Sub
            Case "createGLO"
                busformReturn = 5
                fileChannel = fnPtr(22, 8)
                busFormDialogName = "settings"
                subDialog = ""
                blockEvents = False
                busFormDialogTab = 4
                reDrawBusForm()
                doNotCloseForm = True
                Exit Sub
        End Select
        ' Any exception from Close is swallowed, so blockEvents is still released below.
        Try
            Close()
        Catch ex As Exception
        End Try
        blockEvents = False
    End Sub
    ''' <summary>
    ''' The whole body is in a Try with an empty Catch, so an exception ends the click silently,
    ''' before blockEvents is released and before Close.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            If blockEvents Then Exit Sub
            ' The trimmed text is written back into the controls, so every case below reads the
            ' trimmed values.
            TextBox1.Text = TextBox1.Text.Trim()
            TextBox2.Text = TextBox2.Text.Trim()
            ' Starts at 1; a case that rejects input sets 2, and the last step closes the form
            ' only when the value is not 2.
            busformReturn = 1
            doNotCloseForm = False
            Select Case subDialog
                Case "dictate"
                Case "wfserver"
                    doNotCloseForm = False
                Case "http"
                    If isBusKeyDown Then
                        isBusKeyDown = False
                        Exit Sub
                    End If
                    editFreehand = TextBox1.Text
                    ' Replaces every ⭾ marker in the entered text with w09 before the text is kept
                    ' in editFreehand.
                    editFreehand = wReplace(editFreehand, "⭾", w09, 0, 0, 0)
                Case "getFuzzyThreshold"
                    ' The value is stored before the range check, so an out-of-range entry such as
                    ' 40 stays in mtThreshold while the message is shown and the form is redrawn;
                    ' both check boxes are still read afterwards.
                    mtThreshold = wIntVal(TextBox1.Text)
                    If mtThreshold < 50 Or mtThreshold > 100 Then
                        WfMessageBox("The threshold value must be 50 to 100.", 0, "+Tools")
                        doNotCloseForm = True
                        reDrawBusForm()
                    End If
                    catCopySource = CheckBox1.Checked
                    catPretranslateToolWithMT = CheckBox2.Checked
                Case "OS"
                    ' Both radio tests run in turn, so RadioButton3 (6) overrides RadioButton2
                    ' (5); with neither checked the result stays 1.
                    busformReturn = 1
                    If RadioButton2.Checked Then busformReturn = 5
                    If RadioButton3.Checked Then busformReturn = 6
                Case "view"
                    buildView()
                Case "suspicious"
                    buildSuspicious()
                    ' On error, busformReturn 2 keeps the form open, yet typeOfFilter is still set
                    ' to 7 below.
                    If errorInSuspicious() Then
                        WfMessageBox("Select at least one condition!", 0, "+Tools")
                        busformReturn = 2
                        DialogResult = DialogResult.None
                    End If
                    typeOfFilter(fileChannel) = 7
                Case "anonymize"
                    buildAnonyms()
                Case "redundants"
                    buildRedundants()
                Case "stopwords"
                    buildStopWords()
                Case "abbreviations"
                    buildAbbreviations()
                Case "preTranslate"
                    ' Combo text replaces the language only when the combo has items; otherwise
                    ' the previous userSourceLang is kept.
                    If ComboBox1.Items.Count > 0 Then
                        userSourceLang = ComboBox1.Text.Trim
                    End If
                    MachineTranslation.truncateStr(userSourceLang, " ", 0, 0)
                    If ComboBox2.Items.Count > 0 Then
                        userTargetLang = ComboBox2.Text.Trim
                    End If
                    MachineTranslation.truncateStr(userTargetLang, " ", 0, 0)
                    Dim x = 0
                    ' Both codes must be 2 to 6 characters long; "en-US" (5) passes, while "e" or
                    ' "english" fails and the handler leaves before Close.
                    If userSourceLang.Length < 2 Or userSourceLang.Length > 6 Then x = 1
                    If userTargetLang.Length < 2 Or userTargetLang.Length > 6 Then x = 1
                    If x = 1 Then
                        WfMessageBox("Please give a source and a target language code, examples: en, en-US, fr, fr-FR, de, de-DE, ja, it, pt, no, etc.", 0, "+Tools")
                        doNotCloseForm = True
                        Exit Sub
                    End If
                    theContext = ComboBox3.Text
                    flObject(fileChannel).bSourceLang = userSourceLang
                    flObject(fileChannel).bTargetLang = userTargetLang
                    ' The length check guarantees at least two characters, so Substring(0, 2)
                    ' turns "en-US" into "en".
                    flObject(fileChannel).b2SrcLng = userSourceLang.Substring(0, 2)
                    flObject(fileChannel).b2TrgLng = userTargetLang.Substring(0, 2)
                    catPretranslateOnOpen = CheckBox2.Checked
                    ' Minimal-setup MT use is on only when minimal setup and pretranslate-on-open
                    ' are both true.
                    catMinimalUsesMT = catMinimalSetup And catPretranslateOnOpen
                Case "settings"
                    If isDebugger And ComboBox1.Visible Then osType = ComboBox1.SelectedIndex
                    ' A channel whose fnPtr(…, 3) is 5 takes the CAT settings path, where language
                    ' codes are checked only if both language boxes are visible. Every other
                    ' channel uses buildSettings. Both paths then run verifyNames, which can set
                    ' busformReturn to 2.
                    If fnPtr(fileChannel, 3) = 5 Then
                        buildCATgeneral()
                        If TextBox1.Visible And TextBox2.Visible AndAlso
                   (userSourceLang.Length < 2 Or userSourceLang.Length > 6 Or userTargetLang.Length < 2 Or userTargetLang.Length > 6) Then
                            WfMessageBox("Please provide source and target language codes.~~The codes must be made of 2 to 6 characters. Examples:~~it, es, es-ES, ja-JP, ko-KO, de-DE, fr-FR, fr, en, en-US, etc.", 0, "+Tools")
                            doNotCloseForm = True
                            blockEvents = False
                            Exit Sub
                        End If
                    Else
                        buildSettings()
                    End If
                    verifyNames()
                Case "catMT"
                    buildCATMT()
                Case "catTM"
                    buildCATTM()
                Case "catGlo"
                    buildCATglo()
                Case "catQA"
                    buildCATqa()
                Case "document"
                    dataBlock = TextBox1.Text
                Case "customExport"
                    exportSource = CheckBox1.Checked
                    exportTarget = CheckBox2.Checked
                    exportCSV = RadioButton2.Checked
                    exportRemoveTags = CheckBox3.Checked
                Case "password"
                    ' The radio choice is stored as 7 or 6 in fnPtr(fileChannel, 3), alongside the
                    ' typed password.
                    If RadioButton2.Checked Then fnPtr(fileChannel, 3) = 7 Else fnPtr(fileChannel, 3) = 6
                    fnPtr(fileChannel, 3) = fnPtr(fileChannel, 3)
                    adminPassword = TextBox1.Text
                Case "find"
                    If TextBox1.Text.Length < 1 Then
                        WfMessageBox("The ""Find"" field is empty.", 0, "+Tools")
                        doNotCloseForm = True
                        Exit Sub
                    End If
                    ' buildFindReplace stores the find, replace and option values before the regex
                    ' test, so a test run still leaves them set.
                    searchWords = Nothing
                    doNotCloseForm = False
                    buildFindReplace()
                    ' Test mode needs regex and the test option both ticked, and a button caption
                    ' containing "regex" in any letter case; a test never closes the form.
                    If CheckBox3.Checked And CheckBox4.Checked And Button1.Text.IndexOf("regex", StringComparison.OrdinalIgnoreCase) > -1 Then
                        'testing the expression
                        If regexSample.Length < 1 Or TextBox3.Text.Trim.Length < 1 Then
                            ' A reply of 7 to the confirmation keeps the form open without
                            ' testing.
                            Dim r = WfMessageBox("The test sentence is empty. Do you wish to test that anyway?", 4, "+Tools")
                            If r = 7 Then
                                doNotCloseForm = True
                                Exit Sub
                            End If
                        End If
                        Try
                            myRegex = Nothing
                            ' buildFindReplace has just set findCase from CheckBox1, so both parts
                            ' of this condition give the same answer.
                            If CheckBox1.Checked Or findCase(fileChannel) = StringComparison.Ordinal Then
                                myRegex = New Regex(TextBox1.Text)
                            Else
                                myRegex = New Regex(TextBox1.Text, RegexOptions.IgnoreCase)
                            End If
                            ' Shows TextBox3 with every match replaced by TextBox2; an invalid
                            ' pattern throws and lands in the Catch message instead.
                            WfMessageBox(myRegex.Replace(TextBox3.Text, TextBox2.Text), 0, "Test result")
                        Catch ex As Exception
                            WfMessageBox("There is an error in the Regex find or replace expression: they cannot be executed.", 0, "Testing Regex")
                        End Try
                        doNotCloseForm = True
                        Exit Sub
                    End If
                    ' For channel type 3, a replacement 0–1 or more than 6 characters long in
                    ' column index 3, 5 or 99 asks for confirmation. Anything but 1 (OK) cancels
                    ' the dialog and keeps the form open.
                    If fnPtr(fileChannel, 3) = 3 AndAlso (FR_ReplaceText(fileChannel).Length < 2 Or FR_ReplaceText(fileChannel).Length > 6) And
               (doReplaceIdx(fileChannel) = 3 Or doReplaceIdx(fileChannel) = 5 Or doReplaceIdx(fileChannel) = 99) Then
                        Dim r = WfMessageBox("Valid language codes are compulsory in a TMX file." & w1310 & w1310 &
                                         "Press OK to execute this potentially destructive operation, or Cancel to cancel this operation.", 1, "WARNING")
                        If r <> 1 Then
                            DialogResult = DialogResult.Cancel
                            doNotCloseForm = True
                        End If
                    End If
                Case "filter"
                    buildFilterSetup()
                    ' A caption containing "test" with CheckBox1 ticked only runs testFilter and
                    ' keeps the form open. Otherwise errorInFilter decides between staying open
                    ' (return 2) and DialogResult.OK with typeOfFilter 1.
                    If (CheckBox1.Checked Or CheckBox1.Checked) And (Me.Button1.Text.IndexOf("test", StringComparison.OrdinalIgnoreCase) > -1) Then
                        testFilter()
                        doNotCloseForm = True
                        Exit Sub
                    Else
                        doNotCloseForm = False
                        If errorInFilter() Then
                            busformReturn = 2
                            DialogResult = DialogResult.None
                            Exit Sub
                        Else
                            DialogResult = DialogResult.OK
                        End If
                    End If
                    typeOfFilter(fileChannel) = 1
                Case "AIterminology"
                    ' The prompts and the skip option are stored before the keyword check, so they
                    ' persist even when the click is rejected.
                    theGeneralPrompt = TextBox2.Text
                    thisPrompt = TextBox2.Text
                    skipAIform = CheckBox1.Checked
                    If TextBox1.Text.Length < 1 Then
                        WfMessageBox("No search keywords!", 0, "+Tools")
                        busformReturn = 2
                        blockEvents = False
                        DialogResult = DialogResult.None
                        Exit Sub
                    End If
                Case "concordance", "CATconcordance"
                    TextBox1.Text = TextBox1.Text.Trim
                    ' Setup runs before the empty check; with no keywords the search terms are
                    ' left as they were, but the option check boxes are still stored.
                    buildConcordanceSetup()
                    If TextBox1.Text.Length < 1 Then
                        WfMessageBox("No concordance keywords!", 0, "+Tools")
                        busformReturn = 2
                        blockEvents = False
                        DialogResult = DialogResult.None
                        Exit Sub
                    End If
                    typeOfFilter(fileChannel) = 2
                Case "reorganize"
                    reorganizeRemoveTags = CheckBox2.Checked
                    reorganizeReverseFile = CheckBox3.Checked
                    anonymizeFile = CheckBox1.Checked
                    ' askFixUnescaped is updated only when fnPtr(fileChannel, 5) is 1; otherwise
                    ' it keeps the value it had, which a cancel sets to False.
                    If fnPtr(fileChannel, 5) = 1 Then askFixUnescaped = CheckBox4.Checked
                Case "createTM", "createGLO"
                    ' buildCreate always works on slot 22; language codes are required only for a
                    ' TM, while a glossary goes straight to the success branch.
                    buildCreate()
                    If subDialog = "createTM" AndAlso (flObject(22).bSourceLang.Length < 1 Or flObject(22).bTargetLang.Length < 1) Then
                        WfMessageBox("Source and target language codes are needed.~Use a language ISO code, optionally followed by a dash, then a local variant.~~Examples:~~      en    en-US     fr   fr-CA    ja    ja-JP    zh-CN", 0, "+Tools")
                        doNotCloseForm = True
                        blockEvents = False
                        Exit Sub
                    Else
                        doNotCloseForm = False
                        blockEvents = False
                        timerFunctionNumber = -27
                        busformReturn = 1
                    End If
                Case "languages"
                    flObject(fileChannel).bSourceLang = TextBox1.Text.Trim
                    flObject(fileChannel).bTargetLang = TextBox2.Text.Trim
                Case "languagesTMX"
                    ' For channel type 4 the file name in fileName(…, 5) is left unchanged.
                    If fnPtr(fileChannel, 3) <> 4 Then fileName(fileChannel, 5) = TextBox1.Text.Trim
                    If ComboBox1.Items.Count > 0 Then
                        flObject(fileChannel).bSourceLang = ComboBox1.Text.Trim
                    End If
                    MachineTranslation.truncateStr(flObject(fileChannel).bSourceLang, " ", 0, 0)
                    If ComboBox2.Items.Count > 0 Then
                        flObject(fileChannel).bTargetLang = ComboBox2.Text.Trim
                    End If
                    MachineTranslation.truncateStr(flObject(fileChannel).bTargetLang, " ", 0, 0)
                    If fnPtr(fileChannel, 3) = 2 AndAlso RadioButton1.Checked Then startEntryTag = "<termEntry"
                    ' For channel type 3, checked list items are appended to propSelected, each
                    ' followed by w09, and copied into propSel. The loop stops at the fourth
                    ' checked item, so with six checked only the first four are kept. With none
                    ' checked, propSelected becomes the "!EMPTY!" marker.
                    If fnPtr(fileChannel, 3) = 3 Then
                        Dim propCount = 0
                        propSelected(fileChannel) = ""
                        Dim x = 0
                        For x = 0 To ListView1.Items.Count - 1
                            If ListView1.Items(x).Checked Then
                                propSelected(fileChannel) &= ListView1.Items(x).Text & w09
                                propSel(propCount) = ListView1.Items(x).Text
                                propCount += 1
                                If propCount > 3 Then Exit For
                            End If
                        Next
                        If propSelected(fileChannel).Length < 2 Then
                            propSelected(fileChannel) = "!EMPTY!" & w09
                        End If
                    End If
                    ' Same collection for channel type 4, into descSelected and descSel, with the
                    ' same four-item limit and empty marker.
                    If fnPtr(fileChannel, 3) = 4 Then
                        Dim propCount = 0
                        descSelected(fileChannel) = ""
                        Dim x = 0
                        For x = 0 To ListView1.Items.Count - 1
                            If ListView1.Items(x).Checked Then
                                descSelected(fileChannel) &= ListView1.Items(x).Text & w09
                                descSel(propCount) = ListView1.Items(x).Text
                                propCount += 1
                                If propCount > 3 Then Exit For
                            End If
                        Next
                        If descSelected(fileChannel).Length < 2 Then
                            descSelected(fileChannel) = "!EMPTY!" & w09
                        End If
                    End If
            End Select
            ' Reached only by cases that did not exit early; the form closes unless a case set
            ' busformReturn to 2.
            blockEvents = False
            If busformReturn <> 2 Then Close()
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Combo index 0 becomes -1 and then 99. For channel type 5, index 1 maps to tuSourceIdx and
    ''' index 2 to tuTargetIdx; otherwise index 2 simply gives 1.
    ''' </summary>
    Sub buildFindReplace()
        doReplaceIdx(fileChannel) = ComboBox1.SelectedIndex - 1
        If fnPtr(fileChannel, 3) = 5 Then
            If doReplaceIdx(fileChannel) = 0 Then
                doReplaceIdx(fileChannel) = tuSourceIdx
            ElseIf doReplaceIdx(fileChannel) = 1 Then
                doReplaceIdx(fileChannel) = tuTargetIdx
            End If
        End If
        If doReplaceIdx(fileChannel) < 0 Then doReplaceIdx(fileChannel) = 99
        FR_FindText(fileChannel) = TextBox1.Text
        ' A blank sample does not overwrite regexSample, so the previous sample is kept for the
        ' empty-sample test in Button1_Click.
        If TextBox3.Text.Trim.Length > 0 Then regexSample = TextBox3.Text
        FR_FindText(fileChannel) = FR_FindText(fileChannel)
        FR_ReplaceText(fileChannel) = TextBox2.Text
        FR_ReplaceText(fileChannel) = FR_ReplaceText(fileChannel)
        ' A ticked CheckBox1 means case-sensitive (Ordinal) matching; unticked means
        ' OrdinalIgnoreCase.
        If CheckBox1.Checked Then
            findCase(fileChannel) = StringComparison.Ordinal
        Else
            findCase(fileChannel) = StringComparison.OrdinalIgnoreCase
        End If
        findWW(fileChannel) = CheckBox2.Checked
        replaceRegex(fileChannel) = CheckBox3.Checked
    End Sub
    ''' <summary>
    ''' Skipped entirely in minimal setup; a failure sets busformReturn to 2 so Button1_Click leaves
    ''' the form open.
    ''' </summary>
    Sub verifyNames()
        If catMinimalSetup Then Exit Sub
        ' Only requires that "@" and "." appear somewhere: "a@b" fails, "a.b@c" passes. An e-mail
        ' failure exits first, so at most one message is shown per click.
        If fileUserEmail.IndexOf("@") + 1 = 0 Or fileUserEmail.IndexOf(".") + 1 = 0 Then
            WfMessageBox("Enter your email address (any address is accepted).~~We will not write to, disclose/distribute, or monetize, that address.", 0, "+Tools")
            busformReturn = 2
            doNotCloseForm = True
            Exit Sub
        End If
        ' Initials are checked only for being non-empty; their length and spaces are not checked
        ' here.
        If fileUserInitials.Length < 1 Then
            WfMessageBox("Enter your initials (up to 3 letters max, no space). They will be stamped as ""ID"" for new TUs.", 0, "+Tools")
            busformReturn = 2
            doNotCloseForm = True
        End If
    End Sub
    Sub buildView()
        ' The theme changes only when its combo is visible and differs from currentTheme, and the
        ' search-replace icon image is then cleared.
        If ComboBox2.Visible AndAlso currentTheme <> ComboBox2.SelectedIndex Then
            currentTheme = ComboBox2.SelectedIndex
            Solnorix.searchReplaceIcon.Image = Nothing
        End If
        ' Channel type 5 stores the CAT view options, with RadioButton2 stored as 1 in
        ' fnPtr(fileChannel, 10) and anything else as 0; other channels store only the tab-icon
        ' option.
        If fnPtr(fileChannel, 3) = 5 Then
            catShowNumbers = CheckBox1.Checked
            catShowTags = CheckBox2.Checked
            catProgress = CheckBox3.Checked
            If RadioButton2.Checked Then
                fnPtr(fileChannel, 10) = 1
            Else
                fnPtr(fileChannel, 10) = 0
            End If
            catPrefill = CheckBox4.Checked
            fnPtr(fileChannel, 4) = 1 'force ws file view
        Else
            noIconsOnTabs = CheckBox1.Checked
        End If
    End Sub
    ''' <summary>
    ''' Fields are read only when visible, so a hidden e-mail or initials box leaves the stored
    ''' value untouched.
    ''' </summary>
    Sub buildSettings()
        If TextBox1.Visible Then fileUserEmail = TextBox1.Text
        If TextBox4.Visible Then fileUserInitials = TextBox4.Text.Trim
        If fnPtr(fileChannel, 3) <> 5 Then
            ' Non-CAT channels get a languageTolerance of 6 with CheckBox2 ticked and 2 without;
            ' CAT channels go to buildCATgeneral instead.
            If CheckBox2.Checked Then languageTolerance = 6 Else languageTolerance = 2
        Else
            buildCATgeneral()
        End If
    End Sub
    Sub buildCreate()
        ' Language codes are taken only for a TM, and combo text is used only when the combo has
        ' items.
        If subDialog = "createTM" Then
            If ComboBox1.Items.Count > 0 Then
                flObject(22).bSourceLang = ComboBox1.Text.Trim
            End If
            MachineTranslation.truncateStr(flObject(22).bSourceLang, " ", 0, 0)
            If ComboBox2.Items.Count > 0 Then
                flObject(22).bTargetLang = ComboBox2.Text.Trim
            End If
            MachineTranslation.truncateStr(flObject(22).bTargetLang, " ", 0, 0)
        End If
        ' blockEvents is set around the radio reads and is cleared afterwards whatever it was
        ' before the call.
        blockEvents = True
        ' RadioButton1 gives 0 and RadioButton2 gives 1; with neither checked, fnPtr(22, 5) keeps
        ' its old value.
        If RadioButton1.Checked Then fnPtr(22, 5) = 0
        If RadioButton2.Checked Then fnPtr(22, 5) = 1
        ' fnPtr(22, 6) is 1 for a glossary and 0 for a TM.
        If subDialog = "createGLO" Then fnPtr(22, 6) = 1 Else fnPtr(22, 6) = 0
        blockEvents = False
    End Sub
    Sub buildAnonyms()
        If TextBox1.Text Is Nothing Then TextBox1.Text = ""
        anonymousFigures = CheckBox1.Checked
        anonymousEmails = CheckBox2.Checked
        anonymousInList = CheckBox3.Checked
        ' Doubled w1310 pairs are passed to wReplace to become single ones; the calls below are
        ' then given w1310, w13 and w10 with "," as the replacement, and finally ",," with ",".
        listOfAnonymous = wReplace(TextBox1.Text, w1310 & w1310, w1310, 0, 0, 0)
        MachineTranslation.ReplaceIfFound(listOfAnonymous, w1310, ",", 0)
        MachineTranslation.ReplaceIfFound(listOfAnonymous, w13, ",", 0)
        MachineTranslation.ReplaceIfFound(listOfAnonymous, w10, ",", 0)
        MachineTranslation.ReplaceIfFound(listOfAnonymous, ",,", ",", 0)
    End Sub
    Sub buildConcordanceSetup()
        If TextBox2.Visible Then theGeneralPrompt = TextBox2.Text
        If TextBox3.Visible Then thisPrompt = TextBox2.Text
        ' Keywords are split on single spaces, so "red car" gives {"red", "car"}.
        If TextBox1.Text.Length > 0 Then
            findConc(fileChannel) = TextBox1.Text.Trim
            conc = findConc(fileChannel).Split(New Char() {" "c})
            If conc(0).Length < 1 And findConc(fileChannel).IndexOf(" ") = -1 Then conc(0) = findConc(fileChannel)
            ' The exact option is read from CheckBox1 here, because it is copied into
            ' findConcExact only below.
            If findConc(fileChannel).IndexOf(w34) = 0 Or CheckBox1.Checked Then
                ' A phrase starting with w34, or exact mode, becomes one term: "red car" stays
                ' {"red car"}.
                ReDim conc(0)
                conc(0) = findConc(fileChannel)
            End If
        End If
        findConcExact(fileChannel) = CheckBox1.Checked
        ' CheckBox2 alone gives 0, CheckBox3 alone gives 1 and both give 2; with neither ticked,
        ' concordanceIndex keeps its old value.
        If CheckBox2.Checked Then concordanceIndex(fileChannel) = 0
        If CheckBox3.Checked Then concordanceIndex(fileChannel) = 1
        If CheckBox2.Checked And CheckBox3.Checked Then concordanceIndex(fileChannel) = 2
    End Sub

    ''' <summary>
    ''' Set True by branches that keep the dialog open, such as failed checks, regex or filter
    ''' tests, and the create-to-settings switch, and False on the normal paths.
    ''' </summary>
    Private doNotCloseForm As Boolean
    ''' <summary>
    ''' Nothing is tested unless the sample in TextBox3 has at least two characters.
    ''' </summary>
    Public Sub testFilter()
        If TextBox3.Text.Length < 2 Then Exit Sub
        Solnorix.explainFilter()
        ' filterOffset is saved, forced to 0 for the test and restored afterwards, so the test
        ' writes to the slot at fileChannel.
        Dim x = filterOffset
        filterOffset = 0
        filterOperator(fileChannel + filterOffset) = ComboBox2.SelectedIndex
        filterOperande(fileChannel + filterOffset) = TextBox1.Text
        ' Entries at +7 and +1 are cleared so passFilter sees only the single operator and operand
        ' entered in the dialog.
        filterOperator(fileChannel + filterOffset + 7) = 0
        filterOperande(fileChannel + filterOffset + 1) = ""
        ' Cleared before evaluation so the message below reflects only this test run.
        filterError = False
        Dim y As Boolean
        If filterOffset = 0 Then
            y = passFilter(TextBox3.Text, 0, 0, filterIsList1, 1)
        Else
            y = passFilter(TextBox3.Text, 10, 100, filterIsList2, 1)
        End If
        If filterError Then
            WfMessageBox("There is an error in the formula!", 0, "Testing a filter")
        Else
            If y Then WfMessageBox("Success!", 0, "Testing a filter") Else WfMessageBox("The filter is good, but does not pass.", 0, "Testing a filter")
        End If
        filterOffset = x
        ' After restoring the offset, an operand at +2 that differs from the tested text adds a
        ' paste hint to TextBox1.
        If filterOperande(fileChannel + filterOffset + 2) <> TextBox1.Text Then
            busTool.SetToolTip(TextBox1, "Right-click to paste the last expression you tested.")
            Refresh()
        End If
    End Sub

End Class
