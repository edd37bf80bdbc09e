Imports LongCanMsgLib

''' <summary>
''' Name and field decoding of the NMEA 2000 GNSS position PGN (129029), the fallback of the program's decoder.
''' </summary>
Partial Public Class Nmea2000Class

    ''' <summary>
    ''' Opened by EnableDebugLogFile; one line is written for each decoded 129029 message.
    ''' </summary>
    Private Shared ReadOnly log As New FastPacketProtocol.DebugLog

    Private Shared ReadOnly pgnNames As New Dictionary(Of Integer, String) From {{129029, "GNSS Position Data"}}

    ''' <summary>
    ''' Indexed by the low nibble of byte 31; codes past the list, such as 12, show "" through Pick.
    ''' </summary>
    Private Shared ReadOnly gnssTypes() As String = {"GPS", "GLONASS", "GPS+GLONASS", "GPS+SBAS/WAAS",
        "GPS+SBAS/WAAS+GLONASS", "Chayka", "Integrated", "Surveyed", "Galileo"}
    Private Shared ReadOnly gnssMethods() As String = {"No GNSS", "GNSS fix", "DGNSS fix", "Precise GNSS",
        "RTK fixed integer", "RTK float", "Estimated (DR) mode", "Manual input", "Simulate mode"}
    Private Shared ReadOnly integrities() As String = {"No integrity checking", "Safe", "Caution", "Unsafe"}

    ''' <summary>The name of a known NMEA 2000 PGN, else "".</summary>
    Public Shared Function GetPGNName(ByVal pgn As Integer) As String
        Dim name As String = Nothing
        ' GetPGNName(129029) gives "GNSS Position Data"; any other PGN gives "".
        Return If(pgnNames.TryGetValue(pgn, name), name, "")
    End Function

    Public Shared Sub EnableDebugLogFile(Optional ByVal path As String = Nothing)
        log.Open(path)
    End Sub

    ''' <summary>Adds the fields of a known NMEA 2000 message to list; False when the PGN is not decoded here.</summary>
    Public Shared Function GetParsedDataFromPGN(ByRef list As List(Of CANParse.ParsedSignalStruct), ByVal msg As LongCANMsg) As Boolean
        Dim d = msg.m_bData
        Select Case msg.GetPGN()
            Case 129029
                ' The last field read is byte 42, so 43 bytes are needed; a shorter message adds
                ' nothing and answers False.
                If msg.m_bDLC < 43 Then Return False
                ' BitConverter reads in host byte order, which on little-endian hosts matches the
                ' little-endian NMEA 2000 fields.
                Dim days = BitConverter.ToUInt16(d, 1)
                Dim secs = BitConverter.ToUInt32(d, 3) * 0.0001
                ' Scaled at 1e-16 degree per bit: a raw value of 4.5e17 gives 45 degrees.
                Dim lat = BitConverter.ToInt64(d, 7) * 1.0E-16, lon = BitConverter.ToInt64(d, 15) * 1.0E-16
                Add(list, msg, "SID", d(0))
                Add(list, msg, "Date", days, "days", New DateTime(1970, 1, 1).AddDays(days).ToString("yyyy-MM-dd"))
                ' The clamp keeps the text within one day for the "hh" format; a raw 0xFFFFFFFF
                ' gives a value of 429496.7295 s and the text 23:59:59.9999.
                Add(list, msg, "Time", secs, "s", TimeSpan.FromSeconds(Math.Min(secs, 86399.9999)).ToString("hh\:mm\:ss\.ffff"))
                Add(list, msg, "Latitude", lat, "deg")
                Add(list, msg, "Longitude", lon, "deg")
                Add(list, msg, "Altitude", BitConverter.ToInt64(d, 23) * 0.000001, "m")
                Add(list, msg, "GNSS Type", d(31) And &HF, "", Pick(gnssTypes, d(31) And &HF))
                ' The high nibble of byte 31 selects the method, the low nibble the GNSS type.
                Add(list, msg, "Method", d(31) >> 4, "", Pick(gnssMethods, d(31) >> 4))
                Add(list, msg, "Integrity", d(32) And 3, "", Pick(integrities, d(32) And 3))
                Add(list, msg, "Number of SVs", d(33))
                Add(list, msg, "HDOP", BitConverter.ToInt16(d, 34) * 0.01)
                Add(list, msg, "PDOP", BitConverter.ToInt16(d, 36) * 0.01)
                Add(list, msg, "Geoidal Separation", BitConverter.ToInt32(d, 38) * 0.01, "m")
                Add(list, msg, "Reference Stations", d(42))
                ' The source address is the low byte of the frame's 29-bit ID.
                log.Write("129029 SA " & (msg.m_dwID And &HFF) & " t=" & msg.m_dblTime & ": " & lat & ", " & lon & ", " & d(33) & " SVs")
            Case Else
                Return False
        End Select
        Return True
    End Function

    Private Shared Function Pick(ByVal texts() As String, ByVal i As Integer) As String
        ' Returns "" for an index past the table, so unknown codes give no text rather than an
        ' exception.
        Return If(i < texts.Length, texts(i), "")
    End Function

    Private Shared Sub Add(ByVal list As List(Of CANParse.ParsedSignalStruct), ByVal msg As LongCANMsg, ByVal name As String, ByVal value As Double, Optional ByVal units As String = "", Optional ByVal valueEnum As String = "")
        Dim p As New CANParse.ParsedSignalStruct
        ' Hex PGN, dot, two-digit source address: PGN 129029 from address 3 gives "1F805.03".
        p.PGN = Hex(msg.GetPGN()) & "." & Hex(CANDef.GetSourceAddress(msg)).PadLeft(2, "0"c)
        p.signalName = name
        p.value = value
        p.units = units
        p.valueEnum = valueEnum
        p.time = msg.m_dblTime
        list.Add(p)
    End Sub
End Class
