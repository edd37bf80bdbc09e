Public NotInheritable Class StartupSplash

    Private Sub StartupSplash_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Set up the dialog text at runtime according to the application's assembly information.  

        'Application title
        If My.Application.Info.Title <> "" Then
            ApplicationTitle.Text = My.Application.Info.Title & "  Loading..."
        Else
            ApplicationTitle.Text = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName) & vbCrLf & vbCrLf & "  Loading..."
        End If

        'Format version information
        tboxVersion.Text = System.String.Format("Version: {0}.{1}.{2}.{3}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.Revision)

        Copyright.Text = My.Application.Info.Copyright

        ' Lets the form paint its text before startup continues on this thread.
        Application.DoEvents()

    End Sub

End Class
