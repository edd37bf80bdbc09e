Imports System.IO
Imports System.Net
Imports System.Net.Sockets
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
    ''' <summary>Texts typed, in turn, into the input boxes that come up.</summary>
    Protected ReadOnly typed As New Queue(Of String)
    ''' <summary>Paths typed, in turn, into the name box of the file dialogs that come up.</summary>
    Protected ReadOnly dialogPaths As New Queue(Of String)
    Private lastDialogPath As String
    Private WithEvents answerTimer As New Timer With {.Interval = 100}
    ' A timer of its own: an accepted dialog may show a box of its own, which answerTimer answers.
    Private WithEvents dialogTimer As New Timer With {.Interval = 50, .Enabled = True}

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
        DropClosedWindowsHandlers()
        RemoveHandler Application.ThreadException, AddressOf RecordFailure
        answerTimer.Dispose()
        dialogTimer.Dispose()
        Directory.SetCurrentDirectory(startDirectory)
        Try
            Directory.Delete(work, True)
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>
    ''' The program ends with its window; in one test run, closed windows and their disposed CAN
    ''' interfaces would stay subscribed to the stack's and the adapters' Shared events.
    ''' </summary>
    Private Shared Sub DropClosedWindowsHandlers()
        Dim disposedInterface As FieldInfo = GetType(CANInterfaceLib.CANInterfaceClass).GetField("disposedValue", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim closed As Func(Of Object, Boolean) =
            Function(target) If(TypeOf target Is Form, CType(target, Form).IsDisposed,
                                TypeOf target Is CANInterfaceLib.CANInterfaceClass AndAlso CBool(disposedInterface.GetValue(target)))
        For Each t As Type In GetType(RavenVBJ1939Stack.NetworkMgt).Assembly.GetTypes().Concat(GetType(CANInterfaceLib.CANInterfaceClass).Assembly.GetTypes()).Where(Function(x) Not x.ContainsGenericParameters)
            For Each f As FieldInfo In t.GetFields(BindingFlags.Static Or BindingFlags.NonPublic).Where(Function(x) GetType([Delegate]).IsAssignableFrom(x.FieldType))
                Dim handlers = CType(f.GetValue(Nothing), [Delegate])
                If handlers Is Nothing Then Continue For
                For Each h In handlers.GetInvocationList().Where(Function(d) closed(d.Target))
                    handlers = [Delegate].Remove(handlers, h)
                Next
                f.SetValue(Nothing, handlers)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The stack is Shared: its networks, with the ECUs seen on them, outlive a closed window. A test
    ''' that connects drops them, so it starts on an empty bus.
    ''' </summary>
    Protected Shared Sub DropStackNetworks()
        GetType(RavenVBJ1939Stack.NetworkMgt).GetField("m_networks", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, New Hashtable)
    End Sub

    ''' <summary>Types the next queued path into the editable "File name:" box of a file dialog and accepts it.</summary>
    Private Sub dialogTimer_Tick(sender As Object, e As EventArgs) Handles dialogTimer.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
            Dim name As ComboBox = box.Controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            If box.Modal AndAlso name IsNot Nothing AndAlso box.AcceptButton IsNot Nothing Then
                If dialogPaths.Count > 0 Then
                    lastDialogPath = dialogPaths.Dequeue()
                    name.Text = lastDialogPath
                    box.AcceptButton.PerformClick()
                ElseIf lastDialogPath IsNot Nothing AndAlso name.Text = lastDialogPath Then
                    ' The path was refused: the dialog is closed so the test does not hang.
                    failures.Add("file dialog refused the path: " & String.Join(" ", answered))
                    box.Close()
                End If
            End If
        Next
    End Sub

    ''' <summary>Answers any modal box, so none hangs a test: types the next queued text first.</summary>
    Private Sub answerTimer_Tick(sender As Object, e As EventArgs) Handles answerTimer.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
            If box.Modal AndAlso box.AcceptButton IsNot Nothing Then
                Dim input = box.Controls.OfType(Of TextBox).FirstOrDefault()
                If input IsNot Nothing AndAlso typed.Count > 0 Then input.Text = typed.Dequeue()
                ' Mono's message box draws its text, kept in a field of its own, instead of a label.
                Dim message As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                answered.Add(box.Text & ": " & String.Join(" ", box.Controls.OfType(Of Label).Select(Function(l) l.Text)) & If(message Is Nothing, "", CStr(message.GetValue(box))))
                box.AcceptButton.PerformClick()
            End If
        Next
    End Sub

    ''' <summary>The receive path of a live frame: CanRxMsgEvent hands it to the J1939 stack.</summary>
    Protected Shared Sub Receive(ByVal msg As LongCanMsgLib.LongCANMsg)
        Assert.True(RavenVBJ1939Stack.NetworkMgt.AddReceiveMessage(msg, Nothing))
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

    Protected Shared Function FreeUdpPort() As Integer
        Using probe As New UdpClient(New IPEndPoint(IPAddress.Any, 0))
            Return CType(probe.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    Protected Shared Function UdpRow(ByVal form As MainForm) As DataGridViewRow
        Return form.dgvHardwareConnection.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("clmProbeID").Value) = "UDP Connection:0")
    End Function

    ''' <summary>A click on the row's status button in the hardware grid, as the grid raises it.</summary>
    Protected Shared Sub ClickStatus(ByVal form As MainForm, ByVal row As DataGridViewRow)
        Dim onClick As MethodInfo = GetType(DataGridView).GetMethod("OnCellContentClick", BindingFlags.Instance Or BindingFlags.NonPublic)
        onClick.Invoke(form.dgvHardwareConnection, {New DataGridViewCellEventArgs(row.Cells("clmStatus").ColumnIndex, row.Index)})
    End Sub

    ''' <summary>Connects the grid's UDP row to a peer, typing 127.0.0.1 and the two ports at the prompts.</summary>
    Protected Sub ConnectUdpRow(ByVal form As MainForm, ByVal programPort As Integer, ByVal peerPort As Integer)
        typed.Enqueue("127.0.0.1")
        typed.Enqueue(CStr(programPort))
        typed.Enqueue(CStr(peerPort))
        ClickStatus(form, UdpRow(form))
        Assert.True(WaitFor(Function() CStr(UdpRow(form).Cells("clmStatus").Value) = "Connected"), "UDP row not connected: " & String.Join("; ", answered))
    End Sub

    ''' <summary>Shows the form and runs its messages past the one-second GUI switch.</summary>
    Protected Function ShowMainForm() As MainForm
        ' A restart within one test: the window closed before is no longer subscribed.
        DropClosedWindowsHandlers()
        Dim form As MainForm = Global.ZennoRio.My.MyProject.Forms.MainForm
        answerTimer.Start()
        form.Show()
        Pump(2500)
        Return form
    End Function
End Class
