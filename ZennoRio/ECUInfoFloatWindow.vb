''' <summary>
''' Hosts the main form's ECU info panel in a separate resizable window while it floats, and puts it
''' back on the ISO programming tab page when the window closes. Load snapshots the sizes and
''' locations of the panel, node list view and programming controls, sizes the window to the panel
''' and removes the tab page from the main form. Every user resize, and SetWindowSize, grows the
''' panel and list view by the window's change in size and shifts the programming controls down by
''' the height change, measured against those snapshots. The window's state (floating flag, size,
''' location) is kept in MainForm.ecuInfoMsgsWindowConfig. All layout work happens only while the
''' panel is among this window's controls, and it depends on Load having taken the snapshots first.
''' </summary>
Public Class ECUInfoFloatWindow

    Private panelSize As Size
    Private msgViewSize As Size
    Private originalFrmSize As Size
    Private programmingLabelLoc As Point
    Private programmingBtnLoc As Point
    Private programmingTxtBoxLoc As Point

    Private Sub ECUInfoFloatWindow_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The saved snapshots are written back so the panel fits the tab page again, whatever size
        ' the window reached.
        If Me.Controls.Contains(MainForm.pnlECUInfo) Then
            ' Restore main form
            MainForm.tabControlAdvancedUser.Controls.Add(MainForm.tabPageISOProgramming)
            MainForm.tabPageISOProgramming.Controls.Add(MainForm.pnlECUInfo)
            MainForm.pnlECUInfo.Size = panelSize
            MainForm.ISONodeListView.Size = msgViewSize
            MainForm.lblBrowseProgrammingSoftware.Location = programmingLabelLoc
            MainForm.btnBrowseProgrammingFileName.Location = programmingBtnLoc
            MainForm.txtISOProgrammingFileName.Location = programmingTxtBoxLoc
            ' The refresh button has no saved location of its own; it is kept 81 pixels right of
            ' and 4 pixels above the browse button, the same rule the resize code uses.
            MainForm.btnRefreshECUList.Location = New Point(programmingBtnLoc.X + 81, programmingBtnLoc.Y - 4)
            MainForm.ecuInfoMsgsWindowConfig.floating = False
        End If
    End Sub

    Private Sub ECUInfoFloatWindow_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The snapshots must be taken before any resize, because every later layout adds the size
        ' change to these stored values.
        If Me.Controls.Contains(MainForm.pnlECUInfo) Then
            panelSize = MainForm.pnlECUInfo.Size
            msgViewSize = MainForm.ISONodeListView.Size
            programmingLabelLoc = MainForm.lblBrowseProgrammingSoftware.Location
            programmingBtnLoc = MainForm.btnBrowseProgrammingFileName.Location
            programmingTxtBoxLoc = MainForm.txtISOProgrammingFileName.Location
            ' The window starts 15 wider and 38 taller than the panel, so a 400x300 panel gives a
            ' 415x338 window; this size is the zero point for all later offsets.
            originalFrmSize = New Point(MainForm.pnlECUInfo.Size.Width + 15, MainForm.pnlECUInfo.Size.Height + 38)
            Me.Size = originalFrmSize
            ' The tab page is taken off the main form's tabs while the panel floats and is
            ' re-added on close.
            MainForm.tabControlAdvancedUser.Controls.Remove(MainForm.tabPageISOProgramming)
            MainForm.ecuInfoMsgsWindowConfig.floating = True
            MainForm.ecuInfoMsgsWindowConfig.size = Me.Size
            MainForm.ecuInfoMsgsWindowConfig.location = Me.Location
        End If
    End Sub

    Private Sub ECUInfoFloatWindow_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        ' The location is recorded even when the panel is not in this window, but not the
        ' off-screen one of the minimized window.
        If Me.WindowState <> FormWindowState.Minimized Then MainForm.ecuInfoMsgsWindowConfig.location = Me.Location
    End Sub

    Private Sub ECUInfoFloatWindow_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' Minimized sizes are skipped so the panel isn't shrunk to match a collapsed window.
        If Me.Controls.Contains(MainForm.pnlECUInfo) AndAlso Me.WindowState <> FormWindowState.Minimized Then
            ' With a 415x338 start and a window resized to 515x388, the offset is 100x50: the
            ' panel and list each grow by 100x50, and the label, button and text box move down 50
            ' with their X unchanged.
            Dim Offset As Size = Me.Size - originalFrmSize
            MainForm.pnlECUInfo.Size = panelSize + Offset
            MainForm.ISONodeListView.Size = msgViewSize + Offset
            MainForm.lblBrowseProgrammingSoftware.Location = New Point(programmingLabelLoc.X, programmingLabelLoc.Y + Offset.Height)
            MainForm.btnBrowseProgrammingFileName.Location = New Point(programmingBtnLoc.X, programmingBtnLoc.Y + Offset.Height)
            MainForm.btnRefreshECUList.Location = New Point(programmingBtnLoc.X + 81, programmingBtnLoc.Y - 4 + Offset.Height)
            MainForm.txtISOProgrammingFileName.Location = New Point(programmingTxtBoxLoc.X, programmingTxtBoxLoc.Y + Offset.Height)
            MainForm.ecuInfoMsgsWindowConfig.floating = True
            MainForm.ecuInfoMsgsWindowConfig.size = Me.Size
            MainForm.ecuInfoMsgsWindowConfig.location = Me.Location
        End If
    End Sub

    ''' <summary>
    ''' Applies a stored size with the same layout as a user resize, with no minimized check, and
    ''' only while the panel is hosted here.
    ''' </summary>
    Public Sub SetWindowSize(size As Size)
        If Me.Controls.Contains(MainForm.pnlECUInfo) Then
            Me.Size = size
            Dim Offset As Size = Me.Size - originalFrmSize
            MainForm.pnlECUInfo.Size = panelSize + Offset
            MainForm.ISONodeListView.Size = msgViewSize + Offset
            MainForm.lblBrowseProgrammingSoftware.Location = New Point(programmingLabelLoc.X, programmingLabelLoc.Y + Offset.Height)
            MainForm.btnBrowseProgrammingFileName.Location = New Point(programmingBtnLoc.X, programmingBtnLoc.Y + Offset.Height)
            MainForm.btnRefreshECUList.Location = New Point(programmingBtnLoc.X + 81, programmingBtnLoc.Y - 4 + Offset.Height)
            MainForm.txtISOProgrammingFileName.Location = New Point(programmingTxtBoxLoc.X, programmingTxtBoxLoc.Y + Offset.Height)
            MainForm.ecuInfoMsgsWindowConfig.size = Me.Size
        End If
    End Sub

    Public Sub SetWindowLocation(lLocation As Point)
        If Me.Controls.Contains(MainForm.pnlECUInfo) Then
            Dim numOfScreens As Integer
            ' Force location to be on a screen
            numOfScreens = Screen.AllScreens.Length
            ' A location is used only if it lies on one of the screens, any of them, and the
            ' window's right edge stays within that screen's right edge. Otherwise it is ignored
            ' and the config keeps its old value. With a screen at
            ' bounds X 1920 and width 1920, a 415-wide window at X 3500 would end at 3915, so it
            ' is rejected.
            Dim screenBounds As Rectangle = Screen.FromPoint(lLocation).Bounds
            ' Screen.FromPoint returns the nearest screen when the point lies on none, so the
            ' Contains check is what rejects off-screen points.
            If screenBounds.Width + screenBounds.X >= lLocation.X + Me.Size.Width AndAlso screenBounds.Contains(lLocation) Then
                Me.Location = lLocation
                MainForm.ecuInfoMsgsWindowConfig.location = Me.Location
            End If
        End If
    End Sub

End Class
