Imports LongCanMsgLib

''' <summary>
''' One ECU's diagnostic trouble codes: active (DM1, PGN 65226) and previously active (DM2, PGN 65227).
''' </summary>
Partial Public Class DTCClass

    Public Structure DTCStruct
        Public spn As Integer
        Public fmi As Byte
        Public count As Byte
        ''' <summary>Time (s) of the message that last reported the code.</summary>
        Public time As Double
    End Structure

    ''' <summary>A DTC list; dtc (key "spn.fmi", value DTCStruct) is replaced as a whole, never changed in place.</summary>
    Public Class DTCList
        Public dtc As New Hashtable
    End Class

    Public ActiveDTCs As New DTCList
    Public InactiveDTCs As New DTCList

    Public Shared Event DTCListUpdated()

    Private Const DM1 As Integer = 65226, DM2 As Integer = 65227
    Private ReadOnly lockObj As New Object

    Friend Sub New(ByVal ecu As ECUPartner)
    End Sub

    ''' <summary>Takes a DM1 or DM2 message (one frame or a reassembled one) from this ECU.</summary>
    Friend Sub ProcessDM(ByVal msg As LongCANMsg)
        Dim pgn = msg.GetPGN()
        If pgn <> DM1 AndAlso pgn <> DM2 Then Return
        Dim list = If(pgn = DM1, ActiveDTCs, InactiveDTCs)
        Dim table As New Hashtable
        For Each c In ReadDTCs(msg)
            c.time = msg.m_dblTime
            table(c.spn & "." & c.fmi) = c
        Next
        Dim changed As Boolean
        SyncLock lockObj
            Dim old = list.dtc
            changed = old.Count <> table.Count
            For Each k In table.Keys
                If changed Then Exit For
                changed = Not old.ContainsKey(k) OrElse CType(old(k), DTCStruct).count <> CType(table(k), DTCStruct).count
            Next
            list.dtc = table
        End SyncLock
        If changed Then RaiseEvent DTCListUpdated()
    End Sub

    ' The DTCs of bytes 2 on (J1939-73 SPN conversion method 4), without "no DTC" (SPN 0/FMI 0) and padding.
    Private Shared Function ReadDTCs(ByVal msg As LongCANMsg) As List(Of DTCStruct)
        Dim result As New List(Of DTCStruct)
        Dim d = msg.m_bData
        Dim i = 2
        Do While i + 3 < Math.Min(msg.m_bDLC, d.Length)
            Dim c As New DTCStruct With {.spn = d(i) Or (CInt(d(i + 1)) << 8) Or ((CInt(d(i + 2)) And &HE0) << 11),
                                         .fmi = CByte(d(i + 2) And &H1F), .count = CByte(d(i + 3) And &H7F)}
            If Not (c.spn = 0 AndAlso c.fmi = 0) AndAlso Not (c.spn = &H7FFFF AndAlso c.fmi = 31) Then result.Add(c)
            i += 4
        Loop
        Return result
    End Function

    Private Shared ReadOnly lampStates() As String = {"Off", "On", "Err", "N/A"}

    ''' <summary>One line for a DM1/DM2 message: lamps (MIL, RSL, AWL, PL) and each SPN/FMI/OC.</summary>
    Public Shared Function GetDM1_DM2MsgDescription(ByVal msg As LongCANMsg) As String
        If msg Is Nothing OrElse msg.m_bDLC < 2 Then Return "DM"
        Dim lamps = msg.m_bData(0)
        Dim text = "MIL: " & lampStates((lamps >> 6) And 3) & ", RSL: " & lampStates((lamps >> 4) And 3) &
                   ", AWL: " & lampStates((lamps >> 2) And 3) & ", PL: " & lampStates(lamps And 3)
        Dim dtcs = ReadDTCs(msg)
        If dtcs.Count = 0 Then Return text & "; No DTC"
        text &= "; SPN/FMI/OC:"
        For Each c In dtcs
            text &= " " & c.spn & "/" & c.fmi & "/" & c.count
        Next
        Return text
    End Function
End Class
