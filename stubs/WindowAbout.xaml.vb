' Stand-in for the maker's About window: it shows the title its caller sets and the version it is
' given.
Public Class WindowAbout
    Public Sub New(ByVal version As String)
        InitializeComponent()
        TextBlock_Version.Text = version
    End Sub
End Class
