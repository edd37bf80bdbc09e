' Turns received CAN messages into rows of a parsed-signal list view, and lets the user write a
' value back to a selected signal as an 8-byte extended-ID message. ParseCANMsg is the entry point
' for incoming messages. It moves onto the UI thread, decodes with msgDef or falls back to the non
' user defined PGN decoder, feeds each signal to every plot form, then inserts or updates rows
' found by the PGN text in column 0, and can forward the decoded list over UDP. Each row's Tag
' keeps the latest message, which btnSetValue_Click reads to find the ECU to address. Selecting a
' row copies its value into the edit box, so the usual order is select, edit, then Set.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.DataVisualization.Charting
Imports Peak.Can.Basic
Imports LongCanMsgLib.LongCANMsg
Imports RavenVBJ1939Stack.CANDef
Imports DBListView1.DBListView1
Imports RavenVBJ1939Stack
Imports RavenVBJ1939Stack.CANParse
Imports Graphing.MovingLinePlotForm

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Parameter Edit Control Events "

    ''' <summary>
    ''' Builds and sends a write request for the selected row's signal. The numeric ID from msgDef
    ''' picks the layout: 1 to 0xFF uses a fixed identifier and a one-byte ID, up to 0x7FFFF uses
    ''' command byte 0xB1 with a three-byte ID, and up to 0xFFFFF uses 0xB5. The value always goes
    ''' little-endian in bytes 4 to 7.
    ''' </summary>
    Private Sub btnSetValue_Click(sender As Object, e As EventArgs) Handles btnSetValue.Click
        If IsNothing(msgDef) Then
            Exit Sub
        End If
        ' Get the data from the textbox and put it in the long can message to combine with the message in Pgn def file
        Dim parseIndex As Integer
        Dim signalID As Integer = 0
        Dim parseSelection As ListView.SelectedIndexCollection = parseListView.SelectedIndices
        Dim parentEcu As ECUPartner
        If parseSelection.Count > 0 Then
            parseIndex = parseSelection(0)
            ' Column 2 holds the signal name, which msgDef maps to the numeric input ID that the
            ' branches below depend on.
            signalID = msgDef.GetSignalInputIDField(parseListView.Items(parseIndex).SubItems(2).Text)
            ' Tag is the CAN message ParseCANMsg stored for this row, read late-bound for its
            ' Parent; the second and third branches need it to be non-null to form the destination
            ' address.
            parentEcu = parseListView.Items(parseIndex).Tag.Parent
        Else
            Exit Sub
        End If
        ' Only a whole number that fits in 32 bits is sent, as typed.
        If Not IsNumeric(txtParamValue.Text) OrElse CDbl(txtParamValue.Text) <> Int(CDbl(txtParamValue.Text)) OrElse Math.Abs(CDbl(txtParamValue.Text)) > Integer.MaxValue Then
            MsgBox("Please enter a whole number for the value!")
            Exit Sub
        End If
        Dim signalValue As Integer = CInt(txtParamValue.Text)
        ' A signal ID of zero or below does not take this branch; it satisfies signalID <= &H7FFFF
        ' and reaches the next one.
        If (signalID > 0) And (signalID < &H100) Then
            'PGN of 0xEF00 or 256 is for non ECU specific parameters
            Dim numBytes As Integer = 8
            Dim byteList As Object = Nothing
            Dim newCanMsg As New LongCanMsgLib.LongCANMsg(numBytes, byteList, LongCanMsgLib.LongCANMsg.IDTypeEnum.EXTENDED)
            ' The identifier is fixed, so this branch does not put parentEcu's address into the
            ' ID.
            newCanMsg.m_dwID = Val(&H18EF9000)
            newCanMsg.m_dblTime = 0
            newCanMsg.m_bDLC = 8
            newCanMsg.m_bData(0) = Val(&HB1)
            newCanMsg.m_bData(1) = signalID
            newCanMsg.m_bData(2) = 0
            newCanMsg.m_bData(3) = 0
            ' Little-endian split of the value: 1000 (0x3E8) gives E8 03 00 00, and -1 gives FF FF
            ' FF FF because each shifted part is masked to one byte.
            newCanMsg.m_bData(4) = signalValue And &HFF
            newCanMsg.m_bData(5) = (signalValue >> 8) And &HFF
            newCanMsg.m_bData(6) = (signalValue >> 16) And &HFF
            newCanMsg.m_bData(7) = (signalValue >> 24) And &HFF

            NetworkMgt.TxMsgHandler(newCanMsg, parentEcu, Nothing, Nothing)

        ElseIf signalID <= &H7FFFF Then
            If IsNothing(parentEcu) Then
                MsgBox("No parent ECU found for this signal!")
                Exit Sub
            End If
            Dim numBytes As Integer = 8
            Dim byteList As Object = Nothing
            Dim newCanMsg As New LongCanMsgLib.LongCANMsg(numBytes, byteList, LongCanMsgLib.LongCANMsg.IDTypeEnum.EXTENDED)
            newCanMsg.m_bData(0) = &HB1
            ' The signal ID goes in bytes 1 to 3, low byte first, and byte 3 then gets 0x18 ORed
            ' in. For example, 0x12345 gives 45 23 19.
            newCanMsg.m_bData(1) = signalID And &HFF
            newCanMsg.m_bData(2) = (signalID >> 8) And &HFF
            newCanMsg.m_bData(3) = (signalID >> 16) And &HFF
            newCanMsg.m_bData(3) = newCanMsg.m_bData(3) Or &H18
            newCanMsg.m_bData(4) = signalValue And &HFF
            newCanMsg.m_bData(5) = (signalValue >> 8) And &HFF
            newCanMsg.m_bData(6) = (signalValue >> 16) And &HFF
            newCanMsg.m_bData(7) = (signalValue >> 24) And &HFF
            ' The destination is parentEcu.address shifted into bits 8 to 15; address 0x25 gives
            ' 0x18EF2500.
            newCanMsg.m_dwID = &H18EF0000UI Or (parentEcu.address << 8)
            newCanMsg.m_bDLC = 8
            NetworkMgt.TxMsgHandler(newCanMsg, parentEcu, Nothing, Nothing)
        ElseIf signalID < &H100000 Then
            ' PGN of 0x1XXXX or EFXX indicates Proprietary A messaging with a destination address of XX
            'PGN EFXX 
            If IsNothing(parentEcu) Then
                MsgBox("No parent ECU found for this signal!")
                Exit Sub
            End If

            Dim numBytes As Integer = 8
            Dim byteList As Object = Nothing
            Dim newCanMsg As New LongCanMsgLib.LongCANMsg(numBytes, byteList, LongCanMsgLib.LongCANMsg.IDTypeEnum.EXTENDED)
            ' Same layout as the previous branch except for command byte 0xB5, and only IDs
            ' 0x80000 to 0xFFFFF reach it. For example, 0x8ABCD gives CD AB 18 in bytes 1 to 3,
            ' because 0x08 already lies within the 0x18 bits.
            newCanMsg.m_bData(0) = &HB5
            newCanMsg.m_bData(1) = signalID And &HFF
            newCanMsg.m_bData(2) = (signalID >> 8) And &HFF
            newCanMsg.m_bData(3) = (signalID >> 16) And &HFF
            newCanMsg.m_bData(3) = newCanMsg.m_bData(3) Or &H18
            newCanMsg.m_bData(4) = signalValue And &HFF
            newCanMsg.m_bData(5) = (signalValue >> 8) And &HFF
            newCanMsg.m_bData(6) = (signalValue >> 16) And &HFF
            newCanMsg.m_bData(7) = (signalValue >> 24) And &HFF
            newCanMsg.m_dwID = &H18EF0000UI Or (parentEcu.address << 8)
            newCanMsg.m_bDLC = 8
            NetworkMgt.TxMsgHandler(newCanMsg, parentEcu, Nothing, Nothing)

        End If

    End Sub

#End Region

#Region " CAN message parse routines "

    ''' <summary>
    ''' Decodes one CAN message and reflects it in the parse list and plots; it may be called from a
    ''' non-UI thread.
    ''' </summary>
    Private Sub ParseCANMsg(ByVal canMsg As LongCanMsgLib.LongCANMsg)
        If parseListView.InvokeRequired Then
            ' Me.Invoke blocks the caller until the UI thread has run this same method with the
            ' message, so all list and plot work below runs on the UI thread.
            Dim d As New ParseMsgDisplayCallback(AddressOf ParseCANMsg)
            Me.Invoke(d, New Object() {canMsg})
        Else
            'Copy data to this classes data buffer.
            Dim newSignalList As New List(Of ParsedSignalStruct)
            newSignalList.Clear()
            ' try DB parse method first
            If Not IsNothing(msgDef) Then
                msgDef.ParseCANMessage(newSignalList, canMsg)
            End If

            ' The fallback decoder runs only when msgDef is absent or produced no signals, so a
            ' message the definition decoded is not decoded twice.
            If newSignalList.Count = 0 Then
                ' this was not parsed by the db, try non user defined PGN's
                NonUserDefinedPGNDecoder.GetParsedDataFromNUDPGN(newSignalList, canMsg)
            End If

            For i As Integer = 0 To newSignalList.Count - 1

                ' handle chart before adding the data to the master table
                For k As Integer = 0 To FormList.Count - 1
                    ' Every signal goes to every plot form under the label "PGN: signalName",
                    ' including entries that are skipped below for lacking a PGN or name.
                    FormList(k).Plot.AddCoordinate(newSignalList(i).time, newSignalList(i).value, newSignalList(i).PGN & ": " & newSignalList(i).signalName)
                Next
            Next
            ' Columns 0 to 6 hold the PGN, time, signal name, value, units, value text, and time
            ' since that row's previous update.
            Dim parseItemText(7) As String

            ' These three variables carry state across the loop: only the first usable signal
            ' searches the list, and later signals reuse its row position.
            Dim firstEntry As Boolean = True
            Dim updateEntryFound As Boolean = False
            Dim updatesignalEntry As Integer
            For Each DataEntry As ParsedSignalStruct In newSignalList

                ' And, not AndAlso, evaluates both tests; an entry missing either one is neither
                ' shown nor counted as the first entry.
                If Not IsNothing(DataEntry.PGN) And Not IsNothing(DataEntry.signalName) Then
                    'Update the data for this point
                    parseItemText(0) = DataEntry.PGN
                    parseItemText(1) = DataEntry.time.ToString
                    parseItemText(2) = DataEntry.signalName
                    parseItemText(3) = DataEntry.value
                    parseItemText(4) = DataEntry.units
                    parseItemText(5) = DataEntry.valueEnum
                    parseItemText(6) = ""

                    ' check if this value is a new event value
                    If firstEntry = True Then
                        ' only make this check on the 1st loop of entries
                        firstEntry = False

                        If parseListView.Items.Count > 0 Then

                            Dim ListViewEntry As ListViewItem
                            ' Here we will try to find the PGN and this time value in the list
                            ' (the whole key, not a row whose key merely begins with it)
                            ListViewEntry = parseListView.FindItemWithText(parseItemText(0), False, 0, False)

                            If IsNothing(ListViewEntry) Then
                                ' the PGN & SA are not present in the list, so this is the first time this log entry has been added, insert it
                                ListViewEntry = New ListViewItem(parseItemText)
                                ListViewEntry.BackColor = DataEntry.color
                                ListViewEntry.Tag = canMsg
                                parseListView.Items.Add(ListViewEntry)
                            Else
                                updateEntryFound = True
                                updatesignalEntry = parseListView.Items.IndexOf(ListViewEntry)
                                Dim timeStr As ListViewItem.ListViewSubItem
                                timeStr = parseListView.Items.Item(updatesignalEntry).SubItems(1)
                                ' The delta is computed before column 1 is overwritten: a previous
                                ' "12.5" and a new time of 12.75 give 0.25 in column 6.
                                Dim timeDouble As Double = DataEntry.time - Val(timeStr.Text)
                                If parseListView.Items.Item(updatesignalEntry).SubItems(1).Text <> parseItemText(1) Then
                                    parseListView.Items.Item(updatesignalEntry).SubItems(1).Text = parseItemText(1)
                                End If
                                If parseListView.Items.Item(updatesignalEntry).SubItems(3).Text <> parseItemText(3) Then
                                    parseListView.Items.Item(updatesignalEntry).SubItems(3).Text = parseItemText(3)
                                    ' When a checked row's value changes during file playback,
                                    ' automatic play stops and the button caption goes back to
                                    ' Play.
                                    If parseListView.Items.Item(updatesignalEntry).Checked And filePlaybackActive Then
                                        ' if the value is being changed manually by the user then disable auto play
                                        fPlaybackAutoPlay = False
                                        btnPlay.Text = "Play"
                                    End If
                                End If
                                If parseListView.Items.Item(updatesignalEntry).SubItems(5).Text <> parseItemText(5) Then
                                    parseListView.Items.Item(updatesignalEntry).SubItems(5).Text = parseItemText(5)
                                End If
                                parseListView.Items.Item(updatesignalEntry).BackColor = DataEntry.color
                                parseListView.Items.Item(updatesignalEntry).SubItems(6).Text = Math.Round(timeDouble, 3) ' can only display 3 digits after the decimal point
                                ' Now points at the row expected to hold the message's next
                                ' signal.
                                updatesignalEntry += 1
                                ' The Tag is refreshed so that a later Set uses the Parent of this
                                ' latest message.
                                ListViewEntry.Tag = canMsg
                            End If
                        Else
                            Dim ListViewEntry As New ListViewItem(parseItemText)
                            ListViewEntry.BackColor = DataEntry.color
                            ListViewEntry.Tag = canMsg
                            parseListView.Items.Add(ListViewEntry)
                        End If

                    Else
                        ' Relies on later signals keeping the order they had when their rows were
                        ' added together on first sight. Rows from updatesignalEntry onward are
                        ' overwritten without checking their signal name.
                        If updateEntryFound Then
                            ' Any update of existing entries after the first in this list can be performed w/o a list search as they are assumed to be sequential
                            If parseListView.Items.Item(updatesignalEntry).SubItems(1).Text <> parseItemText(1) Then
                                parseListView.Items.Item(updatesignalEntry).SubItems(1).Text = parseItemText(1)
                            End If
                            If parseListView.Items.Item(updatesignalEntry).SubItems(3).Text <> parseItemText(3) Then
                                parseListView.Items.Item(updatesignalEntry).SubItems(3).Text = parseItemText(3)
                                If parseListView.Items.Item(updatesignalEntry).Checked And filePlaybackActive Then
                                    ' if the value is being changed manually by the user then disable auto play
                                    fPlaybackAutoPlay = False
                                    btnPlay.Text = "Play"
                                End If
                            End If
                            If parseListView.Items.Item(updatesignalEntry).SubItems(5).Text <> parseItemText(5) Then
                                parseListView.Items.Item(updatesignalEntry).SubItems(5).Text = parseItemText(5)
                            End If
                            parseListView.Items.Item(updatesignalEntry).BackColor = DataEntry.color
                            parseListView.Items.Item(updatesignalEntry).Tag = canMsg
                            updatesignalEntry += 1
                        Else

                            ' When the first signal's row was just inserted, the remaining signals
                            ' are appended after it, building the contiguous block that later
                            ' updates depend on.
                            Dim ListViewEntry As New ListViewItem(parseItemText)
                            ListViewEntry.BackColor = DataEntry.color
                            ListViewEntry.Tag = canMsg
                            parseListView.Items.Add(ListViewEntry)
                        End If
                    End If

                End If

            Next

            ' should we be sending this parse message via UDP for processing by another instance of this program
            If (UDPParsingPassthroughToolStripMenuItem.Checked = True) Then
                ' Forwards the decoded list, not the raw message, and only when the passthrough
                ' item is checked and at least one signal was decoded.
                If Not IsNothing(newSignalList) Then
                    If newSignalList.Count > 0 Then
                        udpPassThroughClient.TransmitMsg(newSignalList)
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region " Parse Log listbox2 events "
    ''' <summary>
    ''' After clearing, the next message of each PGN is inserted again as new rows.
    ''' </summary>
    Private Sub btnClearParser_Click(sender As Object, e As EventArgs) Handles btnClearParser.Click
        parseListView.Items.Clear()
    End Sub

    ''' <summary>
    ''' Copies the selected row's value column into the edit box, so btnSetValue_Click starts from
    ''' the current value; it does nothing while no definition is loaded.
    ''' </summary>
    Private Sub parseListView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles parseListView.SelectedIndexChanged

        If IsNothing(msgDef) Then
            Exit Sub
        End If
        Dim ParsedIdx As Integer
        Dim ParseSelection As ListView.SelectedIndexCollection = parseListView.SelectedIndices
        If ParseSelection.Count > 0 Then
            ParsedIdx = ParseSelection(0)
        Else
            Exit Sub
        End If
        txtParamValue.Text = parseListView.Items(ParsedIdx).SubItems(3).Text
    End Sub

#End Region


    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        ' this item should mirror the close button
        Me.Close()
    End Sub


    ''' <summary>
    ''' Restores the disconnected look: both connect buttons are re-enabled with their captions,
    ''' status buttons turn red, and playback becomes available again.
    ''' </summary>
    Private Sub USBCANConnectionTerminated()

        UpdateStatusDisplay("Not Connected")
        but_ChannelConnected.BackColor = Color.Firebrick
        btn_HexFileMemUpdate.BackColor = Color.Firebrick
        PlayBackToolStripMenuItem.Enabled = True
        but_ConnectChannel2.Text = "Connect 2"
        but_ConnectChannel2.BackColor = Color.Firebrick
        but_ConnectChannel2.Enabled = True
        but_ConnectChannel1.Text = "Connect 1"
        but_ConnectChannel1.BackColor = Color.Firebrick
        but_ConnectChannel1.Enabled = True
    End Sub

    ''' <summary>
    ''' Stores only paths longer than one character, so an empty path leaves the previously saved
    ''' setting in place; Save writes them to the user configuration.
    ''' </summary>
    Private Sub SaveConfigToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveConfigToolStripMenuItem.Click
        If CANDBFileName.Length > 1 Then
            My.Settings.ParsingDBFilePath = CANDBFileName
        End If
        If rxScriptFileName.Length > 1 Then
            My.Settings.RxScriptFilePath = rxScriptFileName
        End If
        If txScriptFileName.Length > 1 Then
            My.Settings.TxScriptFilePath = txScriptFileName
        End If
        My.Settings.Save() ' this will force the configuration to be stored in disk for future application openings

    End Sub
    ''' <summary>
    ''' Hides all nine script label and button sets and clears each slot's valid, sequence and
    ''' loopback flags, then returns the decoder's result for the file, so flags from a previous
    ''' file do not carry over.
    ''' </summary>
    Public Function InitializeTXScripting(ByVal fileName As String) As Boolean
        lblScript1.Visible = False
        btnViewScript1.Visible = False
        btnTxScript1.Visible = False
        lblScript2.Visible = False
        btnViewScript2.Visible = False
        btnTxScript2.Visible = False
        lblScript3.Visible = False
        btnViewScript3.Visible = False
        btnTxScript3.Visible = False
        lblScript4.Visible = False
        btnViewScript4.Visible = False
        btnTxScript4.Visible = False
        lblScript5.Visible = False
        btnViewScript5.Visible = False
        btnTxScript5.Visible = False
        lblScript6.Visible = False
        btnViewScript6.Visible = False
        btnTxScript6.Visible = False
        lblScript7.Visible = False
        btnViewScript7.Visible = False
        btnTxScript7.Visible = False
        lblScript8.Visible = False
        btnViewScript8.Visible = False
        btnTxScript8.Visible = False
        lblScript9.Visible = False
        btnViewScript9.Visible = False
        btnTxScript9.Visible = False
        ' The three arrays must already hold at least nine entries.
        For i As Integer = 0 To 8
            txScriptValid(i) = False
            txScriptRunAsSequence(i) = False
            txScriptLoopBack(i) = False
        Next

        Return DecodeTxMesssageScriptFile(fileName)

    End Function
End Class
