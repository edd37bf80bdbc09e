Imports System.IO
Imports DBListView1

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "Filters and triggers"
    ''' <summary>
    ''' The filter combos and the name box as one list entry, in the form that
    ''' CheckFilterListBoxForMatch reads.
    ''' </summary>
    Private Function FilterEntryFromCombos() As String
        ' Eight slots, indices 0 to 7, take the text of filt_combos 4 through 11 in order, and
        ' they are later joined with commas after "D:".
        Dim data(7) As String
        For d As Integer = 0 To 7
            data(d) = filt_combos(4 + d).Text
        Next
        ' Example with Pri 6, PF EF, PS 00, SA 21, channel 1, an empty name and all eight data
        ' combos empty: "Pri:6 PF:EF PS:00 SA:21 D:,,,,,,, Ch:1 Name:", so an entry always has
        ' seven commas in its data part.
        Return "Pri:" & cmbo_PgPriority.Text & " PF:" & cmbo_PDUF.Text & " PS:" & cmbo_PDUS.Text & " SA:" & cmbo_Source.Text &
            " D:" & String.Join(",", data) & " Ch:" & cmbo_Channel.Text & " Name:" & tbox_PGNName.Text
    End Function

    ''' <summary>
    ''' Sets every item to the same state, whatever state each had before; an empty list is left as
    ''' it is.
    ''' </summary>
    Private Shared Sub CheckAllItems(ByVal list As CheckedListBox, ByVal state As Boolean)
        For i As Integer = 0 To list.Items.Count - 1
            list.SetItemChecked(i, state)
        Next
    End Sub

    Private Shared Sub RemoveCheckedItems(ByVal list As CheckedListBox)
        ' Walks backwards because each RemoveAt shifts later items down and shrinks
        ' CheckedIndices, so removing from the last checked index first keeps the remaining
        ' indices pointing at the right items.
        For i As Integer = list.CheckedIndices.Count - 1 To 0 Step -1
            list.Items.RemoveAt(list.CheckedIndices(i))
        Next
    End Sub

    Private Shared Sub RemoveSelectedItem(ByVal list As CheckedListBox)
        ' SelectedIndex is -1 when nothing is selected, so the list is only changed when a row is
        ' actually highlighted.
        If list.SelectedIndex >= 0 Then
            list.Items.RemoveAt(list.SelectedIndex)
        End If
    End Sub

    Private Sub but_AddFilter_Click(sender As Object, e As EventArgs) Handles but_AddFilter.Click
        ' New filters go in checked, so they take effect as soon as they are added.
        cklstbx_Filters.Items.Add(FilterEntryFromCombos(), True)
    End Sub

    Private Sub but_CheckAll_Click(sender As Object, e As EventArgs) Handles but_CheckAll.Click
        CheckAllItems(cklstbx_Filters, True)
    End Sub

    Private Sub but_UncheckAll_Click(sender As Object, e As EventArgs) Handles but_UncheckAll.Click
        CheckAllItems(cklstbx_Filters, False)
    End Sub

    Private Sub but_RemoveChecked_Click(sender As Object, e As EventArgs) Handles but_RemoveChecked.Click
        RemoveCheckedItems(cklstbx_Filters)
    End Sub

    Private Sub but_RemoveSelected_Click(sender As Object, e As EventArgs) Handles but_RemoveSelected.Click
        RemoveSelectedItem(cklstbx_Filters)
    End Sub

    ''' <summary>
    ''' Only checked triggers are armed, and a hit unchecks them all, so a new trigger is added
    ''' checked.
    ''' </summary>
    Private Sub btnAddTrigger_Click(sender As Object, e As EventArgs) Handles btnAddTrigger.Click
        cklstbx_Triggers.Items.Add(FilterEntryFromCombos(), True)
    End Sub

    Private Sub btnCheckAll_Trigger_Click(sender As Object, e As EventArgs) Handles btnCheckAll_Trigger.Click
        CheckAllItems(cklstbx_Triggers, True)
    End Sub

    Private Sub btnUncheckAll_Trigger_Click(sender As Object, e As EventArgs) Handles btnUncheckAll_Trigger.Click
        CheckAllItems(cklstbx_Triggers, False)
    End Sub

    Private Sub btnRemoveChecked_Trigger_Click(sender As Object, e As EventArgs) Handles btnRemoveChecked_Trigger.Click
        RemoveCheckedItems(cklstbx_Triggers)
    End Sub

    Private Sub btnRemoveSelected_Trigger_Click(sender As Object, e As EventArgs) Handles btnRemoveSelected_Trigger.Click
        RemoveSelectedItem(cklstbx_Triggers)
    End Sub
#End Region

#Region "File logging"
    ''' <summary>
    ''' Opens the writer on the file named in tbox_OutputFileName. The writers pick the line
    ''' format from SaveInVectorFormatToolStripMenuItem as they write.
    ''' </summary>
    Private Sub StartFileLogging()
        ' writeFileMutex is held while f1Writer is replaced, so code that takes the same mutex
        ' never sees the writer mid-change; the catch swallows the open failure, so ReleaseMutex
        ' below always runs.
        writeFileMutex.WaitOne()
        Try
            f1Writer = New StreamWriter(tbox_OutputFileName.Text)
            loggingActive = True
        Catch ex As Exception
            MsgBox("Log file cannot be opened: " & ex.Message, MsgBoxStyle.Critical, "Logging")
        End Try
        writeFileMutex.ReleaseMutex()
        ' A failed open leaves loggingActive as it was, and unchecking the box then fires
        ' CheckedChanged, which runs StopFileLogging on a writer that may be Nothing.
        If Not loggingActive Then
            ckbx_EnableFileLogging.Checked = False
        End If
    End Sub

    Private Sub StopFileLogging()
        ' The writer is flushed so buffered lines reach the file before it is closed, and it is
        ' set to Nothing so a second stop skips this block.
        loggingActive = False
        writeFileMutex.WaitOne()
        If Not IsNothing(f1Writer) Then
            f1Writer.Flush()
            f1Writer.Close()
            f1Writer = Nothing
        End If
        writeFileMutex.ReleaseMutex()
    End Sub

    Private Sub ckbx_EnableFileLogging_CheckedChanged(sender As Object, e As EventArgs) Handles ckbx_EnableFileLogging.CheckedChanged
        If ckbx_EnableFileLogging.Checked Then
            ' With no name, the save dialog is offered first; if it is cancelled the name stays
            ' empty and the box is unchecked again, which re-enters this handler and goes to
            ' StopFileLogging.
            If tbox_OutputFileName.Text = "" Then
                but_OutputFileName.PerformClick()
            End If
            If tbox_OutputFileName.Text = "" Then
                ckbx_EnableFileLogging.Checked = False
            Else
                StartFileLogging()
            End If
        Else
            StopFileLogging()
        End If
    End Sub

    ''' <summary>Logging that is on moves to the newly named file.</summary>
    Private Sub LogToFile(ByVal fileName As String)
        tbox_OutputFileName.Text = fileName
        ' When logging is already on, the old file is closed and the new one opened; otherwise
        ' checking the box fires CheckedChanged, which starts logging because the name is now
        ' filled in.
        If ckbx_EnableFileLogging.Checked Then
            StopFileLogging()
            StartFileLogging()
        Else
            ckbx_EnableFileLogging.Checked = True
        End If
    End Sub

    Private Sub but_OutputFileName_Click(sender As Object, e As EventArgs) Handles but_OutputFileName.Click
        Dim fd As New SaveFileDialog
        fd.Filter = "Text files (*.txt)|*.txt|Vector ASC files (*.asc)|*.asc|All files (*.*)|*.*"
        ' FilterIndex counts from 1, so 2 preselects the ASC entry and 1 the text entry.
        fd.FilterIndex = If(SaveInVectorFormatToolStripMenuItem.Checked, 2, 1)
        fd.RestoreDirectory = True
        If fd.ShowDialog() = DialogResult.OK Then
            ' While logging, the new file takes over at once; otherwise only the name is stored,
            ' and logging starts when the box is checked.
            If loggingActive Then
                LogToFile(fd.FileName)
            Else
                tbox_OutputFileName.Text = fd.FileName
            End If
        End If
    End Sub

    ''' <summary>Raised on the automation thread by a "Log Start" line.</summary>
    Private Sub automationInstance_RequestStartLogging(ByVal fileName As String) Handles automationInstance.RequestStartLogging
        ' Controls are touched below, so the call is replayed on the UI thread and Invoke waits
        ' until it has finished.
        If InvokeRequired Then
            Invoke(New Action(Of String)(AddressOf automationInstance_RequestStartLogging), fileName)
            Exit Sub
        End If
        ' Example: "C:\logs\run1.txt" gives folderEnd 7, so "C:\logs" is created; a name with no
        ' backslash gives -1 and one starting with "\" gives 0, and both skip folder creation.
        Dim folderEnd As Integer = fileName.LastIndexOf("\")
        If folderEnd > 0 Then
            Directory.CreateDirectory(fileName.Substring(0, folderEnd))
        End If
        LogToFile(fileName)
    End Sub

    Private Sub automationInstance_RequestStopLogging() Handles automationInstance.RequestStopLogging
        If InvokeRequired Then
            Invoke(New Action(AddressOf automationInstance_RequestStopLogging))
            Exit Sub
        End If
        ' Unchecking fires CheckedChanged, which stops logging, so this follows the same path as a
        ' user click.
        ckbx_EnableFileLogging.Checked = False
    End Sub
#End Region

#Region "CAN bus usage"
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The usage table is recomputed on every timer tick.
        UpdateCANBusUsage()
    End Sub

    ''' <summary>
    ''' The PGN rows are folded away first, since UpdateCANBusUsage expects each ECU row to be
    ''' followed by its own; they come back under the sorted rows on the next expand.
    ''' </summary>
    Private Sub BusUsageListView_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles BusUsageListView.ColumnClick
        ' Walks backwards because rows are removed inside the loop; each remaining ECU row is
        ' marked collapsed to match its removed PGN rows.
        For i As Integer = BusUsageListView.Items.Count - 1 To 0 Step -1
            If BusUsageListView.Items(i).Tag.ToString = "Child" Then
                BusUsageListView.Items.RemoveAt(i)
            Else
                BusUsageListView.Items(i).StateImageIndex = DBListView1.DBListView1.COLLAPSED_ICON
            End If
        Next

        ' A second click on the ascending column flips it to descending, and any other click sorts
        ' ascending; for example, three clicks on column 2 give ascending, descending, then
        ' ascending.
        If BusUsageListViewSortColumn = e.Column And BusUsageListViewSortOrder = SortOrder.Ascending Then
            BusUsageListViewSortOrder = SortOrder.Descending
        Else
            BusUsageListViewSortOrder = SortOrder.Ascending
        End If
        BusUsageListViewSortColumn = e.Column

        BusUsageListView.ListViewItemSorter = New DBListViewComparer(BusUsageListViewSortColumn, BusUsageListViewSortOrder)
        BusUsageListView.Sort()
        ' The sorter is cleared after one sort so rows added later, such as PGN rows on expand,
        ' stay where they are inserted instead of being re-sorted.
        BusUsageListView.ListViewItemSorter = Nothing
    End Sub
#End Region

End Class
