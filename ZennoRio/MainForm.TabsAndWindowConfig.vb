' Handles the main form's CAN message list, its tab control and the saving and restoring of window
' layout. Expanding a message row decodes it into signals, using the loaded database definition
' first and the fallback decoder second, and inserts one row named "SIGNALS" per signal;
' collapsing removes that run of rows again. Right-clicking a tab can offer a float command that
' moves the tab's panel into its own window. UpdateWindowsConfig packs the main window and three
' floatable windows into one settings string, and LoadWindowsConfig parses it back to re-float
' panels and restore geometry. Other handlers open helper forms, move node-list refreshes onto the
' UI thread and keep the baud menu items exclusive.
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Inserts the decoded signals directly below the expanded row. Each new row goes at index + 1
    ''' and then index is incremented, so the signals keep their decode order. For example, a row at
    ''' index 4 with three signals gets them at 5, 6 and 7. Every inserted row is named "SIGNALS",
    ''' which is the marker CanMsgListView_RowCollapsed uses to find and remove them.
    ''' </summary>
    Private Sub CanMsgListView_RowExpanded(ByVal msg As Object, ByVal index As Integer) Handles CanMsgListView.RowExpanded
        ' With no database definition loaded, only the fallback decoder is used for this message.
        If IsNothing(RavenVBJ1939Stack.CANDef.msgDef) Then
            Dim signals As New List(Of RavenVBJ1939Stack.CANParse.ParsedSignalStruct)
            signals.Clear()
            NonUserDefinedPGNDecoder.GetParsedDataFromNUDPGN(signals, msg)
            ' When decoding yields nothing, a single placeholder row is inserted instead. It is
            ' still named "SIGNALS" so that collapsing removes it too.
            If signals.Count = 0 Then
                Dim NoH2lvItem As New ListViewItem
                NoH2lvItem.Name = "SIGNALS"
                NoH2lvItem.SubItems(0).Text = "No message definition found."
                NoH2lvItem.SubItems(0).ForeColor = Color.Blue
                CanMsgListView.Items.Insert(index + 1, NoH2lvItem)
            Else
                For Each thisSignal In signals
                    Dim signalHeader As New ListViewItem
                    signalHeader.Name = "SIGNALS"
                    signalHeader.SubItems(0).Text = thisSignal.signalName
                    signalHeader.SubItems(0).ForeColor = Color.Blue
                    Dim signalData As New ListViewItem.ListViewSubItem
                    ' The text is the value, a space, then the units. A non-empty enumeration
                    ' label is appended in parentheses, so a value of 1500 with units "rpm" and
                    ' label "On" shows as "1500 rpm  (On)". In VB a Nothing string compares equal
                    ' to "", so a missing label is treated the same as an empty one.
                    Dim decodedVal As String = CStr(thisSignal.value) & " " & thisSignal.units
                    If Not thisSignal.valueEnum = "" Then
                        decodedVal = decodedVal & "  (" & thisSignal.valueEnum & ")"
                    End If
                    signalData.ForeColor = Color.Blue
                    signalData.Text = decodedVal
                    signalHeader.SubItems.Add(signalData)
                    ' Inserting at index + 1 and then advancing index places each signal after the
                    ' one before it, not above it.
                    CanMsgListView.Items.Insert(index + 1, signalHeader)
                    index = index + 1
                Next
            End If
        Else
            Dim signals As New List(Of RavenVBJ1939Stack.CANParse.ParsedSignalStruct)
            signals.Clear()
            ' The loaded database definition gets the first attempt at decoding. Only if it adds
            ' no signals is the fallback decoder below consulted.
            RavenVBJ1939Stack.CANDef.msgDef.ParseCANMessage(signals, msg)
            If signals.Count = 0 Then
                ' The database had no definition for this message, so the fallback decoder fills
                ' the same list.
                NonUserDefinedPGNDecoder.GetParsedDataFromNUDPGN(signals, msg)
                If signals.Count = 0 Then
                    Dim NoH2lvItem As New ListViewItem
                    NoH2lvItem.Name = "SIGNALS"
                    NoH2lvItem.SubItems(0).Text = "No message definition found."
                    NoH2lvItem.SubItems(0).ForeColor = Color.Blue
                    ' Neither decoder produced a signal, so the same placeholder row as in the
                    ' no-database branch is shown.
                    CanMsgListView.Items.Insert(index + 1, NoH2lvItem)
                Else
                    For Each thisSignal In signals
                        Dim signalHeader As New ListViewItem
                        signalHeader.Name = "SIGNALS"
                        signalHeader.SubItems(0).Text = thisSignal.signalName
                        signalHeader.SubItems(0).ForeColor = Color.Blue
                        Dim signalData As New ListViewItem.ListViewSubItem
                        Dim decodedVal As String = CStr(thisSignal.value) & " " & thisSignal.units
                        If Not thisSignal.valueEnum = "" Then
                            decodedVal = decodedVal & "  (" & thisSignal.valueEnum & ")"
                        End If
                        signalData.ForeColor = Color.Blue
                        signalData.Text = decodedVal
                        signalHeader.SubItems.Add(signalData)
                        CanMsgListView.Items.Insert(index + 1, signalHeader)
                        index = index + 1
                    Next
                End If
            Else
                ' The database decoded at least one signal, so those signals are shown and the
                ' fallback decoder is never called.
                For Each thisSignal In signals
                    Dim signalHeader As New ListViewItem
                    signalHeader.Name = "SIGNALS"
                    signalHeader.SubItems(0).Text = thisSignal.signalName
                    signalHeader.SubItems(0).ForeColor = Color.Blue
                    Dim signalData As New ListViewItem.ListViewSubItem
                    Dim decodedVal As String = CStr(thisSignal.value) & " " & thisSignal.units
                    If Not thisSignal.valueEnum = "" Then
                        decodedVal = decodedVal & "  (" & thisSignal.valueEnum & ")"
                    End If
                    signalData.ForeColor = Color.Blue
                    signalData.Text = decodedVal
                    signalHeader.SubItems.Add(signalData)
                    CanMsgListView.Items.Insert(index + 1, signalHeader)
                    index = index + 1
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes the run of "SIGNALS" rows directly under the collapsed row and stops at the first
    ''' row with another name or at the end of the list. Each removal shifts the following rows up,
    ''' so the loop always inspects index + 1. For example, with signal rows at 5, 6 and 7 under row
    ''' 4, item 5 is removed three times, and then the next message row sits at 5 and ends the loop.
    ''' </summary>
    Private Sub CanMsgListView_RowCollapsed(ByVal msg As Object, ByVal index As Integer) Handles CanMsgListView.RowCollapsed
        While index < CanMsgListView.Items.Count - 1
            ' Message rows do not carry the "SIGNALS" name, so they act as the boundary of the
            ' expanded block.
            If CanMsgListView.Items.Item(index + 1).Name = "SIGNALS" Then
                CanMsgListView.Items.Item(index + 1).Remove()
            Else
                Exit While
            End If
        End While

    End Sub

    Private Sub tabControlAdvancedUser_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tabControlAdvancedUser.KeyDown
        ' Ctrl+Alt+D is the only way shown here to put the debug tab page into the tab control.
        If e.KeyCode = Keys.D And e.Alt = True And e.Control = True Then
            tabControlAdvancedUser.Controls.Add(tabPageDebug)
        End If

    End Sub

    Private Sub tabControlAdvancedUser_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tabControlAdvancedUser.MouseDown
        ' The global Control.MouseButtons state is read here, not e.Button, to detect a
        ' right-click.
        If System.Windows.Forms.Control.MouseButtons = MouseButtons.Right Then

            ' The menu and the float label are reset on every right-click. Without this, a click
            ' on a tab that may not float would still show the previous tab's float entry.
            cmTabMenu.Items.Clear() 'clear the shortcut menu strip
            FloatToolStripMenuItem.Text = ""
            For index As Integer = 0 To tabControlAdvancedUser.TabCount - 1
                ' Finds which tab header lies under the cursor by testing each tab's rectangle
                ' against the click point.
                If tabControlAdvancedUser.GetTabRect(index).Contains(e.Location) Then
                    ' Tabs with these exact titles never get the float entry, so right-clicking
                    ' them leaves the menu empty.
                    If Not (tabControlAdvancedUser.GetControl(index).Text = "Tx Msgs" _
                        Or tabControlAdvancedUser.GetControl(index).Text = "Updating/Cloning" _
                        Or tabControlAdvancedUser.GetControl(index).Text = "CAN Bus Usage" _
                        Or tabControlAdvancedUser.GetControl(index).Text = "Filters/Triggers" _
                        Or tabControlAdvancedUser.GetControl(index).Text = "DM") Then
                        FloatToolStripMenuItem.Text = "Float '" & tabControlAdvancedUser.GetControl(index).Text & "'"
                        cmTabMenu.Items.Add(FloatToolStripMenuItem)
                        ' The tab title stored in Tag is what FloatToolStripMenuItem_Click later
                        ' matches to choose which panel to float.
                        cmTabMenu.Tag = tabControlAdvancedUser.GetControl(index).Text
                    End If
                End If
            Next

        End If
    End Sub

    Private Sub tabControlAdvancedUser_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabControlAdvancedUser.SelectedIndexChanged
        ' The DM tab is refreshed as soon as it is selected, and the display timer slows to 1000
        ' ms while it is shown. Every other tab uses a 250 ms display interval.
        If tabControlAdvancedUser.SelectedTab.Name = tabPageDM.Name Then
            UpdateDMViewer()
            tmrDisplayUpdate.Interval = 1000
        Else
            tmrDisplayUpdate.Interval = 250
        End If
    End Sub

    Private Sub cbLoopBackSequence_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbLoopBackSequence.CheckedChanged
        UpdateTxMsgList()

    End Sub

    Private Sub btnGenAddClaim_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenAddClaim.Click
        ' The address-claim form opens only while some CAN hardware is running; otherwise the user
        ' gets a connection message. Each click creates a new, non-modal instance.
        If CANHardware.AnyHardwareRunning Then
            Dim addClaim As New AddressClaim
            addClaim.Show()
        Else
            MsgBox("CAN interface may not be connected" & vbNewLine & _
                   "Please check the connnect status", , "CAN Probe Connection Status")
        End If
    End Sub

    Private Sub btnSPNChangeReq_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSPNChangeReq.Click
        ' Same guard as the address-claim button: a new SPN change form opens only when CAN
        ' hardware is running.
        If CANHardware.AnyHardwareRunning Then
            Dim SPNValueChange As New SPNValueChange
            SPNValueChange.Show()
        Else
            MsgBox("CAN interface may not be connected" & vbNewLine & _
                   "Please check the connnect status", , "CAN Probe Connection Status")
        End If
    End Sub

    Public Sub UpdateAddressTable()
        ' When called from a non-UI thread, the method re-enters itself through a delegate on the
        ' form's thread. Me.Invoke blocks the caller until the list has been rebuilt.
        If ISONodeListView.InvokeRequired Then
            Dim d As New UpdateAddressTableCallback(AddressOf UpdateAddressTable)
            Me.Invoke(d)
        Else
            ISONodeListMod.UpdateAddressTable(ISONodeListView)
        End If
    End Sub

    Public Sub StartECUStatusTmr()
        ' The guard keeps repeated calls from touching a timer that is already running. The first
        ' call starts a 1000 ms period.
        If Not updateECUStatusTmr.Enabled Then
            updateECUStatusTmr.Interval = 1000
            updateECUStatusTmr.Enabled = True
        End If
    End Sub

    Public Sub UpdateECUStatus()
        ' Marshals the refresh onto the UI thread in the same way as UpdateAddressTable and then
        ' performs the same address-table rebuild.
        If ISONodeListView.InvokeRequired Then
            Dim d As New UpdateECUStatusCallback(AddressOf UpdateECUStatus)
            Me.Invoke(d)
        Else
            ISONodeListMod.UpdateAddressTable(ISONodeListView)
        End If
    End Sub

    Public Sub UpdateECUStatusTimeout()
        ' The timer is disabled before refreshing, so each StartECUStatusTmr call leads to at most
        ' one timed refresh.
        updateECUStatusTmr.Enabled = False
        UpdateECUStatus()
    End Sub

    Private Sub FloatToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FloatToolStripMenuItem.Click
        ' Tag holds the text of the right-clicked tab and is matched by substring. The matching
        ' panel is moved from the tab control into its float window, which is then shown.
        If cmTabMenu.Tag.Contains("Rx Msgs") Then
            RxMsgsFloatWindow.Controls.Add(pnlRxMsgs)
            tabControlAdvancedUser.Controls.Remove(pnlRxMsgs)
            RxMsgsFloatWindow.Show()
        ElseIf cmTabMenu.Tag.Contains("Parsing") Then
            ParsingFloatWindow.Controls.Add(pnlParsing)
            tabControlAdvancedUser.Controls.Remove(pnlParsing)
            ParsingFloatWindow.Show()
        ElseIf cmTabMenu.Tag.contains("ECU Info") Then
            ECUInfoFloatWindow.Controls.Add(pnlECUInfo)
            tabControlAdvancedUser.Controls.Remove(pnlECUInfo)
            ECUInfoFloatWindow.Show()
        End If

    End Sub


    Public Sub UpdateWindowsConfig()

        ' The format is sections separated by "*", each starting with "Name:" followed by
        ' "key,value;" pairs. A main window of 800 by 600 at 10,20 becomes
        ' "MainWnd:width,800;height,600;x,10;y,20;*". Values come from the stored config fields,
        ' not from the live forms.
        Dim WindowsConfigString As String = "MainWnd" & ":"
        WindowsConfigString = WindowsConfigString & "width," & mainFormWindowConfig.size.Width & ";"
        WindowsConfigString = WindowsConfigString & "height," & mainFormWindowConfig.size.Height & ";"
        WindowsConfigString = WindowsConfigString & "x," & mainFormWindowConfig.location.X & ";"
        WindowsConfigString = WindowsConfigString & "y," & mainFormWindowConfig.location.Y & ";"
        WindowsConfigString = WindowsConfigString & "*"

        ' Sections are written in a fixed order: main, Rx, Parsing, ECU. LoadWindowsConfig
        ' recognises each one by its name prefix, so the order does not matter when reading.
        WindowsConfigString = WindowsConfigString & "RxWnd" & ":"
        If rxMsgsWindowConfig.floating Then
            WindowsConfigString = WindowsConfigString & "float,true;"
            WindowsConfigString = WindowsConfigString & "width," & rxMsgsWindowConfig.size.Width & ";"
            WindowsConfigString = WindowsConfigString & "height," & rxMsgsWindowConfig.size.Height & ";"
            WindowsConfigString = WindowsConfigString & "x," & rxMsgsWindowConfig.location.X & ";"
            WindowsConfigString = WindowsConfigString & "y," & rxMsgsWindowConfig.location.Y & ";"
            WindowsConfigString = WindowsConfigString & "*"
        Else
            ' A docked window saves only "float,false;" and no geometry, so its last floating size
            ' and position are not kept.
            WindowsConfigString = WindowsConfigString & "float,false;"
            WindowsConfigString = WindowsConfigString & "*"
        End If


        WindowsConfigString = WindowsConfigString & "ParsingWnd" & ":"
        If parsingMsgsWindowConfig.floating Then
            WindowsConfigString = WindowsConfigString & "float,true;"
            WindowsConfigString = WindowsConfigString & "width," & parsingMsgsWindowConfig.size.Width & ";"
            WindowsConfigString = WindowsConfigString & "height," & parsingMsgsWindowConfig.size.Height & ";"
            WindowsConfigString = WindowsConfigString & "x," & parsingMsgsWindowConfig.location.X & ";"
            WindowsConfigString = WindowsConfigString & "y," & parsingMsgsWindowConfig.location.Y & ";"
            WindowsConfigString = WindowsConfigString & "*"
        Else
            WindowsConfigString = WindowsConfigString & "float,false;"
            WindowsConfigString = WindowsConfigString & "*"
        End If

        WindowsConfigString = WindowsConfigString & "ECUWnd" & ":"
        If ecuInfoMsgsWindowConfig.floating Then
            WindowsConfigString = WindowsConfigString & "float,true;"
            WindowsConfigString = WindowsConfigString & "width," & ecuInfoMsgsWindowConfig.size.Width & ";"
            WindowsConfigString = WindowsConfigString & "height," & ecuInfoMsgsWindowConfig.size.Height & ";"
            WindowsConfigString = WindowsConfigString & "x," & ecuInfoMsgsWindowConfig.location.X & ";"
            WindowsConfigString = WindowsConfigString & "y," & ecuInfoMsgsWindowConfig.location.Y & ";"
            WindowsConfigString = WindowsConfigString & "*"
        Else
            WindowsConfigString = WindowsConfigString & "float,false;"
            WindowsConfigString = WindowsConfigString & "*"
        End If

        ' The finished string is stored in the WindowConfig user setting, which is the string
        ' LoadWindowsConfig reads.
        My.Settings.WindowConfig = WindowsConfigString

    End Sub

    ''' <summary>
    ''' Parses the WindowConfig setting written by UpdateWindowsConfig. For each section it
    ''' re-floats panels marked "float,true" and applies size or location only when both halves of
    ''' the pair were parsed. Keys are matched by substring in the order float, width, height, x, y.
    ''' Empty segments left by a trailing ";" or "*" match no key, so their second element is never
    ''' read.
    ''' </summary>
    Private Sub LoadWindowsConfig()
        Dim Windows() As String
        Dim mainWndSize As Size
        Dim wndLocation As Point
        ' These counters reach 2 only when both numeric halves of a size or a location were found.
        ' That is the condition for applying them.
        Dim mainWndSizeFields As Integer = 0
        Dim mainWndLocFields As Integer = 0


        ' Splitting on "*" leaves a final empty segment, which matches no section name and is
        ' skipped.
        Windows = My.Settings.WindowConfig.Split("*")

        mainWndSize = New Size
        wndLocation = New Point


        For Each MainWindow In Windows

            If MainWindow.Contains("MainWnd" & ":") Then
                MainWindow = MainWindow.Replace("MainWnd" & ":", "")
                Dim Fields() As String
                ' Splitting on ";" separates the key,value pairs, and each pair is then split on
                ' ",".
                Fields = MainWindow.Split(";")

                For Each Field In Fields
                    'now parse each field for the start and end info
                    Dim field_val() As String
                    field_val = Field.Split(",")
                    If field_val(0).Contains("width") Then
                        ' A non-numeric value is skipped and not counted, so that pair will not be
                        ' applied.
                        If IsNumeric(field_val(1)) Then
                            mainWndSize.Width = CInt(field_val(1))
                            mainWndSizeFields = mainWndSizeFields + 1
                        End If
                    ElseIf field_val(0).Contains("height") Then
                        If IsNumeric(field_val(1)) Then
                            mainWndSize.Height = CInt(field_val(1))
                            mainWndSizeFields = mainWndSizeFields + 1
                        End If
                    ElseIf field_val(0).Contains("x") Then
                        If IsNumeric(field_val(1)) Then
                            wndLocation.X = CInt(field_val(1))
                            mainWndLocFields = mainWndLocFields + 1
                        End If
                    ElseIf field_val(0).Contains("y") Then
                        If IsNumeric(field_val(1)) Then
                            wndLocation.Y = CInt(field_val(1))
                            mainWndLocFields = mainWndLocFields + 1
                        End If
                    End If
                Next

                ' For the main window only the location is applied here. The parsed width and
                ' height are counted but not used in this section.
                If mainWndLocFields = 2 Then
                    SetWindowLocation(wndLocation)
                End If

            ElseIf MainWindow.Contains("RxWnd" & ":") Then
                'RX MSG Window Config should only move/set size if floating is set to true.
                mainWndSizeFields = 0
                ' The counters are reset for each section, but the size and point values carry
                ' over. Only the counters decide whether a section's own values are complete.
                mainWndLocFields = 0
                MainWindow = MainWindow.Replace("RxWnd" & ":", "")
                Dim Fields() As String
                Fields = MainWindow.Split(";")
                For Each Field In Fields
                    'now parse each field for the start and end info
                    Dim field_val() As String
                    field_val = Field.Split(",")
                    If field_val(0).Contains("float") Then
                        ' Compared exactly against lowercase "true", the form UpdateWindowsConfig
                        ' writes. The panel is moved into its float window as soon as this field
                        ' is read.
                        If field_val(1) = "true" Then
                            RxMsgsFloatWindow.Controls.Add(pnlRxMsgs)
                            tabControlAdvancedUser.Controls.Remove(pnlRxMsgs)
                            RxMsgsFloatWindow.Show()
                        End If
                    ElseIf field_val(0).Contains("width") Then
                        If IsNumeric(field_val(1)) Then
                            mainWndSize.Width = CInt(field_val(1))
                            mainWndSizeFields = mainWndSizeFields + 1
                        End If
                    ElseIf field_val(0).Contains("height") Then
                        If IsNumeric(field_val(1)) Then
                            mainWndSize.Height = CInt(field_val(1))
                            mainWndSizeFields = mainWndSizeFields + 1
                        End If
                    ElseIf field_val(0).Contains("x") Then
                        If IsNumeric(field_val(1)) Then
                            wndLocation.X = CInt(field_val(1))
                            mainWndLocFields = mainWndLocFields + 1
                        End If
                    ElseIf field_val(0).Contains("y") Then
                        If IsNumeric(field_val(1)) Then
                            wndLocation.Y = CInt(field_val(1))
                            mainWndLocFields = mainWndLocFields + 1
                        End If
                    End If
                Next
                'only presize and locate the window if it is a floating window.
                If rxMsgsWindowConfig.floating Then
                    ' Size and location are applied only when rxMsgsWindowConfig.floating is set.
                    ' That flag is separate from the float field parsed from the string.
                    If mainWndSizeFields = 2 Then
                        RxMsgsFloatWindow.SetWindowSize(mainWndSize)
                    End If

                    If mainWndLocFields = 2 Then
                        RxMsgsFloatWindow.SetWindowLocation(wndLocation)
                    End If
                End If
            ElseIf MainWindow.Contains("ParsingWnd" & ":") Then
                'PARSER MSG Window Config should only move/set size if floating is set to true.
                mainWndSizeFields = 0
                mainWndLocFields = 0
                ' Parsing window section, handled with the same field rules and counters as the Rx
                ' section.
                MainWindow = MainWindow.Replace("ParsingWnd" & ":", "")
                Dim Fields() As String
                Fields = MainWindow.Split(";")

                For Each Field In Fields
                    'now parse each field for the start and end info
                    Dim field_val() As String
                    field_val = Field.Split(",")
                    If field_val(0).Contains("float") Then
                        If field_val(1) = "true" Then
                            ParsingFloatWindow.Controls.Add(pnlParsing)
                            tabControlAdvancedUser.Controls.Remove(pnlParsing)
                            ParsingFloatWindow.Show()
                        End If
                    ElseIf field_val(0).Contains("width") Then
                        If IsNumeric(field_val(1)) Then
                            mainWndSize.Width = CInt(field_val(1))
                            mainWndSizeFields = mainWndSizeFields + 1
                        End If
                    ElseIf field_val(0).Contains("height") Then
                        If IsNumeric(field_val(1)) Then
                            mainWndSize.Height = CInt(field_val(1))
                            mainWndSizeFields = mainWndSizeFields + 1
                        End If
                    ElseIf field_val(0).Contains("x") Then
                        If IsNumeric(field_val(1)) Then
                            wndLocation.X = CInt(field_val(1))
                            mainWndLocFields = mainWndLocFields + 1
                        End If
                    ElseIf field_val(0).Contains("y") Then
                        If IsNumeric(field_val(1)) Then
                            wndLocation.Y = CInt(field_val(1))
                            mainWndLocFields = mainWndLocFields + 1
                        End If
                    End If
                Next
                'only presize and locate the window if it is a floating window.

                If parsingMsgsWindowConfig.floating Then
                    ' As with the Rx window, the geometry waits on
                    ' parsingMsgsWindowConfig.floating and on both values of each pair.
                    If mainWndSizeFields = 2 Then
                        ParsingFloatWindow.SetWindowSize(mainWndSize)
                    End If

                    If mainWndLocFields = 2 Then
                        ParsingFloatWindow.SetWindowLocation(wndLocation)
                    End If
                End If
            ElseIf MainWindow.Contains("ECUWnd" & ":") Then
                ' ECU info window section: counters are reset and fields are parsed exactly as for
                ' the other floatable windows.
                mainWndSizeFields = 0
                mainWndLocFields = 0
                MainWindow = MainWindow.Replace("ECUWnd" & ":", "")
                Dim Fields() As String
                Fields = MainWindow.Split(";")

                For Each Field In Fields
                    'now parse each field for the start and end info
                    Dim field_val() As String
                    field_val = Field.Split(",")
                    If field_val(0).Contains("float") Then
                        If field_val(1) = "true" Then
                            ECUInfoFloatWindow.Controls.Add(pnlECUInfo)
                            tabControlAdvancedUser.Controls.Remove(pnlECUInfo)
                            ECUInfoFloatWindow.Show()
                        End If
                    ElseIf field_val(0).Contains("width") Then
                        If IsNumeric(field_val(1)) Then
                            mainWndSize.Width = CInt(field_val(1))
                            mainWndSizeFields = mainWndSizeFields + 1
                        End If
                    ElseIf field_val(0).Contains("height") Then
                        If IsNumeric(field_val(1)) Then
                            mainWndSize.Height = CInt(field_val(1))
                            mainWndSizeFields = mainWndSizeFields + 1
                        End If
                    ElseIf field_val(0).Contains("x") Then
                        If IsNumeric(field_val(1)) Then
                            wndLocation.X = CInt(field_val(1))
                            mainWndLocFields = mainWndLocFields + 1
                        End If
                    ElseIf field_val(0).Contains("y") Then
                        If IsNumeric(field_val(1)) Then
                            wndLocation.Y = CInt(field_val(1))
                            mainWndLocFields = mainWndLocFields + 1
                        End If
                    End If
                Next
                'only presize and locate the window if it is a floating window.
                If ecuInfoMsgsWindowConfig.floating Then
                    ' Geometry is applied only when ecuInfoMsgsWindowConfig.floating is set and
                    ' both values of each pair were numeric.
                    If mainWndSizeFields = 2 Then
                        ECUInfoFloatWindow.SetWindowSize(mainWndSize)
                    End If

                    If mainWndLocFields = 2 Then
                        ECUInfoFloatWindow.SetWindowLocation(wndLocation)
                    End If
                End If
            End If

        Next

    End Sub

    Private Sub menuItem125KBaud_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuItem125KBaud.Click
        ' Unchecks the other three baud items so that no two are checked together. The clicked
        ' item's own Checked state is not changed here.
        menuItem250KBaud.Checked = False
        menuItem500KBaud.Checked = False
        menuItem1MBaud.Checked = False
    End Sub

    Private Sub menuItem250KBaud_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuItem250KBaud.Click
        menuItem125KBaud.Checked = False
        menuItem500KBaud.Checked = False
        menuItem1MBaud.Checked = False
    End Sub

    Private Sub menuItem500KBaud_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuItem500KBaud.Click
        menuItem125KBaud.Checked = False
        menuItem250KBaud.Checked = False
        menuItem1MBaud.Checked = False
    End Sub

    Private Sub menuItem1MBaud_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuItem1MBaud.Click
        menuItem125KBaud.Checked = False
        menuItem250KBaud.Checked = False
        menuItem500KBaud.Checked = False
    End Sub

    Private Sub DetailsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DetailsToolStripMenuItem.Click
        ' Does nothing without a selection. Otherwise a details form opens for the first selected
        ' node.
        If ISONodeListView.SelectedItems.Count > 0 Then
            Dim ECUPD As ECUProgrammingDetails
            ' With no hex file loaded, the form receives Nothing in place of the configuration
            ' table taken from the current hex file.
            If IsNothing(LoadHexFile.currentHexFile) Then
                ECUPD = New ECUProgrammingDetails(ISONodeListView.SelectedItems.Item(0), Nothing, CType(ISONodeListView, DBListView1.DBListView1))

            Else
                ECUPD = New ECUProgrammingDetails(ISONodeListView.SelectedItems.Item(0), LoadHexFile.currentHexFile.configStringToDataTable, CType(ISONodeListView, DBListView1.DBListView1))
            End If
            ECUPD.Show()
        End If
    End Sub

    Private Sub ViewDatabaseExampleToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewDatabaseExampleToolStripMenuItem.Click
        Dim sPath As String = Application.StartupPath & "\Database Example.csv"
        ' Opens the example CSV from the application folder with the shell's default program for
        ' that file type.
        System.Diagnostics.Process.Start(sPath)

    End Sub

    Private Sub OpenBlankDatabaseToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenBlankDatabaseToolStripMenuItem.Click
        ' Opens the blank CSV template from the application folder in the same way as the example
        ' file.
        Dim sPath As String = Application.StartupPath & "\Database Blank.csv"
        System.Diagnostics.Process.Start(sPath)


    End Sub

    Private Sub LoadToolStripMenuItem_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadToolStripMenuItem.Click
        Dim ofd As New OpenFileDialog
        ofd.Filter = "CDB files (*.csv;*.dbc)|*.csv;*.dbc|All files (*.*)|*.*"
        ofd.FilterIndex = 1
        ofd.RestoreDirectory = True
        If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' The chosen path is kept in CANDBFileName, which ViewCurrentToolStripMenuItem_Click
            ' later checks and opens. Cancelling the dialog leaves the current database untouched.
            CANDBFileName = ofd.FileName
            RavenVBJ1939Stack.CANDef.LoadDatabaseFile(CANDBFileName)
        End If
    End Sub

    Private Sub ViewCurrentToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewCurrentToolStripMenuItem.Click
        ' OrElse short-circuits, so Length is never read on a Nothing name, and a path that no
        ' longer exists also counts as no database.
        If IsNothing(CANDBFileName) OrElse CANDBFileName.Length < 2 OrElse Not IO.File.Exists(CANDBFileName) Then
            MsgBox("No Database has been loaded!")
        Else
            System.Diagnostics.Process.Start(CANDBFileName)
        End If
    End Sub

    Private Sub lvActiveDTCs_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvActiveDTCs.MouseDown
        If System.Windows.Forms.Control.MouseButtons = MouseButtons.Right Then
            ClearDTCToolStripMenuItem.Text = "Clear Active DTCs"
            ' The Text and numeric Tag of the shared clear item are set on right-click, so the
            ' item carries which DTC list was clicked.
            ClearDTCToolStripMenuItem.Tag = &HFED3
        End If
    End Sub

    Private Sub lvInactiveDTCs_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvInactiveDTCs.MouseDown
        If System.Windows.Forms.Control.MouseButtons = MouseButtons.Right Then
            ClearDTCToolStripMenuItem.Text = "Clear Inactive DTCs"
            ' Same shared menu item as for the active list, relabelled and given a different
            ' numeric Tag for the inactive list.
            ClearDTCToolStripMenuItem.Tag = &HFECC
        End If
    End Sub

End Class
