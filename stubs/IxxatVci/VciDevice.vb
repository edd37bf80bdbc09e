' STAND-IN for the IXXAT adapter's vendor driver (IXXAT.dll). No adapter is attached to these
' machines: this simulates one single-channel adapter whose bus carries the program's own frames
' back as echoes. Only what IXXATCanProbeHWInterface calls exists.

Public Class VciDevice

    Public Event MessageReceived(ByVal channel As Integer, ByVal id As Integer, ByVal extended As Boolean,
                                 ByVal data() As Byte, ByVal timeMs As Integer, ByVal echo As Boolean)

    Private Shared ReadOnly devices As VciDevice() = {New VciDevice("HW000001")}
    Private ReadOnly openChannels As New HashSet(Of Integer)
    Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()

    Public ReadOnly Property SerialNumber As String
    Public ReadOnly Property ChannelCount As Integer = 1

    Private Sub New(ByVal serial As String)
        SerialNumber = serial
    End Sub

    Public Shared Function EnumerateDevices() As VciDevice()
        Return devices
    End Function

    Public Function OpenChannel(ByVal channel As Integer) As Boolean
        If channel < 0 OrElse channel >= ChannelCount Then Return False
        SyncLock openChannels
            openChannels.Add(channel)
        End SyncLock
        Return True
    End Function

    Public Sub CloseChannel(ByVal channel As Integer)
        SyncLock openChannels
            openChannels.Remove(channel)
        End SyncLock
    End Sub

    ''' <summary>Sends a frame; the simulated bus returns it as an echo on a worker thread.</summary>
    Public Function Transmit(ByVal channel As Integer, ByVal id As Integer, ByVal extended As Boolean, ByVal data() As Byte) As Boolean
        SyncLock openChannels
            If Not openChannels.Contains(channel) Then Return False
        End SyncLock
        Dim copy = CType(data.Clone(), Byte())
        Dim timeMs = CInt(clock.ElapsedMilliseconds)
        Threading.ThreadPool.QueueUserWorkItem(Sub() RaiseEvent MessageReceived(channel, id, extended, copy, timeMs, True))
        Return True
    End Function
End Class
