' STAND-IN for the USB-CAN adapter's vendor driver wrapper (UcanDotNET.dll). No adapter is attached
' to these machines: this simulates one single-channel adapter at device index 0 whose bus carries
' the program's own frames back as echoes. Only the members that LorvaLinModuleClass calls exist.
Imports System.Collections.Concurrent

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
    Private hardwareOpen As Boolean
    Private canOpen As Boolean
    Private ReadOnly rxQueue As New ConcurrentQueue(Of tCanMsgStruct)

    Public Function InitHardware(ByVal bDeviceNr As Byte) As Byte
        If bDeviceNr <> SIMULATED_DEVICE Then Return ReturnCodeEnum.USBCAN_ERR_ILLHW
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
        Return False
    End Function

    Public Function InitCan(ByVal ch As Byte, ByVal btr As Short, ByVal baudEx As Integer, ByVal amr As Integer,
                            ByVal acr As Integer, ByVal mode As Byte, ByVal ocr As Byte) As Byte
        If Not hardwareOpen OrElse ch <> eUcanChannel.USBCAN_CHANNEL_CH0 Then Return ReturnCodeEnum.USBCAN_ERR_ILLPARAM
        canOpen = True
        Return ReturnCodeEnum.USBCAN_SUCCESSFUL
    End Function

    Public Function Shutdown(ByVal ch As Byte, ByVal fShutDownHardware As Boolean) As Byte
        canOpen = False
        If fShutDownHardware Then hardwareOpen = False
        Return ReturnCodeEnum.USBCAN_SUCCESSFUL
    End Function

    ''' <summary>The bus of the simulated adapter returns each written frame as an echo.</summary>
    Public Function WriteCanMsg(ByVal ch As Byte, ByRef msgs() As tCanMsgStruct, ByRef count As Integer) As Byte
        If Not canOpen Then Return ReturnCodeEnum.USBCAN_ERR_RESOURCE
        For Each m In msgs
            Dim echo = m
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
        Return If(canOpen, ReturnCodeEnum.USBCAN_SUCCESSFUL, ReturnCodeEnum.USBCAN_ERR_RESOURCE)
    End Function
End Class
