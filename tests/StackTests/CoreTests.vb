Imports System.Threading

' Networks, ECU table, NAME fields and J1939-81 address claim, driven through NetworkMgt as the program does.
Public Class CoreTests

    ''' <summary>
    ''' key is Object so tests can pass the network key as Byte, Integer or Long.
    ''' </summary>
    Private Shared Function Frame(ByVal key As Object, ByVal id As Integer, ParamArray data() As Byte) As LongCANMsg
        Return New LongCANMsg(data.Length, data) With {.m_dwID = id, .m_Network = key}
    End Function

    ''' <summary>
    ''' Builds an 8-byte J1939 NAME through the Network setters, with the industry group always 2.
    ''' NameBytes(0, 1, 1, 0) keeps the arbitrary-address bit clear and the other fields small; the
    ''' tests use it as a NAME that wins against the tool's.
    ''' </summary>
    Private Shared Function NameBytes(ByVal manf As Integer, ByVal func As Byte, ByVal serial As Integer, ByVal arb As Byte) As Byte()
        Dim data(7) As Byte
        Network.jSetManfCode(data, manf)
        Network.jSetFuncCode(data, func)
        Network.jSetSerialNo(data, serial)
        Network.jSetIndGroup(data, 2)
        Network.jSetArbCap(data, arb)
        Return data
    End Function

    ' Records the frames sent on one network while body runs.
    Private Shared Function Sent(ByVal key As Integer, ByVal body As Action) As List(Of LongCANMsg)
        Dim frames As New List(Of LongCANMsg)
        ' Object.Equals also compares the boxed types, so a frame is recorded only when its key is
        ' raised as an Integer equal to key.
        Dim h As NetworkMgt.TransmitCANMessageEventHandler =
            Sub(m, k)
                ' Transmit events may come from worker threads, so the list is locked while
                ' adding.
                If Object.Equals(k, key) Then SyncLock frames : frames.Add(m) : End SyncLock
            End Sub
        ' TransmitCANMessage is Shared, so the handler is removed in Finally; left attached, it
        ' would keep recording frames from later tests.
        AddHandler NetworkMgt.TransmitCANMessage, h
        Try
            body()
        Finally
            RemoveHandler NetworkMgt.TransmitCANMessage, h
        End Try
        ' Only frames raised before body returns are collected, so body waits itself, as the
        ' callers do with WaitUntil.
        Return frames
    End Function

    <Fact>
    Public Sub FramesOfTwoNetworksFillEachEcuTableAndRaiseEvents()
        Dim net1 = NewNetwork(101), net2 = NewNetwork(102)
        Dim received As New List(Of LongCANMsg)
        Dim tableUpdates As Integer = 0, statusUpdates As Integer = 0
        Dim rx As NetworkMgt.CanMsgRxEventEventHandler =
            Sub(ByRef m As LongCANMsg)
                ' IsNumeric and CInt accept a key that comes back as Byte or Long, as two of the
                ' frames below do.
                If IsNumeric(m.m_Network) AndAlso (CInt(m.m_Network) = 101 OrElse CInt(m.m_Network) = 102) Then SyncLock received : received.Add(m) : End SyncLock
            End Sub
        ' Interlocked is used because these events may be raised off the test thread.
        Dim tu As Network.AddressTableUpdateEventHandler = Sub() Interlocked.Increment(tableUpdates)
        Dim su As ECUPartner.UpdateECUStatusEventHandler = Sub() Interlocked.Increment(statusUpdates)
        AddHandler NetworkMgt.CanMsgRxEvent, rx
        AddHandler Network.AddressTableUpdate, tu
        AddHandler ECUPartner.UpdateECUStatus, su
        ' Only network 102 starts a claim, which gives the tool address 0xF9 there; the last frame
        ' below comes from that address.
        NetworkMgt.StartAddressClaim(102)
        Try
            ' The adapter's key may come back as another numeric type.
            Assert.True(NetworkMgt.AddReceiveMessage(Frame(CByte(101), &H18EEFF25, NameBytes(151, 130, &H31234, 1)), Nothing))
            ' A PDU2 frame from 0x30: the unknown source gets an ECU row with no claimed NAME.
            NetworkMgt.AddReceiveMessage(Frame(101, &HCFEF130, 1, 2, 3, 4, 5, 6, 7, 8), Nothing)
            ' PGN 0xFEDA from 0x25. After the count byte 1, SoftwareID becomes "ABC*": the '*' is
            ' kept and the 0xFF fill is dropped.
            NetworkMgt.AddReceiveMessage(Frame(101, &H18FEDA25, 1, Asc("A"), Asc("B"), Asc("C"), Asc("*"), &HFF, &HFF, &HFF), Nothing)
            ' The same address 0x25 on network 102 is a separate ECU with its own NAME.
            NetworkMgt.AddReceiveMessage(Frame(102L, &H18EEFF25, NameBytes(33, 7, 5, 0)), Nothing)
            ' A transmitted frame from 0xF9 on network 102 is assigned to the tool's own ECU,
            ' whose status is Self.
            NetworkMgt.AddReceiveMessage(New LongCANMsg(3, {1, 2, 3}) With {.m_dwID = &H18EA25F9, .m_Network = 102, .m_TxMsg = True}, Nothing)
            WaitUntil(Function() received.Count = 5)
        Finally
            RemoveHandler NetworkMgt.CanMsgRxEvent, rx
            RemoveHandler Network.AddressTableUpdate, tu
            RemoveHandler ECUPartner.UpdateECUStatus, su
        End Try

        ' NetworkInfo also finds a network by a Byte key, and returns Nothing for a key never
        ' added.
        Assert.Same(net1, NetworkMgt.NetworkInfo(CByte(101)))
        Assert.Null(NetworkMgt.NetworkInfo(109))
        Assert.Equal({CByte(&H25), CByte(&H30)}, net1.MyAddressToECUPartnerTable.Keys.Cast(Of Byte).OrderBy(Function(b) b))
        Assert.Equal({CByte(&H25), CByte(&HF9)}, net2.MyAddressToECUPartnerTable.Keys.Cast(Of Byte).OrderBy(Function(b) b))
        Assert.Equal(2, net1.MyECUList.Count)

        Dim ecu = CType(net1.MyAddressToECUPartnerTable(CByte(&H25)), ECUPartner)
        Assert.True(ecu.addressClaimed)
        Assert.Equal(151, Network.jGetManfCode(ecu.name))
        Assert.Equal(130, Network.jGetFuncCode(ecu.name))
        Assert.Equal(&H31234, Network.jGetSerialNo(ecu.name))
        Assert.Equal(2, Network.jGetIndGrp(ecu.name))
        Assert.Equal(1, Network.jGetArbCapBit(ecu.name))
        Assert.Equal("ABC*", ecu.SoftwareID)
        Assert.False(CType(net1.MyAddressToECUPartnerTable(CByte(&H30)), ECUPartner).addressClaimed)
        Dim other = CType(net2.MyAddressToECUPartnerTable(CByte(&H25)), ECUPartner)
        Assert.Equal(33, Network.jGetManfCode(other.name))
        Assert.Equal(0, Network.jGetArbCapBit(other.name))

        ' Each frame's Parent is the ECU row of its source address on its own network. The indexes
        ' follow the order the frames were added.
        Assert.Same(ecu, received(0).Parent)
        Assert.Same(net1.MyAddressToECUPartnerTable(CByte(&H30)), received(1).Parent)
        Assert.Same(other, received(3).Parent)
        Assert.Same(net2.MyAddressToECUPartnerTable(CByte(&HF9)), received(4).Parent)
        Assert.Equal(ECUPartner.ECUStatus.Self, CType(received(4).Parent, ECUPartner).status)
        Assert.True(tableUpdates >= 3)
        Assert.True(statusUpdates >= 1)
    End Sub

    <Fact>
    Public Sub AddressClaimIsDefendedAgainstAHigherNameAndMovedForALowerOne()
        Dim net = NewNetwork(103)
        NetworkMgt.LoadMyECUName(103, Nothing)
        ' With no file, the network still has a NAME; its little-endian bytes are what every claim
        ' below carries.
        Dim mine = BitConverter.GetBytes(net.MyName)

        Dim start = Sent(103, Sub() NetworkMgt.StartAddressClaim(103))
        ' First frame: an address claim from the preferred address 0xF9 to global 0xFF, carrying
        ' the NAME.
        Assert.Equal(&H18EEFFF9, start(0).m_dwID)
        Assert.Equal(mine, start(0).m_bData.Take(8))
        ' Next comes a global request (PF 0xEA) whose data 00 EE 00 is PGN 60928, asking every
        ' node to claim.
        Assert.Equal(&H18EAFFF9, start(1).m_dwID)
        Assert.Equal(New Byte() {0, &HEE, 0}, start(1).m_bData.Take(3))

        ' Echoes of this tool's own claims, even one sent by hand with a lower NAME, are no competitors.
        Dim echo = Frame(103, &H18EEFFF9, mine)
        echo.m_TxMsg = True
        ' With m_TxMsg set, the claim counts as the tool's own echo: nothing is sent, and 0xF9
        ' becomes a row with status Self.
        Assert.Empty(Sent(103, Sub() NetworkMgt.AddReceiveMessage(echo, Nothing)))
        WaitUntil(Function() net.MyAddressToECUPartnerTable.ContainsKey(CByte(&HF9)))
        Assert.Equal(ECUPartner.ECUStatus.Self, CType(net.MyAddressToECUPartnerTable(CByte(&HF9)), ECUPartner).status)
        Dim handMade = Frame(103, &H18EEFFF9, NameBytes(0, 1, 1, 0))
        handMade.m_TxMsg = True
        Assert.Empty(Sent(103, Sub()
                                   NetworkMgt.AddReceiveMessage(handMade, Nothing)
                                   ' MyMsgCount reaching 2 shows the frame was handled, so an
                                   ' empty list means no reply, not a reply still pending.
                                   WaitUntil(Function() net.MyMsgCount >= 2)
                               End Sub))
        Assert.Equal(&HF9, net.MyAddress)

        ' MyName + 1 is a higher NAME at the same address, so the tool keeps 0xF9 and answers with
        ' exactly one new claim from it.
        Dim higher = BitConverter.GetBytes(net.MyName + 1UL)
        Dim defended = Sent(103, Sub()
                                     NetworkMgt.AddReceiveMessage(Frame(103, &H18EEFFF9, higher), Nothing)
                                     WaitUntil(Function() net.MyMsgCount >= 3)
                                 End Sub)
        Assert.Equal(&H18EEFFF9, defended.Single().m_dwID)
        Assert.Equal(&HF9, net.MyAddress)

        ' A lower NAME at 0xF9 wins. The tool resends the same NAME from 0x80, and the winner's
        ' row at 0xF9 takes status J1939 with serial 1.
        Dim moved = Sent(103, Sub()
                                  NetworkMgt.AddReceiveMessage(Frame(103, &H18EEFFF9, NameBytes(0, 1, 1, 0)), Nothing)
                                  WaitUntil(Function() net.MyAddress = &H80)
                              End Sub)
        Assert.Equal(&H18EEFF80, moved.Single().m_dwID)
        Assert.Equal(mine, moved.Single().m_bData.Take(8))
        Dim winner = CType(net.MyAddressToECUPartnerTable(CByte(&HF9)), ECUPartner)
        Assert.Equal(ECUPartner.ECUStatus.J1939, winner.status)
        Assert.Equal(1, Network.jGetSerialNo(winner.name))
    End Sub

    <Fact>
    Public Sub ClaimLostWithoutArbitraryAddressGivesCannotClaimAlsoOnRequest()
        Dim net = NewNetwork(104)
        ' Each line of the settings file reads "Key = value;". The address is read from 0x1C as
        ' hex, and the unknown key does not stop loading.
        Dim info = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(info, {"<Version>1", "J1939 Addressing Mode = True;", "Address Arbitration = 0;", "Manufacturer = 151;",
                                     "Function = 130;", "Industry Group = 2;", "Serial Number = 77;", "Preferred Address = 0x1C;", "Unknown = 3;"})
        NetworkMgt.LoadMyECUName(104, info)
        ' Deleting the file right after loading shows LoadMyECUName reads it within the call.
        IO.File.Delete(info)
        ' Address Arbitration = 0 clears the arbitrary-address bit, so the tool cannot move to
        ' another address.
        Assert.Equal(0, Network.jGetArbCapBit(net.MyName))
        Assert.Equal(130, Network.jGetFuncCode(net.MyName))
        Assert.Equal(77, Network.jGetSerialNo(net.MyName))
        Assert.Equal(&H1C, net.PreferredAddress)

        NetworkMgt.StartAddressClaim(104)
        Dim lost = Sent(104, Sub()
                                 ' A lower NAME at the preferred 0x1C beats the tool, which then
                                 ' sends one claim from 254, the null address, meaning it cannot
                                 ' claim, still with its NAME.
                                 NetworkMgt.AddReceiveMessage(Frame(104, &H18EEFF1C, NameBytes(0, 1, 1, 0)), Nothing)
                                 WaitUntil(Function() net.MyAddress = 254)
                             End Sub)
        Assert.Equal(&H18EEFFFE, lost.Single().m_dwID)
        Assert.Equal(BitConverter.GetBytes(net.MyName), lost.Single().m_bData.Take(8))

        Dim answer = Sent(104, Sub()
                                   ' A request for address claim from 0x33 gets the same
                                   ' cannot-claim frame in reply; the new 0x33 row shows the
                                   ' request was handled.
                                   NetworkMgt.AddReceiveMessage(Frame(104, &H18EAFF33, 0, &HEE, 0), Nothing)
                                   WaitUntil(Function() net.MyAddressToECUPartnerTable.ContainsKey(CByte(&H33)))
                               End Sub)
        Assert.Equal(&H18EEFFFE, answer.Single().m_dwID)
    End Sub

    <Fact>
    Public Sub RefreshAsksForAddressClaimsAndSendsTheToolsOwn()
        Dim net = NewNetwork(106)
        NetworkMgt.StartAddressClaim(106)
        ' ResetNetwork sends exactly two frames, in this order: the global request for address
        ' claims, then the tool's own claim from 0xF9.
        Dim refresh = Sent(106, Sub() net.ResetNetwork())
        Assert.Equal({&H18EAFFF9, &H18EEFFF9}, refresh.Select(Function(m) m.m_dwID))
        Assert.Equal(BitConverter.GetBytes(net.MyName), refresh(1).m_bData.Take(8))
    End Sub

    <Fact>
    Public Sub EchoFromAnAddressTheToolDoesNotHoldAddsNoEcu()
        Dim net = NewNetwork(107)
        NetworkMgt.StartAddressClaim(107)
        ' A commanded-address BAM sent from source address 0, as the program builds it.
        NetworkMgt.AddReceiveMessage(New LongCANMsg(8, {32, 9, 0, 2, 255, &HD8, &HFE, 0}) With {.m_dwID = &H1CECFF00, .m_Network = 107, .m_TxMsg = True}, Nothing)
        ' Waiting for the count confirms the frame was processed before the ECU list is checked.
        WaitUntil(Function() net.MyMsgCount = 1)
        Assert.Empty(net.MyECUList)
    End Sub

    <Fact>
    Public Sub TheToolsOldAddressLeavesTheTableWhenItMoves()
        Dim net = NewNetwork(108)
        NetworkMgt.StartAddressClaim(108)
        ' Builds an echo of the tool's own claim from a chosen source address, with m_TxMsg set as
        ' for sent frames.
        Dim ownClaim = Function(sa As Integer) New LongCANMsg(8, BitConverter.GetBytes(net.MyName)) With {.m_dwID = &H18EEFF00 Or sa, .m_Network = 108, .m_TxMsg = True}
        NetworkMgt.AddReceiveMessage(ownClaim(&HF9), Nothing)
        ' Lost to a lower NAME, the tool moves to 0x80; the echo of its claim at 0xF9, come late, changes nothing.
        NetworkMgt.AddReceiveMessage(Frame(108, &H18EEFFF9, NameBytes(0, 1, 1, 0)), Nothing)
        NetworkMgt.AddReceiveMessage(ownClaim(&HF9), Nothing)
        NetworkMgt.AddReceiveMessage(ownClaim(&H80), Nothing)
        ' Four frames processed: the own claim, the lower NAME, the late echo at 0xF9 and the echo
        ' at 0x80.
        WaitUntil(Function() net.MyMsgCount = 4)
        ' 0x80 is the tool and 0xF9 is the winner with serial 1; the late echo did not take 0xF9
        ' back for the tool.
        Assert.Equal({CByte(&H80), CByte(&HF9)}, net.MyAddressToECUPartnerTable.Keys.Cast(Of Byte).OrderBy(Function(b) b))
        Assert.Equal(1, Network.jGetSerialNo(CType(net.MyAddressToECUPartnerTable(CByte(&HF9)), ECUPartner).name))
        ' Claiming its preferred address again drops the row of 0x80.
        NetworkMgt.StartAddressClaim(108)
        ' Checked right after the call, so the row is dropped within StartAddressClaim itself.
        Assert.False(net.MyAddressToECUPartnerTable.ContainsKey(CByte(&H80)))
    End Sub

    <Fact>
    Public Sub TxMsgHandlerSendsACopyOnTheRightNetworkAndNeverThrows()
        NewNetwork(105)
        Dim msg = Frame(CByte(105), &H18EA2580, &HCB, &HFE, 0)
        ' Returns True and raises the transmit event with a copy; the caller's message keeps its
        ' Byte key.
        Dim out = Sent(105, Sub() Assert.True(NetworkMgt.TxMsgHandler(msg, Nothing, Nothing, Nothing)))
        Assert.Equal(&H18EA2580, out.Single().m_dwID)
        Assert.NotSame(msg, out.Single())
        Assert.Equal(CByte(105), msg.m_Network)

        ' An unknown key such as 1105, and a Nothing message, both return False instead of
        ' throwing.
        Assert.False(NetworkMgt.TxMsgHandler(Frame(1105, &H18EA2580, 0), Nothing, Nothing, Nothing))
        Assert.False(NetworkMgt.TxMsgHandler(Nothing))
    End Sub
End Class
