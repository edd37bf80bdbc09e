Imports System.IO
Imports System.Windows.Forms
Imports ZennoRio

Public Class MainFormTests : Inherits MainFormHarness

    ''' <summary>
    ''' Walks the menu tree depth first, giving each item's name followed by the names under its
    ''' drop-down, so names nested at any depth are found. OfType skips separators and any other
    ''' items that are not menu items.
    ''' </summary>
    Private Shared Function MenuNames(ByVal items As ToolStripItemCollection) As IEnumerable(Of String)
        Return items.OfType(Of ToolStripMenuItem).SelectMany(Function(m) {m.Name}.Concat(MenuNames(m.DropDownItems)))
    End Function

    <Fact>
    Public Sub AdvancedModeKeepsTheMainWindowWithItsTabsAndMenus()
        WriteSpecials("<Version>1", "Advanced")
        Dim form As MainForm = ShowMainForm()
        Try
            Assert.Empty(failures)
            Assert.Empty(answered)
            Assert.True(form.Visible)
            Assert.StartsWith("Raven Service Tool v", form.Text)
            ' The last step of Load lists the software CAN interfaces in the hardware grid.
            Assert.Contains("UDP Connection:0", form.dgvHardwareConnection.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("clmProbeID").Value)))
            Assert.Equal({"Tx Msgs", "Rx Msgs", "Filters/Triggers", "CAN Bus Usage", "Parsing", "ECU Info", "DM"},
                         form.tabControlAdvancedUser.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
            Assert.Equal({"&File", "&Device", "&PlayBack", "&Config", "&Help"},
                         form.MainMenu.Items.Cast(Of ToolStripItem).Where(Function(i) i.Visible).Select(Function(i) i.Text))
            Dim names As List(Of String) = MenuNames(form.MainMenu.Items).ToList()
            ' Each name is looked up in the whole tree, so items hidden from the top bar count as
            ' well, because MenuNames applies no visibility filter.
            For Each used In {"ExitToolStripMenuItem", "menuItem250KBaud", "SilentModeToolStripMenuItem", "LoadTraceToolStripMenuItem",
                              "Playback1xToolStripMenuItem", "AdvancedModeToolStripMenuItem", "LoadToolStripMenuItem", "AboutToolStripMenuItem"}
                Assert.Contains(used, names)
            Next
            Assert.True(form.menuItem250KBaud.Checked)
            Assert.Same(form.cmISOProgram, form.ISONodeListView.ContextMenuStrip)
            Assert.Same(form.pnlRxMsgs, form.CanMsgListView.Parent)
            Assert.True(form.tmrDisplayUpdate.Enabled)
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub BasicModeShowsTheECUListInTheBasicWindow()
        ' Unlike the advanced test, no "Advanced" special line is written here, and the main form
        ' stays hidden while the basic window takes over.
        WriteSpecials("<Version>1")
        Dim form As MainForm = ShowMainForm()
        ' This is the project's default BasicGUI instance, the one the main form moves its ECU
        ' list, status strip and programming file box into (asserted below).
        Dim basic As BasicGUI = Global.ZennoRio.My.MyProject.Forms.BasicGUI
        Try
            Assert.Empty(failures)
            Assert.Empty(answered)
            Assert.False(form.Visible)
            Assert.True(basic.Visible)
            Assert.Same(basic, form.ISONodeListView.Parent)
            Assert.Same(basic, form.StatusStrip1.Parent)
            Assert.Same(basic, form.txtISOProgrammingFileName.Parent)
        Finally
            ' Closing only the basic window ends the program: the assert after the Try shows that
            ' the hidden main form has been disposed along with it.
            basic.Close()
        End Try
        Assert.True(form.IsDisposed)
    End Sub

End Class
