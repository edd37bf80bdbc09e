' Bridges USB-to-CAN probes driven through the USBcanServer library to the rest of the program
' through two blocking queues supplied by the caller. Registration scans device indices, records
' each channel under a text key in a shared table and announces it through a shared event.
' Connecting reinitialises the hardware, stores the caller's handle in that table and attaches
' receive and status callbacks. The callbacks find the table entry again from the device number
' and channel and push converted frames or status texts into the queues. Sending writes one frame
' to the channel named in the key. CheckForCANProbes must run before connecting, disconnecting or
' DisconnectProbe, because it is what fills the first slot of the instance array used there.
Imports System.Collections.Concurrent
Imports UcanDotNET
Imports CANInterfaceClass
Imports LongCanMsgLib

Public Class LorvaLinModuleClass
    ''' <summary>
    ''' Private Variables
    ''' </summary>
    ''' <remarks></remarks>
    Friend WithEvents m_USBCan As New USBcanServer
    ''' <summary>
    ''' Only slot 0 is ever filled, during registration, where it is set to m_USBCan; until then it
    ''' is Nothing.
    ''' </summary>
    Private sUSBcan(1) As USBcanServer
    ''' <summary>
    ''' Maps a key of the form "&lt;interface type&gt;:&lt;device index&gt;.&lt;channel&gt;" to a
    ''' ProbeTableValue; entries are added during registration and never removed in this class.
    ''' </summary>
    Private probeTable As New Hashtable
    ''' <summary>
    ''' Receive queue shared with the caller; when Nothing, incoming frames are not read at all.
    ''' </summary>
    Private msgRxCollection As BlockingCollection(Of LongCanMsg)
    ''' <summary>
    ''' Status queue shared with the caller; when Nothing, status callbacks do nothing.
    ''' </summary>
    Private msgStatusCollection As BlockingCollection(Of StatusClass)

    ''' <summary>
    ''' Held by value in the table, so a copy read from it must be written back before any change to
    ''' it takes effect.
    ''' </summary>
    Private Structure ProbeTableValue
        Dim usbCANInstance As USBcanServer
        Dim appHandle As Object
    End Structure

    ''' <summary>
    ''' Events into interface
    ''' </summary>
    ''' <param name="canMsg"></param>
    ''' <param name="probeKey"></param>
    ''' <remarks></remarks>
    Public Shared Event ReceiveCANMsgs(ByRef canMsg As LongCanMsg, ByVal probeKey As Object)
    ''' <summary>
    ''' Raised once per channel found, so a two-channel device raises it twice with the same device
    ''' data and a different channel.
    ''' </summary>
    Public Shared Event RegisterCANProbes(newProbe As InterfaceInfoStruct)

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="msgRxColl"></param>
    ''' <param name="stColl"></param>
    ''' <remarks></remarks>
    Sub New(ByRef msgRxColl As BlockingCollection(Of LongCanMsg),
            Optional ByRef stColl As BlockingCollection(Of StatusClass) = Nothing)

        ' A Nothing queue leaves the field Nothing, which the callbacks check before queuing
        ' anything.
        If (Not IsNothing(msgRxColl)) Then
            msgRxCollection = msgRxColl
        End If

        If (Not IsNothing(stColl)) Then
            msgStatusCollection = stColl
        End If

    End Sub

    ''' <summary>
    ''' Check if there are any  CAN Probe connected to the PC
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub CheckForCANProbes()
        ' Also fills sUSBcan(0), which connecting and DisconnectProbe depend on.
        RegisterLorvaLinCANProbes(sUSBcan)
    End Sub


    ''' <summary>
    ''' Interrogate LorvaLin devices and add to list
    ''' </summary>
    ''' <param name="classArray"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RegisterLorvaLinCANProbes(ByRef classArray() As USBcanServer) As Boolean


        Dim returnValue As Byte
        Dim myUSBCanNode As Byte
        Dim deviceIndex As Byte

        ' Every device index is probed through this one instance, slot 0, so myUSBCanNode never
        ' changes.
        myUSBCanNode = 0
        ' Slot 0 of the caller's array ends up pointing at m_USBCan; through the ByRef array this
        ' is how sUSBcan(0) gets set.
        classArray(0) = m_USBCan

        ' Tries the 11 device indices 0 to 10; any index whose initialisation fails is skipped
        ' silently and the scan goes on to the next one.
        For deviceIndex = 0 To 10
            returnValue = classArray(myUSBCanNode).InitHardware(deviceIndex)

            Select Case returnValue
                Case USBcanServer.ReturnCodeEnum.USBCAN_SUCCESSFUL

                    'get the serial number
                    Dim myHardwareInfo As New USBcanServer.tUcanHardwareInfoEx
                    Dim myChannelInfo1 As New USBcanServer.tUcanChannelInfo
                    Dim myChannelInfo2 As New USBcanServer.tUcanChannelInfo
                    returnValue = classArray(myUSBCanNode).GetHardwareInfo(myHardwareInfo, myChannelInfo1, myChannelInfo2)
                    Select Case returnValue
                        ' The three warning codes still count as a usable device, so it is
                        ' registered as it would be on plain success.
                        Case USBcanServer.ReturnCodeEnum.USBCAN_SUCCESSFUL, USBcanServer.ReturnCodeEnum.USBCAN_WARN_DLL_CHANNEL, _
                         USBcanServer.ReturnCodeEnum.USBCAN_WARN_FW_BOOTLOADER, USBcanServer.ReturnCodeEnum.USBCAN_WARN_UCANNET
                            'add to the list items
                            Dim twoChanFlag As Boolean = USBcanServer.CheckSupportTwoChannel(myHardwareInfo)

                            ' A single record is reused for every channel of the device, with only
                            ' myChannel changed before each event.
                            Dim deviceProbeStruct As New InterfaceInfoStruct
                            With deviceProbeStruct
                                .serialNum = myHardwareInfo.m_dwSerialNr
                                .pn = myHardwareInfo.m_dwProductCode
                                .localHandle = myHardwareInfo.m_UcanHandle
                                .deviceInstance = deviceIndex
                                .interfaceType = InterfaceTypeEnum.LORVALIN_CAN_PROBE
                                .isPhysicalHardware = True
                                .connected = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
                                If twoChanFlag Then
                                    .numOfChannels = 2
                                Else
                                    .numOfChannels = 1
                                End If

                                Dim probeKey As String
                                For ch = 0 To (.numOfChannels - 1)
                                    .myChannel = ch

                                    ' For device index 3, channel 1 the key is the interface
                                    ' type's text followed by ":3.1", and connecting splits it
                                    ' back into device 3 and channel 1.
                                    probeKey = .interfaceType & ":" & .deviceInstance & "." & ch
                                    Dim probeTableValue As ProbeTableValue
                                    ' A key already present is kept as it is, so a re-scan after a
                                    ' hot-plug does not drop the handle stored by an earlier
                                    ' connect.
                                    If (Not probeTable.ContainsKey(probeKey)) Then
                                        probeTableValue.usbCANInstance = classArray(myUSBCanNode)
                                        probeTableValue.appHandle = Nothing
                                        probeTable.Add(probeKey, probeTableValue)
                                    End If

                                    RaiseEvent RegisterCANProbes(deviceProbeStruct)
                                Next
                            End With

                            'shutdown CAN
                            classArray(myUSBCanNode).Shutdown(USBcanServer.eUcanChannel.USBCAN_CHANNEL_ALL, True)

                        ' Other return codes from the hardware-info call leave the device
                        ' unregistered; it is still not shut down here.
                        Case USBcanServer.ReturnCodeEnum.USBCAN_WARN_NODRIVER

                        Case USBcanServer.ReturnCodeEnum.USBCAN_ERR_ILLPARAM

                        Case USBcanServer.ReturnCodeEnum.USBCAN_ERR_RESOURCE

                        Case USBcanServer.ReturnCodeEnum.USBCAN_ERR_ILLPARAM

                        Case USBcanServer.ReturnCodeEnum.USBCAN_ERR_ILLHW

                    End Select

                ' Any code other than success from initialisation simply moves on to the next
                ' device index.
                Case USBcanServer.ReturnCodeEnum.USBCAN_WARN_NODRIVER

                Case USBcanServer.ReturnCodeEnum.USBCAN_ERR_ILLPARAM

                Case USBcanServer.ReturnCodeEnum.USBCAN_ERR_RESOURCE

                Case USBcanServer.ReturnCodeEnum.USBCAN_ERR_ILLPARAM

                Case USBcanServer.ReturnCodeEnum.USBCAN_ERR_ILLHW


            End Select

        Next

        ' Returns True whatever was found, including when no device answered.
        Return True

    End Function

#Region "Connect/Disconnect"

    ''' <summary>
    ''' Using the event handler to detect when CAN hardware has been plugged into PC
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub USBCan_ConnectEvent() Handles m_USBCan.ConnectEvent
        ' Re-scanning on plug-in is harmless to channels already registered, because registration
        ' only adds keys that are missing.
        RegisterLorvaLinCANProbes(sUSBcan)
    End Sub

    Private Sub USBCAN_DisconnectEvent() Handles m_USBCan.DisconnectEvent

    End Sub

    ''' <summary>
    ''' Initiate connection into the LorvaLin CAN Probe
    ''' </summary>
    ''' <param name="myHandle"></param>
    ''' <param name="lAppHandle"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ConnectToCANProbe(ByVal myHandle As Object, ByVal lAppHandle As Object,
                                      ByVal baud As BaudRateEnum) As ChannelConnectionStatusEnum

        ' Stays CH_NOT_CONNECTED unless the key is registered and both hardware and channel
        ' initialisation succeed.
        Dim lConnectConnectionStatus As Byte = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        Dim retValue As Byte
        Dim deviceInstance As Byte
        Dim channel As Byte

        ' The handle must be a registered key string, since the Split calls below are late-bound
        ' on it.
        If (probeTable.ContainsKey(myHandle)) Then
            ' From "X:3.1" the text after the colon is "3.1", giving device 3 here and channel 1
            ' on the next line.
            deviceInstance = myHandle.Split(":")(1).Split(".")(0)
            channel = myHandle.Split(":")(1).Split(".")(1)

            Dim probeTableValue As ProbeTableValue = CType(probeTable(myHandle), ProbeTableValue)

            Dim eCh As USBcanServer.eUcanChannel
            ' Channel 0 maps to CH0 and any other number maps to CH1.
            If channel = 0 Then
                eCh = USBcanServer.eUcanChannel.USBCAN_CHANNEL_CH0
            Else
                eCh = USBcanServer.eUcanChannel.USBCAN_CHANNEL_CH1
            End If
            'First initialise the hardware
            retValue = sUSBcan(0).InitHardware(deviceInstance)

            ' A failed hardware initialisation returns before the caller's handle is stored, so no
            ' frames are tagged with it.
            If (retValue = USBcanServer.ReturnCodeEnum.USBCAN_SUCCESSFUL) Then

                ' This handle later tags every received frame and status message for this channel
                ' as its m_Network or appHandle.
                probeTableValue.appHandle = lAppHandle

                ' The handlers attach to the shared instance, so they receive events for every
                ' device and channel and filter by key; each is removed first, so a reconnect or a
                ' second channel leaves it attached once.
                RemoveHandler probeTableValue.usbCANInstance.CanMsgReceivedEvent, AddressOf USBCan_ReceiveEvent
                AddHandler probeTableValue.usbCANInstance.CanMsgReceivedEvent, AddressOf USBCan_ReceiveEvent

                RemoveHandler probeTableValue.usbCANInstance.StatusEvent, AddressOf USBCan_StatusEvent
                AddHandler probeTableValue.usbCANInstance.StatusEvent, AddressOf USBCan_StatusEvent

                Dim lBaud As USBcanServer.eUcanBaudrate
                Select Case baud
                    Case BaudRateEnum._125kbps
                        lBaud = USBcanServer.eUcanBaudrate.USBCAN_BAUD_125kBit
                    Case BaudRateEnum._250kbps
                        lBaud = USBcanServer.eUcanBaudrate.USBCAN_BAUD_250kBit
                    Case BaudRateEnum._500kbps
                        lBaud = USBcanServer.eUcanBaudrate.USBCAN_BAUD_500kBit
                    Case BaudRateEnum._1Mbps
                        lBaud = USBcanServer.eUcanBaudrate.USBCAN_BAUD_1MBit
                    ' An unrecognised rate falls back to 250 kbit/s rather than failing.
                    Case Else
                        lBaud = USBcanServer.eUcanBaudrate.USBCAN_BAUD_250kBit
                End Select

                'Now update the Table
                probeTable(myHandle) = probeTableValue

                If (probeTableValue.usbCANInstance.InitCan(eCh, lBaud, 0, -1,
                                    0, 2,
                                    &H1A) = USBcanServer.ReturnCodeEnum.USBCAN_SUCCESSFUL) Then
                    lConnectConnectionStatus = ChannelConnectionStatusEnum.CH_CONNECTED
                End If

            End If
        End If

        ' The Byte status is converted back to the enum on return.
        ConnectToCANProbe = lConnectConnectionStatus

    End Function

    ''' <summary>
    ''' Initates disconnection from the LorvaLin CAN Probe
    ''' </summary>
    ''' <param name="myHandle"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DisconnectFromCANProbe(ByVal myHandle As Object, ByVal lAppHandle As Object) As ChannelConnectionStatusEnum

        ' Expects a registered key; the channel number after the dot is passed straight to
        ' Shutdown, without releasing the whole device.
        Dim probeTableValue As ProbeTableValue = CType(probeTable(myHandle), ProbeTableValue)
        probeTableValue.usbCANInstance.Shutdown(CByte(myHandle.Split(":")(1).Split(".")(1)), False)
        ' Reports not connected whatever Shutdown returns.
        Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED

    End Function

#End Region

#Region "Incoming Events"

    ''' <summary>
    ''' Primary call back event for CAN Message Processing into LongCanMsg
    ''' </summary>
    ''' <param name="deviceNumber"></param>
    ''' <param name="channel"></param>
    ''' <remarks></remarks>
    Private Sub USBCan_ReceiveEvent(ByVal deviceNumber As Byte, ByVal channel As Byte)

        ' The key is rebuilt with a literal 0 before the colon, so an entry is only found if
        ' LORVALIN_CAN_PROBE turns into "0" when concatenated the same way the registration key
        ' does.
        Dim probeKey As String = 0 & ":" & deviceNumber & "." & channel

        ' Frames for keys that are not registered, or when no receive queue exists, are left
        ' unread in the driver.
        If (probeTable.ContainsKey(probeKey) AndAlso (Not IsNothing(msgRxCollection))) Then

            Const MSG_SIZE As Integer = 5
            Dim canMsg(MSG_SIZE - 1) As USBcanServer.tCanMsgStruct
            Dim nCount As Integer = 0
            Dim returnValue As Byte = 0
            Dim ndx As Integer = 0
            Dim probeTableValue As ProbeTableValue = probeTable(probeKey)

            ' Each read returns at most 5 frames; the loop keeps reading until the driver returns
            ' anything other than success, which empties its buffer in one callback. A read that
            ' throws ends the loop as a failed read does.
            Do
                Try
                    'Read message from USB to CAN buffer
                    returnValue = probeTableValue.usbCANInstance.ReadCanMsg(channel, canMsg, nCount)
                Catch ex As Exception
                    returnValue = USBcanServer.ReturnCodeEnum.USBCAN_ERR_ILLHW
                End Try

                If (returnValue = USBcanServer.ReturnCodeEnum.USBCAN_SUCCESSFUL) Then
                    'process the message
                    For ndx = 0 To (nCount - 1)
                        Dim lCanMsg As LongCanMsg
                        ' Every received frame is created as an extended frame with the received
                        ' data length and is then filled by ConvertToLongCanMsg.
                        lCanMsg = New LongCanMsg(CInt(canMsg(ndx).m_bDLC), Nothing,
                                                 LongCanMsg.IDTypeEnum.ExtendFrame)
                        ConvertToLongCanMsg(lCanMsg, canMsg(ndx))
                        ' Nothing until ConnectToCANProbe has stored a handle for this key.
                        lCanMsg.m_Network = probeTableValue.appHandle
                        ' Frames with the echo flag are copies of this probe's own transmissions,
                        ' so they are marked as sent rather than received.
                        If ((canMsg(ndx).m_bFF And USBcanServer.tUcanMsgFrameFormat.USBCAN_MSG_FF_ECHO) <> 0) Then
                            lCanMsg.m_TxMsg = True
                        Else
                            lCanMsg.m_TxMsg = False
                        End If
                        ' Queuing stops once the consumer has completed adding; otherwise TryAdd
                        ' waits up to 500 ms and then drops the frame if the queue stays full.
                        If (Not IsNothing(msgRxCollection) _
                            AndAlso Not msgRxCollection.IsAddingCompleted) Then
                            msgRxCollection.TryAdd(lCanMsg, 500)
                        End If
                    Next
                End If


            Loop While returnValue = USBcanServer.ReturnCodeEnum.USBCAN_SUCCESSFUL

        End If


    End Sub

    ''' <summary>
    ''' Function to service status events
    ''' </summary>
    ''' <param name="deviceNumber"></param>
    ''' <param name="channel"></param>
    ''' <remarks></remarks>
    Private Sub USBCan_StatusEvent(ByVal deviceNumber As Byte, ByVal channel As Byte)

        Dim probeKey As String = 0 & ":" & deviceNumber & "." & channel

        If (probeTable.ContainsKey(probeKey) AndAlso
       (Not IsNothing(msgStatusCollection))) Then


            Dim canStatus As New USBcanServer.tStatusStruct
            Dim returnValue As Byte
            Dim probeTableValue As ProbeTableValue = probeTable(probeKey)

            Try
                ' An exception here is swallowed and leaves returnValue as it was set before the
                ' call.
                returnValue = probeTableValue.usbCANInstance.GetStatus(channel, canStatus)
            Catch ex As Exception
            End Try

            If (returnValue = USBcanServer.ReturnCodeEnum.USBCAN_SUCCESSFUL) Then
                'process the message
                Dim myStatusMsg As StatusClass = Nothing

                ' Each status bit is tested on its own, so one event can queue several messages in
                ' the order heavy, light, off; a status of 12 (8 + 4) queues "Bus Heavy" and then
                ' "Bus Light".
                If ((canStatus.m_wCanStatus And 8) <> 0) Then
                    myStatusMsg = New StatusClass
                    myStatusMsg.eMsg = "CAN Error - Bus Heavy"
                    myStatusMsg.appHandle = probeTableValue.appHandle

                    If (Not IsNothing(myStatusMsg) _
                    AndAlso Not IsNothing(msgStatusCollection) _
                    AndAlso Not msgStatusCollection.IsAddingCompleted) Then
                        msgStatusCollection.TryAdd(myStatusMsg, 500)
                    End If
                End If

                If ((canStatus.m_wCanStatus And 4) <> 0) Then
                    myStatusMsg = New StatusClass
                    myStatusMsg.eMsg = "CAN Error - Bus Light"
                    myStatusMsg.appHandle = probeTableValue.appHandle

                    If (Not IsNothing(myStatusMsg) _
                    AndAlso Not IsNothing(msgStatusCollection) _
                    AndAlso Not msgStatusCollection.IsAddingCompleted) Then
                        msgStatusCollection.TryAdd(myStatusMsg, 500)
                    End If
                End If

                ' Status bit 16 is reported as bus off.
                If ((canStatus.m_wCanStatus And 16) <> 0) Then
                    myStatusMsg = New StatusClass
                    myStatusMsg.eMsg = "CAN Error - Bus Off"
                    myStatusMsg.appHandle = probeTableValue.appHandle

                    If (Not IsNothing(myStatusMsg) _
                    AndAlso Not IsNothing(msgStatusCollection) _
                    AndAlso Not msgStatusCollection.IsAddingCompleted) Then
                        msgStatusCollection.TryAdd(myStatusMsg, 500)
                    End If
                End If

            End If

        End If

    End Sub


#End Region

#Region "Send Message"

    ''' <summary>
    ''' Transmit CANMSG
    ''' </summary>
    ''' <param name="lMsg"></param>
    ''' <remarks></remarks>
    Friend Sub USBCan_TransmitMsg(ByRef lMsg As LongCanMsg, probeKey As Object)

        Const MSG_SIZE As Integer = 1
        Dim canMsg(MSG_SIZE - 1) As USBcanServer.tCanMsgStruct
        Dim returnValue As Byte

        'Copy the incoming message into the message to be transmitted
        ReDim canMsg(0).m_bData(7)
        Dim ndx As Integer
        For ndx = 0 To (lMsg.m_bDLC - 1)
            canMsg(0).m_bData(ndx) = lMsg.m_bData(ndx)
        Next
        canMsg(0).m_bDLC = CByte(lMsg.m_bDLC)
        ' Only ExtendFrame selects the extended format; any other ID type is sent as a standard
        ' frame.
        If (lMsg.m_idType = LongCanMsg.IDTypeEnum.ExtendFrame) Then
            canMsg(0).m_bFF = USBcanServer.tUcanMsgFrameFormat.USBCAN_MSG_FF_EXT
        Else
            canMsg(0).m_bFF = USBcanServer.tUcanMsgFrameFormat.USBCAN_MSG_FF_STD
        End If
        canMsg(0).m_dwID = lMsg.m_dwID
        ' Seconds are scaled to the driver's whole-number time, so 1.5 becomes 1500;
        ' ConvertToLongCanMsg undoes this for received frames.
        canMsg(0).m_dwTime = lMsg.m_dblTime * 1000


        ' An unknown key sends nothing and gives no sign of it to the caller.
        If (probeTable.ContainsKey(probeKey)) Then
            Dim nCount As Integer
            ' The text after the dot chooses the channel: "0" goes to CH0, anything else to CH1;
            ' the frame always goes out through m_USBCan.
            If (Split(probeKey, ".")(1) = 0) Then
                returnValue = m_USBCan.WriteCanMsg(USBcanServer.eUcanChannel.USBCAN_CHANNEL_CH0, canMsg, nCount)
            Else
                returnValue = m_USBCan.WriteCanMsg(USBcanServer.eUcanChannel.USBCAN_CHANNEL_CH1, canMsg, nCount)
            End If

        End If

    End Sub


    ''' <summary>
    ''' Copies length, identifier, time and data bytes from a driver frame into an existing
    ''' LongCanMsg, whose data array must already hold m_bDLC bytes.
    ''' </summary>
    Private Function ConvertToLongCanMsg(ByRef lMsg As LongCanMsg, ByRef CANMsg As USBcanServer.tCanMsgStruct) As Integer
        Dim ndx As Integer

        'copy contents of CCANMsgStruct into lMsg 
        lMsg.m_bDLC = CANMsg.m_bDLC
        lMsg.m_dwID = CANMsg.m_dwID
        ' Reverses the transmit scaling, so a driver time of 1500 becomes 1.5.
        lMsg.m_dblTime = CANMsg.m_dwTime / 1000
        For ndx = 0 To (CANMsg.m_bDLC - 1)
            lMsg.m_bData(ndx) = CANMsg.m_bData(ndx)
        Next
        ' After the loop ndx equals the data length, so the result is the number of bytes copied:
        ' 8 for a full frame, 0 for an empty one.
        Return ndx
    End Function

#End Region

    ''' <summary>
    ''' Shuts down every channel on the main instance and on slot 0; sUSBcan(0) must already have
    ''' been set by registration.
    ''' </summary>
    Function DisconnectProbe() As Boolean
        m_USBCan.Shutdown(USBcanServer.eUcanChannel.USBCAN_CHANNEL_ALL, True)
        sUSBcan(0).Shutdown(USBcanServer.eUcanChannel.USBCAN_CHANNEL_ALL, True)

        Return True
    End Function

End Class
