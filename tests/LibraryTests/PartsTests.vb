Imports System.Windows.Forms

' The forms of these tests and the interface's input boxes need one UI thread at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PartsTests

    ''' <summary>
    ''' Exposes the list's protected click and sub-item drawing handlers, so a test can drive a
    ''' click or paint one cell without real input.
    ''' </summary>
    Private Class ClickableListView
        Inherits DBListView1.DBListView1
        Public Sub ClickAt(ByVal x As Integer, ByVal y As Integer)
            OnMouseClick(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        End Sub
        Public Sub DrawCell(ByVal g As Drawing.Graphics, ByVal item As ListViewItem, ByVal column As Integer)
            ' The bounds come from the sub-item, so the item must already be laid out; state 0
            ' draws the cell as neither selected nor focused.
            OnDrawSubItem(New DrawListViewSubItemEventArgs(g, item.SubItems(column).Bounds, item, item.SubItems(column), item.Index, column, Columns(column), 0))
        End Sub
    End Class

    <Fact>
    Public Sub ExpandableRowExpandsCollapsesAndSortsByColumn()
        Using form As New Form With {.Width = 400, .Height = 300}
            Dim list As New ClickableListView With {.View = View.Details, .OwnerDraw = True, .Dock = DockStyle.Fill}
            form.Controls.Add(list)
            list.Expandable = True
            list.Columns.Add("Name", 100)
            list.Columns.Add("Count", 100)
            ' Rows are added unsorted, so "b" stays at index 0 until Sort runs; each row's Tag is
            ' its name.
            For Each row In {({"b", "10"}), ({"a", "9"})}
                list.Items.Add(New ListViewItem(row) With {.StateImageIndex = DBListView1.DBListView1.COLLAPSED_ICON, .Tag = row(0)})
            Next
            ' Showing the form and pumping messages creates the handle, which the item bounds used
            ' for the clicks depend on.
            form.Show()
            Application.DoEvents()

            Dim events As New List(Of String)
            AddHandler list.RowExpanded, Sub(msg, index) events.Add("expanded " & msg)
            AddHandler list.RowCollapsed, Sub(msg, index) events.Add("collapsed " & msg)
            Dim glyph = list.Items(0).GetBounds(ItemBoundsPortion.Entire)
            ' Four pixels in from the row's left edge, halfway down, lands on the state glyph. The
            ' same point is clicked twice: once to expand, then to collapse.
            list.ClickAt(glyph.X + 4, glyph.Y + glyph.Height \ 2)
            Assert.Equal(DBListView1.DBListView1.EXPANDED_ICON, list.Items(0).StateImageIndex)
            list.ClickAt(glyph.X + 4, glyph.Y + glyph.Height \ 2)
            ' Both events carry "b", the first row's text and Tag, in click order.
            Assert.Equal({"expanded b", "collapsed b"}, events)
            Assert.NotNull(list.StateImageList.Images(DBListView1.DBListView1.EXPANDED_ICON))

            ' Numbers compare as numbers: 9 sorts before 10.
            list.ListViewItemSorter = New DBListView1.DBListViewComparer(1, SortOrder.Ascending)
            ' Column 1 ascending compares 9 against 10 as numbers, so "a" comes first; a text
            ' comparison would put "10" first.
            list.Sort()
            Assert.Equal("a", list.Items(0).Text)
            ' Column 0 descending puts "b" before "a".
            list.ListViewItemSorter = New DBListView1.DBListViewComparer(0, SortOrder.Descending)
            list.Sort()
            Assert.Equal("b", list.Items(0).Text)
            ' A thousands separator is part of the number: 1,000 sorts after 999.
            Assert.True(New DBListView1.DBListViewComparer(1, SortOrder.Ascending).Compare(New ListViewItem({"b", "1,000"}), New ListViewItem({"a", "999"})) > 0)

            ' A row named after a layout of column names alone draws its black cells.
            list.Add("b", {"Name", "Count"})
            list.Items(0).Name = "b"
            list.Items(0).SubItems(1).ForeColor = Drawing.Color.Black
            Using g As Drawing.Graphics = list.CreateGraphics()
                ' There is no assertion here: the test passes as long as drawing the black cell of
                ' the named row does not throw.
                list.DrawCell(g, list.Items(0), 1)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GetPGNOfPdu1AndPdu2Identifiers()
        ' PDU1 (PF < 240): the destination byte is not part of the PGN; DP is.
        Dim request As New LongCANMsg With {.m_dwID = &H18EA2380}
        ' 0x18EA2380 splits into priority 6, PF 0xEA, PS 0x23 and source 0x80. PF 234 is below
        ' 240, so PS is the destination and the PGN is 0xEA00.
        Assert.Equal(&HEA00, request.GetPGN())
        Assert.Equal(CByte(&H23), request.GetDestAddress())
        Dim dm14 As New LongCANMsg With {.m_dwID = &H19D90080}
        ' 0x19D90080 has the data page bit set. The PGN is 0x10000 plus 0xD900, with PS 0x00
        ' dropped, giving 0x1D900.
        Assert.Equal(&H1D900, dm14.GetPGN())
        ' PDU2: the group extension belongs to the PGN and the destination is global.
        Dim eec1 As New LongCANMsg With {.m_dwID = &HCF00400}
        ' 0x0CF00400 has PF 0xF0, which is 240, so PS 0x04 stays in the PGN: 0xF004 is 61444, and
        ' the destination reads as 255.
        Assert.Equal(61444, eec1.GetPGN())
        Assert.Equal(CByte(255), eec1.GetDestAddress())
        Dim gnss As New LongCANMsg With {.m_dwID = &HDF80503}
        ' 0x0DF80503 has data page 1, PF 0xF8 and PS 0x05, so the PGN is 0x1F805, which is 129029.
        Assert.Equal(129029, gnss.GetPGN())
    End Sub

    <Fact>
    Public Sub PlotEquationLineFollowsItsSignal()
        Dim plot As New Graphing.MovingLinePlotClass()
        plot.AddNewMovingLine("61444: Engine Speed", False, Drawing.Color.Red)
        ' The signal between the # signs is looked up by line name. With Engine Speed at 300 this
        ' line gives (300-100)/2+4 = 104.
        plot.AddNewMovingLine("(#61444: Engine Speed#-100)/2+Sqrt(16)", True, Drawing.Color.Blue)
        plot.AddCoordinate(1.0F, 300.0F, "61444: Engine Speed")
        ' Line indexes follow the order of AddNewMovingLine, so index 1 is the equation line.
        Assert.Equal(104.0F, plot.GetMaximumYValue(1))
        ' A second argument may start with a bracketed group.
        plot.AddNewMovingLine("Pow(2,(1+1)*2)", True, Drawing.Color.Green)
        plot.AddCoordinate(2.0F, 300.0F, "61444: Engine Speed")
        ' Pow(2,(1+1)*2) works out to 2 to the 4th, which is 16.
        Assert.Equal(16.0F, plot.GetMaximumYValue(2))
    End Sub

    <Fact>
    Public Sub APlotIsDrawnWhileItsFirstLineHasNoValueYet()
        Dim plot As New Graphing.MovingLinePlotClass()
        ' A never gets a coordinate, so the first line has nothing to draw.
        plot.AddNewMovingLine("A", False, Drawing.Color.Red)
        plot.AddNewMovingLine("B", False, Drawing.Color.Blue)
        plot.AddCoordinate(1.0F, 5.0F, "B")
        plot.AddCoordinate(2.0F, 6.0F, "B")
        Using bmp As New Drawing.Bitmap(300, 300), g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
            ' Running on a task with a 5 s wait turns a hang in DrawGraph into a failed assertion.
            ' The sender is left Nothing.
            Assert.True(Threading.Tasks.Task.Run(Sub() plot.DrawGraph(Nothing, New PaintEventArgs(g, New Drawing.Rectangle(0, 0, 300, 300)))).Wait(5000))
        End Using
    End Sub
End Class
