Imports System.Threading

' J1939-21 transport protocol, DM1 decoding and NMEA 2000 fast packets, driven through NetworkMgt as the program does.
Public Class TransportTests

    ' One network: the TP frames it sends, the long messages it receives and its TP session results.
    Private Class Bus
        Implements IDisposable
        Public ReadOnly Key As Integer
        Public ReadOnly Net As Network
        ''' <summary>
        ''' Keeps only this network's TP.CM and TP.DT frames; SentAt holds the milliseconds on clock
        ''' at which each one was sent.
        ''' </summary>
        Public ReadOnly Sent As New List(Of LongCANMsg)
        Public ReadOnly SentAt As New List(Of Long)
        Public ReadOnly Received As New List(Of LongCANMsg)
        Public ReadOnly Results As New List(Of Tuple(Of TransportProtocol.tpMsg, TransportProtocol.TPSessionStatus))
        ''' <summary>
        ''' Started with the Bus, so differences between SentAt values give the spacing between
        ''' frames.
        ''' </summary>
        Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()

        Sub New(ByVal key As Integer)
            Me.Key = key
            Net = NewNetwork(key)
            AddHandler NetworkMgt.TransmitCANMessage, AddressOf OnTx
            AddHandler NetworkMgt.CanMsgRxEvent, AddressOf OnRx
            AddHandler Net.tp.TPSessionComplete, AddressOf OnDone
        End Sub

        Private Sub OnTx(ByVal m As LongCANMsg, ByVal k As Object)
            ' PF is bits 16–23 of the ID; 0xEC is TP.CM and 0xEB is TP.DT.
            Dim pf = (m.m_dwID >> 16) And &HFF
            ' The key arrives boxed, and Object.Equals compares its value.
            If Object.Equals(k, Key) AndAlso (pf = &HEC OrElse pf = &HEB) Then
                SyncLock Sent
                    Sent.Add(m)
                    SentAt.Add(clock.ElapsedMilliseconds)
                End SyncLock
            End If
        End Sub

        Private Sub OnRx(ByRef m As LongCANMsg)
            ' Keeps only messages longer than 8 bytes, which here means messages the stack
            ' reassembled.
            If Object.Equals(m.m_Network, Key) AndAlso m.m_bDLC > 8 Then SyncLock Received : Received.Add(m) : End SyncLock
        End Sub

        Private Sub OnDone(ByRef info As TransportProtocol.tpMsg, ByVal ID As Integer, ByVal status As TransportProtocol.TPSessionStatus)
            SyncLock Results : Results.Add(Tuple.Create(info, status)) : End SyncLock
        End Sub

        Sub Feed(ByVal id As Integer, ByVal time As Double, ParamArray data() As Byte)
            ' Each frame's time is set by the test, so the stack's timing checks see the spacing
            ' the test chooses.
            NetworkMgt.AddReceiveMessage(New LongCANMsg(data.Length, data) With {.m_dwID = id, .m_dblTime = time, .m_Network = Key}, Nothing)
        End Sub

        Sub Dispose() Implements IDisposable.Dispose
            ' The events are shared, so removing the handlers stops this bus from recording
            ' traffic from later tests.
            RemoveHandler NetworkMgt.TransmitCANMessage, AddressOf OnTx
            RemoveHandler NetworkMgt.CanMsgRxEvent, AddressOf OnRx
            RemoveHandler Net.tp.TPSessionComplete, AddressOf OnDone
        End Sub
    End Class

    Private Shared Function Bytes(ByVal first As Integer, ByVal count As Integer) As Byte()
        ' Values wrap at 256.
        Return Enumerable.Range(first, count).Select(Function(i) CByte(i And &HFF)).ToArray()
    End Function

    ' A TP.DT (or fast-packet) frame: the first byte, then up to 7 bytes of data from offset, padded with 255.
    Private Shared Function Dt(ByVal first As Byte, ByVal data() As Byte, ByVal offset As Integer) As Byte()
        ' The seven 255s pad a short last packet, and Take(8) trims the rest. For example, offset
        ' 14 of a 17-byte payload gives 3 data bytes and four 255s.
        Return {first}.Concat(data.Skip(offset).Take(7)).Concat(Enumerable.Repeat(CByte(255), 7)).Take(8).ToArray()
    End Function

    Private Shared Sub AssertFrame(ByVal frame As LongCANMsg, ByVal id As Integer, ParamArray data() As Byte)
        ' IDs are compared as hex text, so a failure shows readable IDs.
        Assert.Equal(Hex(id), Hex(frame.m_dwID))
        Assert.Equal(8, frame.m_bDLC)
        Assert.Equal(data, frame.m_bData.Take(8).ToArray())
    End Sub

    <Fact>
    Public Sub BamIsReassembled()
        Using bus As New Bus(301)
            Dim payload = Bytes(1, 20)
            ' A BAM (32) announces 20 bytes in 3 packets of PGN FEDA from 0x31.
            bus.Feed(&H1CECFF31, 0, 32, 20, 0, 3, 255, &HDA, &HFE, 0)
            For p = 0 To 2
                ' Packets are 60 ms apart, and the 20 bytes fill 7 + 7 + 6.
                bus.Feed(&H1CEBFF31, 0.06 * (p + 1), Dt(CByte(p + 1), payload, p * 7))
            Next
            WaitUntil(Function() bus.Received.Count = 1)
            Dim m = bus.Received(0)
            Assert.Equal(20, m.m_bDLC)
            Assert.Equal(&HFEDA, m.GetPGN())
            Assert.Equal(&H31, m.m_dwID And &HFF)
            Assert.Equal(payload, m.m_bData.Take(20).ToArray())
            ' The message takes the time of its last packet: 3 × 0.06 = 0.18.
            Assert.Equal(0.18, m.m_dblTime, 6)
            Assert.Equal("", m.MyEString)
            ' A BAM is not answered.
            Assert.Empty(bus.Sent)
        End Using
    End Sub

    <Fact>
    Public Sub BamPacketsOutsideTheTimingRuleAreFlagged()
        ' This setting is shared, so timing checks stay on for this test and any test after it.
        NetworkMgt.TpBamTimeOverrideProp = False
        Using bus As New Bus(302)
            bus.Feed(&H1CECFF32, 0, 32, 9, 0, 2, 255, &HDA, &HFE, 0)
            bus.Feed(&H1CEBFF32, 0.06, 1, 1, 2, 3, 4, 5, 6, 7)
            ' The second packet comes 1 ms after the first. The message is still delivered, with
            ' the breach described in MyEString.
            bus.Feed(&H1CEBFF32, 0.061, 2, 8, 9, 255, 255, 255, 255, 255)
            WaitUntil(Function() bus.Received.Count = 1)
            Assert.Equal("BAM packet 2 came 1 ms after the previous frame (50-200 ms). ", bus.Received(0).MyEString)
        End Using
    End Sub

    <Fact>
    Public Sub RtsCtsIsAnsweredAndReassembled()
        Using bus As New Bus(303)
            ' The RTS below is addressed to 0x25, so this network must answer it.
            bus.Net.MyAddress = &H25
            Dim payload = Bytes(100, 17)
            ' An RTS (16) for 17 bytes in 3 packets, at most 2 per CTS, for PGN EF00.
            bus.Feed(&H1CEC2531, 0, 16, 17, 0, 3, 2, 0, &HEF, 0)
            WaitUntil(Function() bus.Sent.Count = 1)
            ' A CTS (17) for 2 packets, starting from 1.
            AssertFrame(bus.Sent(0), &H1CEC3125, 17, 2, 1, 255, 255, 0, &HEF, 0)
            bus.Feed(&H1CEB2531, 0.01, Dt(1, payload, 0))
            bus.Feed(&H1CEB2531, 0.02, Dt(2, payload, 7))
            WaitUntil(Function() bus.Sent.Count = 2)
            ' After the first two packets, a CTS for the last packet, number 3.
            AssertFrame(bus.Sent(1), &H1CEC3125, 17, 1, 3, 255, 255, 0, &HEF, 0)
            bus.Feed(&H1CEB2531, 0.03, Dt(3, payload, 14))
            WaitUntil(Function() bus.Sent.Count = 3 AndAlso bus.Received.Count = 1 AndAlso bus.Results.Count = 1)
            ' An end-of-message ACK (19) for 17 bytes in 3 packets.
            AssertFrame(bus.Sent(2), &H1CEC3125, 19, 17, 0, 3, 255, 0, &HEF, 0)
            Dim m = bus.Received(0)
            ' The message carries PGN EF00 to 0x25 from 0x31, with priority 7 like the TP frames.
            Assert.Equal(Hex(&H1CEF2531), Hex(m.m_dwID))
            Assert.Equal(17, m.m_bDLC)
            Assert.Equal(payload, m.m_bData.Take(17).ToArray())
            Assert.Equal(TransportProtocol.TPSessionStatus.Completed, bus.Results.Single().Item2)
        End Using
    End Sub

    <Fact>
    Public Sub LongBroadcastIsSentAsBam()
        Using bus As New Bus(304)
            ' Destination 0xFF makes this PGN FED8 message from 0xF9 a broadcast, so it is sent as
            ' a BAM: 9 bytes in 2 packets.
            Dim msg As New LongCANMsg(9, Bytes(1, 9)) With {.m_dwID = &H18FED8F9, .m_Network = 304}
            NetworkMgt.TxMsgHandler(msg)
            WaitUntil(Function() bus.Results.Count = 1)
            Assert.Equal(3, bus.Sent.Count)
            AssertFrame(bus.Sent(0), &H1CECFFF9, 32, 9, 0, 2, 255, &HD8, &HFE, 0)
            AssertFrame(bus.Sent(1), &H1CEBFFF9, 1, 1, 2, 3, 4, 5, 6, 7)
            AssertFrame(bus.Sent(2), &H1CEBFFF9, 2, 8, 9, 255, 255, 255, 255, 255)
            ' The spacing is checked only when the timing override is off.
            If Not NetworkMgt.TpBamTimeOverrideProp Then Assert.InRange(bus.SentAt(2) - bus.SentAt(1), 45, 200)
            Assert.Equal(TransportProtocol.TPSessionStatus.Completed, bus.Results(0).Item2)
            ' The message passed in keeps its length.
            Assert.Equal(9, msg.m_bDLC)
        End Using
    End Sub

    <Fact>
    Public Sub LongMessageToOneEcuIsSentWithRtsCts()
        Using bus As New Bus(305)
            ' 0x18EF90F9 is PGN EF00 to 0x90, a single destination, so RTS/CTS is used.
            NetworkMgt.TxMsgHandler(New LongCANMsg(10, Bytes(1, 10)) With {.m_dwID = &H18EF90F9, .m_Network = 305})
            WaitUntil(Function() bus.Sent.Count = 1)
            ' An RTS for 10 bytes in 2 packets; byte 4 is 255.
            AssertFrame(bus.Sent(0), &H1CEC90F9, 16, 10, 0, 2, 255, 0, &HEF, 0)
            bus.Feed(&H1CECF990, 0, 17, 2, 1, 255, 255, 0, &HEF, 0)
            WaitUntil(Function() bus.Sent.Count = 3)
            AssertFrame(bus.Sent(1), &H1CEB90F9, 1, 1, 2, 3, 4, 5, 6, 7)
            AssertFrame(bus.Sent(2), &H1CEB90F9, 2, 8, 9, 10, 255, 255, 255, 255)
            ' The session stays open until the receiver's ACK arrives.
            Assert.Empty(bus.Results)
            ' The end-of-message ACK from 0x90 finishes the session.
            bus.Feed(&H1CECF990, 0, 19, 10, 0, 2, 255, 0, &HEF, 0)
            WaitUntil(Function() bus.Results.Count = 1)
            Assert.Equal(TransportProtocol.TPSessionStatus.Completed, bus.Results(0).Item2)
        End Using
    End Sub

    <Fact>
    Public Sub ConnAbortIsReported()
        Using bus As New Bus(306)
            NetworkMgt.TxMsgHandler(New LongCANMsg(10, Bytes(1, 10)) With {.m_dwID = &H18EF90F9, .m_Network = 306})
            WaitUntil(Function() bus.Sent.Count = 1)
            ' A connection abort (255) with reason 3.
            bus.Feed(&H1CECF990, 0, 255, 3, 255, 255, 255, 0, &HEF, 0)
            WaitUntil(Function() bus.Results.Count = 1)
            Dim info = bus.Results(0).Item1
            Assert.Equal(TransportProtocol.TPSessionStatus.Aborted, bus.Results(0).Item2)
            ' The result names the peer that aborted.
            Assert.Equal(&H90, info.destAddr)
            Assert.Contains("Timeout", TransportProtocol.GetDetailedAbortDescriptionFromTP(info.abortReason))
        End Using
    End Sub

    <Fact>
    Public Sub UnansweredRtsTimesOutWithConnAbort()
        Using bus As New Bus(307)
            NetworkMgt.TxMsgHandler(New LongCANMsg(10, Bytes(1, 10)) With {.m_dwID = &H18EF90F9, .m_Network = 307})
            ' Nothing answers the RTS, so the stack's own wait runs out; the 3 s limit allows for
            ' it.
            WaitUntil(Function() bus.Results.Count = 1, 3000)
            Assert.Equal(TransportProtocol.TPSessionStatus.Cancelled, bus.Results(0).Item2)
            Assert.Contains("T3", TransportProtocol.GetDetailedAbortDescriptionFromTP(bus.Results(0).Item1.abortReason))
            ' The second frame sent is the stack's abort with reason 3 for PGN EF00.
            AssertFrame(bus.Sent(1), &H1CEC90F9, 255, 3, 255, 255, 255, 0, &HEF, 0)
        End Using
    End Sub

    <Fact>
    Public Sub MultiPacketDM1IsDecoded()
        Dim updates As Integer = 0
        ' Counted with Interlocked, since the event may be raised on another thread.
        Dim h As DTCClass.DTCListUpdatedEventHandler = Sub() Interlocked.Increment(updates)
        AddHandler DTCClass.DTCListUpdated, h
        Try
            Using bus As New Bus(308)
                ' Lamps (amber warning on), SPN 100 FMI 1 OC 5, SPN 520483 FMI 3 OC 2.
                bus.Feed(&H18ECFF07, 0, 32, 10, 0, 2, 255, &HCA, &HFE, 0)
                ' Packet 1 starts with lamp byte 0x04 (AWL bits 3–4 = 01) and 0xFF. It then holds
                ' DTC 1 as bytes 100, 0, 1, 5, which is SPN 100, FMI 1, OC 5. The last byte, 0x23,
                ' starts DTC 2.
                bus.Feed(&H1CEBFF07, 0.06, 1, 4, 255, 100, 0, 1, 5, &H23)
                ' DTC 2 is 0x23, 0xF1, 0xE3, 2. The SPN's low 16 bits are 0xF123, and the top bits
                ' of 0xE3 add 7 above them, giving 0x7F123 = 520483. The FMI is 0xE3 And 0x1F = 3,
                ' and the OC is 2.
                bus.Feed(&H1CEBFF07, 0.12, 2, &HF1, &HE3, 2, 255, 255, 255, 255)
                WaitUntil(Function() bus.Received.Count = 1 AndAlso updates > 0)
                ' The reassembled message's Parent is the ECUPartner of source 0x07.
                Dim ecu = CType(bus.Received(0).Parent, ECUPartner)
                ' Sorted by SPN so the expected lists have a fixed order.
                Dim dtcs = ecu.dtc.ActiveDTCs.dtc.Values.Cast(Of DTCClass.DTCStruct)().OrderBy(Function(c) c.spn).ToList()
                Assert.Equal({100, 520483}, dtcs.Select(Function(c) c.spn))
                Assert.Equal({CByte(1), CByte(3)}, dtcs.Select(Function(c) c.fmi))
                Assert.Equal({CByte(5), CByte(2)}, dtcs.Select(Function(c) c.count))
                Assert.Equal("MIL: Off, RSL: Off, AWL: On, PL: Off; SPN/FMI/OC: 100/1/5 520483/3/2", DTCClass.GetDM1_DM2MsgDescription(bus.Received(0)))

                Dim before = updates
                ' A single-frame DM1 with no active DTC clears the list and raises one update.
                bus.Feed(&H18FECA07, 1, 0, 255, 0, 0, 0, 0, 255, 255)
                WaitUntil(Function() ecu.dtc.ActiveDTCs.dtc.Count = 0 AndAlso updates = before + 1)
                ' The same empty DM1 sent again changes nothing and must raise no further update.
                bus.Feed(&H18FECA07, 2, 0, 255, 0, 0, 0, 0, 255, 255)
                Thread.Sleep(100)
                Assert.Equal(before + 1, updates)
            End Using
        Finally
            ' The event is shared, so the handler is removed even when the test fails.
            RemoveHandler DTCClass.DTCListUpdated, h
        End Try
    End Sub

    <Fact>
    Public Sub FastPacket129029IsReassembled()
        ' Registers PGN 129029, so its frames are reassembled as fast packets.
        FastPacketProtocol.AddPGNToFastPacketTable = 129029
        Dim payload(42) As Byte
        ' Position values are 64-bit integers in units of 1e-16 degree. Latitude is at offset 7,
        ' longitude at 15, and the satellite count at 33.
        BitConverter.GetBytes(CLng(45.5 * 10000000000000000.0)).CopyTo(payload, 7)
        BitConverter.GetBytes(CLng(-93.25 * 10000000000000000.0)).CopyTo(payload, 15)
        payload(33) = 11
        Using bus As New Bus(309)
            ' In the first frame, 0x40 puts sequence counter 2 in the top three bits with frame
            ' number 0. The total length 43 follows, then the first 6 bytes.
            bus.Feed(&HDF80503, 0.1, New Byte() {&H40, 43}.Concat(payload.Take(6)).ToArray())
            For n = 1 To 6
                ' Frames 1–6 carry 7 bytes each, so 6 + 42 = 48 ≥ 43.
                bus.Feed(&HDF80503, 0.1, Dt(CByte(&H40 Or n), payload, 6 + (n - 1) * 7))
            Next
            WaitUntil(Function() bus.Received.Count = 1)
            Dim m = bus.Received(0)
            ' 0x0DF80503 is priority 3, PGN 0x1F805 (129029), from 0x03, and the reassembled
            ' message keeps this ID.
            Assert.Equal(Hex(&HDF80503), Hex(m.m_dwID))
            Assert.Equal(43, m.m_bDLC)
            Assert.Equal(payload, m.m_bData.Take(43).ToArray())
            Dim fields As New List(Of CANParse.ParsedSignalStruct)
            Assert.True(Nmea2000Class.GetParsedDataFromPGN(fields, m))
            ' The PGN field is the PGN in hex, then a dot, then the source address.
            Assert.All(fields, Sub(f) Assert.Equal("1F805.03", f.PGN))
            Assert.Equal(45.5, fields.First(Function(f) f.signalName = "Latitude").value, 9)
            Assert.Equal(-93.25, fields.First(Function(f) f.signalName = "Longitude").value, 9)
            Assert.Equal(11, fields.First(Function(f) f.signalName = "Number of SVs").value)
        End Using
    End Sub
End Class
