''' <summary>
''' The filter dialog (busFormDialogName "filter"): the pattern filter tab and the suspicious-TU tab
''' store what is on screen into the shared filter variables.
''' </summary>
Partial Public Class busForm

    ''' <summary>
    ''' Stores the pattern filter tab (subDialog "filter") into the filter of fileChannel. Filter 1:
    ''' ComboBox1 field, ComboBox2 operator, TextBox1 operand (slot fileChannel); filter 2, when its
    ''' operator box is shown and enabled: ComboBox3, ComboBox4, TextBox2 (slot fileChannel + 10),
    ''' combined with filter 1 by OR when CheckBox5 is ticked, by AND when CheckBox4 is (neither: filter 1 alone). An
    ''' operand holding commas is a list (filterIsList1 / 2), except for wildcards and regex.
    ''' TextBox3 is the sample text of the test. The whole definition goes into
    ''' findFilter(fileChannel, 0), saved with the file settings: field, operator, operand of
    ''' filter 1, then AND/OR, then field, operator, operand of filter 2, separated by tabs.
    ''' Operators and fields are listed in AppState.Files.vb (passFilter).
    ''' </summary>
    Sub buildFilterSetup()
        Dim second As Integer = fileChannel + 10
        filterField(fileChannel) = Math.Max(ComboBox1.SelectedIndex, 0)
        filterOperator(fileChannel) = Math.Max(ComboBox2.SelectedIndex, 0)
        filterOperande(fileChannel) = TextBox1.Text
        If ComboBox4.Visible And ComboBox4.Enabled Then
            filterField(second) = Math.Max(ComboBox3.SelectedIndex, 0)
            filterOperator(second) = Math.Max(ComboBox4.SelectedIndex, 0)
            filterOperande(second) = TextBox2.Text
        Else
            filterField(second) = 0
            filterOperator(second) = 0
            filterOperande(second) = ""
        End If
        ' Neither AND nor OR ticked: one condition only.
        If CheckBox5.Checked Then
            findFilter(fileChannel, 1) = "OR"
        ElseIf CheckBox4.Checked Then
            findFilter(fileChannel, 1) = "AND"
        Else
            findFilter(fileChannel, 1) = ""
        End If
        filterIsList1 = filterOperator(fileChannel) < 5 And filterOperande(fileChannel).IndexOf(",") > -1
        filterIsList2 = filterOperator(second) < 5 And filterOperande(second).IndexOf(",") > -1
        ' An earlier sample survives a cleared box, as for the replace test.
        If TextBox3.Visible AndAlso TextBox3.Text.Trim.Length > 0 Then regexSample = TextBox3.Text

        If filterOperande(fileChannel).Length > 0 Then
            findFilter(fileChannel, 0) = filterField(fileChannel) & w09 & filterOperator(fileChannel) & w09 &
                filterOperande(fileChannel) & w09 & findFilter(fileChannel, 1) & w09 &
                filterField(second) & w09 & filterOperator(second) & w09 & filterOperande(second)
        Else
            findFilter(fileChannel, 0) = ""
        End If
    End Sub

    ''' <summary>
    ''' Stores the suspicious-TU tab (subDialog "suspicious"): CheckBox1 with TextBox1 ("minimum,
    ''' maximum" characters) the length test, CheckBox2 with TextBox4 the length ratio (%),
    ''' CheckBox3 with TextBox5 the stop word ratio (%), CheckBox4 with TextBox3 the symbol ratio
    ''' (%), CheckBox5 the pattern filter, CheckBox6 identical source and target. A value box left
    ''' empty or at 0 keeps the value in force.
    ''' </summary>
    Sub buildSuspicious()
        Dim parts() As String
        suspiciousLength = CheckBox1.Checked
        If TextBox1.Text.IndexOf(",") > 0 Then
            parts = TextBox1.Text.Split(","c)
            If wIntVal(parts(1)) > wIntVal(parts(0)) Then
                suspiciousMinimum = wIntVal(parts(0))
                suspiciousMaximum = wIntVal(parts(1))
                suspiciousMinimax = suspiciousMinimum & "," & suspiciousMaximum
            End If
        End If
        suspiciousLengthRatio = CheckBox2.Checked
        If wIntVal(TextBox4.Text) > 0 Then suspiciousLengthRatioValue = wIntVal(TextBox4.Text)
        suspiciousStopWords = CheckBox3.Checked
        If wIntVal(TextBox5.Text) > 0 Then suspiciousStopWordRatio = wIntVal(TextBox5.Text)
        suspiciousSymbolRatio = CheckBox4.Checked
        If wIntVal(TextBox3.Text) > 0 Then suspiciousSymbolRatioValue = wIntVal(TextBox3.Text)
        suspiciousRunFilter = CheckBox5.Checked
        suspiciousIdentical = CheckBox6.Checked
    End Sub

End Class
