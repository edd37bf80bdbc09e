Imports System.Globalization
Imports LongCanMsgLib

''' <summary>
''' The message database that names and decodes received messages, read from a CSV file by
''' LoadDatabaseFile, and the J1939 identifier helpers. The file holds up to three tables, each
''' begun by its header row (blank rows are skipped, cells may be quoted):
''' <code>
''' PGN,Message Name,Signal Name,Start Byte,Start Bit,Length,Byte Order,Scale,Offset,Units,Enumeration,Input ID,Color
''' ECU,SPN,FMI,Description
''' Address,PID
''' </code>
''' A signal row gives the byte (from 1) and bit (1-8) of the signal's least significant bit, as
''' J1939 writes positions; the length in bits; Intel (the default) or Motorola; the scale
''' (default 1) and offset (default 0); an enumeration such as "0=Off;1=On"; the ID for the
''' Set/Increase/Decrease commands; and a row colour name. A row without a signal name only names
''' the message. Whole numbers may be written in hex as 0xF004 or F004h.
''' </summary>
Partial Public Class CANDef

    ''' <summary>The loaded database; Nothing until a file has been loaded.</summary>
    Public Shared msgDef As CANDef
    ''' <summary>Source address (Integer) to 3-character product ID, from the file's PID table; Nothing without one.</summary>
    Public Shared propPIDTable As Hashtable
    ''' <summary>What the last LoadDatabaseFile could not load, one entry a row; shown to the user.</summary>
    Public Shared ReadOnly LoadErrors As New List(Of String)

    ''' <summary>DTC texts keyed "ECU.SPN.FMI", the ECU by its decimal source address (ECUPartner.MyHandle).</summary>
    Public dtcDescriptionTable As New Hashtable

    Private ReadOnly messageNames As New Dictionary(Of Integer, String)
    Private ReadOnly messageSignals As New Dictionary(Of Integer, List(Of CANParse.SignalDef))
    Private ReadOnly inputIDs As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Reads the file into a new database and makes it msgDef. Rows that cannot be read are left
    ''' out, listed in LoadErrors and shown in a message box; an unreadable file keeps the old database.
    ''' </summary>
    Public Shared Sub LoadDatabaseFile(ByVal fileName As String)
        LoadErrors.Clear()
        Dim lines() As String
        Try
            lines = System.IO.File.ReadAllLines(fileName)
        Catch ex As Exception
            LoadErrors.Add(ex.Message)
            MsgBox("The database " & fileName & " could not be read: " & ex.Message)
            Exit Sub
        End Try

        Dim db As New CANDef
        Dim pids As New Hashtable
        Dim table As String = "PGN"
        For n As Integer = 0 To lines.Length - 1
            Dim cells As List(Of String) = SplitCsvLine(lines(n))
            If String.Join("", cells).Trim() = "" Then Continue For
            Dim first As String = cells(0).Trim().ToUpperInvariant()
            If first = "PGN" OrElse first = "ECU" OrElse first = "ADDRESS" Then
                table = first
                Continue For
            End If
            Try
                Select Case table
                    Case "PGN" : db.AddSignalRow(cells)
                    Case "ECU" : db.AddDTCRow(cells)
                    Case Else : AddPIDRow(cells, pids)
                End Select
            Catch ex As FormatException
                LoadErrors.Add("Line " & (n + 1) & ": " & ex.Message)
            End Try
        Next

        msgDef = db
        propPIDTable = If(pids.Count > 0, pids, Nothing)
        If LoadErrors.Count > 0 Then
            Dim text As String = "These rows of " & fileName & " were not loaded:" & vbCrLf & String.Join(vbCrLf, LoadErrors.Take(20))
            If LoadErrors.Count > 20 Then text &= vbCrLf & "... and " & (LoadErrors.Count - 20) & " more."
            MsgBox(text, MsgBoxStyle.Exclamation)
        End If
    End Sub

    Private Sub AddSignalRow(ByVal cells As List(Of String))
        Dim pgn As Integer = ParseWhole(Cell(cells, 0), "PGN", 0, &H3FFFF)
        Dim messageName As String = Cell(cells, 1)
        Dim sig As CANParse.SignalDef = Nothing
        Dim inputID As Integer = Integer.MaxValue
        If Cell(cells, 2) <> "" Then
            sig = New CANParse.SignalDef
            sig.name = Cell(cells, 2)
            sig.startBit = (ParseWhole(Cell(cells, 3), "Start Byte", 1, 1785) - 1) * 8 + ParseWhole(Cell(cells, 4), "Start Bit", 1, 8) - 1
            sig.length = ParseWhole(Cell(cells, 5), "Length", 1, 64)
            Select Case Cell(cells, 6).ToUpperInvariant()
                Case "", "INTEL" : sig.motorola = False
                Case "MOTOROLA" : sig.motorola = True
                Case Else : Throw New FormatException("Byte Order must be Intel or Motorola, not """ & Cell(cells, 6) & """.")
            End Select
            sig.scale = ParseReal(Cell(cells, 7), "Scale", 1)
            sig.offset = ParseReal(Cell(cells, 8), "Offset", 0)
            sig.units = Cell(cells, 9)
            For Each pair As String In Cell(cells, 10).Split(";"c)
                If pair.Trim() = "" Then Continue For
                Dim eq As Integer = pair.IndexOf("="c)
                If eq < 0 Then Throw New FormatException("Enumeration entries must read value=text, not """ & pair.Trim() & """.")
                sig.enums(CULng(ParseWhole(pair.Substring(0, eq), "An enumeration value", 0, Integer.MaxValue))) = pair.Substring(eq + 1).Trim()
            Next
            If Cell(cells, 11) <> "" Then inputID = ParseWhole(Cell(cells, 11), "Input ID", 1, &HFFFFF)
            sig.color = System.Drawing.Color.Empty
            If Cell(cells, 12) <> "" Then
                sig.color = System.Drawing.Color.FromName(Cell(cells, 12))
                If Not sig.color.IsKnownColor Then Throw New FormatException("Color must be a colour name such as Yellow, not """ & Cell(cells, 12) & """.")
            End If
        End If

        If messageName <> "" AndAlso Not messageNames.ContainsKey(pgn) Then messageNames(pgn) = messageName
        If sig Is Nothing Then Exit Sub
        If Not messageSignals.ContainsKey(pgn) Then messageSignals(pgn) = New List(Of CANParse.SignalDef)
        messageSignals(pgn).Add(sig)
        If inputID <> Integer.MaxValue AndAlso Not inputIDs.ContainsKey(sig.name) Then inputIDs(sig.name) = inputID
    End Sub

    Private Sub AddDTCRow(ByVal cells As List(Of String))
        Dim ecu As Integer = ParseWhole(Cell(cells, 0), "ECU", 0, 255)
        Dim spn As Integer = ParseWhole(Cell(cells, 1), "SPN", 0, &H7FFFF)
        Dim fmi As Integer = ParseWhole(Cell(cells, 2), "FMI", 0, 31)
        dtcDescriptionTable(ecu & "." & spn & "." & fmi) = Cell(cells, 3)
    End Sub

    Private Shared Sub AddPIDRow(ByVal cells As List(Of String), ByVal pids As Hashtable)
        Dim address As Integer = ParseWhole(Cell(cells, 0), "Address", 0, 255)
        If Cell(cells, 1).Length <> 3 Then Throw New FormatException("PID must be 3 characters, not """ & Cell(cells, 1) & """.")
        pids(address) = Cell(cells, 1)
    End Sub

    ''' <summary>The message name the database gives the message's PGN, else "".</summary>
    Public Function GetPGNNameFromDB(ByVal msg As LongCANMsg) As String
        Dim name As String = Nothing
        If msg.m_idType = LongCANMsg.IDTypeEnum.E_ID OrElse Not messageNames.TryGetValue(msg.GetPGN(), name) Then Return ""
        Return name
    End Function

    ''' <summary>Appends one entry per database signal of the message's PGN, in file order.</summary>
    Public Sub ParseCANMessage(ByRef signals As List(Of CANParse.ParsedSignalStruct), ByVal msg As LongCANMsg)
        Dim defs As List(Of CANParse.SignalDef) = Nothing
        If msg.m_idType = LongCANMsg.IDTypeEnum.E_ID OrElse Not messageSignals.TryGetValue(msg.GetPGN(), defs) Then Exit Sub
        Dim key As String = Hex(msg.GetPGN()) & "." & Hex(GetSourceAddress(msg)).PadLeft(2, "0"c)
        For Each def As CANParse.SignalDef In defs
            signals.Add(def.Decode(msg, key))
        Next
    End Sub

    ''' <summary>The signal's Input ID, or Integer.MaxValue (which sends no command) when it has none.</summary>
    Public Function GetSignalInputIDField(ByVal signalName As String) As Integer
        Dim id As Integer
        If inputIDs.TryGetValue(signalName, id) Then Return id
        Return Integer.MaxValue
    End Function

    Public Shared Function GetPGN(ByVal msg As LongCANMsg) As Integer
        Return msg.GetPGN()
    End Function

    Public Shared Function GetDestAddress(ByVal msg As LongCANMsg) As Byte
        Return msg.GetDestAddress()
    End Function

    Public Shared Function GetSourceAddress(ByVal msg As LongCANMsg) As Byte
        Return CByte(msg.m_dwID And &HFF)
    End Function

    Public Shared Sub SetDestAddress(ByRef msg As LongCANMsg, ByVal address As Byte)
        msg.m_dwID = (msg.m_dwID And Not &HFF00) Or (CInt(address) << 8)
    End Sub

    Public Shared Sub SetSourceAddress(ByRef msg As LongCANMsg, ByVal address As Byte)
        msg.m_dwID = (msg.m_dwID And Not &HFF) Or address
    End Sub

    Private Shared Function Cell(ByVal cells As List(Of String), ByVal index As Integer) As String
        Return If(index < cells.Count, cells(index).Trim(), "")
    End Function

    Private Shared Function ParseWhole(ByVal text As String, ByVal column As String, ByVal min As Integer, ByVal max As Integer) As Integer
        Dim t As String = text.Trim()
        Dim value As Long
        Dim ok As Boolean
        If t.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
            ok = Long.TryParse(t.Substring(2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, value)
        ElseIf t.EndsWith("h", StringComparison.OrdinalIgnoreCase) Then
            ok = Long.TryParse(t.Substring(0, t.Length - 1), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, value)
        Else
            ok = Long.TryParse(t, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, value)
        End If
        If Not ok OrElse value < min OrElse value > max Then Throw New FormatException(column & " must be a whole number from " & min & " to " & max & ", not """ & t & """.")
        Return CInt(value)
    End Function

    Private Shared Function ParseReal(ByVal text As String, ByVal column As String, ByVal defaultValue As Double) As Double
        If text = "" Then Return defaultValue
        Dim value As Double
        If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Throw New FormatException(column & " must be a number, not """ & text & """.")
        Return value
    End Function

    ''' <summary>Cells of one CSV line; a quoted cell may hold commas and doubled quotes.</summary>
    Private Shared Function SplitCsvLine(ByVal line As String) As List(Of String)
        Dim cells As New List(Of String)
        Dim current As New System.Text.StringBuilder
        Dim quoted As Boolean = False
        Dim i As Integer = 0
        While i < line.Length
            Dim c As Char = line(i)
            If c = """"c Then
                If quoted AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                    current.Append(c)
                    i += 1
                Else
                    quoted = Not quoted
                End If
            ElseIf c = ","c AndAlso Not quoted Then
                cells.Add(current.ToString())
                current.Clear()
            Else
                current.Append(c)
            End If
            i += 1
        End While
        cells.Add(current.ToString())
        Return cells
    End Function
End Class
