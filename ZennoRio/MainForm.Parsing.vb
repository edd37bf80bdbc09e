Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>Lists the open plots under Select Plot each time its submenu opens.</summary>
    Private Sub SelectPlotToolStripMenuItem_DropDownOpening(sender As Object, e As EventArgs) Handles SelectPlotToolStripMenuItem.DropDownOpening
        ' Items are rebuilt on each opening, so plots closed since the last opening drop out and
        ' new ones appear.
        SelectPlotToolStripMenuItem.DropDownItems.Clear()
        For Each plotForm As Graphing.MovingLinePlotForm In FormList.ToArray()
            ' Each item's Tag holds its plot form, which SelectedPlot_Click reads back from the
            ' sender.
            SelectPlotToolStripMenuItem.DropDownItems.Add(plotForm.Text, Nothing, AddressOf SelectedPlot_Click).Tag = plotForm
        Next
    End Sub

    ''' <summary>Adds the selected signal to the chosen open plot, in the checked plot colour.</summary>
    Private Sub SelectedPlot_Click(sender As Object, e As EventArgs)
        If parseListView.SelectedItems.Count = 0 Then Exit Sub
        Dim row As ListViewItem = parseListView.SelectedItems(0)
        Dim plotForm As Graphing.MovingLinePlotForm = CType(sender, ToolStripItem).Tag
        ' The menu may name a plot closed since it was built, and invoking on a disposed form
        ' would fail.
        If plotForm.IsDisposed Then Exit Sub
        ' This matches the "PGN: signal name" key that ParseCANMsg passes to AddCoordinate, so
        ' incoming points for this row land on this line.
        Dim lineName As String = row.SubItems(0).Text + ": " + row.SubItems(2).Text
        Dim lineColor As Color = CheckedPlotColor()
        ' The lambda runs on the plot form's thread, and its Exit Sub leaves only the lambda, so a
        ' line with an existing name is not added again.
        plotForm.Invoke(Sub()
                            For i As Integer = 0 To plotForm.Plot.GetNumberOfLines() - 1
                                If plotForm.Plot.GetLineName(i) = lineName Then Exit Sub
                            Next
                            plotForm.AddPossiblePlotName(lineName)
                            plotForm.Plot.AddNewMovingLine(lineName, False, lineColor)
                        End Sub)
    End Sub

End Class
