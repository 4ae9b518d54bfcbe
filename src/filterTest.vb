' Builds one multi-purpose dialog whose controls are laid out and given meaning by the shared
' filterDialog value: fonts, glossary import, new glossary entry, aligner, AI terminology, MT
' engine setup, about, replace confirmation, or a borderless splash image for any other value.
' Load calls redrawFilter, which positions controls for the current mode, and Button1 to Button5
' then read those controls back into shared state such as tuFields, thisEntry, mtProperties and
' flObject before closing. Results go back to the caller through busformReturn, which is 1 after
' OK-type buttons, 2 after cancel or a failed check, and 7 after Skip or Reset. The blockEvents
' flag is raised while code changes controls so that the change handlers ignore those updates. The
' cancelClosing flag makes the Closing handler refuse one close request.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Windows.Forms

Public Class filterTest

    Dim theBoxText As String
    Dim oldBoxTop As Int32, oldLabelText As String = ""
    Dim cancelClosing As Boolean    ' used when the dialog box refuses to close, sets the value to false when canceling cancelClosing=true
    ''' <summary>
    ''' Compared by the Closing handler on nothing shown here; kept alongside wasComboChanged as
    ''' per-dialog state.
    ''' </summary>
    Dim wasComboBox2 As String = "x"
    ''' <summary>
    ''' Set after tagSetupChanged runs so that the second selection event for the same pick is
    ''' ignored; ComboBox2_MouseDown clears it before each new pick.
    ''' </summary>
    Dim wasComboChanged As Boolean
    ''' <summary>
    ''' Sum of both aligner text lengths at the last parallel check, so checkIfParallel runs its
    ''' comparison only after that sum changes.
    ''' </summary>
    Dim lastParallelCheck As Int32
    Dim resourceCulture As Globalization.CultureInfo

    ''' <summary>
    ''' Button4 is Reset in the MT setup, Replace all in the confirm dialog, and a conversion
    ''' trigger in the glossary dialog.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Select Case filterDialog
            Case "setupMT"
                Dim msgRes As Integer = WfMessageBox("Reset this MT setup to default?",
                    MessageBoxButtons.OKCancel, "+Tools")
                If msgRes = vbOK Then
                    ' The engine's id field is read from its stored definition and cut by
                    ' truncateStr at the colon before resetMT receives it; the redraw then shows
                    ' the reset values.
                    Dim msgidstr As String = findIniParam(mtProperties(mtChannel).mtDef, "[id=", "]")
                    truncateStr(msgidstr, ":", 0, -1)
                    resetMT(msgidstr)
                    redrawFilter()
                End If
            Case "confirm"
                ' busformReturn 1 plus findReplaceAll lets the caller tell Replace all apart from
                ' a single Replace, which also returns 1.
                findReplaceAll = True ' in fact "no to all"
                busformReturn = 1
                Close()
            Case "glossary"
                convertTextToGlossary()
        End Select
    End Sub


    ''' <summary>
    ''' Parses TextBox1 into rows of ListViewGlo: each row of zh is split on ctab, the first cell
    ''' becomes the item text and up to five more cells become subitems. Rows with an empty first or
    ''' second cell are skipped. A first cell holding one of , ; : | is cut at that character, and
    ''' insertNewItemAt pushes the rest of the row into zh as the next row, so the loop later adds
    ''' it as a separate entry with the same target. The list must be empty on entry, because
    ''' newItemAt counts only the rows added here and is used as the item index.
    ''' </summary>
    Sub convertTextToGlossary()
        Dim j, jj As Int32
        Dim newItemAt As Int32 = 0
        Dim zl1, zl2, zl3 As Integer
        Dim commaVariants As String = ",;:|"
        ' The search starts at index 3 (or at the end of a shorter text), so a w13 must sit at
        ' least that far in; j is its 1-based position, 0 when there is none.
        j = TextBox1.Text.IndexOf(w13, Math.Min(3, TextBox1.Text.Length)) + 1 ' is this a list of terms?
        ' Rejects text with no w13, with the first w13 in the last ten characters, or with no w09
        ' after the first character, meaning fewer than two usable rows or no column at all.
        If j = 0 OrElse j > TextBox1.Text.Length - 10 OrElse TextBox1.Text.IndexOf(w09, 1) + 1 = 0 Then
            WfMessageBox("Please paste at least two lines of columned text!~~" &
                    "(each line should have at least a source term, a tabulator, a target term.)", 0, "+Tools")
            Exit Sub
        End If

        ' The five nested wReplace passes normalize the line breaks so that Split(w13) yields one
        ' element per row; the last pass collapses doubled w13, so blank lines mostly vanish
        ' instead of producing empty rows.
        zh = wReplace(wReplace(wReplace(wReplace(wReplace(TextBox1.Text, w10, w13, 0, 0, 0),
                w1310 & w10, w13, 0, 0, 0),
                w10, "", 0, 0, 0),                         ' w10 = vblf
                w1310, w13, 0, 0, 0),
                w13 & w13, w13, 0, 0, 0).Split(w13)
        j = 0
        Do While j < zh.Length  ' for each line
            zg = zh(j).Split(ctab)
            If zg.Length > 1 AndAlso (zg(0).Length > 0 And zg(1).Length > 0) Then
                ' The Like pattern only tests whether any separator is present; which one is used
                ' is decided by the loop below.
                If zg(0) Like "*[\,\;\:\|]*" Then
                    ' split entries containing , ; :
                    zl2 = commaVariants.Length
                    jj = 1
                    ' Separators are tried in the order of commaVariants, not by position: for
                    ' "A;B,C" the comma is found first, so zg(0) becomes "A;B" and "C" plus the
                    ' rest of the row goes on as a new row, whose own test later splits "A;B" no
                    ' further since it is gone. Example from the help text: "AMAZING, INCREDIBLE"
                    ' finds the comma at position 8, keeps "AMAZING", and the next pass reads
                    ' "INCREDIBLE" with the same target.
                    Do While jj <= zl2
                        zl3 = zg(0).IndexOf(wMid(commaVariants, jj, 1)) + 1
                        If zl3 > 0 Then
                            zg(0) = wMid(zg(0), 1, zl3 - 1)
                            ' insertNewItemAt works on the zh row as it was before zg(0) was
                            ' shortened, since zg is a separate array produced by Split.
                            insertNewItemAt(j, zl3)
                            Exit Do
                        End If
                        jj += 1
                    Loop
                End If
                ListViewGlo.Items.Add(zg(0))
                ' populate the 6 possible cols, ignor cols > 6
                For jj = 1 To zg.Length - 1
                    ' jj runs from 1, so at most five subitems follow the item text, six columns
                    ' in all; extra cells in a row are dropped.
                    If jj > 5 Then Exit For
                    ListViewGlo.Items(newItemAt).SubItems.Add(zg(jj))
                Next jj
                newItemAt += 1
                ' The title is refreshed on every eleventh row only. Example: j = 55 of 200 rows
                ' gives CInt(27.5) = 28, shown as "Creating a preview 28%".
                If j Mod 11 = 0 Then
                    zl1 = CInt(j / zh.Length * 100)
                    Text = "Creating a preview " & CStr(zl1) & "%"
                End If
            End If
            j += 1
        Loop
        Text = "Copy-paste a glossary from columned text"
    End Sub


    ''' <summary>
    ''' Heuristic used by checkIfParallel to guess whether TextBox4 is a paragraph-for-paragraph
    ''' translation of TextBox3. It fails fast on size: total lengths must be within a 66% ratio,
    ''' paragraph counts within 80%, and both sides need at least 20 paragraphs. It then compares
    ''' the first 20 paragraph pairs and returns True when more than 15 of them have lengths within
    ''' a 66% ratio. zh, zg and zl1 are not locals, so this overwrites the zh array that
    ''' convertTextToGlossary and insertNewItemAt also use.
    ''' </summary>
    Function areDocsParallel() As Boolean
        Dim j, zl2 As Integer
        If TextBox3.Text.Length < 1 Or TextBox4.Text.Length < 1 Then Return False
        If TextBox3.Text.Length > TextBox4.Text.Length Then
            ' The shorter length is always divided by the longer one, so the ratio is 0 to 100
            ' whichever side is bigger. Example: 3000 and 4000 characters give 75, which passes
            ' the 66 check below.
            zl1 = CInt(TextBox4.Text.Length / TextBox3.Text.Length * 100)
        Else
            zl1 = CInt(TextBox3.Text.Length / TextBox4.Text.Length * 100)
        End If
        If zl1 < 66 Then Return False ' docs too different in size
        zh = TextBox3.Text.Split(w13)   ' source
        zg = TextBox4.Text.Split(w13)   ' target
        If zh.Length < 1 Or zg.Length < 1 Then Return False ' should not happen
        If zh.Length > zg.Length Then
            ' Same ratio on paragraph counts: 90 against 100 paragraphs gives 90, which passes; 70
            ' against 100 gives 70 and stops here.
            zl1 = CInt(zg.Length / zh.Length * 100)
        Else
            zl1 = CInt(zh.Length / zg.Length * 100)
        End If
        If zl1 < 80 Then Return False    ' docs too different in paras number
        ' The check comes after the ratio tests, but it must precede the loop below, which indexes
        ' elements 0 to 19 of both arrays.
        If zg.Length < 20 Or zh.Length < 20 Then Return False   ' there have to be enough paras (and anyway, fewer than 20 paras is enough to align)

        For j = 0 To 19
            ' Pairs where either paragraph is zero or one character long are not counted at all,
            ' so they work against the result rather than for it.
            If zh(j).Length > 1 And zg(j).Length > 1 Then
                If zh(j).Length > zg(j).Length Then
                    zl1 = CInt(zg(j).Length / zh(j).Length * 100)
                Else
                    zl1 = CInt(zh(j).Length / zg(j).Length * 100)
                End If
                ' The test is strictly above 66, unlike the "< 66" size check above, so a pair at
                ' exactly 66 does not count.
                If zl1 > 66 Then zl2 += 1
            End If
        Next
        If zl2 > 15 Then Return True ' at least 75% of first 20 paras are not too dissimilar
        Return False
    End Function

    ''' <summary>
    ''' Splits line k of zh at the 1-based position cutAt. Nothing changes unless a w09 follows the
    ''' separator. The array grows by one slot, the entries after k shift up by one, and the
    ''' trimmed text after the separator becomes line k + 1.
    ''' </summary>
    Sub insertNewItemAt(k As Int32, cutAt As Int32)
        Dim j As Int32
        ' The search starts at index cutAt - 1, which is the 0-based index of the separator
        ' itself, so only a w09 at or after the separator allows the split.
        If zh(k).IndexOf(w09, cutAt - 1) + 1 = 0 Then Exit Sub
        ' ReDim Preserve zh(zh.Length) adds one slot at the end; the loop then shifts rows k + 1
        ' onward up by one, from the top down so that none is overwritten before it is copied.
        ReDim Preserve zh(zh.Length)
        For j = zh.Length - 1 To k + 1 Step -1 ' move zh<>glo fwd by 1
            zh(j) = zh(j - 1)
        Next
        ' Row k itself is left whole here; the caller has already taken only the part before the
        ' separator into zg(0).
        zh(k + 1) = wMid(zh(k), cutAt + 1, -1).Trim        ' add new item to zh<>glo
    End Sub

    ''' <summary>
    ''' OK-type button for every mode. busformReturn starts at 1 and blockEvents stays raised while
    ''' fields are read. A failed check sets busformReturn to 2 and leaves through Exit Sub, which
    ''' skips both the final blockEvents reset and the Close at the end, so each failure path resets
    ''' blockEvents itself and the dialog stays open for correction.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim jj As Int32
        busformReturn = 1
        blockEvents = True
        Select Case filterDialog
            Case "fonts"
                tuFields(0) = TextBox1.Text
                ' With MultiSelect off in the fonts mode, the first selected item is the single
                ' chosen family; with nothing selected tuFields(1) keeps its earlier value.
                If ListViewGlo.SelectedItems.Count > 0 Then tuFields(1) = ListViewGlo.SelectedItems(0).Text
            Case "glossary"
                ' In the minimal setup the glossary file is written straight away; otherwise the
                ' serialized text is handed back in thisEntry for the caller to store.
                If catMinimalSetup Then
                    writeStringIntoFile(getGlossaryFileName(), getListViewGloAsString())
                Else
                    thisEntry = getListViewGloAsString()
                End If
            Case "newEntry"
                tuFields(0) = TextBox1.Text.Trim
                tuFields(1) = TextBox2.Text.Trim
                tuFields(2) = TextBox3.Text
                tuFields(3) = TextBox4.Text
                tuFields(4) = TextBox5.Text
                tuFields(5) = TextBox6.Text
                ' The minimal setup always targets the critical glossary, while the full setup
                ' takes each choice only from a check box that is both visible and enabled, so a
                ' disabled box leaves its flag as it was.
                If catMinimalSetup Then
                    catMinimalUsesGlo = True
                    gloAddToCritical = True
                Else
                    If CheckBox1.Visible And CheckBox1.Enabled Then
                        userUsesGlo1 = True
                        gloAddToCritical = CheckBox1.Checked
                    End If
                    If CheckBox2.Visible And CheckBox2.Enabled Then
                        userUsesGlo2 = True
                        gloAddToAuxiliary = CheckBox2.Checked
                    End If
                    If CheckBox3.Visible And CheckBox3.Enabled Then gloAddToRemote = CheckBox3.Checked
                End If

                ' jj is used as an error flag: 1 means no glossary is available and the term is
                ' not added.
                jj = 0
                If catMinimalSetup Then
                    If catMinimalUsesGlo = False Then
                        jj = 1
                        WfMessageBox("No glossary support was checked when you imported " &
                            "the DOCX file. Close your segment, then use Settings to " &
                            "enable terminology support. A glossary will be created, and " &
                            "you will be able to add terms to it.", 0, "+Tools")
                    End If
                Else
                    ' Both configured glossary file names shorter than two characters count as "no
                    ' glossary set up".
                    If catGlossaryFile(0).Length < 2 And catGlossaryFile(1).Length < 2 Then          ' there is no glossary set up
                        jj = 1
                        WfMessageBox("No glossary is set up! Use Settings > Terminology " &
                               "to add at least one glossary.", 0, "+Tools")
                    End If
                End If
                busformReturn = 1
                ' A term is added only with a source of at least two characters and a non-empty
                ' target.
                If jj = 0 And tuFields(0).Length > 1 And tuFields(1).Length > 0 Then Solnorix.addTermsToGlossary()
            Case "align"
                ' A code that starts with "xx" is cleared, so it then fails the length test below.
                If TextBox1.Text.IndexOf("xx") = 0 Then TextBox1.Text = ""
                If TextBox2.Text.IndexOf("xx") = 0 Then TextBox2.Text = ""
                ' Codes must be 2 to 6 characters, and the source code must not begin with the
                ' target code (case-insensitive). Example: "en-GB" against "en" is rejected
                ' because "en-GB".IndexOf("en") is 0, while "en" against "de" passes.
                If TextBox1.Text.IndexOf(TextBox2.Text, 0, StringComparison.OrdinalIgnoreCase) + 1 = 1 Or TextBox1.Text.Length < 2 Or TextBox1.Text.Length > 6 Or TextBox2.Text.Length < 2 Or TextBox2.Text.Length > 6 Then
                    cancelClosing = True
                    WfMessageBox("Please enter valid language codes!", 0, "+Tools")
                    blockEvents = False
                    busformReturn = 2
                    Exit Sub
                End If
                ' Channel 11 is used for the aligner's file object; both language codes and the
                ' file name below are stored under it.
                fileChannel = 11
                flObject(fileChannel).bSourceLang = TextBox1.Text.Trim
                flObject(fileChannel).bTargetLang = TextBox2.Text.Trim
                Dim zb1 As String
                If TextBox6.Text.Length < 1 Then
                    cancelClosing = True
                    WfMessageBox("Please enter an aligned TM file name", 0, "+Tools")
                    blockEvents = False
                    busformReturn = 2
                    Exit Sub
                End If
                ' On this path cancelClosing is not set, but Exit Sub already skips the Close at
                ' the end.
                If isValidFileName(TextBox6.Text, True) = False Then ' canCreate = true, otherwise no way to create the file...
                    blockEvents = False
                    busformReturn = 2
                    Exit Sub
                End If
                sourceAsSeenInBrowser = TextBox3.Text
                targetAsSeenInBrowser = TextBox4.Text
                ' Limits are checked on the raw text of the boxes: 1,000 to 1,000,000 characters
                ' each, as the prompt text shown in the boxes says.
                If sourceAsSeenInBrowser.Length > 1000000 Or targetAsSeenInBrowser.Length > 1000000 Then
                    WfMessageBox("One of the texts has more than 1 million characters.",
                               0, "+Tools")
                    blockEvents = False
                    cancelClosing = True
                    busformReturn = 2
                    Exit Sub
                End If
                If sourceAsSeenInBrowser.Length < 1000 Or targetAsSeenInBrowser.Length < 1000 Then
                    WfMessageBox("One of the texts has less than 1,000 characters.",
                               0, "+Tools")
                    blockEvents = False
                    cancelClosing = True
                    busformReturn = 2
                    Exit Sub
                End If
                ' The test is a case-sensitive prefix match on the trimmed target code, so "en-US"
                ' qualifies and "EN" does not. Codes and texts are swapped together so that each
                ' text keeps its language.
                If flObject(fileChannel).bTargetLang.IndexOf("en") = 0 Then                                          ' Target-language "EN" must go first
                    zb1 = flObject(fileChannel).bSourceLang                              ' (to simplify writing to strings & files)
                    flObject(fileChannel).bSourceLang = flObject(fileChannel).bTargetLang
                    flObject(fileChannel).bTargetLang = zb1
                    zb1 = sourceAsSeenInBrowser                                          ' Exchange source<>target
                    sourceAsSeenInBrowser = targetAsSeenInBrowser
                    targetAsSeenInBrowser = zb1
                End If
                makeShortLang()
                ' The name typed in TextBox6 is made valid first and then placed in
                ' applicationDir.
                fileName(fileChannel, 0) = makeValidFileName(TextBox6.Text)
                fileName(fileChannel, 0) = applicationDir & fileName(fileChannel, 0)
                fileExists(fileName(fileChannel, 0), True)
                fileUserInitials = TextBox5.Text.Trim
                ' alignTwoFiles works from the shared values set above: the two texts, the
                ' language codes on channel 11, the file name and fileUserInitials.
                alignTwoFiles()
            Case "confirm"
                busformReturn = 1
            Case "AIterminology"
                busformReturn = 1 ' it's tested upon return
                tuFields(0) = ""
                tuFields(1) = ""
                ' Unticked or hidden boxes both count as "do not add"; when neither glossary is
                ' chosen, tuFields(0) and tuFields(1) stay empty.
                gloAddToCritical = CheckBox1.Visible And CheckBox1.Checked
                gloAddToAuxiliary = CheckBox2.Visible And CheckBox2.Checked
                If gloAddToCritical Or gloAddToAuxiliary Then
                    Dim cutAt As Int32
                    Dim zs2 As String = TextBox1.Text
                    ' The note stored with the term is the TextBox1 text starting two characters
                    ' after the first w1310 found from index 3 onward; without one, the whole text
                    ' is kept.
                    cutAt = zs2.IndexOf(w1310, 3) + 1
                    If cutAt > 0 Then zs2 = wMid(zs2, cutAt + 2, -1)
                    trimWhiteSpaces(zs2, "", 0)
                    tuFields(0) = TextBox2.Text.Trim
                    tuFields(1) = TextBox3.Text.Trim
                    tuFields(2) = zs2
                    If tuFields(0).Length > 1 And tuFields(1).Length > 0 Then Solnorix.addTermsToGlossary()
                End If
                ' Set whether or not a glossary was written, since the caller uses thisEntry as
                ' the term to paste.
                thisEntry = TextBox3.Text.Trim
            Case "setupMT"
                buildMT()
                ' The engine's new line is read again, with a fresh connection, at its next call.
                mtProperties(mtChannel).mtUrl = ""
                httpClientDispose(mtChannel)
            Case "inputbox"
                ' The second replacement runs over the output of the first, so the order of the
                ' two passes matters.
                thisEntry = wReplace(TextBox1.Text, w13, w1310, 0, 0, 0)
                thisEntry = wReplace(thisEntry, w10, "", 0, 0, 0)
        End Select
        blockEvents = False
        ' Failed checks have already returned, so every mode that reaches this line closes the
        ' dialog, subject to the cancelClosing check in the Closing handler.
        If busformReturn <> 2 Then Close()
    End Sub

    ''' <summary>
    ''' Rebuilds mtProperties(mtChannel).mtDef from scratch out of the setup controls, as a chain of
    ''' [name=value] fields in a fixed order: active, id, json, url, session, header, post, key,
    ''' prompt, timeout and tags. Called by OK and also by Test, so both work from the values on
    ''' screen.
    ''' </summary>
    Sub buildMT()
        ' The "XX:Custom" test reads the definition as it was before this rebuild, so the custom
        ' template line can never be saved as active.
        If CheckBox1.Checked _
        And mtProperties(mtChannel).mtDef.IndexOf("XX:Custom", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
            mtProperties(mtChannel).mtDef = "[active=yes]"
        Else
            mtProperties(mtChannel).mtDef = "[active=no]"
        End If
        Dim j As Integer
        Dim ts As String = ""
        For j = 1 To 8
            ' The boxes are read through their fields: Load runs InitializeComponent each time the
            ' dialog opens, so Controls also holds the boxes of earlier openings under these names.
            ts = {TextBox1, TextBox2, TextBox3, TextBox4, TextBox5, TextBox6, TextBox7, TextBox8}(j - 1).Text
            ' Fields 4, 5, 6 and 8 (session, header, post, prompt) may hold several lines. LF is
            ' dropped, CR becomes the two characters \n, and square brackets become &#91; / &#93;.
            ' This keeps each value inside one [name=...] field of mtDef, which is read back by
            ' findIniParam up to a "]" terminator. convertLinesInTextBox turns this back into
            ' lines on redraw.
            If "4568".IndexOf(CStr(j)) > -1 Then
                ts = wReplace(ts, w10, "", 0, 0, 0)
                ts = wReplace(ts, w13, "\n", 0, 0, 0)
                ListReplace(ts, "[:&#91;,]:&#93;", 0)
            End If
            ' The id and key fields (1 and 7) are stored without bracket escaping; the JSON key
            ' and URL fields get it, since they may hold brackets.
            If "23".IndexOf(CStr(j)) > -1 Then ListReplace(ts, "[:&#91;,]:&#93;", 0)
            If ts Is Nothing Then ts = ""
            Select Case j
                Case 1
                    mtProperties(mtChannel).mtDef += "[id=" & ts & "]"
                Case 2
                    mtProperties(mtChannel).mtDef += "[json=" & ts & "]"
                Case 3
                    ' At this point mtDef already holds the new [id=...] and [json=...] fields, so
                    ' the "XX:Custom" test here sees the id just typed in TextBox1.
                    If ts.IndexOf("http://", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 _
                        And ts.IndexOf("https://", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 _
                        And mtProperties(mtChannel).mtDef.IndexOf("XX:Custom", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                        ' when value is invalid, reset it to default, don't needlessly save (the placeholder will still hinder the MT service)
                        ts = "Use this line to set up a new custom MT engine"
                    End If
                    mtProperties(mtChannel).mtDef += "[url=" & ts & "]"
                Case 4
                    mtProperties(mtChannel).mtDef += "[session=" & ts & "]"
                Case 5
                    mtProperties(mtChannel).mtDef += "[header=" & ts & "]"
                Case 6
                    mtProperties(mtChannel).mtDef += "[post=" & ts & "]"
                Case 7
                    mtProperties(mtChannel).mtDef += "[key=" & ts & "]"
                Case 8
                    mtProperties(mtChannel).mtDef += "[prompt=" & ts & "]"
            End Select
        Next j
        ts = ComboBox1.Text
        ' ComboBox1.Text is kept as text, as in "10s"; the redraw finds it again by searching its
        ' option list.
        If ts.Length < 2 Then ts = "10s"                                    ' safety value (in case user saves after Browse file without hitting "Reset")
        mtProperties(mtChannel).mtDef += "[timeout=" & ts & "]"    ' do not convert "10s" to int32!
        ' catTagSetup keeps the index because HTML and XML share the same placeholder, and the
        ' redraw uses it to tell them apart.
        catTagSetup = ComboBox2.SelectedIndex
        ' Index 3 (custom) has no case: the placeholder set earlier by tagSetupChanged is kept as
        ' it is.
        Select Case catTagSetup
            Case 0, 1 ' html, xml
                mtProperties(mtChannel).mtTagPlaceHolder = "<img src='#'>"
            Case 2 ' text
                mtProperties(mtChannel).mtTagPlaceHolder = "(Q#Q)"
            Case 4 'ignore <- value used to disable the feature
                mtProperties(mtChannel).mtTagPlaceHolder = "ignore"
        End Select
        ' The placeholder is escaped before it goes into the [tags=...] field, so brackets in a
        ' custom placeholder cannot end that field early.
        ListReplace(mtProperties(mtChannel).mtTagPlaceHolder, "[:&#91;,]:&#93;", 0)
        mtProperties(mtChannel).mtDef += "[tags=" & mtProperties(mtChannel).mtTagPlaceHolder & "]"
    End Sub

    ''' <summary>
    ''' Shown from the License button of the about dialog.
    ''' </summary>
    Sub ShowLicense()
        WfMessageBox("All Rights Reserved~~" & ptCopyright &
                "~~Free for personal use by self-employed/freelance translators and linguists. " &
                "Contact licensing@vendor.example for corporate or institutional uses.~~" &
                "The software is provided ""as is"", without warranty of any kind, express or " &
                "implied, including but not limited to the warranties of merchantability, " &
                "fitness for a particular purpose and noninfringement. In no event shall the " &
                "authors or copyright holders be liable for any claim, damages or other " &
                "liability, whether in an action of contract, tort or otherwise, arising from, " &
                "out of or in connection with the software or the use or other dealings " &
                "in the software.", 0, "License")
    End Sub

    ''' <summary>
    ''' Serializes ListViewGlo back into the text glossary format: a header from makeTXTheader, then
    ''' one line per item with every column followed by a w09, and each line ending in w1310. An
    ''' empty list gives an empty string rather than a header alone.
    ''' </summary>
    Function getListViewGloAsString() As String
        Dim j, jj, zl1 As Int32

        ' makeTXTheader is run with fnPtr(fileChannel, 6) forced to 1, and the earlier value is
        ' restored at once, so the setting for the open file is not changed by saving a glossary.
        Dim oldUsetag As Integer = fnPtr(fileChannel, 6)
        fnPtr(fileChannel, 6) = 1
        Dim zs As String = makeTXTheader() & w1310
        fnPtr(fileChannel, 6) = oldUsetag
        Dim zli As Integer
        Dim zls As String
        If ListViewGlo.Items.Count < 1 Then Return ""
        With ListViewGlo
            zli = .Items.Count - 1
            For j = 0 To zli
                zls = .Items(j).Text
                ' Any item whose text contains "!Solnorix" is treated as a header row that was
                ' pasted in and is skipped, since a fresh header is already at the top.
                If zls.IndexOf("!Solnorix") = -1 Then       ' skip the file header if there ;-)
                    zs += zls & w09              ' first col, separate with tabulator
                    For jj = 1 To .Items(j).SubItems.Count - 1           ' for glo cols 2->nn, if any
                        zs += .Items(j).SubItems(jj).Text & w09
                    Next jj
                    zs += w1310
                    ' Progress uses the last index as the divisor, with Math.Max avoiding a
                    ' division by zero when there is one item. Example: 23 items give zli = 22,
                    ' and at j = 11 the title shows "Saving glossary 50%".
                    If j Mod 11 = 0 Then
                        zl1 = CInt(j / Math.Max(zli, 1) * 100)
                        Text = "Saving glossary " & CStr(zl1) & "%"
                    End If
                End If
            Next j
        End With
        Return zs
    End Function

    ''' <summary>
    ''' Button3 is Help, Cancel, Skip, Test, License or Reset depending on the mode.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Select Case filterDialog
            Case "glossary"
                showHelp(-1, "Adding raw client terminology",
                     "Paste content copied from an external columned source: spreadsheet, wordprocessor table, tab-delimited TXT file, etc." &
                     "<br>1st column = source terms, 2nd column = target terms, other columns are descriptions." &
                     "<br>Edit data in the textbox if needed, then click """ & "<i>Preview</i>" & """. Save. Done!" &
                     "<ul><li>Punctuation Like <big><b>, ; : |</b></big> in the source entry is a separator, " &
                     "creating another entry, with the same target term. For example:" &
                     "<br>§ùùAMAZING, INCREDIBLE£ùù&gt;ùù§INCROYABLE£~produces:<br>§ùùAMAZING£ùù>ùù§INCROYABLE£" &
                     "<br>§ùùINCREDIBLE£ùù&gt;ùù§INCROYABLE£<br>ù</li>" &
                     "<li>Source words can have an ending asterisk:" &
                     "<br>ùù§INCREDIBL*£ùùmatchesùù§INCREDIBLE, INCREDIBLY£, etc.<br> ù</li>" &
                     "<li>The first line may be a header - ignore it (but deletion is not a problem).</li></ul>", 0, "")
            ' Cancel in these modes returns 2 and clears modelessFormRunning before closing.
            Case "fonts", "newEntry", "align"
                busformReturn = 2
                modelessFormRunning = 0
                Close()
            Case "confirm"
                ' busformReturn 7 lets the replace loop skip this match and go on.
                busformReturn = 7
                Close()
            Case "setupMT"
                ' Test builds a definition from the screen and runs it on the current segment
                ' without closing the setup.
                Dim thisChannel As Integer = mtChannel ' don't shift channel when we show the filter dialog
                buildMT()
                mtChannel = thisChannel
                mtThisSegment("")                            ' shows the MT setup filter
            Case "about"
                ShowLicense()
            Case "AIterminology"
                ' In the minimal setup both are cleared without asking.
                If catMinimalSetup = False Then
                    If WfMessageBox("Reset the generic prompt?",
                           MessageBoxButtons.YesNo, "+Tools") = vbYes Then theGeneralPrompt = ""
                    If WfMessageBox("Reset the context?",
                           MessageBoxButtons.YesNo, "+Tools") = vbYes Then theContext = ""
                Else
                    theGeneralPrompt = ""
                    theContext = ""
                End If
                setThisPrompt(True)     ' reset thisPrompt only if prompt & context are empty
                ' 7 tells the caller that the prompt or context was reset, and skipAIform is
                ' cleared so that the AI form can be shown again.
                busformReturn = 7
                skipAIform = False
                Close()
        End Select
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Select Case filterDialog
            ' After Button1_Click has run, busformReturn is set to 2 so that the caller pastes
            ' nothing, rather than seeing the 1 it set.
            Case "AIterminology"
                ' OK writes the terms to the ticked glossaries as Paste does, and pastes nothing.
                Button1_Click(sender, e)
                busformReturn = 2
            Case "align", "glossary", "connectWFR", "inputbox", "confirm"
                busformReturn = 2
                modelessFormRunning = 0
        End Select
        ' Reached in every mode, including those with no case above, which close without changing
        ' busformReturn.
        Close()
    End Sub

    Private Sub Label3_Click(sender As Object, e As EventArgs) Handles Label3.Click
        ' Label3 shows the documentation link only in the about mode, so clicks in other modes are
        ' ignored.
        If filterDialog = "about" Then openProcess(homeDocUrl)
    End Sub
    ''' <summary>
    ''' Lays out the dialog for the current filterDialog and fills its controls from shared state.
    ''' It raises cancelClosing and expects blockEvents to be raised by the caller; at the end it
    ''' sets focus and lowers blockEvents. The fonts mode and the splash (Case Else) leave early:
    ''' fonts handles its own focus and lowers blockEvents itself, while the splash leaves
    ''' blockEvents as it was. Called from Load, and again after MT Reset or a custom tag
    ''' placeholder, to rebuild the screen.
    ''' </summary>
    Sub redrawFilter()
        Dim vfls As Int32 = 0
        Dim vpos As Int32 = 0
        Dim zs1 As String = ""
        ' resetControls runs only once uiFont exists.
        If uiFont IsNot Nothing Then resetControls(Me, True)
        cancelClosing = True
        If filterDialog Is Nothing Then filterDialog = ""
        currentFormFocus = "filterTest"
        Label3.Cursor = Cursors.Default
        Select Case filterDialog
            Case "fonts"
                Me.Height = reZoom(410)
                Me.Width = reZoom(400)
                Text = "Set font for " & tuFields(2)
                Dim fonts As New Drawing.Text.InstalledFontCollection
                ' zs1 collects every installed family name as a "|"-separated list for
                ' populateListView. vpos records the index of the family for which areStringsEqual
                ' returns 0 against tuFields(1), and stays 0, the first family, when none does.
                For Each family As FontFamily In fonts.Families
                    zs1 &= family.Name & "|"
                    If areStringsEqual(family.Name, tuFields(1), 1) = 0 Then
                        vpos = vfls
                    End If
                    vfls += 1
                Next
                ListViewGlo.HeaderStyle = ColumnHeaderStyle.None                                 ' not sortable
                vfls = Me.ClientSize.Height - reZoom(26)
                setCtrl(ListViewGlo, -12, -12, -180, vfls, "", "", -1)
                ListViewGlo.Items.Clear()
                populateListView(ListViewGlo, zs1)
                vfls = Me.ClientSize.Width - reZoom(210)
                zs1 = ""
                setCtrl(Label1, -12, -200, 180, 300, zs1, "", -1)       ' init Label1 as the object on which font size will be computed
                myMessageBox(Me, Label1, Button1, Button2, Button3, "&OK", "", "&Cancel", True, False)
                vfls = Button1.Top - reZoom(46)             ' textbox1 is the test & size entry box on bottom section.
                setCtrl(TextBox1, vfls, Me.ClientSize.Width - reZoom(62), -50, 32, tuFields(0), "", -1)
                setCtrl(Label2, vfls + 1, TextBox1.Left - 100, 90, 23, "Size:", "", -1)
                Label2.TextAlign = ContentAlignment.MiddleRight
                ListViewGlo.MultiSelect = False  ' single font selectable
                ' currentFont is saved for the Shown handler, which selects and scrolls to it once
                ' the list is on screen.
                If vpos < ListViewGlo.Items.Count Then
                    refreshFont()
                    ListViewGlo.Select()
                    ListViewGlo.SelectedItems.Clear()
                    currentFont = vpos
                End If
                blockEvents = False
                ' Leaves before filterSetFocusToControl; ListViewGlo has already been given focus.
                Exit Sub
            Case "glossary"
                ListViewGlo.Items.Clear()
                Text = "(Copy, then) Paste terminology from the clipboard"
                Me.Height = Solnorix.Height - reZoom(20)
                Me.Width = Solnorix.Width - reZoom(20)
                Me.Top = Solnorix.Top + reZoom(10)
                Me.Left = Solnorix.Left + reZoom(10)
                TextBox1.Multiline = True
                TextBox1.ScrollBars = ScrollBars.Both
                ' The client width less margins is split in two: the left half takes the pasted
                ' text and the right half the preview list.
                vfls = CInt((ClientSize.Width - reZoom(60)) / 2)              ' textbox will be as wide as listviewglo
                vpos = ClientSize.Height - reZoom(124)
                setCtrl(TextBox1, -40, -20, vfls, vpos, zs1, "", -1)
                TextBox1.MaxLength = 500000
                setCtrl(Label1, -12, -20, TextBox1.Width, -31, "Paste terminology content here. Edit as needed.", "", -1)
                Label1.AutoSize = True
                setCtrl(ListViewGlo, -40, vfls + reZoom(40), vfls, vpos, "", "", -1)
                setCtrl(Button3, -6, TextBox1.Left + TextBox1.Width - 40, 40, 29, "?", "", -1)       ' help button
                setCtrl(Button5, -6, vfls + reZoom(40), 90, 29, "Preview", "", -1) ' do the preview button
                vfls = ClientSize.Height - reZoom(40)
                setCtrl(Button1, vfls, ClientSize.Width - reZoom(210), -190, -30, "Save as previewed", "", -1)
                setCtrl(Button2, vfls, ClientSize.Width - reZoom(320), -90, -30, "Cancel", "", -1)

                ' The first three columns get 28% each and the last three 5% each. Example: a
                ' 1000-pixel list gives 280, 280, 280, 50, 50 and 50.
                For vfls = 0 To 5
                    Select Case vfls
                        Case 0 To 2
                            ListViewGlo.Columns(vfls).Width = CInt(ListViewGlo.Width * 0.28)
                        Case 3 To 5
                            ListViewGlo.Columns(vfls).Width = CInt(ListViewGlo.Width * 0.05)
                    End Select
                Next
                ListViewGlo.HeaderStyle = ColumnHeaderStyle.Clickable                   ' sortable now
                ' With no text yet, Save, Preview and the list stay hidden; the TextBox1 KeyUp and
                ' MouseUp handlers show them once more than two characters are present.
                If TextBox1.Text.Length < 2 Then
                    Button1.Visible = False
                    Button5.Visible = False
                    ListViewGlo.Visible = False
                End If
                setCtrl(Label3, ListViewGlo.Top + ListViewGlo.Height + 10, -20,
                        Button2.Left - 24, -31, "Use " & ctrlKey & "+Tab to insert a tabulator.", "", -1)
                setCtrl(Label2, Button1.Top + 2, -20,
                        Button2.Left - 24, -31, "File: " & getGlossaryFileName(), "", -1)

            Case "align"
                ' Empty codes on the aligner channel are filled from the user's own language pair.
                If flObject(fileChannel).bSourceLang.Length < 1 Then flObject(fileChannel).bSourceLang = userSourceLang
                If flObject(fileChannel).bTargetLang.Length < 1 Then flObject(fileChannel).bTargetLang = userTargetLang

                makeShortLang()

                Text = "+Tools Aligner"
                Me.Height = Solnorix.Height - reZoom(20)
                Me.Width = Solnorix.Width - reZoom(20)
                Me.Top = Solnorix.Top + reZoom(10)
                Me.Left = Solnorix.Left + reZoom(10)

                ' This prompt text also works as a marker: the MouseUp and TextChanged handlers
                ' look for "um of 1 million characters" in a box to tell the prompt from pasted
                ' text.
                zs1 = "Paste source text here.~~" &
                           "Please paste a minimum of 1,000 characters, a maximum of 1 million characters " &
                           "(approx. 1 to 500 pages)."
                zs1 = wReplace(zs1, "~", w1310, 0, 0, 0)
                vpos = reZoom(40)
                vfls = CInt((ClientSize.Width - reZoom(60)) / 2)              ' textbox will be as wide as listviewglo

                TextBox3.Multiline = True
                TextBox4.Multiline = True
                TextBox3.WordWrap = alignWrap
                TextBox4.WordWrap = alignWrap
                TextBox3.ScrollBars = ScrollBars.Both
                setCtrl(TextBox3, vpos, -20, vfls, ClientSize.Height - vpos - reZoom(50), zs1, "", -1)
                setCtrl(TextBox3, vpos, -20, vfls, ClientSize.Height - vpos - reZoom(50), zs1, "", -1)
                TextBox3.MaxLength = 500000

                zs1 = wReplace(zs1, "source", "target", 0, 0, 0)
                setCtrl(TextBox4, vpos, vfls + reZoom(40), vfls, ClientSize.Height - vpos - reZoom(50), zs1, "", -1)
                TextBox4.ScrollBars = ScrollBars.Both
                TextBox4.MaxLength = 500000

                setCtrl(Label1, -12, -20, -180, -31, "Source language ", "", -1)
                Label1.AutoSize = True
                setCtrl(TextBox1, -10, Label1.Width + reZoom(20), -70, -31, flObject(fileChannel).bSourceLang, "", -1)
                setCtrl(Label2, -12, vfls + reZoom(40), 180, 31, "Target language ", "", -1)
                Label2.AutoSize = True
                setCtrl(TextBox2, -10, vfls + Label2.Width + reZoom(40), -70, -31, flObject(fileChannel).bTargetLang, "", -1)

                vfls = TextBox3.Top + TextBox3.Height + reZoom(10)
                setCtrl(Button1, vfls, ClientSize.Width - reZoom(120), -90, -30, "Align", "", -1)
                setCtrl(Button2, vfls, ClientSize.Width - reZoom(220), -90, -30, "Cancel", "", -1)

                setCtrl(Label5, vfls + reZoom(3), -12, -100, -31, "Aligned TM name:", "", -1)
                Label5.AutoSize = True
                ' Default output name; while it still begins with "ALIGN", TextBox_KeyUp rebuilds
                ' it from the codes typed, and the "ALIGNED_" names it creates still match that
                ' prefix.
                zs1 = "ALIGN_" & flObject(fileChannel).b2SrcLng & "2" & flObject(fileChannel).b2TrgLng & Date.Now.ToString("_MMddhhmm") & ".txt"
                setCtrl(TextBox6, vfls, Label5.Left + Label5.Width + reZoom(10), -210, -31, zs1, "", -1)

                vpos = TextBox6.Left + TextBox6.Width + reZoom(60)
                setCtrl(CheckBox1, vfls + reZoom(3), vpos, -100, -31, "Wrap", "", -1)
                CheckBox1.Checked = alignWrap
                CheckBox1.AutoSize = True
                ' The check box values come from alignWrap and alignIsParallel, and
                ' CheckBox_CheckedChanged writes them back, so they carry over to the next
                ' opening.
                setCtrl(CheckBox2, vfls + reZoom(3), vpos + CheckBox1.Width + reZoom(40), 120, -31,
                        "Content is parallel", "Is the target text a translation of the source, " &
                        "without much added or subtracted content?", -1)
                CheckBox2.AutoSize = True
                CheckBox2.Checked = alignIsParallel
                TextBox5.Text = fileUserInitials ' not shown: Align keeps the user's initials from it

                ' Only under the debugger and in one install directory are two fixed test files
                ' and fixed codes loaded; otherwise the prompt text is shown in gray bold until a
                ' click clears it.
                If isDebugger And applicationDir.IndexOf("\jdoe\", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    readFileIntoString("c:\work\DIRECTIVE 2010_EN.txt", zs1, "")
                    TextBox3.Text = zs1
                    readFileIntoString("c:\work\DIRECTIVE 2010_DE.txt", zs1, "")
                    TextBox4.Text = zs1
                    TextBox1.Text = "en"
                    TextBox2.Text = "de"
                    TextBox5.Text = "debuggeR"
                    TextBox6.Text = "TEST-ALIGN.txt"
                Else
                    TextBox3.ForeColor = concordanceGrayColor
                    TextBox3.Font = New Font(gridFontName, gridFontSize, System.Drawing.FontStyle.Bold)
                    TextBox4.ForeColor = concordanceGrayColor
                    TextBox4.Font = New Font(gridFontName, gridFontSize, System.Drawing.FontStyle.Bold)
                End If
                TextBox1.Focus()
            Case "newEntry"
                ' The source and target boxes share the client width less 30 pixels, zoomed; the
                ' note spans the full width and the three meta fields share it in thirds.
                Me.Height = reZoom(350)
                Me.Width = reZoom(550)
                Me.Top = Solnorix.Top + reZoom(120)
                Me.Left = Solnorix.Left + reZoom(120)
                Text = "Adding an entry to the glossary"
                vpos = CInt((ClientSize.Width - reZoom(30)) / 2)
                setCtrl(TextBox1, -30, -10, vpos, reZoom(23), tuFields(0).Trim, "", -1)
                setCtrl(TextBox2, -30, vpos + reZoom(20), vpos, reZoom(23), tuFields(1).Trim, "", -1)
                setCtrl(Label1, -10, -10, vpos, reZoom(23), "Source", "", -1)
                setCtrl(Label2, -10, TextBox2.Left, vpos, reZoom(23), "Target", "", -1)
                vpos = TextBox1.Top + TextBox1.Height + reZoom(10)
                setCtrl(Label3, vpos, -10, -90, -23, "Note", "A note describing the glossary entry, if applicable.", -1)
                vfls = ClientSize.Width - reZoom(20)
                TextBox3.Multiline = True
                setCtrl(TextBox3, vpos + Label3.Height, -10, vfls, reZoom(90), tuFields(2), "", -1)
                vpos = TextBox3.Top + TextBox3.Height + reZoom(40)
                vfls = CInt((ClientSize.Width - reZoom(40)) / 3)
                setCtrl(TextBox4, vpos, -10, vfls, reZoom(23), tuFields(3), "", -1)
                ' tuFields is grown to seven elements before elements 4 and 5 are read; elements 0
                ' to 3 must already exist when this mode is opened.
                If tuFields.Length <= 5 Then ReDim Preserve tuFields(6)
                setCtrl(TextBox5, vpos, TextBox4.Left + TextBox4.Width + reZoom(10), vfls, reZoom(23), tuFields(4), "", -1)
                setCtrl(TextBox6, vpos, TextBox5.Left + TextBox5.Width + reZoom(10) - 1, vfls, reZoom(23), tuFields(5), "", -1)

                zs1 = "Optional field for custom meta-tag or code"
                setCtrl(Label4, vpos - reZoom(23), -10, vfls, reZoom(23), "F1", zs1, -1)
                setCtrl(Label5, vpos - reZoom(23), TextBox5.Left, vfls, reZoom(23), "F2", zs1, -1)
                setCtrl(Label6, vpos - reZoom(23), TextBox6.Left, vfls, reZoom(23), "F3", zs1, -1)

                myMessageBox(Me, Label1, Button1, Button2, Button3, "&OK", "", "&Cancel", True, False)
                vpos = Button1.Top + 3

                If catMinimalSetup = False Then
                    setCtrl(Label7, vpos - 25, -10, vfls, reZoom(23), "Add to the following glossaries:", "", -1)
                    Label7.AutoSize = True
                    setCtrl(CheckBox1, vpos, -10, vfls, reZoom(23), "critical", "", -1)
                    CheckBox1.AutoSize = True
                    CheckBox1.Checked = gloAddToCritical
                    ' A glossary check box is enabled only when its file name is longer than four
                    ' characters and the user has that glossary turned on.
                    CheckBox1.Enabled = catGlossaryFile(0).Length > 4 And userUsesGlo1
                    setCtrl(CheckBox2, vpos, CheckBox1.Left + CheckBox1.Width + reZoom(16), vfls, reZoom(23), "auxiliary", "", -1)
                    CheckBox2.AutoSize = True
                    CheckBox2.Checked = gloAddToAuxiliary
                    CheckBox2.Enabled = catGlossaryFile(1).Length > 4 And userUsesGlo2
                    setCtrl(CheckBox3, vpos, CheckBox2.Left + CheckBox2.Width + reZoom(16), vfls, reZoom(23), "remote", "", -1)
                    CheckBox3.AutoSize = True
                    CheckBox3.Checked = gloAddToRemote
                    CheckBox3.Enabled = userUsesRemoteGlossary
                Else
                    ' In the minimal setup no check boxes are laid out, so Button1_Click takes the
                    ' minimal branch and writes to the critical glossary only.
                    whichGlo = 0                                                      ' reset this flag, to allow writing in Glossary 0 (only there)
                    If catGlossaryFile(0).Length > 4 Then gloAddToCritical = True
                End If
            Case "AIterminology"
                Text = "AI-driven terminology"
                Me.Width = reZoom(500)
                Me.Height = reZoom(394)
                vfls = ClientSize.Width - reZoom(20)
                vpos = ClientSize.Height - reZoom(140)
                setCtrl(TextBox1, -10, -10, vfls, vpos, thisEntry, "", -1)
                TextBox1.Multiline = True
                TextBox1.ScrollBars = ScrollBars.Both
                vfls = TextBox1.Top + TextBox1.Height + reZoom(20)                          ' top of question below
                setCtrl(Label2, vfls, -10, 90, -20, "Source", "", -1)
                vpos = CInt(TextBox1.Width / 2) - reZoom(10)
                setCtrl(TextBox2, vfls + reZoom(23), -10, vpos, -32, catClipText, "", -1)
                vpos = TextBox2.Left + TextBox2.Width + reZoom(20)
                setCtrl(Label3, vfls, vpos, 250, -20, "Target (select above or type)", "", -1)
                vfls += reZoom(23)
                setCtrl(TextBox3, vfls, vpos, TextBox2.Width, -32, "", "", -1)
                TextBox2.BringToFront()
                TextBox3.BringToFront()
                vfls = ClientSize.Height - reZoom(40)
                setCtrl(Button2, vfls, ClientSize.Width - reZoom(50), -40, -32, "OK", "", -1)
                setCtrl(Button1, vfls, Button2.Left - reZoom(70), -60, -32,
                        "Paste", "Paste target term into target segment", -1)

                setCtrl(Button3, vfls, Button1.Left - reZoom(70), -60, -32,
                        "Reset", "Reset context & prompt, try again", -1)
                vpos = 0
                ' The auxiliary box is placed first; when it is absent, the critical box is moved
                ' down by eight pixels to sit in its place.
                If catGlossaryFile(1).Length > 4 And catMinimalSetup = False Then
                    setCtrl(CheckBox2, vfls + 18, -10, 180, -23, "Add to auxiliary glossary", "", -1)
                    vpos = 1
                End If
                If catGlossaryFile(0).Length > 4 Then
                    If vpos = 0 Then vfls += 8
                    setCtrl(CheckBox1, vfls - 4, -10, 180, -23, "Add to critical glossary", "", -1)
                End If
                ' Selects the text inside the third pair of w34 characters in thisEntry and copies
                ' it to TextBox3 as the suggested target. Example: for "ab" = "cd" the third quote
                ' sits at index 7, so vfls = 8 and SelectionStart is 8; the fourth quote is at
                ' index 10, so vpos = 11, the selection is 3 characters long and TextBox3 gets
                ' "cd".
                vfls = CInt(thisEntry.IndexOf(w34) + 1)                 ' w34 = """ dbl quote
                ' Each search starts one character after the quote just found, so an empty pair of
                ' quotes is not matched as two quotes.
                If vfls > 0 Then vfls = thisEntry.IndexOf(w34, vfls + 1) + 1
                If vfls > 0 Then vfls = thisEntry.IndexOf(w34, vfls + 1) + 1
                If vfls > 0 Then
                    TextBox1.SelectionStart = vfls
                    vpos = CInt(thisEntry.IndexOf(w34, vfls + 1) + 1)
                    ' Requires at least one character between the quotes.
                    If vpos > vfls + 1 Then
                        TextBox1.SelectionLength = vpos - vfls
                        ' blockEvents is raised so that setting TextBox3 does not run the
                        ' TextChanged handler; it is lowered again at the end of redrawFilter.
                        blockEvents = True
                        TextBox3.Text = wMid(thisEntry, vfls + 1, vpos - vfls - 1)
                        TextBox1.Focus()
                    End If
                End If
            Case "setupMT"
                Me.Width = reZoom(800)
                Me.Top = 80
                Me.Left = Solnorix.Left + reZoom(100)

                If Not isDebugger Then ' mask the built-in API key
                    For vfls = 0 To 19
                        ReplaceIfFound(mtProperties(mtChannel).mtDef, microsoftKey, "{apiKey}", 0)
                    Next
                End If
                vpos = reZoom(10)
                setCtrl(Label1, vpos, -9, -180, -23, "Name:",
                    "format: 2-letter abbreviation, colon, friendly name (short)", -1)
                Label1.AutoSize = True
                ' Every field is read from mtDef with findIniParam, which returns the text between
                ' "[name=" and the next "]"; this is why buildMT escapes brackets inside values.
                setCtrl(TextBox1, vpos + reZoom(20), -10, -180, -29, findIniParam(mtProperties(mtChannel).mtDef, "[id=", "]"), "", -1)
                TextBox1.Multiline = False
                zs1 = findIniParam(mtProperties(mtChannel).mtDef, "[json=", "]")
                zs1 = wReplace(zs1, "&#91;", "[", 0, 0, 0)
                zs1 = wReplace(zs1, "&#93;", "]", 0, 0, 0)

                vfls = TextBox1.Left + TextBox1.Width + reZoom(20)
                setCtrl(Label2, vpos, vfls - 1, -180, -23, "JSON result key:",
                "This is used to spot the translation in the data returned by MT", -1)
                Label2.AutoSize = True
                setCtrl(TextBox2, vpos + reZoom(20), vfls, -180, -29, zs1, "", -1)

                vfls = TextBox2.Left + TextBox2.Width + reZoom(20)
                setCtrl(Label8, vpos, vfls, -80, -20, "Timeout:", "5 to 60 seconds", -1)
                Label8.AutoSize = True
                setCtrl(ComboBox1, vpos + reZoom(20), vfls, -80, -29, "", "", -1)
                ' Each option is four characters with its separator, the first padded with a
                ' space, so dividing the 1-based find position by 4 gives the list index.
                populateComboBox(ComboBox1, " 5s|10s|15s|20s|30s|45s|60s|")
                zs1 = findIniParam(mtProperties(mtChannel).mtDef, "[timeout=", "]")
                If zs1 = "" Then zs1 = "10s"                                ' safety value (in case user saves after Browse file without hitting "Reset")
                ' Example: "10s" is found at index 4, so 5 / 4 rounds to index 1; "60s" gives 25 /
                ' 4, index 6; "5s" gives 2 / 4 = 0.5, which CInt rounds to even, index 0. A value
                ' not in the list gives 0, the first entry.
                vfls = (" 5s|10s|15s|20s|30s|45s|60s|").IndexOf(zs1) + 1    ' thanks to the initial space, result is always >0
                ComboBox1.SelectedIndex = CInt(vfls / 4)
                vfls = ComboBox1.Left + ComboBox1.Width + reZoom(20)        ' tag options will be grouped with other "tag" options, far right
                setCtrl(Label9, vpos, vfls - 1, -180, -23, "Tag handling      🛈",
                        "How to pass tags to the MT engine", -1)
                Label9.AutoSize = True
                ' Known placeholders map to items 0 to 2 and 4, with a later match winning;
                ' anything else is custom (item 3), and that item is labeled with the placeholder
                ' itself.
                vfls = -1                    ' "None"
                zs1 = "Custom"               ' if Not found then Custom=True
                If mtProperties(mtChannel).mtTagPlaceHolder.IndexOf("<img") > -1 Then
                    ' HTML and XML use the same placeholder, so catTagSetup, saved by buildMT,
                    ' decides which of the two is shown.
                    If catTagSetup = 1 Then vfls = 1 Else vfls = 0
                End If
                If mtProperties(mtChannel).mtTagPlaceHolder.IndexOf("(Q#") > -1 Then vfls = 2
                If mtProperties(mtChannel).mtTagPlaceHolder.IndexOf("ignore") > -1 Then vfls = 4
                If vfls = -1 Then vfls = 3
                If vfls = 3 Then zs1 = mtProperties(mtChannel).mtTagPlaceHolder
                populateComboBox(ComboBox2, "HTML|XML|Text|" & zs1 & "|Ignore|")
                setCtrl(ComboBox2, ComboBox1.Top, Label9.Left, -120, -29, "", "", -1)    ' align left with the mention above
                ComboBox2.SelectedIndex = vfls

                vfls = ComboBox2.Left + ComboBox2.Width + reZoom(20)  ' active button will be grouped with other "tag" options, far right
                setCtrl(CheckBox1, vpos + reZoom(29), vfls, -160, -29, "Active", "This MT engine is active", -1)
                ' The Active box is ticked only when "[active=yes]" is present, matched without
                ' regard to case.
                CheckBox1.Checked = mtProperties(mtChannel).mtDef.IndexOf("[active=yes]", 0, StringComparison.OrdinalIgnoreCase) > -1

                vpos += reZoom(58)
                setCtrl(Label3, vpos, -10, ClientSize.Width - reZoom(20), -23, "URL: ", "", -1)
                Label3.AutoSize = True
                zs1 = findIniParam(mtProperties(mtChannel).mtDef, "[url=", "]")
                zs1 = wReplace(zs1, "&#91;", "[", 0, 0, 0)
                zs1 = wReplace(zs1, "&#93;", "]", 0, 0, 0)
                setCtrl(TextBox3, vpos + reZoom(21), -10, ClientSize.Width - reZoom(20), -29, zs1, "", -1)

                vpos += reZoom(56)
                vfls = CInt((ClientSize.Width - reZoom(40)) / 2)
                setCtrl(Label4, vpos, -10, vfls, reZoom(23), "Session headers:", "These headers are sent only once, when opening a session", -1)
                Label4.AutoSize = True

                zs1 = findIniParam(mtProperties(mtChannel).mtDef, "[session=", "]")
                setCtrl(TextBox4, vpos + reZoom(21), -10, vfls, -59, zs1, "", -1)
                TextBox4.Multiline = True
                ' Session, request header and POST values are stored on one line with escapes;
                ' convertLinesInTextBox turns them back into lines for editing.
                convertLinesInTextBox(TextBox4)

                setCtrl(Label5, vpos, vfls + reZoom(20), vfls, -23, "Request headers:", "These headers are sent with every request", -1)
                Label5.AutoSize = True
                zs1 = findIniParam(mtProperties(mtChannel).mtDef, "[header=", "]")
                setCtrl(TextBox5, vpos + reZoom(21), vfls + reZoom(20), vfls + reZoom(10), -59, zs1, "", -1)
                TextBox5.Multiline = True
                convertLinesInTextBox(TextBox5)

                vpos += TextBox5.Height + reZoom(30)
                setCtrl(Label6, vpos, -10, ClientSize.Width - reZoom(20), -23, "POST:", "Data to POST (if empty, HTTP uses a GET method).", -1)
                Label6.AutoSize = True
                zs1 = findIniParam(mtProperties(mtChannel).mtDef, "[post=", "]")
                setCtrl(TextBox6, vpos + reZoom(21), -10, ClientSize.Width - reZoom(20), -59, zs1, "", -1)
                TextBox6.Multiline = True
                convertLinesInTextBox(TextBox6)

                ' insert the prompt (below) if any AI service
                vpos += TextBox6.Height + reZoom(30)
                ' The prompt box exists only when the POST data holds {prompt}, and the form is 70
                ' zoomed pixels taller to fit it; typing {prompt} later only brings a reminder
                ' from TextBox6_KeyUp, since this layout is built here.
                If zs1.IndexOf("{prompt}", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    zs1 = findIniParam(mtProperties(mtChannel).mtDef, "[prompt=", "]")
                    setCtrl(Label10, vpos, -10, ClientSize.Width - reZoom(20), -23, "Prompt:",
                            "This will replace the generic {prompt} in the POSTed data for AI submission", -1)
                    ' An empty or near-empty prompt is shown as a default template rather than
                    ' left blank.
                    If zs1.Trim.Length < 2 Then zs1 = "Professionally translate the following HTML text from {sl} to {tl}: {ss}"
                    TextBox8.Multiline = True
                    setCtrl(TextBox8, vpos + reZoom(20), reZoom(10), ClientSize.Width - reZoom(20), -59, zs1, "", -1)
                    vpos += TextBox8.Height + reZoom(30)
                    Me.Height = reZoom(534)
                Else
                    Me.Height = reZoom(464)
                End If

                setCtrl(Label7, vpos, -10, ClientSize.Width - reZoom(20), -23, "API key:",
                        "This key is provided by your MT provider, not Solnorix.", -1)
                Label7.AutoSize = True
                zs1 = findIniParam(mtProperties(mtChannel).mtDef, "[key=", "]")
                setCtrl(TextBox7, vpos + reZoom(21), reZoom(10), ClientSize.Width - reZoom(20), -29, zs1, "", -1)
                ' The key is masked until the box is entered; the Enter and Leave handlers switch
                ' the masking off and on.
                TextBox7.PasswordChar = "*"c

                vpos = ClientSize.Height - reZoom(48)
                setCtrl(Button1, vpos, ClientSize.Width - reZoom(70), -60, -30, "OK", "", -1)
                setCtrl(Button2, vpos, ClientSize.Width - reZoom(170), -90, -30, "Cancel", "", -1)
                setCtrl(Button3, vpos, -10, -80, -30, "Test", "", -1)
                setCtrl(Button4, vpos, -100, -90, -30, "Reset", "Reset this MT setup to its default value?~~(the API key is preserved)", -1)
            Case "about"
                Me.Width = reZoom(290)
                ' The 256-pixel image label fills the top, and the zoomed space below holds the
                ' title, version, link and buttons.
                Me.Height = reZoom(214) + 256   ' tightly fitting the background image
                Text = "About +Tools"
                Label8.Image = My.Resources.PlusTools
                Label8.ImageAlign = ContentAlignment.TopCenter
                vpos = CInt((ClientSize.Width - Label8.Width) / 2)                              ' centers horizontally
                setCtrl(Label8, 0, 0, ClientSize.Width, 256, "", "", -1)

                Label4.Font = gridFont
                Label4.TextAlign = ContentAlignment.MiddleCenter
                setCtrl(Label4, 256, 0, ClientSize.Width, -40, "Solnorix +Tools", "", -1)
                zs1 = "Version 0.9.7.5, All Rights Reserved" & w1310 & ptCopyright
                setCtrl(Label2, 294, 0, ClientSize.Width, -50, zs1, "", -1)
                Label2.TextAlign = ContentAlignment.MiddleCenter

                ' The version text is set one size smaller than uiFont, or two sizes smaller when
                ' the grid font is larger than 13.
                If gridFontSize > 13 Then vpos = CInt(uiFont.Size - 2) Else vpos = CInt(uiFont.Size - 1)
                Label2.Font = New Drawing.Font(gridFontName, vpos, System.Drawing.FontStyle.Regular)

                setCtrl(Label3, Label2.Top + Label2.Height, 0, Label2.Width, -23, "+Tools Documentation", "", -1)
                Label3.Font = New Drawing.Font(gridFontName, uiFont.Size - 1, System.Drawing.FontStyle.Underline)
                ' Theme 1 gets a light link color, and any other theme a dark one.
                If currentTheme = 1 Then Label3.ForeColor = Color.LightBlue Else Label3.ForeColor = Color.DarkBlue
                Label3.Cursor = Cursors.Hand
                Label3.TextAlign = ContentAlignment.TopCenter
                vpos = CInt(ClientSize.Width / 2)
                setCtrl(Button1, ClientSize.Height - reZoom(42), vpos - reZoom(100), -90, -32, "&Close", "", -1)
                setCtrl(Button3, ClientSize.Height - reZoom(42), vpos + reZoom(10), -90, -32, "License", "", -1)
                Me.BackgroundImage = Nothing
            Case "confirm"     ' replacing a group of words with another
                Me.Height = reZoom(260)
                Me.Width = reZoom(560)
                ' The last position, saved by the Closing handler, is reused only when both
                ' coordinates are non-zero.
                If filterTestPos.X <> 0 And filterTestPos.Y <> 0 Then
                    Me.Left = filterTestPos.X
                    Me.Top = filterTestPos.Y
                End If
                vpos = ClientSize.Width - reZoom(20)
                Text = "Confirm replacement"
                setCtrl(Label1, 0, -10, vpos, -19, " Before replacement:", "", -1)
                TextBox1.Multiline = True
                zs1 = foundFindText
                ' The found and replaced texts are cleaned the same way before display: text
                ' between w01 and w02 is removed, w05 is dropped and white space is trimmed.
                DeleteBetween(zs1, w01, w02, 0, 0)
                ReplaceIfFound(zs1, w05, "", 0)
                trimWhiteSpaces(zs1, "", 0)
                setCtrl(TextBox1, -20, -10, vpos, -60, zs1, "", -1)
                setCtrl(Label2, -84, -10, vpos, -19, " After replacement:", "", -1)
                TextBox2.Multiline = True
                zs1 = foundReplacedText
                DeleteBetween(zs1, w01, w02, 0, 0)
                ReplaceIfFound(zs1, w05, "", 0)
                trimWhiteSpaces(zs1, "", 0)
                setCtrl(TextBox2, -104, -10, vpos, -60, zs1, "", -1)
                TextBox2.Multiline = True
                vpos = ClientSize.Height - reZoom(40)
                vfls = ClientSize.Width
                setCtrl(Button1, vpos, vfls - reZoom(200), -90, -29, "Replace", "", -1)
                setCtrl(Button2, vpos, vfls - reZoom(100), -90, -29, "Cancel", "", -1)
                setCtrl(Button3, vpos, vfls - reZoom(300), -90, -29, "Skip", "", -1)
                setCtrl(Button4, vpos, -12, -120, -29, "Replace all", "", -1)
            Case Else ' if the filter is not up yet
                ' Splash mode: black is both the back color and the transparency key, so black
                ' areas of the image show through, and the borderless window is sized so that its
                ' client area is exactly 256 by 256.
                Me.BackgroundImage = My.Resources.PlusTools
                BackColor = Color.Black
                TransparencyKey = Color.Black
                ControlBox = False
                Text = ""
                FormBorderStyle = Windows.Forms.FormBorderStyle.None
                Me.Width = 256 + (Me.Width - Me.ClientSize.Width)
                Me.Height = 256 + (Me.Height - Me.ClientSize.Height)
                Me.BackgroundImageLayout = ImageLayout.None
                Refresh()
                waitMilliSeconds(10, False)            ' refresh() seems to be asynchron, w/o wait only the button & text appear
                ' Leaves without setting focus or lowering blockEvents.
                Exit Sub
        End Select
        filterSetFocusToControl()
        blockEvents = False
    End Sub

    ''' <summary>
    ''' Runs on every opening. The dialog back color is swapped for the length of the redraw: index
    ''' 2 keeps the usual color, index 1 is used while redrawFilter lays out the controls, and index
    ''' 0 is then restored.
    ''' </summary>
    Private Sub filterTest_Load(sender As Object, e As EventArgs) Handles Me.Load
        InitializeComponent()                                           ' not automatic for modeless dialogs
        ' When the application is closing, no layout is done and blockEvents is left as it was.
        If applicationIsClosing Then Exit Sub
        Application.EnableVisualStyles()

        blockEvents = True
        ' Raised together with blockEvents so that the first close request after opening is
        ' refused by the Closing handler.
        cancelClosing = True
        dialogFormBackColor(2) = dialogFormBackColor(0)                 ' keep the former background color
        dialogFormBackColor(0) = dialogFormBackColor(1)                 ' set background color
        redrawFilter()
        dialogFormBackColor(0) = dialogFormBackColor(2)                 ' swap it back (see above)
        blockEvents = False
    End Sub

    ''' <summary>
    ''' Reverses the one-line storage used by buildMT for multi-line fields: the bracket escapes go
    ''' back to brackets, a literal \r becomes \n, doubled \n collapse, and every \n becomes w1310.
    ''' Example: a stored "A: 1\nB: 2" shows as two lines.
    ''' </summary>
    Sub convertLinesInTextBox(theSender As TextBox)
        ' used for http headers and post (several lines in setup, single line in wf) 
        Dim zs As String = theSender.Text.Trim
        ListReplace(zs, "&#91;:[,&#93;:],\r:\n,\n\n:\n,\n:" & w1310, 0)
        theSender.Text = zs
    End Sub

    Sub filterSetFocusToControl()
        ' Brought to the front only when a mode is set, since a one-character name is treated as
        ' no mode.
        If filterDialog.Length > 1 Then BringToFront()
        If filterDialog = "fonts" Then
            ActiveControl = ListViewGlo
            ListViewGlo.Focus()
            Exit Sub
        End If
        ' This is a substring test on ",newEntry,", so it also holds for an empty filterDialog,
        ' whose IndexOf is 0.
        If ",newEntry,".IndexOf(filterDialog) > -1 AndAlso (TextBox1.Visible And TextBox1.Enabled) Then
            ActiveControl = TextBox1
            Exit Sub
        End If
        ' Focus goes to the first usable control in the order TextBox1, TextBox2, CheckBox1,
        ' Button1; an exception while focusing is caught and ignored, leaving focus where it was.
        Try
            If TextBox1.Visible And TextBox1.Enabled Then
                ActiveControl = TextBox1
                selectTextBox(TextBox1, False)
            ElseIf TextBox2.Visible And TextBox2.Enabled Then
                ActiveControl = TextBox2
                selectTextBox(TextBox2, False)
            ElseIf CheckBox1.Visible And CheckBox1.Enabled Then
                ActiveControl = CheckBox1
            ElseIf Button1.Visible And Button1.Enabled Then
                ActiveControl = Button1
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Button1_MouseClick(sender As Object, e As MouseEventArgs) Handles Button1.MouseClick
        ' In the about mode Button1 is Close; Button1_Click has no case for it, so the close is
        ' handled here.
        If filterDialog = "about" Then Close()
    End Sub

    ''' <summary>
    ''' Writes the box's state straight into the TM or glossary setting when the dialog mode is one
    ''' of the two setup names below.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        If blockEvents Then Exit Sub
        With CheckBox1
            Select Case filterDialog
                Case "setupTM"
                    userUsesTM = .Checked
                Case "setupGlo"
                    userUsesGlo1 = .Checked
            End Select
        End With
    End Sub

    Private Sub TextBox7_Enter(sender As Object, e As EventArgs) Handles TextBox7.Enter
        If blockEvents Then Exit Sub
        ' PasswordChar 0 shows the API key as plain text while the box has focus.
        TextBox7.PasswordChar = Convert.ToChar(0)
    End Sub

    Private Sub TextBox7_Leave(sender As Object, e As EventArgs) Handles TextBox7.Leave
        TextBox7.PasswordChar = "*"c
    End Sub

    ''' <summary>
    ''' Recomputes the default aligner file name as codes are typed, reading the short codes that
    ''' makeShortLang derives from them; a name that no longer starts with "ALIGN" is treated as
    ''' chosen by the user and left alone.
    ''' </summary>
    Private Sub TextBox_KeyUp(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyUp, TextBox2.KeyUp, TextBox3.KeyUp, TextBox4.KeyUp
        If filterDialog = "align" Then
            If TextBox6.Text.IndexOf("ALIGN") + 1 = 1 Then                              ' rename aligner output file (unless it was alterd by user: the default is ALIGN_...)
                ' The codes are written to the channel before checks, so Button1_Click's checks
                ' later see what was typed.
                flObject(fileChannel).bSourceLang = TextBox1.Text                       ' use temporarily the codes entered by user
                flObject(fileChannel).bTargetLang = TextBox2.Text
                makeShortLang()
                TextBox6.Text = "ALIGNED_" & flObject(fileChannel).b2SrcLng & "_" & flObject(fileChannel).b2TrgLng & Date.Now.ToString("_yyMMdd-hhmm") & ".txt"
            End If
        End If
    End Sub

    Private Sub TextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown, TextBox2.KeyDown
        Select Case filterDialog
            Case "glossary"
                ' With osType 1, Ctrl+V or Alt+V replaces all of TextBox1 with the clipboard text
                ' instead of inserting it at the caret.
                If osType = 1 And e.KeyCode = Keys.V And (e.Control Or e.Alt) Then TextBox1.Text = Clipboard.GetText
        End Select
    End Sub

    ''' <summary>
    ''' blockEvents is raised while the handler runs so that setting TextBox3 from here does not
    ''' start this handler again.
    ''' </summary>
    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged, TextBox2.TextChanged, TextBox3.TextChanged, TextBox4.TextChanged
        If blockEvents Then Exit Sub
        Dim zx1 As TextBox = CType(sender, TextBox)
        blockEvents = True
        Dim zx2, zx3 As Int32
        Select Case filterDialog
            Case "AIterminology"
                ' The sender's name must contain "1", which among the four boxes handled is only
                ' TextBox1, so selecting text in the explanation copies it into the target box.
                If zx1.Name.IndexOf("1") > -1 And TextBox1.SelectedText.Length > 0 Then TextBox3.Text = TextBox1.SelectedText
            Case "align"
                ' A box still showing the prompt text counts as 0 characters in the title.
                If TextBox3.Text.IndexOf("um of 1 million characters") > -1 Then
                    zx2 = 0
                Else
                    zx2 = TextBox3.TextLength
                End If
                If TextBox4.Text.IndexOf("um of 1 million characters") > -1 Then
                    zx3 = 0
                Else
                    zx3 = TextBox4.TextLength
                End If
                Text = "+Tools Aligner   (" & CStr(zx2) & " source characters ~ " & CStr(zx3) & " target characters)"
        End Select
        blockEvents = False
    End Sub

    ''' <summary>
    ''' Closing is refused once while cancelClosing is set, and the flag is cleared so that the next
    ''' request goes through. On a real close the position is saved for the next confirm dialog and
    ''' the modeless and focus markers are cleared.
    ''' </summary>
    Private Sub filterTest_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If cancelClosing Then
            e.Cancel = True ' don't close window (stop any event handling)
            cancelClosing = False
            Exit Sub
        End If
        modelessFormRunning = 0
        filterTestPos.X = Left
        filterTestPos.Y = Top
        currentFormFocus = ""
    End Sub

    Private Sub TextBox1_MouseUp(sender As Object, e As MouseEventArgs) Handles TextBox1.MouseUp
        If blockEvents Then Exit Sub
        ' The first click into the aligner source box clears the gray prompt and restores the
        ' normal input color and font.
        If TextBox3.Text.IndexOf("um of 1 million characters") > -1 Then
            resetTextbox(TextBox3)
        End If
        Select Case filterDialog
            Case "glossary"
                ' Preview and the list are shown, but Save stays hidden until Preview has been run
                ' at least once.
                If Button1.Visible = False And TextBox1.Text.Length > 2 Then
                    Button5.Visible = True
                    ListViewGlo.Visible = True
                End If
            Case "AIterminology"
                If TextBox1.SelectedText.Length > 0 Then
                    blockEvents = True
                    TextBox3.Text = TextBox1.SelectedText
                End If
                blockEvents = False
        End Select
    End Sub

    ''' <summary>
    ''' Warns only when the parallel guess disagrees with the "Content is parallel" box. The check
    ''' is skipped while the total length is unchanged since the last call, or while either text has
    ''' 200 characters or fewer; areDocsParallel itself needs more than that.
    ''' </summary>
    Sub checkIfParallel()
        If lastParallelCheck = TextBox3.Text.Length + TextBox4.Text.Length _
        Then Exit Sub
        lastParallelCheck = TextBox3.Text.Length + TextBox4.Text.Length
        If TextBox3.Text.Length <= 200 Or TextBox4.Text.Length <= 200 Then Exit Sub
        Dim msgvb As Boolean = areDocsParallel()
        Dim zs As String = "It looks like the two documents have a parallel structure." &
                          "~~If that's the case, consider checking the ""Content is parallel"" checkbox below."
        If msgvb = True And alignIsParallel = False Then WfMessageBox(zs, 0, "+Tools")
        If msgvb = False And alignIsParallel = True Then
            ' Turns the message into its opposite. Example: "consider checking" becomes "consider
            ' unchecking", because "check" inside "checking" is replaced as well.
            ListReplace(zs, "looks:doesn't look,check:uncheck", 0)
            WfMessageBox(zs, 0, "+Tools")
        End If
    End Sub

    Private Sub TextBox3_MouseUp(sender As Object, e As MouseEventArgs) Handles TextBox3.MouseUp
        If blockEvents Then Exit Sub
        If filterDialog = "align" Then
            If TextBox3.Text.IndexOf("um of 1 million characters") > -1 Then
                resetTextbox(TextBox3)
            End If
        End If
        ' Unlike the target box, this calls checkIfParallel in every mode.
        checkIfParallel()
    End Sub

    Private Sub TextBox4_MouseUp(sender As Object, e As MouseEventArgs) Handles TextBox4.MouseUp
        If blockEvents Then Exit Sub
        If filterDialog = "align" Then
            If TextBox4.Text.IndexOf("um of 1 million characters") > -1 Then
                resetTextbox(TextBox4)
            End If
            checkIfParallel()
        End If
    End Sub


    ''' <summary>
    ''' Reverts a box from the gray prompt style to normal input and empties it.
    ''' </summary>
    Sub resetTextbox(theBox As TextBox)
        theBox.ForeColor = dialogInputForeColor
        theBox.Font = uiFont
        theBox.Text = ""
    End Sub

    ''' <summary>
    ''' Preview clears the list first, which convertTextToGlossary relies on for its item indexing,
    ''' and then shows Save.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        Select Case filterDialog
            Case "glossary"
                ListViewGlo.Items.Clear()
                convertTextToGlossary()
                Button1.Visible = True
        End Select
    End Sub

    Private Sub filterTest_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        currentFormFocus = "filterTest"
        Select Case filterDialog
            Case "glossary"
                ' A file is loaded only into an empty box, so text the user has already pasted is
                ' kept.
                If TextBox1.Text.Length < 2 Then ' don't load again if already loaded by user choice;
                    Dim zq As String = ""
                    Dim zs As String = getGlossaryFileName()
                    If fileExists(zs, False) Then
                        readFileIntoString(zs, zq, "")
                        ' The file is used only if it holds a w09 after its first character, the
                        ' same column test that convertTextToGlossary applies.
                        If zq.Length > 1 AndAlso zq.IndexOf(w09, 1) > -1 Then
                            TextBox1.Text = zq
                            zs = "A glossary already exists, and has been loaded. You can:<ul>" &
                                 "<li>Use it as it is, or edit it in the textbox, and/or add content to it.<br>&nbsp;"
                            zs &= "</li><li>Select it all (" & ctrlKey & "+A) and delete it, then paste new content to start anew.</ul></li>"
                            showHelp(-1, "Create, add, edit terminology", zs, 0, "")
                        End If
                    End If
                End If
            Case "fonts"
                ' currentFont was set by redrawFilter; a value out of range leaves nothing
                ' selected.
                If currentFont > -1 And currentFont < ListViewGlo.Items.Count Then
                    ListViewGlo.Items(currentFont).Selected = True
                    ListViewGlo.EnsureVisible(currentFont)
                End If
                busformReturn = 1
        End Select
    End Sub

    Private Sub TextBox1_KeyUp(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyUp
        Select Case filterDialog
            Case "glossary"
                ' Typing shows all three at once, including Save, whereas a mouse click shows only
                ' Preview and the list.
                If Button1.Visible = False And TextBox1.Text.Length > 2 Then
                    Button1.Visible = True
                    Button5.Visible = True
                    ListViewGlo.Visible = True
                End If
        End Select
    End Sub

    Private Sub ListViewGlo_MouseUp(sender As Object, e As MouseEventArgs) Handles ListViewGlo.MouseUp
        If filterDialog = "fonts" Then refreshFont()
    End Sub

    Sub refreshFont()
        If ListViewGlo.SelectedItems.Count > 0 Then
            ' Sample text in several scripts, with ~ standing for line breaks, so the preview
            ' shows whether the family has those glyphs; up to 32 characters of tuFields(3) are
            ' added below.
            Dim zs As String = "This is the font~012345!?~~Это шрифт~这是字体~यह फ़ॉन्ट है~~"
            If tuFields(3).Length > 2 Then zs &= "- - - - - -~~" & wMid(tuFields(3), 1, 32) & " (...)"
            ' The preview always uses size 12, whatever was typed in the size box.
            Label1.Font = New Font(ListViewGlo.SelectedItems(0).Text, 12)
            Label1.Text = wReplace(zs, "~", w1310, 0, 0, 0)
        End If
    End Sub

    Private Sub ListViewGlo_KeyUp(sender As Object, e As KeyEventArgs) Handles ListViewGlo.KeyUp
        If blockEvents Then Exit Sub
        blockEvents = True
        If filterDialog = "fonts" Then refreshFont()
        blockEvents = False
    End Sub

    Private Sub Label8_MouseUp(sender As Object, e As MouseEventArgs) Handles Label8.MouseUp
        If e.Button = MouseButtons.Right Then
            ' Right-click toggles between the two images, telling them apart by whether the
            ' current one is under 260 pixels high.
            If Label8.Image.Height < 260 Then
                Label8.Image = My.Resources.life
            Else
                Label8.Image = My.Resources.PlusTools
            End If
        End If
    End Sub


    ''' <summary>
    ''' These focus handlers keep currentFormFocus on this dialog whenever it or one of its main
    ''' controls gets focus; Closing clears it.
    ''' </summary>
    Private Sub filterTest_GotFocus(sender As Object, e As EventArgs) Handles MyBase.GotFocus
        currentFormFocus = "filterTest"
    End Sub

    Private Sub TextBox1_GotFocus(sender As Object, e As EventArgs) Handles TextBox1.GotFocus
        currentFormFocus = "filterTest"
    End Sub

    Private Sub Button1_GotFocus(sender As Object, e As EventArgs) Handles Button1.GotFocus
        currentFormFocus = "filterTest"
    End Sub

    Private Sub ListViewGlo_GotFocus(sender As Object, e As EventArgs) Handles ListViewGlo.GotFocus
        currentFormFocus = "filterTest"
    End Sub

    ''' <summary>
    ''' Runs when the tag combo is set to custom (index 3): asks for a placeholder, starting from
    ''' the current one, unless that begins with a built-in "&lt;im" or "(Q" prefix or is shorter
    ''' than two characters, in which case "(A#A)" is offered. A reply of two or more characters is
    ''' stored and the dialog is redrawn so that item 3 shows it; buildMT escapes and saves it
    ''' later.
    ''' </summary>
    Sub tagSetupChanged()
        ' display custom placeholder
        If ComboBox2.SelectedIndex = 3 Then
            inputBoxDefault = mtProperties(mtChannel).mtTagPlaceHolder
            ' Only the first two characters are searched for in ",<im,(Q", so "<img ...", "(Q#Q)"
            ' and also "<i..." placeholders all count as built-in.
            If ",<im,(Q".IndexOf(wMid(inputBoxDefault, 1, 2)) > -1 Or inputBoxDefault.Length < 2 Then inputBoxDefault = "(A#A)"
            ' Called with type 1 and a title starting with "INPUT"; inputBoxDefault is then read
            ' back as the user's answer.
            WfMessageBox("The placeholder preserves XLIFF tags, the # symbol carries XLIFF information. Placeholders must not be " &
                         "translated/changed/deleted by the MT or AI engine. " &
                         "Placeholders must not contain numbers, and must begin/end " &
                         "with < > for HTML/XML, or ( ), { }, [ ] for text tags.~Examples:" &
                         "    <wbr id='#'>  for HTML,  <xx id='#'>  for XML , or    (A#A) for text tags.",
                         1, "INPUTTag placeholder. Caution: you know what you are doing!")
            If inputBoxDefault.Length > 1 Then
                mtProperties(mtChannel).mtTagPlaceHolder = inputBoxDefault
                redrawFilter()
            End If
        End If
        ' Cleared here; the event handlers set it again right after this returns.
        wasComboChanged = False
    End Sub

    Private Sub ComboBox2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox2.SelectedIndexChanged
        ' after SelectionChangeCommitted, why is SelectedIndexChanged triggered a second time?
        If filterDialog = "setupMT-" And blockEvents = False Then         ' weird, blockEvent=true is not enough. Have to add a test here
            If wasComboChanged Then Exit Sub
            tagSetupChanged()
            wasComboChanged = True
        End If
    End Sub

    Private Sub ComboBox2_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles ComboBox2.SelectionChangeCommitted
        ' blockEvents is tested so that setting SelectedIndex during the redraw does not open the
        ' placeholder prompt.
        If filterDialog = "setupMT" And blockEvents = False Then
            If wasComboChanged Then Exit Sub
            tagSetupChanged()
            wasComboChanged = True
        End If
    End Sub

    Private Sub ComboBox2_MouseDown(sender As Object, e As MouseEventArgs) Handles ComboBox2.MouseDown
        ' A new mouse pick clears the guard so that the next committed change is handled.
        If filterDialog = "setupMT" Then wasComboChanged = False
    End Sub

    Private Sub Label9_MouseUp(sender As Object, e As MouseEventArgs) Handles Label9.MouseUp
        ' Only a click in the rightmost 30 pixels of the label, where the symbol sits, opens the
        ' tags section of the documentation.
        If filterDialog = "setupMT" AndAlso e.X > Label9.Width - 30 Then openProcess(homeDocUrl & "#tags")
    End Sub

    Private Sub CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged, CheckBox2.CheckedChanged
        If blockEvents Then Exit Sub
        Dim zx = CType(sender, CheckBox)
        blockEvents = True
        ' The number comes from the control name from character 9 onward: "CheckBox1" gives 1 and
        ' "CheckBox2" gives 2.
        Dim zi As Integer = CInt(wVal(wMid(zx.Name, 9, -1), False))
        Select Case filterDialog
            Case "align"
                If zi = 1 Then
                    alignWrap = zx.Checked
                    ' Both aligner boxes follow the Wrap box so that their lines stay comparable
                    ' side by side.
                    TextBox3.WordWrap = alignWrap
                    TextBox4.WordWrap = alignWrap
                End If
                If zi = 2 Then alignIsParallel = zx.Checked
        End Select
        blockEvents = False
    End Sub

    ''' <summary>
    ''' In the MT setup, a multi-line field grows while it has focus and TextBox_Leave shrinks it
    ''' back.
    ''' </summary>
    Private Sub TextBox_Enter(sender As Object, e As EventArgs) Handles TextBox4.Enter, TextBox5.Enter, TextBox6.Enter, TextBox8.Enter
        If blockEvents Then Exit Sub
        Dim zx = CType(sender, TextBox)
        blockEvents = True
        ' "TextBox" has seven characters, so the name from character 8 gives the box number, as 6
        ' for "TextBox6".
        Dim zi As Integer = CInt(wVal(wMid(zx.Name, 8, -1), False))
        Select Case filterDialog
            Case "setupMT"
                If zi = 6 Then
                    ' The POST box grows more than the others, by 8 more zoomed pixels when the
                    ' prompt box is on screen.
                    If TextBox8.Visible Then zx.Height = reZoom(148) Else zx.Height = reZoom(140)
                Else
                    zx.Height = reZoom(86)
                End If
        End Select
        blockEvents = False
    End Sub

    Private Sub TextBox_Leave(sender As Object, e As EventArgs) Handles TextBox4.Leave, TextBox5.Leave, TextBox6.Leave, TextBox8.Leave
        If blockEvents Then Exit Sub
        Dim zx = CType(sender, TextBox)
        blockEvents = True
        Dim zi As Integer = wIntVal(wMid(zx.Name, 8, -1))
        Select Case filterDialog
            Case "setupMT"
                zx.Height = reZoom(59)
        End Select
        blockEvents = False
    End Sub

    Private Sub TextBox6_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox6.KeyDown
        ' Snapshot of the POST text before the key press, so KeyUp can tell whether {prompt} was
        ' just added.
        If filterDialog = "setupMT" Then theBoxText = TextBox6.Text
    End Sub

    Private Sub TextBox6_KeyUp(sender As Object, e As KeyEventArgs) Handles TextBox6.KeyUp
        ' Warns only on the key that first brings {prompt} into the POST data, not while it is
        ' already there; the prompt box appears only after the setup is saved and opened again.
        If filterDialog = "setupMT" _
        AndAlso theBoxText IsNot Nothing _
        AndAlso theBoxText.IndexOf("{prompt}", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 _
        AndAlso TextBox6.Text.IndexOf("{prompt}", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
            WfMessageBox("Press ""OK"" and ""Edit"" again to edit the prompt.", 0, "+Tools")
        End If
    End Sub


End Class
