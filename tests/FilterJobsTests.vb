Imports System.Text
Imports System.Windows.Forms

''' <summary>The table filter (Ctrl+L, job 6), and the jobs on its selection: delete selected
''' (Ctrl+Del, job 4), copy selected (Ctrl+C, job 5); counting (F5, job 1). Each job is run as the
''' key handler of the main grid runs it, with the filter dialog answered as a user would.</summary>
<Collection("Program")>
Public Class FilterJobsTests
    Private ReadOnly fx As ProgramFixture

    Public Sub New(fx As ProgramFixture)
        Me.fx = fx
        fx.Messages.Clear()
    End Sub

    Private Const TxtHeader As String = "%20240105~101500" & vbTab & "%TT" & vbTab & "%S=0000000000" & vbTab & "%en-US" & vbTab & "%L=0000000000" & vbTab & "%fr-FR" & vbTab & "%M=0000000000" & vbTab & "%Solnorix Classic TM"

    ' One TXT TM line: stamp, user, usage, source language and text, target language and text.
    Private Shared Function txtUnit(ByVal src As String, ByVal trg As String) As String
        Return "20240105~101500" & vbTab & "TT" & vbTab & "0" & vbTab & "en-US" & vbTab & src & vbTab & "fr-FR" & vbTab & trg & vbTab & vbTab & vbTab & vbTab & vbTab
    End Function

    Private Shared ReadOnly units As String()() = {
        New String() {"The cat sleeps.", "Le chat dort."},
        New String() {"Two dogs run.", "Deux chiens courent."},
        New String() {"A cat and a dog.", "Un chat et un chien."},
        New String() {"Good night.", "Bonne nuit."},
        New String() {"Catalogue 2024", "Catalogue 2024"}}

    Private Shared Function txtTm() As String
        Dim tm As New StringBuilder(TxtHeader & vbCrLf)
        For Each u In units
            tm.Append(txtUnit(u(0), u(1)) & vbCrLf)
        Next
        Return tm.ToString
    End Function

    ''' <summary>Writes the TM into a temp folder, opens it as the browse icon does, runs the test,
    ''' and closes and deletes everything.</summary>
    Private Sub withTm(ByVal fileTitle As String, ByVal content As String, ByVal test As Action(Of String))
        Dim dir As String = Path.Combine(Path.GetTempPath(), "PlusTools-filter-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim thePath As String = Path.Combine(dir, fileTitle)
            File.WriteAllText(thePath, content, If(fileTitle.EndsWith(".txt"), New UnicodeEncoding(False, True), New UTF8Encoding(True)))
            fx.Answer = Function(f)
                            If Not TypeOf f Is busForm OrElse busFormDialogName <> "languagesTMX" Then Return False
                            click(f, "Button1")
                            Return True
                        End Function
            fx.Run(Sub()
                       resetFilter()
                       closeBinaryFile()
                       fileName(fileChannel, 0) = thePath
                       flObject(fileChannel).bSourceLang = ""
                       flObject(fileChannel).bTargetLang = ""
                       fx.Main.userOpensFile(thePath)
                   End Sub)
            fx.Messages.Clear()
            test(thePath)
        Finally
            fx.Run(Sub()
                       resetFilter()
                       closeBinaryFile()
                   End Sub)
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' No filter left from another test (as after the filter's Cancel).
    Friend Sub resetFilter()
        fx.Main.resetsingleBlock()
        singleBlock = ""
        singleBlockPtr = ""
        dataBlock = ""
        FilterIsApplied(fileChannel) = 0
        typeOfFilter(fileChannel) = 0
        findFilter(fileChannel, 0) = ""
        findFilter(fileChannel, 1) = ""
        findFilter(fileChannel, 2) = ""
        filterOperande(fileChannel) = ""
        filterOperande(fileChannel + 10) = ""
        filterOperator(fileChannel) = 0
        filterOperator(fileChannel + 10) = 0
        filterField(fileChannel) = 0
        filterField(fileChannel + 10) = 0
        busFormDialogTab = 0
    End Sub

    ' Clicks a button of a dialog after the guard's tick, so that a message box the click opens is
    ' met (recorded and closed) by the guard.
    Private Shared Sub click(ByVal f As Form, ByVal buttonName As String)
        f.BeginInvoke(New Action(Sub() DirectCast(f.Controls.Find(buttonName, True)(0), Button).PerformClick()))
    End Sub

    Private Shared Function ctl(Of T As Control)(ByVal f As Form, ByVal theName As String) As T
        Return DirectCast(f.Controls.Find(theName, True)(0), T)
    End Function

    ''' <summary>Presses a key in the main grid (DGV_KeyDown, the handler of all the shortcuts).</summary>
    ''' The target web editor, shown only while a CAT segment is edited, is hidden first, as it is
    ''' outside CAT mode: DGV_KeyDown ignores every key but Ctrl+S while it is visible.
    Private Sub pressKey(ByVal theKey As Keys)
        fx.Run(Sub()
                   Dim browser As Control = DirectCast(GetType(Solnorix).GetProperty("WebBrowserTarget", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(fx.Main), Control)
                   browser.Visible = False
                   fx.Main.DGV_KeyDown(fx.Grid, New KeyEventArgs(theKey))
               End Sub)
    End Sub

    ' The operator list of condition 2 had the focus after it was picked (applyFilter).
    Private secondRowKeptTheFocus As Boolean

    ''' <summary>Ctrl+L with the filter tab filled in: field, operator, operand of condition 1 and,
    ''' when operand2 is given, condition 2 joined by AND or OR; then Apply (Button1). With
    ''' closeWithReturn each list picked gets a Return, as the window system hands it on.</summary>
    Friend Sub applyFilter(ByVal field1 As Integer, ByVal op1 As Integer, ByVal operand1 As String,
                            Optional ByVal useOr As Boolean = False,
                            Optional ByVal field2 As Integer = 0, Optional ByVal op2 As Integer = 0, Optional ByVal operand2 As String = "",
                            Optional ByVal closeWithReturn As Boolean = False)
        fx.Answer = Function(f)
                        If Not TypeOf f Is busForm OrElse busFormDialogName <> "filter" Then Return False
                        Dim pick = Sub(theName As String, index As Integer)
                                       ctl(Of ComboBox)(f, theName).SelectedIndex = index
                                       If Not closeWithReturn Then Exit Sub
                                       Dim m As Message = Message.Create(ctl(Of ComboBox)(f, theName).Handle, &H102, New IntPtr(13), IntPtr.Zero)
                                       GetType(ComboBox).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ctl(Of ComboBox)(f, theName), New Object() {m})
                                   End Sub
                        pick("ComboBox1", field1)
                        pick("ComboBox2", op1)
                        ctl(Of TextBox)(f, "TextBox1").Text = operand1
                        If operand2.Length > 0 Then
                            If useOr Then ctl(Of CheckBox)(f, "CheckBox5").Checked = True Else ctl(Of CheckBox)(f, "CheckBox4").Checked = True
                            pick("ComboBox3", field2)
                            pick("ComboBox4", op2)
                            secondRowKeptTheFocus = f.ActiveControl Is ctl(Of ComboBox)(f, "ComboBox4")
                            ctl(Of TextBox)(f, "TextBox2").Text = operand2
                        End If
                        click(f, "Button1")
                        Return True
                    End Function
        pressKey(Keys.Control Or Keys.L)
    End Sub

    ' The source texts of the grid rows.
    Private Function gridSources() As String()
        Return fx.Run(Function() fx.Grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(gridSourceIdx).Value)).ToArray)
    End Function

    Private Const FilterOn As String = "WfDialog: A filter is now applied: The blue background on selected lines means that a filter is currently applied.~~Press F8 to disengage the filter."

    ' The unit lines of a TXT TM file (the header left out).
    Private Shared Function unitLines(ByVal thePath As String) As String()
        Return File.ReadAllText(thePath).Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) Not l.StartsWith("%")).ToArray
    End Function

    ''' <summary>Ctrl+L, "Source contains cat": the units holding "cat" in the source (any case) are
    ''' the rows, the filter is described in words, and the user is told a filter is on.</summary>
    <Fact>
    Public Sub FilterShowsMatchingUnits()
        withTm("tm.txt", txtTm(),
            Sub(tmPath)
                applyFilter(0, 0, "cat")
                Assert.Equal(New String() {"busForm: Filtering: filter", FilterOn}, fx.Messages)
                Assert.Equal(New String() {"The cat sleeps.", "A cat and a dog.", "Catalogue 2024"}, gridSources())
                Assert.Equal(1, FilterIsApplied(fileChannel))
                Assert.Equal("the source contains 'cat'", findFilter(fileChannel, 2))
            End Sub)
    End Sub

    ''' <summary>A filter of one condition, read back from its stored form (as at the next start),
    ''' is one condition again: the Filter tab does not tick AND with an empty second row.</summary>
    <Fact>
    Public Sub StoredFilterOfOneConditionComesBackAsOne()
        withTm("tm.txt", txtTm(),
            Sub(tmPath)
                applyFilter(0, 0, "cat")
                fx.Run(Sub()
                           filterOperande(fileChannel) = ""
                           fx.Main.explainFilter()
                       End Sub)
                Assert.Equal({"", "the source contains 'cat'"}, {findFilter(fileChannel, 1), findFilter(fileChannel, 2)})
            End Sub)
    End Sub

    ''' <summary>Two conditions joined by AND, the second on the target, its field picked before its
    ''' operand is typed: "Source contains cat AND Target begins with Un"; the list picked keeps
    ''' the focus.</summary>
    <Fact>
    Public Sub SecondConditionKeepsItsField()
        withTm("tm.txt", txtTm(),
            Sub(tmPath)
                applyFilter(0, 0, "cat", False, 1, 2, "Un")
                Assert.Equal(New String() {"A cat and a dog."}, gridSources())
                Assert.True(secondRowKeptTheFocus)
            End Sub)
    End Sub

    ''' <summary>Lists picked from the keyboard and closed with Return, as a user finishes a pick:
    ''' "Source contains cat AND Target does not contain chien". Under Mono, Return reaching the
    ''' list's edit box emptied its pick and left its text.</summary>
    <Fact>
    Public Sub ListsClosedWithReturnKeepTheirPick()
        withTm("tm.txt", txtTm(),
            Sub(tmPath)
                applyFilter(0, 0, "cat", False, 1, 1, "chien", True)
                Assert.Equal(New String() {"The cat sleeps.", "Catalogue 2024"}, gridSources())
                Assert.Equal("the source contains 'cat' AND the target does not contain 'chien'", findFilter(fileChannel, 2))
            End Sub)
    End Sub

    ''' <summary>The same filter on a TMX file, on the target: "Target ends with chien".</summary>
    <Fact>
    Public Sub FilterOnTmxTarget()
        Dim tmx As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<tmx version=""1.4"">" & vbCrLf &
            "<header creationtool=""test"" creationtoolversion=""1"" segtype=""sentence"" o-tmf=""none"" adminlang=""en-US"" srclang=""en-US"" datatype=""plaintext""/>" & vbCrLf & "<body>" & vbCrLf)
        For Each u In units
            tmx.Append("<tu creationdate=""20240105T101500Z"" creationid=""TT"">" & vbCrLf & "<tuv xml:lang=""en-US""><seg>" & u(0) & "</seg></tuv>" & vbCrLf &
                       "<tuv xml:lang=""fr-FR""><seg>" & u(1).Replace(".", "") & "</seg></tuv>" & vbCrLf & "</tu>" & vbCrLf)
        Next
        tmx.Append("</body>" & vbCrLf & "</tmx>" & vbCrLf)
        withTm("tm.tmx", tmx.ToString,
            Sub(tmPath)
                applyFilter(1, 3, "chien")
                Assert.Equal(New String() {"busForm: Filtering: filter", FilterOn}, fx.Messages)
                Assert.Equal(New String() {"A cat and a dog."}, gridSources())
                Assert.Equal("Un chat et un chien", fx.RowText(0)(gridTargetIdx))
            End Sub)
    End Sub

    ''' <summary>F5 counts the units of an unfiltered file (job 1) and tells the user how many: the
    ''' count outlasts popFileVariables(5) at the end of processFile in channel 5. A glossary read in
    ''' several blocks is counted to its end.</summary>
    <Fact>
    Public Sub CountingGivesTheNumberOfUnits()
        withTm("tm.txt", txtTm(),
            Sub(tmPath)
                pressKey(Keys.F5)
                Assert.Single(fx.Messages)
                Assert.StartsWith("WfDialog: +Tools: Approximately 5 lines found.~~", fx.Messages(0))
            End Sub)
        withTm("glossary.txt", "!Solnorix Glossary" & vbTab & "!AB" & vbTab & "!S=0000000000" & vbTab & "!en-US" & vbTab & "!L=0000000000" & vbTab & "!fr-FR" & vbTab & "!M=0000000000" & vbCrLf &
                               String.Concat(Enumerable.Range(1, 20000).Select(Function(i) "term " & i & vbTab & "terme " & i & vbCrLf)),
            Sub(tmPath)
                pressKey(Keys.F5)
                Assert.Single(fx.Messages)
                Assert.StartsWith("WfDialog: +Tools: Approximately 20,001 lines found.~~", fx.Messages(0))
            End Sub)
    End Sub

    ''' <summary>Ctrl+Del on a filtered file (job 4, run in the progress bar): once confirmed, the
    ''' filtered units leave the file, the others stay, and the user is told how many went.</summary>
    <Fact>
    Public Sub DeleteSelectedRemovesTheFilteredUnits()
        withTm("tm.txt", txtTm(),
            Sub(tmPath)
                applyFilter(0, 0, "cat")
                fx.Messages.Clear()
                fx.Answer = Function(f)
                                If Not TypeOf f Is WfDialog OrElse Not f.Controls.Find("Label1", True)(0).Text.StartsWith("Delete all selected") Then Return False
                                fx.Reply(f, 1)
                                Return True
                            End Function
                pressKey(Keys.Control Or Keys.Delete)
                Assert.Equal(New String() {"Two dogs run.", "Good night."}, unitLines(tmPath).Select(Function(l) l.Split(ControlChars.Tab)(4)).ToArray)
                ' The header keeps its date and user, and counts the units left.
                Assert.StartsWith("%20240105~101500" & ControlChars.Tab & "%TT" & ControlChars.Tab, File.ReadAllText(tmPath))
                Assert.Contains(ControlChars.Tab & "%L=0000000002" & ControlChars.Tab, File.ReadAllText(tmPath))
                Assert.Contains(fx.Messages, Function(m) m.Contains("3 lines were deleted."))
            End Sub)
    End Sub

    ''' <summary>The suspicious-TU tab with only "Target identical to the source" ticked.</summary>
    <Fact>
    Public Sub SuspiciousFilterFindsIdenticalUnits()
        withTm("tm.txt", txtTm(),
            Sub(tmPath)
                fx.Answer = Function(f)
                                If Not TypeOf f Is busForm OrElse busFormDialogName <> "filter" Then Return False
                                ctl(Of TabControl)(f, "TabControl1").SelectedIndex = 2
                                For Each box In {"CheckBox1", "CheckBox2", "CheckBox3", "CheckBox4", "CheckBox5"}
                                    ctl(Of CheckBox)(f, box).Checked = False
                                Next
                                ctl(Of CheckBox)(f, "CheckBox6").Checked = True
                                click(f, "Button1")
                                Return True
                            End Function
                pressKey(Keys.Control Or Keys.L)
                Assert.Equal(New String() {"busForm: Filtering: filter", FilterOn}, fx.Messages)
                Assert.Equal(New String() {"Catalogue 2024"}, gridSources())
            End Sub)
    End Sub

    ''' <summary>A regex in error, tested in the filter dialog ("Test" ticked, a sample given): the
    ''' user is told, and no filter is applied.</summary>
    <Fact>
    Public Sub BadRegexIsReported()
        withTm("tm.txt", txtTm(),
            Sub(tmPath)
                fx.Answer = Function(f)
                                If Not TypeOf f Is busForm OrElse busFormDialogName <> "filter" Then Return False
                                ctl(Of ComboBox)(f, "ComboBox2").SelectedIndex = 6
                                ctl(Of TextBox)(f, "TextBox1").Text = "(cat"
                                ctl(Of CheckBox)(f, "CheckBox1").Checked = True
                                ctl(Of TextBox)(f, "TextBox3").Text = "The cat sleeps."
                                click(f, "Button1")
                                Return True
                            End Function
                pressKey(Keys.Control Or Keys.L)
                Assert.Equal(New String() {"busForm: Filtering: filter", "WfDialog: Testing a filter: There is an error in the formula!"}, fx.Messages)
                Assert.Equal(0, FilterIsApplied(fileChannel))
            End Sub)
    End Sub

    ''' <summary>The same regex with OK alone (no test): checking the conditions before the filter
    ''' runs tells the user which condition raises an error.</summary>
    <Fact>
    Public Sub BadRegexIsNamedOnOk()
        withTm("tm.txt", txtTm(),
            Sub(tmPath)
                fx.Answer = Function(f)
                                If Not TypeOf f Is busForm OrElse busFormDialogName <> "filter" Then Return False
                                ctl(Of ComboBox)(f, "ComboBox2").SelectedIndex = 6
                                ctl(Of TextBox)(f, "TextBox1").Text = "(cat"
                                ctl(Of CheckBox)(f, "CheckBox1").Checked = False
                                click(f, "Button1")
                                Return True
                            End Function
                pressKey(Keys.Control Or Keys.L)
                Assert.Equal("busForm: Filtering: filter", fx.Messages(0))
                Assert.StartsWith("WfDialog: Testing condition # 1: (cat", fx.Messages(1))
                Assert.EndsWith(" raises an error!", fx.Messages(1))
            End Sub)
    End Sub

    ''' <summary>The operators of a condition, on the sample text of the filter dialog (tested as it
    ''' is, case ignored), and lists of operands.</summary>
    <Fact>
    Public Sub OperatorsAndLists()
        Dim passes = Function(op As Integer, operand As String, sample As String) As Boolean
                         Return fx.Run(Function()
                                           filterOperator(fileChannel) = op
                                           filterOperande(fileChannel) = operand
                                           Return passFilter(sample, 0, 0, op < 5 And operand.IndexOf(",") > -1, 1)
                                       End Function)
                     End Function
        Const s As String = "The Cat sleeps."
        Try
            Assert.True(passes(0, "cat", s))
            Assert.False(passes(0, "dog", s))
            Assert.False(passes(1, "cat", s))
            Assert.True(passes(1, "dog", s))
            Assert.True(passes(2, "the cat", s))
            Assert.False(passes(2, "cat", s))
            Assert.True(passes(3, "sleeps.", s))
            Assert.False(passes(3, "cat", s))
            Assert.True(passes(4, "the cat sleeps.", s))
            Assert.False(passes(4, "the cat", s))
            Assert.True(passes(5, "*cat*", s))
            Assert.True(passes(5, "The ?at *.", s))
            Assert.False(passes(5, "cat*", s))
            Assert.True(passes(6, "c[ao]t\b", s))
            Assert.False(passes(6, "^cat", s))
            ' Lists: one item is enough; "does not contain" needs none to be there.
            Assert.True(passes(0, "dog, cat", s))
            Assert.False(passes(0, "dog, bird", s))
            Assert.False(passes(1, "dog, cat", s))
            Assert.True(passes(1, "dog, bird", s))
            Assert.True(passes(2, "a, the", s))
            ' A regex in error fails and sets filterError.
            fx.Run(Sub() filterError = False)
            Assert.False(passes(6, "(cat", s))
            Assert.True(filterError)
        Finally
            fx.Run(Sub() resetFilter())
        End Try
    End Sub

    ''' <summary>The field a condition looks at, in a TM entry: source, target, source or target,
    ''' the whole entry.</summary>
    <Fact>
    Public Sub FieldsOfAnEntry()
        withTm("tm.txt", txtTm(),
            Sub(tmPath)
                Dim line As String = txtUnit("The cat sleeps.", "Le chat dort.")
                Dim passes = Function(field As Integer, operand As String) As Boolean
                                 Return fx.Run(Function()
                                                   lineStatusAndSplit(line, True)
                                                   filterField(fileChannel) = field
                                                   filterOperator(fileChannel) = 0
                                                   filterOperande(fileChannel) = operand
                                                   Return passFilter(line, 0, 0, False, 1)
                                               End Function)
                             End Function
                Assert.True(passes(0, "cat"))
                Assert.False(passes(0, "chat"))
                Assert.True(passes(1, "chat"))
                Assert.False(passes(1, "sleeps"))
                Assert.True(passes(2, "sleeps"))
                Assert.True(passes(2, "dort"))
                Assert.False(passes(2, "fr-FR"))
                Assert.True(passes(3, "fr-FR"))
            End Sub)
    End Sub

End Class
