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
        Public NextPacket As Integer = 1
        Public WindowEnd As Integer
        Public MaxWindow As Integer = 255
        Public HighestSent As Integer
        Public Retransmits As Integer
        Public Started As Boolean
        Public Deadline As Long
        Public TimeoutReason As Integer
        Public NextSend As Long
        Public LastTime As Double
        Public Note As String = ""
    End Class

    Private ReadOnly net As Network
    Private ReadOnly sessions As New List(Of Session)
    Private ReadOnly lockObj As New Object
    Private ReadOnly timer As System.Threading.Timer
    Private timerBusy As Integer
    Private timerRunning As Boolean
    Private Shared lastID As Integer
    Private Shared ReadOnly clock As Stopwatch = Stopwatch.StartNew()

    Friend Sub New(ByVal net As Network)
        Me.net = net
        timer = New System.Threading.Timer(AddressOf Tick, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Starts sending a message of 9 to 1785 bytes; returns the session ID reported by TPSessionComplete.</summary>
    Friend Function SendMessage(ByVal msg As LongCANMsg) As Integer
        Dim ob As New List(Of Action)
        Dim s As New Session With {.ID = System.Threading.Interlocked.Increment(lastID), .Tx = True,
            .SA = CByte(msg.m_dwID And &HFF), .DA = msg.GetDestAddress(), .Pgn = msg.GetPGN(), .Size = msg.m_bDLC}
        s.Bam = s.DA = 255
        SyncLock lockObj
            If s.Size < 9 OrElse s.Size > MaxBytes Then
                Finish(s, TPSessionStatus.Cancelled, 9, ob)
            Else
                s.Packets = (s.Size + 6) \ 7
                ReDim s.Data(s.Packets * 7 - 1)
                For i = 0 To s.Data.Length - 1
                    s.Data(i) = If(i < s.Size AndAlso msg.m_bData IsNot Nothing AndAlso i < msg.m_bData.Length, msg.m_bData(i), CByte(255))
                Next
                sessions.Add(s)
                StartQueued(ob)
            End If
        End SyncLock
        Flush(ob)
        Return s.ID
    End Function

    ''' <summary>Handles a received TP.CM or TP.DT frame; True when the frame is one.</summary>
    Friend Function ProcessRxFrame(ByVal frame As LongCANMsg) As Boolean
        If frame Is Nothing OrElse frame.m_idType <> LongCANMsg.IDTypeEnum.Extended Then Return False
        Dim pf = (frame.m_dwID >> 16) And &H3FF
        If pf <> &HEC AndAlso pf <> &HEB Then Return False
        If frame.m_bData Is Nothing OrElse frame.m_bData.Length < 8 Then Return True
        Dim da = CByte((frame.m_dwID >> 8) And &HFF), sa = CByte(frame.m_dwID And &HFF)
        Dim ob As New List(Of Action)
        SyncLock lockObj
            If da = 255 OrElse da = net.MyAddress OrElse sessions.Exists(Function(x) x.Tx AndAlso x.SA = da) Then
                If pf = &HEB Then RxData(frame, sa, da, ob) Else RxCommand(frame, sa, da, ob)
            End If
        End SyncLock
        Flush(ob)
        Return True
    End Function

    ''' <summary>Drops every session without reporting it.</summary>
    Friend Sub Reset()
        SyncLock lockObj
            sessions.Clear()
            StopTimer()
        End SyncLock
    End Sub

    Private Sub RxCommand(ByVal frame As LongCANMsg, ByVal sa As Byte, ByVal da As Byte, ByVal ob As List(Of Action))
        Dim d = frame.m_bData
        Dim now = clock.ElapsedMilliseconds
        Dim s As Session
        Select Case d(0)
            Case CM_RTS, CM_BAM
                If (d(0) = CM_BAM) <> (da = 255) Then Return
                s = FindRx(sa, da)
                If s IsNot Nothing Then Finish(s, TPSessionStatus.Unknown, 0, ob)
                s = New Session With {.ID = System.Threading.Interlocked.Increment(lastID), .Bam = da = 255, .SA = sa, .DA = da,
                    .Pgn = GetPGNFromTPCmdMsg(d), .Priority = (frame.m_dwID >> 26) And 7, .Size = GetTotalBytesFromTPRTSMsg(d),
                    .LastTime = frame.m_dblTime}
                If s.Size = 0 Then Return
                s.Packets = (s.Size + 6) \ 7
                If s.Packets <> GetTotalPacketsFromTPRTSMsg(d) Then
                    s.Note &= "TP: " & GetTotalPacketsFromTPRTSMsg(d) & " packets announced for " & s.Size & " bytes. "
                End If
                If s.Size > MaxBytes Then
                    If Not s.Bam Then Abort(s, 9, ob)
                    Return
                End If
                If d(4) > 0 Then s.MaxWindow = d(4)
                ReDim s.Data(s.Packets * 7 - 1)
                sessions.Add(s)
                EnsureTimer()
                If s.Bam Then
                    SetDeadline(s, now + T1, ReasonT1)
                Else
                    SendCts(s, now, ob)
                End If
            Case CM_CTS
                s = FindTx(da, sa)
                If s Is Nothing Then Return
                Dim n = GetNumPacketsFromTPCTSMsg(d), nxt = GetNextPacketFromTPCTSMsg(d)
                If n = 0 Then
                    SetDeadline(s, now + T4, ReasonT4)
                    Return
                End If
                If nxt < 1 OrElse nxt > s.Packets Then Return
                If nxt <= s.HighestSent Then
                    s.Retransmits += 1
                    If s.Retransmits > MaxRetransmits Then
                        Abort(s, 5, ob)
                        Return
                    End If
                End If
                Dim last = Math.Min(s.Packets, nxt + n - 1)
                For p = nxt To last
                    ob.Add(DataFrame(s, p))
                Next
                s.HighestSent = Math.Max(s.HighestSent, last)
                s.NextPacket = last + 1
                SetDeadline(s, now + T3, ReasonT3)
            Case CM_EOM
                s = FindTx(da, sa)
                If s IsNot Nothing Then Finish(s, TPSessionStatus.Completed, 0, ob)
            Case CM_ABORT
                s = FindTx(da, sa)
                If s Is Nothing Then s = FindRx(sa, da)
                If s IsNot Nothing AndAlso Not s.Bam Then Finish(s, TPSessionStatus.Aborted, d(1), ob)
        End Select
    End Sub

    Private Sub RxData(ByVal frame As LongCANMsg, ByVal sa As Byte, ByVal da As Byte, ByVal ob As List(Of Action))
        Dim s = FindRx(sa, da)
        If s Is Nothing Then Return
        Dim d = frame.m_bData
        Dim seq As Integer = d(0)
        If s.Bam AndAlso Not NetworkMgt.TpBamTimeOverrideProp Then
            Dim gap = (frame.m_dblTime - s.LastTime) * 1000
            If gap < BamMinGap OrElse gap > Tr Then
                s.Note &= "BAM packet " & seq & " came " & Math.Round(gap) & " ms after the previous frame (50-200 ms). "
            End If
        End If
        s.LastTime = frame.m_dblTime
        If seq < s.NextPacket Then
            s.Note &= "TP: duplicate packet " & seq & " ignored. "
            Return
        ElseIf seq <> s.NextPacket Then
            s.Note &= "TP: packet " & seq & " received, " & s.NextPacket & " expected. "
            Abort(s, 7, ob)
            Return
        End If
        Array.Copy(d, 1, s.Data, (seq - 1) * 7, 7)
        s.NextPacket += 1
        Dim now = clock.ElapsedMilliseconds
        If s.NextPacket > s.Packets Then
            If Not s.Bam Then ob.Add(CmFrame(s, CM_EOM, s.Size And &HFF, s.Size >> 8, s.Packets, 255))
            Dim m As New LongCANMsg(s.Size)
            Array.Copy(s.Data, m.m_bData, s.Size)
            m.m_dwID = (s.Priority << 26) Or (s.Pgn << 8) Or s.SA
            If ((s.Pgn >> 8) And &HFF) < 240 Then m.m_dwID = m.m_dwID And Not &HFF00 Or (CInt(s.DA) << 8)
            m.m_dblTime = frame.m_dblTime
            m.m_Network = frame.m_Network
            m.MyEString = s.Note
            ob.Add(Sub() net.DeliverMessage(m))
            Finish(s, TPSessionStatus.Completed, 0, ob)
        ElseIf Not s.Bam AndAlso s.NextPacket > s.WindowEnd Then
            SendCts(s, now, ob)
        Else
            SetDeadline(s, now + T1, ReasonT1)
        End If
    End Sub

    Private Sub SendCts(ByVal s As Session, ByVal now As Long, ByVal ob As List(Of Action))
        Dim n = Math.Min(s.MaxWindow, s.Packets - s.NextPacket + 1)
        s.WindowEnd = s.NextPacket + n - 1
        ob.Add(CmFrame(s, CM_CTS, n, s.NextPacket, 255, 255))
        SetDeadline(s, now + T2, ReasonT2)
    End Sub

    ' Starts each queued send whose originator/destination pair has no session running.
    Private Sub StartQueued(ByVal ob As List(Of Action))
        For Each s In sessions.ToArray()
            If Not s.Tx OrElse s.Started OrElse sessions.Exists(Function(x) x.Tx AndAlso x.Started AndAlso x.SA = s.SA AndAlso x.DA = s.DA) Then Continue For
            s.Started = True
            EnsureTimer()
            Dim now = clock.ElapsedMilliseconds
            If s.Bam Then
                ob.Add(CmFrame(s, CM_BAM, s.Size And &HFF, s.Size >> 8, s.Packets, 255))
                s.NextSend = now + BamGap()
                SendBamDue(s, now, ob)
            Else
                ob.Add(CmFrame(s, CM_RTS, s.Size And &HFF, s.Size >> 8, s.Packets, 255))
                SetDeadline(s, now + T3, ReasonT3)
            End If
        Next
    End Sub

    Private Shared Function BamGap() As Integer
        Return If(NetworkMgt.TpBamTimeOverrideProp, 0, BamMinGap)
    End Function

    Private Sub SendBamDue(ByVal s As Session, ByVal now As Long, ByVal ob As List(Of Action))
        Do While s.NextPacket <= s.Packets AndAlso now >= s.NextSend
            ob.Add(DataFrame(s, s.NextPacket))
            s.NextPacket += 1
            s.NextSend = now + BamGap()
        Loop
        If s.NextPacket > s.Packets Then Finish(s, TPSessionStatus.Completed, 0, ob)
    End Sub

    Private Sub Abort(ByVal s As Session, ByVal reason As Integer, ByVal ob As List(Of Action))
        If Not s.Bam Then ob.Add(CmFrame(s, CM_ABORT, If(reason > 255, ReasonTimeout, reason), 255, 255, 255))
        Finish(s, TPSessionStatus.Cancelled, reason, ob)
    End Sub

    Private Sub Finish(ByVal s As Session, ByVal status As TPSessionStatus, ByVal reason As Integer, ByVal ob As List(Of Action))
        sessions.Remove(s)
        Dim info As New tpMsg With {.destAddr = If(s.Tx, s.DA, s.SA), .pgn = s.Pgn, .abortReason = reason, .packetIndex = s.NextPacket}
        Dim id = s.ID
        ob.Add(Sub() RaiseEvent TPSessionComplete(info, id, status))
        If s.Tx Then StartQueued(ob)
    End Sub

    Private Shared Sub SetDeadline(ByVal s As Session, ByVal deadline As Long, ByVal reason As Integer)
        s.Deadline = deadline
        s.TimeoutReason = reason
    End Sub

    Private Function FindTx(ByVal own As Byte, ByVal partner As Byte) As Session
        Return sessions.Find(Function(x) x.Tx AndAlso x.Started AndAlso Not x.Bam AndAlso x.SA = own AndAlso x.DA = partner)
    End Function

    Private Function FindRx(ByVal sa As Byte, ByVal da As Byte) As Session
        Return sessions.Find(Function(x) Not x.Tx AndAlso x.SA = sa AndAlso x.DA = da)
    End Function

    ' A TP.CM frame from this node's side of the session.
    Private Function CmFrame(ByVal s As Session, ByVal ctrl As Byte, ByVal b1 As Integer, ByVal b2 As Integer, ByVal b3 As Integer, ByVal b4 As Integer) As Action
        Dim d() As Byte = {ctrl, CByte(b1 And &HFF), CByte(b2 And &HFF), CByte(b3 And &HFF), CByte(b4 And &HFF),
                           CByte(s.Pgn And &HFF), CByte((s.Pgn >> 8) And &HFF), CByte((s.Pgn >> 16) And &HFF)}
        Return MakeFrame(&HEC, If(s.Tx, s.DA, s.SA), If(s.Tx, s.SA, s.DA), d)
    End Function

    Private Function DataFrame(ByVal s As Session, ByVal packet As Integer) As Action
        Dim d(7) As Byte
        d(0) = CByte(packet)
        Array.Copy(s.Data, (packet - 1) * 7, d, 1, 7)
        Return MakeFrame(&HEB, s.DA, s.SA, d)
    End Function

    Private Function MakeFrame(ByVal pf As Integer, ByVal da As Byte, ByVal sa As Byte, ByVal d() As Byte) As Action
        Dim f As New LongCANMsg(8, d)
        f.m_dwID = (7 << 26) Or (pf << 16) Or (CInt(da) << 8) Or sa
        f.m_Network = net.Key
        Return Sub() net.SendFrame(f)
    End Function

    Private Sub EnsureTimer()
        If timerRunning Then Return
        timerRunning = True
        timer.Change(10, 10)
    End Sub

    Private Sub StopTimer()
        timerRunning = False
        timer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    End Sub

    Private Sub Tick(ByVal state As Object)
        If System.Threading.Interlocked.Exchange(timerBusy, 1) = 1 Then Return
        Try
            Dim ob As New List(Of Action)
            SyncLock lockObj
                Dim now = clock.ElapsedMilliseconds
                For Each s In sessions.ToArray()
                    If Not sessions.Contains(s) Then Continue For
                    If s.Tx AndAlso s.Bam AndAlso s.Started Then
                        SendBamDue(s, now, ob)
                    ElseIf s.Deadline > 0 AndAlso now >= s.Deadline Then
                        Abort(s, s.TimeoutReason, ob)
                    End If
                Next
                If sessions.Count = 0 Then StopTimer()
            End SyncLock
            Flush(ob)
        Catch
        Finally
            timerBusy = 0
        End Try
    End Sub

    ' Sends frames, delivers messages and raises events in order, outside the lock.
    Private Shared Sub Flush(ByVal ob As List(Of Action))
        For Each a In ob
            Try
                a()
            Catch
            End Try
        Next
    End Sub

    Private Shared Function B(ByVal data() As Byte, ByVal i As Integer) As Integer
        If data Is Nothing OrElse i >= data.Length Then Return 0
        Return data(i)
    End Function

    Public Shared Function GetPGNFromTPCmdMsg(ByVal data() As Byte) As Integer
        Return B(data, 5) Or (B(data, 6) << 8) Or (B(data, 7) << 16)
    End Function

    Public Shared Function GetNextPacketFromTPCTSMsg(ByVal data() As Byte) As Integer
        Return B(data, 2)
    End Function

    Public Shared Function GetNumPacketsFromTPCTSMsg(ByVal data() As Byte) As Integer
        Return B(data, 1)
    End Function

    Public Shared Function GetTotalPacketsFromTPRTSMsg(ByVal data() As Byte) As Integer
        Return B(data, 3)
    End Function

    Public Shared Function GetTotalBytesFromTPRTSMsg(ByVal data() As Byte) As Integer
        Return B(data, 1) Or (B(data, 2) << 8)
    End Function

    Private Shared ReadOnly abortTexts() As String = {"Not specified", "Already in one or more connection managed sessions",
        "System resources were needed for another task", "Timeout", "CTS received while a data transfer was in progress",
        "Maximum retransmit request limit reached", "Unexpected data transfer packet", "Bad sequence number",
        "Duplicate sequence number", "Total message size is greater than 1785 bytes"}

    Public Shared Function GetAbortDescriptionFromTPCmdMsg(ByVal data() As Byte) As String
        Dim r = B(data, 1)
        If r >= 1 AndAlso r <= 9 Then Return abortTexts(r)
        Return If(r = 255, abortTexts(0), "Reserved (" & r & ")")
    End Function

    Public Shared Function GetDetailedAbortDescriptionFromTP(ByVal reason As Integer) As String
        Select Case reason
            Case ReasonT1 : Return "Timeout T1: no data packet within 750 ms of the previous one. "
            Case ReasonT2 : Return "Timeout T2: no data packet within 1250 ms of the CTS. "
            Case ReasonT3 : Return "Timeout T3: no CTS or end-of-message acknowledgement within 1250 ms. "
            Case ReasonT4 : Return "Timeout T4: no CTS within 1050 ms of a hold (CTS for 0 packets). "
        End Select
        Return "Connection abort reason " & reason & ": " & GetAbortDescriptionFromTPCmdMsg({0, CByte(reason And &HFF)}) & ". "
    End Function
End Class
