Imports System.IO
Imports System.Timers
Imports CANInterfaceLib.CANInterfaceClass
Imports System.Threading
Imports System.Collections
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Windows.Forms
Imports LongCanMsgLib
Imports RavenVBJ1939Stack


Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "Thread Entry "
#End Region

#Region "Form Closing, free unmanaged objects "

    Private Sub MainForm_Closing(sender As System.Object, e As CancelEventArgs) Handles Me.FormClosing

        ' The timers are stopped first so no tick runs against objects disposed below.
        Timer1.Enabled = False
        tmrDisplayUpdate.Enabled = False
        tmrSwitchGUIs.Enabled = False

        'dispose the Client for rx messages 
        If Not IsNothing(CANHardware) Then
            CANHardware.Dispose()
        End If
        'dispose the UDPClient 
        If Not IsNothing(udpPassThroughClient) Then
            udpPassThroughClient.Dispose()
        End If

        'close the logging file if open 
        Try
            ' The writer may never have been opened if logging was not started. Any failure here
            ' is ignored so shutdown continues.
            f1Writer.Flush()
            f1Writer.Close()
        Catch ex As Exception

        End Try


        If Not IsNothing(displayMsgs) Then
            ' Once adding is completed, ReceiveCANMsg can no longer queue messages, and its Add
            ' raises the "cannot be written" box instead.
            displayMsgs.CompleteAdding()
        End If

        If Not IsNothing(txMsgCollection) Then
            txMsgCollection.CompleteAdding()
        End If

        If Not IsNothing(txMsgObj) Then
            txMsgObj.Dispose()
        End If

        RavenVBJ1939Stack.NetworkMgt.CloseObj()

        If Not IsNothing(rxDisplayThread) Then
            ' The display thread may still wait on the UI thread, so it is aborted.
            rxDisplayThread.Abort()
        End If
        If Not IsNothing(playbackThread) Then
            playbackThread.Abort()
        End If
        UpdateWindowsConfig()

    End Sub
#End Region

#Region "Rx Messages"
    Private Sub CanRxMsgEvent(ByRef canMsg As LongCANMsg, ByVal probe As InterfaceInfoStruct) Handles CANHardware.RxCANMsg

        If UDPCANPassthroughToolStripMenuItem.Checked = True Then
            If Not IsNothing(canMsg) Then

                ' Only frames with at most 8 data bytes that this tool did not transmit are
                ' forwarded. Every frame still goes to the J1939 stack below, whether or not
                ' pass-through is on.
                If canMsg.m_bDLC <= 8 Then
                    If canMsg.m_TxMsg = False Then
                        udpPassThroughClient.TransmitMsg(canMsg)
                    End If
                End If
            End If

        End If
        If NetworkMgt.AddReceiveMessage(canMsg, Nothing) = False Then
            MsgBox("Message could not be added to VBJ1939Stack")
        End If

    End Sub
    ''' <param name="canMsg">LongCanMsg received from UDP port</param>
    Private Sub UDPPassThroughCANMsgEvent(ByRef canMsg As LongCanMsg) Handles udpPassThroughClient.ReceiveCANMsgs

        ' UDP frames always go out on the first network key. They are dropped while no network
        ' exists.
        If NetworkMgt.NetworkCount > 0 Then
            canMsg.m_Network = NetworkMgt.Networks.Keys(0)
            CANHardware.AddTxMsgToHwdQueue(canMsg)
        End If
    End Sub

    Private Function TransmitCANMsg(ByVal lMsg As LongCANMsg, ByVal networkKey As Object) As Boolean
        ' In silent mode the frame is dropped without reaching the hardware queue.
        If SilentModeToolStripMenuItem.Checked = False Then
            lMsg.m_Network = networkKey
            CANHardware.AddTxMsgToHwdQueue(lMsg)
        End If
    End Function

    Private Sub CanHardwareConnectionEvent(ByRef probeTable As Hashtable, _
                                           ByVal status As HWConnectionStatusEnum) Handles CANHardware.CANConnectionStatusChange

        Dim probeEntry As System.Collections.IDictionaryEnumerator = probeTable.GetEnumerator()
        Dim probeInfo As InterfaceInfoStruct
        Dim probeHandle As Object
        Dim keyDisplay As String
        Dim probeInGrid As Boolean

        Do While probeEntry.MoveNext()
            probeInfo = CType(probeEntry.Value, InterfaceInfoStruct)
            probeHandle = probeEntry.Key
            keyDisplay = probeInfo.serialNum & ":" & probeInfo.myChannel
            probeInGrid = False

            For Each dgvr As DataGridViewRow In dgvHardwareConnection.Rows
                If dgvr.Tag = probeHandle Then
                    'this probe is already displayed in the table
                    probeInGrid = True
                    ' From here on, probeHandle holds the row's clmChNo value rather than the
                    ' probe key. Networks and the TPSessionComplete handler are keyed by that
                    ' channel number; a disconnect takes the row's Tag, the probe key.
                    probeHandle = dgvHardwareConnection.Rows(dgvr.Index).Cells(dgvHardwareConnection.Columns("clmChNo").Index).Value

                    If probeInfo.connected = ChannelConnectionStatusEnum.CH_CONNECTED Then
                        ' A later status event for a row already connected changes nothing.
                        If dgvHardwareConnection.Rows(dgvr.Index).Cells(dgvHardwareConnection.Columns("clmStatus").Index).Value = "Connected" Then Exit For
                        Dim resp As NetworkMgt.NetworkMgtResponseEnum

                        RavenVBJ1939Stack.NetworkMgt.CreateNetwork(probeHandle, Nothing, resp)

                        ' If the network cannot be created, the probe is disconnected again so no
                        ' channel runs without a network. On a reconnect the channel's network
                        ' already exists and is used again.
                        If resp = NetworkMgt.NetworkMgtResponseEnum.RxCallBackAlreadyAssigned Then
                            'the network could not be created
                            CANHardware.DisconnectFromCANProbe(dgvr.Tag, probeHandle)
                        Else
                            dgvHardwareConnection.Rows(dgvr.Index).Cells(dgvHardwareConnection.Columns("clmStatus").Index).Value = "Connected"
                            LoadJ1939Info(probeHandle)


                            RavenVBJ1939Stack.NetworkMgt.StartAddressClaim(probeHandle)
                            AddHandler NetworkMgt.NetworkInfo(probeHandle).tp.TPSessionComplete, AddressOf TPSessionComplete

                            'for the EEPROM updater
                            lbl_ChannelConnected.Text = "Channel 1 Connected"
                            btn_HexFileMemUpdate.BackColor = System.Drawing.Color.Green
                        End If
                    Else
                        dgvHardwareConnection.Rows(dgvr.Index).Cells(dgvHardwareConnection.Columns("clmStatus").Index).Value = "Available"
                        ' Any exception from removing the handler is ignored, so the remaining
                        ' probes are still processed.
                        Try
                            RemoveHandler NetworkMgt.NetworkInfo(probeHandle).tp.TPSessionComplete, AddressOf TPSessionComplete
                        Catch

                        End Try

                    End If
                    ' Only the first row with this probe key is updated.
                    Exit For
                End If
            Next

            'probe not yet displayed in the table
            If probeInGrid = False Then
                ' The channel number is Rows.Count before the add, so it equals the new row's
                ' zero-based index. For example, the first probe gets 0 and the second gets 1.
                Dim nuRowHandle As Integer = dgvHardwareConnection.Rows.Add(keyDisplay, "Available", dgvHardwareConnection.Rows.Count)
                dgvHardwareConnection.Rows(nuRowHandle).Tag = probeHandle
            End If

        Loop

        If CANHardware.AnyHardwareRunning = True Then
            UpdateStatusDisplay("Connected")
        End If

    End Sub

    Private Sub CanHardwareStatusEvent(ByRef statusInfo As StatusClass, _
                                       ByVal probe As InterfaceInfoStruct) Handles CANHardware.StatusMsg


        If IsNothing(statusInfo) = False Then
            ' Comparing a string with Nothing treats Nothing as an empty string, so empty messages
            ' are also skipped and not counted.
            If statusInfo.eMsg <> Nothing Then
                Dim ErrorMsg As New ListViewItem

                ErrorMsg.Name = "ERRORS"
                ErrorMsg.SubItems(0).Text = statusInfo.eMsg
                ErrorMsg.SubItems(0).ForeColor = Color.Red
                UpdateRxMsgDisplay(ErrorMsg)
                WriteErrorMsgToFile(statusInfo, probe)
                canErrorCount += 1
            End If
        End If

    End Sub
    ''' <summary>
    ''' This is the same as the status event, but it does not write to the log file.
    ''' </summary>
    Private Sub CanHardwareStatusUpdateMsg(ByRef eMsg As String)

        If eMsg <> Nothing Then
            Dim ErrorMsg As New ListViewItem

            ErrorMsg.Name = "ERRORS"
            ErrorMsg.SubItems(0).Text = eMsg
            ErrorMsg.SubItems(0).ForeColor = Color.Red
            UpdateRxMsgDisplay(ErrorMsg)
            canErrorCount += 1
        End If
    End Sub

#Region "TxMsg "
#End Region

#End Region


#Region "DataGridView events"
    Private Sub dgvHardwareConnection_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvHardwareConnection.CellContentClick

        Dim dgv As DataGridView = CType(sender, DataGridView) ' Sender is the DataGridView Object ... convert 


        If dgv.Columns(e.ColumnIndex).Name = "clmStatus" Then

            Dim chHandle As Object = dgv.Rows(e.RowIndex).Tag 'contains the key for canProbeHandle


            ' The text in the status cell decides whether a click connects or disconnects.
            If dgv(e.ColumnIndex, e.RowIndex).Value = "Available" Then

                Dim baudRate As BaudRateEnum
                ' The menu items are tested fastest first. When none is checked, 250 kbit/s is
                ' used.
                If menuItem1MBaud.Checked = True Then
                    baudRate = BaudRateEnum._1Mbps
                ElseIf menuItem500KBaud.Checked = True Then
                    baudRate = BaudRateEnum._500kbps
                ElseIf menuItem250KBaud.Checked = True Then
                    baudRate = BaudRateEnum._250kbps
                ElseIf menuItem125KBaud.Checked = True Then
                    baudRate = BaudRateEnum._125kbps
                Else
                    baudRate = BaudRateEnum._250kbps
                End If

                CANHardware.ConnectToCANProbe(chHandle, _
                                              dgv(dgv.Columns("clmChNo").Index, e.RowIndex).Value, _
                                              baudRate)

            ElseIf dgv(e.ColumnIndex, e.RowIndex).Value = "Connected" Then
                'disconnecting the probe 
                CANHardware.DisconnectFromCANProbe(chHandle, _
                                                   dgv(dgv.Columns("clmChNo").Index, e.RowIndex).Value)

            End If
        End If
    End Sub
#End Region


#Region "Form method"

    Public Sub ConnectToFirstAvailableCANProbe()
        Dim connectionStatus As ChannelConnectionStatusEnum

        Dim chHandle As Object = New Object

        connectionStatus = Me.CANHardware.ConnectToFirstAvailableHardwareProbe(chHandle, 0)

        If connectionStatus = ChannelConnectionStatusEnum.CH_CONNECTED Then

            ' The handle is reset to 0 so the network key matches the channel number of the first
            ' grid row. Only a single channel is handled here.
            chHandle = 0
            Dim resp As NetworkMgt.NetworkMgtResponseEnum
            RavenVBJ1939Stack.NetworkMgt.CreateNetwork(chHandle, Nothing, resp)
            ' If the network already exists, the label and button are left unchanged.
            If resp = NetworkMgt.NetworkMgtResponseEnum.NetworkAlreadyExists Or resp = NetworkMgt.NetworkMgtResponseEnum.RxCallBackAlreadyAssigned Then
                Exit Sub
            End If

            LoadJ1939Info(chHandle)
            RavenVBJ1939Stack.NetworkMgt.StartAddressClaim(chHandle)

            lbl_ChannelConnected.Text = "Channel 1 Connected"
            btn_HexFileMemUpdate.BackColor = System.Drawing.Color.Green

            'only support single channel 
        End If
    End Sub

    Public Sub DisconnectAllCANProbes()
        If Me.CANHardware.AnyHardwareRunning = True Then
            CANHardware.DisconnectAllHardwareProbes()
            USBCANConnectionTerminated()
        End If

    End Sub

    Private Sub ReceiveCANMsg(ByRef lMsg As LongCANMsg)
        ' An automation failure is reported, but the message is still queued for display.
        Try
            automationInstance.RxMsgHandler(lMsg)
        Catch ex As Exception
            MsgBox("Automation RX Error: " & ex.ToString)
        End Try
        If Not IsNothing(displayMsgs) Then
            Try
                displayMsgs.Add(lMsg)
            Catch
                MsgBox("Display collection cannot be written!")
            End Try
        End If
    End Sub


    '''<summary> Processes incoming CAN messages </summary>
    Private Sub Thread_RxDisplayThread()

        Dim parseList As New Hashtable
        Dim msgData(5) As String
        Dim tempMsgData(2) As String

        ' The loop ends once form closing completes the collection; an Abort that lands while
        ' Take throws in a loop crashes the Mono runtime.
        Do Until Not IsNothing(displayMsgs) AndAlso displayMsgs.IsCompleted
            If Not IsNothing(displayMsgs) Then
                Try
                    ' Take blocks until a message arrives. Any exception is ignored and the loop
                    ' goes on.
                    Dim lMsg As LongCANMsg = displayMsgs.Take()
                    addCanMessage(lMsg)
                Catch
                End Try

            End If
        Loop
    End Sub

    ''' <summary>
    ''' Feeds the loaded trace into the receive path while auto-play runs, waiting the recorded
    ''' gap between messages.
    ''' </summary>
    Private Sub Thread_PlaybackThread()
        Dim clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Dim lastSent As Double = 0
        Dim lastBar As Long = 0
        Do
            Dim msgList As List(Of LongCANMsg) = fPlaybackMsgList
            Dim i As Integer = fPlaybackMsgIndex
            If filePlaybackActive And fPlaybackAutoPlay And i < msgList.Count Then
                ' The recorded gap in ms, scaled by the checked speed; Max plays without waiting.
                Dim gap As Double = 0
                If i > 0 And Not PlaybackSpeedMax.Checked Then
                    gap = (msgList(i).m_dblTime - msgList(i - 1).m_dblTime) * 1000
                    If Playback0_5xToolStripMenuItem1.Checked Then gap /= 0.5
                    If Playback0_1xToolStripMenuItem2.Checked Then gap /= 0.1
                End If
                If clock.Elapsed.TotalMilliseconds - lastSent >= gap Then
                    lastSent += gap
                    PlayTraceMsg(msgList(i))
                    ' A stop, step or seek made meanwhile keeps its index.
                    Interlocked.CompareExchange(fPlaybackMsgIndex, i + 1, i)
                    If i + 1 = msgList.Count Then
                        fPlaybackAutoPlay = False
                        ChangeObjectText(btnPlay, "Play")
                    End If
                    If clock.ElapsedMilliseconds - lastBar >= 100 Or i + 1 = msgList.Count Then
                        UpdateStatusBar(fPlaybackMsgIndex, msgList.Count)
                        lastBar = clock.ElapsedMilliseconds
                    End If
                Else
                    Thread.Sleep(1)
                End If
            Else
                lastSent = clock.Elapsed.TotalMilliseconds
                Thread.Sleep(10)
            End If
        Loop
    End Sub

    Protected Sub addCanMessage(ByVal canMsg As LongCANMsg)
        Dim msgConfirmedforDisplay As Boolean = False
        Dim iCansLST As Integer
        Dim canName As String = ""
        '''<summary>Busload updates each length -- update one for short term, and long term maintained individually</summary>
        If canMsg.m_bDLC <= 8 Then

            ' Bus load is approximated at 64 + 8n bits for an extended frame and 44 + 8n for a
            ' standard one. For example, DLC 8 extended gives 128 bits and DLC 8 standard gives
            ' 108. Frames with DLC over 8 are not counted.
            If canMsg.m_idType = LongCANMsg.IDTypeEnum.extended Then
                ' Both counters change under one lock so a reader never sees one updated without
                ' the other.
                busLoadMutex.WaitOne()
                '(bits:64+8*n)
                longBusLoad.numOfBits += (64 + canMsg.m_bDLC * 8)
                shortBusLoad.numOfBits += (64 + canMsg.m_bDLC * 8)
                busLoadMutex.ReleaseMutex()

            Else

                '(bits:44+8*n)

                busLoadMutex.WaitOne()
                longBusLoad.numOfBits += (44 + canMsg.m_bDLC * 8)
                shortBusLoad.numOfBits += (44 + canMsg.m_bDLC * 8)
                busLoadMutex.ReleaseMutex()

            End If

        End If


        '''<summary> 
        ''' Check for trigger events if enabled for trigger 
        ''' </summary>
        If cklstbx_Triggers.Items.Count > 0 Then
            For iCanFltList As Integer = 0 To cklstbx_Triggers.Items.Count - 1 'do until all checked off
                ' Comparison binds tighter than Not, so this is true for Checked and also for
                ' Indeterminate, because CBool of any non-zero state is True.
                If Not CBool(cklstbx_Triggers.GetItemCheckState(iCanFltList)) = False Then 'is this trigger checked?
                    ' Start mode hides messages until a checked trigger matches. Stop mode shows
                    ' messages and pauses the view on a match. The flag is recomputed for every
                    ' checked trigger, so the last checked trigger decides.
                    If radTriggerStart.Checked = True Then 'each reading recheck state of radio
                        msgConfirmedforDisplay = True 'and it is set to start when activated.(for 1st packet) 
                    Else
                        msgConfirmedforDisplay = False 'reset
                    End If
                    If CheckFilterListBoxForMatch(canMsg, cklstbx_Triggers, canName) Then
                        'Triggerhit! Must pause rx msg later.
                        If msgConfirmedforDisplay = False Then
                            If filePlaybackActive = True And fPlaybackAutoPlay Then
                                PauseRxMsgView(True)
                            Else
                                If CANHardware.AnyHardwareRunning Then
                                    PauseRxMsgView(True)
                                End If
                            End If
                        Else
                            msgConfirmedforDisplay = False 'now displayed we can reset.
                        End If
                        'Trigger hit, now uncheck all triggers
                        For iCansLST = 0 To cklstbx_Triggers.Items.Count - 1
                            cklstbx_Triggers.SetItemCheckState(iCansLST, CheckState.Unchecked)
                        Next
                    End If 'End for individual filter
                End If 'endif to see if trigger is permitted (checked)
            Next
        End If
        '''<summary> 
        ''' Check for filtering if enabled for filtering 
        ''' Bug fix--if trigger then no filter and hence no reason to filter.
        ''' </summary>
        Dim canMsgPasses As Boolean

        ' A pending start trigger skips filtering, and the else branch then hides the message
        ' because the flag is still True.
        If (ckbx_EnableFiltering.CheckState = CheckState.Checked) And (cklstbx_Filters.Items.Count > 0) And (msgConfirmedforDisplay = False) Then 'Makes it difficult to read below, but above logic saving duplicate FilterMatched within loop.
            canMsgPasses = CheckFilterListBoxForMatch(canMsg, cklstbx_Filters, canName)
            ' When the matching filter entry carries a name and the message database is loaded,
            ' the PGN name must also contain that text. Contains is case-sensitive.
            If canName <> "" And Not IsNothing(CANDef.msgDef) Then
                Dim nameField As String = CANDef.msgDef.GetPGNNameFromDB(canMsg)
                If nameField.Contains(canName) = False Then
                    canMsgPasses = False
                End If
            End If

            'two methods, one to filter out and one to "filter in."
            'one and only one can be enabled. 
            If radbut_FilterIn.Checked = True And canMsgPasses = True Then
                Try
                    ProcessMsgForDisplay(canMsg)
                Catch
                End Try
            ElseIf (radbut_FilterOut.Checked = True And canMsgPasses = False) Then 'if filtering out and filter does not match.
                Try
                    ProcessMsgForDisplay(canMsg)
                Catch
                End Try
            Else
                'dont print because it's a no go
            End If
            'After all of this, filters can be only for msg seen or unseen.

        Else 'no filters set so dip regular
            If msgConfirmedforDisplay = False Then
                Try
                    ProcessMsgForDisplay(canMsg)
                Catch ex As Exception
                    Console.WriteLine("Logging Failure")
                End Try
            End If

        End If

    End Sub


    Private Sub ProcessMsgForDisplay(ByRef lMsg As LongCANMsg)

        Dim decodedData As New Hashtable
        Dim newMsg As New ListViewItem
        Dim newMsgSubItem As ListViewItem.ListViewSubItem
        Dim msgColor As Color = Color.Violet
        Dim msgPGN As Integer

        msgPGN = lMsg.GetPGN
        Dim msgDest As Byte = lMsg.GetDestAddress

        ' The PGN colours take precedence, so a transport or claim frame with an error string
        ' still shows in its PGN colour. Its error row is still added below. 60416 is EC00h, 60160
        ' is EB00h, 60928 is EE00h and 59904 is EA00h.
        If (msgPGN = 60416) Or (msgPGN = 60160) Then
            'BAM msg 
            msgColor = Color.Violet '60416
        ElseIf (msgPGN = 55040) Or (msgPGN = 55296) Or (msgPGN = 55552) Then
            'DS RC msg
            msgColor = Color.DarkGreen
        ElseIf msgPGN = 60928 Then
            'Address Claim  
            msgColor = Color.Brown
        ElseIf msgPGN = 59904 Then
            'Request PGN 
            msgColor = Color.DarkCyan
        ElseIf (lMsg.m_bDLC > 8) Then 'error check
            msgColor = Color.DeepPink
        ElseIf lMsg.MyEString <> Nothing Then
            'error msg 
            msgColor = Color.Red
        Else
            msgColor = Color.Black
        End If

        newMsg.Tag = lMsg
        newMsg.Name = "MASTER"
        newMsg.StateImageIndex = DBListView1.DBListView1.COLLAPSED_ICON



        ' Only a numeric network key gets the message colour in the first column.
        If IsNumeric(lMsg.m_Network) = True Then
            newMsg.SubItems(0).Text = lMsg.m_Network.ToString
            newMsg.SubItems(0).ForeColor = msgColor
        Else
            newMsg.SubItems(0).Text = CStr(lMsg.m_Network)
        End If


        newMsgSubItem = New ListViewItem.ListViewSubItem

        If lMsg.m_TxMsg = True Then
            newMsgSubItem.Text = "Tx"

        Else
            newMsgSubItem.Text = "Rx"
        End If

        newMsgSubItem.ForeColor = msgColor
        newMsg.SubItems.Add(newMsgSubItem)

        '################### 

        newMsgSubItem = New ListViewItem.ListViewSubItem
        ' The padding gives at least two hex digits, for example 5 becomes "05h" and 60416 becomes
        ' "EC00h".
        newMsgSubItem.Text = Hex(RavenVBJ1939Stack.CANDef.GetPGN(lMsg)).PadLeft(2, "0"c) & "h"
        newMsgSubItem.ForeColor = msgColor
        newMsg.SubItems.Add(newMsgSubItem)

        newMsgSubItem = New ListViewItem.ListViewSubItem
        newMsgSubItem.Text = Hex(RavenVBJ1939Stack.CANDef.GetDestAddress(lMsg)).PadLeft(2, "0"c) & "h"
        newMsgSubItem.ForeColor = msgColor
        newMsg.SubItems.Add(newMsgSubItem)

        newMsgSubItem = New ListViewItem.ListViewSubItem
        newMsgSubItem.Text = Hex(RavenVBJ1939Stack.CANDef.GetSourceAddress(lMsg)).PadLeft(2, "0"c) & "h"
        newMsgSubItem.ForeColor = msgColor

        newMsg.SubItems.Add(newMsgSubItem)


        newMsgSubItem = New ListViewItem.ListViewSubItem
        If lMsg.m_idType = LongCANMsg.IDTypeEnum.extended Then
            newMsgSubItem.Text = lMsg.m_dwID.ToString("X8")
        Else
            newMsgSubItem.Text = lMsg.m_dwID.ToString("X3") 'std gets 3.
        End If


        newMsgSubItem.ForeColor = msgColor
        newMsg.SubItems.Add(newMsgSubItem)

        newMsgSubItem = New ListViewItem.ListViewSubItem
        newMsgSubItem.Text = lMsg.m_bDLC.ToString
        newMsgSubItem.ForeColor = msgColor
        newMsg.SubItems.Add(newMsgSubItem)

        Dim tempValue As String = ""

        If lMsg.m_bDLC > 0 Then
            For idatabyte As Integer = 0 To lMsg.m_bDLC - 1
                tempValue = tempValue & Hex(lMsg.m_bData(idatabyte)).PadLeft(2, "0"c) & " "
            Next idatabyte
        Else
            'tempValue is empty, empty ok
        End If


        newMsgSubItem = New ListViewItem.ListViewSubItem
        newMsgSubItem.Text = Trim(tempValue)
        newMsgSubItem.ForeColor = msgColor
        newMsg.SubItems.Add(newMsgSubItem)

        newMsgSubItem = New ListViewItem.ListViewSubItem
        newMsgSubItem.Text = Math.Round(lMsg.m_dblTime, 3).ToString
        newMsgSubItem.ForeColor = msgColor
        newMsg.SubItems.Add(newMsgSubItem)

        '################### This section of code will assign a name from the DB__3rd Display 
        Dim canPGNName As String = ""

        If IsNothing(CANDef.msgDef) = False Then
            canPGNName = CANDef.msgDef.GetPGNNameFromDB(lMsg)
        End If

        newMsgSubItem = New ListViewItem.ListViewSubItem

        ' The database name is used first, then the built-in decoder for non-user-defined PGNs,
        ' otherwise an empty name.
        If IsNothing(canPGNName) = False AndAlso canPGNName <> "" Then
            newMsgSubItem.Text = canPGNName
        ElseIf NonUserDefinedPGNDecoder.GetNameFieldFromNUDPGN(lMsg, canPGNName) Then
            newMsgSubItem.Text = canPGNName
        Else
            newMsgSubItem.Text = ""
        End If

        newMsgSubItem.ForeColor = msgColor
        newMsg.SubItems.Add(newMsgSubItem)
        'end of creation of our Rx Data
        UpdateRxMsgDisplay(newMsg)
        WriteCANMsgToFile(lMsg)
        If lMsg.MyEString <> Nothing Then
            Dim ErrorMsg As New ListViewItem
            ErrorMsg.Name = "ERRORS"
            ErrorMsg.SubItems(0).Text = lMsg.MyEString
            ErrorMsg.SubItems(0).ForeColor = Color.Red
            UpdateRxMsgDisplay(ErrorMsg)
        End If
        ParseCANMsg(lMsg)

    End Sub

    Private Sub WriteErrorMsgToFile(ByRef statusInfo As StatusClass, ByVal probe As InterfaceInfoStruct)
        ' This waits at most 10 ms for the file lock. If the lock is not acquired, the error is
        ' not logged and there is nothing to release.
        If writeFileMutex.WaitOne(10) Then

            'if we are logging data then write the can msg to file
            If loggingActive And Not IsNothing(f1Writer) _
                And statusInfo.eMsg <> Nothing Then

                If SaveInVectorFormatToolStripMenuItem.Checked = True Then
                    Dim tempStr As String = "0.0 "

                    ' A numeric channel is written one-based, so appHandle 0 is logged as channel
                    ' 1.
                    If IsNumeric(probe.appHandle) Then
                        '0x00 based vec output
                        tempStr = tempStr & (CDbl(probe.appHandle) + 1).ToString & "  "
                    Else
                        tempStr = tempStr & probe.appHandle.ToString & "  "
                    End If

                    tempStr = tempStr & "ErrorFrame "

                    tempStr = tempStr & "  " & statusInfo.eMsg
                    f1Writer.WriteLine(tempStr)


                Else

                    ' After the writer has been closed, BaseStream is Nothing, so nothing more is
                    ' written.
                    If Not IsNothing(f1Writer.BaseStream) Then
                        Dim tmpString As String

                        tmpString = "r "

                        'extended or standard specifier 'xtd' or 'std'
                        tmpString = tmpString & "xtd "

                        'if is numeric convert as appHandle is set to CAN channel 0 or 1 for automation designation 
                        If IsNumeric(probe.appHandle) Then
                            'convert to 1 ... for porting over/worked with VCP in regards to CAN channel 1 or 2
                            tmpString = tmpString & (CDbl(probe.appHandle) + 1).ToString & " "
                        Else
                            tmpString = tmpString & probe.appHandle.ToString & " "
                        End If

                        'add four spaces in between directions
                        tmpString = tmpString & "    "

                        'Data
                        tmpString = tmpString & statusInfo.eMsg.PadRight(31)

                        tmpString = tmpString & "0   0 "

                        ' The timestamp in seconds is converted to whole microseconds and
                        ' zero-padded to 10 digits. For example, 1.5 s becomes 0001500000.
                        tmpString = tmpString & CType(statusInfo.timeStamp * 1000000, Int64).ToString.PadLeft(10, "0"c) & "    //... !!!!ERROR!!!!"

                        f1Writer.WriteLine(tmpString)

                    End If


                End If
            End If

            writeFileMutex.ReleaseMutex()
        End If
    End Sub

#End Region
End Class
