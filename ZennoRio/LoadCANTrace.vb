' Loads CAN trace text files in several formats into a list of LongCANMsg objects for playback.
' LoadTrace reads the whole file once to count its lines and choose a format. It then reopens the
' file and calls GetNextLineForPlayback repeatedly; each call reads forward until one line of that
' format parses into a message, and closes the stream at end of file. LoadTrace shifts the times
' so the first message is at zero, can collect the distinct networks, and advances an optional
' progress bar. RemoveRepeatingChars collapses runs of spaces so that the space-split parsing of
' the standard format sees no empty tokens.
Imports System.IO


''' <summary>
''' This class has code for loading CAN Trace Files. There should just be a central place to put this code.
''' </summary>
''' <remarks></remarks>
Module LoadCANTrace
    ''' <summary>
    ''' Holds every line of the file during LoadTrace's first pass. Its count sets the progress bar
    ''' maximum, and its text is scanned for the Axiomatic marker. Because it is module level it is
    ''' shared by all calls, and it is cleared once the format is known.
    ''' </summary>
    Private strList As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Trace layouts that GetNextLineForPlayback can parse. All but JD_AXIOM_FORMAT and
    ''' RAVEN_STANDARD come from the file extension alone. Those two are used only for unrecognized
    ''' extensions, decided by whether any line contains "Axiomatic".
    ''' </summary>
    Private Enum CANTraceFileType
        RAVEN_STANDARD = 1
        RAVEN_LEGACY = 2
        VECTOR = 3
        JD_AXIOM_FORMAT = 4
        PCAN_TRC = 5
        CAN_LOG = 6
        MIDANO_LOG = 7
        CASE_SERVICE_LOG = 8
        JD_CAN_SNIFF = 9
    End Enum

    ''' <summary>
    ''' Result of LoadTrace: SUCCESSFULL once the file has been parsed, and ALREADY_OPEN whenever
    ''' the file could not be opened for reading.
    ''' </summary>
    Public Enum TRACE_LOAD_ENUM
        SUCCESSFULL = 1
        ALREADY_OPEN = 2
        UNKNOWN = 3
    End Enum

    ''' <summary>
    ''' Replaces the contents of msgList with the messages parsed from fileName, with times shifted
    ''' so the first message is at zero. The progress bar and networkList are optional. When
    ''' networkList is given, each m_Network value not already in it is appended in first-seen
    ''' order. The file is read twice: once to count lines and detect the format, then again to
    ''' parse.
    ''' </summary>
    Public Function LoadTrace(ByVal fileName As String, ByRef msgList As List(Of LongCanMsgLib.LongCANMsg), Optional ByRef pb As ProgressBar = Nothing, Optional ByRef networkList As List(Of Object) = Nothing) As TRACE_LOAD_ENUM
        Dim tracePlayBackStream As StreamReader
        Try
            tracePlayBackStream = File.OpenText(fileName)
        Catch e As Exception
            ' Any exception from File.OpenText ends up here and gets the same message and result,
            ' whether the file is locked, missing or denied. msgList is left untouched in that
            ' case.
            MsgBox("File is already open. You must close the file before you can play it back.", MsgBoxStyle.Information)
            Return TRACE_LOAD_ENUM.ALREADY_OPEN
        End Try
        ' First pass: buffer every line so the line count is known before parsing begins.
        Do Until tracePlayBackStream.EndOfStream
            strList.Add(tracePlayBackStream.ReadLine())
        Loop

        ' The bar spans the line count, but it is advanced once per parsed message, not once per
        ' line.
        If Not IsNothing(pb) Then
            pb.Minimum = 0
            pb.Maximum = strList.Count
            pb.Value = 0
        End If

        ' The first reader is now at end of stream. Closing it and opening a fresh reader below
        ' restarts at the first line, which GetNextLineForPlayback needs.
        tracePlayBackStream.Close()

        tracePlayBackStream = File.OpenText(fileName)

        Dim traceType As CANTraceFileType
        Dim fileExtension As String
        Dim myMsg As LongCanMsgLib.LongCANMsg
        Dim firstTimeValue As Double
        Dim x As Integer

        ' Takes everything after the last dot, so "trace.asc" yields "asc". With no dot,
        ' LastIndexOf returns -1 and the whole name becomes the extension, which then falls to the
        ' content check. The comparisons below are case-sensitive, so "TRACE.ASC" is not treated
        ' as VECTOR.
        fileExtension = fileName.Substring(fileName.LastIndexOf(".") + 1)

        If fileExtension = "asc" Then
            traceType = CANTraceFileType.VECTOR
        ElseIf fileExtension = "csv" Then
            traceType = CANTraceFileType.RAVEN_LEGACY
        ElseIf fileExtension = "trc" Then
            traceType = CANTraceFileType.PCAN_TRC
        ElseIf fileExtension = "log" Then
            traceType = CANTraceFileType.CAN_LOG
        ElseIf fileExtension = "csniff" Then
            traceType = CANTraceFileType.JD_CAN_SNIFF
        ElseIf fileExtension = "mick" Then
            traceType = CANTraceFileType.MIDANO_LOG
        ElseIf fileExtension = "cst" Then
            traceType = CANTraceFileType.CASE_SERVICE_LOG
        Else
            ' An unmatched extension defaults to RAVEN_STANDARD unless a buffered line contains
            ' "Axiomatic". The scan stops at the first such line.
            traceType = CANTraceFileType.RAVEN_STANDARD

            ' Determine what type of trace file we have.
            For x = 0 To strList.Count - 1
                If strList(x).Contains("Axiomatic") Then
                    traceType = CANTraceFileType.JD_AXIOM_FORMAT
                    Exit For
                End If
            Next
        End If

        ' The buffered lines are no longer needed. Clearing them leaves the shared list empty for
        ' the next load.
        strList.Clear()

        ' Clear the current message list.
        msgList.Clear()

        ' The first message's raw time becomes the origin. It is stored as zero, and every later
        ' message has this value subtracted.
        myMsg = GetNextLineForPlayback(traceType, tracePlayBackStream)
        firstTimeValue = myMsg.m_dblTime
        myMsg.m_dblTime = 0

        ' Loop while we haven't encountered the end of the file or we haven't closed the file from a button press.
        Do While ((myMsg.m_dwID <> 0) And (Not IsNothing(tracePlayBackStream.BaseStream)))
            If Not IsNothing(networkList) Then
                If Not networkList.Contains(myMsg.m_Network) Then
                    networkList.Add(myMsg.m_Network)
                End If
            End If
            msgList.Add(myMsg)
            ' The next message is fetched before the time adjustment, so the loop condition tests
            ' it on the next pass. GetNextLineForPlayback closes the stream at end of file, after
            ' which BaseStream is Nothing. The load therefore stops there, or when a message comes
            ' back with an ID of zero; that last fetched message is never added.
            myMsg = GetNextLineForPlayback(traceType, tracePlayBackStream)
            myMsg.m_dblTime -= firstTimeValue

            ' Axiom times are added onto the previous adjusted time. Example: raw times 2, 5, 4
            ' become 0, then 5-2+0 = 3, then 4-2+3 = 5.
            If traceType = CANTraceFileType.JD_AXIOM_FORMAT Then
                myMsg.m_dblTime += msgList(msgList.Count - 1).m_dblTime
            Else
                ' Other formats are kept non-decreasing. If the previous time was 1.5 and this one
                ' shifts to 1.2, it is raised to 1.5. The check is skipped for an ID of zero,
                ' which ends the loop anyway.
                If (myMsg.m_dwID <> 0 And (myMsg.m_dblTime < msgList(msgList.Count - 1).m_dblTime)) Then
                    myMsg.m_dblTime = msgList(msgList.Count - 1).m_dblTime
                End If
            End If

            If Not IsNothing(pb) Then
                If (pb.Value < pb.Maximum) Then
                    pb.Value += 1
                End If
                ' Every 250 messages the bar is repainted and pending window messages are
                ' processed, so the UI keeps responding during a long load. Sleep(0) yields the
                ' rest of the time slice.
                If (pb.Value Mod 250 = 0) Then
                    pb.Refresh()
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(0)
                End If
            End If

        Loop

        Return TRACE_LOAD_ENUM.SUCCESSFULL
    End Function

    ''' <summary>
    ''' Reads lines from fStream until one parses in the given format, and returns it as a message.
    ''' At end of file it closes fStream and returns the message in whatever state parsing left it.
    ''' Each case scans ahead on its own, then fills ID, network, DLC, data bytes and time from
    ''' fixed token positions. Values assigned as "&amp;H" strings rely on Visual Basic's implicit
    ''' conversion, which reads them as hexadecimal.
    ''' </summary>
    Private Function GetNextLineForPlayback(ByVal fileType As CANTraceFileType, ByRef fStream As StreamReader) As LongCanMsgLib.LongCANMsg
        Dim strTempArray As String()
        Dim strTempString As String
        Dim tempString As String
        Dim strTempArray2 As String()
        Dim strTempString2 As String
        Dim longMsg As LongCanMsgLib.LongCANMsg
        Dim counter As Integer
        Dim dteTempTime As Double
        Dim foundValidLine As Boolean, exceededDLC As Boolean
        Dim tempInteger As Integer
        Dim useSpace As Boolean

        ' A new message is built on each call, so any field the chosen format does not set keeps
        ' the constructor's value, not the previous message's value.
        longMsg = New LongCanMsgLib.LongCANMsg(8, Nothing, LongCanMsgLib.LongCANMsg.IDTypeEnum.PDUf_J1939_PROTECTED)
        exceededDLC = False

        ' The outer loop repeats while foundValidLine is False. RAVEN_STANDARD never sets that
        ' flag: it leaves through Exit Do, and uses Continue Do to reject a line and read the
        ' next. The other cases come back to the top only when a line passed their scan but then
        ' failed to parse, as a short VECTOR line can.
        Do
            strTempString = fStream.ReadLine()

            ' Reached the end of the file.
            If strTempString Is Nothing Then
                fStream.Close()
                Exit Do
            End If

            Select Case fileType
                ' Determine what trace type it is and parse accordingly.
                Case CANTraceFileType.RAVEN_STANDARD
                    ' Only lines starting with "t" or "r" are considered. Header and other lines
                    ' are skipped here.
                    Do While Not strTempString.StartsWith("t") And Not strTempString.StartsWith("r")
                        strTempString = fStream.ReadLine()
                        ' Reached the end of the file.
                        If strTempString Is Nothing Then
                            fStream.Close()
                            Return longMsg
                        End If
                    Loop

                    ' Trimming and collapsing spaces makes the single-space split produce one
                    ' token per field. Token 2 is the one-based network, token 3 the hex ID and
                    ' token 4 the DLC. Then come the data bytes, a "0" marker and, at index DLC+7,
                    ' the time.
                    strTempString = strTempString.TrimEnd(" "c)
                    strTempString = RemoveRepeatingChars(strTempString, " "c)
                    strTempArray = strTempString.Split(" "c)
                    If strTempArray.Length < 5 Then
                        Continue Do
                    End If

                    ' Error lines get ID -1 and DLC 0, so LoadTrace keeps them and continues. The
                    ' error text runs from "CAN Error" up to, but not including, the character
                    ' before its first "0". The time is read in microseconds from the 10
                    ' characters that start four past the first "0 0".
                    If strTempString.Contains("CAN Error") Then
                        longMsg.m_Network = CInt(strTempArray(2)) - 1
                        longMsg.m_dwID = -1
                        longMsg.m_bDLC = 0
                        longMsg.MyEString = strTempString.Substring(strTempString.IndexOf("CAN Error"))
                        longMsg.MyEString = longMsg.MyEString.Substring(0, longMsg.MyEString.IndexOf("0") - 1)
                        strTempString = strTempString.Substring(strTempString.IndexOf("0 0") + 4, 10)
                        longMsg.m_dblTime = Math.Abs(CDbl(strTempString)) / 1000000.0
                    Else
                        ' A line is rejected, and the next one read, if it has fewer tokens than
                        ' its DLC claims or any data token longer than two characters.
                        If strTempArray.Length < 5 + Val(strTempArray(4)) Then
                            Continue Do
                        End If

                        For counter = 0 To CInt(Val(strTempArray(4)) - 1)
                            If strTempArray(5 + counter).Length > 2 Then
                                Continue Do
                            End If
                        Next

                        longMsg.m_Network = CInt(strTempArray(2)) - 1
                        longMsg.m_dwID = CInt(Val("&H" & UCase(strTempArray(3))))
                        ' A message whose GetPGN() is zero is also rejected. Network and ID have
                        ' already been written, but the next accepted line overwrites them.
                        If longMsg.GetPGN() = 0 Then
                            Continue Do
                        End If

                        longMsg.m_bDLC = CInt(Val(strTempArray(4)))
                        ' Copies DLC hex bytes into m_bData. exceededDLC is also set when the
                        ' token right after the data is missing or is anything other than exactly
                        ' "0". In that case the time is not parsed, but the message is still
                        ' returned.
                        For counter = 0 To longMsg.m_bDLC - 1
                            If Not strTempArray(5 + counter).Length > 2 Then
                                longMsg.m_bData(counter) = CByte(Val("&H" & UCase(strTempArray(5 + counter))))
                            Else
                                exceededDLC = True
                                Exit For
                            End If
                        Next

                        If strTempArray.Length < 5 + longMsg.m_bDLC + 1 Then
                            exceededDLC = True
                        ElseIf strTempArray(5 + longMsg.m_bDLC).Length > 1 Or strTempArray(5 + longMsg.m_bDLC) <> "0" Then
                            exceededDLC = True
                        End If

                        If Not exceededDLC Then
                            ' The time is at index DLC+7: with DLC 8, data fills tokens 5 to 12,
                            ' the "0" marker is token 13 and the time is token 15. A dot is
                            ' removed before dividing by one million, so "12.345678" becomes
                            ' 12345678 and then 12.345678 seconds. A plain "2500000" gives 2.5.
                            tempInteger = CInt(Val(strTempArray(4)) + 7)
                            If strTempArray.Length > tempInteger Then
                                If strTempArray(tempInteger).Contains(".") Then
                                    strTempString = strTempArray(tempInteger)
                                    strTempArray = strTempString.Split("."c)
                                    strTempString = strTempArray(0) & strTempArray(1)
                                Else
                                    strTempString = strTempArray(tempInteger)
                                End If

                                If IsNumeric(strTempString) Then
                                    longMsg.m_dblTime = Math.Abs(CDbl(strTempString)) / 1000000.0
                                Else
                                    ' A non-numeric time only raises a message box. The message is
                                    ' still returned, with no time set here.
                                    MsgBox("Time stamp '" & strTempString & "' is not a valid time.", MsgBoxStyle.Exclamation)
                                End If
                            Else
                                ' A line with no time token gets time 0.
                                longMsg.m_dblTime = 0
                            End If
                        End If
                    End If
                    Exit Do
                Case CANTraceFileType.RAVEN_LEGACY
                    ' A legacy line qualifies when splitting on colons gives exactly four parts,
                    ' it has no "//", and its second comma field exists and is not "0". The fields
                    ' are: time as h:m:s:ms, hex ID, decimal DLC, then data bytes. The first line
                    ' is tested with Contains("//"), while later lines are tested with
                    ' StartsWith("//").
                    strTempArray = strTempString.Split(":"c)
                    If strTempArray.Length = 4 And Not strTempString.Contains("//") Then
                        strTempArray = strTempString.Split(","c)
                        If strTempArray.Length < 2 OrElse strTempArray(1) = "0" Then
                            foundValidLine = False
                        Else
                            foundValidLine = True
                        End If
                    Else
                        foundValidLine = False
                    End If

                    Do While foundValidLine = False
                        strTempString = fStream.ReadLine()
                        ' Reached the end of the file.
                        If strTempString Is Nothing Then
                            fStream.Close()
                            Return longMsg
                        End If
                        strTempArray = strTempString.Split(":"c)
                        If strTempArray.Length = 4 And Not strTempString.StartsWith("//") Then
                            strTempArray = strTempString.Split(","c)
                            If strTempArray.Length < 2 OrElse strTempArray(1) = "0" Then
                                foundValidLine = False
                            Else
                                foundValidLine = True
                            End If
                        Else
                            foundValidLine = False
                        End If
                    Loop

                    If foundValidLine = True Then
                        strTempArray = strTempString.Split(","c)

                        ' Only a positive ID fills DLC, data and time. This format never sets the
                        ' network.
                        longMsg.m_dwID = Val("&H" & UCase(strTempArray(1)))
                        If longMsg.m_dwID > 0 Then
                            longMsg.m_bDLC = CInt(strTempArray(2))

                            ' A missing data token, or one longer than two characters, stops the
                            ' copy.
                            For x As Integer = 0 To longMsg.m_bDLC - 1
                                If strTempArray.Length > 3 + x AndAlso strTempArray(3 + x).Length <= 2 Then
                                    longMsg.m_bData(x) = Val("&H" & UCase(strTempArray(3 + x)))
                                Else
                                    Exit For
                                End If
                            Next

                            ' Converts the colon-separated first field to seconds: "01:02:03:500"
                            ' gives 3600 + 120 + 3 + 0.5 = 3723.5.
                            strTempArray = strTempArray(0).Split(":"c)
                            dteTempTime = Val(strTempArray(0)) * 3600
                            dteTempTime += Val(strTempArray(1)) * 60
                            dteTempTime += Val(strTempArray(2))
                            dteTempTime += Val(strTempArray(3)) / 1000

                            longMsg.m_dblTime = dteTempTime

                        End If
                    End If
                    Exit Select
                Case CANTraceFileType.VECTOR
                    ' Tabs and spaces both separate tokens, and empty entries are dropped. A data
                    ' line has an ID ending in "x" at token 2. Excluding "Rx" and "Tx" stops a
                    ' direction token in that position from passing, since those also end in "x".
                    strTempArray = strTempString.Split(New String() {vbTab, " "}, StringSplitOptions.RemoveEmptyEntries)
                    If strTempArray.Length >= 3 AndAlso strTempArray(2).EndsWith("x") AndAlso Not strTempArray(2).Contains("Rx") AndAlso Not strTempArray(2).Contains("Tx") Then
                        foundValidLine = True
                    Else
                        foundValidLine = False
                    End If

                    Do While foundValidLine = False
                        strTempString = fStream.ReadLine()
                        ' Reached the end of the file.
                        If strTempString Is Nothing Then
                            fStream.Close()
                            Return longMsg
                        End If
                        strTempArray = strTempString.Split(New String() {vbTab, " "}, StringSplitOptions.RemoveEmptyEntries)
                        If strTempArray.Length >= 3 AndAlso strTempArray(2).EndsWith("x") AndAlso Not strTempArray(2).Contains("Rx") AndAlso Not strTempArray(2).Contains("Tx") Then
                            foundValidLine = True
                        Else
                            foundValidLine = False
                        End If
                    Loop

                    If foundValidLine = True Then

                        ' Token 0 is the time in seconds, 1 the one-based channel, 2 the ID with
                        ' its trailing "x" trimmed, 5 the hex DLC, and 6 onward the data. Tokens 3
                        ' and 4 are not read.
                        longMsg.m_dwID = "&H" & strTempArray(2).TrimEnd("x")
                        longMsg.m_Network = CInt(strTempArray(1)) - 1
                        longMsg.m_bDLC = CByte("&H" & strTempArray(5))
                        ' If the line holds fewer than DLC+6 tokens, the ID is zeroed and
                        ' foundValidLine cleared. The outer loop then reads another line instead
                        ' of returning a partial message.
                        If strTempArray.Length >= longMsg.m_bDLC + 6 Then
                            For x As Integer = 0 To longMsg.m_bDLC - 1
                                If strTempArray.Length > 6 + x Then
                                    longMsg.m_bData(x) = "&H" & strTempArray(6 + x)
                                End If
                            Next
                            longMsg.m_dblTime = strTempArray(0)
                        Else
                            longMsg.m_dwID = 0
                            foundValidLine = False
                        End If
                    End If
                    Exit Select
                Case CANTraceFileType.JD_AXIOM_FORMAT
                    ' Axiom lines need six or more space-separated tokens, with a "+" in token 3.
                    ' Token 1 is the time in milliseconds, 2 the hex ID, 4 the hex DLC, and 5
                    ' onward the data. LoadTrace later adds these times onto the previous
                    ' message's time.
                    strTempArray = strTempString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                    If strTempArray.Length >= 6 AndAlso strTempArray(3).Contains("+") Then
                        foundValidLine = True
                    Else
                        foundValidLine = False
                    End If

                    Do While foundValidLine = False
                        strTempString = fStream.ReadLine()
                        ' Reached the end of the file.
                        If strTempString Is Nothing Then
                            fStream.Close()
                            Return longMsg
                        End If
                        strTempArray = strTempString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                        If strTempArray.Length >= 6 AndAlso strTempArray(3).Contains("+") Then
                            foundValidLine = True
                        Else
                            foundValidLine = False
                        End If
                    Loop

                    If foundValidLine = True Then
                        longMsg.m_dwID = "&H" & strTempArray(2)
                        longMsg.m_bDLC = "&H" & strTempArray(4)

                        For x As Integer = 0 To longMsg.m_bDLC - 1
                            ' Only bytes whose token exists are copied; the rest keep their prior
                            ' values.
                            If Not strTempArray.Length < 6 + x Then
                                longMsg.m_bData(x) = "&H" & strTempArray(5 + x)
                            End If
                        Next

                        longMsg.m_dblTime = strTempArray(1) / 1000.0
                    End If
                    Exit Select
                Case CANTraceFileType.PCAN_TRC
                    ' PCAN lines need six or more tokens, with token 0 ending in ")". Token 1 is
                    ' milliseconds, 2 the network taken as written with no one subtracted, 4 the
                    ' hex ID, 6 the hex DLC, and 7 onward the data.
                    strTempArray = strTempString.Split(New String() {vbTab, " "}, StringSplitOptions.RemoveEmptyEntries)
                    If strTempArray.Length >= 6 AndAlso strTempArray(0).EndsWith(")") Then
                        foundValidLine = True
                    Else
                        foundValidLine = False
                    End If

                    Do While foundValidLine = False
                        strTempString = fStream.ReadLine()
                        ' Reached the end of the file.
                        If strTempString Is Nothing Then
                            fStream.Close()
                            Return longMsg
                        End If
                        strTempArray = strTempString.Split(New String() {vbTab, " "}, StringSplitOptions.RemoveEmptyEntries)
                        If strTempArray.Length >= 6 AndAlso strTempArray(0).EndsWith(")") Then
                            foundValidLine = True
                        Else
                            foundValidLine = False
                        End If
                    Loop

                    If foundValidLine = True Then
                        longMsg.m_dwID = "&H" & strTempArray(4)
                        longMsg.m_Network = strTempArray(2)
                        longMsg.m_bDLC = "&H" & strTempArray(6)
                        For x As Integer = 0 To longMsg.m_bDLC - 1
                            If strTempArray.Length > 7 + x Then
                                longMsg.m_bData(x) = "&H" & strTempArray(7 + x)
                            End If
                        Next
                        longMsg.m_dblTime = strTempArray(1) / 1000.0
                    End If
                    Exit Select
                Case CANTraceFileType.CAN_LOG
                    ' CAN_LOG tries four layouts on each line, in order, and reads the next line
                    ' until one parses fully. The flag starts False so the loop body runs at least
                    ' once, on the line already read.
                    foundValidLine = False

                    Do While foundValidLine = False
                        strTempArray = strTempString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                        ' First layout: nine or more tokens, token 4 containing "can" and token 5
                        ' containing "r" or "t". Token 0 is the numeric time, 3 the network, 6 the
                        ' hex ID, 7 the decimal DLC, and 8 onward the data. A failed numeric or
                        ' length check clears the flag and moves on. This branch has no exception
                        ' handler around its conversions.
                        If strTempArray.Length >= 9 AndAlso strTempArray(4).Contains("can") AndAlso ((strTempArray(5).Contains("r")) Or (strTempArray(5).Contains("t"))) Then
                            foundValidLine = True
                            If IsNumeric(strTempArray(0)) Then
                                longMsg.m_dblTime = strTempArray(0)
                                longMsg.m_Network = strTempArray(3)
                                If IsNumeric("&H" & strTempArray(6)) Then
                                    longMsg.m_dwID = "&H" & strTempArray(6)
                                    If IsNumeric(strTempArray(7)) Then
                                        longMsg.m_bDLC = CInt(strTempArray(7))
                                        If strTempArray.Length >= 8 + longMsg.m_bDLC Then
                                            For x As Integer = 0 To longMsg.m_bDLC - 1
                                                longMsg.m_bData(x) = "&H" & strTempArray(8 + x)
                                            Next
                                        Else
                                            foundValidLine = False
                                        End If
                                    Else
                                        foundValidLine = False
                                    End If
                                Else
                                    foundValidLine = False
                                End If
                            Else
                                foundValidLine = False
                            End If
                            If foundValidLine = False Then
                                strTempString = fStream.ReadLine()

                                ' Reached the end of the file.
                                If strTempString Is Nothing Then
                                    fStream.Close()
                                    Return longMsg
                                End If
                            End If
                        ElseIf strTempArray.Length >= 3 AndAlso strTempArray(0).Contains("(") And strTempArray(0).Contains(")") And strTempArray(1).Contains("can") And strTempArray(2).Contains("#") Then
                            ' Second layout, "(time) canN ID#DATA". The time inside the
                            ' parentheses is reduced modulo 100000, so 1234567.25 becomes
                            ' 34567.25. The DLC is half the length of the data text, and each two
                            ' characters form one byte: "1AB#0102" gives ID &H1AB, DLC 2, bytes 01
                            ' and 02. Any conversion failure skips the line.
                            strTempString2 = strTempArray(0).Trim("() ".ToCharArray)
                            If IsNumeric(strTempString2) Then
                                foundValidLine = True
                                Try
                                    longMsg.m_dblTime = CDbl(strTempString2) Mod 100000
                                    longMsg.m_Network = strTempArray(1)
                                    strTempString2 = strTempArray(2)
                                    strTempArray = strTempString2.Split("#"c)
                                    If strTempArray.Length >= 2 Then
                                        longMsg.m_dwID = "&H" & strTempArray(0)
                                        longMsg.m_bDLC = CInt(strTempArray(1).Length / 2)
                                        For x As Integer = 0 To longMsg.m_bDLC - 1
                                            longMsg.m_bData(x) = "&H" & strTempArray(1).Substring(x * 2, 2)
                                        Next
                                    Else
                                        foundValidLine = False
                                    End If
                                Catch ex As Exception
                                    foundValidLine = False
                                End Try
                            End If
                            If foundValidLine = False Then
                                strTempString = fStream.ReadLine()
                                ' Reached the end of the file.
                                If strTempString Is Nothing Then
                                    fStream.Close()
                                    Return longMsg
                                End If
                            End If
                        ElseIf strTempArray.Length >= 5 AndAlso strTempArray(0).Contains("(") And strTempArray(2).Contains("can") And strTempArray(4).Contains("[") Then
                            ' Third layout. Token 1 holds an h:m:s time with a trailing ")", token
                            ' 2 is "can" plus the network, 3 the hex ID, and 4 the DLC in
                            ' brackets. "12:00:01.5)" gives 43201.5 seconds. If the time lacks
                            ' exactly three parts, dteTempTime keeps its previous value. Every
                            ' token from 5 to the end is copied as data, whatever the DLC says.
                            foundValidLine = True
                            Try
                                strTempArray(1) = strTempArray(1).Trim(")"c)
                                strTempArray2 = strTempArray(1).Split(":"c)
                                If strTempArray2.Length = 3 Then
                                    dteTempTime = CDbl(strTempArray2(0)) * 3600
                                    dteTempTime += CDbl(strTempArray2(1)) * 60
                                    dteTempTime += CDbl(strTempArray2(2))
                                End If
                                longMsg.m_dblTime = dteTempTime
                                longMsg.m_dwID = "&H" & strTempArray(3)
                                longMsg.m_bDLC = CByte(strTempArray(4).Trim("[]".ToCharArray))
                                ' Remove(0, 3) strips the first three characters, so "can1" gives
                                ' network 1 with no one subtracted.
                                longMsg.m_Network = strTempArray(2).Remove(0, 3)
                                For x As Integer = 5 To strTempArray.Length - 1
                                    longMsg.m_bData(x - 5) = "&H" & strTempArray(x)
                                Next

                            Catch ex As Exception
                                foundValidLine = False
                            End Try
                            If foundValidLine = False Then
                                strTempString = fStream.ReadLine()
                                ' Reached the end of the file.
                                If strTempString Is Nothing Then
                                    fStream.Close()
                                    Return longMsg
                                End If
                            End If
                        ElseIf strTempArray.Length >= 7 AndAlso strTempArray(0).Contains("(") And strTempArray(1).Contains("can") And strTempArray(6).Contains("[") Then
                            ' Fourth layout: "(time)" in token 0, "canN" in token 1, the hex ID in
                            ' token 5 and the "[n]" DLC in token 6, with data from token 7. A
                            ' token right after the data that contains "ERRORFRAME" is kept in
                            ' MyEString.
                            foundValidLine = True
                            Try
                                strTempArray(0) = strTempArray(0).Trim("()".ToCharArray)
                                longMsg.m_dblTime = Val(strTempArray(0))
                                longMsg.m_dwID = "&H" & strTempArray(5)
                                longMsg.m_bDLC = CByte(strTempArray(6).Trim("[]".ToCharArray))
                                longMsg.m_Network = strTempArray(1).Remove(0, 3)
                                For x As Integer = 0 To longMsg.m_bDLC - 1
                                    longMsg.m_bData(x) = "&H" & strTempArray(x + 7)
                                Next
                                If strTempArray.Length > 7 + longMsg.m_bDLC Then
                                    If strTempArray(7 + longMsg.m_bDLC).Contains("ERRORFRAME") Then
                                        longMsg.MyEString = strTempArray(7 + longMsg.m_bDLC)
                                    End If
                                End If
                            Catch ex As Exception
                                foundValidLine = False
                            End Try
                            If foundValidLine = False Then
                                strTempString = fStream.ReadLine()
                                ' Reached the end of the file.
                                If strTempString Is Nothing Then
                                    fStream.Close()
                                    Return longMsg
                                End If
                            End If
                        Else
                            ' A line that matches none of the layouts is skipped.
                            strTempString = fStream.ReadLine()

                            ' Reached the end of the file.
                            If strTempString Is Nothing Then
                                fStream.Close()
                                Return longMsg
                            End If
                        End If


                    Loop
                    Exit Select
                Case CANTraceFileType.MIDANO_LOG
                    ' A line containing "->" uses the arrow layout, where the ID is built from
                    ' several tokens. Otherwise token 1 holds the whole hex ID. Lines containing a
                    ' tab are split on tabs, others on spaces, and either way more than six tokens
                    ' are required.
                    useSpace = True
                    If strTempString.Contains("->") Then
                        useSpace = False
                    End If

                    If strTempString.Contains(vbTab) Then
                        strTempArray = strTempString.Split(New String() {vbTab}, StringSplitOptions.RemoveEmptyEntries)
                    Else
                        strTempArray = strTempString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                    End If

                    If (useSpace = False) AndAlso (strTempArray.Length > 6) AndAlso (strTempArray(2).Contains("->")) Then
                        foundValidLine = True
                    ElseIf (useSpace = True) AndAlso (strTempArray.Length > 6) Then
                        foundValidLine = True
                    Else
                        foundValidLine = False
                    End If
                    Do While (foundValidLine = False)
                        strTempString = fStream.ReadLine()
                        If strTempString Is Nothing Then
                            fStream.Close()
                            Return longMsg
                        End If

                        useSpace = True
                        If strTempString.Contains("->") Then
                            useSpace = False
                        End If

                        If strTempString.Contains(vbTab) Then
                            strTempArray = strTempString.Split(New String() {vbTab}, StringSplitOptions.RemoveEmptyEntries)
                        Else
                            strTempArray = strTempString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                        End If

                        If (useSpace = False) AndAlso (strTempArray.Length > 6) AndAlso (strTempArray(2).Contains("->")) Then
                            foundValidLine = True
                        ElseIf (useSpace = True) AndAlso (strTempArray.Length > 6) Then
                            foundValidLine = True
                        Else
                            foundValidLine = False
                        End If
                    Loop

                    If (foundValidLine = True) Then
                        If useSpace = False Then
                            ' Arrow ID: token 0 (decimal) shifted left 26, plus token 1 (hex)
                            ' shifted left 8, plus the hex before "->" in token 2 as the low byte,
                            ' plus the hex after it shifted left 8 unless it is "*". Example "3 EF
                            ' 21->80": &H0C000000 + &HEF00 + &H21 + &H8000 = &H0C016F21.
                            longMsg.m_dwID = CInt(strTempArray(0)) << 26
                            longMsg.m_dwID += CInt("&H" & strTempArray(1)) << 8
                            longMsg.m_dwID += CInt("&H" & strTempArray(2).Split("-"c)(0))

                            ' Splitting "21->80" on "-" leaves ">80" after the arrow, and
                            ' Remove(0, 1) drops the ">".
                            tempString = strTempArray(2).Split("-"c)(1).Remove(0, 1)
                            If tempString <> "*" Then
                                longMsg.m_dwID += (CInt("&H" & tempString) << 8)
                            End If
                        Else
                            longMsg.m_dwID = "&H" & strTempArray(1)
                        End If
                        longMsg.m_Network = 0
                        ' Both layouts use network 0, the hex DLC at token 3, data from token 4,
                        ' and the time in the token just after the data.
                        longMsg.m_bDLC = CByte("&H" & strTempArray(3))

                        For x As Integer = 0 To longMsg.m_bDLC - 1
                            longMsg.m_bData(x) = "&H" & strTempArray(4 + x)
                        Next
                        longMsg.m_dblTime = strTempArray(4 + longMsg.m_bDLC)
                    End If
                    Exit Select
                Case CANTraceFileType.CASE_SERVICE_LOG
                    ' Service-log lines need 13 or more tokens, with "H(ID):" in token 2. Thirteen
                    ' tokens guarantee that tokens 5 to 12 exist for the fixed eight data bytes.
                    ' Token 1 is the time in hex milliseconds, so "3E8" gives 1000 and then 1.0
                    ' second. Token 3 is the hex ID, and the network is always 0.
                    strTempArray = strTempString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                    If strTempArray.Length >= 13 AndAlso strTempArray(2).Contains("H(ID):") Then
                        foundValidLine = True
                    Else
                        foundValidLine = False
                    End If

                    Do While foundValidLine = False
                        strTempString = fStream.ReadLine()
                        If strTempString Is Nothing Then
                            fStream.Close()
                            Return longMsg
                        End If

                        strTempArray = strTempString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                        If strTempArray.Length >= 13 AndAlso strTempArray(2).Contains("H(ID):") Then
                            foundValidLine = True
                        Else
                            foundValidLine = False
                        End If
                    Loop

                    If (foundValidLine = True) Then

                        longMsg.m_dblTime = CDbl("&H" & strTempArray(1)) / 1000.0
                        longMsg.m_dwID = "&H" & strTempArray(3)
                        longMsg.m_Network = 0
                        longMsg.m_bDLC = 8
                        For x As Integer = 0 To longMsg.m_bDLC - 1
                            longMsg.m_bData(x) = "&H" & strTempArray(5 + x)
                        Next
                    End If
                    Exit Select
                Case CANTraceFileType.JD_CAN_SNIFF
                    ' Sniff lines must contain "Xtd", have no "//", and split into nine or more
                    ' tokens. Token 2 is the one-based network, 3 the hex ID, 4 the decimal DLC,
                    ' and 5 onward the data. The time sits two tokens past the data and is taken
                    ' without scaling: with DLC 8, data fills tokens 5 to 12 and the time is token
                    ' 15.
                    If strTempString.Contains("Xtd") And Not strTempString.Contains("//") Then

                        strTempArray = strTempString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                        If strTempArray.Length >= 9 Then
                            foundValidLine = True
                        Else
                            foundValidLine = False
                        End If
                    Else
                        foundValidLine = False
                    End If

                    Do While foundValidLine = False
                        strTempString = fStream.ReadLine()
                        If strTempString Is Nothing Then
                            fStream.Close()
                            Return longMsg
                        End If

                        If strTempString.Contains("Xtd") And Not strTempString.Contains("//") Then

                            strTempArray = strTempString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                            If strTempArray.Length >= 9 Then
                                foundValidLine = True
                            Else
                                foundValidLine = False
                            End If
                        Else
                            foundValidLine = False
                        End If
                    Loop


                    If (foundValidLine = True) And Not IsNothing(strTempArray) Then

                        longMsg.m_dwID = "&H" & strTempArray(3)
                        longMsg.m_Network = CInt(strTempArray(2)) - 1
                        longMsg.m_bDLC = CInt(strTempArray(4))
                        longMsg.m_dblTime = strTempArray(7 + longMsg.m_bDLC)

                        For x As Integer = 0 To longMsg.m_bDLC - 1
                            longMsg.m_bData(x) = "&H" & strTempArray(5 + x)
                        Next
                    End If

            End Select


        Loop While (foundValidLine = False)

        ' Reached after a successful parse, or after end of file closed the stream at the top of
        ' the loop.
        Return longMsg
    End Function


    ''' <summary>
    ''' Collapses each run of rChar into a single character and leaves other characters alone: "a
    ''' b  c" becomes "a b c". The first character is always kept, so a leading run also shrinks to
    ''' one. tempString must hold at least one character, because index 0 is read without a check.
    ''' It is passed ByRef but never changed.
    ''' </summary>
    Public Function RemoveRepeatingChars(ByRef tempString As String, ByVal rChar As Char) As String
        Dim previousChar As Char
        Dim cleanString As String
        previousChar = tempString(0)
        cleanString = ""
        cleanString += tempString(0)

        For x As Integer = 1 To tempString.Length - 1
            ' A character is dropped only when it equals rChar and the last kept character is also
            ' rChar.
            If (tempString(x) <> rChar) Or (tempString(x) <> previousChar) Then
                cleanString += tempString(x)
                previousChar = tempString(x)
            End If
        Next
        Return cleanString
    End Function


End Module
