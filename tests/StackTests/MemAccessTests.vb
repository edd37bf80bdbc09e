Imports System.Collections.Concurrent
Imports System.Threading

Public Class MemAccessTests

    ''' <summary>
    ''' This is the address the stack uses for itself on the simulated network, and the address that
    ''' the DM15, DM16 and CTS answers go to.
    ''' </summary>
    Private Const TOOL As Integer = &HF9
    ''' <summary>
    ''' This is the address the simulated ECU claims; OnTx ignores any frame the tool sends to
    ''' another address.
    ''' </summary>
    Private Const ECU_SA As Integer = &H25

    ''' <summary>
    ''' An ECU with J1939-73 memory access, played on the stack's transmit event: it answers the
    ''' tool's DM14 with DM15/DM16 and takes DM16 writes (single frame or RTS/CTS) into its memory.
    ''' Answers go back through AddReceiveMessage from a thread of its own, held while Gate is reset.
    ''' </summary>
    Private Class SimECU
        Implements IDisposable

        Public ReadOnly Key As Integer
        Public ReadOnly Net As Network
        Public ReadOnly Ecu As ECUPartner
        ''' <summary>
        ''' Holds one entry per byte address. A read expects every address it covers to have been
        ''' filled by the test.
        ''' </summary>
        Public ReadOnly Memory As New Dictionary(Of Long, Byte)
        ''' <summary>
        ''' Holds every frame the tool addressed to the ECU, and is locked because OnTx and the
        ''' tests use it from different threads.
        ''' </summary>
        Public ReadOnly Sent As New List(Of LongCANMsg)
        Public ReadOnly Erased As New List(Of Long)
        ''' <summary>
        ''' Starts signaled. While it is reset, the pump thread stops before its next answer, so a
        ''' test can see what the stack does before any reply arrives.
        ''' </summary>
        Public ReadOnly Gate As New ManualResetEvent(True)
        ''' <summary>
        ''' In "ok" mode DM14s are answered normally. In "silent" mode no DM14 is answered. In
        ''' "fail" mode every DM14 except command 4 gets status 5.
        ''' </summary>
        Public Mode As String = "ok"
        ''' <summary>
        ''' Sets the most bytes one read answer carries. A value of seven keeps the DM16 and its
        ''' count byte in one frame.
        ''' </summary>
        Public MaxReadChunk As Integer = 7
        Public BootLoads As Integer
        ''' <summary>
        ''' Holds a running 32-bit sum of the written bytes, which command 7 sends back as the EDCP.
        ''' </summary>
        Public Checksum As ULong
        ''' <summary>
        ''' Holds the address from the last write DM14, where the bytes of the following DM16 are
        ''' stored.
        ''' </summary>
        Private writeAddress As Long
        ''' <summary>
        ''' Holds the byte count of the RTS/CTS transfer in progress; tpData is its buffer.
        ''' </summary>
        Private tpSize As Integer
        Private tpData() As Byte
        ''' <summary>
        ''' Holds answers queued by the handlers, which the pump thread feeds into the stack. As a
        ''' result, an answer never comes back on the thread that transmitted.
        ''' </summary>
        Private ReadOnly outbox As New BlockingCollection(Of LongCANMsg)

        Public Sub New(ByVal key As Integer)
            Me.Key = key
            Net = NewNetwork(key)
            Net.MyAddress = TOOL
            AddHandler NetworkMgt.TransmitCANMessage, AddressOf OnTx
            ' Each queued frame waits on Gate, then enters the stack as a received frame.
            Dim pump As New Thread(Sub()
                                       For Each m As LongCANMsg In outbox.GetConsumingEnumerable()
                                           Gate.WaitOne()
                                           NetworkMgt.AddReceiveMessage(m, Nothing)
                                       Next
                                   End Sub) With {.IsBackground = True}
            pump.Start()
            ' Sends an address claim (PGN EE00 to the global address) from 0x25, which makes the
            ' stack create an ECUPartner for that address.
            Reply(&H18EEFF00 Or ECU_SA, 1, 0, 0, 0, 0, 0, 0, &H80)
            ' Polls the address table for up to 5 s; Ecu stays Nothing if the claim was never
            ' handled.
            Dim until As Date = Now.AddSeconds(5)
            Do While Ecu Is Nothing AndAlso Now < until
                Ecu = CType(Net.MyAddressToECUPartnerTable(CByte(ECU_SA)), ECUPartner)
                Thread.Sleep(10)
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Unsubscribing first stops new answers. Setting Gate frees a held pump, and
            ' CompleteAdding ends the pump's loop once the queue is empty.
            RemoveHandler NetworkMgt.TransmitCANMessage, AddressOf OnTx
            Gate.Set()
            outbox.CompleteAdding()
        End Sub

        Public Function SentOf(ByVal pgn As Integer) As List(Of LongCANMsg)
            ' Filters under the lock and returns a copy, so callers can enumerate it while OnTx
            ' keeps adding.
            SyncLock Sent
                Return Sent.Where(Function(m) m.GetPGN() = pgn).ToList()
            End SyncLock
        End Function

        Public Function SentDM14() As List(Of Byte())
            Return SentOf(&HD900).Select(Function(m) m.m_bData).ToList()
        End Function

        Private Sub Reply(ByVal id As Integer, ParamArray data() As Byte)
            ' Tagging the frame with Key makes the stack handle it on this network.
            outbox.Add(New LongCANMsg(data.Length, data) With {.m_dwID = id, .m_Network = Key})
        End Sub

        Private Sub DM15(ByVal status As Integer, ByVal length As Integer, Optional ByVal edcp As UInteger = &HFFFFFFFFUI)
            ' Builds a DM15 from 0x25 to the tool. Byte 0 is the low 8 bits of length. Byte 1
            ' holds length bits 8–10 in bits 6–8, the status in bits 2–4, and bit 1 set. Bytes 2–5
            ' hold the EDCP little-endian. For example, length 300 = 0x12C with status 4 gives
            ' bytes 0x2C and 0x29.
            Reply(&H18D80000 Or (TOOL << 8) Or ECU_SA, CByte(length And &HFF), CByte(((length >> 8) << 5) Or (status << 1) Or 1),
                  CByte(edcp And &HFF), CByte((edcp >> 8) And &HFF), CByte((edcp >> 16) And &HFF), CByte(edcp >> 24), &HFF, &HFF)
        End Sub

        Private Sub OnTx(ByVal msg As LongCANMsg, ByVal networkKey As Object)
            ' Frames of other networks, or frames to other addresses, are not for this ECU.
            If CInt(networkKey) <> Key OrElse msg.GetDestAddress() <> ECU_SA Then Return
            SyncLock Sent
                Sent.Add(msg)
            End SyncLock
            Dim d() As Byte = msg.m_bData
            ' DM14 and DM16 go to their own handlers. TP.CM and TP.DT carry DM16 writes that do
            ' not fit in one frame.
            Select Case msg.GetPGN()
                Case &HD900
                    OnDM14(d)
                Case &HD700
                    OnDM16(d)
                Case &HEC00
                    ' Only an RTS (0x10) is answered. Bytes 1–2 give the size and byte 3 the
                    ' packet count. The CTS grants all packets starting from 1 and echoes the PGN
                    ' in bytes 5–7.
                    If d(0) = &H10 Then
                        tpSize = d(1) Or (CInt(d(2)) << 8)
                        ReDim tpData(d(3) * 7 - 1)
                        Reply(&H1CEC0000 Or (TOOL << 8) Or ECU_SA, &H11, d(3), 1, &HFF, &HFF, d(5), d(6), d(7))
                    End If
                Case &HEB00
                    ' Packet n fills the buffer from byte (n − 1) × 7. For an 11-byte DM16 (the
                    ' count byte plus 10 data bytes), two packets give 14 ≥ 11. The end-of-message
                    ' ACK (0x13) naming PGN D700 is then sent, and the buffer is handled as one
                    ' DM16.
                    Array.Copy(d, 1, tpData, (d(0) - 1) * 7, 7)
                    If d(0) * 7 >= tpSize Then
                        Reply(&H1CEC0000 Or (TOOL << 8) Or ECU_SA, &H13, CByte(tpSize And &HFF), CByte(tpSize >> 8), d(0), &HFF, 0, &HD7, 0)
                        OnDM16(tpData)
                    End If
            End Select
        End Sub

        Private Sub OnDM14(ByVal d() As Byte)
            ' The command is in bits 2–4 of byte 1. The length is byte 0 plus bits 6–8 of byte 1.
            ' The pointer is bytes 2–5 read little-endian. For example, {20, 0x03, 0x78, 0x56,
            ' 0x34, 0x12} is command 1 with length 20 at 0x12345678.
            Dim command As Integer = (d(1) >> 1) And 7
            Dim length As Integer = d(0) Or ((CInt(d(1)) >> 5) << 8)
            Dim address As Long = d(2) Or (CLng(d(3)) << 8) Or (CLng(d(4)) << 16) Or (CLng(d(5)) << 24)
            ' A command 4 DM14 gets no answer, and neither does any DM14 in silent mode.
            If Mode = "silent" OrElse command = 4 Then Return
            If Mode = "fail" Then
                DM15(5, 0)
                Return
            End If
            Select Case command
                Case 1
                    ' A read is granted at most MaxReadChunk bytes. The ECU sends a proceed, then
                    ' a DM16 holding the count and the bytes, padded with 0xFF.
                    Dim n As Integer = Math.Min(length, MaxReadChunk)
                    DM15(0, n)
                    Dim data() As Byte = {CByte(n), &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}
                    For i As Integer = 0 To n - 1
                        data(1 + i) = Memory(address + i)
                    Next
                    Reply(&H1CD70000 Or (TOOL << 8) Or ECU_SA, data)
                Case 2
                    ' A write only stores the address and answers proceed; the data arrives later
                    ' in OnDM16.
                    writeAddress = address
                    DM15(0, length)
                Case 0
                    ' An erase gets proceed and then completed at once, and its address is logged
                    ' for the tests.
                    Erased.Add(address)
                    DM15(0, length)
                    DM15(4, length)
                Case 6
                    ' A boot load is counted and gets proceed, with no completion status.
                    BootLoads += 1
                    DM15(0, 0)
                Case 7
                    ' After the proceed, a status 4 answer carries the low 32 bits of Checksum in
                    ' the EDCP.
                    DM15(0, 0)
                    DM15(4, 0, CUInt(Checksum And &HFFFFFFFFUL))
            End Select
        End Sub

        ' Stores a DM16 write and adds it to the checksum as LoadHexFile does (little-endian words).
        Private Sub OnDM16(ByVal d() As Byte)
            ' Byte i is shifted left by 8 × (i mod 4), so each DM16 adds little-endian words
            ' counted from its own start. For example, {1,2,3,4,5} adds 0x04030201 + 5 =
            ' 0x04030206.
            Dim n As Integer = d(0)
            For i As Integer = 0 To n - 1
                Memory(writeAddress + i) = d(1 + i)
                Checksum = (Checksum + (CULng(d(1 + i)) << ((i Mod 4) * 8))) And &HFFFFFFFFUL
            Next
            ' Sends the completion status with the stored byte count.
            DM15(4, n)
        End Sub
    End Class

    ''' <summary>Collects MemAccessOPComplete calls; Ended is set after the given number of final ones.</summary>
    Private Class Collector
        ''' <summary>
        ''' Holds one entry per MemAccessOPComplete call (request, data, session ID and status), in
        ''' arrival order.
        ''' </summary>
        Public ReadOnly Calls As New List(Of Tuple(Of MemAccess.MARequestStruct, Byte(), Integer, MemAccess.MAOpStatus))
        Public ReadOnly Ended As New ManualResetEvent(False)
        Private ReadOnly finalsWanted As Integer

        Public Sub New(Optional ByVal finalsWanted As Integer = 1)
            Me.finalsWanted = finalsWanted
        End Sub

        ''' <summary>
        ''' Matches the MemAccessOPComplete handler signature. Partial reports are not final. Ended
        ''' is set when the count of non-partial reports reaches exactly finalsWanted.
        ''' </summary>
        Public Sub Add(ByRef info As MemAccess.MARequestStruct, ByRef data() As Byte, ByVal ID As Integer, ByVal status As MemAccess.MAOpStatus)
            ' Locked because reports may arrive on threads other than the test's thread.
            SyncLock Calls
                Calls.Add(Tuple.Create(info, data, ID, status))
                If Calls.Where(Function(c) c.Item4 <> MemAccess.MAOpStatus.MA_OK_PARTIAL_CONTENT).Count() = finalsWanted Then Ended.Set()
            End SyncLock
        End Sub
    End Class

    Private Shared Function Request(ByVal command As MemAccess.MACommandByteEnum, ByVal address As Integer, ByVal length As Integer) As MemAccess.MARequestStruct
        ' Splits the 32-bit address into an 8-bit extension and a 24-bit pointer. For example,
        ' 0x12345678 gives 0x12 and 0x345678.
        Return New MemAccess.MARequestStruct With {.command = command, .pointerType = MemAccess.MAPointerType.DIRECT,
            .pointerExtension = CByte((address >> 24) And &HFF), .pointer = address And &HFFFFFF, .lengthRequested = length}
    End Function

    Private Shared Function Address(ByVal info As MemAccess.MARequestStruct) As Long
        ' Joins the extension and pointer back into the full address.
        Return (CLng(info.pointerExtension) << 24) Or info.pointer
    End Function

    <Fact>
    Public Sub ReadSessionReportsEachChunkAfterReturningItsID()
        ' Each test uses its own network key, which keeps its ECU and frames apart from those of
        ' the other tests.
        Using sim As New SimECU(501)
            For i As Integer = 0 To 19
                sim.Memory(&H12345678L + i) = CByte(i + 1)
            Next
            For i As Integer = 0 To 3
                sim.Memory(&H12345700L + i) = CByte(&HA0 + i)
            Next
            Dim got As New Collector
            AddHandler sim.Ecu.ma.MemAccessOPComplete, AddressOf got.Add
            ' Holding the answers shows that no report is raised before InitializeMAReqSession
            ' returns the ID the reports carry.
            sim.Gate.Reset()
            Dim reqs As New List(Of MemAccess.MARequestStruct) From {
                Request(MemAccess.MACommandByteEnum.READ_KEY_WORD_FOR_2_BYTES, &H12345678, 20),
                Request(MemAccess.MACommandByteEnum.READ_KEY_WORD_FOR_2_BYTES, &H12345700, 4)}
            Dim id As Integer = sim.Ecu.ma.InitializeMAReqSession(reqs, 2000, Nothing, Nothing, Nothing)
            ' Gives any early report time to appear before checking that the list is still empty.
            Thread.Sleep(100)
            Assert.Empty(got.Calls)
            sim.Gate.Set()
            Assert.True(got.Ended.WaitOne(5000))
            RemoveHandler sim.Ecu.ma.MemAccessOPComplete, AddressOf got.Add

            ' With MaxReadChunk at 7, the 20-byte read comes back as 7, 7 and 6 bytes at 0x...78,
            ' 0x...7F and 0x...86. Each of these is reported as partial, and only the last
            ' request's single answer is final.
            Dim expected = {(&H12345678L, 7), (&H1234567FL, 7), (&H12345686L, 6), (&H12345700L, 4)}
            Assert.Equal(4, got.Calls.Count)
            For i As Integer = 0 To 3
                Dim c = got.Calls(i)
                Assert.Equal(id, c.Item3)
                Assert.Equal(expected(i).Item1, Address(c.Item1))
                Assert.Equal(expected(i).Item2, c.Item1.lengthRequested)
                Assert.Equal(Enumerable.Range(0, expected(i).Item2).Select(Function(k) sim.Memory(expected(i).Item1 + k)), c.Item2)
                Assert.Equal(If(i = 3, MemAccess.MAOpStatus.MA_OK_MSG_FULL_CONTENT_AVAILABLE, MemAccess.MAOpStatus.MA_OK_PARTIAL_CONTENT), c.Item4)
            Next
            Dim dm14 = sim.SentDM14()
            Assert.Equal(New Byte() {20, &H3, &H78, &H56, &H34, &H12, &HFF, &HFF}, dm14(0))
            ' The third DM14, sent after the first read and its command 4, asks for the 13 bytes
            ' still missing from 0x1234567F.
            Assert.Equal(New Byte() {13, &H3, &H7F, &H56, &H34, &H12, &HFF, &HFF}, dm14(2))
            ' Each granted chunk gives one read DM14 followed by one command 4 DM14.
            Assert.Equal({1, 4, 1, 4, 1, 4, 1, 4}, dm14.Select(Function(d) MemAccess.GetDM14Command(d)))
            ' The ID is priority 6, PGN D9, to 0x25 from the tool's 0xF9.
            Assert.Equal(&H18D925F9, sim.SentOf(&HD900)(0).m_dwID)
        End Using
    End Sub

    <Fact>
    Public Sub WriteSessionsRunInQueueOrderAndSendTheirData()
        Using sim As New SimECU(502)
            ' Two sessions are queued, so two final reports are awaited.
            Dim got As New Collector(2)
            AddHandler sim.Ecu.ma.MemAccessOPComplete, AddressOf got.Add
            Dim small() As Byte = {1, 2, 3, 4, 5}
            ' Ten bytes plus the DM16 count byte do not fit in one frame, so this write needs
            ' RTS/CTS. The five-byte write fits in a single DM16.
            Dim large() As Byte = Enumerable.Range(10, 10).Select(Function(k) CByte(k)).ToArray()
            Dim id1 As Integer = sim.Ecu.ma.InitializeMAReqSession(Request(MemAccess.MACommandByteEnum.SET_WRITE, &H100, 5), 2000, small, sim.Net, Nothing)
            ' This session is queued behind id1's session, so its final report must come second.
            Dim id2 As Integer = sim.Ecu.ma.InitializeMAReqSession(Request(MemAccess.MACommandByteEnum.WriteSync, &H200, 10), 2000, large, sim.Net, Nothing)
            Assert.True(got.Ended.WaitOne(5000))
            RemoveHandler sim.Ecu.ma.MemAccessOPComplete, AddressOf got.Add

            Assert.NotEqual(id1, id2)
            Assert.Equal({id1, id2}, got.Calls.Select(Function(c) c.Item3))
            Assert.All(got.Calls, Sub(c) Assert.Equal(MemAccess.MAOpStatus.SUCCESS_FINISHED, c.Item4))
            Assert.Equal(&H200L, Address(got.Calls(1).Item1))
            Assert.Equal(large, got.Calls(1).Item2)
            Assert.Equal(small, Enumerable.Range(0, 5).Select(Function(k) sim.Memory(&H100 + k)))
            Assert.Equal(large, Enumerable.Range(0, 10).Select(Function(k) sim.Memory(&H200 + k)))
            ' Length 5 and byte 1 = 0x05 make command 2, at pointer 0x100.
            Assert.Equal(New Byte() {5, &H5, 0, 1, 0, 0, &HFF, &HFF}, sim.SentDM14()(0))
            Dim dm16 As LongCANMsg = Assert.Single(sim.SentOf(&HD700))
            Assert.Equal(&H1CD725F9, dm16.m_dwID)
            Assert.Equal(New Byte() {5, 1, 2, 3, 4, 5, &HFF, &HFF}, dm16.m_bData)
            Dim rts As LongCANMsg = Assert.Single(sim.SentOf(&HEC00))
            ' The RTS is for 11 bytes in 2 packets: the DM16 count byte plus 10 data bytes.
            Assert.Equal(New Byte() {&H10, 11, 0, 2}, rts.m_bData.Take(4))
            ' Each session sends a write and then a completion, in queue order.
            Assert.Equal({2, 4, 2, 4}, sim.SentDM14().Select(Function(d) MemAccess.GetDM14Command(d)))
        End Using
    End Sub

    <Fact>
    Public Sub UnansweredRequestTimesOutAndDropsTheRestOfItsSession()
        Using sim As New SimECU(503)
            ' No DM14 is answered, so the stack's 300 ms timeout decides the outcome.
            sim.Mode = "silent"
            Dim got As New Collector
            AddHandler sim.Ecu.ma.MemAccessOPComplete, AddressOf got.Add
            Dim reqs As New List(Of MemAccess.MARequestStruct) From {
                Request(MemAccess.MACommandByteEnum.SET_READ, &H1000, 16),
                Request(MemAccess.MACommandByteEnum.SET_READ, &H2000, 16)}
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Dim id As Integer = sim.Ecu.ma.InitializeMAReqSession(reqs, 300, Nothing, Nothing, Nothing)
            Assert.True(got.Ended.WaitOne(3000))
            ' The lower bound sits near the 300 ms timeout; the upper bound leaves room for thread
            ' scheduling.
            Assert.InRange(watch.ElapsedMilliseconds, 250, 2500)
            ' Leaves time for the second request to be sent, if the session had not been dropped.
            Thread.Sleep(400)
            RemoveHandler sim.Ecu.ma.MemAccessOPComplete, AddressOf got.Add

            Dim c = Assert.Single(got.Calls)
            Assert.Equal(MemAccess.MAOpStatus.MA_FAIL_REQ, c.Item4)
            Assert.Equal(id, c.Item3)
            ' The failure report carries a request with a length of 0.
            Assert.Equal(0, c.Item1.lengthRequested)
            ' Only the first request's DM14 was ever sent.
            Assert.Single(sim.SentDM14())
        End Using
    End Sub

    <Fact>
    Public Sub OperationFailedEndsTheSessionAndTheNextOneRuns()
        Using sim As New SimECU(504)
            ' Every DM14 now gets status 5, so the erase fails at once.
            sim.Mode = "fail"
            sim.Memory(&H3000) = &H42
            Dim failed As New Collector
            AddHandler sim.Ecu.ma.MemAccessOPComplete, AddressOf failed.Add
            ' The 6000 ms timeout is longer than the 3 s wait, so a failure within the wait can
            ' only come from the status 5 answer.
            sim.Ecu.ma.InitializeMAReqSession(Request(MemAccess.MACommandByteEnum.ERASE_SECTORS, &H3000, 1), 6000, Nothing, Nothing, Nothing)
            Assert.True(failed.Ended.WaitOne(3000))
            RemoveHandler sim.Ecu.ma.MemAccessOPComplete, AddressOf failed.Add
            Assert.Equal(MemAccess.MAOpStatus.MA_FAIL_REQ, Assert.Single(failed.Calls).Item4)

            ' Back to normal answers: the read must run, which shows the failed session freed the
            ' queue.
            sim.Mode = "ok"
            Dim got As New Collector
            AddHandler sim.Ecu.ma.MemAccessOPComplete, AddressOf got.Add
            sim.Ecu.ma.InitializeMAReqSession(Request(MemAccess.MACommandByteEnum.SET_READ, &H3000, 1), 2000, Nothing, Nothing, Nothing)
            Assert.True(got.Ended.WaitOne(3000))
            RemoveHandler sim.Ecu.ma.MemAccessOPComplete, AddressOf got.Add
            Assert.Equal(MemAccess.MAOpStatus.SUCCESS_FINISHED, Assert.Single(got.Calls).Item4)
            Assert.Equal(New Byte() {&H42}, got.Calls(0).Item2)
        End Using
    End Sub

    ''' <summary>
    ''' The image LoadHexFile makes of a file with two region records, a configuration block and data
    ''' in both regions (LoadHexFile itself is in ZennoRio, which these tests cannot build).
    ''' </summary>
    Private Shared Function SmallImage() As HexFileInfoClass
        Dim image As New HexFileInfoClass
        ' Resets the image, then sets three 64 KiB regions, with the first two marked for erase.
        image.Reset()
        With image.Flash
            .regions(0, 0) = 0 : .regions(0, 1) = &HFFFF
            .regions(1, 0) = &H10000 : .regions(1, 1) = &H1FFFF
            .regions(2, 0) = &H20000 : .regions(2, 1) = &H2FFFF
            .numOfRegions = 3
            .banksToErase = New Byte() {1, 1, 0}
        End With
        ' Holds 20 bytes at 0 ending in DE AD BE EF, and 3 bytes at 0x10000. Each line's bytes are
        ' summed with the same shift rule as OnDM16, restarting at each line.
        Dim lines = {(0UI, Enumerable.Range(0, 16).Select(Function(k) CByte(k)).Concat({&HDE, &HAD, &HBE, &HEF}).ToArray()),
                     (&H10000UI, New Byte() {7, 8, 9})}
        For Each line In lines
            image.ProgrammingData.Add(New HexFileInfoClass.ProgramLineData With {.address = line.Item1, .length = CUInt(line.Item2.Length), .data = line.Item2})
            image.totalByteCount += CUInt(line.Item2.Length)
            For i As Integer = 0 To line.Item2.Length - 1
                image.dataChecksum = (image.dataChecksum + (CULng(line.Item2(i)) << ((i Mod 4) * 8))) And &HFFFFFFFFUL
            Next
        Next
        ' With this flag set, the update starts with a boot-load DM14 (command 6).
        image.SendBLCommand = True
        Return image
    End Function

    <Fact>
    Public Sub ReprogramECUWritesTheImageWithProgress()
        Using sim As New SimECU(505)
            NetworkMgt.DisplaySuccessMsgBox = False
            Dim image As HexFileInfoClass = SmallImage()
            Dim progress As New List(Of Tuple(Of String, Integer, Integer, ECUProgrammingClass.BLState))
            Dim ended As New ManualResetEvent(False)
            Dim handler As ECUPartner.ProgrammingStatusEventHandler =
                Sub(text, complete, total, state)
                    SyncLock progress
                        progress.Add(Tuple.Create(text, complete, total, state))
                    End SyncLock
                    If state = ECUProgrammingClass.BLState.Complete OrElse state = ECUProgrammingClass.BLState.Failed Then ended.Set()
                End Sub
            AddHandler ECUPartner.ProgrammingStatus, handler
            sim.Gate.Reset()
            ' Returns True at once while the answers are held. A second call is refused while
            ' Programming is still set.
            Assert.True(sim.Ecu.ReprogramECU(image))
            Assert.True(sim.Ecu.Programming)
            Assert.False(sim.Ecu.ReprogramECU(image))
            sim.Gate.Set()
            Assert.True(ended.WaitOne(5000))
            RemoveHandler ECUPartner.ProgrammingStatus, handler

            Assert.Equal(ECUProgrammingClass.BLState.Complete, progress.Last().Item4)
            ' The progress counts run through 0, 1 and 2, against a total of 2 in every report.
            Assert.Equal({0, 1, 2}, progress.Select(Function(p) p.Item2).Distinct())
            Assert.All(progress, Sub(p) Assert.Equal(2, p.Item3))
            Assert.Contains(progress, Function(p) p.Item4 = ECUProgrammingClass.BLState.Writing AndAlso p.Item2 = 1)
            Assert.False(sim.Ecu.Programming)
            Assert.Equal(1, sim.BootLoads)
            ' Only the start of each region marked in banksToErase is erased.
            Assert.Equal({0L, &H10000L}, sim.Erased)
            For Each line In image.ProgrammingData
                Assert.Equal(line.data, Enumerable.Range(0, CInt(line.length)).Select(Function(k) sim.Memory(line.address + k)))
            Next
            ' The sequence is a boot load, two erases, two writes and the checksum request, each
            ' followed by a command 4 DM14.
            Assert.Equal({6, 4, 0, 4, 0, 4, 2, 4, 2, 4, 7, 4}, sim.SentDM14().Select(Function(d) MemAccess.GetDM14Command(d)))
        End Using
    End Sub

    <Fact>
    Public Sub ProgramAllTakesTheEcusTheListMarksForEveryKey()
        Using sim As New SimECU(506)
            NetworkMgt.DisplaySuccessMsgBox = False
            Dim reports As New List(Of String)
            Dim handler As GlobalECUProgramming.ProgrammingStatusEventHandler =
                Sub(text, complete, total, state)
                    SyncLock reports : reports.Add(text) : End SyncLock
                End Sub
            AddHandler GlobalECUProgramming.ProgrammingStatus, handler
            Dim image As HexFileInfoClass = SmallImage()
            ' The ECU's row in the list: address "25", manufacturer 0, ID 1.
            image.configStringToDataTable = New Hashtable From {{"Manufacturer", "151"}, {"ID", "0-65535"}}
            ' Returns True even when no ECU matches; the outcome comes only through the status
            ' event.
            Assert.True(sim.Net.globalECUProgrammer.StartGlobalJ1939Update(image))
            Assert.Equal("No ECU on the network matches the file", reports.Single())
            ' The ECU ID's ID 2 is the list's; the NAME's ID 1 must be in the file's list too.
            sim.Ecu.ECUID = "P1,A*2*"
            image.configStringToDataTable = New Hashtable From {{"ID", "2"}}
            Assert.True(sim.Net.globalECUProgrammer.StartGlobalJ1939Update(image))
            Assert.Equal({"No ECU on the network matches the file", "No ECU on the network matches the file"}, reports)
            sim.Ecu.ECUID = Nothing
            ' Address 25, a manufacturer list holding 0, and an ID range holding 1 all fit the
            ' ECU's row.
            image.configStringToDataTable = New Hashtable From {{"Address", "25"}, {"Manufacturer", "151,0"}, {"ID", "0-65535"}}
            Assert.True(sim.Net.globalECUProgrammer.StartGlobalJ1939Update(image))
            ' Programming runs in the background, so this waits for its summary report.
            WaitUntil(Function() reports.Contains("Programmed 1 of 1 ECUs"), 5000)
            RemoveHandler GlobalECUProgramming.ProgrammingStatus, handler
        End Using
    End Sub
End Class
