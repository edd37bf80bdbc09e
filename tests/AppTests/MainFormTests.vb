Imports System.IO
Imports System.Windows.Forms
Imports ZennoRio

''' <summary>
''' The program's own MainForm, its default instance as the application framework starts it,
''' shown under Xvfb. The settings folder "C:\JohnAlyzer User Data" is, under Mono, a folder of
''' that literal name in the working directory.
''' </summary>
Public Class MainFormTests : Implements IDisposable

    Private Const SettingsFolder As String = "C:\JohnAlyzer User Data"
    Private ReadOnly startDirectory As String = Directory.GetCurrentDirectory()
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "AppTests" & Guid.NewGuid().ToString("N"))
    Private ReadOnly answered As New List(Of String)
    Private ReadOnly failures As New List(Of String)
    Private WithEvents answerTimer As New Timer With {.Interval = 100}

    Public Sub New()
        Directory.CreateDirectory(work)
        Directory.SetCurrentDirectory(work)
        AddHandler Application.ThreadException, AddressOf RecordFailure
    End Sub

    Private Sub RecordFailure(sender As Object, e As Threading.ThreadExceptionEventArgs)
        failures.Add(e.Exception.ToString())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Application.ThreadException, AddressOf RecordFailure
        answerTimer.Dispose()
        Directory.SetCurrentDirectory(startDirectory)
        Directory.Delete(work, True)
    End Sub

    ''' <summary>Answers any message or input box, so none hangs a test, and keeps its text.</summary>
    Private Sub answerTimer_Tick(sender As Object, e As EventArgs) Handles answerTimer.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
            If box.Modal AndAlso box.AcceptButton IsNot Nothing Then
                answered.Add(box.Text)
                box.AcceptButton.PerformClick()
            End If
        Next
    End Sub

    Private Shared Sub WriteSpecials(ByVal ParamArray lines() As String)
        Directory.CreateDirectory(SettingsFolder)
        File.WriteAllLines(SettingsFolder & "\Specials.txt", lines)
    End Sub

    ''' <summary>Shows the form and runs its messages past the one-second GUI switch.</summary>
    Private Function ShowMainForm() As MainForm
        Dim form As MainForm = Global.ZennoRio.My.MyProject.Forms.MainForm
        answerTimer.Start()
        form.Show()
        Dim clock As Stopwatch = Stopwatch.StartNew()
        While clock.ElapsedMilliseconds < 2500
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return form
    End Function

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
        WriteSpecials("<Version>1")
        Dim form As MainForm = ShowMainForm()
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
            basic.Close()
        End Try
        Assert.True(form.IsDisposed)
    End Sub

End Class
