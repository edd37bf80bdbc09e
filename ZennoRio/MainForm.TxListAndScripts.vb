' Manages the transmit side of the main form: a list view of CAN messages to send, nine script
' slots that store and restore snapshots of that list, and the script file that holds those slots
' on disk. Each change to the list view (check, delete, edit, clear, load from a slot) goes
' through UpdateTxMsgList, which rebuilds a list of messages with their timing and hands it, along
' with a transmit mode, to txMsgObj. Script slots live in parallel arrays indexed 0 to 8
' (messages, valid flag, name, sequence flag, loop flag), while buttons and labels show them
' numbered 1 to 9. SetTxDisplayControls shows or hides each slot's controls, and SaveScript
' rewrites the whole file from every valid slot. The remaining handlers load a hex file for
' programming, open moving line plots on their own threads for rows of the parse list view, keep
' one plot colour checked, and copy text from the CAN message list view.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Imports System.Runtime.CompilerServices
Imports CANInterfaceLib
Imports DBListView
Imports LongCanMsgLib
Imports RavenVBJ1939Stack

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Rebuilds the transmit list from the list view and passes it to txMsgObj with a mode taken
    ''' from the two checkboxes. In the independent mode only checked rows are sent. In both
    ''' dependent modes every row is sent in list order, but only when the first row is checked.
    ''' Otherwise the list stays empty and an empty list is still passed on.
    ''' </summary>
    Private Sub UpdateTxMsgList()
        Dim txMsgList As New List(Of TxMsgClass.txMessageArrayStruct)
        Dim txMsg As TxMsgClass.txMessageArrayStruct
        Dim txObj As LongCANMsg

        txMsgObj.TxMsgs = txMsgList
        Dim txType As TxMsgClass.MsgTxTypeEnum
        ' Pause and Loop both checked gives CYCLIC_DEPENDANT, and Pause alone gives
        ' NON_CYCLIC_DEPENDANT. Loop alone falls through to CYCLIC_INDEPENDANT, so the Loop box
        ' has an effect only together with Pause.
        If Me.cbPauseOrInterval.Checked And Me.cbLoopBackSequence.Checked Then
            txType = TxMsgClass.MsgTxTypeEnum.CYCLIC_DEPENDANT
        ElseIf Me.cbPauseOrInterval.Checked Then
            txType = TxMsgClass.MsgTxTypeEnum.NON_CYCLIC_DEPENDANT
        Else
            txType = TxMsgClass.MsgTxTypeEnum.CYCLIC_INDEPENDANT
        End If
        If txType = TxMsgClass.MsgTxTypeEnum.CYCLIC_INDEPENDANT Then
            For i As Integer = 0 To Me.txMsgListView.Items.Count - 1
                If Me.txMsgListView.Items(i).Checked = True Then

                    ' Each sent entry is a new LongCANMsg filled from the row's Tag through
                    ' CopyMsg, so the list passed on holds its own objects, not the Tag objects
                    ' themselves.
                    txObj = New LongCANMsg(1785)
                    LongCANMsg.CopyMsg(txObj, CType(txMsgListView.Items(i).Tag, LongCANMsg))
                    txMsg = New TxMsgClass.txMessageArrayStruct
                    txMsg.txMsg = txObj
                    ' The delay is m_dblTime scaled by 1000 and rounded by CInt, so a time of 0.25
                    ' gives a deltaTime of 250.
                    txMsg.deltaTime = CInt(txObj.m_dblTime * 1000)
                    txMsgList.Add(txMsg)
                End If
            Next
        Else
            ' In the dependent modes the first row's checkbox acts as the switch for the whole
            ' sequence, and the other rows' checkboxes are ignored.
            If (txMsgListView.Items.Count > 0) Then
                'check if first box is checked
                If (txMsgListView.Items(0).Checked = True) Then
                    For i As Integer = 0 To Me.txMsgListView.Items.Count - 1
                        txObj = New LongCANMsg(1785)
                        LongCANMsg.CopyMsg(txObj, CType(txMsgListView.Items(i).Tag, LongCANMsg))
                        txMsg = New TxMsgClass.txMessageArrayStruct
                        txMsg.txMsg = txObj
                        txMsg.deltaTime = CInt(txObj.m_dblTime * 1000)
                        txMsgList.Add(txMsg)
                    Next
                End If
            End If
        End If
        ' The mode is passed even when the list is empty, which happens after a clear or when no
        ' row qualifies.
        txMsgObj.UpdateMessageList(txMsgList, txType)
    End Sub


    'listview for CANMSG that are to be transmitted. 
    Private Sub txMsgListView_ItemChecked(ByVal sender As Object, ByVal e As ItemCheckedEventArgs) Handles txMsgListView.ItemChecked
        ' Every check or uncheck rebuilds and resends the complete list, not just the row that
        ' changed.
        UpdateTxMsgList()
    End Sub

    ''' <summary>
    ''' Although named for MouseClick, this handles MouseDown and reads the static
    ''' Control.MouseButtons instead of the event data. The context strip is enabled only when a
    ''' right button press lands on a row.
    ''' </summary>
    Private Sub txMsgListView_MouseClick(ByVal sender As Object, ByVal e As EventArgs) Handles txMsgListView.MouseDown

        If MouseButtons = Windows.Forms.MouseButtons.Right Then
            Dim myPoint As Point = txMsgListView.PointToClient(Cursor.Position)
            If Not IsNothing(myPoint) Then
                Dim clickedItem As ListViewItem = txMsgListView.GetItemAt(myPoint.X, myPoint.Y)
                If Not IsNothing(clickedItem) Then
                    ' item was clicked
                    Me.cmStrip1.Enabled = True
                    Me.cmStrip1.Refresh()
                Else
                    ' Not item was clicked
                    Me.cmStrip1.Enabled = False
                    Me.cmStrip1.Refresh()
                End If
            Else
                Me.cmStrip1.Enabled = False
                Me.cmStrip1.Refresh()
            End If
        End If
    End Sub

    Private Sub btnAddMsgTx_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddMsgTx.Click

        ' With editMode False, AddXMitMessageToList appends the declared message as a new row
        ' instead of replacing one.
        XMitDeclaration.editMode = False        ' ensure adding not editing
        XMitDeclaration.Show()

    End Sub


    ''' <summary>
    ''' Builds one list view row from msg. The columns are a blank check column, network, hex ID,
    ''' DLC, data bytes and time, plus a tag column only when MyTag is set. Data bytes are two-digit
    ''' hex, each followed by a space, so bytes 1 and 171 show as "01 AB ".
    ''' </summary>
    Public Sub AddXMitMessageToList(ByRef msg As LongCANMsg)
        Dim listItem As New ListViewItem
        Dim myMsg As LongCANMsg
        myMsg = New LongCANMsg(1785)
        Dim dataText As String

        listItem.Text = " "
        ' The network value is normalised on msg itself before it is displayed and copied.
        If msg.m_Network = Nothing Then
            msg.m_Network = 0
        End If
        listItem.SubItems.Add(msg.m_Network)
        listItem.SubItems.Add(Hex(msg.m_dwID))
        listItem.SubItems.Add(CStr(msg.m_bDLC))
        dataText = ""
        For j = 0 To msg.m_bDLC - 1
            dataText = dataText & Hex(msg.m_bData(j)).PadLeft(2, "0"c) & " "
        Next
        listItem.SubItems.Add(dataText)
        listItem.SubItems.Add(msg.m_dblTime.ToString)
        ' Rows without a tag end up with one column fewer than rows that have one.
        If (msg.MyTag <> Nothing) Then
            listItem.SubItems.Add(msg.MyTag)
        End If

        ' The row's Tag holds myMsg, a new object filled from msg. UpdateTxMsgList,
        ' btnSaveScript_Click and the edit menu all read messages back from this Tag.
        LongCANMsg.CopyMsg(myMsg, msg)
        listItem.Tag = myMsg

        listItem.ToolTipText = myMsg.MyTag

        ' In edit mode the row at editMsgNumber is replaced and the transmit list is rebuilt at
        ' once. In add mode the row is only appended.
        If (XMitDeclaration.editMode = False) Then
            txMsgListView.Items.Add(listItem)
        Else
            Me.txMsgListView.Items(XMitDeclaration.editMsgNumber) = listItem       ' replace item that was being editted
            UpdateTxMsgList()
        End If

    End Sub

    ''' <summary>
    ''' Asks for a slot number and a name, then stores the current list view in that slot and
    ''' rewrites the script file. An empty answer, which InputBox also returns on Cancel, aborts at
    ''' any prompt. A numeric but fractional answer is rounded by the Integer conversion, so "2.6"
    ''' selects slot 3.
    ''' </summary>
    Private Sub btnSaveScript_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveScript.Click
        Dim scriptIndex As String = InputBox("Please enter button index (1-9) that you want assigned to this script", "Assign Index")
        Dim index As Integer

        If IsNumeric(scriptIndex) Then
            index = CType(scriptIndex, Integer)
        ElseIf scriptIndex = "" Then
            Exit Sub
        Else
            ' A non-numeric answer becomes -99, which forces the range loop below to ask again.
            scriptIndex = ""
            index = -99
        End If

        While index < 1 Or index > 9
            scriptIndex = InputBox("Index entered was not in range. Please enter button index (1-9) that you want assigned to this script", "Assign Index")
            If IsNumeric(scriptIndex) Then
                index = CType(scriptIndex, Integer)
            ElseIf scriptIndex = "" Then
                Exit Sub
            Else
                scriptIndex = ""
                index = -99
            End If
        End While

        Dim scriptName As String = InputBox("Please enter a name to associate with this script.", "Assign Name")
        If scriptName = "" Then
            Exit Sub
        End If

        ' The slot's message array is resized to the row count; with no rows, Count - 1 is -1 and
        ' the slot gets an empty array.
        ReDim Preserve txScriptMsgArray(index - 1)(txMsgListView.Items.Count - 1)
        ' Every row goes into the slot in list order, whether or not it is checked.
        For i As Integer = 0 To txMsgListView.Items.Count - 1
            txScriptMsgArray(index - 1)(i) = New LongCANMsg(1785)
            txScriptMsgArray(index - 1)(i) = CType(txMsgListView.Items(i).Tag, LongCANMsg)
        Next
        txScriptValid(index - 1) = True
        txScriptName(index - 1) = scriptName
        ' The checkbox states are stored with the slot so that viewing it later restores the same
        ' transmit mode.
        txScriptRunAsSequence(index - 1) = Me.cbPauseOrInterval.Checked
        txScriptLoopBack(index - 1) = Me.cbLoopBackSequence.Checked
        ' The slot's flags and name must be set before SaveScript, because SaveScript writes only
        ' slots whose valid flag is True.
        SetTxDisplayControls(index - 1, True)
        SaveScript(scriptName, index, True, Me.cbPauseOrInterval.Checked, Me.cbLoopBackSequence.Checked)

    End Sub

    ''' <summary>
    ''' Slot numbers are 1-based here, and UpdateTxListViewFromScript subtracts 1 to index the
    ''' arrays.
    ''' </summary>
    Private Sub btnViewScript1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnViewScript1.Click
        txScriptSelected = 1
        UpdateTxListViewFromScript(txScriptSelected)
    End Sub

    Private Sub btnViewScript2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnViewScript2.Click
        txScriptSelected = 2
        UpdateTxListViewFromScript(txScriptSelected)
    End Sub

    Private Sub btnViewScript3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnViewScript3.Click
        txScriptSelected = 3
        UpdateTxListViewFromScript(txScriptSelected)
    End Sub

    Private Sub btnViewScript4_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnViewScript4.Click
        txScriptSelected = 4
        UpdateTxListViewFromScript(txScriptSelected)
    End Sub

    Private Sub btnViewScript5_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnViewScript5.Click
        txScriptSelected = 5
        UpdateTxListViewFromScript(txScriptSelected)
    End Sub

    Private Sub btnViewScript6_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnViewScript6.Click
        txScriptSelected = 6
        UpdateTxListViewFromScript(txScriptSelected)
    End Sub

    Private Sub btnViewScript7_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnViewScript7.Click
        txScriptSelected = 7
        UpdateTxListViewFromScript(txScriptSelected)
    End Sub

    Private Sub btnViewScript8_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnViewScript8.Click
        txScriptSelected = 8
        UpdateTxListViewFromScript(txScriptSelected)
    End Sub

    Private Sub btnViewScript9_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnViewScript9.Click
        txScriptSelected = 9
        UpdateTxListViewFromScript(txScriptSelected)
    End Sub
    ''' <summary>
    ''' Replaces the list view contents with the messages stored in slot scriptNum (1 to 9). The
    ''' view buttons are shown only for slots made valid by SetTxDisplayControls, so the slot array
    ''' is expected to be filled.
    ''' </summary>
    Private Sub UpdateTxListViewFromScript(ByVal scriptNum As Integer)

        txMsgListView.Items.Clear()             'clear transmit listview for new information
        ' Called after the clear so that txMsgObj receives an empty list before the slot's rows
        ' are added.
        UpdateTxMsgList()                       'clear out old info from all messages
        cbPauseOrInterval.Checked = False

        ' Each stored message goes through AddXMitMessageToList, which appends only while
        ' XMitDeclaration.editMode is False. For a slot with no messages the loop body never runs,
        ' so Pause stays unchecked and Loop keeps its previous state.
        For i As Integer = 0 To txScriptMsgArray(scriptNum - 1).Length - 1
            AddXMitMessageToList(txScriptMsgArray(scriptNum - 1)(i))
            cbPauseOrInterval.Checked = txScriptRunAsSequence(scriptNum - 1)
            cbLoopBackSequence.Checked = txScriptLoopBack(scriptNum - 1)
        Next

    End Sub

    ''' <summary>
    ''' Maps a 0-based slot index to the label and two buttons numbered one higher, so index 0
    ''' drives lblScript1. Any index outside 0 to 8 matches no case and changes nothing. The label
    ''' text is set from txScriptName even when the controls are being hidden.
    ''' </summary>
    Private Sub SetTxDisplayControls(ByVal index As Integer, ByVal status As Boolean)
        Select Case index
            Case 0
                Me.lblScript1.Visible = status
                Me.btnViewScript1.Visible = status
                Me.btnTxScript1.Visible = status
                Me.lblScript1.Text = txScriptName(index)
            Case 1
                Me.lblScript2.Visible = status
                Me.btnViewScript2.Visible = status
                Me.btnTxScript2.Visible = status
                Me.lblScript2.Text = txScriptName(index)
            Case 2
                Me.lblScript3.Visible = status
                Me.btnViewScript3.Visible = status
                Me.btnTxScript3.Visible = status
                Me.lblScript3.Text = txScriptName(index)
            Case 3
                Me.lblScript4.Visible = status
                Me.btnViewScript4.Visible = status
                Me.btnTxScript4.Visible = status
                Me.lblScript4.Text = txScriptName(index)
            Case 4
                Me.lblScript5.Visible = status
                Me.btnViewScript5.Visible = status
                Me.btnTxScript5.Visible = status
                Me.lblScript5.Text = txScriptName(index)
            Case 5
                Me.lblScript6.Visible = status
                Me.btnViewScript6.Visible = status
                Me.btnTxScript6.Visible = status
                Me.lblScript6.Text = txScriptName(index)
            Case 6
                Me.lblScript7.Visible = status
                Me.btnViewScript7.Visible = status
                Me.btnTxScript7.Visible = status
                Me.lblScript7.Text = txScriptName(index)
            Case 7
                Me.lblScript8.Visible = status
                Me.btnViewScript8.Visible = status
                Me.btnTxScript8.Visible = status
                Me.lblScript8.Text = txScriptName(index)
            Case 8
                Me.lblScript9.Visible = status
                Me.btnViewScript9.Visible = status
                Me.btnTxScript9.Visible = status
                Me.lblScript9.Text = txScriptName(index)
        End Select
    End Sub

    ''' <summary>
    ''' The btnTxScript buttons remove their slot: after confirmation, SaveScript with removeAdd
    ''' False clears the slot, hides its controls and rewrites the file without it.
    ''' </summary>
    Private Sub btnTxScript9_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTxScript9.Click
        Dim result As MsgBoxResult = MsgBox("Are you sure you want to remove this script?", _
               MsgBoxStyle.OkCancel, "Remove Script!")

        If result = MsgBoxResult.Ok Then
            SaveScript(Nothing, 9, False, False, False)
        End If
    End Sub

    Private Sub btnTxScript8_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTxScript8.Click
        Dim result As MsgBoxResult = MsgBox("Are you sure you want to remove this script?", _
               MsgBoxStyle.OkCancel, "Remove Script!")

        If result = MsgBoxResult.Ok Then
            SaveScript(Nothing, 8, False, False, False)
        End If
    End Sub

    Private Sub btnTxScript7_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTxScript7.Click
        Dim result As MsgBoxResult = MsgBox("Are you sure you want to remove this script?", _
               MsgBoxStyle.OkCancel, "Remove Script!")

        If result = MsgBoxResult.Ok Then
            SaveScript(Nothing, 7, False, False, False)
        End If
    End Sub

    Private Sub btnTxScript6_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTxScript6.Click
        Dim result As MsgBoxResult = MsgBox("Are you sure you want to remove this script?", _
               MsgBoxStyle.OkCancel, "Remove Script!")

        If result = MsgBoxResult.Ok Then
            SaveScript(Nothing, 6, False, False, False)
        End If
    End Sub

    Private Sub btnTxScript5_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTxScript5.Click
        Dim result As MsgBoxResult = MsgBox("Are you sure you want to remove this script?", _
               MsgBoxStyle.OkCancel, "Remove Script!")

        If result = MsgBoxResult.Ok Then
            SaveScript(Nothing, 5, False, False, False)
        End If
    End Sub

    Private Sub btnTxScript4_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTxScript4.Click
        Dim result As MsgBoxResult = MsgBox("Are you sure you want to remove this script?", _
               MsgBoxStyle.OkCancel, "Remove Script!")

        If result = MsgBoxResult.Ok Then
            SaveScript(Nothing, 4, False, False, False)
        End If
    End Sub

    Private Sub btnTxScript3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTxScript3.Click
        Dim result As MsgBoxResult = MsgBox("Are you sure you want to remove this script?", _
               MsgBoxStyle.OkCancel, "Remove Script!")

        If result = MsgBoxResult.Ok Then
            SaveScript(Nothing, 3, False, False, False)
        End If
    End Sub

    Private Sub btnTxScript2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTxScript2.Click
        Dim result As MsgBoxResult = MsgBox("Are you sure you want to remove this script?", _
               MsgBoxStyle.OkCancel, "Remove Script!")

        If result = MsgBoxResult.Ok Then
            SaveScript(Nothing, 2, False, False, False)
        End If
    End Sub

    Private Sub btnTxScript1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTxScript1.Click
        Dim result As MsgBoxResult = MsgBox("Are you sure you want to remove this script?", _
               MsgBoxStyle.OkCancel, "Remove Script!")

        If result = MsgBoxResult.Ok Then
            SaveScript(Nothing, 1, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Performs the same first three steps as UpdateTxListViewFromScript; the Loop checkbox is left
    ''' as it is.
    ''' </summary>
    Private Sub btnClearTxList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClearTxList.Click
        txMsgListView.Items.Clear()             'clear transmit listview for new information
        UpdateTxMsgList()                       'clear out old info from all messages
        cbPauseOrInterval.Checked = False
    End Sub

    ''' <summary>
    ''' Returns False and writes nothing unless index is between 1 and 9. With removeAdd False it
    ''' first empties and invalidates that slot. It then rewrites the whole file from all valid
    ''' slots, so adding, removing and save-as all produce a complete file.
    ''' </summary>
    Public Function SaveScript(ByVal scriptName As String, ByVal index As Integer, ByVal removeAdd As Boolean, ByVal sequential As Boolean, ByVal loopBack As Boolean) As Boolean
        ' txScriptFileName must contain at least one backslash or slash, otherwise LastIndexOfAny
        ' returns -1 and Substring(0, -1) throws.
        Dim fileDir As String = txScriptFileName.Substring(0, txScriptFileName.LastIndexOfAny("\/".ToCharArray()))
        ' fileName keeps its leading separator.
        Dim fileName As String = txScriptFileName.Substring(txScriptFileName.LastIndexOfAny("\/".ToCharArray()))

        ' Example path "C:\s\tx.txt" splits into fileDir "C:\s" and fileName "\tx.txt", and
        ' fileDir + fileName rebuilds the same path.
        If index > 0 And index < 10 Then
            If removeAdd = False Then
                ' The slot is cut to one element and marked invalid, so the write loop below skips
                ' it.
                ReDim Preserve Me.txScriptMsgArray(index - 1)(0)
                txScriptValid(index - 1) = False
                SetTxDisplayControls(index - 1, False)
            End If

            If Not System.IO.Directory.Exists(fileDir) Then
                System.IO.Directory.CreateDirectory(fileDir)
            End If
            ' File.CreateText replaces any existing file, so slots that are not valid in memory
            ' are dropped from disk.
            Dim sw1 As StreamWriter = File.CreateText(fileDir + fileName)
            sw1.WriteLine("<Version>" + SCRIPT_FILE_VERSION)

            ' Slots 0 to 8 are written with the numbers 1 to 9, and each block is bracketed by
            ' start and end markers carrying that number.
            For ind = 0 To 8
                If txScriptValid(ind) Then
                    sw1.WriteLine("")
                    sw1.WriteLine("<StartTxScript>" + CStr(ind + 1))
                    sw1.WriteLine("   <Script Name>" + txScriptName(ind))
                    If txScriptRunAsSequence(ind) Then
                        sw1.WriteLine("   <Sequential>" + "1")
                    Else
                        sw1.WriteLine("   <Sequential>" + "0")
                    End If
                    If txScriptLoopBack(ind) Then
                        sw1.WriteLine("   <Loop>" + "1")
                    Else
                        sw1.WriteLine("   <Loop>" + "0")
                    End If

                    For i As Integer = 0 To txScriptMsgArray(ind).Length - 1
                        sw1.WriteLine("   <StartMsgDef>" + CStr(i + 1))
                        sw1.WriteLine("      <MsgID>       " + Hex(txScriptMsgArray(ind)(i).m_dwID))
                        ' An ID type of E_ID is written as 0 and every other type as 1; whatever
                        ' reads the file has to use the same mapping.
                        If txScriptMsgArray(ind)(i).m_idType = LongCANMsg.IDTypeEnum.E_ID Then
                            sw1.WriteLine("      <MsgExtID>    " + CStr(0))
                        Else
                            sw1.WriteLine("      <MsgExtID>    " + CStr(1))
                        End If
                        sw1.WriteLine("      <MsgLength>   " + (txScriptMsgArray(ind)(i).m_bDLC).ToString())
                        ' The interval is written as m_dblTime times 1000, so 0.25 is stored as
                        ' "250"; UpdateTxMsgList applies the same scaling for deltaTime.
                        sw1.WriteLine("      <MsgInterval> " + (txScriptMsgArray(ind)(i).m_dblTime * 1000).ToString())
                        sw1.WriteLine("      <MsgTag>      " + (txScriptMsgArray(ind)(i).MyTag).ToString())
                        ' A network of Nothing is set to 0 on the stored message itself before it
                        ' is written.
                        If IsNothing(txScriptMsgArray(ind)(i).m_Network) Then
                            txScriptMsgArray(ind)(i).m_Network = 0
                        End If
                        sw1.WriteLine("      <MsgChannel>  " + (txScriptMsgArray(ind)(i).m_Network).ToString())
                        Dim dataString As String = "      <MsgData>     "
                        ' Bytes are written as two-digit hex separated by commas, and the Remove
                        ' below drops the trailing comma, so bytes 1 and 171 give "01,AB". With a
                        ' DLC of 0 no byte is added, and the character removed is the last space
                        ' of the padding.
                        For cnt = 0 To txScriptMsgArray(ind)(i).m_bDLC - 1
                            dataString = dataString + Hex(txScriptMsgArray(ind)(i).m_bData(cnt)).PadLeft(2, "0"c) + ","
                        Next
                        dataString = dataString.Remove(dataString.Length - 1)
                        sw1.WriteLine(dataString)
                        sw1.WriteLine("   <EndMsgDef>" + CStr(i + 1))
                    Next

                    sw1.WriteLine("<EndTxScript>" + CStr(ind + 1))
                End If
            Next
            ' Closing the writer flushes the buffered text to the file.
            sw1.Close()

            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Only the first selected row is deleted, after which the transmit list is rebuilt without it.
    ''' </summary>
    Private Sub txContextMenuStrip_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txContextMenuDelete.Click

        If txMsgListView.SelectedItems.Count > 0 Then
            txMsgListView.Items.Remove(txMsgListView.SelectedItems(0))
            UpdateTxMsgList()
        End If
    End Sub


    ''' <summary>
    ''' Sets up XMitDeclaration for editing. The selected row's index becomes the row that
    ''' AddXMitMessageToList will replace, and its Tag message becomes xMitMsgDef.
    ''' </summary>
    Private Sub EditToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EditToolStripMenuItem.Click
        If (txMsgListView.SelectedIndices.Count > 0) Then
            XMitDeclaration.editMode = True
            XMitDeclaration.editMsgNumber = Me.txMsgListView.SelectedIndices(0)
            xMitMsgDef = CType(Me.txMsgListView.SelectedItems(0).Tag, LongCANMsg)
        End If

        ' The form is shown even when no row is selected; in that case editMode keeps whatever
        ' value it last had.
        XMitDeclaration.Show()
    End Sub

    Private Sub LoadTxScriptFileToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LoadTxScriptFileToolStripMenuItem.Click

        Dim openFileDialog1 As New OpenFileDialog
        openFileDialog1.Filter = "txt files (*.txt)|*.txt|All files (*.*)|*.*"
        openFileDialog1.FilterIndex = 1
        openFileDialog1.RestoreDirectory = True

        If openFileDialog1.ShowDialog() = DialogResult.OK Then
            txScriptFileName = openFileDialog1.FileName

            ' Every slot is marked invalid once a file is chosen; a cancelled dialog keeps the
            ' scripts loaded.
            For z = 0 To 8
                txScriptValid(z) = False
            Next

            ' When InitializeTXScripting reports success, the text box takes the new path and
            ' becomes the fallback for a later failed load.
            If InitializeTXScripting(txScriptFileName) Then
                txtTxScript.Text = txScriptFileName
            Else
                ' If loading fails, the script file name goes back to the path shown in the text
                ' box, and that file's scripts are loaded again.
                txScriptFileName = txtTxScript.Text
                InitializeTXScripting(txScriptFileName)
            End If
        End If

    End Sub

    Private Sub SaveTxScriptFileAsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveTxScriptFileAsToolStripMenuItem.Click
        Dim saveFileDialog1 As New SaveFileDialog
        saveFileDialog1.Filter = "txt files (*.txt)|*.txt|All files (*.*)|*.*"
        saveFileDialog1.FilterIndex = 1
        saveFileDialog1.RestoreDirectory = True

        If saveFileDialog1.ShowDialog() = DialogResult.OK Then
            ' The file name must change before SaveScript runs, because SaveScript builds its
            ' directory and file from txScriptFileName. Index 1 only has to pass SaveScript's
            ' range check.
            txScriptFileName = saveFileDialog1.FileName
            txtTxScript.Text = txScriptFileName

            ' SaveScript writes every valid slot to the file; removeAdd True keeps them all.
            SaveScript(Nothing, 1, True, False, False)
        End If
    End Sub

    Private Sub cmbx_HexFile_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbx_HexFile.SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' An empty name after SelectAndLoadHexFileToList is treated as a failed selection and reported
    ''' to the user.
    ''' </summary>
    Private Sub but_BrowseHex_Click(ByVal sender As Object, ByVal e As EventArgs) Handles but_BrowseHex.Click
        Dim hexFileName As String = ""

        LoadHexFile.SelectAndLoadHexFileToList(hexFileName, my_HexFile)
        If (hexFileName <> "") Then

            'find out if the file path already made it into the combo box list 
            If (cmbx_HexFile.FindString(hexFileName) = -1) Then
                cmbx_HexFile.Items.Add(hexFileName)
                cmbx_HexFile.SelectedIndex = cmbx_HexFile.FindString(hexFileName)
            Else
                cmbx_HexFile.SelectedIndex = cmbx_HexFile.FindString(hexFileName)
            End If
            ' The update button is enabled only when lines were loaded; this handler never
            ' disables it.
            If (my_HexFile.Count <> 0) Then
                btn_HexFileMemUpdate.Enabled = True
            End If
        Else
            ' Make sure user knows the file was not selected in a same way as they will know when it was selected
            MsgBox("File selection failed, file may not exist", MsgBoxStyle.OkOnly, "File operation error")
        End If
    End Sub

    ''' <summary>
    ''' Checks every line of my_HexFile before programming starts, so one rejected line stops the
    ''' whole file. Two characters at offset 7 are read as a hex number: "04" gives 4 and passes,
    ''' while "0A" gives 10 and is rejected. A line shorter than nine characters makes Substring
    ''' throw.
    ''' </summary>
    Private Sub RavenProprietaryProgramming(ByVal destECU As ECUPartner)
        'first check if hexfile is of the type supported by this method (i.e. header types 1 - 5, no application or sregisters)
        For hexCtr1 As Integer = 0 To my_HexFile.Count - 1
            Dim header1 As Double = CType("&H" + my_HexFile(hexCtr1).Substring(7, 2), Double)
            If (header1 > 5.0) Then
                'file not supported
                MsgBox("This type of file cannot be loaded using this method!", MsgBoxStyle.Exclamation, "Error!")
                Exit Sub
            End If
        Next
        ' The programming object is looked up by the key of the destination ECU's parent and is
        ' given the ECU address and the loaded lines.
        NetworkMgt.NetworkInfo(destECU.Parent.Key).propProgramming.InitiatePropProgramming(destECU.address, my_HexFile)
    End Sub

    Private Sub parseListView_MouseClick(ByVal sender As Object, ByVal e As EventArgs) Handles parseListView.MouseDown
    End Sub

    ''' <summary>
    ''' Removes the first FormList entry whose Name matches the closing form. Two plots of the same
    ''' row share a name, and the first match is removed. Exit For is needed because the list
    ''' shrinks while the index loop is running.
    ''' </summary>
    Private Sub movingLinePlotFormClosing(sender As Object, e As FormClosingEventArgs)
        Dim closingForm As Form = CType(sender, Form)
        For i = 0 To FormList.Count - 1
            If closingForm.Name = FormList(i).Name Then
                FormList.Remove(FormList(i))
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs on the worker thread started by cmNewPlot_Click. The form name, title and Y label come
    ''' from column 2 of the row, and the Y units from column 4. The first line is named "column 0:
    ''' column 2", which is the same format as the entries in names.
    ''' </summary>
    Private Sub CreateMovingLinePlot(ByVal row As ListViewItem, ByVal color As Color, ByVal names As List(Of String))
        ' Create a form to which we can add a plot. It will be populated with plots after the form is initialized.
        Dim form As New Graphing.MovingLinePlotForm()
        AddHandler form.FormClosing, AddressOf movingLinePlotFormClosing
        form.Name = row.SubItems(2).Text
        form.Text = row.SubItems(2).Text
        For Each item In names
            form.AddPossiblePlotName(item)
        Next
        form.Plot.XAxisLabel = "Time"
        form.Plot.XAxisUnits = "Sec"
        form.Plot.YAxisLabel = row.SubItems(2).Text
        form.Plot.YAxisUnits = row.SubItems(4).Text
        ' The drawing area is set 50 pixels smaller than the client area in each direction.
        form.Plot.DrawingHeight = form.ClientSize.Height - 50
        form.Plot.DrawingWidth = form.ClientSize.Width - 50
        form.Plot.AddNewMovingLine(row.SubItems(0).Text + ": " + row.SubItems(2).Text, False, color)
        FormList.Add(form)
        ' Runs this form's message loop on the worker thread until the plot is closed. (Under Mono a
        ' ShowDialog here would disable the main window too.)
        Application.Run(form)
    End Sub


    ''' <summary>
    ''' Opens a plot for the first selected row of the parse list view. The names list is built from
    ''' every row in the same "column 0: column 2" format used for plot lines.
    ''' </summary>
    Public Sub cmNewPlot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmNewPlot.Click
        If parseListView.SelectedItems.Count = 0 Then Exit Sub
        Dim row As ListViewItem = parseListView.SelectedItems(0)
        If row Is Nothing Then Exit Sub

        Dim color As Color = CheckedPlotColor()

        Dim names As New List(Of String)
        Dim str As String
        For i = 0 To parseListView.Items.Count - 1
            str = parseListView.Items(i).SubItems(0).Text + ": " + parseListView.Items(i).SubItems(2).Text
            If Not String.IsNullOrEmpty(str) Then
                names.Add(str)
            End If
        Next

        ' Each plot gets its own thread, which runs the form's message loop. Because the thread is
        ' a background thread, open plots do not keep the process alive once the main thread ends.
        Dim thread1 = New Thread(Sub() CreateMovingLinePlot(row, color, names))
        thread1.IsBackground = True
        thread1.Start()

    End Sub

    ''' <summary>The colour checked under Plot Color.</summary>
    Private Function CheckedPlotColor() As Color
        ' Get the checked color item
        If BlueToolStripMenuItem.Checked Then
            ' The colours are tested in a fixed order, so if more than one item were checked, the
            ' earliest in this order would win.
            Return System.Drawing.Color.Blue
        ElseIf RedToolStripMenuItem.Checked Then
            Return System.Drawing.Color.Red
        ElseIf GreenToolStripMenuItem.Checked Then
            Return System.Drawing.Color.Green
        ElseIf CyanToolStripMenuItem.Checked Then
            Return System.Drawing.Color.Cyan
        ElseIf YellowToolStripMenuItem.Checked Then
            Return System.Drawing.Color.Yellow
        Else
            ' Black is returned both when Black is checked and when no colour is checked.
            Return System.Drawing.Color.Black
        End If
    End Function


    ''' <summary>
    ''' Shared by all six colour items. It unchecks every item and then checks the one whose text
    ''' matches. ToolStripItem.ToString returns the item's Text, so the menu text must be exactly
    ''' one of these words. If none matches, all stay unchecked and CheckedPlotColor falls back to
    ''' Black.
    ''' </summary>
    Private Sub BlueToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BlueToolStripMenuItem.Click, RedToolStripMenuItem.Click, GreenToolStripMenuItem.Click, CyanToolStripMenuItem.Click, YellowToolStripMenuItem.Click, BlackToolStripMenuItem.Click
        BlueToolStripMenuItem.Checked = False
        RedToolStripMenuItem.Checked = False
        GreenToolStripMenuItem.Checked = False
        CyanToolStripMenuItem.Checked = False
        YellowToolStripMenuItem.Checked = False
        BlackToolStripMenuItem.Checked = False

        If sender.ToString() = "Blue" Then
            BlueToolStripMenuItem.Checked = True
        ElseIf sender.ToString() = "Red" Then
            RedToolStripMenuItem.Checked = True
        ElseIf sender.ToString() = "Green" Then
            GreenToolStripMenuItem.Checked = True
        ElseIf sender.ToString() = "Cyan" Then
            CyanToolStripMenuItem.Checked = True
        ElseIf sender.ToString() = "Yellow" Then
            YellowToolStripMenuItem.Checked = True
        ElseIf sender.ToString() = "Black" Then
            BlackToolStripMenuItem.Checked = True
        End If
    End Sub

    Private Sub CopyToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CopyToolStripMenuItem.Click
        CopyTextFromCANMsgListView(Me.CanMsgListView)
    End Sub


    Private Sub CopyTextFromCANMsgListView_ShortCutKeys(sender As Object, e As KeyEventArgs) Handles CanMsgListView.KeyDown
        ' Ctrl+C on the CAN message list view does the same as the Copy menu item.
        If e.KeyCode = Keys.C And e.Control Then
            CopyTextFromCANMsgListView(Me.CanMsgListView)
        End If
    End Sub
End Class
