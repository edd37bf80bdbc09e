Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ZennoRio

''' <summary>
''' Loading CAN traces and playing them back through the real MainForm, read off the Rx tab.
''' </summary>
Public Class PlaybackTests : Inherits MainFormHarness

    ''' <summary>
    ''' A trace in the native format. The 10-digit time field counts microseconds, so 0000100000 is
    ''' 0.1 s, and a time may also appear as seconds, as in the last line's 0.300000.
    ''' </summary>
    Private Const Raven As String =
        "r xtd 1 18FEF100 8 FF FF FF 40 1F FF FF FF 0   0 0000000000    //... " & vbLf &
        "r xtd 1 0CF00400 8 F0 7D 7D 00 00 00 F0 7D 0   0 0000100000    //... " & vbLf &
        "t xtd 2 18EAFF00 3 CB FE 00                 0   0 0000200000    //... PGN Request - 0xFECB" & vbLf &
        "r xtd 1 18FECA00 8 00 FF 00 00 00 00 FF FF 0   0 0.300000    //... " & vbLf

    Private Shared ReadOnly Raven3 As String() = {"18FEF100 FF FF FF 40 1F FF FF FF @0", "0CF00400 F0 7D 7D 00 00 00 F0 7D @0.1", "18EAFF00 CB FE 00 @0.2", "18FECA00 00 FF 00 00 00 00 FF FF @0.3"}
    ''' <summary>
    ''' The first two messages of the trace with a 10 ms gap. Most of the format families play
    ''' exactly these rows.
    ''' </summary>
    Private Shared ReadOnly Two As String() = {"18FEF100 FF FF FF 40 1F FF FF FF @0", "0CF00400 F0 7D 7D 00 00 00 F0 7D @0.01"}

    ''' <summary>The traces of every format family LoadCANTrace reads, with the rows each plays.</summary>
    Private Shared ReadOnly Families As New List(Of Tuple(Of String, String, String())) From {
        Tuple.Create("raven.txt", Raven & "r xtd 1     CAN Error: bus warning         0   0 0000040000    //... !!!!ERROR!!!!",
            Raven3.Concat({"FFFFFFFF  @0.3"}).ToArray()),
        Tuple.Create("legacy.csv",
            "// time,id,dlc,data" & vbLf & "00:00:00:000,18FEF100,8,FF,FF,FF,40,1F,FF,FF,FF" & vbLf & "00:00:00:010,0CF00400,8,F0,7D,7D,00,00,00,F0,7D", Two),
        Tuple.Create("vector.asc",
            "date Tue Jan 1 00:00:00 2030" & vbLf & "base hex  timestamps absolute" & vbLf &
            "   0.000000 1  18FEF100x       Rx   d 8 FF FF FF 40 1F FF FF FF" & vbLf &
            "   0.010000 1  0CF00400x       Rx   d 8 F0 7D 7D 00 00 00 F0 7D" & vbLf &
            "   0.020000 2  18EAFF00x       Tx   d 3 CB FE 00", Two.Concat({"18EAFF00 CB FE 00 @0.02"}).ToArray()),
        Tuple.Create("axiom.txt",
            "Axiomatic CAN Assistant trace" & vbLf & "1 10.0 18FEF100 + 8 FF FF FF 40 1F FF FF FF" & vbLf & "2 12.0 0CF00400 + 8 F0 7D 7D 00 00 00 F0 7D",
            {Two(0), "0CF00400 F0 7D 7D 00 00 00 F0 7D @0.002"}),
        Tuple.Create("pcan.trc",
            ";$FILEVERSION=2.0" & vbLf & "      1)         0.000 1  Rx 18FEF100 -  8    FF FF FF 40 1F FF FF FF" & vbLf &
            "      2)        10.000 1  Rx 0CF00400 -  8    F0 7D 7D 00 00 00 F0 7D", Two),
        Tuple.Create("a.log", "0.000000 ID: 1 0 can0 rx 18FEF100 8 FF FF FF 40 1F FF FF FF" & vbLf & "0.010000 ID: 2 0 can0 rx 0CF00400 8 F0 7D 7D 00 00 00 F0 7D", Two),
        Tuple.Create("b.log", "(1700000000.000000) can0 18FEF100#FFFFFF401FFFFFFF" & vbLf & "(1700000000.010000) can0 0CF00400#F07D7D000000F07D", Two),
        Tuple.Create("c.log", "(2030-01-01 12:00:00.000000) can0 18FEF100 [8] FF FF FF 40 1F FF FF FF" & vbLf & "(2030-01-01 12:00:00.010000) can0 0CF00400 [8] F0 7D 7D 00 00 00 F0 7D", Two),
        Tuple.Create("d.log", "(1700000000.000000) can0 RX - - 18FEF100 [8] FF FF FF 40 1F FF FF FF" & vbLf & "(1700000000.010000) can0 RX - - 0CF00400 [8] F0 7D 7D 00 00 00 F0 7D", Two),
        Tuple.Create("midano.mick",
            "6" & vbTab & "FEF1" & vbTab & "00->*" & vbTab & "8" & vbTab & "FF" & vbTab & "FF" & vbTab & "FF" & vbTab & "40" & vbTab & "1F" & vbTab & "FF" & vbTab & "FF" & vbTab & "FF" & vbTab & "0.000" & vbLf &
            "6" & vbTab & "EA00" & vbTab & "00->FF" & vbTab & "3" & vbTab & "CB" & vbTab & "FE" & vbTab & "00" & vbTab & "0.020" & vbLf &
            "0 0CF00400 x 8 F0 7D 7D 00 00 00 F0 7D 0.030", {Two(0), "18EAFF00 CB FE 00 @0.02", "0CF00400 F0 7D 7D 00 00 00 F0 7D @0.03"}),
        Tuple.Create("case.cst", "Rx 0 H(ID): 18FEF100 D: FF FF FF 40 1F FF FF FF" & vbLf & "Rx A H(ID): 0CF00400 D: F0 7D 7D 00 00 00 F0 7D", Two),
        Tuple.Create("jd.csniff",
            "// JD CAN sniff export" & vbLf & "Rx Xtd 1 18FEF100 8 FF FF FF 40 1F FF FF FF 0 0 0.000" & vbLf & "Rx Xtd 1 18EAFF00 3 CB FE 00 0 0 0.020",
            {Two(0), "18EAFF00 CB FE 00 @0.02"})}

    ''' <summary>
    ''' The trace is written into the harness work folder, and its full path is returned for the
    ''' loader.
    ''' </summary>
    Private Function Trace(ByVal name As String, ByVal text As String) As String
        File.WriteAllText(Path.Combine(work, name), text)
        Return Path.Combine(work, name)
    End Function

    ''' <summary>ID, data and time of each message row on the Rx tab, from row first on.</summary>
    Private Shared Function RxRows(ByVal form As MainForm, Optional ByVal first As Integer = 0) As List(Of String)
        ' Only rows named MASTER count as messages. Each is rendered as its columns 5, 7 and 8
        ' (ID, data and time) so it can be compared with the expected strings.
        Return form.CanMsgListView.Items.Cast(Of ListViewItem).Where(Function(r) r.Name = "MASTER").Skip(first).
            Select(Function(r) r.SubItems(5).Text & " " & r.SubItems(7).Text & " @" & r.SubItems(8).Text).ToList()
    End Function

    ''' <summary>The main window on the Parsing tab, which holds the playback buttons.</summary>
    Private Function ShowPlayback() As MainForm
        ' The Parsing tab is selected because, as the summary notes, it holds the playback
        ' buttons.
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        form.tabControlAdvancedUser.SelectedTab = form.tabPageParsing
        Return form
    End Function

    ''' <summary>
    ''' The trace is loaded directly, without the file dialog, so tests that only exercise playback
    ''' skip the dialog handling.
    ''' </summary>
    Private Function ShowWithTrace(ByVal name As String, ByVal text As String) As MainForm
        Dim form As MainForm = ShowPlayback()
        form.LoadTraceFile(Trace(name, text))
        Return form
    End Function

    <Fact>
    Public Sub EachTraceFormatLoadsItsIDsDataAndTimes()
        Dim form As MainForm = ShowPlayback()
        ' Max speed plays without waiting the recorded gaps, so every family finishes quickly.
        form.PlaybackSpeedMax.PerformClick()
        For Each family In Families
            ' Rows accumulate across families on the same form, so each family's rows are read
            ' from the count taken here.
            Dim before As Integer = RxRows(form).Count
            form.LoadTraceFile(Trace(family.Item1, family.Item2))
            ' The progress bar's maximum equals the number of messages the loader produced, which
            ' is checked before playing.
            Assert.Equal(family.Item3.Length, form.StatusStripProgBar1.Maximum)
            form.btnPlay.PerformClick()
            ' The wait result is not asserted. A timeout shows up in the comparison below, where
            ' each row is prefixed by its file name so a failure names the format.
            WaitFor(Function() RxRows(form).Count >= before + family.Item3.Length AndAlso form.StatusStripProgBar1.Value = family.Item3.Length)
            Assert.Equal(family.Item3.Select(Function(r) family.Item1 & ": " & r), RxRows(form, before).Select(Function(r) family.Item1 & ": " & r))
        Next
        Assert.Empty(answered)
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub LinesThatDoNotParseAreSkippedAndTheLoadGoesOn()
        Dim eec1 As String = "0CF00400 F0 7D 7D 00 00 00 F0 7D"
        Dim et1 As String = "18FEF100 FF FF FF 40 1F FF FF FF"
        ' A legacy header with a time, legacy, Axiom and PCAN lines short of a data byte (read as 00),
        ' a log line short of one data byte, a cut candump line, and last lines that fail their layout.
        For Each bad In {Tuple.Create("header.csv", "Trace start 12:00:00:000" & vbLf & Families(1).Item2, et1 & "," & eec1),
                         Tuple.Create("cut.csv", Families(1).Item2.Substring(0, Families(1).Item2.Length - 3), et1 & ",0CF00400 F0 7D 7D 00 00 00 F0 00"),
                         Tuple.Create("short.txt", Families(3).Item2.Replace("FF FF FF" & vbLf, "FF FF" & vbLf), "18FEF100 FF FF FF 40 1F FF FF 00," & eec1),
                         Tuple.Create("cut.trc", Families(4).Item2.Substring(0, Families(4).Item2.Length - 3), et1 & ",0CF00400 F0 7D 7D 00 00 00 F0 00"),
                         Tuple.Create("short.log", Families(5).Item2.Replace("FF FF FF" & vbLf, "FF FF" & vbLf), eec1),
                         Tuple.Create("cut.log", Families(6).Item2.Replace("FFFFFFF" & vbLf, "FFFFFF" & vbLf), eec1),
                         Tuple.Create("ascii.log", Families(7).Item2 & " '.}}....}'", et1),
                         Tuple.Create("cut2.log", Families(8).Item2.Substring(0, Families(8).Item2.Length - 3), et1)}
            ' The loader is called directly, without the form, so the exact messages it produced
            ' from each bad file can be compared.
            Dim msgs As New List(Of LongCanMsgLib.LongCANMsg)
            Dim file As String = Trace(bad.Item1, bad.Item2)
            ' Loading runs on a task with a 5-second limit, so a parser that hangs on a broken
            ' line fails the test instead of blocking it.
            Dim load As Task = Task.Run(Sub() LoadCANTrace.LoadTrace(file, msgs))
            Assert.True(load.Wait(5000), bad.Item1 & " still loading")
            ' Each message is rendered as its 8-digit hex ID and its first DLC data bytes, and the
            ' messages are joined by commas in the expected layout.
            Assert.Equal(bad.Item1 & ": " & bad.Item3, bad.Item1 & ": " & String.Join(",", msgs.Select(Function(m) m.m_dwID.ToString("X8") & " " & BitConverter.ToString(m.m_bData, 0, m.m_bDLC).Replace("-", " "))))
        Next
    End Sub

    <Fact>
    Public Sub LoadTraceMenuPlaysTheChosenFileAtMaxSpeed()
        Dim form As MainForm = ShowPlayback()
        Dim file As String = Trace("menu.txt", Raven)
        ' Mono's file dialog reads its editable "File name:" box: a folder typed there is opened
        ' and the box emptied, then the file is typed (it refuses a file while it shows a missing
        ' Desktop folder).
        Dim inFolder As Boolean = False
        ' The clock bounds the dialog handling: after 5 seconds any modal form is closed, so the
        ' test cannot hang on an unanswered dialog.
        Dim clock As Stopwatch = Stopwatch.StartNew()
        ' This Windows Forms timer ticks on the UI thread, which the modal dialog keeps pumping,
        ' so it can fill in the dialog's box while PerformClick is blocked.
        Dim typing As New Timer With {.Interval = 20}
        AddHandler typing.Tick,
            Sub()
                ' The list is copied with ToList before the loop, because closing a dialog changes
                ' Application.OpenForms.
                For Each dialog In Application.OpenForms.OfType(Of Form).Where(Function(f) f.Modal).ToList()
                    If clock.ElapsedMilliseconds > 5000 Then dialog.Close()
                    Dim name = dialog.Controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                    If name IsNot Nothing AndAlso name.Text = "" Then
                        ' The first empty box gets the work folder and each later one the file.
                        ' The flag is set after the first fill, so the file is typed only once the
                        ' folder is open.
                        name.Text = If(inFolder, file, work)
                        inFolder = True
                    End If
                Next
            End Sub
        typing.Start()
        form.LoadTraceToolStripMenuItem.PerformClick()
        ' The dialog has closed once PerformClick returns, so the timer is no longer needed.
        typing.Dispose()
        form.PlaybackSpeedMax.PerformClick()
        ' Choosing max speed unchecks the 1x item, as the two speed items exclude each other.
        Assert.True(form.PlaybackSpeedMax.Checked)
        Assert.False(form.Playback1xToolStripMenuItem.Checked)
        form.btnPlay.PerformClick()
        Assert.True(WaitFor(Function() RxRows(form).Count = 4 AndAlso form.StatusStripProgBar1.Value = 4))
        Assert.Equal("Play", form.btnPlay.Text)
        Assert.Equal(Raven3, RxRows(form))
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub WhileABusIsConnectedAFrameOfAChannelWithoutANetworkAndAnErrorEntryAreShownNotSent()
        ' The peer listens on a free loopback port and stands in for the remote end of the UDP
        ' connection, receiving what playback sends.
        Using peer As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 0))
            ' The stack's networks are dropped before the test and again in Finally, so no network
            ' from another test serves channel 2 here, and none left by this test reaches later
            ' ones.
            DropStackNetworks()
            Try
                Dim form As MainForm = ShowWithTrace(Families(0).Item1, Families(0).Item2)
                ' The form's UDP row is connected from a free local port to the peer's port, so
                ' frames sent on the bus arrive at the peer.
                ConnectUdpRow(form, FreeUdpPort(), CType(peer.Client.LocalEndPoint, Net.IPEndPoint).Port)
                form.PlaybackSpeedMax.PerformClick()
                form.btnPlay.PerformClick()
                ' The frame of the trace's channel 2, which no network serves, comes in as received;
                ' so does the error entry, a recorded bus event.
                Assert.True(WaitFor(Function() RxRows(form).Contains(Raven3(2)) AndAlso RxRows(form).Contains(Families(0).Item3(4))), String.Join("; ", RxRows(form)))
                ' Each datagram's first four bytes are read as the Int32 frame ID. All datagrams
                ' waiting are drained while Available is above zero.
                Dim sentIDs As New List(Of Integer)
                While peer.Available > 0
                    sentIDs.Add(BitConverter.ToInt32(peer.Receive(Nothing), 0))
                End While
                Assert.Contains(&H18FEF100, sentIDs)
                ' -1 is the FFFFFFFF ID of the error entry, which must be shown but never sent.
                Assert.DoesNotContain(-1, sentIDs)
                Assert.Empty(failures)
            Finally
                DropStackNetworks()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PlayWaitsTheRecordedGapsScaledBySpeed()
        Dim form As MainForm = ShowWithTrace("gaps.txt", Raven)
        ' At half speed each recorded gap is doubled.
        form.Playback0_5xToolStripMenuItem1.PerformClick()
        Dim clock As Stopwatch = Stopwatch.StartNew()
        form.btnPlay.PerformClick()
        Assert.Equal("Pause", form.btnPlay.Text)
        Assert.True(WaitFor(Function() RxRows(form).Count = 4))
        ' 0.3 s of trace at half speed.
        Assert.InRange(clock.ElapsedMilliseconds, 550, 1500)
        Assert.Equal(Raven3, RxRows(form))
    End Sub

    <Fact>
    Public Sub PauseHoldsAndStopRewinds()
        Dim form As MainForm = ShowWithTrace("stop.txt", Raven)
        ' At 0.1x the 0.1 s gaps become 1 s, which leaves time to pause between rows.
        form.Playback0_1xToolStripMenuItem2.PerformClick()
        form.btnPlay.PerformClick()
        Assert.True(WaitFor(Function() RxRows(form).Count = 1))
        form.btnPlay.PerformClick()
        Assert.Equal("Play", form.btnPlay.Text)
        ' Pumping for 1.3 s, longer than one scaled gap, shows that pause holds playback: no
        ' second row appears.
        Pump(1300)
        Assert.Equal(1, RxRows(form).Count)
        form.btnPlay.PerformClick()
        Assert.True(WaitFor(Function() RxRows(form).Count = 2))
        ' Stop rewinds the position to 0 and sets the button back to Play, but it does not clear
        ' the rows already shown.
        form.btnStop.PerformClick()
        Assert.Equal("Play", form.btnPlay.Text)
        Assert.Equal(0, form.StatusStripProgBar1.Value)
        Pump(1300)
        Assert.Equal(2, RxRows(form).Count)
        ' After the rewind, a step plays the trace's first message again, as the third row.
        form.btnStepForward.PerformClick()
        Assert.True(WaitFor(Function() RxRows(form).Count = 3))
        Assert.Equal(Raven3(0), RxRows(form)(2))
    End Sub

    <Fact>
    Public Sub StepForwardAndBackShowOneMessageAtATime()
        Dim form As MainForm = ShowWithTrace("step.txt", Raven)
        Dim shown As New List(Of String)
        ' Three steps forward show messages 0, 1 and 2. Two steps back show 1 and then 0, and a
        ' last step forward shows 1 again.
        For Each button In {form.btnStepForward, form.btnStepForward, form.btnStepForward, form.btnStepBackward, form.btnStepBackward, form.btnStepForward}
            button.PerformClick()
            Assert.True(WaitFor(Function() RxRows(form).Count = shown.Count + 1))
            ' The short pump lets a stray extra row appear before the count is checked, so a step
            ' that played two messages is caught.
            Pump(100)
            shown.Add(RxRows(form).Last())
            Assert.Equal(shown.Count, RxRows(form).Count)
        Next
        Assert.Equal({Raven3(0), Raven3(1), Raven3(2), Raven3(1), Raven3(0), Raven3(1)}, shown)
        ' After the last step shows message 1, the position is 2, the index of the next message.
        Assert.Equal(2, form.StatusStripProgBar1.Value)
    End Sub

    <Fact>
    Public Sub ClickOnTheProgressBarSeeks()
        Dim form As MainForm = ShowWithTrace("seek.txt", Raven)
        Dim bar As ToolStripProgressBar = form.StatusStripProgBar1
        ' OnMouseDown is raised by reflection on the hosted ProgressBar one pixel past its middle.
        ' With four messages this seeks to position 2.
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(bar.ProgressBar, {New MouseEventArgs(MouseButtons.Left, 1, bar.Size.Width \ 2 + 1, 5, 0)})
        Assert.Equal(2, bar.Value)
        form.btnStepForward.PerformClick()
        Assert.True(WaitFor(Function() RxRows(form).Count = 1))
        ' The step after seeking plays the third message, index 2, so seeking moves the playback
        ' position and not just the bar.
        Assert.Equal(Raven3(2), RxRows(form)(0))
    End Sub

    <Fact>
    Public Sub AFileThatIsNoTraceIsReported()
        Dim form As MainForm = ShowWithTrace("step.txt", Raven)
        ' Neither this text nor the Intel-hex lines match a trace layout, so each load is refused
        ' with a message box.
        form.LoadTraceFile(Trace("readme.txt", "this is not a trace" & vbLf & "read me first"))
        form.LoadTraceFile(Trace("plain.hex", ":0400000001020304F2" & vbLf & ":00000001FF"))
        ' One box per refused file, both under the "Load Trace:" caption, and neither counts as a
        ' failure.
        Assert.Equal(2, answered.Count)
        Assert.All(answered, Sub(a) Assert.StartsWith("Load Trace:", a))
        Assert.Empty(failures)
        ' A refused file leaves the earlier trace loaded, so stepping still plays that trace's
        ' first message.
        form.btnStepForward.PerformClick()
        Assert.True(WaitFor(Function() RxRows(form).Count = 1))
        Assert.Equal(Raven3(0), RxRows(form)(0))
    End Sub

End Class
