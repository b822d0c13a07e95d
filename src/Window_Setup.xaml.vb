Imports System.Windows
Imports BraviMex_Viewer
Imports System.ComponentModel

Partial Public Class WindowSetup
    Inherits System.Windows.Window

    Friend mySetting As PBYFunctionClass.mySetting
    ''' <summary>
    ''' Tells the caller that defaults were restored. It stays True even if the user changes the
    ''' boxes afterwards.
    ''' </summary>
    Friend SetDefault As Boolean = False
    ''' <summary>
    ''' Stays False until ApplySettings has run, so the Checked and Unchecked events raised while
    ''' the controls are first filled don't write back or toggle controls.
    ''' </summary>
    Private Initialize As Boolean = False

    Public Sub New()
        InitializeComponent()

        ButtonOK.Content = My.Resources.UI_Text.ButtonOK
        ButtonCancel.Content = My.Resources.UI_Text.ButtonCancel
        ButtonSetDefault.Content = My.Resources.UI_Text.ButtonDefault

        SaveEXIF.Content = My.Resources.UI_Text.PBY_CheckBoxSaveEXIF
        AutoSetFileAssoc.Content = My.Resources.UI_Text.PBY_CheckcBoxAutoSetFileAssoc

        SaveUserName.Content = My.Resources.UI_Text.PBY_CheckBoxSaveUserName
        Me.Title = My.Resources.UI_Text.WindowSetupTitle
        InfoSaveEXIF.Content = My.Resources.UI_Text.PBY_InfoSaveEXIF
        InfoAutoSetFileAssoc.Content = My.Resources.UI_Text.PBY_InfoAutoSetFileAssoc
        InfoSaveUserName.Content = My.Resources.UI_Text.PBY_InfoSaveUserName
        TextBlock_AuthorName.Text = My.Resources.UI_Text.EXIF_Author
        TextBlock_Copyright.Text = My.Resources.UI_Text.PBY_WindowSetupCopyright


        Button_OpenLib.Content = My.Resources.UI_Text.PBY_WindowSetup_ButtonOpenLib
        InfoOpenLib.Content = My.Resources.UI_Text.PBY_WindowSetup_InfoOpenLib
    End Sub

    ''' <summary>
    ''' Closing runs however the window is closed, so text box edits reach mySetting even when
    ''' DialogResult is not True.
    ''' </summary>
    Private Sub WindowSetup_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        mySetting.AuthorName = Me.TextBox_AuthorName.Text
        mySetting.Copyright = Me.TextBox_Copyright.Text
    End Sub

    Private Sub WindowSetup_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' The order matters: Initialize becomes True only after ApplySettings has set every
        ' IsChecked, which keeps those events ignored during setup.
        ApplySettings()
        Initialize = True
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonOK.Click
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub ButtonSetDefault_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonSetDefault.Click
        SetDefault = True
        ' Initialize is already True here, so setting IsChecked inside ApplySettings fires the
        ' handlers, which write the same default values back.
        mySetting.SetDefault()
        ApplySettings()
    End Sub

    Private Sub ApplySettings()
        Me.SaveEXIF.IsChecked = mySetting.SaveEXIF
        Me.AutoSetFileAssoc.IsChecked = mySetting.AutoSetFileAssoc

        Me.SaveUserName.IsChecked = mySetting.SaveUserName
        ' IsChecked is a nullable Boolean; a Nothing value takes the Else branch and collapses the
        ' panel.
        If Me.SaveUserName.IsChecked Then
            Me.Panel_UserName.Visibility = Visibility.Visible
        Else
            Me.Panel_UserName.Visibility = Visibility.Collapsed
        End If

        Me.TextBox_AuthorName.Text = mySetting.AuthorName
        Me.TextBox_Copyright.Text = mySetting.Copyright

        ' The name boxes can be edited only when both SaveEXIF and SaveUserName are checked. For
        ' example, with SaveEXIF off and SaveUserName on, the panel is visible but both text boxes
        ' are disabled.
        Me.SaveUserName.IsEnabled = Me.SaveEXIF.IsChecked
        Me.TextBox_AuthorName.IsEnabled = Me.SaveEXIF.IsChecked And Me.SaveUserName.IsChecked
        Me.TextBox_Copyright.IsEnabled = Me.SaveEXIF.IsChecked And Me.SaveUserName.IsChecked
    End Sub

    Private Sub SaveEXIF_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles SaveEXIF.Checked
        SaveEXIF_CheckChanged()
    End Sub

    Private Sub SaveEXIF_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles SaveEXIF.Unchecked
        SaveEXIF_CheckChanged()
    End Sub

    Private Sub SaveEXIF_CheckChanged()
        If Initialize = True AndAlso mySetting IsNot Nothing Then
            mySetting.SaveEXIF = Me.SaveEXIF.IsChecked
            ' SaveEXIF gates SaveUserName, so unchecking it disables the name check box without
            ' clearing it.
            Me.SaveUserName.IsEnabled = Me.SaveEXIF.IsChecked
            Me.TextBox_AuthorName.IsEnabled = Me.SaveEXIF.IsChecked And Me.SaveUserName.IsChecked
            Me.TextBox_Copyright.IsEnabled = Me.SaveEXIF.IsChecked And Me.SaveUserName.IsChecked
        End If
    End Sub

    Private Sub AutoSetFileAssoc_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AutoSetFileAssoc.Checked
        AutoSetFileAssoc_CheckChanged()
    End Sub

    Private Sub AutoSetFileAssoc_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AutoSetFileAssoc.Unchecked
        AutoSetFileAssoc_CheckChanged()
    End Sub

    Private Sub AutoSetFileAssoc_CheckChanged()
        If Initialize = True AndAlso mySetting IsNot Nothing Then
            mySetting.AutoSetFileAssoc = Me.AutoSetFileAssoc.IsChecked
        End If
    End Sub

    Private Sub SaveUserName_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles SaveUserName.Checked
        SaveUserName_CheckChanged()
    End Sub

    Private Sub SaveUserName_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles SaveUserName.Unchecked
        SaveUserName_CheckChanged()
    End Sub

    Private Sub SaveUserName_CheckChanged()
        If Initialize = True AndAlso mySetting IsNot Nothing Then
            mySetting.SaveUserName = Me.SaveUserName.IsChecked
            ' This uses the same visibility rule as ApplySettings.
            Me.Panel_UserName.Visibility = If(Me.SaveUserName.IsChecked, Visibility.Visible, Visibility.Collapsed)
            Me.TextBox_AuthorName.IsEnabled = Me.SaveEXIF.IsChecked And Me.SaveUserName.IsChecked
            Me.TextBox_Copyright.IsEnabled = Me.SaveEXIF.IsChecked And Me.SaveUserName.IsChecked
        End If
    End Sub

    Private Sub Button_OpenLib_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Button_OpenLib.Click
        Try
            ' Process.Start opens the folder in the shell. If that fails, for example because the
            ' folder doesn't exist, the message shows the full path that was tried.
            Process.Start(IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyPictures, "Photo-Bonny"))
        Catch ex As Exception
            MsgBox(My.Resources.UI_Text.PBY_WindowSetup_CanotOpenLib & vbCrLf & IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyPictures, "Photo-Bonny"), , Me.Title)
        End Try
    End Sub
End Class
