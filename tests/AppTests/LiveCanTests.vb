Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Drawing
Imports System.Windows.Forms
Imports ZennoRio

''' <summary>
''' The live CAN jobs through the real MainForm and CANInterfaceClass, connected over the UDP CAN
''' interface to a loopback peer that this class plays: it records each frame the program sends
''' and sends frames of its own.
''' </summary>
Public Class LiveCanTests : Inherits MainFormHarness

    ''' <summary>
    ''' One frame as the peer received it. ToString gives the form the assertions compare, such as
    ''' "18EEFF80 05 00 80 0C 00 00 00 00": eight hex digits of ID, then each data byte.
    ''' </summary>
    Private Structure Frame
        Public ID As Integer
        Public Data As Byte()
        Public Overrides Function ToString() As String
            Return ID.ToString("X8") & " " & BitConverter.ToString(Data).Replace("-", " ")
        End Function
    End Structure

    ''' <summary>
    ''' Bound to loopback port 0, so the system picks a free port. ConnectUdp hands that port to the
    ''' program as the far end.
    ''' </summary>
    Private ReadOnly peer As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
    ''' <summary>
    ''' The listener thread fills this list and the test thread reads it, so every access locks it.
    ''' </summary>
    Private ReadOnly heard As New List(Of Frame)
    ''' <summary>
    ''' The port the program listens on. It is picked on each ConnectUdp, and PeerSends sends to it.
    ''' </summary>
    Private programPort As Integer
    Private form As MainForm

    Public Sub New()
        DropStackNetworks()
        ' The listener is a background thread, so its blocked Receive cannot keep the test process
        ' alive. It runs for the whole life of the test object.
        Dim listener As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        listener.Start()
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        ' Closing the peer makes the blocked Receive in Listen throw, which ends its loop through
        ' the empty Catch.
        peer.Close()
        ' Clears the adapter bus peers that some tests set, so that they do not carry over into
        ' later tests.
        Environment.SetEnvironmentVariable("USBCAN_BUS_PEER", Nothing)
        Environment.SetEnvironmentVariable("IXXAT_BUS_PEER", Nothing)
        DropStackNetworks()
    End Sub

    Private Sub Listen()
        Try
            Do
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Dim b As Byte() = peer.Receive(from)
                SyncLock heard
                    ' Each datagram is one frame: a four-byte ID in BitConverter order, a length
                    ' byte at offset 4, and data from offset 5. Bytes after the data are ignored.
                    heard.Add(New Frame With {.ID = BitConverter.ToInt32(b, 0), .Data = b.Skip(5).Take(b(4)).ToArray()})
                End SyncLock
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Function HeardFrames(ByVal id As Integer) As List(Of String)
        SyncLock heard
            Return heard.Where(Function(f) f.ID = id).Select(Function(f) f.ToString()).ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Matches IDs under a mask. For example, &amp;H18FF00F9 with &amp;HFFFF00FF takes both
    ''' 18FF01F9 and 18FF02F9, whatever the PDU-specific byte.
    ''' </summary>
    Private Function HeardFrames(ByVal id As Integer, ByVal mask As Integer) As List(Of String)
        SyncLock heard
            Return heard.Where(Function(f) (f.ID And mask) = id).Select(Function(f) f.ToString()).ToList()
        End SyncLock
    End Function

    Private Function HeardCount() As Integer
        SyncLock heard
            Return heard.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Builds the datagram that Listen parses. On a little-endian machine, id &amp;HCF00425 with
    ''' data 1, 2, 3 gives 25 04 F0 0C 03 01 02 03 followed by five zero bytes, 13 in all.
    ''' </summary>
    Private Sub PeerSends(ByVal id As Integer, ByVal ParamArray data() As Byte)
        Dim b As New List(Of Byte)(BitConverter.GetBytes(id))
        b.Add(CByte(data.Length))
        b.AddRange(data)
        b.AddRange({0, 0, 0, 0, 0})
        peer.Send(b.ToArray(), b.Count, New IPEndPoint(IPAddress.Loopback, programPort))
    End Sub

    ''' <summary>Starts the full window and connects its UDP interface to the peer.</summary>
    Private Sub ShowAndConnect(ByVal ParamArray specials() As String)
        ' Every window in these tests is advanced and carries "SmarTrax". Any specials from the
        ' caller come after these.
        WriteSpecials({"<Version>1", "Advanced", "SmarTrax"}.Concat(specials).ToArray())
        form = ShowMainForm()
        ConnectUdp()
    End Sub

    Private Sub ConnectUdp()
        ' A free port is picked for the program on each connect. The peer's own port is passed as
        ' the other end.
        programPort = FreeUdpPort()
        ConnectUdpRow(form, programPort, CType(peer.Client.LocalEndPoint, IPEndPoint).Port)
    End Sub

    ''' <summary>Adds a message through the XMitDeclaration window: hex ID, data, interval in s.</summary>
    Private Sub AddMessage(ByVal id As String, ByVal data As String, ByVal interval As String, ByVal tag As String)
        form.tabControlAdvancedUser.SelectedTab = form.tabPageTxMsgs
        form.btnAddMsgTx.PerformClick()
        ' The declaration window is the project's default instance. The pump lets it open before
        ' its boxes are filled.
        Dim decl As XMitDeclaration = Global.ZennoRio.My.MyProject.Forms.XMitDeclaration
        Pump(200)
        Dim bytes As String() = data.Split(" "c)
        decl.txtID.Text = id
        ' The length comes from the count of space-separated bytes ("11 22 33" gives 3). The
        ' channel comes from the UDP row's channel number, so the message goes out on the
        ' connected interface.
        decl.txtLen.Text = bytes.Length.ToString()
        decl.txtInterval.Text = interval
        decl.txtMsgTag.Text = tag
        decl.comboChannel.SelectedItem = UdpRow(form).Cells("clmChNo").Value
        Dim boxes As TextBox() = {decl.txtData0, decl.txtData1, decl.txtData2, decl.txtData3, decl.txtData4, decl.txtData5, decl.txtData6, decl.txtData7}
        For i As Integer = 0 To bytes.Length - 1
            ' Each box keeps its byte when it loses the focus.
            decl.ActiveControl = boxes(i)
            boxes(i).Text = bytes(i)
            decl.ActiveControl = decl.btnAdd
        Next
        ' The pump after Add lets the Tx list update before callers read it.
        decl.btnAdd.PerformClick()
        Pump(200)
    End Sub

    Private Function TxRows() As List(Of String)
        ' Joins every column but the first with "|". For example, "0|18FF5AF9|3|11 22 33 |0|once"
        ' is channel, ID, length, data with a trailing space, interval and tag.
        Return form.txMsgListView.Items.Cast(Of ListViewItem).Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Skip(1).Select(Function(s) s.Text))).ToList()
    End Function

    Private Function RxRows() As List(Of String)
        ' Joins all columns with "|". For example, "0|Rx|F004h|FFh|25h|0CF00425|8|..." is channel,
        ' direction, PGN, destination, source, ID, length and data.
        Return form.CanMsgListView.Items.Cast(Of ListViewItem).Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToList()
    End Function

    <Fact>
    Public Sub ConnectOverUdpClaimsTheAddressAndListsPeerFramesOnTheRxTab()
        ShowAndConnect()
        ' 18EEFFF9 is a J1939 address claim (PGN EE00) sent to global address FFh from source F9h.
        ' The program sends it when it connects.
        Assert.True(WaitFor(Function() HeardFrames(&H18EEFFF9).Count > 0), "no address claim")
        Assert.Equal("Connected", form.StatusBarPanelText.Text)
        form.tabControlAdvancedUser.SelectedTab = form.tabPageRxMsgs
        ' PF F0 makes PGN F004 a PDU2 message, so its PS byte belongs to the PGN. The row
        ' therefore shows destination FFh and source 25h.
        PeerSends(&HCF00425, &HFF, &H7D, &H7D, &HE0, &H2E, &HFF, &HFF, &HFF)
        Assert.True(WaitFor(Function() RxRows().Any(Function(r) r.StartsWith("0|Rx|F004h|FFh|25h|0CF00425|8|FF 7D 7D E0 2E FF FF FF|"))), String.Join(vbLf, RxRows()))
        ' The program's own claim is listed as well, as Tx.
        Assert.Contains(RxRows(), Function(r) r.StartsWith("0|Tx|EE00h|FFh|F9h|18EEFFF9|8|"))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub DisconnectStopsTrafficAndAReconnectClaimsAgain()
        ShowAndConnect()
        form.tabControlAdvancedUser.SelectedTab = form.tabPageRxMsgs
        ' Waiting for the claim row, plus a short pump, lets the connect finish before it is
        ' undone.
        Assert.True(WaitFor(Function() RxRows().Any(Function(r) r.Contains("|18EEFFF9|"))))
        Pump(300)
        ' ClickStatus on a connected row disconnects it, and the status goes back to Available.
        ClickStatus(form, UdpRow(form))
        Assert.True(WaitFor(Function() CStr(UdpRow(form).Cells("clmStatus").Value) = "Available"))
        ' These are the row and frame counts before the traffic. While disconnected, neither the
        ' peer's frame nor the ticked message may change them.
        Dim rows As Integer = form.CanMsgListView.Items.Count
        Dim sent As Integer = HeardCount()
        PeerSends(&HCF00425, 1, 2, 3)
        AddMessage("18FF0AF9", "01 02", "0", "")
        form.txMsgListView.Items(0).Checked = True
        Pump(700)
        Assert.Equal(rows, form.CanMsgListView.Items.Count)
        Assert.Equal(sent, HeardCount())

        ' The channel's network exists from the first connect and serves again.
        ConnectUdp()
        ' A second claim frame, two in all, shows that the reconnect claimed the address again.
        Assert.True(WaitFor(Function() HeardFrames(&H18EEFFF9).Count = 2), "no claim after the reconnect")
        PeerSends(&HCF00425, 1, 2, 3)
        Assert.True(WaitFor(Function() RxRows().Any(Function(r) r.Contains("|0CF00425|3|01 02 03|"))))
        Assert.Equal("Connected", CStr(UdpRow(form).Cells("clmStatus").Value))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub AStatusEventForAnotherInterfaceKeepsTheUdpConnection()
        ' The USB-CAN adapter's bus is a peer that nothing plays here.
        Environment.SetEnvironmentVariable("USBCAN_BUS_PEER", FreeUdpPort() & ":" & FreeUdpPort())
        ' The UDP row is connected and has claimed once before the adapter row is connected.
        ShowAndConnect()
        Assert.True(WaitFor(Function() HeardFrames(&H18EEFFF9).Count = 1))
        ' The baud menu items are exclusive: choosing 500K leaves only that item checked.
        form.menuItem500KBaud.PerformClick()
        Assert.Equal({False, False, True, False}, {form.menuItem125KBaud, form.menuItem250KBaud, form.menuItem500KBaud, form.menuItem1MBaud}.Select(Function(m) m.Checked))
        Dim usb As DataGridViewRow = form.dgvHardwareConnection.Rows(0)
        ' Row 0 is the first adapter. Connecting it must not touch the UDP row, which stays
        ' Connected and sends no second claim.
        ClickStatus(form, usb)
        Assert.True(WaitFor(Function() CStr(usb.Cells("clmStatus").Value) = "Connected"))
        Assert.Equal("Connected", CStr(UdpRow(form).Cells("clmStatus").Value))
        Assert.Equal(1, HeardFrames(&H18EEFFF9).Count)
        PeerSends(&HCF00425, 4, 5)
        form.tabControlAdvancedUser.SelectedTab = form.tabPageRxMsgs
        ' With the adapter also connected, the peer's frame is listed with 1 in the channel
        ' column, where the first test shows 0.
        Assert.True(WaitFor(Function() RxRows().Any(Function(r) r.StartsWith("1|Rx|F004h|FFh|25h|0CF00425|2|04 05|"))))
        ' answered holds the prompts the harness has answered; three are expected here.
        Assert.Equal(3, answered.Count)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub ATransmitListItemIsSentOnceOrAtItsIntervalAndNotInSilentMode()
        ShowAndConnect()
        ' Interval "0" sends the message once when its row is ticked.
        AddMessage("18FF5AF9", "11 22 33", "0", "once")
        Assert.Equal({"0|18FF5AF9|3|11 22 33 |0|once"}, TxRows())
        form.txMsgListView.Items(0).Checked = True
        Assert.True(WaitFor(Function() HeardFrames(&H18FF5AF9).Count = 1))
        ' After a further 300 ms there is still only one frame, so the message did not repeat.
        Pump(300)
        Assert.Equal({"18FF5AF9 11 22 33"}, HeardFrames(&H18FF5AF9))

        ' Interval "0.1" repeats every 0.1 s, so at least four frames arrive within the wait.
        AddMessage("18FF5BF9", "44", "0.1", "")
        form.txMsgListView.Items(1).Checked = True
        Assert.True(WaitFor(Function() HeardFrames(&H18FF5BF9).Count >= 4))

        ' Silent mode stops all sending. The first pump lets frames already in flight land before
        ' the count is taken; the second shows that no more follow.
        form.SilentModeToolStripMenuItem.PerformClick()
        Assert.True(form.SilentModeToolStripMenuItem.Checked)
        Pump(200)
        Dim sent As Integer = HeardCount()
        Pump(500)
        Assert.Equal(sent, HeardCount())

        ' The longest message pages forward to its last byte.
        form.btnAddMsgTx.PerformClick()
        Dim decl As XMitDeclaration = Global.ZennoRio.My.MyProject.Forms.XMitDeclaration
        Pump(200)
        ' The length is typed with its box focused and committed by moving the focus away. 1785 is
        ' the largest J1939 transport protocol message; paging with Next until it hides reaches
        ' the last byte, whose index label reads 1785.
        decl.ActiveControl = decl.txtLen
        decl.txtLen.Text = "1785"
        decl.ActiveControl = decl.txtID
        While decl.btnNextData.Visible
            decl.btnNextData.PerformClick()
        End While
        Assert.Equal({"1785", "FF"}, {decl.lblDataIndex1.Text, decl.txtData0.Text})
        decl.Close()
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub AScriptSavedToAFileAndLoadedAgainGivesTheSameMessagesAndSendsThemAsASequence()
        ShowAndConnect()
        ' The two messages become script 4, named "Sim" by the queued answers. The
        ' Pause-or-Interval box is saved along with them.
        AddMessage("18FF5CF9", "01 A0 FF", "0.2", "first")
        AddMessage("CF00AF9", "02", "0", "second")
        form.cbPauseOrInterval.Checked = True
        Dim rows As List(Of String) = TxRows()
        typed.Enqueue("4")
        typed.Enqueue("Sim")
        form.btnSaveScript.PerformClick()
        Assert.True(form.btnViewScript4.Visible)
        Assert.Equal("Sim", form.lblScript4.Text)

        ' A folder path as Mono's file dialog gives it, with no backslash.
        Dim saved As String = Path.Combine(work, "scripts", "Saved.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(saved))
        dialogPaths.Enqueue(saved)
        ' Save As takes its path from the queued dialog answer, shows it in txtTxScript, and
        ' writes script 4 into that file.
        form.SaveTxScriptFileAsToolStripMenuItem.PerformClick()
        Assert.Equal(saved, form.txtTxScript.Text)
        Assert.Contains("<StartTxScript>4", File.ReadAllText(saved))

        ' The list is cleared, so the rows seen after loading and viewing script 4 can only come
        ' from the file. The dialog queue is empty once the load has taken its path.
        form.btnClearTxList.PerformClick()
        dialogPaths.Enqueue(saved)
        form.LoadTxScriptFileToolStripMenuItem.PerformClick()
        Assert.Empty(dialogPaths)
        Assert.Equal("Sim", form.lblScript4.Text)
        form.btnViewScript4.PerformClick()
        Assert.Equal(rows, TxRows())
        Assert.True(form.cbPauseOrInterval.Checked)

        ' Ticking the first row starts the sequence. The ID CF00AF9 goes out as 0CF00AF9 once, and
        ' the first message goes out once rather than at its 0.2 s interval.
        form.txMsgListView.Items(0).Checked = True
        Assert.True(WaitFor(Function() HeardFrames(&HCF00AF9).Count = 1))
        Assert.Equal({"18FF5CF9 01 A0 FF"}, HeardFrames(&H18FF5CF9))

        ' The slot 4 script button removes the script: its view button hides and the saved file
        ' loses its StartTxScript tag.
        form.btnTxScript4.PerformClick()
        Assert.False(form.btnViewScript4.Visible)
        Assert.DoesNotContain("<StartTxScript>4", File.ReadAllText(saved))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub ASequenceIsSentInOrderAndRepeatsInALoop()
        ShowAndConnect()
        ' Two messages at 0.05 s with sequence and loop both on. The mask used below takes both
        ' IDs.
        AddMessage("18FF01F9", "01", "0.05", "")
        AddMessage("18FF02F9", "02", "0.05", "")
        form.cbPauseOrInterval.Checked = True
        form.cbLoopBackSequence.Checked = True
        form.txMsgListView.Items(0).Checked = True
        Assert.True(WaitFor(Function() HeardFrames(&H18FF00F9, &HFFFF00FF).Count >= 6))
        ' The first four frames alternate 01 then 02, so the sequence keeps its order and starts
        ' over after its last message.
        Assert.Equal({"18FF01F9 01", "18FF02F9 02", "18FF01F9 01", "18FF02F9 02"}, HeardFrames(&H18FF00F9, &HFFFF00FF).Take(4))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub TheSTXHealthTestBuildsItsCommandAndItIsSentOnTheFirstChannel()
        ShowAndConnect()
        ' The five queued answers feed the health test's prompts in order. The resulting row is on
        ' channel 0, with ID 18EF9000 and ten data bytes.
        For Each answer In {"10", "5", "2.5", "4", "12"}
            typed.Enqueue(answer)
        Next
        form.btnSTXHealthTest.PerformClick()
        Assert.Equal({"0|18EF9000|10|A0 0A 05 00 FA 00 90 01 78 00 |0"}, TxRows())
        form.txMsgListView.Items(0).Checked = True
        ' Ten bytes go by the transport protocol: a request to send to address 90h.
        Assert.True(WaitFor(Function() HeardFrames(&HEC9000, &HFFFF00).Count > 0))
        ' Substring(9) skips the eight hex ID digits and the space. A J1939 TP.CM request to send
        ' begins with control byte 10h, then the size 000Ah little-endian, then the packet count:
        ' ten bytes at seven per packet need 2.
        Assert.StartsWith("10 0A 00 02", HeardFrames(&HEC9000, &HFFFF00)(0).Substring(9))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub TheRxTabSwitchesItsViewPausesCopiesClearsAndKeepsTheMaximumCount()
        ShowAndConnect()
        form.tabControlAdvancedUser.SelectedTab = form.tabPageRxMsgs
        ' One frame is awaited first, so the tab is showing live rows before the tab switches
        ' begin.
        PeerSends(&H18FEF125, 1, 2, 3, 4, 5, 6, 7, 8)
        Assert.True(WaitFor(Function() RxRows().Any(Function(r) r.Contains("|18FEF125|8|01 02 03 04 05 06 07 08|"))))
        ' Frames keep arriving while another tab is shown and then the Rx tab again.
        For i As Byte = 1 To 80
            ' One frame arrives every 50 ms, with the Tx tab shown from the 20th and the Rx tab
            ' again from the 30th. All 80 must be listed at the end, so none were lost while the
            ' tab was hidden.
            PeerSends(&H18FEF225, i)
            If i = 20 Then form.tabControlAdvancedUser.SelectedTab = form.tabPageTxMsgs
            If i = 30 Then form.tabControlAdvancedUser.SelectedTab = form.tabPageRxMsgs
            Pump(50)
        Next
        Assert.True(WaitFor(Function() RxRows().Where(Function(r) r.Contains("|18FEF225|")).Count() = 80))
        Assert.Empty(failures)

        ' The PGN view menu swaps which of the PGN and message columns has width. Clicking it
        ' twice restores the starting view.
        Dim pgnView As Boolean = form.RxMsgsPGNViewToolStripMenuItem.Checked
        form.RxMsgsPGNViewToolStripMenuItem.PerformClick()
        Assert.Equal(Not pgnView, form.columnPGN.Width > 0)
        Assert.Equal(pgnView, form.ColumnHeaderMsg.Width > 0)
        form.RxMsgsPGNViewToolStripMenuItem.PerformClick()
        Assert.Equal(pgnView, form.columnPGN.Width > 0)

        ' Pause relabels its button Resume, and a second click restores Pause.
        form.btnPause.PerformClick()
        Assert.Equal("Resume", form.btnPause.Text)
        form.btnPause.PerformClick()
        Assert.Equal("Pause", form.btnPause.Text)

        ' Subitem 5 is the ID column. Copying the selected row puts its fields on the clipboard
        ' separated by tabs, with an empty field between the length and the data.
        Dim row As ListViewItem = form.CanMsgListView.Items.Cast(Of ListViewItem).First(Function(i) i.SubItems(5).Text = "18FEF125")
        row.Selected = True
        form.CopyToolStripMenuItem.PerformClick()
        Assert.Contains("18FEF125" & vbTab & "8" & vbTab & vbTab & "01 02 03 04 05 06 07 08", Clipboard.GetText())

        form.btnClear.PerformClick()
        Assert.Equal(0, form.CanMsgListView.Items.Count)

        Dim maxCount As String = form.txtMaxNumOfRxMsgs.Text
        Try
            ' With a maximum of 3, four frames overflow the list. The pump lets them be listed
            ' before the fifth frame is sent.
            form.txtMaxNumOfRxMsgs.Text = "3"
            For i As Byte = 1 To 4
                PeerSends(&H18FEF125, i)
            Next
            Pump(1000)
            PeerSends(&H18FEF125, 5)
            Assert.True(WaitFor(Function() RxRows().Any(Function(r) r.Contains("|18FEF125|1|05"))))
            ' Past the maximum the whole list was emptied, not trimmed to the newest rows.
            Assert.Single(RxRows().Where(Function(r) r.Contains("|18FEF125|")))
        Finally
            ' The maximum is restored even when an assertion fails.
            form.txtMaxNumOfRxMsgs.Text = maxCount
        End Try
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub UdpCanPassThroughForwardsBusFramesAndSendsThePartnersFrames()
        Using partner As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim ptPort As Integer = FreeUdpPort()
            ' The specials give the pass-through address, the port on which the program receives
            ' from the partner (ptPort), and the partner's port, then turn pass-through on.
            ShowAndConnect("UDP-PT-CAN ""127.0.0.1"" """ & ptPort & """ """ & CType(partner.Client.LocalEndPoint, IPEndPoint).Port & """", "UDP-PT CAN On")
            Assert.True(form.UDPCANPassthroughToolStripMenuItem.Checked)
            partner.Client.ReceiveTimeout = 3000
            PeerSends(&HCF00425, 9, 8, 7)
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            ' The forwarded datagram has the PeerSends layout: ID 0CF00425 as 25 04 F0 0C, length
            ' 3, data 9 8 7, then five zero bytes, 13 in all.
            Dim forwarded As Byte() = partner.Receive(from)
            Assert.Equal({&H25, &H4, &HF0, &HC, 3, 9, 8, 7}, forwarded.Take(8).Select(Function(b) CInt(b)))
            Assert.Equal(13, forwarded.Length)

            ' The partner's frame uses the same layout: ID 18FF0125, length 2, data AB CD and five
            ' zero bytes. The program puts it on the bus, where the peer hears it.
            Dim frame As Byte() = {&H25, &H1, &HFF, &H18, 2, &HAB, &HCD, 0, 0, 0, 0, 0}
            partner.Send(frame, frame.Length, New IPEndPoint(IPAddress.Loopback, ptPort))
            Assert.True(WaitFor(Function() HeardFrames(&H18FF0125).Count = 1))
            Assert.Equal("18FF0125 AB CD", HeardFrames(&H18FF0125)(0))
        End Using
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub WithThePassThroughPortTakenBusFramesStillReachTheRxTab()
        Using taken As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            ' Held alone, as another program holds it; Mono shares a port by default.
            taken.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, False)
            taken.Bind(New IPEndPoint(IPAddress.Loopback, 0))
            ' The taken port is given as the pass-through receive port, so the program cannot have
            ' it. Bus frames must still be listed.
            ShowAndConnect("UDP-PT-CAN ""127.0.0.1"" """ & CType(taken.LocalEndPoint, IPEndPoint).Port & """ """ & FreeUdpPort() & """", "UDP-PT CAN On")
            PeerSends(&HCF00425, 9, 8, 7)
            Assert.True(WaitFor(Function() RxRows().Any(Function(r) r.Contains("|0CF00425|3|09 08 07|"))), String.Join(vbLf, RxRows()))
        End Using
    End Sub

    <Fact>
    Public Sub UdpParsingPassThroughSendsTheParsedSignals()
        Using partner As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            ' The receive port given here is "x". The menu item is still available, and clicking
            ' it turns it on.
            ShowAndConnect("UDP-PT-Parse ""127.0.0.1"" ""x"" """ & CType(partner.Client.LocalEndPoint, IPEndPoint).Port & """")
            Assert.True(form.UDPParsingPassthroughToolStripMenuItem.Available)
            form.UDPParsingPassthroughToolStripMenuItem.PerformClick()
            Assert.True(form.UDPParsingPassthroughToolStripMenuItem.Checked)
            partner.Client.ReceiveTimeout = 3000
            ' An address claim from 25h. The identity number is the low 21 bits of the NAME: 45 23
            ' 01 read little-endian is 12345h, or 74565. The manufacturer code bits are all zero.
            PeerSends(&H18EEFF25, &H45, &H23, &H1, 0, 0, 0, 0, &H80)
            Dim texts As New List(Of String)
            Assert.True(WaitFor(Function()
                                    ' Each datagram is a two-byte little-endian length followed by
                                    ' that many ASCII bytes. Every waiting datagram is read on
                                    ' each poll until one starts with the claim's parsed signals.
                                    While partner.Available > 0
                                        Dim from As New IPEndPoint(IPAddress.Any, 0)
                                        Dim d As Byte() = partner.Receive(from)
                                        texts.Add(System.Text.Encoding.ASCII.GetString(d, 2, d(0) + 256 * d(1)))
                                    End While
                                    Return texts.Any(Function(t) t.StartsWith("Serial Number:,74565:Manufacturer Code:,0:"))
                                End Function), String.Join(vbLf, texts))
        End Using
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub ParsedSignalValuesKeepTheirPointUnderACommaCulture()
        Using partner As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            ' Under de-DE, 1500.125 would format as 1500,125; the sent text must keep the point.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Using client As New UDPClientParseClass(Nothing, "127.0.0.1", 0, CType(partner.Client.LocalEndPoint, IPEndPoint).Port)
                client.TransmitMsg(New List(Of RavenVBJ1939Stack.CANParse.ParsedSignalStruct) From {New RavenVBJ1939Stack.CANParse.ParsedSignalStruct With {.signalName = "Engine Speed", .value = 1500.125}})
            End Using
            Threading.Thread.CurrentThread.CurrentCulture = culture
            partner.Client.ReceiveTimeout = 3000
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim d As Byte() = partner.Receive(from)
            ' The first byte holds the text length. This text is shorter than 256 bytes, so only
            ' that byte is read.
            Assert.Equal("Engine Speed,1500.125:", System.Text.Encoding.ASCII.GetString(d, 2, d(0)))
        End Using
    End Sub

    <Fact>
    Public Sub TheBasicWindowsConnectButtonConnectsAnAdapterAndDisconnectsIt()
        Environment.SetEnvironmentVariable("USBCAN_BUS_PEER", FreeUdpPort() & ":" & FreeUdpPort())
        ' Without "Advanced" the program shows the basic window, which holds the connect button.
        WriteSpecials("<Version>1")
        form = ShowMainForm()
        Dim basic As BasicGUI = Global.ZennoRio.My.MyProject.Forms.BasicGUI
        Assert.Same(basic, form.but_ConnectChannel1.Parent)
        form.but_ConnectChannel1.PerformClick()
        Assert.True(WaitFor(Function() form.dgvHardwareConnection.Rows.Cast(Of DataGridViewRow).Any(Function(r) CStr(r.Cells("clmStatus").Value) = "Connected")))
        ' The button turns green once an adapter row is Connected, and firebrick when every row is
        ' Available again.
        Assert.Equal(Color.Green, form.but_ConnectChannel1.BackColor)
        form.but_ConnectChannel1.PerformClick()
        Assert.True(WaitFor(Function() form.dgvHardwareConnection.Rows.Cast(Of DataGridViewRow).All(Function(r) CStr(r.Cells("clmStatus").Value) = "Available")))
        Assert.Equal(Color.Firebrick, form.but_ConnectChannel1.BackColor)
        basic.Close()
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub TheBasicWindowsConnectButtonTriesTheNextAdapterWhenTheFirstFails()
        ' The USB-CAN adapter, tried first, cannot open its port; the IXXAT adapter is tried next.
        Dim usbPort As Integer = FreeUdpPort()
        Environment.SetEnvironmentVariable("USBCAN_BUS_PEER", usbPort & ":" & FreeUdpPort())
        Environment.SetEnvironmentVariable("IXXAT_BUS_PEER", FreeUdpPort() & ":" & FreeUdpPort())
        ' Holding the first adapter's port exclusively makes its connect fail, so the second
        ' adapter row connects instead and the first stays Available.
        Using taken As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp) With {.ExclusiveAddressUse = True}
            taken.Bind(New IPEndPoint(IPAddress.Loopback, usbPort))
            WriteSpecials("<Version>1")
            form = ShowMainForm()
            form.but_ConnectChannel1.PerformClick()
            Dim adapters = form.dgvHardwareConnection.Rows.Cast(Of DataGridViewRow).Take(2).ToList()
            Assert.True(WaitFor(Function() CStr(adapters(1).Cells("clmStatus").Value) = "Connected"))
            Assert.Equal("Available", CStr(adapters(0).Cells("clmStatus").Value))
            Assert.Equal(Color.Green, form.but_ConnectChannel1.BackColor)
        End Using
        ' A second click disconnects before the basic window is closed.
        form.but_ConnectChannel1.PerformClick()
        Global.ZennoRio.My.MyProject.Forms.BasicGUI.Close()
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub TheTypedPreferredAddressIsKeptAndTheAddressClaimAndSPNChangeWindowsSendWhatTheyBuild()
        ShowAndConnect()
        ' Device > Preferred Address: 0x90 and Enter in its box.
        form.txtPreferredAddress.Text = "0x90"
        ' OnKeyPress is not public, so Enter is delivered by reflection to the text box inside the
        ' tool strip box.
        GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(form.txtPreferredAddress.TextBox, {New KeyPressEventArgs(ChrW(13))})
        ' The text stays as typed, the stack's network 0 takes 90h, and the setting is written to
        ' J1939Info.txt.
        Assert.Equal("0x90", form.txtPreferredAddress.Text)
        Assert.Equal(&H90, CInt(RavenVBJ1939Stack.NetworkMgt.NetworkInfo(0).PreferredAddress))
        Assert.Contains("Preferred Address = 0x90;", File.ReadAllLines(SettingsFolder & "\J1939Info.txt"))

        form.btnGenAddClaim.PerformClick()
        Dim claim As AddressClaim = Application.OpenForms.OfType(Of AddressClaim).Single()
        ' Source 128 is 80h. The claim data is the 64-bit NAME, little-endian. Identity 5 in the
        ' low 21 bits gives 05 00, and manufacturer code 100 in bits 21 to 31 is 100 << 21 =
        ' 0C800000h, so bytes 2 and 3 read 80 0C.
        claim.txtSA.Text = "128"
        claim.txtSN.Text = "5"
        claim.txtMC.Text = "100"
        claim.btnSendAddrClaim.PerformClick()
        Assert.True(WaitFor(Function() HeardFrames(&H18EEFF80).Count = 1))
        Assert.Equal("18EEFF80 05 00 80 0C 00 00 00 00", HeardFrames(&H18EEFF80)(0))
        ' A source address or a one-byte field outside 0 to 255 is refused with a message.
        claim.txtSA.Text = "300"
        claim.btnSendAddrClaim.PerformClick()
        claim.txtSA.Text = "128"
        claim.txtFC.Text = "300"
        claim.btnSendAddrClaim.PerformClick()
        ' Both refusals are answered as prompts, and no second claim frame is sent.
        Assert.Equal({"ZennoRio: Invalid Source Address!", "ZennoRio: 300 is outside 0 to 255!"}, answered.Skip(answered.Count - 2))
        Assert.Equal(1, HeardFrames(&H18EEFF80).Count)
        claim.Close()

        form.btnSPNChangeReq.PerformClick()
        Dim spn As SPNValueChange = Application.OpenForms.OfType(Of SPNValueChange).Single()
        ' The request uses PF EF, proprietary A, sent to address 25 from source 00. The value
        ' 1500, which is 5DCh, appears little-endian as DC 05 in bytes 4 and 5.
        spn.txtAddress.Text = "25"
        spn.txtSPN.Text = "190"
        spn.txtValue.Text = "1500"
        spn.btnSend.PerformClick()
        Assert.True(WaitFor(Function() HeardFrames(&H18EF2500).Count = 1))
        Assert.Equal("18EF2500 B1 BE 00 00 DC 05 00 00", HeardFrames(&H18EF2500)(0))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub AVersion2ScriptFileLoadsAndIsRewrittenInTheCurrentFormat()
        WriteSpecials("<Version>1", "Advanced")
        form = ShowMainForm()
        Dim old As String = Path.Combine(work, SettingsFolder & "\Old.txt")
        ' A version 2 line is decimal: ID, length, data bytes, then interval in ms. 418053888 is
        ' 18EAFF00h, with 203 254 0 as CB FE 00 and 1000 ms shown as 1 s. 419361024 is 18FEF100h,
        ' with 100 ms shown as 0.1. The Comment line is skipped, and Sequential 1 sets the
        ' sequence box.
        File.WriteAllLines(old, {"<Version>2", "<StartTxScript>7", "<Script Name>Request DM2 then CCVS",
                                 "<Line 1> 418053888 3 203 254 0 1000", "<Comment> any text, skipped",
                                 "<Line 2> 419361024 8 255 255 255 64 31 255 255 255 100", "<Sequential>1", "<EndTxScript>7"})
        dialogPaths.Enqueue(old)
        form.LoadTxScriptFileToolStripMenuItem.PerformClick()
        Assert.Equal("Request DM2 then CCVS", form.lblScript7.Text)
        form.btnViewScript7.PerformClick()
        Assert.Equal({"0|18EAFF00|3|CB FE 00 |1", "0|18FEF100|8|FF FF FF 40 1F FF FF FF |0.1"}, TxRows())
        Assert.True(form.cbPauseOrInterval.Checked)
        Dim rewritten As String() = File.ReadAllLines(old)
        ' Loading rewrote the file in version 6 form, with indented tags and comma-separated data
        ' bytes.
        Assert.Equal("<Version>6", rewritten(0))
        Assert.Contains("      <MsgData>     FF,FF,FF,40,1F,FF,FF,FF", rewritten)
        Assert.Contains("   <Sequential>1", rewritten)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub AScriptFileWhoseVersionTagIsItsLastLineLoads()
        WriteSpecials("<Version>1", "Advanced")
        form = ShowMainForm()
        Dim last As String = Path.Combine(work, "Last.txt")
        ' The version tag comes after the script instead of first.
        File.WriteAllLines(last, {"<StartTxScript>5", "<Script Name>Tag last", "<EndTxScript>5", "<Version>6"})
        dialogPaths.Enqueue(last)
        form.LoadTxScriptFileToolStripMenuItem.PerformClick()
        Assert.True(form.btnViewScript5.Visible)
        Assert.Equal("Tag last", form.lblScript5.Text)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub AFailedOrCancelledLoadKeepsTheLoadedScriptsForTheNextSave()
        WriteSpecials("<Version>1", "Advanced")
        form = ShowMainForm()
        typed.Enqueue("1")
        typed.Enqueue("One")
        form.btnSaveScript.PerformClick()
        Dim bad As String = Path.Combine(work, "Bad.txt")
        ' This file ends a script it never started, so loading it fails. The second load is
        ' cancelled by the timer, which clicks the Cancel button of any modal form that has one.
        File.WriteAllLines(bad, {"<Version>6", "<EndTxScript>2"})
        dialogPaths.Enqueue(bad)
        form.LoadTxScriptFileToolStripMenuItem.PerformClick()
        Using cancel As New Timer With {.Interval = 50, .Enabled = True}
            AddHandler cancel.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(b) b.Modal AndAlso b.CancelButton IsNot Nothing).ToList().ForEach(Sub(b) b.CancelButton.PerformClick())
            form.LoadTxScriptFileToolStripMenuItem.PerformClick()
        End Using
        ' Saving slot 2 afterwards keeps slot 1 in TxScript.txt, so neither load dropped the
        ' scripts already loaded.
        typed.Enqueue("2")
        typed.Enqueue("Two")
        form.btnSaveScript.PerformClick()
        Assert.True(form.btnViewScript1.Visible)
        Dim saved As String = File.ReadAllText(SettingsFolder & "\TxScript.txt")
        Assert.Contains("<Script Name>One", saved)
        Assert.Contains("<Script Name>Two", saved)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub TheScriptClassKeepsTheChannelsOfAVersion4FileAndReportsAFormatError()
        Directory.CreateDirectory(SettingsFolder)
        Dim file4 As String = SettingsFolder & "\Tx4.txt"
        File.WriteAllLines(file4, {"<Version>4", "<StartTxScript>1", "<Script Name>On 1", "<StartMsgDef>1", "<MsgID>18FF01F9", "<MsgLength>1",
                                   "<MsgTag>t", "<MsgChannel>1", "<MsgData>0A", "<EndMsgDef>1", "<EndTxScript>1"})
        ' The script class is used on its own, with no window. InitializeTXScripting returns text
        ' that starts with SUCCESS or FAIL.
        Dim scripts As New clsRavenServiceToolTxScripts With {.TxScriptFileName = file4}
        Assert.StartsWith("SUCCESS", scripts.InitializeTXScripting(file4))
        ' Saving and reading back keeps channel 1 from MsgChannel and keeps the file's version 4
        ' header.
        scripts.SaveScript("On 1", 1, True, False, False)
        Assert.StartsWith("SUCCESS", scripts.InitializeTXScripting(file4))
        Assert.Equal(1, CInt(scripts.GetTransmitScriptFromName("On 1").txScriptCANMessages(0).m_Network))
        Assert.Equal("<Version>4", File.ReadAllLines(file4)(0))
        ' An end tag without its start tag is reported as FAIL.
        File.WriteAllLines(file4, {"<Version>4", "<EndTxScript>1"})
        Assert.StartsWith("FAIL", scripts.InitializeTXScripting(file4))
    End Sub

    <Fact>
    Public Sub EditingAListedMessageSendsTheEditedFrameAndDeletingItStopsItsSending()
        ShowAndConnect()
        AddMessage("18FF03F9", "03", "0.05", "")
        form.txMsgListView.Items(0).Checked = True
        Assert.True(WaitFor(Function() HeardFrames(&H18FF03F9).Count >= 2))
        form.txMsgListView.Items(0).Selected = True
        ' Edit opens the declaration window for the selected row. Its first data byte is changed
        ' to 04 by the same focus moves AddMessage uses.
        form.EditToolStripMenuItem.PerformClick()
        Dim decl As XMitDeclaration = Global.ZennoRio.My.MyProject.Forms.XMitDeclaration
        Pump(200)
        decl.ActiveControl = decl.txtData0
        decl.txtData0.Text = "04"
        decl.ActiveControl = decl.btnAdd
        decl.btnAdd.PerformClick()
        ' The edited row comes unticked: the old frame is no longer sent, and ticked, the row sends the new one.
        Pump(200)
        Dim sent As Integer = HeardFrames(&H18FF03F9).Count
        Pump(400)
        Assert.Equal(sent, HeardFrames(&H18FF03F9).Count)
        form.txMsgListView.Items(0).Checked = True
        Assert.True(WaitFor(Function() HeardFrames(&H18FF03F9).Contains("18FF03F9 04")))
        form.txMsgListView.Items(0).Selected = True
        ' Deleting the row empties the list. After a settling pump the frame count stays the same,
        ' so sending has stopped.
        form.txContextMenuDelete.PerformClick()
        Assert.Empty(TxRows())
        Pump(200)
        sent = HeardFrames(&H18FF03F9).Count
        Pump(400)
        Assert.Equal(sent, HeardFrames(&H18FF03F9).Count)
        Assert.Empty(failures)
    End Sub

End Class
