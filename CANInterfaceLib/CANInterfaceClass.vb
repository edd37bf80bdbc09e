' Combines several CAN adapter back ends (LorvaLin USB, IXXAT, UDP and TCP) behind one object.
' Back ends report each channel through RegisterCANProbes, which stores it in probeTable under a
' key of the form "type:instance.channel"; callers then connect, disconnect and send by that key.
' Received frames and status records from the back ends go into shared blocking collections. Three
' worker threads, started in the constructor, empty those collections: they raise RxCANMsg and
' StatusMsg, and they pass frames queued by AddTxMsgToHwdQueue to the back end that matches the
' probe's interface type. Connect and disconnect write their result into the probe's stored
' connected field and raise CANConnectionStatusChange.
Option Explicit On


Imports UcanDotNET
Imports LongCanMsgLib
Imports System.IO
Imports System.Collections.Concurrent


Public Class CANInterfaceClass : Implements IDisposable

    ''' <summary>
    ''' The numeric value is the prefix of every probe key, and the connect, disconnect and status
    ''' methods read it back with CInt of the text before ':'. No Select Case in this class handles
    ''' VECTOR_CAN_PROBE or KVASER_CAN_PROBE, so those keys keep their initial status.
    ''' </summary>
    Public Enum InterfaceTypeEnum
        LORVALIN_CAN_PROBE = 0
        VECTOR_CAN_PROBE
        KVASER_CAN_PROBE
        IXXAT_CAN_PROBE
        UDP_CAN_INTERFACE
        TCP_CAN_INTERFACE
    End Enum

    Public Enum BaudRateEnum
        _125kbps = 0
        _250kbps = 1
        _500kbps = 2
        ''' <summary>
        ''' Takes the next value after _500kbps, which is 3.
        ''' </summary>
        _1Mbps
    End Enum

    ''' <summary>
    ''' This class raises only HW_FOUND, from RegisterCANProbes, and HW_STATUS_UPDATE, from connect
    ''' and disconnect.
    ''' </summary>
    Public Enum HWConnectionStatusEnum
        HW_FOUND = 0
        HW_INITIALIZED
        HW_DISCONNECTED
        HW_ERROR
        HW_STATUS_UPDATE
    End Enum

    ''' <summary>
    ''' CH_HANDLE_NOT_AVAILABLE is returned when the key is not present in probeTable.
    ''' </summary>
    Public Enum ChannelConnectionStatusEnum
        CH_CONNECTED = 0
        CH_NOT_CONNECTED
        CH_HANDLE_NOT_AVAILABLE
    End Enum

    ''' <summary>
    ''' A value type, so changing a copy read from probeTable leaves the stored entry unchanged
    ''' until it is assigned back. RegisterCANProbes compares instances field by field, so a probe
    ''' counts as a duplicate only when every field matches.
    ''' </summary>
    Public Structure InterfaceInfoStruct
        Dim numOfChannels As Integer
        Dim serialNum As String
        Dim pn As String
        Dim localHandle As String
        Dim appHandle As String
        Dim interfaceType As InterfaceTypeEnum
        Dim deviceInstance As String
        Dim myChannel As Integer
        Dim connected As ChannelConnectionStatusEnum
        Dim isPhysicalHardware As Boolean
    End Structure

    ''' <summary>
    ''' The status thread uses appHandle to look up the probe in probeTable. timeStamp is in seconds
    ''' since midnight, taken at construction; 13:00:00.5 gives 46800.5.
    ''' </summary>
    Public Class StatusClass
        Public eMsg As String
        Public appHandle As Object
        Public timeStamp As Double = Now.TimeOfDay.TotalSeconds
    End Class

    ''' <summary>
    ''' Maps each probe key to its InterfaceInfoStruct. All connect, disconnect and routing
    ''' decisions read this table.
    ''' </summary>
    Private probeTable As Hashtable
    ''' <summary>
    ''' Maps each local probe key to the handle the application uses. Each key starts out mapped to
    ''' itself, and ConnectToCANProbe replaces the value.
    ''' </summary>
    Private probeLocalToAppTable As Hashtable
    ''' <summary>
    ''' Passed to every back end, which adds received frames; only the RX thread takes them out.
    ''' </summary>
    Private rxMsgCollection As BlockingCollection(Of LongCANMsg)

    ''' <summary>
    ''' Filled only by AddTxMsgToHwdQueue and emptied by the TX thread.
    ''' </summary>
    Private txMsgCollection As BlockingCollection(Of LongCANMsg)

    ''' <summary>
    ''' Only the IXXAT and LorvaLin back ends receive this collection, so status records come only
    ''' from them.
    ''' </summary>
    Private statusCollection As BlockingCollection(Of StatusClass)

    ''' <summary>
    ''' WithEvents lets the Handles clause on RegisterCANProbes bind to all four back ends. The
    ''' first two stay Nothing if their constructors throw, which is why callers test IsNothing.
    ''' </summary>
    Friend WithEvents lorvaLinModule As LorvaLinModuleClass
    Friend WithEvents IXXATObject As IXXATCanProbeHWInterface
    Friend WithEvents udpCAN As UDPClientCANClass
    Friend WithEvents tcpCAN As TCPClientCANClass

    Private MsgRxThread As Threading.Thread
    Private MsgTxThread As Threading.Thread
    Private StatusThread As Threading.Thread
    ''' <summary>
    ''' Each flag is read only after a TryTake returns or times out, so a thread stops within about
    ''' one wait period after its flag is set.
    ''' </summary>
    Private killMsgRxThread As Boolean
    Private killMsgTxThread As Boolean
    Private killStatusThread As Boolean

    ''' <summary>
    ''' Shared: every instance logs to the same writer, a later constructor with a log directory
    ''' replaces it, and disposing any instance closes it for all. The worker threads of every
    ''' instance write to it, so each write and the close hold fWriterLock.
    ''' </summary>
    Private Shared fWriter As StreamWriter
    Private Shared ReadOnly fWriterLock As New Object

    ''' <summary>
    ''' Set after any successful connect; cleared only by DisconnectAllHardwareProbes, not by a
    ''' single disconnect.
    ''' </summary>
    Private connectedToHardware As Boolean

    Public Event RxCANMsg(ByRef canMsg As LongCANMsg, probe As InterfaceInfoStruct)
    Public Event TxCANMsg(ByRef canMsg As LongCANMsg, probe As InterfaceInfoStruct)
    Public Event StatusMsg(ByRef statusInfo As StatusClass, probe As InterfaceInfoStruct)
    Public Event CANConnectionStatusChange(ByRef probeTable As Hashtable, status As HWConnectionStatusEnum)

    Public ReadOnly Property AnyHardwareRunning() As Boolean
        Get
            Return connectedToHardware
        End Get
    End Property

    ''' <summary>
    ''' Does nothing when no log directory gave a writer. Each line gets a local timestamp prefix.
    ''' </summary>
    Friend Shared Sub WriteLineToDebugFile(line As String)
        SyncLock fWriterLock
            If IsNothing(fWriter) = False Then
                line = line.Insert(0, Date.Now.ToString("ddd MMM dd,yyyy  hh:mm:ss:fff tt") & " :  ")
                fWriter.WriteLine(line)
            End If
        End SyncLock
    End Sub

    Public Sub New(Optional logDir As String = Nothing)
        ' The second test also rejects an empty string, because VB compares a string with Nothing
        ' as an empty string.
        If IsNothing(logDir) = False AndAlso logDir <> Nothing Then
            If logDir.EndsWith("\") = False Then
                logDir &= "\"
            End If

            ' A failure to create the directory is swallowed; the Exists check below then skips
            ' the writer, and logging stays off.
            If IO.Directory.Exists(logDir) = False Then
                Try
                    IO.Directory.CreateDirectory(logDir)
                Catch ex As Exception

                End Try
            End If

            If IO.Directory.Exists(logDir) Then
                Try
                    fWriter = File.CreateText(logDir & "Log_CANInterfaceLib_" & Date.Now.ToString("MM_dd_yyyy_HH_mm_ss") & ".drst")
                Catch ex As Exception

                End Try
            End If
        End If
        ' The collections are created before the threads start, and the threads start before the
        ' back ends, so anything a back end adds at once is drained.
        probeTable = New Hashtable
        probeLocalToAppTable = New Hashtable
        rxMsgCollection = New BlockingCollection(Of LongCANMsg)
        txMsgCollection = New BlockingCollection(Of LongCANMsg)
        statusCollection = New BlockingCollection(Of StatusClass)
        killMsgRxThread = False
        killMsgTxThread = False
        killStatusThread = False
        connectedToHardware = False

        MsgRxThread = New Threading.Thread(AddressOf Thread_MsgRxThread)
        MsgRxThread.Name = "CAN Hardware RX Thread"
        MsgRxThread.Start()

        MsgTxThread = New Threading.Thread(AddressOf Thread_MsgTxThread)
        MsgTxThread.Name = "CAN Hardware TX Thread"
        MsgTxThread.Start()

        StatusThread = New Threading.Thread(AddressOf Thread_StatusThread)
        StatusThread.Name = "CAN Status Thread"
        StatusThread.Start()

        Try
            ' If this throws, IXXATObject stays Nothing and the remaining back ends still work.
            IXXATObject = New IXXATCanProbeHWInterface(rxMsgCollection, statusCollection)
            WriteLineToDebugFile("IXXAT.dll loaded successfully!")
        Catch ex As Exception
            Console.WriteLine("No IXXAT DLL Exists")
            WriteLineToDebugFile("IXXAT.dll could not be loaded due to exception: " & ex.Message)
        End Try

        Try
            lorvaLinModule = New LorvaLinModuleClass(rxMsgCollection, statusCollection)
            WriteLineToDebugFile("UCanDotNet.dll loaded successfully!")
        Catch ex As Exception
            Console.WriteLine("No LorvaLin USB DLL Exists")
            WriteLineToDebugFile("UCanDotNet.dll could not be loaded due to exception: " & ex.Message)
        End Try

        ' The UDP and TCP back ends get only the RX collection and are created outside any Try.
        udpCAN = New UDPClientCANClass(rxMsgCollection)

        tcpCAN = New TCPClientCANClass(rxMsgCollection)
    End Sub

    ''' <summary>
    ''' Back ends report the probes they find through RegisterCANProbes. That fills the keys
    ''' ConnectToCANProbe and ConnectToFirstAvailableHardwareProbe require.
    ''' </summary>
    Public Sub CheckForCANProbes()
        If IsNothing(lorvaLinModule) = False Then
            lorvaLinModule.CheckForCANProbes()
        End If

        If IsNothing(IXXATObject) = False Then
            IXXATObject.CheckForCANProbes()
        End If

        If IsNothing(udpCAN) = False Then
            udpCAN.CheckForCANProbes()
        End If

        If IsNothing(tcpCAN) = False Then
            tcpCAN.CheckForCANProbes()
        End If
    End Sub

    ''' <summary>
    ''' Events raised here run on this worker thread, so handlers that touch UI must marshal to it
    ''' themselves.
    ''' </summary>
    Private Sub Thread_MsgRxThread()
        Dim rxCount As ULong = 0
        Dim rxMsg As LongCANMsg = Nothing

        WriteLineToDebugFile("CAN RX Thread Started")

        Do

            If IsNothing(rxMsgCollection) Then
                Threading.Thread.Sleep(1000)
                Continue Do
            End If

            Try
                ' The one-second timeout lets the loop recheck killMsgRxThread even when no frames
                ' arrive.
                If rxMsgCollection.TryTake(rxMsg, 1000) Then
                    rxCount += 1

                    ' The probe lookup uses the frame's m_Network. A key that is not in the table
                    ' gives Nothing, which CType turns into a default-valued structure.
                    RaiseEvent RxCANMsg(rxMsg, CType(probeTable.Item(rxMsg.m_Network), InterfaceInfoStruct))
                End If
            Catch ex As Exception
                WriteLineToDebugFile("CAN RX Thread Exception: " & ex.Message)
            End Try


        Loop Until killMsgRxThread

        WriteLineToDebugFile("CAN RX Thread Stopped after " & rxCount & " messages sent")
    End Sub

    ''' <summary>
    ''' Frames here already carry the local probe key in m_Network, because AddTxMsgToHwdQueue
    ''' translated it before queuing.
    ''' </summary>
    Private Sub Thread_MsgTxThread()
        Dim txCount As ULong = 0
        Dim txMsg As New LongCANMsg(8, Nothing, LongCANMsg.IDTypeEnum.J1939_EXTENDED)

        WriteLineToDebugFile("CAN TX Thread Started")

        Do
            If IsNothing(txMsgCollection) = False Then
                Try
                    ' The 500 ms timeout bounds how long the loop waits before it rechecks
                    ' killMsgTxThread.
                    If txMsgCollection.TryTake(txMsg, 500) Then
                        txCount += 1
                        ' Routing uses the interface type stored for the probe, not the key
                        ' prefix. An exception from a back end is logged, the frame is dropped and
                        ' the loop continues.
                        Select Case (CType(probeTable.Item(txMsg.m_Network), InterfaceInfoStruct).interfaceType)
                            Case InterfaceTypeEnum.LORVALIN_CAN_PROBE
                                lorvaLinModule.USBCan_TransmitMsg(txMsg, txMsg.m_Network)
                            Case InterfaceTypeEnum.IXXAT_CAN_PROBE
                                IXXATObject.USBCan_TransmitMsg(txMsg, txMsg.m_Network)
                            Case InterfaceTypeEnum.UDP_CAN_INTERFACE
                                udpCAN.TransmitMsg(txMsg)
                            Case InterfaceTypeEnum.TCP_CAN_INTERFACE
                                tcpCAN.TransmitMsg(txMsg)
                        End Select
                    End If
                Catch ex As Exception
                    WriteLineToDebugFile("CAN TX Thread Exception: " & ex.Message)
                End Try
            Else
                Threading.Thread.Sleep(100)
            End If

        Loop Until killMsgTxThread

        WriteLineToDebugFile("CAN TX Thread Stopped after " & txCount & " messages sent")
    End Sub

    ''' <summary>
    ''' Status records are matched to probes by appHandle, not by a local key.
    ''' </summary>
    Private Sub Thread_StatusThread()
        Dim status As New StatusClass

        WriteLineToDebugFile("CAN Status Thread Started")

        Do
            If IsNothing(statusCollection) Then
                Threading.Thread.Sleep(1000)
                Continue Do
            End If

            Try
                If statusCollection.TryTake(status, 1000) Then
                    ' The StatusMsg event runs on this worker thread.
                    RaiseEvent StatusMsg(status, CType(probeTable.Item(status.appHandle), InterfaceInfoStruct))
                End If
            Catch ex As Exception
                WriteLineToDebugFile("CAN Status Thread Exception: " & ex.Message)
            End Try


        Loop Until killStatusThread

        WriteLineToDebugFile("CAN Status Thread Stopped")
    End Sub

    ''' <summary>
    ''' Returns True once the frame is queued, not once it is sent. m_Network on the queued message
    ''' changes from the application handle to the local key; an unmapped handle leaves it Nothing.
    ''' </summary>
    Public Function AddTxMsgToHwdQueue(ByRef lMsg As LongCANMsg) As Boolean
        Dim hwdMsg As New LongCANMsg(8, Nothing, LongCANMsg.IDTypeEnum.J1939_EXTENDED)
        LongCANMsg.CopyMsg(hwdMsg, lMsg)
        Try
            hwdMsg.m_Network = GetLocalHandleFromAppHandle(hwdMsg.m_Network)
            ' Add throws after CompleteAdding or disposal; that path logs the error and returns
            ' False.
            txMsgCollection.Add(hwdMsg)
            Return True
        Catch ex As Exception
            WriteLineToDebugFile("Message could not be added to hardware que due to exception: " & ex.Message)
            Return False
        End Try
    End Function

    Private Sub RegisterCANProbes(ByVal newProbe As InterfaceInfoStruct) Handles lorvaLinModule.RegisterCANProbes, IXXATObject.RegisterCANProbes, udpCAN.RegisterCANProbes, tcpCAN.RegisterCANProbes
        ' Builds a key such as "3:dev0.1" for IXXAT (type 3), instance "dev0", channel 1.
        Dim key As String = CInt(newProbe.interfaceType) & ":" & newProbe.deviceInstance & "." & newProbe.myChannel
        Dim probeDict As DictionaryEntry
        Dim inter As InterfaceInfoStruct
        If probeTable.Count > 0 Then
            For Each probeDict In probeTable
                inter = CType(probeDict.Value, InterfaceInfoStruct)
                ' Skips a probe only when an entry with identical field values already exists. If
                ' only the key matches, Add below throws and the error is logged.
                If newProbe.Equals(inter) Then
                    Exit Sub
                End If
            Next
        End If

        Try
            probeTable.Add(key, newProbe)
            ' Starts with the app handle equal to the key, so GetLocalHandleFromAppHandle works
            ' before any connect.
            probeLocalToAppTable.Add(key, key)
            WriteLineToDebugFile("CAN Probe Registered -> " & key & " -> SN: " & newProbe.serialNum)
        Catch ex As Exception
            WriteLineToDebugFile("Error registering CAN probe -> " & key & " -> SN: " & newProbe.serialNum & " due to exception: " & ex.Message)
        End Try


        ' Raised even when the Add failed, so listeners get the table whether or not it changed.
        RaiseEvent CANConnectionStatusChange(probeTable, HWConnectionStatusEnum.HW_FOUND)
    End Sub

    ''' <summary>
    ''' baud reaches only the LorvaLin adapter; the other interface types ignore it.
    ''' </summary>
    Public Function ConnectToCANProbe(ByVal key As Object, Optional lAppHandle As Object = Nothing, Optional ByVal baud As BaudRateEnum = BaudRateEnum._250kbps) As ChannelConnectionStatusEnum
        Dim status As ChannelConnectionStatusEnum = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        Dim info As InterfaceInfoStruct
        Try
            ' The key must be a string of the form "type:..."; any other value makes this throw,
            ' which shows a message box and keeps CH_NOT_CONNECTED.
            Dim interType As InterfaceTypeEnum = CInt(key.Split(":")(0))
            If IsNothing(lAppHandle) Then lAppHandle = key

            If probeTable.ContainsKey(key) = False Then
                status = ChannelConnectionStatusEnum.CH_HANDLE_NOT_AVAILABLE
            ElseIf probeLocalToAppTable.ContainsKey(key) And probeTable.ContainsKey(key) Then
                ' The app handle mapping is stored before the connect attempt and is kept even if
                ' the attempt fails.
                probeLocalToAppTable.Item(key) = lAppHandle
                Select Case interType
                    Case InterfaceTypeEnum.LORVALIN_CAN_PROBE
                        status = lorvaLinModule.ConnectToCANProbe(key, lAppHandle, baud)

                    Case InterfaceTypeEnum.IXXAT_CAN_PROBE
                        status = IXXATObject.ConnectToCANProbe(key, lAppHandle)

                    Case InterfaceTypeEnum.UDP_CAN_INTERFACE
                        status = udpCAN.CreateUDPConnection(key, lAppHandle)

                    Case InterfaceTypeEnum.TCP_CAN_INTERFACE
                        status = tcpCAN.CreateTCPConnection(key, lAppHandle)
                End Select
            End If


        Catch ex As Exception
            ' MsgBox blocks the calling thread until the user closes it.
            MsgBox("Error trying to connect to probe in CANHardwareClass!  " & ex.ToString)
            WriteLineToDebugFile("Error trying to connect to probe in CANHardwareClass!  " & ex.Message)
        End Try

        ' connectedToHardware is never cleared here.
        If status = ChannelConnectionStatusEnum.CH_CONNECTED Then
            connectedToHardware = True
        End If

        ' Runs even after a failed attempt, so the stored status of a registered probe reflects the
        ' returned value; an unknown key adds no entry.
        If probeTable.ContainsKey(key) Then
            info = CType(probeTable.Item(key), InterfaceInfoStruct)
            info.connected = status
            probeTable.Item(key) = info
        End If

        ' Raised for every call, including calls with an unknown key.
        RaiseEvent CANConnectionStatusChange(probeTable, HWConnectionStatusEnum.HW_STATUS_UPDATE)

        Return status
    End Function

    ''' <summary>
    ''' Hashtable order is unspecified, so which channel-0 physical probe is tried first is not
    ''' registration order. key is only written on success; otherwise the last status tried is
    ''' returned, or CH_NOT_CONNECTED if none was tried. The scan runs over a copy of probeTable,
    ''' which each attempt rewrites.
    ''' </summary>
    Public Function ConnectToFirstAvailableHardwareProbe(ByRef key As Object, Optional ByVal lAppHandle As Object = Nothing) As ChannelConnectionStatusEnum
        Dim status As ChannelConnectionStatusEnum = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        Dim info As InterfaceInfoStruct
        With CType(probeTable.Clone(), Hashtable).GetEnumerator
            While .MoveNext
                info = CType(CType(.Current, DictionaryEntry).Value, InterfaceInfoStruct)
                If info.isPhysicalHardware = True Then
                    ' Only channel 0 of each physical device is tried.
                    If info.myChannel = 0 Then
                        ' No baud rate is passed, so LorvaLin probes connect at the default 250
                        ' kbps.
                        status = ConnectToCANProbe(CType(.Current, DictionaryEntry).Key, lAppHandle)
                        If status = ChannelConnectionStatusEnum.CH_CONNECTED Then
                            key = CType(.Current, DictionaryEntry).Key
                            Exit While
                        End If
                    End If
                End If
            End While
        End With

        Return status
    End Function

    ''' <summary>
    ''' Returns the first key whose mapped handle matches as a string, or Nothing. If two keys share
    ''' a handle, the Hashtable order decides which one is returned.
    ''' </summary>
    Public Function GetLocalHandleFromAppHandle(ByVal appHandle As Object) As Object
        If probeLocalToAppTable.ContainsValue(appHandle) Then
            With probeLocalToAppTable.GetEnumerator
                While .MoveNext
                    If CType(CType(.Current, DictionaryEntry).Value, String) = CType(appHandle, String) Then
                        Return CType(.Current, DictionaryEntry).Key
                    End If
                End While
            End With
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Leaves probeLocalToAppTable untouched, so the app handle mapping stays in place after a
    ''' disconnect.
    ''' </summary>
    Public Function DisconnectFromCANProbe(ByRef key As Object, Optional ByVal lAppHandle As Object = Nothing) As ChannelConnectionStatusEnum
        Dim status As ChannelConnectionStatusEnum = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        Dim info As InterfaceInfoStruct
        Try
            Dim interType As InterfaceTypeEnum = CInt(key.Split(":")(0))
            If IsNothing(lAppHandle) Then lAppHandle = key
            If probeTable.ContainsKey(key) Then
                Select Case interType
                    Case InterfaceTypeEnum.LORVALIN_CAN_PROBE
                        status = lorvaLinModule.DisconnectFromCANProbe(key, lAppHandle)

                    Case InterfaceTypeEnum.IXXAT_CAN_PROBE
                        status = IXXATObject.DisconnectFromCANProbe(key, lAppHandle)

                    Case InterfaceTypeEnum.UDP_CAN_INTERFACE
                        status = udpCAN.Disconnect(key, lAppHandle)

                    Case InterfaceTypeEnum.TCP_CAN_INTERFACE
                        status = tcpCAN.Disconnect(key, lAppHandle)
                End Select
            Else
                status = ChannelConnectionStatusEnum.CH_HANDLE_NOT_AVAILABLE
            End If


        Catch ex As Exception
            MsgBox("Error trying to disconnect from probe in CANHardwareClass!  " & ex.ToString)
            WriteLineToDebugFile("Error trying to disconnect from probe in CANHardwareClass!  " & ex.ToString)
        End Try

        ' Writes the result back even after an exception; an unknown key adds no entry.
        If probeTable.ContainsKey(key) Then
            info = CType(probeTable.Item(key), InterfaceInfoStruct)
            info.connected = status
            probeTable.Item(key) = info
        End If

        RaiseEvent CANConnectionStatusChange(probeTable, HWConnectionStatusEnum.HW_STATUS_UPDATE)

        Return status
    End Function

    ''' <summary>
    ''' Each disconnect rewrites a probeTable entry, which invalidates the running enumerator. The
    ''' scan therefore restarts after every disconnect and ends when a full pass finds no connected
    ''' physical probe.
    ''' </summary>
    Public Sub DisconnectAllHardwareProbes()
        Try
            Dim probeInfo As InterfaceInfoStruct
            Dim probeFound As Boolean
            Do
                probeFound = False
                With probeTable.GetEnumerator
                    While .MoveNext
                        probeInfo = CType(CType(.Current, DictionaryEntry).Value, InterfaceInfoStruct)
                        If probeInfo.isPhysicalHardware = True Then
                            If probeInfo.connected = ChannelConnectionStatusEnum.CH_CONNECTED Then
                                DisconnectFromCANProbe(CType(.Current, DictionaryEntry).Key)
                                probeFound = True
                                Exit While
                            End If
                        End If
                    End While
                End With
            Loop Until probeFound = False

            ' Cleared even though the loop skips non-physical connections.
            connectedToHardware = False
        Catch ex As Exception
            Console.WriteLine("There has to be a better way!")
            WriteLineToDebugFile("Error trying to disconnect from all probes exception: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Reads only the stored status and does not query the back end. A key with a non-numeric
    ''' prefix throws, shows a message box and returns CH_HANDLE_NOT_AVAILABLE.
    ''' </summary>
    Public Function GetProbeConnectionStatus(ByRef key As Object, Optional ByVal lAppHandle As Object = Nothing) As ChannelConnectionStatusEnum
        Dim status As ChannelConnectionStatusEnum = ChannelConnectionStatusEnum.CH_HANDLE_NOT_AVAILABLE
        Try
            Dim interType As Integer = CType(key.Split(":")(0), Integer)
            If IsNothing(lAppHandle) Then lAppHandle = key

            If probeTable.ContainsKey(key) Then
                status = CType(probeTable.Item(key), InterfaceInfoStruct).connected
            End If

        Catch ex As Exception
            MsgBox("Error trying to get connection status in CANHardwareClass!  " & ex.ToString)
        End Try


        Return status
    End Function

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Back ends are stopped and probeTable is released before the worker threads are joined.
        If Not Me.disposedValue Then
            If Not IsNothing(IXXATObject) Then
                IXXATObject.DisconnectProbe()
            End If

            If Not IsNothing(lorvaLinModule) Then
                lorvaLinModule.DisconnectProbe()
            End If

            udpCAN.Dispose()

            tcpCAN.Dispose()

            probeTable = Nothing

            ' For each queue, adding is closed, the collection is disposed, the kill flag is set
            ' and the call waits for its thread.
            If disposing Then
                rxMsgCollection.CompleteAdding()
                rxMsgCollection.Dispose()
                killMsgRxThread = True
                MsgRxThread.Join()
                MsgRxThread = Nothing

                txMsgCollection.CompleteAdding()
                txMsgCollection.Dispose()
                killMsgTxThread = True
                MsgTxThread.Join()
                MsgTxThread = Nothing

                statusCollection.CompleteAdding()
                statusCollection.Dispose()
                killStatusThread = True
                StatusThread.Join()
                StatusThread = Nothing
            End If

            ' The writer is closed after the joins, so each thread's stop line reaches the log
            ' when disposing is True.
            SyncLock fWriterLock
                If Not IsNothing(fWriter) Then
                    fWriter.Flush()
                    fWriter.Close()
                    fWriter = Nothing
                End If
            End SyncLock

        End If
        ' Set on every call, so later calls skip all cleanup.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
