Imports System.Windows
Imports System.Windows.Threading
Imports BraviMex_Viewer


Partial Public Class WindowStart
    Private Sub ButtonSetFileAss_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim w As New WindowSetFileAss

        If w.CheckFileAss() = False Or True Then
            w.Icon = Icon
            w.Owner = Me
            w.ShowDialog()
        End If

        w.Close()
        Close()
    End Sub

    ''' <summary>
    ''' The fade runs one second in and one second back out because of AutoReverse, so the splash
    ''' closes about two seconds after loading, unless the association dialog is still open; then
    ''' ButtonSetFileAss_Click closes it once the dialog has closed.
    ''' </summary>
    Private Sub StoryboardCompleted(ByVal sender As Object, ByVal e As EventArgs)
        If OwnedWindows.Count = 0 Then Close()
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
