Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports LongCanMsgLib

''' <summary>
''' The stack's entry points: the networks by key, received frames in (AddReceiveMessage), messages
''' out (TxMsgHandler, TransmitCANMessage) and received messages to the program (CanMsgRxEvent).
''' Usable before Initialize; until Initialize starts the receive thread, received frames are
''' processed on the caller's thread.
''' </summary>
Partial Public Class NetworkMgt

    Public Enum NetworkMgtResponseEnum
        NetworkCreated = 0
        NetworkAlreadyExists = 1
        RxCallBackAlreadyAssigned = 2
    End Enum

    ''' <summary>One CAN frame (DLC 8 or less) to put on the bus of the network with this key.</summary>
    Public Shared Event TransmitCANMessage(ByVal lMsg As LongCANMsg, ByVal networkKey As Object)
    ''' <summary>Every received frame (own echoes included) and every reassembled message; Parent = sender ECUPartner.</summary>
    Public Shared Event CanMsgRxEvent(ByRef lMsg As LongCANMsg)

    Public Shared Property SendECUInfoRequests As Boolean
    Public Shared Property SendPropECUCalRequests As Boolean
    Public Shared Property TpBamTimeOverrideProp As Boolean
    Public Shared Property DisplaySuccessMsgBox As Boolean = True

    ''' <summary>
    ''' Copy-on-write table: readers take the reference once and never lock, while CreateNetwork
    ''' clones it, adds the entry and swaps the reference under networkLock, so a reader's
    ''' enumeration never sees the table change underneath it.
    ''' </summary>
    Private Shared m_networks As New Hashtable
    ''' <summary>
    ''' Serialises only Initialize and CreateNetwork; lookups and sends run without it.
    ''' </summary>
    Private Shared ReadOnly networkLock As New Object
    ''' <summary>
    ''' Replaced by each Initialize that starts a worker and closed by CloseObj; while it is Nothing
    ''' or closed, AddReceiveMessage processes frames on the caller's thread.
    ''' </summary>
    Private Shared rxQueue As BlockingCollection(Of LongCANMsg)
    Private Shared rxThread As Thread

    ''' <summary>
    ''' Largest DLC TxMsgHandler accepts: 255 packets of 7 data bytes, the J1939 transport-protocol
    ''' maximum.
    ''' </summary>
    Private Const MAX_MESSAGE_LENGTH As Integer = 1785

    ''' <summary>Key -> Network. A new table replaces this one when a network is added.</summary>
    Public Shared ReadOnly Property Networks As Hashtable
        Get
            ' A caller that keeps this reference keeps seeing the old table after a later
            ' CreateNetwork.
            Return m_networks
        End Get
    End Property

    Public Shared ReadOnly Property NetworkCount As Integer
        Get
            Return m_networks.Count
        End Get
    End Property

    Public Shared Sub Initialize()
        SyncLock networkLock
            ' A live worker with an open queue makes a second call a no-op; after CloseObj has
            ' completed the queue, a new queue and thread are made.
            If rxThread IsNot Nothing AndAlso rxThread.IsAlive AndAlso Not rxQueue.IsAddingCompleted Then Return
            Dim queue As New BlockingCollection(Of LongCANMsg)
            rxQueue = queue
            ' The lambda captures the local queue, so the worker drains the queue it was started
            ' with even if rxQueue is later replaced; IsBackground keeps it from holding the
            ' process open.
            rxThread = New Thread(Sub() RxWorker(queue)) With {.IsBackground = True, .Name = "J1939 stack RX"}
            rxThread.Start()
        End SyncLock
    End Sub

    Public Shared Sub CloseObj()
        Dim queue As BlockingCollection(Of LongCANMsg) = rxQueue
        Dim worker As Thread = rxThread
        ' Frames already queued are still processed; the worker leaves its loop once the queue is
        ' empty, and Join waits at most one second for that.
        If queue IsNot Nothing Then queue.CompleteAdding()
        If worker IsNot Nothing Then worker.Join(1000)
        For Each entry As DictionaryEntry In m_networks
            ' A failing transport-protocol reset is logged and the remaining networks are still
            ' reset.
            Try
                CType(entry.Value, Network).tp.Reset()
            Catch ex As Exception
                Console.WriteLine("TP reset failed: " & ex.Message)
            End Try
        Next
    End Sub

    Private Shared Sub RxWorker(ByVal queue As BlockingCollection(Of LongCANMsg))
        ' Blocks until a frame arrives or the completed queue runs empty; ProcessReceived catches
        ' its own exceptions, so one bad frame cannot end this thread.
        For Each frame As LongCANMsg In queue.GetConsumingEnumerable()
            ProcessReceived(frame)
        Next
    End Sub

    Public Shared Sub CreateNetwork(ByVal key As Object, ByVal rxCallback As Object, ByRef response As NetworkMgtResponseEnum)
        SyncLock networkLock
            ' The duplicate check uses NetworkInfo, so keys equal by numeric value collide: with a
            ' network under Integer 0, CreateNetwork(0L) answers NetworkAlreadyExists.
            If NetworkInfo(key) IsNot Nothing Then
                response = NetworkMgtResponseEnum.NetworkAlreadyExists
                Return
            End If
            Dim table As Hashtable = CType(m_networks.Clone(), Hashtable)
            table.Add(key, New Network(key))
            m_networks = table
            response = NetworkMgtResponseEnum.NetworkCreated
        End SyncLock
    End Sub

    ''' <summary>The network created with this key (numeric keys compared by value), or Nothing.</summary>
    Public Shared Function NetworkInfo(ByVal key As Object) As Network
        Try
            If key Is Nothing Then Return Nothing
            Dim table As Hashtable = m_networks
            ' Exact Hashtable match first; the numeric scan below then matches, say, Byte 2
            ' against Integer 2, whose Equals differ by type.
            If table.ContainsKey(key) Then Return CType(table(key), Network)
            For Each entry As DictionaryEntry In table
                If IsNumeric(entry.Key) AndAlso IsNumeric(key) AndAlso CDec(entry.Key) = CDec(key) Then Return CType(entry.Value, Network)
            Next
        Catch ex As Exception
            ' Errors raised while comparing keys are logged and the lookup answers Nothing.
            Console.WriteLine("NetworkInfo: " & ex.Message)
        End Try
        Return Nothing
    End Function

    Public Shared Sub StartAddressClaim(ByVal key As Object)
        Dim net As Network = NetworkInfo(key)
        If net IsNot Nothing Then net.StartAddressClaim()
    End Sub

    ''' <summary>Overwrites the Function Instance of the network's own NAME.</summary>
    Public Shared WriteOnly Property FuncInstance(ByVal key As Object) As Byte
        Set(ByVal value As Byte)
            Dim net As Network = NetworkInfo(key)
            ' Same NAME field as the "function instance" line of LoadMyECUName; an unknown key is
            ' ignored.
            If net IsNot Nothing Then net.MyName = Network.WithField(net.MyName, 35, 5, value)
        End Set
    End Property

    ''' <summary>
    ''' Sets the network's NAME, preferred and arbitrary address range and addressing mode from
    ''' J1939Info.txt ("Name = value;" lines, 0x for hex); defaults for Nothing and for missing or
    ''' unreadable lines.
    ''' </summary>
    Public Shared Sub LoadMyECUName(ByVal key As Object, ByVal filePath As String)
        Dim net As Network = NetworkInfo(key)
        If net Is Nothing Then Return
        ' Defaults first, so a missing or unreadable file, or missing lines, leave them in place.
        net.SetDefaultIdentity()
        If filePath Is Nothing OrElse Not File.Exists(filePath) Then Return
        Dim lines() As String
        Try
            lines = File.ReadAllLines(filePath)
        Catch ex As Exception
            Console.WriteLine("J1939Info: " & ex.Message)
            Return
        End Try
        For Each line As String In lines
            ' Text after the first ';' is dropped, then the rest must split into exactly two parts
            ' on '=': "Manufacturer = 0x1F; note" gives "Manufacturer " and " 0x1F", which parses
            ' as 31.
            Dim parts() As String = line.Split(";"c)(0).Split("="c)
            If parts.Length <> 2 Then Continue For
            Dim text As String = parts(1).Trim()
            Dim value As Long
            Dim flag As Boolean
            ' Parse order is hex with 0x, then True/False as 1/0, then a decimal integer; any
            ' other text skips the line.
            If text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
                If Not Long.TryParse(text.Substring(2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, value) Then Continue For
            ElseIf Boolean.TryParse(text, flag) Then
                value = If(flag, 1, 0)
            ElseIf Not Long.TryParse(text, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, value) Then
                Continue For
            End If
            ' Names are trimmed and compared case-insensitively; unknown names are ignored, and a
            ' later line overrides an earlier one.
            Select Case parts(0).Trim().ToLowerInvariant()
                Case "j1939 addressing mode" : net.UseJ1939AddressClaim = (value <> 0)
                Case "address arbitration" : net.MyName = Network.WithField(net.MyName, 63, 1, value)
                Case "manufacturer" : net.MyName = Network.WithField(net.MyName, 21, 11, value)
                Case "function" : net.MyName = Network.WithField(net.MyName, 40, 8, value)
                Case "function instance" : net.MyName = Network.WithField(net.MyName, 35, 5, value)
                Case "vehicle system" : net.MyName = Network.WithField(net.MyName, 49, 7, value)
                Case "vehicle system instance" : net.MyName = Network.WithField(net.MyName, 56, 4, value)
                Case "industry group" : net.MyName = Network.WithField(net.MyName, 60, 3, value)
                Case "ecu instance" : net.MyName = Network.WithField(net.MyName, 32, 3, value)
                Case "serial number" : net.MyName = Network.WithField(net.MyName, 0, 21, value)
                ' Only the low 8 bits are kept: 300 becomes 44.
                Case "preferred address" : net.PreferredAddress = CByte(value And &HFF)
                Case "arb address low" : net.ArbAddressLow = CByte(value And &HFF)
                Case "arb address high" : net.ArbAddressHigh = CByte(value And &HFF)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Queues (or, before Initialize, processes) one received frame. Returns False only for Nothing.
    ''' </summary>
    Public Shared Function AddReceiveMessage(ByRef msg As LongCANMsg, Optional ByVal x As Object = Nothing) As Boolean
        If msg Is Nothing Then Return False
        Dim queue As BlockingCollection(Of LongCANMsg) = rxQueue
        If queue IsNot Nothing AndAlso Not queue.IsAddingCompleted Then
            Try
                ' Add throws InvalidOperationException when CloseObj completes the queue between
                ' the check and the Add; the frame then falls through to direct processing instead
                ' of being lost.
                queue.Add(msg)
                Return True
            Catch ex As InvalidOperationException
            End Try
        End If
        ' Here event handlers run on the caller's thread rather than the worker's.
        ProcessReceived(msg)
        Return True
    End Function

    Private Shared Sub ProcessReceived(ByVal frame As LongCANMsg)
        Try
            Dim net As Network = NetworkInfo(frame.m_Network)
            If net Is Nothing Then
                ' Frames for an unknown network reach CanMsgRxEvent raw, with no
                ' transport-protocol or fast-packet reassembly.
                OnReceive(frame)
                Return
            End If
            net.DeliverMessage(frame)
            ' Own echoes (m_TxMsg) are delivered but never fed to reassembly, so a sent
            ' multi-frame message is not also received.
            If Not frame.m_TxMsg Then
                net.tp.ProcessRxFrame(frame)
                Dim fastPacket As LongCANMsg = FastPacketProtocol.ProcessFrame(frame)
                ' A non-Nothing result is a completed fast-packet message, delivered as one more
                ' message after the frame itself.
                If fastPacket IsNot Nothing Then net.DeliverMessage(fastPacket)
            End If
        Catch ex As Exception
            Console.WriteLine("J1939 stack receive error: " & ex.ToString())
        End Try
    End Sub

    Friend Shared Sub OnReceive(ByVal msg As LongCANMsg)
        Try
            ' Handler exceptions are caught and logged so they cannot stop receive processing; a
            ' handler that replaces the ByRef message changes only this local.
            RaiseEvent CanMsgRxEvent(msg)
        Catch ex As Exception
            Console.WriteLine("CanMsgRxEvent handler failed: " & ex.Message)
        End Try
    End Sub

    Friend Shared Sub OnTransmit(ByVal frame As LongCANMsg, ByVal key As Object)
        ' Not wrapped in Try: an exception from a handler reaches the caller.
        RaiseEvent TransmitCANMessage(frame, key)
    End Sub

    ''' <summary>
    ''' Sends a copy of msg on net, else on ecu's network, else on the network of msg.m_Network (the
    ''' first network when that is Nothing): one frame when DLC is 8 or less, through the transport
    ''' protocol up to 1785 bytes. Never throws.
    ''' </summary>
    Public Shared Function TxMsgHandler(ByRef msg As LongCANMsg, Optional ByVal ecu As ECUPartner = Nothing, Optional ByVal net As Network = Nothing, Optional ByRef status As MessageStatus = MessageStatus.NotSent) As Boolean
        ' Set before any other step, so every early return and every exception reports NotSent.
        status = MessageStatus.NotSent
        Try
            If msg Is Nothing Then Return False
            If net Is Nothing AndAlso ecu IsNot Nothing Then net = ecu.Parent
            If net Is Nothing Then net = NetworkInfo(msg.m_Network)
            ' Falls back to the first network in Hashtable enumeration order (not creation order),
            ' and only when msg names no network; an unknown key gives False.
            If net Is Nothing AndAlso msg.m_Network Is Nothing Then
                For Each entry As DictionaryEntry In m_networks
                    net = CType(entry.Value, Network)
                    Exit For
                Next
            End If
            If net Is Nothing OrElse msg.m_bDLC < 0 OrElse msg.m_bDLC > MAX_MESSAGE_LENGTH Then Return False
            Dim copy As LongCANMsg = Nothing
            LongCANMsg.CopyMsg(copy, msg)
            ' The chosen network's key goes on the copy, so the frame or transport session names
            ' the network it is really sent on, even when ecu or net overrode msg.m_Network.
            copy.m_Network = net.Key
            ' DLC 8 goes out as one frame with status Sent; DLC 9 goes through the transport
            ' protocol with SentByTransportProtocol. True means handed over, not acknowledged.
            If copy.m_bDLC <= 8 Then
                net.SendFrame(copy)
                status = MessageStatus.Sent
            Else
                net.tp.SendMessage(copy)
                status = MessageStatus.SentByTransportProtocol
            End If
            Return True
        Catch ex As Exception
            ' Status is set after the send call, so a throwing send leaves NotSent.
            Console.WriteLine("TxMsgHandler: " & ex.Message)
            Return False
        End Try
    End Function
End Class
