Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets


''' <summary>
''' Sends CAN frames and signal text to one UDP partner, and raises ReceiveCANMsgs for frames that
''' arrive.
''' </summary>
Public Class UDPClientParseClass
    Implements IDisposable


    Private txClient As UdpClient    ' Client used to send UDP messages
    Private rxClient As UdpClient

    'Variables for Binary Protocol
    Private targetIPAddress As IPAddress
    Private rxSocketNumber As Integer
    Private txSocketNumber As Integer
    Private commPartnerEndPoint As IPEndPoint
    Private rxUDPThread As System.Threading.Thread
    Private rxUDPThreadStop As Boolean
    Private msgRxCollection As System.Collections.Concurrent.BlockingCollection(Of LongCanMsgLib.LongCANMsg)
    Private initialTime As DateTime
    Private appHandle As Object

    ''' <summary>
    ''' The event is Shared, so handlers receive frames from every instance.
    ''' </summary>
    Public Shared Event ReceiveCANMsgs(ByRef canMsg As LongCanMsgLib.LongCANMsg)

    Public Sub New(Optional ByRef msgRxColl As System.Collections.Concurrent.BlockingCollection(Of LongCanMsgLib.LongCANMsg) = Nothing, Optional ByVal lIPAddress As String = Nothing, Optional ByVal rxPortNum As Integer = Nothing, Optional ByVal txPortNum As Integer = Nothing)
        Dim myIPAddress As IPAddress
        Dim parsingErrorOccured As Boolean

        ' Check to see if optional reference to the Rx Collection is present
        If Not IsNothing(msgRxColl) Then
            msgRxCollection = msgRxColl
        End If

        ' Check to see if optional ipAddress String is present and attemt to open UDP communications
        If Not IsNothing(lIPAddress) Then
            parsingErrorOccured = False
            Try
                ' If parsing fails, both clients stay Nothing and TransmitMsg returns False.
                myIPAddress = IPAddress.Parse(lIPAddress)
            Catch ex As Exception
                MsgBox("Unable to parse IP Address.", MsgBoxStyle.Critical, "IP Address Error")
                parsingErrorOccured = True
            End Try
            ' If the IPAddress was parsed succesfully then attempt to open both the Binary Tx and Rx sockets 
            If Not parsingErrorOccured Then
                Try
                    txClient = New UdpClient()

                    txSocketNumber = txPortNum
                    rxSocketNumber = rxPortNum
                    targetIPAddress = myIPAddress
                    ' A receive port of 0 still opens a socket, but the receive thread is not
                    ' started.
                    rxClient = New UdpClient(rxSocketNumber)
                    commPartnerEndPoint = New IPEndPoint(IPAddress.Any, rxSocketNumber)

                    If Not IsNothing(txClient) Then
                        txClient.Connect(targetIPAddress, txSocketNumber)
                    End If

                    If Not IsNothing(rxClient) And (rxPortNum <> 0) Then
                        ' Start the UDP rx thread if one has been previously disposed
                        rxUDPThreadStop = False
                        rxUDPThread = New System.Threading.Thread(AddressOf ReceiveUDPCommThread)
                        rxUDPThread.Start()

                    End If
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    ' A send client left unconnected would throw on Send; without it TransmitMsg
                    ' returns False.
                    txClient = Nothing
                End Try
            End If
        End If
        ' Outgoing time stamps count milliseconds from this moment.
        initialTime = DateTime.Now
    End Sub

    Private Sub ReceiveUDPCommThread()

        Dim UDPMsg() As Byte
        Dim i As Integer = 0
        Dim lMsg As LongCanMsgLib.LongCANMsg
        Dim timeStamp As Integer

        Do
            Try
                ' Wait for data (Or in vb6.0 terms Sleep waiting for Winsock_DataArrived event to occur
                UDPMsg = rxClient.Receive(commPartnerEndPoint)
                ' A datagram holds 4 ID bytes, 1 length byte, the data bytes and 5 trailing bytes for the time stamp
                If IsNothing(UDPMsg) OrElse UDPMsg.Length < 10 OrElse UDPMsg.Length < CInt(UDPMsg(4)) + 10 Then
                    Continue Do
                End If
                lMsg = New LongCanMsgLib.LongCANMsg(UDPMsg(4), Nothing, LongCanMsgLib.LongCANMsg.IDTypeEnum.J1939_MSG_ID)
                ' A frame is skipped unless its data buffer can hold DLC bytes.
                If IsNothing(lMsg.m_bData) OrElse lMsg.m_bData.Length < lMsg.m_bDLC Then
                    Continue Do
                End If
                ' The ID is little-endian: bytes 01 02 03 04 give 0x04030201.
                lMsg.m_dwID = UDPMsg(0)
                lMsg.m_dwID += CInt(UDPMsg(1)) << 8
                lMsg.m_dwID += CInt(UDPMsg(2)) << 16
                lMsg.m_dwID += CInt(UDPMsg(3)) << 24
                For i = 0 To lMsg.m_bDLC - 1
                    lMsg.m_bData(i) = UDPMsg(5 + i)
                Next

                ' After the loop i equals DLC, so the byte at 5 + DLC is skipped and the time
                ' stamp takes the next four bytes, little-endian.
                timeStamp = UDPMsg(5 + i + 1)
                timeStamp = timeStamp + (CInt(UDPMsg(5 + i + 2)) << 8)
                timeStamp = timeStamp + (CInt(UDPMsg(5 + i + 3)) << 16)
                timeStamp = timeStamp + (CInt(UDPMsg(5 + i + 4)) << 24)

                ' Milliseconds become seconds, so 1500 becomes 1.5.
                lMsg.m_dblTime = timeStamp / 1000

                RaiseEvent ReceiveCANMsgs(lMsg)

            Catch ex As Exception
            End Try

        Loop Until rxUDPThreadStop

    End Sub

    ''' <summary>
    ''' Sends text of the form "name,value:" for each signal, after a two-byte little-endian length.
    ''' For example, Speed 12.5 gives "Speed,12.5:", length 11 (0B 00), in a 14-byte array.
    ''' </summary>
    Friend Function TransmitMsg(ByRef msgList As List(Of RavenVBJ1939Stack.CANParse.ParsedSignalStruct)) As Boolean
        Dim msgLength As Integer
        Dim arrayIndex As Integer
        Dim i As Integer
        Dim arrayStr As String

        msgLength = 0
        For Each signal In msgList
            ' Character counts are used as byte counts, which holds only for ASCII names and
            ' values.
            msgLength += signal.signalName.Length
            msgLength += 1       ' 1 Byte for comma
            msgLength += Math.Round(signal.value, 4).ToString(Globalization.CultureInfo.InvariantCulture).Length
            msgLength += 1       ' 1 Byte for ':'
        Next

        ' The upper bound is msgLength + 2, so the array holds one trailing zero byte past the
        ' text.
        Dim udpMsg(msgLength + 2) As Byte
        udpMsg(0) = msgLength And 255
        udpMsg(1) = (msgLength >> 8) And 255
        arrayIndex = 2

        For Each signal In msgList
            Dim txByte() As Byte = System.Text.Encoding.ASCII.GetBytes(signal.signalName)
            For i = 0 To txByte.Length - 1
                udpMsg(arrayIndex) = txByte(i)
                arrayIndex += 1
            Next
            ' Add the comma between signal name and signal value
            udpMsg(arrayIndex) = System.Text.Encoding.ASCII.GetBytes(",")(0)
            arrayIndex += 1
            arrayStr = Math.Round(signal.value, 4).ToString(Globalization.CultureInfo.InvariantCulture)
            txByte = System.Text.Encoding.ASCII.GetBytes(arrayStr)
            For i = 0 To txByte.Length - 1
                udpMsg(arrayIndex) = txByte(i)
                arrayIndex += 1
            Next
            ' Add the signals delimiter to the transmit array
            udpMsg(arrayIndex) = System.Text.Encoding.ASCII.GetBytes(":")(0)
            arrayIndex += 1
        Next
        If Not IsNothing(txClient) Then
            txClient.Send(udpMsg, udpMsg.Length)
            Return True
        Else
            Return False
        End If
    End Function


    Friend Function TransmitMsg(ByRef lMsg As LongCanMsgLib.LongCANMsg) As Boolean
        Dim byteData As Integer
        ' The layout matches the receive side: ID, DLC, data, one unused zero byte, then the time
        ' stamp.
        Dim udpMsg(lMsg.m_bDLC + 10 - 1) As Byte
        udpMsg(0) = lMsg.m_dwID And 255
        udpMsg(1) = (lMsg.m_dwID >> 8) And 255
        udpMsg(2) = (lMsg.m_dwID >> 16) And 255
        udpMsg(3) = (lMsg.m_dwID >> 24) And 255
        udpMsg(4) = lMsg.m_bDLC
        For byteData = 0 To lMsg.m_bDLC - 1
            udpMsg(5 + byteData) = lMsg.m_bData(byteData)
        Next
        Dim timeStamp As Integer = (DateTime.Now - initialTime).TotalMilliseconds()
        udpMsg(5 + byteData + 1) = (timeStamp) And 255
        udpMsg(5 + byteData + 2) = (timeStamp >> 8) And 255
        udpMsg(5 + byteData + 3) = (timeStamp >> 16) And 255
        udpMsg(5 + byteData + 4) = (timeStamp >> 24) And 255
        ' This writes the send time back into the caller's message.
        lMsg.m_dblTime = timeStamp / 1000
        If Not IsNothing(txClient) Then
            ' Connect already fixed the partner, so Send needs no endpoint.
            txClient.Send(udpMsg, udpMsg.Length)
            Return True
        Else
            Return False
        End If
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Free other state (managed objects).
                rxUDPThreadStop = True

                If Not IsNothing(rxClient) Then
                    rxClient.Close()
                End If

                If Not IsNothing(txClient) Then
                    txClient.Close()
                End If
                rxClient = Nothing
                txClient = Nothing
                commPartnerEndPoint = Nothing

                If Not (IsNothing(rxUDPThread)) Then
                    rxUDPThread.Abort()
                    rxUDPThread.Join()
                End If
                msgRxCollection = Nothing

            End If
        End If

        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
