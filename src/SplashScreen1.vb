Public NotInheritable Class SplashScreen1

    ''' <summary>
    ''' Load replaces the design-time format string in Version.Text, so the placeholders are gone
    ''' after one run; version 1.2.3 shows as "Version 1.2.3".
    ''' </summary>
    Private Sub SplashScreen1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'Set up the dialog text at runtime according to the application's assembly information.  

        'Application title
        If My.Application.Info.Title <> "" Then
            TorreRio.Text = My.Application.Info.Title
        Else
            'If the application title is missing, use the application name, without the extension
            TorreRio.Text = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If

        'Format the version information using the text set into the Version control at design time as the
        '  formatting string.
        Version.Text = System.String.Format(Version.Text, My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)

        'Copyright info
        Copyright.Text = My.Application.Info.Copyright
    End Sub

End Class
