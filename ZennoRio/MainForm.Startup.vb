' Sets up the main window of a CAN and J1939 bus tool. The Load handler puts controls in their
' default state and restores saved file paths and options from application settings. It then reads
' a specials text file that can turn on extra features, starts the playback and receive-display
' threads, attaches form handlers to network and programming events, and creates the CAN hardware
' interface last. The order of these steps matters. defaultSettingsDirectory is set before
' LoadSpecials runs, and LoadSpecials runs before the form size is chosen and before the hardware
' interface is built, because it can check advanced mode and set diagnosticLogDirectory.
' LoadJ1939Info loads this tool's own J1939 identity and writes it back to disk. The delegate
' helpers at the end let worker threads change control properties on the UI thread.
Option Strict Off
Option Explicit On
Imports System.IO
Imports RavenVBJ1939Stack
Imports LongCanMsgLib
Imports System.Drawing
Imports System.Threading
Imports System.Drawing.Color
Imports CANInterfaceLib
Imports System.Net.Sockets
Imports DBListView1
Imports System.Windows.Forms

Partial Public Class MainForm
    Inherits Form

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Mono raises Load again when a property set (ShowInTaskbar in GUIConfig) recreates the handle.
        Static loaded As Boolean
        ' The Static flag keeps its value across calls on this form instance, so only the first
        ' Load does the setup; a second pass would add the filter combos and grid rows again and
        ' start extra threads.
        If loaded Then Exit Sub
        loaded = True

        Me.Text = "Raven Service Tool " & String.Format("v{0}.{1}.{2}.{3}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.Revision)

        Dim thisProcess As Process = Process.GetCurrentProcess()
        ' The count includes this process, so the first copy sees 1 and a third copy started
        ' alongside two others sees 3. LoadJ1939Info uses this count to give each copy its own
        ' function instance.
        numOfProcesses = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length
        StatusBarPanelCode.Text = numOfProcesses

        tabControlAdvancedUser.SelectTab(6)

        StatusBarPanelPID.Text = thisProcess.Id.ToString

        ' Initialize Tool Tip properties.
        toolTip1.AutoPopDelay = 5000
        ' Delays are in milliseconds: a tooltip appears after 10 seconds of hovering and stays up
        ' for 5.
        toolTip1.InitialDelay = 10000
        toolTip1.ReshowDelay = 5000

        ' The order here fixes each combo's index in filt_combos: priority, PDUF, PDUS and source
        ' come first, then data bytes 0 to 7, then the channel at index 12.
        filt_combos.Add(cmbo_PgPriority)
        filt_combos.Add(cmbo_PDUF)
        filt_combos.Add(cmbo_PDUS)
        filt_combos.Add(cmbo_Source)
        filt_combos.Add(cmbo_Data0)
        filt_combos.Add(cmbo_Data1)
        filt_combos.Add(cmbo_Data2)
        filt_combos.Add(cmbo_Data3)
        filt_combos.Add(cmbo_Data4)
        filt_combos.Add(cmbo_Data5)
        filt_combos.Add(cmbo_Data6)
        filt_combos.Add(cmbo_Data7)
        filt_combos.Add(cmbo_Channel)

        For f As Integer = 0 To filt_combos.Count - 1
            ' Index 0 is each combo's first entry; this throws if any combo has no items at load
            ' time.
            filt_combos(f).SelectedIndex = 0
        Next

        rxListPaused = False
        btnPause.Text = "Pause"
        rxListBufferIndex = 0

        loggingActive = False
        mTotalCount = 0
        Playback1xToolStripMenuItem.Checked = True

        but_ChannelConnected.BackColor = Color.Firebrick
        btn_HexFileMemUpdate.BackColor = Color.IndianRed
        but_ConnectChannel1.BackColor = Color.Firebrick
        but_ConnectChannel2.BackColor = Color.Firebrick

        cmbo_CalibrationBlocks.SelectedIndex = 0
        cmbobxTargetECU.SelectedIndex = 0
        cmbo_CalOp.SelectedIndex = 0
        lbl_FromTo.Text = "From"
        cmbo_CalSrcDest.SelectedIndex = 0

        AdvancedModeToolStripMenuItem.Checked = False

        ' The timer stays off until both worker threads below are running, and is turned on again
        ' after they start.
        Timer1.Enabled = False
        defaultSettingsDirectory = defaultSettingsDirectoryBase
        If Not IsNothing(My.Settings.ParsingDBFilePath) Then
            CANDBFileName = My.Settings.ParsingDBFilePath
            ' A saved database path that no longer exists just leaves the database unloaded;
            ' unlike the script paths below, it has no default to fall back on.
            If File.Exists(CANDBFileName) Then
                CANDef.LoadDatabaseFile(CANDBFileName)
            End If
        End If
        If Not IsNothing(My.Settings.TxScriptFilePath) Then
            txScriptFileName = My.Settings.TxScriptFilePath
            ' A script path that was saved but has since gone missing falls back to the file of
            ' the same purpose in the default settings directory.
            If Not File.Exists(txScriptFileName) Then
                txScriptFileName = defaultSettingsDirectory & "\TxScript.txt"
            End If
        Else
            txScriptFileName = defaultSettingsDirectory & "\TxScript.txt"
        End If

        'initialize Tx Scripting
        InitializeTXScripting(txScriptFileName)
        txtTxScript.Text = txScriptFileName

        If Not IsNothing(My.Settings.RxScriptFilePath) Then
            rxScriptFileName = My.Settings.RxScriptFilePath
            If Not File.Exists(rxScriptFileName) Then
                rxScriptFileName = defaultSettingsDirectory & "\RxScript.txt"
            End If
        Else
            rxScriptFileName = defaultSettingsDirectory & "\RxScript.txt"
        End If

        InitializeRXScripting(rxScriptFileName)

        menuItem125KBaud.Checked = False
        ' 250K is the baud menu item shown as checked at startup.
        menuItem250KBaud.Checked = True
        menuItem500KBaud.Checked = False
        menuItem1MBaud.Checked = False

        ' This must run after defaultSettingsDirectory is set at the top of this method. Any
        ' "Advanced" entry it finds overrides the unchecked state set just above, and that decides
        ' the form size further down.
        LoadSpecials()

        parseDisplayIndex = 0
        playbackThread = New Thread(AddressOf Thread_PlaybackThread)
        ' Here the playback thread starts before its priority is lowered, while the display thread
        ' below gets its priority before it starts.
        playbackThread.Start()
        playbackThread.Priority = ThreadPriority.BelowNormal

        rxDisplayThread = New Thread(AddressOf Thread_RxDisplayThread)
        rxDisplayThread.Priority = ThreadPriority.AboveNormal
        rxDisplayThread.Start()

        Timer1.Enabled = True

        ' These handlers are attached before NetworkMgt.Initialize, so any transmit, receive or
        ' address events raised during initialization already reach the form.
        AddHandler NetworkMgt.TransmitCANMessage, AddressOf TransmitCANMsg
        AddHandler NetworkMgt.CanMsgRxEvent, AddressOf ReceiveCANMsg
        AddHandler DTCClass.DTCListUpdated, AddressOf UpdateDMViewer
        AddHandler Network.AddressTableUpdate, AddressOf UpdateAddressTable
        AddHandler ECUPartner.UpdateECUStatus, AddressOf StartECUStatusTmr
        ' The fast-packet table entry is registered before network initialization, together with
        ' the handlers above.
        FastPacketProtocol.AddPGNToFastPacketTable = 129029
        NetworkMgt.Initialize()
        AddHandler PropProgClass.ProgrammingStatus, AddressOf UpdatePropProgrammingStatus
        AddHandler GlobalECUProgramming.ProgrammingStatus, AddressOf UpdatePropProgrammingStatus
        AddHandler updateECUStatusTmr.Elapsed, AddressOf UpdateECUStatusTimeout
        AddHandler automationInstance.AutomationScriptComplete, AddressOf RunScriptComplete

        ' The labels are built one letter per line so the text reads vertically; the extra vbCrLf
        ' leaves an empty line between the two words.
        lblActiveDTC.Text = "A" & vbCrLf & _
                            "C" & vbCrLf & _
                            "T" & vbCrLf & _
                            "I" & vbCrLf & _
                            "V" & vbCrLf & _
                            "E" & vbCrLf & vbCrLf & _
                            "D" & vbCrLf & _
                            "T" & vbCrLf & _
                            "C"
        lblInactiveDTC.Text = "P" & vbCrLf & _
                              "R" & vbCrLf & _
                              "E" & vbCrLf & _
                              "V" & vbCrLf & _
                              "I" & vbCrLf & _
                              "O" & vbCrLf & _
                              "S" & vbCrLf & vbCrLf & _
                              "D" & vbCrLf & _
                              "T" & vbCrLf & _
                              "C"

        Dim cd As New DBListView1.DBListView1.ColumnCollectionDefinition
        ' The signal name column is 320 pixels wide; the value column below is 240 wide and uses
        ' fmt2 to align text right and bottom without wrapping.
        cd.Add("Signal Name", 320, 60, TextFormatFlags.Default, Nothing, Nothing)
        Dim fmt2 As New Drawing.StringFormat
        fmt2.Alignment = StringAlignment.Far
        fmt2.LineAlignment = StringAlignment.Far
        fmt2.FormatFlags = StringFormatFlags.NoWrap
        cd.Add("Signal Value", 240, 0, TextFormatFlags.Default, fmt2, Nothing)
        CanMsgListView.Add("SIGNALS", cd)

        Dim cdErr As New DBListView1.DBListView1.ColumnCollectionDefinition
        ' The error column width comes from the list view's width at load time minus 10, so a
        ' later resize does not change it. Error text is drawn in red.
        cdErr.Add("Error", CanMsgListView.Width - 10, 20, TextFormatFlags.Default, Nothing, Color.Red)
        fmt2.Alignment = StringAlignment.Far
        fmt2.LineAlignment = StringAlignment.Far
        fmt2.FormatFlags = StringFormatFlags.NoWrap
        CanMsgListView.Add("ERRORS", cdErr)

        tabControlAdvancedUser.SelectTab(0)
        ' Removing a tab page only takes it out of the control; the page object stays, so it can
        ' be added back later.
        tabControlAdvancedUser.Controls.Remove(tabPageDebug)
        tabControlAdvancedUser.Controls.Remove(tabPageUpdating)

        FileToolStripMenuItem.Visible = False
        DeviceToolStripMenuItem.Visible = False
        PlayBackToolStripMenuItem.Visible = False
        ConfigToolStripMenuItem.Visible = False

        ' The checked state here comes only from LoadSpecials, since it is cleared before that
        ' call.
        If Not AdvancedModeToolStripMenuItem.Checked Then
            ' Outside advanced mode the form shrinks to its smallest allowed size. (Mono does not
            ' clamp a 0 x 0 size and lays the form out with a wrapped height.)
            Me.Size = Me.MinimumSize
        End If

        ' SetRxMsgViewStyle reads the menu check, so the saved setting must be applied to the menu
        ' first.
        RxMsgsPGNViewToolStripMenuItem.Checked = My.Settings.PGNViewRxMsgsTab
        SetRxMsgViewStyle()
        If My.Settings.LogInVectorFormat = True Then
            SaveInVectorFormatToolStripMenuItem.Checked = True
        Else
            SaveInVectorFormatToolStripMenuItem.Checked = False
        End If

        ' Each saved option is given to both NetworkMgt and its menu item, so the two agree from
        ' the start.
        NetworkMgt.SendECUInfoRequests = My.Settings.SendECUInfoRequests
        SendECUInfoRequestsToolStripMenuItem.Checked = My.Settings.SendECUInfoRequests
        NetworkMgt.SendPropECUCalRequests = My.Settings.SendPropECUCalRequests
        SendPropECUCalRequestToolStripMenuItem.Checked = My.Settings.SendPropECUCalRequests

        ' With Option Strict Off, the integer setting is converted to text for the box, and the
        ' same value is kept as the working limit.
        txtMaxNumOfRxMsgs.Text = My.Settings.MaxRxMsgCount
        lMaxNumberOfRxMsgs = My.Settings.MaxRxMsgCount

        EngineRunningWarningToolStripMenuItem.Checked = My.Settings.StartEngineWarningEnabled

        Dim strArr As String() = {"Load", "Remove", "This is just a test"}
        dgvTxMsgScripts.Rows.Add(strArr)
        dgvTxMsgScripts.Rows.Add(strArr)
        dgvTxMsgScripts.Rows.Add(strArr)
        dgvTxMsgScripts.Rows.Add(strArr)
        dgvTxMsgScripts.Rows.Add(strArr)
        dgvTxMsgScripts.Rows.Add(strArr)
        dgvTxMsgScripts.Rows.Add(strArr)
        dgvTxMsgScripts.Rows.Add(strArr)
        dgvTxMsgScripts.Rows.Add(strArr)
        dgvTxMsgScripts.Rows.Add(strArr)
        dgvTxMsgScripts.Rows.Add(strArr)

        Dim row As DataGridViewRow = New DataGridViewRow()
        ' Each debug row holds an unchecked box, a label, a default log path and a Browse button.
        ' The Tag gives code a fixed key for the row that does not depend on its position in the
        ' grid.
        row.CreateCells(dgvDebug, False, "Fast-Packet", "C:\BusMonitor User Data\FPDebug.txt", "Browse")
        row.Tag = "FPDebug"
        dgvDebug.Rows.Add(row)
        row = New DataGridViewRow()
        row.CreateCells(dgvDebug, False, "Nmea2000 GPS", "C:\BusMonitor User Data\Nmea2000Debug.txt", "Browse")
        row.Tag = "Nmea2000GPSDebug"
        dgvDebug.Rows.Add(row)
        row = New DataGridViewRow()
        row.CreateCells(dgvDebug, False, "Global Programming", "C:\BusMonitor User Data\GlobalProgrammingDebug.txt", "Browse")
        row.Tag = "GlobalProgrammingDebug"
        dgvDebug.Rows.Add(row)

        tmrSwitchGUIs.Interval = 1000

        LoadWindowsConfig()

        ' diagnosticLogDirectory may have been set by a "Create Diagnostic Logs" entry in
        ' LoadSpecials, which is why the interface is created only at the end of Load.
        CANHardware = New CANInterfaceClass(diagnosticLogDirectory)
        Call CANHardware.CheckForCANProbes()
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The view switch waits until the window has its handle (under Mono a timer enabled in
        ' Load can tick while the splash screen still holds the start).
        tmrSwitchGUIs.Enabled = True
    End Sub

    ''' <summary>
    ''' Reads Specials.txt from defaultSettingsDirectory and tests every line against each keyword
    ''' with Contains, so one line can trigger more than one feature. If the directory or file is
    ''' missing, nothing is changed, and advanced mode stays as the caller left it.
    ''' </summary>
    Public Sub LoadSpecials()

        Dim dirPath As String
        Dim filePath As String

        dirPath = defaultSettingsDirectory
        filePath = "Specials.txt"
        If Directory.Exists(dirPath) Then
            If File.Exists(dirPath & "\" & filePath) Then

                Dim specialEntries As List(Of String)
                Dim SpecialReader As StreamReader
                Dim specialVersion As Integer

                specialEntries = New List(Of String)()

                SpecialReader = File.OpenText(dirPath & "\" & filePath)
                While Not SpecialReader.EndOfStream
                    specialEntries.Add(SpecialReader.ReadLine)
                End While
                SpecialReader.Close()

                specialVersion = 0
                ' Advanced mode is cleared only when the file exists; after that, any line that
                ' contains "Advanced" turns it back on.
                AdvancedModeToolStripMenuItem.Checked = False

                Dim udpCANClientCreated As Boolean
                udpCANClientCreated = False

                For Each confVal As String In specialEntries

                    'Specials Version
                    If confVal.Contains("<Version>") Then
                        ' This assumes the tag starts the line: "<Version>3" becomes 3. Text after
                        ' the number, such as "<Version>3 beta", makes CInt throw.
                        specialVersion = CInt(confVal.Remove(0, Len("<Version>")))
                    End If

                    If confVal.Contains("SmarTrax") Then
                        btnSTXHealthTest.Visible = True
                        gbParamAdjust.Visible = True
                        grpbx_CalibData.Visible = True
                    End If

                    If confVal.Contains("Advanced") Then
                        AdvancedModeToolStripMenuItem.Checked = True
                    End If

                    'Enable UDP-CAN Pass-through
                    If confVal.Contains("UDP-PT-Parse") Then
                        ' udpCANClientCreated lets only the first UDP-PT-Parse or UDP-PT-CAN line
                        ' create udpPassThroughClient; any later line of either kind only shows a
                        ' message.
                        If udpCANClientCreated Then
                            MsgBox("Cannot use 'UDP-PT-Parse and UDP-PT-CAN commands simultaneously. Only UDP-PT-CAN connection will be used")
                        Else
                            Dim CANUDPArgs As String()
                            ' Splitting on the double quote puts quoted values at odd indexes. For
                            ' example, UDP-PT-Parse "host" "x" "4001" gives host at index 1 and
                            ' 4001 at index 5. The middle value is ignored in this form, and 0 is
                            ' passed in its place.
                            CANUDPArgs = confVal.Split("""".Chars(0))
                            If CANUDPArgs.Count < 6 Then
                                MsgBox("Not enough parameters in UDP-PT-Parse configuration in Specials.txt")
                            ElseIf Not IsNumeric(CANUDPArgs(5)) Then
                                MsgBox("TX Port must be numeric in Specials.txt file")
                            Else
                                Try
                                    udpPassThroughClient = New UDPClientParseClass(Nothing, CANUDPArgs(1), 0, CInt(CANUDPArgs(5)))
                                    UDPParsingPassthroughToolStripMenuItem.Visible = True
                                    udpCANClientCreated = True
                                Catch ex2 As Exception
                                    ' When construction fails, the flag stays False, so a later
                                    ' UDP-PT-CAN or UDP-PT-Parse line can still try again.
                                    MsgBox("Unable to set up pass-through UDP client.", , "UDP Client Error!!")
                                End Try
                            End If
                        End If
                    End If

                    If confVal.Contains("UDP-PT-CAN") Then
                        If udpCANClientCreated Then
                            MsgBox("Cannot use 'UDP-PT-Parse and UDP-PT-CAN commands simultaneously. Only UDP-PT-Parse connection will be used")
                        Else
                            Dim CANUDPArgs As String()
                            ' For example, UDP-PT-CAN "host" "4000" "4001" splits into seven
                            ' parts: host at index 1, 4000 at index 3 and 4001 at index 5. Both
                            ' ports must be numeric.
                            CANUDPArgs = confVal.Split("""".Chars(0))
                            If CANUDPArgs.Count < 6 Then
                                MsgBox("Not enough parameters in UDP-PT-CAN configuration in Specials.txt")
                            ElseIf Not IsNumeric(CANUDPArgs(5)) Or Not IsNumeric(CANUDPArgs(3)) Then
                                MsgBox("TX Port must be numeric in Specials.txt file")
                            Else
                                Try
                                    udpPassThroughClient = New UDPClientParseClass(Nothing, CANUDPArgs(1), CInt(CANUDPArgs(3)), CInt(CANUDPArgs(5)))
                                    UDPCANPassthroughToolStripMenuItem.Visible = True
                                    udpCANClientCreated = True
                                Catch ex2 As Exception
                                    MsgBox("Unable to set up pass-through UDP client.", , "UDP Client Error!!")
                                End Try
                            End If
                        End If
                    End If

                    If confVal.Contains("Silent") Then
                        SilentModeToolStripMenuItem.Checked = True
                    End If

                    ' The space in this keyword keeps it from matching the hyphenated UDP-PT-CAN
                    ' test above, so this line only checks the menu item and creates no client.
                    If confVal.Contains("UDP-PT CAN On") Then
                        UDPCANPassthroughToolStripMenuItem.Checked = True
                    End If

                    ' The keyword includes the opening quote, and the script path is taken from
                    ' between the first pair of quotes. The script runs immediately, while
                    ' LoadSpecials is still working through the file.
                    If confVal.Contains("Run Automation On """) Then
                        Dim specialsArgs As String()
                        specialsArgs = confVal.Split("""".Chars(0))
                        If Not (specialsArgs.Length < 2) Then
                            specialsArgs(1) = specialsArgs(1).Trim(""""c)
                            RunAutomationScript(specialsArgs(1), Nothing)
                        End If
                    End If

                    If confVal.Contains("Ignore TP BAM Timing") Then
                        NetworkMgt.TpBamTimeOverrideProp = True
                    End If

                    If confVal.Contains("Create Diagnostic Logs") Then
                        ' The directory is built under the settings directory, and only the
                        ' constructor of the CAN hardware interface in MainForm_Load uses it.
                        diagnosticLogDirectory = dirPath & "\Diagnostic Logs\"
                    End If

                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the J1939 identity in three steps. It tries the path saved in settings first, then
    ''' J1939Info.txt in the base settings directory, which it also saves as the new setting, and
    ''' finally calls LoadMyECUName with Nothing. After that it rewrites the info file and, when
    ''' several copies are running, shifts the function instance.
    ''' </summary>
    Private Sub LoadJ1939Info(ByVal ntwrk As Object)
        Dim dirPath As String
        Dim filePath As String
        Dim fileFound As Boolean

        'query Settings
        fileFound = False
        If Not IsNothing(My.Settings.J1939FilePath) Then
            filePath = My.Settings.J1939FilePath
            If File.Exists(filePath) Then
                NetworkMgt.LoadMyECUName(ntwrk, filePath)
                fileFound = True
            End If
        End If

        If fileFound = False Then
            dirPath = defaultSettingsDirectoryBase
            filePath = "J1939Info.txt"
            If Directory.Exists(dirPath) Then
                If File.Exists(dirPath & "\" & filePath) Then
                    NetworkMgt.LoadMyECUName(ntwrk, dirPath & "\" & filePath)
                    My.Settings.J1939FilePath = dirPath & "\" & filePath
                    My.Settings.Save()
                    fileFound = True
                End If
            End If
        End If

        If fileFound = False Then
            NetworkMgt.LoadMyECUName(ntwrk, Nothing)
        End If

        ' The file is rewritten before the function instance is shifted, so it holds the unshifted
        ' instance and every copy started later begins from the same base.
        WriteJ1939InfoFile(ntwrk)

        'Set the function instance to the next instance so multiple
        'devices can be plugged into the same computer
        If numOfProcesses > 1 Then
            Dim funcInst As Byte

            funcInst = Network.jGetFuncInst(NetworkMgt.NetworkInfo(ntwrk).MyName)
            funcInst = funcInst + numOfProcesses - 1
            NetworkMgt.FuncInstance(ntwrk) = funcInst
        End If

        ' Hex adds no leading zeros, so address 5 shows as 0x5.
        txtPreferredAddress.Text = "0x" & Hex(NetworkMgt.NetworkInfo(ntwrk).PreferredAddress)

    End Sub

    ''' <summary>
    ''' Overwrites J1939Info.txt in the base settings directory, creating the directory first if
    ''' needed. The file starts with a version line and then has one "name = value;" line for each
    ''' field. Each NAME field is unpacked from MyName by a Network helper, and the three addresses
    ''' are written in hex. A write failure is only printed to the console.
    ''' </summary>
    Private Sub WriteJ1939InfoFile(ByVal ntwrk As Object)
        Dim dirPath As String
        Dim filePath As String

        dirPath = defaultSettingsDirectoryBase
        filePath = "J1939Info.txt"
        If Not Directory.Exists(dirPath) Then
            Directory.CreateDirectory(dirPath)
        End If

        Try
            Dim InfoWriter As StreamWriter

            InfoWriter = File.CreateText(dirPath & "\" & filePath)

            Dim myInfo As RavenVBJ1939Stack.Network

            myInfo = NetworkMgt.NetworkInfo(ntwrk)

            'J1939 Addressing Mode
            InfoWriter.WriteLine("<Version>" & J1939INFO_FILE_VERSION)
            InfoWriter.WriteLine("J1939 Addressing Mode = " & myInfo.UseJ1939AddressClaim & ";")
            'Address Arbitration Capable
            InfoWriter.WriteLine("Address Arbitration = " & Network.jGetArbCapBit(myInfo.MyName) & ";")
            'Manufacture Code
            InfoWriter.WriteLine("Manufacturer = " & Network.jGetManfCode(myInfo.MyName) & ";")
            'Function
            InfoWriter.WriteLine("Function = " & Network.jGetFuncCode(myInfo.MyName) & ";")
            'Function Instance
            InfoWriter.WriteLine("Function Instance = " & Network.jGetFuncInst(myInfo.MyName) & ";")
            'Vehicle System
            InfoWriter.WriteLine("Vehicle System = " & Network.jGetVehSyst(myInfo.MyName) & ";")
            'Vehicle System Instance
            InfoWriter.WriteLine("Vehicle System Instance = " & Network.jGetVehSystInst(myInfo.MyName) & ";")
            'Industry Group
            InfoWriter.WriteLine("Industry Group = " & Network.jGetIndGrp(myInfo.MyName) & ";")
            'ECU Instance
            InfoWriter.WriteLine("ECU Instance = " & Network.jGetECUInst(myInfo.MyName) & ";")
            'Serial Number
            InfoWriter.WriteLine("Serial Number = " & Network.jGetSerialNo(myInfo.MyName) & ";")

            InfoWriter.WriteLine("Preferred Address = 0x" & Hex(myInfo.PreferredAddress) & ";")
            InfoWriter.WriteLine("Arb Address Low = 0x" & Hex(myInfo.ArbAddressLow) & ";")
            InfoWriter.WriteLine("Arb Address High = 0x" & Hex(myInfo.ArbAddressHigh) & ";")

            InfoWriter.Flush()
            InfoWriter.Close()

        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

    End Sub

#Region " Thread Safe calls "
    ''' <summary>
    ''' All three helpers below use late binding: obj is typed Object and works only under Option
    ''' Strict Off. It must expose InvokeRequired and the property being set, or a missing-member
    ''' error is raised at run time.
    ''' </summary>
    Delegate Sub ChangeObjectTextCallback(ByVal [obj] As Object, ByVal [text] As String)
    Private Sub ChangeObjectText(ByVal [obj] As Object, ByVal [text] As String)
        If [obj].InvokeRequired Then
            Dim callback As New ChangeObjectTextCallback(AddressOf ChangeObjectText)
            ' Invoke runs the same method again on the form's UI thread, where InvokeRequired is
            ' False, and the worker thread waits until the property has been set.
            Me.Invoke(callback, New Object() {[obj], [text]})
        Else
            [obj].text = [text]
        End If
    End Sub

    Delegate Sub ChangeObjectVisibleCallback(ByVal [obj] As Object, ByVal [visible] As Boolean)
    Private Sub ChangeObjectVisible(ByVal [obj] As Object, ByVal [visible] As Boolean)
        If [obj].InvokeRequired Then
            Dim callback As New ChangeObjectVisibleCallback(AddressOf ChangeObjectVisible)
            ' This works the same way as ChangeObjectText: the call is sent to the UI thread, and
            ' the worker thread blocks until the visibility has changed.
            Me.Invoke(callback, New Object() {[obj], [visible]})
        Else
            [obj].visible = [visible]
        End If
    End Sub

    Delegate Sub ChangeObjectEnabledCallback(ByVal [obj] As Object, ByVal [enabled] As Boolean)
    Private Sub ChangeObjectEnabled(ByVal [obj] As Object, ByVal [enabled] As Boolean)
        If [obj].InvokeRequired Then
            Dim callback As New ChangeObjectEnabledCallback(AddressOf ChangeObjectEnabled)
            ' This works the same way as the other helpers: from a worker thread the call goes to
            ' the UI thread, and the caller waits until the control is enabled or disabled.
            Me.Invoke(callback, New Object() {[obj], [enabled]})
        Else
            [obj].enabled = [enabled]
        End If
    End Sub
#End Region

End Class
