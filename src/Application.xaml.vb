Class Application
    ''' <summary>
    ''' The file names given on the command line; Window_Main_Loaded opens them.
    ''' </summary>
    Friend FileNames() As String

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup
        FileNames = e.Args
    End Sub
End Class
