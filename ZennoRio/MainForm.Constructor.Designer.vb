Partial Class MainForm
    Inherits System.Windows.Forms.Form

    Public Sub New()
        SCRIPT_FILE_VERSION = "6"
        SPECIALS_FILE_VERSION = "1"
        J1939INFO_FILE_VERSION = "1"
        mainFormWindowConfig = New MainForm.WindowConfiguration()
        rxMsgsWindowConfig = New MainForm.WindowConfiguration()
        parsingMsgsWindowConfig = New MainForm.WindowConfiguration()
        ecuInfoMsgsWindowConfig = New MainForm.WindowConfiguration()
        txScriptMsgArray = New LongCanMsgLib.LongCANMsg(8)() {}
        txScriptValid = New Boolean(8) {}
        txScriptName = New String(8) {}
        txScriptRunAsSequence = New Boolean(8) {}
        txScriptLoopBack = New Boolean(8) {}
        toolTip1 = New System.Windows.Forms.ToolTip()
        rxScriptFilterArray = New String(9)() {}
        rxScriptTriggerArray = New String(9)() {}
        rxScriptValid = New Boolean(9) {}
        rxScriptName = New String(9) {}
        busLoadMutex = New System.Threading.Mutex()
        txMutex = New System.Threading.Mutex()
        writeFileMutex = New System.Threading.Mutex()
        updateECUStatusTmr = New System.Timers.Timer()
        timeTick = 0
        CanMsgListViewSortColumn = 0
        ECUInfoListViewSortColumn = 0
        ParsingListViewSortColumn = 0
        BusUsageListViewSortColumn = 0
        filePlaybackActive = False
        fPlaybackAutoPlay = False
        fPlaybackMsgList = New System.Collections.Generic.List(Of LongCanMsgLib.LongCANMsg)()
        filt_combos = New System.Collections.Generic.List(Of System.Windows.Forms.ComboBox)()
        rxMsgList = New System.Collections.Generic.List(Of LongCanMsgLib.LongCANMsg)()
        mSourceAddress = New MainForm.sourceAddressMessageStruct(255) {}
        addressTable = New System.Collections.Hashtable()
        addressTableMirror = New System.Collections.Hashtable()
        my_HexFile = New System.Collections.Generic.List(Of String)()
        automationInstance = New AutomationScriptClass(Nothing)
        displayMsgs = New System.Collections.Concurrent.BlockingCollection(Of LongCanMsgLib.LongCANMsg)()
        txMsgCollection = New System.Collections.Concurrent.BlockingCollection(Of LongCanMsgLib.LongCANMsg)()
        txMsgObj = New TxMsgClass()
        canErrorCount = 0
        diagnosticLogDirectory = Nothing
        m_dwMsgCount = 0
        FormList = New System.Collections.Generic.List(Of Graphing.MovingLinePlotForm)()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents dgvHardwareConnection As System.Windows.Forms.DataGridView
    Friend WithEvents tabPageDebug As System.Windows.Forms.TabPage
    Friend WithEvents gbDebugSettings As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents dgvDebug As System.Windows.Forms.DataGridView
    Friend WithEvents clmCheckBox As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents clmDebugItem As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmFileLocation As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmBrowse As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents RunAutomationScriptToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbo_Channel As System.Windows.Forms.ComboBox
    Friend WithEvents clmProbeID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmStatus As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents clmChNo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ReleaseNotesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MyNAMEToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewCurrentToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UDPParsingPassthroughToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UDPCANPassthroughToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents rxMsgsScrollbar As System.Windows.Forms.VScrollBar
    Friend WithEvents ProgramALLToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtECUCount As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents SendECUInfoRequestsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SendPropECUCalRequestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MaximumNumberOfMessagesInMemoryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtMaxNumOfRxMsgs As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents columnBootPN As System.Windows.Forms.ColumnHeader
    Friend WithEvents columnBootVersion As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnRefreshECUList As System.Windows.Forms.Button
    Friend WithEvents HardwareInfoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SendSftIDReqToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SendECUIDReqToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GetECUMetricsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuItem1MBaud As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SetAddressToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AdvancedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EngineRunningWarningToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RunScriptToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SendPropRequestsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents clmLoadScript As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents clmRemoveScript As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents clmLabel As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents msgDescription As System.Windows.Forms.ColumnHeader
End Class
