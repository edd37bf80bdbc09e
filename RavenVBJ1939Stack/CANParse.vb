''' <summary>Decodes the signals of a received message for the Parsing tab.</summary>
Partial Public Class CANParse

    ''' <summary>One decoded signal: a row of the Parsing tab.</summary>
    Public Structure ParsedSignalStruct
        ''' <summary>Row key shared by the signals of one message from one source: PGN and SA in hex, e.g. "F004.00".</summary>
        Public PGN As String
        Public time As Double
        Public signalName As String
        ''' <summary>Raw value times scale plus offset.</summary>
        Public value As Double
        Public units As String
        ''' <summary>The database's text for the raw value, else "".</summary>
        Public valueEnum As String
        ''' <summary>Row background; Color.Empty for the default.</summary>
        Public color As System.Drawing.Color
    End Structure

    ''' <summary>A database signal: where its bits are and how its raw value is shown.</summary>
    Friend Class SignalDef
        Friend name As String
        ''' <summary>Position of the least significant bit, byte * 8 + bit, both counted from 0.</summary>
        Friend startBit As Integer
        Friend length As Integer
        Friend motorola As Boolean
        Friend scale As Double
        Friend offset As Double
        Friend units As String
        Friend enums As New Dictionary(Of ULong, String)
        Friend color As System.Drawing.Color

        ''' <summary>
        ''' Bits are taken from the least significant up, on into the next byte (Intel) or the
        ''' previous byte (Motorola). Bytes the message does not carry read as FFh, J1939's "not
        ''' available", so a message always gives every signal.
        ''' </summary>
        Friend Function Decode(ByVal msg As LongCanMsgLib.LongCANMsg, ByVal key As String) As ParsedSignalStruct
            Dim raw As ULong = 0
            Dim byteIndex As Integer = startBit \ 8
            Dim bitIndex As Integer = startBit Mod 8
            For i As Integer = 0 To length - 1
                Dim b As Integer = &HFF
                If byteIndex >= 0 AndAlso byteIndex < msg.m_bDLC AndAlso byteIndex < msg.m_bData.Length Then b = msg.m_bData(byteIndex)
                If ((b >> bitIndex) And 1) = 1 Then raw = raw Or (1UL << i)
                bitIndex += 1
                If bitIndex = 8 Then
                    bitIndex = 0
                    byteIndex += If(motorola, -1, 1)
                End If
            Next

            Dim sig As New ParsedSignalStruct
            sig.PGN = key
            sig.time = msg.m_dblTime
            sig.signalName = name
            sig.value = raw * scale + offset
            sig.units = units
            If Not enums.TryGetValue(raw, sig.valueEnum) Then sig.valueEnum = ""
            sig.color = color
            Return sig
        End Function
    End Class
End Class
