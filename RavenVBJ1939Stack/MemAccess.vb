''' <summary>
''' J1939-73 memory access to one ECU: DM14 requests from the tool, DM15 responses and DM16 data
''' from the ECU (or DM16 data from the tool for writes). Sessions run one after another in the
''' order they were queued, on a worker thread of this instance, so every callback arrives after
''' InitializeMAReqSession has returned its ID.
''' </summary>
Partial Public Class MemAccess

    Public Structure MARequestStruct
        Public command As MACommandByteEnum
        Public pointerType As MAPointerType
        ''' <summary>Low 24 bits of the address (direct) or the object index (spatial).</summary>
        Public pointer As Integer
        ''' <summary>Top byte of a direct address, or the space of a spatial one.</summary>
        Public pointerExtension As Byte
        Public lengthRequested As Integer
        Public address As Integer
    End Structure

    ''' <summary>The DM14 command field.</summary>
    Public Enum MACommandByteEnum
        ERASE_SECTORS = 0
        SET_READ = 1
        READ_KEY_WORD_FOR_2_BYTES = 1
        SET_WRITE = 2
        WriteSync = 2
        OPERATION_COMPLETED = 4
        BOOTLOAD = 6
        EDCP_GENERATION = 7
    End Enum

    ''' <summary>The DM14 pointer-type bit.</summary>
    Public Enum MAPointerType
        DIRECT = 0
        PHYSICAL_CONSTANT_ADDRESS = 0
        Hex = 0
        SPATIAL = 1
    End Enum

    ''' <summary>
    ''' The two "finished" names are one value, as are the two failure names: a timeout is
    ''' reported as MA_FAIL_REQ.
    ''' </summary>
    Public Enum MAOpStatus
        SUCCESS_FINISHED = 0
        MA_OK_MSG_FULL_CONTENT_AVAILABLE = 0
        MA_OK_PARTIAL_CONTENT = 1
        MA_FAIL_REQ = 2
        Timeout = 2
    End Enum

    ''' <summary>
    ''' Raised once per transferred chunk: info holds that chunk's address and length, data its
    ''' bytes. Intermediate chunks carry MA_OK_PARTIAL_CONTENT, the last one of the session
    ''' SUCCESS_FINISHED; a failure ends the session with MA_FAIL_REQ and no data.
    ''' </summary>
    Public Event MemAccessOPComplete(ByRef info As MARequestStruct, ByRef data() As Byte, ByVal ID As Integer, ByVal status As MAOpStatus)

    Friend Delegate Sub MACallback(ByRef info As MARequestStruct, ByRef data() As Byte, ByVal ID As Integer, ByVal status As MAOpStatus)

    ''' <summary>One DM14 request of a session.</summary>
    Friend Class MAJob
        Public req As MARequestStruct
        Public data() As Byte
        Public dataOffset As Integer
        Public timeoutMs As Integer
        Friend id As Integer
        Friend net As Network
        Friend last As Boolean
        Friend callback As MACallback
    End Class

    Private Enum Stage
        WaitProceed
        WaitData
        WaitDone
    End Enum

    Private Const PGN_DM16 As Integer = &HD700
    Private Const PGN_DM15 As Integer = &HD800
    Private Const PGN_DM14 As Integer = &HD900
    ''' <summary>A DM16 holds its byte count plus data within the 1785 bytes of the transport protocol.</summary>
    Friend Const MAX_CHUNK As Integer = 1784

    Private Shared lastID As Integer
    Private ReadOnly ecu As ECUPartner
    Private ReadOnly sync As New Object
    Private ReadOnly jobs As New Queue(Of MAJob)
    Private ReadOnly rx As New Queue(Of LongCanMsgLib.LongCANMsg)
    Private running As Boolean

    ' State of the job in progress, used by the worker thread only.
    Private cur As MAJob
    Private curStage As Stage
    Private deadline As Integer
    Private done As Integer
    Private chunkLen As Integer

    Friend Sub New(ByVal ecu As ECUPartner)
        Me.ecu = ecu
    End Sub

    Public Function InitializeMAReqSession(ByVal req As MARequestStruct, ByVal timeoutMs As Integer, ByVal data() As Byte, ByVal net As Network, ByVal userState As Object) As Integer
        Return InitializeMAReqSession(New List(Of MARequestStruct) From {req}, timeoutMs, data, net, userState)
    End Function

    ''' <summary>
    ''' Queues the requests as one session under one ID. Write requests take consecutive slices
    ''' of data; net Nothing means the ECU's own network.
    ''' </summary>
    Public Function InitializeMAReqSession(ByVal reqs As List(Of MARequestStruct), ByVal timeoutMs As Integer, ByVal data() As Byte, ByVal net As Network, ByVal userState As Object) As Integer
        Dim list As New List(Of MAJob)
        Dim offset As Integer = 0
        For Each r As MARequestStruct In reqs
            list.Add(New MAJob With {.req = r, .data = data, .dataOffset = offset, .timeoutMs = timeoutMs})
            If r.command = MACommandByteEnum.SET_WRITE Then offset += r.lengthRequested
        Next
        Return QueueSession(list, net, Nothing)
    End Function

    ''' <summary>Queues a session whose results go to callback instead of MemAccessOPComplete.</summary>
    Friend Function QueueSession(ByVal list As List(Of MAJob), ByVal net As Network, ByVal callback As MACallback) As Integer
        Dim id As Integer = Threading.Interlocked.Increment(lastID)
        If net Is Nothing Then net = ecu.Parent
        SyncLock sync
            For i As Integer = 0 To list.Count - 1
                list(i).id = id
                list(i).net = net
                list(i).last = (i = list.Count - 1)
                list(i).callback = callback
                jobs.Enqueue(list(i))
            Next
            If Not running AndAlso jobs.Count > 0 Then
                running = True
                Dim t As New Threading.Thread(AddressOf Run) With {.IsBackground = True, .Name = "MemAccess " & ecu.address}
                t.Start()
            End If
        End SyncLock
        Return id
    End Function

    ''' <summary>Takes a DM15 or DM16 from this ECU.</summary>
    Friend Sub ProcessRx(ByVal msg As LongCanMsgLib.LongCANMsg)
        SyncLock sync
            If Not running Then Return
            Dim copy As LongCanMsgLib.LongCANMsg = Nothing
            LongCanMsgLib.LongCANMsg.CopyMsg(copy, msg)
            rx.Enqueue(copy)
            Threading.Monitor.PulseAll(sync)
        End SyncLock
    End Sub

    Private Sub Run()
        Do
            Dim msg As LongCanMsgLib.LongCANMsg = Nothing
            Dim starting As Boolean = False
            SyncLock sync
                If cur Is Nothing Then
                    If jobs.Count = 0 Then
                        running = False
                        Return
                    End If
                    cur = jobs.Dequeue()
                    rx.Clear()
                    starting = True
                Else
                    If rx.Count = 0 AndAlso deadline - Environment.TickCount > 0 Then Threading.Monitor.Wait(sync, Math.Max(1, deadline - Environment.TickCount))
                    If rx.Count > 0 Then msg = rx.Dequeue()
                End If
            End SyncLock
            If starting Then
                done = 0
                SendRequest()
            ElseIf msg IsNot Nothing Then
                HandleRx(msg)
            ElseIf deadline - Environment.TickCount <= 0 Then
                FailJob()
            End If
        Loop
    End Sub

    Private ReadOnly Property IsTransfer As Boolean
        Get
            Return cur.req.command = MACommandByteEnum.SET_READ OrElse cur.req.command = MACommandByteEnum.SET_WRITE
        End Get
    End Property

    ''' <summary>The request with pointer and length of the current chunk.</summary>
    Private Function ChunkInfo() As MARequestStruct
        Dim info As MARequestStruct = cur.req
        If cur.req.pointerType = MAPointerType.DIRECT Then
            Dim addr As Long = ((CLng(cur.req.pointerExtension) << 24) Or (cur.req.pointer And &HFFFFFF)) + done
            info.pointerExtension = CByte((addr >> 24) And &HFF)
            info.pointer = CInt(addr And &HFFFFFF)
        End If
        info.lengthRequested = chunkLen
        info.address = ecu.address
        Return info
    End Function

    Private Sub SendRequest()
        If IsTransfer Then
            chunkLen = Math.Min(cur.req.lengthRequested - done, MAX_CHUNK)
        Else
            chunkLen = cur.req.lengthRequested
        End If
        If cur.req.command = MACommandByteEnum.SET_WRITE AndAlso (cur.data Is Nothing OrElse cur.data.Length < cur.dataOffset + done + chunkLen) Then
            FailJob()
            Return
        End If
        curStage = Stage.WaitProceed
        Restart()
        SendDM14(cur.req.command)
    End Sub

    Private Sub Restart()
        deadline = Environment.TickCount + cur.timeoutMs
    End Sub

    Private Sub SendDM14(ByVal command As MACommandByteEnum)
        Dim info As MARequestStruct = ChunkInfo()
        Dim d(7) As Byte
        d(0) = CByte(chunkLen And &HFF)
        d(1) = CByte((((chunkLen >> 8) And 7) << 5) Or ((CInt(info.pointerType) And 1) << 4) Or ((CInt(command) And 7) << 1) Or 1)
        d(2) = CByte(info.pointer And &HFF)
        d(3) = CByte((info.pointer >> 8) And &HFF)
        d(4) = CByte((info.pointer >> 16) And &HFF)
        d(5) = info.pointerExtension
        d(6) = &HFF
        d(7) = &HFF
        Send(PGN_DM14, 6, d)
    End Sub

    Private Sub Send(ByVal pgn As Integer, ByVal priority As Integer, ByVal data() As Byte)
        Dim msg As New LongCanMsgLib.LongCANMsg(data.Length, data)
        msg.m_dwID = (priority << 26) Or (pgn << 8) Or ((ecu.address And &HFF) << 8) Or cur.net.MyAddress
        NetworkMgt.TxMsgHandler(msg, ecu, cur.net)
    End Sub

    Private Sub HandleRx(ByVal msg As LongCanMsgLib.LongCANMsg)
        Dim da As Byte = msg.GetDestAddress()
        If da <> cur.net.MyAddress AndAlso da <> 255 Then Return
        Dim d() As Byte = msg.m_bData
        If msg.GetPGN() = PGN_DM15 Then
            Select Case (d(1) >> 1) And 7
                Case 0 ' Proceed
                    If curStage <> Stage.WaitProceed Then Return
                    Restart()
                    Select Case cur.req.command
                        Case MACommandByteEnum.SET_READ
                            curStage = Stage.WaitData
                        Case MACommandByteEnum.SET_WRITE
                            Dim allowed As Integer = GetRequestLength(d)
                            If allowed > 0 AndAlso allowed < chunkLen Then chunkLen = allowed
                            SendDM16()
                            curStage = Stage.WaitDone
                        Case MACommandByteEnum.BOOTLOAD
                            ' The ECU restarts into its boot loader and reports nothing more.
                            ChunkDone(New Byte() {})
                        Case Else
                            curStage = Stage.WaitDone
                    End Select
                Case 1 ' Busy
                    Restart()
                Case 4 ' Operation Completed
                    If curStage <> Stage.WaitDone Then Return
                    If cur.req.command = MACommandByteEnum.SET_WRITE Then
                        ChunkDone(Slice(cur.data, cur.dataOffset + done, chunkLen))
                    ElseIf cur.req.command = MACommandByteEnum.EDCP_GENERATION Then
                        ChunkDone(Slice(d, 2, 4))
                    Else
                        ChunkDone(New Byte() {})
                    End If
                Case 5 ' Operation Failed
                    FailJob()
            End Select
        ElseIf msg.GetPGN() = PGN_DM16 AndAlso curStage = Stage.WaitData Then
            Dim n As Integer = Math.Max(0, msg.m_bDLC - 1)
            If d(0) < 255 Then n = Math.Min(n, d(0))
            If n = 0 Then
                FailJob()
                Return
            End If
            chunkLen = n
            ChunkDone(Slice(d, 1, n))
        End If
    End Sub

    Private Sub SendDM16()
        Dim d() As Byte
        If chunkLen <= 7 Then
            d = New Byte() {CByte(chunkLen), &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}
        Else
            ReDim d(chunkLen)
            d(0) = CByte(Math.Min(chunkLen, 255))
        End If
        Array.Copy(cur.data, cur.dataOffset + done, d, 1, chunkLen)
        Send(PGN_DM16, 7, d)
    End Sub

    Private Shared Function Slice(ByVal src() As Byte, ByVal start As Integer, ByVal count As Integer) As Byte()
        Dim r(count - 1) As Byte
        Array.Copy(src, start, r, 0, count)
        Return r
    End Function

    ''' <summary>Closes the chunk with DM14 Operation Completed, reports it and goes on.</summary>
    Private Sub ChunkDone(ByVal data() As Byte)
        SendDM14(MACommandByteEnum.OPERATION_COMPLETED)
        Dim info As MARequestStruct = ChunkInfo()
        done += chunkLen
        Dim finished As Boolean = Not IsTransfer OrElse done >= cur.req.lengthRequested OrElse cur.req.pointerType <> MAPointerType.DIRECT
        Report(cur, info, data, If(finished AndAlso cur.last, MAOpStatus.SUCCESS_FINISHED, MAOpStatus.MA_OK_PARTIAL_CONTENT))
        If finished Then cur = Nothing Else SendRequest()
    End Sub

    ''' <summary>Ends the session of the current job and drops its other queued requests.</summary>
    Private Sub FailJob()
        Dim info As MARequestStruct = ChunkInfo()
        info.lengthRequested = 0
        Dim job As MAJob = cur
        cur = Nothing
        SyncLock sync
            Dim others As MAJob() = jobs.ToArray()
            jobs.Clear()
            For Each j As MAJob In others
                If j.id <> job.id Then jobs.Enqueue(j)
            Next
        End SyncLock
        Report(job, info, New Byte() {}, MAOpStatus.MA_FAIL_REQ)
    End Sub

    Private Sub Report(ByVal job As MAJob, ByVal info As MARequestStruct, ByVal data() As Byte, ByVal status As MAOpStatus)
        ' A handler's exception must not end the worker thread, and with it the process.
        Try
            If job.callback IsNot Nothing Then
                job.callback(info, data, job.id, status)
            Else
                RaiseEvent MemAccessOPComplete(info, data, job.id, status)
            End If
        Catch ex As Exception
            Console.WriteLine("MemAccess handler: " & ex.Message)
        End Try
    End Sub

    Public Shared Function GetDM14Command(ByVal data() As Byte) As Integer
        Return (data(1) >> 1) And 7
    End Function

    Public Shared Function GetRequestLength(ByVal data() As Byte) As Integer
        Return data(0) Or ((CInt(data(1)) >> 5) << 8)
    End Function

    Public Shared Function GetDM14RequestString(ByVal data() As Byte) As String
        Dim names() As String = {"Erase", "Read", "Write", "Status Request", "Operation Completed", "Operation Failed", "Boot Load", "EDCP Generation"}
        Return "DM14 " & names(GetDM14Command(data)) & If((data(1) And &H10) = 0, " - Direct", " - Spatial") &
            "; Ptr: 0x" & Hex(data(2) Or (CInt(data(3)) << 8) Or (CInt(data(4)) << 16)) & "; Ext: 0x" & Hex(data(5)) &
            "; Len: " & GetRequestLength(data) & "; Key: 0x" & Hex(data(6) Or (CInt(data(7)) << 8))
    End Function

    Public Shared Function GetDM15ResponseString(ByVal data() As Byte) As String
        Dim status As String
        Select Case (data(1) >> 1) And 7
            Case 0 : status = "Proceed"
            Case 1 : status = "Busy"
            Case 4 : status = "Operation Completed"
            Case 5 : status = "Operation Failed"
            Case Else : status = "Reserved"
        End Select
        Return "DM15 " & status & "; Len: " & GetRequestLength(data) &
            "; EDCP: 0x" & Hex(data(2) Or (CInt(data(3)) << 8) Or (CInt(data(4)) << 16)) & "; Ext: 0x" & Hex(data(5)) &
            "; Seed: 0x" & Hex(data(6) Or (CInt(data(7)) << 8))
    End Function
End Class
