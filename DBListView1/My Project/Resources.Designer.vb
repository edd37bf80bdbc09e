Namespace My.Resources

    ''' <summary>The project's resources: the expand / collapse glyphs of expandable rows.</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager
        Private collapsedImage, expandedImage As Global.System.Drawing.Bitmap

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("DBListView1.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        ' Cached: the getters are called on every paint of an expandable row.
        Friend ReadOnly Property collapsed() As Global.System.Drawing.Bitmap
            Get
                If collapsedImage Is Nothing Then collapsedImage = CType(ResourceManager.GetObject("collapsed"), Global.System.Drawing.Bitmap)
                Return collapsedImage
            End Get
        End Property

        Friend ReadOnly Property expanded() As Global.System.Drawing.Bitmap
            Get
                If expandedImage Is Nothing Then expandedImage = CType(ResourceManager.GetObject("expanded"), Global.System.Drawing.Bitmap)
                Return expandedImage
            End Get
        End Property
    End Module
End Namespace
