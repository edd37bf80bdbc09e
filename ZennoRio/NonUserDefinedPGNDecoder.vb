' Turns one received CAN message into human-readable output: GetNameFieldFromNUDPGN builds a
' one-line summary string and GetParsedDataFromNUDPGN appends named signal entries to a
' caller-supplied list. The two functions are independent, but both take the PGN from
' CANDef.GetPGN and then run a Select Case over the same J1939/ISOBUS groups: transport protocol
' control, TC process data, ECU-to-VT commands, address claim, memory access, component
' identification and proprietary messages. Field extraction is delegated to the stack's
' TransportProtocol, Network, MemAccess, DTCClass and DDINameLookup helpers, and any PGN not
' matched falls through to Nmea2000Class. Each function's Boolean result tells the caller whether
' the message was recognised, so the caller can stop any further generic conversion when it is
' True.
Imports LongCanMsgLib

Module NonUserDefinedPGNDecoder

    'Static DDINameLookup object.
    Private DDILookup As New ZennoRio.DDINameLookup

    ''' <summary>Looks up the non VT PGN decoded name for the specified message.</summary>
    ''' <param name="msg">Message to find the name for.</param>
    ''' <param name="tempString">String in which the name is returned.</param>
    ''' <returns>True if msg is a valid message (or PGN) and a name was found.</returns>
    Public Function GetNameFieldFromNUDPGN(ByVal msg As LongCANMsg, ByRef tempString As String) As Boolean
        'function returns true if msg is recognized as one of the legally defined
        'J/1939 blocks, and false if not. If true, the CAN string conversion should
        'stop

        Dim retVal As Boolean = True
        ' The PDU1 cases below (for example &HEA00 and &HEC00) have a zero low byte, so they can
        ' only match if GetPGN returns the group number with the destination byte cleared. There
        ' is no Try in this function, so any exception from the byte indexing or from the stack
        ' helpers reaches the caller.
        Dim PGN As Integer = RavenVBJ1939Stack.CANDef.GetPGN(msg)
        ' Clearing the string first means every False return, and every recognised case that
        ' writes nothing (such as DPO), hands back an empty string instead of whatever the caller
        ' passed in.
        tempString = ""

        'First get min length for this PGN
        If msg.m_bDLC > 0 Then

            ' A zero DLC is the only length check made here. The cases then read fixed byte
            ' positions up to index 7, so callers should pass messages whose m_bData holds the
            ' bytes each case reads.
            Select Case PGN

                Case &HC800 'ETP.CM
                    ' Byte 0 selects the ETP connection-management kind. DPO and any unlisted
                    ' control value leave tempString empty while retVal stays True, so the caller
                    ' still treats the message as handled.
                    Select Case msg.m_bData(0)
                        Case &H15 'Clear to send
                            ' Bytes 5–7 hold the packed PGN (little-endian), bytes 2–4 the next
                            ' packet number and byte 1 the packet count. Example: data 15 10 01 00
                            ' 00 00 E7 00 gives "ETP.CM CTS - PGN: E700; Next Pckt: 1; Num Pckts:
                            ' 16". Hex adds no leading zeros, so PGN 0x00EF00 prints as "EF00".
                            tempString = "ETP.CM CTS - PGN: " & Hex((CUInt(msg.m_bData(7)) << 16) Or (CUInt(msg.m_bData(6)) << 8) Or msg.m_bData(5)) & "; Next Pckt: " & CStr((CUInt(msg.m_bData(4)) << 16) Or (CUInt(msg.m_bData(3)) << 8) Or msg.m_bData(2)) _
                                        & "; Num Pckts: " & CStr(msg.m_bData(1))
                        Case &H14 'RTS
                            ' The RTS byte count is a 32-bit little-endian value from bytes 1–4,
                            ' so data 14 00 10 00 00 … gives "Num Bytes: 4096". The PGN is decoded
                            ' the same way as for CTS.
                            tempString = "ETP.CM RTS - PGN: " & Hex((CUInt(msg.m_bData(7)) << 16) Or (CUInt(msg.m_bData(6)) << 8) Or msg.m_bData(5)) & "; Num Bytes: " & CStr((CUInt(msg.m_bData(4)) << 24) Or (CUInt(msg.m_bData(3)) << 16) Or (CUInt(msg.m_bData(2)) << 8) Or msg.m_bData(1))
                        Case &HFF
                            tempString = "ETP.CM ABORT"
                        Case &H17 'EOM
                            tempString = "ETP.CM EOM ACK"
                        Case &H16
                            'DPO, leave blank at this time
                    End Select

                Case &HCB00 'TC Process Data Message
                    ' The DDI is the little-endian 16-bit value in bytes 2–3. For example, byte 2
                    ' = &H74 and byte 3 = &H00 give DDI 116.
                    Dim ddi As Integer = msg.m_bData(2) Or (CInt(msg.m_bData(3)) << 8)
                    tempString = "TC Process Data Message"
                    ' GetDDIName is called on the DDINameLookup type itself. A Nothing result
                    ' means the DDI is unknown, and the text stays at the generic "TC Process Data
                    ' Message" without a label.
                    Dim ddiStruct As DDINameLookup.DDIDecodeStruct = DDINameLookup.GetDDIName(ddi)
                    If Not IsNothing(ddiStruct) Then
                        tempString = tempString & " - " & ddiStruct.label
                    End If

                Case &HE700 'ECU to VT block - autocreated from J1939
                    ' The prefix is set before the inner Select, so a VT function code not listed
                    ' below yields just "ECU To VT -> " and still returns True.
                    tempString = "ECU To VT -> "
                    Select Case msg.m_bData(0)
                        Case &HA0
                            tempString = tempString & "Hide/Show Object"
                        Case &HA1
                            tempString = tempString & "Enabled/Disable Object"
                        Case &HA8
                            tempString = tempString & "Change Numeric Value"
                        Case &HAD
                            tempString = tempString & "Change Active Mask"
                        Case &HAE
                            tempString = tempString & "Change Soft Key Mask"
                        Case &HB3
                            tempString = tempString & "Change String Value"
                    End Select

                Case &HEA00
                    ' Byte 1 is printed before byte 0, each padded to two hex digits, so the
                    ' requested number reads most-significant first. Example: data 00 EE 00 gives
                    ' "PGN Request - 0xEE00".
                    tempString = "PGN Request - 0x" + Hex(msg.m_bData(1)).PadLeft(2, "0") + Hex(msg.m_bData(0)).PadLeft(2, "0")

                Case &HEB00
                    Dim j, len As Integer
                    Dim dataByte As Byte
                    tempString = "TP.Data... " + """"
                    ' Byte 0 is skipped as the packet sequence number, and bytes 1 to DLC-1 are
                    ' appended raw through Chr with no filtering of control characters (the health
                    ' message below does filter them). With DLC 1 the loop runs zero times, and
                    ' the result is TP.Data... followed by two quote marks.
                    len = msg.m_bDLC - 1
                    For j = 1 To len
                        dataByte = msg.m_bData(j)
                        tempString = tempString & Chr(dataByte)
                    Next j
                    tempString = tempString & """"

                Case &HEC00 '<- TP ASNT control messages
                    Select Case msg.m_bData(0)
                        Case &H11 'Clear to send
                            ' Each transport-protocol field is decoded by a TransportProtocol
                            ' helper from the data array. Only the PGN is shown in hex; the packet
                            ' and byte counts are shown in decimal.
                            tempString = "TP.CM CTS - PGN: " & Hex(RavenVBJ1939Stack.TransportProtocol.GetPGNFromTPCmdMsg(msg.m_bData)) & "; Next Pckt: " & CStr(RavenVBJ1939Stack.TransportProtocol.GetNextPacketFromTPCTSMsg(msg.m_bData)) _
                                        & "; Num Pckts: " & CStr(RavenVBJ1939Stack.TransportProtocol.GetNumPacketsFromTPCTSMsg(msg.m_bData))
                        Case &H10 'RTS
                            tempString = "TP.CM RTS - PGN: " & Hex(RavenVBJ1939Stack.TransportProtocol.GetPGNFromTPCmdMsg(msg.m_bData)) & "; Num Pckts: " & CStr(RavenVBJ1939Stack.TransportProtocol.GetTotalPacketsFromTPRTSMsg(msg.m_bData)) & "; Num Bytes: " & CStr(RavenVBJ1939Stack.TransportProtocol.GetTotalBytesFromTPRTSMsg(msg.m_bData))
                        Case &H20 'BAM
                            tempString = "TP.CM BAM - PGN: " & Hex(RavenVBJ1939Stack.TransportProtocol.GetPGNFromTPCmdMsg(msg.m_bData)) & "; Num Pckts: " & CStr(RavenVBJ1939Stack.TransportProtocol.GetTotalPacketsFromTPRTSMsg(msg.m_bData)) & "; Num Bytes: " & CStr(RavenVBJ1939Stack.TransportProtocol.GetTotalBytesFromTPRTSMsg(msg.m_bData))
                        Case &HFF
                            tempString = "TP.CM ABORT"
                        Case &H13 'EOM
                            tempString = "TP.CM EOM ACK"
                        Case &H12
                            'DPO, leave blank at this time
                    End Select

                Case &HEE00 'Address claimed, pull data out of this CAN ID because it is unique to this system
                    ' The NAME fields are read by the Network helpers' byte-array overloads.
                    ' GetParsedDataFromNUDPGN instead packs the same eight bytes into a UInt64 and
                    ' calls its overloads, so both paths should stay consistent if either one
                    ' changes.
                    tempString = "SN: " & RavenVBJ1939Stack.Network.jGetSerialNo(msg.m_bData) _
                                & ",MN: " & RavenVBJ1939Stack.Network.jGetManfCode(msg.m_bData) _
                                & ",ECU Inst: " & RavenVBJ1939Stack.Network.jGetECUInst(msg.m_bData) _
                                & ",Func Inst: " & RavenVBJ1939Stack.Network.jGetFuncInst(msg.m_bData) _
                                & ",Func: " & RavenVBJ1939Stack.Network.jGetFuncCode(msg.m_bData) _
                                & ",Vehicle Sys: " & RavenVBJ1939Stack.Network.jGetVehSyst(msg.m_bData) _
                                & ",Vehicle Sys Inst: " & RavenVBJ1939Stack.Network.jGetVehSystInst(msg.m_bData) _
                                & ",Ind Group: " & RavenVBJ1939Stack.Network.jGetIndGrp(msg.m_bData) _
                                & ",Arb Cap: " & RavenVBJ1939Stack.Network.jGetArbCapBit(msg.m_bData)

                Case &HD700 'Mem Access message
                    tempString = "Mem Access.Data"

                Case &HD800 'DM15 Response
                    ' The whole DM15 and DM14 descriptions come from MemAccess. This module adds
                    ' no prefix to them.
                    tempString = RavenVBJ1939Stack.MemAccess.GetDM15ResponseString(msg.m_bData)

                Case &HD900 'DM14 Request
                    tempString = RavenVBJ1939Stack.MemAccess.GetDM14RequestString(msg.m_bData)

                Case &HFECA 'DM1 message
                    ' DM1 and DM2 share one describer, which receives the whole message rather
                    ' than just its data bytes.
                    tempString = RavenVBJ1939Stack.DTCClass.GetDM1_DM2MsgDescription(msg)

                Case &HFECB 'DM2 message
                    tempString = RavenVBJ1939Stack.DTCClass.GetDM1_DM2MsgDescription(msg)

                Case &HFEEB 'Component Identification
                    tempString = "Component Identification"

                Case &HEF00 'Proprietary PGN
                    ' A proprietary message whose first two bytes are &HEA, 00 is shown as a
                    ' request. Bytes 3,2 form the requested number and bytes 6,5 the command, each
                    ' pair printed high byte first. Example: EA 00 34 12 00 78 56 gives "Prop PGN
                    ' Request - 0x1234, Cmd - 5678".
                    If msg.m_bDLC >= 2 AndAlso msg.m_bData(0) = &HEA And msg.m_bData(1) = 0 Then
                        tempString = "Prop PGN Request - 0x" + Hex(msg.m_bData(3)).PadLeft(2, "0") + Hex(msg.m_bData(2)).PadLeft(2, "0") + ", Cmd - " + Hex(msg.m_bData(6)).PadLeft(2, "0") + Hex(msg.m_bData(5)).PadLeft(2, "0")
                    ElseIf msg.m_bDLC = 8 AndAlso (msg.m_bData(0) = &HB1 Or msg.m_bData(0) = &HB5) Then 'Adjust SPN Command
                        tempString = "Proprietary Adjust SPN Command"
                    ElseIf msg.m_bDLC = 4 AndAlso (msg.m_bData(0) = &HB2 Or msg.m_bData(0) = &HB6) Then 'Adjust SPN Response
                        tempString = "Proprietary Adjust SPN Response"
                    Else
                        ' The result is set to False first; only the SRM and health decodes below
                        ' set it back to True. Every other proprietary message returns False with
                        ' an empty string.
                        retVal = False
                        ' The low 24 bits of the 29-bit identifier are PF, PS (destination) and
                        ' source address. So &HEF1090 matches only PF &HEF sent to destination
                        ' &H10 from source &H90.
                        Dim manfNumber As Integer = msg.m_dwID And &HFFFFFF
                        Select Case manfNumber
                            Case &HEF1090
                                If msg.m_bData(0) = &H26 Then 'SRM
                                    ' The left value is the little-endian 16-bit word in bytes
                                    ' 2–3, shifted into the negative range when above 32768 and
                                    ' then divided by 10. Example: bytes 9C FF give 65436, then
                                    ' -100, then -10. Byte 1 times 10 is printed as the percent,
                                    ' so 5 shows "SRM @ 50%".
                                    Dim x As Double = (CInt(msg.m_bData(3)) << 8) Or msg.m_bData(2)
                                    If x > 32768 Then
                                        x -= 65536
                                    End If
                                    ' multiply by percent SG resolution (0.1
                                    ' to reduce into percent
                                    x = x / 10.0#
                                    ' make string
                                    tempString = "SRM @ " & CStr(msg.m_bData(1) * 10) & "%: L = " & CStr(x)
                                    ' The right value reuses x with the same sign adjustment and
                                    ' scaling, taken from bytes 4–5.
                                    x = (CInt(msg.m_bData(5)) << 8) Or msg.m_bData(4)
                                    If x > 32768 Then
                                        x -= 65536
                                    End If
                                    ' multiply by percent SG resolution (0.1
                                    ' to reduce into percent
                                    x = x / 10.0#
                                    ' add last piece
                                    tempString = tempString & ", R = " & CStr(x)
                                    retVal = True
                                ElseIf msg.m_bData(0) = &HDF Then 'Health message
                                    ' The health text starts at byte 3. Bytes outside 32–127
                                    ' become spaces so the output stays printable, and with DLC of
                                    ' 3 or less only the empty quotes remain.
                                    tempString = "Chr .... """
                                    Dim i1 As Int32
                                    Dim dataByte As Byte
                                    For i1 = 3 To msg.m_bDLC - 1
                                        dataByte = msg.m_bData(i1)
                                        If dataByte < 32 Or dataByte > 127 Then
                                            tempString = tempString & " "
                                        Else
                                            tempString = tempString & Chr(dataByte)
                                        End If
                                    Next i1
                                    tempString = tempString & """"
                                    retVal = True
                                End If
                            ' Any other source/destination pairing stays unrecognised: retVal is
                            ' False and tempString is "".
                            Case Else
                        End Select
                    End If

                Case Else
                    ' Any PGN not listed here is named by Nmea2000Class. An empty name marks the
                    ' message as unrecognised, so the caller continues with its own conversion.
                    tempString = RavenVBJ1939Stack.Nmea2000Class.GetPGNName(PGN)
                    If tempString <> "" Then
                        retVal = True
                    Else
                        'Proprietary A -> earlier in stream
                        retVal = False
                    End If
            End Select 'end of PGN switch

        Else
            'DLC should always be > 0
            retVal = False
        End If

        ' The result is True for every case except the unmatched proprietary paths, an empty
        ' fallback name, or a zero DLC.
        Return retVal

    End Function

    ''' <summary>Looks up the parsed data fields for the msg.</summary>
    ''' <param name="parsedDataList">Passed by reference list to populate with data.</param>
    ''' <param name="msg">The PGN to lookup</param>
    ''' <returns>True if msg is a valid non user defined message.</returns>
    Public Function GetParsedDataFromNUDPGN(ByRef parsedDataList As List(Of RavenVBJ1939Stack.CANParse.ParsedSignalStruct), ByVal msg As LongCANMsg) As Boolean

        'function returns true if msg is recognized as one of the legally defined
        'J/1939 blocks, and false if not. If true, the CAN string conversion should
        'stop

        Dim retVal As Boolean = True

        ' The Try covers the whole dispatch, and its empty Catch swallows any exception, such as
        ' an index beyond the supplied data. The function then returns retVal as it stood, which
        ' is True unless the Case Else branch assigned it. Entries added before the failure stay
        ' in the list, because parsedDataList is only appended to and never cleared.
        Try
            ' Unlike the name function, this one has no DLC check. A zero-length message still
            ' goes through the Select.
            Dim PGN As Integer = RavenVBJ1939Stack.CANDef.GetPGN(msg)

            Select Case PGN

                Case &HCB00 'TC Process Data Message
                    Dim parsedSig As RavenVBJ1939Stack.CANParse.ParsedSignalStruct

                    'DDI Command
                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    ' The low nibble of byte 0 is the TC command. Values 9–12 have no text and are
                    ' added with valueEnum unset. Example: byte 0 = &H53 gives command 3, "Value
                    ' Command".
                    parsedSig.value = msg.m_bData(0) And &HF
                    Select Case parsedSig.value
                        Case &H0
                            parsedSig.valueEnum = "Technical Capabilties"
                        Case &H1
                            parsedSig.valueEnum = "Device Description Mgt"
                        Case &H2
                            parsedSig.valueEnum = "Request Value"
                        Case &H3
                            parsedSig.valueEnum = "Value Command"
                        Case &H4
                            parsedSig.valueEnum = "Measurement Command: Time"
                        Case &H5
                            parsedSig.valueEnum = "Measurement Command: Distance"
                        Case &H6
                            parsedSig.valueEnum = "Measurement Command: Min Threshold"
                        Case &H7
                            parsedSig.valueEnum = "Measurement Command: Max Threshold"
                        Case &H8
                            parsedSig.valueEnum = "Measurement Command: Change Threshold"
                        Case &HD
                            parsedSig.valueEnum = "NACK"
                        Case &HE
                            parsedSig.valueEnum = "Status"
                        Case &HF
                            parsedSig.valueEnum = "Working-set task message"
                    End Select
                    parsedSig.time = msg.m_dblTime
                    parsedSig.signalName = "Command"
                    parsedDataList.Add(parsedSig)

                    'Element number
                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    ' The element number is 12 bits: byte 1 supplies the upper 8 bits and the high
                    ' nibble of byte 0 the lower 4. Example: byte 0 = &H53 and byte 1 = &H02 give
                    ' 32 + 5 = 37.
                    parsedSig.value = (CInt(msg.m_bData(1)) << 4) + ((msg.m_bData(0) And &HF0) >> 4)
                    parsedSig.time = msg.m_dblTime
                    parsedSig.signalName = "Element Num"
                    parsedDataList.Add(parsedSig)

                    'DDI
                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    ' Addition and Or give the same DDI here because the two bytes occupy separate
                    ' bit ranges. The second computation below feeds the lookup.
                    parsedSig.value = (CInt(msg.m_bData(3)) << 8) + msg.m_bData(2)
                    parsedSig.time = msg.m_dblTime
                    parsedSig.signalName = "DDI"
                    parsedDataList.Add(parsedSig)
                    Dim DDI As Integer = msg.m_bData(2) Or (CInt(msg.m_bData(3)) << 8)
                    Dim ddiStruct As DDINameLookup.DDIDecodeStruct = DDINameLookup.GetDDIName(DDI)
                    ' Only known DDIs get a fourth, value signal. An unknown DDI leaves just the
                    ' command, element and DDI entries, and the function still returns True.
                    If Not IsNothing(ddiStruct) Then
                        'It is a known DDI

                        'Value
                        parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                        ' Bytes 4–7 form a little-endian 32-bit Integer, so a top byte of &H80 or
                        ' more makes it negative (FF FF FF FF gives -1). Example: E8 03 00 00
                        ' gives 1000, which is then multiplied by the DDI's resolution.
                        parsedSig.value = msg.m_bData(4) Or (CInt(msg.m_bData(5)) << 8) Or (CInt(msg.m_bData(6)) << 16) Or (CInt(msg.m_bData(7)) << 24)
                        parsedSig.time = msg.m_dblTime
                        parsedSig.signalName = ddiStruct.label
                        parsedSig.value *= ddiStruct.resolution
                        parsedSig.units = ddiStruct.units
                        Select Case DDI
                            ' For these two DDI ranges the hex text is produced after the
                            ' resolution scaling, so it reflects the scaled value rather than the
                            ' raw bytes.
                            Case &HA1 To &HB0 'Bottom Of The Outputs To Top Of The Outputs (161 To 176)
                                parsedSig.valueEnum = Hex(parsedSig.value)
                            Case &H122 To &H131 'Cotton Module 01 RMS Seed Value0 To Cotton Module 01 Current Dump Flag (290 To 305)
                                parsedSig.valueEnum = Hex(parsedSig.value)
                            Case Else

                        End Select

                        ' The PGN key combines the group and the four-digit DDI. Example: DDI 116
                        ' gives "CB00.0074".
                        parsedSig.PGN = Hex(PGN) & "." & Hex(DDI).PadLeft(4, "0")
                        parsedDataList.Add(parsedSig)
                    Else
                        'Unknown ddi

                    End If

                Case &HE700 'ECU to VT block - autocreated from J1939
                    ' Only the TC case stamps signals with msg.m_dblTime; this and the later cases
                    ' leave time unset. An unlisted VT function still adds this first entry, with
                    ' no name appended.
                    Dim parsedSig As RavenVBJ1939Stack.CANParse.ParsedSignalStruct = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    ' The object ID is the little-endian 16-bit value in bytes 1–2.
                    Dim ObjectID As Int32 = msg.m_bData(1) Or (CInt(msg.m_bData(2)) << 8)
                    Select Case msg.m_bData(0)
                        Case &HA0
                            parsedSig.signalName &= "Hide/Show Object"
                        Case &HA1
                            parsedSig.signalName &= "Enabled/Disable Object"
                        Case &HA8
                            parsedSig.signalName &= "Change Numeric Value"
                        Case &HAD
                            parsedSig.signalName &= "Change Active Mask"
                        Case &HAE
                            parsedSig.signalName &= "Change Soft Key Mask"
                        Case &HB3
                            parsedSig.signalName &= "Change String Value"
                    End Select
                    parsedDataList.Add(parsedSig)

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig.signalName = "Object ID:"
                    parsedSig.value = ObjectID

                    parsedDataList.Add(parsedSig)

                Case &HEC00
                    Dim parsedSig As RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig.signalName = "Type"
                    ' The Type entry is added only inside the recognised branches, so DPO (&H12)
                    ' and unknown control bytes add nothing and still return True.
                    parsedSig.value = msg.m_bData(0)

                    Select Case msg.m_bData(0)
                        Case 17 'Clear to send
                            parsedSig.valueEnum = "Clear-To-Send"
                            parsedDataList.Add(parsedSig)
                            parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                            parsedSig.signalName = "Next Packet:"
                            parsedSig.value = RavenVBJ1939Stack.TransportProtocol.GetNextPacketFromTPCTSMsg(msg.m_bData)
                            parsedDataList.Add(parsedSig)
                            parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                            parsedSig.signalName = "Total Number of Packets:"
                            parsedSig.value = RavenVBJ1939Stack.TransportProtocol.GetNumPacketsFromTPCTSMsg(msg.m_bData)
                            parsedDataList.Add(parsedSig)
                            parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                            parsedSig.signalName = "Message PGN:"
                            ' Each branch decodes the transported PGN itself, as the little-endian
                            ' 24-bit value in bytes 5–7. The name function instead uses
                            ' TransportProtocol.GetPGNFromTPCmdMsg for this.
                            parsedSig.value = msg.m_bData(5) Or (CInt(msg.m_bData(6)) << 8) Or (CInt(msg.m_bData(7)) << 16)
                            parsedDataList.Add(parsedSig)
                        Case 16 'RTS
                            parsedSig.valueEnum = "Request-To-Send"
                            parsedDataList.Add(parsedSig)
                            parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                            parsedSig.signalName = "Total Number of Packets:"
                            parsedSig.value = RavenVBJ1939Stack.TransportProtocol.GetTotalPacketsFromTPRTSMsg(msg.m_bData)
                            parsedDataList.Add(parsedSig)
                            parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                            parsedSig.signalName = "Total Number of Bytes:"
                            parsedSig.value = RavenVBJ1939Stack.TransportProtocol.GetTotalBytesFromTPRTSMsg(msg.m_bData)
                            parsedDataList.Add(parsedSig)
                            parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                            parsedSig.signalName = "Message PGN:"
                            parsedSig.value = msg.m_bData(5) Or (CInt(msg.m_bData(6)) << 8) Or (CInt(msg.m_bData(7)) << 16)
                            parsedDataList.Add(parsedSig)
                        Case 32 'BAM
                            parsedSig.valueEnum = "Broadcast"
                            parsedDataList.Add(parsedSig)
                            parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                            parsedSig.signalName = "Total Number of Packets:"
                            parsedSig.value = RavenVBJ1939Stack.TransportProtocol.GetTotalPacketsFromTPRTSMsg(msg.m_bData)
                            parsedDataList.Add(parsedSig)
                            parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                            parsedSig.signalName = "Total Number of Bytes:"
                            parsedSig.value = RavenVBJ1939Stack.TransportProtocol.GetTotalBytesFromTPRTSMsg(msg.m_bData)
                            parsedDataList.Add(parsedSig)
                            parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                            parsedSig.signalName = "Message PGN:"
                            parsedSig.value = msg.m_bData(5) Or (CInt(msg.m_bData(6)) << 8) Or (CInt(msg.m_bData(7)) << 16)
                            ' Only the BAM branch also gives the PGN as hex text, for example
                            ' "0xFEEB".
                            parsedSig.valueEnum = "0x" & Hex(parsedSig.value)
                            parsedDataList.Add(parsedSig)
                        Case &HFF
                            parsedSig.valueEnum = "Session Abort"
                            parsedDataList.Add(parsedSig)
                            parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                            parsedSig.signalName = "Reason:"
                            parsedSig.value = msg.m_bData(1)
                            ' The numeric abort reason is taken from byte 1, and its text comes
                            ' from TransportProtocol.
                            parsedSig.valueEnum = RavenVBJ1939Stack.TransportProtocol.GetAbortDescriptionFromTPCmdMsg(msg.m_bData)
                            parsedDataList.Add(parsedSig)
                            parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                            parsedSig.signalName = "Message PGN:"
                            parsedSig.value = msg.m_bData(5) Or (CInt(msg.m_bData(6)) << 8) Or (CInt(msg.m_bData(7)) << 16)
                            parsedDataList.Add(parsedSig)
                        Case &H13 'EOM
                            parsedSig.valueEnum = "EOM Acknowledge"
                            parsedDataList.Add(parsedSig)
                            parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                            parsedSig.signalName = "Message PGN:"
                            parsedSig.value = msg.m_bData(5) Or (CInt(msg.m_bData(6)) << 8) Or (CInt(msg.m_bData(7)) << 16)
                            parsedDataList.Add(parsedSig)
                        Case &H12
                            'DPO, leave blank at this time
                    End Select

                Case &HEE00 'Address claimed, pull data out of this CAN ID because it is unique to this system
                    Dim name As UInt64 = 0
                    ' The eight data bytes are packed little-endian into the 64-bit NAME, with
                    ' byte i at bits i*8 to i*8+7, so byte 7 lands in the top byte. All eight
                    ' indexes are read whatever the DLC.
                    For i As Int32 = 0 To 7
                        name += (CType(msg.m_bData(i), UInt64) << (i * 8))
                    Next i

                    Dim parsedSig As RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig.signalName = "Serial Number:"
                    ' These are the UInt64 overloads of the Network getters, each extracting one
                    ' NAME field from the packed value.
                    parsedSig.value = RavenVBJ1939Stack.Network.jGetSerialNo(name)
                    parsedDataList.Add(parsedSig)

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig.signalName = "Manufacturer Code:"
                    parsedSig.value = RavenVBJ1939Stack.Network.jGetManfCode(name)
                    parsedDataList.Add(parsedSig)

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig.signalName = "ECU Instance:"
                    parsedSig.value = RavenVBJ1939Stack.Network.jGetECUInst(name)
                    parsedDataList.Add(parsedSig)

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig.signalName = "Function Instance:"
                    parsedSig.value = RavenVBJ1939Stack.Network.jGetFuncInst(name)
                    parsedDataList.Add(parsedSig)

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig.signalName = "Function Code:"
                    parsedSig.value = RavenVBJ1939Stack.Network.jGetFuncCode(name)
                    parsedDataList.Add(parsedSig)

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig.signalName = "Vehicle System:"
                    parsedSig.value = RavenVBJ1939Stack.Network.jGetVehSyst(name)
                    parsedDataList.Add(parsedSig)

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig.signalName = "Vehicle System Instance:"
                    parsedSig.value = RavenVBJ1939Stack.Network.jGetVehSystInst(name)
                    parsedDataList.Add(parsedSig)

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig.signalName = "Industry Group:"
                    parsedSig.value = RavenVBJ1939Stack.Network.jGetIndGrp(name)
                    parsedDataList.Add(parsedSig)

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig.signalName = "Arbitration Capable:"
                    parsedSig.value = RavenVBJ1939Stack.Network.jGetArbCapBit(name)
                    parsedDataList.Add(parsedSig)

                Case &HD900
                    Dim parsedSig As RavenVBJ1939Stack.CANParse.ParsedSignalStruct

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig.signalName = "Command:"
                    ' Only the command and the requested length are listed. The name function's
                    ' DM14 string comes from a different MemAccess call.
                    parsedSig.value = RavenVBJ1939Stack.MemAccess.GetDM14Command(msg.m_bData)
                    parsedDataList.Add(parsedSig)

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    parsedSig.signalName = "Length:"
                    parsedSig.value = RavenVBJ1939Stack.MemAccess.GetRequestLength(msg.m_bData)
                    parsedDataList.Add(parsedSig)

                Case &HFEEB
                    'Build string from fields and dump
                    Dim tString As String = Nothing
                    Dim fields() As String, len As Int32
                    ' Byte 0 is skipped, and the remaining bytes are joined as characters and
                    ' split on '*'. Example: "ABC*X1*123*" gives Make ABC, Model X1, Serial Number
                    ' 123 and an empty Unit Number. With DLC 1 tString stays Nothing and Split
                    ' throws, which the Catch absorbs.
                    len = msg.m_bDLC - 1
                    For i As Int32 = 1 To len
                        tString &= Chr(msg.m_bData(i))
                    Next i
                    fields = tString.Split("*"c)

                    Dim parsedSig As RavenVBJ1939Stack.CANParse.ParsedSignalStruct

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    ' The component fields are carried in signalName as "label: text"; value is
                    ' never set for these entries.
                    If fields.Length >= 1 Then
                        parsedSig.signalName = "Make: " + fields(0)
                    Else
                        parsedSig.signalName = "Make: N/A"
                    End If
                    parsedDataList.Add(parsedSig)

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    If fields.Length >= 2 Then
                        parsedSig.signalName = "Model: " + fields(1)
                    Else
                        parsedSig.signalName = "Model: N/A"
                    End If
                    parsedDataList.Add(parsedSig)

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    If fields.Length >= 3 Then
                        parsedSig.signalName = "Serial Number: " + fields(2)
                    Else
                        parsedSig.signalName = "Serial Number: N/A"
                    End If
                    parsedDataList.Add(parsedSig)

                    parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                    If fields.Length >= 4 Then
                        parsedSig.signalName = "Unit Number: " + fields(3)
                    Else
                        parsedSig.signalName = "Unit Number: N/A"
                    End If
                    parsedDataList.Add(parsedSig)

                Case &HEF00 'Proprietary PGN
                    ' The command is recognised only with 8 data bytes, matching the name
                    ' function's check.
                    If (msg.m_bDLC = 8 AndAlso msg.m_bData(0) = &HB1) Or (msg.m_bDLC = 8 AndAlso msg.m_bData(0) = &HB5) Then 'Adjust SPN Command
                        Dim SPN As Integer
                        Dim command_type As Integer

                        If msg.m_bData(0) = &HB1 Then
                            ' &HB1 uses a 19-bit SPN (3 low bits of byte 3) and a 5-bit command
                            ' type in the rest of byte 3. Example: bytes 1–3 = 6E 00 18 give SPN
                            ' 110 and command type 3 ("Set Value").
                            SPN = msg.m_bData(1) Or (CInt(msg.m_bData(2)) << 8) Or ((msg.m_bData(3) And &H7) << 16)
                            command_type = (msg.m_bData(3) >> 3)
                        Else
                            ' &HB5 uses a 20-bit SPN (low nibble of byte 3) and a 4-bit command
                            ' type in the high nibble.
                            SPN = msg.m_bData(1) Or (CInt(msg.m_bData(2)) << 8) Or ((msg.m_bData(3) And &HF) << 16)
                            command_type = (msg.m_bData(3) >> 4)
                        End If

                        ' The set value is a signed little-endian 32-bit Integer from bytes 4–7.
                        ' It is listed only when the command type is 3.
                        Dim value As Int32 = msg.m_bData(4) Or (CInt(msg.m_bData(5)) << 8) Or (CInt(msg.m_bData(6)) << 16) Or (CInt(msg.m_bData(7)) << 24)

                        Dim parsedSig As RavenVBJ1939Stack.CANParse.ParsedSignalStruct

                        parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                        parsedSig.signalName = "SPN:"
                        parsedSig.value = SPN
                        parsedDataList.Add(parsedSig)

                        ' Command types other than 0–3 add only the SPN entry.
                        Select Case command_type
                            Case 0
                                parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                                parsedSig.signalName = "Command Type:"
                                parsedSig.value = command_type
                                parsedSig.valueEnum = "Button Release"
                                parsedDataList.Add(parsedSig)
                            Case 1
                                parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                                parsedSig.signalName = "Command Type:"
                                parsedSig.value = command_type
                                parsedSig.valueEnum = "Increase"
                                parsedDataList.Add(parsedSig)
                            Case 2
                                parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                                parsedSig.signalName = "Command Type:"
                                parsedSig.value = command_type
                                parsedSig.valueEnum = "Decrease"
                                parsedDataList.Add(parsedSig)
                            Case 3
                                parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                                parsedSig.signalName = "Command Type:"
                                parsedSig.value = command_type
                                parsedSig.valueEnum = "Set Value"
                                parsedDataList.Add(parsedSig)

                                parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                                parsedSig.signalName = "Value:"
                                parsedSig.value = value
                                parsedDataList.Add(parsedSig)
                        End Select

                    ElseIf msg.m_bDLC = 4 AndAlso (msg.m_bData(0) = &HB2 Or msg.m_bData(0) = &HB6) Then 'Adjust SPN Response
                        Dim SPN As Integer
                        Dim Status As Integer

                        If (msg.m_bData(0) = &HB2) Then
                            SPN = msg.m_bData(1) Or (CInt(msg.m_bData(2)) << 8) Or ((msg.m_bData(3) And &H7) << 16)
                        Else
                            SPN = msg.m_bData(1) Or (CInt(msg.m_bData(2)) << 8) Or ((msg.m_bData(3) And &HF) << 16)
                        End If
                        ' The status is always the high nibble of byte 3, for both response forms.
                        ' Values 8–15 are still added, with valueEnum unset.
                        Status = msg.m_bData(3) >> 4

                        Dim parsedSig As RavenVBJ1939Stack.CANParse.ParsedSignalStruct

                        parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                        parsedSig.signalName = "SPN:"
                        parsedSig.value = SPN
                        parsedDataList.Add(parsedSig)

                        parsedSig = New RavenVBJ1939Stack.CANParse.ParsedSignalStruct
                        parsedSig.signalName = "Status:"
                        parsedSig.value = Status
                        Select Case Status
                            Case 0
                                parsedSig.valueEnum = "Accepted"
                            Case 1
                                parsedSig.valueEnum = "Operator Limited"
                            Case 2
                                parsedSig.valueEnum = "Limited High"
                            Case 3
                                parsedSig.valueEnum = "Limited Low"
                            Case 4
                                parsedSig.valueEnum = "Reserved"
                            Case 5
                                parsedSig.valueEnum = "Reserved"
                            Case 6
                                parsedSig.valueEnum = "Non-recoverable"
                            Case 7
                                parsedSig.valueEnum = "Not Available"
                        End Select
                        parsedDataList.Add(parsedSig)
                    End If

                Case Else
                    ' Any PGN not listed above, including ones the name function handles such as
                    ' ETP, PGN request, TP.Data and DM1/DM2, is parsed by Nmea2000Class. Its
                    ' result becomes this function's return value.
                    retVal = RavenVBJ1939Stack.Nmea2000Class.GetParsedDataFromPGN(parsedDataList, msg)

            End Select 'end of PGN switch
        Catch

        End Try

        ' True for every listed PGN, even when nothing was added, unless the Case Else path
        ' returned False.
        Return retVal

    End Function

End Module
