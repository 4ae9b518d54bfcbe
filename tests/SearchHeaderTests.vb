Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms

''' <summary>The search bar (Ctrl+F) and its find icons, Reverse select on a filter (Ctrl+R and the
''' ☰ menu), and the TXT header that whole-file jobs write back (Delete selected, Reorganize,
''' Replace all). Each runs through the handlers the user's clicks and keys reach.</summary>
<Collection("Program")>
Public Class SearchHeaderTests
    Private ReadOnly fx As ProgramFixture
    Private Shared ReadOnly T As String = ChrW(9)

    Public Sub New(fx As ProgramFixture)
        Me.fx = fx
        fx.Messages.Clear()
    End Sub

    Private Const Header As String = "%20240105~101500" & vbTab & "%TT" & vbTab & "%S=0000000000" & vbTab & "%en-US" & vbTab & "%L=0000000000" & vbTab & "%fr-FR" & vbTab & "%M=0000000000" & vbTab & "%Solnorix Classic TM"

    ' "cat" in rows 1 and 5, "Cat" in rows 3 (inside a word) and 5.
    Private Shared ReadOnly units As String() = {
        unit("The cat sleeps.", "Le chat dort."), unit("Two dogs run.", "Deux chiens courent."), unit("Catalogue 2024", "Katalog 2024"),
        unit("Good night.", "Bonne nuit."), unit("Cat food for the cat.", "De la nourriture pour le chat.")}

    Private Shared Function unit(ByVal src As String, ByVal trg As String) As String
        Return String.Join(T, "20240105~101500", "TT", "0", "en-US", src, "fr-FR", trg, "", "", "", "", "")
    End Function

    ''' <summary>Opens the TM (UTF-16, CRLF, in a temp folder) as the reorganize tests do, runs the
    ''' test, then closes the file and leaves no search option, search bar or filter behind.</summary>
    Private Sub withTm(ByVal test As Action(Of String))
        Try
            Call New ReorganizeExportTests(fx).withFile("tm.txt", {Header}.Concat(units).ToArray, test)
        Finally
            fx.Run(Sub()
                       findCase(fileChannel) = StringComparison.OrdinalIgnoreCase
                       findWW(fileChannel) = False
                       fx.Main.showSearchBar(False)
                       Call New FilterJobsTests(fx).resetFilter()
                   End Sub)
        End Try
    End Sub

    ''' <summary>A control of the main form (its designer field is Friend: read by reflection).</summary>
    Private Function control(Of TControl As Control)(ByVal theName As String) As TControl
        Return DirectCast(GetType(Solnorix).GetProperty(theName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(fx.Main), TControl)
    End Function

    ' Clicks a button of a dialog after the guard's tick, so that a message box it opens is met.
    Private Shared Sub click(ByVal f As Form, ByVal buttonName As String)
        f.BeginInvoke(New Action(Sub() DirectCast(f.Controls.Find(buttonName, True)(0), Button).PerformClick()))
    End Sub

    ''' <summary>Raises an event of a control as a user's click or key does (OnClick, OnKeyUp ...).</summary>
    Private Shared Sub raise(ByVal c As Control, ByVal theEvent As String, ByVal args As EventArgs)
        GetType(Control).GetMethod("On" & theEvent, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {args})
    End Sub

    ''' <summary>A key in the main grid (DGV_KeyDown). The target web editor, shown only while a
    ''' CAT segment is edited, is hidden first, as it is outside CAT mode.</summary>
    Private Sub pressKey(ByVal theKey As Keys)
        fx.Run(Sub()
                   control(Of Control)("WebBrowserTarget").Visible = False
                   fx.Main.DGV_KeyDown(fx.Grid, New KeyEventArgs(theKey))
               End Sub)
    End Sub

    ''' <summary>Clicks a find icon; returns the row of the selected cell the program keeps, after
    ''' checking that this cell is selected in the grid.</summary>
    Private Function clickIcon(ByVal theName As String) As Integer
        Return fx.Run(Function()
                          raise(control(Of Control)(theName), "Click", EventArgs.Empty)
                          Assert.True(fx.Grid.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1)).Selected)
                          Return fnPtr(fileChannel, 0)
                      End Function)
    End Function

    ' ---- search bar ----

    ''' <summary>Ctrl+F shows the search box and the four find icons over the grid, where a click
    ''' reaches them.</summary>
    <Fact>
    Public Sub FindIconsAreOverTheGrid()
        withTm(Sub(tmPath)
                   pressKey(Keys.Control Or Keys.F)
                   fx.Run(Sub()
                              Dim gridIndex As Integer = fx.Main.Controls.GetChildIndex(fx.Grid)
                              For Each icon In {"searchBox", "findNextIcon", "findPrevIcon", "findCaseIcon", "findWholeIcon"}
                                  Dim c As Control = control(Of Control)(icon)
                                  Assert.True(c.Visible, icon)
                                  Assert.True(fx.Main.Controls.GetChildIndex(c) < gridIndex, icon & " is under the grid")
                              Next
                          End Sub)
               End Sub)
    End Sub

    ''' <summary>"cat" typed in the search box and Return, then the find icons: next and previous
    ''' go from hit to hit, match case skips "Catalogue", whole word skips it too, and each toggle
    ''' switched off again finds it again.</summary>
    <Fact>
    Public Sub FindIconsMoveToTheHits()
        withTm(Sub(tmPath)
                   pressKey(Keys.Control Or Keys.F)
                   Dim row As Integer = fx.Run(Function()
                                                   Dim box As TextBox = control(Of TextBox)("searchBox")
                                                   box.Text = "cat"
                                                   raise(box, "KeyUp", New KeyEventArgs(Keys.Return))
                                                   Return fnPtr(fileChannel, 0)
                                               End Function)
                   Assert.Equal(0, row)
                   Assert.Equal({2, 4, 2, 0}, {clickIcon("findNextIcon"), clickIcon("findNextIcon"), clickIcon("findPrevIcon"), clickIcon("findPrevIcon")})
                   clickIcon("findCaseIcon")
                   Assert.Equal({4, 0}, {clickIcon("findNextIcon"), clickIcon("findPrevIcon")})
                   clickIcon("findCaseIcon")
                   Assert.Equal({2, 4}, {clickIcon("findNextIcon"), clickIcon("findNextIcon")})
                   clickIcon("findWholeIcon")
                   Assert.Equal({0, 4}, {clickIcon("findPrevIcon"), clickIcon("findNextIcon")})
                   clickIcon("findWholeIcon")
                   Assert.Equal(2, clickIcon("findPrevIcon"))
                   Assert.All(fx.Messages, Sub(m) Assert.StartsWith("WfDialog: Finding text", m))
               End Sub)
    End Sub

    ''' <summary>Match case is kept per tab in the settings as "1" for on, the value the settings
    ''' are read back with.</summary>
    <Fact>
    Public Sub MatchCaseIsSavedAsItIsRead()
        withTm(Sub(tmPath)
                   Dim saved = fx.Run(Function()
                                          findCase(fileChannel) = StringComparison.Ordinal
                                          ' The settings name the tabs up to nbrTabs: this one among them.
                                          Dim keepTabs As Integer = nbrTabs
                                          nbrTabs = Math.Max(nbrTabs, fileChannel + 1)
                                          fx.Main.saveConfig()
                                          nbrTabs = keepTabs
                                          Return File.ReadAllText(iniPathFile)
                                      End Function)
                   Assert.Contains("File#" & (fileChannel + 1) & "FindSetup=1,", saved)
               End Sub)
    End Sub

    ' ---- reverse select ----

    ''' <summary>The filter "source contains cat" selects its three rows; Space unselects the first;
    ''' Ctrl+R reverses the selection, and so does ☰ "Reverse select".</summary>
    <Fact>
    Public Sub ReverseSelectOnAFilter()
        withTm(Sub(tmPath)
                   applyCatFilter()
                   fx.Run(Sub()
                              fx.Grid.CurrentCell = fx.Grid.Rows(0).Cells(gridSourceIdx)
                              fnPtr(fileChannel, 0) = 0
                          End Sub)
                   pressKey(Keys.Space)
                   Assert.Equal({False, True, True}, selectedRows())
                   pressKey(Keys.Control Or Keys.R)
                   Assert.Equal({True, False, False}, selectedRows())
                   fx.Run(Sub()
                              fx.Main.showHideHamburgerMenu()
                              Dim menu As DataGridView = control(Of DataGridView)("DataGridView2")
                              Dim item As DataGridViewRow = menu.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells(1).Value).Trim = "Reverse select")
                              menu.CurrentCell = item.Cells(1)
                              item.Cells(1).Selected = True
                              fx.Main.getDGV2key()
                              GetType(Solnorix).GetMethod("processDGVcellMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fx.Main, Nothing)
                              If modelessFormRunning = 2 Then fx.Main.showHideHamburgerMenu()
                          End Sub)
                   Assert.Equal({False, True, True}, selectedRows())
                   Assert.Empty(fx.Messages)
               End Sub)
    End Sub

    ''' <summary>Ctrl+L with "Source contains cat", as the filter tests fill in the dialog.</summary>
    Private Sub applyCatFilter()
        Call New FilterJobsTests(fx).applyFilter(0, 0, "cat")
        Assert.Equal(3, fx.Run(Function() fx.Grid.RowCount))
        fx.Messages.Clear()
    End Sub

    ' Which rows of the filter are selected ("blue").
    Private Function selectedRows() As Boolean()
        Return fx.Run(Function() fx.Grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.DefaultCellStyle.BackColor = gridSelectedBackground).ToArray)
    End Function

    ' ---- the header written back by whole-file jobs ----

    ''' <summary>The lines of the file: the header as written, then the units; an empty or
    ''' tab-only line is kept, so that it shows.</summary>
    Private Shared Function linesOf(ByVal thePath As String) As String()
        Return File.ReadAllText(thePath).Split({vbCrLf}, StringSplitOptions.None).Reverse.SkipWhile(Function(l) l.Length = 0).Reverse.ToArray
    End Function

    ''' <summary>A header line with its size counter (S=, the size the job measures) left out, and
    ''' its line counter (L=) set to lines when given.</summary>
    Private Shared Function withoutSize(ByVal headerLine As String, Optional ByVal lines As Integer = -1) As String
        Dim f() As String = headerLine.Split(T(0))
        f(2) = "%S="
        If lines > -1 Then f(4) = "%L=" & CStr(lines).PadLeft(10, "0"c)
        Return String.Join(T, f)
    End Function

    ''' <summary>Ctrl+Del on the filter (confirmed): the units go, the header keeps its fields and
    ''' counts the units left, and no line is added.</summary>
    <Fact>
    Public Sub DeleteSelectedKeepsTheHeader()
        withTm(Sub(tmPath)
                   applyCatFilter()
                   fx.Answer = Function(f)
                                   If Not TypeOf f Is WfDialog OrElse Not msgBoxText.StartsWith("Delete all selected") Then Return False
                                   fx.Reply(f, 1)
                                   Return True
                               End Function
                   pressKey(Keys.Control Or Keys.Delete)
                   Assert.Equal(withoutSize(Header, 2), withoutSize(linesOf(tmPath)(0)))
                   Assert.Equal({units(1), units(3)}, linesOf(tmPath).Skip(1).ToArray)
               End Sub)
    End Sub

    ''' <summary>Reorganize (☰ menu, the dialog answered with options 1 anonymize, 2 remove tags,
    ''' 3 swap source and target): the header keeps its fields and no line is added; only the
    ''' swap, which builds a new header, dates it anew.</summary>
    <Theory>
    <InlineData("")>
    <InlineData("1")>
    <InlineData("2")>
    <InlineData("3")>
    Public Sub ReorganizeKeepsTheHeader(ByVal options As String)
        withTm(Sub(tmPath)
                   fx.Answer = Function(f)
                                   If Not TypeOf f Is busForm OrElse busFormDialogName <> "reorganize" Then Return False
                                   For Each box In {"1", "2", "3"}
                                       DirectCast(f.Controls.Find("CheckBox" & box, True)(0), CheckBox).Checked = options.Contains(box)
                                   Next
                                   click(f, "Button1")
                                   Return True
                               End Function
                   fx.Run(Sub()
                              theDGV2key = "Reorganize file"
                              GetType(Solnorix).GetMethod("processDGVcellMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fx.Main, Nothing)
                          End Sub)
                   Dim lines() As String = linesOf(tmPath)
                   Dim expected As String = withoutSize(Header, 5)
                   If options = "3" Then expected = lines(0).Substring(0, 16) & expected.Substring(16)
                   Assert.Equal(expected, withoutSize(lines(0)))
                   Assert.Equal(6, lines.Length)
                   Assert.All(lines.Skip(1), Sub(l) Assert.StartsWith("20240105~101500" & T & "TT" & T, l))
               End Sub)
    End Sub

    ''' <summary>Ctrl+H in a tab that never ran it (the settings hold no find setup for it, as
    ''' after a restart) offers "Whole unit"; "chat" by "chien", "replace all": the units change,
    ''' the header line stays as it was.</summary>
    <Fact>
    Public Sub ReplaceAllKeepsTheHeader()
        withTm(Sub(tmPath)
                   Dim offered As String = ""
                   fx.Run(Sub()
                              Dim keepTabs As Integer = nbrTabs
                              nbrTabs = Math.Max(nbrTabs, fileChannel + 1)
                              fx.Main.saveConfig()
                              nbrTabs = keepTabs
                              File.WriteAllText(iniPathFile, Text.RegularExpressions.Regex.Replace(File.ReadAllText(iniPathFile), "File#" & (fileChannel + 1) & "FindSetup=[^\r\n]*", ""), Encoding.Unicode)
                              fx.Main.loadConfig()
                              closeBinaryFile()
                              fx.Main.userOpensFile(tmPath)
                          End Sub)
                   fx.Answer = Function(f)
                                   If TypeOf f Is busForm AndAlso busFormDialogName = "find" Then
                                       offered = DirectCast(ReorganizeExportTests.control(f, "ComboBox1"), ComboBox).Text
                                       DirectCast(ReorganizeExportTests.control(f, "TextBox1"), TextBox).Text = "chat"
                                       DirectCast(ReorganizeExportTests.control(f, "TextBox2"), TextBox).Text = "chien"
                                       DirectCast(ReorganizeExportTests.control(f, "Button1"), Button).PerformClick()
                                       Return True
                                   End If
                                   If TypeOf f Is filterTest AndAlso filterDialog = "confirm" Then
                                       ' filterTest swallows the first close after its layout: the user's click closes it.
                                       GetType(filterTest).GetField("cancelClosing", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(f, False)
                                       DirectCast(ReorganizeExportTests.control(f, "Button4"), Button).PerformClick()
                                       Return True
                                   End If
                                   Return False
                               End Function
                   pressKey(Keys.Control Or Keys.H)
                   Assert.Equal("Whole unit", offered)
                   Assert.Contains("WfDialog: Find-replace: done: 5 lines were examined.~~Replacements occurred in 2 lines.", fx.Messages)
                   Dim lines() As String = linesOf(tmPath)
                   Assert.Equal(Header, lines(0))
                   Assert.Equal({units(0).Replace("chat", "chien"), units(1), units(2), units(3), units(4).Replace("chat", "chien")}, lines.Skip(1).ToArray)
               End Sub)
    End Sub

End Class
