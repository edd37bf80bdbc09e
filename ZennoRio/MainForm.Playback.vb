Imports LongCanMsgLib

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Private Sub LoadTraceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadTraceToolStripMenuItem.Click
        Dim ofd As New OpenFileDialog
        ofd.Filter = "Trace files (*.txt;*.asc;*.csv;*.trc;*.log;*.csniff;*.mick;*.cst)|*.txt;*.asc;*.csv;*.trc;*.log;*.csniff;*.mick;*.cst|All files (*.*)|*.*"
        ofd.FilterIndex = 1
        ofd.RestoreDirectory = True
        If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            LoadTraceFile(ofd.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Loads fileName into a new list, which replaces the playback list only when the load gives
    ''' messages, so the playback thread never reads a list being filled.
    ''' </summary>
    Friend Sub LoadTraceFile(ByVal fileName As String)
        fPlaybackAutoPlay = False
        btnPlay.Text = "Play"

        Dim msgList As New List(Of LongCANMsg)
        Dim result As LoadCANTrace.TRACE_LOAD_ENUM
        Try
            result = LoadCANTrace.LoadTrace(fileName, msgList, StatusStripProgBar1.ProgressBar)
        Catch ex As Exception
            result = LoadCANTrace.TRACE_LOAD_ENUM.UNKNOWN
        End Try

        If result = LoadCANTrace.TRACE_LOAD_ENUM.SUCCESSFULL And msgList.Count > 0 Then
            fPlaybackMsgList = msgList
            fPlaybackMsgIndex = 0
            filePlaybackActive = True
        ElseIf result <> LoadCANTrace.TRACE_LOAD_ENUM.ALREADY_OPEN Then
            MsgBox(fileName & " is not a CAN trace this program can read.", MsgBoxStyle.Exclamation, "Load Trace")
        End If
        UpdateStatusBar(fPlaybackMsgIndex, fPlaybackMsgList.Count)
        statusProgressBar = StatusStripProgBar1.ProgressBar
    End Sub

    Private Sub Playback1xToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Playback1xToolStripMenuItem.Click, Playback0_5xToolStripMenuItem1.Click, Playback0_1xToolStripMenuItem2.Click, PlaybackSpeedMax.Click
        Playback1xToolStripMenuItem.Checked = False
        Playback0_5xToolStripMenuItem1.Checked = False
        Playback0_1xToolStripMenuItem2.Checked = False
        PlaybackSpeedMax.Checked = False
        CType(sender, ToolStripMenuItem).Checked = True
    End Sub

    Private Sub btnPlay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPlay.Click
        If filePlaybackActive Then
            fPlaybackAutoPlay = Not fPlaybackAutoPlay
            If fPlaybackAutoPlay Then
                btnPlay.Text = "Pause"
            Else
                btnPlay.Text = "Play"
            End If
        End If
    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        fPlaybackAutoPlay = False
        fPlaybackMsgIndex = 0
        btnPlay.Text = "Play"
        UpdateStatusBar(0, fPlaybackMsgList.Count)
    End Sub

    Private Sub btnStepForward_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStepForward.Click
        fPlaybackAutoPlay = False
        btnPlay.Text = "Play"
        If filePlaybackActive And fPlaybackMsgIndex < fPlaybackMsgList.Count Then
            PlayTraceMsg(fPlaybackMsgList(fPlaybackMsgIndex))
            fPlaybackMsgIndex += 1
            UpdateStatusBar(fPlaybackMsgIndex, fPlaybackMsgList.Count)
        End If
    End Sub

    ''' <summary>
    ''' Shows the message before the one last shown (the first one at the start), and leaves the
    ''' index just after it, so a step forward then shows the next one.
    ''' </summary>
    Private Sub btnStepBackward_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStepBackward.Click
        fPlaybackMsgIndex = Math.Max(0, fPlaybackMsgIndex - 2)
        btnStepForward_Click(sender, e)
    End Sub

    ''' <summary>
    ''' The status bar's own progress bar: Mono does not pass its mouse events on to the tool
    ''' strip item.
    ''' </summary>
    Private WithEvents statusProgressBar As ProgressBar

    Private Sub StatusStripProgBar1_MouseDown(ByVal sender As System.Object, ByVal e As MouseEventArgs) Handles StatusStripProgBar1.MouseDown, statusProgressBar.MouseDown
        If filePlaybackActive = True Then
            fPlaybackMsgIndex = Math.Min(CInt(Fix(e.X * fPlaybackMsgList.Count / StatusStripProgBar1.Size.Width)), fPlaybackMsgList.Count - 1)
            UpdateStatusBar(fPlaybackMsgIndex, fPlaybackMsgList.Count)
        End If
    End Sub

    ''' <summary>
    ''' Sends a trace message on the bus when TransmitMsgsFromTracePlayback lets it, where the
    ''' hardware's echo brings it back; otherwise receives it as a frame from the hardware. An
    ''' error entry (MyEString) is a recorded bus event, not a frame: it is only received.
    ''' </summary>
    Private Sub PlayTraceMsg(ByVal lMsg As LongCANMsg)
        If lMsg.MyEString <> Nothing OrElse Not TransmitMsgsFromTracePlayback(lMsg) Then
            CanRxMsgEvent(lMsg, Nothing)
        End If
    End Sub

End Class
