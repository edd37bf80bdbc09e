' Refreshes a per-ECU bus usage list and two bus load bars, and sends hand-built CAN test and
' signal adjust frames. UpdateCANBusUsage walks every network and ECU held by NetworkMgt. It keeps
' one row per ECU, tagged with its ECUPartner, and when that row's state icon shows expanded it
' adds a block of rows tagged "Child" directly below it, one per counted PGN. Clicking a row's
' icon toggles that state: collapsing removes the child block at once, while expanding leaves the
' children to the next refresh. The load bars read shortBusLoad and longBusLoad under
' busLoadMutex, which btnReset_Click also takes before replacing them, and the increase, decrease
' and release handlers share one frame layout chosen by the range of the selected signal's input
' ID.
Imports RavenVBJ1939Stack
Imports LongCanMsgLib
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    'These STRUCTS are used for tracking bus load(i.e. utilization).

    'VM716, add mouse click functionality to ListView
    Private Sub BusUsageListView_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BusUsageListView.MouseClick
        'VM59
        If BusUsageListView.Items.Count > 0 Then
            ' Row height is read from the first row and used for every row, which is why the list
            ' must hold at least one row before any of this runs.
            Dim itemHeight As Double = BusUsageListView.Items(0).Bounds.Height
            'Start Click within left-hand side of row label box.
            If e.X <= 14 And e.X >= 3 Then
                ' Only clicks between x = 3 and x = 14, the state icon column, reach here;
                ' positions below are measured from the top row currently scrolled into view.
                Dim topOfList As Integer = BusUsageListView.TopItem.Position.Y
                Dim positionOfClickWithinList As Integer
                If e.Y > topOfList Then
                    ' The offset within a row must fall within 5 pixels of the row's middle: with
                    ' itemHeight 17, topOfList 0 and e.Y 42, 42 Mod 17 is 8, which is inside 3.5
                    ' to 13.5, so the click counts.
                    positionOfClickWithinList = (e.Y - topOfList) Mod itemHeight
                    If positionOfClickWithinList >= (itemHeight / 2) - 5 And positionOfClickWithinList <= (itemHeight / 2) + 5 Then
                        Dim topItem As Integer = BusUsageListView.TopItem.Index
                        ' Continuing the example, Floor(42 / 17) is 2 rows below the top visible
                        ' row, and adding TopItem.Index turns that into an index in Items, which
                        ' matters once the list is scrolled.
                        Dim clickedIndex As Integer = System.Math.Floor((e.Y - topOfList) / CInt(itemHeight))
                        clickedIndex += topItem
                        If clickedIndex < BusUsageListView.Items.Count Then
                            ' Expanding only flips the icon; UpdateCANBusUsage sees EXPANDED_ICON
                            ' on its next run and inserts the PGN rows then.
                            If BusUsageListView.Items(clickedIndex).StateImageIndex = DBListView1.DBListView1.COLLAPSED_ICON Then
                                BusUsageListView.Items(clickedIndex).StateImageIndex = DBListView1.DBListView1.EXPANDED_ICON
                            Else
                                BusUsageListView.Items(clickedIndex).StateImageIndex = DBListView1.DBListView1.COLLAPSED_ICON
                                ' Collapsing removes each following row tagged "Child" up to the
                                ' first row that is not; clickedIndex is not advanced after
                                ' RemoveAt because the next row slides into the same index.
                                clickedIndex += 1
                                While clickedIndex < BusUsageListView.Items.Count
                                    If BusUsageListView.Items(clickedIndex).Tag.ToString = "Child" Then
                                        BusUsageListView.Items.RemoveAt(clickedIndex)
                                    Else
                                        Exit While
                                    End If
                                End While
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ExpandBusUsageListView(ByRef objListViewItem As ListViewItem)
        '********************************************************************************
        'Description: This expands the PGN Counter list associated with the given Listview's object.
        '
        'Parameters: objListViewItem - object of Listview to which we wish to expand
        '
        'Returns: None
        '
        'Notes: None
        '
        'Modification history:
        '
        ' Date      Reason
        ' 10/31/13  Added error checking.
        '********************************************************************************
        If IsNothing(objListViewItem) Then
            Exit Sub
        End If

        Dim tempstring As String

        tempstring = objListViewItem.Text
        If tempstring = "--" Then
            Exit Sub
        End If

        Dim tempECU As ECUPartner
        ' The row's Tag is read as an ECUPartner, so the item must be an ECU row rather than a
        ' child row, whose Tag is the string "Child".
        tempECU = objListViewItem.Tag

        For Each keyValuePair As ECUPartner.PGNCounterStruct In tempECU.pgnActivity

        Next

    End Sub

    Private Sub UpdateCANBusUsage()
        '********************************************************************************
        ' Returns: none
        '
        ' Modification history:
        '
        ' Date      Reason
        ' 09/02/13  Re-factor based upon class NetworkMgt.
        ' 10/31/13  Incorporate bus load measurement
        '********************************************************************************
        '-------------------------------------------------------------------------------
        '
        'Local variables
        '
        Dim currentNetwork As Network
        Dim itemInBusUsageList As ListViewItem
        Dim currentECU As ECUPartner = Nothing
        Dim itemFound As Boolean = False
        Dim subItem As ListViewItem.ListViewSubItem
        Dim tempbstring() As String
        Dim tempstring As String
        Dim networkEntry As DictionaryEntry
        Dim i As Integer
        '
        'end variables

        Try
            ' Nothing in the list or the load bars changes until at least one network exists;
            ' BeginUpdate suspends redraw until the matching EndUpdate below or in the Catch.
            If NetworkMgt.NetworkCount > 0 Then
                BusUsageListView.BeginUpdate()

                ' One six-column buffer is reused for every row; New ListViewItem(String()) builds
                ' its subitems from the array's contents, so overwriting the array for the next
                ' row leaves earlier rows as they are.
                ReDim tempbstring(5)
                'enumerate through our network dictionary
                For Each networkEntry In NetworkMgt.Networks
                    'get the current network associated with our index
                    currentNetwork = CType(networkEntry.Value, Network)
                    itemInBusUsageList = Nothing
                    'enumerate through the list of ECUs associated with our current network
                    For Each currentECU In currentNetwork.MyECUList
                        itemFound = False
                        ' ECU row columns: two-digit hex address, "--", two blank columns, raw
                        ' message count, and that count as a percent of the network's total
                        ' rounded to two places, e.g. 250 of 1000 messages gives "25%".
                        tempbstring(0) = Hex(currentECU.address).PadLeft(2, "0")
                        tempbstring(1) = "--"
                        tempbstring(2) = ""
                        tempbstring(3) = ""
                        tempbstring(4) = currentECU.MyRawMsgCount
                        tempstring = CStr(System.Math.Round((currentECU.MyRawMsgCount / currentNetwork.MyMsgCount) * 100, 2))
                        tempbstring(5) = tempstring & "%"

                        ' An existing ECU row is found by comparing its Tag with the ECUPartner;
                        ' only subitems whose text differs are written, and columns 0 and 1 are
                        ' set only when the row is created.
                        For Each itemInBusUsageList In BusUsageListView.Items
                            If itemInBusUsageList.Tag.Equals(currentECU) Then
                                itemFound = True
                                subItem = itemInBusUsageList.SubItems.Item(2)
                                If subItem.Text <> tempbstring(2) Then
                                    subItem.Text = tempbstring(2)
                                End If
                                subItem = itemInBusUsageList.SubItems.Item(3)
                                If subItem.Text <> tempbstring(3) Then
                                    subItem.Text = tempbstring(3)
                                End If
                                subItem = itemInBusUsageList.SubItems.Item(4)
                                If subItem.Text <> tempbstring(4) Then
                                    subItem.Text = tempbstring(4)
                                End If
                                subItem = itemInBusUsageList.SubItems.Item(5)
                                If subItem.Text <> tempbstring(5) Then
                                    subItem.Text = tempbstring(5)
                                End If
                                Exit For
                            End If
                        Next
                        ' If no row matched, the For Each has left itemInBusUsageList on the last
                        ' row it visited, so it is replaced by the new ECU row here; after this
                        ' block the variable refers to this ECU's row in both cases, and new rows
                        ' start collapsed.
                        If Not itemFound Then
                            itemInBusUsageList = New ListViewItem(tempbstring)
                            itemInBusUsageList.Tag = currentECU
                            itemInBusUsageList.StateImageIndex = DBListView1.DBListView1.COLLAPSED_ICON
                            BusUsageListView.Items.Add(itemInBusUsageList)
                        End If


                        If Not IsNothing(itemInBusUsageList) Then
                            If itemInBusUsageList.StateImageIndex = DBListView1.DBListView1.EXPANDED_ICON Then

                                ' Each counted PGN gives one child row: blank first column,
                                ' four-digit hex PGN, DLC followed by the data bytes in hex, last
                                ' timestamp, count, and percent of the network total.
                                For Each currentPGNActivityKV As ECUPartner.PGNCounterStruct In currentECU.pgnActivity
                                    tempbstring(0) = ""
                                    tempbstring(1) = Hex(CANDef.GetPGN(currentPGNActivityKV.msg)).PadLeft(4, "0")
                                    tempstring = ""
                                    For i = 0 To currentPGNActivityKV.msg.m_bDLC - 1
                                        tempstring &= Hex(currentPGNActivityKV.msg.m_bData(i)).PadLeft(2, "0") & " "
                                    Next
                                    tempbstring(2) = currentPGNActivityKV.msg.m_bDLC & "  " & tempstring
                                    tempbstring(3) = currentPGNActivityKV.msg.m_dblTime
                                    tempbstring(4) = currentPGNActivityKV.count
                                    ' A share is shown only for frames of 8 bytes or fewer; longer
                                    ' messages show "--" in that column.
                                    If currentPGNActivityKV.msg.m_bDLC <= 8 Then
                                        tempstring = CStr(System.Math.Round((currentPGNActivityKV.count / currentNetwork.MyMsgCount) * 100, 2))
                                        tempbstring(5) = tempstring & "%"
                                    Else
                                        tempbstring(5) = "--"
                                    End If

                                    itemFound = False

                                    ' The search starts just after itemInBusUsageList, which is
                                    ' reassigned inside this loop, so each later PGN is looked for
                                    ' after the previous PGN's row; the block ends at the first
                                    ' row not tagged "Child".
                                    For i = BusUsageListView.Items.IndexOf(itemInBusUsageList) + 1 To BusUsageListView.Items.Count - 1
                                        itemInBusUsageList = BusUsageListView.Items(i)
                                        If itemInBusUsageList.Tag.ToString = "Child" Then
                                            If itemInBusUsageList.SubItems(1).Text = tempbstring(1) Then
                                                itemFound = True
                                                If itemInBusUsageList.SubItems(2).Text <> tempbstring(2) Then
                                                    itemInBusUsageList.SubItems(2).Text = tempbstring(2)
                                                End If
                                                If itemInBusUsageList.SubItems(3).Text <> tempbstring(3) Then
                                                    itemInBusUsageList.SubItems(3).Text = tempbstring(3)
                                                End If
                                                If itemInBusUsageList.SubItems(4).Text <> tempbstring(4) Then
                                                    itemInBusUsageList.SubItems(4).Text = tempbstring(4)
                                                End If
                                                If itemInBusUsageList.SubItems(5).Text <> tempbstring(5) Then
                                                    itemInBusUsageList.SubItems(5).Text = tempbstring(5)
                                                End If
                                                Exit For
                                            End If
                                        Else
                                            Exit For
                                        End If
                                    Next
                                    ' When no row matched, i already marks where the new row
                                    ' belongs: the first non-child row if the loop exited there,
                                    ' or Items.Count if it ran off the end. With the ECU at 3,
                                    ' children at 4 and 5 and the next ECU at 6, i is 6, so the
                                    ' row goes at the end of the block.
                                    If Not itemFound Then
                                        itemInBusUsageList = New ListViewItem(tempbstring)
                                        itemInBusUsageList.Tag = "Child"
                                        BusUsageListView.Items.Insert(i, itemInBusUsageList)
                                    End If
                                Next
                            End If
                        End If
                    Next
                Next
                '
                'Calculate bus loading every "seconds"
                '
                longBusLoad.timer += 1
                ' longBusLoad.timer counts refreshes and is advanced even when this wait fails;
                ' the load figures are read and reset only if busLoadMutex is obtained within 5
                ' ms, otherwise the bars stay as they are and the bit counts keep accumulating.
                If busLoadMutex.WaitOne(5) Then
                    ' The code takes Timer1.Interval as the time per refresh: bits divided by the
                    ' interval, then by 2.5. With Interval 100 and 50000 bits, 50000 / 100 / 2.5
                    ' gives 200; the long average divides by Interval times the refresh count, so
                    ' 300 refreshes holding 15000000 bits also give 200.
                    Dim shortTimeAVG As Integer = CInt(shortBusLoad.numOfBits / (Timer1.Interval) / 2.5)
                    Dim longTimeAVG As Integer = CInt(longBusLoad.numOfBits / (Timer1.Interval * longBusLoad.timer) / 2.5)
                    ' The short window is cleared on each refresh that gets the mutex, so it
                    ' covers one interval.
                    shortBusLoad.timer = 0
                    shortBusLoad.numOfBits = 0
                    'Reset the long load timer whenever interval > 30 seconds and DO update progress bar, i.e. accumulate over longest interval of
                    '30 seconds. 
                    If longBusLoad.timer > (30 * 1000) / Timer1.Interval Then
                        longBusLoad.timer = 0
                        longBusLoad.numOfBits = 0
                    End If

                    ' The mutex is released before any control is touched; only the bit counts and
                    ' timers are read and reset under it.
                    busLoadMutex.ReleaseMutex()
                    'In case bus load exceeds maximum value (= 100% * 10 to account for single digit
                    'resolution in % below).
                    If shortTimeAVG > pbBusLoadShortTime.Maximum Then
                        ' Clamping is required because setting ProgressBar.Value above Maximum
                        ' throws, which would end the refresh in the Catch.
                        shortTimeAVG = pbBusLoadShortTime.Maximum
                    End If
                    pbBusLoadShortTime.Value = shortTimeAVG
                    ' The short-time marker moves only when a new peak is set; its x offset from
                    ' the bar's left is Width × peak / Maximum, e.g. Width 200, peak 500 and
                    ' Maximum 1000 place it 100 pixels in.
                    If shortBusLoad.maxLoad < shortTimeAVG Then
                        shortBusLoad.maxLoad = shortTimeAVG
                        btnMaxBusLoadShortTime.Location = New Point(CInt(pbBusLoadShortTime.Width * shortBusLoad.maxLoad / pbBusLoadShortTime.Maximum + pbBusLoadShortTime.Location.X), btnMaxBusLoadShortTime.Location.Y)
                    End If
                    If longTimeAVG > pbBusLoadLongTime.Maximum Then
                        longTimeAVG = pbBusLoadLongTime.Maximum
                    End If
                    pbBusLoadLongTime.Value = longTimeAVG
                    If longBusLoad.maxLoad < longTimeAVG Then
                        longBusLoad.maxLoad = longTimeAVG
                    End If
                    ' Unlike the short marker, the long marker is repositioned on every refresh
                    ' that gets the mutex, from the long peak.
                    btnMaxBusLoadLongTime.Location = New Point(CInt(pbBusLoadLongTime.Width * longBusLoad.maxLoad / pbBusLoadLongTime.Maximum + pbBusLoadLongTime.Location.X), btnMaxBusLoadLongTime.Location.Y)
                End If
                BusUsageListView.EndUpdate()
                BusUsageListView.Update()
            End If
            ' The count includes child PGN rows as well as ECU rows, and it is also written when
            ' no network exists.
            txtECUCount.Text = BusUsageListView.Items.Count
        Catch ex As Exception
            ' A failed refresh still ends the BeginUpdate above, so the list keeps redrawing.
            BusUsageListView.EndUpdate()
        End Try

    End Sub

    ''' <summary>
    ''' Starts the bus usage counts and load bars again from zero.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReset.Click
        ' Zeroes the message counters on every network, ECU and PGN counter; the PGN entries
        ' themselves stay in pgnActivity, so they reappear with count 0.
        For Each networkEntry As DictionaryEntry In NetworkMgt.Networks
            Dim currentNetwork As Network = CType(networkEntry.Value, Network)
            currentNetwork.MyMsgCount = 0
            For Each currentECU As ECUPartner In currentNetwork.MyECUList
                currentECU.MyRawMsgCount = 0
                For p As Integer = 0 To currentECU.pgnActivity.Count - 1
                    Dim counter As ECUPartner.PGNCounterStruct = currentECU.pgnActivity(p)
                    counter.count = 0
                    currentECU.pgnActivity(p) = counter
                Next
            Next
        Next
        ' The load structures are replaced while holding busLoadMutex, the same lock
        ' UpdateCANBusUsage takes before reading them; unlike there, this wait has no timeout.
        busLoadMutex.WaitOne()
        shortBusLoad = New BusLoadStruct
        longBusLoad = New BusLoadStruct
        busLoadMutex.ReleaseMutex()
        pbBusLoadShortTime.Value = 0
        pbBusLoadLongTime.Value = 0
        ' The markers go back to the bars' left edge, the position matching a zero peak.
        btnMaxBusLoadShortTime.Left = pbBusLoadShortTime.Left
        btnMaxBusLoadLongTime.Left = pbBusLoadLongTime.Left
        ' All rows, children included, are removed; the next refresh recreates each ECU row
        ' collapsed.
        BusUsageListView.Items.Clear()
    End Sub

    ''' <summary>
    ''' Reads the first two characters of tempString as one hex byte, high digit first; the string
    ''' needs at least two characters, and any beyond the second are ignored. For "3f", 3 × 16 + 15
    ''' gives 63.
    ''' </summary>
    Function StringToHexByte(ByVal tempString As String) As Byte
        Dim hexbyte As Byte = 0
        Dim i As Byte = 0

        For i = 0 To 1
            hexbyte = hexbyte * 16
            Select Case tempString.ToUpper.Chars(i)
                Case "A"c
                    hexbyte += 10
                Case "B"c
                    hexbyte += 11
                Case "C"c
                    hexbyte += 12
                Case "D"c
                    hexbyte += 13
                Case "E"c
                    hexbyte += 14
                Case "F"c
                    hexbyte += 15
                ' Digits go through Val, so 0 to 9 give their value and any other character gives
                ' 0; e.g. "G7" reads as 7.
                Case Else
                    hexbyte += CByte(Val(tempString.ToUpper.Chars(i)))
            End Select
        Next

        Return hexbyte
    End Function

    'VM723 Add Health Test Button for testing IOC
    Private Sub btnSTXHealthTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSTXHealthTest.Click
        'This button sends a proprietary message (DLC 10):
        'Byte 1: Test Command Byte: 0xA0 = IOC health test
        'Byte 2: 0xnn - Test type
        'Byte 3: 0xnn - Byte 3:  Amplitude LSB
        'Byte 4: 0xnn - Byte 3:  Amplitude MSB
        'Byte 5: 0xnn Rate command LSB: Rate Command sent to LVMach.  Multiply times 100 (i.e. Hz*100).
        'Byte 6: 0xnn Rate command MSB
        'Byte 7: 0xnn Terminating Rate command LSB: Rate Command sent to LVMach.  Multiply times 100 (i.e. Hz*100).

        'Byte 8: 0xnn Terminating Rate command MSB: Rate Command sent to LVMach.  Multiply times 100 (i.e. Hz*100).

        'Byte 9: (optional)0xnn Test Duration x 0.1 seconds. LSB: (e.g. 100 = 10 seconds), assume zero for infinite if this byte is missing.
        'Byte 10:0xnn Test Duration x 0.1 seconds. MSB: 
        Dim testType As Integer = 0
        Dim tempamplitude As Double = 0
        Dim tempstartingfreq As Double = 0
        Dim tempending As Double = 0
        Dim tempduration As Integer = 0
        ' The message buffer has room for 1785 bytes, though only ten are filled and DLC is set to
        ' 10.
        Dim numBytes As Integer = 1785
        Dim TXCanMsg As LongCanMsg = New LongCanMsg(numBytes)
        Dim tempstring As String
        ' A non-numeric answer, including a cancelled box, ends the handler before anything is
        ' sent; the duration prompt below is the exception and falls back to 0.
        tempstring = InputBox("Enter test type as integer.", "Test Type")
        If IsNumeric(tempstring) Then
            testType = CInt(tempstring)
        Else
            Exit Sub
        End If
        ' Types 12 and 13 ask for control effort in percent and other types for amplitude in
        ' degrees; both answers go into the same two bytes.
        If testType = 12 Or testType = 13 Then
            tempstring = InputBox("Enter desired control effort in %.", "Amplitude")
        Else
            tempstring = InputBox("Enter desired signal amplitude in degrees.", "Amplitude")
        End If
        If IsNumeric(tempstring) Then
            tempamplitude = CDbl(tempstring)
        Else
            Exit Sub
        End If
        ' Only types 10 to 13 ask for a starting frequency; for other types it stays 0, which also
        ' skips the ending-frequency prompt below.
        If testType >= 10 And testType <= 13 Then
            tempstring = InputBox("Enter starting frequency in Hz.", "Start Freq")
            If IsNumeric(tempstring) Then
                tempstartingfreq = CDbl(tempstring)
            Else
                Exit Sub
            End If
        End If
        If tempstartingfreq > 0 Then
            tempstring = InputBox("Enter ending frequency in Hz.", "Stop Freq")
            If IsNumeric(tempstring) Then
                tempending = CDbl(tempstring)
            Else
                Exit Sub
            End If
        End If


        tempstring = InputBox("Enter duration of test in seconds or 0 if no time limit is needed.", "Test duration")
        If IsNumeric(tempstring) Then
            ' Seconds become tenths of a second, e.g. 15 gives 150.
            tempduration = CInt(tempstring)
            tempduration *= 10

        Else
            tempduration = 0
        End If
        ' The transmit list is emptied and redrawn before the health test message is added to it.
        txMsgListView.Items.Clear()
        UpdateTxMsgList()
        TXCanMsg.m_dwID = &H18EF9000
        'if PGS number is LESS than 61439, then it's a PDU1 message and message needs to be addressed SA or DA. 
        TXCanMsg.m_bDLC = 10
        TXCanMsg.m_dblTime = 0
        TXCanMsg.m_Network = 0
        ' 160 is the 0xA0 command byte; indexes here are zero-based, one below the byte numbers in
        ' the comment above.
        TXCanMsg.m_bData(0) = 160
        TXCanMsg.m_bData(1) = CByte(testType)
        ' Values are split low byte first: amplitude 300 gives 0x2C then 0x01, and 12.5 Hz is
        ' scaled to 1250, giving 0xE2 then 0x04; CInt rounds, so anything finer than one unit or
        ' 0.01 Hz does not reach the frame.
        TXCanMsg.m_bData(2) = CInt(tempamplitude) And 255
        TXCanMsg.m_bData(3) = (CInt(tempamplitude) >> 8) And 255
        TXCanMsg.m_bData(4) = CInt(tempstartingfreq * 100) And 255
        TXCanMsg.m_bData(5) = (CInt(tempstartingfreq * 100) >> 8) And 255
        TXCanMsg.m_bData(6) = CInt(tempending * 100) And 255
        TXCanMsg.m_bData(7) = (CInt(tempending * 100) >> 8) And 255
        TXCanMsg.m_bData(8) = tempduration And 255
        ' Shift binds tighter than And in Visual Basic, so this is the duration's high byte, e.g.
        ' 0x00 for 150.
        TXCanMsg.m_bData(9) = tempduration >> 8 And 255
        AddXMitMessageToList(TXCanMsg)
        cbPauseOrInterval.Checked = False
    End Sub

    ''' <summary>
    ''' Sends an adjust command for the signal selected in parseListView when the button is pressed;
    ''' btnDecreaseIncrease_MouseUp sends the matching release frame. IDs of 0x100000 or more match
    ''' no branch and send nothing.
    ''' </summary>
    Private Sub btnIncrease_MouseDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnIncrease.MouseDown
        If IsNothing(CANDef.msgDef) Then
            Exit Sub
        End If
        Dim itemIndexCollection As ListView.SelectedIndexCollection = parseListView.SelectedIndices
        Dim selectedItemIndex As Integer
        Dim signalCodeScope As Integer = 0
        Dim parentECU As ECUPartner
        If itemIndexCollection.Count > 0 Then
            selectedItemIndex = itemIndexCollection(0)
            ' The signal name comes from column 2 of the first selected row, and the parent ECU
            ' from the late-bound Parent property of that row's Tag.
            signalCodeScope = CANDef.msgDef.GetSignalInputIDField(parseListView.Items(selectedItemIndex).SubItems.Item(2).Text)
            parentECU = CType(parseListView.Items(selectedItemIndex).Tag.Parent, ECUPartner)
        Else
            Exit Sub
        End If
        Dim TXCanMsg As LongCanMsg
        Dim tempNetwork As Network = Nothing
        Dim tempMessageStatus As MessageStatus = Nothing

        ' IDs 1 to 255 use a fixed-address four-byte frame: 0xB1, the ID, 0, then 2 to increase (1
        ' in the decrease handler, 0 on release); the parent ECU is not needed to build this
        ' frame's ID.
        If signalCodeScope > 0 And signalCodeScope < 256 Then
            'VM723 This code was taken from NetworkMgt.rstAllothers below.
            TXCanMsg = New LongCanMsg(8)
            TXCanMsg.m_dwID = Val(&H18EF9010)
            TXCanMsg.m_dblTime = 0
            TXCanMsg.m_bDLC = 4
            TXCanMsg.m_bData(0) = Val(&HB1)
            TXCanMsg.m_bData(1) = signalCodeScope
            TXCanMsg.m_bData(2) = 0
            TXCanMsg.m_bData(3) = &H2
            NetworkMgt.TxMsgHandler(TXCanMsg, parentECU, tempNetwork, tempMessageStatus)

        ElseIf signalCodeScope <= &H7FFFF Then

            If IsNothing(parentECU) Then
                MsgBox("No parent ECU found for this signal!")
                Exit Sub
            End If

            TXCanMsg = New LongCanMsg

            ' IDs up to 0x7FFFF, and zero or negative values that fail the first test, use 0xB1
            ' with the ID packed low byte first into bytes 1 to 3; its top bits reach only bit 2
            ' of byte 3, leaving bit 3 free for the increase flag 0x08. E.g. 0x12345 gives 0x45,
            ' 0x23, 0x09.
            TXCanMsg.m_bData(0) = &HB1
            TXCanMsg.m_bData(1) = signalCodeScope And &HFF
            TXCanMsg.m_bData(2) = (signalCodeScope >> 8) And &HFF
            TXCanMsg.m_bData(3) = (signalCodeScope >> 16) And &HFF

            TXCanMsg.m_bData(3) = TXCanMsg.m_bData(3) Or &H8

            ' Bytes 4 to 7 are filled with 0xFF.
            TXCanMsg.m_bData(4) = &HFF
            TXCanMsg.m_bData(5) = &HFF
            TXCanMsg.m_bData(6) = &HFF
            TXCanMsg.m_bData(7) = &HFF

            ' The ECU address goes into bits 8 to 15 of the ID, e.g. address 0x2A gives
            ' 0x18EF2A00.
            TXCanMsg.m_dwID = &H18EF0000 Or (parentECU.address << 8)
            TXCanMsg.m_bDLC = 8

            NetworkMgt.TxMsgHandler(TXCanMsg, parentECU, tempNetwork, tempMessageStatus)

        ElseIf signalCodeScope < &H100000 Then

            If IsNothing(parentECU) Then
                MsgBox("No parent ECU found for this signal!")
                Exit Sub
            End If

            TXCanMsg = New LongCanMsg

            ' IDs from 0x80000 to 0xFFFFF use command 0xB5; their top bits fill bits 0 to 3 of
            ' byte 3, so the increase flag moves up to 0x10. E.g. 0x8ABCD gives 0xCD, 0xAB, 0x18.
            TXCanMsg.m_bData(0) = &HB5
            TXCanMsg.m_bData(1) = signalCodeScope And &HFF
            TXCanMsg.m_bData(2) = (signalCodeScope >> 8) And &HFF
            TXCanMsg.m_bData(3) = (signalCodeScope >> 16) And &HFF

            TXCanMsg.m_bData(3) = TXCanMsg.m_bData(3) Or &H10

            TXCanMsg.m_bData(4) = &HFF
            TXCanMsg.m_bData(5) = &HFF
            TXCanMsg.m_bData(6) = &HFF
            TXCanMsg.m_bData(7) = &HFF

            TXCanMsg.m_dwID = &H18EF0000 Or (parentECU.address << 8)
            TXCanMsg.m_bDLC = 8

            NetworkMgt.TxMsgHandler(TXCanMsg, parentECU, tempNetwork, tempMessageStatus)
        End If


    End Sub


    ''' <summary>
    ''' Same frames as btnIncrease_MouseDown with the decrease flags: 1 in the short frame, 0x10 for
    ''' 0xB1 frames and 0x20 for 0xB5 frames.
    ''' </summary>
    Private Sub btnDecrease_MouseDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDecrease.MouseDown
        If IsNothing(CANDef.msgDef) Then
            Exit Sub
        End If
        Dim itemIndexCollection As ListView.SelectedIndexCollection = parseListView.SelectedIndices
        Dim selectedItemIndex As Integer
        Dim signalCodeScope As Integer = 0
        Dim parentECU As ECUPartner
        If itemIndexCollection.Count > 0 Then
            selectedItemIndex = itemIndexCollection(0)
            signalCodeScope = CANDef.msgDef.GetSignalInputIDField(parseListView.Items(selectedItemIndex).SubItems.Item(2).Text)
            parentECU = CType(parseListView.Items(selectedItemIndex).Tag.Parent, ECUPartner)
        Else
            Exit Sub
        End If
        Dim TXCanMsg As LongCanMsg
        Dim tempNetwork As Network = Nothing
        Dim tempMessageStatus As MessageStatus = Nothing

        If signalCodeScope > 0 And signalCodeScope < 256 Then
            'VM723 This code was taken from NetworkMgt.rstAllothers below.
            TXCanMsg = New LongCanMsg(8)
            TXCanMsg.m_dwID = Val(&H18EF9010)
            TXCanMsg.m_dblTime = 0
            TXCanMsg.m_bDLC = 4
            TXCanMsg.m_bData(0) = Val(&HB1)
            TXCanMsg.m_bData(1) = signalCodeScope
            TXCanMsg.m_bData(2) = 0
            TXCanMsg.m_bData(3) = &H1
            NetworkMgt.TxMsgHandler(TXCanMsg, parentECU, tempNetwork, tempMessageStatus)

        ElseIf signalCodeScope <= &H7FFFF Then

            If IsNothing(parentECU) Then
                MsgBox("No parent ECU found for this signal!")
                Exit Sub
            End If

            TXCanMsg = New LongCanMsg

            TXCanMsg.m_bData(0) = &HB1
            TXCanMsg.m_bData(1) = signalCodeScope And &HFF
            TXCanMsg.m_bData(2) = (signalCodeScope >> 8) And &HFF
            TXCanMsg.m_bData(3) = (signalCodeScope >> 16) And &HFF

            ' 0x10 is the decrease flag for 0xB1 frames, while for 0xB5 frames the same value
            ' means increase, so the flag must match the command byte.
            TXCanMsg.m_bData(3) = TXCanMsg.m_bData(3) Or &H10

            TXCanMsg.m_bData(4) = &HFF
            TXCanMsg.m_bData(5) = &HFF
            TXCanMsg.m_bData(6) = &HFF
            TXCanMsg.m_bData(7) = &HFF

            TXCanMsg.m_dwID = &H18EF0000 Or (parentECU.address << 8)
            TXCanMsg.m_bDLC = 8

            NetworkMgt.TxMsgHandler(TXCanMsg, parentECU, tempNetwork, tempMessageStatus)

        ElseIf signalCodeScope < &H100000 Then

            If IsNothing(parentECU) Then
                MsgBox("No parent ECU found for this signal!")
                Exit Sub
            End If

            TXCanMsg = New LongCanMsg

            TXCanMsg.m_bData(0) = &HB5
            TXCanMsg.m_bData(1) = signalCodeScope And &HFF
            TXCanMsg.m_bData(2) = (signalCodeScope >> 8) And &HFF
            TXCanMsg.m_bData(3) = (signalCodeScope >> 16) And &HFF

            ' 0x20 sits just above the four ID bits this layout uses in byte 3.
            TXCanMsg.m_bData(3) = TXCanMsg.m_bData(3) Or &H20

            TXCanMsg.m_bData(4) = &HFF
            TXCanMsg.m_bData(5) = &HFF
            TXCanMsg.m_bData(6) = &HFF
            TXCanMsg.m_bData(7) = &HFF

            TXCanMsg.m_dwID = &H18EF0000 Or (parentECU.address << 8)
            TXCanMsg.m_bDLC = 8

            NetworkMgt.TxMsgHandler(TXCanMsg, parentECU, tempNetwork, tempMessageStatus)
        End If


    End Sub


    ''' <summary>
    ''' Releasing either button sends the pressed frame with the direction cleared, so the result
    ''' does not depend on which button was released.
    ''' </summary>
    Private Sub btnDecreaseIncrease_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDecrease.MouseUp, btnIncrease.MouseUp
        If IsNothing(CANDef.msgDef) Then
            Exit Sub
        End If
        Dim itemIndexCollection As ListView.SelectedIndexCollection = parseListView.SelectedIndices
        Dim selectedItemIndex As Integer
        Dim signalCodeScope As Integer = 0
        Dim parentECU As ECUPartner
        If itemIndexCollection.Count > 0 Then
            selectedItemIndex = itemIndexCollection(0)
            signalCodeScope = CANDef.msgDef.GetSignalInputIDField(parseListView.Items(selectedItemIndex).SubItems.Item(2).Text)
            parentECU = CType(parseListView.Items(selectedItemIndex).Tag.Parent, ECUPartner)
        Else
            Exit Sub
        End If
        Dim TXCanMsg As LongCanMsg
        Dim tempNetwork As Network = Nothing
        Dim tempMessageStatus As MessageStatus = Nothing

        If signalCodeScope > 0 And signalCodeScope < 256 Then
            'VM723 This code was taken from NetworkMgt.rstAllothers below.
            TXCanMsg = New LongCanMsg(8)
            TXCanMsg.m_dwID = Val(&H18EF9010)
            TXCanMsg.m_dblTime = 0
            TXCanMsg.m_bDLC = 4
            TXCanMsg.m_bData(0) = Val(&HB1)
            TXCanMsg.m_bData(1) = signalCodeScope
            TXCanMsg.m_bData(2) = 0
            ' Zero here, where a press sent 1 or 2.
            TXCanMsg.m_bData(3) = 0
            NetworkMgt.TxMsgHandler(TXCanMsg, parentECU, tempNetwork, tempMessageStatus)

        ElseIf signalCodeScope <= &H7FFFF Then

            If IsNothing(parentECU) Then
                MsgBox("No parent ECU found for this signal!")
                Exit Sub
            End If

            TXCanMsg = New LongCanMsg

            TXCanMsg.m_bData(0) = &HB1
            TXCanMsg.m_bData(1) = signalCodeScope And &HFF
            TXCanMsg.m_bData(2) = (signalCodeScope >> 8) And &HFF
            TXCanMsg.m_bData(3) = (signalCodeScope >> 16) And &HFF

            ' Or &H0 leaves byte 3 holding only the top bits of the ID.
            TXCanMsg.m_bData(3) = TXCanMsg.m_bData(3) Or &H0

            TXCanMsg.m_bData(4) = &HFF
            TXCanMsg.m_bData(5) = &HFF
            TXCanMsg.m_bData(6) = &HFF
            TXCanMsg.m_bData(7) = &HFF

            TXCanMsg.m_dwID = &H18EF0000 Or (parentECU.address << 8)
            TXCanMsg.m_bDLC = 8

            NetworkMgt.TxMsgHandler(TXCanMsg, parentECU, tempNetwork, tempMessageStatus)

        ElseIf signalCodeScope < &H100000 Then

            If IsNothing(parentECU) Then
                MsgBox("No parent ECU found for this signal!")
                Exit Sub
            End If

            TXCanMsg = New LongCanMsg

            TXCanMsg.m_bData(0) = &HB5
            TXCanMsg.m_bData(1) = signalCodeScope And &HFF
            TXCanMsg.m_bData(2) = (signalCodeScope >> 8) And &HFF
            TXCanMsg.m_bData(3) = (signalCodeScope >> 16) And &HFF

            TXCanMsg.m_bData(3) = TXCanMsg.m_bData(3) Or &H0

            TXCanMsg.m_bData(4) = &HFF
            TXCanMsg.m_bData(5) = &HFF
            TXCanMsg.m_bData(6) = &HFF
            TXCanMsg.m_bData(7) = &HFF

            TXCanMsg.m_dwID = &H18EF0000 Or (parentECU.address << 8)
            TXCanMsg.m_bDLC = 8

            NetworkMgt.TxMsgHandler(TXCanMsg, parentECU, tempNetwork, tempMessageStatus)
        End If


    End Sub

End Class
