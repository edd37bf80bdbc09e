''' <summary>
''' One CAN frame, or a reassembled multi-packet J1939 / NMEA 2000 message of up to 1785 data bytes.
''' </summary>
Public Class LongCANMsg

    ''' <summary>
    ''' 0 = standard 11-bit identifier, 1 = extended 29-bit identifier; the other names are the
    ''' spellings the callers use for the same two kinds.
    ''' </summary>
    Public Enum IDTypeEnum
        E_ID = 0
        Force_11Bit = 0
        Extended = 1
        Force_29Bit = 1
        J1939_EXTENDED = 1
        ExtendFrame = 1
        J1939_MSG_ID = 1
        CAN_PASSIVE_MSG = 1
        XTD = 1
        PDUf_J1939_PROTECTED = 1
        Source = 1
    End Enum

    Public m_dwID As Integer
    Public m_bDLC As Integer
    Public m_bData() As Byte
    Public m_dblTime As Double
    Public m_Network As Object
    Public m_TxMsg As Boolean
    Public m_idType As IDTypeEnum
    Public MyTag As String = ""
    Public MyEString As String = ""
    ''' <summary>The ECUPartner that sent the message, set by the J1939 stack on receive.</summary>
    Public Parent As Object

    Public Sub New(Optional ByVal numBytes As Integer = 8, Optional ByVal data() As Byte = Nothing, Optional ByVal idType As IDTypeEnum = IDTypeEnum.Extended)
        ReDim m_bData(Math.Max(numBytes, 8) - 1)
        m_bDLC = numBytes
        m_idType = idType
        If data IsNot Nothing Then Array.Copy(data, m_bData, Math.Min(data.Length, m_bData.Length))
    End Sub

    ''' <summary>J1939-21 PGN: EDP, DP and PF, plus PS when PF is 240 or more (PDU2).</summary>
    Public Function GetPGN() As Integer
        Dim pf = (m_dwID >> 16) And &HFF
        Dim pgn = (m_dwID >> 8) And &H3FFFF
        If pf < 240 Then pgn = pgn And &H3FF00
        Return pgn
    End Function

    ''' <summary>The PS field for a PDU1 message, else 255 (global).</summary>
    Public Function GetDestAddress() As Byte
        If ((m_dwID >> 16) And &HFF) < 240 Then Return CByte((m_dwID >> 8) And &HFF)
        Return 255
    End Function

    Public Shared Sub CopyMsg(ByRef dest As LongCANMsg, ByVal src As LongCANMsg)
        If dest Is Nothing Then dest = New LongCANMsg(src.m_bData.Length)
        If dest.m_bData Is Nothing OrElse dest.m_bData.Length < src.m_bData.Length Then ReDim dest.m_bData(src.m_bData.Length - 1)
        Array.Copy(src.m_bData, dest.m_bData, src.m_bData.Length)
        dest.m_dwID = src.m_dwID
        dest.m_bDLC = src.m_bDLC
        dest.m_dblTime = src.m_dblTime
        dest.m_Network = src.m_Network
        dest.m_TxMsg = src.m_TxMsg
        dest.m_idType = src.m_idType
        dest.MyTag = src.MyTag
        dest.MyEString = src.MyEString
        dest.Parent = src.Parent
    End Sub
End Class
