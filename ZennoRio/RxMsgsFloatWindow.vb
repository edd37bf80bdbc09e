''' <summary>
''' Hosts MainForm's received-messages panel after it is floated out of the advanced-user tab. On
''' load it records the panel's starting layout and removes the tab. Each resize moves the panel,
''' list view, buttons and filter checkbox by the form's growth from its starting size. Closing puts
''' the tab and panel back with the recorded layout. MainForm.rxMsgsWindowConfig tracks the floating
''' state, size and location throughout, and every handler acts only while this form holds the
''' panel, so the panel must be added before the form loads.
''' </summary>
Public Class RxMsgsFloatWindow

    ''' <summary>
    ''' Baseline layout taken once at load. Every resize is computed from these values rather than
    ''' from the current ones, so repeated resizes never accumulate drift.
    ''' </summary>
    Private panelSize As Size
    Private msgViewSize As Size
    Private originalFrmSize As Size
    Private clearBtnLoc As Point
    Private pauseBtnLoc As Point
    Private filterChkBox As Point

    Private Sub RxMsgsFloatWindow_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Me.Controls.Contains(MainForm.pnlRxMsgs) Then

            ' The tab is re-added before the panel goes back into it, and the recorded baseline
            ' undoes any stretching done while floating.
            MainForm.tabControlAdvancedUser.Controls.Add(MainForm.tabPageRxMsgs)
            MainForm.tabPageRxMsgs.Controls.Add(MainForm.pnlRxMsgs)
            MainForm.pnlRxMsgs.Size = panelSize
            MainForm.CanMsgListView.Size = msgViewSize
            MainForm.btnClear.Location = clearBtnLoc
            MainForm.btnPause.Location = pauseBtnLoc
            MainForm.ckbx_EnableFiltering.Location = filterChkBox
            MainForm.rxMsgsWindowConfig.floating = False

        End If
    End Sub

    Private Sub RxMsgsFloatWindow_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Me.Controls.Contains(MainForm.pnlRxMsgs) Then
            panelSize = MainForm.pnlRxMsgs.Size
            msgViewSize = MainForm.CanMsgListView.Size
            clearBtnLoc = MainForm.btnClear.Location
            pauseBtnLoc = MainForm.btnPause.Location
            filterChkBox = MainForm.ckbx_EnableFiltering.Location

            ' A 600x400 panel gives a 615x438 form, which becomes the reference for all later
            ' deltas.
            originalFrmSize = New Point(MainForm.pnlRxMsgs.Size.Width + 15, MainForm.pnlRxMsgs.Size.Height + 38)

            Me.Size = originalFrmSize
            MainForm.tabControlAdvancedUser.Controls.Remove(MainForm.tabPageRxMsgs)
            MainForm.rxMsgsWindowConfig.floating = True
            MainForm.rxMsgsWindowConfig.size = Me.Size
            MainForm.rxMsgsWindowConfig.location = Me.Location

        End If
    End Sub

    Private Sub RxMsgsFloatWindow_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
        ' Moves while minimized are ignored, so the saved location keeps the last normal-state
        ' position.
        If Me.WindowState <> FormWindowState.Minimized Then MainForm.rxMsgsWindowConfig.location = Me.Location
    End Sub

    Private Sub RxMsgsFloatWindow_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        If Me.Controls.Contains(MainForm.pnlRxMsgs) AndAlso Me.WindowState <> FormWindowState.Minimized Then
            ' Growing the form from 615x438 to 715x488 gives a delta of 100x50. The panel and list
            ' view grow by that much, and the buttons and checkbox shift right 100 and down 50,
            ' staying at the bottom-right.
            Dim delta As Size = Me.Size - originalFrmSize
            MainForm.pnlRxMsgs.Size = panelSize + delta
            MainForm.CanMsgListView.Size = msgViewSize + delta
            MainForm.btnClear.Location = clearBtnLoc + delta
            MainForm.btnPause.Location = pauseBtnLoc + delta
            MainForm.ckbx_EnableFiltering.Location = filterChkBox + delta
            MainForm.rxMsgsWindowConfig.floating = True
            MainForm.rxMsgsWindowConfig.size = Me.Size
            MainForm.rxMsgsWindowConfig.location = Me.Location
        End If
    End Sub

    Public Sub SetWindowSize(ByVal size As Size)
        If Me.Controls.Contains(MainForm.pnlRxMsgs) Then
            ' Assigning Size also raises SizeChanged, which applies the same delta, so the result
            ' is identical.
            Me.Size = size
            Dim delta As Size = Me.Size - originalFrmSize
            MainForm.pnlRxMsgs.Size = panelSize + delta
            MainForm.CanMsgListView.Size = msgViewSize + delta
            MainForm.btnClear.Location = clearBtnLoc + delta
            MainForm.btnPause.Location = pauseBtnLoc + delta
            MainForm.ckbx_EnableFiltering.Location = filterChkBox + delta
            MainForm.rxMsgsWindowConfig.size = Me.Size
        End If
    End Sub

    Public Sub SetWindowLocation(ByVal lLocation As Point)
        If Me.Controls.Contains(MainForm.pnlRxMsgs) Then
            'Get Number of screens, and size of the screen the location lies on
            Dim numberOfScreens As Integer = Screen.AllScreens.Length
            ' A location on none of the screens, or that would push the right edge past the screen
            ' it lies on, is ignored, and the old saved location stays.
            Dim screenBounds As System.Drawing.Rectangle = Screen.FromPoint(lLocation).Bounds
            ' On a screen at X 0 that is 1920 wide, a 715-wide window is accepted only for X up to
            ' 1205.
            If Not ((screenBounds.Width + screenBounds.X) < (lLocation.X + Me.Size.Width)) AndAlso screenBounds.Contains(lLocation) Then
                Me.Location = lLocation
                MainForm.rxMsgsWindowConfig.location = Me.Location
            End If
        End If
    End Sub

End Class

Public Class SetWindowConfig
End Class
