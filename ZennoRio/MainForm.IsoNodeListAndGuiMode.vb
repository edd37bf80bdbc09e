Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports CANInterfaceLib
Imports RavenVBJ1939Stack
Imports LongCanMsgLib
Imports GraphingClass
Imports System.Threading.Tasks

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "ECU List View"
#End Region


    '-------------------------------------------------------------------------------------------------------------
    ' Code associated with the GUI exclusively
    '-------------------------------------------------------------------------------------------------------------
    Public Sub btnBrowseProgrammingFileName_Click(sender As Object, e As EventArgs) Handles btnBrowseProgrammingFileName.Click
        Dim fileNametoLoad As String
        Dim transferSize As ULong

        fileNametoLoad = ""
        LoadHexFile.SelectAndLoadHexFileToList(fileNametoLoad, my_HexFile)
        If fileNametoLoad <> "" Then
            gHexFileName = fileNametoLoad
            If AdvancedModeToolStripMenuItem.Checked = True Then
                'Basic User Settings, I want to see the whole string for debugging more.
                txtISOProgrammingFileName.Text = fileNametoLoad
            Else
                ' LastIndexOf returns -1 when there is no backslash, so the whole name is kept.
                txtISOProgrammingFileName.Text = fileNametoLoad.Substring(fileNametoLoad.LastIndexOf("\") + 1)
            End If
        End If

        ' And evaluates both sides, so my_HexFile is read even when no file was chosen.
        If (fileNametoLoad <> "") And (my_HexFile.Count <> 0) Then
            StatusStripProgBar1.Value = 0
            Dim hexFileInfo As HexFileInfoClass = LoadHexFile.LoadIntelHexFileToServiceToolMemory(my_HexFile, fileNametoLoad)
            ' The data byte count of the file; 0 when it failed its checks or holds no data.
            transferSize = If(IsNothing(hexFileInfo), 0, hexFileInfo.totalByteCount)

            If transferSize = 0 Then
                txtISOProgrammingFileName.Text = ""

            Else

                ' Add some extra bytes to for the hex file to set the number of maximum progress
                ' Assumption is that programming occurs at an average of 8 bytes/msg
                transferSize = (transferSize + (transferSize / 7) + (transferSize / 1785)) ' Raw byte count plus recommended overhead bytes + 1 - message / checksum failure (won't download some portions of hex file)


                ' The maximum is the byte count plus about a seventh plus 1/1785. For 1000 bytes
                ' that is 1000 + 142.857 + 0.560 = 1143.417, stored as 1143.
                StatusStripProgBar1.Maximum = transferSize
                Console.WriteLine("Hex File Byte Count: " & transferSize)
                UpdateAddressTable() 'Revise the Address table with any updates
            End If

            StatusStripProgBar1.ProgressBar.Refresh()

            Try    'A try statement added to workaround any disconnect CAN interface
                ' Only the first network entry is sent the calibration requests.
                NetworkMgt.NetworkInfo(0).propProgramming.SendPropCalRequests()
            Catch
            End Try
        Else
            MsgBox("File not selected or content may be invalid", 0, "File specification warning")
        End If
    End Sub

    Private Sub ISONodeListView_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles ISONodeListView.ColumnClick
        Dim newColumn As ColumnHeader
        newColumn = Me.ISONodeListView.Columns(e.Column)
        'Determine whether the column is the same as the last column clicked.
        If IsNothing(ECUInfoListViewSortColumn) = True Then
            ECUInfoListViewSortOrder = SortOrder.Ascending
        Else
            'Reverse the current sort direction for this column.
            If (ECUInfoListViewSortColumn = e.Column) Then
                If (ECUInfoListViewSortOrder = SortOrder.Ascending) Then
                    ECUInfoListViewSortOrder = SortOrder.Descending
                Else
                    ECUInfoListViewSortOrder = SortOrder.Ascending
                End If
            Else
                'Set the column number that is to be sorted; default to ascending.
                ECUInfoListViewSortOrder = SortOrder.Ascending
            End If
        End If
        'Set the column number that is to be sorted; default to ascending
        ECUInfoListViewSortColumn = e.Column
        'Perform the sort with these new sort options.
        Me.ISONodeListView.ListViewItemSorter = New DBListView1.DBListViewComparer(ECUInfoListViewSortColumn, ECUInfoListViewSortOrder)
        ' The sorter compares on ECUInfoListViewSortColumn, which is stored just above.
        Me.ISONodeListView.Sort()
        ' Clearing the sorter after one sort keeps rows added later in arrival order instead of
        ' sorting each insert.
        Me.ISONodeListView.ListViewItemSorter = Nothing
        'Restore list view to keep selected item in view;
        If Me.ISONodeListView.SelectedIndices.Count >= 1 Then Me.ISONodeListView.EnsureVisible(Me.ISONodeListView.SelectedIndices(0))
    End Sub

    Private Sub ISONodeListView_KeyDown(sender As Object, e As KeyEventArgs) Handles ISONodeListView.KeyDown
        ' Ctrl+C copies the node list text.
        If (e.KeyCode = Keys.C) And (e.Control = True) Then
            CopyTextFromCANMsgListView(Me.ISONodeListView)
        End If
    End Sub

    '----------------------------------------------------------------------------------------------------
    ' ISO Node List View Mouse down event
    '----------------------------------------------------------------------------------------------------
    Private Sub ISONodeListView_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles ISONodeListView.MouseClick
        ' MouseButtons is the live button state read at click time, not the button in e.
        If MouseButtons = Windows.Forms.MouseButtons.Right Then
            'Disable the context menu at init
            cmISOProgram.Enabled = False
            cmISOProgram.Refresh()
        End If
    End Sub


    '----------------------------------------------------------------------------------------------------
    ' ISO Node List View Seelection changed
    '----------------------------------------------------------------------------------------------------
    Private Sub ISONodeListView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ISONodeListView.SelectedIndexChanged, ISONodeListView.MouseDown
        ' Both events share this handler, and neither supplies the clicked item, so the item is
        ' found from the current cursor position.
        Dim mousePosition As System.Drawing.Point = ISONodeListView.PointToClient(Cursor.Position)
        Dim testLvItem As ListViewItem
        Dim ECUin As ECUPartner = Nothing

        If IsNothing(mousePosition) = False Then
            testLvItem = ISONodeListView.GetItemAt(mousePosition.X, mousePosition.Y)
            ' When the cursor is not over a row, the menu states are left as they were.
            If IsNothing(testLvItem) = False Then
                'Default is to disable these features unless we know which ones to activate
                ProgramALLToolStripMenuItem.Visible = False
                SendSftIDReqToolStripMenuItem.Enabled = False
                SendECUIDReqToolStripMenuItem.Enabled = False
                SendPropRequestsToolStripMenuItem.Visible = False

                If ISONodeListView.SelectedItems.Count > 0 Then
                    'We know that we have an ECU that is highlighted the ECU to enable the menu driven commands
                    ECUin = ISONodeListView.SelectedItems(0).Tag
                    'Selected Node is active and programming is active
                    If (testLvItem.BackColor = System.Drawing.Color.Cyan) AndAlso (ECUin.Programming = False) Then

                        ProgramToolStripMenuItem.Enabled = True
                        Dim hexFileToProgram As HexFileInfoClass = LoadHexFile.GetHexFileInfoPtr(gHexFileName)
                        'If the hex file has multiple ECU programming settings then allow program all to become accessible
                        If IsNothing(hexFileToProgram) = False Then
                            If hexFileToProgram.globalProgram = True Then
                                ProgramALLToolStripMenuItem.Visible = True
                            End If
                        End If
                    Else
                        ' ECU is not ready to be programmed
                        ProgramToolStripMenuItem.Enabled = False

                    End If
                    If ECUin.Programming = False Then
                        SendSftIDReqToolStripMenuItem.Enabled = True
                        SendECUIDReqToolStripMenuItem.Enabled = True
                        ' Proprietary requests are offered only when the manufacturer code in the
                        ' unit name is 151.
                        If Network.jGetManfCode(ECUin.name) = J1939_003_DEFINED_MFG_CODES.MELVALIN_SERVICE Then
                            SendPropRequestsToolStripMenuItem.Visible = True
                        End If

                    End If

                Else
                    'No ECU Nodes are selected so disable the programming ability
                    ProgramToolStripMenuItem.Enabled = False
                End If
                ' Details is enabled whenever the cursor is over a row, even with nothing
                ' selected.
                DetailsToolStripMenuItem.Enabled = True

            End If
        End If
        If MouseButtons = Windows.Forms.MouseButtons.Right Then
            mousePosition = ISONodeListView.PointToClient(Cursor.Position)
            If IsNothing(mousePosition) = False Then
                testLvItem = ISONodeListView.GetItemAt(mousePosition.X, mousePosition.Y)
                ' The context menu is enabled only when the right button goes down over a row.
                If IsNothing(testLvItem) = False Then
                    'Have selection from both mouse click and mouse index
                    cmISOProgram.Refresh()
                    cmISOProgram.Enabled = True
                Else
                    cmISOProgram.Refresh()
                    cmISOProgram.Enabled = False
                End If
            Else
                cmISOProgram.Refresh()
                cmISOProgram.Enabled = False
            End If
        End If
    End Sub

    Private Sub ProgramToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ProgramToolStripMenuItem.Click
        Dim programYN As Boolean
        Dim ECUtoProg As ECUPartner
        Dim hexFileinfoptr As HexFileInfoClass
        Dim fileNametoLoad As String

        If (CANHardware.AnyHardwareRunning) Then
            programYN = True
            ''Load the Hex File to program from a hard path if the address is not claimed

            If (EngineRunningWarningToolStripMenuItem.Checked = True And AdvancedModeToolStripMenuItem.Checked = True) Or (AdvancedModeToolStripMenuItem.Checked = False) Then
                programYN = False
                If MsgBox("Please have engine running before continuing the programming process.", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                    programYN = True
                Else
                    'Warning msg box is set deactivated
                    programYN = False
                End If
            End If
            If programYN = True Then
                ' Item(0) throws if nothing is selected. The menu item is only enabled after a
                ' selection.
                ECUtoProg = ISONodeListView.SelectedItems.Item(0).Tag
                'Get the file information loaded into the Raven Lib currentHexFile
                hexFileinfoptr = LoadHexFile.currentHexFile
                NetworkMgt.DisplaySuccessMsgBox = False
                ' A unit without a claimed address is reprogrammed through the proprietary path
                ' from a fresh read of gHexFileName. A claimed unit uses the image already held in
                ' currentHexFile.
                If ECUtoProg.addressClaimed = False Then


                    'No way to get sequence back until the ECU address has been claimed
                    fileNametoLoad = ""
                    my_HexFile.Clear()
                    fileNametoLoad = gHexFileName
                    LoadHexFile.SelectAndLoadHexFileToList(fileNametoLoad, my_HexFile)

                    RavenProprietaryProgramming(ECUtoProg)
                Else
                    'checks to see if I already have the hex file info before proceeding
                    If ECUtoProg.ReprogramECU(hexFileinfoptr) = False Then
                        MsgBox("An ECU is already being programmed. Please wait for programming to complete.", MsgBoxStyle.Exclamation, "Error!")
                    End If
                End If
            End If
        Else
            MsgBox("CAN interface may not be connected" & vbNewLine & "Please check the connnect status", 0, "CAN Probe Connection Status")
        End If
    End Sub

    '----------------------------------------------------------------------------------------------------
    ' ISO Node List View Programming Event
    ' Verify that hardware is connected and running
    '----------------------------------------------------------------------------------------------------

    Private Sub ProgramALLToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ProgramALLToolStripMenuItem.Click
        Dim ECUtoProg As ECUPartner = Nothing
        Dim iMode As Integer = 1
        Dim hexFileinfoptr As HexFileInfoClass

        If (CANHardware.AnyHardwareRunning) Then

            'Need to ask this question to ensure that the engine is running(Seems to be new for this version 02152019)
            If MsgBox("Please have engine running before continuing the programming process.", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then

                'Retrieve the ECU from the network List and verify that
                ''Load Hex file image into the Raven Stack before programming ALL ECUs on the network that match the criteria

                ECUtoProg = ISONodeListView.SelectedItems.Item(0).Tag
                ' The image is reloaded from my_HexFile on every Program All. All matching units
                ' on the selected unit's network are then updated together.
                hexFileinfoptr = LoadHexFile.LoadIntelHexFileToServiceToolMemory(my_HexFile, gHexFileName)
                NetworkMgt.DisplaySuccessMsgBox = False

                If ECUtoProg.Parent.globalECUProgrammer.StartGlobalJ1939Update(hexFileinfoptr) = False Then
                    MsgBox("An ECU is already being programmed. Please wait for programming to complete.", MsgBoxStyle.Exclamation, "Error!")
                End If

            End If
        Else
            MsgBox("CAN interface may not be connected" & vbNewLine & "Please check the connnect status", 0, "CAN Probe Connection Status")
        End If
    End Sub

    '----------------------------------------------------------------------------------------------------
    ' ISO Node List CLI App Software ID request
    '----------------------------------------------------------------------------------------------------
    Private Sub SendSftIDReqToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendSftIDReqToolStripMenuItem.Click
        Dim ECUtoReq As ECUPartner
        If (CANHardware.AnyHardwareRunning) Then
            ECUtoReq = ISONodeListView.SelectedItems.Item(0).Tag
            ECUtoReq.SendSoftwareIDRequest()
        Else
            MsgBox("CAN interface may not be connected" & vbNewLine & "Please check the connnect status", 0, "CAN Probe Connection Status")
        End If
    End Sub

    '----------------------------------------------------------------------------------------------------
    ' ISO Node List CLI App ECU ID request verify that we are sending a request for the ECU
    '----------------------------------------------------------------------------------------------------
    Private Sub SendECUIDReqToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendECUIDReqToolStripMenuItem.Click
        Dim ECUtoReq As ECUPartner
        If (CANHardware.AnyHardwareRunning) Then
            ECUtoReq = ISONodeListView.SelectedItems.Item(0).Tag
            ECUtoReq.SendECUIDRequest()
        Else
            MsgBox("CAN interface may not be connected" & vbNewLine & "Please check the connnect status", 0, "CAN Probe Connection Status")
        End If
    End Sub

    '=================================================== Version 1.0.2.9 Addition ==========================================
    Private Sub cbPauseOrInterval_CheckedChanged(sender As Object, e As EventArgs) Handles cbPauseOrInterval.CheckedChanged
        ' Loop back is cleared before it is disabled, so it is never left on while greyed out.
        cbLoopBackSequence.Checked = False
        cbLoopBackSequence.Enabled = cbPauseOrInterval.Checked
        UpdateTxMsgList()    'Refreshes the Pause/Interval control and allows updates of periodic message structure
    End Sub
    '===================================================================================================================

    '-------------------------------------------------------------------------------------------------------------
    ' Code associated with the GUI exclusively
    '-------------------------------------------------------------------------------------------------------------
    Private Sub tmrDisplayUpdate_Tick(sender As Object, e As EventArgs) Handles tmrDisplayUpdate.Tick
        ' Terminates everytime the system clock on the timer expires

        ' CAN message list view box we want to update the display
        If (rxListPaused = False) And (IsNothing(CanMsgListView) = False) And ((tabControlAdvancedUser.SelectedTab Is tabPageRxMsgs) Or (rxMsgsWindowConfig.floating)) Then
            If (CanMsgListView.Items.Count > 0) AndAlso CanMsgListView.Visible = True Then
                ' Rows added by the receive path are painted here, and the list scrolls to the
                ' newest row.
                CanMsgListView.EndUpdate()
                CanMsgListView.Update()
                CanMsgListView.EnsureVisible(CanMsgListView.Items.Count - 1)
            End If
        End If
        ' If the list is greater than the program defaults then clear it
        If (IsNothing(CanMsgListView) = False) Then
            ' Once the count passes lMaxNumberOfRxMsgs the whole list is emptied rather than
            ' trimmed. EndUpdate lets the empty list paint.
            If CanMsgListView.Items.Count > lMaxNumberOfRxMsgs Then 'Erase more than a couple of seconds worth of buffer or to match 
                CanMsgListView.Items().Clear()
                CanMsgListView.EndUpdate()
                CanMsgListView.Update()
            End If
        End If
        If rxListPaused = True Then
            ' While paused the list is released from BeginUpdate on every tick, so it still
            ' repaints and can be scrolled.
            CanMsgListView.EndUpdate()
        End If
        ' Trigger an update of the Active DTC Codes on the GUI, if the DTC tab is visible then we want to request
        ' The lamp status and Active DTC data is present
        ' Note: If the application GUI is not foreground then DTC update happen -- vely uneeded bus traffic
        If ((tabControlAdvancedUser.SelectedTab Is tabPageDM) = True) Then
            ' Create a DM1 / DM2 Request
            ' Loop through all of the available ECUs on the network
            ' If we are still scanning then the Active DTC window will not appear to update

            If lvDMECU.SelectedItems.Count > 0 Then
                Dim selECUItem As ListViewItem = lvDMECU.SelectedItems(0)
                Dim selECU As ECUPartner = selECUItem.Tag
                Dim outMsg As LongCANMsg
                outMsg = New LongCANMsg(3)
                outMsg.m_bDLC = 3
                ' The identifier is the J1939 request group 0xEA00 at priority 6 (0x18 shifted
                ' right by 2 gives 6). The destination and source bytes start at zero and are
                ' filled in by the next two calls.
                outMsg.m_dwID = &H18EA0000
                ' Group 0xEA is below 0xF0, so the J1939 identifier layout leaves a byte for a
                ' destination address. The request goes to the selected unit only, not to the
                ' global address.
                CANDef.SetDestAddress(outMsg, selECU.address)
                CANDef.SetSourceAddress(outMsg, selECU.Parent.MyAddress)
                ' The three data bytes hold the requested group number least significant byte
                ' first, so CB FE 00 asks for 0x00FECB (65227).
                outMsg.m_bData(0) = &HCB
                outMsg.m_bData(1) = &HFE
                outMsg.m_bData(2) = &H0

                ' This request goes out on every timer tick while the fault code tab is selected
                ' and a unit is highlighted, so bus traffic grows with the timer rate.
                NetworkMgt.TxMsgHandler(outMsg, selECU)
            End If

        End If

    End Sub

    Private Sub lvDMECU_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvDMECU.SelectedIndexChanged
        UpdateActiveDTCViewer()

        If lvDMECU.SelectedItems.Count > 0 Then
            Dim selECUItem As ListViewItem = lvDMECU.SelectedItems(0)
            Dim selECU As ECUPartner = selECUItem.Tag
            Dim outMsg As LongCANMsg
            outMsg = New LongCANMsg(3)
            outMsg.m_bDLC = 3
            outMsg.m_dwID = &H18EA0000
            CANDef.SetDestAddress(outMsg, selECU.address)
            CANDef.SetSourceAddress(outMsg, selECU.Parent.MyAddress)
            outMsg.m_bData(0) = &HCB
            outMsg.m_bData(1) = &HFE
            outMsg.m_bData(2) = &H0
            ' Sending here as well means a newly selected unit is asked at once rather than on the
            ' next timer tick. Keep these bytes in step with the request built in the timer
            ' handler.
            NetworkMgt.TxMsgHandler(outMsg, selECU)
        End If
        UpdateInActiveDTCViewer()
    End Sub


    Private Sub AdvancedModeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AdvancedModeToolStripMenuItem.Click
        If AdvancedModeToolStripMenuItem.Checked = True Then
            GUIConfig(True)
        Else
            GUIConfig(False)
        End If
    End Sub

    Public Sub GUIConfig(advanced As Boolean)
        If advanced = True Then
            FileToolStripMenuItem.Visible = True
            DeviceToolStripMenuItem.Visible = True
            PlayBackToolStripMenuItem.Visible = True
            ConfigToolStripMenuItem.Visible = True
            gbPGNRequest.Visible = True
            cbLoopBackSequence.Visible = True
            cbPauseOrInterval.Visible = True
            btnSaveScript.Visible = True

            ' The listed columns keep their current widths. Every other column is sized to its
            ' header text.
            For index = 0 To ISONodeListView.Columns.Count - 1
                If (ISONodeListView.Columns.Item(index).Text = columnAddress.Text) Or
                (ISONodeListView.Columns.Item(index).Text = columnSN.Text) Or
                (ISONodeListView.Columns.Item(index).Text = columnSftPN.Text) Or
                (ISONodeListView.Columns.Item(index).Text = columnECUPN.Text) Or
                (ISONodeListView.Columns.Item(index).Text = columnECURev.Text) Or
                (ISONodeListView.Columns.Item(index).Text = columnECUDesc.Text) Then
                    'Component Software Version = 1.0.0,  Cell Number = 0
                Else
                    ISONodeListView.Columns.Item(index).AutoResize(ColumnHeaderAutoResizeStyle.HeaderSize)
                End If
            Next

            Try
                RemoveHandler ECUPartner.ProgrammingStatus, AddressOf UpdateISOProgrammingStatus
            Catch ex As Exception

            End Try


        Else

            ' Adding a control to BasicGUI takes it off this form, because a control has only one
            ' parent.
            BasicGUI.Controls.Add(ISONodeListView)
            BasicGUI.Controls.Add(StatusStrip1)
            BasicGUI.Controls.Add(txtISOProgrammingFileName)
            BasicGUI.Controls.Add(txtECUCount)
            StatusStrip1.Items.Clear()
            StatusBarPanelText.Width = 220
            StatusStripProgBar1.Size = New System.Drawing.Point(225, 16)
            StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {StatusBarTxMsgs, StatusStripProgBar1})
            ISONodeListView.Location = New System.Drawing.Point(10, 80)
            ISONodeListView.Height = 220
            but_ConnectChannel1.Location = New System.Drawing.Point(329, 15)
            but_ConnectChannel1.Width = 123
            but_ConnectChannel1.UseVisualStyleBackColor = True

            txtISOProgrammingFileName.Width = 231
            txtISOProgrammingFileName.Location = New System.Drawing.Point(12, 340)
            txtECUCount.Location = New System.Drawing.Point(251, 15)
            txtECUCount.Width = 43
            Dim ISONodeListViewFont As System.Drawing.Font = ISONodeListView.Font
            ISONodeListView.Font = New System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, 10.0!, System.Drawing.FontStyle.Regular)
            ISONodeListView.Width = 300
            ' Each basic-view call adds one more subscription, and each advanced-view call removes
            ' one.
            AddHandler ECUPartner.ProgrammingStatus, AddressOf UpdateISOProgrammingStatus
            For index As Integer = 0 To ISONodeListView.Columns.Count - 1
                If (ISONodeListView.Columns.Item(index).Text = columnAddress.Text) Or
                (ISONodeListView.Columns.Item(index).Text = columnSN.Text) Or
                (ISONodeListView.Columns.Item(index).Text = columnSftVersion.Text) Or
                (ISONodeListView.Columns.Item(index).Text = columnECUDesc.Text) Then
                    'Component Software Version = 1.0.0,  Cell Number = 0
                    ISONodeListView.Columns.Item(index).AutoResize(ColumnHeaderAutoResizeStyle.HeaderSize)
                Else
                    ' A width of zero hides a column but keeps its index, so sorting by column
                    ' number and the item subitems stay aligned.
                    ISONodeListView.Columns.Item(index).Width = 0
                End If
            Next
            BasicGUI.Width = 486
            Me.ControlBox = False
            Me.MinimizeBox = False
            Me.ShowInTaskbar = False
            Me.ShowIcon = False
            ' The main form is hidden and kept out of the taskbar, so only BasicGUI is seen in
            ' basic mode.
            Me.Hide()
            Me.Refresh()
            BasicGUI.Show()
        End If
    End Sub

    Private Sub RxMsgsPGNViewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RxMsgsPGNViewToolStripMenuItem.Click
        SetRxMsgViewStyle()
    End Sub

    Public Sub SetRxMsgViewStyle()
        If RxMsgsPGNViewToolStripMenuItem.Checked = True Then
            columnPGN.Width = 50
            columnSrc.Width = 30
            columnDest.Width = 30
            ' A width of zero hides a column. Only one of the two layouts is shown at a time.
            ColumnHeaderMsg.Width = 0
        Else
            columnPGN.Width = 0
            columnSrc.Width = 0
            columnDest.Width = 0
            ColumnHeaderMsg.Width = 75
        End If
        ' The column choice is saved at once, so it survives a restart without a normal close.
        My.Settings.PGNViewRxMsgsTab = RxMsgsPGNViewToolStripMenuItem.Checked
        My.Settings.Save()
    End Sub

    Private Sub tmrSwitchGUIs_Tick(sender As Object, e As EventArgs) Handles tmrSwitchGUIs.Tick
        ' The timer is switched off first so the view switch and version check run only once.
        tmrSwitchGUIs.Enabled = False
        GUIConfig(AdvancedModeToolStripMenuItem.Checked)

        Dim source = New CancellationTokenSource()
        Dim token As CancellationToken = source.Token
        ' CheckForNewVersion never reads the token. Cancel only stops the task if it has not
        ' started yet. A check still running after the 4000 ms wait carries on in the background.
        Dim versionTask = Task.Factory.StartNew(Sub() CheckForNewVersion(), source.Token)
        ' This wait blocks the UI thread for up to 4000 ms while the shared folder is read.
        versionTask.Wait(4000)
        source.Cancel()
    End Sub

    Private Sub CheckForNewVersion()
        Dim update_path As String = "H:\Plant\ENGINEER\CAN Tools"
        Dim file_path_verification As New DirectoryInfo(update_path)
        Dim exist_file As Boolean

        Dim currentVersion() As String
        Dim nextVersion() As String

        ' Version.ToString gives four dot-separated parts, which the message below indexes 0 to 3.
        currentVersion = My.Application.Info.Version.ToString.Split(".")

        exist_file = False

        Try
            If file_path_verification.Exists = True Then
                exist_file = Directory.Exists(update_path)

                If exist_file = True Then
                    nextVersion = {"0", "0", "0", "0"}
                    Dim testVersion As Boolean = False 'Test Version is disabled after being initialized
                    For Each softwareFolder In Directory.EnumerateDirectories(update_path & "\Raven Service Tool\Install\Application Files")
                        If softwareFolder.Contains("Raven Service Tool_") Then
                            ' Folders marked TEST VERSION are only considered in advanced mode.
                            ' Released folders are always considered.
                            If (softwareFolder.Contains("TEST VERSION") And AdvancedModeToolStripMenuItem.Checked = True) Or
                                Not softwareFolder.Contains("TEST VERSION") Then
                                Dim folderIsTest As Boolean
                                If softwareFolder.Contains("TEST VERSION") Then
                                    folderIsTest = True
                                    softwareFolder = softwareFolder.Replace("TEST VERSION", "")
                                Else
                                    folderIsTest = False
                                End If
                                ' The version is the text after the first underscore in the full
                                ' path, split on underscores. For example "..._1_0_3_2" gives
                                ' {"1","0","3","2"}. An underscore anywhere earlier in the path
                                ' would shift this.
                                Dim searchFolder As String = softwareFolder.Substring(softwareFolder.IndexOf("_") + 1)
                                Dim tmpNextVersion() As String
                                tmpNextVersion = searchFolder.Split("_")
                                For index = 0 To (tmpNextVersion.Length - 1)
                                    ' Parts are compared left to right, and the first part that
                                    ' differs decides. A non-numeric part makes CInt throw, and
                                    ' the outer Catch then ends the whole check with no message.
                                    If CInt(tmpNextVersion(index)) > CInt(nextVersion(index)) Then
                                        nextVersion = tmpNextVersion
                                        testVersion = folderIsTest
                                        Exit For
                                    ElseIf CInt(tmpNextVersion(index)) < CInt(nextVersion(index)) Then
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    Next
                    For index = 0 To (nextVersion.Length - 1)
                        If CInt(currentVersion(index)) < CInt(nextVersion(index)) Then
                            If testVersion = True Then
                                MsgBox("A newer TEST version of Raven Service Tool is available." & vbNewLine &
                                   "Please see " & update_path & " for latest software." & vbNewLine & vbNewLine &
                                   "Current Installed Version:  " & currentVersion(0) & "." & currentVersion(1) & "." & currentVersion(2) & "." & currentVersion(3) & vbNewLine &
                                   "Newest Available Version: " & nextVersion(0) & "." & nextVersion(1) & "." & nextVersion(2) & "." & nextVersion(3) & vbNewLine & vbNewLine &
                                   "This version is NOT intended for distribution!!",
                                   MsgBoxStyle.SystemModal, "New Software Available!")
                            Else
                                MsgBox("A newer released version of Raven Service Tool is available." & vbNewLine &
                                   "Please see " & update_path & " for latest software." & vbNewLine & vbNewLine &
                                   "Current Installed Version:  " & currentVersion(0) & "." & currentVersion(1) & "." & currentVersion(2) & "." & currentVersion(3) & vbNewLine &
                                   "Newest Available Version: " & nextVersion(0) & "." & nextVersion(1) & "." & nextVersion(2) & "." & nextVersion(3),
                                   MsgBoxStyle.SystemModal, "New Software Available!")
                            End If
                            Exit For
                        ElseIf CInt(currentVersion(index)) > CInt(nextVersion(index)) Then
                            Exit For
                        End If
                    Next

                End If
            End If
        Catch
        End Try

    End Sub

#Region "Rx Message List View"
    Private Sub CanMsgListView_Scrolling(m As Message) Handles CanMsgListView.Scrolling
        ' Any user scroll pauses the live view. Otherwise the EnsureVisible on the next tick would
        ' jump back to the last row.
        PauseRxMsgView(True)
    End Sub
#End Region

End Class
