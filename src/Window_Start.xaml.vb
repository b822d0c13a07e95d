Imports System.Windows
Imports System.Windows.Threading
Imports BraviMex_Viewer


Partial Public Class WindowStart
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim w As New WindowSetFileAss

        If w.CheckFileAss() = False Or True Then
            w.Icon = Icon
            w.Owner = Me
            w.ShowDialog()
        End If

        w.Close()
    End Sub

    ''' <summary>
    ''' The fade runs one second in and one second back out because of AutoReverse, so the splash
    ''' closes about two seconds after loading.
    ''' </summary>
    Private Sub StoryboardCompleted(ByVal sender As Object, ByVal e As EventArgs)
        Close()
    End Sub

    Private Sub ShowWindowMain()
        Dim w As New Window_Main
        w.Show()
        Dispatcher.Run()
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
