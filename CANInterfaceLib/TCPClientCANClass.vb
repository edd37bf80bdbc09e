' Exchanges CAN frames with one remote host over two TCP connections, carrying each frame as an
' ASCII text line "(time) canN ID#DATA". CreateTCPConnection asks the user for the address and
' both ports, then starts a receive thread and a transmit thread. The receive thread connects on
' the receive port, parses incoming lines into LongCanMsg objects and adds them to the shared
' receive collection. TransmitMsg queues outgoing frames, and the transmit thread connects on the
' transmit port, writes each frame and echoes it into the same receive collection. Disconnect sets
' the stop flag that both thread loops check, closes the clients and ends the threads.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net
Imports LongCanMsgLib
Imports CANInterfaceLib.CANInterfaceClass

Public Class TCPClientCANClass
    Implements IDisposable
    Private rxClient As TcpClient
    Private txClient As TcpClient
    Private targetIPAddress As IPAddress
    Private rxPortNumber As Integer
    Private txPortNumber As Integer
    Private rxTCPThread As Thread
    Private txTCPThread As Thread
    ''' <summary>
    ''' Read by both worker loops after each pass; Disconnect sets it before closing the clients, so
    ''' a loop woken by the close exits instead of reconnecting.
    ''' </summary>
    Private TCPThreadStop As Boolean = False
    ''' <summary>
    ''' Supplied by the caller and shared with it; when it is Nothing, received and echoed frames
    ''' are not stored anywhere.
    ''' </summary>
    Private msgRxCollection As System.Collections.Concurrent.BlockingCollection(Of LongCanMsg)
    ''' <summary>
    ''' Created unbounded in the constructor, so TransmitMsg's Add never waits for space.
    ''' </summary>
    Private msgTxCollection As System.Collections.Concurrent.BlockingCollection(Of LongCanMsg)
    ''' <summary>
    ''' Time origin for TransmitMsg: a frame queued 1500 ms after construction is stamped 1.5
    ''' seconds.
    ''' </summary>
    Private initialTime As DateTime
    ''' <summary>
    ''' Copied into m_Network of every frame either thread adds to the receive collection.
    ''' </summary>
    Private appHandle As Object

    Public Shared Event ReceiveCANMsgs(ByRef canMsg As LongCanMsg, ByVal probeKey As Object)
    ''' <summary>
    ''' Shared, so handlers attach to the class and hear registrations from every instance.
    ''' </summary>
    Public Shared Event RegisterCANProbes(ByVal newProbe As InterfaceInfoStruct)

    Public Sub New(ByRef msgRxColl As System.Collections.Concurrent.BlockingCollection(Of LongCanMsg))
        If Not (IsNothing(msgRxColl)) Then
            msgRxCollection = msgRxColl
        End If
        msgTxCollection = New System.Collections.Concurrent.BlockingCollection(Of LongCanMsg)
        initialTime = DateTime.Now
    End Sub
    ''' <summary>
    ''' Announces a single non-physical TCP interface on channel 0, reported as not connected until
    ''' CreateTCPConnection succeeds.
    ''' </summary>
    Friend Sub CheckForCANProbes()
        Dim newProbe As New InterfaceInfoStruct
        newProbe.interfaceType = InterfaceTypeEnum.TCP_CAN_INTERFACE
        newProbe.localHandle = "TCP Connection"
        newProbe.serialNum = "TCP Connection"
        newProbe.myChannel = 0
        newProbe.deviceInstance = CStr(0)
        newProbe.isPhysicalHardware = False
        newProbe.connected = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        RaiseEvent RegisterCANProbes(newProbe)
    End Sub
    ''' <summary>
    ''' Returns CH_CONNECTED once both threads have started, before any TCP connection exists; the
    ''' threads make and remake the connections themselves.
    ''' </summary>
    Friend Function CreateTCPConnection(ByRef myHandle As Object, ByVal lAppHandle As Object) As ChannelConnectionStatusEnum
        'If I get to this point I know all is good to try and create a link
        Dim parseError As Boolean = False
        Dim IPAddress As IPAddress = IPAddress.Loopback
        Dim rxPortNumStr As String
        Dim txPortNumStr As String
        ' The address prompt reuses the receive port variable; an empty answer cancels at once.
        rxPortNumStr = InputBox("Please enter the destination IP Address or leave blank to run in loopback mode", "Comm Partner IP", "192.168.22.112")
        If (rxPortNumStr.Length = 0) Then
            Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If
        ' A bad address only sets parseError, so both port prompts still appear before the method
        ' returns CH_NOT_CONNECTED.
        Try
            IPAddress = System.Net.IPAddress.Parse(rxPortNumStr)
        Catch ex As Exception
            MsgBox("Unable to parse IP Address.", MsgBoxStyle.Critical, "IP Address Error")
            parseError = True
        End Try
        rxPortNumStr = InputBox("Please enter port number.", "Port", "1024")
        If rxPortNumStr.Length = 0 Then
            Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If
        If IsNumeric(rxPortNumStr) = False Then
            MsgBox("Port number must be a numeric value!", MsgBoxStyle.Critical, "Port Error!")
            parseError = True
        End If
        txPortNumStr = InputBox("Please enter transmitting port number.", "Tx Port", "1025")
        If txPortNumStr.Length = 0 Then
            Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If
        If IsNumeric(txPortNumStr) = False Then
            MsgBox("Transmitting port number must be a numeric value!", MsgBoxStyle.Critical, "Tx Port Error!")
            parseError = True
        End If


        If parseError = False Then
            Try
                targetIPAddress = IPAddress
                ' The numeric string is converted implicitly to Integer; a port out of range makes
                ' every Connect in the receive thread fail and be retried.
                rxPortNumber = rxPortNumStr
                rxClient = New TcpClient
                If Not IsNothing(rxClient) Then
                    TCPThreadStop = False
                    rxTCPThread = New Thread(AddressOf ReceiveTCPCommThread)
                    rxTCPThread.Name = "TCP/IP Rx CAN Thread"
                    rxTCPThread.Start()
                End If

                txPortNumber = txPortNumStr
                txTCPThread = New Thread(AddressOf TransmitTCPCommThread)
                txTCPThread.Name = "TCP/IP Tx CAN Thread"
                txTCPThread.Start()

                appHandle = lAppHandle
                Return ChannelConnectionStatusEnum.CH_CONNECTED
            Catch connEx As Exception
                MsgBox(connEx)
                Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
            End Try
        Else
            Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If
    End Function
    ''' <summary>
    ''' Closing the clients before joining unblocks a receive thread waiting in Read, so that Join
    ''' can return.
    ''' </summary>
    Friend Function Disconnect(ByVal myHandle As Object, ByVal lAppHandle As Object) As ChannelConnectionStatusEnum
        TCPThreadStop = True
        If Not (IsNothing(rxClient)) Then
            rxClient.Close()
        End If
        If Not (IsNothing(txClient)) Then
            txClient.Close()
        End If
        rxClient = Nothing
        txClient = Nothing
        If Not IsNothing(rxTCPThread) Then
            rxTCPThread.Abort()
            rxTCPThread.Join()
        End If
        If Not IsNothing(txTCPThread) Then
            txTCPThread.Abort()
            txTCPThread.Join()
        End If

        Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
    End Function
    Private Sub ReceiveTCPCommThread()
        ' Data buffer for incoming data.
        Dim bytes() As Byte = New [Byte](rxClient.ReceiveBufferSize) {}
        Dim dataStr As String = Nothing
        Dim newCanMsg As LongCanMsg
        Dim i As Integer
        Dim portTimeString As String
        Dim canIDStr As String()
        Dim stream As NetworkStream = Nothing

        Do
            ' Retries the connection on every pass until it succeeds or the stop flag is set,
            ' pausing after each failed attempt.
            If Not rxClient.Connected Then
                Try
                    rxClient.Connect(targetIPAddress, rxPortNumber)
                Catch ex As Exception
                    Thread.Sleep(100)
                End Try
            Else
                stream = rxClient.GetStream()
                ' The text after the last line feed of the reads so far: the start of a line that
                ' a later read ends.
                Dim partLine As String = ""

                Do
                    Try
                        ' Get a stream object for reading and writing

                        If stream.CanRead Then
                            ' Loop to receive all the data sent by the client.
                            i = stream.Read(bytes, 0, rxClient.ReceiveBufferSize)
                            ' Zero bytes: the peer closed the connection, which is made again
                            ' below.
                            If i = 0 Then Exit Do

                            ' Translate data bytes to a ASCII string.
                            dataStr = System.Text.Encoding.ASCII.GetString(bytes)
                            ' ASCII maps one byte to one char, so the first i chars are
                            ' exactly the bytes read; they continue the line begun before.
                            dataStr = partLine & dataStr.Substring(0, i)
                            ' Text before the first "(" is dropped. If the combined text has no
                            ' "(", IndexOf gives -1, Remove throws, and the general catch below
                            ' discards the whole read without changing partLine.
                            dataStr = dataStr.Remove(0, dataStr.IndexOf("("))
                            ' For example, partLine "(12.5) ca" joined with a read of "n0 1A#01" &
                            ' vbLf & "(13" splits into "(12.5) can0 1A#01" and "(13"; the first is
                            ' parsed and "(13" is kept.
                            Dim lines As String() = dataStr.Split(New Char() {vbLf})
                            ' The last piece has no line feed yet and waits for the next read.
                            partLine = lines(lines.Count - 1)
                            For q As Integer = 0 To lines.Count - 2
                                'breakout and check each line
                                Dim words As String() = lines(q).Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                                ' A line is accepted only when its first three space-separated
                                ' words are a parenthesised time, a word containing "can" and a
                                ' word containing "#".
                                If words.Length >= 3 AndAlso _
                                    ((words(0).Contains("(")) And (words(0).Contains(")")) And (words(1).Contains("can")) And (words(2).Contains("#"))) Then
                                    portTimeString = words(0).Trim(New Char() {"("c, ")"c, " "c})
                                    If IsNumeric(portTimeString) Then
                                        Try
                                            'valid line now loop through and assign values to the canmessage
                                            newCanMsg = New LongCanMsg()

                                            ' The time is read with a point whatever the culture,
                                            ' keeping time modulo 100000. For example, "123456.5"
                                            ' becomes 23456.5.
                                            newCanMsg.m_dblTime = Double.Parse(portTimeString, Globalization.CultureInfo.InvariantCulture) Mod 100000

                                            'now parsed the hex
                                            canIDStr = words(2).Split(New Char() {"#"c})
                                            If canIDStr.Length >= 2 Then
                                                ' The ID is read as hexadecimal, so "1AB" gives 427.
                                                newCanMsg.m_dwID = CInt("&H" & canIDStr(0))
                                                ' Two hex characters make one data byte: "0102"
                                                ' gives a DLC of 2 with bytes 1 and 2. Any error in
                                                ' this block drops only the current line.
                                                newCanMsg.m_bDLC = CInt(canIDStr(1).Length / 2)
                                                For idx As Integer = 0 To newCanMsg.m_bDLC - 1
                                                    newCanMsg.m_bData(idx) = CByte("&H" & canIDStr(1).Substring(idx * 2, 2))
                                                Next
                                            End If

                                            newCanMsg.m_TxMsg = False
                                            newCanMsg.m_Network = appHandle
                                            If Not IsNothing(msgRxCollection) AndAlso msgRxCollection.IsAddingCompleted = False Then
                                                ' The add waits at most 500 ms; if it fails, the
                                                ' frame is dropped and reading goes on.
                                                msgRxCollection.TryAdd(newCanMsg, 500)
                                            End If
                                        Catch ex As Exception

                                        End Try
                                    End If

                                End If

                            Next
                        End If

                    Catch ex As IO.IOException
                        ' The connection broke; it is made again below.
                        Exit Do
                    Catch ex As Exception
                    End Try
                Loop While (Not TCPThreadStop)
                If Not IsNothing(stream) Then
                    stream.Flush()
                    stream.Close()
                End If
                ' A closed client cannot connect again, so the next pass connects a new one.
                If Not TCPThreadStop Then rxClient = New TcpClient
            End If
            If Not IsNothing(stream) Then
                stream.Flush()
                stream.Close()
            End If
        Loop While (Not TCPThreadStop)
    End Sub
    ''' <summary>
    ''' Connects lazily when a frame arrives, and a frame is written only if the connection is up at
    ''' that moment, so frames taken while unconnected are discarded.
    ''' </summary>
    Private Sub TransmitTCPCommThread()
        Dim toTransmit As String
        Dim canMsg As LongCanMsg = Nothing
        Dim stream As NetworkStream = Nothing

        Do
            ' The one-second timeout lets the loop recheck the stop flag at least once a second
            ' when nothing is queued.
            If msgTxCollection.TryTake(canMsg, 1000) Then
                ' Rebuilds the client when it is missing or has lost its connection; a failed
                ' Connect is ignored and the frame is then skipped at the connected check below.
                If ((Not (IsNothing(txClient))) AndAlso Not txClient.Connected) Or (IsNothing(txClient)) Then
                    If Not IsNothing(txClient) Then
                        txClient.Close()
                        txClient = Nothing
                    End If
                    txClient = New TcpClient()
                    Try
                        txClient.Connect(targetIPAddress, txPortNumber)
                    Catch ex As Exception
                    End Try
                End If
                ' Get a stream object for reading and writing
                Dim byteArr As Byte()
                ' Disconnect may have set txClient to Nothing meanwhile, so it is read once.
                Dim client As TcpClient = txClient
                If Not IsNothing(client) AndAlso client.Connected Then
                    stream = client.GetStream()
                    Try
                        If stream.CanWrite Then
                            ' For example, time 1.5, ID &H1AB and data 01 02 give "(1.5000)
                            ' can1 000001AB#0102"; the time has a point whatever the culture.
                            toTransmit = "(" & canMsg.m_dblTime.ToString("0.0000##", Globalization.CultureInfo.InvariantCulture) & ") can1 " & Hex(canMsg.m_dwID).PadLeft(8, "0"c) & "#"
                            For idx As Integer = 0 To canMsg.m_bDLC - 1
                                toTransmit = toTransmit & Hex(canMsg.m_bData(idx)).PadLeft(2, "0"c)
                            Next
                            byteArr = System.Text.Encoding.ASCII.GetBytes(toTransmit & vbLf)
                            stream.Write(byteArr, 0, byteArr.Count)
                            ' Echoes each sent frame into the receive collection, where m_TxMsg
                            ' (set True by TransmitMsg) tells it apart from received frames.
                            If Not IsNothing(msgRxCollection) AndAlso msgRxCollection.IsAddingCompleted = False Then
                                canMsg.m_Network = appHandle
                                msgRxCollection.TryAdd(canMsg, 500)
                            End If
                        End If
                    Catch ex As Exception
                        ' A failed write is reported and the frame is not echoed; the loop goes on
                        ' with the next frame.
                        MsgBox(ex)
                    End Try
                End If
            End If
        Loop While (Not TCPThreadStop)
        ' Runs once the stop flag ends the loop and releases the last stream and client this
        ' thread used.
        If Not IsNothing(stream) Then
            stream.Flush()
            stream.Close()
        End If
        If Not IsNothing(txClient) Then
            txClient.Close()
            txClient = Nothing
        End If

    End Sub
    ''' <summary>
    ''' The time stamp and transmit flag are set on the caller's message before it is queued.
    ''' Returns False once the queue has been released by Dispose or adding has been completed.
    ''' </summary>
    Friend Function TransmitMsg(ByRef lMsg As LongCanMsg) As Boolean
        lMsg.m_dblTime = (DateTime.Now - initialTime).TotalMilliseconds / 1000.0
        lMsg.m_TxMsg = True
        Try
            If Not IsNothing(msgTxCollection) AndAlso msgTxCollection.IsAddingCompleted = False Then
                msgTxCollection.Add(lMsg)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
#Region "IDisposable Support"
    ''' <summary>
    ''' Lets Dispose run its cleanup only once.
    ''' </summary>
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Stops both threads first, so neither one is still adding to the collections when
                ' they are released.
                Me.Disconnect(vbNull, vbNull)
                ' Dropping both references makes later TransmitMsg calls return False.
                msgRxCollection = Nothing
                msgTxCollection = Nothing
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
