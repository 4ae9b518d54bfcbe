Imports System.Windows.Forms

''' <summary>Starting and closing the program, and the main window's entry points: the address bar
''' and the ☰ menu, as a user's keys and clicks reach them.</summary>
<Collection("Program")>
Public Class MainWindowTests
    Private ReadOnly fx As ProgramFixture

    Public Sub New(fx As ProgramFixture)
        Me.fx = fx
        fx.Messages.Clear()
    End Sub

    ''' <summary>A control or handler of the main form (Friend and Private members, by reflection).</summary>
    Private Shared Function member(ByVal theName As String) As Reflection.MemberInfo
        Return GetType(Solnorix).GetMember(theName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)(0)
    End Function

    Private Shared Function control(Of T As Control)(ByVal main As Solnorix, ByVal theName As String) As T
        Return DirectCast(DirectCast(member(theName), Reflection.PropertyInfo).GetValue(main), T)
    End Function

    Friend Shared Sub handle(ByVal main As Solnorix, ByVal handler As String, ByVal sender As Object, ByVal e As EventArgs)
        DirectCast(member(handler), Reflection.MethodInfo).Invoke(main, {sender, e})
    End Sub

    ''' <summary>A TMX of three units, written into dir.</summary>
    Private Shared Function writeTmx(ByVal dir As String) As String
        Dim tmx As String = Path.Combine(dir, "tm.tmx")
        Dim units As String = ""
        For Each pair As String() In {({"The cat sleeps.", "Le chat dort."}), ({"Two dogs run.", "Deux chiens courent."}), ({"Good night.", "Bonne nuit."})}
            units &= "<tu><tuv xml:lang=""en-US""><seg>" & pair(0) & "</seg></tuv><tuv xml:lang=""fr-FR""><seg>" & pair(1) & "</seg></tuv></tu>" & vbCrLf
        Next
        File.WriteAllText(tmx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<tmx version=""1.4"">" & vbCrLf &
                          "<header creationtool=""test"" segtype=""sentence"" o-tmf=""txt"" adminlang=""en-US"" srclang=""en-US"" datatype=""plaintext""/>" & vbCrLf &
                          "<body>" & vbCrLf & units & "</body>" & vbCrLf & "</tmx>" & vbCrLf)
        Return tmx
    End Function

    ''' <summary>Types thePath into the address bar and presses Enter (addressBox_KeyUp); the languages
    ''' of the TMX are confirmed with OK.</summary>
    Friend Shared Sub typeAddress(ByVal f As ProgramFixture, ByVal thePath As String)
        f.Answer = Function(d)
                       If Not TypeOf d Is busForm OrElse busFormDialogName <> "languagesTMX" Then Return False
                       DirectCast(d.Controls.Find("Button1", True)(0), Button).PerformClick()
                       Return True
                   End Function
        f.Run(Sub()
                  Dim box As TextBox = control(Of TextBox)(f.Main, "addressBox")
                  box.Text = thePath
                  handle(f.Main, "addressBox_KeyUp", box, New KeyEventArgs(Keys.Enter))
              End Sub)
    End Sub

    ''' <summary>Runs test from the welcome page: every tab is closed before and after, as its x
    ''' closes it (closeTab), and the main timer that a menu click starts is stopped.</summary>
    Friend Shared Sub fromWelcomePage(ByVal fx As ProgramFixture, ByVal test As Action)
        Dim closeTabs As Action = Sub() fx.Run(Sub()
                                                   countReorganizeTabs()
                                                   For i As Integer = 4 To 0 Step -1
                                                       If fileName(i, 0).Length > 0 Then fx.Main.closeTab(i, "")
                                                   Next
                                                   DirectCast(DirectCast(member("Timer1"), Reflection.PropertyInfo).GetValue(fx.Main), Timer).Stop()
                                               End Sub)
        closeTabs()
        Try
            test()
        Finally
            closeTabs()
        End Try
    End Sub

    ''' <summary>Runs test(tmx) with a TMX of three units open, typed into the address bar.</summary>
    Private Sub withTmOpen(ByVal test As Action(Of String))
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "PlusTools-main-" & Guid.NewGuid.ToString("N"))).FullName
        Try
            fromWelcomePage(fx, Sub()
                                Dim tmx As String = writeTmx(dir)
                                typeAddress(fx, tmx)
                                test(tmx)
                            End Sub)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>Clicks the ☰ icon and then the menu row theLabel: the row's CellMouseUp and the tick
    ''' of the main timer that runs the chosen entry.</summary>
    Private Sub clickMenu(ByVal theLabel As String)
        fx.Run(Sub()
                   Dim icon As Label = control(Of Label)(fx.Main, "iconHamburger")
                   handle(fx.Main, "hamburgerMenu_MouseUp", icon, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                   Dim menu As DataGridView = control(Of DataGridView)(fx.Main, "DataGridView2")
                   Dim row As DataGridViewRow = menu.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells(1).Value).Trim = theLabel)
                   menu.ClearSelection()
                   row.Selected = True
                   handle(fx.Main, "DataGridView2_CellMouseUp", menu, New DataGridViewCellMouseEventArgs(1, row.Index, 5, 5, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)))
                   fx.Main.Timer1_Tick(Nothing, EventArgs.Empty)
               End Sub)
    End Sub

    ''' <summary>With no file open, a ☰ entry opens its dialog (closed by the guard), and only it.</summary>
    Private Sub menuEntryOpens(ByVal theLabel As String, ByVal dialog As String)
        fromWelcomePage(fx, Sub()
                            clickMenu(theLabel)
                            Assert.Equal(dialog, String.Join(" | ", fx.Messages))
                        End Sub)
    End Sub

    ''' <summary>A typed path + Enter in the address bar opens the file in the grid.</summary>
    <Fact>
    Public Sub AddressBarOpensTheTypedPath()
        withTmOpen(Sub(tmx) Assert.Equal({tmx, "1", "3", "Deux chiens courent."}, fx.Run(Function() {fileName(fileChannel, 0), CStr(nbrTabs), CStr(fx.Grid.RowCount), fx.RowText(1)(gridTargetIdx)})))
    End Sub

    ''' <summary>A file opened from the address bar shows its first row (a TM's column headers): the
    ''' address box lies between the tabs and the grid, not over the grid.</summary>
    <Fact>
    Public Sub AddressBarLiesBetweenTheTabsAndTheGrid()
        withTmOpen(Sub(tmx) fx.Run(Sub()
                                       Dim box As TextBox = control(Of TextBox)(fx.Main, "addressBox")
                                       Assert.True(box.Visible And fx.Grid.Visible)
                                       Assert.InRange(box.Top, control(Of Label)(fx.Main, "tabLabel0").Bottom, fx.Grid.Top - box.Height)
                                   End Sub))
    End Sub

    ''' <summary>Once a TM is open the ☰ icon is on top, where a click reaches it, and its
    ''' menu entries run: Custom export writes the units, Reorganize and Append open their dialogs.</summary>
    <Fact>
    Public Sub MenuIsOverTheGridAndItsEntriesRun()
        withTmOpen(Sub(tmx)
                       fx.Run(Sub()
                                  Dim icon As Label = control(Of Label)(fx.Main, "iconHamburger")
                                  Dim center As New Drawing.Point(icon.Left + icon.Width \ 2, icon.Top + icon.Height \ 2)
                                  Assert.Same(icon, fx.Main.GetChildAtPoint(center))
                              End Sub)
                       fx.Messages.Clear()
                       fx.Answer = Function(f)
                                       If Not TypeOf f Is busForm OrElse busFormDialogName <> "customExport" Then Return False
                                       DirectCast(f.Controls.Find("CheckBox1", True)(0), CheckBox).Checked = True
                                       DirectCast(f.Controls.Find("CheckBox2", True)(0), CheckBox).Checked = True
                                       DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()
                                       Return True
                                   End Function
                       clickMenu("Custom export")
                       Assert.Equal("The cat sleeps." & vbTab & "Le chat dort.", File.ReadAllLines(applicationDir & "clipboard.tmp.txt")(0))
                       clickMenu("Reorganize file")
                       clickMenu("Append a TM")
                       Dim expected As String() = {"busForm: Custom export: customExport", "WfDialog: custom export (all lines): done: 3 lines", "busForm: Reorganize: reorganize", "DialogForm: Open"}
                       Assert.Equal(expected.Length, fx.Messages.Count)
                       For i As Integer = 0 To expected.Length - 1
                           Assert.StartsWith(expected(i), fx.Messages(i))
                       Next
                   End Sub)
    End Sub

    ''' <summary>☰ Open a file shows the open dialog; the file chosen there opens in the tab, which is
    ''' counted, so closing keeps it.</summary>
    <Fact>
    Public Sub MenuOpenAFileOpensTheChosenFile()
        menuEntryOpens("Open a file", "DialogForm: Open")
        ' The file dialog keeps the folder of the file chosen: one that stays for the whole run.
        Dim tmx As String = writeTmx(Directory.CreateDirectory(Path.Combine(fx.AppDir, "open")).FullName)
        fromWelcomePage(fx, Sub()
                            fx.Answer = Function(f)
                                            If SettingsNewTmTests.answerSaveAs(f, tmx, "Open", "Open") Then Return True
                                            If Not TypeOf f Is busForm OrElse busFormDialogName <> "languagesTMX" Then Return False
                                            DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()
                                            Return True
                                        End Function
                            clickMenu("Open a file")
                            Assert.Equal({tmx, "1", "3"}, fx.Run(Function() {fileName(fileChannel, 0), CStr(nbrTabs), CStr(fx.Grid.RowCount)}))
                        End Sub)
    End Sub

    <Fact>
    Public Sub MenuAlignOpensTheAligner()
        menuEntryOpens("Align", "filterTest: +Tools Aligner")
    End Sub

    <Fact>
    Public Sub MenuAboutOpensWithNoFile()
        menuEntryOpens("About", "filterTest: About +Tools")
    End Sub

    ''' <summary>☰ New document from scratch: the pasted text becomes a document, one paragraph a row;
    ''' Cancel makes none.</summary>
    <Fact>
    Public Sub NewDocumentFromScratchShowsThePastedText()
        Dim paragraphs As String() = {"The first paragraph of the new document is here. It has two sentences.", "The second paragraph follows, long enough to pass the limit of one hundred characters."}
        fromWelcomePage(fx, Sub()
                            clickMenu("New document from scratch")
                            Assert.Equal("busForm: Paste or type the text: document", String.Join(" | ", fx.Messages))
                            Assert.Equal("", fx.Run(Function() fileName(0, 0)))
                            fx.Answer = Function(f)
                                            If Not TypeOf f Is busForm Then Return False
                                            If busFormDialogName = "document" Then DirectCast(f.Controls.Find("TextBox1", True)(0), TextBox).Text = String.Join(vbCrLf, paragraphs)
                                            DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()
                                            Return True
                                        End Function
                            clickMenu("New document from scratch")
                            Dim rows As String() = fx.Run(Function() fx.Grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(gridSourceIdx).Value)).ToArray)
                            Assert.Equal(applicationDir & "pToolsDoc.xml", fx.Run(Function() fileName(fileChannel, 0)))
                            Assert.Contains(rows, Function(r) r.Contains(paragraphs(0)))
                            Assert.Contains(rows, Function(r) r.Contains(paragraphs(1)))
                        End Sub)
    End Sub

    ''' <summary>☰ New document from scratch once a file was read (and its tab closed): the text box
    ''' starts empty.</summary>
    <Fact>
    Public Sub NewDocumentFromScratchStartsEmpty()
        withTmOpen(Sub(tmx)
                       fx.Run(Sub() fx.Main.closeTab(0, ""))
                       Dim shown As String = Nothing
                       fx.Answer = Function(f)
                                       If TypeOf f Is busForm AndAlso busFormDialogName = "document" Then shown = f.Controls.Find("TextBox1", True)(0).Text
                                       Return False
                                   End Function
                       clickMenu("New document from scratch")
                       Assert.Equal("", shown)
                   End Sub)
    End Sub

    ''' <summary>At the window's saved width (1024) and at the screen's, set as the window manager
    ''' resizes it (ResizeEnd), the title icons (✕, □, –) lie inside the window at its right, and a
    ''' click at the middle of ✕ reaches it.</summary>
    <Fact>
    Public Sub TitleIconsStayInsideTheWindowAtItsRight()
        Dim resize As Action(Of Integer) = Sub(theWidth) fx.Run(Sub()
                                                                    fx.Main.Width = theWidth
                                                                    handle(fx.Main, "Solnorix_ResizeEnd", fx.Main, EventArgs.Empty)
                                                                End Sub)
        Dim savedWidth As Integer = fx.Run(Function() fx.Main.Width)
        Try
            For Each theWidth As Integer In {1024, 1280}
                resize(theWidth)
                Dim placed As String = fx.Run(Function()
                                                  Dim close As Label = control(Of Label)(fx.Main, "iconClose")
                                                  Dim atMiddle As Control = fx.Main.GetChildAtPoint(New Drawing.Point(close.Left + close.Width \ 2, close.Top + close.Height \ 2))
                                                  Dim inside = {"iconClose", "iconMax", "iconMin"}.Select(Function(n) control(Of Label)(fx.Main, n).Right).Select(Function(r) r <= fx.Main.ClientSize.Width And r > fx.Main.ClientSize.Width - 200)
                                                  Return String.Join(" ", inside) & " " & (atMiddle Is close)
                                              End Function)
                Assert.Equal(theWidth & ": True True True True", theWidth & ": " & placed)
            Next
        Finally
            resize(savedWidth)
        End Try
    End Sub

    ''' <summary>Closing the window (as Alt+F4 through the window manager does) keeps the settings and
    ''' tabs; the program then starts a second and a third time with them. Each start runs in an
    ''' application domain of its own, so it begins from the program's first state as a new process
    ''' does, with the same settings folder.</summary>
    <Fact>
    Public Sub StartsAgainWithTheTabsOfTheLastSession()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "PlusTools-start-" & Guid.NewGuid.ToString("N"))).FullName
        Try
            Dim tmx As String = writeTmx(dir)
            Dim shown As String = tmx & " 3 rows Le chat dort. 2 []"
            Assert.Equal(shown, startInDomain(dir, tmx))
            Assert.Contains("File#1PathName=" & tmx, File.ReadAllText(Path.Combine(dir, "PlusTools.ini")))
            Assert.Equal(shown, startInDomain(dir, ""))
            Assert.Equal(shown, startInDomain(dir, ""))
        Finally
            ' A start that fails deletes the folder itself (ProgramFixture).
            If Directory.Exists(dir) Then Directory.Delete(dir, True)
        End Try
    End Sub

    Private Shared Function startInDomain(ByVal dir As String, ByVal typedPath As String) As String
        Dim setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile}
        Dim domain As AppDomain = AppDomain.CreateDomain("PlusTools start", Nothing, setup)
        Try
            domain.SetData("PlusTools.AppDir", dir)
            Dim run As ProgramRun = DirectCast(domain.CreateInstanceAndUnwrap(GetType(ProgramRun).Assembly.FullName, GetType(ProgramRun).FullName), ProgramRun)
            Return run.StartAndClose(typedPath)
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    ''' <summary>One run of the program in its own application domain.</summary>
    Public Class ProgramRun
        Inherits MarshalByRefObject

        ''' <summary>Starts the program, types typedPath into the address bar when given, and closes the
        ''' window. Returns the open file, its rows and first target, the system chosen (osType)
        ''' and the user's initials (none given).</summary>
        Public Function StartAndClose(ByVal typedPath As String) As String
            Dim f As New ProgramFixture()
            If typedPath <> "" Then typeAddress(f, typedPath)
            Dim shown As String = f.Run(Function() fileName(fileChannel, 0) & " " & f.Grid.RowCount & " rows " & f.RowText(0)(gridTargetIdx) & " " & osType & " [" & fileUserInitials & "]")
            f.Run(Sub() f.Main.Close())
            Return shown
        End Function
    End Class

End Class
