Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

' Stands in for the rest of a CAN bus (other ECUs) beside the program's UDP and TCP CAN
' interfaces (002 UDPClientCANClass, TCPClientCANClass), or in udp mode beside the USB-CAN and
' IXXAT stand-ins (their settings USBCAN_BUS_PEER, IXXAT_BUS_PEER), on loopback only. It prints
' each frame the program sends and plays the frames of an input file; it holds no J1939 logic.
'
' Usage: mono CanBusPeer.exe [udp|tcp] [-rx port] [-tx port] [file]
'   udp: reads datagrams on 127.0.0.1:34201 (-rx) and sends them to 127.0.0.1:34200 (-tx).
'   tcp: reads lines from the program on 127.0.0.1:1025 (-rx), writes lines to it on 127.0.0.1:1024 (-tx).
' Input file, one rule a line, hex IDs and data, "#" starts a comment:
'   delay <ms> <ID> <data>                        send once, <ms> after the program is first seen
'   every <ms> <ID> <data>                        send every <ms>, first <ms> after the program is first seen
'   on <ID>[/<mask>] [<data>] > <ID> <data>       reply whenever a received frame has (ID And mask) equal
'                                                 and its data begins with <data>
' The program is first seen at its first frame or, in tcp mode, at its first connection.
Module CanBusPeer

    Private Class Rule
        Public Kind As String
        Public Ms As Integer
        Public MatchID, ID As UInteger
        Public Mask As UInteger = UInteger.MaxValue
        Public MatchData, Data As Byte()
        Public Due As DateTime
    End Class

    Private rules As New List(Of Rule)
    Private tcpMode As Boolean
    Private udp As UdpClient
    Private udpTarget As IPEndPoint
    Private tcpWriters As New List(Of NetworkStream)
    Private ReadOnly startTime As DateTime = DateTime.Now
    Private ReadOnly programSeen As New ManualResetEvent(False)
    Private ReadOnly sendLock As New Object

    Function Main(ByVal args As String()) As Integer
        Dim rxPort, txPort As Integer ' 0: the mode's default
        Try
            Dim i As Integer = 0
            While i < args.Length
                Select Case args(i).ToLowerInvariant()
                    Case "udp", "tcp" : tcpMode = (args(i).ToLowerInvariant() = "tcp")
                    Case "-rx" : i += 1 : rxPort = CInt(args(i))
                    Case "-tx" : i += 1 : txPort = CInt(args(i))
                    Case Else : LoadFile(args(i))
                End Select
                i += 1
            End While
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Console.Error.WriteLine("Usage: mono CanBusPeer.exe [udp|tcp] [-rx port] [-tx port] [file]")
            Return 2
        End Try
        If rxPort = 0 Then rxPort = If(tcpMode, 1025, 34201)
        If txPort = 0 Then txPort = If(tcpMode, 1024, 34200)

        If tcpMode Then
            Listen(txPort, AddressOf AddWriter)
            Listen(rxPort, AddressOf ReadLines)
            Console.WriteLine("tcp: writing frames on 127.0.0.1:{0}, reading frames on 127.0.0.1:{1}, {2} rules", txPort, rxPort, rules.Count)
        Else
            udpTarget = New IPEndPoint(IPAddress.Loopback, txPort)
            udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, rxPort))
            Dim t As New Thread(AddressOf ReceiveDatagrams) With {.IsBackground = True}
            t.Start()
            Console.WriteLine("udp: reading frames on 127.0.0.1:{0}, sending to 127.0.0.1:{1}, {2} rules", rxPort, txPort, rules.Count)
        End If

        programSeen.WaitOne()
        Dim timed = rules.Where(Function(r) r.Kind <> "on").ToList()
        timed.ForEach(Sub(r) r.Due = DateTime.Now.AddMilliseconds(r.Ms))
        Do While timed.Count > 0
            Dim nextRule = timed.OrderBy(Function(r) r.Due).First()
            Dim wait = nextRule.Due - DateTime.Now
            If wait > TimeSpan.Zero Then Thread.Sleep(wait)
            Send(nextRule.ID, nextRule.Data)
            If nextRule.Kind = "every" Then
                nextRule.Due = nextRule.Due.AddMilliseconds(nextRule.Ms)
            Else
                timed.Remove(nextRule)
            End If
        Loop
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

    Private Sub LoadFile(ByVal fileName As String)
        Dim lineNo As Integer = 0
        For Each line In File.ReadAllLines(fileName)
            lineNo += 1
            Dim w = line.Split("#"c)(0).Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If w.Length = 0 Then Continue For
            Try
                Dim r As New Rule With {.Kind = w(0).ToLowerInvariant()}
                Dim replyAt As Integer = 2
                Select Case r.Kind
                    Case "delay", "every"
                        r.Ms = CInt(w(1))
                        If r.Kind = "every" AndAlso r.Ms <= 0 Then Throw New FormatException()
                    Case "on"
                        Dim idMask = w(1).Split("/"c)
                        r.MatchID = ParseHex(idMask(0))
                        If idMask.Length > 1 Then r.Mask = ParseHex(idMask(1))
                        replyAt = Array.IndexOf(w, ">") + 1
                        If replyAt < 3 Then Throw New FormatException()
                        r.MatchData = ParseData(w, 2, replyAt - 1)
                    Case Else
                        Throw New FormatException()
                End Select
                r.ID = ParseHex(w(replyAt))
                r.Data = ParseData(w, replyAt + 1, w.Length)
                rules.Add(r)
            Catch ex As Exception
                Throw New FormatException(fileName & " line " & lineNo & ": " & line.Trim())
            End Try
        Next
    End Sub

    Private Function ParseHex(ByVal text As String) As UInteger
        Return UInteger.Parse(text, NumberStyles.HexNumber)
    End Function
    ' Data may be written as separate bytes ("00 EE 00") or joined ("00EE00").
    Private Function ParseData(ByVal words As String(), ByVal first As Integer, ByVal last As Integer) As Byte()
        Dim hexText = String.Join("", words, first, last - first)
        If hexText.Length Mod 2 <> 0 OrElse hexText.Length > 16 Then Throw New FormatException()
        Dim data(hexText.Length \ 2 - 1) As Byte
        For k = 0 To data.Length - 1
            data(k) = Byte.Parse(hexText.Substring(k * 2, 2), NumberStyles.HexNumber)
        Next
        Return data
    End Function

    Private Function Describe(ByVal id As UInteger, ByVal data As Byte()) As String
        Return (id.ToString("X8") & " [" & data.Length & "] " & BitConverter.ToString(data).Replace("-", " ")).TrimEnd()
    End Function

    Private Sub Received(ByVal id As UInteger, ByVal data As Byte())
        Console.WriteLine("RX " & Describe(id, data))
        programSeen.Set()
        For Each r In rules
            If r.Kind = "on" AndAlso (id And r.Mask) = (r.MatchID And r.Mask) AndAlso
                data.Length >= r.MatchData.Length AndAlso data.Take(r.MatchData.Length).SequenceEqual(r.MatchData) Then
                Send(r.ID, r.Data)
            End If
        Next
    End Sub

    Private Sub Send(ByVal id As UInteger, ByVal data As Byte())
        SyncLock sendLock
            Dim elapsed = DateTime.Now - startTime
            If tcpMode Then
                Dim bytes = Text.Encoding.ASCII.GetBytes(String.Format(CultureInfo.InvariantCulture,
                    "({0:0.000000}) can0 {1:X8}#{2}" & vbLf, elapsed.TotalSeconds, id, BitConverter.ToString(data).Replace("-", "")))
                For Each stream In tcpWriters.ToList()
                    Try
                        stream.Write(bytes, 0, bytes.Length)
                    Catch ex As Exception
                        tcpWriters.Remove(stream)
                    End Try
                Next
            Else
                ' ID LE32, DLC, data, one spare byte, LE32 milliseconds since this peer started.
                Dim datagram(9 + data.Length) As Byte
                BitConverter.GetBytes(id).CopyTo(datagram, 0)
                datagram(4) = CByte(data.Length)
                data.CopyTo(datagram, 5)
                BitConverter.GetBytes(CInt(elapsed.TotalMilliseconds)).CopyTo(datagram, 6 + data.Length)
                Try
                    udp.Send(datagram, datagram.Length, udpTarget)
                Catch ex As SocketException
                End Try
            End If
            Console.WriteLine("TX " & Describe(id, data))
        End SyncLock
    End Sub

    Private Sub ReceiveDatagrams()
        Dim from As New IPEndPoint(IPAddress.Any, 0)
        Do
            Dim datagram As Byte() = udp.Receive(from)
            If datagram.Length < 5 OrElse datagram(4) > 8 OrElse datagram.Length < 10 + datagram(4) Then Continue Do
            Dim data(datagram(4) - 1) As Byte
            Array.Copy(datagram, 5, data, 0, data.Length)
            Received(BitConverter.ToUInt32(datagram, 0), data)
        Loop
    End Sub

    Private Sub Listen(ByVal port As Integer, ByVal serve As Action(Of TcpClient))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptThread As New Thread(
            Sub()
                Do
                    Dim client = listener.AcceptTcpClient()
                    client.NoDelay = True
                    programSeen.Set()
                    Dim t As New Thread(Sub() serve(client)) With {.IsBackground = True}
                    t.Start()
                Loop
            End Sub) With {.IsBackground = True}
        acceptThread.Start()
    End Sub

    Private Sub AddWriter(ByVal client As TcpClient)
        SyncLock sendLock
            tcpWriters.Add(client.GetStream())
        End SyncLock
    End Sub

    ' Lines from the program: "(time) can1 IIIIIIII#DDDD..."; the time is not used.
    Private Sub ReadLines(ByVal client As TcpClient)
        Try
            Using reader As New StreamReader(client.GetStream(), Text.Encoding.ASCII)
                Dim line = reader.ReadLine()
                Do While line IsNot Nothing
                    Dim frameText = line.Split(" "c).FirstOrDefault(Function(w) w.Contains("#"))
                    If frameText IsNot Nothing Then
                        Try
                            Dim parts = frameText.Split("#"c)
                            Received(ParseHex(parts(0)), ParseData(parts, 1, 2))
                        Catch ex As FormatException
                            Console.WriteLine("?? " & line)
                        End Try
                    End If
                    line = reader.ReadLine()
                Loop
            End Using
        Catch ex As IOException
        End Try
    End Sub
End Module
