' STAND-IN for the USB-CAN adapter's vendor driver wrapper (UcanDotNET.dll). No adapter is attached
' to these machines: without the environment variable USBCAN_BUS_PEER it finds none. With
' USBCAN_BUS_PEER=<adapter port>:<peer port> it simulates one single-channel adapter at device
' index 0 whose bus is a stubs/CanBusPeer on loopback, started with -tx <adapter port> -rx <peer port>:
' written frames go to the peer in its UDP datagram layout and come back as echoes, and the peer's
' frames arrive as received frames, both stamped with the adapter's clock in ms.
' Only the members that LorvaLinModuleClass calls exist.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Written frames and frames from the peer feed one queue that ReadCanMsg drains first in, first
''' out, with CanMsgReceivedEvent raised after each arrival. InitHardware must come before InitCan.
''' InitCan starts a background receiver on a new socket, and that receiver ends when Shutdown
''' closes the socket.
''' </summary>
Public Class USBcanServer

    Public Enum ReturnCodeEnum As Byte
        USBCAN_SUCCESSFUL = 0
        USBCAN_ERR_RESOURCE = 1
        USBCAN_ERR_ILLPARAM = 2
        USBCAN_ERR_ILLHW = 3
        USBCAN_WARN_NODATA = 64
        USBCAN_WARN_NODRIVER = 65
        USBCAN_WARN_DLL_CHANNEL = 66
        USBCAN_WARN_FW_BOOTLOADER = 67
        USBCAN_WARN_UCANNET = 68
    End Enum

    Public Enum eUcanChannel As Byte
        USBCAN_CHANNEL_CH0 = 0
        USBCAN_CHANNEL_CH1 = 1
        USBCAN_CHANNEL_ALL = 254
    End Enum

    Public Enum eUcanBaudrate As Short
        USBCAN_BAUD_1MBit = 1
        USBCAN_BAUD_500kBit = 2
        USBCAN_BAUD_250kBit = 3
        USBCAN_BAUD_125kBit = 4
    End Enum

    <Flags>
    Public Enum tUcanMsgFrameFormat As Byte
        USBCAN_MSG_FF_STD = 0
        USBCAN_MSG_FF_ECHO = &H20
        USBCAN_MSG_FF_EXT = &H80
    End Enum

    Public Structure tCanMsgStruct
        Public m_dwID As Integer
        Public m_bFF As Byte
        Public m_bDLC As Byte
        Public m_bData() As Byte
        Public m_dwTime As Integer
    End Structure

    Public Structure tStatusStruct
        Public m_wCanStatus As Short
    End Structure

    Public Structure tUcanHardwareInfoEx
        Public m_dwSerialNr As Integer
        Public m_dwProductCode As Integer
        Public m_UcanHandle As Byte
    End Structure

    Public Structure tUcanChannelInfo
        Public m_dwBaudrate As Integer
    End Structure

    Public Event ConnectEvent()
    Public Event DisconnectEvent()
    Public Event CanMsgReceivedEvent(ByVal bDeviceNr As Byte, ByVal bChannel As Byte)
    Public Event StatusEvent(ByVal bDeviceNr As Byte, ByVal bChannel As Byte)

    Private Const SIMULATED_DEVICE As Byte = 0
    Private Const PEER_SETTING As String = "USBCAN_BUS_PEER"
    Private hardwareOpen As Boolean
    Private bus As UdpClient
    Private peer As IPEndPoint
    Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly rxQueue As New ConcurrentQueue(Of tCanMsgStruct)

    Public Function InitHardware(ByVal bDeviceNr As Byte) As Byte
        If bDeviceNr <> SIMULATED_DEVICE OrElse Environment.GetEnvironmentVariable(PEER_SETTING) Is Nothing Then Return ReturnCodeEnum.USBCAN_ERR_ILLHW
        hardwareOpen = True
        Return ReturnCodeEnum.USBCAN_SUCCESSFUL
    End Function

    Public Function GetHardwareInfo(ByRef hw As tUcanHardwareInfoEx, ByRef ch0 As tUcanChannelInfo, ByRef ch1 As tUcanChannelInfo) As Byte
        If Not hardwareOpen Then Return ReturnCodeEnum.USBCAN_ERR_ILLHW
        hw.m_dwSerialNr = 1000001
        hw.m_dwProductCode = 1
        hw.m_UcanHandle = SIMULATED_DEVICE
        Return ReturnCodeEnum.USBCAN_SUCCESSFUL
    End Function

    Public Shared Function CheckSupportTwoChannel(ByVal hw As tUcanHardwareInfoEx) As Boolean
        ' This stub always answers False, while the real library decides from the hardware it is
        ' given.
        Return False
    End Function

    Public Function InitCan(ByVal ch As Byte, ByVal btr As Short, ByVal baudEx As Integer, ByVal amr As Integer,
                            ByVal acr As Integer, ByVal mode As Byte, ByVal ocr As Byte) As Byte
        ' This stub checks only the channel. It ignores the bit timing, extended baud rate,
        ' acceptance mask and code, mode and output control arguments, which the real driver uses
        ' to configure the CAN controller.
        If Not hardwareOpen OrElse ch <> eUcanChannel.USBCAN_CHANNEL_CH0 Then Return ReturnCodeEnum.USBCAN_ERR_ILLPARAM
        Shutdown(ch, False)
        Dim ports = Environment.GetEnvironmentVariable(PEER_SETTING).Split(":"c)
        Try
            bus = New UdpClient(New IPEndPoint(IPAddress.Loopback, CInt(ports(0))))
        Catch ex As SocketException
            Return ReturnCodeEnum.USBCAN_ERR_RESOURCE
        End Try
        peer = New IPEndPoint(IPAddress.Loopback, CInt(ports(1)))
        Dim socket = bus
        Dim t As New Threading.Thread(Sub() ReceiveFromPeer(socket, ch)) With {.IsBackground = True}
        t.Start()
        Return ReturnCodeEnum.USBCAN_SUCCESSFUL
    End Function

    Public Function Shutdown(ByVal ch As Byte, ByVal fShutDownHardware As Boolean) As Byte
        If bus IsNot Nothing Then bus.Close()
        bus = Nothing
        If fShutDownHardware Then hardwareOpen = False
        Return ReturnCodeEnum.USBCAN_SUCCESSFUL
    End Function

    ''' <summary>The peer's datagrams: ID LE32, DLC, data, one spare byte, LE32 milliseconds.</summary>
    Private Sub ReceiveFromPeer(ByVal socket As UdpClient, ByVal ch As Byte)
        Try
            Do
                Dim d As Byte() = socket.Receive(New IPEndPoint(IPAddress.Any, 0))
                If d.Length < 5 OrElse d(4) > 8 OrElse d.Length < 10 + d(4) Then Continue Do
                Dim m As New tCanMsgStruct With {.m_dwID = BitConverter.ToInt32(d, 0), .m_bDLC = d(4), .m_bData = New Byte(7) {},
                                                 .m_dwTime = CInt(clock.ElapsedMilliseconds)}
                m.m_bFF = If(m.m_dwID > &H7FF, tUcanMsgFrameFormat.USBCAN_MSG_FF_EXT, tUcanMsgFrameFormat.USBCAN_MSG_FF_STD)
                Array.Copy(d, 5, m.m_bData, 0, m.m_bDLC)
                rxQueue.Enqueue(m)
                RaiseEvent CanMsgReceivedEvent(SIMULATED_DEVICE, ch)
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>Each written frame goes to the peer, and the adapter returns it as an echo.</summary>
    Public Function WriteCanMsg(ByVal ch As Byte, ByRef msgs() As tCanMsgStruct, ByRef count As Integer) As Byte
        Dim socket = bus
        If socket Is Nothing Then Return ReturnCodeEnum.USBCAN_ERR_RESOURCE
        For Each m In msgs
            Dim d(9 + m.m_bDLC) As Byte
            BitConverter.GetBytes(m.m_dwID).CopyTo(d, 0)
            d(4) = m.m_bDLC
            Array.Copy(m.m_bData, 0, d, 5, m.m_bDLC)
            Dim echo = m
            echo.m_dwTime = CInt(clock.ElapsedMilliseconds)
            BitConverter.GetBytes(echo.m_dwTime).CopyTo(d, 6 + m.m_bDLC)
            socket.Send(d, d.Length, peer)
            echo.m_bData = CType(m.m_bData.Clone(), Byte())
            echo.m_bFF = m.m_bFF Or tUcanMsgFrameFormat.USBCAN_MSG_FF_ECHO
            rxQueue.Enqueue(echo)
        Next
        count = msgs.Length
        Threading.ThreadPool.QueueUserWorkItem(Sub() RaiseEvent CanMsgReceivedEvent(SIMULATED_DEVICE, ch))
        Return ReturnCodeEnum.USBCAN_SUCCESSFUL
    End Function

    Public Function ReadCanMsg(ByRef ch As Byte, ByRef msgs() As tCanMsgStruct, ByRef count As Integer) As Byte
        count = 0
        Dim m As tCanMsgStruct
        While count < msgs.Length AndAlso rxQueue.TryDequeue(m)
            msgs(count) = m
            count += 1
        End While
        Return If(count > 0, ReturnCodeEnum.USBCAN_SUCCESSFUL, ReturnCodeEnum.USBCAN_WARN_NODATA)
    End Function

    Public Function GetStatus(ByVal ch As Byte, ByRef st As tStatusStruct) As Byte
        st.m_wCanStatus = 0
        Return If(bus IsNot Nothing, ReturnCodeEnum.USBCAN_SUCCESSFUL, ReturnCodeEnum.USBCAN_ERR_RESOURCE)
    End Function
End Class
