Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ZennoRio

' The program's windows share one UI thread: its tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's own MainForm, its default instance as the application framework starts it,
''' under Xvfb, in a fresh working directory. The settings folder "C:\JohnAlyzer User Data" is,
''' under Mono, a folder of that literal name in the working directory.
''' </summary>
Public MustInherit Class MainFormHarness : Implements IDisposable

    Protected Const SettingsFolder As String = "C:\JohnAlyzer User Data"
    Private ReadOnly startDirectory As String = Directory.GetCurrentDirectory()
    Protected ReadOnly work As String = Path.Combine(Path.GetTempPath(), "AppTests" & Guid.NewGuid().ToString("N"))
    ''' <summary>The title and text of every message or input box answered.</summary>
    Protected ReadOnly answered As New List(Of String)
    Protected ReadOnly failures As New List(Of String)
    ''' <summary>Texts typed, in turn, into the input boxes (and file dialogs) that come up.</summary>
    Protected ReadOnly typed As New Queue(Of String)
    Private WithEvents answerTimer As New Timer With {.Interval = 100}

    Protected Sub New()
        ' Mono's file dialog opens in the last folder used, a working folder of an earlier test
        ' that is gone by now, and then in the desktop folder: without one it stops on a message box.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
        Directory.CreateDirectory(work)
        Directory.SetCurrentDirectory(work)
        AddHandler Application.ThreadException, AddressOf RecordFailure
    End Sub

    Private Sub RecordFailure(sender As Object, e As Threading.ThreadExceptionEventArgs)
        failures.Add(e.Exception.ToString())
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        For Each f In Application.OpenForms.Cast(Of Form).ToList()
            f.Close()
        Next
        Pump(200)
        ' The program ends with its window; in one test run, closed windows would stay subscribed
        ' to the stack's Shared events.
        For Each t As Type In GetType(RavenVBJ1939Stack.NetworkMgt).Assembly.GetTypes().Where(Function(x) Not x.ContainsGenericParameters)
            For Each f As FieldInfo In t.GetFields(BindingFlags.Static Or BindingFlags.NonPublic).Where(Function(x) GetType([Delegate]).IsAssignableFrom(x.FieldType))
                Dim handlers = CType(f.GetValue(Nothing), [Delegate])
                If handlers Is Nothing Then Continue For
                For Each h In handlers.GetInvocationList().Where(Function(d) TypeOf d.Target Is Form AndAlso CType(d.Target, Form).IsDisposed)
                    handlers = [Delegate].Remove(handlers, h)
                Next
                f.SetValue(Nothing, handlers)
            Next
        Next
        RemoveHandler Application.ThreadException, AddressOf RecordFailure
        answerTimer.Dispose()
        Directory.SetCurrentDirectory(startDirectory)
        Try
            Directory.Delete(work, True)
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>Answers any modal box, so none hangs a test: types the next queued text first.</summary>
    Private Sub answerTimer_Tick(sender As Object, e As EventArgs) Handles answerTimer.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
            If box.Modal AndAlso box.AcceptButton IsNot Nothing Then
                Dim input = box.Controls.OfType(Of TextBox).FirstOrDefault()
                If input IsNot Nothing AndAlso typed.Count > 0 Then input.Text = typed.Dequeue()
                answered.Add(box.Text & ": " & String.Join(" ", box.Controls.OfType(Of Label).Select(Function(l) l.Text)))
                box.AcceptButton.PerformClick()
            End If
        Next
    End Sub

    Protected Shared Sub WriteSpecials(ByVal ParamArray lines() As String)
        Directory.CreateDirectory(SettingsFolder)
        File.WriteAllLines(SettingsFolder & "\Specials.txt", lines)
    End Sub

    ''' <summary>Runs the UI thread's messages for a while.</summary>
    Protected Shared Sub Pump(ByVal milliseconds As Integer)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        While clock.ElapsedMilliseconds < milliseconds
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>Runs the UI thread's messages until the condition holds; False on a time-out.</summary>
    Protected Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal timeoutMs As Integer = 5000) As Boolean
        Dim clock As Stopwatch = Stopwatch.StartNew()
        While Not condition()
            If clock.ElapsedMilliseconds > timeoutMs Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return True
    End Function

    ''' <summary>Shows the form and runs its messages past the one-second GUI switch.</summary>
    Protected Function ShowMainForm() As MainForm
        Dim form As MainForm = Global.ZennoRio.My.MyProject.Forms.MainForm
        answerTimer.Start()
        form.Show()
        Pump(2500)
        Return form
    End Function
End Class
