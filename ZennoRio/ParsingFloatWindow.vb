''' <summary>
''' Hosts the main form's parsing panel in a separate floating window: on load it takes the panel's
''' tab page off the main form's tab control, and on close it puts the page and panel back. Load
''' records the panel, list, button and group box geometry and sizes the window to fit the panel.
''' Each later resize shifts or stretches those controls by how far the window has grown from that
''' load-time size. Size, location and floating state are mirrored into the main form's
''' parsingMsgsWindowConfig. Every handler and setter acts only while the panel is a child of this
''' form, so the panel must be in Controls before the window loads.
''' </summary>
Public Class ParsingFloatWindow
    ''' <summary>
    ''' Load-time geometry of the hosted controls; it is restored on close and is the base every
    ''' resize adds its delta to.
    ''' </summary>
    Dim panelSize As Size
    Dim parseViewSize As Size
    ''' <summary>
    ''' Window size chosen on load; resize deltas are measured against it, not against the previous
    ''' size.
    ''' </summary>
    Dim originalFrmSize As Size
    Dim clearBtnLoc As System.Drawing.Point
    Dim groupBoxLoc As System.Drawing.Point
    Private Sub ParsingFloatWindow_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Controls.Contains(MainForm.pnlParsing) Then
            ' The tab page is added back at the end of the tab control's pages, then the panel
            ' goes back into it before its recorded geometry is reapplied.
            MainForm.tabControlAdvancedUser.Controls.Add(MainForm.tabPageParsing)
            MainForm.tabPageParsing.Controls.Add(MainForm.pnlParsing)
            MainForm.pnlParsing.Size = panelSize
            MainForm.parseListView.Size = parseViewSize
            MainForm.btnClearParser.Location = clearBtnLoc
            MainForm.gbParamAdjust.Location = groupBoxLoc
            MainForm.parsingMsgsWindowConfig.floating = False
        End If
    End Sub

    Private Sub ParsingFloatWindow_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Controls.Contains(MainForm.pnlParsing) Then
            MainForm.tabControlAdvancedUser.Controls.Remove(MainForm.tabPageParsing)
            panelSize = MainForm.pnlParsing.Size
            parseViewSize = MainForm.parseListView.Size
            clearBtnLoc = MainForm.btnClearParser.Location
            groupBoxLoc = MainForm.gbParamAdjust.Location
            ' The window is 15 px wider and 38 px taller than the panel, so a 600x400 panel gives
            ' a 615x438 window; the Point is converted to a Size here.
            originalFrmSize = New Point(MainForm.pnlParsing.Size.Width() + 15, MainForm.pnlParsing.Size.Height() + 38)
            Me.Size = originalFrmSize
            MainForm.parsingMsgsWindowConfig.floating = True
            MainForm.parsingMsgsWindowConfig.size = Size
            MainForm.parsingMsgsWindowConfig.location = Location
        End If
    End Sub

    ''' <summary>
    ''' Records the location even when the panel is not hosted here, but not the off-screen one
    ''' of the minimized window.
    ''' </summary>
    Private Sub ParsingFloatWindow_LocationChanged(sender As Object, e As EventArgs) Handles MyBase.LocationChanged
        If WindowState <> FormWindowState.Minimized Then MainForm.parsingMsgsWindowConfig.location = Location
    End Sub

    Private Sub ParsingFloatWindow_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        ' The minimized window's size is skipped so it cannot shrink the controls or overwrite the
        ' stored size.
        If Controls.Contains(MainForm.pnlParsing) AndAlso WindowState <> FormWindowState.Minimized Then
            ' delta is the growth beyond the load-time window; widening by 100 px widens panel and
            ' list by 100 and moves the clear button 100 right.
            Dim delta As Size = Size - originalFrmSize
            MainForm.pnlParsing.Size = panelSize + delta
            MainForm.parseListView.Size = parseViewSize + delta
            MainForm.btnClearParser.Location = clearBtnLoc + delta
            ' The group box only slides sideways; New Point(delta) takes the size's width as X, so
            ' growing by 100x50 moves it 100 px right and 0 px down.
            MainForm.gbParamAdjust.Location = New Point(groupBoxLoc.X + New Point(delta).X, groupBoxLoc.Y)
            MainForm.parsingMsgsWindowConfig.floating = True
            MainForm.parsingMsgsWindowConfig.size = Size
            MainForm.parsingMsgsWindowConfig.location = Location
        End If
    End Sub

    ''' <summary>
    ''' Setting Size also raises SizeChanged, which lays out the controls the same way; this method
    ''' then repeats that layout and stores the size.
    ''' </summary>
    Public Sub SetWindowSize(newSize As Size)
        If Controls.Contains(MainForm.pnlParsing) Then
            Me.Size = newSize
            Dim delta As Size = Size - originalFrmSize
            MainForm.pnlParsing.Size = panelSize + delta
            MainForm.parseListView.Size = parseViewSize + delta
            MainForm.btnClearParser.Location = clearBtnLoc + delta
            MainForm.gbParamAdjust.Location = New Point(groupBoxLoc.X + New Point(delta).X, groupBoxLoc.Y)
            MainForm.parsingMsgsWindowConfig.size = Size
        End If
    End Sub

    Public Sub SetWindowLocation(lLocation As Point)
        If Controls.Contains(MainForm.pnlParsing) Then
            Dim screencnt As Integer = System.Windows.Forms.Screen.AllScreens.Length
            ' The move is applied only if the location lies on one of the screens and the
            ' window's right edge stays within that screen's right edge; otherwise location and
            ' config stay unchanged.
            Dim screenBounds As Rectangle = System.Windows.Forms.Screen.FromPoint(lLocation).Bounds
            ' On a screen at X 0 that is 1920 px wide, a 400 px wide window is accepted at X 1500
            ' (right edge 1900) but rejected at X 1600 (right edge 2000).
            If screenBounds.Width + screenBounds.X >= lLocation.X + Size.Width AndAlso screenBounds.Contains(lLocation) Then
                Me.Location = lLocation
                MainForm.parsingMsgsWindowConfig.location = Location
            End If
        End If
    End Sub

End Class
