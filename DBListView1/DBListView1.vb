' Subclasses ListView to owner-draw rows with an expand/collapse glyph and to lay out some rows
' with their own column geometry. The Expandable property installs a two-image state list, and
' clicks on the glyph flip each item's StateImageIndex and raise RowExpanded or RowCollapsed.
' SecondaryColumns maps an item's Name to a ColumnCollectionDefinition, and OnDrawSubItem draws
' such rows at the stored column positions instead of under the headers. Other rows get truncated
' text, a glyph in column 0 and a gray top separator. When Expandable is off, items and subitems
' draw by default, and WndProc reports vertical scroll messages through Scrolling.
Imports System.ComponentModel
Public Class DBListView1
    Inherits System.Windows.Forms.ListView

    ''' <summary>
    ''' These two values are both the positions of the images in StateImageList and the values
    ''' stored in each item's StateImageIndex, so OnMouseClick and OnDrawSubItem rely on them
    ''' matching.
    ''' </summary>
    Public Const EXPANDED_ICON As Integer = 1
    Public Const COLLAPSED_ICON As Integer = 0
    ''' <summary>
    ''' Keys are item Name strings and values are ColumnCollectionDefinition objects; Hashtable.Add
    ''' throws ArgumentException on a repeated name.
    ''' </summary>
    Public SecondaryColumns As New Hashtable

    Private dbuffered As Boolean
    Private expandIcon As Boolean
#Region "Properties"
    Friend WithEvents collapsableImageList As System.Windows.Forms.ImageList
    Friend expandableImageList As ImageList

    ''' <summary>
    ''' The getter returns the stored copy, while the setter also pushes the value into the
    ''' protected DoubleBuffered property.
    ''' </summary>
    Public Property DblBuffered As Boolean
        Get
            Return dbuffered
        End Get
        Set(ByVal value As Boolean)
            dbuffered = value
            Me.DoubleBuffered = value
        End Set
    End Property

    ''' <summary>
    ''' Besides installing or removing the state images, the stored flag switches OnDrawItem and
    ''' OnDrawSubItem between custom and default drawing and turns glyph click toggling on or off.
    ''' </summary>
    Public Property Expandable As Boolean
        Get
            Return expandIcon
        End Get
        Set(ByVal value As Boolean)
            expandIcon = value

            If expandIcon Then
                Me.StateImageList = New System.Windows.Forms.ImageList(components)
                ' The integer is converted to a string key, while the image's index comes from the
                ' order of adding, so collapsed must be added first to land at index 0.
                Me.StateImageList.Images.Add(COLLAPSED_ICON, My.Resources.collapsed)
                Me.StateImageList.Images.Add(EXPANDED_ICON, My.Resources.expanded)
                ' This width sets the click region in OnMouseClick and the highlight offset in
                ' OnDrawItem.
                Me.StateImageList.ImageSize = New Point(10, 10)
            Else
                Me.StateImageList = Nothing
            End If
        End Set
    End Property

#End Region
#Region "Events"
    ''' <summary>
    ''' The handler receives the clicked item's Tag as msg and its Index in the list.
    ''' </summary>
    Public Event RowExpanded(ByVal msg As Object, ByVal index As Integer)
    Public Event RowCollapsed(ByVal msg As Object, ByVal index As Integer)
    ''' <summary>
    ''' The raw message is raised before the base class processes it.
    ''' </summary>
    Public Event Scrolling(ByVal m As Message)
    Public Const WM_VSCROLL As Integer = &H115
#End Region
    '===================================================================================

    Public Enum ItemTypeEnum
        SUB_ITEM = 0
        MASTER_ITEM = 1
    End Enum


    ''' <summary>
    ''' Holds an ordered list of column layouts for one row, where layout i is used for the subitem
    ''' drawn under header index i.
    ''' </summary>
    Public Class ColumnCollectionDefinition

        ''' <summary>
        ''' start is an absolute x position in pixels and width a pixel width; stringFormat and
        ''' color are what OnDrawSubItem draws with.
        ''' </summary>
        Class ColumnDef
            Public start As Integer
            Public width As Integer
            Public name As String
            Public textAlignment As Windows.Forms.TextFormatFlags
            Public stringFormat As System.Drawing.StringFormat = New Drawing.StringFormat
            Public color As Brush
        End Class

        Const DefaultWidth As Integer = 60

        Public columns As List(Of ColumnDef) = New List(Of ColumnDef)

        '***************************************
        Sub Add(ByVal name As String)
            ' Appends a DefaultWidth column placed directly after the existing ones, with black,
            ' near-aligned text; after two earlier columns its start is 120.
            Dim cDef As ColumnDef = New ColumnDef

            cDef.width = DefaultWidth

            'determine the start based on the width of the previous column
            Dim start As Integer = 0
            ' Starts are summed from the widths alone, so columns are laid end to end from x = 0.
            For index As Integer = 0 To columns.Count - 1
                start += columns.Item(index).width
            Next

            cDef.start = start
            cDef.name = name
            cDef.textAlignment = Windows.Forms.TextFormatFlags.Default
            cDef.stringFormat.Alignment = Drawing.StringAlignment.Near
            cDef.color = New Drawing.SolidBrush(Drawing.Color.Black)

            columns.Add(cDef)
        End Sub


        ''' <summary>
        ''' A start of 0 means "place after the previous columns": with earlier widths 60 and 100 it
        ''' becomes 160, and any other start is kept as given.
        ''' </summary>
        Sub Add(ByVal name As String, ByVal width As Integer, Optional ByVal start As Integer = 0, Optional ByVal textFormat As Windows.Forms.TextFormatFlags = Windows.Forms.TextFormatFlags.Default, Optional ByVal stringF As Drawing.StringFormat = Nothing, Optional ByVal textColor As Drawing.Color = Nothing)
            Dim cDef As ColumnDef = New ColumnDef

            cDef.name = name
            cDef.width = width

            If (start = 0) Then
                start = 0
                For index As Integer = 0 To columns.Count - 1
                    start += columns.Item(index).width
                Next
            End If
            cDef.start = start

            If (textFormat = Windows.Forms.TextFormatFlags.Default) Then
                cDef.textAlignment = Windows.Forms.TextFormatFlags.Default
            Else
                cDef.textAlignment = textFormat
            End If

            ' With no format given, the column's own StringFormat becomes near-aligned, vertically
            ' centered and non-wrapping; otherwise the caller's object itself is kept, so later
            ' changes to it show up in drawing.
            If IsNothing(stringF) Then
                cDef.stringFormat.Alignment = Drawing.StringAlignment.Near
                cDef.stringFormat.LineAlignment = Drawing.StringAlignment.Center
                cDef.stringFormat.FormatFlags = Drawing.StringFormatFlags.NoWrap
            Else
                cDef.stringFormat = stringF
            End If

            ' An omitted colour arrives as Color.Empty, which equals Nothing, so it gives a black
            ' brush.
            If textColor = Nothing Then
                cDef.color = New Drawing.SolidBrush(Drawing.Color.Black)
            Else
                cDef.color = New Drawing.SolidBrush(textColor)
            End If


            columns.Add(cDef)
        End Sub

    End Class

    'procedures and functions
    Public Sub Add(ByVal name As String, ByRef columnCollection As ColumnCollectionDefinition)
        ' Registers a prebuilt layout under the item Name that drawing looks up.
        Me.SecondaryColumns.Add(name, columnCollection)
    End Sub
    ''' <summary>
    ''' Each header gets a DefaultWidth column, so three names yield starts 0, 60 and 120.
    ''' </summary>
    Public Sub Add(ByVal name As String, ByVal columnHeaders As String())
        Dim ColumnCollection As New ColumnCollectionDefinition

        For index = 0 To columnHeaders.Count - 1
            ColumnCollection.Add(columnHeaders(index))
        Next

        Me.SecondaryColumns.Add(name, ColumnCollection)

    End Sub

    ' looks for  scrolling events, calls RaiseEvent 
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Select Case m.Msg
            Case WM_VSCROLL

                ' Handlers see the scroll message before the base class acts on it.
                RaiseEvent Scrolling(m)

        End Select
        ' The base handler runs for every message, so scrolling itself is never blocked.
        MyBase.WndProc(m)

    End Sub

    ' Under Mono a list whose columns change while it is hidden loses its header row; setting the
    ' header style again when it is shown brings it back.
    Protected Overrides Sub OnParentVisibleChanged(ByVal e As EventArgs)
        MyBase.OnParentVisibleChanged(e)
        If Visible AndAlso IsHandleCreated AndAlso View = View.Details Then
            Dim style As ColumnHeaderStyle = HeaderStyle
            ' Passing through None makes the second assignment a real change even when the style
            ' is unchanged.
            HeaderStyle = ColumnHeaderStyle.None
            HeaderStyle = style
        End If
    End Sub

    '****************************************
    Protected Overrides Sub OnMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        'obtain information about what was clicked on in the listview
        If expandIcon = True Then
            Dim hti As ListViewHitTestInfo = Me.HitTest(e.X, e.Y)

            ' Only a click on the state image toggles the row. Any index other than COLLAPSED_ICON
            ' counts as expanded. Mono's HitTest reports no state image, so a click on the glyph
            ' painted 2px in from the row's left edge counts as well.
            If hti.Location.ToString = "StateImage" OrElse (hti.Item IsNot Nothing AndAlso
                e.X - hti.Item.Bounds.X < 2 + StateImageList.ImageSize.Width) Then
                ' The new index is set before the event fires, so handlers already see the updated
                ' state.
                If hti.Item.StateImageIndex = COLLAPSED_ICON Then
                    hti.Item.StateImageIndex = EXPANDED_ICON

                    RaiseEvent RowExpanded(hti.Item.Tag, hti.Item.Index)

                Else
                    hti.Item.StateImageIndex = COLLAPSED_ICON

                    RaiseEvent RowCollapsed(hti.Item.Tag, hti.Item.Index)

                End If

            End If
        End If
        ' The base call runs for every click, so MouseClick subscribers still get glyph clicks
        ' too.
        MyBase.OnMouseClick(e)

    End Sub

    '*******************************************
    Protected Overrides Sub OnDrawSubItem(ByVal e As System.Windows.Forms.DrawListViewSubItemEventArgs)

        If expandIcon = False Then

            e.DrawDefault = True

        Else

            Dim flagText = Windows.Forms.TextFormatFlags.Default

            Using format As New Drawing.StringFormat()

                ' The header's alignment only affects the format used for ordinary rows beyond
                ' column 0; Left keeps the default near alignment.
                Select Case e.Header.TextAlign
                    Case HorizontalAlignment.Center
                        format.Alignment = Drawing.StringAlignment.Center
                        flagText = Windows.Forms.TextFormatFlags.HorizontalCenter
                    Case HorizontalAlignment.Right
                        format.Alignment = Drawing.StringAlignment.Far
                        flagText = Windows.Forms.TextFormatFlags.Right
                End Select

                flagText = Windows.Forms.TextFormatFlags.VerticalCenter

                format.LineAlignment = Drawing.StringAlignment.Center
                format.FormatFlags = Drawing.StringFormatFlags.NoWrap

                ' A row counts as secondary when its Name is a key in SecondaryColumns.
                If SecondaryColumns.ContainsKey(e.Item.Name) Then
                    Dim columnCollection = CType(SecondaryColumns.Item(e.Item.Name), ColumnCollectionDefinition)

                    ' Headers beyond the layout's column count draw nothing for that row.
                    If e.Header.Index < columnCollection.columns.Count Then
                        Dim colDef As ColumnCollectionDefinition.ColumnDef

                        colDef = columnCollection.columns(e.Header.Index)

                        Dim rect As New Rectangle
                        rect = e.Bounds
                        ' The rectangle keeps the row's Y and height but takes x and width from
                        ' the layout, ignoring header width; a layout column with start 60 and
                        ' width 100 covers x 60 to 160.
                        rect.Width = colDef.width
                        rect.X = colDef.start

                        Dim drawFormat = colDef.stringFormat

                        ' Black is treated as "not set", so the layout colour wins; any other
                        ' subitem ForeColor overrides it.
                        If e.SubItem.ForeColor = Drawing.Color.Black Then
                            e.Graphics.DrawString(e.SubItem.Text, e.SubItem.Font, colDef.color, rect, drawFormat)
                        Else
                            e.Graphics.DrawString(e.SubItem.Text, e.SubItem.Font, New Drawing.SolidBrush(e.SubItem.ForeColor), rect, drawFormat)
                        End If
                    End If

                ElseIf e.ColumnIndex > 0 Then

                    Dim size As Integer = e.Graphics.MeasureString(e.SubItem.Text, e.SubItem.Font).Width

                    Dim text As String

                    ' Truncation example: 20 characters measuring 200 px in a 100 px cell gives 10
                    ' px per character and 10 characters, so the first 8 are kept plus "...".
                    ' Under 2 characters, the cell is left blank.
                    If size > e.Bounds.Width Then
                        Dim pxTotal = e.Bounds.Width
                        Dim pxPerChar = size / e.SubItem.Text.Length
                        Dim charToShow = pxTotal / pxPerChar

                        If charToShow < 2 Then
                            text = ""
                        Else
                            text = e.SubItem.Text.Substring(0, (Math.Floor(charToShow)) - 2) & "..."
                        End If

                    Else
                        text = e.SubItem.Text
                    End If

                    ' Ordinary subitems always draw in black, whatever their ForeColor.
                    e.Graphics.DrawString(text, e.SubItem.Font, Drawing.Brushes.Black, e.Bounds, format)

                Else
                    ' Column 0 of ordinary rows uses the built-in text drawing with padding.
                    e.DrawText(Windows.Forms.TextFormatFlags.LeftAndRightPadding Or Windows.Forms.TextFormatFlags.VerticalCenter)
                End If

                ' The glyph goes only in column 0 of rows that are not secondary.
                If ((e.ColumnIndex = 0) And (expandIcon = True) And (SecondaryColumns.ContainsKey(e.Item.Name) = False)) Then

                    Dim drawPoint As Point
                    ' The glyph is centered vertically and placed 2 px from the row's left edge,
                    ' which matches the click region tested in OnMouseClick.
                    drawPoint.Y = e.Bounds.Y + e.Bounds.Height / 2 - My.Resources.expanded.Size.Height / 2
                    drawPoint.X = e.Bounds.X + 2

                    ' Any index other than EXPANDED_ICON draws the collapsed glyph.
                    If e.Item.StateImageIndex = EXPANDED_ICON Then
                        e.Graphics.DrawImage(My.Resources.expanded, drawPoint)
                    Else
                        e.Graphics.DrawImage(My.Resources.collapsed, drawPoint)
                    End If

                End If
            End Using
        End If

        MyBase.OnDrawSubItem(e)

    End Sub

    '*******************************************

    Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawListViewItemEventArgs)

        If expandIcon = False Then
            e.DrawDefault = True
        Else

            ' The yellow selection fill starts after the glyph area; with 10 px images, rect.X is
            ' 15, measured from x = 0.
            If (e.State And ListViewItemStates.Selected) <> 0 Then

                If (expandIcon) Then
                    Dim rect As Rectangle = e.Bounds
                    rect.X = StateImageList.ImageSize.Width + 5
                    rect.Width = rect.Width - rect.X
                    e.Graphics.FillRectangle(Drawing.Brushes.Yellow, rect)
                Else
                    e.Graphics.FillRectangle(Drawing.Brushes.Yellow, e.Bounds)
                End If

            End If


            ' Only ordinary rows get a light gray line along their top edge, so secondary rows
            ' appear joined to the row above.
            If SecondaryColumns.ContainsKey(e.Item.Name) = False Then
                e.Graphics.DrawLine(Drawing.Pens.LightGray, New Drawing.Point(e.Bounds.X, e.Bounds.Y), New Drawing.Point(e.Bounds.X + e.Bounds.Width, e.Bounds.Y))
            End If
        End If


        MyBase.OnDrawItem(e)

    End Sub

    '*******************************************

    Protected Overrides Sub OnDrawColumnHeader(ByVal e As System.Windows.Forms.DrawListViewColumnHeaderEventArgs)

        ' Headers are always drawn by the system.
        e.DrawDefault = True

        MyBase.OnDrawColumnHeader(e)

    End Sub

    Public Sub New()

        ' This call is required by the (Windows) Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        'This property should turn on double buffering for this control
        Me.DoubleBuffered = True
        ' Keeps the DblBuffered copy in step with the DoubleBuffered value just set.
        dbuffered = True

        If expandIcon Then
            Me.StateImageList = New System.Windows.Forms.ImageList(components)
            Me.StateImageList.Images.Add(COLLAPSED_ICON, My.Resources.collapsed)
            Me.StateImageList.Images.Add(EXPANDED_ICON, My.Resources.expanded)
            Me.StateImageList.ImageSize = New Point(10, 10)
        End If

    End Sub 'New

    '****************************************
    Public Sub AutosizeColumnWidthToMaxSize()

        ' BeginUpdate and EndUpdate suppress repainting while each column is resized twice.
        BeginUpdate()

        Dim max As Integer

        ' Size each column to the wider of its header and its content
        For column_number As Integer = 0 To Me.Columns.Count - 1
            ' Columns at width 0 or less are treated as hidden and set to 0.
            If Me.Columns(column_number).Width > 0 Then
                'Get width of the header text
                Me.Columns(column_number).AutoResize(ColumnHeaderAutoResizeStyle.HeaderSize)

                max = Me.Columns(column_number).Width

                Me.Columns(column_number).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
                ' Example: with a header needing 80 px and content 50 px, the content resize gives
                ' 50, which is below 80, so the header size is restored; content at 120 px stays
                ' at 120.
                If max > Me.Columns(column_number).Width Then Me.Columns(column_number).AutoResize(ColumnHeaderAutoResizeStyle.HeaderSize)
            Else
                Columns(column_number).Width = 0
            End If
        Next column_number

        EndUpdate()
        ' Update forces areas invalidated by the resizing to repaint immediately.
        Update()

    End Sub

End Class
