' Main editing window: it opens one picture, shows it turned by its orientation tag, lets the user
' lay a frame, draggable stickers and freehand ink over it, and writes the result as JPEG, TIFF,
' PNG or BMP at a chosen size. Frame and sticker thumbnails come from compressed library files
' beside the executable and from PNG files in a Pictures subfolder, and are held in two
' ObservableCollection fields bound to the pickers. The open picture's state lives in the
' openingImage* fields: OpenFile resets them, the rotate, crop and size handlers update them, and
' ButtonSave_Click reads them to render the output. Window size, slider positions and page-opening
' dates persist through MyState, which the constructor loads and the closing handler saves. Most
' handlers end with ShowFrame, which reloads an embedded web page at most once every 40 seconds.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Data
Imports System.Collections.ObjectModel
Imports BraviMex_Viewer
Imports System.Xml
Public Class Window_Main
    ''' <summary>
    ''' Persisted window and date state; Load in the constructor fills it and Window_Main_Closing
    ''' writes it back with Save.
    ''' </summary>
    Dim MyState As New PBYFunctionClass.myState1()
    ''' <summary>
    ''' User options such as file association, metadata copying and author fields; replaced by the
    ''' setup dialog's result when the user presses OK.
    ''' </summary>
    Dim MySetting As New PBYFunctionClass.mySetting
    ''' <summary>
    ''' Set in the constructor when the stored date is over 60 days old or more than a day ahead; it
    ''' tells the closing handler to open a web page and reset that date.
    ''' </summary>
    Dim LoadPageByYearDate As Boolean = False
    ''' <summary>
    ''' Set only when no date was stored (first run); it makes the Loaded handler open a web page
    ''' and register file associations.
    ''' </summary>
    Dim LoadPageByJustSetup As Boolean = False
    ''' <summary>
    ''' Item sources of the frame and sticker pickers, filled by LoadLibs and LoadIcons after the
    ''' window has loaded.
    ''' </summary>
    Dim myFrameLib As New ObservableCollection(Of IconsLib)
    Dim myIconLib As New ObservableCollection(Of IconsLib)
    ''' <summary>
    ''' Starts one day in the past so the first ShowFrame call passes the 40-second throttle.
    ''' </summary>
    Dim LastFrameTime As Date = Now.AddDays(-1)
    ''' <summary>
    ''' Parameterless delegate so LoadFramesIcons can be queued on the dispatcher.
    ''' </summary>
    Private Delegate Sub BackgroundSub()
    Public Sub New()

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
        ' State must load before the dates below are read and before the stored size and slider
        ' values are applied.
        MyState.Load()
        UserControlTextAD.LastadBackDate = MyState.LastadBackDate
        UserControlTextAD.LastUpdateDate = MyState.LastUpdateDate
        ' 在 InitializeComponent() 调用之后添加任何初始化。
        If MyState.LastHomeByYearDate = Nothing Then
            MyState.LastHomeByYearDate = Now
            LoadPageByJustSetup = True
        Else
            ' Example: a date 61 days old, or one two days in the future, passes; the dates of
            ' UserControlTextAD are then reset to now and a page is queued for the closing
            ' handler.
            If MyState.LastHomeByYearDate.AddDays(60) < Now Or MyState.LastHomeByYearDate > Now.AddDays(1) Then
                UserControlTextAD.LastadBackDate = Now
                UserControlTextAD.LastUpdateDate = Now
                LoadPageByYearDate = True
            End If
        End If
        Me.Height = MyState.WindowHeight
        Me.Width = MyState.WindowWidth
        Me.WindowState = MyState.WindowState
        Slider_Frame.Value = MyState.SizeOfFrames
        Slider_Icon.Value = MyState.SizeOfIcons
        MySetting.Load()

        ' The list boxes bind through DataContext, so items added to these collections later
        ' appear without further calls.
        ListBox_Frame.DataContext = myFrameLib
        ListBox_Icons.DataContext = myIconLib
        ' Every caption and tooltip comes from the localized resource strings.
        Me.Title = My.Resources.UI_Text.Window_MainTitle
        BottonViewer.ToolTip = My.Resources.UI_Text.WindowMainTitle
        ButtonSave.ToolTip = My.Resources.UI_Text.ButtonSave
        ButtonOpen.ToolTip = My.Resources.UI_Text.ButtonOpen
        ButtonSetup.ToolTip = My.Resources.UI_Text.MyControlPBYButton_Setup_ToolTip
        ButtonAbout.ToolTip = My.Resources.UI_Text.MyControlPBYButton_About_ToolTip
        ButtonRoateL.ToolTip = My.Resources.UI_Text.ButtonRoateL
        ButtonRoateR.ToolTip = My.Resources.UI_Text.ButtonRoateR
        Button_FrameDel.ToolTip = My.Resources.UI_Text.PBY_Button_FrameDel
        Button_IconDel.ToolTip = My.Resources.UI_Text.PBY_Button_IconDel
        ButtonCrop.ToolTip = My.Resources.UI_Text.PBY_ButtonCrop
        TextBlock_crop.Text = My.Resources.UI_Text.PBY_ButtonCrop
        Slider_Frame.ToolTip = My.Resources.UI_Text.PBY_FrameSize
        Slider_Icon.ToolTip = My.Resources.UI_Text.PBY_IconSize
        Button_IconAdd.ToolTip = My.Resources.UI_Text.PBY_IconAdd

        HomePage.ToolTip = My.Resources.UI_Text.MyControlPBYButton_HomePage_ToolTip
        TextBlock_MoreFrame.Text = My.Resources.UI_Text.PBY_MoreFrame
        ButtonMoreIcon.Content = My.Resources.UI_Text.PBY_MoreIcon
        Button_Pencil_Done.Content = My.Resources.UI_Text.Done
        Button_Pencil_Clear.Content = My.Resources.UI_Text.PBY_Pencil_Clear
        TextBlock_PencilSize.Text = My.Resources.UI_Text.PBY_TextBlock_PencilSize
        TextBlock_ResizeTitle.Text = My.Resources.UI_Text.PBY_ResizeTitle
        RB_Erase.ToolTip = My.Resources.UI_Text.PBY_RB_Erase
        TextBlock_Open.Text = My.Resources.UI_Text.PBY_WindowMain_Frist

        ' The start window is shown modally inside the constructor, so the main window appears
        ' only after it closes.
        Dim x As New WindowStart
        x.ShowDialog()
    End Sub
    ''' <summary>
    ''' Re-registers file associations if enabled, opens the periodic page if due, then saves slider
    ''' values, window size and state, and the dates of UserControlTextAD. LastHomeByYearDate
    ''' advances only when the page launch did not throw, so a failed launch is tried again at the
    ''' next close.
    ''' </summary>
    Private Sub Window_Main_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        If MySetting.AutoSetFileAssoc Then
            Dim SetFileAssoc As New PBYFunctionClass.FileAssoc
            SetFileAssoc.SetFileAssoc()
        End If

        If LoadPageByYearDate = True Then
            Try
                ' Chinese UI cultures open the site root, all others its English path; the query
                ' carries the culture name and the two option flags as text.
                Dim CultureString As String = System.Threading.Thread.CurrentThread.CurrentUICulture.Name
                If CultureString.ToLower.StartsWith("zh") Then
                    System.Diagnostics.Process.Start("http://www.frame-studio.example/?utm_source=PBY2&utm_medium=Year&utm_content=Year&L=" & CultureString & "&utm_campaign=PBY2Main_AA_SE_" & MySetting.AutoSetFileAssoc.ToString & CStr(MySetting.SaveEXIF))
                Else
                    System.Diagnostics.Process.Start("http://www.frame-studio.example/en/?utm_source=PBY2&utm_medium=Year&utm_content=Year&L=" & CultureString & "&utm_campaign=PBY2Main_AA_SE_" & MySetting.AutoSetFileAssoc.ToString & CStr(MySetting.SaveEXIF))
                End If
                MyState.LastHomeByYearDate = Now
            Catch ex As Exception

            End Try


        End If
        MyState.SizeOfFrames = Slider_Frame.Value
        MyState.SizeOfIcons = Slider_Icon.Value
        ' Size is stored only from the Normal state, so closing while maximized keeps the last
        ' restored size rather than the screen size.
        If Me.WindowState = System.Windows.WindowState.Normal Then
            MyState.WindowHeight = Me.Height
            MyState.WindowWidth = Me.Width
        End If
        ' Only Maximized is kept; a minimized window is stored as Normal so the next start is
        ' visible.
        If Me.WindowState = System.Windows.WindowState.Maximized Then
            MyState.WindowState = Me.WindowState
        Else
            MyState.WindowState = System.Windows.WindowState.Normal
        End If
        MyState.LastadBackDate = UserControlTextAD.LastadBackDate
        MyState.LastUpdateDate = UserControlTextAD.LastUpdateDate
        MyState.Save()
        ' Whole-day difference from the stored date; every fifth day triggers the call. Example: a
        ' date set today gives 0 and calls it, a date 7 days old gives 7 Mod 5 = 2 and skips it.
        If (Now.Date - MyState.LastHomeByYearDate.Date).Days Mod 5 = 0 Then
            PBYFunctionClass.CheckTrueFB(UserControlTextAD.adback)
        End If
    End Sub


    ''' <summary>
    ''' Entry in the frame and sticker pickers; IconSource holds the picture shown in the list and
    ''' ToString gives the title for any text display of the item.
    ''' </summary>
    Class IconsLib
        Public Property IconTitle As String
        Public Property IconSource As BitmapSource
        Private _IconFileName As String
        Public Overrides Function ToString() As String
            ' _IconTitle is the backing field Visual Basic creates for the auto-implemented
            ' IconTitle property.
            Return _IconTitle
        End Function
        Public Property IconFileName() As String
            Get
                Return _IconFileName
            End Get
            Set(ByVal value As String)
                _IconFileName = value
            End Set
        End Property
        ''' <summary>
        ''' Tells where the full image comes from: 0 or more is the item index inside the library
        ''' file named by IconFileName, -1 means IconSource already holds the full image, -2 means
        ''' IconFileName is a loose PNG whose IconSource is only a 150-pixel-wide thumbnail.
        ''' ListBox_Frame_SelectionChanged branches on this value.
        ''' </summary>
        Friend LibIndex As Integer = -1
    End Class

    Private Sub Window_Main_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Queued at Normal priority, the library loading runs on the UI thread after this handler
        ' finishes, so the window appears before the pickers fill.
        Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, New BackgroundSub(AddressOf LoadFramesIcons))
        ' First run only: open the welcome page, then register file associations; each step
        ' swallows its own errors, so a failure in one does not skip the other.
        If LoadPageByJustSetup Then
            Try
                Dim CultureString As String = System.Threading.Thread.CurrentThread.CurrentUICulture.Name
                If CultureString.ToLower.StartsWith("zh") Then
                    System.Diagnostics.Process.Start("http://www.frame-studio.example/?Form=PBY2JustSetup" & My.Application.Info.Version.Minor.ToString & "&L=" & CultureString)
                Else
                    System.Diagnostics.Process.Start("http://www.frame-studio.example/en/?Form=PBY2JustSetup" & My.Application.Info.Version.Minor.ToString & "&L=" & CultureString)
                End If
                ' Saving here persists the start date that the constructor set.
                MyState.Save()
            Catch ex As Exception

            End Try
            Try
                Dim SetFileAssoc As New PBYFunctionClass.FileAssoc
                SetFileAssoc.SetFileAssoc()
            Catch ex As Exception

            End Try
        End If
        ' Files passed on the command line, for example through a file association, open at once;
        ' an empty list does nothing.
        OpenFileNames(My.Application.FileNames)
        ' The sticker overlay binds to ImageIconList, which OpenFile clears for each new picture.
        ListBox_ImageIcon.DataContext = ImageIconList
        ' Checking these fires _9_Checked and RB_1_Checked, giving the pen a default size of 9 and
        ' the first colour.
        _9.IsChecked = True
        RB_1.IsChecked = True

    End Sub
    ''' <summary>
    ''' Libraries load before the loose PNGs, so library items come first in both pickers.
    ''' </summary>
    Private Sub LoadFramesIcons()
        LoadLibs()
        LoadIcons()

    End Sub
    ''' <summary>
    ''' Reads every .pbyl library in the application folder. A frame keeps only its small stored
    ''' thumbnail plus the file path and index, so its full image is decoded only when it is picked;
    ''' a sticker decodes its full image now. A file or item that fails is skipped silently.
    ''' </summary>
    Private Sub LoadLibs()
        Try
            ' Two-letter language code, except for Chinese, where the Windows three-letter name is
            ' used so that simplified and traditional Chinese match the chs and cht cases below.
            Dim CultureString As String = System.Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.ToLower
            If CultureString = "zh" Then CultureString = System.Threading.Thread.CurrentThread.CurrentUICulture.ThreeLetterWindowsLanguageName.ToLower
            Dim di As New DirectoryInfo(My.Application.Info.DirectoryPath)
            For Each fi As FileInfo In di.GetFiles("*.pbyl")
                Try
                    Dim thePBYLib As New PBYLib
                    thePBYLib.Load(fi.FullName)
                    If thePBYLib.Items.Length > 0 Then
                        ' count is the item's position in Items; it advances even when an item
                        ' fails, so LibIndex always points at the right entry when the library is
                        ' read again.
                        Dim count As Integer = 0
                        For Each myItem As PBYLib.PBYLibItem In thePBYLib.Items
                            Try
                                Dim Icons As New IconsLib
                                Icons.IconFileName = Nothing
                                If myItem.IsFrame Then
                                    ' Thumbnail bytes are Deflate-compressed 32-bit BGRA pixels
                                    ' with a stride of width × 4.
                                    Dim xmemoryStream = New IO.MemoryStream()
                                    xmemoryStream.Write(myItem.ThumbnailImage, 0, myItem.ThumbnailImage.Length)
                                    xmemoryStream.Position = 0
                                    Dim xdeflateStream = New IO.Compression.DeflateStream(xmemoryStream, System.IO.Compression.CompressionMode.Decompress)
                                    ' The buffer holds width × height × 4 bytes plus twice
                                    ' buffer_size of slack for the reader. Example: a 150 × 100
                                    ' thumbnail needs 60,000 pixel bytes.
                                    Dim data(myItem.ThumbnailWidth * myItem.ThumbnailHeight * 4 - 1 + PBYLib.buffer_size + PBYLib.buffer_size) As Byte
                                    PBYLib.ReadAllBytesFromStream(xdeflateStream, data)
                                    xdeflateStream.Close()
                                    xmemoryStream.Close()
                                    ' No palette is needed for Bgra32; the stride is four bytes
                                    ' per pixel.
                                    Icons.IconSource = BitmapSource.Create(myItem.ThumbnailWidth, myItem.ThumbnailHeight, 0, 0, PixelFormats.Bgra32, Nothing, data, myItem.ThumbnailWidth * 4)
                                    Icons.IconFileName = fi.FullName
                                    Icons.LibIndex = count
                                Else
                                    Dim memoryStream = New IO.MemoryStream()
                                    memoryStream.Write(myItem.Image, 0, myItem.Image.Length)
                                    memoryStream.Position = 0
                                    Dim deflateStream = New IO.Compression.DeflateStream(memoryStream, IO.Compression.CompressionMode.Decompress)
                                    Dim data(myItem.Width * myItem.Height * 4 - 1 + PBYLib.buffer_size + PBYLib.buffer_size) As Byte
                                    PBYLib.ReadAllBytesFromStream(deflateStream, data)
                                    deflateStream.Close()
                                    memoryStream.Close()
                                    Icons.IconSource = BitmapSource.Create(myItem.Width, myItem.Height, 0, 0, PixelFormats.Bgra32, Nothing, data, myItem.Width * 4)
                                    ' -1: the full sticker image is already in IconSource, so
                                    ' picking it needs no reload.
                                    Icons.LibIndex = -1
                                End If
                                Select Case CultureString
                                    Case "chs"
                                        Icons.IconTitle = myItem.CHSName
                                    Case "cht"
                                        Icons.IconTitle = myItem.CHTName
                                    Case "fr"
                                        Icons.IconTitle = myItem.frName
                                    Case "ko"
                                        Icons.IconTitle = myItem.koName
                                    Case "ja"
                                        Icons.IconTitle = myItem.jaName
                                    Case "es"
                                        Icons.IconTitle = myItem.esName
                                    Case Else
                                        Icons.IconTitle = myItem.ItemDefaultName
                                End Select
                                ' A missing or blank localized name falls back to the default
                                ' name, so no entry shows an empty title.
                                If Icons.IconTitle = Nothing Then
                                    Icons.IconTitle = myItem.ItemDefaultName
                                ElseIf Icons.IconTitle.Trim = "" Then
                                    Icons.IconTitle = myItem.ItemDefaultName
                                End If
                                If myItem.IsFrame Then
                                    myFrameLib.Add(Icons)
                                Else
                                    myIconLib.Add(Icons)
                                End If

                            Catch ex As Exception

                            End Try
                            count += 1
                        Next
                    End If
                Catch ex As Exception

                End Try

            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds the PNG frames named fr_*.png and fr-*.png from the Pictures subfolder, each as a
    ''' 150-pixel-wide thumbnail with LibIndex -2; any error ends the scan silently.
    ''' </summary>
    Private Sub LoadFrames()

        Try
            ' The folder is a fixed subfolder of the user's Pictures directory; if it is missing,
            ' GetFiles throws and the catch below ends the scan.
            Dim di As New DirectoryInfo(System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyPictures, "Photo-Bonny"))
            For Each fi As FileInfo In di.GetFiles("fr_*.png")
                Dim frame As New IconsLib
                frame.IconFileName = fi.FullName
                Dim tmp As BitmapImage
                ' The title drops the 3-character prefix and the 4-character extension:
                ' fr_Gold.png has 11 characters, so Mid(name, 4, 4) gives Gold.
                frame.IconTitle = Mid(fi.Name, 4, fi.Name.Length - 7)
                tmp = New BitmapImage
                tmp.BeginInit()
                tmp.UriSource = New System.Uri(fi.FullName, System.UriKind.Absolute)
                ' Decoding only 150 pixels wide keeps the thumbnail small; the full file is loaded
                ' again when the frame is picked.
                tmp.DecodePixelWidth = 150
                tmp.EndInit()
                frame.LibIndex = -2
                frame.IconSource = tmp
                myFrameLib.Add(frame)
            Next
            For Each fi As FileInfo In di.GetFiles("fr-*.png")
                Dim frame As New IconsLib
                frame.IconFileName = fi.FullName
                Dim tmp As BitmapImage
                frame.IconTitle = Mid(fi.Name, 4, fi.Name.Length - 7)
                tmp = New BitmapImage
                tmp.BeginInit()
                tmp.UriSource = New System.Uri(fi.FullName, System.UriKind.Absolute)
                tmp.DecodePixelWidth = 150
                tmp.EndInit()
                frame.LibIndex = -2
                frame.IconSource = tmp
                myFrameLib.Add(frame)
            Next

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Clearing the selection makes ListBox_Frame_SelectionChanged remove the frame overlay.
    ''' </summary>
    Private Sub Button_FrameDel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button_FrameDel.Click
        ListBox_Frame.SelectedIndex = -1
    End Sub
    Private Sub ListBox_Frame_PreviewMouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles ListBox_Frame.PreviewMouseWheel
        ' The wheel over the frame list resizes thumbnails instead of scrolling; one notch (Delta
        ' 120) moves the slider by 6, and the slider's own range clamps the result.
        Slider_Frame.Value = Slider_Frame.Value + e.Delta * 0.05
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Scans every PNG in the Pictures subfolder: names starting with fr_ in any case become
    ''' frames, all others become stickers loaded at full size. A missing folder or any file that
    ''' fails to load ends the whole scan through the outer catch.
    ''' </summary>
    Private Sub LoadIcons()

        Try
            Dim di As New DirectoryInfo(System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyPictures, "Photo-Bonny"))
            For Each fi As FileInfo In di.GetFiles("*.png")

                ' Only the fr_ prefix marks a frame here; an fr- name becomes a sticker.
                If Mid(fi.Name, 1, 3).ToLower = "fr_" Then
                    Dim frame As New IconsLib
                    frame.IconFileName = fi.FullName
                    Dim tmp As BitmapImage
                    frame.IconTitle = Mid(fi.Name, 4, fi.Name.Length - 7)
                    tmp = New BitmapImage
                    tmp.BeginInit()
                    tmp.UriSource = New System.Uri(fi.FullName, System.UriKind.Absolute)
                    tmp.DecodePixelWidth = 150
                    tmp.EndInit()
                    frame.LibIndex = -2
                    frame.IconSource = tmp
                    myFrameLib.Add(frame)
                Else
                    Dim frame As New IconsLib
                    frame.IconFileName = fi.FullName
                    ' The sticker title is the file name without its last four characters, for
                    ' example Star.png gives Star.
                    frame.IconTitle = Mid(fi.Name, 1, fi.Name.Length - 4)
                    frame.IconSource = New BitmapImage(New System.Uri(fi.FullName, System.UriKind.Absolute))
                    myIconLib.Add(frame)
                End If

            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The add button is enabled only while a sticker is selected.
    ''' </summary>
    Private Sub ListBox_Icons_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ListBox_Icons.SelectionChanged
        If ListBox_Icons.SelectedItems.Count < 1 Then
            Button_IconAdd.IsEnabled = False
        Else
            Button_IconAdd.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Pressing on empty window space drags the window; DragMove throws when the left button is no
    ''' longer down, and that is ignored.
    ''' </summary>
    Private Sub Window_Main_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        Try
            Me.DragMove()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Marking these presses handled stops them from bubbling to the window, so pressing inside the
    ''' panels does not start a window drag.
    ''' </summary>
    Private Sub Grid_Frames_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Grid_Frames.MouseLeftButtonDown
        e.Handled = True
    End Sub

    Private Sub Grid_Icons_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Grid_Icons.MouseLeftButtonDown
        e.Handled = True
    End Sub

    Private Sub Grid_Tools_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Grid_Tools.MouseLeftButtonDown
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Passes the application version to UserControlTextAD once its text has loaded.
    ''' </summary>
    Private Sub OnADTextLoaded(ByVal sender As Object, ByVal args As DataTransferEventArgs)
        UserControlTextAD.OnADTextLoaded(My.Application.Info.Version.ToString)
    End Sub

    ''' <summary>
    ''' Navigation failures of the embedded page are marked handled, so they do not surface as
    ''' exceptions.
    ''' </summary>
    Private Sub Frame1_NavigationFailed(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigationFailedEventArgs) Handles Frame1.NavigationFailed
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Throttle: the page reloads at most once every 40 seconds, however many actions call this.
    ''' </summary>
    Private Sub ShowFrame()
        If LastFrameTime.AddSeconds(40) < Now Then
            ShowFrameBack()
            LastFrameTime = Now
        End If
    End Sub
    Private Sub ShowFrameBack()
        Try
            Dim Media As String
            Try
                Media = "http://www.frame-studio.example/pbyframe2.htm?L=" & System.Threading.Thread.CurrentThread.CurrentUICulture.Name
            Catch ex As Exception
                Media = "http://www.frame-studio.example/pbyframe2.htm"
            End Try
            ' On the first call, or when the frame shows another address, it navigates; if it
            ' already shows this address it refreshes.
            If Frame1.Source Is Nothing Then
                Frame1.Navigate(New Uri(Media))
            ElseIf Frame1.Source.ToString = Media Then
                Frame1.Refresh()
            Else
                Frame1.Navigate(New Uri(Media))
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ButtonAbout_click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonAbout.Click
        ' The About dialog is owned by this window and shown modally.
        Dim windowAbout As New WindowAbout(My.Application.Info.Version.ToString)
        windowAbout.Title = Me.Title
        windowAbout.Icon = Me.Icon
        windowAbout.Owner = Me
        windowAbout.ShowDialog()
        windowAbout = Nothing
    End Sub

    ''' <summary>
    ''' GetValue fills mySettingX from the settings held before the dialog opens; on Cancel that
    ''' instance is put back, so changes made in the dialog are dropped. On OK the dialog's settings
    ''' are saved, and its SetDefault flag also resets and saves the window state.
    ''' </summary>
    Private Sub ButtonSetup_click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonSetup.Click
        Dim mySettingX As New PBYFunctionClass.mySetting()
        mySettingX.GetValue(MySetting)
        Dim x As New WindowSetup
        x.mySetting = MySetting
        x.Icon = Me.Icon
        x.Owner = Me
        ' The window is dimmed while the modal dialog is open.
        Me.Opacity = 0.65
        If x.ShowDialog Then
            MySetting = x.mySetting
            MySetting.Save()
            If x.SetDefault Then
                MyState.SetDefault()
                MyState.Save()
            End If

        Else
            MySetting = mySettingX

        End If
        Me.Opacity = 1
        x = Nothing
        ShowFrame()
    End Sub
    ''' <summary>
    ''' Both open buttons share this handler; only one file can be chosen, and the dialog starts in
    ''' Pictures.
    ''' </summary>
    Private Sub ButtonOpen_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonOpen.Click, ButtonOpen_Copy.Click
        Dim myDialog As New Microsoft.Win32.OpenFileDialog
        myDialog.Title = Me.Title
        myDialog.Multiselect = False
        myDialog.RestoreDirectory = True
        myDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
        myDialog.Filter = My.Resources.UI_Text.PBY_ImageOpen_Filter & "(*.jpg;*.jpeg;*.bmp;*.png;*.tif;*.tiff;*.gif)|*.jpg;*.jpeg;*.bmp;*.png;*.tif;*.tiff;*.gif"
        myDialog.FilterIndex = 1
        If myDialog.ShowDialog(Me) Then
            OpenFileNames(myDialog.FileNames)
        End If
    End Sub

    ''' <summary>
    ''' Closes the stream left open by the previous picture, then tries each name in turn until one
    ''' opens; each name that fails before that shows an error box with the file name. The wait
    ''' cursor covers the whole attempt.
    ''' </summary>
    Private Function OpenFileNames(ByVal FileNames() As String) As Boolean
        Me.Cursor = Cursors.Wait
        Dim FileOpened As Boolean = False
        If imageStreamSource IsNot Nothing Then
            Try
                imageStreamSource.Close()
                imageStreamSource.Dispose()
            Catch ex As Exception

            End Try

        End If

        If Not (FileNames Is Nothing) Then
            If FileNames.Length > 0 Then
                For Each FileName As String In FileNames
                    Try
                        ' Double quotes are removed first, since names from the command line or a
                        ' drop may carry them.
                        If OpenFile(FileName.Replace("""", "")) Then
                            Exit For
                        Else
                            If FileOpened = False Then
                                MsgBox(My.Resources.UI_Text.PBY_FileOpenErr & FileName, MsgBoxStyle.OkOnly, Me.Title)
                            End If
                        End If
                    Catch ex As Exception
                        MsgBox(My.Resources.UI_Text.PBY_FileOpenErr & FileName, MsgBoxStyle.OkOnly, Me.Title)
                    End Try

                Next
            End If
        End If
        Me.Cursor = Nothing
        ShowFrame()
        Return FileOpened
    End Function

    ''' <summary>
    ''' Extensions accepted for opening, matched by substring against the lower-cased file
    ''' extension.
    ''' </summary>
    Public Const ImageType As String = ".jpg;.jpeg;.bmp;.png;.gif;.tif;.tiff;.wdp"
    ''' <summary>
    ''' Stream behind the current BitmapImage; it stays open after OpenFile and is closed at the
    ''' next open or when saving starts.
    ''' </summary>
    Private imageStreamSource As System.IO.FileStream
    ''' <summary>
    ''' Display rotation in degrees; set from the orientation tag, then changed in ±90 steps by the
    ''' rotate buttons, so it can go below 0 (for example -90) or past 270.
    ''' </summary>
    Private openingImageRoate As Integer = 0 '0 90 180 270
    Private openingImageFileName As String = ""
    Private openingImage As BitmapImage
    ''' <summary>
    ''' Crop as fractions of the unrotated original; Nothing means the picture is not cropped.
    ''' </summary>
    Private openingImageCrop As WindowCrop.CropSetting
    ''' <summary>
    ''' Pixel size of the picture as displayed, after rotation and crop; it drives the size slider,
    ''' the size label and the saved output size.
    ''' </summary>
    Private openingImageWidth As Integer
    Private openingImageHeight As Integer
    ''' <summary>
    ''' Stickers placed on the picture, bound to ListBox_ImageIcon; their positions are in that list
    ''' box's layout units.
    ''' </summary>
    Private ImageIconList As New ObservableCollection(Of ControlImageIcon.Item)
    ''' <summary>
    ''' Checks that the file exists and has a listed extension, reads metadata through a first
    ''' stream, then decodes from a second stream that stays open. On success it resets rotation,
    ''' stickers, ink, crop and both picker selections, enables the tools and sets the size slider
    ''' to original size. A file with zero width returns False before the display changes.
    ''' </summary>
    Private Function OpenFile(ByVal FileName As String) As Boolean
        Dim lFi As New FileInfo(FileName)
        Dim OpenOk As Boolean = False
        If lFi.Exists AndAlso lFi.Extension.Length > 0 AndAlso ImageType.Contains(lFi.Extension.ToLower) Then
            imageStreamSource = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' The BitmapFrame is used only to read metadata; its stream is closed right after.
            Dim bitmapFrame As BitmapFrame = BitmapFrame.Create(imageStreamSource)
            Dim meta As BitmapMetadata = bitmapFrame.Metadata
            imageStreamSource.Close()
            imageStreamSource.Dispose()
            imageStreamSource = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim theImage As New BitmapImage
            theImage.BeginInit()
            theImage.StreamSource = imageStreamSource
            theImage.EndInit()
            If theImage.Width = 0 Then
                Return False
            End If

            openingImageRoate = 0

            Try
                ' Orientation value (tag 274) from the JPEG APP1 IFD: 3 gives 180°, 6 gives 90°, 8
                ' gives -90°. Every other value keeps 0, and so does a file without the tag,
                ' because the query either returns Nothing (CShort gives 0) or throws into the
                ' catch.
                Select Case CShort(meta.GetQuery("/app1/ifd/{ushort=274}"))
                    Case 0
                    Case 1
                    Case 2
                    Case 3
                        openingImageRoate = 180
                    Case 4
                    Case 5
                    Case 6
                        openingImageRoate = 90
                    Case 7
                    Case 8
                        openingImageRoate = -90
                End Select
            Catch ex As Exception
                openingImageRoate = 0
            End Try
            ' The source is cleared before the rotation is applied and set again after the old
            ' overlays are reset.
            Image1.Source = Nothing
            ImageRoate(openingImageRoate)


            openingImage = theImage
            ' A new picture starts with no stickers and no ink.
            ImageIconList.Clear()

            ButtonOpen_Copy.Visibility = Visibility.Collapsed

            InkCanvas1.Strokes.Clear()
            InkCanvas1.Visibility = Visibility.Collapsed
            Image_Ink.Visibility = Visibility.Collapsed
            Button_Pencil_Done.Visibility = Visibility.Collapsed
            Button_Pencil_Clear.Visibility = Visibility.Collapsed

            Image1.Source = openingImage

            openingImageCrop = Nothing
            ListBox_Frame.IsEnabled = True
            ListBox_Frame.SelectedIndex = -1
            ListBox_Icons.IsEnabled = True
            ListBox_Icons.SelectedIndex = -1
            Grid_Tools.IsEnabled = True
            StackPanel_Pencil.IsEnabled = True
            ButtonSave.IsEnabled = True
            ' The display size swaps for quarter turns; for example 4000 × 3000 with a 90° tag
            ' becomes 3000 × 4000.
            If openingImageRoate Mod 180 = 0 Then
                openingImageWidth = theImage.PixelWidth
                openingImageHeight = theImage.PixelHeight
            Else
                openingImageWidth = theImage.PixelHeight
                openingImageHeight = theImage.PixelWidth
            End If
            ' The slider range is rebuilt for the new size, then set to its maximum, which stands
            ' for original size.
            RefreshTrackBarSize()
            Slider_ImageSize.Value = Slider_ImageSize.Maximum


            openingImageFileName = FileName
            ' Called now and again from Image1_SizeChanged once layout gives Image1 its new size.
            SetImage_frameSize()
            ImageArea.Visibility = Windows.Visibility.Visible
            OpenOk = True
        End If

        Return OpenOk
    End Function

    ''' <summary>
    ''' With Quick, the default and the only form used in this class, the angle is applied at once
    ''' as a LayoutTransform; Image1's layout box turns with it, and the resulting SizeChanged
    ''' resizes the overlays. The other path animates the angle over one second.
    ''' </summary>
    Private Sub ImageRoate(ByVal Angle As Double, Optional ByVal Quick As Boolean = True) 'Angle 90的倍数

        If Quick Then
            Image1.LayoutTransform = New RotateTransform(Angle)
        Else
            Dim myStoryboard As New System.Windows.Media.Animation.Storyboard
            Dim myDoubleAnimation As New System.Windows.Media.Animation.DoubleAnimation
            myDoubleAnimation.IsAdditive = False
            myDoubleAnimation.IsCumulative = False
            myDoubleAnimation.To = Angle
            If Quick Then
                myDoubleAnimation.Duration = New Duration(TimeSpan.FromMilliseconds(1))
            Else
                myDoubleAnimation.Duration = New Duration(TimeSpan.FromMilliseconds(1000))
            End If

            Storyboard.SetTargetName(myDoubleAnimation, "Image1")
            Storyboard.SetTargetProperty(myDoubleAnimation, New PropertyPath("(FrameworkElement.LayoutTransform).(RotateTransform.Angle)"))
            myStoryboard.Children.Add(myDoubleAnimation)
            myStoryboard.Begin(Image1)
        End If
    End Sub

    ''' <summary>
    ''' Swaps the displayed size, turns the picture 90° counter-clockwise, resizes the overlays and
    ''' refreshes the size label, which depends on the swapped size. Stickers keep their list-box
    ''' coordinates.
    ''' </summary>
    Private Sub ButtonRoateL_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonRoateL.Click
        Dim W As Integer = openingImageHeight
        openingImageHeight = openingImageWidth
        openingImageWidth = W
        openingImageRoate += -90
        ImageRoate(openingImageRoate)
        SetImage_frameSize()
        Slider_ImageSize_ValueChanged(Nothing, Nothing)
        ShowFrame()
    End Sub

    ''' <summary>
    ''' The overlays (frame, ink bitmap, ink canvas, sticker list) are not rotated, so they must
    ''' match Image1's box after rotation. ActualWidth and ActualHeight are measured before the
    ''' LayoutTransform, so they are swapped for quarter turns. Mod 180 also works for negative
    ''' angles: -90 Mod 180 = -90 swaps, -180 Mod 180 = 0 does not.
    ''' </summary>
    Private Sub SetImage_frameSize()
        If openingImageRoate Mod 180 = 0 Then
            Image_frame.Width = Image1.ActualWidth
            Image_frame.Height = Image1.ActualHeight
            Image_Ink.Width = Image1.ActualWidth
            Image_Ink.Height = Image1.ActualHeight
            ListBox_ImageIcon.Height = Me.Image1.ActualHeight
            ListBox_ImageIcon.Width = Me.Image1.ActualWidth
            InkCanvas1.Width = Me.Image1.ActualWidth
            InkCanvas1.Height = Me.Image1.ActualHeight
        Else
            Image_Ink.Width = Image1.ActualHeight
            Image_Ink.Height = Image1.ActualWidth
            Image_frame.Width = Image1.ActualHeight
            Image_frame.Height = Image1.ActualWidth
            ListBox_ImageIcon.Width = Me.Image1.ActualHeight
            ListBox_ImageIcon.Height = Me.Image1.ActualWidth
            InkCanvas1.Width = Me.Image1.ActualHeight
            InkCanvas1.Height = Me.Image1.ActualWidth
        End If
    End Sub
    Private Sub Image1_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventArgs) Handles Image1.SizeChanged
        SetImage_frameSize()
    End Sub

    ''' <summary>
    ''' Same as the left turn, but +90°, clockwise.
    ''' </summary>
    Private Sub ButtonRoateR_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonRoateR.Click
        Dim W As Integer = openingImageHeight
        openingImageHeight = openingImageWidth
        openingImageWidth = W
        openingImageRoate += 90
        ImageRoate(openingImageRoate)
        SetImage_frameSize()
        Slider_ImageSize_ValueChanged(Nothing, Nothing)
        ShowFrame()
    End Sub
    ''' <summary>
    ''' Width divided by height of the chosen frame, or 0 when there is none; handed to the crop
    ''' dialog.
    ''' </summary>
    Private Frame_W_H_Raio As Double = 0
    ''' <summary>
    ''' Shows the chosen frame at full resolution over the picture, chosen by LibIndex: 0 or more
    ''' decodes the library item again from its file, -1 uses the stored image, -2 loads the whole
    ''' PNG file. Any failure clears both the frame and the ratio.
    ''' </summary>
    Private Sub ListBox_Frame_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles ListBox_Frame.SelectionChanged
        If ListBox_Frame.SelectedItems.Count < 1 Then
            Button_FrameDel.IsEnabled = False
            Image_frame.Source = Nothing
            Frame_W_H_Raio = 0
        Else
            Button_FrameDel.IsEnabled = True
            Try
                Dim tmpFrame As IconsLib = CType(ListBox_Frame.SelectedValue, IconsLib)
                If tmpFrame.LibIndex > -1 Then
                    Dim thePBYLib As New PBYLib
                    thePBYLib.Load(tmpFrame.IconFileName)
                    ' An index past the end of the reloaded library exits the Try and leaves the
                    ' overlay as it was.
                    If thePBYLib.Items.Length <= tmpFrame.LibIndex Then Exit Try
                    Dim memoryStream = New IO.MemoryStream()
                    memoryStream.Write(thePBYLib.Items(tmpFrame.LibIndex).Image, 0, thePBYLib.Items(tmpFrame.LibIndex).Image.Length)
                    memoryStream.Position = 0
                    Dim deflateStream = New IO.Compression.DeflateStream(memoryStream, IO.Compression.CompressionMode.Decompress)
                    Dim data(thePBYLib.Items(tmpFrame.LibIndex).Width * thePBYLib.Items(tmpFrame.LibIndex).Height * 4 - 1 + PBYLib.buffer_size + PBYLib.buffer_size) As Byte
                    PBYLib.ReadAllBytesFromStream(deflateStream, data)
                    deflateStream.Close()
                    memoryStream.Close()
                    Dim x As BitmapSource = BitmapSource.Create(thePBYLib.Items(tmpFrame.LibIndex).Width, thePBYLib.Items(tmpFrame.LibIndex).Height, 0, 0, PixelFormats.Bgra32, Nothing, data, thePBYLib.Items(tmpFrame.LibIndex).Width * 4)
                    Image_frame.Source = x
                    Frame_W_H_Raio = x.PixelWidth / x.PixelHeight
                ElseIf tmpFrame.LibIndex = -1 Then
                    Image_frame.Source = tmpFrame.IconSource
                    Frame_W_H_Raio = tmpFrame.IconSource.PixelWidth / tmpFrame.IconSource.PixelHeight
                Else
                    Image_frame.Source = New BitmapImage(New System.Uri(tmpFrame.IconFileName, System.UriKind.Absolute))
                    ' The ratio taken from the 150-pixel thumbnail equals the file's ratio, since
                    ' only the decode width was fixed.
                    Frame_W_H_Raio = tmpFrame.IconSource.PixelWidth / tmpFrame.IconSource.PixelHeight
                End If
            Catch ex As Exception
                Image_frame.Source = Nothing
                Frame_W_H_Raio = 0
            End Try
        End If
        ShowFrame()
    End Sub

    Private Sub BottonViewer_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BottonViewer.Click
        Try
            ' Opens the current file in the viewer program beside this executable; the path is
            ' quoted so spaces survive, and launch errors are ignored.
            Process.Start(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Photo-Bonny2Viewer.exe"), """" & openingImageFileName & """")
        Catch ex As Exception

        End Try
    End Sub
    Private Sub Button_IconAdd_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button_IconAdd.Click
        AddSelectedIcon()
    End Sub

    Private Sub ListBox_Icons_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ListBox_Icons.PreviewMouseDoubleClick
        AddSelectedIcon()
    End Sub

    ''' <summary>
    ''' Adds the selected sticker at the top-left corner, 100 × 100 units and unrotated. An open pen
    ''' session is closed first so its strokes are baked into the ink image.
    ''' </summary>
    Private Sub AddSelectedIcon()
        If ListBox_Icons.SelectedIndex > -1 Then
            If Button_Pencil_Done.Visibility = Windows.Visibility.Visible Then
                Button_Pencil_Done_Click(Nothing, Nothing)
            End If
            Try
                Dim MyIcon As IconsLib = CType(ListBox_Icons.SelectedValue, IconsLib)
                Dim imagesource As ControlImageIcon.Item = New ControlImageIcon.Item
                imagesource.Left = 0
                imagesource.Top = 0
                imagesource.Width = 100
                imagesource.Height = 100
                imagesource.Roate = 0
                imagesource.IconSource = MyIcon.IconSource
                ImageIconList.Add(imagesource)
            Catch ex As Exception

            End Try
        End If
        ShowFrame()
    End Sub

    Private Sub Button_IconDel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button_IconDel.Click
        DelSelectedIcon()
    End Sub

    Private Sub ListBox_ImageIcon_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles ListBox_ImageIcon.KeyDown
        ' Delete and Backspace both remove the selected placed sticker.
        If e.Key = Key.Delete Or e.Key = Key.Back Then
            DelSelectedIcon()
        End If
    End Sub
    ''' <summary>
    ''' Removing the item from ImageIconList drops it from the bound overlay list.
    ''' </summary>
    Private Sub DelSelectedIcon()
        If ListBox_ImageIcon.SelectedIndex > -1 Then
            Try
                ImageIconList.RemoveAt(ListBox_ImageIcon.SelectedIndex)
            Catch ex As Exception

            End Try
        End If
        ShowFrame()
    End Sub

    Private Sub ListBox_ImageIcon_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ListBox_ImageIcon.MouseDown
        ' A press that bubbles up to the list clears the selection, which disables the delete
        ' button through SelectionChanged.
        ListBox_ImageIcon.SelectedIndex = -1
        e.Handled = True
    End Sub

    Private Sub ListBox_ImageIcon_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ListBox_ImageIcon.SelectionChanged
        If ListBox_ImageIcon.SelectedIndex < 0 Then
            Button_IconDel.IsEnabled = False
        Else
            Button_IconDel.IsEnabled = True
        End If

    End Sub


    ''' <summary>
    ''' Closes any pen session, then starts a copy drag carrying the IconsLib item;
    ''' ListBox_ImageIcon_Drop centres it on the drop point.
    ''' </summary>
    Private Sub ListBox_Icons_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ListBox_Icons.MouseLeftButtonDown
        If e.LeftButton = MouseButtonState.Pressed AndAlso ListBox_Icons.SelectedIndex > -1 Then
            Dim iconLib As IconsLib = CType(ListBox_Icons.SelectedValue, IconsLib)
            If iconLib Is Nothing Then Exit Sub
            If Button_Pencil_Done.Visibility = Windows.Visibility.Visible Then
                Button_Pencil_Done_Click(Nothing, Nothing)
            End If
            DragDrop.DoDragDrop(ListBox_Icons, iconLib, DragDropEffects.Copy)
        End If
    End Sub

    ''' <summary>
    ''' Accepts sticker items and bitmaps as a copy; any other data keeps the default effect.
    ''' </summary>
    Private Sub ListBox_ImageIcon_DragEnter(sender As System.Object, e As System.Windows.DragEventArgs)
        If e.Data.GetDataPresent(GetType(IconsLib)) Then
            e.Effects = DragDropEffects.Copy
            e.Handled = True
        ElseIf e.Data.GetDataPresent(GetType(BitmapSource)) Then
            e.Effects = DragDropEffects.Copy
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Handles three payloads: an IconsLib from the sticker list, centred on the pointer, or a
    ''' BitmapImage or CachedBitmap from a thumbnail drag, placed at pointer minus 101 to match the
    ''' preview drawn by UpdateMyMousePosition. Example: a drop at (300, 200) gives Left 250 and Top
    ''' 150 for an IconsLib, and Left 199 and Top 99 for a bitmap. Payloads are matched by concrete
    ''' type, so a bitmap of any other type adds nothing.
    ''' </summary>
    Private Sub ListBox_ImageIcon_Drop(sender As System.Object, e As System.Windows.DragEventArgs) Handles ListBox_ImageIcon.Drop, Image_Ink.Drop
        If e.Data.GetDataPresent(GetType(IconsLib)) Then
            e.Handled = True
            Dim Icon As IconsLib = CType(e.Data.GetData(GetType(IconsLib)), IconsLib)
            Dim ImageICon As ControlImageIcon.Item = New ControlImageIcon.Item
            Dim p As Point = e.GetPosition(Me.ListBox_ImageIcon)
            ImageICon.Left = p.X - 50
            ImageICon.Top = p.Y - 50
            ImageICon.Width = 100
            ImageICon.Height = 100
            ImageICon.Roate = 0
            ImageICon.IconSource = Icon.IconSource
            ImageIconList.Add(ImageICon)
        ElseIf e.Data.GetDataPresent(GetType(BitmapImage)) Then
            e.Handled = True
            Dim Image As BitmapImage = CType(e.Data.GetData(GetType(BitmapImage)), BitmapImage)
            Dim ImageICon As ControlImageIcon.Item = New ControlImageIcon.Item
            Dim p As Point = e.GetPosition(Me.ListBox_ImageIcon)
            ImageICon.Left = p.X - 100 - 1
            ImageICon.Top = p.Y - 100 - 1
            ImageICon.Width = 100
            ImageICon.Height = 100
            ImageICon.Roate = 0
            ImageICon.IconSource = Image
            ImageIconList.Add(ImageICon)
        ElseIf e.Data.GetDataPresent(GetType(CachedBitmap)) Then
            e.Handled = True
            Dim Image As BitmapSource = CType(e.Data.GetData(GetType(CachedBitmap)), BitmapSource)
            Dim ImageICon As ControlImageIcon.Item = New ControlImageIcon.Item
            Dim p As Point = e.GetPosition(Me.ListBox_ImageIcon)
            ImageICon.Left = p.X - 100 - 1
            ImageICon.Top = p.Y - 100 - 1
            ImageICon.Width = 100
            ImageICon.Height = 100
            ImageICon.Roate = 0
            ImageICon.IconSource = Image
            ImageIconList.Add(ImageICon)
        End If
        ' The drag preview is hidden whatever was dropped.
        HidenMyMouse()
        ShowFrame()
    End Sub

    ''' <summary>
    ''' Attached to thumbnails in ListBox_Frame and ListBox_Icons, so dragging a frame or sticker
    ''' thumbnail onto the picture adds it as a sticker. Any open pen session is finished first.
    ''' </summary>
    Private Sub IconListMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Pressed Then
            Try
                Dim MyImage As Image = CType(sender, Image)
                If MyImage.Source Is Nothing Then Exit Sub
                Dim MyImageSource As BitmapSource = CType(MyImage.Source, BitmapSource)
                If Button_Pencil_Done.Visibility = Windows.Visibility.Visible Then
                    Button_Pencil_Done_Click(Nothing, Nothing)
                End If
                ' The preview is a 100 × 100 box painted with the thumbnail; DoDragDrop blocks
                ' until the drag ends, and the preview is hidden after that.
                GetNewMyMouse(sender, 100, 100)
                DragDrop.DoDragDrop(ListBox_Icons, MyImageSource, DragDropEffects.Copy)
                HidenMyMouse()
            Catch ex As Exception

            End Try

        End If
    End Sub

    Private Sub ButtonMoreFrame_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonMoreIcon.Click, ButtonMoreFrame.Click
        Try
            ' Both "more" buttons read the address from the XML element in ButtonMoreFrame's Tag;
            ' only text starting with http is launched, and any error, such as a missing Tag, is
            ' ignored.
            Dim Media As String = CType(ButtonMoreFrame.Tag, XmlElement).InnerText
            If Microsoft.VisualBasic.Left(Media, 4).ToLower = "http" Then
                Process.Start(Media)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ListBox_ImageIcon_DragOver(sender As System.Object, e As System.Windows.DragEventArgs) Handles ListBox_ImageIcon.DragOver, Image_Ink.DragOver, ListBox_Icons.DragOver
        ' The preview is shown and moved only for bitmap drags; drags from the sticker list carry
        ' an IconsLib and get no preview.
        If e.Data.GetDataPresent(GetType(BitmapImage)) Or e.Data.GetDataPresent(GetType(CachedBitmap)) Then
            ShowMyMouse()
            UpdateMyMousePosition(e.GetPosition(Me.Canvas_mouse))
        End If

    End Sub

    Private Sub ListBox_Icons_DragLeave(sender As System.Object, e As System.Windows.DragEventArgs) Handles ListBox_Icons.DragLeave, Image_Ink.DragLeave, ListBox_ImageIcon.DragLeave
        ' Leaving any drop area hides the preview.
        HidenMyMouse()
    End Sub
    Private Sub ShowMyMouse()
        MyMouse.Visibility = Windows.Visibility.Visible
    End Sub
    Private Sub HidenMyMouse()
        MyMouse.Visibility = Windows.Visibility.Hidden
    End Sub
    ''' <summary>
    ''' Paints the preview with a VisualBrush of the given element, so it mirrors that element's
    ''' current look, then places it at the pointer.
    ''' </summary>
    Private Sub GetNewMyMouse(ByVal visual As Visual, ByVal Width As Double, ByVal Height As Double)
        Dim visualBrush As New VisualBrush
        visualBrush.Visual = visual
        Me.MyMouse.Background = visualBrush
        MyMouse.Width = Width
        MyMouse.Height = Height
        UpdateMyMousePosition(Mouse.GetPosition(Me.Canvas_mouse))
        ShowMyMouse()
    End Sub
    Private Sub UpdateMyMousePosition(ByVal p As Point)
        If MyMouse.Visibility = Windows.Visibility.Visible Then
            ' The preview's corner sits 101 units up and left of the pointer, so a 100-unit box
            ' ends just above and left of it; the drop handler uses the same offset.
            Canvas.SetLeft(MyMouse, p.X - 101)
            Canvas.SetTop(MyMouse, p.Y - 101)
        End If
    End Sub


    ''' <summary>
    ''' The preview can lie under the pointer, so drag-over on the preview itself also moves it.
    ''' </summary>
    Private Sub MyMouse_PreviewDragOver(sender As System.Object, e As System.Windows.DragEventArgs) Handles MyMouse.PreviewDragOver
        UpdateMyMousePosition(e.GetPosition(Me.Canvas_mouse))
    End Sub

    Private Sub WindowMain_DragEnter(sender As System.Object, e As System.Windows.DragEventArgs) Handles Me.DragEnter

        ' Offers a copy when any dropped file has a listed extension; WindowMain_Drop then tries
        ' the files in order.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim breadyDrop As Boolean = False
            Dim myFiles() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
            For X As Int32 = 0 To myFiles.Length - 1
                Dim fi As New FileInfo(myFiles(X))
                If ImageType.Contains(fi.Extension.ToLower) Then
                    breadyDrop = True
                    Exit For
                End If
            Next
            If breadyDrop Then
                e.Effects = DragDropEffects.Copy
            Else
                e.Effects = DragDropEffects.None
            End If
        End If
    End Sub


    Private Sub WindowMain_Drop(sender As System.Object, e As System.Windows.DragEventArgs) Handles Me.Drop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim myFiles() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
            ' Dropped files go through the same path as files chosen in the open dialog.
            OpenFileNames(myFiles)
        End If
    End Sub

    ''' <summary>
    ''' The crop dialog gets the original picture, the rotation, the current frame with its ratio
    ''' and the previous crop. On OK, DoCrop applies the new crop to the original, so crops replace
    ''' each other rather than stack, and the size slider range is rebuilt.
    ''' </summary>
    Private Sub ButtonCrop_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonCrop.Click
        Dim myCrop As New WindowCrop
        myCrop.Icon = Me.Icon
        myCrop.Title = Me.Title
        myCrop.Owner = Me

        myCrop.Image1.Source = openingImage
        myCrop.ImageRoate = openingImageRoate
        myCrop.Image_frame.Source = Me.Image_frame.Source
        myCrop.Frame_W_H_Raio = Me.Frame_W_H_Raio
        myCrop.CheckBox_ShowFrame.IsChecked = MyState.ShowFrameOnCrop
        myCrop.myCropSetting = openingImageCrop
        If myCrop.ShowDialog Then
            openingImageCrop = myCrop.myCropSetting
            MyState.ShowFrameOnCrop = CBool(myCrop.CheckBox_ShowFrame.IsChecked)
            Image1.Source = DoCrop()
            RefreshTrackBarSize()

        Else
            Me.Cursor = Nothing
        End If
        myCrop = Nothing
        ShowFrame()
    End Sub

    ''' <summary>
    ''' Returns the original picture or a CroppedBitmap of it, and updates the displayed size. Crop
    ''' fractions apply to the unrotated original: for 4000 × 3000 with Left 0.1, Top 0.2, Width 0.5
    ''' and Height 0.5 the rectangle is 400, 600, 2000 × 1500, and a quarter turn makes the
    ''' displayed size 1500 × 2000.
    ''' </summary>
    Private Function DoCrop() As ImageSource
        If openingImageCrop Is Nothing Then
            If openingImageRoate Mod 180 = 0 Then
                openingImageWidth = openingImage.PixelWidth
                openingImageHeight = openingImage.PixelHeight
            Else
                openingImageWidth = openingImage.PixelHeight
                openingImageHeight = openingImage.PixelWidth
            End If
            Return openingImage
        End If

        Dim X As Double = openingImage.PixelWidth * openingImageCrop.Left
        Dim Y As Double = openingImage.PixelHeight * openingImageCrop.Top
        Dim W As Double = openingImage.PixelWidth * openingImageCrop.Width
        Dim H As Double = openingImage.PixelHeight * openingImageCrop.Height
        ' Visual Basic converts the Double values to the Integer fields of Int32Rect with its
        ' usual rounding.
        Dim CroppedBMP = New CroppedBitmap(openingImage, New Int32Rect(X, Y, W, H))
        If openingImageRoate Mod 180 = 0 Then
            openingImageHeight = H
            openingImageWidth = W
        Else
            openingImageHeight = W
            openingImageWidth = H
        End If
        Return CroppedBMP
    End Function


    ''' <summary>
    ''' The pen size buttons set the width and height of the shared drawing attributes.
    ''' </summary>
    Private Sub _18_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles _18.Checked
        inkDA.Height = 18
        inkDA.Width = 18
    End Sub

    Private Sub _22_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles _22.Checked
        inkDA.Height = 22
        inkDA.Width = 22
    End Sub

    Private Sub _14_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles _14.Checked
        inkDA.Height = 14
        inkDA.Width = 14
    End Sub

    Private Sub _9_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles _9.Checked
        inkDA.Height = 9
        inkDA.Width = 9
    End Sub

    Private Sub _6_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles _6.Checked
        inkDA.Height = 6
        inkDA.Width = 6
    End Sub

    Private Sub _3_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles _3.Checked
        inkDA.Height = 3
        inkDA.Width = 3
    End Sub
    ''' <summary>
    ''' Shared pen attributes: the size and colour handlers change them and ShowInk hands them to
    ''' the canvas. The field is declared without a type, so its members are resolved at run time.
    ''' </summary>
    Private inkDA = New DrawingAttributes

    ''' <summary>
    ''' Enters drawing mode: the baked ink image is hidden and the live canvas, with the strokes it
    ''' kept, is shown for more drawing.
    ''' </summary>
    Private Sub ShowInk()
        inkDA.FitToCurve = True
        Image_Ink.Visibility = Windows.Visibility.Collapsed

        InkCanvas1.DefaultDrawingAttributes = inkDA
        InkCanvas1.EditingMode = InkCanvasEditingMode.Ink
        InkCanvas1.Visibility = Windows.Visibility.Visible
        Button_Pencil_Done.Visibility = Windows.Visibility.Visible
        ShowFrame()
    End Sub

    Private Sub RB_Erase_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RB_Erase.Checked
        Me.InkCanvas1.EditingMode = InkCanvasEditingMode.EraseByPoint
    End Sub

    ''' <summary>
    ''' Clicking the eraser also opens the canvas, so erasing works after the pen session was
    ''' closed.
    ''' </summary>
    Private Sub RB_Erase_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RB_Erase.Click
        Image_Ink.Visibility = Windows.Visibility.Collapsed
        InkCanvas1.Visibility = Windows.Visibility.Visible
        Button_Pencil_Done.Visibility = Windows.Visibility.Visible
        Me.InkCanvas1.EditingMode = InkCanvasEditingMode.EraseByPoint
        ShowFrame()
    End Sub

    ''' <summary>
    ''' Every colour button carries its colour as a solid Background; any other brush type would
    ''' make the cast throw.
    ''' </summary>
    Private Sub RB_1_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RB_1.Checked, RB_10.Checked, RB_11.Checked, RB_2.Checked, RB_3.Checked, RB_4.Checked, RB_5.Checked, RB_6.Checked, RB_7.Checked, RB_8.Checked, RB_9.Checked
        inkDA.color = CType(CType(sender, RadioButton).Background, SolidColorBrush).Color
    End Sub

    ''' <summary>
    ''' A click on any colour or size button opens the pen session.
    ''' </summary>
    Private Sub RB_1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RB_1.Click, RB_10.Click, RB_11.Click, RB_2.Click, RB_3.Click, RB_4.Click, RB_5.Click, RB_6.Click, RB_7.Click, RB_8.Click, RB_9.Click, _3.Click, _6.Click, _9.Click, _14.Click, _18.Click, _22.Click
        ShowInk()
    End Sub

    ''' <summary>
    ''' Bakes the strokes into Image_Ink and hides the canvas; the strokes stay on the canvas, so a
    ''' later pen click resumes editing, and Clear is shown only when strokes exist.
    ''' </summary>
    Private Sub Button_Pencil_Done_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button_Pencil_Done.Click
        DrawInk()
        InkCanvas1.Visibility = Windows.Visibility.Collapsed
        Button_Pencil_Done.Visibility = Windows.Visibility.Collapsed
        If InkCanvas1.Strokes.Count > 0 Then
            Button_Pencil_Clear.Visibility = Windows.Visibility.Visible
        Else
            Button_Pencil_Clear.Visibility = Windows.Visibility.Collapsed
        End If
        ShowFrame()
    End Sub
    ''' <summary>
    ''' Discards all strokes and hides both ink layers.
    ''' </summary>
    Private Sub Button_Pencil_Clear_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button_Pencil_Clear.Click
        InkCanvas1.Strokes.Clear()
        InkCanvas1.Visibility = Windows.Visibility.Collapsed
        Button_Pencil_Done.Visibility = Windows.Visibility.Collapsed
        Button_Pencil_Clear.Visibility = Windows.Visibility.Collapsed
        Image_Ink.Visibility = Windows.Visibility.Collapsed
        ShowFrame()

    End Sub
    ''' <summary>
    ''' Renders the canvas at its layout size into a bitmap that replaces the canvas on screen and
    ''' is later scaled into the saved picture.
    ''' </summary>
    Private Sub DrawInk()
        Dim renderBitmap = New RenderTargetBitmap(InkCanvas1.Width, InkCanvas1.Height, 0, 0, PixelFormats.[Default])
        renderBitmap.Render(Me.InkCanvas1)
        Image_Ink.Source = renderBitmap
        Image_Ink.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Opens the site in the default browser with the UI culture in the query; Chinese cultures get
    ''' the root path.
    ''' </summary>
    Private Sub HomePage_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles HomePage.Click
        Try
            Dim CultureString As String = System.Threading.Thread.CurrentThread.CurrentUICulture.Name
            If CultureString.ToLower.StartsWith("zh") Then
                System.Diagnostics.Process.Start("http://www.frame-studio.example/?utm_source=PBY2&utm_medium=HomePageButton&utm_content=UI_Click&utm_campaign=PBY2&L=" & CultureString)
            Else
                System.Diagnostics.Process.Start("http://www.frame-studio.example/en/?utm_source=PBY2&utm_medium=HomePageButton&utm_content=UI_Click&utm_campaign=PBY2&L=" & CultureString)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the size label from the displayed size and the slider step: the maximum means
    ''' original size, and lower steps fit the longer side to 96, 320, 640, 800, 1280, 1600, 2560,
    ''' 3264 or 4000 pixels. Rotation handlers also call it directly with Nothing arguments.
    ''' </summary>
    Private Sub Slider_ImageSize_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double)) Handles Slider_ImageSize.ValueChanged
        Dim setX As Integer
        Dim X As Integer = openingImageWidth
        Dim Y As Integer = openingImageHeight
        Dim ResizeText As String = ""
        If Slider_ImageSize.Value = Slider_ImageSize.Maximum Then
            ResizeText = My.Resources.UI_Text.PBY_Resize_Osize
        Else
            Select Case Slider_ImageSize.Value
                Case 0
                    setX = 96
                    ResizeText = My.Resources.UI_Text.PBY_Resize_96
                Case 1
                    setX = 320
                    ResizeText = My.Resources.UI_Text.PBY_Resize_320
                Case 2
                    setX = 640
                    ResizeText = My.Resources.UI_Text.PBY_Resize_640
                Case 3
                    setX = 800
                    ResizeText = My.Resources.UI_Text.PBY_Resize_800
                Case 4
                    setX = 1280
                    ResizeText = My.Resources.UI_Text.PBY_Resize_1280
                Case 5
                    setX = 1600
                    ResizeText = My.Resources.UI_Text.PBY_Resize_1600
                Case 6
                    setX = 2560
                    ResizeText = My.Resources.UI_Text.PBY_Resize_2560
                Case 7
                    setX = 3264
                    ResizeText = My.Resources.UI_Text.PBY_Resize_3264
                Case 8
                    setX = 4000
                    ResizeText = My.Resources.UI_Text.PBY_Resize_4000
            End Select
            ' The longer side becomes setX and the other scales in proportion. Example: 3000 ×
            ' 2000 at step 2 gives 640 × CInt(426.67) = 640 × 427.
            If X > Y Then
                Y = CInt((setX / X) * Y)
                X = setX
            Else
                X = CInt((setX / Y) * X)
                Y = setX
            End If
        End If
        ResizeText &= " " & X.ToString & "x" & Y.ToString
        ' Megapixels rounded to one decimal: 1600 × 1200 gives 1,920,000 / 100,000 = 19.2, rounded
        ' to 19, times 0.1 = 1.9. At 10 or more the value is shown in the ten-million unit: 4000 ×
        ' 3000 gives 12, then CInt(12) × 0.1 = 1.2. A result of 0 adds no bracket.
        Dim Megapixels As Double = CInt(((X * Y) / 100000)) * 0.1
        If Megapixels >= 10 Then
            ResizeText &= " (" & (CInt(Megapixels) * 0.1).ToString & My.Resources.UI_Text.TenMillion & ")"
        ElseIf Megapixels > 0 Then
            ResizeText &= " (" & Megapixels.ToString & My.Resources.UI_Text.Million & ")"
        End If
        TextBlock_ResizeText.Text = ResizeText
    End Sub
    ''' <summary>
    ''' Sets the slider maximum to the number of fixed widths strictly below the longer side, so
    ''' only downsizing steps are offered and the maximum stands for original size. Example: a
    ''' longer side of 1000 is above 96, 320, 640 and 800, so T = 4; steps 0 to 3 give 96 to 800 and
    ''' step 4 is original. At 96 or less the slider is disabled.
    ''' </summary>
    Private Sub RefreshTrackBarSize()
        Dim ml As Integer
        If openingImageWidth > openingImageHeight Then
            ml = openingImageWidth
        Else
            ml = openingImageHeight
        End If
        Dim T As Integer = 1
        If ml <= 96 Then
            Slider_ImageSize.IsEnabled = False
        Else
            Slider_ImageSize.IsEnabled = True
            If ml > 320 Then
                T += 1
                If ml > 640 Then
                    T += 1
                    If ml > 800 Then
                        T += 1
                        If ml > 1280 Then
                            T += 1
                            If ml > 1600 Then
                                T += 1
                                If ml > 2560 Then
                                    T += 1
                                    If ml > 3264 Then
                                        T += 1
                                        If ml > 4000 Then
                                            T += 1
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    End If
                End If
            End If

        End If
        ' Original size stays selected if it was chosen or if the old step no longer fits;
        ' otherwise the chosen step is kept under the new maximum.
        If Slider_ImageSize.Value >= T Or Slider_ImageSize.Value = Slider_ImageSize.Maximum Then
            Slider_ImageSize.Maximum = T
            Slider_ImageSize.Value = T
        Else
            Slider_ImageSize.Maximum = T
        End If
        Slider_ImageSize_ValueChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Builds the output in a DrawingVisual in this layer order: white background, the rotated and
    ''' cropped picture, the frame stretched over the whole area, the baked ink if the pen session
    ''' is closed, every sticker, then the live ink canvas if it is still open. The result is
    ''' encoded by the chosen filter; for JPEG with metadata copying on, the file is then rewritten
    ''' with the source file's metadata.
    ''' </summary>
    Private Sub ButtonSave_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonSave.Click
        ' Releases the stream of the source file before anything is written.
        If imageStreamSource IsNot Nothing Then
            Try
                imageStreamSource.Close()
                imageStreamSource.Dispose()
            Catch ex As Exception

            End Try

        End If
        Dim myDialog As New Microsoft.Win32.SaveFileDialog
        myDialog.Title = Me.Title
        Dim CaptionFilter As String = My.Resources.UI_Text.PBY_ImageOpen_Filter
        myDialog.RestoreDirectory = True
        myDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
        ' The default name is the source name with a fixed suffix appended.
        myDialog.FileName = System.IO.Path.GetFileNameWithoutExtension(openingImageFileName) & "_PBY"
        myDialog.Filter = "JPEG" & CaptionFilter & "(*.jpg)|*.jpg|TIFF" & CaptionFilter & "(*.tif)|*.tif|PNG" & CaptionFilter & "(*.png)|*.png|BMP" & CaptionFilter & "(*.bmp)|*.bmp"
        myDialog.FilterIndex = 1
        myDialog.OverwritePrompt = True
        If myDialog.ShowDialog(Me) And myDialog.FileName <> "" Then
            Dim BaseImage As New TransformedBitmap
            BaseImage.BeginInit()
            BaseImage.Source = CType(Me.Image1.Source, BitmapSource)
            ' Image1.Source is the cropped, unrotated original; the rotation is applied here by
            ' openingImageRoate degrees.
            BaseImage.Transform = New RotateTransform(Me.openingImageRoate)
            BaseImage.EndInit()
            ' The output size starts from the displayed size and is scaled the same way as the
            ' size label, so the saved picture matches the label's numbers.
            Dim sW As Integer = openingImageWidth
            Dim sH As Integer = openingImageHeight
            If Slider_ImageSize.Value <> Slider_ImageSize.Maximum Then
                Dim setX As Integer
                Select Case Slider_ImageSize.Value
                    Case 0
                        setX = 96
                    Case 1
                        setX = 320
                    Case 2
                        setX = 640
                    Case 3
                        setX = 800
                    Case 4
                        setX = 1280
                    Case 5
                        setX = 1600
                    Case 6
                        setX = 2560
                    Case 7
                        setX = 3264
                    Case 8
                        setX = 4000
                    Case Else
                        setX = 0
                End Select
                If sW > sH Then
                    sH = CInt((setX / sW) * sH)
                    sW = setX
                Else
                    sW = CInt((setX / sH) * sW)
                    sH = setX
                End If
            End If
            Dim drawingVisual As New DrawingVisual()
            Dim drawingContext As DrawingContext = drawingVisual.RenderOpen()
            drawingContext.DrawRectangle(System.Windows.Media.Brushes.White, Nothing, New System.Windows.Rect(0, 0, sW, sH))
            drawingContext.DrawImage(BaseImage, New Rect(0, 0, sW, sH))
            ' The frame is stretched over the full output, whatever its own ratio.
            drawingContext.DrawImage(Me.Image_frame.Source, New Rect(0, 0, sW, sH))
            ' Baked ink is drawn only when the canvas is closed; an open canvas is rendered fresh
            ' after the stickers.
            If Me.Image_Ink.Visibility = Windows.Visibility.Visible And InkCanvas1.Visibility <> Windows.Visibility.Visible Then
                drawingContext.DrawImage(Me.Image_Ink.Source, New Rect(0, 0, sW, sH))
            End If

            Dim lW As Double = ListBox_ImageIcon.ActualWidth
            Dim lH As Double = Me.ListBox_ImageIcon.ActualHeight

            ' Sticker coordinates are in ListBox_ImageIcon layout units and are scaled to output
            ' pixels by sW/lW and sH/lH. For example, lW = 800, sW = 1600 and Left = 96 give (96 +
            ' 4) × 2 = 200. Each rotation pivots on the scaled centre, matching
            ' RenderTransformOrigin 0.5,0.5 in ControlImageIcon.
            For Each myIcon As ControlImageIcon.Item In ImageIconList
                Dim myImageDrawing As New ImageDrawing
                Dim Left As Double = (myIcon.Left + 4) * sW / lW
                Dim Top As Double = (myIcon.Top + 4) * sH / lH
                Dim Width As Double = (myIcon.Width - 4) * sW / lW
                Dim Height As Double = (myIcon.Height - 4) * sH / lH
                Dim myRotation As New RotateTransform(myIcon.Roate, Left + Width / 2, Top + Height / 2)

                myImageDrawing.Rect = New Rect(Left, Top, Width, Height)
                myImageDrawing.ImageSource = myIcon.IconSource
                Dim myDrawGroup As New DrawingGroup
                myDrawGroup.Children.Add(myImageDrawing)
                myDrawGroup.Transform = myRotation
                drawingContext.DrawDrawing(myDrawGroup)
            Next
            If InkCanvas1.Visibility = Windows.Visibility.Visible Then
                Dim renderBitmap = New RenderTargetBitmap(InkCanvas1.Width, InkCanvas1.Height, 0, 0, PixelFormats.[Default])
                renderBitmap.Render(Me.InkCanvas1)
                drawingContext.DrawImage(renderBitmap, New Rect(0, 0, sW, sH))
            End If

            drawingContext.Close()
            ' The final bitmap is sW × sH pixels with premultiplied alpha; the white rectangle
            ' keeps any uncovered area opaque.
            Dim PBYBitmap As New RenderTargetBitmap(sW, sH, 0, 0, PixelFormats.Pbgra32)
            PBYBitmap.Render(drawingVisual)
            Try
                Dim fs As New FileStream(myDialog.FileName, FileMode.Create)
                ' FilterIndex counts from 1 in filter order: JPEG, TIFF, PNG, BMP.
                Select Case myDialog.FilterIndex
                    Case 1
                        Dim jpg As New JpegBitmapEncoder
                        Dim jpgFrame = BitmapFrame.Create(PBYBitmap)
                        Dim jpegMetadataEncoder As InPlaceBitmapMetadataWriter = jpgFrame.CreateInPlaceBitmapMetadataWriter()
                        jpg.QualityLevel = 100
                        jpg.Frames.Add(jpgFrame)
                        jpg.Save(fs)

                    Case 2
                        Dim tif As New TiffBitmapEncoder
                        Dim tiffFrame = BitmapFrame.Create(PBYBitmap)
                        tif.Compression = TiffCompressOption.Default
                        tif.Frames.Add(tiffFrame)
                        tif.Save(fs)
                    Case 3
                        Dim png As New PngBitmapEncoder
                        Dim pngFrame = BitmapFrame.Create(PBYBitmap)
                        png.Frames.Add(pngFrame)
                        png.Save(fs)

                    Case 4
                        Dim bmp As New BmpBitmapEncoder
                        Dim bmpFrame = BitmapFrame.Create(PBYBitmap)
                        bmp.Frames.Add(bmpFrame)
                        bmp.Save(fs)
                End Select

                fs.Close()
                fs.Dispose()
                Try
                    ' Metadata pass for JPEG only; its errors are swallowed, so the encoded image
                    ' stays on disk even if copying fails.
                    If myDialog.FilterIndex = 1 And MySetting.SaveEXIF Then
                        ' System.Drawing offers no public way to create a PropertyItem, so one is
                        ' taken from a resource image and reused as a template for every item set
                        ' below.
                        Dim startImage As System.Drawing.Image = My.Resources.Resources.i
                        Dim PBYpi As System.Drawing.Imaging.PropertyItem = startImage.PropertyItems(0)
                        startImage.Dispose()
                        ' The metadata items are read from the source file on disk, not from the
                        ' edited picture.
                        fs = New IO.FileStream(openingImageFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                        Dim theImage As System.Drawing.Image = System.Drawing.Image.FromStream(fs)
                        Dim ps As System.Drawing.Imaging.PropertyItem() = theImage.PropertyItems
                        theImage.Dispose()
                        fs.Close()
                        fs.Dispose()
                        fs = New IO.FileStream(myDialog.FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                        theImage = System.Drawing.Image.FromStream(fs)


                        If ps IsNot Nothing AndAlso ps.Length > 0 Then
                            For X = 0 To ps.Length - 1
                                ' Skips two ids; &H112 is tag 274, the orientation read in
                                ' OpenFile, which the saved pixels already reflect.
                                If ps(X).Id <> &H501B AndAlso ps(X).Id <> &H112 Then
                                    theImage.SetPropertyItem(ps(X))
                                End If
                            Next
                        End If

                        ' A fixed ASCII label and the save time formatted as yyyy:MM:dd HH:mm:ss
                        ' with a trailing null, both written as type 2 with ASCII bytes.
                        PBYpi.Id = &H131
                        PBYpi.Value = System.Text.Encoding.ASCII.GetBytes("Photo-Selvotec")
                        PBYpi.Type = 2
                        PBYpi.Len = PBYpi.Value.Length
                        theImage.SetPropertyItem(PBYpi)

                        PBYpi.Id = &H132
                        PBYpi.Value = System.Text.Encoding.ASCII.GetBytes(Now.ToString("yyyy:MM:dd HH:mm:ss") & vbNullChar)
                        PBYpi.Type = 2
                        PBYpi.Len = PBYpi.Value.Length
                        theImage.SetPropertyItem(PBYpi)

                        If MySetting.SaveUserName Then
                            PBYpi.Id = &H9C9D
                            PBYpi.Value = System.Text.Encoding.Unicode.GetBytes(MySetting.AuthorName & vbNullChar)
                            PBYpi.Type = 1
                            PBYpi.Len = PBYpi.Value.Length
                            theImage.SetPropertyItem(PBYpi)

                            PBYpi.Id = &H8298
                            PBYpi.Value = System.Text.Encoding.ASCII.GetBytes(MySetting.Copyright & vbNullChar)
                            PBYpi.Type = 2
                            PBYpi.Len = PBYpi.Value.Length
                            theImage.SetPropertyItem(PBYpi)
                        End If
                        ' theImage still reads from the output file's stream, so the result goes
                        ' to a temporary JPEG in the common application data folder and is then
                        ' copied over the output.
                        Dim folder As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Photo-Selvotec")
                        If Not System.IO.Directory.Exists(folder) Then
                            System.IO.Directory.CreateDirectory(folder)
                        End If
                        folder = System.IO.Path.Combine(folder, "temp.jpg")
                        ' Saved again at quality 100, as the first save, rather than at the
                        ' encoder's default.
                        Dim jpgQuality As New System.Drawing.Imaging.EncoderParameters(1)
                        jpgQuality.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 100L)
                        theImage.Save(folder, System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders().First(Function(c) c.FormatID = System.Drawing.Imaging.ImageFormat.Jpeg.Guid), jpgQuality)


                        fs.Close()
                        fs.Dispose()
                        ' Overwrites the output with the copy that carries the metadata.
                        IO.File.Copy(folder, myDialog.FileName, True)
                        theImage.Dispose()
                    End If
                Catch ex As Exception

                End Try

            Catch ex As Exception
                ' Errors while creating or encoding the file are shown to the user.
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, Me.Title)
            End Try
        End If
        ShowFrame()
    End Sub

    ''' <summary>
    ''' Leaving the sticker area moves focus to the sticker picker, so Delete and Backspace stop
    ''' reaching ListBox_ImageIcon_KeyDown until that list has focus again.
    ''' </summary>
    Private Sub ListBox_ImageIcon_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles ListBox_ImageIcon.MouseLeave
        If ListBox_ImageIcon.Items.Count > 0 Then
            ListBox_Icons.Focus()
        End If

    End Sub
End Class
