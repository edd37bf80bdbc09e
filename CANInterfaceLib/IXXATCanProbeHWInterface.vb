Imports System.Collections.Concurrent
Imports IxxatVci
Imports LongCanMsgLib

''' <summary>
''' Adapter for the IXXAT CAN probes, in the manner of LorvaLinModuleClass: it registers each channel
''' of each device found, and moves frames between the driver and the interface's queues.
''' </summary>
Public Class IXXATCanProbeHWInterface
    ''' <summary>
    ''' Finds the attached probes and sends data both ways between their channels and the shared
    ''' receive queue. CheckForCANProbes enumerates the devices, files each channel under a key
    ''' "&lt;type&gt;:&lt;deviceIndex&gt;.&lt;channel&gt;" and announces it through the shared
    ''' event. ConnectToCANProbe opens a filed channel and records the application handle.
    ''' Device_MessageReceived then turns driver frames into LongCANMsg entries for every connected
    ''' entry on that channel number. Every method takes the channel number from the text after the
    ''' key's "." (for example, a key ending ".1" means channel 1).
    ''' </summary>
    Private probeTable As New Hashtable
    Private msgRxCollection As BlockingCollection(Of LongCANMsg)
    Private msgStatusCollection As BlockingCollection(Of StatusClass)

    Private Structure ProbeTableValue
        Dim device As VciDevice
        Dim appHandle As Object
    End Structure

    Public Shared Event RegisterCANProbes(newProbe As InterfaceInfoStruct)

    Sub New(ByRef msgRxColl As BlockingCollection(Of LongCANMsg),
            Optional ByRef stColl As BlockingCollection(Of StatusClass) = Nothing)
        msgRxCollection = msgRxColl
        msgStatusCollection = stColl
    End Sub

    Friend Sub CheckForCANProbes()
        Dim devices = VciDevice.EnumerateDevices()
        For deviceIndex = 0 To devices.Length - 1
            Dim deviceProbeStruct As New InterfaceInfoStruct
            With deviceProbeStruct
                .serialNum = devices(deviceIndex).SerialNumber
                .localHandle = devices(deviceIndex).SerialNumber
                .deviceInstance = deviceIndex
                .interfaceType = InterfaceTypeEnum.IXXAT_CAN_PROBE
                .isPhysicalHardware = True
                .connected = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
                .numOfChannels = devices(deviceIndex).ChannelCount
                For ch = 0 To .numOfChannels - 1
                    .myChannel = ch
                    Dim probeKey As String = .interfaceType & ":" & .deviceInstance & "." & ch
                    ' A repeated scan keeps an existing entry and its appHandle, but the event
                    ' below is still raised again for that channel.
                    If Not probeTable.ContainsKey(probeKey) Then
                        Dim value As ProbeTableValue
                        value.device = devices(deviceIndex)
                        probeTable.Add(probeKey, value)
                    End If
                    ' The event is raised once per channel with myChannel set to that channel, so
                    ' a device reporting zero channels is never announced.
                    RaiseEvent RegisterCANProbes(deviceProbeStruct)
                Next
            End With
        Next
    End Sub

    ''' <summary>Opens the channel at the adapter's own bit rate; received frames carry lAppHandle.</summary>
    Friend Function ConnectToCANProbe(ByVal myHandle As Object, ByVal lAppHandle As Object) As ChannelConnectionStatusEnum
        ' An unknown key returns CH_NOT_CONNECTED before anything is opened.
        If Not probeTable.ContainsKey(myHandle) Then Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        Dim value As ProbeTableValue = probeTable(myHandle)
        If Not value.device.OpenChannel(CInt(myHandle.Split(".")(1))) Then Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        ' One handler per device serves all its channels: removed first, it stays attached once.
        RemoveHandler value.device.MessageReceived, AddressOf Device_MessageReceived
        AddHandler value.device.MessageReceived, AddressOf Device_MessageReceived
        ' ProbeTableValue is a Structure, so value is a copy. The write-back below is what makes
        ' appHandle visible to the receive handler, which ignores entries whose appHandle is
        ' Nothing.
        value.appHandle = lAppHandle
        probeTable(myHandle) = value
        Return ChannelConnectionStatusEnum.CH_CONNECTED
    End Function

    Friend Function DisconnectFromCANProbe(ByVal myHandle As Object, ByVal lAppHandle As Object) As ChannelConnectionStatusEnum
        Dim value As ProbeTableValue = probeTable(myHandle)
        value.device.CloseChannel(CInt(myHandle.Split(".")(1)))
        Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
    End Function

    Private Sub Device_MessageReceived(ByVal channel As Integer, ByVal id As Integer, ByVal extended As Boolean,
                                       ByVal data() As Byte, ByVal timeMs As Integer, ByVal echo As Boolean)
        For Each entry As DictionaryEntry In probeTable
            Dim value As ProbeTableValue = entry.Value
            ' Frames are queued only if the entry has been connected, its key names the same
            ' channel number, and the queue still accepts adds.
            If value.appHandle IsNot Nothing AndAlso CInt(entry.Key.Split(".")(1)) = channel AndAlso
               msgRxCollection IsNot Nothing AndAlso Not msgRxCollection.IsAddingCompleted Then
                Dim lCanMsg As New LongCANMsg(data.Length, data,
                                              If(extended, LongCANMsg.IDTypeEnum.ExtendFrame, LongCANMsg.IDTypeEnum.Force_11Bit))
                lCanMsg.m_dwID = id
                ' Milliseconds become seconds: 1500 gives 1.5.
                lCanMsg.m_dblTime = timeMs / 1000
                lCanMsg.m_Network = value.appHandle
                lCanMsg.m_TxMsg = echo
                ' If the queue stays full for 500 ms, the frame is dropped.
                msgRxCollection.TryAdd(lCanMsg, 500)
            End If
        Next
    End Sub

    Friend Sub USBCan_TransmitMsg(ByRef lMsg As LongCANMsg, probeKey As Object)
        If Not probeTable.ContainsKey(probeKey) Then Return
        ' The array holds exactly DLC bytes: a DLC of 3 gives indexes 0 to 2, and a DLC of 0 gives
        ' an empty array.
        Dim data(lMsg.m_bDLC - 1) As Byte
        Array.Copy(lMsg.m_bData, data, lMsg.m_bDLC)
        CType(probeTable(probeKey), ProbeTableValue).device.Transmit(CInt(Split(probeKey, ".")(1)), lMsg.m_dwID,
                                                                     lMsg.m_idType = LongCANMsg.IDTypeEnum.ExtendFrame, data)
    End Sub

    Function DisconnectProbe() As Boolean
        For Each entry As DictionaryEntry In probeTable
            ' Every filed channel is closed, whether or not it was opened, and the result is
            ' always True.
            CType(entry.Value, ProbeTableValue).device.CloseChannel(CInt(entry.Key.Split(".")(1)))
        Next
        Return True
    End Function
End Class
