' STAND-IN for the IXXAT adapter's vendor driver (IXXAT.dll). No adapter is attached to these
' machines: without the environment variable IXXAT_BUS_PEER it finds none. With
' IXXAT_BUS_PEER=<adapter port>:<peer port> it simulates one single-channel adapter whose bus is a
' stubs/CanBusPeer on loopback, started with -tx <adapter port> -rx <peer port>: transmitted frames
' go to the peer in its UDP datagram layout and come back as echoes, and the peer's frames arrive as
' received frames, both stamped with the adapter's clock in ms. Only what IXXATCanProbeHWInterface
' calls exists.
Imports System.Net
Imports System.Net.Sockets

Public Class VciDevice

    Public Event MessageReceived(ByVal channel As Integer, ByVal id As Integer, ByVal extended As Boolean,
                                 ByVal data() As Byte, ByVal timeMs As Integer, ByVal echo As Boolean)

    Private Const PEER_SETTING As String = "IXXAT_BUS_PEER"
    Private Shared ReadOnly device As New VciDevice("HW000001")
    Private bus As UdpClient
    Private peer As IPEndPoint
    Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()

    Public ReadOnly Property SerialNumber As String
    Public ReadOnly Property ChannelCount As Integer = 1

    Private Sub New(ByVal serial As String)
        SerialNumber = serial
    End Sub

    Public Shared Function EnumerateDevices() As VciDevice()
        If Environment.GetEnvironmentVariable(PEER_SETTING) Is Nothing Then Return New VciDevice() {}
        Return {device}
    End Function

    Public Function OpenChannel(ByVal channel As Integer) As Boolean
        If channel < 0 OrElse channel >= ChannelCount Then Return False
        CloseChannel(channel)
        Dim ports = Environment.GetEnvironmentVariable(PEER_SETTING).Split(":"c)
        Try
            bus = New UdpClient(New IPEndPoint(IPAddress.Loopback, CInt(ports(0))))
        Catch ex As SocketException
            Return False
        End Try
        peer = New IPEndPoint(IPAddress.Loopback, CInt(ports(1)))
        Dim socket = bus
        Dim t As New Threading.Thread(Sub() ReceiveFromPeer(socket, channel)) With {.IsBackground = True}
        t.Start()
        Return True
    End Function

    Public Sub CloseChannel(ByVal channel As Integer)
        If bus IsNot Nothing Then bus.Close()
        bus = Nothing
    End Sub

    ''' <summary>The peer's datagrams: ID LE32, DLC, data, one spare byte, LE32 milliseconds.</summary>
    Private Sub ReceiveFromPeer(ByVal socket As UdpClient, ByVal channel As Integer)
        Try
            Do
                Dim d As Byte() = socket.Receive(New IPEndPoint(IPAddress.Any, 0))
                If d.Length < 5 OrElse d(4) > 8 OrElse d.Length < 10 + d(4) Then Continue Do
                Dim id = BitConverter.ToInt32(d, 0)
                Dim data(d(4) - 1) As Byte
                Array.Copy(d, 5, data, 0, data.Length)
                RaiseEvent MessageReceived(channel, id, id > &H7FF, data, CInt(clock.ElapsedMilliseconds), False)
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>Sends a frame to the peer; the adapter returns it as an echo on a worker thread.</summary>
    Public Function Transmit(ByVal channel As Integer, ByVal id As Integer, ByVal extended As Boolean, ByVal data() As Byte) As Boolean
        Dim socket = bus
        If socket Is Nothing Then Return False
        Dim copy = CType(data.Clone(), Byte())
        Dim timeMs = CInt(clock.ElapsedMilliseconds)
        Dim d(9 + data.Length) As Byte
        BitConverter.GetBytes(id).CopyTo(d, 0)
        d(4) = CByte(data.Length)
        data.CopyTo(d, 5)
        BitConverter.GetBytes(timeMs).CopyTo(d, 6 + data.Length)
        socket.Send(d, d.Length, peer)
        Threading.ThreadPool.QueueUserWorkItem(Sub() RaiseEvent MessageReceived(channel, id, extended, copy, CInt(clock.ElapsedMilliseconds), True))
        Return True
    End Function
End Class
