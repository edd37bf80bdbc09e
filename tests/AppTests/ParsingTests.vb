Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports RavenVBJ1939Stack
Imports ZennoRio

''' <summary>
''' Parsing tab and PGN database, real-time plots, float windows, modes and configuration, debug
''' logs and the Help menu. Frames enter through the stack's receive entry, as the adapters' do.
''' </summary>
Public Class ParsingTests : Inherits MainFormHarness

    ''' <summary>
    ''' The example database is read from the test binaries' own folder, so the tests need that CSV
    ''' to be copied beside them.
    ''' </summary>
    Private ReadOnly exampleDB As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database Example.csv")
    ''' <summary>
    ''' This is the shared default settings object. Every test in this class reads and writes it, so
    ''' it is reset around each one.
    ''' </summary>
    Private ReadOnly Settings As Global.ZennoRio.My.MySettings = Global.ZennoRio.My.MySettings.Default

    ''' <summary>
    ''' Settings and the database held in CANDef.msgDef are shared across tests, so both are cleared
    ''' before a test starts. Otherwise a database or window layout left by an earlier test would
    ''' change what this one sees.
    ''' </summary>
    Public Sub New()
        Settings.Reset()
        CANDef.msgDef = Nothing
    End Sub

    ''' <summary>
    ''' The harness is torn down first and the shared state is cleared afterwards, so settings saved
    ''' during the test's own shutdown do not reach the next test either.
    ''' </summary>
    Public Overrides Sub Dispose()
        MyBase.Dispose()
        Settings.Reset()
        CANDef.msgDef = Nothing
    End Sub

    ''' <summary>
    ''' Builds an extended-ID message whose DLC equals the number of bytes given, so 43 bytes make
    ''' one long message. It then hands the message to the same receive entry a hardware adapter
    ''' would use.
    ''' </summary>
    Private Shared Sub Feed(ByVal id As Integer, ByVal time As Double, ParamArray data As Byte())
        Dim msg As New LongCanMsgLib.LongCANMsg(data.Length, Nothing, LongCanMsgLib.LongCANMsg.IDTypeEnum.EXTENDED)
        msg.m_dwID = id
        msg.m_bDLC = data.Length
        data.CopyTo(msg.m_bData, 0)
        msg.m_dblTime = time
        Receive(msg)
    End Sub

    ''' <summary>EEC1 from address 0x25 with the engine speed in rpm (0.125 rpm a bit).</summary>
    Private Shared Sub FeedEngineSpeed(ByVal time As Double, ByVal rpm As Integer)
        ' At 0.125 rpm per bit the raw value is rpm times 8. For example, 1500 rpm gives 12000
        ' (0x2EE0), sent little-endian as E0 then 2E in the fourth and fifth data bytes.
        Dim raw As Integer = rpm * 8
        Feed(&HCF00425, time, &HF1, &H7D, &H7D, CByte(raw And &HFF), CByte(raw >> 8), &HFF, &HFF, &HFF)
    End Sub

    ''' <summary>
    ''' Finds the parse row whose third column, the signal name, matches exactly. It returns Nothing
    ''' when no such row exists yet, which is what the WaitFor callers poll on.
    ''' </summary>
    Private Shared Function Row(ByVal form As MainForm, ByVal signal As String) As ListViewItem
        Return form.parseListView.Items.Cast(Of ListViewItem).FirstOrDefault(Function(i) i.SubItems(2).Text = signal)
    End Function

    ''' <summary>
    ''' The database path is set before the form is shown, so Load reads the database at start. The
    ''' Parsing tab is selected because the parse view is filled while that tab shows.
    ''' </summary>
    Private Function StartWithExampleDatabase() As MainForm
        WriteSpecials("<Version>1", "Advanced")
        Settings.ParsingDBFilePath = exampleDB
        Dim form As MainForm = ShowMainForm()
        form.tabControlAdvancedUser.SelectedTab = form.tabPageParsing
        Return form
    End Function

    <Fact>
    Public Sub ReceivedFramesAreParsedIntoSignalRowsWithTheDatabaseLoadedAtStart()
        Dim form As MainForm = StartWithExampleDatabase()
        Assert.NotNull(CANDef.msgDef)
        FeedEngineSpeed(1.5, 1500)
        ' A second frame from the same address. Its first byte 0x5A (90) less the 40-degree offset
        ' gives the 50 degC asserted below.
        Feed(&H18FEEE25, 1.6, &H5A, &H60, &H30, &H22, &HFF, &HFF, &HFF, &HFF)
        ' The two frames' signals together make eight rows with the example database. Waiting for
        ' all eight ensures both frames have been parsed before any row is read.
        Assert.True(WaitFor(Function() form.parseListView.Items.Count = 8))
        Dim speed As ListViewItem = Row(form, "Engine Speed")
        Assert.Equal({"F004.25", "1.5", "Engine Speed", "1500", "rpm"}, speed.SubItems.Cast(Of ListViewItem.ListViewSubItem).Take(5).Select(Function(s) s.Text))
        ' The low nibble of EEC1's first byte, 0xF1, is 1, which the database enumerates as this
        ' torque mode text.
        Assert.Equal("Accelerator pedal/operator selection", Row(form, "Engine Torque Mode").SubItems(5).Text)
        Assert.Equal({"50", "degC"}, {Row(form, "Engine Coolant Temperature").SubItems(3).Text, Row(form, "Engine Coolant Temperature").SubItems(4).Text})

        FeedEngineSpeed(2.0, 1800)
        ' A newer frame updates the existing row in place rather than adding one, so the count
        ' stays at eight and the time column moves to 2.
        Assert.True(WaitFor(Function() Row(form, "Engine Speed").SubItems(3).Text = "1800"))
        Assert.Equal(8, form.parseListView.Items.Count)
        Assert.Equal("2", Row(form, "Engine Speed").SubItems(1).Text)
        ' This column shows 0.5, the gap between the two EEC1 frames' times, 2.0 minus 1.5.
        Assert.Equal("0.5", Row(form, "Engine Torque Mode").SubItems(6).Text)

        ' Clear empties the parse view at once, so no wait is needed before counting.
        form.btnClearParser.PerformClick()
        Assert.Equal(0, form.parseListView.Items.Count)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub AMessageWhoseKeyBeginsAnotherRowsKeyGetsARowOfItsOwn()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        form.tabControlAdvancedUser.SelectedTab = form.tabPageParsing
        ' Without a database, TC process data for DDI 37 from address 0 is keyed "CB00.0025".
        Feed(&HCCBFF00, 1.0, &H3, &H0, &H25, &H0, &H1, &H0, &H0, &H0)
        ' The first row comes from the stack's built-in decoding, before any database is loaded.
        Assert.True(WaitFor(Function() form.parseListView.Items.Count = 1))
        ' A database that decodes PGN CB00 keys the same message "CB00.00".
        File.WriteAllLines("tc.csv", {"PGN,Message Name,Signal Name,Start Byte,Start Bit,Length,Byte Order,Scale,Offset,Units,Enumeration,Input ID,Color", "51968,TC,TC Command,1,1,4,Intel,1,0,,,,"})
        ' The harness answers the next file dialog with this path, so Load takes tc.csv without
        ' any user input.
        dialogPaths.Enqueue(Path.GetFullPath("tc.csv"))
        form.LoadToolStripMenuItem.PerformClick()
        Feed(&HCCBFF00, 2.0, &H3, &H0, &H25, &H0, &H1, &H0, &H0, &H0)
        ' The database's "CB00.00" key is a prefix of the earlier "CB00.0025" key. It must still
        ' get its own row rather than update that one.
        Assert.True(WaitFor(Function() Row(form, "TC Command") IsNot Nothing), "no row of its own for the database's signal")
        ' The earlier row keeps working. Its value is 1, taken from data bytes 01 00 00 00 after
        ' the DDI bytes 25 00.
        Assert.Equal("1", Row(form, "Actual Volume Per Time Application Rate").SubItems(3).Text)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub ViewCurrentWithoutADatabaseSaysNoneIsLoaded()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        ' No database is loaded in this test, so this menu item reports that in a message box
        ' instead of showing anything.
        form.ViewCurrentToolStripMenuItem.PerformClick()
        Assert.True(WaitFor(Function() answered.Count > 0))
        Assert.Equal("ZennoRio: No Database has been loaded!", answered.Single())
    End Sub

    <Fact>
    Public Sub ANewPlotOfTheSelectedSignalMovesAsValuesArriveAndLeavesTheMainWindowUsable()
        Dim form As MainForm = StartWithExampleDatabase()
        FeedEngineSpeed(1.0, 1500)
        Assert.True(WaitFor(Function() Row(form, "Engine Speed") IsNot Nothing))
        ' A new plot takes the signals of the selected parse rows, so the row is selected before
        ' the click.
        Row(form, "Engine Speed").Selected = True
        ' The colour is picked before the plot is made, and the first line is drawn in it
        ' (asserted Red below).
        form.RedToolStripMenuItem.PerformClick()
        form.cmNewPlot.PerformClick()
        Dim plot As Graphing.MovingLinePlotForm = Nothing
        Assert.True(WaitFor(Function()
                                plot = Application.OpenForms.OfType(Of Graphing.MovingLinePlotForm).FirstOrDefault()
                                Return plot IsNot Nothing AndAlso plot.Visible
                            End Function))
        Assert.Equal("Engine Speed", plot.Text)
        Assert.Equal("F004.25: Engine Speed", plot.Plot.GetLineName(0))
        Assert.Equal(Color.Red, plot.Plot.GetLineColor(0))

        FeedEngineSpeed(2.0, 1200)
        FeedEngineSpeed(2.5, 1800)
        ' The 1500 rpm frame at time 1.0 arrived before the plot existed. The axes therefore span
        ' only the two later frames: X from 2.0 to 2.5 and Y from 1200 to 1800.
        Assert.True(WaitFor(Function() plot.Plot.maximumX = 2.5F))
        Assert.Equal(2.0F, plot.Plot.minimumX)
        Assert.Equal({1200.0F, 1800.0F}, {plot.Plot.GetMinimumYValue(0), plot.Plot.GetMaximumYValue(0)})
        ' The plot window is not modal, so the main form and its tabs stay enabled while it is
        ' open.
        Assert.True(form.Enabled)
        Assert.True(form.tabControlAdvancedUser.Enabled)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub SelectPlotAddsASignalAndThePlotsEquationAndEditWindowWork()
        Dim form As MainForm = StartWithExampleDatabase()
        FeedEngineSpeed(1.0, 1500)
        Feed(&H18FEEE25, 1.0, &H5A, &H60, &H30, &H22, &HFF, &HFF, &HFF, &HFF)
        Assert.True(WaitFor(Function() form.parseListView.Items.Count = 8))
        Row(form, "Engine Speed").Selected = True
        form.cmNewPlot.PerformClick()
        Dim plot As Graphing.MovingLinePlotForm = Nothing
        Assert.True(WaitFor(Function()
                                plot = Application.OpenForms.OfType(Of Graphing.MovingLinePlotForm).FirstOrDefault()
                                Return plot IsNot Nothing AndAlso plot.Visible
                            End Function))

        ' The selection moves to the coolant row, so Select Plot adds that signal and not engine
        ' speed again.
        Row(form, "Engine Speed").Selected = False
        Row(form, "Engine Coolant Temperature").Selected = True
        form.GreenToolStripMenuItem.PerformClick()
        ' The context menu is shown first and the submenu opened, so the submenu is filled with
        ' the titles of the open plots before its items are read.
        form.rtpContextMenu.Show(form.parseListView, New Point(10, 10))
        form.SelectPlotToolStripMenuItem.ShowDropDown()
        Assert.Equal({"Engine Speed"}, form.SelectPlotToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        ' Clicking the plot's entry adds the selected signal to that plot as its second line, in
        ' the green chosen just before.
        form.SelectPlotToolStripMenuItem.DropDownItems(0).PerformClick()
        form.rtpContextMenu.Close()
        Assert.Equal(2, plot.Plot.GetNumberOfLines())
        Assert.Equal("FEEE.25: Engine Coolant Temperature", plot.Plot.GetLineName(1))
        Assert.Equal(Color.Green, plot.Plot.GetLineColor(1))

        Dim menu As MenuStrip = plot.Controls.OfType(Of MenuStrip).Single()
        ' The queued text answers the equation input box. Names between # marks refer to existing
        ' lines, so 1600 rpm gives 1600 / 2 + 4 = 804 on the new third line.
        typed.Enqueue("#F004.25: Engine Speed# / 2 + Sqrt(16)")
        ' BeginInvoke queues the click on the plot's thread and returns at once, which lets
        ' WaitFor poll while the input box is answered.
        plot.BeginInvoke(Sub() menu.Items(1).PerformClick())
        Assert.True(WaitFor(Function() plot.Plot.GetNumberOfLines() = 3))
        FeedEngineSpeed(3.0, 1600)
        Assert.True(WaitFor(Function() plot.Plot.GetMaximumYValue(2) = 804.0F))

        ' The first plot menu lists each line by name. Clicking the engine speed entry opens that
        ' line's edit window.
        Dim speedItem = CType(menu.Items(0), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = "F004.25: Engine Speed")
        plot.BeginInvoke(Sub() speedItem.PerformClick())
        Dim edit As Graphing.EditMovingLinePopupForm = Nothing
        Assert.True(WaitFor(Function()
                                edit = Application.OpenForms.OfType(Of Graphing.EditMovingLinePopupForm).FirstOrDefault()
                                Return edit IsNot Nothing AndAlso edit.Visible
                            End Function))
        ' Invoke runs synchronously on the plot's thread, so once it returns the edited maximum
        ' has been applied and can be asserted without waiting.
        plot.Invoke(Sub()
                        edit.Controls("maximumYValueTextBox").Text = "3000"
                        CType(edit.Controls("okButton"), Button).PerformClick()
                    End Sub)
        Assert.Equal(3000.0F, plot.Plot.GetMaximumYValue(0))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub FloatingATabAndDockingItBackKeepsItsControls()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        Dim pages As Integer = form.tabControlAdvancedUser.TabPages.Count
        ' Each case pairs a tab with the panel that floats out of it and a control inside that
        ' panel. After docking back, both parent links and the panel's control count are compared.
        For Each floated In {New With {.Page = form.tabPageRxMsgs, .Panel = form.pnlRxMsgs, .Inner = CType(form.CanMsgListView, Control)},
                         New With {.Page = form.tabPageParsing, .Panel = form.pnlParsing, .Inner = CType(form.parseListView, Control)},
                         New With {.Page = form.tabPageISOProgramming, .Panel = form.pnlECUInfo, .Inner = CType(form.ISONodeListView, Control)}}
            ' The count is taken before floating, so docking back can be shown to return every
            ' control and not only the list.
            Dim innerCount As Integer = floated.Panel.Controls.Count
            ' A right-click on the tab header names the tab in the menu's Tag.
            form.cmTabMenu.Tag = floated.Page.Text
            form.FloatToolStripMenuItem.PerformClick()
            ' Once floated, the panel's form is the separate floating window, not the main form.
            Dim window As Form = floated.Panel.FindForm()
            Assert.NotSame(form, window)
            Assert.True(window.Visible)
            Assert.DoesNotContain(floated.Page, form.tabControlAdvancedUser.TabPages.Cast(Of TabPage))
            Assert.Equal(pages - 1, form.tabControlAdvancedUser.TabPages.Count)

            window.Close()
            Assert.True(window.IsDisposed)
            ' Closing the floating window docks the panel back into its own tab page and disposes
            ' the window.
            Assert.Same(floated.Page, floated.Panel.Parent)
            Assert.Same(floated.Panel, floated.Inner.Parent)
            Assert.Equal(innerCount, floated.Panel.Controls.Count)
            Assert.Contains(floated.Page, form.tabControlAdvancedUser.TabPages.Cast(Of TabPage))
        Next
        Assert.Equal(pages, form.tabControlAdvancedUser.TabPages.Count)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub AFloatingWindowsPlaceIsKeptThroughExitAndRestart()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        form.cmTabMenu.Tag = "Parsing"
        form.FloatToolStripMenuItem.PerformClick()
        Dim window As Form = form.pnlParsing.FindForm()
        ' This size and place are what must survive the restart. They are asserted exactly after
        ' the second start.
        window.Size = New Size(400, 300)
        window.Location = New Point(123, 77)
        ' A place off all screens is not taken back at the start.
        form.cmTabMenu.Tag = form.tabPageISOProgramming.Text
        form.FloatToolStripMenuItem.PerformClick()
        Dim ecuWindow As Form = form.pnlECUInfo.FindForm()
        ' X at -5000 is off every screen, so the restart is expected to place this window
        ' elsewhere.
        ecuWindow.Location = New Point(-5000, 77)
        form.ExitToolStripMenuItem.PerformClick()
        Assert.True(form.IsDisposed)
        ' Exit writes one entry per window into WindowConfig, name then float state. Parsing was
        ' floated; Rx never was.
        Assert.Contains("ParsingWnd:float,true;", Settings.WindowConfig)
        Assert.Contains("RxWnd:float,false;", Settings.WindowConfig)
        ' The floating windows outlive the disposed main form, so they are closed here before the
        ' second start.
        window.Close()
        ecuWindow.Close()

        ' The second start reads WindowConfig from the same in-memory settings and floats the
        ' Parsing window again at its saved place.
        form = ShowMainForm()
        window = form.pnlParsing.FindForm()
        Assert.IsType(Of ParsingFloatWindow)(window)
        Assert.True(window.Visible)
        Assert.Equal(New Point(123, 77), window.Location)
        Assert.Equal(New Size(400, 300), window.Size)
        ' The panel fills the window's client area, 15 by 38 pixels smaller than the window, so
        ' 385 by 262 here.
        Assert.Equal(New Size(400 - 15, 300 - 38), form.pnlParsing.Size)
        Assert.DoesNotContain(form.tabPageParsing, form.tabControlAdvancedUser.TabPages.Cast(Of TabPage))
        ecuWindow = form.pnlECUInfo.FindForm()
        ' Only the off-screen place is refused; the window is still floated, just not at -5000.
        Assert.NotEqual(New Point(-5000, 77), ecuWindow.Location)
        ecuWindow.Close()
        window.Close()
        ' Docking back after a restored float returns the panel to its tab as in the first run.
        Assert.Same(form.tabPageParsing, form.pnlParsing.Parent)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub TheConfigMenusAdvancedModeItemSwitchesToTheBasicWindow()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        ' In advanced mode this item starts checked, and clicking it switches to the basic window.
        Assert.True(form.AdvancedModeToolStripMenuItem.Checked)
        form.AdvancedModeToolStripMenuItem.PerformClick()
        Dim basic As BasicGUI = Global.ZennoRio.My.MyProject.Forms.BasicGUI
        Assert.True(WaitFor(Function() basic.Visible))
        Assert.False(form.Visible)
        Assert.Same(basic, form.ISONodeListView.Parent)
        basic.Close()
        ' Closing the basic window again disposes the hidden main form.
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub SaveConfigAndARestartKeepTheSettings()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        dialogPaths.Enqueue(exampleDB)
        form.LoadToolStripMenuItem.PerformClick()
        Assert.NotNull(CANDef.msgDef)
        ' The PGN view hides the message column by setting its width to 0 and shows the 50-pixel
        ' PGN column.
        form.RxMsgsPGNViewToolStripMenuItem.PerformClick()
        Assert.Equal(0, form.ColumnHeaderMsg.Width)
        Assert.Equal(50, form.columnPGN.Width)
        ' The warning starts on by default, since Settings was reset. The click turns it off, so
        ' the off state must come from the saved config.
        Assert.True(form.EngineRunningWarningToolStripMenuItem.Checked)
        form.EngineRunningWarningToolStripMenuItem.PerformClick()
        form.SaveConfigToolStripMenuItem.PerformClick()
        form.ExitToolStripMenuItem.PerformClick()

        ' The restarted program reads the settings file and loads the database again.
        Settings.Reload()
        ' The database is cleared, so the NotNull below can only pass if the restarted form
        ' reloads it from the saved path.
        CANDef.msgDef = Nothing
        form = ShowMainForm()
        Assert.Equal(exampleDB, Settings.ParsingDBFilePath)
        ' The Tx script path defaults into the harness's settings folder.
        Assert.Equal(SettingsFolder & "\TxScript.txt", Settings.TxScriptFilePath)
        Assert.NotNull(CANDef.msgDef)
        Assert.True(form.RxMsgsPGNViewToolStripMenuItem.Checked)
        Assert.Equal(50, form.columnPGN.Width)
        Assert.False(form.EngineRunningWarningToolStripMenuItem.Checked)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub DebugAndDiagnosticLogsWriteTheirFiles()
        ' The third special line turns on diagnostic logging, which is checked through the log
        ' file written when the form closes.
        WriteSpecials("<Version>1", "Advanced", "Create Diagnostic Logs")
        Dim form As MainForm = ShowMainForm()
        ' Ctrl+Alt+D, which the form sees first (KeyPreview).
        GetType(Form).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {New KeyEventArgs(Keys.D Or Keys.Control Or Keys.Alt)})
        Assert.Contains(form.tabPageDebug, form.tabControlAdvancedUser.TabPages.Cast(Of TabPage))
        ' The debug grid lists one row per log: column 0 is the on/off check, column 1 the name
        ' and column 2 the output path.
        Dim gps As DataGridViewRow = form.dgvDebug.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells(1).Value) = "Nmea2000 GPS")
        gps.Cells(2).Value = Path.Combine(work, "gps.txt")
        ' OnCellContentClick is raised by reflection on the check column. This toggles the row as
        ' a real click on the check box would, with no mouse input.
        Dim clickCell = Sub() GetType(DataGridView).GetMethod("OnCellContentClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form.dgvDebug, {New DataGridViewCellEventArgs(0, gps.Index)})
        clickCell()
        Assert.True(CBool(gps.Cells(0).Value))

        ' NMEA 2000 GNSS position data (PGN 129029), 43 bytes, from address 0x37.
        Dim gnss(42) As Byte
        ' Byte 33 carries the satellite count, which the log line below prints as 9 SVs. All other
        ' bytes stay 0.
        gnss(33) = 9
        ' The ID has PGN 0x1F805 (129029) and source address 0x37, printed as SA 55 in the log.
        Feed(&HDF80537, 4.0, gnss)
        Dim gpsLog As New FileInfo(Path.Combine(work, "gps.txt"))
        Assert.True(WaitFor(Function()
                                gpsLog.Refresh()
                                Return gpsLog.Exists AndAlso gpsLog.Length > 0
                            End Function))
        ' The second click on the cell turns the GPS log off again before its text is checked.
        clickCell()
        Assert.False(CBool(gps.Cells(0).Value))
        Assert.Contains("129029 SA 55 t=4: 0, 0, 9 SVs", File.ReadAllText(gpsLog.FullName))

        form.Close()
        ' The diagnostic log is found by its name pattern in the work folder after close. Single
        ' fails if none or more than one was written.
        Dim diagnostic As String = Directory.GetFiles(work).Single(Function(f) f.Contains("Log_CANInterfaceLib_") AndAlso f.EndsWith(".drst"))
        Assert.Contains("UCanDotNet.dll loaded successfully!", File.ReadAllText(diagnostic))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub AboutShowsTheProgramsVersion()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        form.AboutToolStripMenuItem.PerformClick()
        Dim about As frmAboutBox = Application.OpenForms.OfType(Of frmAboutBox).Single()
        Assert.True(about.Visible)
        ' The expected text is built from the assembly's own version, so this test never needs
        ' updating when the version changes.
        Dim version As String = GetType(MainForm).Assembly.GetName().Version.ToString()
        Assert.Equal("Version " & version, about.LabelVersion.Text)
        Assert.EndsWith("v" & version, form.Text)
        about.OKButton.PerformClick()
        Assert.True(about.IsDisposed)
    End Sub

    <Fact>
    Public Sub ReleaseNotesMissingBesideTheProgramAreReportedNotFound()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        form.ReleaseNotesToolStripMenuItem.PerformClick()
        Assert.True(WaitFor(Function() answered.Count > 0))
        Assert.Equal("Release Notes.txt: File not found!", answered.Single())
    End Sub

    <Fact>
    Public Sub TheNewVersionCheckReportsOnlyANewerVersionFoundInItsFolderAsReleasedOrTest()
        ' Under Mono the share's Windows path is a folder of that literal name in the working directory.
        Dim releases As String = "H:\Plant\ENGINEER\CAN Tools\Raven Service Tool\Install\Application Files"
        ' The releases path is created as a literal relative folder, as the comment above says.
        ' The check then reads it as if it were the share.
        Directory.CreateDirectory("H:\Plant\ENGINEER\CAN Tools")
        Directory.CreateDirectory(Path.Combine(releases, "Raven Service Tool_0_9_9_9"))
        ' These folders have dots turned into underscores. One is older than the program and one
        ' matches its own version exactly, and neither counts as newer.
        Directory.CreateDirectory(Path.Combine(releases, "Raven Service Tool_" & GetType(MainForm).Assembly.GetName().Version.ToString().Replace(".", "_")))
        WriteSpecials("<Version>1", "Advanced")
        ' Starting and closing with only these two folders must raise no message box.
        ShowMainForm().Close()
        Assert.Empty(answered)

        ' The folder 1_0_2_0 names version 1.0.2.0. The assert below needs that to be newer than
        ' the program.
        Directory.CreateDirectory(Path.Combine(releases, "Raven Service Tool_1_0_2_0"))
        Dim form As MainForm = ShowMainForm()
        ' The check finishes after the form is up, so the wait is allowed 8 seconds instead of
        ' WaitFor's default.
        Assert.True(WaitFor(Function() answered.Count > 0, 8000))
        Assert.StartsWith("New Software Available!: A newer released version", answered.Single())
        Assert.Contains("Newest Available Version: 1.0.2.0", answered.Single())
        form.Close()

        ' The newest folder is a test version: the box names it so, whichever folder is read last.
        Directory.CreateDirectory(Path.Combine(releases, "Raven Service Tool_3_0_0_0 TEST VERSION"))
        ' The answers of the earlier start are dropped, so Single below sees only this start's
        ' message.
        answered.Clear()
        ShowMainForm()
        Assert.True(WaitFor(Function() answered.Count > 0, 8000))
        Assert.StartsWith("New Software Available!: A newer TEST version", answered.Single())
        Assert.Contains("Newest Available Version: 3.0.0.0", answered.Single())
    End Sub

End Class
