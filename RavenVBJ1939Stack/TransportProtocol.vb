Imports LongCanMsgLib

''' <summary>
''' J1939-21 transport protocol of one network: BAM and RTS/CTS sessions in both directions.
''' </summary>
Partial Public Class TransportProtocol

    Public Structure tpMsg
        ''' <summary>The partner's address (destination of a sent message, originator of a received one).</summary>
        Public destAddr As Byte
        Public pgn As Integer
        ''' <summary>A Conn_Abort reason (1-255) or one of the stack's own timeout reasons (T1-T4).</summary>
        Public abortReason As Integer
        Public packetIndex As Integer
    End Structure

    Public Enum TPSessionStatus
        Completed
        Cancelled
        Aborted
        Unknown
    End Enum

    Public Event TPSessionComplete(ByRef info As tpMsg, ByVal ID As Integer, ByVal status As TPSessionStatus)

    Private Const MaxBytes As Integer = 1785
    Private Const T1 As Integer = 750, T2 As Integer = 1250, T3 As Integer = 1250, T4 As Integer = 1050
    Private Const Tr As Integer = 200, BamMinGap As Integer = 50
    Private Const MaxRetransmits As Integer = 2
    Private Const CM_RTS As Byte = 16, CM_CTS As Byte = 17, CM_EOM As Byte = 19, CM_BAM As Byte = 32, CM_ABORT As Byte = 255
    Private Const ReasonTimeout As Integer = 3
    ' The stack's own abort reasons: a timeout, sent on the bus as reason 3.
    Private Const ReasonT1 As Integer = 1001, ReasonT2 As Integer = 1002, ReasonT3 As Integer = 1003, ReasonT4 As Integer = 1004

    ''' <summary>
    ''' One transfer in either direction. Tx sessions hold this node as SA and the partner as DA. Rx
    ''' sessions hold the originator as SA. Data is padded to whole 7-byte packets so DataFrame and
    ''' RxData can copy fixed 7-byte slices.
    ''' </summary>
    Private Class Session
        Public ID As Integer
        Public Tx As Boolean
        Public Bam As Boolean
        Public SA As Byte
        Public DA As Byte
        Public Pgn As Integer
        Public Priority As Integer
        Public Size As Integer
        Public Packets As Integer
        Public Data() As Byte
        ''' <summary>
        ''' Sequence numbers start at 1, so packet n occupies Data((n - 1) * 7) to Data(n * 7 - 1).
        ''' </summary>
        Public NextPacket As Integer = 1
        ''' <summary>
        ''' Last packet granted by the most recent CTS this node sent. RxData sends the next CTS
        ''' once NextPacket passes it.
        ''' </summary>
        Public WindowEnd As Integer
        ''' <summary>
        ''' Window limit for CTS replies. It stays 255 unless the RTS names a smaller non-zero limit
        ''' in byte 4.
        ''' </summary>
        Public MaxWindow As Integer = 255
        ''' <summary>
        ''' Used to count a CTS that asks again for packets already sent as a retransmit request.
        ''' </summary>
        Public HighestSent As Integer
        Public Retransmits As Integer
        ''' <summary>
        ''' A queued Tx session waits until no started Tx session has the same SA/DA pair.
        ''' </summary>
        Public Started As Boolean
        ''' <summary>
        ''' Millisecond time on clock at which Tick aborts with TimeoutReason. A value of 0 means
        ''' none is set. BAM sends use NextSend instead.
        ''' </summary>
        Public Deadline As Long
        Public TimeoutReason As Integer
        Public NextSend As Long
        ''' <summary>
        ''' Frame time of the previous received frame, in the frame's time unit. RxData multiplies
        ''' the difference by 1000 to compare it with millisecond limits.
        ''' </summary>
        Public LastTime As Double
        ''' <summary>
        ''' Collects irregularities seen while receiving. The text is handed to the reassembled
        ''' message as MyEString.
        ''' </summary>
        Public Note As String = ""
    End Class

    Private ReadOnly net As Network
    Private ReadOnly sessions As New List(Of Session)
    Private ReadOnly lockObj As New Object
    ''' <summary>
    ''' Created stopped. EnsureTimer starts it only while sessions exist, and Tick stops it when the
    ''' list empties.
    ''' </summary>
    Private ReadOnly timer As System.Threading.Timer
    ''' <summary>
    ''' Set to 1 through Interlocked while Tick runs, so a tick that fires during a slow pass
    ''' returns at once.
    ''' </summary>
    Private timerBusy As Integer
    Private timerRunning As Boolean
    ''' <summary>
    ''' Shared, so session IDs are unique across all TransportProtocol instances.
    ''' </summary>
    Private Shared lastID As Integer
    Private Shared ReadOnly clock As Stopwatch = Stopwatch.StartNew()

    Friend Sub New(ByVal net As Network)
        Me.net = net
        timer = New System.Threading.Timer(AddressOf Tick, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Starts sending a message of 9 to 1785 bytes; returns the session ID reported by TPSessionComplete.</summary>
    Friend Function SendMessage(ByVal msg As LongCANMsg) As Integer
        ' Frames, deliveries and events are queued here under the lock and run by Flush
        ' afterwards, so handlers never run while lockObj is held.
        Dim outgoing As New List(Of Action)
        Dim session As New Session With {.ID = System.Threading.Interlocked.Increment(lastID), .Tx = True,
            .SA = CByte(msg.m_dwID And &HFF), .DA = msg.GetDestAddress(), .Pgn = msg.GetPGN(), .Size = msg.m_bDLC}
        ' A global destination (255) makes the send a BAM with no CTS handshake.
        session.Bam = session.DA = 255
        SyncLock lockObj
            ' An out-of-range size is never queued. Finish still raises TPSessionComplete as
            ' Cancelled with reason 9. Flush runs before the Return, so a handler sees this ID
            ' before the caller receives it.
            If session.Size < 9 OrElse session.Size > MaxBytes Then
                Finish(session, TPSessionStatus.Cancelled, 9, outgoing)
            Else
                ' Rounds up to whole packets: 20 bytes gives 26 \ 7 = 3 packets and a 21-byte
                ' buffer.
                session.Packets = (session.Size + 6) \ 7
                ReDim session.Data(session.Packets * 7 - 1)
                For i = 0 To session.Data.Length - 1
                    ' Bytes past Size, or past the supplied data, are filled with 255. For 20
                    ' bytes, Data(20) is 255.
                    session.Data(i) = If(i < session.Size AndAlso msg.m_bData IsNot Nothing AndAlso i < msg.m_bData.Length, msg.m_bData(i), CByte(255))
                Next
                sessions.Add(session)
                ' Starts this session at once unless another started Tx session uses the same
                ' SA/DA pair.
                StartQueued(outgoing)
            End If
        End SyncLock
        Flush(outgoing)
        Return session.ID
    End Function

    ''' <summary>Handles a received TP.CM or TP.DT frame; True when the frame is one.</summary>
    Friend Function ProcessRxFrame(ByVal frame As LongCANMsg) As Boolean
        If frame Is Nothing OrElse frame.m_idType <> LongCANMsg.IDTypeEnum.Extended Then Return False
        ' Takes the 10 bits above the PS byte. Only frames whose data-page bits are zero and whose
        ' PF is 0xEC (TP.CM) or 0xEB (TP.DT) pass the next check.
        Dim pf = (frame.m_dwID >> 16) And &H3FF
        If pf <> &HEC AndAlso pf <> &HEB Then Return False
        ' A short TP frame is claimed as handled but otherwise ignored.
        If frame.m_bData Is Nothing OrElse frame.m_bData.Length < 8 Then Return True
        Dim da = CByte((frame.m_dwID >> 8) And &HFF), sa = CByte(frame.m_dwID And &HFF)
        Dim outgoing As New List(Of Action)
        SyncLock lockObj
            ' Accepts global frames, frames for this node's address, and frames for any source
            ' address one of this stack's Tx sessions sends from.
            If da = 255 OrElse da = net.MyAddress OrElse sessions.Exists(Function(x) x.Tx AndAlso x.SA = da) Then
                If pf = &HEB Then RxData(frame, sa, da, outgoing) Else RxCommand(frame, sa, da, outgoing)
            End If
        End SyncLock
        Flush(outgoing)
        Return True
    End Function

    ''' <summary>Drops every session without reporting it.</summary>
    Friend Sub Reset()
        SyncLock lockObj
            sessions.Clear()
            StopTimer()
        End SyncLock
    End Sub

    Private Sub RxCommand(ByVal frame As LongCANMsg, ByVal sa As Byte, ByVal da As Byte, ByVal outgoing As List(Of Action))
        Dim data = frame.m_bData
        Dim now = clock.ElapsedMilliseconds
        Dim session As Session
        Select Case data(0)
            Case CM_RTS, CM_BAM
                ' A BAM must be global and an RTS must not be; any other combination is dropped.
                If (data(0) = CM_BAM) <> (da = 255) Then Return
                session = FindRx(sa, da)
                ' A new announcement from the same originator ends the old receive with status
                ' Unknown, before the new session is built.
                If session IsNot Nothing Then Finish(session, TPSessionStatus.Unknown, 0, outgoing)
                ' Priority bits 26-28 of the announcement are kept for the reassembled message's
                ' identifier.
                session = New Session With {.ID = System.Threading.Interlocked.Increment(lastID), .Bam = da = 255, .SA = sa, .DA = da,
                    .Pgn = GetPGNFromTPCmdMsg(data), .Priority = (frame.m_dwID >> 26) And 7, .Size = GetTotalBytesFromTPRTSMsg(data),
                    .LastTime = frame.m_dblTime}
                ' A zero size creates no session and sends no reply.
                If session.Size = 0 Then Return
                session.Packets = (session.Size + 6) \ 7
                ' The packet count is taken from the size; a differing announced count is only
                ' recorded in Note.
                If session.Packets <> GetTotalPacketsFromTPRTSMsg(data) Then
                    session.Note &= "TP: " & GetTotalPacketsFromTPRTSMsg(data) & " packets announced for " & session.Size & " bytes. "
                End If
                ' An oversized RTS is answered with abort 9 and reported Cancelled. An oversized
                ' BAM is dropped silently.
                If session.Size > MaxBytes Then
                    If Not session.Bam Then Abort(session, 9, outgoing)
                    Return
                End If
                If data(4) > 0 Then session.MaxWindow = data(4)
                ReDim session.Data(session.Packets * 7 - 1)
                sessions.Add(session)
                EnsureTimer()
                ' A BAM receiver just waits T1 for the first packet. An RTS is answered with a CTS
                ' at once.
                If session.Bam Then
                    SetDeadline(session, now + T1, ReasonT1)
                Else
                    SendCts(session, now, outgoing)
                End If
            Case CM_CTS
                ' The frame's destination is this session's own SA and its source is the partner.
                session = FindTx(da, sa)
                If session Is Nothing Then Return
                Dim packetCount = GetNumPacketsFromTPCTSMsg(data), nextPacket = GetNextPacketFromTPCTSMsg(data)
                ' A CTS for 0 packets is a hold: nothing is sent, and the sender waits up to T4
                ' for the next CTS.
                If packetCount = 0 Then
                    SetDeadline(session, now + T4, ReasonT4)
                    Return
                End If
                If nextPacket < 1 OrElse nextPacket > session.Packets Then Return
                ' A CTS that reaches back to an already-sent packet counts as a retransmit. The
                ' third one aborts with reason 5.
                If nextPacket <= session.HighestSent Then
                    session.Retransmits += 1
                    If session.Retransmits > MaxRetransmits Then
                        Abort(session, 5, outgoing)
                        Return
                    End If
                End If
                ' Clamps the request to the message. With 10 packets, next 4 and count 5 sends 4
                ' to 8; count 20 sends 4 to 10.
                Dim last = Math.Min(session.Packets, nextPacket + packetCount - 1)
                For packet = nextPacket To last
                    outgoing.Add(DataFrame(session, packet))
                Next
                session.HighestSent = Math.Max(session.HighestSent, last)
                session.NextPacket = last + 1
                ' After each burst the sender waits up to T3 for the next CTS or the
                ' end-of-message acknowledgement.
                SetDeadline(session, now + T3, ReasonT3)
            Case CM_EOM
                session = FindTx(da, sa)
                If session IsNot Nothing Then Finish(session, TPSessionStatus.Completed, 0, outgoing)
            Case CM_ABORT
                session = FindTx(da, sa)
                If session Is Nothing Then session = FindRx(sa, da)
                ' A Conn_Abort can refer to either direction. The partner's reason byte (1-255) is
                ' reported with status Aborted, and BAM receptions are not ended this way.
                If session IsNot Nothing AndAlso Not session.Bam Then Finish(session, TPSessionStatus.Aborted, data(1), outgoing)
        End Select
    End Sub

    Private Sub RxData(ByVal frame As LongCANMsg, ByVal sa As Byte, ByVal da As Byte, ByVal outgoing As List(Of Action))
        Dim session = FindRx(sa, da)
        If session Is Nothing Then Return
        Dim data = frame.m_bData
        Dim seq As Integer = data(0)
        ' BAM spacing outside 50-200 ms is only noted, never rejected, and the check is skipped
        ' when the override is set. Frames 0.120 apart give a gap of 120, which passes.
        If session.Bam AndAlso Not NetworkMgt.TpBamTimeOverrideProp Then
            Dim gap = (frame.m_dblTime - session.LastTime) * 1000
            If gap < BamMinGap OrElse gap > Tr Then
                session.Note &= "BAM packet " & seq & " came " & Math.Round(gap) & " ms after the previous frame (50-200 ms). "
            End If
        End If
        session.LastTime = frame.m_dblTime
        ' A repeated or older sequence number is ignored without refreshing the deadline. A jump
        ' ahead aborts with reason 7.
        If seq < session.NextPacket Then
            session.Note &= "TP: duplicate packet " & seq & " ignored. "
            Return
        ElseIf seq <> session.NextPacket Then
            session.Note &= "TP: packet " & seq & " received, " & session.NextPacket & " expected. "
            Abort(session, 7, outgoing)
            Return
        End If
        ' Packet 3 fills Data(14) to Data(20).
        Array.Copy(data, 1, session.Data, (seq - 1) * 7, 7)
        session.NextPacket += 1
        Dim now = clock.ElapsedMilliseconds
        ' The last packet completes the message. Only an RTS session sends the end-of-message
        ' acknowledgement.
        If session.NextPacket > session.Packets Then
            If Not session.Bam Then outgoing.Add(CmFrame(session, CM_EOM, session.Size And &HFF, session.Size >> 8, session.Packets, 255))
            Dim message As New LongCANMsg(session.Size)
            ' Only Size bytes are copied, dropping the padding of the final packet.
            Array.Copy(session.Data, message.m_bData, session.Size)
            message.m_dwID = (session.Priority << 26) Or (session.Pgn << 8) Or session.SA
            ' For PDU1 PGNs (PF below 240) the PS byte is replaced by the destination address. PGN
            ' 0xEF00 received for 0x90 gets 0xEF90 in bits 8-23.
            If ((session.Pgn >> 8) And &HFF) < 240 Then message.m_dwID = message.m_dwID And Not &HFF00 Or (CInt(session.DA) << 8)
            message.m_dblTime = frame.m_dblTime
            message.m_Network = frame.m_Network
            message.MyEString = session.Note
            ' Delivery is queued before the completion event, so the message reaches the network
            ' before handlers learn the session ended.
            outgoing.Add(Sub() net.DeliverMessage(message))
            Finish(session, TPSessionStatus.Completed, 0, outgoing)
        ElseIf Not session.Bam AndAlso session.NextPacket > session.WindowEnd Then
            SendCts(session, now, outgoing)
        Else
            SetDeadline(session, now + T1, ReasonT1)
        End If
    End Sub

    ''' <summary>
    ''' Grants the rest of the message up to MaxWindow. With window 16, 40 packets and next 33, it
    ''' grants 8 packets and WindowEnd becomes 40.
    ''' </summary>
    Private Sub SendCts(ByVal session As Session, ByVal now As Long, ByVal outgoing As List(Of Action))
        Dim packetCount = Math.Min(session.MaxWindow, session.Packets - session.NextPacket + 1)
        session.WindowEnd = session.NextPacket + packetCount - 1
        outgoing.Add(CmFrame(session, CM_CTS, packetCount, session.NextPacket, 255, 255))
        SetDeadline(session, now + T2, ReasonT2)
    End Sub

    ' Starts each queued send whose originator/destination pair has no session running.
    Private Sub StartQueued(ByVal outgoing As List(Of Action))
        For Each session In sessions.ToArray()
            ' Iterates over a copy because Finish, reached through SendBamDue, removes entries. A
            ' session started earlier in this loop blocks later ones for the same pair.
            If Not session.Tx OrElse session.Started OrElse sessions.Exists(Function(x) x.Tx AndAlso x.Started AndAlso x.SA = session.SA AndAlso x.DA = session.DA) Then Continue For
            session.Started = True
            EnsureTimer()
            Dim now = clock.ElapsedMilliseconds
            If session.Bam Then
                ' The BAM announcement goes first and the first data packet waits one BamGap. With
                ' the override the gap is 0, so SendBamDue sends every packet and finishes here.
                outgoing.Add(CmFrame(session, CM_BAM, session.Size And &HFF, session.Size >> 8, session.Packets, 255))
                session.NextSend = now + BamGap()
                SendBamDue(session, now, outgoing)
            Else
                outgoing.Add(CmFrame(session, CM_RTS, session.Size And &HFF, session.Size >> 8, session.Packets, 255))
                ' After the RTS the sender waits up to T3 for the first CTS.
                SetDeadline(session, now + T3, ReasonT3)
            End If
        Next
    End Sub

    Private Shared Function BamGap() As Integer
        Return If(NetworkMgt.TpBamTimeOverrideProp, 0, BamMinGap)
    End Function

    Private Sub SendBamDue(ByVal session As Session, ByVal now As Long, ByVal outgoing As List(Of Action))
        ' Each send moves NextSend past now whenever the gap is above 0, so one packet leaves per
        ' call. With Tick every 10 ms, packets are spaced at least 50 ms apart.
        Do While session.NextPacket <= session.Packets AndAlso now >= session.NextSend
            outgoing.Add(DataFrame(session, session.NextPacket))
            session.NextPacket += 1
            session.NextSend = now + BamGap()
        Loop
        ' A BAM send has no acknowledgement; it completes once the last packet is queued.
        If session.NextPacket > session.Packets Then Finish(session, TPSessionStatus.Completed, 0, outgoing)
    End Sub

    Private Sub Abort(ByVal session As Session, ByVal reason As Integer, ByVal outgoing As List(Of Action))
        ' The stack's own timeout reasons (above 255) go on the bus as reason 3, while the event
        ' reports the original value. BAM sessions send no abort frame.
        If Not session.Bam Then outgoing.Add(CmFrame(session, CM_ABORT, If(reason > 255, ReasonTimeout, reason), 255, 255, 255))
        Finish(session, TPSessionStatus.Cancelled, reason, outgoing)
    End Sub

    Private Sub Finish(ByVal session As Session, ByVal status As TPSessionStatus, ByVal reason As Integer, ByVal outgoing As List(Of Action))
        ' Removing a session that was never added does nothing, yet the event is still raised.
        sessions.Remove(session)
        ' packetIndex is the next expected or next-to-send packet. A completed transfer reports
        ' Packets + 1.
        Dim info As New tpMsg With {.destAddr = If(session.Tx, session.DA, session.SA), .pgn = session.Pgn, .abortReason = reason, .packetIndex = session.NextPacket}
        Dim id = session.ID
        outgoing.Add(Sub() RaiseEvent TPSessionComplete(info, id, status))
        ' Ending a send lets the next queued send for the same pair start.
        If session.Tx Then StartQueued(outgoing)
    End Sub

    Private Shared Sub SetDeadline(ByVal session As Session, ByVal deadline As Long, ByVal reason As Integer)
        ' Each session has one pending timeout; a new deadline replaces the previous one and its
        ' reason.
        session.Deadline = deadline
        session.TimeoutReason = reason
    End Sub

    Private Function FindTx(ByVal own As Byte, ByVal partner As Byte) As Session
        ' Only started, non-BAM sends can match, so CTS, EOM and abort frames never reach a queued
        ' or BAM session.
        Return sessions.Find(Function(x) x.Tx AndAlso x.Started AndAlso Not x.Bam AndAlso x.SA = own AndAlso x.DA = partner)
    End Function

    Private Function FindRx(ByVal sa As Byte, ByVal da As Byte) As Session
        Return sessions.Find(Function(x) Not x.Tx AndAlso x.SA = sa AndAlso x.DA = da)
    End Function

    ' A TP.CM frame from this node's side of the session.
    Private Function CmFrame(ByVal session As Session, ByVal ctrl As Byte, ByVal b1 As Integer, ByVal b2 As Integer, ByVal b3 As Integer, ByVal b4 As Integer) As Action
        Dim data() As Byte = {ctrl, CByte(b1 And &HFF), CByte(b2 And &HFF), CByte(b3 And &HFF), CByte(b4 And &HFF),
                           CByte(session.Pgn And &HFF), CByte((session.Pgn >> 8) And &HFF), CByte((session.Pgn >> 16) And &HFF)}
        ' Addressed to the partner. A Tx session writes DA as destination and SA as source; an Rx
        ' session swaps them, replying from the address the originator used. The PGN goes in bytes
        ' 5-7, low byte first.
        Return MakeFrame(&HEC, If(session.Tx, session.DA, session.SA), If(session.Tx, session.SA, session.DA), data)
    End Function

    Private Function DataFrame(ByVal session As Session, ByVal packet As Integer) As Action
        Dim data(7) As Byte
        data(0) = CByte(packet)
        Array.Copy(session.Data, (packet - 1) * 7, data, 1, 7)
        ' Used only for sending, so the frame runs from SA to DA.
        Return MakeFrame(&HEB, session.DA, session.SA, data)
    End Function

    Private Function MakeFrame(ByVal pf As Integer, ByVal da As Byte, ByVal sa As Byte, ByVal data() As Byte) As Action
        Dim frame As New LongCANMsg(8, data)
        ' Priority 7 in bits 26-28: pf 0xEC, da 0x90 and sa 0x10 give 0x1CEC9010.
        frame.m_dwID = (7 << 26) Or (pf << 16) Or (CInt(da) << 8) Or sa
        frame.m_Network = net.Key
        Return Sub() net.SendFrame(frame)
    End Function

    Private Sub EnsureTimer()
        If timerRunning Then Return
        timerRunning = True
        ' A 10 ms period sets the resolution of the timeouts and of BAM pacing.
        timer.Change(10, 10)
    End Sub

    Private Sub StopTimer()
        timerRunning = False
        timer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    End Sub

    Private Sub Tick(ByVal state As Object)
        ' Exchange returns the old flag, so a second concurrent tick sees 1 and leaves.
        If System.Threading.Interlocked.Exchange(timerBusy, 1) = 1 Then Return
        Try
            Dim outgoing As New List(Of Action)
            SyncLock lockObj
                Dim now = clock.ElapsedMilliseconds
                For Each session In sessions.ToArray()
                    ' Skips a session removed by an earlier abort or completion in this same pass.
                    If Not sessions.Contains(session) Then Continue For
                    ' BAM sends are paced rather than timed out. Every other session is checked
                    ' against its deadline.
                    If session.Tx AndAlso session.Bam AndAlso session.Started Then
                        SendBamDue(session, now, outgoing)
                    ElseIf session.Deadline > 0 AndAlso now >= session.Deadline Then
                        Abort(session, session.TimeoutReason, outgoing)
                    End If
                Next
                ' The timer stops when idle and restarts through EnsureTimer on the next session.
                If sessions.Count = 0 Then StopTimer()
            End SyncLock
            Flush(outgoing)
        Catch
        Finally
            ' Clearing the flag in Finally lets later ticks run even after an exception.
            timerBusy = 0
        End Try
    End Sub

    ' Sends frames, delivers messages and raises events in order, outside the lock.
    Private Shared Sub Flush(ByVal outgoing As List(Of Action))
        ' Each action is isolated, so a throwing send or handler does not stop the later frames
        ' and events.
        For Each action In outgoing
            Try
                action()
            Catch
            End Try
        Next
    End Sub

    Private Shared Function GetByte(ByVal data() As Byte, ByVal i As Integer) As Integer
        ' Missing bytes read as 0, so short arrays decode as zero fields.
        If data Is Nothing OrElse i >= data.Length Then Return 0
        Return data(i)
    End Function

    Public Shared Function GetPGNFromTPCmdMsg(ByVal data() As Byte) As Integer
        ' Three bytes, low first: bytes 00 EF 00 give 0xEF00.
        Return GetByte(data, 5) Or (GetByte(data, 6) << 8) Or (GetByte(data, 7) << 16)
    End Function

    Public Shared Function GetNextPacketFromTPCTSMsg(ByVal data() As Byte) As Integer
        Return GetByte(data, 2)
    End Function

    Public Shared Function GetNumPacketsFromTPCTSMsg(ByVal data() As Byte) As Integer
        Return GetByte(data, 1)
    End Function

    Public Shared Function GetTotalPacketsFromTPRTSMsg(ByVal data() As Byte) As Integer
        Return GetByte(data, 3)
    End Function

    Public Shared Function GetTotalBytesFromTPRTSMsg(ByVal data() As Byte) As Integer
        ' Two bytes, low first: 0x14 0x00 gives 20.
        Return GetByte(data, 1) Or (GetByte(data, 2) << 8)
    End Function

    ''' <summary>
    ''' Index 0 is the text for reason 255; indexes 1-9 match the reason codes.
    ''' </summary>
    Private Shared ReadOnly abortTexts() As String = {"Not specified", "Already in one or more connection managed sessions",
        "System resources were needed for another task", "Timeout", "CTS received while a data transfer was in progress",
        "Maximum retransmit request limit reached", "Unexpected data transfer packet", "Bad sequence number",
        "Duplicate sequence number", "Total message size is greater than 1785 bytes"}

    Public Shared Function GetAbortDescriptionFromTPCmdMsg(ByVal data() As Byte) As String
        Dim reason = GetByte(data, 1)
        ' Reason 3 gives "Timeout" and 255 gives "Not specified"; 0 or 10 give "Reserved (0)" or
        ' "Reserved (10)".
        If reason >= 1 AndAlso reason <= 9 Then Return abortTexts(reason)
        Return If(reason = 255, abortTexts(0), "Reserved (" & reason & ")")
    End Function

    Public Shared Function GetDetailedAbortDescriptionFromTP(ByVal reason As Integer) As String
        Select Case reason
            Case ReasonT1 : Return "Timeout T1: no data packet within 750 ms of the previous one. "
            Case ReasonT2 : Return "Timeout T2: no data packet within 1250 ms of the CTS. "
            Case ReasonT3 : Return "Timeout T3: no CTS or end-of-message acknowledgement within 1250 ms. "
            Case ReasonT4 : Return "Timeout T4: no CTS within 1050 ms of a hold (CTS for 0 packets). "
        End Select
        ' Other reasons are decoded from their low byte. Reason 5 gives "Connection abort reason
        ' 5: Maximum retransmit request limit reached. ".
        Return "Connection abort reason " & reason & ": " & GetAbortDescriptionFromTPCmdMsg({0, CByte(reason And &HFF)}) & ". "
    End Function
End Class
