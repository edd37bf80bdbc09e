Imports LongCanMsgLib

''' <summary>
''' One J1939 network (one connected channel): this tool's NAME and address with J1939-81 address
''' claim, and the ECUs seen on the bus. The ECU table and list are replaced, never changed in
''' place, so the UI can enumerate them while the stack receives.
''' </summary>
Partial Public Class Network

    Private Const PGN_ADDRESS_CLAIMED As Integer = &HEE00
    Private Const PGN_REQUEST As Integer = &HEA00
    ''' <summary>
    ''' Address 254 is the J1939 null address, meaning this tool holds no address. Only source
    ''' addresses below it get rows in the ECU table.
    ''' </summary>
    Private Const NULL_ADDRESS As Byte = 254

    ''' <summary>
    ''' Shared across all networks and raised without arguments, so a handler cannot tell which
    ''' network's table changed.
    ''' </summary>
    Public Shared Event AddressTableUpdate()

    Public Key As Object
    Public MyName As ULong
    ''' <summary>
    ''' Stays null until StartAddressClaim moves the tool to PreferredAddress.
    ''' </summary>
    Public MyAddress As Byte = NULL_ADDRESS
    Public PreferredAddress As Byte
    Public ArbAddressLow As Byte
    Public ArbAddressHigh As Byte
    Public UseJ1939AddressClaim As Boolean
    ''' <summary>
    ''' Keys are boxed Byte addresses, so lookups must pass a Byte; an Integer with the same value
    ''' would not match. Both the table and MyECUList are swapped whole by PutECU, so a reader
    ''' holding a reference keeps a consistent snapshot.
    ''' </summary>
    Public MyAddressToECUPartnerTable As New Hashtable
    Public MyECUList As New List(Of ECUPartner)
    Public MyMsgCount As Long
    Public tp As TransportProtocol
    Public propProgramming As PropProgClass
    Public globalECUProgrammer As GlobalECUProgramming

    ''' <summary>
    ''' Serialises the writers of the ECU table and list. Readers do not take it.
    ''' </summary>
    Private ReadOnly tableLock As New Object
    ''' <summary>
    ''' True only after StartAddressClaim with UseJ1939AddressClaim set. It gates every later
    ''' Address Claimed this tool sends in answers and resets, and gates defending its address.
    ''' </summary>
    Private claimStarted As Boolean

    Friend Sub New(ByVal networkKey As Object)
        Key = networkKey
        ' The identity is set before the transport protocol and programmers are built from this
        ' network.
        SetDefaultIdentity()
        tp = New TransportProtocol(Me)
        propProgramming = New PropProgClass(Me)
        globalECUProgrammer = New GlobalECUProgramming(Me)
    End Sub

    ''' <summary>Service tool defaults: function 129, arbitrary-address capable, SA 0xF9, range 0x80-0xF7.</summary>
    Friend Sub SetDefaultIdentity()
        ' The NAME starts at zero, so serial number, instances, vehicle system and industry group
        ' all stay zero. Only the arbitrary-address bit 63, function code 129 (bits 40-47) and
        ' manufacturer code (bits 21-31) are set.
        MyName = 0
        MyName = WithField(MyName, 63, 1, 1)
        MyName = WithField(MyName, 40, 8, 129)
        MyName = WithField(MyName, 21, 11, J1939_003_DEFINED_MFG_CODES.MELVALIN_SERVICE)
        PreferredAddress = &HF9
        ArbAddressLow = &H80
        ArbAddressHigh = &HF7
        UseJ1939AddressClaim = True
    End Sub

#Region "Sending"
    Friend Sub SendFrame(ByVal frame As LongCANMsg)
        Try
            ' A failing transmit handler is logged to the console instead of throwing into the
            ' caller, which may be the receive path.
            NetworkMgt.OnTransmit(frame, Key)
        Catch ex As Exception
            Console.WriteLine("TransmitCANMessage handler failed: " & ex.Message)
        End Try
    End Sub

    Private Sub SendJ1939Frame(ByVal id As Integer, ByVal data() As Byte)
        ' Every frame built here is extended and tagged with this network's Key, so the transmit
        ' handler can route it.
        Dim frame As New LongCANMsg(data.Length, data, LongCANMsg.IDTypeEnum.Extended)
        frame.m_dwID = id
        frame.m_Network = Key
        SendFrame(frame)
    End Sub

    Private Sub SendAddressClaim()
        ' 0x18EEFF00 is priority 6, PGN EE00, global destination, with the source address in the
        ' low byte. From address 254 this is the Cannot Claim Address form.
        SendJ1939Frame(&H18EEFF00 Or MyAddress, NameToBytes(MyName))
    End Sub

    ''' <summary>Sends Request (EA00) for a PGN from this tool's address.</summary>
    Friend Sub SendRequest(ByVal pgn As Integer, ByVal destAddress As Byte)
        ' The destination goes into bits 8-15 and the PGN into three little-endian bytes. For
        ' example, PGN EE00 to 255 gives ID 0x18EAFF00 | SA and data 00 EE 00.
        SendJ1939Frame(&H18EA0000 Or (CInt(destAddress) << 8) Or MyAddress, New Byte() {CByte(pgn And &HFF), CByte((pgn >> 8) And &HFF), CByte((pgn >> 16) And &HFF)})
    End Sub
#End Region

#Region "Address claim (J1939-81)"
    ''' <summary>Claims PreferredAddress (when J1939 addressing is on) and asks every ECU for its claim.</summary>
    Friend Sub StartAddressClaim()
        ' Moves first so the claim goes out from the preferred address. The request for claims is
        ' sent even with claiming off, so the ECU table still fills from other nodes' answers.
        MoveTo(PreferredAddress)
        claimStarted = UseJ1939AddressClaim
        If claimStarted Then SendAddressClaim()
        SendRequest(PGN_ADDRESS_CLAIMED, 255)
    End Sub

    ''' <summary>
    ''' Defends this tool's address against a claim from another node (True: the lower NAME is ours),
    ''' or moves to a free arbitrary address, or sends Cannot Claim.
    ''' </summary>
    Private Function ContendAddress(ByVal otherName As ULong) As Boolean
        ' The lower NAME wins the address. The caller only gets here for a different NAME, so the
        ' names are never equal.
        If MyName < otherName Then
            SendAddressClaim()
            Return True
        End If
        ' Remembered because AddressInUse counts this tool's own Self row as free, which would
        ' otherwise let the scan pick the address just lost.
        Dim lost As Byte = MyAddress
        If jGetArbCapBit(MyName) = 1 Then
            ' Takes the first free address from the low end. With the defaults that is the first
            ' of 0x80-0xF7 that has no row, or only a Self row.
            For a As Integer = ArbAddressLow To ArbAddressHigh
                If a <> lost AndAlso Not AddressInUse(CByte(a)) Then
                    MoveTo(CByte(a))
                    SendAddressClaim()
                    Return False
                End If
            Next
        End If
        ' Not arbitrary-address capable, or no free address: the tool gives up its address, and
        ' the claim from 254 announces Cannot Claim.
        MoveTo(NULL_ADDRESS)
        SendAddressClaim()
        Return False
    End Function

    Private Function AddressInUse(ByVal address As Byte) As Boolean
        Dim ecu As ECUPartner = GetECU(address)
        ' A Self row does not block an address, because it is this tool's own.
        Return ecu IsNot Nothing AndAlso ecu.status <> ECUPartner.ECUStatus.Self
    End Function

    ''' <summary>Takes this tool to another address (NULL_ADDRESS: none) and drops the Self row of the one it leaves.</summary>
    Private Sub MoveTo(ByVal address As Byte)
        SyncLock tableLock
            Dim old As ECUPartner = GetECU(MyAddress)
            ' Only a Self row is removed when leaving an address. A row that already belongs to
            ' another node at the old address is kept.
            If address <> MyAddress AndAlso old IsNot Nothing AndAlso old.status = ECUPartner.ECUStatus.Self Then PutECU(MyAddress, Nothing, old)
            MyAddress = address
        End SyncLock
    End Sub

    ''' <summary>Answers a Request addressed to this tool or global: Address Claimed, else NACK when addressed to us.</summary>
    Private Sub AnswerRequest(ByVal msg As LongCANMsg)
        Dim da As Byte = msg.GetDestAddress()
        ' Needs three data bytes for the requested PGN, and ignores requests aimed at other nodes.
        If msg.m_bDLC < 3 OrElse (da <> 255 AndAlso da <> MyAddress) Then Return
        Dim pgn As Integer = msg.m_bData(0) Or (CInt(msg.m_bData(1)) << 8) Or (CInt(msg.m_bData(2)) << 16)
        If pgn = PGN_ADDRESS_CLAIMED Then
            ' Before a claim has started, a request for Address Claimed gets no answer at all.
            If claimStarted Then SendAddressClaim()
        ElseIf da = MyAddress AndAlso MyAddress <> NULL_ADDRESS Then
            ' NACK on the Acknowledgment PGN E800, sent globally. Byte 0 is control 1, bytes 1-3
            ' are 0xFF, byte 4 is the requester's address and bytes 5-7 repeat the requested PGN.
            ' It is never sent while holding the null address.
            SendJ1939Frame(&H18E8FF00 Or MyAddress, New Byte() {1, &HFF, &HFF, &HFF, CByte(msg.m_dwID And &HFF), msg.m_bData(0), msg.m_bData(1), msg.m_bData(2)})
        End If
    End Sub
#End Region

#Region "Receiving and the ECU table"
    ''' <summary>
    ''' Handles one complete received message (raw frame or reassembled): address claim, requests,
    ''' the sender's ECUPartner, then CanMsgRxEvent.
    ''' </summary>
    Friend Sub DeliverMessage(ByVal msg As LongCANMsg)
        Dim ecu As ECUPartner = Nothing
        Dim claimChanged As Boolean = False
        Dim isNew As Boolean = False
        If msg.m_idType = LongCANMsg.IDTypeEnum.Extended Then
            Dim sa As Byte = CByte(msg.m_dwID And &HFF)
            ' The echo of a frame this tool sent from an address it does not hold is no ECU's.
            If msg.m_TxMsg AndAlso sa <> MyAddress Then sa = NULL_ADDRESS
            Dim pgn As Integer = msg.GetPGN()
            ' Only full 8-byte claims are decoded; shorter ones fall through as ordinary messages.
            If pgn = PGN_ADDRESS_CLAIMED AndAlso msg.m_bDLC >= 8 Then
                Dim claimed As ULong = BytesToName(msg.m_bData)
                Dim defended As Boolean = False
                ' This tool defends only when another node (not its own echo) claims the address
                ' it holds, with a different NAME, after its own claim has begun.
                If Not msg.m_TxMsg AndAlso claimStarted AndAlso sa = MyAddress AndAlso sa <> NULL_ADDRESS AndAlso claimed <> MyName Then
                    defended = ContendAddress(claimed)
                End If
                ' When this tool keeps the address, the rival's claim is not recorded. Otherwise
                ' the table takes the rival's NAME at that address. The null and global addresses
                ' are never recorded.
                If sa < NULL_ADDRESS AndAlso Not defended Then claimChanged = UpdateClaim(sa, claimed, msg.m_TxMsg, isNew)
            End If
            ' Every sender below 254 gets a row, including senders that never claimed. Echoes from
            ' an address this tool no longer holds were mapped to 254 above and get none.
            If sa < NULL_ADDRESS Then ecu = GetOrAddECU(sa, msg.m_TxMsg, isNew)
            ' Own echoed requests are not answered.
            If pgn = PGN_REQUEST AndAlso Not msg.m_TxMsg Then AnswerRequest(msg)
        End If
        ' Reassembled messages longer than 8 bytes are not counted, so the count tracks single
        ' frames only.
        If msg.m_bDLC <= 8 Then MyMsgCount += 1
        ' Set even to Nothing, so a handler sees which ECU, if any, the message was filed under.
        msg.Parent = ecu
        If ecu IsNot Nothing Then
            ecu.ProcessMessage(msg)
            ' Raised after the ECU has processed the message, so handlers see its updated state.
            If isNew OrElse claimChanged Then RaiseEvent AddressTableUpdate()
            If ecu.status <> ECUPartner.ECUStatus.Self Then
                ' Identification requests go once, to newly seen ECUs other than this tool, and
                ' only while it holds a real address.
                If isNew AndAlso NetworkMgt.SendECUInfoRequests AndAlso MyAddress <> NULL_ADDRESS Then
                    ecu.SendSoftwareIDRequest()
                    ecu.SendECUIDRequest()
                End If
                ' Proprietary requests follow each claim change of an ECU carrying the
                ' manufacturer code this program tests for.
                If claimChanged AndAlso NetworkMgt.SendPropECUCalRequests AndAlso jGetManfCode(ecu.name) = J1939_003_DEFINED_MFG_CODES.MELVALIN_SERVICE Then
                    ecu.SendPropRequests()
                End If
            End If
        End If
        ' Every message reaches OnReceive, including standard-ID frames and those with no ECU.
        NetworkMgt.OnReceive(msg)
    End Sub

    Friend Function GetECU(ByVal address As Byte) As ECUPartner
        Return CType(MyAddressToECUPartnerTable(address), ECUPartner)
    End Function

    Private Function IsOwn(ByVal address As Byte, ByVal echo As Boolean) As Boolean
        ' An echo counts as own even when the table address differs from MyAddress.
        Return echo OrElse address = MyAddress
    End Function

    Private Function GetOrAddECU(ByVal address As Byte, ByVal echo As Boolean, ByRef isNew As Boolean) As ECUPartner
        ' Lookup and insert share the lock, so two receive paths cannot both add a row for one
        ' address.
        SyncLock tableLock
            Dim ecu As ECUPartner = GetECU(address)
            If ecu Is Nothing Then
                ecu = New ECUPartner(Me, address)
                If IsOwn(address, echo) Then ecu.status = ECUPartner.ECUStatus.Self
                PutECU(address, ecu, Nothing)
                isNew = True
            End If
            Return ecu
        End SyncLock
    End Function

    ''' <summary>
    ''' Records an Address Claimed at an address. An ECU already known under the same NAME at another
    ''' address moves to the new one. Returns True when the table or a NAME changed.
    ''' </summary>
    Private Function UpdateClaim(ByVal address As Byte, ByVal claimed As ULong, ByVal echo As Boolean, ByRef isNew As Boolean) As Boolean
        SyncLock tableLock
            Dim ecu As ECUPartner = GetECU(address)
            Dim moved As ECUPartner = Nothing
            ' Finds an already claimed ECU with this NAME at another address. If several match,
            ' the last one in the list wins.
            For Each other As ECUPartner In MyECUList
                If other.address <> address AndAlso other.addressClaimed AndAlso other.name = claimed Then moved = other
            Next
            ' The existing ECUPartner object moves, keeping its state. For example, NAME N moving
            ' from 0x20 to 0x21 drops the 0x20 row, drops any other row at 0x21, and files the
            ' same object under 0x21.
            If moved IsNot Nothing Then
                PutECU(CByte(moved.address), Nothing, moved)
                moved.address = address
                If ecu IsNot Nothing Then PutECU(address, Nothing, ecu)
                ecu = moved
                PutECU(address, ecu, Nothing)
            ElseIf ecu Is Nothing Then
                ecu = New ECUPartner(Me, address)
                PutECU(address, ecu, Nothing)
                isNew = True
            ElseIf ecu.addressClaimed AndAlso ecu.name = claimed Then
                ' A repeated identical claim changes nothing and returns False, so no table event
                ' is raised.
                Return False
            End If
            ecu.name = claimed
            ecu.addressClaimed = True
            ' Only these three statuses are rewritten. Any other status an ECU holds is kept
            ' across claims.
            If ecu.status = ECUPartner.ECUStatus.J1939 OrElse ecu.status = ECUPartner.ECUStatus.Self OrElse ecu.status = ECUPartner.ECUStatus.OTH Then
                ' Self requires both an own address or echo and this tool's NAME. Another node
                ' claiming this tool's address is J1939.
                ecu.status = If(IsOwn(address, echo) AndAlso claimed = MyName, ECUPartner.ECUStatus.Self, ECUPartner.ECUStatus.J1939)
            End If
            Return True
        End SyncLock
    End Function

    ''' <summary>Copy-on-write update of the table and list: adds addEcu at address, or removes removeEcu.</summary>
    Private Sub PutECU(ByVal address As Byte, ByVal addEcu As ECUPartner, ByVal removeEcu As ECUPartner)
        ' Callers hold tableLock. Removal drops whatever sits at the address from the table, but
        ' removes only removeEcu from the list. With both arguments given, the entry is replaced.
        Dim table As Hashtable = CType(MyAddressToECUPartnerTable.Clone(), Hashtable)
        Dim list As New List(Of ECUPartner)(MyECUList)
        If removeEcu IsNot Nothing Then
            table.Remove(address)
            list.Remove(removeEcu)
        End If
        If addEcu IsNot Nothing Then
            table(address) = addEcu
            list.Add(addEcu)
        End If
        MyAddressToECUPartnerTable = table
        MyECUList = list
    End Sub

    ''' <summary>Forgets every ECU, counter and TP session, then asks the bus for address claims again and sends this tool's own.</summary>
    Public Sub ResetNetwork()
        SyncLock tableLock
            MyAddressToECUPartnerTable = New Hashtable
            MyECUList = New List(Of ECUPartner)
            MyMsgCount = 0
        End SyncLock
        ' The transport protocol is reset outside the table lock.
        tp.Reset()
        RaiseEvent AddressTableUpdate()
        ' The request goes out before this tool's own claim. The own claim is sent only if a claim
        ' had already started.
        SendRequest(PGN_ADDRESS_CLAIMED, 255)
        If claimStarted Then SendAddressClaim()
    End Sub
#End Region

#Region "NAME fields"
    ' J1939-81 NAME, little-endian in the 8 data bytes of Address Claimed (byte 0 = bits 0-7).
    Private Shared Function Field(ByVal name As ULong, ByVal shift As Integer, ByVal bits As Integer) As Integer
        ' The mask has the field's width. For example, shift 21 with 11 bits extracts the
        ' manufacturer code from bits 21-31.
        Return CInt((name >> shift) And ((1UL << bits) - 1UL))
    End Function

    Friend Shared Function WithField(ByVal name As ULong, ByVal shift As Integer, ByVal bits As Integer, ByVal value As Long) As ULong
        Dim mask As ULong = (1UL << bits) - 1UL
        ' Clears the field, then ORs in the value truncated to its width. For example, 129 in 8
        ' bits at shift 40 sets bits 40-47 to 0x81.
        Return (name And Not (mask << shift)) Or ((CULng(value And CLng(mask))) << shift)
    End Function

    Friend Shared Function BytesToName(ByVal data() As Byte) As ULong
        Dim name As ULong = 0
        ' Arrays shorter than 8 bytes leave the high NAME bytes zero, and bytes past the eighth
        ' are ignored.
        For i As Integer = 0 To Math.Min(8, data.Length) - 1
            name = name Or (CULng(data(i)) << (8 * i))
        Next
        Return name
    End Function

    Friend Shared Function NameToBytes(ByVal name As ULong) As Byte()
        Dim data(7) As Byte
        For i As Integer = 0 To 7
            ' Byte i carries NAME bits 8i to 8i+7, the inverse of BytesToName.
            data(i) = CByte((name >> (8 * i)) And &HFFUL)
        Next
        Return data
    End Function

    Private Shared Sub SetField(ByRef data() As Byte, ByVal shift As Integer, ByVal bits As Integer, ByVal value As Long)
        ' A null or short array is grown to 8 bytes, with the new bytes zero. Because the
        ' parameter is ByRef, the caller gets the new array. Only the first 8 bytes of a longer
        ' array are rewritten.
        If data Is Nothing OrElse data.Length < 8 Then ReDim Preserve data(7)
        Dim named As Byte() = NameToBytes(WithField(BytesToName(data), shift, bits, value))
        Array.Copy(named, data, 8)
    End Sub

    ''' <summary>
    ''' Each getter pair reads one NAME field at fixed bits: serial 0-20, manufacturer 21-31, ECU
    ''' instance 32-34, function instance 35-39, function 40-47, vehicle system 49-55, its instance
    ''' 56-59, industry group 60-62 and arbitrary-address bit 63. Byte overloads decode the array
    ''' first.
    ''' </summary>
    Public Shared Function jGetSerialNo(ByVal name As ULong) As Integer
        Return Field(name, 0, 21)
    End Function
    Public Shared Function jGetSerialNo(ByVal data() As Byte) As Integer
        Return jGetSerialNo(BytesToName(data))
    End Function
    Public Shared Function jGetManfCode(ByVal name As ULong) As Integer
        Return Field(name, 21, 11)
    End Function
    Public Shared Function jGetManfCode(ByVal data() As Byte) As Integer
        Return jGetManfCode(BytesToName(data))
    End Function
    Public Shared Function jGetECUInst(ByVal name As ULong) As Integer
        Return Field(name, 32, 3)
    End Function
    Public Shared Function jGetECUInst(ByVal data() As Byte) As Integer
        Return jGetECUInst(BytesToName(data))
    End Function
    Public Shared Function jGetFuncInst(ByVal name As ULong) As Integer
        Return Field(name, 35, 5)
    End Function
    Public Shared Function jGetFuncInst(ByVal data() As Byte) As Integer
        Return jGetFuncInst(BytesToName(data))
    End Function
    Public Shared Function jGetFuncCode(ByVal name As ULong) As Integer
        Return Field(name, 40, 8)
    End Function
    Public Shared Function jGetFuncCode(ByVal data() As Byte) As Integer
        Return jGetFuncCode(BytesToName(data))
    End Function
    Public Shared Function jGetVehSyst(ByVal name As ULong) As Integer
        Return Field(name, 49, 7)
    End Function
    Public Shared Function jGetVehSyst(ByVal data() As Byte) As Integer
        Return jGetVehSyst(BytesToName(data))
    End Function
    Public Shared Function jGetVehSystInst(ByVal name As ULong) As Integer
        Return Field(name, 56, 4)
    End Function
    Public Shared Function jGetVehSystInst(ByVal data() As Byte) As Integer
        Return jGetVehSystInst(BytesToName(data))
    End Function
    Public Shared Function jGetIndGrp(ByVal name As ULong) As Integer
        Return Field(name, 60, 3)
    End Function
    Public Shared Function jGetIndGrp(ByVal data() As Byte) As Integer
        Return jGetIndGrp(BytesToName(data))
    End Function
    Public Shared Function jGetArbCapBit(ByVal name As ULong) As Integer
        Return Field(name, 63, 1)
    End Function
    Public Shared Function jGetArbCapBit(ByVal data() As Byte) As Integer
        Return jGetArbCapBit(BytesToName(data))
    End Function

    ''' <summary>
    ''' Each setter writes the same field positions as the matching getter into the Address Claimed
    ''' data bytes in place.
    ''' </summary>
    Public Shared Sub jSetSerialNo(ByRef data() As Byte, ByVal value As Integer)
        SetField(data, 0, 21, value)
    End Sub
    Public Shared Sub jSetManfCode(ByRef data() As Byte, ByVal value As Integer)
        SetField(data, 21, 11, value)
    End Sub
    Public Shared Sub jSetECUInst(ByRef data() As Byte, ByVal value As Byte)
        SetField(data, 32, 3, value)
    End Sub
    Public Shared Sub jSetFuncInst(ByRef data() As Byte, ByVal value As Byte)
        SetField(data, 35, 5, value)
    End Sub
    Public Shared Sub jSetFuncCode(ByRef data() As Byte, ByVal value As Byte)
        SetField(data, 40, 8, value)
    End Sub
    Public Shared Sub jSetVehSys(ByRef data() As Byte, ByVal value As Byte)
        SetField(data, 49, 7, value)
    End Sub
    Public Shared Sub jSetVehSysInst(ByRef data() As Byte, ByVal value As Byte)
        SetField(data, 56, 4, value)
    End Sub
    Public Shared Sub jSetIndGroup(ByRef data() As Byte, ByVal value As Byte)
        SetField(data, 60, 3, value)
    End Sub
    Public Shared Sub jSetArbCap(ByRef data() As Byte, ByVal value As Byte)
        SetField(data, 63, 1, value)
    End Sub
#End Region
End Class
