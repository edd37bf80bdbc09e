Imports LongCanMsgLib

''' <summary>
''' One source address seen on a network: its NAME once it has claimed, and what it has told this
''' tool (software ID, ECU ID, DTCs, memory-access answers).
''' </summary>
Partial Public Class ECUPartner

    Public Enum ECUStatus
        J1939 = 0
        Self = 1
        OTH = 2
        ConfigDSequenceError = 3
        CurrentlyFlashed = 5
    End Enum

    Public Structure PGNCounterStruct
        Public msg As LongCANMsg
        Public count As Long
    End Structure

    Private Const PGN_SOFTWARE_ID As Integer = 65242
    Private Const PGN_ECU_ID As Integer = 64965

    ''' <summary>Raised when data the ECU list shows has changed.</summary>
    Public Shared Event UpdateECUStatus()

    Public address As Integer
    Public Parent As Network
    Public name As ULong
    Public addressClaimed As Boolean
    Public dtc As DTCClass
    Public ma As MemAccess
    Public Programming As Boolean
    Public status As ECUStatus = ECUStatus.J1939
    Public SoftwareID As String
    Public ECUID As String
    Public MyDescription As String = ""
    Public MyRawMsgCount As Long
    Public pgnActivity As New List(Of PGNCounterStruct)

    Private scriptRunning As Boolean
    Private ReadOnly pgnIndex As New Dictionary(Of Integer, Integer)
    Private Shared ReadOnly textEncoding As Text.Encoding = Text.Encoding.GetEncoding(28591)

    Friend Sub New(ByVal net As Network, ByVal sa As Byte)
        Parent = net
        address = sa
        dtc = New DTCClass(Me)
        ma = New MemAccess(Me)
    End Sub

    ''' <summary>The decimal source address, as shown in the DM list; also the ECU part of DTC description keys.</summary>
    Public ReadOnly Property MyHandle As Object
        Get
            Return CStr(address)
        End Get
    End Property

    Public ReadOnly Property MyECUID As String
        Get
            Return ECUID
        End Get
    End Property

    ''' <summary>Takes in one message this ECU sent (a frame or a reassembled message).</summary>
    Friend Sub ProcessMessage(ByVal msg As LongCANMsg)
        Dim pgn As Integer = msg.GetPGN()
        If msg.m_bDLC <= 8 Then
            MyRawMsgCount += 1
            CountPGN(pgn, msg)
        End If
        If msg.m_TxMsg Then Return
        Dim length As Integer = Math.Min(msg.m_bDLC, msg.m_bData.Length)
        Select Case pgn
            Case PGN_SOFTWARE_ID
                If length > 1 Then
                    SoftwareID = textEncoding.GetString(msg.m_bData, 1, length - 1).TrimEnd(ChrW(&HFF))
                    RaiseEvent UpdateECUStatus()
                End If
            Case PGN_ECU_ID
                ECUID = textEncoding.GetString(msg.m_bData, 0, length)
                Dim fields() As String = ECUID.Split("*"c)
                If fields.Length > 3 AndAlso fields(3).Trim() <> "" Then MyDescription = fields(3).Trim()
                RaiseEvent UpdateECUStatus()
            Case &HFECA, &HFECB
                dtc.ProcessDM(msg)
            Case &HD800, &HD700
                ma.ProcessRx(msg)
        End Select
    End Sub

    Private Sub CountPGN(ByVal pgn As Integer, ByVal msg As LongCANMsg)
        Dim i As Integer
        If pgnIndex.TryGetValue(pgn, i) Then
            Dim entry As PGNCounterStruct = pgnActivity(i)
            entry.msg = msg
            entry.count += 1
            pgnActivity(i) = entry
        Else
            pgnIndex(pgn) = pgnActivity.Count
            pgnActivity.Add(New PGNCounterStruct With {.msg = msg, .count = 1})
        End If
    End Sub

    ''' <summary>Text for the Status column of the ECU list.</summary>
    Public Function GetECUStatus() As String
        If Programming Then Return "Programming"
        If scriptRunning Then Return "Script Running"
        Select Case status
            Case ECUStatus.Self
                Return "Self"
            Case ECUStatus.OTH
                Return "Other"
            Case ECUStatus.ConfigDSequenceError
                Return "Config Sequence Error"
            Case ECUStatus.CurrentlyFlashed
                Return "Flashing"
        End Select
        Return If(addressClaimed, "J1939", "No Address Claim")
    End Function

    ''' <summary>The version of the APP segment of the software ID ("APP,P&lt;pn&gt;,&lt;version&gt;*"), safe for file names.</summary>
    Public Function GetAppVersionFromSftID() As String
        If String.IsNullOrEmpty(SoftwareID) OrElse Not SoftwareID.Contains("APP") Then Return ""
        Dim segment As String = SoftwareID.Substring(SoftwareID.IndexOf("APP"))
        If segment.Contains("*") Then segment = segment.Remove(segment.IndexOf("*"))
        Dim parts() As String = segment.Split(","c)
        If parts.Length < 3 Then Return ""
        Dim version As String = parts(2).Trim()
        For Each c As Char In IO.Path.GetInvalidFileNameChars()
            version = version.Replace(c, "_"c)
        Next
        Return version
    End Function

    Public Sub SendSoftwareIDRequest()
        Parent.SendRequest(PGN_SOFTWARE_ID, CByte(address))
    End Sub

    Public Sub SendECUIDRequest()
        Parent.SendRequest(PGN_ECU_ID, CByte(address))
    End Sub

    ''' <summary>Marks an automation script as running on this ECU (shown in its status).</summary>
    Public Sub ScriptState(ByVal running As Boolean)
        scriptRunning = running
        RaiseEvent UpdateECUStatus()
    End Sub
End Class
