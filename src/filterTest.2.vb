' Drives one dialog whose layout and button meanings depend on the shared filterDialog string:
' font picking, pasting a glossary from columned text, adding a glossary entry, aligning two texts
' into a TM, AI terminology, machine-translation setup, replace confirmation, an about box and a
' borderless splash. redrawFilter builds the controls for the current mode, and the Button1 to
' Button4 handlers read them back into shared state such as tuFields, thisEntry, mtProperties and
' flObject. Results go back through busformReturn, where a value of 2 keeps the form open at the
' end of Button1_Click. The shared blockEvents flag is raised while code writes to controls so the
' change handlers ignore those writes, and cancelClosing lets filterTest_Closing swallow one close
' request. The shared arrays zh and zg carry split text between convertTextToGlossary,
' insertNewItemAt and areDocsParallel.
Imports System.ComponentModel
Imports System.Drawing.Text
Imports System.Globalization
Imports PlusTools.Aligner

Public Class filterTest
    ''' <summary>
    ''' Text of TextBox6 captured on each key press in setupMT mode; TextBox6_KeyUp compares it with
    ''' the new text to spot a freshly typed {prompt}.
    ''' </summary>
    Dim theBoxText As String
    Dim oldBoxTop As Integer
    Dim oldLabelText As String = ""
    ''' <summary>
    ''' When True, filterTest_Closing cancels the next close request and clears the flag. Load and
    ''' redrawFilter set it, and so do the align length checks in Button1_Click.
    ''' </summary>
    Dim cancelClosing As Boolean
    Dim wasComboBox2 As String = "x"
    ''' <summary>
    ''' Limits the tag-placeholder prompt to one per mouse interaction: it is set after
    ''' tagSetupChanged runs from ComboBox2 and cleared again by ComboBox2_MouseDown.
    ''' </summary>
    Dim wasComboChanged As Boolean
    ''' <summary>
    ''' Sum of the two align text lengths at the last checkIfParallel run, used to skip a repeat
    ''' check when the lengths have not changed.
    ''' </summary>
    Dim lastParallelCheck As Integer
    ''' <summary>
    ''' Font currently shown on Label1 in fonts mode; refreshFont owns it and disposes the previous
    ''' one when it swaps in a new one.
    ''' </summary>
    Dim previewFont As Drawing.Font
    Private resourceCulture As CultureInfo

    ''' <summary>
    ''' Button4's role depends on the mode: Reset in setupMT, Replace all in confirm, and a
    ''' conversion of the pasted text in glossary.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Select Case filterDialog
            Case "setupMT"
                ' The [id=...] value is passed through truncateStr at the colon before resetMT,
                ' then the form is redrawn so the boxes show the reset definition.
                If WfMessageBox("Reset this MT setup to default?", 1, "+Tools") = 1 Then
                    Dim theName As String = findIniParam(mtProperties(mtChannel).mtDef, "[id=", "]")
                    truncateStr(theName, ":", 0, -1)
                    resetMT(theName)
                    redrawFilter()
                End If
            Case "glossary"
                convertTextToGlossary()
            Case "confirm"

                ' findReplaceAll is raised and busformReturn 1 reports an accepted replacement,
                ' the same return value Button1 gives for a single one.
                findReplaceAll = True
                busformReturn = 1
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Parses the columned text in TextBox1 into rows of ListViewGlo: one row per line, the first
    ''' cTab column as the item and up to five more columns as subitems. A source term holding a
    ''' separator is cut there, and the rest of the line is queued as an extra line with the same
    ''' target columns. The form title shows progress while it runs.
    ''' </summary>
    Public Sub convertTextToGlossary()
        Dim startAt, i As Integer
        Dim index As Integer = 0
        Dim y, percentDone As Integer
        Dim c As String
        ' Despite its name, this holds the separator characters that are tried, in this order, on
        ' each source term.
        Dim theClipboard As String = ",;:|"

        ' startAt is the 1-based position of the first w13 at or after index 3, with the start
        ' capped for very short text. Input is rejected when there is none, when it lies within
        ' the last ten characters, or when no w09 follows the first character, so at least two
        ' lines with columns are needed.
        startAt = TextBox1.Text.IndexOf(w13, Math.Min(3, TextBox1.Text.Length)) + 1
        If startAt = 0 OrElse startAt > TextBox1.Text.Length - 10 OrElse TextBox1.Text.IndexOf(w09, 1) + 1 = 0 Then
            WfMessageBox("Please paste at least two lines of columned text!~~(each line should have at least a source term, a tabulator, a target term.)", 0, "+Tools")
            Exit Sub
        End If
        ' These replacements reduce the line-break variants to single w13 separators and collapse
        ' doubled ones; any empty lines left over fail the column test below and add no row.
        c = wReplace(TextBox1.Text, w10, w13)
        c = wReplace(c, w1310 & w10, w13)
        c = wReplace(c, w10, "")
        c = wReplace(c, w1310, w13)
        c = wReplace(c, w13 & w13, w13)
        ' zh is shared with insertNewItemAt, which grows it while the loop below is running.
        zh = c.Split(CChar(w13))
        startAt = 0
        ' The loop rereads zh.Length on every pass, so lines appended by insertNewItemAt are
        ' processed in turn and can be split again if they still hold a separator.
        Do While startAt < zh.Length
            zg = zh(startAt).Split(cTab)
            ' A line needs at least two cTab columns, and both the source and the target must be
            ' non-empty; otherwise it is skipped without adding a row.
            If zg.Length > 1 Then
                If zg(0).Length > 0 And zg(1).Length > 0 Then
                    ' The bracket list also contains backslashes, so a term with only a backslash
                    ' passes this test, but the loop below then finds no separator and leaves the
                    ' term whole.
                    If zg(0) Like "*[\,\;\:\|]*" Then
                        ' Separators are tried in the order of theClipboard, not by where they
                        ' occur, and only the first one found splits the term. Example: for the
                        ' source AMAZING, INCREDIBLE the comma gives y = 8, zg(0) keeps AMAZING,
                        ' and insertNewItemAt queues a line starting with INCREDIBLE that carries
                        ' the same target columns.
                        For i = 1 To theClipboard.Length
                            y = zg(0).IndexOf(wMid(theClipboard, i, 1)) + 1
                            If y > 0 Then
                                zg(0) = wMid(zg(0), 1, y - 1)
                                insertNewItemAt(startAt, y)
                                Exit For
                            End If
                        Next
                    End If
                    ' index counts only rows actually added, so Items(index) is the row just
                    ' created. This needs the list to be empty on entry, as Button5_Click makes
                    ' sure.
                    ListViewGlo.Items.Add(zg(0))
                    For i = 1 To zg.Length - 1
                        ' At most five subitems are kept, columns 1 to 5, matching the six columns
                        ' that redrawFilter sizes for this list.
                        If i > 5 Then Exit For
                        ListViewGlo.Items(index).SubItems.Add(zg(i))
                    Next
                    index += 1
                    If startAt Mod 11 = 0 Then
                        percentDone = CInt(startAt / zh.Length * 100)
                        Me.Text = "Creating a preview " & percentDone & "%"
                    End If
                End If
            End If
            startAt += 1
        Loop
        Me.Text = "Copy-paste a glossary from columned text"
    End Sub

    ''' <summary>
    ''' Guesses whether the source in TextBox3 and the target in TextBox4 have the same structure,
    ''' through three filters: overall length, line count, and the lengths of the first 20 line
    ''' pairs.
    ''' </summary>
    Public Function areDocsParallel() As Boolean
        Dim i, parallelLines As Integer
        ' Exit Function returns the Boolean default False, which every early exit in this function
        ' relies on.
        If TextBox3.Text.Length < 1 Or TextBox4.Text.Length < 1 Then Exit Function

        ' Shorter length over longer, as a percentage: 1,000 and 1,400 characters give 71 and pass
        ' the 66 minimum.
        If TextBox3.Text.Length > TextBox4.Text.Length Then
            Zl1 = CInt(TextBox4.Text.Length / TextBox3.Text.Length * 100)
        Else
            Zl1 = CInt(TextBox3.Text.Length / TextBox4.Text.Length * 100)
        End If
        If Zl1 < 66 Then Exit Function

        ' zh and zg are the shared arrays also used by the glossary conversion, so this call
        ' overwrites their contents.
        zh = TextBox3.Text.Split(CChar(w13))
        zg = TextBox4.Text.Split(CChar(w13))

        If zh.Length < 1 Or zg.Length < 1 Then Exit Function
        If zh.Length > zg.Length Then
            Zl1 = CInt(zg.Length / zh.Length * 100)
        Else
            Zl1 = CInt(zh.Length / zg.Length * 100)
        End If
        ' Line counts must agree to 80%: 20 and 24 lines give 83 and pass, 20 and 26 lines give 77
        ' and fail.
        If Zl1 < 80 Then Exit Function

        If zg.Length < 20 Or zh.Length < 20 Then Exit Function

        ' A pair counts as parallel when both lines have more than one character and the shorter
        ' is over 66% of the longer; at least 16 of the 20 pairs must pass.
        For i = 0 To 19
            If zh(i).Length > 1 And zg(i).Length > 1 Then
                If zh(i).Length > zg(i).Length Then
                    Zl1 = CInt(zg(i).Length / zh(i).Length * 100)
                Else
                    Zl1 = CInt(zh(i).Length / zg(i).Length * 100)
                End If
                If Zl1 > 66 Then parallelLines += 1
            End If
        Next
        If parallelLines > 15 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Insert a new item into the split text array after position k, holding the text that follows column cutAt
    ''' </summary>
    Public Sub insertNewItemAt(k As Integer, cutAt As Integer)
        Dim i As Integer
        ' cutAt is the 1-based position of the separator. Searching for w09 from there checks that
        ' the remainder still holds a column boundary, and nothing is inserted when it does not.
        Dim x As Integer = zh(k).IndexOf(w09, cutAt - 1) + 1
        If x = 0 Then Exit Sub

        ' ReDim takes an upper bound, so zh grows by one slot. The loop then moves every entry
        ' after k up by one.
        ReDim Preserve zh(zh.Length)
        For i = zh.Length - 1 To k + 1 Step -1
            zh(i) = zh(i - 1)
        Next
        ' The new line is the rest of the original after the separator, trimmed, so it carries the
        ' remaining source terms and all target columns. zh(k) itself stays whole, because the
        ' caller cuts its own copy in zg(0).
        zh(k + 1) = wMid(zh(k), cutAt + 1, -1).Trim

    End Sub

    ''' <summary>
    ''' Performs the main action of the current mode. busformReturn starts at 1, and any branch that
    ''' sets it to 2 keeps the form open at the end. blockEvents stays raised while fields are read
    ''' and written, and each early Exit Sub lowers it again.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim i, k As Integer
        Dim str, s9 As String

        busformReturn = 1
        blockEvents = True

        Select Case filterDialog
            Case "fonts"
                ' The size from TextBox1 and the selected family name go back through tuFields(0)
                ' and tuFields(1); with no selection, tuFields(1) keeps its old value.
                tuFields(0) = TextBox1.Text
                If ListViewGlo.SelectedItems.Count > 0 Then tuFields(1) = ListViewGlo.SelectedItems(0).Text
            Case "glossary"
                ' Under catMinimalSetup the list is written straight to the glossary file;
                ' otherwise the text is handed back in thisEntry.
                If catMinimalSetup Then
                    writeStringIntoFile(getGlossaryFileName, getListViewGloAsString)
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
                If catMinimalSetup Then
                    catMinimalUsesGlo = True
                    gloAddToCritical = True
                Else
                    ' A checkbox changes its glossary flag only when it is both visible and
                    ' enabled, so glossaries that redrawFilter disabled keep their previous flags.
                    If CheckBox1.Visible = True And CheckBox1.Enabled = True Then
                        userUsesGlo1 = True
                        gloAddToCritical = CheckBox1.Checked
                    End If
                    If CheckBox2.Visible = True And CheckBox2.Enabled = True Then
                        userUsesGlo2 = True
                        gloAddToAuxiliary = CheckBox2.Checked
                    End If
                    If CheckBox3.Visible = True And CheckBox3.Enabled = True Then gloAddToRemote = CheckBox3.Checked
                End If
                ' k = 1 marks that no target glossary exists. The message is shown and
                ' addTermsToGlossary is skipped, but the form still closes.
                k = 0
                If catMinimalSetup Then
                    If catMinimalUsesGlo = False Then
                        k = 1
                        WfMessageBox("No glossary support was checked when you imported the DOCX file. Close your segment, then use Settings to enable terminology support. A glossary will be created, and you will be able to add terms to it.", 0, "+Tools")
                    End If
                Else
                    If catGlossaryFile(0).Length < 2 And catGlossaryFile(1).Length < 2 Then
                        k = 1
                        WfMessageBox("No glossary is set up! Use Settings > Terminology to add at least one glossary.", 0, "+Tools")
                    End If
                End If
                busformReturn = 1
                ' Terms are added only when the source has at least two characters and the target
                ' at least one.
                If k = 0 And tuFields(0).Length > 1 And tuFields(1).Length > 0 Then Solnorix.addTermsToGlossary()
            Case "align"
                ' A language box whose text starts with xx is treated as empty.
                If TextBox1.Text.IndexOf("xx") = 0 Then TextBox1.Text = ""
                If TextBox2.Text.IndexOf("xx") = 0 Then TextBox2.Text = ""
                ' Rejected when the source code begins with the target code ignoring case, when
                ' either code is outside 2 to 6 characters, or when TextBox2 is empty, since
                ' IndexOf of an empty string returns 0. Example: en-US with en is rejected, en
                ' with de passes.
                If TextBox1.Text.IndexOf(TextBox2.Text, 0, System.StringComparison.OrdinalIgnoreCase) + 1 = 1 Or _
                    TextBox1.Text.Length < 2 Or TextBox1.Text.Length > 6 Or _
                    TextBox2.Text.Length < 2 Or TextBox2.Text.Length > 6 Then
                    WfMessageBox("Please enter valid language codes!", 0, "+Tools")
                    blockEvents = False
                    busformReturn = 2
                    Exit Sub
                End If
                fileChannel = 11
                flObject(fileChannel).bSourceLang = TextBox1.Text.Trim
                flObject(fileChannel).bTargetLang = TextBox2.Text.Trim
                If TextBox6.Text.Length < 1 Then
                    WfMessageBox("Please choose an aligned TM file name", 0, "+Tools")
                    blockEvents = False
                    busformReturn = 2
                    Exit Sub
                End If

                ' The placeholder that redrawFilter puts in TextBox3 and TextBox4 is far shorter
                ' than 1,000 characters, so leaving it in place fails the minimum check below.
                sourceAsSeenInBrowser = TextBox3.Text
                targetAsSeenInBrowser = TextBox4.Text


                ' These two checks also set cancelClosing, so filterTest_Closing will cancel the
                ' next close request once.
                If sourceAsSeenInBrowser.Length > 1000000 Or targetAsSeenInBrowser.Length > 1000000 Then
                    WfMessageBox("One of the texts has more than 1 million characters.", 0, "+Tools")
                    blockEvents = False
                    cancelClosing = True
                    busformReturn = 2
                    Exit Sub
                End If
                If sourceAsSeenInBrowser.Length < 1000 Or targetAsSeenInBrowser.Length < 1000 Then
                    WfMessageBox("One of the texts has less than 1,000 characters.", 0, "+Tools")
                    blockEvents = False
                    cancelClosing = True
                    busformReturn = 2
                    Exit Sub
                End If
                ' When the target code starts with en, the languages and the texts are swapped so
                ' that en becomes the source: de to en turns into en to de.
                If flObject(fileChannel).bTargetLang.IndexOf("en") + 1 = 1 Then
                    s9 = flObject(fileChannel).bSourceLang
                    flObject(fileChannel).bSourceLang = flObject(fileChannel).bTargetLang
                    flObject(fileChannel).bTargetLang = s9
                    s9 = sourceAsSeenInBrowser
                    sourceAsSeenInBrowser = targetAsSeenInBrowser
                    targetAsSeenInBrowser = s9
                End If
                ' makeShortLang runs on the final, possibly swapped, languages. The chosen name is
                ' made valid and then given the applicationDir prefix.
                makeShortLang()
                fileName(fileChannel, 0) = makeValidFileName(TextBox6.Text)
                fileName(fileChannel, 0) = applicationDir & fileName(fileChannel, 0)
                fileExists(fileName(fileChannel, 0), True)
                fileUserInitials = TextBox5.Text.Trim
                Aligner.alignTwoFiles()
            Case "about"
            Case "confirm"
                busformReturn = 1
            Case "AIterminology"
                busformReturn = 1
                tuFields(0) = ""
                tuFields(1) = ""
                ' A glossary flag counts only when its checkbox is visible, because redrawFilter
                ' places CheckBox1 and CheckBox2 only for glossaries whose file names are longer
                ' than four characters.
                gloAddToCritical = CheckBox1.Visible And CheckBox1.Checked
                gloAddToAuxiliary = CheckBox2.Visible And CheckBox2.Checked
                If gloAddToCritical Or gloAddToAuxiliary Then
                    str = TextBox1.Text
                    ' If a w1310 occurs after the first three characters, everything up to and
                    ' including it is dropped, and the rest of TextBox1 becomes the note in
                    ' tuFields(2).
                    i = str.IndexOf(w1310, 3) + 1
                    If i > 0 Then str = wMid(str, i + 2)
                    trimWhiteSpaces(str)
                    tuFields(0) = TextBox2.Text.Trim
                    tuFields(1) = TextBox3.Text.Trim
                    tuFields(2) = str
                    If tuFields(0).Length > 1 And tuFields(1).Length > 0 Then Solnorix.addTermsToGlossary()
                End If
                ' thisEntry receives the target term even when no glossary was ticked, so the
                ' caller gets it either way.
                thisEntry = TextBox3.Text.Trim

            Case "setupMT"
                buildMT()

            Case "inputbox"
                thisEntry = wReplace(TextBox1.Text, w13, w1310)
                thisEntry = wReplace(thisEntry, w10, "")
        End Select
        blockEvents = False
        ' Me.Close still passes through filterTest_Closing, which cancels it if cancelClosing is
        ' set.
        If busformReturn <> 2 Then Me.Close()
    End Sub

    ''' <summary>
    ''' Rebuilds mtProperties(mtChannel).mtDef from scratch out of the setupMT controls, as a chain
    ''' of [name=value] fields: active, id, json, url, session, header, post, key, prompt, timeout
    ''' and tags, in that order. redrawFilter reads the same fields back with findIniParam.
    ''' </summary>
    Public Sub buildMT()
        ' This XX:Custom test looks at the definition before it is overwritten, so an entry whose
        ' stored definition contains XX:Custom is always saved as inactive.
        If CheckBox1.Checked And mtProperties(mtChannel).mtDef.IndexOf("XX:Custom", 0, System.StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
            mtProperties(mtChannel).mtDef = "[active=yes]"
        Else
            mtProperties(mtChannel).mtDef = "[active=no]"
        End If
        Dim thebox As String = ""
        For j As Integer = 1 To 8
            ' Boxes are looked up by name, so TextBox1 to TextBox8 must sit directly in the form's
            ' Controls collection.
            thebox = Controls("TextBox" & j).Text

            ' Boxes 4, 5, 6 and 8 can hold several lines. Line breaks are flattened to a literal
            ' \n, and square brackets become &#91; and &#93; so the value cannot close its
            ' [field=...] early. convertLinesInTextBox reverses this on the next redraw.
            If "4568".IndexOf(CStr(j)) > -1 Then
                thebox = wReplace(thebox, w10, "")
                thebox = wReplace(thebox, w13, "\n")
                ListReplace(thebox, "[:&#91;,]:&#93;")
            End If
            ' The JSON key and URL boxes get the same bracket escaping.
            If "23".IndexOf(CStr(j)) > -1 Then ListReplace(thebox, "[:&#91;,]:&#93;")
            If thebox Is Nothing Then thebox = ""
            Select Case j
                Case 1 : mtProperties(mtChannel).mtDef &= "[id=" & thebox & "]"
                Case 2 : mtProperties(mtChannel).mtDef &= "[json=" & thebox & "]"
                Case 3
                    If thebox.IndexOf("http://", System.StringComparison.OrdinalIgnoreCase) + 1 = 0 _
                    And thebox.IndexOf("https://", System.StringComparison.OrdinalIgnoreCase) + 1 = 0 _
                    And mtProperties(mtChannel).mtDef.IndexOf("XX:Custom", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
                        thebox = "Use this line to set up a new custom MT engine"
                    End If
                    mtProperties(mtChannel).mtDef &= "[url=" & thebox & "]"
                Case 4 : mtProperties(mtChannel).mtDef &= "[session=" & thebox & "]"
                Case 5 : mtProperties(mtChannel).mtDef &= "[header=" & thebox & "]"
                Case 6 : mtProperties(mtChannel).mtDef &= "[post=" & thebox & "]"
                Case 7 : mtProperties(mtChannel).mtDef &= "[key=" & thebox & "]"
                Case 8 : mtProperties(mtChannel).mtDef &= "[prompt=" & thebox & "]"
            End Select
        Next
        ' ComboBox1 entries such as " 5s" are three characters long; anything shorter than two
        ' characters falls back to 10s.
        thebox = ComboBox1.Text
        If thebox.Length < 2 Then thebox = "10s"
        mtProperties(mtChannel).mtDef &= "[timeout=" & thebox & "]"
        ' catTagSetup keeps the chosen index so that redrawFilter can tell HTML (0) from XML (1),
        ' which share one placeholder. Index 3, the custom entry, leaves mtTagPlaceHolder as
        ' tagSetupChanged set it.
        catTagSetup = ComboBox2.SelectedIndex
        Select Case catTagSetup
            Case 0, 1 : mtProperties(mtChannel).mtTagPlaceHolder = "<img src='#'>"
            Case 2 : mtProperties(mtChannel).mtTagPlaceHolder = "(Q#Q)"
            Case 4 : mtProperties(mtChannel).mtTagPlaceHolder = "ignore"
        End Select
        ' The placeholder gets the same bracket escaping as the boxes, because it is also written
        ' inside [tags=...].
        ListReplace(mtProperties(mtChannel).mtTagPlaceHolder, "[:&#91;,]:&#93;")
        mtProperties(mtChannel).mtDef &= "[tags=" & mtProperties(mtChannel).mtTagPlaceHolder & "]"
    End Sub

    Public Sub ShowLicense()
        Dim licenseText As String = ""
        licenseText = "All Rights Reserved~~" & ptCopyright
        licenseText &= "~~Free for personal use by self-employed/freelance translators and linguists. Contact licensing@vendor.example for corporate or institutional uses.~~"
        licenseText &= "The software is provided ""as is"", without warranty of any kind, express or implied, including but not limited to the warranties of merchantability, fitness for a particular purpose and noninfringement. In no event shall the authors or copyright holders be liable for any claim, damages or other liability, whether in an action of contract, tort or otherwise, arising from, out of or in connection with the software or the use or other dealings in the software."
        WfMessageBox(licenseText, 0, "License")
    End Sub

    ''' <summary>
    ''' Serialises the glossary list to text: a header from makeTXTheader and a w1310, then one line
    ''' per row in which every column, the last one included, is followed by w09.
    ''' </summary>
    Public Function getListViewGloAsString() As String
        Dim Zm As String
        Dim br As Integer = fnPtr(fileChannel, 6)
        Dim rowCount, j, k, Zj As Integer

        ' makeTXTheader is called with fnPtr(fileChannel, 6) set to 1, and the previous value is
        ' restored right after, so the setting changes only for the header.
        fnPtr(fileChannel, 6) = 1
        Dim Zi As String = makeTXTheader() & w1310
        fnPtr(fileChannel, 6) = br
        ' An empty list returns an empty string and drops the header built above.
        If ListViewGlo.Items.Count < 1 Then Return ""

        With ListViewGlo
            rowCount = .Items.Count - 1
            For j = 0 To rowCount
                Zm = .Items.Item(j).Text
                ' Rows whose first column holds "!Solnorix" are left out of the saved text.
                If Zm.IndexOf("!Solnorix") = -1 Then
                    Zi = Zi & Zm & w09
                    For k = 1 To .Items.Item(j).SubItems.Count - 1
                        Zm = .Items.Item(j).SubItems.Item(k).Text
                        Zi = Zi & Zm & w09
                    Next
                    Zi = Zi & w1310
                    ' rowCount > 0 avoids dividing by zero for a one-row list. Example: j = 33
                    ' with rowCount 99 shows 33%.
                    If j Mod 11 = 0 And rowCount > 0 Then
                        Zj = CInt(j / rowCount * 100)
                        Me.Text = "Saving glossary " & Zj & "%"
                    End If
                End If
            Next
        End With

        Return Zi
    End Function

    ''' <summary>
    ''' Button3's role changes with the mode: help in glossary, Cancel in newEntry, align and fonts,
    ''' Skip in confirm, Test in setupMT, License in about, and Reset in AIterminology.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim i As Integer
        Dim s9 As String = ""
        Select Case filterDialog
            Case "glossary"
                ' The help uses markup read by showHelp; its example shows one source entry split
                ' at its comma into two entries with the same target.
                s9 = "Paste content copied from an external columned source: spreadsheet, wordprocessor table, tab-delimited TXT file, etc.<br>1st column = source terms, 2nd column = target terms, other columns are descriptions."
                s9 &= "<br>Edit data in the textbox if needed, then click """ & "<i>Preview</i>" & """. Save. Done!"
                s9 &= "<ul><li>Punctuation Like <big><b>, ; : |</b></big> in the source entry is a separator, creating another entry, with the same target term. For example:"
                s9 &= "<br>§ùùAMAZING, INCREDIBLE£ùù&gt;ùù§INCROYABLE£~produces:<br>" & _
                        "§ùùAMAZING£ùù>ùù§INCROYABLE£<br>" & _
                        "§ùùINCREDIBLE£ùù&gt;ùù§INCROYABLE£<br>" & _
                        "ù</li>"
                s9 &= "<li>Source words can have an ending asterisk:<br>" & _
                        "ùù§INCREDIBL*£ùùmatches" & _
                        "ùù§INCREDIBLE, INCREDIBLY£, etc.<br> ù</li>"
                s9 &= "<li>The first line may be a header - ignore it (but deletion is not a problem).</li></ul>"
                showHelp(-1, "Adding raw client terminology", s9)
            Case "newEntry", "align"
                ' These are the same values Button2_Click sets for Cancel in the modes it handles.
                busformReturn = 2
                modelessFormRunning = 0
                Me.Close()
            Case "confirm"
                ' 7 tells Skip apart from Replace and Replace all, which both return 1, the latter
                ' with findReplaceAll raised.
                busformReturn = 7
                Me.Close()
            Case "setupMT"
                ' Test builds the definition from the current, unsaved field values and runs
                ' mtThisSegment with it; mtChannel is kept in i and put back after buildMT.
                i = mtChannel
                buildMT()
                mtChannel = i
                mtThisSegment()
            Case "about"
                ShowLicense()
            Case "AIterminology"
                ' Under catMinimalSetup both values are cleared without asking; otherwise each
                ' reset is confirmed separately.
                If Not catMinimalSetup Then
                    If WfMessageBox("Reset the generic prompt?", 4, "+Tools") = 6 Then theGeneralPrompt = ""
                    If WfMessageBox("Reset the context?", 4, "+Tools") = 6 Then theContext = ""
                Else
                    theGeneralPrompt = ""
                    theContext = ""
                End If
                ' The prompt is rebuilt with setThisPrompt, and busformReturn 7 with skipAIform =
                ' False goes back to the caller.
                setThisPrompt(True)
                busformReturn = 7
                skipAIform = False
                Me.Close()
            Case "fonts"
                busformReturn = 2
                modelessFormRunning = 0
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Only the listed modes report busformReturn 2 and clear modelessFormRunning; other modes
    ''' close without touching them, keeping whatever was set before.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Select Case filterDialog
            Case "align", "glossary", "connectWFR", "inputbox", "confirm", "AIterminology"
                busformReturn = 2
                modelessFormRunning = 0
        End Select
        Me.Close()
    End Sub

    Private Sub Label3_Click(sender As Object, e As EventArgs) Handles Label3.Click
        If filterDialog = "about" Then openProcess(homeDocUrl)
    End Sub

    ''' <summary>
    ''' Lays out the form for the current filterDialog mode: size and position, control texts and
    ''' initial values. Most modes end by giving focus through filterSetFocusToControl and lowering
    ''' blockEvents, while fonts and the splash exit early. It also sets cancelClosing, so the first
    ''' close request after a redraw is cancelled by filterTest_Closing.
    ''' </summary>
    Public Sub redrawFilter()
        Dim s9, fontList As String
        Dim j, k, i, l, li As Integer
        l = 0
        k = 0
        j = 0
        s9 = ""
        fontList = ""
        ' With a UI font set, resetControls runs before the layout; later redraws, such as the one
        ' in tagSetupChanged, pass through here again.
        If Not uiFont Is Nothing Then resetControls(Me, True)

        cancelClosing = True
        If filterDialog Is Nothing Then filterDialog = ""
        currentFormFocus = "filterTest"
        Label3.Cursor = Cursors.Default

        Select Case filterDialog
            Case "fonts"
                Me.Height = reZoom(410)
                Me.Width = reZoom(400)
                Me.Text = "Set font for " & tuFields(2)
                Dim installedFontCollection As New InstalledFontCollection
                ' j keeps the index of the family that areStringsEqual reports equal to
                ' tuFields(1), and stays 0 when none matches, so the first font is then picked.
                For Each family As FontFamily In installedFontCollection.Families
                    fontList &= family.Name & "|"
                    If areStringsEqual(family.Name, tuFields(1), 1) = 0 Then j = l
                    l += 1
                Next
                ListViewGlo.HeaderStyle = ColumnHeaderStyle.None
                l = ClientSize.Height - reZoom(26)
                setCtrl(ListViewGlo, -12, -12, -180, l)
                ListViewGlo.Items.Clear()
                ' fontList holds the family names joined by |, in the same order as the loop
                ' above, so j indexes the matching row.
                populateListView(ListViewGlo, fontList)
                l = ClientSize.Width - reZoom(210)
                fontList = ""
                setCtrl(Label1, -12, -200, 180, 300, fontList)
                myMessageBox(Me, Label1, Button1, Button2, Button3, "&OK", "", "&Cancel")
                l = Button1.Top - reZoom(46)
                setCtrl(TextBox1, l, ClientSize.Width - reZoom(62), -50, 32, tuFields(0))
                setCtrl(Label2, l + 1, TextBox1.Left - 100, 90, 23, "Size:")
                Label2.TextAlign = ContentAlignment.MiddleRight
                ListViewGlo.MultiSelect = False
                ' currentFont records j; filterTest_Shown selects that row and scrolls to it once
                ' the form is visible.
                If j < ListViewGlo.Items.Count Then
                    refreshFont()
                    ListViewGlo.Select()
                    ListViewGlo.SelectedItems.Clear()
                    currentFont = j
                End If
                ' This branch returns before the end of redrawFilter, so it lowers blockEvents
                ' itself and skips filterSetFocusToControl.
                blockEvents = False
                Exit Sub
            Case "glossary"
                ListViewGlo.Items.Clear()
                Me.Text = "(Copy, then) Paste terminology from the clipboard"
                Me.Height = Solnorix.Height - reZoom(20)
                Me.Width = Solnorix.Width - reZoom(20)
                Me.Top = Solnorix.Top + reZoom(10)
                Me.Left = Solnorix.Left + reZoom(10)
                TextBox1.Multiline = True
                TextBox1.ScrollBars = ScrollBars.Both
                ' l is half of the width left after the margins; the text box and the preview list
                ' share it side by side.
                l = CInt((ClientSize.Width - reZoom(60)) / 2)
                k = ClientSize.Height - reZoom(124)
                setCtrl(TextBox1, -40, -20, l, k, fontList)
                TextBox1.MaxLength = 500000
                setCtrl(Label1, -12, -20, TextBox1.Width, -31, "Paste terminology content here. Edit as needed.", "", -1)
                Label1.AutoSize = True
                setCtrl(ListViewGlo, -40, l + reZoom(40), l, k)
                setCtrl(Button3, -6, TextBox1.Left + TextBox1.Width - 40, 40, 29, "?")
                setCtrl(Button5, -6, l + reZoom(40), 90, 29, "Preview")
                l = ClientSize.Height - reZoom(40)
                setCtrl(Button1, l, ClientSize.Width - reZoom(210), -190, -30, "Save as previewed")
                setCtrl(Button2, l, ClientSize.Width - reZoom(320), -90, -30, "Cancel")
                ' The list needs at least six columns: three at 28% each for source, target and
                ' the first description, then three at 5%. convertTextToGlossary fills up to six
                ' values per row.
                For j = 0 To 5
                    Select Case j
                        Case 0 To 2 : ListViewGlo.Columns.Item(j).Width = CInt(ListViewGlo.Width * 0.28)
                        Case 3 To 5 : ListViewGlo.Columns.Item(j).Width = CInt(ListViewGlo.Width * 0.05)
                    End Select
                Next
                ListViewGlo.HeaderStyle = ColumnHeaderStyle.Clickable
                ' Save, Preview and the list stay hidden until TextBox1 holds two or more
                ' characters; TextBox1_KeyUp and TextBox1_MouseUp reveal them.
                If TextBox1.Text.Length < 2 Then
                    Button1.Visible = False : Button5.Visible = False : ListViewGlo.Visible = False
                End If
                setCtrl(Label3, ListViewGlo.Top + ListViewGlo.Height + 10, -20, Button2.Left - 24, -31, "Use " & ctrlKey & "+Tab to insert a tabulator.")
                setCtrl(Label2, Button1.Top + 2, -20, Button2.Left - 24, -31, "File: " & getGlossaryFileName)
            Case "align"
                ' Empty languages fall back to the user's defaults; makeShortLang is called before
                ' b2SrcLng and b2TrgLng are read for the default TM name below.
                If flObject(fileChannel).bSourceLang.Length < 1 Then flObject(fileChannel).bSourceLang = userSourceLang
                If flObject(fileChannel).bTargetLang.Length < 1 Then flObject(fileChannel).bTargetLang = userTargetLang
                makeShortLang()
                Me.Text = "+Tools Aligner"
                Me.Height = Solnorix.Height - reZoom(20)
                Me.Width = Solnorix.Width - reZoom(20)
                Me.Top = Solnorix.Top + reZoom(10)
                Me.Left = Solnorix.Left + reZoom(10)
                ' The placeholder is recognised elsewhere by the fragment "um of 1 million
                ' characters": TextBox_TextChanged counts it as zero characters and the MouseUp
                ' handlers clear it with resetTextbox. Changing this wording means changing those
                ' checks too.
                s9 = "Paste source text here.~~Please paste a minimum of 1,000 characters, a maximum of 1 million characters (approx. 1 to 500 pages)."
                s9 = wReplace(s9, "~", w1310)
                l = reZoom(40)
                k = CInt((ClientSize.Width - reZoom(60)) / 2)
                TextBox3.Multiline = True
                TextBox4.Multiline = True
                TextBox3.WordWrap = alignWrap
                TextBox4.WordWrap = alignWrap
                TextBox3.ScrollBars = ScrollBars.Both
                setCtrl(TextBox3, l, -20, k, ClientSize.Height - l - reZoom(50), s9)
                setCtrl(TextBox3, l, -20, k, ClientSize.Height - l - reZoom(50), s9)
                TextBox3.MaxLength = 500000
                s9 = wReplace(s9, "source", "target")
                setCtrl(TextBox4, l, k + reZoom(40), k, ClientSize.Height - l - reZoom(50), s9)
                TextBox4.ScrollBars = ScrollBars.Both
                TextBox4.MaxLength = 500000

                setCtrl(Label1, -12, -20, -180, -31, "Source language ")
                Label1.AutoSize = True
                setCtrl(TextBox1, -10, Label1.Width + reZoom(20), -70, -31, flObject(fileChannel).bSourceLang)
                setCtrl(Label2, -12, k + reZoom(40), 180, 31, "Target language ")
                Label2.AutoSize = True
                setCtrl(TextBox2, -10, k + Label2.Width + reZoom(40), -70, -31, flObject(fileChannel).bTargetLang)

                l = TextBox3.Top + TextBox3.Height + reZoom(10)
                setCtrl(Button1, l, ClientSize.Width - reZoom(120), -90, -30, "Align")
                setCtrl(Button2, l, ClientSize.Width - reZoom(220), -90, -30, "Cancel")
                setCtrl(Label5, l + reZoom(3), -12, -100, -31, "Aligned TM name:")
                Label5.AutoSize = True
                ' The default TM name is ALIGN_, the two short codes joined by 2, then month, day
                ' and 12-hour time, and .txt.
                s9 = "ALIGN_" & flObject(fileChannel).b2SrcLng & "2" & flObject(fileChannel).b2TrgLng & Date.Now.ToString("_MMddhhmm") & ".txt"
                setCtrl(TextBox6, l, Label5.Left + Label5.Width + reZoom(10), -270, -31, s9)

                i = TextBox6.Left + TextBox6.Width + reZoom(120)
                setCtrl(CheckBox1, l + reZoom(3), i, -100, -31, "Wrap")
                CheckBox1.Checked = alignWrap
                setCtrl(CheckBox2, l + reZoom(3), i + 120, -300, -31, "Content is parallel", "Is the target text a translation of the source, without much added or subtracted content?")
                CheckBox2.Checked = alignIsParallel
                ' Under the debugger in a matching application directory, sample texts and codes
                ' are preloaded; otherwise both text boxes get the grey bold placeholder look that
                ' resetTextbox undoes later.
                If isDebugger And applicationDir.IndexOf("\devuser\", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
                    readFileIntoString("c:\work\DIRECTIVE 2010_EN.txt", s9)
                    TextBox3.Text = s9
                    readFileIntoString("c:\work\DIRECTIVE 2010_DE.txt", s9)
                    TextBox4.Text = s9
                    TextBox1.Text = "en"
                    TextBox2.Text = "de"
                    TextBox5.Text = "debuggeR"
                    TextBox6.Text = "TEST-ALIGN.txt"
                Else
                    TextBox3.ForeColor = concordanceGrayColor
                    TextBox3.Font = New Drawing.Font(gridFontName, gridFontSize, FontStyle.Bold)
                    TextBox4.ForeColor = concordanceGrayColor
                    TextBox4.Font = New Drawing.Font(gridFontName, gridFontSize, FontStyle.Bold)
                End If
                TextBox1.Focus()
            Case "newEntry"
                Me.Height = reZoom(350)
                Me.Width = reZoom(550)

                Me.Top = Solnorix.Top + reZoom(120)
                Me.Left = Solnorix.Left + reZoom(120)
                Me.Text = "Adding an entry to the glossary"
                l = CInt((ClientSize.Width - reZoom(30)) / 2)
                setCtrl(TextBox1, -30, -10, l, reZoom(23), tuFields(0).Trim)
                setCtrl(TextBox2, -30, l + reZoom(20), l, reZoom(23), tuFields(1).Trim)
                setCtrl(Label1, -10, -10, l, reZoom(23), "Source")
                setCtrl(Label2, -10, TextBox2.Left, l, reZoom(23), "Target")

                l = TextBox1.Top + TextBox1.Height + reZoom(10)
                setCtrl(Label3, l, -10, -90, -23, "Note", "A note describing the glossary entry, if applicable.")
                li = ClientSize.Width - reZoom(20)
                TextBox3.Multiline = True
                setCtrl(TextBox3, l + Label3.Height, -10, li, reZoom(90), tuFields(2))

                l = TextBox3.Top + TextBox3.Height + reZoom(40)
                li = CInt((ClientSize.Width - reZoom(40)) / 3)
                setCtrl(TextBox4, l, -10, li, reZoom(23), tuFields(3))
                ' Extends tuFields to seven slots before tuFields(4) and tuFields(5) are read;
                ' tuFields(3), read above, must already exist.
                If tuFields.Length <= 5 Then ReDim Preserve tuFields(6)

                setCtrl(TextBox5, l, TextBox4.Left + TextBox4.Width + reZoom(10), li, reZoom(23), tuFields(4))
                setCtrl(TextBox6, l, TextBox5.Left + TextBox5.Width + reZoom(10) - 1, li, reZoom(23), tuFields(5))

                s9 = "Optional field for custom meta-tag or code"
                setCtrl(Label4, l - reZoom(23), -10, li, reZoom(23), "F1", s9)
                setCtrl(Label5, l - reZoom(23), TextBox5.Left, li, reZoom(23), "F2", s9)
                setCtrl(Label6, l - reZoom(23), TextBox6.Left, li, reZoom(23), "F3", s9)
                myMessageBox(Me, Label1, Button1, Button2, Button3, "&OK", "", "&Cancel")
                l = Button1.Top + 3
                If Not catMinimalSetup Then
                    setCtrl(Label7, l - 25, -10, li, reZoom(23), "Add to the following glossaries:")
                    Label7.AutoSize = True

                    ' Each glossary checkbox is enabled only when its file name is longer than
                    ' four characters and the matching user flag is set; Button1_Click ignores
                    ' disabled ones.
                    setCtrl(CheckBox1, l, -10, li, reZoom(23), "critical")
                    CheckBox1.AutoSize = True
                    CheckBox1.Checked = gloAddToCritical
                    CheckBox1.Enabled = catGlossaryFile(0).Length > 4 And userUsesGlo1

                    setCtrl(CheckBox2, l, CheckBox1.Left + CheckBox1.Width + reZoom(16), li, reZoom(23), "auxiliary")
                    CheckBox2.AutoSize = True
                    CheckBox2.Checked = gloAddToAuxiliary
                    CheckBox2.Enabled = catGlossaryFile(1).Length > 4 And userUsesGlo2

                    setCtrl(CheckBox3, l, CheckBox2.Left + CheckBox2.Width + reZoom(16), li, reZoom(23), "remote")
                    CheckBox3.AutoSize = True
                    CheckBox3.Checked = gloAddToRemote
                    CheckBox3.Enabled = userUsesRemoteGlossary
                Else
                    ' Under catMinimalSetup no checkboxes are shown, and the critical glossary is
                    ' chosen whenever its file name is set.
                    whichGlo = 0
                    If catGlossaryFile(0).Length > 4 Then gloAddToCritical = True
                End If
            Case "AIterminology"
                Me.Text = "AI-driven terminology"
                Me.Width = reZoom(500)
                Me.Height = reZoom(394)
                li = ClientSize.Width - reZoom(20)
                l = ClientSize.Height - reZoom(140)
                setCtrl(TextBox1, -10, -10, li, l, thisEntry)
                TextBox1.Multiline = True
                TextBox1.ScrollBars = ScrollBars.Both

                li = TextBox1.Top + TextBox1.Height + reZoom(20)
                setCtrl(Label2, li, -10, 90, -20, "Source")
                k = CInt(TextBox1.Width / 2) - reZoom(10)
                setCtrl(TextBox2, li + reZoom(23), -10, k, -32, catClipText)
                k = TextBox2.Left + TextBox2.Width + reZoom(20)
                setCtrl(Label3, li, k, 250, -20, "Target (select above or type)")
                li += reZoom(23)
                setCtrl(TextBox3, li, k, TextBox2.Width, -32)
                TextBox2.BringToFront()
                TextBox3.BringToFront()

                li = ClientSize.Height - reZoom(40)
                setCtrl(Button2, li, ClientSize.Width - reZoom(50), -40, -32, "OK")
                setCtrl(Button1, li, Button2.Left - reZoom(70), -60, -32, "Paste", "Paste target term into target segment")
                setCtrl(Button3, li, Button1.Left - reZoom(70), -60, -32, "Reset", "Reset context & prompt, try again")

                ' k = 1 when the auxiliary checkbox is placed; otherwise the critical checkbox
                ' sits 8 units lower.
                k = 0
                If catGlossaryFile(1).Length > 4 And Not catMinimalSetup Then
                    setCtrl(CheckBox2, li + 18, -10, 180, -23, "Add to auxiliary glossary")
                    k = 1
                End If

                If catGlossaryFile(0).Length > 4 Then
                    If k = 0 Then li = li + 8
                    setCtrl(CheckBox1, li - 4, -10, 180, -23, "Add to critical glossary")
                End If

                ' li ends as the 1-based position of the third w34 in thisEntry, and k as that of
                ' the fourth. The text strictly between them is selected in TextBox1 and copied to
                ' TextBox3 as the proposed target. Example: marks at 0-based 2, 5, 9 and 14 give
                ' li = 10, k = 15 and a 4-character target starting at index 10.
                li = thisEntry.IndexOf(w34) + 1
                If li > 0 Then li = thisEntry.IndexOf(w34, li + 2 - 1) + 1
                If li > 0 Then li = thisEntry.IndexOf(w34, li + 2 - 1) + 1
                If li > 0 Then
                    TextBox1.SelectionStart = li
                    k = thisEntry.IndexOf(w34, li + 2 - 1) + 1
                    ' k > li + 1 requires at least one character between the two marks.
                    If k > li + 1 Then
                        TextBox1.SelectionLength = k - li
                        ' blockEvents keeps TextBox_TextChanged from reacting to the TextBox3
                        ' write; the end of redrawFilter lowers it again.
                        blockEvents = True
                        TextBox3.Text = wMid(thisEntry, li + 1, k - li - 1)
                        TextBox1.Focus()
                    End If
                End If
            Case "setupMT"
                Me.Width = reZoom(800)
                Me.Top = 80
                Me.Left = Solnorix.Left + reZoom(100)
                If Not isDebugger Then
                    ' Outside the debugger, the stored definition itself is rewritten with
                    ' {apiKey} in place of the value of microsoftKey, so a later buildMT saves the
                    ' masked form that the boxes show.
                    For j = 0 To 19
                        ReplaceIfFound(mtProperties(mtChannel).mtDef, microsoftKey, "{apiKey}")
                    Next
                End If
                j = reZoom(10)
                setCtrl(Label1, j, -9, -180, -23, "Name:", "format: 2-letter abbreviation, colon, friendly name (short)")
                Label1.AutoSize = True
                s9 = findIniParam(mtProperties(mtChannel).mtDef, "[id=", "]")
                setCtrl(TextBox1, j + reZoom(20), -10, -180, -29, s9)
                TextBox1.Multiline = False
                s9 = findIniParam(mtProperties(mtChannel).mtDef, "[json=", "]")
                s9 = wReplace(s9, "&#91;", "[")
                s9 = wReplace(s9, "&#93;", "]")
                i = TextBox1.Left + TextBox1.Width + reZoom(20)
                setCtrl(Label2, j, i - 1, -180, -23, "JSON result key:", "This is used to spot the translation in the data returned by MT")
                Label2.AutoSize = True
                setCtrl(TextBox2, j + reZoom(20), i, -180, -29, s9)

                i = TextBox2.Left + TextBox2.Width + reZoom(20)
                setCtrl(Label8, j, i, -80, -20, "Timeout:", "5 to 60 seconds")
                Label8.AutoSize = True
                setCtrl(ComboBox1, j + reZoom(20), i, -80, -29)
                populateComboBox(ComboBox1, " 5s|10s|15s|20s|30s|45s|60s|")
                s9 = findIniParam(mtProperties(mtChannel).mtDef, "[timeout=", "]")
                If s9 = "" Then s9 = "10s"
                ' Each list entry is four characters wide, so the 1-based match divided by 4 and
                ' rounded gives the index: 10s at 5 gives 1, 60s at 25 gives 6, and no match gives
                ' 0, the " 5s" entry.
                i = " 5s|10s|15s|20s|30s|45s|60s|".IndexOf(s9) + 1
                ComboBox1.SelectedIndex = CInt(i / 4)

                i = ComboBox1.Left + ComboBox1.Width + reZoom(20)
                setCtrl(Label9, j, i - 1, -180, -23, "Tag handling      🛈", "How to pass tags to the MT engine")
                Label9.AutoSize = True

                ' The index follows the placeholder: <img gives 0 or 1 depending on catTagSetup,
                ' (Q# gives 2, ignore gives 4, and anything else gives 3, whose entry shows the
                ' custom placeholder itself instead of Custom.
                i = -1
                s9 = "Custom"
                If mtProperties(mtChannel).mtTagPlaceHolder.IndexOf("<img") > -1 Then
                    If catTagSetup = 1 Then
                        i = 1
                    Else
                        i = 0
                    End If
                End If
                If mtProperties(mtChannel).mtTagPlaceHolder.IndexOf("(Q#") > -1 Then i = 2
                If mtProperties(mtChannel).mtTagPlaceHolder.IndexOf("ignore") > -1 Then i = 4
                If i = -1 Then i = 3
                If i = 3 Then s9 = mtProperties(mtChannel).mtTagPlaceHolder
                populateComboBox(ComboBox2, "HTML|XML|Text|" & s9 & "|Ignore|")
                setCtrl(ComboBox2, ComboBox1.Top, Label9.Left, -120, -29)
                ComboBox2.SelectedIndex = i

                i = ComboBox2.Left + ComboBox2.Width + reZoom(20)
                setCtrl(CheckBox1, j + reZoom(29), i, -160, -29, "Active", "This MT engine is active")
                CheckBox1.Checked = mtProperties(mtChannel).mtDef.IndexOf("[active=yes]", 0, System.StringComparison.OrdinalIgnoreCase) > -1
                j = j + reZoom(58)
                setCtrl(Label3, j, -10, ClientSize.Width - reZoom(20), -23, "URL: ")
                Label3.AutoSize = True
                s9 = findIniParam(mtProperties(mtChannel).mtDef, "[url=", "]")
                s9 = wReplace(s9, "&#91;", "[")
                s9 = wReplace(s9, "&#93;", "]")
                setCtrl(TextBox3, j + reZoom(21), -10, ClientSize.Width - reZoom(20), -29, s9)

                j = j + reZoom(56)
                i = CInt((ClientSize.Width - reZoom(40)) / 2)
                setCtrl(Label4, j, -10, i, reZoom(23), "Session headers:", "These headers are sent only once, when opening a session")
                Label4.AutoSize = True
                s9 = findIniParam(mtProperties(mtChannel).mtDef, "[session=", "]")
                setCtrl(TextBox4, j + reZoom(21), -10, i, -59, s9)
                TextBox4.Multiline = True
                convertLinesInTextBox(TextBox4)

                setCtrl(Label5, j, i + reZoom(20), i, -23, "Request headers:", "These headers are sent with every request")
                Label5.AutoSize = True
                s9 = findIniParam(mtProperties(mtChannel).mtDef, "[header=", "]")
                setCtrl(TextBox5, j + reZoom(21), i + reZoom(20), i + reZoom(10), -59, s9)
                TextBox5.Multiline = True
                convertLinesInTextBox(TextBox5)

                j = j + TextBox5.Height + reZoom(30)
                setCtrl(Label6, j, -10, ClientSize.Width - reZoom(20), -23, "POST:", "Data to POST (if empty, HTTP uses a GET method).")
                Label6.AutoSize = True
                s9 = findIniParam(mtProperties(mtChannel).mtDef, "[post=", "]")
                setCtrl(TextBox6, j + reZoom(21), -10, ClientSize.Width - reZoom(20), -59, s9)
                TextBox6.Multiline = True
                convertLinesInTextBox(TextBox6)
                j = j + TextBox6.Height + reZoom(30)

                ' s9 still holds the POST data here: the prompt box appears, and the form grows,
                ' only when that data contains {prompt}. A blank or one-character prompt gets a
                ' default text.
                If s9.IndexOf("{prompt}", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
                    s9 = findIniParam(mtProperties(mtChannel).mtDef, "[prompt=", "]")
                    setCtrl(Label10, j, -10, ClientSize.Width - reZoom(20), -23, "Prompt:", "This will replace the generic {prompt} in the POSTed data for AI submission")
                    If s9.Trim.Length < 2 Then s9 = "Professionally translate the following HTML text from {sl} to {tl}: {ss}"
                    TextBox8.Multiline = True
                    setCtrl(TextBox8, j + reZoom(20), reZoom(10), ClientSize.Width - reZoom(20), -59, s9)
                    j = j + TextBox8.Height + reZoom(30)
                    Me.Height = reZoom(534)
                Else
                    Me.Height = reZoom(464)
                End If
                setCtrl(Label7, j, -10, ClientSize.Width - reZoom(20), -23, "API key:", "This key is provided by your MT provider, not Solnorix.")
                Label7.AutoSize = True
                s9 = findIniParam(mtProperties(mtChannel).mtDef, "[key=", "]")
                setCtrl(TextBox7, j + reZoom(21), reZoom(10), ClientSize.Width - reZoom(20), -29, s9)
                ' The API key is masked; TextBox7_Enter unmasks it while the box has focus, and
                ' TextBox7_Leave masks it again.
                TextBox7.PasswordChar = "*"c

                j = ClientSize.Height - reZoom(48)
                setCtrl(Button1, j, ClientSize.Width - reZoom(70), -60, -30, "OK")
                setCtrl(Button2, j, ClientSize.Width - reZoom(170), -90, -30, "Cancel")
                setCtrl(Button3, j, -10, -80, -30, "Test")
                setCtrl(Button4, j, -100, -90, -30, "Reset", "Reset this MT setup to its default value?~~(the API key is preserved)")

            Case "about"
                Me.Width = reZoom(290)
                ' The top 256 pixels hold the image in Label8, and the labels below are placed at
                ' fixed offsets from it.
                Me.Height = reZoom(214) + 256
                Me.Text = "About +Tools"
                Label8.Image = My.Resources.PlusTools
                Label8.ImageAlign = ContentAlignment.TopCenter
                l = CInt((ClientSize.Width - Label8.Width) / 2)
                setCtrl(Label8, 0, 0, ClientSize.Width, 256)
                Label4.Font = gridFont
                Label4.TextAlign = ContentAlignment.MiddleCenter
                setCtrl(Label4, 256, 0, ClientSize.Width, -40, "Solnorix +Tools")
                s9 = "Version 0.9.7.4, All Rights Reserved" & w1310 & ptCopyright

                setCtrl(Label2, 294, 0, ClientSize.Width, -50, s9)
                Label2.TextAlign = ContentAlignment.MiddleCenter
                ' The version text uses a font one point smaller than uiFont, or two points
                ' smaller when gridFontSize is above 13.
                If gridFontSize > 13 Then l = CInt(uiFont.Size - 2) Else l = CInt(uiFont.Size - 1)
                Label2.Font = New Drawing.Font(gridFontName, l, FontStyle.Regular)

                setCtrl(Label3, Label2.Top + Label2.Height, 0, Label2.Width, -23, "+Tools Documentation")
                Label3.Font = New Drawing.Font(gridFontName, uiFont.Size - 1, FontStyle.Underline)
                If currentTheme = 1 Then
                    Label3.ForeColor = Color.LightBlue
                Else
                    Label3.ForeColor = Color.DarkBlue
                End If
                Label3.Cursor = Cursors.Hand
                Label3.TextAlign = ContentAlignment.TopCenter

                l = CInt(ClientSize.Width / 2)
                setCtrl(Button1, ClientSize.Height - reZoom(42), l - reZoom(100), -90, -32, "&Close")
                setCtrl(Button3, ClientSize.Height - reZoom(42), l + reZoom(10), -90, -32, "License")
                Me.BackgroundImage = Nothing
            Case "confirm"
                Me.Height = reZoom(260)
                Me.Width = reZoom(560)
                ' The position saved by filterTest_Closing is reused only when both coordinates
                ' are nonzero.
                If filterTestPos.X <> 0 And filterTestPos.Y <> 0 Then
                    Me.Left = filterTestPos.X
                    Me.Top = filterTestPos.Y
                End If
                l = ClientSize.Width - reZoom(20)
                Me.Text = "Confirm replacement"
                setCtrl(Label1, 0, -10, l, -19, " Before replacement:")
                TextBox1.Multiline = True

                ' The spans between w01 and w02 and each w05 are removed, so both boxes show the
                ' text without them.
                s9 = foundFindText
                DeleteBetween(s9, w01, w02)
                ReplaceIfFound(s9, w05)
                trimWhiteSpaces(s9)
                setCtrl(TextBox1, -20, -10, l, -60, s9)

                setCtrl(Label2, -84, -10, l, -19, " After replacement:")
                TextBox2.Multiline = True
                s9 = foundReplacedText
                DeleteBetween(s9, w01, w02)
                ReplaceIfFound(s9, w05)
                trimWhiteSpaces(s9)
                setCtrl(TextBox2, -104, -10, l, -60, s9)
                TextBox2.Multiline = True

                l = ClientSize.Height - reZoom(40)
                i = ClientSize.Width
                setCtrl(Button1, l, i - reZoom(200), -90, -29, "Replace")
                setCtrl(Button2, l, i - reZoom(100), -90, -29, "Cancel")
                setCtrl(Button3, l, i - reZoom(300), -90, -29, "Skip")
                setCtrl(Button4, l, -12, -120, -29, "Replace all")
            ' Any other mode shows a borderless splash: black is the transparency key, so only the
            ' image shows, and the client area is sized to 256 by 256 by adding the border
            ' difference. It exits before focus handling and leaves blockEvents as the caller set
            ' it.
            Case Else
                Me.BackgroundImage = My.Resources.PlusTools
                Me.BackColor = Color.Black
                Me.TransparencyKey = Color.Black
                Me.ControlBox = False
                Me.Text = ""
                Me.FormBorderStyle = FormBorderStyle.None
                Me.Width = 256 + (Me.Width - ClientSize.Width)
                Me.Height = 256 + (Me.Height - ClientSize.Height)
                Me.BackgroundImageLayout = ImageLayout.None

                ' Refresh forces an immediate paint before the short wait.
                Me.Refresh()

                waitMilliSeconds(10)

                Exit Sub
        End Select
        filterSetFocusToControl()
        blockEvents = False
    End Sub

    Private Sub filterTest_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        InitializeComponent()
        If applicationIsClosing Then Exit Sub
        Application.EnableVisualStyles()
        blockEvents = True
        cancelClosing = True
        ' dialogFormBackColor(2) is scratch space: slot 0 holds slot 1's colour while redrawFilter
        ' runs and is restored afterwards, so only this first layout uses that colour.
        dialogFormBackColor(2) = dialogFormBackColor(0)
        dialogFormBackColor(0) = dialogFormBackColor(1)
        redrawFilter()
        dialogFormBackColor(0) = dialogFormBackColor(2)
        blockEvents = False
    End Sub

    Public Sub convertLinesInTextBox(theSender As TextBox)
        Dim theBox As String = theSender.Text.Trim
        ' This reverses the escaping done in buildMT. It turns &#91; and &#93; back into brackets,
        ' folds \r and doubled \n into one \n, then turns each \n into w1310 for display.
        ListReplace(theBox, "&#91;:[,&#93;:],\r:\n,\n\n:\n,\n:" & w1310)
        theSender.Text = theBox
    End Sub

    ''' <summary>
    ''' Chooses a control for keyboard focus. fonts focuses the list; newEntry stops at TextBox1
    ''' without selecting its text; other modes take the first visible and enabled of TextBox1,
    ''' TextBox2, CheckBox1 and Button1, selecting the text of a text box. Errors while focusing are
    ''' ignored.
    ''' </summary>
    Public Sub filterSetFocusToControl()
        If filterDialog.Length > 1 Then BringToFront()
        If filterDialog = "fonts" Then
            ActiveControl = ListViewGlo
            ListViewGlo.Focus()
            Exit Sub
        End If
        ' This is a substring test, so an empty filterDialog matches here too.
        If ",newEntry,".IndexOf(filterDialog) > -1 Then
            If TextBox1.Visible = True And TextBox1.Enabled = True Then
                ActiveControl = TextBox1
                Exit Sub
            End If
        End If
        Try
            If TextBox1.Visible = True And TextBox1.Enabled = True Then
                ActiveControl = TextBox1
                selectTextBox(TextBox1, False)
            ElseIf TextBox2.Visible = True And TextBox2.Enabled = True Then
                ActiveControl = TextBox2
                selectTextBox(TextBox2, False)
            ElseIf CheckBox1.Visible = True And CheckBox1.Enabled = True Then
                ActiveControl = CheckBox1
            ElseIf Button1.Visible = True And Button1.Enabled = True Then
                ActiveControl = Button1
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A mouse click raises both Click and MouseClick, so Button1_Click's close at its end and this
    ''' one both reach filterTest_Closing in about mode.
    ''' </summary>
    Private Sub Button1_MouseClick(sender As Object, e As MouseEventArgs) Handles Button1.MouseClick
        If filterDialog = "about" Then Me.Close()
    End Sub

    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        If blockEvents Then Exit Sub
        Select Case filterDialog
            Case "setupTM" : userUsesTM = CheckBox1.Checked
            Case "setupGlo" : userUsesGlo1 = CheckBox1.Checked
        End Select
    End Sub

    Private Sub TextBox7_Enter(sender As Object, e As EventArgs) Handles TextBox7.Enter
        If blockEvents Then Exit Sub
        ' Convert.ToChar(0) clears the mask so the key can be read while it is edited; this is
        ' skipped while blockEvents is raised.
        TextBox7.PasswordChar = Convert.ToChar(0)
    End Sub

    Private Sub TextBox7_Leave(sender As Object, e As EventArgs) Handles TextBox7.Leave
        TextBox7.PasswordChar = "*"c
    End Sub

    ''' <summary>
    ''' Each key in either align text box rebuilds the TM name and overwrites TextBox6. The language
    ''' boxes are reread only once the name already starts with ALIGNED_, so the first key press,
    ''' which replaces the ALIGN_ default, uses the languages stored earlier.
    ''' </summary>
    Private Sub TextBox_KeyUp(sender As Object, e As KeyEventArgs) Handles TextBox3.KeyUp, TextBox4.KeyUp
        If filterDialog = "align" Then
            If TextBox6.Text.IndexOf("ALIGNED_") + 1 = 1 Then
                flObject(fileChannel).bSourceLang = TextBox1.Text.Trim
                flObject(fileChannel).bTargetLang = TextBox2.Text.Trim
                makeShortLang()
            End If

            ' The name is ALIGNED_, the short source code, an underscore, the short target code,
            ' then _yyMMdd-hhmm with 12-hour time, and .txt.
            TextBox6.Text = "ALIGNED_" & flObject(fileChannel).b2SrcLng & "_" & flObject(fileChannel).b2TrgLng & Date.Now.ToString("_yyMMdd-hhmm") & ".txt"
        End If
    End Sub

    Private Sub TextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown, TextBox2.KeyDown
        Select Case filterDialog
            Case "glossary"
                ' When osType is 1, Ctrl+V or Alt+V replaces the whole of TextBox1 with the
                ' clipboard text instead of inserting at the caret.
                If osType = 1 And e.KeyCode = Keys.V Then
                    If e.Control Or e.Alt Then
                        TextBox1.Text = Clipboard.GetText()
                    End If
                End If
        End Select
    End Sub

    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged, TextBox2.TextChanged, TextBox3.TextChanged, TextBox4.TextChanged
        If blockEvents Then Exit Sub
        Dim w1, w2 As Integer
        Dim targetBox As TextBox = CType(sender, TextBox)
        ' blockEvents both skips changes made by code and, raised here, stops the writes below
        ' from re-entering this handler.
        blockEvents = True
        Select Case filterDialog
            Case "AIterminology"
                ' Of the four boxes handled, only TextBox1's name contains 1, so a selection in
                ' the AI answer is mirrored into the target box.
                If targetBox.Name.IndexOf("1") > -1 And TextBox1.SelectedText.Length > 0 Then
                    TextBox3.Text = TextBox1.SelectedText
                End If

            Case "align"
                ' Placeholder text counts as zero characters in the title.
                If TextBox3.Text.IndexOf("um of 1 million characters") > -1 Then
                    w1 = 0
                Else
                    w1 = TextBox3.TextLength
                End If
                If TextBox4.Text.IndexOf("um of 1 million characters") > -1 Then
                    w2 = 0
                Else
                    w2 = TextBox4.TextLength
                End If
                Me.Text = "+Tools Aligner   (" & w1 & " source characters ~ " & w2 & " target characters)"
        End Select
        blockEvents = False
    End Sub

    Private Sub filterTest_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        ' Cancels one close request and re-arms normal closing; the flag is set by Load,
        ' redrawFilter and the align checks.
        If cancelClosing Then
            e.Cancel = True
            cancelClosing = False
        Else
            ' On a real close, the position is saved for the next confirm dialog, and the form is
            ' marked as no longer running or focused.
            modelessFormRunning = 0
            filterTestPos.X = Me.Left
            filterTestPos.Y = Me.Top
            currentFormFocus = ""
        End If
    End Sub

    Private Sub TextBox1_MouseUp(sender As Object, e As MouseEventArgs) Handles TextBox1.MouseUp
        If blockEvents Then Exit Sub
        ' This clears the align placeholder in TextBox3 in any mode, as soon as TextBox1 is
        ' clicked.
        If TextBox3.Text.IndexOf("um of 1 million characters") > -1 Then
            resetTextbox(TextBox3)
        End If
        Select Case filterDialog
            Case "glossary"
                ' Clicking into the glossary text reveals Preview and the list but not Save, which
                ' appears after a preview or a key press.
                If Not Button1.Visible And TextBox1.Text.Length > 2 Then
                    Button5.Visible = True : ListViewGlo.Visible = True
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
    ''' Warns when the parallel checkbox seems wrong for the pasted texts. The combined length acts
    ''' as a cheap change marker: lengths of 1,500 and 1,600 followed by 1,600 and 1,500 both sum to
    ''' 3,100, so the second check is skipped.
    ''' </summary>
    Public Sub checkIfParallel()
        If lastParallelCheck = TextBox3.Text.Length + TextBox4.Text.Length Then
            Exit Sub
        Else
            lastParallelCheck = TextBox3.Text.Length + TextBox4.Text.Length
        End If
        ' Both texts need more than 200 characters here; areDocsParallel then applies its stricter
        ' size and line checks.
        If TextBox3.Text.Length > 200 And TextBox4.Text.Length > 200 Then
            Dim Zj As Boolean = areDocsParallel()
            Dim s9 As String = "It looks like the two documents have a parallel structure.~~If that's the case, consider checking the ""Content is parallel"" checkbox below."
            If Zj And Not alignIsParallel Then WfMessageBox(s9, 0, "+Tools")
            If Not Zj And alignIsParallel Then
                ' ListReplace turns the suggestion into its negative form for the case where the
                ' box is checked but the texts do not look parallel.
                ListReplace(s9, "looks:doesn't look,check:uncheck")
                WfMessageBox(s9, 0, "+Tools")
            End If
        End If
    End Sub

    Private Sub TextBox3_MouseUp(sender As Object, e As MouseEventArgs) Handles TextBox3.MouseUp
        If blockEvents Then Exit Sub
        If filterDialog = "align" Then
            If TextBox3.Text.IndexOf("um of 1 million characters") > -1 Then
                resetTextbox(TextBox3)
            End If
        End If
        ' Unlike TextBox4_MouseUp, this runs the parallel check in every mode, not only in align.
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
    ''' Undoes the grey bold placeholder style set in redrawFilter and empties the box.
    ''' </summary>
    Public Sub resetTextbox(theBox As TextBox)
        theBox.ForeColor = dialogInputForeColor
        theBox.Font = uiFont
        theBox.Text = ""
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        If filterDialog <> "glossary" Then Exit Sub
        ' The list is cleared first because convertTextToGlossary numbers rows from zero; Save
        ' becomes visible only after a preview.
        ListViewGlo.Items.Clear()
        convertTextToGlossary()
        Button1.Visible = True
    End Sub

    Private Sub filterTest_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Dim s9, filename As String
        currentFormFocus = "filterTest"
        Select Case filterDialog
            Case "glossary"
                ' When the glossary text box is nearly empty, an existing glossary file is loaded
                ' into it if the content has more than one character and a w09 after the first,
                ' and the help explains how to keep or replace it.
                If TextBox1.Text.Length < 2 Then
                    s9 = ""
                    filename = getGlossaryFileName()
                    If fileExists(filename, False) Then
                        readFileIntoString(filename, s9)
                        If s9.Length > 1 AndAlso s9.IndexOf(w09, 1) > -1 Then
                            TextBox1.Text = s9
                            filename = "A glossary already exists, and has been loaded. You can:<ul><li>Use it as it is, or edit it in the textbox, and/or add content to it.<br>&nbsp;"
                            filename &= "</li><li>Select it all (" & ctrlKey & "+A) and delete it, then paste new content to start anew.</ul></li>"
                            showHelp(-1, "Create, add, edit terminology", filename)
                        End If
                    End If
                End If
            Case "fonts"
                ' currentFont was set by redrawFilter; the range check guards against an index
                ' beyond the font list.
                If currentFont > -1 And currentFont < ListViewGlo.Items.Count Then
                    ListViewGlo.Items.Item(currentFont).Selected = True
                    ListViewGlo.EnsureVisible(currentFont)
                End If
                ' fonts returns 1 unless Cancel later sets 2.
                busformReturn = 1
        End Select
    End Sub

    Private Sub TextBox1_KeyUp(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyUp
        Select Case filterDialog
            Case "glossary"
                If Not Button1.Visible And TextBox1.Text.Length > 2 Then
                    Button1.Visible = True : Button5.Visible = True
                    ListViewGlo.Visible = True
                End If
        End Select
    End Sub

    Private Sub ListViewGlo_MouseUp(sender As Object, e As MouseEventArgs) Handles ListViewGlo.MouseUp
        If filterDialog = "fonts" Then refreshFont()
    End Sub

    ''' <summary>
    ''' Shows the selected family at size 12 on Label1 with sample text in several scripts, plus up
    ''' to 32 characters of tuFields(3) when it holds more than two. The old font is disposed only
    ''' after Label1 has switched to the new one, so the label is not left holding a disposed font.
    ''' </summary>
    Public Sub refreshFont()
        If ListViewGlo.SelectedItems.Count > 0 Then
            Dim s9 As String = "This is the font~012345!?~~Это шрифт~这是字体~यह फ़ॉन्ट है~~"
            If tuFields(3).Length > 2 Then s9 &= "- - - - - -~~" & wMid(tuFields(3), 1, 32) & " (...)"
            Dim oldFont As Drawing.Font = previewFont
            previewFont = New Drawing.Font(ListViewGlo.SelectedItems(0).Text, 12)
            Label1.Font = previewFont
            If oldFont IsNot Nothing Then oldFont.Dispose()
            Label1.Text = wReplace(s9, "~", w1310)
        End If
    End Sub

    Private Sub ListViewGlo_KeyUp(sender As Object, e As KeyEventArgs) Handles ListViewGlo.KeyUp
        ' blockEvents also keeps repeated key events from overlapping while the preview is
        ' rebuilt.
        If blockEvents Then Exit Sub
        blockEvents = True
        If filterDialog = "fonts" Then refreshFont()
        blockEvents = False
    End Sub

    Private Sub Label8_MouseUp(sender As Object, e As MouseEventArgs) Handles Label8.MouseUp
        ' A right-click toggles the about image, using its height (under 260) to tell which image
        ' is showing.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If Label8.Image.Height < 260 Then
                Label8.Image = My.Resources.life
            Else
                Label8.Image = My.Resources.PlusTools
            End If
        End If
    End Sub

    ''' <summary>
    ''' These focus handlers keep currentFormFocus pointing at this form, whichever of these
    ''' controls receives focus.
    ''' </summary>
    Private Sub filterTest_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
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
    ''' Runs when the custom entry, index 3, is chosen. WfMessageBox is called with a title starting
    ''' with INPUT, and the code then reads inputBoxDefault as the answer. An answer of two or more
    ''' characters becomes mtTagPlaceHolder, and the redraw rebuilds ComboBox2 with that text as
    ''' item 3.
    ''' </summary>
    Public Sub tagSetupChanged()
        If ComboBox2.SelectedIndex = 3 Then
            inputBoxDefault = mtProperties(mtChannel).mtTagPlaceHolder
            ' The first two characters are looked up inside ",<im,(Q", so placeholders starting
            ' with <i or (Q, and any under two characters, are replaced by the suggestion (A#A).
            If ",<im,(Q".IndexOf(wMid(inputBoxDefault, 1, 2)) > -1 Or inputBoxDefault.Length < 2 Then inputBoxDefault = "(A#A)"
            WfMessageBox("The placeholder preserves XLIFF tags, the # symbol carries XLIFF information. Placeholders must not be translated/changed/deleted by the MT or AI engine. " & _
                         "Placeholders must not contain numbers, and must begin/end with < > for HTML/XML, or ( ), { }, [ ] for text tags." & "~" & _
                         "Examples:    <wbr id='#'>  for HTML,  <xx id='#'>  for XML , " & _
                         "or    (A#A) for text tags.", 1, "INPUT" & "Tag placeholder. Caution: you know what you are doing!")
            If inputBoxDefault.Length > 1 Then
                mtProperties(mtChannel).mtTagPlaceHolder = inputBoxDefault
                redrawFilter()
            End If
        End If
        wasComboChanged = False
    End Sub

    Private Sub ComboBox2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox2.SelectedIndexChanged
        Select Case filterDialog
            Case "setupMT-"
                If blockEvents Or wasComboChanged Then Exit Sub
                tagSetupChanged()
                wasComboChanged = True
        End Select
    End Sub

    Private Sub ComboBox2_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles ComboBox2.SelectionChangeCommitted
        Select Case filterDialog
            Case "setupMT"
                ' Reacts only to choices the user commits; wasComboChanged blocks a second prompt
                ' until ComboBox2_MouseDown clears it.
                If blockEvents Or wasComboChanged Then Exit Sub
                tagSetupChanged()
                wasComboChanged = True
        End Select
    End Sub
    Private Sub ComboBox2_MouseDown(sender As Object, e As MouseEventArgs) Handles ComboBox2.MouseDown
        If filterDialog <> "setupMT" Then Exit Sub
        wasComboChanged = False
    End Sub

    Private Sub Label9_MouseUp(sender As Object, e As MouseEventArgs) Handles Label9.MouseUp
        If filterDialog = "setupMT" Then
            ' Only the rightmost 30 pixels, where the info symbol sits at the end of the label
            ' text, open the tag documentation.
            If e.X > Label9.Width - 30 Then openProcess(homeDocUrl & "#tags")
        End If

    End Sub

    Private Sub CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox2.CheckedChanged, CheckBox1.CheckedChanged
        If blockEvents Then Exit Sub
        Dim i As Integer
        Dim theSender As CheckBox = CType(sender, CheckBox)
        blockEvents = True
        ' The checkbox number comes from the ninth character of its name, so CheckBox2 gives 2. In
        ' align, 1 switches word wrap on both text boxes and 2 stores alignIsParallel, which
        ' checkIfParallel compares with its own verdict.
        i = CInt(wVal(wMid(theSender.Name, 9, -1), False))
        Select Case filterDialog
            Case "align"
                If i = 1 Then
                    alignWrap = theSender.Checked
                    TextBox3.WordWrap = alignWrap
                    TextBox4.WordWrap = alignWrap
                End If
                If i = 2 Then alignIsParallel = theSender.Checked
        End Select
        blockEvents = False
    End Sub

    Private Sub TextBox_Enter(sender As Object, e As EventArgs) Handles TextBox4.Enter, TextBox5.Enter, TextBox6.Enter, TextBox8.Enter
        If blockEvents Then Exit Sub
        Dim i As Integer
        Dim theSender As TextBox = CType(sender, TextBox)
        blockEvents = True
        ' The box number comes from the eighth character of the name, so TextBox6 gives 6. In
        ' setupMT a multi-line box grows while it has focus: POST to 148 when the prompt box is
        ' shown, otherwise to 140, and the others to 86. TextBox_Leave shrinks it back to 59.
        i = CInt(wVal(wMid(theSender.Name, 8, -1), False))
        Select Case filterDialog
            Case "setupMT"
                If i = 6 Then
                    If TextBox8.Visible Then
                        theSender.Height = reZoom(148)
                    Else
                        theSender.Height = reZoom(140)
                    End If
                Else
                    theSender.Height = reZoom(86)
                End If

        End Select
        blockEvents = False
    End Sub

    Private Sub TextBox_Leave(sender As Object, e As EventArgs) Handles TextBox4.Leave, TextBox5.Leave, TextBox6.Leave, TextBox8.Leave
        If blockEvents Then Exit Sub
        Dim i As Integer
        Dim theSender As TextBox = CType(sender, TextBox)
        blockEvents = True
        Dim s9 As String = wMid(theSender.Name, 8, -1)
        i = wIntVal(s9)
        Select Case filterDialog
            Case "setupMT"
                theSender.Height = reZoom(59)
        End Select
        blockEvents = False
    End Sub

    Private Sub TextBox6_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox6.KeyDown
        ' Keeps the POST text as it was before this key took effect, for the comparison in
        ' TextBox6_KeyUp.
        If filterDialog = "setupMT" Then theBoxText = TextBox6.Text
    End Sub

    Private Sub TextBox6_KeyUp(sender As Object, e As KeyEventArgs) Handles TextBox6.KeyUp
        If filterDialog <> "setupMT" Then Exit Sub
        ' Warns only when {prompt} appears with this key press for the first time, because the
        ' prompt box is created by redrawFilter and the message asks for the editor to be
        ' reopened.
        If theBoxText IsNot Nothing AndAlso theBoxText.IndexOf("{prompt}", 0, System.StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
            If TextBox6.Text.IndexOf("{prompt}", 0, System.StringComparison.OrdinalIgnoreCase) > -1 Then
                WfMessageBox("Press ""OK"" and ""Edit"" again to edit the prompt.", 0, "+Tools")
            End If
        End If
    End Sub
End Class
