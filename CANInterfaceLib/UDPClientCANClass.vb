' Carries CAN messages over UDP. A setup routine asks the user for a partner address and two
' ports, opens a sending socket aimed at the partner and a receiving socket on the local port, and
' starts a background thread. The thread turns each datagram into a LongCANMsg and queues it in
' the BlockingCollection given to the constructor; TransmitMsg builds the same byte layout, sends
' it and queues the message too. CreateUDPConnection must succeed before sending or receiving, and
' Disconnect, also reached through Dispose, stops the thread and closes both sockets.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Collections.Concurrent
Imports LongCanMsgLib
Imports CANInterfaceLib.CANInterfaceClass


Public Class UDPClientCANClass
    Implements IDisposable

    Private txClient As UdpClient
    Private rxClient As UdpClient
    Private targetIPAddress As IPAddress
    Private rxSocketNumber As Integer
    Private txSocketNumber As Integer
    ''' <summary>
    ''' Receive overwrites this endpoint with the address of each datagram's sender.
    ''' </summary>
    Private commPartnerEndPoint As IPEndPoint
    Private rxUDPThread As Thread
    ''' <summary>
    ''' Set by Disconnect and read by the receive thread after each datagram or failed receive.
    ''' </summary>
    Private rxUDPThreadStop As Boolean = False

    ''' <summary>
    ''' Shared with the caller; when Nothing, received and sent messages are not queued anywhere.
    ''' </summary>
    Private msgRxCollection As BlockingCollection(Of LongCANMsg)
    ''' <summary>
    ''' Zero point for the millisecond timestamps written by TransmitMsg.
    ''' </summary>
    Private initialTime As DateTime

    'For reporting process handle on the network.
    Private appHandle As Object

    Public Shared Event ReceiveCANMsgs(ByRef canMsg As LongCANMsg, probeKey As Object)
    Public Shared Event RegisterCANProbes(ByVal newProbe As InterfaceInfoStruct)

    Sub New(ByRef msgRxColl As BlockingCollection(Of LongCANMsg))
        If Not IsNothing(msgRxColl) Then
            Me.msgRxCollection = msgRxColl
        End If
        initialTime = DateTime.Now
    End Sub

    ''' <summary>
    ''' Raises the shared event with a fixed, non-hardware, not-connected descriptor, so listeners
    ''' for every instance get the same entry.
    ''' </summary>
    Friend Sub CheckForCANProbes()
        'Register this channel with the CAN Interface
        Dim newProbe As New InterfaceInfoStruct
        newProbe.interfaceType = InterfaceTypeEnum.UDP_CAN_INTERFACE
        newProbe.localHandle = "UDP Connection"
        newProbe.serialNum = "UDP Connection"
        newProbe.myChannel = 0
        newProbe.deviceInstance = 0
        newProbe.isPhysicalHardware = False
        newProbe.connected = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        RaiseEvent RegisterCANProbes(newProbe)
    End Sub

    Friend Function CreateUDPConnection(ByRef myHandle As Object, lAppHandle As Object) As ChannelConnectionStatusEnum
        Dim raiseError As Boolean = False
        Dim commPartnerIPAddress As IPAddress = IPAddress.Loopback
        Dim dummyString As String
        Dim txPortString As String
        ' InputBox returns an empty string on Cancel as well as on blank input, so either ends
        ' setup as not connected.
        dummyString = InputBox("Please enter the destination IP Address or leave blank to run in loopback mode", "Comm Partner IP", IPAddress.Loopback.ToString)
        If dummyString.Length = 0 Then
            Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If
        ' A bad entry only sets raiseError, so the remaining prompts still run and every error is
        ' shown before setup gives up.
        Try
            commPartnerIPAddress = IPAddress.Parse(dummyString)
        Catch ex As Exception
            MsgBox("Unable to parse IP Address.", MsgBoxStyle.Critical, "IP Address Error")
            raiseError = True
        End Try

        dummyString = InputBox("Please enter receiving port number.", "Rx Port", "34200")
        If dummyString.Length = 0 Then
            Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If
        If Not IsNumeric(dummyString) Then
            MsgBox("Receiving port number must be a numeric value!", MsgBoxStyle.Critical, "Rx Port Error!")
            raiseError = True
        End If
        txPortString = InputBox("Please enter transmitting port number.", "Tx Port", "34201")
        If txPortString.Length = 0 Then
            Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If
        If Not IsNumeric(txPortString) Then
            MsgBox("Transmitting port number must be a numeric value!", MsgBoxStyle.Critical, "Tx Port Error!")
            raiseError = True
        End If
        If raiseError = False Then
            Try
                'First create the UDP Sockets.
                txClient = New UdpClient()
                txSocketNumber = CInt(txPortString)
                rxSocketNumber = CInt(dummyString)
                targetIPAddress = commPartnerIPAddress
                ' Binding the receiving socket throws if the port is in use or out of range; the
                ' Catch below then reports it.
                rxClient = New UdpClient(rxSocketNumber)
                commPartnerEndPoint = New IPEndPoint(IPAddress.Any, rxSocketNumber)
                If Not IsNothing(txClient) Then
                    ' Connecting fixes the default remote, which lets TransmitMsg call Send
                    ' without an endpoint.
                    txClient.Connect(targetIPAddress, txSocketNumber)
                End If
                If Not IsNothing(rxClient) Then
                    rxUDPThreadStop = False
                    rxUDPThread = New Thread(AddressOf Me.ReceiveUDPCommThread)
                    rxUDPThread.Start()
                End If
                Me.appHandle = lAppHandle
                Return ChannelConnectionStatusEnum.CH_CONNECTED
            Catch ex As Exception
                MsgBox(ex.Message)
                ' The sockets made before the failure are closed, so their port is free again.
                If Not IsNothing(txClient) Then txClient.Close()
                If Not IsNothing(rxClient) Then rxClient.Close()
                Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
            End Try
        Else
            Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If
    End Function

    ''' <summary>
    ''' Both handle arguments are ignored; the result is always CH_NOT_CONNECTED.
    ''' </summary>
    Friend Function Disconnect(ByVal myHandle As Object, lAppHandle As Object) As ChannelConnectionStatusEnum
        rxUDPThreadStop = True
        If Not IsNothing(rxClient) Then
            ' Closing the socket makes a pending Receive throw, so the thread reaches its loop
            ' test and sees the stop flag.
            rxClient.Close()
        End If
        If Not IsNothing(txClient) Then
            txClient.Close()
        End If
        rxClient = Nothing
        txClient = Nothing
        commPartnerEndPoint = Nothing
        If Not IsNothing(rxUDPThread) Then
            ' Join waits until the thread has ended, so no Receive runs against the cleared
            ' sockets afterwards.
            rxUDPThread.Abort()
            rxUDPThread.Join()
        End If

        Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED

    End Function


    ''' <summary>
    ''' Datagram layout: bytes 0 to 3 are the ID, lowest byte first; byte 4 is the DLC; then DLC
    ''' data bytes; the byte after the data is skipped; then four bytes of milliseconds, lowest
    ''' first.
    ''' </summary>
    Private Sub ReceiveUDPCommThread()
        Dim bytesRxVar As Byte()
        Dim msgIndex As Integer
        Dim lCANMsg As LongCANMsg
        Dim lTimeVar As Integer
        Do
            Try
                ' Any failure here or in decoding is swallowed and the loop simply waits for the
                ' next datagram.
                bytesRxVar = rxClient.Receive(commPartnerEndPoint)
                ' The last byte read is index 9+DLC, so shorter datagrams are dropped; for DLC 8
                ' at least 18 bytes are needed.
                If IsNothing(bytesRxVar) OrElse bytesRxVar.Length < 5 OrElse bytesRxVar.Length < 10 + CInt(bytesRxVar(4)) Then
                    Continue Do
                End If
                lCANMsg = New LongCANMsg(bytesRxVar(4))
                lCANMsg.m_dwID = bytesRxVar(0)
                lCANMsg.m_dwID += CInt(bytesRxVar(1)) << 8
                lCANMsg.m_dwID += CInt(bytesRxVar(2)) << 16
                lCANMsg.m_dwID += CInt(bytesRxVar(3)) << 24
                lCANMsg.m_bDLC = bytesRxVar(4)
                For msgIndex = 0 To lCANMsg.m_bDLC - 1
                    lCANMsg.m_bData(msgIndex) = bytesRxVar(5 + msgIndex)
                Next
                ' After the loop msgIndex equals the DLC, even when it is 0, so with DLC 8 the
                ' time is read from bytes 14 to 17.
                lTimeVar = bytesRxVar(5 + msgIndex + 1)
                lTimeVar += CInt(bytesRxVar(5 + msgIndex + 2)) << 8
                lTimeVar += CInt(bytesRxVar(5 + msgIndex + 3)) << 16
                lTimeVar += CInt(bytesRxVar(5 + msgIndex + 4)) << 24
                ' Milliseconds become seconds, e.g. 1500 gives 1.5.
                lCANMsg.m_dblTime = lTimeVar / 1000
                lCANMsg.m_TxMsg = False
                lCANMsg.m_Network = Me.appHandle
                If Not IsNothing(Me.msgRxCollection) Then
                    If msgRxCollection.IsAddingCompleted = False Then
                        ' With a bounded collection that stays full for 500 ms, TryAdd returns
                        ' False and the message is dropped.
                        msgRxCollection.TryAdd(lCANMsg, 500)
                    End If
                End If
            Catch ex As Exception

            End Try
        Loop Until rxUDPThreadStop
    End Sub

    ''' <summary>
    ''' Returns False only when no connection is open; the message's time and direction fields are
    ''' updated either way.
    ''' </summary>
    Friend Function TransmitMsg(ByRef lMsg As LongCANMsg) As Boolean
        Dim msgIndex As Integer
        Dim dataVar As Byte()
        ' The upper bound 9+DLC gives a length of 10+DLC, matching the receive check; byte 5+DLC
        ' stays zero.
        ReDim dataVar(8 + lMsg.m_bDLC + 1)
        dataVar(0) = CByte(lMsg.m_dwID And &HFF)
        dataVar(1) = CByte(lMsg.m_dwID >> 8 And &HFF)
        dataVar(2) = CByte(lMsg.m_dwID >> 16 And &HFF)
        dataVar(3) = CByte(lMsg.m_dwID >> 24 And &HFF)
        dataVar(4) = CByte(lMsg.m_bDLC)
        For msgIndex = 0 To lMsg.m_bDLC - 1
            dataVar(5 + msgIndex) = lMsg.m_bData(msgIndex)
        Next
        ' The milliseconds wrap to 0 after Integer.MaxValue, about 24.8 days after construction.
        Dim lTimeVar As Integer = CInt(CLng((DateTime.Now - Me.initialTime).TotalMilliseconds) And Integer.MaxValue)
        dataVar(5 + msgIndex + 1) = CByte(lTimeVar And &HFF)
        dataVar(5 + msgIndex + 2) = CByte(lTimeVar >> 8 And &HFF)
        dataVar(5 + msgIndex + 3) = CByte(lTimeVar >> 16 And &HFF)
        dataVar(5 + msgIndex + 4) = CByte(lTimeVar >> 24 And &HFF)
        lMsg.m_dblTime = lTimeVar / 1000
        lMsg.m_TxMsg = True
        If Not IsNothing(txClient) Then
            ' The message is queued after sending, so local listeners see it marked as transmitted
            ' alongside received messages.
            txClient.Send(dataVar, dataVar.Length)
            'TEST - Make the message available to all listening applications
            If Not IsNothing(Me.msgRxCollection) Then
                If msgRxCollection.IsAddingCompleted = False Then
                    lMsg.m_Network = Me.appHandle
                    ' The caller's own object is queued, not a copy of its fields.
                    msgRxCollection.TryAdd(lMsg, 500)
                End If
            End If
            Return True
        Else
            Return False
        End If
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Repeated calls do nothing after the first.
        If Not Me.disposedValue Then
            If disposing Then
                ' Disconnect ignores its arguments, so the values passed here have no effect.
                Me.Disconnect(vbNull, vbNull)
                ' The collection came from the constructor's caller, so it is only released here,
                ' not disposed.
                Me.msgRxCollection = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
