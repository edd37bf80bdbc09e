Imports LongCanMsgLib

''' <summary>
''' NMEA 2000 fast-packet reassembly for the PGNs added to the fast-packet table: byte 0 of each
''' frame holds the sequence counter (bits 5-7) and frame counter (bits 0-4); frame 0 carries the
''' total length in byte 1 and 6 data bytes, the other frames 7; at most 223 bytes.
''' </summary>
Partial Public Class FastPacketProtocol

    ''' <summary>
    ''' A fast packet carries 6 bytes in frame 0 and 7 in each of frames 1-31, so 6 + 31 × 7 = 223
    ''' is the most that the 5-bit frame counter can address.
    ''' </summary>
    Private Const MaxBytes As Integer = 223

    ''' <summary>
    ''' Holds the partial transfer of one sender and PGN. Seq is the 3-bit sequence counter from
    ''' frame 0, NextFrame is the frame counter the next frame must carry, and Count is the number
    ''' of bytes stored so far in Data, whose length is the announced total.
    ''' </summary>
    Private Class Session
        Public Seq As Integer
        Public NextFrame As Integer
        Public Count As Integer
        Public Data() As Byte
    End Class

    ''' <summary>An optional debug trace file.</summary>
    Friend Class DebugLog
        Private writer As IO.StreamWriter

        ''' <summary>
        ''' Closes any file already open, then reopens the file in append mode with AutoFlush so
        ''' each line reaches disk at once. A null or empty path leaves logging off, and any I/O
        ''' failure is swallowed the same way.
        ''' </summary>
        Friend Sub Open(ByVal path As String)
            SyncLock Me
                Try
                    If writer IsNot Nothing Then writer.Dispose()
                Catch
                End Try
                writer = Nothing
                If String.IsNullOrEmpty(path) Then Return
                Try
                    Dim dir = IO.Path.GetDirectoryName(path)
                    If dir <> "" Then IO.Directory.CreateDirectory(dir)
                    writer = New IO.StreamWriter(path, True) With {.AutoFlush = True}
                Catch
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Does nothing while no file is open, so a trace call costs only the lock when logging is
        ''' off. Each line gets a millisecond time-of-day prefix.
        ''' </summary>
        Friend Sub Write(ByVal text As String)
            SyncLock Me
                If writer Is Nothing Then Return
                Try
                    writer.WriteLine(Now.ToString("HH:mm:ss.fff") & " " & text)
                Catch
                End Try
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' fpPGNs and sessions are only read or changed under lockObj. The log has its own lock.
    ''' </summary>
    Private Shared ReadOnly fpPGNs As New HashSet(Of Integer)
    Private Shared ReadOnly sessions As New Dictionary(Of String, Session)
    Private Shared ReadOnly lockObj As New Object
    Private Shared ReadOnly log As New DebugLog

    ''' <summary>
    ''' Adding a PGN twice has no effect because the table is a set.
    ''' </summary>
    Public Shared WriteOnly Property AddPGNToFastPacketTable As Integer
        Set(ByVal value As Integer)
            SyncLock lockObj
                fpPGNs.Add(value)
            End SyncLock
        End Set
    End Property

    Public Shared Sub EnableDebugLogFile(Optional ByVal path As String = Nothing)
        log.Open(path)
    End Sub

    ''' <summary>The reassembled message when this frame completes one, else Nothing.</summary>
    Friend Shared Function ProcessFrame(ByVal frame As LongCANMsg) As LongCANMsg
        ' Standard-ID frames, and frames too short to hold both the counter byte and the length
        ' byte, are passed over.
        If frame Is Nothing OrElse frame.m_idType <> LongCANMsg.IDTypeEnum.Extended OrElse frame.m_bDLC < 2 Then Return Nothing
        Dim pgn = frame.GetPGN()
        Dim d = frame.m_bData
        Dim dlc = Math.Min(frame.m_bDLC, 8)
        ' Byte 0 splits into the frame counter (low 5 bits) and the sequence counter (top 3 bits).
        ' For example, 0x42 gives frame 2, sequence 2.
        Dim frameNo = d(0) And &H1F, seq = d(0) >> 5
        SyncLock lockObj
            If Not fpPGNs.Contains(pgn) Then Return Nothing
            ' Sessions are keyed by network, source address (low byte of the ID) and PGN, so
            ' different senders can interleave transfers of the same PGN.
            Dim key = If(frame.m_Network, "").ToString() & "/" & (frame.m_dwID And &HFF) & "/" & pgn
            Dim trace = Hex(frame.m_dwID).PadLeft(8, "0"c) & " seq " & seq & " frame " & frameNo & ": "
            Dim s As Session = Nothing
            sessions.TryGetValue(key, s)
            Dim first = 1
            If frameNo = 0 Then
                If s IsNot Nothing Then log.Write(trace & "restart, " & s.Count & " of " & s.Data.Length & " bytes dropped")
                sessions.Remove(key)
                ' The old session is already removed at this point, so an invalid length also ends
                ' whatever transfer was in progress.
                If d(1) = 0 OrElse d(1) > MaxBytes Then
                    log.Write(trace & "invalid length " & d(1))
                    Return Nothing
                End If
                s = New Session With {.Seq = seq}
                ' ReDim takes the upper bound, so the array holds exactly the announced length.
                ReDim s.Data(d(1) - 1)
                sessions(key) = s
                first = 2
            ElseIf s Is Nothing OrElse s.Seq <> seq OrElse s.NextFrame <> frameNo Then
                log.Write(trace & If(s Is Nothing, "no frame 0", "expected seq " & s.Seq & " frame " & s.NextFrame) & ", dropped")
                sessions.Remove(key)
                Return Nothing
            End If
            ' With a length of 20, frame 0 stores data bytes 2-7 (6 bytes), and frames 1 and 2
            ' store 7 each, reaching 20. Padding past the announced length in the last frame is
            ' skipped by the Count check.
            For i = first To dlc - 1
                If s.Count = s.Data.Length Then Exit For
                s.Data(s.Count) = d(i)
                s.Count += 1
            Next
            s.NextFrame += 1
            If s.Count < s.Data.Length Then
                log.Write(trace & s.Count & " of " & s.Data.Length & " bytes")
                Return Nothing
            End If
            sessions.Remove(key)
            log.Write(trace & "complete, " & s.Count & " bytes")
            ' The result takes its ID type, ID, timestamp and network from the final frame.
            Dim m As New LongCANMsg(s.Count, s.Data, frame.m_idType)
            m.m_dwID = frame.m_dwID
            m.m_dblTime = frame.m_dblTime
            m.m_Network = frame.m_Network
            Return m
        End SyncLock
    End Function
End Class
