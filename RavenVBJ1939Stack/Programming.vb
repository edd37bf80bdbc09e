''' <summary>
''' Programs one claimed ECU from a hex image through J1939-73 memory access, as one session of
''' its MemAccess: boot-load request (when the file asks for it), erase of every flagged sector,
''' one write per ProgrammingData line, then EDCP generation, whose DM15 answer (EDCP in bytes
''' 3-5, extension in byte 6) must equal the image's 32-bit dataChecksum.
''' </summary>
Partial Public Class ECUProgrammingClass

    Public Enum BLState
        Idle
        BootLoad
        Erasing
        Writing
        Verifying
        Complete
        Failed
    End Enum

    Friend Delegate Sub ProgressHandler(ByVal prog As ECUProgrammingClass, ByVal text As String, ByVal state As BLState)

    Private Const ERASE_TIMEOUT As Integer = 6000
    Private Const STEP_TIMEOUT As Integer = 2000

    Private Shared busy As Boolean
    Private Shared ReadOnly busyLock As New Object

    Friend ReadOnly ecu As ECUPartner
    Private ReadOnly image As HexFileInfoClass
    Private ReadOnly progress As ProgressHandler
    Private previousStatus As ECUPartner.ECUStatus
    Friend linesDone As Integer
    Friend ReadOnly linesTotal As Integer

    Friend Sub New(ByVal ecu As ECUPartner, ByVal image As HexFileInfoClass, ByVal progress As ProgressHandler)
        Me.ecu = ecu
        Me.image = image
        Me.progress = progress
        linesTotal = image.ProgrammingData.Count
    End Sub

    ''' <summary>Claims the single programming slot of the stack; False while one is in use.</summary>
    Friend Shared Function TryBegin() As Boolean
        SyncLock busyLock
            If busy Then Return False
            busy = True
            Return True
        End SyncLock
    End Function

    ''' <summary>Frees the slot, and shows the success box when the program asked for it.</summary>
    Friend Shared Sub EndProgramming(ByVal success As Boolean)
        SyncLock busyLock
            busy = False
        End SyncLock
        If success AndAlso NetworkMgt.DisplaySuccessMsgBox Then
            Dim t As New Threading.Thread(Sub() MsgBox("Programming has completed!", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "Programming Successful"))
            t.IsBackground = True
            t.Start()
        End If
    End Sub

    Friend Sub Start()
        Dim steps As New List(Of MemAccess.MAJob)
        If image.SendBLCommand Then steps.Add(MakeStep(MemAccess.MACommandByteEnum.BOOTLOAD, 0, 0, Nothing, STEP_TIMEOUT))
        With image.Flash
            If .banksToErase IsNot Nothing Then
                For i As Integer = 0 To Math.Min(.numOfRegions, .banksToErase.Length) - 1
                    If .banksToErase(i) <> 0 Then steps.Add(MakeStep(MemAccess.MACommandByteEnum.ERASE_SECTORS, .regions(i, 0), 1, Nothing, ERASE_TIMEOUT))
                Next
            End If
        End With
        For Each line As HexFileInfoClass.ProgramLineData In image.ProgrammingData
            steps.Add(MakeStep(MemAccess.MACommandByteEnum.SET_WRITE, line.address, CInt(line.length), line.data, STEP_TIMEOUT))
        Next
        steps.Add(MakeStep(MemAccess.MACommandByteEnum.EDCP_GENERATION, 0, 0, Nothing, STEP_TIMEOUT))

        previousStatus = ecu.status
        ecu.Programming = True
        ecu.status = ECUPartner.ECUStatus.CurrentlyFlashed
        ecu.NotifyStatusChanged()
        progress(Me, "Programming started", If(image.SendBLCommand, BLState.BootLoad, BLState.Erasing))
        ecu.ma.QueueSession(steps, ecu.Parent, AddressOf StepComplete)
    End Sub

    Private Shared Function MakeStep(ByVal command As MemAccess.MACommandByteEnum, ByVal address As UInt32, ByVal length As Integer, ByVal data() As Byte, ByVal timeoutMs As Integer) As MemAccess.MAJob
        Dim req As New MemAccess.MARequestStruct With {
            .command = command,
            .pointerType = MemAccess.MAPointerType.DIRECT,
            .pointer = CInt(address And &HFFFFFFUI),
            .pointerExtension = CByte(address >> 24),
            .lengthRequested = length}
        Return New MemAccess.MAJob With {.req = req, .data = data, .timeoutMs = timeoutMs}
    End Function

    Private Sub StepComplete(ByRef info As MemAccess.MARequestStruct, ByRef data() As Byte, ByVal ID As Integer, ByVal status As MemAccess.MAOpStatus)
        Dim address As String = "0x" & Hex((CLng(info.pointerExtension) << 24) Or info.pointer)
        If status = MemAccess.MAOpStatus.MA_FAIL_REQ Then
            Select Case info.command
                Case MemAccess.MACommandByteEnum.BOOTLOAD : Finish(False, "Boot-load request failed")
                Case MemAccess.MACommandByteEnum.ERASE_SECTORS : Finish(False, "Erase of sector at " & address & " failed")
                Case MemAccess.MACommandByteEnum.SET_WRITE : Finish(False, "Write at " & address & " failed")
                Case Else : Finish(False, "Checksum request failed")
            End Select
            Return
        End If
        Select Case info.command
            Case MemAccess.MACommandByteEnum.BOOTLOAD
                progress(Me, "Boot loader started", BLState.BootLoad)
            Case MemAccess.MACommandByteEnum.ERASE_SECTORS
                progress(Me, "Erased sector at " & address, BLState.Erasing)
            Case MemAccess.MACommandByteEnum.SET_WRITE
                linesDone += 1
                progress(Me, "Written " & linesDone & " of " & linesTotal, BLState.Writing)
            Case MemAccess.MACommandByteEnum.EDCP_GENERATION
                Dim ecuSum As UInt64 = data(0) Or (CULng(data(1)) << 8) Or (CULng(data(2)) << 16) Or (CULng(data(3)) << 24)
                Dim fileSum As UInt64 = image.dataChecksum And &HFFFFFFFFUL
                If ecuSum = fileSum Then
                    Finish(True, "Programming complete")
                Else
                    Finish(False, "Checksum error: ECU 0x" & Hex(ecuSum) & ", file 0x" & Hex(fileSum))
                End If
        End Select
    End Sub

    Private Sub Finish(ByVal success As Boolean, ByVal text As String)
        ecu.Programming = False
        ecu.status = previousStatus
        ecu.NotifyStatusChanged()
        progress(Me, text, If(success, BLState.Complete, BLState.Failed))
    End Sub

    ''' <summary>
    ''' The ECU list's rule for the file's configuration table (ISONodeListMod.CheckProgramECUCompatibility),
    ''' whose keys are column headers of the list: the text each listed column shows for the ECU must
    ''' match an entry of its comma list, an exact text or an inclusive numeric "low-high" range.
    ''' </summary>
    Friend Shared Function MatchesConfig(ByVal ecu As ECUPartner, ByVal table As Hashtable) As Boolean
        If table Is Nothing OrElse table.Count = 0 Then Return False
        For Each kv As KeyValuePair(Of String, String) In ListRow(ecu)
            If table.ContainsKey(kv.Key) AndAlso Not MatchesList(CStr(table(kv.Key)), kv.Value, kv.Key = "ECU P/N") Then Return False
        Next
        ' The ID of the NAME (low 16 bits of its serial number) must match the "ID" list too.
        If table.ContainsKey("ID") AndAlso Not MatchesList(CStr(table("ID")), CStr(Network.jGetSerialNo(ecu.name) And 65535), False) Then Return False
        Return True
    End Function

    ''' <summary>The ECU's row of the ECU list (ISONodeListMod.UpdateAddressTable): column header to text.</summary>
    Private Shared Function ListRow(ByVal ecu As ECUPartner) As Dictionary(Of String, String)
        Dim row As New Dictionary(Of String, String) From {{"Address", Hex(ecu.address).PadLeft(2)}}
        Dim n As ULong = ecu.name
        Dim headers() As String = {"Manufacturer", "Function", "Product Family", "ID", "Industry Group", "Function Instance", "Vehicle System", "Vehicle System Instance", "ECU Instance"}
        Dim fields() As Integer = {Network.jGetManfCode(n), Network.jGetFuncCode(n), (Network.jGetSerialNo(n) >> 16) And 31, Network.jGetSerialNo(n) And 65535,
            Network.jGetIndGrp(n), Network.jGetFuncInst(n), Network.jGetVehSyst(n), Network.jGetVehSystInst(n), Network.jGetECUInst(n)}
        For i As Integer = 0 To headers.Length - 1
            row(headers(i)) = If(ecu.addressClaimed, CStr(fields(i)), "N/A")
        Next
        AddSoftwareFields(row, ecu.SoftwareID, "APP", "Software P/N", "Software Version")
        AddSoftwareFields(row, ecu.SoftwareID, "BLD", "Boot P/N", "Boot Version")
        row("ECU P/N") = "N/A"
        row("ECU Rev") = "N/A"
        If Not String.IsNullOrEmpty(ecu.ECUID) Then
            ' "P<pn>,<rev>*<id>*...": the ID after the first "*" replaces the NAME's.
            Dim segments() As String = ecu.ECUID.Split("*"c)
            Dim parts() As String = segments(0).Split(","c)
            row("ECU P/N") = If(parts(0).StartsWith("P"), parts(0).Substring(1), parts(0))
            If parts.Length > 1 Then row("ECU Rev") = parts(1)
            If segments.Length > 1 Then row("ID") = segments(1).Split(","c)(0)
        End If
        row("ECU Description") = ecu.MyDescription
        row("Status") = ecu.GetECUStatus()
        Return row
    End Function

    ''' <summary>P/N and version of the software ID's "&lt;tag&gt;,P&lt;pn&gt;,&lt;version&gt;*" segment, else N/A.</summary>
    Private Shared Sub AddSoftwareFields(ByVal row As Dictionary(Of String, String), ByVal softwareID As String, ByVal tag As String, ByVal pnHeader As String, ByVal versionHeader As String)
        row(pnHeader) = "N/A"
        row(versionHeader) = "N/A"
        If String.IsNullOrEmpty(softwareID) OrElse Not softwareID.Contains(tag) Then Return
        Dim segment As String = softwareID.Substring(softwareID.IndexOf(tag))
        If Not segment.Contains("*") Then Return
        Dim parts() As String = segment.Remove(segment.IndexOf("*")).Split(","c)
        If parts.Length > 1 Then row(pnHeader) = If(parts(1).StartsWith("P"), parts(1).Substring(1), parts(1))
        If parts.Length > 2 Then row(versionHeader) = parts(2)
    End Sub

    ''' <summary>
    ''' An entry matches its exact text or, as "low-high", a number in range; an "ECU P/N" over 32
    ''' characters matches an entry of 32 or more only when both begin with 32 Chr(255) characters.
    ''' </summary>
    Private Shared Function MatchesList(ByVal list As String, ByVal value As String, ByVal partNumber As Boolean) As Boolean
        Dim padding As New String(Chr(255), 32)
        For Each entry As String In list.Split(","c)
            Dim bounds() As String = entry.Split("-"c)
            If partNumber AndAlso value.Length > 32 AndAlso entry.Length >= 32 Then
                If value.Substring(0, 32) = padding AndAlso entry.Substring(0, 32) = padding Then Return True
            ElseIf bounds.Length > 1 Then
                If IsNumeric(bounds(0)) AndAlso IsNumeric(bounds(1)) AndAlso IsNumeric(value) AndAlso CULng(value) >= CULng(bounds(0)) AndAlso CULng(value) <= CULng(bounds(1)) Then Return True
            ElseIf entry = value Then
                Return True
            End If
        Next
        Return False
    End Function
End Class

''' <summary>
''' "Program ALL": programs every claimed ECU of one network that matches the file's
''' configuration table, all at the same time, each through its own memory-access session.
''' </summary>
Partial Public Class GlobalECUProgramming

    Public Shared Event ProgrammingStatus(ByVal state As String, ByVal completeLines As Integer, ByVal totalLines As Integer, ByVal stateID As Object)

    Private Shared logWriter As IO.StreamWriter
    Private Shared logPath As String
    Private Shared ReadOnly logLock As New Object

    Private ReadOnly net As Network
    Private ReadOnly progLock As New Object
    Private programmers As List(Of ECUProgrammingClass)
    Private remaining As Integer
    Private failures As Integer

    Friend Sub New(ByVal net As Network)
        Me.net = net
    End Sub

    ''' <summary>False while any ECU is being programmed.</summary>
    Public Function StartGlobalJ1939Update(ByVal hex As HexFileInfoClass) As Boolean
        If hex Is Nothing OrElse Not ECUProgrammingClass.TryBegin() Then Return False
        Dim targets As New List(Of ECUProgrammingClass)
        For Each entry As DictionaryEntry In net.MyAddressToECUPartnerTable
            Dim ecu As ECUPartner = CType(entry.Value, ECUPartner)
            If ecu.addressClaimed AndAlso ecu.address <> net.MyAddress AndAlso ECUProgrammingClass.MatchesConfig(ecu, hex.configStringToDataTable) Then
                targets.Add(New ECUProgrammingClass(ecu, hex, AddressOf ECUProgress))
            End If
        Next
        If targets.Count = 0 Then
            Report("No ECU on the network matches the file", 0, 0, ECUProgrammingClass.BLState.Failed)
            ECUProgrammingClass.EndProgramming(False)
            Return True
        End If
        SyncLock progLock
            programmers = targets
            remaining = targets.Count
            failures = 0
        End SyncLock
        For Each p As ECUProgrammingClass In targets
            p.Start()
        Next
        Return True
    End Function

    Private Sub ECUProgress(ByVal prog As ECUProgrammingClass, ByVal text As String, ByVal state As ECUProgrammingClass.BLState)
        Dim complete, total As Integer
        Dim allDone As Boolean = False
        SyncLock progLock
            For Each p As ECUProgrammingClass In programmers
                complete += p.linesDone
                total += p.linesTotal
            Next
            If state = ECUProgrammingClass.BLState.Complete OrElse state = ECUProgrammingClass.BLState.Failed Then
                remaining -= 1
                If state = ECUProgrammingClass.BLState.Failed Then failures += 1
                allDone = (remaining = 0)
            End If
        End SyncLock
        Report("ECU 0x" & Hex(prog.ecu.address) & ": " & text, complete, total, state)
        If allDone Then
            Dim count As Integer = programmers.Count
            Report("Programmed " & (count - failures) & " of " & count & " ECUs", complete, total,
                   If(failures = 0, ECUProgrammingClass.BLState.Complete, ECUProgrammingClass.BLState.Failed))
            ECUProgrammingClass.EndProgramming(failures = 0)
        End If
    End Sub

    Private Shared Sub Report(ByVal text As String, ByVal complete As Integer, ByVal total As Integer, ByVal state As ECUProgrammingClass.BLState)
        SyncLock logLock
            If logWriter IsNot Nothing Then logWriter.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & text & " (" & complete & "/" & total & ", " & state.ToString() & ")")
        End SyncLock
        RaiseEvent ProgrammingStatus(text, complete, total, state)
    End Sub

    ''' <summary>Appends the global programming trace to path; without a path the trace stops.</summary>
    Public Shared Sub EnableDebugLogFile(Optional ByVal path As String = Nothing)
        SyncLock logLock
            If logWriter IsNot Nothing AndAlso path = logPath Then Return
            If logWriter IsNot Nothing Then logWriter.Close()
            logWriter = Nothing
            logPath = Nothing
            If String.IsNullOrEmpty(path) Then Return
            Try
                logWriter = IO.File.AppendText(path)
                logWriter.AutoFlush = True
                logPath = path
            Catch ex As IO.IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End SyncLock
    End Sub
End Class

''' <summary>
''' The maker's own boot-loader programming of ECUs that have not claimed an address, and its
''' calibration requests. Nothing in the program says which frames that protocol uses, so no
''' frame is sent: the request is answered with a failed status.
''' </summary>
Partial Public Class PropProgClass

    Public Shared Event ProgrammingStatus(ByVal state As String, ByVal completeLines As Integer, ByVal totalLines As Integer, ByVal stateID As Object)

    Friend Sub New(ByVal net As Network)
    End Sub

    Public Sub InitiatePropProgramming(ByVal destAddress As Integer, ByVal hexLines As List(Of String))
        RaiseEvent ProgrammingStatus("ECU 0x" & Hex(destAddress) & ": the maker's boot-loader protocol is not available", 0, hexLines.Count, ECUProgrammingClass.BLState.Failed)
    End Sub

    Public Sub SendPropCalRequests()
        ' The maker's calibration request commands are unknown; nothing is sent.
    End Sub
End Class
