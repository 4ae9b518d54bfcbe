' Handles the accept and cancel buttons of a multipurpose dialog whose contents are chosen by the
' shared subDialog string. Accept trims the first two text boxes, then branches on subDialog to
' copy control states into shared fields, either directly or through a build helper, and checks
' the input. Helpers such as buildView, buildCreate, buildAnonyms and buildConcordanceSetup read
' controls into that shared state, and verifyNames checks it afterwards. The shared flags
' blockEvents, busformReturn and doNotCloseForm guard against re-entry and carry the outcome to
' the caller. Setting busformReturn to 2 or leaving early with Exit Sub skips the final Close.
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions

Partial Public Class busForm
    Inherits System.Windows.Forms.Form

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        ' The Catch at the end is empty, so an exception in any branch ends the handler silently
        ' and skips both the blockEvents reset and the Close.
        Try

        Dim regexResult1 As String = ""
        ' Clicks are ignored while blockEvents is set, for example while buildCreate is writing
        ' its settings.
        If blockEvents Then Exit Sub
        TextBox1.Text = TextBox1.Text.Trim
        TextBox2.Text = TextBox2.Text.Trim
        ' Defaults to 1 (accepted). Branches set 2 to block the Close at the end, or other codes
        ' such as 5, 6 or 7.
        busformReturn = 1
        doNotCloseForm = False

        Select Case subDialog

            Case "dictate"

            Case "wfserver"
                doNotCloseForm = False

            Case "http"
                ' A pending key-down flag swallows this click: the flag is cleared and nothing is
                ' stored or closed.
                If isBusKeyDown Then isBusKeyDown = False : Exit Sub
                editFreehand = TextBox1.Text
                ' Occurrences of the ⭾ symbol in the typed text are replaced by w09 before the
                ' text is used.
                editFreehand = wReplace(editFreehand, "⭾", w09, 0, 0, 0)

            Case "getFuzzyThreshold"
                mtThreshold = wIntVal(TextBox1.Text)
                ' A value such as 40 or 120 shows a message, sets doNotCloseForm and redraws.
                ' There is no Exit Sub, so the two checkboxes below are still read.
                If mtThreshold < 50 Or mtThreshold > 100 Then
                    WfMessageBox("The threshold value must be 50 to 100.", vbOKOnly, "+Tools")
                    doNotCloseForm = True
                    reDrawBusForm()
                End If

                catCopySource = CheckBox1.Checked
                catPretranslateToolWithMT = CheckBox2.Checked

            Case "OS"
                ' RadioButton1 leaves 1, RadioButton2 gives 5 and RadioButton3 gives 6. Because
                ' RadioButton3 is tested last, 6 wins if both were checked.
                busformReturn = 1 : If RadioButton2.Checked Then busformReturn = 5
                If RadioButton3.Checked Then busformReturn = 6
            Case "view"
                buildView()
            Case "suspicious"
                buildSuspicious()
                ' On error, busformReturn 2 and DialogResult None keep the handler from closing
                ' the form. typeOfFilter is still set to 7 either way.
                If errorInSuspicious() Then
                    WfMessageBox("Select at least one condition!", vbOKOnly, "+Tools")
                    busformReturn = 2
                    Me.DialogResult = System.Windows.Forms.DialogResult.None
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
                ' The stored code is replaced only when the combo has items; otherwise the
                ' previous userSourceLang is kept.
                If ComboBox1.Items.Count > 0 Then userSourceLang = ComboBox1.Text.Trim
                truncateStr(userSourceLang, " ", 0, 0)
                If ComboBox2.Items.Count > 0 Then userTargetLang = ComboBox2.Text.Trim
                truncateStr(userTargetLang, " ", 0, 0)
                Dim lbIcon As Integer
                lbIcon = 0
                ' Lengths 2 to 6 pass: "en" (2) and "en-US" (5) are accepted, "e" (1) is rejected.
                ' The Substring(0, 2) calls below depend on a length of at least 2.
                If userSourceLang.Length < 2 Or userSourceLang.Length > 6 Then lbIcon = 1
                If userTargetLang.Length < 2 Or userTargetLang.Length > 6 Then lbIcon = 1
                If lbIcon = 1 Then
                    WfMessageBox("Please give a source and a target language code, examples: en, en-US, fr, fr-FR, de, de-DE, ja, it, pt, no, etc.", vbOKOnly, "+Tools")
                    doNotCloseForm = True : Exit Sub
                End If
                theContext = ComboBox3.Text
                flObject(fileChannel).bSourceLang = userSourceLang
                flObject(fileChannel).bTargetLang = userTargetLang
                ' Only the first two characters are kept here, so "fr-FR" becomes "fr".
                flObject(fileChannel).b2SrcLng = userSourceLang.Substring(0, 2)
                flObject(fileChannel).b2TrgLng = userTargetLang.Substring(0, 2)
                catPretranslateOnOpen = CheckBox2.Checked
                ' True only when both the minimal setup and pretranslate-on-open are on.
                catMinimalUsesMT = (catMinimalSetup And catPretranslateOnOpen)

            Case "settings"
                ' osType is taken from ComboBox1 only in debugger mode and only when that combo is
                ' shown.
                If isDebugger And ComboBox1.Visible Then osType = ComboBox1.SelectedIndex
                ' Mode 5 of fnPtr(fileChannel, 3) uses the CAT general builder. In that mode the
                ' language codes are checked only if both text boxes are visible.
                If fnPtr(fileChannel, 3) = 5 Then
                    buildCATgeneral()
                    If TextBox1.Visible And TextBox2.Visible Then ' S&T
                        If (userSourceLang.Length < 2 Or userSourceLang.Length > 6) _
                            Or (userTargetLang.Length < 2 Or userTargetLang.Length > 6) Then
                            WfMessageBox("Please provide source and target language codes." & "~" _
                                & "~" & "The codes must be made of 2 to 6 characters. Examples:" & "~" _
                                & "~" & "it, es, es-ES, ja-JP, ko-KO, de-DE, fr-FR, fr, en, en-US, etc.", _
                                vbOKOnly, "+Tools")
                            ' blockEvents is reset here because Exit Sub skips the reset at the
                            ' end of the handler.
                            doNotCloseForm = True : blockEvents = False
                            Exit Sub
                        End If
                    End If
                Else
                    buildSettings()
                End If
                ' Runs after both settings paths and may set busformReturn to 2, which stops the
                ' Close below.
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
                ' The password dialog stores 7 in fnPtr(fileChannel, 3) when RadioButton2 is
                ' checked, and 6 otherwise.
                If RadioButton2.Checked Then fnPtr(fileChannel, 3) = 7 _
                Else fnPtr(fileChannel, 3) = 6
                fnPtr(fileChannel, 3) = fnPtr(fileChannel, 3)
                adminPassword = TextBox1.Text

            Case "find"
                ' An empty Find field shows a message and leaves before anything is built.
                If TextBox1.Text.Length < 1 Then WfMessageBox("The ""Find"" field is empty.", vbOKOnly, "+Tools") : doNotCloseForm = True : Exit Sub
                searchWords = Nothing
                doNotCloseForm = False
                buildFindReplace()
                ' Test mode applies when CheckBox3 and CheckBox4 are both checked and the button
                ' caption contains "regex" (any case). The pattern is then tried on a sample
                ' instead of the dialog being accepted.
                If CheckBox3.Checked And CheckBox4.Checked And (Button1.Text.IndexOf("regex", 0, StringComparison.OrdinalIgnoreCase) > -1) Then
                    If regexSample.Length < 1 Or TextBox3.Text.Trim.Length < 1 Then
                        If WfMessageBox("The test sentence is empty. Do you wish to test that anyway?", vbYesNo, "+Tools") = MsgBoxResult.No Then
                            doNotCloseForm = True : Exit Sub
                        End If
                    End If
                    Try
                        myRegex = Nothing
                        ' Matching is case-sensitive when CheckBox1 is checked or the channel's
                        ' findCase is Ordinal; otherwise IgnoreCase is added.
                        If CheckBox1.Checked Or findCase(fileChannel) = StringComparison.Ordinal Then _
                            myRegex = New Regex(TextBox1.Text) Else myRegex = New Regex(TextBox1.Text, RegexOptions.IgnoreCase)
                        ' TextBox2 is used as the replacement pattern on the TextBox3 sample. A
                        ' bad pattern throws here or in the constructor and is reported by the
                        ' Catch.
                        regexResult1 = myRegex.Replace(TextBox3.Text, TextBox2.Text)
                        WfMessageBox(regexResult1, vbOKOnly, "Test result")
                    Catch ex As Exception
                        WfMessageBox("There is an error in the Regex find or replace expression: they cannot be executed.", vbOKOnly, "Testing Regex")
                    End Try
                    ' After a test the handler always leaves without closing, so the expressions
                    ' can be edited and tried again.
                    doNotCloseForm = True : Exit Sub
                End If

                ' verify languages:
                If (fnPtr(fileChannel, 3) = 3) Then
                    ' In mode 3, a replace text outside 2 to 6 characters combined with
                    ' doReplaceIdx 3, 5 or 99 raises a warning. Cancel sets DialogResult Cancel,
                    ' but busformReturn stays 1, so the Close at the end still runs.
                    If ((FR_ReplaceText(fileChannel).Length < 2 Or FR_ReplaceText(fileChannel).Length > 6) _
                        And (doReplaceIdx(fileChannel) = 3 Or doReplaceIdx(fileChannel) = 5 Or doReplaceIdx(fileChannel) = 99)) Then
                        If WfMessageBox("Valid language codes are compulsory in a TMX file." & w1310 & _
                            w1310 & "Press OK to execute this potentially destructive operation, or Cancel to cancel this operation.", _
                            vbOKCancel, "WARNING") <> vbOK Then
                            DialogResult = System.Windows.Forms.DialogResult.Cancel
                            doNotCloseForm = True
                        End If
                    End If
                End If
            Case "filter"
                buildFilterSetup()
                ' Test mode needs CheckBox1 checked and a caption containing "test". It runs
                ' testFilter and keeps the form open.
                If (CheckBox1.Checked Or CheckBox1.Checked) And (Button1.Text.IndexOf("test", 0, StringComparison.OrdinalIgnoreCase) > -1) Then
                    testFilter()
                    doNotCloseForm = True : Exit Sub
                End If
                doNotCloseForm = False
                ' An invalid filter blocks the close through busformReturn 2 and DialogResult
                ' None, and the handler leaves before blockEvents is reset.
                If errorInFilter() Then
                    busformReturn = 2
                    Me.DialogResult = System.Windows.Forms.DialogResult.None
                    Exit Sub
                End If
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                ' typeOfFilter records which dialog produced the current filter: 1 here, 2 for
                ' concordance, 7 for suspicious, and 0 on cancel.
                typeOfFilter(fileChannel) = 1
            Case "AIterminology"
                ' Both prompt fields are stored before the keyword check, so they persist even
                ' when the dialog is rejected.
                theGeneralPrompt = TextBox2.Text
                thisPrompt = TextBox2.Text
                skipAIform = CheckBox1.Checked
                If TextBox1.Text.Length < 1 Then
                    WfMessageBox("No search keywords!", vbOKOnly, "+Tools")
                    busformReturn = 2 : blockEvents = False
                    Me.DialogResult = System.Windows.Forms.DialogResult.None
                    Exit Sub
                End If
            Case "CATconcordance", "concordance"
                TextBox1.Text = TextBox1.Text.Trim
                buildConcordanceSetup()
                If TextBox1.Text.Length < 1 Then
                    WfMessageBox("No concordance keywords!", vbOKOnly, "+Tools")
                    busformReturn = 2 : blockEvents = False
                    Me.DialogResult = System.Windows.Forms.DialogResult.None
                    Exit Sub
                End If
                ' Reached only with non-empty keywords; marks the channel's filter as a
                ' concordance.
                typeOfFilter(fileChannel) = 2

            Case "reorganize"
                reorganizeRemoveTags = CheckBox2.Checked
                reorganizeReverseFile = CheckBox3.Checked
                anonymizeFile = CheckBox1.Checked
                ' askFixUnescaped is read only when fnPtr(fileChannel, 5) is 1. Otherwise it keeps
                ' its value, which Button2 resets to False.
                If fnPtr(fileChannel, 5) = 1 Then askFixUnescaped = CheckBox4.Checked

            Case "createTM", "createGLO" ' Common dialog.
                ' buildCreate writes into slot 22 of flObject and fnPtr. The language check below
                ' therefore reads slot 22, not fileChannel.
                buildCreate()
                If subDialog = "createTM" Then
                    If (flObject(22).bSourceLang.Length < 1) Or (flObject(22).bTargetLang.Length < 1) Then
                        WfMessageBox("Source and target language codes are needed." & _
                            "~Use a language ISO code, optionally followed by a dash, then a local variant." & _
                            "~~Examples:~~      en    en-US     fr   fr-CA    ja    ja-JP    zh-CN", _
                            vbOKOnly, "+Tools")
                        doNotCloseForm = True
                        blockEvents = False
                        Exit Sub
                    End If
                End If
                doNotCloseForm = False
                blockEvents = False
                ' A successful create leaves timerFunctionNumber at -27 and busformReturn at 1, so
                ' the form closes.
                timerFunctionNumber = -27
                busformReturn = 1

            Case "languages"
                flObject(fileChannel).bSourceLang = TextBox1.Text.Trim
                flObject(fileChannel).bTargetLang = TextBox2.Text.Trim

            Case "languagesTMX"
                ' The file name field is left untouched in mode 4.
                If fnPtr(fileChannel, 3) <> 4 Then fileName(fileChannel, 5) = TextBox1.Text.Trim
                If ComboBox1.Items.Count > 0 Then flObject(fileChannel).bSourceLang = ComboBox1.Text.Trim
                truncateStr(flObject(fileChannel).bSourceLang, " ", 0, 0)
                If ComboBox2.Items.Count > 0 Then flObject(fileChannel).bTargetLang = ComboBox2.Text.Trim
                truncateStr(flObject(fileChannel).bTargetLang, " ", 0, 0)
                ' In mode 2, RadioButton1 sets startEntryTag; otherwise the existing tag is kept.
                If fnPtr(fileChannel, 3) = 2 Then If RadioButton1.Checked Then startEntryTag = "<termEntry"
                If fnPtr(fileChannel, 3) = 3 Then
                    Dim k As Integer = 0
                    propSelected(fileChannel) = ""
                    ' Each checked item is appended with a trailing w09, and the first four also
                    ' fill propSel(0) to propSel(3). When k reaches 4 the loop stops, so at most
                    ' four are taken. Checked items A and B give "A" & w09 & "B" & w09.
                    For ik = 0 To ListView1.Items.Count - 1
                        If ListView1.Items(ik).Checked Then
                            propSelected(fileChannel) &= ListView1.Items(ik).Text & w09
                            propSel(k) = ListView1.Items(ik).Text
                            k += 1 : If k > 3 Then Exit For
                        End If
                    Next ik
                    ' A result shorter than two characters, as when nothing is checked, becomes
                    ' the "!EMPTY!" marker followed by w09.
                    If propSelected(fileChannel).Length < 2 Then propSelected(fileChannel) = "!EMPTY!" & w09
                End If
                If fnPtr(fileChannel, 3) = 4 Then
                    ' Descriptors use the same loop as properties, with the same four-item limit
                    ' and "!EMPTY!" marker.
                    Dim k As Integer = 0
                    descSelected(fileChannel) = ""
                    For ik = 0 To ListView1.Items.Count - 1
                        If ListView1.Items(ik).Checked Then
                            descSelected(fileChannel) &= ListView1.Items(ik).Text & w09
                            descSel(k) = ListView1.Items(ik).Text
                            k += 1 : If k > 3 Then Exit For
                        End If
                    Next ik
                    If descSelected(fileChannel).Length < 2 Then descSelected(fileChannel) = "!EMPTY!" & w09
                End If

        End Select
        ' Reached only when no branch left early. The form closes unless a branch set
        ' busformReturn to 2.
        blockEvents = False
        If Not (busformReturn = 2) Then Me.Close()
        Catch enterEx As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Checks the formula in TextBox1, with the operator from ComboBox2, against the sample in
    ''' TextBox3. A sample under two characters does nothing.
    ''' </summary>
    Public Sub testFilter()
        If TextBox3.Text.Length < 2 Then Exit Sub
        Solnorix.explainFilter()
        Dim oldFilterOfs As Integer = filterOffset
        ' The offset is forced to 0 for the test and restored afterwards, so the caller's
        ' filterOffset is preserved.
        filterOffset = 0
        filterOperator(fileChannel + filterOffset) = ComboBox2.SelectedIndex
        filterOperande(fileChannel + filterOffset) = TextBox1.Text
        Dim lb1 As Boolean
        ' The entries at +7 and +1 are cleared so that only the tested operator and operand take
        ' part in passFilter.
        filterOperator(fileChannel + filterOffset + 7) = 0
        filterOperande(fileChannel + filterOffset + 1) = ""
        ' passFilter is expected to set filterError on a malformed formula. Clearing it first
        ' keeps an earlier error from being reported.
        filterError = False
        If filterOffset = 0 Then
            lb1 = passFilter(TextBox3.Text, 0, 0, filterIsList1, 1)
        Else
            lb1 = passFilter(TextBox3.Text, 10, 100, filterIsList2, 1)
        End If

        If filterError Then
            WfMessageBox("There is an error in the formula!", vbOKOnly, "Testing a filter")
        Else
            If lb1 Then _
            WfMessageBox("Success!", vbOKOnly, "Testing a filter") Else _
            WfMessageBox("The filter is good, but does not pass.", vbOKOnly, "Testing a filter")
        End If
        filterOffset = oldFilterOfs
        ' When the operand at +2 differs from the tested text, the tooltip offers a right-click
        ' paste of that expression.
        If (filterOperande(fileChannel + filterOffset + 2)) <> TextBox1.Text Then
            busTool.SetToolTip(TextBox1, "Right-click to paste the last expression you tested.")
            Me.Refresh()
        End If
    End Sub

    Public Sub buildView()
        If ComboBox2.Visible Then
            ' A theme change clears the search-replace icon image.
            If (currentTheme <> ComboBox2.SelectedIndex) Then
                currentTheme = ComboBox2.SelectedIndex
                Solnorix.searchReplaceIcon.Image = Nothing
            End If
        End If
        ' In CAT mode 5 the view checkboxes are stored. RadioButton2 sets fnPtr(fileChannel, 10)
        ' to 1, otherwise 0, and fnPtr(fileChannel, 4) is set to 1.
        If fnPtr(fileChannel, 3) = 5 Then
            catShowNumbers = CheckBox1.Checked
            catShowTags = CheckBox2.Checked
            catProgress = CheckBox3.Checked
            If RadioButton2.Checked Then fnPtr(fileChannel, 10) = 1 Else fnPtr(fileChannel, 10) = 0
            catPrefill = CheckBox4.Checked
            fnPtr(fileChannel, 4) = 1
        Else
            noIconsOnTabs = CheckBox1.Checked
        End If
    End Sub

    Public Sub buildSettings()
        ' The email and initials are read only from visible boxes, so hidden boxes keep the
        ' earlier values that verifyNames later checks.
        If TextBox1.Visible Then fileUserEmail = TextBox1.Text ' no TextBox1 in CAT Setup form.
        If TextBox4.Visible Then fileUserInitials = TextBox4.Text.Trim ' no TextBox4 in CAT Setup form.
        If Not (fnPtr(fileChannel, 3) = 5) Then
            ' Tolerance is 6 with CheckBox2 checked and 2 without.
            If CheckBox2.Checked Then languageTolerance = 6 Else languageTolerance = 2
        Else : buildCATgeneral()
        End If
    End Sub

    Public Sub buildCreate()
        ' Only TM creation reads language codes, into slot 22, which serves as the new-file slot.
        If subDialog = "createTM" Then
            If ComboBox1.Items.Count > 0 Then flObject(22).bSourceLang = ComboBox1.Text.Trim
            truncateStr(flObject(22).bSourceLang, " ", 0, 0)
            If ComboBox2.Items.Count > 0 Then flObject(22).bTargetLang = ComboBox2.Text.Trim
            truncateStr(flObject(22).bTargetLang, " ", 0, 0)
        End If
        ' blockEvents is held while the settings are written so that control events do not fire
        ' Button1 logic.
        blockEvents = True
        ' creating a new family of SRX XML bilingual or unilingual file:

        If RadioButton1.Checked Then fnPtr(22, 5) = 0
        ' If neither radio button is checked, fnPtr(22, 5) keeps its previous value.
        If RadioButton2.Checked Then fnPtr(22, 5) = 1

        If subDialog = "createGLO" Then
            ' fnPtr(22, 6) is 1 for a glossary and 0 for a TM.
            fnPtr(22, 6) = 1
        Else : fnPtr(22, 6) = 0
        End If

        blockEvents = False
    End Sub

    Public Sub buildAnonyms()
        If TextBox1.Text Is Nothing Then TextBox1.Text = ""
        anonymousFigures = CheckBox1.Checked
        anonymousEmails = CheckBox2.Checked
        anonymousInList = CheckBox3.Checked
        ' Turns the typed list into a comma-separated string. "a" & w1310 & w1310 & "b" first
        ' becomes "a" & w1310 & "b" and then "a,b". The last replace collapses a doubled comma
        ' once.
        listOfAnonymous = wReplace(TextBox1.Text, w1310 & w1310, w1310, 0, 0, 0)
        ReplaceIfFound(listOfAnonymous, w1310, ",", 0)
        ReplaceIfFound(listOfAnonymous, w13, ",", 0)
        ReplaceIfFound(listOfAnonymous, w10, ",", 0)
        ReplaceIfFound(listOfAnonymous, ",,", ",", 0)
    End Sub

    Public Sub buildConcordanceSetup()
        If TextBox2.Visible Then theGeneralPrompt = TextBox2.Text
        If TextBox3.Visible Then thisPrompt = TextBox2.Text
        findConcExact(fileChannel) = CheckBox1.Checked
        If TextBox1.Text.Length > 0 Then
            findConc(fileChannel) = TextBox1.Text.Trim
            ' "red car" splits into two words.
            conc = findConc(fileChannel).Split(" "c)
            If (conc(0).Length < 1) And (findConc(fileChannel).IndexOf(" ") = -1) Then conc(0) = findConc(fileChannel)
            ' A leading w34 or the exact option keeps the whole text as one term, so "red car"
            ' stays as a single entry.
            If (findConc(fileChannel).IndexOf(w34) = 0) Or findConcExact(fileChannel) Then
                ReDim conc(0) : conc(0) = findConc(fileChannel)
            End If
        End If
        ' CheckBox2 alone gives 0, CheckBox3 alone gives 1 and both give 2. With neither checked,
        ' the index keeps its previous value.
        If CheckBox2.Checked Then concordanceIndex(fileChannel) = 0
        If CheckBox3.Checked Then concordanceIndex(fileChannel) = 1
        If (CheckBox2.Checked And CheckBox3.Checked) Then concordanceIndex(fileChannel) = 2
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        ' busformReturn is set to 2 before the blockEvents check, so even an ignored cancel
        ' reports a non-accept result.
        doNotCloseForm = False
        busformReturn = 2
        If blockEvents Then Exit Sub
        blockEvents = True
        ' Closing without any change.
        typeOfFilter(fileChannel) = 0
        askFixUnescaped = False
        Select Case subDialog
            Case "WfMessageBox"
                busformReturn = 7


            Case "createTM"
                ' Cancelling creation returns to the settings dialog on tab 3 (TM) or 4 (glossary)
                ' instead of closing. The channel is restored from fnPtr(22, 8).
                busformReturn = 5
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
        Try
            Me.Close()
        Catch ex As Exception
        End Try
        blockEvents = False
    End Sub

    Public Sub verifyNames()
        If Not catMinimalSetup Then
            If ((fileUserEmail.IndexOf("@") + 1 = 0) Or (fileUserEmail.IndexOf(".") + 1 = 0)) Then
                WfMessageBox("Enter your email address (any address is accepted)." & _
                             "~~We will not write to, disclose/distribute, or monetize, that address.", _
                   vbOKOnly, "+Tools")
                busformReturn = 2
                doNotCloseForm = True : Exit Sub
            End If

            ' Empty initials block the close with busformReturn 2. In minimal setup both checks
            ' are skipped.
            If fileUserInitials.Length < 1 Then
                WfMessageBox("Enter your initials (up to 3 letters max, no space). They will be" & _
                             " stamped as ""ID"" for new TUs.", vbOKOnly, "+Tools")
                busformReturn = 2 : doNotCloseForm = True
            Else

            End If
        Else

        End If
    End Sub

End Class
