' Logs CAN messages to a text file and keeps the form's message list, diagnostic-trouble-code
' views, status strip and programming progress up to date. WriteCANMsgToFile holds writeFileMutex
' for each write and picks one of two line layouts, depending on a format menu item. The other
' Update routines may be called from background threads, so each one re-invokes itself on the UI
' thread before it touches a control. UpdateDMViewer rebuilds the ECU list and then refreshes both
' DTC lists, and those lists read whichever ECU is selected after the rebuild. The column-click,
' pause and clear handlers control how the message list is sorted and redrawn.
Option Explicit On

Imports DBListView1
Imports System.Threading
Imports System.Collections.Generic
Imports System.IO
Imports LongCanMsgLib
Imports RavenVBJ1939Stack
Imports System.Text.RegularExpressions


Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes one message as one log line, plus a second line when the message carries an error
    ''' string. Nothing is written unless logging is active and f1Writer exists.
    ''' </summary>
    Private Sub WriteCANMsgToFile(ByVal lMsg As LongCANMsg)

        ' Waits at most 10 ms for the file lock. If the lock is busy, this message is left out of
        ' the log rather than stalling the caller.
        If writeFileMutex.WaitOne(10) = False Then Exit Sub
        ' Frames longer than 8 data bytes are never logged. The lock was already taken, so this
        ' early exit must release it itself.
        If lMsg.m_bDLC > 8 Then ' Option to filter everything greater than 8 bytes for easy write to Vector format or output to session file
            writeFileMutex.ReleaseMutex()
            Exit Sub
        End If

        Try
        ' Layout used when the format menu item is checked: time, channel, ID with an "x" suffix,
        ' direction, "d", length and data bytes.
        If loggingActive And (Not IsNothing(f1Writer)) And SaveInVectorFormatToolStripMenuItem.Checked Then

            ' Converts seconds to whole microseconds, pads them to at least 7 digits and then
            ' right-aligns in 10 characters. For example, 1.5 s becomes "   1500000" and 0.000123
            ' s becomes "   0000123".
            Dim CurTime As String = CStr(CLng(lMsg.m_dblTime * 1000000)).PadLeft(7, "0").PadLeft(10, " ")
            ' Inserts a point six digits from the end, so the examples become "   1.500000" and "
            ' 0.000123".
            CurTime = CurTime.Insert(CurTime.Length - 6, ".")

            Dim strNetwork As String
            ' Log channels start at 1, so a numeric network 0 is written as 1.
            If IsNumeric(lMsg.m_Network) Then
                strNetwork = (CInt(lMsg.m_Network) + 1).ToString
            Else
                ' If network #s are doing anything other than 0 or 1, bump the network up by one, we
                ' expect that they want 1 or 2 in the log file.
                strNetwork = lMsg.m_Network
                ' Keeps only the digits, so a name like "CAN1" is written as 2. A name with no
                ' digits makes CInt throw, and the Finally block still releases the lock.
                strNetwork = Regex.Replace(strNetwork, "[^0-9]", "")
                Dim regexResult = CInt(strNetwork) + 1
                strNetwork = regexResult
            End If

            Dim OutputLine As String = CurTime & " " & strNetwork.ToString & "  "
            ' The ID is always 8 hex digits here, whatever its type. For example, 0x18FEF100 gives
            ' "18FEF100x".
            OutputLine &= Hex(lMsg.m_dwID).PadLeft(8, "0") & "x       "

            If lMsg.m_TxMsg = True Then
                OutputLine &= "Tx"
            Else
                OutputLine &= "Rx"
            End If
            OutputLine &= "   d " & lMsg.m_bDLC.ToString & " "

            Dim tmpData As String = ""
            If lMsg.m_bDLC > 0 Then
                ' Each data byte becomes two hex digits followed by a space. The trailing space is
                ' trimmed below.
                For i = 0 To lMsg.m_bDLC - 1
                    tmpData &= Hex(lMsg.m_bData(i)).PadLeft(2, "0") & " "
                Next
            End If
            tmpData = Trim(tmpData)
            OutputLine &= tmpData

            f1Writer.WriteLine(OutputLine)

            If lMsg.MyEString <> vbNullString Then
                ' The message's error text goes on its own indented line directly after the frame
                ' line.
                f1Writer.WriteLine("     " & lMsg.MyEString)
            End If

        ElseIf (loggingActive And (Not IsNothing(f1Writer))) Then

            If Not IsNothing(f1Writer.BaseStream) Then

                Dim OutputLine As String

                If lMsg.m_TxMsg = True Then
                    OutputLine = "t "
                Else
                    OutputLine = "r "
                End If

                If lMsg.m_idType = LongCANMsg.IDTypeEnum.XTD Then
                    OutputLine &= "xtd "
                Else
                    OutputLine &= "std "
                End If

                ' re-orient the network channel for writing out
                Dim strNetwork As String
                If IsNumeric(lMsg.m_Network) Then
                    strNetwork = (CInt(lMsg.m_Network) + 1).ToString
                Else
                    ' If network #s are doing anything other than 0 or 1, bump the network up by one, we
                    ' expect that they want 1 or 2 in the log file.
                    strNetwork = lMsg.m_Network
                    strNetwork = Regex.Replace(strNetwork, "[^0-9]", "")
                    Dim regexResult = CInt(strNetwork) + 1
                    strNetwork = regexResult
                End If

                OutputLine &= strNetwork.ToString & " "

                If lMsg.m_idType = LongCANMsg.IDTypeEnum.XTD Then
                    ' Extended IDs take 8 hex digits and standard IDs take 3. For example, 0x7DF
                    ' gives "7DF".
                    OutputLine &= lMsg.m_dwID.ToString("X8")
                Else
                    OutputLine &= lMsg.m_dwID.ToString("X3")
                End If

                OutputLine &= " " & lMsg.m_bDLC.ToString & " "

                Dim tmpData As String = ""
                For i = 0 To lMsg.m_bDLC - 1
                    tmpData &= Hex(lMsg.m_bData(i)).PadLeft(2, "0") & " "
                Next
                tmpData = Trim(tmpData)
                ' Pads the data to 24 characters, which is the width of 8 bytes written as "XX "
                ' with the last space trimmed. This keeps the later columns aligned for any DLC.
                OutputLine &= tmpData.PadRight(24)

                OutputLine &= "0   0 "

                ' The timestamp here is whole microseconds, zero-padded to 10 digits with no
                ' decimal point. For example, 1.5 s gives "0001500000".
                OutputLine &= CStr(CLng(lMsg.m_dblTime * 1000000)).PadLeft(10, "0") & "    //... "

                Dim tmpName As String = ""
                Dim tmpSaName As String = ""
                ' The name comes first from the loaded message definitions, if there are any.
                If Not IsNothing(CANDef.msgDef) Then
                    tmpName = CANDef.msgDef.GetPGNNameFromDB(lMsg)
                End If

                If Not IsNothing(tmpName) AndAlso tmpName <> "" Then

                Else
                    ' When the definitions give no name, the non-user-defined PGN decoder is
                    ' tried. If that also fails, the name is left empty.
                    If NonUserDefinedPGNDecoder.GetNameFieldFromNUDPGN(lMsg, tmpName) Then
                        'We found a name
                    Else
                        tmpName = ""
                    End If
                End If
                OutputLine &= tmpName

                f1Writer.WriteLine(OutputLine)

                If lMsg.MyEString <> vbNullString Then
                    f1Writer.WriteLine("    Warning : " & lMsg.MyEString)
                End If

            End If

        End If

        Finally
            ' This is the only release for every path that gets past the length filter, a
            ' failed write included.
            writeFileMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Adds a row to the message list. Invoke is synchronous, so a background caller waits until
    ''' the UI thread has added the row.
    ''' </summary>
    Private Sub UpdateRxMsgDisplay(ByVal lv As ListViewItem)
        If CanMsgListView.InvokeRequired Then
            Dim d As New UpdateRxMsgDisplayCallback(AddressOf UpdateRxMsgDisplay)
            Me.Invoke(d, New Object() {lv})
        Else
            ' update rx list.
            CanMsgListView.Items.Add(lv)
        End If
    End Sub

    ''' <summary>
    ''' Same as UpdateRxMsgDisplay, but adds a bare text row.
    ''' </summary>
    Private Sub UpdateRxMsgErrorDisplay(ByVal txt As String)
        If CanMsgListView.InvokeRequired Then
            Dim d As New UpdateRxMsgErrorDisplayCallback(AddressOf UpdateRxMsgErrorDisplay)
            Me.Invoke(d, New Object() {txt})
        Else
            ' update rx list.
            CanMsgListView.Items.Add(txt)
        End If
    End Sub

    ''' <summary>
    ''' Reports a failed transport-protocol session as an "ERRORS" row. Cancelled and Aborted
    ''' sessions show the detailed abort reason and the packet index. Unknown shows a generic
    ''' reason, and every other status adds nothing.
    ''' </summary>
    Private Sub TPSessionComplete(ByRef info As RavenVBJ1939Stack.TransportProtocol.tpMsg, ByVal ID As Integer, ByVal status As RavenVBJ1939Stack.TransportProtocol.TPSessionStatus)

        Dim errTex As String = Nothing

        If status = RavenVBJ1939Stack.TransportProtocol.TPSessionStatus.Cancelled Or status = RavenVBJ1939Stack.TransportProtocol.TPSessionStatus.Aborted Then
            ' The ECU address is shown as two hex digits, so address 5 appears as "0x05".
            errTex = "TP failure with ECU 0x" & Hex(info.destAddr).PadLeft(2, "0") & " -- " & RavenVBJ1939Stack.TransportProtocol.GetDetailedAbortDescriptionFromTP(info.abortReason) & "at packet: " & info.packetIndex
        ElseIf status = RavenVBJ1939Stack.TransportProtocol.TPSessionStatus.Unknown Then
            errTex = "TP failure with ECU 0x" & Hex(info.destAddr).PadLeft(2, "0") & " -- Reason Unknown."
        End If

        ' errTex is still Nothing for statuses that are not failures, so no row is added.
        If errTex <> vbNullString Then
            Dim x As New ListViewItem
            x.Name = "ERRORS"
            x.SubItems(0).Text = errTex
            UpdateRxMsgDisplay(x)
        End If

    End Sub

    ''' <summary>
    ''' Only a timeout produces an error row. Every other memory-access status passes silently.
    ''' </summary>
    Private Sub MemoryAccessOperationComplete(ByRef info As RavenVBJ1939Stack.MemAccess.MARequestStruct, ByRef data() As Byte, ByVal ID As Integer, ByVal status As RavenVBJ1939Stack.MemAccess.MAOpStatus)
        Dim errTex As String = Nothing

        If status = RavenVBJ1939Stack.MemAccess.MAOpStatus.Timeout Then
            errTex = "Memory access failure with ECU 0x" & Hex(info.address).PadLeft(2, "0") & " -- timeout."
        End If

        If errTex <> vbNullString Then
            Dim x As New ListViewItem
            x.Name = "ERRORS"
            x.SubItems(0).Text = errTex
            UpdateRxMsgDisplay(x)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the ECU list from every network, listing only ECUs that hold at least one active or
    ''' inactive DTC. The row the user had selected is restored by its handle.
    ''' </summary>
    Sub UpdateDMViewer()
        If IsNothing(lvDMECU) Then Exit Sub

        If lvDMECU.InvokeRequired Then
            Dim d As New UpdateDMViewerCallback(AddressOf UpdateDMViewer)
            lvDMECU.Invoke(d)
        Else
            Dim tmpSelectedDMHandle As Object = Nothing

            If lvDMECU.SelectedItems.Count > 0 Then
                ' Stores the handle instead of the row, because Items.Clear below discards every
                ' row object.
                tmpSelectedDMHandle = lvDMECU.SelectedItems(0).Tag.MyHandle
            End If

            lvDMECU.BeginUpdate()

            lvDMECU.Items.Clear()

            Dim NetworkEnum As IDictionaryEnumerator = RavenVBJ1939Stack.NetworkMgt.Networks.GetEnumerator()
            While NetworkEnum.MoveNext
                Dim net As DictionaryEntry = CType(NetworkEnum.Current, DictionaryEntry)

                ' new network
                ' find all the ECUPartners for this network.
                For Each kvp As DictionaryEntry In net.Value.MyAddressToECUPartnerTable
                    Dim ecu As RavenVBJ1939Stack.ECUPartner = kvp.Value
                    ' ECUs with no DTCs at all are left out of the list.
                    If ecu.dtc.ActiveDTCs.dtc.Count > 0 Or ecu.dtc.InactiveDTCs.dtc.Count > 0 Then
                        Dim lItem As ListViewItem = New ListViewItem
                        lItem.Tag = ecu
                        lItem.SubItems(0).Text = CStr(kvp.Key)
                        ' kvp.Value is an ECUPartner
                        ' Get the function code to display in the 2nd column
                        If ecu.addressClaimed = True Then
                            Dim fCode As String
                            ' The second column holds the function code from the ECU's name. It
                            ' shows "??" until the ECU has claimed an address.
                            fCode = CStr(RavenVBJ1939Stack.Network.jGetFuncCode(ecu.name))
                            If RavenVBJ1939Stack.Network.jGetManfCode(ecu.name) = J1939_003_DEFINED_MFG_CODES.MELVALIN_SERVICE Then
                                ' For this manufacturer code, bits 16–20 of the serial number are
                                ' appended. For example, serial 0x0A1234 gives (0x0A1234 >> 16)
                                ' And 0x1F = 10, so function 130 is shown as "130.10".
                                fCode &= "." & ((RavenVBJ1939Stack.Network.jGetSerialNo(ecu.name) >> 16) And &H1F)
                            End If
                            lItem.SubItems.Add(fCode)
                        Else
                            lItem.SubItems.Add("??")
                        End If
                        lItem.SubItems.Add(ecu.MyDescription)

                        If Not tmpSelectedDMHandle = Nothing Then
                            ' Re-selects the ECU whose handle matches the one saved before the
                            ' rebuild.
                            If ecu.MyHandle = tmpSelectedDMHandle Then
                                lItem.Selected = True
                                lvDMECU.Select()
                            End If
                        End If

                        lvDMECU.Items.Add(lItem)
                    End If
                Next kvp
            End While
            lvDMECU.EndUpdate()
            lvDMECU.Update()

            ' Runs after reselection, because both DTC views read lvDMECU's current selection.
            UpdateActiveDTCViewer()
            UpdateInActiveDTCViewer()

        End If
    End Sub


    ''' <summary>
    ''' Lists the selected ECU's active DTCs with SPN, FMI, count and time. If no ECU is selected,
    ''' the list is left as it was.
    ''' </summary>
    Sub UpdateActiveDTCViewer()
        If IsNothing(lvDMECU) Then Exit Sub
        If IsNothing(lvInactiveDTCs) Then Exit Sub
        If lvInactiveDTCs.InvokeRequired Then
            Dim d As New UpdateActiveDTCViewerCallback(AddressOf UpdateActiveDTCViewer)
            lvInactiveDTCs.Invoke(d)
        Else
            If lvDMECU.SelectedItems.Count > 0 Then
                Dim ecuP As RavenVBJ1939Stack.ECUPartner = lvDMECU.SelectedItems(0).Tag
                Dim dtcHash As Hashtable = ecuP.dtc.ActiveDTCs.dtc

                lvActiveDTCs.BeginUpdate()
                lvActiveDTCs.Items.Clear()

                Dim mDTC As RavenVBJ1939Stack.DTCClass.DTCStruct
                For Each m As DictionaryEntry In dtcHash
                    mDTC = m.Value
                    Dim addItem As New ListViewItem
                    addItem.SubItems(0).Text = mDTC.spn
                    addItem.SubItems.Add(mDTC.fmi)
                    addItem.SubItems.Add(mDTC.count)
                    addItem.SubItems.Add(mDTC.time)

                    If Not IsNothing(CANDef.msgDef) AndAlso Not IsNothing(CANDef.msgDef.dtcDescriptionTable) Then
                        ' Descriptions are looked up by "handle.SPN.FMI". For example, SPN 100 and
                        ' FMI 1 use the key "<handle>.100.1". If there is no match, the row simply
                        ' has no description column.
                        If CANDef.msgDef.dtcDescriptionTable.ContainsKey(ecuP.MyHandle & "." & mDTC.spn & "." & mDTC.fmi) Then
                            addItem.SubItems.Add(CANDef.msgDef.dtcDescriptionTable(ecuP.MyHandle & "." & mDTC.spn & "." & mDTC.fmi))
                        End If
                    End If

                    lvActiveDTCs.Items.Add(addItem)
                Next

                lvActiveDTCs.EndUpdate()
                lvActiveDTCs.Update()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors UpdateActiveDTCViewer, but uses the selected ECU's inactive DTCs and the inactive
    ''' list.
    ''' </summary>
    Sub UpdateInActiveDTCViewer()
        If IsNothing(lvDMECU) Then Exit Sub
        If IsNothing(lvInactiveDTCs) Then Exit Sub
        If lvInactiveDTCs.InvokeRequired Then
            Dim d As New UpdateInActiveDTCViewerCallback(AddressOf UpdateInActiveDTCViewer)
            lvInactiveDTCs.Invoke(d)
        Else
            If lvDMECU.SelectedItems.Count > 0 Then
                Dim ecuP As RavenVBJ1939Stack.ECUPartner = lvDMECU.SelectedItems(0).Tag
                Dim dtcHash As Hashtable = ecuP.dtc.InactiveDTCs.dtc

                lvInactiveDTCs.BeginUpdate()
                lvInactiveDTCs.Items.Clear()

                Dim mDTC As RavenVBJ1939Stack.DTCClass.DTCStruct
                For Each m As DictionaryEntry In dtcHash
                    mDTC = m.Value
                    Dim addItem As New ListViewItem
                    addItem.SubItems(0).Text = mDTC.spn
                    addItem.SubItems.Add(mDTC.fmi)
                    addItem.SubItems.Add(mDTC.count)
                    addItem.SubItems.Add(mDTC.time)

                    If Not IsNothing(CANDef.msgDef) AndAlso Not IsNothing(CANDef.msgDef.dtcDescriptionTable) Then
                        If CANDef.msgDef.dtcDescriptionTable.ContainsKey(ecuP.MyHandle & "." & mDTC.spn & "." & mDTC.fmi) Then
                            addItem.SubItems.Add(CANDef.msgDef.dtcDescriptionTable(ecuP.MyHandle & "." & mDTC.spn & "." & mDTC.fmi))
                        End If
                    End If

                    lvInactiveDTCs.Items.Add(addItem)
                Next

                lvInactiveDTCs.EndUpdate()
                lvInactiveDTCs.Update()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sorts the message list by the clicked column. Clicking the same column again flips the
    ''' direction.
    ''' </summary>
    Private Sub CanMsgListView_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles CanMsgListView.ColumnClick
        ' Determine whether the column is the same as the last column clicked.

        PauseRxMsgView(True)

        ' clear the signals from the sort...only if we do all these different tests...
        For i = CanMsgListView.Items.Count - 1 To 0 Step -1
            ' The loop walks backwards so removing a row never shifts rows it has not visited yet.
            ' The count check guards against the list shrinking while it runs.
            If i < CanMsgListView.Items.Count Then
                ' Expanded rows are collapsed and their "SIGNALS" detail rows removed, because
                ' sorting would otherwise pull detail rows away from their parent message.
                If CanMsgListView.Items.Item(i).StateImageIndex = DBListView1.DBListView1.EXPANDED_ICON Then
                    CanMsgListView.Items.Item(i).StateImageIndex = DBListView1.DBListView1.COLLAPSED_ICON
                End If
                If CanMsgListView.Items.Item(i).Name = "SIGNALS" Then
                    CanMsgListView.Items.Item(i).Remove()

                End If
            End If
        Next

        Dim newColHeader As ColumnHeader = CanMsgListView.Columns(e.Column)
        ' The first sort, or any sort on a new column, starts ascending.
        If IsNothing(CanMsgListViewSortColumn) Then
            CanMsgListViewSortOrder = SortOrder.Ascending
        Else
            If CanMsgListViewSortColumn = e.Column Then
                ' Reverse the current sort direction for this column.
                If CanMsgListViewSortOrder = SortOrder.Ascending Then
                    CanMsgListViewSortOrder = SortOrder.Descending
                Else
                    CanMsgListViewSortOrder = SortOrder.Ascending
                End If
            Else
                ' Sort a new column.
                CanMsgListViewSortOrder = SortOrder.Ascending
            End If
        End If

        CanMsgListViewSortColumn = e.Column

        ' The comparer is built for this one column and direction.
        CanMsgListView.ListViewItemSorter = New DBListViewComparer(CanMsgListViewSortColumn, CanMsgListViewSortOrder)


        '__ Now sort the List
        CanMsgListView.Sort()

        ' The sorter is removed after the one-time sort, because ListView keeps sorting on every
        ' insert while a sorter is set.
        CanMsgListView.ListViewItemSorter = Nothing

        ' Need to ensure that the view is always looking at the currently selected item
        ' or the first item in the list beyond the current scroll.
        If CanMsgListView.SelectedIndices.Count >= 1 Then
            ' Scrolls back to the first selected row, since sorting can move it out of view.
            CanMsgListView.EnsureVisible(CanMsgListView.SelectedIndices(0))
        End If

    End Sub

    '__ Show status bar total of the selected elements
    Private Sub CanMsgListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CanMsgListView.SelectedIndexChanged

        ' Selecting rows pauses the list, so rows do not move while the user inspects them.
        PauseRxMsgView(True)
        Dim SelCounter As Integer = CanMsgListView.SelectedItems.Count
        If SelCounter > 0 Then
            UpdateStatusDisplay(SelCounter & " messages were selected")
        Else
            UpdateStatusDisplay("No messages are selected")
        End If

    End Sub

    ''' <summary>
    ''' Toggles between paused and running, based on rxListPaused.
    ''' </summary>
    Private Sub btnPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPause.Click


        If rxListPaused = True Then
            PauseRxMsgView(False)
        Else
            PauseRxMsgView(True)
        End If

    End Sub

    ''' <summary>
    ''' Keeps the button text and rxListPaused in step. The button reads "Resume" while paused and
    ''' "Pause" while running.
    ''' </summary>
    Private Sub PauseRxMsgView(ByVal pause As Boolean)
        If pause = True Then
            btnPause.Text = "Resume"
            rxListPaused = True
        Else
            btnPause.Text = "Pause"
            rxListPaused = False
        End If
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click

        CanMsgListView.Items.Clear()
        ' EndUpdate lets the emptied list repaint. When paused, BeginUpdate is called again so
        ' drawing stays suspended.
        CanMsgListView.EndUpdate()
        CanMsgListView.Update()
        If rxListPaused = True Then
            CanMsgListView.BeginUpdate()
        End If

    End Sub

    ''' <summary>
    ''' Forwards ISO programming progress to the status text and progress bar. Any exception from
    ''' the display update is swallowed, so it never reaches the programming code.
    ''' </summary>
    Private Sub UpdateISOProgrammingStatus(ByVal state As String, ByVal completeLines As Integer, ByVal totalLines As Integer, ByVal stateEnum As RavenVBJ1939Stack.ECUProgrammingClass.BLState)
        Try
            UpdateStatusBarTextVal(state)
            UpdateStatusBar(completeLines, totalLines)
        Catch
            ' something went wrong updating the progress screen.
        End Try
    End Sub

    ''' <summary>
    ''' Same forwarding as UpdateISOProgrammingStatus, for the proprietary programming path.
    ''' </summary>
    Private Sub UpdatePropProgrammingStatus(ByVal state As String, ByVal completeLines As Integer, ByVal totalLines As Integer, ByVal stateID As Object)
        Try
            UpdateStatusBarTextVal(state)
            UpdateStatusBar(completeLines, totalLines)
        Catch
            ' something went wrong updating the progress screen.
        End Try

    End Sub

    ''' <summary>
    ''' Appends one status line to the programming log list, on the UI thread.
    ''' </summary>
    Public Sub UpdateProgrammingStatus(ByVal statusStr As String)

        If lbProgStatus.InvokeRequired Then
            Dim d As New UpdatelbProgStatusCallback(AddressOf UpdateProgrammingStatus)
            Me.Invoke(d, New Object() {statusStr})
        Else
            ' update text
            lbProgStatus.Items.Add(statusStr)
        End If

    End Sub

    ''' <summary>
    ''' Maps one programming error code to a message box. Only exact codes match, so a combined
    ''' value such as 3 falls to the unknown-error text.
    ''' </summary>
    Public Sub ProgrammingError(ByVal errorID As Integer, ByVal lineNumber As Integer)
        Dim errrorStr As String = ""

        Select Case errorID
            Case Is = 1
                errrorStr = "Hardware/Software Compatibility Error!"
            Case Is = 2
                errrorStr = "Hardware/Software Compatibility Error!"
            Case Is = 4
                errrorStr = "Wrong board configuration!"
            Case Is = 8
                errrorStr = "Flash has not been erased!"
            Case Is = 16

            Case Is = 32
                ' For codes 32 and 64, the lineNumber argument is put into the text as an address
                ' or a line number.
                errrorStr = "Flash readback error at address " & lineNumber

            Case Is = 64
                errrorStr = "Checksum error at line number " & lineNumber

            Case Is = 128
                errrorStr = "Invalid address!"

            Case Is = 256

            Case Is = 512

            Case Else
                errrorStr = "An unknown error has occurred!"

        End Select

        ' The message box is modal and blocks the calling thread until the user closes it.
        MsgBox(errrorStr, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Programming Error")

    End Sub

    Public Sub ProgrammingCompleteNotification()
        MsgBox("Programming has completed!", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "Programming Successfull")
    End Sub

    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Ctrl+Alt+D reveals the debug tab by adding it to the advanced tab control.
        If e.KeyCode = Keys.D And e.Alt And e.Control Then
            tabControlAdvancedUser.Controls.Add(tabPageDebug)
        End If
    End Sub

    ''' <summary>
    ''' Sets the progress bar, for example 40 of 100 lines. statusBarVal must lie between 0 and
    ''' statusBarMax, or the Value assignment throws.
    ''' </summary>
    Public Sub UpdateStatusBar(ByVal statusBarVal As Integer, ByVal statusBarMax As Integer)
        If Me.StatusStrip1.InvokeRequired Then
            Dim d As New UpdateStatusBarCallback(AddressOf UpdateStatusBar)
            Me.Invoke(d, New Object() {statusBarVal, statusBarMax})
        Else
            ' update text

            ' reset max clears the value, so you cannot set new maximum if it hasn't changed. >:(
            If Not StatusStripProgBar1.Maximum = statusBarMax Then
                ' Value is zeroed first, so a current value can never exceed a smaller new
                ' maximum.
                StatusStripProgBar1.Value = 0
                StatusStripProgBar1.Maximum = statusBarMax
            End If
            StatusStripProgBar1.Value = statusBarVal
            ' Refreshes at once, so progress shows even while the UI thread is busy.
            StatusStripProgBar1.ProgressBar.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Writes to the main status text panel, on the UI thread.
    ''' </summary>
    Private Sub UpdateStatusDisplay(ByVal statusStr As String)
        If Me.StatusStrip1.InvokeRequired Then
            Dim d As New UpdateStatusDisplayCallback(AddressOf UpdateStatusDisplay)
            Me.Invoke(d, New Object() {statusStr})
        Else
            ' update text
            StatusBarPanelText.Text = statusStr
        End If
    End Sub

    ''' <summary>
    ''' Writes to the StatusBarTxMsgs panel, which the programming-status handlers also use for
    ''' their state text.
    ''' </summary>
    Private Sub UpdateStatusBarTextVal(ByVal statusStr As String)
        If Me.StatusStrip1.InvokeRequired Then
            Dim d As New UpdateStatusBarTextValCallback(AddressOf UpdateStatusBarTextVal)
            Me.Invoke(d, New Object() {statusStr})
        Else
            ' update text
            StatusBarTxMsgs.Text = statusStr
        End If
    End Sub

End Class
