Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports LongCanMsgLib
Imports RavenVBJ1939Stack
Imports ZennoRio

Public Class FiltersTests : Inherits MainFormHarness

    ''' <summary>A frame from source address sa, PGN pgn, on channel network.</summary>
    Private Shared Function Frame(ByVal sa As Byte, Optional ByVal pgn As Integer = &HFEF1, Optional ByVal network As Integer = 0) As LongCANMsg
        ' The ID follows the J1939 29-bit layout, with priority 6 in bits 26 to 28 and the PGN
        ' above the source byte. For sa &H25 and the default PGN &HFEF1 this gives &H18000000 Or
        ' &HFEF100 Or &H25 = &H18FEF125, the ID the logging tests read back. Every frame carries
        ' the same eight data bytes and the timestamp 1.5.
        Return New LongCANMsg(8, New Byte() {&H11, &H22, &H33, &H44, &H55, &H66, &H77, &H88}) With {
            .m_dwID = (6 << 26) Or (pgn << 8) Or sa, .m_Network = network, .m_dblTime = 1.5}
    End Function

    ''' <summary>
    ''' Reads the source column (subitem 4, such as "25h") of the Rx rows named "MASTER", in list
    ''' order.
    ''' </summary>
    Private Shared Function RxSources(ByVal form As MainForm) As List(Of String)
        Return form.CanMsgListView.Items.Cast(Of ListViewItem).Where(Function(i) i.Name = "MASTER").Select(Function(i) i.SubItems(4).Text).ToList()
    End Function

    ''' <summary>Receives the frames and waits until the last is listed; returns the sources listed meanwhile.</summary>
    Private Function ReceiveUntilListed(ByVal form As MainForm, ByVal ParamArray frames() As LongCANMsg) As List(Of String)
        ' Rows already listed are counted first, so only rows added by this call are returned. The
        ' list itself is cleared only once, by ShowAdvanced.
        Dim before As Integer = RxSources(form).Count
        For Each msg In frames
            Receive(msg)
        Next
        ' A dropped frame never shows, so the wait can only key on the last frame, and every
        ' caller makes that one a frame that passes. For &H25 the text sought is "25h". Earlier
        ' frames are taken to be listed before the last, in arrival order.
        Dim last As String = Hex(frames.Last().m_dwID And &HFF) & "h"
        Assert.True(WaitFor(Function() RxSources(form).Skip(before).Contains(last)), "frame from " & last & " not listed")
        ' The short extra pump lets rows still queued behind the last one appear before the list
        ' is read back.
        Pump(100)
        Return RxSources(form).Skip(before).ToList()
    End Function

    Private Function ReceiveUntilListed(ByVal form As MainForm, ByVal ParamArray sources() As Byte) As List(Of String)
        ' Each source byte becomes a default frame: PGN FEF1 on network 0.
        Return ReceiveUntilListed(form, sources.Select(Function(sa) Frame(sa)).ToArray())
    End Function

    Private Function ShowAdvanced() As MainForm
        ' The "Advanced" special gives the full window with the tab control these tests drive.
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        ' Clear is clicked while the Rx tab is shown, so rows from startup are not counted. The
        ' Filters tab is then left selected for the filter controls.
        form.tabControlAdvancedUser.SelectedTab = form.tabPageRxMsgs
        form.btnClear.PerformClick()
        form.tabControlAdvancedUser.SelectedTab = form.tabPageFilters
        Return form
    End Function

    <Fact>
    Public Sub FilterInAndFilterOutChangeTheRxListUntilTheFilterIsRemoved()
        Dim form As MainForm = ShowAdvanced()
        form.cmbo_Source.SelectedItem = "25"
        form.but_AddFilter.PerformClick()
        ' An added filter is listed checked. Every field left unchosen shows as X, so this entry
        ' matches on the source address alone.
        Assert.Equal("Pri:X PF:XX PS:XX SA:25 D:XX,XX,XX,XX,XX,XX,XX,XX Ch:X Name:", CStr(form.cklstbx_Filters.CheckedItems(0)))
        form.ckbx_EnableFiltering.Checked = True

        ' Filter in: of 30h and 25h, only the matching 25h is listed.
        form.radbut_FilterIn.Checked = True
        Assert.Equal({"25h"}, ReceiveUntilListed(form, &H30, &H25))

        ' Filter out inverts this: 25h is dropped and only 30h shows.
        form.radbut_FilterOut.Checked = True
        Assert.Equal({"30h"}, ReceiveUntilListed(form, &H25, &H30))

        ' With the entry removed nothing is filtered, and both frames show in the order they
        ' arrived.
        form.cklstbx_Filters.SelectedIndex = 0
        form.but_RemoveSelected.PerformClick()
        Assert.Equal(0, form.cklstbx_Filters.Items.Count)
        Assert.Equal({"30h", "25h"}, ReceiveUntilListed(form, &H30, &H25))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub FilterMatchesEveryFieldOfACheckedEntryOnly()
        Dim form As MainForm = ShowAdvanced()
        ' The first entry fixes priority, PF, PS, the first and last data byte and the channel to
        ' the default frame's values. The second entry differs only in its last data byte, 87
        ' instead of 88.
        form.cmbo_PgPriority.SelectedItem = "6"
        form.cmbo_PDUF.SelectedItem = "FE"
        form.cmbo_PDUS.SelectedItem = "F1"
        form.cmbo_Data0.SelectedItem = "11"
        form.cmbo_Data7.SelectedItem = "88"
        form.cmbo_Channel.SelectedItem = "0"
        form.but_AddFilter.PerformClick()
        form.cmbo_Data7.SelectedItem = "87"
        form.but_AddFilter.PerformClick()
        form.ckbx_EnableFiltering.Checked = True

        ' Only the first entry is checked. The frame with PGN FEF2 fails on PS, the one on network
        ' 1 fails on the channel, and only the default frame from 25h passes.
        form.cklstbx_Filters.SetItemChecked(1, False)
        form.radbut_FilterIn.Checked = True
        Assert.Equal({"25h"}, ReceiveUntilListed(form, Frame(&H30, &HFEF2), Frame(&H31, &HFEF1, 1), Frame(&H25)))

        ' Now only the second entry is checked, under filter out. The frame from 25h ends in 88,
        ' so it does not match 87 and is not dropped; this shows that the unchecked first entry no
        ' longer counts.
        form.cklstbx_Filters.SetItemChecked(0, False)
        form.cklstbx_Filters.SetItemChecked(1, True)
        form.radbut_FilterOut.Checked = True
        Assert.Equal({"25h"}, ReceiveUntilListed(form, &H25))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub FilterAndTriggerListButtonsCheckUncheckAndRemove()
        Dim form As MainForm = ShowAdvanced()
        ' Three filters and three triggers are added, for sources 01, 02 and 03.
        For Each sa In {"01", "02", "03"}
            form.cmbo_Source.SelectedItem = sa
            form.but_AddFilter.PerformClick()
            form.btnAddTrigger.PerformClick()
        Next
        form.but_UncheckAll.PerformClick()
        form.btnUncheckAll_Trigger.PerformClick()
        Assert.Equal(0, form.cklstbx_Filters.CheckedItems.Count)
        Assert.Equal(0, form.cklstbx_Triggers.CheckedItems.Count)
        form.but_CheckAll.PerformClick()
        form.btnCheckAll_Trigger.PerformClick()
        Assert.Equal(3, form.cklstbx_Filters.CheckedItems.Count)
        Assert.Equal(3, form.cklstbx_Triggers.CheckedItems.Count)

        ' With SA:02 unchecked, Remove Checked removes 01 and 03. Field 3 of the space-split entry
        ' text is the SA field.
        form.cklstbx_Filters.SetItemChecked(1, False)
        form.but_RemoveChecked.PerformClick()
        Assert.Equal({"SA:02"}, form.cklstbx_Filters.Items.Cast(Of String).Select(Function(s) s.Split(" "c)(3)))
        ' Trigger entry 0 is unchecked, so it survives Remove Checked; Remove Selected then takes
        ' it, leaving no triggers.
        form.cklstbx_Triggers.SetItemChecked(0, False)
        form.btnRemoveChecked_Trigger.PerformClick()
        form.cklstbx_Triggers.SelectedIndex = 0
        form.btnRemoveSelected_Trigger.PerformClick()
        Assert.Equal(0, form.cklstbx_Triggers.Items.Count)
    End Sub

    <Fact>
    Public Sub StartTriggerStartsTheDisplayOnTheMatchingFrame()
        Dim form As MainForm = ShowAdvanced()
        ' A start trigger on source 25: frames that arrive before the first match are not listed.
        form.radTriggerStart.Checked = True
        form.cmbo_Source.SelectedItem = "25"
        form.btnAddTrigger.PerformClick()
        Assert.Equal(1, form.cklstbx_Triggers.CheckedItems.Count)

        ' 30h and 31h arrive before the trigger fires and are not listed; 25h and the 30h after it
        ' are. The trigger entry is unchecked once it has fired.
        Assert.Equal({"25h", "30h"}, ReceiveUntilListed(form, &H30, &H31, &H25, &H30))
        Assert.Equal(0, form.cklstbx_Triggers.CheckedItems.Count)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub RxScriptSavesAndLoadsTheFilterAndTriggerLists()
        Dim form As MainForm = ShowAdvanced()
        form.cmbo_Source.SelectedItem = "25"
        form.but_AddFilter.PerformClick()
        ' The trigger differs from the filter: it has PF EA and a PGN name, while source 25 is
        ' still selected.
        form.cmbo_PDUF.SelectedItem = "EA"
        form.tbox_PGNName.Text = "Request for Address Claim"
        form.btnAddTrigger.PerformClick()
        Dim filters = form.cklstbx_Filters.Items.Cast(Of String).ToList()
        Dim triggers = form.cklstbx_Triggers.Items.Cast(Of String).ToList()
        ' The harness answers the save prompts in order with "3" and "Engine". "3" picks the slot,
        ' which is why the slot 3 load button becomes visible.
        typed.Enqueue("3")
        typed.Enqueue("Engine")
        form.btnSaveRxScript.PerformClick()
        Assert.True(form.btnLDRxScript3.Visible)
        ' The file that the next start reads.
        Assert.True(File.Exists(SettingsFolder & "\RxScript.txt"))

        ' Both lists are emptied before slot 3 is loaded, so equal lists can only come from the
        ' saved script.
        form.but_CheckAll.PerformClick()
        form.but_RemoveChecked.PerformClick()
        form.btnCheckAll_Trigger.PerformClick()
        form.btnRemoveChecked_Trigger.PerformClick()
        form.btnLDRxScript3.PerformClick()
        Assert.Equal(filters, form.cklstbx_Filters.Items.Cast(Of String))
        Assert.Equal(triggers, form.cklstbx_Triggers.Items.Cast(Of String))

        ' Loaded entries come unchecked; checked, the filter read back from the file filters again.
        form.but_CheckAll.PerformClick()
        ' Under filter out, the loaded filter on source 25 drops 25h and only 30h is listed.
        form.ckbx_EnableFiltering.Checked = True
        form.radbut_FilterOut.Checked = True
        Assert.Equal({"30h"}, ReceiveUntilListed(form, &H25, &H30))
    End Sub

    <Fact>
    Public Sub LoggingWritesFramesToTheChosenFileUntilUnchecked()
        Dim form As MainForm = ShowAdvanced()
        Dim logFile As String = Path.Combine(work, "trace.txt")
        form.tbox_OutputFileName.Text = logFile
        ' Only the frame from 25h arrives while logging is on. The frame from 30h arrives after
        ' logging is off, so the file holds one line.
        form.ckbx_EnableFileLogging.Checked = True
        ReceiveUntilListed(form, &H25)
        form.ckbx_EnableFileLogging.Checked = False
        ReceiveUntilListed(form, &H30)

        Dim lines = File.ReadAllLines(logFile)
        Assert.Single(lines)
        ' The default line carries the direction, the extended ID 18FEF125, the length, the eight
        ' data bytes and the 1.5 s timestamp written as 0001500000.
        Assert.StartsWith("r xtd 1 18FEF125 8 11 22 33 44 55 66 77 88 0   0 0001500000    //...", lines(0))

        ' This click turns the Vector format on. The Finally clicks it again, so the form is left
        ' in the default format even when an assertion fails.
        form.SaveInVectorFormatToolStripMenuItem.PerformClick()
        Try
            form.ckbx_EnableFileLogging.Checked = True
            ReceiveUntilListed(form, &H26)
            form.ckbx_EnableFileLogging.Checked = False
        Finally
            form.SaveInVectorFormatToolStripMenuItem.PerformClick()
        End Try
        ' Turning logging on again started the file afresh: only the Vector line for 26h remains,
        ' with time 1.500000, channel 1 and an x after the extended ID.
        Assert.Equal({"   1.500000 1  18FEF126x       Rx   d 8 11 22 33 44 55 66 77 88"}, File.ReadAllLines(logFile))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub AFrameOfANetworkNamedWithoutDigitsLeavesTheLogFileFree()
        Dim form As MainForm = ShowAdvanced()
        form.tbox_OutputFileName.Text = Path.Combine(work, "trace.txt")
        form.ckbx_EnableFileLogging.Checked = True
        Dim unnumbered As LongCANMsg = Frame(&H25)
        ' m_Network is given text with no digits in place of a channel number. The frame after it
        ' is a normal one.
        unnumbered.m_Network = "Rx"
        ReceiveUntilListed(form, unnumbered, Frame(&H26))
        ' Taking the file mutex within a second shows that the odd frame did not leave it held,
        ' and the later frame from 26h still reached the file.
        Assert.True(form.writeFileMutex.WaitOne(1000))
        form.writeFileMutex.ReleaseMutex()
        form.ckbx_EnableFileLogging.Checked = False
        Assert.Contains("18FEF126", File.ReadAllText(Path.Combine(work, "trace.txt")))
    End Sub

    <Fact>
    Public Sub AutomationScriptLogStartStartsLogging()
        Directory.CreateDirectory(SettingsFolder)
        ' The automation script gives a log path containing a space and then a Log Start command.
        ' The special names the script, in quotes, to run it at startup.
        File.WriteAllLines(SettingsFolder & "\log.txt", {"<RunScript>", "<Version>1.0.0.0", "<Log SaveAs Prompt>C:\Logs Here\auto.txt", "<Log Start>"})
        WriteSpecials("<Version>1", "Advanced", "Run Automation On """ & SettingsFolder & "\log.txt""")
        Dim form As MainForm = ShowMainForm()
        form.tabControlAdvancedUser.SelectedTab = form.tabPageFilters
        ' Logging is started by the script rather than by the test, so the checkbox is awaited.
        Assert.True(WaitFor(Function() form.ckbx_EnableFileLogging.Checked))
        Assert.Equal("C:\Logs Here\auto.txt", form.tbox_OutputFileName.Text)
        ReceiveUntilListed(form, &H25)
        form.ckbx_EnableFileLogging.Checked = False
        Assert.Contains("18FEF125", File.ReadAllText("C:\Logs Here\auto.txt"))
    End Sub

    <Fact>
    Public Sub BusUsageCountsMessagesPerSourceAndResets()
        Dim form As MainForm = ShowAdvanced()
        ' The page is reset only after the UDP row is connected and network 0 exists, so the
        ' counts start from zero.
        ConnectUdpRow(form, FreeUdpPort(), FreeUdpPort())
        Assert.True(WaitFor(Function() NetworkMgt.NetworkInfo(0) IsNot Nothing))
        form.tabControlAdvancedUser.SelectedTab = form.tabPageBusUsage
        form.btnReset.PerformClick()

        ' Reads the count column (subitem 4) of the ECU row whose text is the source address, or
        ' Nothing when there is no such row.
        Dim count As Func(Of String, String) =
            Function(sa) form.BusUsageListView.Items.Cast(Of ListViewItem).Where(Function(i) i.Text = sa).Select(Function(i) i.SubItems(4).Text).FirstOrDefault()
        ' Three frames from 25 and one from 26 give the counts "3" and "1".
        For n As Integer = 1 To 3
            Receive(Frame(&H25))
        Next
        Receive(Frame(&H26))
        Assert.True(WaitFor(Function() count("25") = "3" And count("26") = "1"), "25: " & count("25") & ", 26: " & count("26"))

        ' An expanded ECU row shows its PGN rows; a column click folds them away and sorts, then reverses.
        Dim rows As Func(Of IEnumerable(Of ListViewItem)) = Function() form.BusUsageListView.Items.Cast(Of ListViewItem)
        ' Setting StateImageIndex to 1 expands the ECU row. Its PGN rows are tagged "Child".
        rows().First(Function(i) i.Text = "25").StateImageIndex = 1
        Assert.True(WaitFor(Function() rows().Any(Function(i) "Child".Equals(i.Tag))))
        ' With both ECUs expanded, a new PGN of each goes under its own ECU's row.
        rows().First(Function(i) i.Text = "26").StateImageIndex = 1
        Receive(Frame(&H25, &HFEF2))
        Receive(Frame(&H26, &HFEF3))
        ' With both ECUs expanded there are four Child rows in all: 25 has FEF1 and FEF2, and 26
        ' has FEF1 and FEF3.
        Assert.True(WaitFor(Function() rows().Count(Function(i) "Child".Equals(i.Tag)) = 4))
        ' Takes the Child rows directly under an ECU row and reads their PGN (subitem 1). The PGNs
        ' are sorted because their order is not what is checked.
        Dim pgnRows As Func(Of String, IEnumerable(Of String)) =
            Function(sa) rows().SkipWhile(Function(i) i.Text <> sa).Skip(1).TakeWhile(Function(i) "Child".Equals(i.Tag)).Select(Function(i) i.SubItems(1).Text).OrderBy(Function(p) p)
        Assert.Equal({"FEF1", "FEF2"}, pgnRows("25"))
        Assert.Equal({"FEF1", "FEF3"}, pgnRows("26"))
        ' OnColumnClick is not public, so it is invoked by reflection to act as a click on the
        ' count column's header.
        Dim clickColumn As MethodInfo = GetType(ListView).GetMethod("OnColumnClick", BindingFlags.NonPublic Or BindingFlags.Instance)
        clickColumn.Invoke(form.BusUsageListView, {New ColumnClickEventArgs(4)})
        ' Counts are compared as numbers: the first click sorts them ascending, the second
        ' descending.
        Dim counts As List(Of Long) = rows().Select(Function(i) CLng(i.SubItems(4).Text)).ToList()
        Assert.DoesNotContain(rows(), Function(i) "Child".Equals(i.Tag))
        Assert.Equal(counts.OrderBy(Function(c) c), counts)
        clickColumn.Invoke(form.BusUsageListView, {New ColumnClickEventArgs(4)})
        counts = rows().Select(Function(i) CLng(i.SubItems(4).Text)).ToList()
        Assert.Equal(counts.OrderByDescending(Function(c) c), counts)

        ' Reset empties the list and the short-time bus load bar.
        form.btnReset.PerformClick()
        Assert.Equal(0, form.BusUsageListView.Items.Count)
        Assert.Equal(0, form.pbBusLoadShortTime.Value)
        Receive(Frame(&H26))
        ' After a frame from 26, the row for 25 comes back at "0". Reset zeroes the counts but
        ' keeps the sources already seen.
        Assert.True(WaitFor(Function() count("25") = "0" And count("26") = "1"), "25: " & count("25") & ", 26: " & count("26"))
        Assert.Empty(failures)
    End Sub

End Class
