' ProgramFixture: the real main form, loaded once per test run, for tests that drive the program.
'
' Use it from a test class in the "Program" collection:
'
'     <Collection("Program")>
'     Public Class MyJobTests
'         Private ReadOnly fx As ProgramFixture
'         Public Sub New(fx As ProgramFixture)
'             Me.fx = fx
'             fx.Messages.Clear()
'         End Sub
'         <Fact> Public Sub SomeJob()
'             fx.Run(Sub() fx.Main.userOpensFile(path))   ' program code runs on the form's thread
'             Assert.Equal(3, fx.Run(Function() fx.Grid.RowCount))
'             Assert.Equal("Le chat dort.", fx.RowText(0)(gridTargetIdx))
'             Assert.Empty(fx.Messages)                    ' no message box came up
'         End Sub
'     End Class
'
' - The form is the program's own default instance (My.Forms.Solnorix, the "Solnorix" that all
'   module code uses), created and run with Application.Run on a thread of its own, as the program
'   starts it (Load and Shown have run). Default instances (Solnorix, busForm, filterTest ...) are
'   per thread: call program code only inside fx.Run(...), which runs it on the form's thread and
'   passes back its exceptions. AppState variables may be set from the test itself.
' - applicationDir (settings, PlusTools.ini, events.log) is a folder under Path.GetTempPath(),
'   deleted when the run ends. The first-start OS dialog is answered "Linux".
' - Guard: every modal dialog other than progressBar (WfDialog from WfMessageBox/showHelp,
'   busForm, filterTest, ...) that opens during fx.Run is recorded in fx.Messages as
'   "<form type>: <title>: <text>" (WfDialog: msgBoxTitle and msgBoxText; busForm:
'   busFormDialogName) and then closed as a user would cancel it: busformReturn is 2 (Cancel)
'   unless the dialog's own Cancel button sets another value. To answer instead, set fx.Answer to a
'   function that gets the open form and returns True when it has answered it itself (for a
'   WfDialog, fx.Reply(form, 6) answers Yes, fx.Reply(form, 1) OK, fx.Reply(form, 7) No).
'   fx.Answer is cleared by fx.Run when it ends; a dialog still open a tick after its answer is
'   cancelled as above. fx.Grid is ResultsGrid (read it inside fx.Run); fx.RowText(i) gives the
'   cell texts of grid row i.
Imports System.Threading
Imports System.Windows.Forms

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class

Public Class ProgramFixture
    Implements IDisposable

    ''' <summary>The program's main form (the default instance on the form's thread).</summary>
    Public ReadOnly Property Main As Solnorix
    ''' <summary>The settings folder given to the program (applicationDir).</summary>
    Public ReadOnly Property AppDir As String
    ''' <summary>Dialogs that opened (and were closed by the guard), oldest first.</summary>
    Public ReadOnly Property Messages As New List(Of String)
    ''' <summary>Optional answer for the next dialogs; True when it answered the form itself.</summary>
    Public Property Answer As Func(Of Form, Boolean)

    Private ReadOnly uiThread As Thread
    Private ReadOnly ready As New ManualResetEventSlim(False)
    Private startError As Exception
    Private guard As System.Windows.Forms.Timer

    Public Sub New()
        ' An application domain may name the folder (data "PlusTools.AppDir"), to start again with it.
        AppDir = If(TryCast(AppDomain.CurrentDomain.GetData("PlusTools.AppDir"), String), Path.Combine(Path.GetTempPath(), "PlusTools-app-" & Guid.NewGuid.ToString("N")))
        Directory.CreateDirectory(AppDir)
        applicationDir = AppDir & "/"
        uiThread = New Thread(AddressOf runProgram)
        uiThread.IsBackground = True
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.Start()
        If Not ready.Wait(TimeSpan.FromSeconds(120)) Or startError IsNot Nothing Then
            ' xunit does not dispose a fixture that failed to start.
            Try
                Directory.Delete(AppDir, True)
            Catch ex As Exception
            End Try
            Throw New Exception("The main form did not start.", startError)
        End If
        Messages.Clear()
    End Sub

    Private Sub runProgram()
        Try
            ' My.Forms is Friend in the program: its default instance is reached by reflection.
            Dim myProject As Type = GetType(Solnorix).Assembly.GetType("PlusTools.My.MyProject")
            Dim forms As Object = myProject.GetProperty("Forms", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
            _Main = DirectCast(forms.GetType().GetProperty("Solnorix").GetValue(forms), Solnorix)
            guard = New System.Windows.Forms.Timer With {.Interval = 150}
            AddHandler guard.Tick, AddressOf closeDialogs
            guard.Start()
            ' The first start asks for the system: Linux, as a user here would answer.
            Answer = Function(f)
                         If Not TypeOf f Is busForm OrElse busFormDialogName <> "OS" Then Return False
                         DirectCast(f.Controls.Find("RadioButton3", True)(0), RadioButton).Checked = True
                         DirectCast(f.Controls.Find("Button1", True)(0), Button).PerformClick()
                         Return True
                     End Function
            ' Shown runs the program's own Shown handler first; ready is set after it.
            AddHandler Main.Shown, Sub() Main.BeginInvoke(New Action(Sub()
                                                                         Answer = Nothing
                                                                         ready.Set()
                                                                     End Sub))
            Application.Run(Main)
        Catch ex As Exception
            startError = ex
            ready.Set()
        End Try
    End Sub

    ''' <summary>Runs program code on the form's thread and waits for it; its exception is rethrown.</summary>
    Public Sub Run(ByVal action As Action)
        Dim failure As Exception = Nothing
        Try
            Main.Invoke(New Action(Sub()
                                       Try
                                           action()
                                       Catch ex As Exception
                                           failure = ex
                                       End Try
                                   End Sub))
        Finally
            Answer = Nothing
        End Try
        If failure IsNot Nothing Then Throw New Exception("Program code failed: " & failure.Message, failure)
    End Sub

    ''' <summary>Runs a function on the form's thread and returns its value.</summary>
    Public Function Run(Of T)(ByVal func As Func(Of T)) As T
        Dim result As T
        Run(Sub() result = func())
        Return result
    End Function

    ''' <summary>The main grid (ResultsGrid), where a file's units are shown.</summary>
    Public ReadOnly Property Grid As DataGridView
        Get
            ' The designer field is Friend: it is read by reflection.
            Return DirectCast(GetType(Solnorix).GetProperty("ResultsGrid", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Main), DataGridView)
        End Get
    End Property

    ''' <summary>The text of the cells of one grid row, read on the form's thread.</summary>
    Public Function RowText(ByVal row As Integer) As String()
        Return Run(Function() Grid.Rows(row).Cells.Cast(Of DataGridViewCell).Select(Function(c) If(c.Value Is Nothing, "", c.Value.ToString)).ToArray)
    End Function

    ''' <summary>Answers an open WfDialog: 1 OK, 6 Yes, 7 No, 2 Cancel.</summary>
    Public Sub Reply(ByVal dialog As Form, ByVal theAnswer As Integer)
        busformReturn = theAnswer
        doNotCloseForm = False
        dialog.DialogResult = If(theAnswer = 1 Or theAnswer = 6, DialogResult.OK, DialogResult.Cancel)
    End Sub

    ' Dialogs already met: one that is still open on the next tick (its answer did not close it)
    ' is cancelled.
    Private ReadOnly seen As New HashSet(Of Form)

    Private Sub closeDialogs(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f Is Main OrElse Not f.Visible OrElse Not f.Modal OrElse TypeOf f Is progressBar Then Continue For
            If seen.Add(f) Then
                ' The dialogs are default instances, shown again later: forgotten once hidden.
                AddHandler f.VisibleChanged, AddressOf forgetDialog
                Dim theText As String = f.Text
                If TypeOf f Is WfDialog Then theText = msgBoxTitle & ": " & msgBoxText
                If TypeOf f Is busForm Then theText = f.Text & ": " & busFormDialogName
                Messages.Add(f.GetType().Name & ": " & theText)
                If Answer IsNot Nothing AndAlso Answer(f) Then Continue For
            End If
            doNotCloseForm = False
            Dim cancel As Control = f.Controls.Find(If(TypeOf f Is WfDialog, "ButtonCancel", "Button2"), True).FirstOrDefault
            If cancel IsNot Nothing AndAlso cancel.Visible AndAlso TypeOf cancel Is Button Then
                DirectCast(cancel, Button).PerformClick()
            End If
            If f.Visible Then
                busformReturn = 2
                doNotCloseForm = False
                f.DialogResult = DialogResult.Cancel
            End If
        Next
    End Sub

    Private Sub forgetDialog(sender As Object, e As EventArgs)
        Dim f As Form = DirectCast(sender, Form)
        If f.Visible Then Exit Sub
        RemoveHandler f.VisibleChanged, AddressOf forgetDialog
        seen.Remove(f)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Main.Invoke(New Action(Sub()
                                       Main.Close()
                                   End Sub))
            uiThread.Join(TimeSpan.FromSeconds(20))
        Catch ex As Exception
        End Try
        Try
            Directory.Delete(AppDir, True)
        Catch ex As Exception
        End Try
    End Sub

End Class
