' Handles the main window's menu, context-menu and control events. It builds J1939 command
' messages for the ECU selected in a list view, toggles and stores user settings, starts
' automation scripts and pages the received-message view. List items carry their ECUPartner or
' LongCANMsg in Tag, and handlers read that back before building a message and passing it to
' NetworkMgt.TxMsgHandler. The received-message view is paged by rxMsgsScrollbar: its value picks
' the first of up to twenty entries in rxMsgList, and each entry is turned into a ListViewItem and
' written into CanMsgListView on the UI thread. RunAutomationScript reads a script into a list of
' lines, marks the target ECU as scripting and hands off to automationInstance, and
' RunScriptComplete clears that mark afterwards.
Imports LongCanMsgLib
Imports RavenVBJ1939Stack
Imports System.IO

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Configuration data for the main window Location
    ''' </summary>
    Public Class WindowConfiguration
        ''' <summary>
        ''' Written by MainForm_LocationChanged whenever the form moves while it is not minimized.
        ''' </summary>
        Public location As Point
        Public size As Size
        Public floating As Boolean
    End Class


    Structure BusLoadStruct
        Dim timer As Integer
        Dim numOfBits As Long
        Dim maxLoad As Double
    End Structure

    ''' <summary>
    ''' Sends a three-byte request to the ECU selected in the diagnostics list. Nothing is sent when
    ''' no row is selected.
    ''' </summary>
    Private Sub ClearDTCToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClearDTCToolStripMenuItem.Click
        If lvDMECU.SelectedItems.Count > 0 Then
            Dim lv As ListViewItem = lvDMECU.SelectedItems(0)
            Dim ecu As ECUPartner = lv.Tag
            ' &H18EA0000 is priority 6 with PDU format &HEA, the J1939 Request PGN. The
            ' destination and source address bytes of the ID start at zero and are filled in on
            ' the next two lines.
            Dim cmdMsg As New LongCANMsg(3, Nothing, LongCANMsg.IDTypeEnum.Extended) With {.m_bDLC = 3, .m_dwID = &H18EA0000}
            CANDef.SetDestAddress(cmdMsg, ecu.address)
            ' The source address is taken from the first network, so at least one network must
            ' exist.
            CANDef.SetSourceAddress(cmdMsg, NetworkMgt.NetworkInfo(0).MyAddress)
            ' The requested PGN comes from the menu item's Tag and is split into three bytes,
            ' lowest first. For example, a Tag of &HFECC gives the bytes CC FE 00. A non-numeric
            ' Tag leaves the data bytes as constructed.
            If IsNumeric(ClearDTCToolStripMenuItem.Tag) Then
                cmdMsg.m_bData(0) = CByte(ClearDTCToolStripMenuItem.Tag And &HFF)
                cmdMsg.m_bData(1) = (ClearDTCToolStripMenuItem.Tag >> 8) And &HFF
                cmdMsg.m_bData(2) = (ClearDTCToolStripMenuItem.Tag >> 16) And &HFF
            End If
            Dim net As Network = Nothing
            Dim status As MessageStatus = Nothing
            ' net and status start as Nothing, and nothing is read back from them here.
            NetworkMgt.TxMsgHandler(cmdMsg, ecu, net, status)
        End If
    End Sub

    ''' <summary>
    ''' Finds, across all networks, the first ECU whose ID text contains a fixed vendor word and the
    ''' chosen target name. It shows that ECU's address in hex, or "NA" if no ECU matches.
    ''' </summary>
    Private Sub cmbobxTargetECU_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbobxTargetECU.SelectedIndexChanged

        Dim targetECU As String
        Dim physicalAddress As String
        Dim targetNet As Network = Nothing
        Dim newECU As ECUPartner = Nothing
        Console.WriteLine("selected index changed to: " & cmbobxTargetECU.SelectedIndex)
        targetECU = ""
        physicalAddress = ""

        ' Only two entries map to a target name. Any other selection leaves targetECU empty, and
        ' Contains("") is true for any string, so the first ECU carrying the vendor word then
        ' matches.
        If cmbobxTargetECU.Items(cmbobxTargetECU.SelectedIndex) = "Smartrax" Then
            targetECU = "Smartrax"
        ElseIf cmbobxTargetECU.Items(cmbobxTargetECU.SelectedIndex).Contains("Mickelson") Then
            targetECU = "Mickelson"
        End If
        If NetworkMgt.NetworkCount > 0 Then
            For Each oEntry As DictionaryEntry In NetworkMgt.Networks
                Dim net As Network = oEntry.Value
                For Each dicItem As DictionaryEntry In net.MyAddressToECUPartnerTable
                    newECU = dicItem.Value
                    If Not IsNothing(newECU.MyECUID) Then
                        If newECU.MyECUID.Contains("Raven") And newECU.MyECUID.Contains(targetECU) Then
                            txtProgramDestAddress.Text = Hex(newECU.address)
                            physicalAddress = Hex(newECU.address)
                            targetNet = net
                            ' Exit For only leaves the inner table loop, so the outer loop is
                            ' ended separately once targetNet is set.
                            Exit For
                        End If
                    End If
                    Console.WriteLine(Hex(newECU.address))
                Next
                If Not IsNothing(targetNet) Then
                    Exit For
                End If
            Next
        End If
        If physicalAddress = "" Then
            txtProgramDestAddress.Text = "NA"
        End If
    End Sub

    Private Sub dgvDebug_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvDebug.CellContentClick
        Dim lg As DataGridView = DirectCast(sender, DataGridView)
        Dim lgRow As DataGridViewRow = lg.Rows(e.RowIndex)
        ' A click in column 0 flips the enable flag. A click in column 3 picks a log file path and
        ' stores it in column 2. Every click then reapplies all debug settings.
        If e.ColumnIndex = 0 Then
            If lgRow.Cells(0).Value = False Then
                lgRow.Cells(0).Value = True
            Else
                lgRow.Cells(0).Value = False
            End If
        ElseIf e.ColumnIndex = 3 Then
            Dim fd As SaveFileDialog = New SaveFileDialog()

            fd.Filter = "Text files(*.txt)|*.txt|All files(*.*)|*.*"

            If (fd.ShowDialog() = DialogResult.OK) Then
                lgRow.Cells(2).Value = fd.FileName
            End If

        End If
        UpdateDebugger()
    End Sub
    ''' <summary>
    ''' For each row tagged with a known module, turns that module's debug log on with the path in
    ''' column 2 when the flag is set. Otherwise it calls the no-argument overload. Rows with other
    ''' tags are ignored.
    ''' </summary>
    Private Sub UpdateDebugger()
        For Each lgRow As DataGridViewRow In dgvDebug.Rows
            If lgRow.Tag = "FPDebug" Then
                If lgRow.Cells(0).Value = True Then
                    FastPacketProtocol.EnableDebugLogFile(lgRow.Cells(2).Value)
                Else
                    FastPacketProtocol.EnableDebugLogFile()
                End If
            ElseIf lgRow.Tag = "Nmea2000GPSDebug" Then
                If lgRow.Cells(0).Value = True Then
                    Nmea2000Class.EnableDebugLogFile(lgRow.Cells(2).Value)
                Else
                    Nmea2000Class.EnableDebugLogFile()
                End If
            ElseIf lgRow.Tag = "GlobalProgrammingDebug" Then
                If lgRow.Cells(0).Value = True Then
                    GlobalECUProgramming.EnableDebugLogFile(lgRow.Cells(2).Value)
                Else
                    GlobalECUProgramming.EnableDebugLogFile()
                End If

            End If
        Next
    End Sub

    Private Sub RunAutomationScriptToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RunAutomationScriptToolStripMenuItem.Click
        Dim tECU As ECUPartner = Nothing
        ' Passing Nothing for the file makes RunAutomationScript prompt for it. Passing Nothing
        ' for the ECU runs the script with no target ECU.
        RunAutomationScript(Nothing, tECU)
    End Sub

    ''' <summary>
    ''' Runs automation script knowing both config file and ECU to run on
    ''' Default parameters should be the null references. If they are not defined or null, the it will
    ''' prompt the user with a file dialog to select the file. Otherwise, it will attempt to open the config file.
    ''' </summary>
    Public Function RunAutomationScript(Optional targetFile As String = Nothing, Optional ByRef lECURef As ECUPartner = Nothing) As Boolean
        ' A script file that already exists skips the dialog. Otherwise the user picks one, and if
        ' the user cancels, targetFile stays Nothing and the function returns False without
        ' reading anything.
        Dim configFileAry As New List(Of String)
        Dim fSuccessful As Boolean = False

        If Not IsNothing(targetFile) AndAlso File.Exists(targetFile) Then
        Else
            'Ask the user to define which config file to load
            Dim loadTextFileDiag As New OpenFileDialog
            loadTextFileDiag.Filter = "Text Files (*.txt)|*.txt|All files (*.*)|*.*"
            loadTextFileDiag.FilterIndex = 1
            loadTextFileDiag.RestoreDirectory = True

            If (loadTextFileDiag.ShowDialog() = DialogResult.OK) Then
                targetFile = loadTextFileDiag.FileName
            End If
        End If


        '+At this point, targetFile should be defined unless the user decided to cancel the operation
        'In case they do, we will just return out.
        If Not IsNothing(targetFile) AndAlso File.Exists(targetFile) Then
            Dim textfile As StreamReader
            ' If the file cannot be opened, for example because another program holds it, the user
            ' is told and False is returned.
            Try
                textfile = File.OpenText(targetFile)
            Catch
                MsgBox("File is already open. You must close the file before you can play it back.", MsgBoxStyle.Information)
                Return fSuccessful
            End Try

            'Put all of the lines from the textfile into the configList object
            Do While textfile.EndOfStream = False
                ' The whole file is read into memory line by line before processing, so the reader
                ' is closed before the script runs.
                configFileAry.Add(textfile.ReadLine)
            Loop
            textfile.Close()

            If Not IsNothing(lECURef) Then
            End If

            ' The ECU is marked as running a script before processing starts. RunScriptComplete
            ' clears the mark whether the script succeeded or failed.
            If Not IsNothing(lECURef) Then
                lECURef.ScriptState(True)
            End If
            automationInstance.ProcessAutomationScript(configFileAry, lECURef, targetFile)
            ' True only means the file was read and handed to automationInstance. The script's own
            ' outcome is not part of this return value.
            fSuccessful = True
        End If

        Return fSuccessful
    End Function


    ''' <summary>
    ''' Reports the script result to the user. Both branches reset the ECU's script state, so the
    ''' ECU never stays marked after completion is reported.
    ''' </summary>
    Private Sub RunScriptComplete(ByVal scriptName As String, ByVal successful As Boolean, ByRef ecuRef As ECUPartner)
        If successful Then
            MsgBox("Script Completed Successfully!", MsgBoxStyle.Information, "Run Script")
            If Not IsNothing(ecuRef) Then
                ecuRef.ScriptState(False)
            End If
        Else
            MsgBox("Script Failure!", MsgBoxStyle.Information, "Run Script")
            If Not IsNothing(ecuRef) Then
                ecuRef.ScriptState(False)
            End If
        End If
    End Sub


    Private Sub SaveInVectorFormatToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveInVectorFormatToolStripMenuItem.Click
        ' The checked state is copied into the setting without calling My.Settings.Save.
        If SaveInVectorFormatToolStripMenuItem.Checked Then
            My.Settings.LogInVectorFormat = True
        Else
            My.Settings.LogInVectorFormat = False
        End If
    End Sub

    Private Sub ReleaseNotesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReleaseNotesToolStripMenuItem.Click
        Dim fileOpenedAlready As Boolean = False
        ' Looks first for the notes file beside the executable, then in a fixed shared directory.
        ' The user sees "File not found!" only when neither copy was opened.
        Dim releaseNoteFilePath As String = Application.StartupPath & "\Release Notes.txt"
        If File.Exists(releaseNoteFilePath) Then
            System.Diagnostics.Process.Start(releaseNoteFilePath)
            fileOpenedAlready = True
        Else
            Dim fileName As String
            Dim checkVersion As String
            Dim fileExists As Boolean = False

            checkVersion = My.Application.Info.Version.ToString()
            checkVersion = checkVersion.Replace(".", "_")

            fileExists = False
            releaseNoteFilePath = "H:\Sioux Falls\ENGINEER\CAN Tools\Raven Service Tool"
            Dim releaseNoteDirInfo As New DirectoryInfo(releaseNoteFilePath)
            ' Any exception raised while probing the shared directory is swallowed, which leads to
            ' the not-found message.
            Try
                If releaseNoteDirInfo.Exists Then
                    fileExists = Directory.Exists(releaseNoteFilePath)
                    If fileExists Then
                        fileName = "Release Notes.txt"
                        releaseNoteFilePath = releaseNoteFilePath & "\" & fileName
                        If File.Exists(releaseNoteFilePath) Then
                            System.Diagnostics.Process.Start(releaseNoteFilePath)
                            fileOpenedAlready = True
                        End If
                    End If
                End If
            Catch
            End Try
        End If
        If fileOpenedAlready = False Then
            MsgBox("File not found!", MsgBoxStyle.Information, "Release Notes.txt")
        End If

    End Sub

    Private Sub MainForm_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        ' mainFormWindowConfig must be created before the form first moves. The off-screen
        ' location of the minimized window is not recorded.
        If Me.WindowState <> FormWindowState.Minimized Then mainFormWindowConfig.location = Me.Location
    End Sub

    Public Sub SetWindowLocation(lLocation As Point)
        Dim screenCount As Integer = Screen.AllScreens.Length
        ' The screen the location lies on is checked. With bounds X 1920 and width 1920, the
        ' limit is 3840. A location at X 3000 for a 1000-wide window would end at 4000, so the
        ' saved location is not applied and the window stays where it is; so too off all screens.
        Dim screenBounds As Rectangle = Screen.FromPoint(lLocation).Bounds
        ' Screen.FromPoint returns the nearest screen even for a point that lies on no screen, so
        ' the Contains test is what rejects those locations.
        If screenBounds.Width + screenBounds.X < lLocation.X + Me.Size.Width OrElse Not screenBounds.Contains(lLocation) Then

        Else
            Me.Location = lLocation
        End If
    End Sub

    ''' <summary>
    ''' Lets the user choose the J1939 NAME definition file. The path is saved at once but only used
    ''' after the application restarts.
    ''' </summary>
    Private Sub LoadToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles LoadToolStripMenuItem1.Click
        ' Create an instance of the open file dialog box.
        Dim OpenFileDialog1 As OpenFileDialog = New OpenFileDialog

        ' Set filter options and filter index.
        OpenFileDialog1.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
        OpenFileDialog1.FilterIndex = 1
        OpenFileDialog1.RestoreDirectory = True

        ' Call the ShowDialog method to show the dialog box.
        ' Process input if the user clicked OK.
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            My.Settings.J1939FilePath = OpenFileDialog1.FileName
            My.Settings.Save()
            MsgBox("You must close RST and restart it for changes to take effect.", MsgBoxStyle.OkOnly, "Restart RST")
        End If
    End Sub

    Private Sub ViewCurrentToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ViewCurrentToolStripMenuItem1.Click
        ' Opens the stored file with the program associated with its type.
        If IsNothing(My.Settings.J1939FilePath) = False AndAlso File.Exists(My.Settings.J1939FilePath) Then
            Process.Start(My.Settings.J1939FilePath)
        Else
            MsgBox("No NAME file has been loaded!")
        End If
    End Sub


    Private Sub UDPParsingPassthroughToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UDPParsingPassthroughToolStripMenuItem.Click
        ' Keeps the two passthrough modes exclusive: checking either one unchecks the other.
        If UDPCANPassthroughToolStripMenuItem.Checked = True Then
            UDPCANPassthroughToolStripMenuItem.Checked = False
        End If
    End Sub

    Private Sub UDPCANPassthroughToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UDPCANPassthroughToolStripMenuItem.Click
        If UDPParsingPassthroughToolStripMenuItem.Checked = True Then
            UDPParsingPassthroughToolStripMenuItem.Checked = False
        End If
    End Sub

    Private Sub rxMsgsScrollbar_Move(sender As Object, e As EventArgs) Handles rxMsgsScrollbar.Move

    End Sub

    Private Sub rxMsgsScrollbar_Scroll(sender As Object, e As ScrollEventArgs) Handles rxMsgsScrollbar.Scroll
        ' Any user scroll pauses the live view, and ValueChanged then redraws the page at the new
        ' position.
        PauseRxMsgView(True)
    End Sub

    Private Sub rxMsgsScrollbar_ValueChanged(sender As Object, e As EventArgs) Handles rxMsgsScrollbar.ValueChanged
        UpdateRxMsgsNew()
    End Sub
    ''' <summary>
    ''' Shows up to 20 rows starting at the scrollbar value. For example, with Value 5 and 12
    ''' messages, i runs from 0 to 6 and shows entries 5 to 11. A Value past the end gives an empty
    ''' loop.
    ''' </summary>
    Private Sub UpdateRxMsgsNew()
        For i As Integer = 0 To Math.Min(19, rxMsgList.Count - 1 - rxMsgsScrollbar.Value)
            CreateRxLvItem(rxMsgList(rxMsgsScrollbar.Value + i), i)
        Next
    End Sub
    ''' <summary>
    ''' Builds one row whose columns are network, direction, PGN, destination, source, raw ID, DLC,
    ''' data bytes, time and name. The row is placed at position index in the view.
    ''' </summary>
    Private Sub CreateRxLvItem(ByRef lMsg As LongCANMsg, index As Integer)
        Dim i As Integer
        Dim pgnDefHash As New Hashtable

        Dim lv As ListViewItem
        lv = New ListViewItem

        lv.Tag = lMsg
        lv.Name = "MASTER"
        lv.StateImageIndex = DBListView1.DBListView1.COLLAPSED_ICON
        If IsNumeric(lMsg.m_Network) Then
            lv.SubItems.Item(0).Text = CType(lMsg.m_Network, String)
        Else
            lv.SubItems.Item(0).Text = CType(lMsg.m_Network, String)
        End If
        If (lMsg.m_TxMsg = True) Then
            lv.SubItems.Add("Tx")
        Else
            lv.SubItems.Add("Rx")
        End If
        ' PadLeft(2) only pads short values. Address 5 becomes "05h", while PGN &HEA00 stays
        ' "EA00h".
        lv.SubItems.Add(Hex(CANDef.GetPGN(lMsg)).PadLeft(2, "0") & "h")
        lv.SubItems.Add(Hex(CANDef.GetDestAddress(lMsg)).PadLeft(2, "0") & "h")
        lv.SubItems.Add(Hex(CANDef.GetSourceAddress(lMsg)).PadLeft(2, "0") & "h")

        ' An extended ID is shown as 8 hex digits and a standard 11-bit ID as 3.
        If lMsg.m_idType = LongCANMsg.IDTypeEnum.Extended Then
            lv.SubItems.Add(lMsg.m_dwID.ToString("X8"))
        Else
            lv.SubItems.Add(lMsg.m_dwID.ToString("X3"))
        End If

        lv.SubItems.Add(lMsg.m_bDLC.ToString)
        Dim temp As String = ""
        For i = 0 To lMsg.m_bDLC - 1
            temp = temp & Hex(lMsg.m_bData(i)).PadLeft(2, "0") & " "
        Next i
        lv.SubItems.Add(Trim(temp))
        lv.SubItems.Add(CStr(Math.Round(lMsg.m_dblTime, 3)))
        Dim DBname As String = ""
        If IsNothing(CANDef.msgDef) = False Then
            DBname = CANDef.msgDef.GetPGNNameFromDB(lMsg)
        End If
        Dim str As String = ""
        ' The name comes from the message database when it knows the PGN, then from the built-in
        ' decoder. If neither knows it, an empty column is added so every row has the same number
        ' of columns.
        If IsNothing(DBname) = False AndAlso DBname <> "" Then
            lv.SubItems.Add(DBname)
        ElseIf NonUserDefinedPGNDecoder.GetNameFieldFromNUDPGN(lMsg, str) = True Then
            lv.SubItems.Add(str)
        Else
            lv.SubItems.Add("")
        End If
        UpdateRxMsgDisplay2(lv, index)
    End Sub

    Public Delegate Sub UpdateRxMsgDisplayCallback2(ByVal lv As ListViewItem, index As Integer)
    ''' <summary>
    ''' Marshals to the UI thread when called from another thread. It then replaces the item at
    ''' index, or appends one when the list is still shorter than index.
    ''' </summary>
    Private Sub UpdateRxMsgDisplay2(ByVal lv As ListViewItem, index As Integer)
        If Me.CanMsgListView.InvokeRequired Then
            Dim d As New UpdateRxMsgDisplayCallback2(AddressOf UpdateRxMsgDisplay2)
            Me.Invoke(d, New Object() {lv, index})
        Else
            If CanMsgListView.Items.Count > index Then
                CanMsgListView.Items(index) = lv
            Else
                CanMsgListView.Items.Add(lv)
            End If
        End If
    End Sub

    Private Sub SendECUInfoRequestsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendECUInfoRequestsToolStripMenuItem.Click
        ' The checked state is stored, pushed to NetworkMgt so it takes effect immediately, and
        ' saved.
        My.Settings.SendECUInfoRequests = SendECUInfoRequestsToolStripMenuItem.Checked
        NetworkMgt.SendECUInfoRequests = My.Settings.SendECUInfoRequests
        My.Settings.Save()
    End Sub

    Private Sub SendPropECUCalRequestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendPropECUCalRequestToolStripMenuItem.Click
        ' Same pattern as the setting above: store, apply to NetworkMgt, then save.
        My.Settings.SendPropECUCalRequests = SendPropECUCalRequestToolStripMenuItem.Checked
        NetworkMgt.SendPropECUCalRequests = My.Settings.SendPropECUCalRequests
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Despite its name, this handles TextChanged, so every keystroke is checked. Text that is not
    ''' numeric is ignored. For example, "500" sets the limit to 500 and saves it.
    ''' </summary>
    Private Sub txtMaxNumOfRxMsgs_Click(sender As Object, e As EventArgs) Handles txtMaxNumOfRxMsgs.TextChanged
        If IsNumeric(txtMaxNumOfRxMsgs.Text) Then
            My.Settings.MaxRxMsgCount = CLng(txtMaxNumOfRxMsgs.Text)
            lMaxNumberOfRxMsgs = My.Settings.MaxRxMsgCount
            My.Settings.Save()
        End If
    End Sub

    ''' <summary>
    ''' Resets every network and then runs the reset button's handler. Any exception from either
    ''' step is reported as one error message.
    ''' </summary>
    Private Sub btnRefreshECUList_Click(sender As Object, e As EventArgs) Handles btnRefreshECUList.Click
        Try
            Dim net As Network
            For Each oEntry As DictionaryEntry In NetworkMgt.Networks
                net = oEntry.Value
                net.ResetNetwork()
            Next
            btnReset_Click(Me, Nothing)
        Catch ex As Exception
            MsgBox("Error refreshing devices!", MsgBoxStyle.OkOnly, "Error!")
        End Try

    End Sub

    Private Sub GetECUMetricsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GetECUMetricsToolStripMenuItem.Click

        ' Opens the supplemental information window for the selected node and does nothing if
        ' nothing is selected.
        If ISONodeListView.SelectedItems.Count > 0 Then
            Dim ecu As ECUPartner
            Dim lv As ListViewItem
            ecu = ISONodeListView.SelectedItems(0).Tag
            Dim supplementalInfo As New ECUSupplementalInfo(ecu)
            lv = ISONodeListView.SelectedItems.Item(0)
            lv.Tag = ecu

            supplementalInfo.Show()
        End If
    End Sub


    Private Sub SetAddressToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetAddressToolStripMenuItem.Click
        If ISONodeListView.SelectedItems.Count > 0 Then
            Dim ecu As ECUPartner = ISONodeListView.SelectedItems(0).Tag
            ' InputBox returns an empty string on Cancel or empty input. That compares equal to
            ' Nothing in VB, so the handler exits.
            Dim answer As String = InputBox("Please enter desired address (prefix with 0x for hex value) of selected ECU", "Command Address", "0x" & Hex(ecu.address))
            If answer = Nothing Then
                Exit Sub
            End If
            ' A "0x" prefix is rewritten to VB's "&H" so IsNumeric and CDbl accept it. For
            ' example, "0x1F" becomes "&H1F", which is 31.
            If answer.Contains("0x") Then
                answer = answer.Remove(0, 2)
                answer = answer.Insert(0, "&H")
            End If
            If IsNumeric(answer) AndAlso CDbl(answer) >= 0 AndAlso CDbl(answer) <= 255 Then
                ' &H18FED800 is priority 6 with PGN &HFED8, the J1939 Commanded Address message.
                ' Its 9 data bytes do not fit one CAN frame, so the message is built as a long
                ' message.
                Dim msg As New LongCANMsg(9, Nothing, LongCANMsg.IDTypeEnum.Extended) With {.m_dwID = Val(&H18FED800), .m_dblTime = 0.0, .m_bDLC = 9}
                ' Bytes 0 to 7 carry the ECU's 64-bit NAME, lowest byte first, so that the
                ' receiver can recognise itself. Byte 8 carries the new address.
                msg.m_bData(0) = ecu.name And &HFFUL
                msg.m_bData(1) = (ecu.name >> 8) And &HFF
                msg.m_bData(2) = (ecu.name >> 16) And &HFF
                msg.m_bData(3) = (ecu.name >> 24) And &HFF
                msg.m_bData(4) = (ecu.name >> 32) And &HFF
                msg.m_bData(5) = (ecu.name >> 40) And &HFF
                msg.m_bData(6) = (ecu.name >> 48) And &HFF
                msg.m_bData(7) = (ecu.name >> 56) And &HFF
                ' Addresses outside 0 to 255 (e.g. &H100) were refused above, so CByte never
                ' overflows.
                msg.m_bData(8) = CByte(answer) And &HFF
                Dim net As Network = Nothing
                Dim status As MessageStatus = Nothing
                NetworkMgt.TxMsgHandler(msg, ecu, net, status)
            Else
                MsgBox("Invalid address has been entered", MsgBoxStyle.OkOnly)
            End If
        End If
    End Sub

    Private Sub EngineRunningWarningToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EngineRunningWarningToolStripMenuItem.Click
        ' The checked state is stored without calling My.Settings.Save.
        My.Settings.StartEngineWarningEnabled = EngineRunningWarningToolStripMenuItem.Checked
    End Sub

    Private Sub RunScriptToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RunScriptToolStripMenuItem.Click
        ' Runs a user-chosen script against the selected node, and nothing happens if no node is
        ' selected.
        If ISONodeListView.SelectedItems.Count = 0 Then Exit Sub
        Dim targetECU As ECUPartner = ISONodeListView.SelectedItems.Item(0).Tag
        RunAutomationScript(Nothing, targetECU)
    End Sub

    Private Sub SendPropRequestsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendPropRequestsToolStripMenuItem.Click
        ' Proprietary requests are sent only while CAN hardware is running. They go only to ECUs
        ' whose NAME manufacturer code equals the one constant tested below, and other ECUs are
        ' ignored without a message.
        If CANHardware.AnyHardwareRunning = True Then
            If ISONodeListView.SelectedItems.Count = 0 Then Exit Sub
            Dim targetECU As ECUPartner = ISONodeListView.SelectedItems.Item(0).Tag
            If Network.jGetManfCode(targetECU.name) = J1939_003_DEFINED_MFG_CODES.MELVALIN_SERVICE Then
                targetECU.SendPropRequests()
            End If

        Else
            MsgBox("CAN interface may not be connected" & vbNewLine & "Please check the connnect status", MsgBoxStyle.OkOnly, "CAN Probe Connection Status")
        End If
    End Sub

    ''' <summary>
    ''' The delegate types below let worker threads pass progress, errors and display updates to the
    ''' form through Invoke.
    ''' </summary>
    Public Delegate Sub DelegateProgrammingComplete()
    Public Delegate Sub DelegateProgrammingError(ByVal errorID As Integer, ByVal lineNumber As Integer)
    Public Delegate Sub ParseMsgDisplayCallback(ByVal canMsg As LongCANMsg)

    ''' <summary>
    ''' Steps of processing a transmit script file, starting from NOT_STARTED.
    ''' </summary>
    Public Enum TxMsgScriptFileProcessingState As Integer
        NOT_STARTED = 0
        TX_SCRIPT_PROCESSING = 1
        MSG_PROCESSING = 2
    End Enum

    Public Delegate Sub UpdateActiveDTCViewerCallback()
    Public Delegate Sub UpdateAddressTableCallback()
    Public Delegate Sub UpdateDMViewerCallback()
    Public Delegate Sub UpdateECUStatusCallback()
    Public Delegate Sub UpdateInActiveDTCViewerCallback()
    Public Delegate Sub UpdateRxMsgDisplayCallback(ByVal lv As ListViewItem)
    Public Delegate Sub UpdateRxMsgErrorDisplayCallback(ByVal txt As String)
    Public Delegate Sub UpdateStatusBarCallback(ByVal statusBarVal As Integer, ByVal statusBarMax As Integer)
    Public Delegate Sub UpdateStatusBarTextValCallback(ByVal statusStr As String)
    Public Delegate Sub UpdateStatusDisplayCallback(ByVal statusStr As String)
    Public Delegate Sub UpdatelbProgStatusCallback(ByVal statusStr As String)
End Class
