<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'The form's layout: every control and component that the code uses, in the containers the code implies.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.Timer1 = New Timer(Me.components)
        Me.tmrDisplayUpdate = New Timer(Me.components)
        Me.tmrSwitchGUIs = New Timer(Me.components)
        Me.myToolTip = New ToolTip(Me.components)
        Me.dbListViewImageList = New ImageList(Me.components)
        Me.txContextMenuDelete = New ToolStripMenuItem()
        Me.EditToolStripMenuItem = New ToolStripMenuItem()
        Me.cmStrip1 = New ContextMenuStrip(Me.components)
        Me.CopyToolStripMenuItem = New ToolStripMenuItem()
        Me.cmRxMsgs = New ContextMenuStrip(Me.components)
        Me.BlueToolStripMenuItem = New ToolStripMenuItem()
        Me.RedToolStripMenuItem = New ToolStripMenuItem()
        Me.GreenToolStripMenuItem = New ToolStripMenuItem()
        Me.CyanToolStripMenuItem = New ToolStripMenuItem()
        Me.YellowToolStripMenuItem = New ToolStripMenuItem()
        Me.BlackToolStripMenuItem = New ToolStripMenuItem()
        Me.cmNewPlot = New ToolStripMenuItem()
        Me.SelectPlotToolStripMenuItem = New ToolStripMenuItem()
        Me.SetPlotColorToolStripMenuItem = New ToolStripMenuItem()
        Me.rtpContextMenu = New ContextMenuStrip(Me.components)
        Me.ProgramToolStripMenuItem = New ToolStripMenuItem()
        Me.ProgramALLToolStripMenuItem = New ToolStripMenuItem()
        Me.DetailsToolStripMenuItem = New ToolStripMenuItem()
        Me.SendSftIDReqToolStripMenuItem = New ToolStripMenuItem()
        Me.SendECUIDReqToolStripMenuItem = New ToolStripMenuItem()
        Me.SendPropRequestsToolStripMenuItem = New ToolStripMenuItem()
        Me.GetECUMetricsToolStripMenuItem = New ToolStripMenuItem()
        Me.SetAddressToolStripMenuItem = New ToolStripMenuItem()
        Me.RunScriptToolStripMenuItem = New ToolStripMenuItem()
        Me.cmISOProgram = New ContextMenuStrip(Me.components)
        Me.FloatToolStripMenuItem = New ToolStripMenuItem()
        Me.cmTabMenu = New ContextMenuStrip(Me.components)
        Me.ClearDTCToolStripMenuItem = New ToolStripMenuItem()
        Me.cmDTCMenuStrip = New ContextMenuStrip(Me.components)
        Me.LoadTxScriptFileToolStripMenuItem = New ToolStripMenuItem()
        Me.SaveTxScriptFileAsToolStripMenuItem = New ToolStripMenuItem()
        Me.TxScriptToolStripMenuItem = New ToolStripMenuItem()
        Me.LoadToolStripMenuItem = New ToolStripMenuItem()
        Me.ViewCurrentToolStripMenuItem = New ToolStripMenuItem()
        Me.ViewDatabaseExampleToolStripMenuItem = New ToolStripMenuItem()
        Me.OpenBlankDatabaseToolStripMenuItem = New ToolStripMenuItem()
        Me.PGNDatabaseToolStripMenuItem = New ToolStripMenuItem()
        Me.RunAutomationScriptToolStripMenuItem = New ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New ToolStripMenuItem()
        Me.FileToolStripMenuItem = New ToolStripMenuItem()
        Me.menuItem125KBaud = New ToolStripMenuItem()
        Me.menuItem250KBaud = New ToolStripMenuItem()
        Me.menuItem500KBaud = New ToolStripMenuItem()
        Me.menuItem1MBaud = New ToolStripMenuItem()
        Me.BaudRateToolStripMenuItem = New ToolStripMenuItem()
        Me.SilentModeToolStripMenuItem = New ToolStripMenuItem()
        Me.txtPreferredAddress = New ToolStripTextBox()
        Me.AddressArbitrationToolStripMenuItem = New ToolStripMenuItem()
        Me.LoadToolStripMenuItem1 = New ToolStripMenuItem()
        Me.ViewCurrentToolStripMenuItem1 = New ToolStripMenuItem()
        Me.MyNAMEToolStripMenuItem = New ToolStripMenuItem()
        Me.SendECUInfoRequestsToolStripMenuItem = New ToolStripMenuItem()
        Me.SendPropECUCalRequestToolStripMenuItem = New ToolStripMenuItem()
        Me.DeviceToolStripMenuItem = New ToolStripMenuItem()
        Me.LoadTraceToolStripMenuItem = New ToolStripMenuItem()
        Me.Playback1xToolStripMenuItem = New ToolStripMenuItem()
        Me.Playback0_5xToolStripMenuItem1 = New ToolStripMenuItem()
        Me.Playback0_1xToolStripMenuItem2 = New ToolStripMenuItem()
        Me.PlaybackSpeedMax = New ToolStripMenuItem()
        Me.PlaybackSpeedToolStripMenuItem = New ToolStripMenuItem()
        Me.PlayBackToolStripMenuItem = New ToolStripMenuItem()
        Me.SaveConfigToolStripMenuItem = New ToolStripMenuItem()
        Me.AdvancedModeToolStripMenuItem = New ToolStripMenuItem()
        Me.RxMsgsPGNViewToolStripMenuItem = New ToolStripMenuItem()
        Me.SaveInVectorFormatToolStripMenuItem = New ToolStripMenuItem()
        Me.EngineRunningWarningToolStripMenuItem = New ToolStripMenuItem()
        Me.txtMaxNumOfRxMsgs = New ToolStripTextBox()
        Me.MaximumNumberOfMessagesInMemoryToolStripMenuItem = New ToolStripMenuItem()
        Me.UDPParsingPassthroughToolStripMenuItem = New ToolStripMenuItem()
        Me.UDPCANPassthroughToolStripMenuItem = New ToolStripMenuItem()
        Me.ConfigToolStripMenuItem = New ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New ToolStripMenuItem()
        Me.ReleaseNotesToolStripMenuItem = New ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New ToolStripMenuItem()
        Me.MainMenu = New MenuStrip()
        Me.StatusBarPanelText = New ToolStripStatusLabel()
        Me.StatusBarTxMsgs = New ToolStripStatusLabel()
        Me.StatusStripProgBar1 = New ToolStripProgressBar()
        Me.StatusBarPanelCode = New ToolStripStatusLabel()
        Me.StatusBarPanelPID = New ToolStripStatusLabel()
        Me.StatusStrip1 = New StatusStrip()
        Me.tabControlAdvancedUser = New TabControl()
        Me.tabPageTxMsgs = New TabPage()
        Me.tabPageRxMsgs = New TabPage()
        Me.tabPageFilters = New TabPage()
        Me.tabPageUpdating = New TabPage()
        Me.tabPageBusUsage = New TabPage()
        Me.tabPageParsing = New TabPage()
        Me.tabPageISOProgramming = New TabPage()
        Me.tabPageDM = New TabPage()
        Me.tabPageDebug = New TabPage()
        Me.txMsgListView = New ListView()
        Me.msgXMit = New ColumnHeader()
        Me.msgChannel = New ColumnHeader()
        Me.msgID = New ColumnHeader()
        Me.msgLength = New ColumnHeader()
        Me.msgData = New ColumnHeader()
        Me.msgInterval = New ColumnHeader()
        Me.msgDescription = New ColumnHeader()
        Me.btnAddMsgTx = New Button()
        Me.btnClearTxList = New Button()
        Me.cbPauseOrInterval = New CheckBox()
        Me.cbLoopBackSequence = New CheckBox()
        Me.btnSaveScript = New Button()
        Me.btnSTXHealthTest = New Button()
        Me.txtTxScript = New TextBox()
        Me.dgvHardwareConnection = New DataGridView()
        Me.clmProbeID = New DataGridViewTextBoxColumn()
        Me.clmStatus = New DataGridViewButtonColumn()
        Me.clmChNo = New DataGridViewTextBoxColumn()
        Me.gbPGNRequest = New GroupBox()
        Me.lblScript1 = New Label()
        Me.btnViewScript1 = New Button()
        Me.btnTxScript1 = New Button()
        Me.lblScript2 = New Label()
        Me.btnViewScript2 = New Button()
        Me.btnTxScript2 = New Button()
        Me.lblScript3 = New Label()
        Me.btnViewScript3 = New Button()
        Me.btnTxScript3 = New Button()
        Me.lblScript4 = New Label()
        Me.btnViewScript4 = New Button()
        Me.btnTxScript4 = New Button()
        Me.lblScript5 = New Label()
        Me.btnViewScript5 = New Button()
        Me.btnTxScript5 = New Button()
        Me.lblScript6 = New Label()
        Me.btnViewScript6 = New Button()
        Me.btnTxScript6 = New Button()
        Me.lblScript7 = New Label()
        Me.btnViewScript7 = New Button()
        Me.btnTxScript7 = New Button()
        Me.lblScript8 = New Label()
        Me.btnViewScript8 = New Button()
        Me.btnTxScript8 = New Button()
        Me.lblScript9 = New Label()
        Me.btnViewScript9 = New Button()
        Me.btnTxScript9 = New Button()
        Me.btnGenAddClaim = New Button()
        Me.btnSPNChangeReq = New Button()
        Me.btnMemAccess = New Button()
        Me.pnlRxMsgs = New Panel()
        Me.CanMsgListView = New DBListView1.DBListView1()
        Me.ColumnHeaderChannel = New ColumnHeader()
        Me.columnHeaderDir = New ColumnHeader()
        Me.columnPGN = New ColumnHeader()
        Me.columnDest = New ColumnHeader()
        Me.columnSrc = New ColumnHeader()
        Me.ColumnHeaderMsg = New ColumnHeader()
        Me.ColumnHeaderLength = New ColumnHeader()
        Me.ColumnHeaderData = New ColumnHeader()
        Me.ColumnHeaderTime = New ColumnHeader()
        Me.columnHeaderName = New ColumnHeader()
        Me.rxMsgsScrollbar = New VScrollBar()
        Me.ckbx_EnableFiltering = New CheckBox()
        Me.btnPause = New Button()
        Me.btnClear = New Button()
        Me.lbl_PgPriority = New Label()
        Me.cmbo_PgPriority = New ComboBox()
        Me.lbl_PDUF = New Label()
        Me.cmbo_PDUF = New ComboBox()
        Me.lbl_PDUS = New Label()
        Me.cmbo_PDUS = New ComboBox()
        Me.lbl_Source = New Label()
        Me.cmbo_Source = New ComboBox()
        Me.lbl_Data0 = New Label()
        Me.cmbo_Data0 = New ComboBox()
        Me.lbl_Data1 = New Label()
        Me.cmbo_Data1 = New ComboBox()
        Me.lbl_Data2 = New Label()
        Me.cmbo_Data2 = New ComboBox()
        Me.lbl_Data3 = New Label()
        Me.cmbo_Data3 = New ComboBox()
        Me.lbl_Data4 = New Label()
        Me.cmbo_Data4 = New ComboBox()
        Me.lbl_Data5 = New Label()
        Me.cmbo_Data5 = New ComboBox()
        Me.lbl_Data6 = New Label()
        Me.cmbo_Data6 = New ComboBox()
        Me.lbl_Data7 = New Label()
        Me.cmbo_Data7 = New ComboBox()
        Me.Label6 = New Label()
        Me.cmbo_Channel = New ComboBox()
        Me.lbl_PGNName = New Label()
        Me.tbox_PGNName = New TextBox()
        Me.GroupBox4 = New GroupBox()
        Me.cklstbx_Filters = New CheckedListBox()
        Me.radbut_FilterIn = New RadioButton()
        Me.radbut_FilterOut = New RadioButton()
        Me.GroupBox1 = New GroupBox()
        Me.cklstbx_Triggers = New CheckedListBox()
        Me.radTriggerStart = New RadioButton()
        Me.radTriggerPause = New RadioButton()
        Me.but_AddFilter = New Button()
        Me.but_CheckAll = New Button()
        Me.but_UncheckAll = New Button()
        Me.but_RemoveChecked = New Button()
        Me.but_RemoveSelected = New Button()
        Me.btnAddTrigger = New Button()
        Me.btnCheckAll_Trigger = New Button()
        Me.btnUncheckAll_Trigger = New Button()
        Me.btnRemoveChecked_Trigger = New Button()
        Me.btnRemoveSelected_Trigger = New Button()
        Me.btnSaveRxScript = New Button()
        Me.lblRxScript1 = New Label()
        Me.btnLDRxScript1 = New Button()
        Me.btnRemoveRxScript1 = New Button()
        Me.lblRxScript2 = New Label()
        Me.btnLDRxScript2 = New Button()
        Me.btnRemoveRxScript2 = New Button()
        Me.lblRxScript3 = New Label()
        Me.btnLDRxScript3 = New Button()
        Me.btnRemoveRxScript3 = New Button()
        Me.lblRxScript4 = New Label()
        Me.btnLDRxScript4 = New Button()
        Me.btnRemoveRxScript4 = New Button()
        Me.gbLogging = New GroupBox()
        Me.ckbx_EnableFileLogging = New CheckBox()
        Me.tbox_OutputFileName = New TextBox()
        Me.but_OutputFileName = New Button()
        Me.lbl_ChannelConnected = New Label()
        Me.but_ChannelConnected = New Button()
        Me.but_ConnectChannel1 = New Button()
        Me.but_ConnectChannel2 = New Button()
        Me.cmbx_HexFile = New ComboBox()
        Me.but_BrowseHex = New Button()
        Me.btn_HexFileMemUpdate = New Button()
        Me.cmbobxTargetECU = New ComboBox()
        Me.txtProgramDestAddress = New TextBox()
        Me.lbProgStatus = New ListBox()
        Me.but_ClearProgStatus = New Button()
        Me.grpbx_CalibData = New GroupBox()
        Me.cmbo_CalOp = New ComboBox()
        Me.lbl_FromTo = New Label()
        Me.cmbo_CalSrcDest = New ComboBox()
        Me.cmbo_CalibrationBlocks = New ComboBox()
        Me.BusUsageListView = New DBListView1.DBListView1()
        Me.msgSource = New ColumnHeader()
        Me.msgPGN = New ColumnHeader()
        Me.msgPGNData = New ColumnHeader()
        Me.msgTimeStamp = New ColumnHeader()
        Me.msgCount = New ColumnHeader()
        Me.busUsage = New ColumnHeader()
        Me.Label7 = New Label()
        Me.Label8 = New Label()
        Me.btnMaxBusLoadShortTime = New Button()
        Me.btnMaxBusLoadLongTime = New Button()
        Me.pbBusLoadShortTime = New ProgressBar()
        Me.pbBusLoadLongTime = New ProgressBar()
        Me.btnReset = New Button()
        Me.pnlParsing = New Panel()
        Me.parseListView = New DBListView1.DBListView1()
        Me.parseLVPGN = New ColumnHeader()
        Me.parseTS = New ColumnHeader()
        Me.parseLVName = New ColumnHeader()
        Me.parseLVValue = New ColumnHeader()
        Me.parseLVUnits = New ColumnHeader()
        Me.parseOutString = New ColumnHeader()
        Me.parseLVFreq = New ColumnHeader()
        Me.btnClearParser = New Button()
        Me.gbParamAdjust = New GroupBox()
        Me.txtParamValue = New TextBox()
        Me.btnSetValue = New Button()
        Me.btnDecrease = New Button()
        Me.btnIncrease = New Button()
        Me.gbTracePlayback = New GroupBox()
        Me.btnPlay = New Button()
        Me.btnStop = New Button()
        Me.btnStepBackward = New Button()
        Me.btnStepForward = New Button()
        Me.pnlECUInfo = New Panel()
        Me.ISONodeListView = New DBListView1.DBListView1()
        Me.columnAddress = New ColumnHeader()
        Me.columnManufacturer = New ColumnHeader()
        Me.columnFunction = New ColumnHeader()
        Me.columnPF = New ColumnHeader()
        Me.columnSN = New ColumnHeader()
        Me.columnIndustryGroup = New ColumnHeader()
        Me.columnFuncInst = New ColumnHeader()
        Me.columnVehicleSystem = New ColumnHeader()
        Me.columnVSi = New ColumnHeader()
        Me.columnECUi = New ColumnHeader()
        Me.columnSftPN = New ColumnHeader()
        Me.columnSftVersion = New ColumnHeader()
        Me.columnBootPN = New ColumnHeader()
        Me.columnBootVersion = New ColumnHeader()
        Me.columnECUPN = New ColumnHeader()
        Me.columnECURev = New ColumnHeader()
        Me.columnECUDesc = New ColumnHeader()
        Me.columnStatus = New ColumnHeader()
        Me.lblBrowseProgrammingSoftware = New Label()
        Me.txtISOProgrammingFileName = New TextBox()
        Me.btnBrowseProgrammingFileName = New Button()
        Me.btnRefreshECUList = New Button()
        Me.Label15 = New Label()
        Me.txtECUCount = New TextBox()
        Me.lvDMECU = New DBListView1.DBListView1()
        Me.ColumnHeader4 = New ColumnHeader()
        Me.ColumnHeader7 = New ColumnHeader()
        Me.ColumnHeader8 = New ColumnHeader()
        Me.lblActiveDTC = New Label()
        Me.lvActiveDTCs = New ListView()
        Me.clmSPN = New ColumnHeader()
        Me.clmFMI = New ColumnHeader()
        Me.clmCount = New ColumnHeader()
        Me.clmTimeStamp = New ColumnHeader()
        Me.clmDescription = New ColumnHeader()
        Me.lblInactiveDTC = New Label()
        Me.lvInactiveDTCs = New ListView()
        Me.ColumnHeader1 = New ColumnHeader()
        Me.ColumnHeader2 = New ColumnHeader()
        Me.ColumnHeader3 = New ColumnHeader()
        Me.ColumnHeader5 = New ColumnHeader()
        Me.ColumnHeader6 = New ColumnHeader()
        Me.dgvDebug = New DataGridView()
        Me.clmCheckBox = New DataGridViewCheckBoxColumn()
        Me.clmDebugItem = New DataGridViewTextBoxColumn()
        Me.clmFileLocation = New DataGridViewTextBoxColumn()
        Me.clmBrowse = New DataGridViewButtonColumn()
        Me.dgvTxMsgScripts = New DataGridView()
        Me.clmLoadScript = New DataGridViewButtonColumn()
        Me.clmRemoveScript = New DataGridViewButtonColumn()
        Me.clmLabel = New DataGridViewTextBoxColumn()
        Me.cmStrip1.SuspendLayout()
        Me.cmRxMsgs.SuspendLayout()
        Me.rtpContextMenu.SuspendLayout()
        Me.cmISOProgram.SuspendLayout()
        Me.cmTabMenu.SuspendLayout()
        Me.cmDTCMenuStrip.SuspendLayout()
        Me.MainMenu.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.tabControlAdvancedUser.SuspendLayout()
        Me.tabPageTxMsgs.SuspendLayout()
        Me.tabPageRxMsgs.SuspendLayout()
        Me.tabPageFilters.SuspendLayout()
        Me.tabPageUpdating.SuspendLayout()
        Me.tabPageBusUsage.SuspendLayout()
        Me.tabPageParsing.SuspendLayout()
        Me.tabPageISOProgramming.SuspendLayout()
        Me.tabPageDM.SuspendLayout()
        Me.tabPageDebug.SuspendLayout()
        Me.gbPGNRequest.SuspendLayout()
        Me.pnlRxMsgs.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.gbLogging.SuspendLayout()
        Me.grpbx_CalibData.SuspendLayout()
        Me.pnlParsing.SuspendLayout()
        Me.gbParamAdjust.SuspendLayout()
        Me.gbTracePlayback.SuspendLayout()
        Me.pnlECUInfo.SuspendLayout()
        CType(Me.dgvHardwareConnection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvDebug, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvTxMsgScripts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        ' Byte filter combos: XX (any value) then 00 to FF.
        For Each hexCombo As ComboBox In {Me.cmbo_PDUF, Me.cmbo_PDUS, Me.cmbo_Source, Me.cmbo_Data0, Me.cmbo_Data1, Me.cmbo_Data2, Me.cmbo_Data3, Me.cmbo_Data4, Me.cmbo_Data5, Me.cmbo_Data6, Me.cmbo_Data7}
            hexCombo.Items.Add("XX")
            For value As Integer = 0 To 255
                hexCombo.Items.Add(value.ToString("X2"))
            Next
        Next
        'Timer1
        Me.Timer1.Interval = 100
        'tmrDisplayUpdate
        Me.tmrDisplayUpdate.Enabled = True
        Me.tmrDisplayUpdate.Interval = 250
        'tmrSwitchGUIs
        Me.tmrSwitchGUIs.Interval = 1000
        'myToolTip
        'dbListViewImageList
        Me.dbListViewImageList.ImageSize = New Size(10, 10)
        Me.dbListViewImageList.Images.Add(CType(resources.GetObject("dbListViewImageList.Collapsed"), Image))
        Me.dbListViewImageList.Images.Add(CType(resources.GetObject("dbListViewImageList.Expanded"), Image))
        'txContextMenuDelete
        Me.txContextMenuDelete.Name = "txContextMenuDelete"
        Me.txContextMenuDelete.Text = "Delete"
        'EditToolStripMenuItem
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Text = "Edit"
        'cmStrip1
        Me.cmStrip1.Name = "cmStrip1"
        Me.cmStrip1.Items.AddRange(New ToolStripItem() {Me.txContextMenuDelete, Me.EditToolStripMenuItem})
        'CopyToolStripMenuItem
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Text = "Copy"
        'cmRxMsgs
        Me.cmRxMsgs.Name = "cmRxMsgs"
        Me.cmRxMsgs.Items.AddRange(New ToolStripItem() {Me.CopyToolStripMenuItem})
        'BlueToolStripMenuItem
        Me.BlueToolStripMenuItem.Name = "BlueToolStripMenuItem"
        Me.BlueToolStripMenuItem.Text = "Blue"
        Me.BlueToolStripMenuItem.Checked = True
        'RedToolStripMenuItem
        Me.RedToolStripMenuItem.Name = "RedToolStripMenuItem"
        Me.RedToolStripMenuItem.Text = "Red"
        'GreenToolStripMenuItem
        Me.GreenToolStripMenuItem.Name = "GreenToolStripMenuItem"
        Me.GreenToolStripMenuItem.Text = "Green"
        'CyanToolStripMenuItem
        Me.CyanToolStripMenuItem.Name = "CyanToolStripMenuItem"
        Me.CyanToolStripMenuItem.Text = "Cyan"
        'YellowToolStripMenuItem
        Me.YellowToolStripMenuItem.Name = "YellowToolStripMenuItem"
        Me.YellowToolStripMenuItem.Text = "Yellow"
        'BlackToolStripMenuItem
        Me.BlackToolStripMenuItem.Name = "BlackToolStripMenuItem"
        Me.BlackToolStripMenuItem.Text = "Black"
        'cmNewPlot
        Me.cmNewPlot.Name = "cmNewPlot"
        Me.cmNewPlot.Text = "New Plot"
        'SelectPlotToolStripMenuItem
        Me.SelectPlotToolStripMenuItem.Name = "SelectPlotToolStripMenuItem"
        Me.SelectPlotToolStripMenuItem.Text = "Select Plot"
        'SetPlotColorToolStripMenuItem
        Me.SetPlotColorToolStripMenuItem.Name = "SetPlotColorToolStripMenuItem"
        Me.SetPlotColorToolStripMenuItem.Text = "Plot Color"
        Me.SetPlotColorToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.BlueToolStripMenuItem, Me.RedToolStripMenuItem, Me.GreenToolStripMenuItem, Me.CyanToolStripMenuItem, Me.YellowToolStripMenuItem, Me.BlackToolStripMenuItem})
        'rtpContextMenu
        Me.rtpContextMenu.Name = "rtpContextMenu"
        Me.rtpContextMenu.Items.AddRange(New ToolStripItem() {Me.cmNewPlot, Me.SelectPlotToolStripMenuItem, Me.SetPlotColorToolStripMenuItem})
        'ProgramToolStripMenuItem
        Me.ProgramToolStripMenuItem.Name = "ProgramToolStripMenuItem"
        Me.ProgramToolStripMenuItem.Text = "Program"
        Me.ProgramToolStripMenuItem.Enabled = False
        'ProgramALLToolStripMenuItem
        Me.ProgramALLToolStripMenuItem.Name = "ProgramALLToolStripMenuItem"
        Me.ProgramALLToolStripMenuItem.Text = "Program ALL"
        Me.ProgramALLToolStripMenuItem.Visible = False
        'DetailsToolStripMenuItem
        Me.DetailsToolStripMenuItem.Name = "DetailsToolStripMenuItem"
        Me.DetailsToolStripMenuItem.Text = "Details"
        Me.DetailsToolStripMenuItem.Enabled = False
        'SendSftIDReqToolStripMenuItem
        Me.SendSftIDReqToolStripMenuItem.Name = "SendSftIDReqToolStripMenuItem"
        Me.SendSftIDReqToolStripMenuItem.Text = "Send Software ID Request"
        'SendECUIDReqToolStripMenuItem
        Me.SendECUIDReqToolStripMenuItem.Name = "SendECUIDReqToolStripMenuItem"
        Me.SendECUIDReqToolStripMenuItem.Text = "Send ECU ID Request"
        'SendPropRequestsToolStripMenuItem
        Me.SendPropRequestsToolStripMenuItem.Name = "SendPropRequestsToolStripMenuItem"
        Me.SendPropRequestsToolStripMenuItem.Text = "Send Proprietary Requests"
        Me.SendPropRequestsToolStripMenuItem.Visible = False
        'GetECUMetricsToolStripMenuItem
        Me.GetECUMetricsToolStripMenuItem.Name = "GetECUMetricsToolStripMenuItem"
        Me.GetECUMetricsToolStripMenuItem.Text = "Get ECU Metrics"
        'SetAddressToolStripMenuItem
        Me.SetAddressToolStripMenuItem.Name = "SetAddressToolStripMenuItem"
        Me.SetAddressToolStripMenuItem.Text = "Set Address"
        'RunScriptToolStripMenuItem
        Me.RunScriptToolStripMenuItem.Name = "RunScriptToolStripMenuItem"
        Me.RunScriptToolStripMenuItem.Text = "Run Script"
        'cmISOProgram
        Me.cmISOProgram.Name = "cmISOProgram"
        Me.cmISOProgram.Items.AddRange(New ToolStripItem() {Me.ProgramToolStripMenuItem, Me.ProgramALLToolStripMenuItem, Me.DetailsToolStripMenuItem, Me.SendSftIDReqToolStripMenuItem, Me.SendECUIDReqToolStripMenuItem, Me.SendPropRequestsToolStripMenuItem, Me.GetECUMetricsToolStripMenuItem, Me.SetAddressToolStripMenuItem, Me.RunScriptToolStripMenuItem})
        'FloatToolStripMenuItem
        Me.FloatToolStripMenuItem.Name = "FloatToolStripMenuItem"
        Me.FloatToolStripMenuItem.Text = "Float"
        'cmTabMenu
        Me.cmTabMenu.Name = "cmTabMenu"
        Me.cmTabMenu.Items.AddRange(New ToolStripItem() {Me.FloatToolStripMenuItem})
        'ClearDTCToolStripMenuItem
        Me.ClearDTCToolStripMenuItem.Name = "ClearDTCToolStripMenuItem"
        Me.ClearDTCToolStripMenuItem.Text = "Clear DTCs"
        'cmDTCMenuStrip
        Me.cmDTCMenuStrip.Name = "cmDTCMenuStrip"
        Me.cmDTCMenuStrip.Items.AddRange(New ToolStripItem() {Me.ClearDTCToolStripMenuItem})
        'LoadTxScriptFileToolStripMenuItem
        Me.LoadTxScriptFileToolStripMenuItem.Name = "LoadTxScriptFileToolStripMenuItem"
        Me.LoadTxScriptFileToolStripMenuItem.Text = "Load Tx Script File..."
        'SaveTxScriptFileAsToolStripMenuItem
        Me.SaveTxScriptFileAsToolStripMenuItem.Name = "SaveTxScriptFileAsToolStripMenuItem"
        Me.SaveTxScriptFileAsToolStripMenuItem.Text = "Save Tx Script File As..."
        'TxScriptToolStripMenuItem
        Me.TxScriptToolStripMenuItem.Name = "TxScriptToolStripMenuItem"
        Me.TxScriptToolStripMenuItem.Text = "Tx Script"
        Me.TxScriptToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.LoadTxScriptFileToolStripMenuItem, Me.SaveTxScriptFileAsToolStripMenuItem})
        'LoadToolStripMenuItem
        Me.LoadToolStripMenuItem.Name = "LoadToolStripMenuItem"
        Me.LoadToolStripMenuItem.Text = "Load..."
        'ViewCurrentToolStripMenuItem
        Me.ViewCurrentToolStripMenuItem.Name = "ViewCurrentToolStripMenuItem"
        Me.ViewCurrentToolStripMenuItem.Text = "View Current"
        'ViewDatabaseExampleToolStripMenuItem
        Me.ViewDatabaseExampleToolStripMenuItem.Name = "ViewDatabaseExampleToolStripMenuItem"
        Me.ViewDatabaseExampleToolStripMenuItem.Text = "View Database Example"
        'OpenBlankDatabaseToolStripMenuItem
        Me.OpenBlankDatabaseToolStripMenuItem.Name = "OpenBlankDatabaseToolStripMenuItem"
        Me.OpenBlankDatabaseToolStripMenuItem.Text = "Open Blank Database"
        'PGNDatabaseToolStripMenuItem
        Me.PGNDatabaseToolStripMenuItem.Name = "PGNDatabaseToolStripMenuItem"
        Me.PGNDatabaseToolStripMenuItem.Text = "PGN Database"
        Me.PGNDatabaseToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.LoadToolStripMenuItem, Me.ViewCurrentToolStripMenuItem, Me.ViewDatabaseExampleToolStripMenuItem, Me.OpenBlankDatabaseToolStripMenuItem})
        'RunAutomationScriptToolStripMenuItem
        Me.RunAutomationScriptToolStripMenuItem.Name = "RunAutomationScriptToolStripMenuItem"
        Me.RunAutomationScriptToolStripMenuItem.Text = "Run Automation Script..."
        'ExitToolStripMenuItem
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Text = "E&xit"
        'FileToolStripMenuItem
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Text = "&File"
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.TxScriptToolStripMenuItem, Me.PGNDatabaseToolStripMenuItem, Me.RunAutomationScriptToolStripMenuItem, Me.ExitToolStripMenuItem})
        'menuItem125KBaud
        Me.menuItem125KBaud.Name = "menuItem125KBaud"
        Me.menuItem125KBaud.Text = "125 kbit/s"
        Me.menuItem125KBaud.CheckOnClick = True
        'menuItem250KBaud
        Me.menuItem250KBaud.Name = "menuItem250KBaud"
        Me.menuItem250KBaud.Text = "250 kbit/s"
        Me.menuItem250KBaud.CheckOnClick = True
        Me.menuItem250KBaud.Checked = True
        Me.menuItem250KBaud.CheckState = CheckState.Checked
        'menuItem500KBaud
        Me.menuItem500KBaud.Name = "menuItem500KBaud"
        Me.menuItem500KBaud.Text = "500 kbit/s"
        Me.menuItem500KBaud.CheckOnClick = True
        'menuItem1MBaud
        Me.menuItem1MBaud.Name = "menuItem1MBaud"
        Me.menuItem1MBaud.Text = "1 Mbit/s"
        Me.menuItem1MBaud.CheckOnClick = True
        'BaudRateToolStripMenuItem
        Me.BaudRateToolStripMenuItem.Name = "BaudRateToolStripMenuItem"
        Me.BaudRateToolStripMenuItem.Text = "Baud Rate"
        Me.BaudRateToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.menuItem125KBaud, Me.menuItem250KBaud, Me.menuItem500KBaud, Me.menuItem1MBaud})
        'SilentModeToolStripMenuItem
        Me.SilentModeToolStripMenuItem.Name = "SilentModeToolStripMenuItem"
        Me.SilentModeToolStripMenuItem.Text = "Silent Mode"
        Me.SilentModeToolStripMenuItem.CheckOnClick = True
        'txtPreferredAddress
        Me.txtPreferredAddress.Name = "txtPreferredAddress"
        'AddressArbitrationToolStripMenuItem
        Me.AddressArbitrationToolStripMenuItem.Name = "AddressArbitrationToolStripMenuItem"
        Me.AddressArbitrationToolStripMenuItem.Text = "Preferred Address"
        Me.AddressArbitrationToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.txtPreferredAddress})
        'LoadToolStripMenuItem1
        Me.LoadToolStripMenuItem1.Name = "LoadToolStripMenuItem1"
        Me.LoadToolStripMenuItem1.Text = "Load..."
        'ViewCurrentToolStripMenuItem1
        Me.ViewCurrentToolStripMenuItem1.Name = "ViewCurrentToolStripMenuItem1"
        Me.ViewCurrentToolStripMenuItem1.Text = "View Current"
        'MyNAMEToolStripMenuItem
        Me.MyNAMEToolStripMenuItem.Name = "MyNAMEToolStripMenuItem"
        Me.MyNAMEToolStripMenuItem.Text = "My NAME"
        Me.MyNAMEToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.LoadToolStripMenuItem1, Me.ViewCurrentToolStripMenuItem1})
        'SendECUInfoRequestsToolStripMenuItem
        Me.SendECUInfoRequestsToolStripMenuItem.Name = "SendECUInfoRequestsToolStripMenuItem"
        Me.SendECUInfoRequestsToolStripMenuItem.Text = "Send ECU Info Requests"
        Me.SendECUInfoRequestsToolStripMenuItem.CheckOnClick = True
        'SendPropECUCalRequestToolStripMenuItem
        Me.SendPropECUCalRequestToolStripMenuItem.Name = "SendPropECUCalRequestToolStripMenuItem"
        Me.SendPropECUCalRequestToolStripMenuItem.Text = "Send Prop ECU Cal Requests"
        Me.SendPropECUCalRequestToolStripMenuItem.CheckOnClick = True
        'DeviceToolStripMenuItem
        Me.DeviceToolStripMenuItem.Name = "DeviceToolStripMenuItem"
        Me.DeviceToolStripMenuItem.Text = "&Device"
        Me.DeviceToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.BaudRateToolStripMenuItem, Me.SilentModeToolStripMenuItem, Me.AddressArbitrationToolStripMenuItem, Me.MyNAMEToolStripMenuItem, Me.SendECUInfoRequestsToolStripMenuItem, Me.SendPropECUCalRequestToolStripMenuItem})
        'LoadTraceToolStripMenuItem
        Me.LoadTraceToolStripMenuItem.Name = "LoadTraceToolStripMenuItem"
        Me.LoadTraceToolStripMenuItem.Text = "Load Trace..."
        'Playback1xToolStripMenuItem
        Me.Playback1xToolStripMenuItem.Name = "Playback1xToolStripMenuItem"
        Me.Playback1xToolStripMenuItem.Text = "1x"
        Me.Playback1xToolStripMenuItem.Checked = True
        Me.Playback1xToolStripMenuItem.CheckState = CheckState.Checked
        'Playback0_5xToolStripMenuItem1
        Me.Playback0_5xToolStripMenuItem1.Name = "Playback0_5xToolStripMenuItem1"
        Me.Playback0_5xToolStripMenuItem1.Text = "0.5x"
        'Playback0_1xToolStripMenuItem2
        Me.Playback0_1xToolStripMenuItem2.Name = "Playback0_1xToolStripMenuItem2"
        Me.Playback0_1xToolStripMenuItem2.Text = "0.1x"
        'PlaybackSpeedMax
        Me.PlaybackSpeedMax.Name = "PlaybackSpeedMax"
        Me.PlaybackSpeedMax.Text = "Max"
        'PlaybackSpeedToolStripMenuItem
        Me.PlaybackSpeedToolStripMenuItem.Name = "PlaybackSpeedToolStripMenuItem"
        Me.PlaybackSpeedToolStripMenuItem.Text = "Playback Speed"
        Me.PlaybackSpeedToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.Playback1xToolStripMenuItem, Me.Playback0_5xToolStripMenuItem1, Me.Playback0_1xToolStripMenuItem2, Me.PlaybackSpeedMax})
        'PlayBackToolStripMenuItem
        Me.PlayBackToolStripMenuItem.Name = "PlayBackToolStripMenuItem"
        Me.PlayBackToolStripMenuItem.Text = "&PlayBack"
        Me.PlayBackToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.LoadTraceToolStripMenuItem, Me.PlaybackSpeedToolStripMenuItem})
        'SaveConfigToolStripMenuItem
        Me.SaveConfigToolStripMenuItem.Name = "SaveConfigToolStripMenuItem"
        Me.SaveConfigToolStripMenuItem.Text = "Save Config"
        'AdvancedModeToolStripMenuItem
        Me.AdvancedModeToolStripMenuItem.Name = "AdvancedModeToolStripMenuItem"
        Me.AdvancedModeToolStripMenuItem.Text = "Advanced Mode"
        Me.AdvancedModeToolStripMenuItem.CheckOnClick = True
        'RxMsgsPGNViewToolStripMenuItem
        Me.RxMsgsPGNViewToolStripMenuItem.Name = "RxMsgsPGNViewToolStripMenuItem"
        Me.RxMsgsPGNViewToolStripMenuItem.Text = "Rx Msgs PGN View"
        Me.RxMsgsPGNViewToolStripMenuItem.CheckOnClick = True
        'SaveInVectorFormatToolStripMenuItem
        Me.SaveInVectorFormatToolStripMenuItem.Name = "SaveInVectorFormatToolStripMenuItem"
        Me.SaveInVectorFormatToolStripMenuItem.Text = "Log in Vector Format"
        Me.SaveInVectorFormatToolStripMenuItem.CheckOnClick = True
        'EngineRunningWarningToolStripMenuItem
        Me.EngineRunningWarningToolStripMenuItem.Name = "EngineRunningWarningToolStripMenuItem"
        Me.EngineRunningWarningToolStripMenuItem.Text = "Engine Running Warning"
        Me.EngineRunningWarningToolStripMenuItem.CheckOnClick = True
        'txtMaxNumOfRxMsgs
        Me.txtMaxNumOfRxMsgs.Name = "txtMaxNumOfRxMsgs"
        'MaximumNumberOfMessagesInMemoryToolStripMenuItem
        Me.MaximumNumberOfMessagesInMemoryToolStripMenuItem.Name = "MaximumNumberOfMessagesInMemoryToolStripMenuItem"
        Me.MaximumNumberOfMessagesInMemoryToolStripMenuItem.Text = "Maximum Number of Rx Messages"
        Me.MaximumNumberOfMessagesInMemoryToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.txtMaxNumOfRxMsgs})
        'UDPParsingPassthroughToolStripMenuItem
        Me.UDPParsingPassthroughToolStripMenuItem.Name = "UDPParsingPassthroughToolStripMenuItem"
        Me.UDPParsingPassthroughToolStripMenuItem.Text = "UDP Parsing Pass-through"
        Me.UDPParsingPassthroughToolStripMenuItem.CheckOnClick = True
        Me.UDPParsingPassthroughToolStripMenuItem.Visible = False
        'UDPCANPassthroughToolStripMenuItem
        Me.UDPCANPassthroughToolStripMenuItem.Name = "UDPCANPassthroughToolStripMenuItem"
        Me.UDPCANPassthroughToolStripMenuItem.Text = "UDP CAN Pass-through"
        Me.UDPCANPassthroughToolStripMenuItem.CheckOnClick = True
        Me.UDPCANPassthroughToolStripMenuItem.Visible = False
        'ConfigToolStripMenuItem
        Me.ConfigToolStripMenuItem.Name = "ConfigToolStripMenuItem"
        Me.ConfigToolStripMenuItem.Text = "&Config"
        Me.ConfigToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.SaveConfigToolStripMenuItem, Me.AdvancedModeToolStripMenuItem, Me.RxMsgsPGNViewToolStripMenuItem, Me.SaveInVectorFormatToolStripMenuItem, Me.EngineRunningWarningToolStripMenuItem, Me.MaximumNumberOfMessagesInMemoryToolStripMenuItem, Me.UDPParsingPassthroughToolStripMenuItem, Me.UDPCANPassthroughToolStripMenuItem})
        'AboutToolStripMenuItem
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Text = "About..."
        'ReleaseNotesToolStripMenuItem
        Me.ReleaseNotesToolStripMenuItem.Name = "ReleaseNotesToolStripMenuItem"
        Me.ReleaseNotesToolStripMenuItem.Text = "Release Notes"
        'HelpToolStripMenuItem
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Text = "&Help"
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.AboutToolStripMenuItem, Me.ReleaseNotesToolStripMenuItem})
        'MainMenu
        Me.MainMenu.Location = New Point(0, 0)
        Me.MainMenu.Name = "MainMenu"
        Me.MainMenu.Size = New Size(1000, 24)
        Me.MainMenu.Items.AddRange(New ToolStripItem() {Me.FileToolStripMenuItem, Me.DeviceToolStripMenuItem, Me.PlayBackToolStripMenuItem, Me.ConfigToolStripMenuItem, Me.HelpToolStripMenuItem})
        'StatusBarPanelText
        Me.StatusBarPanelText.Name = "StatusBarPanelText"
        Me.StatusBarPanelText.Text = "Not Connected"
        Me.StatusBarPanelText.AutoSize = False
        Me.StatusBarPanelText.Size = New Size(220, 17)
        Me.StatusBarPanelText.TextAlign = ContentAlignment.MiddleLeft
        'StatusBarTxMsgs
        Me.StatusBarTxMsgs.Name = "StatusBarTxMsgs"
        Me.StatusBarTxMsgs.Text = ""
        'StatusStripProgBar1
        Me.StatusStripProgBar1.Name = "StatusStripProgBar1"
        Me.StatusStripProgBar1.Size = New Size(200, 16)
        'StatusBarPanelCode
        Me.StatusBarPanelCode.Name = "StatusBarPanelCode"
        Me.StatusBarPanelCode.Text = ""
        'StatusBarPanelPID
        Me.StatusBarPanelPID.Name = "StatusBarPanelPID"
        Me.StatusBarPanelPID.Text = ""
        'StatusStrip1
        Me.StatusStrip1.Location = New Point(0, 658)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New Size(1000, 22)
        Me.StatusStrip1.Items.AddRange(New ToolStripItem() {Me.StatusBarPanelText, Me.StatusBarTxMsgs, Me.StatusStripProgBar1, Me.StatusBarPanelCode, Me.StatusBarPanelPID})
        'tabPageTxMsgs
        Me.tabPageTxMsgs.Controls.Add(Me.txMsgListView)
        Me.tabPageTxMsgs.Controls.Add(Me.btnAddMsgTx)
        Me.tabPageTxMsgs.Controls.Add(Me.btnClearTxList)
        Me.tabPageTxMsgs.Controls.Add(Me.cbPauseOrInterval)
        Me.tabPageTxMsgs.Controls.Add(Me.cbLoopBackSequence)
        Me.tabPageTxMsgs.Controls.Add(Me.btnSaveScript)
        Me.tabPageTxMsgs.Controls.Add(Me.btnSTXHealthTest)
        Me.tabPageTxMsgs.Controls.Add(Me.txtTxScript)
        Me.tabPageTxMsgs.Controls.Add(Me.dgvHardwareConnection)
        Me.tabPageTxMsgs.Controls.Add(Me.gbPGNRequest)
        Me.tabPageTxMsgs.Controls.Add(Me.lblScript1)
        Me.tabPageTxMsgs.Controls.Add(Me.btnViewScript1)
        Me.tabPageTxMsgs.Controls.Add(Me.btnTxScript1)
        Me.tabPageTxMsgs.Controls.Add(Me.lblScript2)
        Me.tabPageTxMsgs.Controls.Add(Me.btnViewScript2)
        Me.tabPageTxMsgs.Controls.Add(Me.btnTxScript2)
        Me.tabPageTxMsgs.Controls.Add(Me.lblScript3)
        Me.tabPageTxMsgs.Controls.Add(Me.btnViewScript3)
        Me.tabPageTxMsgs.Controls.Add(Me.btnTxScript3)
        Me.tabPageTxMsgs.Controls.Add(Me.lblScript4)
        Me.tabPageTxMsgs.Controls.Add(Me.btnViewScript4)
        Me.tabPageTxMsgs.Controls.Add(Me.btnTxScript4)
        Me.tabPageTxMsgs.Controls.Add(Me.lblScript5)
        Me.tabPageTxMsgs.Controls.Add(Me.btnViewScript5)
        Me.tabPageTxMsgs.Controls.Add(Me.btnTxScript5)
        Me.tabPageTxMsgs.Controls.Add(Me.lblScript6)
        Me.tabPageTxMsgs.Controls.Add(Me.btnViewScript6)
        Me.tabPageTxMsgs.Controls.Add(Me.btnTxScript6)
        Me.tabPageTxMsgs.Controls.Add(Me.lblScript7)
        Me.tabPageTxMsgs.Controls.Add(Me.btnViewScript7)
        Me.tabPageTxMsgs.Controls.Add(Me.btnTxScript7)
        Me.tabPageTxMsgs.Controls.Add(Me.lblScript8)
        Me.tabPageTxMsgs.Controls.Add(Me.btnViewScript8)
        Me.tabPageTxMsgs.Controls.Add(Me.btnTxScript8)
        Me.tabPageTxMsgs.Controls.Add(Me.lblScript9)
        Me.tabPageTxMsgs.Controls.Add(Me.btnViewScript9)
        Me.tabPageTxMsgs.Controls.Add(Me.btnTxScript9)
        Me.tabPageTxMsgs.Controls.Add(Me.btnGenAddClaim)
        Me.tabPageTxMsgs.Controls.Add(Me.btnSPNChangeReq)
        Me.tabPageTxMsgs.Controls.Add(Me.btnMemAccess)
        Me.tabPageTxMsgs.Location = New Point(4, 22)
        Me.tabPageTxMsgs.Name = "tabPageTxMsgs"
        Me.tabPageTxMsgs.Size = New Size(992, 608)
        Me.tabPageTxMsgs.Text = "Tx Msgs"
        Me.tabPageTxMsgs.UseVisualStyleBackColor = True
        'tabPageRxMsgs
        Me.tabPageRxMsgs.Controls.Add(Me.pnlRxMsgs)
        Me.tabPageRxMsgs.Location = New Point(4, 22)
        Me.tabPageRxMsgs.Name = "tabPageRxMsgs"
        Me.tabPageRxMsgs.Size = New Size(992, 608)
        Me.tabPageRxMsgs.Text = "Rx Msgs"
        Me.tabPageRxMsgs.UseVisualStyleBackColor = True
        'tabPageFilters
        Me.tabPageFilters.Controls.Add(Me.lbl_PgPriority)
        Me.tabPageFilters.Controls.Add(Me.cmbo_PgPriority)
        Me.tabPageFilters.Controls.Add(Me.lbl_PDUF)
        Me.tabPageFilters.Controls.Add(Me.cmbo_PDUF)
        Me.tabPageFilters.Controls.Add(Me.lbl_PDUS)
        Me.tabPageFilters.Controls.Add(Me.cmbo_PDUS)
        Me.tabPageFilters.Controls.Add(Me.lbl_Source)
        Me.tabPageFilters.Controls.Add(Me.cmbo_Source)
        Me.tabPageFilters.Controls.Add(Me.lbl_Data0)
        Me.tabPageFilters.Controls.Add(Me.cmbo_Data0)
        Me.tabPageFilters.Controls.Add(Me.lbl_Data1)
        Me.tabPageFilters.Controls.Add(Me.cmbo_Data1)
        Me.tabPageFilters.Controls.Add(Me.lbl_Data2)
        Me.tabPageFilters.Controls.Add(Me.cmbo_Data2)
        Me.tabPageFilters.Controls.Add(Me.lbl_Data3)
        Me.tabPageFilters.Controls.Add(Me.cmbo_Data3)
        Me.tabPageFilters.Controls.Add(Me.lbl_Data4)
        Me.tabPageFilters.Controls.Add(Me.cmbo_Data4)
        Me.tabPageFilters.Controls.Add(Me.lbl_Data5)
        Me.tabPageFilters.Controls.Add(Me.cmbo_Data5)
        Me.tabPageFilters.Controls.Add(Me.lbl_Data6)
        Me.tabPageFilters.Controls.Add(Me.cmbo_Data6)
        Me.tabPageFilters.Controls.Add(Me.lbl_Data7)
        Me.tabPageFilters.Controls.Add(Me.cmbo_Data7)
        Me.tabPageFilters.Controls.Add(Me.Label6)
        Me.tabPageFilters.Controls.Add(Me.cmbo_Channel)
        Me.tabPageFilters.Controls.Add(Me.lbl_PGNName)
        Me.tabPageFilters.Controls.Add(Me.tbox_PGNName)
        Me.tabPageFilters.Controls.Add(Me.GroupBox4)
        Me.tabPageFilters.Controls.Add(Me.GroupBox1)
        Me.tabPageFilters.Controls.Add(Me.btnSaveRxScript)
        Me.tabPageFilters.Controls.Add(Me.lblRxScript1)
        Me.tabPageFilters.Controls.Add(Me.btnLDRxScript1)
        Me.tabPageFilters.Controls.Add(Me.btnRemoveRxScript1)
        Me.tabPageFilters.Controls.Add(Me.lblRxScript2)
        Me.tabPageFilters.Controls.Add(Me.btnLDRxScript2)
        Me.tabPageFilters.Controls.Add(Me.btnRemoveRxScript2)
        Me.tabPageFilters.Controls.Add(Me.lblRxScript3)
        Me.tabPageFilters.Controls.Add(Me.btnLDRxScript3)
        Me.tabPageFilters.Controls.Add(Me.btnRemoveRxScript3)
        Me.tabPageFilters.Controls.Add(Me.lblRxScript4)
        Me.tabPageFilters.Controls.Add(Me.btnLDRxScript4)
        Me.tabPageFilters.Controls.Add(Me.btnRemoveRxScript4)
        Me.tabPageFilters.Controls.Add(Me.gbLogging)
        Me.tabPageFilters.Location = New Point(4, 22)
        Me.tabPageFilters.Name = "tabPageFilters"
        Me.tabPageFilters.Size = New Size(992, 608)
        Me.tabPageFilters.Text = "Filters/Triggers"
        Me.tabPageFilters.UseVisualStyleBackColor = True
        'tabPageUpdating
        Me.tabPageUpdating.Controls.Add(Me.lbl_ChannelConnected)
        Me.tabPageUpdating.Controls.Add(Me.but_ChannelConnected)
        Me.tabPageUpdating.Controls.Add(Me.but_ConnectChannel1)
        Me.tabPageUpdating.Controls.Add(Me.but_ConnectChannel2)
        Me.tabPageUpdating.Controls.Add(Me.cmbx_HexFile)
        Me.tabPageUpdating.Controls.Add(Me.but_BrowseHex)
        Me.tabPageUpdating.Controls.Add(Me.btn_HexFileMemUpdate)
        Me.tabPageUpdating.Controls.Add(Me.cmbobxTargetECU)
        Me.tabPageUpdating.Controls.Add(Me.txtProgramDestAddress)
        Me.tabPageUpdating.Controls.Add(Me.lbProgStatus)
        Me.tabPageUpdating.Controls.Add(Me.but_ClearProgStatus)
        Me.tabPageUpdating.Controls.Add(Me.grpbx_CalibData)
        Me.tabPageUpdating.Location = New Point(4, 22)
        Me.tabPageUpdating.Name = "tabPageUpdating"
        Me.tabPageUpdating.Size = New Size(992, 608)
        Me.tabPageUpdating.Text = "Updating/Cloning"
        Me.tabPageUpdating.UseVisualStyleBackColor = True
        'tabPageBusUsage
        Me.tabPageBusUsage.Controls.Add(Me.BusUsageListView)
        Me.tabPageBusUsage.Controls.Add(Me.Label7)
        Me.tabPageBusUsage.Controls.Add(Me.Label8)
        Me.tabPageBusUsage.Controls.Add(Me.btnMaxBusLoadShortTime)
        Me.tabPageBusUsage.Controls.Add(Me.btnMaxBusLoadLongTime)
        Me.tabPageBusUsage.Controls.Add(Me.pbBusLoadShortTime)
        Me.tabPageBusUsage.Controls.Add(Me.pbBusLoadLongTime)
        Me.tabPageBusUsage.Controls.Add(Me.btnReset)
        Me.tabPageBusUsage.Location = New Point(4, 22)
        Me.tabPageBusUsage.Name = "tabPageBusUsage"
        Me.tabPageBusUsage.Size = New Size(992, 608)
        Me.tabPageBusUsage.Text = "CAN Bus Usage"
        Me.tabPageBusUsage.UseVisualStyleBackColor = True
        'tabPageParsing
        Me.tabPageParsing.Controls.Add(Me.pnlParsing)
        Me.tabPageParsing.Controls.Add(Me.gbTracePlayback)
        Me.tabPageParsing.Location = New Point(4, 22)
        Me.tabPageParsing.Name = "tabPageParsing"
        Me.tabPageParsing.Size = New Size(992, 608)
        Me.tabPageParsing.Text = "Parsing"
        Me.tabPageParsing.UseVisualStyleBackColor = True
        'tabPageISOProgramming
        Me.tabPageISOProgramming.Controls.Add(Me.pnlECUInfo)
        Me.tabPageISOProgramming.Location = New Point(4, 22)
        Me.tabPageISOProgramming.Name = "tabPageISOProgramming"
        Me.tabPageISOProgramming.Size = New Size(992, 608)
        Me.tabPageISOProgramming.Text = "ECU Info"
        Me.tabPageISOProgramming.UseVisualStyleBackColor = True
        'tabPageDM
        Me.tabPageDM.Controls.Add(Me.lvDMECU)
        Me.tabPageDM.Controls.Add(Me.lblActiveDTC)
        Me.tabPageDM.Controls.Add(Me.lvActiveDTCs)
        Me.tabPageDM.Controls.Add(Me.lblInactiveDTC)
        Me.tabPageDM.Controls.Add(Me.lvInactiveDTCs)
        Me.tabPageDM.Location = New Point(4, 22)
        Me.tabPageDM.Name = "tabPageDM"
        Me.tabPageDM.Size = New Size(992, 608)
        Me.tabPageDM.Text = "DM"
        Me.tabPageDM.UseVisualStyleBackColor = True
        'tabPageDebug
        Me.tabPageDebug.Controls.Add(Me.dgvDebug)
        Me.tabPageDebug.Controls.Add(Me.dgvTxMsgScripts)
        Me.tabPageDebug.Location = New Point(4, 22)
        Me.tabPageDebug.Name = "tabPageDebug"
        Me.tabPageDebug.Size = New Size(992, 608)
        Me.tabPageDebug.Text = "Debug"
        Me.tabPageDebug.UseVisualStyleBackColor = True
        'txMsgListView
        Me.txMsgListView.Location = New Point(6, 6)
        Me.txMsgListView.Name = "txMsgListView"
        Me.txMsgListView.Size = New Size(600, 480)
        Me.txMsgListView.View = View.Details
        Me.txMsgListView.FullRowSelect = True
        Me.txMsgListView.UseCompatibleStateImageBehavior = False
        Me.txMsgListView.CheckBoxes = True
        Me.txMsgListView.ShowItemToolTips = True
        Me.txMsgListView.HideSelection = False
        Me.txMsgListView.ContextMenuStrip = Me.cmStrip1
        Me.txMsgListView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.txMsgListView.Columns.AddRange(New ColumnHeader() {Me.msgXMit, Me.msgChannel, Me.msgID, Me.msgLength, Me.msgData, Me.msgInterval, Me.msgDescription})
        'msgXMit
        Me.msgXMit.Name = "msgXMit"
        Me.msgXMit.Text = " "
        Me.msgXMit.Width = 25
        'msgChannel
        Me.msgChannel.Name = "msgChannel"
        Me.msgChannel.Text = "Ch"
        Me.msgChannel.Width = 30
        'msgID
        Me.msgID.Name = "msgID"
        Me.msgID.Text = "ID"
        Me.msgID.Width = 80
        'msgLength
        Me.msgLength.Name = "msgLength"
        Me.msgLength.Text = "DLC"
        Me.msgLength.Width = 40
        'msgData
        Me.msgData.Name = "msgData"
        Me.msgData.Text = "Data"
        Me.msgData.Width = 170
        'msgInterval
        Me.msgInterval.Name = "msgInterval"
        Me.msgInterval.Text = "Interval (s)"
        Me.msgInterval.Width = 70
        'msgDescription
        Me.msgDescription.Name = "msgDescription"
        Me.msgDescription.Text = "Description"
        Me.msgDescription.Width = 160
        'btnAddMsgTx
        Me.btnAddMsgTx.Location = New Point(6, 494)
        Me.btnAddMsgTx.Name = "btnAddMsgTx"
        Me.btnAddMsgTx.Size = New Size(100, 23)
        Me.btnAddMsgTx.Text = "Add Message"
        Me.btnAddMsgTx.UseVisualStyleBackColor = True
        Me.btnAddMsgTx.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'btnClearTxList
        Me.btnClearTxList.Location = New Point(112, 494)
        Me.btnClearTxList.Name = "btnClearTxList"
        Me.btnClearTxList.Size = New Size(100, 23)
        Me.btnClearTxList.Text = "Clear List"
        Me.btnClearTxList.UseVisualStyleBackColor = True
        Me.btnClearTxList.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'cbPauseOrInterval
        Me.cbPauseOrInterval.Location = New Point(222, 497)
        Me.cbPauseOrInterval.Name = "cbPauseOrInterval"
        Me.cbPauseOrInterval.Text = "Send as Sequence"
        Me.cbPauseOrInterval.AutoSize = True
        Me.cbPauseOrInterval.Visible = False
        Me.cbPauseOrInterval.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Me.cbPauseOrInterval.UseVisualStyleBackColor = True
        'cbLoopBackSequence
        Me.cbLoopBackSequence.Location = New Point(352, 497)
        Me.cbLoopBackSequence.Name = "cbLoopBackSequence"
        Me.cbLoopBackSequence.Text = "Loop Sequence"
        Me.cbLoopBackSequence.AutoSize = True
        Me.cbLoopBackSequence.Visible = False
        Me.cbLoopBackSequence.Enabled = False
        Me.cbLoopBackSequence.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Me.cbLoopBackSequence.UseVisualStyleBackColor = True
        'btnSaveScript
        Me.btnSaveScript.Location = New Point(476, 494)
        Me.btnSaveScript.Name = "btnSaveScript"
        Me.btnSaveScript.Size = New Size(130, 23)
        Me.btnSaveScript.Text = "Save List as Script"
        Me.btnSaveScript.UseVisualStyleBackColor = True
        Me.btnSaveScript.Visible = False
        Me.btnSaveScript.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'btnSTXHealthTest
        Me.btnSTXHealthTest.Location = New Point(6, 524)
        Me.btnSTXHealthTest.Name = "btnSTXHealthTest"
        Me.btnSTXHealthTest.Size = New Size(130, 23)
        Me.btnSTXHealthTest.Text = "STX Health Test"
        Me.btnSTXHealthTest.UseVisualStyleBackColor = True
        Me.btnSTXHealthTest.Visible = False
        Me.btnSTXHealthTest.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'txtTxScript
        Me.txtTxScript.Location = New Point(6, 556)
        Me.txtTxScript.Name = "txtTxScript"
        Me.txtTxScript.Size = New Size(600, 20)
        Me.txtTxScript.ReadOnly = True
        Me.txtTxScript.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        'dgvHardwareConnection
        Me.dgvHardwareConnection.Location = New Point(618, 6)
        Me.dgvHardwareConnection.Name = "dgvHardwareConnection"
        Me.dgvHardwareConnection.Size = New Size(366, 130)
        Me.dgvHardwareConnection.AllowUserToAddRows = False
        Me.dgvHardwareConnection.AllowUserToDeleteRows = False
        Me.dgvHardwareConnection.AllowUserToResizeRows = False
        Me.dgvHardwareConnection.RowHeadersVisible = False
        Me.dgvHardwareConnection.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvHardwareConnection.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.dgvHardwareConnection.Columns.AddRange(New DataGridViewColumn() {Me.clmProbeID, Me.clmStatus, Me.clmChNo})
        'clmProbeID
        Me.clmProbeID.Name = "clmProbeID"
        Me.clmProbeID.HeaderText = "CAN Interface"
        Me.clmProbeID.Width = 210
        Me.clmProbeID.ReadOnly = True
        'clmStatus
        Me.clmStatus.Name = "clmStatus"
        Me.clmStatus.HeaderText = "Status"
        Me.clmStatus.Width = 95
        'clmChNo
        Me.clmChNo.Name = "clmChNo"
        Me.clmChNo.HeaderText = "Ch"
        Me.clmChNo.Width = 40
        Me.clmChNo.ReadOnly = True
        'gbPGNRequest
        Me.gbPGNRequest.Location = New Point(618, 142)
        Me.gbPGNRequest.Name = "gbPGNRequest"
        Me.gbPGNRequest.Size = New Size(366, 50)
        Me.gbPGNRequest.Text = "PGN Request"
        Me.gbPGNRequest.Visible = False
        Me.gbPGNRequest.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'lblScript1
        Me.lblScript1.Location = New Point(618, 208)
        Me.lblScript1.Name = "lblScript1"
        Me.lblScript1.Text = "Script 1"
        Me.lblScript1.AutoSize = True
        Me.lblScript1.Visible = False
        Me.lblScript1.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnViewScript1
        Me.btnViewScript1.Location = New Point(828, 204)
        Me.btnViewScript1.Name = "btnViewScript1"
        Me.btnViewScript1.Size = New Size(75, 23)
        Me.btnViewScript1.Text = "Load"
        Me.btnViewScript1.UseVisualStyleBackColor = True
        Me.btnViewScript1.Visible = False
        Me.btnViewScript1.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnTxScript1
        Me.btnTxScript1.Location = New Point(909, 204)
        Me.btnTxScript1.Name = "btnTxScript1"
        Me.btnTxScript1.Size = New Size(75, 23)
        Me.btnTxScript1.Text = "Remove"
        Me.btnTxScript1.UseVisualStyleBackColor = True
        Me.btnTxScript1.Visible = False
        Me.btnTxScript1.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'lblScript2
        Me.lblScript2.Location = New Point(618, 236)
        Me.lblScript2.Name = "lblScript2"
        Me.lblScript2.Text = "Script 2"
        Me.lblScript2.AutoSize = True
        Me.lblScript2.Visible = False
        Me.lblScript2.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnViewScript2
        Me.btnViewScript2.Location = New Point(828, 232)
        Me.btnViewScript2.Name = "btnViewScript2"
        Me.btnViewScript2.Size = New Size(75, 23)
        Me.btnViewScript2.Text = "Load"
        Me.btnViewScript2.UseVisualStyleBackColor = True
        Me.btnViewScript2.Visible = False
        Me.btnViewScript2.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnTxScript2
        Me.btnTxScript2.Location = New Point(909, 232)
        Me.btnTxScript2.Name = "btnTxScript2"
        Me.btnTxScript2.Size = New Size(75, 23)
        Me.btnTxScript2.Text = "Remove"
        Me.btnTxScript2.UseVisualStyleBackColor = True
        Me.btnTxScript2.Visible = False
        Me.btnTxScript2.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'lblScript3
        Me.lblScript3.Location = New Point(618, 264)
        Me.lblScript3.Name = "lblScript3"
        Me.lblScript3.Text = "Script 3"
        Me.lblScript3.AutoSize = True
        Me.lblScript3.Visible = False
        Me.lblScript3.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnViewScript3
        Me.btnViewScript3.Location = New Point(828, 260)
        Me.btnViewScript3.Name = "btnViewScript3"
        Me.btnViewScript3.Size = New Size(75, 23)
        Me.btnViewScript3.Text = "Load"
        Me.btnViewScript3.UseVisualStyleBackColor = True
        Me.btnViewScript3.Visible = False
        Me.btnViewScript3.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnTxScript3
        Me.btnTxScript3.Location = New Point(909, 260)
        Me.btnTxScript3.Name = "btnTxScript3"
        Me.btnTxScript3.Size = New Size(75, 23)
        Me.btnTxScript3.Text = "Remove"
        Me.btnTxScript3.UseVisualStyleBackColor = True
        Me.btnTxScript3.Visible = False
        Me.btnTxScript3.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'lblScript4
        Me.lblScript4.Location = New Point(618, 292)
        Me.lblScript4.Name = "lblScript4"
        Me.lblScript4.Text = "Script 4"
        Me.lblScript4.AutoSize = True
        Me.lblScript4.Visible = False
        Me.lblScript4.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnViewScript4
        Me.btnViewScript4.Location = New Point(828, 288)
        Me.btnViewScript4.Name = "btnViewScript4"
        Me.btnViewScript4.Size = New Size(75, 23)
        Me.btnViewScript4.Text = "Load"
        Me.btnViewScript4.UseVisualStyleBackColor = True
        Me.btnViewScript4.Visible = False
        Me.btnViewScript4.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnTxScript4
        Me.btnTxScript4.Location = New Point(909, 288)
        Me.btnTxScript4.Name = "btnTxScript4"
        Me.btnTxScript4.Size = New Size(75, 23)
        Me.btnTxScript4.Text = "Remove"
        Me.btnTxScript4.UseVisualStyleBackColor = True
        Me.btnTxScript4.Visible = False
        Me.btnTxScript4.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'lblScript5
        Me.lblScript5.Location = New Point(618, 320)
        Me.lblScript5.Name = "lblScript5"
        Me.lblScript5.Text = "Script 5"
        Me.lblScript5.AutoSize = True
        Me.lblScript5.Visible = False
        Me.lblScript5.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnViewScript5
        Me.btnViewScript5.Location = New Point(828, 316)
        Me.btnViewScript5.Name = "btnViewScript5"
        Me.btnViewScript5.Size = New Size(75, 23)
        Me.btnViewScript5.Text = "Load"
        Me.btnViewScript5.UseVisualStyleBackColor = True
        Me.btnViewScript5.Visible = False
        Me.btnViewScript5.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnTxScript5
        Me.btnTxScript5.Location = New Point(909, 316)
        Me.btnTxScript5.Name = "btnTxScript5"
        Me.btnTxScript5.Size = New Size(75, 23)
        Me.btnTxScript5.Text = "Remove"
        Me.btnTxScript5.UseVisualStyleBackColor = True
        Me.btnTxScript5.Visible = False
        Me.btnTxScript5.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'lblScript6
        Me.lblScript6.Location = New Point(618, 348)
        Me.lblScript6.Name = "lblScript6"
        Me.lblScript6.Text = "Script 6"
        Me.lblScript6.AutoSize = True
        Me.lblScript6.Visible = False
        Me.lblScript6.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnViewScript6
        Me.btnViewScript6.Location = New Point(828, 344)
        Me.btnViewScript6.Name = "btnViewScript6"
        Me.btnViewScript6.Size = New Size(75, 23)
        Me.btnViewScript6.Text = "Load"
        Me.btnViewScript6.UseVisualStyleBackColor = True
        Me.btnViewScript6.Visible = False
        Me.btnViewScript6.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnTxScript6
        Me.btnTxScript6.Location = New Point(909, 344)
        Me.btnTxScript6.Name = "btnTxScript6"
        Me.btnTxScript6.Size = New Size(75, 23)
        Me.btnTxScript6.Text = "Remove"
        Me.btnTxScript6.UseVisualStyleBackColor = True
        Me.btnTxScript6.Visible = False
        Me.btnTxScript6.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'lblScript7
        Me.lblScript7.Location = New Point(618, 376)
        Me.lblScript7.Name = "lblScript7"
        Me.lblScript7.Text = "Script 7"
        Me.lblScript7.AutoSize = True
        Me.lblScript7.Visible = False
        Me.lblScript7.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnViewScript7
        Me.btnViewScript7.Location = New Point(828, 372)
        Me.btnViewScript7.Name = "btnViewScript7"
        Me.btnViewScript7.Size = New Size(75, 23)
        Me.btnViewScript7.Text = "Load"
        Me.btnViewScript7.UseVisualStyleBackColor = True
        Me.btnViewScript7.Visible = False
        Me.btnViewScript7.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnTxScript7
        Me.btnTxScript7.Location = New Point(909, 372)
        Me.btnTxScript7.Name = "btnTxScript7"
        Me.btnTxScript7.Size = New Size(75, 23)
        Me.btnTxScript7.Text = "Remove"
        Me.btnTxScript7.UseVisualStyleBackColor = True
        Me.btnTxScript7.Visible = False
        Me.btnTxScript7.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'lblScript8
        Me.lblScript8.Location = New Point(618, 404)
        Me.lblScript8.Name = "lblScript8"
        Me.lblScript8.Text = "Script 8"
        Me.lblScript8.AutoSize = True
        Me.lblScript8.Visible = False
        Me.lblScript8.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnViewScript8
        Me.btnViewScript8.Location = New Point(828, 400)
        Me.btnViewScript8.Name = "btnViewScript8"
        Me.btnViewScript8.Size = New Size(75, 23)
        Me.btnViewScript8.Text = "Load"
        Me.btnViewScript8.UseVisualStyleBackColor = True
        Me.btnViewScript8.Visible = False
        Me.btnViewScript8.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnTxScript8
        Me.btnTxScript8.Location = New Point(909, 400)
        Me.btnTxScript8.Name = "btnTxScript8"
        Me.btnTxScript8.Size = New Size(75, 23)
        Me.btnTxScript8.Text = "Remove"
        Me.btnTxScript8.UseVisualStyleBackColor = True
        Me.btnTxScript8.Visible = False
        Me.btnTxScript8.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'lblScript9
        Me.lblScript9.Location = New Point(618, 432)
        Me.lblScript9.Name = "lblScript9"
        Me.lblScript9.Text = "Script 9"
        Me.lblScript9.AutoSize = True
        Me.lblScript9.Visible = False
        Me.lblScript9.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnViewScript9
        Me.btnViewScript9.Location = New Point(828, 428)
        Me.btnViewScript9.Name = "btnViewScript9"
        Me.btnViewScript9.Size = New Size(75, 23)
        Me.btnViewScript9.Text = "Load"
        Me.btnViewScript9.UseVisualStyleBackColor = True
        Me.btnViewScript9.Visible = False
        Me.btnViewScript9.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnTxScript9
        Me.btnTxScript9.Location = New Point(909, 428)
        Me.btnTxScript9.Name = "btnTxScript9"
        Me.btnTxScript9.Size = New Size(75, 23)
        Me.btnTxScript9.Text = "Remove"
        Me.btnTxScript9.UseVisualStyleBackColor = True
        Me.btnTxScript9.Visible = False
        Me.btnTxScript9.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'btnGenAddClaim
        Me.btnGenAddClaim.Location = New Point(618, 494)
        Me.btnGenAddClaim.Name = "btnGenAddClaim"
        Me.btnGenAddClaim.Size = New Size(118, 23)
        Me.btnGenAddClaim.Text = "Address Claim..."
        Me.btnGenAddClaim.UseVisualStyleBackColor = True
        Me.btnGenAddClaim.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        'btnSPNChangeReq
        Me.btnSPNChangeReq.Location = New Point(742, 494)
        Me.btnSPNChangeReq.Name = "btnSPNChangeReq"
        Me.btnSPNChangeReq.Size = New Size(118, 23)
        Me.btnSPNChangeReq.Text = "SPN Change..."
        Me.btnSPNChangeReq.UseVisualStyleBackColor = True
        Me.btnSPNChangeReq.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        'btnMemAccess
        Me.btnMemAccess.Location = New Point(866, 494)
        Me.btnMemAccess.Name = "btnMemAccess"
        Me.btnMemAccess.Size = New Size(118, 23)
        Me.btnMemAccess.Text = "Memory Access..."
        Me.btnMemAccess.UseVisualStyleBackColor = True
        Me.btnMemAccess.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        'pnlRxMsgs
        Me.pnlRxMsgs.Controls.Add(Me.CanMsgListView)
        Me.pnlRxMsgs.Controls.Add(Me.rxMsgsScrollbar)
        Me.pnlRxMsgs.Controls.Add(Me.ckbx_EnableFiltering)
        Me.pnlRxMsgs.Controls.Add(Me.btnPause)
        Me.pnlRxMsgs.Controls.Add(Me.btnClear)
        Me.pnlRxMsgs.Location = New Point(0, 0)
        Me.pnlRxMsgs.Name = "pnlRxMsgs"
        Me.pnlRxMsgs.Size = New Size(992, 608)
        Me.pnlRxMsgs.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        'CanMsgListView
        Me.CanMsgListView.Location = New Point(3, 3)
        Me.CanMsgListView.Name = "CanMsgListView"
        Me.CanMsgListView.Size = New Size(966, 570)
        Me.CanMsgListView.View = View.Details
        Me.CanMsgListView.FullRowSelect = True
        Me.CanMsgListView.UseCompatibleStateImageBehavior = False
        Me.CanMsgListView.Expandable = True
        Me.CanMsgListView.OwnerDraw = True
        Me.CanMsgListView.HideSelection = False
        Me.CanMsgListView.ContextMenuStrip = Me.cmRxMsgs
        Me.CanMsgListView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.CanMsgListView.Columns.AddRange(New ColumnHeader() {Me.ColumnHeaderChannel, Me.columnHeaderDir, Me.columnPGN, Me.columnDest, Me.columnSrc, Me.ColumnHeaderMsg, Me.ColumnHeaderLength, Me.ColumnHeaderData, Me.ColumnHeaderTime, Me.columnHeaderName})
        'ColumnHeaderChannel
        Me.ColumnHeaderChannel.Name = "ColumnHeaderChannel"
        Me.ColumnHeaderChannel.Text = "Ch"
        Me.ColumnHeaderChannel.Width = 30
        'columnHeaderDir
        Me.columnHeaderDir.Name = "columnHeaderDir"
        Me.columnHeaderDir.Text = "Dir"
        Me.columnHeaderDir.Width = 30
        'columnPGN
        Me.columnPGN.Name = "columnPGN"
        Me.columnPGN.Text = "PGN"
        Me.columnPGN.Width = 50
        'columnDest
        Me.columnDest.Name = "columnDest"
        Me.columnDest.Text = "Dest"
        Me.columnDest.Width = 30
        'columnSrc
        Me.columnSrc.Name = "columnSrc"
        Me.columnSrc.Text = "Src"
        Me.columnSrc.Width = 30
        'ColumnHeaderMsg
        Me.ColumnHeaderMsg.Name = "ColumnHeaderMsg"
        Me.ColumnHeaderMsg.Text = "ID"
        Me.ColumnHeaderMsg.Width = 75
        'ColumnHeaderLength
        Me.ColumnHeaderLength.Name = "ColumnHeaderLength"
        Me.ColumnHeaderLength.Text = "DLC"
        Me.ColumnHeaderLength.Width = 35
        'ColumnHeaderData
        Me.ColumnHeaderData.Name = "ColumnHeaderData"
        Me.ColumnHeaderData.Text = "Data"
        Me.ColumnHeaderData.Width = 170
        'ColumnHeaderTime
        Me.ColumnHeaderTime.Name = "ColumnHeaderTime"
        Me.ColumnHeaderTime.Text = "Time"
        Me.ColumnHeaderTime.Width = 80
        'columnHeaderName
        Me.columnHeaderName.Name = "columnHeaderName"
        Me.columnHeaderName.Text = "Name"
        Me.columnHeaderName.Width = 300
        'rxMsgsScrollbar
        Me.rxMsgsScrollbar.Location = New Point(971, 3)
        Me.rxMsgsScrollbar.Name = "rxMsgsScrollbar"
        Me.rxMsgsScrollbar.Size = New Size(17, 570)
        Me.rxMsgsScrollbar.Visible = False
        Me.rxMsgsScrollbar.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        'ckbx_EnableFiltering
        Me.ckbx_EnableFiltering.Location = New Point(700, 581)
        Me.ckbx_EnableFiltering.Name = "ckbx_EnableFiltering"
        Me.ckbx_EnableFiltering.Text = "Enable Filtering"
        Me.ckbx_EnableFiltering.AutoSize = True
        Me.ckbx_EnableFiltering.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.ckbx_EnableFiltering.UseVisualStyleBackColor = True
        'btnPause
        Me.btnPause.Location = New Point(832, 578)
        Me.btnPause.Name = "btnPause"
        Me.btnPause.Size = New Size(75, 23)
        Me.btnPause.Text = "Pause"
        Me.btnPause.UseVisualStyleBackColor = True
        Me.btnPause.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        'btnClear
        Me.btnClear.Location = New Point(913, 578)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New Size(75, 23)
        Me.btnClear.Text = "Clear"
        Me.btnClear.UseVisualStyleBackColor = True
        Me.btnClear.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        'lbl_PgPriority
        Me.lbl_PgPriority.Location = New Point(10, 8)
        Me.lbl_PgPriority.Name = "lbl_PgPriority"
        Me.lbl_PgPriority.Text = "Priority"
        Me.lbl_PgPriority.AutoSize = True
        'cmbo_PgPriority
        Me.cmbo_PgPriority.Location = New Point(10, 26)
        Me.cmbo_PgPriority.Name = "cmbo_PgPriority"
        Me.cmbo_PgPriority.Size = New Size(56, 21)
        Me.cmbo_PgPriority.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbo_PgPriority.Items.AddRange(New Object() {"X", "0", "1", "2", "3", "4", "5", "6", "7"})
        'lbl_PDUF
        Me.lbl_PDUF.Location = New Point(72, 8)
        Me.lbl_PDUF.Name = "lbl_PDUF"
        Me.lbl_PDUF.Text = "PF"
        Me.lbl_PDUF.AutoSize = True
        'cmbo_PDUF
        Me.cmbo_PDUF.Location = New Point(72, 26)
        Me.cmbo_PDUF.Name = "cmbo_PDUF"
        Me.cmbo_PDUF.Size = New Size(56, 21)
        Me.cmbo_PDUF.DropDownStyle = ComboBoxStyle.DropDownList
        'lbl_PDUS
        Me.lbl_PDUS.Location = New Point(134, 8)
        Me.lbl_PDUS.Name = "lbl_PDUS"
        Me.lbl_PDUS.Text = "PS"
        Me.lbl_PDUS.AutoSize = True
        'cmbo_PDUS
        Me.cmbo_PDUS.Location = New Point(134, 26)
        Me.cmbo_PDUS.Name = "cmbo_PDUS"
        Me.cmbo_PDUS.Size = New Size(56, 21)
        Me.cmbo_PDUS.DropDownStyle = ComboBoxStyle.DropDownList
        'lbl_Source
        Me.lbl_Source.Location = New Point(196, 8)
        Me.lbl_Source.Name = "lbl_Source"
        Me.lbl_Source.Text = "Source"
        Me.lbl_Source.AutoSize = True
        'cmbo_Source
        Me.cmbo_Source.Location = New Point(196, 26)
        Me.cmbo_Source.Name = "cmbo_Source"
        Me.cmbo_Source.Size = New Size(56, 21)
        Me.cmbo_Source.DropDownStyle = ComboBoxStyle.DropDownList
        'lbl_Data0
        Me.lbl_Data0.Location = New Point(258, 8)
        Me.lbl_Data0.Name = "lbl_Data0"
        Me.lbl_Data0.Text = "Data 0"
        Me.lbl_Data0.AutoSize = True
        'cmbo_Data0
        Me.cmbo_Data0.Location = New Point(258, 26)
        Me.cmbo_Data0.Name = "cmbo_Data0"
        Me.cmbo_Data0.Size = New Size(56, 21)
        Me.cmbo_Data0.DropDownStyle = ComboBoxStyle.DropDownList
        'lbl_Data1
        Me.lbl_Data1.Location = New Point(320, 8)
        Me.lbl_Data1.Name = "lbl_Data1"
        Me.lbl_Data1.Text = "Data 1"
        Me.lbl_Data1.AutoSize = True
        'cmbo_Data1
        Me.cmbo_Data1.Location = New Point(320, 26)
        Me.cmbo_Data1.Name = "cmbo_Data1"
        Me.cmbo_Data1.Size = New Size(56, 21)
        Me.cmbo_Data1.DropDownStyle = ComboBoxStyle.DropDownList
        'lbl_Data2
        Me.lbl_Data2.Location = New Point(382, 8)
        Me.lbl_Data2.Name = "lbl_Data2"
        Me.lbl_Data2.Text = "Data 2"
        Me.lbl_Data2.AutoSize = True
        'cmbo_Data2
        Me.cmbo_Data2.Location = New Point(382, 26)
        Me.cmbo_Data2.Name = "cmbo_Data2"
        Me.cmbo_Data2.Size = New Size(56, 21)
        Me.cmbo_Data2.DropDownStyle = ComboBoxStyle.DropDownList
        'lbl_Data3
        Me.lbl_Data3.Location = New Point(444, 8)
        Me.lbl_Data3.Name = "lbl_Data3"
        Me.lbl_Data3.Text = "Data 3"
        Me.lbl_Data3.AutoSize = True
        'cmbo_Data3
        Me.cmbo_Data3.Location = New Point(444, 26)
        Me.cmbo_Data3.Name = "cmbo_Data3"
        Me.cmbo_Data3.Size = New Size(56, 21)
        Me.cmbo_Data3.DropDownStyle = ComboBoxStyle.DropDownList
        'lbl_Data4
        Me.lbl_Data4.Location = New Point(506, 8)
        Me.lbl_Data4.Name = "lbl_Data4"
        Me.lbl_Data4.Text = "Data 4"
        Me.lbl_Data4.AutoSize = True
        'cmbo_Data4
        Me.cmbo_Data4.Location = New Point(506, 26)
        Me.cmbo_Data4.Name = "cmbo_Data4"
        Me.cmbo_Data4.Size = New Size(56, 21)
        Me.cmbo_Data4.DropDownStyle = ComboBoxStyle.DropDownList
        'lbl_Data5
        Me.lbl_Data5.Location = New Point(568, 8)
        Me.lbl_Data5.Name = "lbl_Data5"
        Me.lbl_Data5.Text = "Data 5"
        Me.lbl_Data5.AutoSize = True
        'cmbo_Data5
        Me.cmbo_Data5.Location = New Point(568, 26)
        Me.cmbo_Data5.Name = "cmbo_Data5"
        Me.cmbo_Data5.Size = New Size(56, 21)
        Me.cmbo_Data5.DropDownStyle = ComboBoxStyle.DropDownList
        'lbl_Data6
        Me.lbl_Data6.Location = New Point(630, 8)
        Me.lbl_Data6.Name = "lbl_Data6"
        Me.lbl_Data6.Text = "Data 6"
        Me.lbl_Data6.AutoSize = True
        'cmbo_Data6
        Me.cmbo_Data6.Location = New Point(630, 26)
        Me.cmbo_Data6.Name = "cmbo_Data6"
        Me.cmbo_Data6.Size = New Size(56, 21)
        Me.cmbo_Data6.DropDownStyle = ComboBoxStyle.DropDownList
        'lbl_Data7
        Me.lbl_Data7.Location = New Point(692, 8)
        Me.lbl_Data7.Name = "lbl_Data7"
        Me.lbl_Data7.Text = "Data 7"
        Me.lbl_Data7.AutoSize = True
        'cmbo_Data7
        Me.cmbo_Data7.Location = New Point(692, 26)
        Me.cmbo_Data7.Name = "cmbo_Data7"
        Me.cmbo_Data7.Size = New Size(56, 21)
        Me.cmbo_Data7.DropDownStyle = ComboBoxStyle.DropDownList
        'Label6
        Me.Label6.Location = New Point(754, 8)
        Me.Label6.Name = "Label6"
        Me.Label6.Text = "Channel"
        Me.Label6.AutoSize = True
        'cmbo_Channel
        Me.cmbo_Channel.Location = New Point(754, 26)
        Me.cmbo_Channel.Name = "cmbo_Channel"
        Me.cmbo_Channel.Size = New Size(56, 21)
        Me.cmbo_Channel.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbo_Channel.Items.AddRange(New Object() {"X", "0", "1", "2", "3"})
        'lbl_PGNName
        Me.lbl_PGNName.Location = New Point(816, 8)
        Me.lbl_PGNName.Name = "lbl_PGNName"
        Me.lbl_PGNName.Text = "PGN Name contains"
        Me.lbl_PGNName.AutoSize = True
        'tbox_PGNName
        Me.tbox_PGNName.Location = New Point(816, 26)
        Me.tbox_PGNName.Name = "tbox_PGNName"
        Me.tbox_PGNName.Size = New Size(160, 20)
        'GroupBox4
        Me.GroupBox4.Controls.Add(Me.cklstbx_Filters)
        Me.GroupBox4.Controls.Add(Me.radbut_FilterIn)
        Me.GroupBox4.Controls.Add(Me.radbut_FilterOut)
        Me.GroupBox4.Controls.Add(Me.but_AddFilter)
        Me.GroupBox4.Controls.Add(Me.but_CheckAll)
        Me.GroupBox4.Controls.Add(Me.but_UncheckAll)
        Me.GroupBox4.Controls.Add(Me.but_RemoveChecked)
        Me.GroupBox4.Controls.Add(Me.but_RemoveSelected)
        Me.GroupBox4.Location = New Point(10, 58)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New Size(480, 380)
        Me.GroupBox4.Text = "Filters"
        'cklstbx_Filters
        Me.cklstbx_Filters.Location = New Point(10, 20)
        Me.cklstbx_Filters.Name = "cklstbx_Filters"
        Me.cklstbx_Filters.Size = New Size(460, 274)
        Me.cklstbx_Filters.CheckOnClick = True
        Me.cklstbx_Filters.HorizontalScrollbar = True
        'radbut_FilterIn
        Me.radbut_FilterIn.Location = New Point(10, 300)
        Me.radbut_FilterIn.Name = "radbut_FilterIn"
        Me.radbut_FilterIn.Text = "Show only matching (filter in)"
        Me.radbut_FilterIn.AutoSize = True
        Me.radbut_FilterIn.Checked = True
        Me.radbut_FilterIn.TabStop = True
        Me.radbut_FilterIn.UseVisualStyleBackColor = True
        'radbut_FilterOut
        Me.radbut_FilterOut.Location = New Point(240, 300)
        Me.radbut_FilterOut.Name = "radbut_FilterOut"
        Me.radbut_FilterOut.Text = "Hide matching (filter out)"
        Me.radbut_FilterOut.AutoSize = True
        Me.radbut_FilterOut.UseVisualStyleBackColor = True
        'GroupBox1
        Me.GroupBox1.Controls.Add(Me.cklstbx_Triggers)
        Me.GroupBox1.Controls.Add(Me.radTriggerStart)
        Me.GroupBox1.Controls.Add(Me.radTriggerPause)
        Me.GroupBox1.Controls.Add(Me.btnAddTrigger)
        Me.GroupBox1.Controls.Add(Me.btnCheckAll_Trigger)
        Me.GroupBox1.Controls.Add(Me.btnUncheckAll_Trigger)
        Me.GroupBox1.Controls.Add(Me.btnRemoveChecked_Trigger)
        Me.GroupBox1.Controls.Add(Me.btnRemoveSelected_Trigger)
        Me.GroupBox1.Location = New Point(500, 58)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New Size(480, 380)
        Me.GroupBox1.Text = "Triggers"
        'cklstbx_Triggers
        Me.cklstbx_Triggers.Location = New Point(10, 20)
        Me.cklstbx_Triggers.Name = "cklstbx_Triggers"
        Me.cklstbx_Triggers.Size = New Size(460, 274)
        Me.cklstbx_Triggers.CheckOnClick = True
        Me.cklstbx_Triggers.HorizontalScrollbar = True
        'radTriggerStart
        Me.radTriggerStart.Location = New Point(10, 300)
        Me.radTriggerStart.Name = "radTriggerStart"
        Me.radTriggerStart.Text = "Start display on trigger"
        Me.radTriggerStart.AutoSize = True
        Me.radTriggerStart.UseVisualStyleBackColor = True
        'radTriggerPause
        Me.radTriggerPause.Location = New Point(240, 300)
        Me.radTriggerPause.Name = "radTriggerPause"
        Me.radTriggerPause.Text = "Pause display on trigger"
        Me.radTriggerPause.AutoSize = True
        Me.radTriggerPause.Checked = True
        Me.radTriggerPause.TabStop = True
        Me.radTriggerPause.UseVisualStyleBackColor = True
        'but_AddFilter
        Me.but_AddFilter.Location = New Point(10, 326)
        Me.but_AddFilter.Name = "but_AddFilter"
        Me.but_AddFilter.Size = New Size(148, 23)
        Me.but_AddFilter.Text = "Add"
        Me.but_AddFilter.UseVisualStyleBackColor = True
        'but_CheckAll
        Me.but_CheckAll.Location = New Point(162, 326)
        Me.but_CheckAll.Name = "but_CheckAll"
        Me.but_CheckAll.Size = New Size(148, 23)
        Me.but_CheckAll.Text = "Check All"
        Me.but_CheckAll.UseVisualStyleBackColor = True
        'but_UncheckAll
        Me.but_UncheckAll.Location = New Point(314, 326)
        Me.but_UncheckAll.Name = "but_UncheckAll"
        Me.but_UncheckAll.Size = New Size(148, 23)
        Me.but_UncheckAll.Text = "Uncheck All"
        Me.but_UncheckAll.UseVisualStyleBackColor = True
        'but_RemoveChecked
        Me.but_RemoveChecked.Location = New Point(10, 352)
        Me.but_RemoveChecked.Name = "but_RemoveChecked"
        Me.but_RemoveChecked.Size = New Size(148, 23)
        Me.but_RemoveChecked.Text = "Remove Checked"
        Me.but_RemoveChecked.UseVisualStyleBackColor = True
        'but_RemoveSelected
        Me.but_RemoveSelected.Location = New Point(162, 352)
        Me.but_RemoveSelected.Name = "but_RemoveSelected"
        Me.but_RemoveSelected.Size = New Size(148, 23)
        Me.but_RemoveSelected.Text = "Remove Selected"
        Me.but_RemoveSelected.UseVisualStyleBackColor = True
        'btnAddTrigger
        Me.btnAddTrigger.Location = New Point(10, 326)
        Me.btnAddTrigger.Name = "btnAddTrigger"
        Me.btnAddTrigger.Size = New Size(148, 23)
        Me.btnAddTrigger.Text = "Add"
        Me.btnAddTrigger.UseVisualStyleBackColor = True
        'btnCheckAll_Trigger
        Me.btnCheckAll_Trigger.Location = New Point(162, 326)
        Me.btnCheckAll_Trigger.Name = "btnCheckAll_Trigger"
        Me.btnCheckAll_Trigger.Size = New Size(148, 23)
        Me.btnCheckAll_Trigger.Text = "Check All"
        Me.btnCheckAll_Trigger.UseVisualStyleBackColor = True
        'btnUncheckAll_Trigger
        Me.btnUncheckAll_Trigger.Location = New Point(314, 326)
        Me.btnUncheckAll_Trigger.Name = "btnUncheckAll_Trigger"
        Me.btnUncheckAll_Trigger.Size = New Size(148, 23)
        Me.btnUncheckAll_Trigger.Text = "Uncheck All"
        Me.btnUncheckAll_Trigger.UseVisualStyleBackColor = True
        'btnRemoveChecked_Trigger
        Me.btnRemoveChecked_Trigger.Location = New Point(10, 352)
        Me.btnRemoveChecked_Trigger.Name = "btnRemoveChecked_Trigger"
        Me.btnRemoveChecked_Trigger.Size = New Size(148, 23)
        Me.btnRemoveChecked_Trigger.Text = "Remove Checked"
        Me.btnRemoveChecked_Trigger.UseVisualStyleBackColor = True
        'btnRemoveSelected_Trigger
        Me.btnRemoveSelected_Trigger.Location = New Point(162, 352)
        Me.btnRemoveSelected_Trigger.Name = "btnRemoveSelected_Trigger"
        Me.btnRemoveSelected_Trigger.Size = New Size(148, 23)
        Me.btnRemoveSelected_Trigger.Text = "Remove Selected"
        Me.btnRemoveSelected_Trigger.UseVisualStyleBackColor = True
        'btnSaveRxScript
        Me.btnSaveRxScript.Location = New Point(10, 446)
        Me.btnSaveRxScript.Name = "btnSaveRxScript"
        Me.btnSaveRxScript.Size = New Size(220, 23)
        Me.btnSaveRxScript.Text = "Save Filters/Triggers as Script"
        Me.btnSaveRxScript.UseVisualStyleBackColor = True
        'lblRxScript1
        Me.lblRxScript1.Location = New Point(10, 482)
        Me.lblRxScript1.Name = "lblRxScript1"
        Me.lblRxScript1.Text = "Script 1"
        Me.lblRxScript1.AutoSize = True
        Me.lblRxScript1.Visible = False
        'btnLDRxScript1
        Me.btnLDRxScript1.Location = New Point(120, 477)
        Me.btnLDRxScript1.Name = "btnLDRxScript1"
        Me.btnLDRxScript1.Size = New Size(60, 23)
        Me.btnLDRxScript1.Text = "Load"
        Me.btnLDRxScript1.UseVisualStyleBackColor = True
        Me.btnLDRxScript1.Visible = False
        'btnRemoveRxScript1
        Me.btnRemoveRxScript1.Location = New Point(184, 477)
        Me.btnRemoveRxScript1.Name = "btnRemoveRxScript1"
        Me.btnRemoveRxScript1.Size = New Size(60, 23)
        Me.btnRemoveRxScript1.Text = "Remove"
        Me.btnRemoveRxScript1.UseVisualStyleBackColor = True
        Me.btnRemoveRxScript1.Visible = False
        'lblRxScript2
        Me.lblRxScript2.Location = New Point(255, 482)
        Me.lblRxScript2.Name = "lblRxScript2"
        Me.lblRxScript2.Text = "Script 2"
        Me.lblRxScript2.AutoSize = True
        Me.lblRxScript2.Visible = False
        'btnLDRxScript2
        Me.btnLDRxScript2.Location = New Point(365, 477)
        Me.btnLDRxScript2.Name = "btnLDRxScript2"
        Me.btnLDRxScript2.Size = New Size(60, 23)
        Me.btnLDRxScript2.Text = "Load"
        Me.btnLDRxScript2.UseVisualStyleBackColor = True
        Me.btnLDRxScript2.Visible = False
        'btnRemoveRxScript2
        Me.btnRemoveRxScript2.Location = New Point(429, 477)
        Me.btnRemoveRxScript2.Name = "btnRemoveRxScript2"
        Me.btnRemoveRxScript2.Size = New Size(60, 23)
        Me.btnRemoveRxScript2.Text = "Remove"
        Me.btnRemoveRxScript2.UseVisualStyleBackColor = True
        Me.btnRemoveRxScript2.Visible = False
        'lblRxScript3
        Me.lblRxScript3.Location = New Point(500, 482)
        Me.lblRxScript3.Name = "lblRxScript3"
        Me.lblRxScript3.Text = "Script 3"
        Me.lblRxScript3.AutoSize = True
        Me.lblRxScript3.Visible = False
        'btnLDRxScript3
        Me.btnLDRxScript3.Location = New Point(610, 477)
        Me.btnLDRxScript3.Name = "btnLDRxScript3"
        Me.btnLDRxScript3.Size = New Size(60, 23)
        Me.btnLDRxScript3.Text = "Load"
        Me.btnLDRxScript3.UseVisualStyleBackColor = True
        Me.btnLDRxScript3.Visible = False
        'btnRemoveRxScript3
        Me.btnRemoveRxScript3.Location = New Point(674, 477)
        Me.btnRemoveRxScript3.Name = "btnRemoveRxScript3"
        Me.btnRemoveRxScript3.Size = New Size(60, 23)
        Me.btnRemoveRxScript3.Text = "Remove"
        Me.btnRemoveRxScript3.UseVisualStyleBackColor = True
        Me.btnRemoveRxScript3.Visible = False
        'lblRxScript4
        Me.lblRxScript4.Location = New Point(745, 482)
        Me.lblRxScript4.Name = "lblRxScript4"
        Me.lblRxScript4.Text = "Script 4"
        Me.lblRxScript4.AutoSize = True
        Me.lblRxScript4.Visible = False
        'btnLDRxScript4
        Me.btnLDRxScript4.Location = New Point(855, 477)
        Me.btnLDRxScript4.Name = "btnLDRxScript4"
        Me.btnLDRxScript4.Size = New Size(60, 23)
        Me.btnLDRxScript4.Text = "Load"
        Me.btnLDRxScript4.UseVisualStyleBackColor = True
        Me.btnLDRxScript4.Visible = False
        'btnRemoveRxScript4
        Me.btnRemoveRxScript4.Location = New Point(919, 477)
        Me.btnRemoveRxScript4.Name = "btnRemoveRxScript4"
        Me.btnRemoveRxScript4.Size = New Size(60, 23)
        Me.btnRemoveRxScript4.Text = "Remove"
        Me.btnRemoveRxScript4.UseVisualStyleBackColor = True
        Me.btnRemoveRxScript4.Visible = False
        'gbLogging
        Me.gbLogging.Controls.Add(Me.ckbx_EnableFileLogging)
        Me.gbLogging.Controls.Add(Me.tbox_OutputFileName)
        Me.gbLogging.Controls.Add(Me.but_OutputFileName)
        Me.gbLogging.Location = New Point(10, 516)
        Me.gbLogging.Name = "gbLogging"
        Me.gbLogging.Size = New Size(970, 60)
        Me.gbLogging.Text = "Log to File"
        'ckbx_EnableFileLogging
        Me.ckbx_EnableFileLogging.Location = New Point(10, 25)
        Me.ckbx_EnableFileLogging.Name = "ckbx_EnableFileLogging"
        Me.ckbx_EnableFileLogging.Text = "Enable Logging"
        Me.ckbx_EnableFileLogging.AutoSize = True
        Me.ckbx_EnableFileLogging.UseVisualStyleBackColor = True
        'tbox_OutputFileName
        Me.tbox_OutputFileName.Location = New Point(130, 23)
        Me.tbox_OutputFileName.Name = "tbox_OutputFileName"
        Me.tbox_OutputFileName.Size = New Size(730, 20)
        'but_OutputFileName
        Me.but_OutputFileName.Location = New Point(868, 21)
        Me.but_OutputFileName.Name = "but_OutputFileName"
        Me.but_OutputFileName.Size = New Size(90, 23)
        Me.but_OutputFileName.Text = "Browse..."
        Me.but_OutputFileName.UseVisualStyleBackColor = True
        'lbl_ChannelConnected
        Me.lbl_ChannelConnected.Location = New Point(10, 12)
        Me.lbl_ChannelConnected.Name = "lbl_ChannelConnected"
        Me.lbl_ChannelConnected.Text = "Channel 1 Not Connected"
        Me.lbl_ChannelConnected.AutoSize = True
        'but_ChannelConnected
        Me.but_ChannelConnected.Location = New Point(180, 6)
        Me.but_ChannelConnected.Name = "but_ChannelConnected"
        Me.but_ChannelConnected.Size = New Size(24, 23)
        Me.but_ChannelConnected.Text = ""
        Me.but_ChannelConnected.UseVisualStyleBackColor = True
        'but_ConnectChannel1
        Me.but_ConnectChannel1.Location = New Point(220, 6)
        Me.but_ConnectChannel1.Name = "but_ConnectChannel1"
        Me.but_ConnectChannel1.Size = New Size(100, 23)
        Me.but_ConnectChannel1.Text = "Connect 1"
        Me.but_ConnectChannel1.UseVisualStyleBackColor = True
        'but_ConnectChannel2
        Me.but_ConnectChannel2.Location = New Point(326, 6)
        Me.but_ConnectChannel2.Name = "but_ConnectChannel2"
        Me.but_ConnectChannel2.Size = New Size(100, 23)
        Me.but_ConnectChannel2.Text = "Connect 2"
        Me.but_ConnectChannel2.UseVisualStyleBackColor = True
        'cmbx_HexFile
        Me.cmbx_HexFile.Location = New Point(10, 44)
        Me.cmbx_HexFile.Name = "cmbx_HexFile"
        Me.cmbx_HexFile.Size = New Size(500, 21)
        'but_BrowseHex
        Me.but_BrowseHex.Location = New Point(516, 43)
        Me.but_BrowseHex.Name = "but_BrowseHex"
        Me.but_BrowseHex.Size = New Size(80, 23)
        Me.but_BrowseHex.Text = "Browse..."
        Me.but_BrowseHex.UseVisualStyleBackColor = True
        'btn_HexFileMemUpdate
        Me.btn_HexFileMemUpdate.Location = New Point(602, 43)
        Me.btn_HexFileMemUpdate.Name = "btn_HexFileMemUpdate"
        Me.btn_HexFileMemUpdate.Size = New Size(100, 23)
        Me.btn_HexFileMemUpdate.Text = "Update"
        Me.btn_HexFileMemUpdate.UseVisualStyleBackColor = True
        Me.btn_HexFileMemUpdate.Enabled = False
        'cmbobxTargetECU
        Me.cmbobxTargetECU.Location = New Point(10, 78)
        Me.cmbobxTargetECU.Name = "cmbobxTargetECU"
        Me.cmbobxTargetECU.Size = New Size(160, 21)
        Me.cmbobxTargetECU.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbobxTargetECU.Items.AddRange(New Object() {"Smartrax", "Mickelson Controller"})
        'txtProgramDestAddress
        Me.txtProgramDestAddress.Location = New Point(180, 78)
        Me.txtProgramDestAddress.Name = "txtProgramDestAddress"
        Me.txtProgramDestAddress.Size = New Size(60, 20)
        'lbProgStatus
        Me.lbProgStatus.Location = New Point(10, 112)
        Me.lbProgStatus.Name = "lbProgStatus"
        Me.lbProgStatus.Size = New Size(600, 300)
        Me.lbProgStatus.HorizontalScrollbar = True
        'but_ClearProgStatus
        Me.but_ClearProgStatus.Location = New Point(616, 112)
        Me.but_ClearProgStatus.Name = "but_ClearProgStatus"
        Me.but_ClearProgStatus.Size = New Size(80, 23)
        Me.but_ClearProgStatus.Text = "Clear"
        Me.but_ClearProgStatus.UseVisualStyleBackColor = True
        'grpbx_CalibData
        Me.grpbx_CalibData.Controls.Add(Me.cmbo_CalOp)
        Me.grpbx_CalibData.Controls.Add(Me.lbl_FromTo)
        Me.grpbx_CalibData.Controls.Add(Me.cmbo_CalSrcDest)
        Me.grpbx_CalibData.Controls.Add(Me.cmbo_CalibrationBlocks)
        Me.grpbx_CalibData.Location = New Point(10, 424)
        Me.grpbx_CalibData.Name = "grpbx_CalibData"
        Me.grpbx_CalibData.Size = New Size(600, 56)
        Me.grpbx_CalibData.Text = "Calibration Data"
        Me.grpbx_CalibData.Visible = False
        'cmbo_CalOp
        Me.cmbo_CalOp.Location = New Point(10, 22)
        Me.cmbo_CalOp.Name = "cmbo_CalOp"
        Me.cmbo_CalOp.Size = New Size(80, 21)
        Me.cmbo_CalOp.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbo_CalOp.Items.AddRange(New Object() {"Get", "Send"})
        'lbl_FromTo
        Me.lbl_FromTo.Location = New Point(100, 25)
        Me.lbl_FromTo.Name = "lbl_FromTo"
        Me.lbl_FromTo.Text = "From"
        Me.lbl_FromTo.AutoSize = True
        'cmbo_CalSrcDest
        Me.cmbo_CalSrcDest.Location = New Point(150, 22)
        Me.cmbo_CalSrcDest.Name = "cmbo_CalSrcDest"
        Me.cmbo_CalSrcDest.Size = New Size(120, 21)
        Me.cmbo_CalSrcDest.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbo_CalSrcDest.Items.AddRange(New Object() {"Target ECU", "File"})
        'cmbo_CalibrationBlocks
        Me.cmbo_CalibrationBlocks.Location = New Point(290, 22)
        Me.cmbo_CalibrationBlocks.Name = "cmbo_CalibrationBlocks"
        Me.cmbo_CalibrationBlocks.Size = New Size(60, 21)
        Me.cmbo_CalibrationBlocks.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbo_CalibrationBlocks.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6"})
        'BusUsageListView
        Me.BusUsageListView.Location = New Point(6, 6)
        Me.BusUsageListView.Name = "BusUsageListView"
        Me.BusUsageListView.Size = New Size(978, 520)
        Me.BusUsageListView.View = View.Details
        Me.BusUsageListView.FullRowSelect = True
        Me.BusUsageListView.UseCompatibleStateImageBehavior = False
        Me.BusUsageListView.StateImageList = Me.dbListViewImageList
        Me.BusUsageListView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.BusUsageListView.Columns.AddRange(New ColumnHeader() {Me.msgSource, Me.msgPGN, Me.msgPGNData, Me.msgTimeStamp, Me.msgCount, Me.busUsage})
        'msgSource
        Me.msgSource.Name = "msgSource"
        Me.msgSource.Text = "Source"
        Me.msgSource.Width = 60
        'msgPGN
        Me.msgPGN.Name = "msgPGN"
        Me.msgPGN.Text = "PGN"
        Me.msgPGN.Width = 60
        'msgPGNData
        Me.msgPGNData.Name = "msgPGNData"
        Me.msgPGNData.Text = "Data"
        Me.msgPGNData.Width = 240
        'msgTimeStamp
        Me.msgTimeStamp.Name = "msgTimeStamp"
        Me.msgTimeStamp.Text = "Time"
        Me.msgTimeStamp.Width = 90
        'msgCount
        Me.msgCount.Name = "msgCount"
        Me.msgCount.Text = "Count"
        Me.msgCount.Width = 80
        'busUsage
        Me.busUsage.Name = "busUsage"
        Me.busUsage.Text = "Usage"
        Me.busUsage.Width = 80
        'Label7
        Me.Label7.Location = New Point(6, 542)
        Me.Label7.Name = "Label7"
        Me.Label7.Text = "Bus load"
        Me.Label7.AutoSize = True
        Me.Label7.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'Label8
        Me.Label8.Location = New Point(6, 572)
        Me.Label8.Name = "Label8"
        Me.Label8.Text = "Bus load (30 s)"
        Me.Label8.AutoSize = True
        Me.Label8.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'btnMaxBusLoadShortTime
        Me.btnMaxBusLoadShortTime.Location = New Point(120, 536)
        Me.btnMaxBusLoadShortTime.Name = "btnMaxBusLoadShortTime"
        Me.btnMaxBusLoadShortTime.Size = New Size(3, 26)
        Me.btnMaxBusLoadShortTime.Text = ""
        Me.btnMaxBusLoadShortTime.UseVisualStyleBackColor = True
        Me.btnMaxBusLoadShortTime.BackColor = Color.Red
        Me.btnMaxBusLoadShortTime.FlatStyle = FlatStyle.Flat
        Me.btnMaxBusLoadShortTime.TabStop = False
        Me.btnMaxBusLoadShortTime.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'btnMaxBusLoadLongTime
        Me.btnMaxBusLoadLongTime.Location = New Point(120, 566)
        Me.btnMaxBusLoadLongTime.Name = "btnMaxBusLoadLongTime"
        Me.btnMaxBusLoadLongTime.Size = New Size(3, 26)
        Me.btnMaxBusLoadLongTime.Text = ""
        Me.btnMaxBusLoadLongTime.UseVisualStyleBackColor = True
        Me.btnMaxBusLoadLongTime.BackColor = Color.Red
        Me.btnMaxBusLoadLongTime.FlatStyle = FlatStyle.Flat
        Me.btnMaxBusLoadLongTime.TabStop = False
        Me.btnMaxBusLoadLongTime.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'pbBusLoadShortTime
        Me.pbBusLoadShortTime.Location = New Point(120, 539)
        Me.pbBusLoadShortTime.Name = "pbBusLoadShortTime"
        Me.pbBusLoadShortTime.Size = New Size(400, 20)
        Me.pbBusLoadShortTime.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'pbBusLoadLongTime
        Me.pbBusLoadLongTime.Location = New Point(120, 569)
        Me.pbBusLoadLongTime.Name = "pbBusLoadLongTime"
        Me.pbBusLoadLongTime.Size = New Size(400, 20)
        Me.pbBusLoadLongTime.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'btnReset
        Me.btnReset.Location = New Point(904, 538)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New Size(80, 23)
        Me.btnReset.Text = "Reset"
        Me.btnReset.UseVisualStyleBackColor = True
        Me.btnReset.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        'pnlParsing
        Me.pnlParsing.Controls.Add(Me.parseListView)
        Me.pnlParsing.Controls.Add(Me.btnClearParser)
        Me.pnlParsing.Controls.Add(Me.gbParamAdjust)
        Me.pnlParsing.Location = New Point(0, 0)
        Me.pnlParsing.Name = "pnlParsing"
        Me.pnlParsing.Size = New Size(992, 548)
        Me.pnlParsing.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        'parseListView
        Me.parseListView.Location = New Point(3, 3)
        Me.parseListView.Name = "parseListView"
        Me.parseListView.Size = New Size(780, 510)
        Me.parseListView.View = View.Details
        Me.parseListView.FullRowSelect = True
        Me.parseListView.UseCompatibleStateImageBehavior = False
        Me.parseListView.CheckBoxes = True
        Me.parseListView.HideSelection = False
        Me.parseListView.ContextMenuStrip = Me.rtpContextMenu
        Me.parseListView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.parseListView.Columns.AddRange(New ColumnHeader() {Me.parseLVPGN, Me.parseTS, Me.parseLVName, Me.parseLVValue, Me.parseLVUnits, Me.parseOutString, Me.parseLVFreq})
        'parseLVPGN
        Me.parseLVPGN.Name = "parseLVPGN"
        Me.parseLVPGN.Text = "PGN"
        Me.parseLVPGN.Width = 60
        'parseTS
        Me.parseTS.Name = "parseTS"
        Me.parseTS.Text = "Time"
        Me.parseTS.Width = 80
        'parseLVName
        Me.parseLVName.Name = "parseLVName"
        Me.parseLVName.Text = "Name"
        Me.parseLVName.Width = 220
        'parseLVValue
        Me.parseLVValue.Name = "parseLVValue"
        Me.parseLVValue.Text = "Value"
        Me.parseLVValue.Width = 100
        'parseLVUnits
        Me.parseLVUnits.Name = "parseLVUnits"
        Me.parseLVUnits.Text = "Units"
        Me.parseLVUnits.Width = 70
        'parseOutString
        Me.parseOutString.Name = "parseOutString"
        Me.parseOutString.Text = "State"
        Me.parseOutString.Width = 120
        'parseLVFreq
        Me.parseLVFreq.Name = "parseLVFreq"
        Me.parseLVFreq.Text = "Period (s)"
        Me.parseLVFreq.Width = 80
        'btnClearParser
        Me.btnClearParser.Location = New Point(708, 519)
        Me.btnClearParser.Name = "btnClearParser"
        Me.btnClearParser.Size = New Size(75, 23)
        Me.btnClearParser.Text = "Clear"
        Me.btnClearParser.UseVisualStyleBackColor = True
        Me.btnClearParser.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        'gbParamAdjust
        Me.gbParamAdjust.Controls.Add(Me.txtParamValue)
        Me.gbParamAdjust.Controls.Add(Me.btnSetValue)
        Me.gbParamAdjust.Controls.Add(Me.btnDecrease)
        Me.gbParamAdjust.Controls.Add(Me.btnIncrease)
        Me.gbParamAdjust.Location = New Point(790, 3)
        Me.gbParamAdjust.Name = "gbParamAdjust"
        Me.gbParamAdjust.Size = New Size(196, 90)
        Me.gbParamAdjust.Text = "Parameter"
        Me.gbParamAdjust.Visible = False
        Me.gbParamAdjust.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        'txtParamValue
        Me.txtParamValue.Location = New Point(10, 22)
        Me.txtParamValue.Name = "txtParamValue"
        Me.txtParamValue.Size = New Size(85, 20)
        'btnSetValue
        Me.btnSetValue.Location = New Point(103, 20)
        Me.btnSetValue.Name = "btnSetValue"
        Me.btnSetValue.Size = New Size(85, 23)
        Me.btnSetValue.Text = "Set Value"
        Me.btnSetValue.UseVisualStyleBackColor = True
        'btnDecrease
        Me.btnDecrease.Location = New Point(10, 55)
        Me.btnDecrease.Name = "btnDecrease"
        Me.btnDecrease.Size = New Size(40, 23)
        Me.btnDecrease.Text = "-"
        Me.btnDecrease.UseVisualStyleBackColor = True
        'btnIncrease
        Me.btnIncrease.Location = New Point(56, 55)
        Me.btnIncrease.Name = "btnIncrease"
        Me.btnIncrease.Size = New Size(40, 23)
        Me.btnIncrease.Text = "+"
        Me.btnIncrease.UseVisualStyleBackColor = True
        'gbTracePlayback
        Me.gbTracePlayback.Controls.Add(Me.btnPlay)
        Me.gbTracePlayback.Controls.Add(Me.btnStop)
        Me.gbTracePlayback.Controls.Add(Me.btnStepBackward)
        Me.gbTracePlayback.Controls.Add(Me.btnStepForward)
        Me.gbTracePlayback.Location = New Point(3, 552)
        Me.gbTracePlayback.Name = "gbTracePlayback"
        Me.gbTracePlayback.Size = New Size(330, 52)
        Me.gbTracePlayback.Text = "Trace Playback"
        Me.gbTracePlayback.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'btnPlay
        Me.btnPlay.Location = New Point(10, 20)
        Me.btnPlay.Name = "btnPlay"
        Me.btnPlay.Size = New Size(75, 23)
        Me.btnPlay.Text = "Play"
        Me.btnPlay.UseVisualStyleBackColor = True
        'btnStop
        Me.btnStop.Location = New Point(89, 20)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New Size(75, 23)
        Me.btnStop.Text = "Stop"
        Me.btnStop.UseVisualStyleBackColor = True
        'btnStepBackward
        Me.btnStepBackward.Location = New Point(168, 20)
        Me.btnStepBackward.Name = "btnStepBackward"
        Me.btnStepBackward.Size = New Size(75, 23)
        Me.btnStepBackward.Text = "<<"
        Me.btnStepBackward.UseVisualStyleBackColor = True
        'btnStepForward
        Me.btnStepForward.Location = New Point(247, 20)
        Me.btnStepForward.Name = "btnStepForward"
        Me.btnStepForward.Size = New Size(75, 23)
        Me.btnStepForward.Text = ">>"
        Me.btnStepForward.UseVisualStyleBackColor = True
        'pnlECUInfo
        Me.pnlECUInfo.Controls.Add(Me.ISONodeListView)
        Me.pnlECUInfo.Controls.Add(Me.lblBrowseProgrammingSoftware)
        Me.pnlECUInfo.Controls.Add(Me.txtISOProgrammingFileName)
        Me.pnlECUInfo.Controls.Add(Me.btnBrowseProgrammingFileName)
        Me.pnlECUInfo.Controls.Add(Me.btnRefreshECUList)
        Me.pnlECUInfo.Controls.Add(Me.Label15)
        Me.pnlECUInfo.Controls.Add(Me.txtECUCount)
        Me.pnlECUInfo.Location = New Point(0, 0)
        Me.pnlECUInfo.Name = "pnlECUInfo"
        Me.pnlECUInfo.Size = New Size(992, 608)
        Me.pnlECUInfo.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        'ISONodeListView
        Me.ISONodeListView.Location = New Point(3, 3)
        Me.ISONodeListView.Name = "ISONodeListView"
        Me.ISONodeListView.Size = New Size(982, 555)
        Me.ISONodeListView.View = View.Details
        Me.ISONodeListView.FullRowSelect = True
        Me.ISONodeListView.UseCompatibleStateImageBehavior = False
        Me.ISONodeListView.MultiSelect = False
        Me.ISONodeListView.HideSelection = False
        Me.ISONodeListView.ContextMenuStrip = Me.cmISOProgram
        Me.ISONodeListView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.ISONodeListView.Columns.AddRange(New ColumnHeader() {Me.columnAddress, Me.columnManufacturer, Me.columnFunction, Me.columnPF, Me.columnSN, Me.columnIndustryGroup, Me.columnFuncInst, Me.columnVehicleSystem, Me.columnVSi, Me.columnECUi, Me.columnSftPN, Me.columnSftVersion, Me.columnBootPN, Me.columnBootVersion, Me.columnECUPN, Me.columnECURev, Me.columnECUDesc, Me.columnStatus})
        'columnAddress
        Me.columnAddress.Name = "columnAddress"
        Me.columnAddress.Text = "Address"
        Me.columnAddress.Width = 80
        'columnManufacturer
        Me.columnManufacturer.Name = "columnManufacturer"
        Me.columnManufacturer.Text = "Manufacturer"
        Me.columnManufacturer.Width = 80
        'columnFunction
        Me.columnFunction.Name = "columnFunction"
        Me.columnFunction.Text = "Function"
        Me.columnFunction.Width = 80
        'columnPF
        Me.columnPF.Name = "columnPF"
        Me.columnPF.Text = "Product Family"
        Me.columnPF.Width = 80
        'columnSN
        Me.columnSN.Name = "columnSN"
        Me.columnSN.Text = "ID"
        Me.columnSN.Width = 80
        'columnIndustryGroup
        Me.columnIndustryGroup.Name = "columnIndustryGroup"
        Me.columnIndustryGroup.Text = "Industry Group"
        Me.columnIndustryGroup.Width = 80
        'columnFuncInst
        Me.columnFuncInst.Name = "columnFuncInst"
        Me.columnFuncInst.Text = "Function Instance"
        Me.columnFuncInst.Width = 80
        'columnVehicleSystem
        Me.columnVehicleSystem.Name = "columnVehicleSystem"
        Me.columnVehicleSystem.Text = "Vehicle System"
        Me.columnVehicleSystem.Width = 80
        'columnVSi
        Me.columnVSi.Name = "columnVSi"
        Me.columnVSi.Text = "Vehicle System Instance"
        Me.columnVSi.Width = 80
        'columnECUi
        Me.columnECUi.Name = "columnECUi"
        Me.columnECUi.Text = "ECU Instance"
        Me.columnECUi.Width = 80
        'columnSftPN
        Me.columnSftPN.Name = "columnSftPN"
        Me.columnSftPN.Text = "Software P/N"
        Me.columnSftPN.Width = 80
        'columnSftVersion
        Me.columnSftVersion.Name = "columnSftVersion"
        Me.columnSftVersion.Text = "Software Version"
        Me.columnSftVersion.Width = 80
        'columnBootPN
        Me.columnBootPN.Name = "columnBootPN"
        Me.columnBootPN.Text = "Boot P/N"
        Me.columnBootPN.Width = 80
        'columnBootVersion
        Me.columnBootVersion.Name = "columnBootVersion"
        Me.columnBootVersion.Text = "Boot Version"
        Me.columnBootVersion.Width = 80
        'columnECUPN
        Me.columnECUPN.Name = "columnECUPN"
        Me.columnECUPN.Text = "ECU P/N"
        Me.columnECUPN.Width = 80
        'columnECURev
        Me.columnECURev.Name = "columnECURev"
        Me.columnECURev.Text = "ECU Rev"
        Me.columnECURev.Width = 80
        'columnECUDesc
        Me.columnECUDesc.Name = "columnECUDesc"
        Me.columnECUDesc.Text = "ECU Description"
        Me.columnECUDesc.Width = 80
        'columnStatus
        Me.columnStatus.Name = "columnStatus"
        Me.columnStatus.Text = "Status"
        Me.columnStatus.Width = 80
        'lblBrowseProgrammingSoftware
        Me.lblBrowseProgrammingSoftware.Location = New Point(3, 572)
        Me.lblBrowseProgrammingSoftware.Name = "lblBrowseProgrammingSoftware"
        Me.lblBrowseProgrammingSoftware.Text = "Programming file:"
        Me.lblBrowseProgrammingSoftware.AutoSize = True
        Me.lblBrowseProgrammingSoftware.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'txtISOProgrammingFileName
        Me.txtISOProgrammingFileName.Location = New Point(100, 569)
        Me.txtISOProgrammingFileName.Name = "txtISOProgrammingFileName"
        Me.txtISOProgrammingFileName.Size = New Size(400, 20)
        Me.txtISOProgrammingFileName.ReadOnly = True
        Me.txtISOProgrammingFileName.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'btnBrowseProgrammingFileName
        Me.btnBrowseProgrammingFileName.Location = New Point(506, 568)
        Me.btnBrowseProgrammingFileName.Name = "btnBrowseProgrammingFileName"
        Me.btnBrowseProgrammingFileName.Size = New Size(75, 23)
        Me.btnBrowseProgrammingFileName.Text = "Browse..."
        Me.btnBrowseProgrammingFileName.UseVisualStyleBackColor = True
        Me.btnBrowseProgrammingFileName.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'btnRefreshECUList
        Me.btnRefreshECUList.Location = New Point(587, 564)
        Me.btnRefreshECUList.Name = "btnRefreshECUList"
        Me.btnRefreshECUList.Size = New Size(110, 23)
        Me.btnRefreshECUList.Text = "Refresh ECU List"
        Me.btnRefreshECUList.UseVisualStyleBackColor = True
        Me.btnRefreshECUList.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        'Label15
        Me.Label15.Location = New Point(830, 572)
        Me.Label15.Name = "Label15"
        Me.Label15.Text = "ECU count:"
        Me.Label15.AutoSize = True
        Me.Label15.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        'txtECUCount
        Me.txtECUCount.Location = New Point(900, 569)
        Me.txtECUCount.Name = "txtECUCount"
        Me.txtECUCount.Size = New Size(43, 20)
        Me.txtECUCount.ReadOnly = True
        Me.txtECUCount.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        'lvDMECU
        Me.lvDMECU.Location = New Point(6, 6)
        Me.lvDMECU.Name = "lvDMECU"
        Me.lvDMECU.Size = New Size(300, 594)
        Me.lvDMECU.View = View.Details
        Me.lvDMECU.FullRowSelect = True
        Me.lvDMECU.UseCompatibleStateImageBehavior = False
        Me.lvDMECU.MultiSelect = False
        Me.lvDMECU.HideSelection = False
        Me.lvDMECU.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Me.lvDMECU.Columns.AddRange(New ColumnHeader() {Me.ColumnHeader4, Me.ColumnHeader7, Me.ColumnHeader8})
        'ColumnHeader4
        Me.ColumnHeader4.Name = "ColumnHeader4"
        Me.ColumnHeader4.Text = "Address"
        Me.ColumnHeader4.Width = 60
        'ColumnHeader7
        Me.ColumnHeader7.Name = "ColumnHeader7"
        Me.ColumnHeader7.Text = "Function"
        Me.ColumnHeader7.Width = 70
        'ColumnHeader8
        Me.ColumnHeader8.Name = "ColumnHeader8"
        Me.ColumnHeader8.Text = "Description"
        Me.ColumnHeader8.Width = 160
        'lblActiveDTC
        Me.lblActiveDTC.Location = New Point(314, 10)
        Me.lblActiveDTC.Name = "lblActiveDTC"
        Me.lblActiveDTC.Text = "ACTIVE DTC"
        Me.lblActiveDTC.AutoSize = True
        'lvActiveDTCs
        Me.lvActiveDTCs.Location = New Point(340, 6)
        Me.lvActiveDTCs.Name = "lvActiveDTCs"
        Me.lvActiveDTCs.Size = New Size(644, 290)
        Me.lvActiveDTCs.View = View.Details
        Me.lvActiveDTCs.FullRowSelect = True
        Me.lvActiveDTCs.UseCompatibleStateImageBehavior = False
        Me.lvActiveDTCs.ContextMenuStrip = Me.cmDTCMenuStrip
        Me.lvActiveDTCs.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.lvActiveDTCs.Columns.AddRange(New ColumnHeader() {Me.clmSPN, Me.clmFMI, Me.clmCount, Me.clmTimeStamp, Me.clmDescription})
        'clmSPN
        Me.clmSPN.Name = "clmSPN"
        Me.clmSPN.Text = "SPN"
        Me.clmSPN.Width = 70
        'clmFMI
        Me.clmFMI.Name = "clmFMI"
        Me.clmFMI.Text = "FMI"
        Me.clmFMI.Width = 50
        'clmCount
        Me.clmCount.Name = "clmCount"
        Me.clmCount.Text = "Count"
        Me.clmCount.Width = 60
        'clmTimeStamp
        Me.clmTimeStamp.Name = "clmTimeStamp"
        Me.clmTimeStamp.Text = "Time"
        Me.clmTimeStamp.Width = 100
        'clmDescription
        Me.clmDescription.Name = "clmDescription"
        Me.clmDescription.Text = "Description"
        Me.clmDescription.Width = 340
        'lblInactiveDTC
        Me.lblInactiveDTC.Location = New Point(314, 310)
        Me.lblInactiveDTC.Name = "lblInactiveDTC"
        Me.lblInactiveDTC.Text = "PREVIOUS DTC"
        Me.lblInactiveDTC.AutoSize = True
        'lvInactiveDTCs
        Me.lvInactiveDTCs.Location = New Point(340, 306)
        Me.lvInactiveDTCs.Name = "lvInactiveDTCs"
        Me.lvInactiveDTCs.Size = New Size(644, 294)
        Me.lvInactiveDTCs.View = View.Details
        Me.lvInactiveDTCs.FullRowSelect = True
        Me.lvInactiveDTCs.UseCompatibleStateImageBehavior = False
        Me.lvInactiveDTCs.ContextMenuStrip = Me.cmDTCMenuStrip
        Me.lvInactiveDTCs.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.lvInactiveDTCs.Columns.AddRange(New ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader5, Me.ColumnHeader6})
        'ColumnHeader1
        Me.ColumnHeader1.Name = "ColumnHeader1"
        Me.ColumnHeader1.Text = "SPN"
        Me.ColumnHeader1.Width = 70
        'ColumnHeader2
        Me.ColumnHeader2.Name = "ColumnHeader2"
        Me.ColumnHeader2.Text = "FMI"
        Me.ColumnHeader2.Width = 50
        'ColumnHeader3
        Me.ColumnHeader3.Name = "ColumnHeader3"
        Me.ColumnHeader3.Text = "Count"
        Me.ColumnHeader3.Width = 60
        'ColumnHeader5
        Me.ColumnHeader5.Name = "ColumnHeader5"
        Me.ColumnHeader5.Text = "Time"
        Me.ColumnHeader5.Width = 100
        'ColumnHeader6
        Me.ColumnHeader6.Name = "ColumnHeader6"
        Me.ColumnHeader6.Text = "Description"
        Me.ColumnHeader6.Width = 340
        'dgvDebug
        Me.dgvDebug.Location = New Point(6, 6)
        Me.dgvDebug.Name = "dgvDebug"
        Me.dgvDebug.Size = New Size(978, 150)
        Me.dgvDebug.AllowUserToAddRows = False
        Me.dgvDebug.AllowUserToDeleteRows = False
        Me.dgvDebug.RowHeadersVisible = False
        Me.dgvDebug.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvDebug.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.dgvDebug.Columns.AddRange(New DataGridViewColumn() {Me.clmCheckBox, Me.clmDebugItem, Me.clmFileLocation, Me.clmBrowse})
        'clmCheckBox
        Me.clmCheckBox.Name = "clmCheckBox"
        Me.clmCheckBox.HeaderText = "Log"
        Me.clmCheckBox.Width = 40
        'clmDebugItem
        Me.clmDebugItem.Name = "clmDebugItem"
        Me.clmDebugItem.HeaderText = "Debug Item"
        Me.clmDebugItem.Width = 150
        'clmFileLocation
        Me.clmFileLocation.Name = "clmFileLocation"
        Me.clmFileLocation.HeaderText = "File"
        Me.clmFileLocation.Width = 600
        'clmBrowse
        Me.clmBrowse.Name = "clmBrowse"
        Me.clmBrowse.HeaderText = ""
        Me.clmBrowse.Width = 80
        'dgvTxMsgScripts
        Me.dgvTxMsgScripts.Location = New Point(6, 166)
        Me.dgvTxMsgScripts.Name = "dgvTxMsgScripts"
        Me.dgvTxMsgScripts.Size = New Size(600, 300)
        Me.dgvTxMsgScripts.AllowUserToAddRows = False
        Me.dgvTxMsgScripts.RowHeadersVisible = False
        Me.dgvTxMsgScripts.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvTxMsgScripts.Columns.AddRange(New DataGridViewColumn() {Me.clmLoadScript, Me.clmRemoveScript, Me.clmLabel})
        'clmLoadScript
        Me.clmLoadScript.Name = "clmLoadScript"
        Me.clmLoadScript.HeaderText = "Load"
        Me.clmLoadScript.Width = 70
        'clmRemoveScript
        Me.clmRemoveScript.Name = "clmRemoveScript"
        Me.clmRemoveScript.HeaderText = "Remove"
        Me.clmRemoveScript.Width = 70
        'clmLabel
        Me.clmLabel.Name = "clmLabel"
        Me.clmLabel.HeaderText = "Label"
        Me.clmLabel.Width = 400
        'tabControlAdvancedUser
        Me.tabControlAdvancedUser.Controls.Add(Me.tabPageTxMsgs)
        Me.tabControlAdvancedUser.Controls.Add(Me.tabPageRxMsgs)
        Me.tabControlAdvancedUser.Controls.Add(Me.tabPageFilters)
        Me.tabControlAdvancedUser.Controls.Add(Me.tabPageUpdating)
        Me.tabControlAdvancedUser.Controls.Add(Me.tabPageBusUsage)
        Me.tabControlAdvancedUser.Controls.Add(Me.tabPageParsing)
        Me.tabControlAdvancedUser.Controls.Add(Me.tabPageISOProgramming)
        Me.tabControlAdvancedUser.Controls.Add(Me.tabPageDM)
        Me.tabControlAdvancedUser.Controls.Add(Me.tabPageDebug)
        Me.tabControlAdvancedUser.Location = New Point(0, 24)
        Me.tabControlAdvancedUser.Name = "tabControlAdvancedUser"
        Me.tabControlAdvancedUser.Size = New Size(1000, 634)
        Me.tabControlAdvancedUser.Dock = DockStyle.Fill
        Me.tabControlAdvancedUser.ContextMenuStrip = Me.cmTabMenu
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(1000, 680)
        Me.Controls.Add(Me.tabControlAdvancedUser)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MainMenu)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MainMenu
        Me.MinimumSize = New Size(400, 300)
        Me.Name = "MainForm"
        Me.StartPosition = FormStartPosition.Manual
        Me.Text = "Raven Service Tool"
        CType(Me.dgvHardwareConnection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvDebug, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvTxMsgScripts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlECUInfo.ResumeLayout(False)
        Me.pnlECUInfo.PerformLayout()
        Me.gbTracePlayback.ResumeLayout(False)
        Me.gbTracePlayback.PerformLayout()
        Me.gbParamAdjust.ResumeLayout(False)
        Me.gbParamAdjust.PerformLayout()
        Me.pnlParsing.ResumeLayout(False)
        Me.pnlParsing.PerformLayout()
        Me.grpbx_CalibData.ResumeLayout(False)
        Me.grpbx_CalibData.PerformLayout()
        Me.gbLogging.ResumeLayout(False)
        Me.gbLogging.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.pnlRxMsgs.ResumeLayout(False)
        Me.pnlRxMsgs.PerformLayout()
        Me.gbPGNRequest.ResumeLayout(False)
        Me.gbPGNRequest.PerformLayout()
        Me.tabPageDebug.ResumeLayout(False)
        Me.tabPageDebug.PerformLayout()
        Me.tabPageDM.ResumeLayout(False)
        Me.tabPageDM.PerformLayout()
        Me.tabPageISOProgramming.ResumeLayout(False)
        Me.tabPageISOProgramming.PerformLayout()
        Me.tabPageParsing.ResumeLayout(False)
        Me.tabPageParsing.PerformLayout()
        Me.tabPageBusUsage.ResumeLayout(False)
        Me.tabPageBusUsage.PerformLayout()
        Me.tabPageUpdating.ResumeLayout(False)
        Me.tabPageUpdating.PerformLayout()
        Me.tabPageFilters.ResumeLayout(False)
        Me.tabPageFilters.PerformLayout()
        Me.tabPageRxMsgs.ResumeLayout(False)
        Me.tabPageRxMsgs.PerformLayout()
        Me.tabPageTxMsgs.ResumeLayout(False)
        Me.tabPageTxMsgs.PerformLayout()
        Me.tabControlAdvancedUser.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.MainMenu.ResumeLayout(False)
        Me.MainMenu.PerformLayout()
        Me.cmDTCMenuStrip.ResumeLayout(False)
        Me.cmTabMenu.ResumeLayout(False)
        Me.cmISOProgram.ResumeLayout(False)
        Me.rtpContextMenu.ResumeLayout(False)
        Me.cmRxMsgs.ResumeLayout(False)
        Me.cmStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
