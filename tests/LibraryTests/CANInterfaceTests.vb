Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports CANInterfaceLib.CANInterfaceClass

''' <summary>
''' One interface for all the tests, as the program has: the adapters' registration events are
''' Shared, so every instance ever made receives them.
''' </summary>
Public Class CANInterfaceFixture : Implements IDisposable
    ''' <summary>
    ''' Created once and shared by every test in this class, so probes found by any
    ''' CheckForCANProbes call pile up in Found for the whole class.
    ''' </summary>
    Public ReadOnly Can As New CANInterfaceClass()
    ''' <summary>
    ''' Holds the keys reported with HW_FOUND, in arrival order. It is never cleared, so the adapter
    ''' theory can check that a key is absent before its setting exists and present after.
    ''' </summary>
    Public ReadOnly Found As New List(Of String)
    Public Sub New()
        ' The handler is attached before the first search, so adapters present at start are
        ' recorded too.
        AddHandler Can.CANConnectionStatusChange,
            Sub(ByRef table As Hashtable, status As HWConnectionStatusEnum)
                ' Only HW_FOUND tables are recorded. Other statuses are ignored, so a key once
                ' found stays in the list.
                If status = HWConnectionStatusEnum.HW_FOUND Then Found.AddRange(table.Keys.Cast(Of String))
            End Sub
        Can.CheckForCANProbes()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Can.Dispose()
    End Sub
End Class

Public Class CANInterfaceTests : Implements IClassFixture(Of CANInterfaceFixture), IDisposable
    Private ReadOnly fixture As CANInterfaceFixture
    Private ReadOnly can As CANInterfaceClass
    ''' <summary>
    ''' Filled from the interface's receive event. xUnit builds a new instance per test, so each
    ''' test starts with an empty collection.
    ''' </summary>
    Private ReadOnly frames As New Concurrent.BlockingCollection(Of LongCANMsg)

    Public Sub New(ByVal fixture As CANInterfaceFixture)
        Me.fixture = fixture
        can = fixture.Can
        ' The handler goes on the shared interface, so Dispose must remove it, or frames would
        ' keep landing in the collections of finished tests.
        AddHandler can.RxCANMsg, AddressOf OnRx
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler can.RxCANMsg, AddressOf OnRx
    End Sub

    ''' <summary>
    ''' Runs on whatever thread raises the event; the BlockingCollection is what lets NextFrame
    ''' block until a frame is added here.
    ''' </summary>
    Private Sub OnRx(ByRef msg As LongCANMsg, ByVal probe As InterfaceInfoStruct)
        frames.Add(msg)
    End Sub

    ''' <summary>
    ''' Takes frames in arrival order and drops every one whose m_TxMsg differs from isTx, so a
    ''' transmit echo never satisfies a wait for a received frame. Each take waits at most 5 s and
    ''' fails the test on timeout.
    ''' </summary>
    Private Function NextFrame(ByVal isTx As Boolean) As LongCANMsg
        Dim msg As LongCANMsg = Nothing
        Do
            Assert.True(frames.TryTake(msg, 5000), "no frame arrived")
        Loop Until msg.m_TxMsg = isTx
        Return msg
    End Function

    ''' <summary>Connects a probe, typing the given answers into the interface's InputBox prompts.</summary>
    Private Function ConnectAnswering(ByVal key As String, ByVal appHandle As Object, ParamArray answers() As String) As ChannelConnectionStatusEnum
        Dim pending As New Queue(Of String)(answers)
        ' A Windows Forms timer ticks on the UI thread, which the prompt's modal loop keeps
        ' pumping, so Tick runs while ConnectToCANProbe is blocked in a prompt.
        Using answerer As New Timer With {.Interval = 100}
            AddHandler answerer.Tick,
                Sub()
                    ' ToList takes a snapshot of OpenForms, because clicking the accept button
                    ' closes a form during the loop.
                    For Each f In Application.OpenForms.Cast(Of Form).ToList()
                        Dim box = f.Controls.OfType(Of TextBox).FirstOrDefault()
                        ' Any open form with an accept button and a text box gets the next answer
                        ' in order. Once the queue is empty, further prompts are left alone.
                        If f.AcceptButton IsNot Nothing AndAlso box IsNot Nothing AndAlso pending.Count > 0 Then
                            box.Text = pending.Dequeue()
                            f.AcceptButton.PerformClick()
                        End If
                    Next
                End Sub
            answerer.Start()
            ' Returning inside Using disposes the timer as soon as the connect call ends.
            Return can.ConnectToCANProbe(key, appHandle)
        End Using
    End Function

    Private Shared Function Frame(ByVal id As Integer, ByVal appHandle As Object, ParamArray data() As Byte) As LongCANMsg
        ' m_Network carries the app handle given at connect, the same value the interface stamps
        ' on frames from that probe.
        Return New LongCANMsg(data.Length, data) With {.m_dwID = id, .m_Network = appHandle, .m_dblTime = 1.5}
    End Function

    <Fact>
    Public Sub UdpInterfaceSendsAndReceivesFrames()
        ' The peer binds 34311, the third answer, so it receives what the program sends. It sends
        ' to 34310, the second answer, where the program listens.
        Using peer As New UdpClient(New IPEndPoint(IPAddress.Loopback, 34311))
            Assert.Equal(ChannelConnectionStatusEnum.CH_CONNECTED, ConnectAnswering("4:0.0", 7, "127.0.0.1", "34310", "34311"))

            ' Peer to program: ID LE32, DLC, data, one spare byte, LE32 milliseconds.
            Dim datagram As Byte() = {&H80, &HFF, &HEE, &H18, 3, 1, 2, 3, 0, &HDC, 5, 0, 0}
            peer.Send(datagram, datagram.Length, New IPEndPoint(IPAddress.Loopback, 34310))
            ' Trace: ID bytes 80 FF EE 18 read little-endian give 0x18EEFF80, and DLC 3 takes the
            ' bytes 1, 2, 3. The time bytes DC 05 00 00 are 1500 ms, which the interface reports
            ' as 1.5.
            Dim received = NextFrame(False)
            Assert.Equal(&H18EEFF80, received.m_dwID)
            Assert.Equal(3, received.m_bDLC)
            Assert.Equal(New Byte() {1, 2, 3}, received.m_bData.Take(3).ToArray())
            Assert.Equal(1.5, received.m_dblTime)
            Assert.Equal(7, received.m_Network)

            Assert.True(can.AddTxMsgToHwdQueue(Frame(&H18EA00F9, 7, 0, &HEE, 0)))
            peer.Client.ReceiveTimeout = 5000
            Dim sent = peer.Receive(Nothing)
            ' The frame goes out in the same layout: F9 00 EA 18 is 0x18EA00F9, then DLC 3, the
            ' three data bytes and the spare byte. The four time bytes after them are not
            ' compared.
            Assert.Equal(New Byte() {&HF9, 0, &HEA, &H18, 3, 0, &HEE, 0, 0}, sent.Take(9).ToArray())
            ' 13 = 4 ID bytes + 1 DLC + 3 data + 1 spare + 4 time.
            Assert.Equal(13, sent.Length)
            ' Each queued transmit frame is also raised through RxCANMsg with m_TxMsg set.
            Assert.Equal(&H18EA00F9, NextFrame(True).m_dwID)
        End Using
    End Sub

    <Fact>
    Public Sub TcpInterfaceSendsAndReceivesFrames()
        ' The program connects to both listeners. It reads frames from 35124, the second answer,
        ' and writes frames to 35125, the third.
        Dim rxListener As New TcpListener(IPAddress.Loopback, 35124), txListener As New TcpListener(IPAddress.Loopback, 35125)
        rxListener.Start() : txListener.Start()
        ' The interface's threads run in a culture with a decimal comma; the lines keep a point.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(ChannelConnectionStatusEnum.CH_CONNECTED, ConnectAnswering("5:0.0", 3, "127.0.0.1", "35124", "35125"))
            ' Blocks until the interface has made its receive connection.
            Using toProgram = rxListener.AcceptTcpClient()
                ' A line holds the time in brackets, an interface name and ID#data in hex.
                ' 0CF00400 gives 0x0CF00400, and sixteen hex digits give DLC 8; 12.25 must parse
                ' with its point under de-DE.
                Dim line = Text.Encoding.ASCII.GetBytes("(12.25) can0 0CF00400#F0FF7D401A00FFFF" & vbLf)
                toProgram.GetStream().Write(line, 0, line.Length)
                Dim received = NextFrame(False)
                Assert.Equal(&HCF00400, received.m_dwID)
                Assert.Equal(8, received.m_bDLC)
                Assert.Equal(New Byte() {&HF0, &HFF, &H7D, &H40, &H1A, 0, &HFF, &HFF}, received.m_bData.Take(8).ToArray())
                Assert.Equal(12.25, received.m_dblTime)

                Assert.True(can.AddTxMsgToHwdQueue(Frame(&H18EF80F9, 3, &HA, &HB)))
                Using fromProgram = txListener.AcceptTcpClient(), reader As New IO.StreamReader(fromProgram.GetStream())
                    ' Sent lines use the same form with interface can1 and data 0A0B for the two
                    ' bytes; the time has four to six decimals and a point.
                    Assert.Matches("^\(\d+\.\d{4,6}\) can1 18EF80F9#0A0B$", reader.ReadLine())
                End Using
                ' The peer closes the connection and the program connects again; a line then written
                ' in two parts arrives as one frame.
                toProgram.Close()
                ' Closing this end of the receive link makes the program connect again. The 5 s
                ' wait on the accept fails the test if it does not.
                Dim again = rxListener.AcceptTcpClientAsync()
                Assert.True(again.Wait(5000), "the receive connection was not made again")
                Using back = again.Result
                    ' The two writes are 300 ms apart, so the line is split across reads and must
                    ' be joined at the newline into one frame.
                    For Each part In {"(13.5) can0 18FECA00#0102", "0304" & vbLf}
                        ' part.Length counts characters, which equals the byte count here because
                        ' the text is ASCII.
                        back.GetStream().Write(Text.Encoding.ASCII.GetBytes(part), 0, part.Length)
                        Threading.Thread.Sleep(300)
                    Next
                    Dim whole = NextFrame(False)
                    Assert.Equal(New Byte() {1, 2, 3, 4}, whole.m_bData.Take(whole.m_bDLC).ToArray())
                End Using
                ' Disconnected while the peer is still there: a receive thread left reading a closed
                ' connection spins, and aborting it then can crash Mono.
                Assert.Equal(ChannelConnectionStatusEnum.CH_NOT_CONNECTED, can.DisconnectFromCANProbe("5:0.0", 3))
            End Using
        Finally
            ' Nothing restores the default, so later threads take the system culture again.
            Globalization.CultureInfo.DefaultThreadCurrentCulture = Nothing
            rxListener.Stop() : txListener.Stop()
        End Try
    End Sub

    <Theory>
    <InlineData("0:0.0", 1, "USBCAN_BUS_PEER", 34320)>
    <InlineData("3:0.0", 2, "IXXAT_BUS_PEER", 34330)>
    Public Sub AdapterStandInsReachTheBusPeerOfTheirSetting(ByVal key As String, ByVal appHandle As Integer, ByVal setting As String, ByVal adapterPort As Integer)
        ' The key must be absent first, so the later Contains shows that the setting, not an
        ' earlier search, made the adapter appear.
        Assert.DoesNotContain(key, fixture.Found)
        ' The value is adapterPort:adapterPort+1, e.g. 34320:34321. The program listens on the
        ' first, where the peer sends, and sends to the second, where the peer is bound.
        Environment.SetEnvironmentVariable(setting, adapterPort & ":" & (adapterPort + 1))
        Using peer As New UdpClient(New IPEndPoint(IPAddress.Loopback, adapterPort + 1))
            Try
                ' The found key reaches fixture.Found through the fixture's handler, because
                ' registration events reach every instance.
                can.CheckForCANProbes()
                Assert.Contains(key, fixture.Found)
                Assert.Equal(ChannelConnectionStatusEnum.CH_CONNECTED, can.ConnectToCANProbe(key, appHandle, BaudRateEnum._500kbps))
                Assert.True(can.AnyHardwareRunning)

                Assert.True(can.AddTxMsgToHwdQueue(Frame(&H18FECA00, appHandle, &H40, &HFF, &H64, 0, 3, 1, &HFF, &HFF)))
                peer.Client.ReceiveTimeout = 5000
                Dim sent = peer.Receive(Nothing)
                ' Same layout as the UDP probe: 00 CA FE 18 is 0x18FECA00, then DLC 8 and the
                ' eight data bytes.
                Assert.Equal(New Byte() {0, &HCA, &HFE, &H18, 8, &H40, &HFF, &H64, 0, 3, 1, &HFF, &HFF}, sent.Take(13).ToArray())
                Dim echo = NextFrame(True)
                Assert.Equal(&H18FECA00, echo.m_dwID)
                Assert.Equal(appHandle, echo.m_Network)

                ' 25 04 F0 0C read little-endian is 0x0CF00425. DLC 3 selects 9, 8, 7, followed by
                ' the spare byte and 1500 ms.
                Dim datagram As Byte() = {&H25, &H4, &HF0, &HC, 3, 9, 8, 7, 0, &HDC, 5, 0, 0}
                peer.Send(datagram, datagram.Length, New IPEndPoint(IPAddress.Loopback, adapterPort))
                Dim received = NextFrame(False)
                Assert.Equal(&HCF00425, received.m_dwID)
                Assert.Equal(New Byte() {9, 8, 7}, received.m_bData.Take(received.m_bDLC).ToArray())
                Assert.Equal(appHandle, received.m_Network)
                Assert.Equal(ChannelConnectionStatusEnum.CH_NOT_CONNECTED, can.DisconnectFromCANProbe(key, appHandle))
            Finally
                ' Cleared even on failure, so the next theory row and later searches do not see
                ' this adapter's setting.
                Environment.SetEnvironmentVariable(setting, Nothing)
            End Try
        End Using
    End Sub
End Class
