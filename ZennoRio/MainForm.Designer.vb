Partial Class MainForm
    Inherits System.Windows.Forms.Form

    Friend Shared xMitMsgDef As New LongCanMsgLib.LongCANMsg(1785, Nothing, LongCanMsgLib.LongCANMsg.IDTypeEnum.Extended)

    Public WithEvents automationInstance As AutomationScriptClass
    Friend WithEvents tabControlAdvancedUser As System.Windows.Forms.TabControl
    Friend WithEvents tabPageTxMsgs As System.Windows.Forms.TabPage
    Friend WithEvents tabPageRxMsgs As System.Windows.Forms.TabPage
    Friend WithEvents ColumnHeaderChannel As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeaderMsg As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeaderLength As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeaderData As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeaderTime As System.Windows.Forms.ColumnHeader
    Friend WithEvents tabPageFilters As System.Windows.Forms.TabPage

    Friend WithEvents cmbo_Data0 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbo_Data7 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbo_Data6 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbo_Data5 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbo_Data4 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbo_Data3 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbo_Data2 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbo_Data1 As System.Windows.Forms.ComboBox
    Friend WithEvents but_AddFilter As System.Windows.Forms.Button
    Friend WithEvents cmbo_Source As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_Source As System.Windows.Forms.Label
    Friend WithEvents lbl_Data7 As System.Windows.Forms.Label
    Friend WithEvents lbl_Data6 As System.Windows.Forms.Label
    Friend WithEvents lbl_Data5 As System.Windows.Forms.Label
    Friend WithEvents lbl_Data4 As System.Windows.Forms.Label
    Friend WithEvents lbl_Data3 As System.Windows.Forms.Label
    Friend WithEvents lbl_Data2 As System.Windows.Forms.Label
    Friend WithEvents lbl_Data1 As System.Windows.Forms.Label
    Friend WithEvents lbl_Data0 As System.Windows.Forms.Label
    Friend WithEvents lbl_PgPriority As System.Windows.Forms.Label
    Friend WithEvents cmbo_PgPriority As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_PDUF As System.Windows.Forms.Label
    Friend WithEvents cmbo_PDUF As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_PDUS As System.Windows.Forms.Label
    Friend WithEvents cmbo_PDUS As System.Windows.Forms.ComboBox
    Friend WithEvents radbut_FilterOut As System.Windows.Forms.RadioButton
    Friend WithEvents radbut_FilterIn As System.Windows.Forms.RadioButton
    Friend WithEvents ckbx_EnableFiltering As System.Windows.Forms.CheckBox
    Friend WithEvents tabPageUpdating As System.Windows.Forms.TabPage
    Friend WithEvents btnAddMsgTx As System.Windows.Forms.Button
    Friend WithEvents btnPause As System.Windows.Forms.Button
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents btnUncheckAll_Trigger As System.Windows.Forms.Button
    Friend WithEvents btnCheckAll_Trigger As System.Windows.Forms.Button
    Friend WithEvents btnRemoveChecked_Trigger As System.Windows.Forms.Button
    Friend WithEvents btnRemoveSelected_Trigger As System.Windows.Forms.Button
    Friend WithEvents cklstbx_Triggers As System.Windows.Forms.CheckedListBox
    Friend WithEvents btnAddTrigger As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents tabPageBusUsage As System.Windows.Forms.TabPage
    Friend WithEvents msgSource As System.Windows.Forms.ColumnHeader
    Friend WithEvents msgCount As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents busUsage As System.Windows.Forms.ColumnHeader
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents msgPGN As System.Windows.Forms.ColumnHeader
    Friend WithEvents txMsgListView As System.Windows.Forms.ListView
    Friend WithEvents msgID As System.Windows.Forms.ColumnHeader
    Friend WithEvents msgLength As System.Windows.Forms.ColumnHeader
    Friend WithEvents msgData As System.Windows.Forms.ColumnHeader
End Class
