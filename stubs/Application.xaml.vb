' Stand-in for the start of the maker's separate viewer: it shows, in a window, the picture whose
' path it is given on the command line.
Class Application
    Private Sub Application_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        Dim window As New Window With {.Width = 800, .Height = 600}
        If e.Args.Length > 0 AndAlso IO.File.Exists(e.Args(0)) Then
            window.Title = IO.Path.GetFileName(e.Args(0))
            window.Content = New Image With {.Source = New Media.Imaging.BitmapImage(New Uri(IO.Path.GetFullPath(e.Args(0))))}
        End If
        window.Show()
    End Sub
End Class
