Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports ZennoRio

''' <summary>
''' ECU jobs through the real MainForm and J1939 stack, connected through the hardware grid's UDP
''' row to a loopback peer in the test that plays the other ECUs.
''' </summary>
Public Class EcuJobsTests : Inherits MainFormHarness

    ''' <summary>
    ''' The other nodes of the bus, in the UDP interface's datagram layout: ID (4 bytes, low first),
    ''' DLC, data, one spare byte, time in ms (4 bytes). Answer gives the frames to send back for
    ''' each frame the program sends.
    ''' </summary>
    Private Class EcuPeer : Implements IDisposable
        ''' <summary>
        ''' Binding to port 0 lets the system pick a free loopback port, and Port reads it back so
        ''' that the program's UDP row can be pointed at the peer.
        ''' </summary>
        Private ReadOnly udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        Private ReadOnly target As IPEndPoint
        Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()
        ''' <summary>
        ''' Every frame from the program is recorded here, in arrival order, before any answer. The
        ''' receiver thread adds to it while the test thread reads it, so it is a concurrent queue.
        ''' </summary>
        Public ReadOnly Sent As New ConcurrentQueue(Of Tuple(Of Integer, Byte()))
        ''' <summary>
        ''' This is assigned after the constructor has started the receiver, so an early frame is
        ''' recorded but not answered. Setting it to Nothing makes the played ECUs silent while
        ''' their traffic is still logged.
        ''' </summary>
        Public Answer As Func(Of Integer, Byte(), IEnumerable(Of Tuple(Of Integer, Byte())))

        Public ReadOnly Property Port As Integer
            Get
                Return CType(udp.Client.LocalEndPoint, IPEndPoint).Port
            End Get
        End Property

        Public Sub New(ByVal programPort As Integer)
            target = New IPEndPoint(IPAddress.Loopback, programPort)
            ' The receiver is a background thread, so it never keeps the test process alive;
            ' Dispose ends it.
            Dim t As New Threading.Thread(AddressOf Receive) With {.IsBackground = True}
            t.Start()
        End Sub

        Private Sub Receive()
            Try
                Do
                    Dim from As IPEndPoint = Nothing
                    ' Receive blocks until a datagram arrives. Closing the socket in Dispose makes
                    ' it throw, and the catches below end the loop quietly.
                    Dim d() As Byte = udp.Receive(from)
                    Dim id As Integer = BitConverter.ToInt32(d, 0)
                    ' The length comes from the DLC byte d(4). DLC 0 gives Dim data(-1), an empty
                    ' array, so a frame without data is still recorded.
                    Dim data(d(4) - 1) As Byte
                    Array.Copy(d, 5, data, 0, data.Length)
                    Sent.Enqueue(Tuple.Create(id, data))
                    If Answer IsNot Nothing Then
                        ' The answer frames are sent at once from this thread, in order, so the
                        ' packets of one BAM session go out back to back after the frame that
                        ' asked for them.
                        For Each f In Answer(id, data)
                            Send(f.Item1, f.Item2)
                        Next
                    End If
                Loop
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        Public Sub Send(ByVal id As Integer, ByVal data() As Byte)
            ' The datagram is 10 bytes longer than the data: ID 4, DLC 1, one spare byte left 0,
            ' time 4. For 8 data bytes the array is d(17), 18 bytes, with the time in bytes 14 to
            ' 17.
            Dim d(9 + data.Length) As Byte
            BitConverter.GetBytes(id).CopyTo(d, 0)
            d(4) = CByte(data.Length)
            data.CopyTo(d, 5)
            ' The time goes at 6 + length, just after the spare byte at 5 + length.
            BitConverter.GetBytes(CInt(clock.ElapsedMilliseconds)).CopyTo(d, 6 + data.Length)
            udp.Send(d, d.Length, target)
        End Sub

        ''' <summary>Frames the program sent with this ID (ignoring the bits out of mask) whose data begin with start.</summary>
        Public Function SentFrames(ByVal id As Integer, ByVal mask As Integer, ParamArray start() As Byte) As List(Of Byte())
            ' The mask leaves out bits such as the source address: id &H18EA2500 with mask
            ' &HFFFFFF00 matches a request to 25 from any sender, and mask -1 compares the whole
            ' ID. A frame with fewer data bytes than start fails, because Take then yields fewer
            ' bytes than SequenceEqual needs.
            Return Sent.Where(Function(f) (f.Item1 And mask) = (id And mask) AndAlso f.Item2.Take(start.Length).SequenceEqual(start)).Select(Function(f) f.Item2).ToList()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closing the socket also ends the receiver thread through the exception it raises in
            ' Receive.
            udp.Close()
        End Sub
    End Class

    ''' <summary>
    ''' 25h is 37 in decimal, so tests type the destination both as "37" and as "0x25", and the DM
    ''' list shows "37".
    ''' </summary>
    Private Const ECU As Integer = &H25
    ''' <summary>
    ''' This 8-byte NAME is sent in the ECU's address claim, and the Commanded Address test expects
    ''' these bytes back in the BAM packets it checks.
    ''' </summary>
    Private Shared ReadOnly EcuName() As Byte = {&H45, &H23, &H1, &H0, &H0, &H0, &H0, &H80}
    ''' <summary>
    ''' Connect sets this for the current test. It stays Nothing in tests that never connect, which
    ''' is why Dispose checks it.
    ''' </summary>
    Private peer As EcuPeer

    ''' <summary>An earlier test class may leave a network with an ECU at the played address.</summary>
    Public Sub New()
        DropStackNetworks()
    End Sub

    ''' <summary>
    ''' The stack is Shared: its networks (with the ECUs played here) are dropped, so the next test
    ''' starts on an empty bus; so are the loaded database and hex file.
    ''' </summary>
    Public Overrides Sub Dispose()
        MyBase.Dispose()
        ' Closing the peer ends its receiver thread, so no played ECU keeps answering once the
        ' stack's networks are dropped on the next line.
        If peer IsNot Nothing Then peer.Dispose()
        DropStackNetworks()
        RavenVBJ1939Stack.CANDef.msgDef = Nothing
        LoadHexFile.currentHexFile = Nothing
    End Sub

    ''' <summary>
    ''' ParamArray lets a frame's data be written inline as a list of bytes.
    ''' </summary>
    Private Shared Function Frame(ByVal id As Integer, ParamArray data() As Byte) As Tuple(Of Integer, Byte())
        Return Tuple.Create(id, data)
    End Function

    ''' <summary>A BAM session from the ECU carrying one message of more than 8 bytes.</summary>
    Private Shared Function Bam(ByVal pgn As Integer, ByVal data() As Byte) As IEnumerable(Of Tuple(Of Integer, Byte()))
        ' The packet count is rounded up: a 29-byte software ID gives (29 + 6) \ 7 = 5 packets,
        ' and the last one carries one byte.
        Dim packets As Integer = (data.Length + 6) \ 7
        ' The TP.CM frame goes from the ECU to the global address FF. Control byte 32 (BAM) is
        ' followed by the total size low byte first, the packet count, FF and the PGN in three
        ' bytes, low first.
        Dim frames As New List(Of Tuple(Of Integer, Byte())) From {
            Frame(&H1CECFF00 Or ECU, 32, CByte(data.Length And &HFF), CByte(data.Length >> 8), CByte(packets), &HFF, CByte(pgn And &HFF), CByte((pgn >> 8) And &HFF), CByte(pgn >> 16))}
        For p As Integer = 0 To packets - 1
            ' Each TP.DT packet starts with its 1-based sequence number, and its unused bytes stay
            ' FF.
            Dim d() As Byte = {CByte(p + 1), &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}
            ' Math.Min keeps the last packet from reading past the message: with 29 bytes, packet
            ' 5 copies only byte 28 and keeps six FF pads.
            Array.Copy(data, p * 7, d, 1, Math.Min(7, data.Length - p * 7))
            frames.Add(Frame(&H1CEBFF00 Or ECU, d))
        Next
        Return frames
    End Function

    ''' <summary>The ECU's answers to requests (PGN EA00): its address claim, and the given answers by PGN.</summary>
    Private Shared Function AnswerRequests(ByVal id As Integer, ByVal data() As Byte, ByVal answers As Dictionary(Of Integer, IEnumerable(Of Tuple(Of Integer, Byte())))) As IEnumerable(Of Tuple(Of Integer, Byte()))
        ' Shifting by 8 and masking with 3FF00 keeps the PF byte and the data page bits while
        ' dropping the priority and the destination. So only request frames (EA00) are answered,
        ' and a request too short to hold a PGN gets nothing.
        If ((id >> 8) And &H3FF00) <> &HEA00 OrElse data.Length < 3 Then Return {}
        ' In a PDU1 frame such as a request, the destination address sits in the byte just above
        ' the source.
        Dim da As Integer = (id >> 8) And &HFF
        If da <> ECU AndAlso da <> &HFF Then Return {}
        ' The requested PGN is sent low byte first, so DA FE 00 asks for FEDA.
        Dim pgn As Integer = data(0) Or (CInt(data(1)) << 8) Or (CInt(data(2)) << 16)
        ' A request for address claim (EE00) is answered whether it is sent to the ECU or to
        ' everyone. The answer is the NAME, sent from the ECU to the global address.
        If pgn = &HEE00 Then Return {Frame(&H18EEFF00 Or ECU, EcuName)}
        ' Other PGNs are answered only when the request is sent to the ECU itself. The same frame
        ' list is returned each time, so a repeated request gets the same answer.
        If da = ECU AndAlso answers IsNot Nothing AndAlso answers.ContainsKey(pgn) Then Return answers(pgn)
        Return {}
    End Function

    ''' <summary>
    ''' The ECU's memory behind J1939-73 memory access: DM14 requests answered with DM15 (and DM16
    ''' data for reads), DM16 writes taken over RTS/CTS. Every write, erase and boot-load is listed
    ''' in Log; EDCP generation answers the 32-bit sum of the little-endian words written.
    ''' </summary>
    Private Class EcuMemory
        ''' <summary>
        ''' This is a sparse byte map. An address never written reads as FF in the read branch of
        ''' Answer.
        ''' </summary>
        Public ReadOnly Memory As New Dictionary(Of Integer, Byte)
        ''' <summary>
        ''' Entries are added on the peer's receiver thread and read by the test thread. Writes log
        ''' as "write &lt;hex address&gt; &lt;decimal count&gt;", e.g. "write 2000 2".
        ''' </summary>
        Public ReadOnly Log As New ConcurrentQueue(Of String)
        ''' <summary>
        ''' Each DM14 write request sets this, and the DM16 data that follow are stored from here.
        ''' Written does not advance it.
        ''' </summary>
        Private writeAt As Integer
        ''' <summary>
        ''' An RTS allocates this buffer and TP.DT packets fill it. A new RTS replaces any
        ''' unfinished buffer.
        ''' </summary>
        Private tpData() As Byte
        ''' <summary>
        ''' This running sum covers every write in the test and is never reset. The EDCP answer
        ''' reports it, and it wraps modulo 2^32.
        ''' </summary>
        Private sum As UInteger

        Private Shared Function Dm15(ByVal tool As Integer, ByVal status As Integer, ByVal length As Integer, ParamArray edcp() As Byte) As Tuple(Of Integer, Byte())
            ' Byte 0 holds the length's low byte, and byte 1 holds the length's upper bits in bits
            ' 5 to 7, the status in bits 1 to 3 and bit 0 set. Length 16 with status 0 gives 16
            ' then 1, and status 4 gives byte 1 = 9.
            Dim d() As Byte = {CByte(length And &HFF), CByte(((length >> 8) << 5) Or (status << 1) Or 1), &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}
            ' Up to six EDCP bytes fill the FF padding from byte 2; only the EDCP answer passes
            ' four.
            edcp.CopyTo(d, 2)
            ' The DM15 (D8xx) goes from the ECU to the tool that sent the request, at priority 6.
            Return Frame(&H18D80000 Or (tool << 8) Or ECU, d)
        End Function

        Public Function Answer(ByVal id As Integer, ByVal d() As Byte) As IEnumerable(Of Tuple(Of Integer, Byte()))
            ' The tool's address is the source byte of the incoming frame, and every answer is
            ' addressed back to it.
            Dim tool As Integer = id And &HFF
            ' Frames whose destination byte is not the ECU are ignored, including those sent to
            ' the global address.
            If ((id >> 8) And &HFF) <> ECU Then Return {}
            ' The PF byte picks the handler: D9 is DM14, D7 is a single-frame DM16, EC is TP.CM
            ' and EB is TP.DT. Any other PGN falls through to the empty answer.
            Select Case (id >> 16) And &HFF
                Case &HD9
                    ' The length has 11 bits, made from d(0) and the top three bits of d(1). The
                    ' command is in bits 1 to 3 of d(1), so {16, 2, ...} is a 16-byte read
                    ' (command 1).
                    Dim length As Integer = d(0) Or ((d(1) >> 5) << 8)
                    ' The address is a 32-bit little-endian pointer in bytes 2 to 5, e.g. 00 10 00
                    ' 00 is 1000h.
                    Dim address As Integer = d(2) Or (CInt(d(3)) << 8) Or (CInt(d(4)) << 16) Or (CInt(d(5)) << 24)
                    ' Commands 0, 1, 2, 6 and 7 are handled; any other command falls out of the
                    ' Select and gets no answer.
                    Select Case (d(1) >> 1) And 7
                        Case 1
                            ' Dim data(length) makes length + 1 bytes, a count byte followed by
                            ' the data, so a 4-byte read becomes 5 bytes.
                            Dim data(length) As Byte
                            data(0) = CByte(length)
                            For i As Integer = 0 To length - 1
                                Dim b As Byte = &HFF
                                Memory.TryGetValue(address + i, b)
                                data(i + 1) = b
                            Next
                            Dim frames As New List(Of Tuple(Of Integer, Byte())) From {Dm15(tool, 0, length)}
                            ' Up to 7 data bytes fit one DM16 frame, and ReDim Preserve pads it to
                            ' 8 with zeros. A 16-byte read is 17 bytes and goes as a BAM of 3
                            ' packets to the global address, not as RTS/CTS to the tool.
                            If data.Length <= 8 Then
                                ReDim Preserve data(7)
                                frames.Add(Frame(&H18D70000 Or (tool << 8) Or ECU, data))
                            Else
                                frames.AddRange(Bam(&HD700, data))
                            End If
                            Return frames
                        Case 2
                            ' A write only records where the data go and answers "proceed". The
                            ' DM16 that follows brings the data and its own count, so the length
                            ' asked for here is not checked against it.
                            writeAt = address
                            Return {Dm15(tool, 0, length)}
                        Case 0
                            Log.Enqueue("erase " & Hex(address))
                            ' An erase is acknowledged and reported complete (status 4) at once.
                            ' It only logs and leaves Memory untouched.
                            Return {Dm15(tool, 0, length), Dm15(tool, 4, 0)}
                        Case 6
                            Log.Enqueue("boot load")
                            ' A boot load gets "proceed" only, with no completion frame.
                            Return {Dm15(tool, 0, 0)}
                        Case 7
                            ' EDCP generation is acknowledged, then completed with the running sum
                            ' as four bytes, low first.
                            Return {Dm15(tool, 0, 0), Dm15(tool, 4, 0, CByte(sum And &HFF), CByte((sum >> 8) And &HFF), CByte((sum >> 16) And &HFF), CByte(sum >> 24))}
                    End Select
                Case &HD7
                    Return Written(tool, d)
                Case &HEC
                    ' Only an RTS (16) is handled, so other TP.CM frames are ignored. The CTS (17)
                    ' grants all d(3) packets at once, starting at packet 1, and repeats the RTS's
                    ' PGN from bytes 5 to 7.
                    If d(0) = 16 Then
                        ' The message size comes from bytes 1 and 2, low first, and the buffer is
                        ' exactly that size.
                        ReDim tpData((d(1) Or (CInt(d(2)) << 8)) - 1)
                        Return {Frame(&H1CEC0000 Or (tool << 8) Or ECU, 17, d(3), 1, &HFF, &HFF, d(5), d(6), d(7))}
                    End If
                Case &HEB
                    ' Sequence numbers start at 1, so packet 3 lands at offset 14.
                    Dim offset As Integer = (d(0) - 1) * 7
                    ' Math.Min trims the last packet's padding: for a 20-byte message, packet 3 at
                    ' offset 14 copies only 6 bytes.
                    Array.Copy(d, 1, tpData, offset, Math.Min(7, tpData.Length - offset))
                    ' Completion is judged from this packet's offset alone: the packet that
                    ' reaches the buffer's end triggers the End of Message Acknowledgment (19).
                    ' That frame carries the size, the packet count and PGN D700, and the write's
                    ' DM15 follows.
                    If offset + 7 >= tpData.Length Then
                        Dim packets As Byte = CByte(d(0))
                        Dim eom = Frame(&H1CEC0000 Or (tool << 8) Or ECU, 19, CByte(tpData.Length And &HFF), CByte(tpData.Length >> 8), packets, &HFF, &H0, &HD7, &H0)
                        Return {eom}.Concat(Written(tool, tpData))
                    End If
            End Select
            Return {}
        End Function

        ''' <summary>A DM16 from the tool: its data go to memory at the address of the last write request.</summary>
        Private Function Written(ByVal tool As Integer, ByVal d() As Byte) As IEnumerable(Of Tuple(Of Integer, Byte()))
            ' The first data byte is the count. With 255 the code takes every byte after the
            ' first.
            Dim n As Integer = d(0)
            If n = 255 Then n = d.Length - 1
            Dim word As UInteger = 0
            ' Each byte goes to writeAt + i and is also packed little-endian into a 32-bit word.
            ' The word is added to sum after every fourth byte or at the last byte, so a final
            ' partial word keeps zeros in its high bytes: bytes 10 20 add 2010h.
            For i As Integer = 0 To n - 1
                Memory(writeAt + i) = d(i + 1)
                word = word Or (CUInt(d(i + 1)) << (8 * (i Mod 4)))
                If i Mod 4 = 3 OrElse i = n - 1 Then
                    ' The sum is formed as a ULong and masked to 32 bits, because VB checks
                    ' integer overflow by default and a plain UInteger add would throw on wrap.
                    sum = CUInt((CULng(sum) + word) And &HFFFFFFFFUL)
                    word = 0
                End If
            Next
            ' Hex() drops leading zeros, so a 2-byte write at 2000h logs "write 2000 2" and 20
            ' bytes at 0 log "write 0 20".
            Log.Enqueue("write " & Hex(writeAt) & " " & n)
            Return {Dm15(tool, 4, n)}
        End Function
    End Class

    ''' <summary>Connects the grid's UDP row to a new peer, typing 127.0.0.1 and the ports at the prompts.</summary>
    Private Function Connect(ByVal form As MainForm, Optional ByVal answers As Dictionary(Of Integer, IEnumerable(Of Tuple(Of Integer, Byte()))) = Nothing, Optional ByVal memory As EcuMemory = Nothing) As EcuPeer
        Dim programPort As Integer = FreeUdpPort()
        peer = New EcuPeer(programPort)
        ' Each frame from the program is offered to the request answers first and then, if a
        ' memory is given, to the memory, with both results sent in that order.
        peer.Answer = Function(id, data) If(memory Is Nothing, AnswerRequests(id, data, answers), AnswerRequests(id, data, answers).Concat(memory.Answer(id, data)))
        ConnectUdpRow(form, programPort, peer.Port)
        Return peer
    End Function

    ''' <summary>Starts the program with a database, loaded at start from the saved path.</summary>
    Private Function ShowWithDatabase(ParamArray lines() As String) As MainForm
        ' The database is written to the working directory, and the setting gets its full path.
        ' The Finally block clears the setting, so only this start loads the file.
        File.WriteAllLines("db.csv", lines)
        Global.ZennoRio.My.MySettings.Default.ParsingDBFilePath = Path.GetFullPath("db.csv")
        Try
            Return ShowMainForm()
        Finally
            Global.ZennoRio.My.MySettings.Default.ParsingDBFilePath = ""
        End Try
    End Function

    Private Shared Function EcuRow(ByVal form As MainForm) As ListViewItem
        ' The ECU list shows addresses in hex, so the ECU's row is the one whose trimmed text is
        ' "25".
        Return form.ISONodeListView.Items.Cast(Of ListViewItem).FirstOrDefault(Function(i) i.Text.Trim() = Hex(ECU))
    End Function

    <Fact>
    Public Sub AnEcusAddressClaimAndSoftwareIDShowInTheEcuList()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        Dim softwareID() As Byte = System.Text.Encoding.ASCII.GetBytes("#APP,P12345,2.1*BLD,P777,1.0*")
        softwareID(0) = 2
        ' The software ID answers a request for FEDA as a 5-packet BAM, since the ASCII text is 29
        ' bytes.
        Connect(form, New Dictionary(Of Integer, IEnumerable(Of Tuple(Of Integer, Byte()))) From {{&HFEDA, Bam(&HFEDA, softwareID)}})

        Assert.True(WaitFor(Function() EcuRow(form) IsNot Nothing), "no row for the ECU")
        Dim row As ListViewItem = EcuRow(form)
        Assert.Equal("J1939", row.SubItems(17).Text)
        ' Column 4 shows the low 16 bits of 12345h, which is 9029.
        Assert.Equal(CStr(&H12345 And &HFFFF), row.SubItems(4).Text)
        row.Selected = True
        form.SendSftIDReqToolStripMenuItem.PerformClick()
        ' The request goes out on the click, and the BAM answer arrives on another thread, hence
        ' the wait.
        Assert.True(WaitFor(Function() EcuRow(form).SubItems(10).Text = "12345"), "software P/N not shown: " & EcuRow(form).SubItems(10).Text)
        Assert.Equal("2.1", EcuRow(form).SubItems(11).Text)
        Assert.Equal("777", EcuRow(form).SubItems(12).Text)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub ADM1ShowsItsDTCAndClearDTCSendsTheClearRequest()
        WriteSpecials("<Version>1", "Advanced")
        ' DTC descriptions come from the database.
        Dim form As MainForm = ShowWithDatabase("ECU,SPN,FMI,Description", "37,100,1,Oil pressure low")
        ' DM2 answer: SPN 190 FMI 2 seen 5 times.
        Connect(form, New Dictionary(Of Integer, IEnumerable(Of Tuple(Of Integer, Byte()))) From {
                {&HFECB, {Frame(&H18FECB00 Or ECU, &H0, &HFF, &HBE, &H0, &H2, &H5, &HFF, &HFF)}}})
        Assert.True(WaitFor(Function() EcuRow(form) IsNot Nothing), "no row for the ECU")
        form.tabControlAdvancedUser.SelectedTab = form.tabPageDM
        ' DM1: amber warning lamp, SPN 100 FMI 1 seen 3 times.
        peer.Send(&H18FECA00 Or ECU, {&H4, &HFF, &H64, &H0, &H1, &H3, &HFF, &HFF})
        Assert.True(WaitFor(Function() form.lvDMECU.Items.Count > 0), "no ECU in the DM list")
        ' This list shows the address in decimal ("37"), while the ECU list shows it in hex
        ' ("25").
        Assert.Equal(CStr(ECU), form.lvDMECU.Items(0).Text)
        form.lvDMECU.Items(0).Selected = True
        Assert.True(WaitFor(Function() form.lvActiveDTCs.Items.Count > 0), "no active DTC")
        Dim dtc As ListViewItem = form.lvActiveDTCs.Items(0)
        ' The first three columns are SPN, FMI and occurrence count. Column 4 comes from the
        ' database row for ECU 37, SPN 100, FMI 1.
        Assert.Equal({"100", "1", "3"}, dtc.SubItems.Cast(Of ListViewItem.ListViewSubItem).Take(3).Select(Function(s) s.Text))
        Assert.Equal("Oil pressure low", dtc.SubItems(4).Text)
        ' This list is filled only from the DM2 answer that Connect registered for a request of
        ' FECB.
        Assert.True(WaitFor(Function() form.lvInactiveDTCs.Items.Count > 0), "no previously active DTC after the DM2 request")
        Assert.Equal({"190", "2", "5"}, form.lvInactiveDTCs.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Take(3).Select(Function(s) s.Text))

        ' A right click on the active list sets the menu item's request (DM11).
        form.ClearDTCToolStripMenuItem.Tag = &HFED3
        form.ClearDTCToolStripMenuItem.PerformClick()
        ' A DM11 request is PGN FED3 (bytes D3 FE 00) in a request frame to 25. The mask accepts
        ' any priority byte 18 and any source.
        Assert.True(WaitFor(Function() peer.SentFrames(&H18EA2500, &HFFFFFF00, &HD3, &HFE, &H0).Count > 0), "no DM11 request sent to the ECU")
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub AMemoryReadWritesTheEcusDataToTheChosenHexFile()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        Dim memory As New EcuMemory
        For i As Integer = 0 To 15
            ' The ECU holds the bytes A0 to AF at 1000h to 100Fh.
            memory.Memory(&H1000 + i) = CByte(&HA0 + i)
        Next
        Connect(form, Nothing, memory)
        Assert.True(WaitFor(Function() EcuRow(form) IsNot Nothing), "no row for the ECU")

        form.btnMemAccess.PerformClick()
        Dim access As frmMemAccess = Application.OpenForms.OfType(Of frmMemAccess).Single()
        Assert.Contains("0x25", access.txtDestAddress.Items.Cast(Of String))
        access.txtDestAddress.Text = "0x25"
        access.txtStartAddress.Text = "0x1000"
        access.txtMemAccessLength.Text = "16"
        Dim dump As String = Path.GetFullPath("dump.hex")
        dialogPaths.Enqueue(dump)
        access.browseButton.PerformClick()
        Assert.Equal(dump, access.memAccessFileName.Text)
        access.btnStart.PerformClick()
        Assert.True(WaitFor(Function() File.Exists(dump) AndAlso File.ReadAllText(dump).Contains(":00000001FF")), "no complete hex file")
        ' The hex file holds an extended linear address record for 0, one 16-byte data record at
        ' 1000h and the end-of-file record.
        Assert.Equal({":020000040000FA", ":10100000A0A1A2A3A4A5A6A7A8A9AAABACADAEAF68", ":00000001FF"}, File.ReadAllLines(dump))
        ' A hex file's memory access to an address where no ECU is: refused with a message.
        LoadHexFile.LoadHexFile_With_MemoryAccess("0x30", "0x1000", "4", "0", Nothing, RavenVBJ1939Stack.MemAccess.MAPointerType.DIRECT, RavenVBJ1939Stack.MemAccess.MACommandByteEnum.SET_READ)
        ' The refusal is for address 30h, where no ECU is connected.
        Assert.Contains(answered, Function(a) a.Contains("Target ECU not available"))

        ' A read that the ECU leaves unanswered fails; the next read still writes each record once.
        Dim answer = peer.Answer
        ' With Answer cleared, the ECU still records the read request but never answers it. Pump
        ' gives the read time to fail before answers are restored.
        peer.Answer = Nothing
        access.btnStart.PerformClick()
        Pump(2500)
        peer.Answer = answer
        access.btnStart.PerformClick()
        Assert.True(WaitFor(Function() File.Exists(dump) AndAlso File.ReadAllText(dump).Contains(":00000001FF")), "no complete hex file after the failed read")
        Pump(300)
        ' After one failed and one good read, the file still has exactly three lines, so no record
        ' was written twice.
        Assert.Equal(3, File.ReadAllLines(dump).Length)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub TheMemoryAccessWindowTakesItsDecimalAndHexFormsAndRefusesWhatItCannotSend()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        Dim memory As New EcuMemory
        Connect(form, Nothing, memory)
        Assert.True(WaitFor(Function() EcuRow(form) IsNot Nothing), "no row for the ECU")
        form.btnMemAccess.PerformClick()
        Dim access As frmMemAccess = Application.OpenForms.OfType(Of frmMemAccess).Single()

        ' A decimal destination and a length in hex; then a hex item above FF, and a destination no ECU has.
        access.rbWrite.Checked = True
        ' "37" is the decimal form of 25h, and "0x2" below is a hex length of 2.
        access.txtDestAddress.Text = "37"
        access.txtStartAddress.Text = "0x2000"
        access.txtMemAccessLength.Text = "0x2"
        access.txtDataToWrite.Text = "0x10, 0x20"
        access.btnStart.PerformClick()
        ' The ECU logs "write 2000 2" only after both data bytes arrive in a DM16.
        Assert.True(WaitFor(Function() memory.Log.Contains("write 2000 2")), "no write: " & String.Join("; ", memory.Log))
        access.txtMemAccessLength.Text = "1"
        ' 100h is 256, one past the largest byte value.
        access.txtDataToWrite.Text = "0x100"
        access.btnStart.PerformClick()
        Assert.Contains(answered, Function(a) a.Contains("Values must be less than 256!"))
        access.txtDataToWrite.Text = "0x10"
        ' 30h is an address where no ECU answers.
        access.txtDestAddress.Text = "0x30"
        access.btnStart.PerformClick()
        Assert.Contains(answered, Function(a) a.StartsWith("Target Address Not Found"))

        ' A spatial read without its space is not sent; an erase, which has no spatial form, is
        ' sent direct with its sector count although spatial access was chosen before.
        access.txtDestAddress.Text = "0x25"
        access.rbSpatialAccess.Checked = True
        access.rbRead.Checked = True
        access.btnStart.PerformClick()
        Assert.Contains(answered, Function(a) a.StartsWith("Missing Request Parameter"))
        access.txtSPACE.Text = "1"
        access.rbWrite.Checked = True
        access.rbErase.Checked = True
        access.txtStartAddress.Text = "0x3000"
        access.txtMemAccessLength.Text = "2"
        access.btnStart.PerformClick()
        Assert.True(WaitFor(Function() memory.Log.Contains("erase 3000")), "no direct erase: " & String.Join("; ", memory.Log))
        ' The last DM14 to the ECU is the erase, and its first byte, the length's low byte, holds
        ' the 2 typed as the count.
        Assert.Equal(2, peer.SentFrames(&H18D92500, &HFFFFFF00).Last()(0))
        ' No DM14 sent to the ECU in this test has bit 10h of its second byte set, neither the
        ' direct write nor the erase sent after spatial access was chosen.
        Assert.Empty(peer.SentFrames(&H18D92500, &HFFFFFF00).Where(Function(d) (d(1) And &H10) <> 0))
        Assert.Empty(failures)
    End Sub

    ''' <summary>The example file with a flash region, version, global flag and the configuration "ID,0-65535".</summary>
    Private Shared ReadOnly RavenHex() As String = {
        ":08000010000000000000FFFFEA", ":020000040000FA", ":10000000000102030405060708090A0B0C0D0E0F78", ":04001000DEADBEEFB4",
        ":0500000C312E322E33FD", ":0100000D01F1", ":0B00000A99A5A4A7A8AAA2A6A3BCC2A7", ":00000001FF", ":0400010B000026AD1D"}

    ''' <summary>Selects the row as a click on it does: the list reads the row under the mouse.</summary>
    Private Shared Sub ClickRow(ByVal row As ListViewItem)
        Dim list As ListView = row.ListView
        ' The cursor is put at the middle of the row, 5 pixels in from its left edge.
        Cursor.Position = list.PointToScreen(New Drawing.Point(row.Bounds.Left + 5, row.Bounds.Top + row.Bounds.Height \ 2))
        ' Clearing and then setting Selected raises a selection change even when the row was
        ' already selected. Pump then lets the list's handlers run.
        row.Selected = False
        row.Selected = True
        Pump(100)
    End Sub

    <Fact>
    Public Sub TheBasicViewProgramsAHexFileIntoTheEcuToCompletion()
        WriteSpecials("<Version>1")
        Dim form As MainForm = ShowMainForm()
        Dim basic As BasicGUI = Global.ZennoRio.My.MyProject.Forms.BasicGUI
        Dim memory As New EcuMemory
        Connect(form, Nothing, memory)
        Assert.True(WaitFor(Function() EcuRow(form) IsNot Nothing), "no row for the ECU")

        File.WriteAllLines("raven.hex", RavenHex)
        dialogPaths.Enqueue(Path.GetFullPath("raven.hex"))
        basic.btnBrowse.PerformClick()
        Assert.EndsWith("raven.hex", form.txtISOProgrammingFileName.Text)
        ' Cyan marks the ECU as flash-ready for the loaded file, and the next lines rely on that
        ' to offer Program.
        Assert.Equal(Drawing.Color.Cyan, EcuRow(form).BackColor)
        ClickRow(EcuRow(form))
        Assert.True(form.ProgramToolStripMenuItem.Enabled, "Program not offered for the flash-ready ECU")
        form.ProgramToolStripMenuItem.PerformClick()
        Assert.True(WaitFor(Function() form.StatusBarTxMsgs.Text = "Programming complete", 10000), "programming did not complete: " & form.StatusBarTxMsgs.Text)
        ' The file's records at 0 (16 bytes) and 10h (4 bytes) join into one 20-byte write at 0.
        ' Being longer than 7 bytes, it travels over RTS/CTS.
        Assert.Equal({"boot load", "erase 0", "write 0 20"}, memory.Log)
        ' 13h is the last byte of the record DE AD BE EF at 10h.
        Assert.Equal(&HEF, memory.Memory(&H13))
        Assert.Equal(form.StatusStripProgBar1.Maximum, form.StatusStripProgBar1.Value)
        Assert.True(WaitFor(Function() EcuRow(form).SubItems(17).Text = "J1939"))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub APlainHexFileLoadsAtItsSegmentsAddressAndFlagsItsDefaultBankForErasure()
        WriteSpecials("<Version>1")
        ShowMainForm()
        ' Segment 0123h gives base 1230h, in the first default bank (0 to 1FFFh).
        File.WriteAllLines("plain.hex", {":020000020123D8", ":04000000DEADBEEFC4", ":00000001FF"})
        dialogPaths.Enqueue(Path.GetFullPath("plain.hex"))
        Global.ZennoRio.My.MyProject.Forms.BasicGUI.btnBrowse.PerformClick()
        ' The data record at 0 lands at segment 0123h × 16 = 1230h.
        Assert.Equal(&H1230UI, LoadHexFile.currentHexFile.ProgrammingData.Single().address)
        ' Of the bank flags, only the first, the bank holding 1230h, is set.
        Assert.Equal("10000000000000000", String.Concat(LoadHexFile.currentHexFile.Flash.banksToErase))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub SortingAndRealigningKeepARepeatedAddressAndALongBlockAtZero()
        ' The block's bytes count 0 to FF and repeat, so byte n is n mod 256.
        Dim block As New LoadHexFile.ProgramLineData With {.address = 0, .length = 1000, .data = Enumerable.Range(0, 1000).Select(Function(n) CByte(n And &HFF)).ToArray()}
        Dim repeat As New LoadHexFile.ProgramLineData With {.address = 0, .length = 2, .data = {7, 7}}
        Dim sorted As New List(Of LoadHexFile.ProgramLineData)
        ' Both entries survive the sort even though they share address 0.
        Assert.Equal("SUCCESS", LoadHexFile.Sort_DataBundle_List(New List(Of LoadHexFile.ProgramLineData) From {block, repeat}, sorted))
        Assert.Equal(2, sorted.Count)
        ' The list is emptied first, so only this realignment's lines are counted.
        LoadHexFile.alignedDataToProgram.Clear()
        LoadHexFile.Realign_Hex_Records("", 0)
        ' 16-byte lines from 0, the last (3E0h) ending in FF; the overlapping repeat is left out.
        Assert.Equal(63, LoadHexFile.alignedDataToProgram.Count)
        ' The 1000 bytes fill 62 whole 16-byte lines plus 8 bytes, so the 63rd line starts at 62 ×
        ' 16 = 3E0h.
        Assert.Equal(&H3E0UI, LoadHexFile.alignedDataToProgram(62).address)
        ' Bytes 998 and 999 are E6 and E7 (998 mod 256 = 230), and padding FF follows the block's
        ' end.
        Assert.Equal(New Byte() {&HE6, &HE7, &HFF}, LoadHexFile.alignedDataToProgram(62).data.Skip(6).Take(3))
    End Sub

    <Fact>
    Public Sub AnEcuWhoseNameIDIsNotInTheFilesIDListIsNotFlashReady()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        ' The ECU ID puts ID 77 in the list's ID column; the ECU's NAME has ID 9029.
        Dim ecuID() As Byte = System.Text.Encoding.ASCII.GetBytes("P999,A1*77*Cab*Boom Control*")
        ' The ECU ID answers a request for FDC5 as a BAM.
        Connect(form, New Dictionary(Of Integer, IEnumerable(Of Tuple(Of Integer, Byte()))) From {{&HFDC5, Bam(&HFDC5, ecuID)}})
        Assert.True(WaitFor(Function() EcuRow(form) IsNot Nothing), "no row for the ECU")
        EcuRow(form).Selected = True
        form.SendECUIDReqToolStripMenuItem.PerformClick()
        Assert.True(WaitFor(Function() EcuRow(form).SubItems(4).Text = "77"), "ECU ID not shown")
        form.tabControlAdvancedUser.SelectedTab = form.tabPageISOProgramming
        File.WriteAllLines("raven.hex", RavenHex)
        dialogPaths.Enqueue(Path.GetFullPath("raven.hex"))
        form.btnBrowseProgrammingFileName.PerformClick()
        ' The file's configuration "ID,0-65535" includes the NAME's ID 9029, so the ECU is
        ' flash-ready at first.
        Assert.Equal(Drawing.Color.Cyan, EcuRow(form).BackColor)
        LoadHexFile.currentHexFile.configStringToDataTable("ID") = "77"
        ' The ID list now holds only 77. The ECU turns white because its NAME's ID, not the 77
        ' shown in column 4, is what is checked.
        form.UpdateAddressTable()
        Assert.Equal(Drawing.Color.White, EcuRow(form).BackColor)
        Assert.Empty(failures)
    End Sub

    ''' <summary>The full window connected to the ECU, whose memory holds 01 02 03 04 at 2000h.</summary>
    Private Function ShowWithScriptEcu() As MainForm
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        Dim memory As New EcuMemory
        For i As Integer = 0 To 3
            memory.Memory(&H2000 + i) = CByte(i + 1)
        Next
        Connect(form, Nothing, memory)
        Assert.True(WaitFor(Function() EcuRow(form) IsNot Nothing), "no row for the ECU")
        Return form
    End Function

    ''' <summary>Runs the script file on the ECU's row, as Run Script of its menu does.</summary>
    Private Sub RunScriptOnTheEcu(ByVal form As MainForm, ByVal script As String)
        ClickRow(EcuRow(form))
        dialogPaths.Enqueue(Path.GetFullPath(script))
        form.RunScriptToolStripMenuItem.PerformClick()
    End Sub

    <Fact>
    Public Sub AnAutomationScriptRunsOnTheEcuToItsEndAndRunsAgain()
        Dim form As MainForm = ShowWithScriptEcu()
        ' The TxMsgDef line must name the channel of the hardware row that is connected.
        Dim channel As String = CStr(form.dgvHardwareConnection.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("clmStatus").Value) = "Connected").Cells("clmChNo").Value)
        File.WriteAllLines("script.txt", {"a script for the ECU at 25", "<RunScript>", "<Version>1.0.0.0",
                                          "<Log SaveAs Prompt>C:\JohnAlyzer User Data\auto.txt", "<Log Start>",
                                          "<TxMsgDef>" & channel & ",18EA25F9,3,DA,FE,00", "<Sleep>100",
                                          "<MemDirectReadRequest>""C:\JohnAlyzer User Data\dump_:TAG_ID_NUM_BASE:.hex"" {0x2000, 4}"})

        RunScriptOnTheEcu(form, "script.txt")
        Assert.True(WaitFor(Function() answered.Where(Function(a) a.StartsWith("Run Script")).Count() = 2), "the script did not report its end twice: " & String.Join("; ", answered))
        ' The script's TxMsgDef sends a request for FEDA from F9 to 25, matched here on the whole
        ' ID.
        Assert.NotEmpty(peer.SentFrames(&H18EA25F9, -1, &HDA, &HFE, &H0))
        ' The file name's tag became 9029, and the 4 bytes at 2000h form one data record.
        Assert.Equal({":020000040000FA", ":0420000001020304D2", ":00000001FF"}, File.ReadAllLines(SettingsFolder & "\dump_9029.hex"))
        Assert.Equal("C:\JohnAlyzer User Data\auto.txt", form.tbox_OutputFileName.Text)
        Assert.True(form.ckbx_EnableFileLogging.Checked)
        Assert.Equal("J1939", EcuRow(form).SubItems(17).Text)

        ' A second run of a script in the same session starts its log too.
        File.WriteAllLines("again.txt", {"<RunScript>", "<Version>1.0.0.0", "<Log SaveAs Prompt>C:\JohnAlyzer User Data\again.txt", "<Log Start>"})
        dialogPaths.Enqueue(Path.GetFullPath("again.txt"))
        form.RunAutomationScriptToolStripMenuItem.PerformClick()
        ' The second script adds a third "Run Script" report on top of the first run's two.
        Assert.True(WaitFor(Function() answered.Where(Function(a) a.StartsWith("Run Script")).Count() = 3), "the second script did not report its end")
        Assert.Equal("C:\JohnAlyzer User Data\again.txt", form.tbox_OutputFileName.Text)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub AScriptsMemoryReadInAnOnRxMsgBlockRunsWhenItsMessageArrives()
        Dim form As MainForm = ShowWithScriptEcu()
        ' The first block's data field is refused, so that block is dropped.
        File.WriteAllLines("script.txt", {"<RunScript>", "<Version>1.0.0.0", "<OnRxMsg>X,18FF77XX,X,1", "<EndOnRxMsg>", "<OnRxMsg>X,18FF77XX,X",
                                          "<EvtMemDirectReadRequest>""C:\JohnAlyzer User Data\event.hex"" {0x2000, 4}", "<EndOnRxMsg>"})
        RunScriptOnTheEcu(form, "script.txt")
        Pump(1500)
        ' The mask drops the priority byte, so no DM14 of any priority went to the ECU before the
        ' trigger frame.
        Assert.Empty(peer.SentFrames(&HD92500, &HFFFF00))

        ' 18FF7725 fits the pattern 18FF77XX of the kept block, with one data byte.
        peer.Send(&H18FF7725, {1})
        Assert.True(WaitFor(Function() answered.Contains("Run Script: Script Completed Successfully!")), "the read did not complete: " & String.Join("; ", answered))
        Pump(300)
        Assert.Equal({":020000040000FA", ":0420000001020304D2", ":00000001FF"}, File.ReadAllLines(SettingsFolder & "\event.hex"))
        Assert.DoesNotContain(answered, Function(a) a.Contains("Automation RX Error") OrElse a.Contains("Event returned value!"))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub AScriptsMemoryReadsLeaveNoHandlerOnTheEcuWhenTheyEndOrFail()
        Dim form As MainForm = ShowWithScriptEcu()
        ' VB keeps an event's handlers in a private field named after the event plus "Event", and
        ' that field is Nothing when no handler is attached. This reads it on the ECU row's
        ' partner.
        Dim handlers As Func(Of Object) = Function() GetType(RavenVBJ1939Stack.MemAccess).GetField("MemAccessOPCompleteEvent", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(CType(EcuRow(form).Tag, RavenVBJ1939Stack.ECUPartner).ma)
        ' Two reads, into a file named without a folder: it is written beside the script.
        File.WriteAllLines("script.txt", {"<RunScript>", "<Version>1.0.0.0", "<MemDirectReadRequest>""dump.hex"" {0x2000, 4}", "<MemDirectReadRequest>""dump.hex"" {0x2000, 4}"})
        RunScriptOnTheEcu(form, "script.txt")
        Assert.True(WaitFor(Function() answered.Contains("Run Script: Script Completed Successfully!")), "the reads did not complete: " & String.Join("; ", answered))
        ' The script's thread ends a second after its last line.
        Pump(1500)
        Assert.Equal({":020000040000FA", ":0420000001020304D2", ":00000001FF"}, File.ReadAllLines("dump.hex"))
        ' Nothing here means each of the two reads removed its completion handler.
        Assert.Null(handlers())

        ' A read the ECU does not answer.
        peer.Answer = Nothing
        ' With Answer cleared above, the ECU stays silent, so this read can only fail.
        File.WriteAllLines("fail.txt", {"<RunScript>", "<Version>1.0.0.0", "<MemDirectReadRequest>""fail.hex"" {0x2000, 4}"})
        RunScriptOnTheEcu(form, "fail.txt")
        Assert.True(WaitFor(Function() answered.Contains("Run Script: Script Failure!"), 8000), "the read did not fail: " & String.Join("; ", answered))
        Pump(300)
        ' The failed read also leaves no handler behind.
        Assert.Null(handlers())
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub RefreshListsEachEcuOnceAfterTheBusAnswersAgain()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        Connect(form)
        Assert.True(WaitFor(Function() EcuRow(form) IsNot Nothing), "no row for the ECU")
        ' A frame from another address, which will not answer the request for address claims.
        peer.Send(&H18FEF126, {0, 0, 0, 0, 0, 0, 0, 0})
        ' The three rows are 25, the new sender 26 and F9.
        Assert.True(WaitFor(Function() form.ISONodeListView.Items.Count = 3), String.Join(",", form.ISONodeListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text)))

        form.tabControlAdvancedUser.SelectedTab = form.tabPageISOProgramming
        form.btnRefreshECUList.PerformClick()
        ' After the refresh, 26 is gone because it never answers the request for address claims.
        Assert.True(WaitFor(Function() form.ISONodeListView.Items.Count = 2 AndAlso EcuRow(form) IsNot Nothing), String.Join(",", form.ISONodeListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text)))
        Pump(1500)
        ' A further 1.5 s later, each remaining address is still listed only once.
        Assert.Equal({Hex(ECU), "F9"}, form.ISONodeListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text.Trim()).OrderBy(Function(t) t))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub SetAddressCommandsTheEcuToTheTypedAddress()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        Connect(form)
        Assert.True(WaitFor(Function() EcuRow(form) IsNot Nothing), "no row for the ECU")
        ClickRow(EcuRow(form))
        typed.Enqueue("0x30")
        form.SetAddressToolStripMenuItem.PerformClick()
        ' Commanded Address (FED8): the ECU's NAME and the new address, 9 bytes in a BAM session.
        Assert.True(WaitFor(Function() peer.SentFrames(&HEBFF00, &HFFFF00, 2).Count > 0), "no Commanded Address sent")
        ' The BAM's RTS announces 9 bytes in 2 packets for PGN FED8 (D8 FE 00).
        Assert.Single(peer.SentFrames(&HECFF00, &HFFFF00, 32, 9, 0, 2, &HFF, &HD8, &HFE, 0))
        ' Packet 1 carries the first seven NAME bytes.
        Assert.Equal(New Byte() {1, &H45, &H23, 1, 0, 0, 0, 0}, peer.SentFrames(&HEBFF00, &HFFFF00, 1).Single())
        ' Packet 2 carries the NAME's last byte, 80, and then the new address, 30h.
        Assert.Equal(New Byte() {2, &H80, &H30}, peer.SentFrames(&HEBFF00, &HFFFF00, 2).Single().Take(3))

        ' An address above 255 is refused.
        typed.Enqueue("300")
        form.SetAddressToolStripMenuItem.PerformClick()
        Assert.True(WaitFor(Function() answered.Any(Function(a) a.Contains("Invalid address has been entered"))), String.Join("; ", answered))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub RunScriptAndSendProprietaryRequestsWithNoEcuSelectedDoNothing()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        Connect(form)
        Assert.True(WaitFor(Function() EcuRow(form) IsNot Nothing), "no row for the ECU")
        Assert.Empty(form.ISONodeListView.SelectedItems)
        form.RunScriptToolStripMenuItem.PerformClick()
        form.SendPropRequestsToolStripMenuItem.PerformClick()
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub TheLoadedNameFileGivesTheClaimOnConnectAndNoRequestLeavesOnceTheClaimIsLost()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        File.WriteAllLines("name.txt", {"<Version>1", "Address Arbitration = 0;", "Function = 130;", "Serial Number = 7;", "Preferred Address = 0x80;"})
        Try
            dialogPaths.Enqueue(Path.GetFullPath("name.txt"))
            form.LoadToolStripMenuItem1.PerformClick()
            Assert.Contains(answered, Function(a) a.StartsWith("Restart RST"))
            Connect(form)
            ' The claim comes from source 80 to the global address.
            Assert.True(WaitFor(Function() peer.SentFrames(&H18EEFF80, -1).Count > 0), "no claim of the preferred address")
            Dim name() As Byte = peer.SentFrames(&H18EEFF80, -1)(0)
            ' The serial number 7 is found in the NAME's first byte and the function 130 in its
            ' sixth.
            Assert.Equal(7, CInt(name(0)))
            Assert.Equal(130, CInt(name(5)))
            Assert.Equal("0x80", form.txtPreferredAddress.Text)
            Assert.Contains("Preferred Address = 0x80;", File.ReadAllLines(SettingsFolder & "\J1939Info.txt"))

            ' A NAME of higher priority takes 0x80: the tool, unable to arbitrate, holds the null
            ' address and sends only Cannot Claim Address; a newly seen ECU gets no requests.
            peer.Send(&H18EEFF80, {1, 0, 0, 0, 0, 0, 0, 0})
            ' The claim that cannot be kept is sent from the null address FE.
            Assert.True(WaitFor(Function() peer.SentFrames(&H18EEFFFE, -1).Count > 0), "no Cannot Claim Address")
            peer.Send(&H18EEFF33, {2, 0, 0, 0, 0, 0, 0, &H80})
            Assert.True(WaitFor(Function() form.ISONodeListView.Items.Cast(Of ListViewItem).Any(Function(i) i.Text.Trim() = "33")), "no row for the new ECU")
            Pump(500)
            ' The mask keeps the PGN byte EA and the source FE, so no request of any kind left the
            ' null address.
            Assert.Empty(peer.SentFrames(&HEA00FE, &HFF00FF))
        Finally
            ' The saved name-file path is cleared even when an assertion fails, so later tests do
            ' not load it at start.
            Global.ZennoRio.My.MySettings.Default.J1939FilePath = ""
            Global.ZennoRio.My.MySettings.Default.Save()
        End Try
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub SetValueAndIncreaseCommandTheParsedMessagesEcu()
        WriteSpecials("<Version>1", "Advanced", "SmarTrax")
        Dim form As MainForm = ShowWithDatabase(
            "PGN,Message Name,Signal Name,Start Byte,Start Bit,Length,Byte Order,Scale,Offset,Units,Enumeration,Input ID,Color",
            "0xF004,EEC1,Engine Speed,4,1,16,Intel,0.125,0,rpm,,0x1234,")
        Connect(form)
        Assert.True(WaitFor(Function() EcuRow(form) IsNot Nothing), "no row for the ECU")
        form.tabControlAdvancedUser.SelectedTab = form.tabPageParsing
        ' Start byte 4 (1-based) with 16 bits in Intel order reads E0 2E as 2EE0h = 12000, and
        ' 12000 × 0.125 = 1500 rpm.
        peer.Send(&HCF00400 Or ECU, {&HFF, &H7D, &H7D, &HE0, &H2E, &HFF, &HFF, &HFF})
        Assert.True(WaitFor(Function() form.parseListView.Items.Cast(Of ListViewItem).Any(Function(i) i.SubItems(2).Text = "Engine Speed")), "no parsed signal")
        form.parseListView.Items.Cast(Of ListViewItem).First(Function(i) i.SubItems(2).Text = "Engine Speed").Selected = True

        ' Empty, non-numeric or fractional text is refused with a message; nothing is sent.
        For Each text As String In {"", "abc", "1500.4"}
            form.txtParamValue.Text = text
            form.btnSetValue.PerformClick()
        Next
        ' The loop gives exactly three refusals, one for each text.
        Assert.Equal(3, answered.Where(Function(a) a.EndsWith("Please enter a whole number for the value!")).Count())
        form.txtParamValue.Text = "1500"
        form.btnSetValue.PerformClick()
        ' The command goes to 25 under PGN EF00. Its data are B1, then input ID 1234h low first
        ' (34 12), then 18, then 1500 = 5DCh low first (DC 05).
        Assert.True(WaitFor(Function() peer.SentFrames(&H18EF2500, &HFFFFFF00, &HB1, &H34, &H12, &H18, &HDC, &H5, 0, 0).Count = 1), "no Set Value command to the ECU")
        ' PerformClick raises only Click, so OnMouseDown is invoked through reflection to press
        ' the Increase button.
        Dim press As MethodInfo = GetType(Control).GetMethod("OnMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic)
        press.Invoke(form.btnIncrease, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
        ' The Increase command keeps the input ID 34 12 but has 08 and FF where the Set Value had
        ' 18 and the value.
        Assert.True(WaitFor(Function() peer.SentFrames(&H18EF2500, &HFFFFFF00, &HB1, &H34, &H12, &H8, &HFF).Count = 1), "no Increase command to the ECU")
        Assert.Empty(failures)
    End Sub

End Class
