' A WPF dialog that lets the user pick a crop rectangle over a loaded image, optionally rotated
' and optionally locked to a width-to-height ratio. The rectangle is the Grid_Crop element,
' positioned by its top-left Margin and sized by Width and Height, and always kept inside
' Grid_image. It can be resized by four corner thumbs and moved by dragging with the left mouse
' button. The caller sets ImageRoate, Frame_W_H_Raio and optionally myCropSetting before showing
' the dialog. On OK, myCropSetting holds the box as fractions of Image1's size; on No Crop it is
' Nothing.
Imports System

Imports System.Drawing.Drawing2D
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' The ratio list is filled in the constructor, and the frame entry is added at load. DragStarted
''' fixes W_H_raio before any corner DragDelta runs. The Loaded handler turns a saved fractional
''' setting back into pixels, and ButtonOK_Click turns the box into fractions again.
''' </summary>
Public Class WindowCrop
    ''' <summary>
    ''' Eleven slots (0 to 10) that pair with WHValue by index. Slot 0 means "no ratio", and slot 10
    ''' is reserved for the frame's ratio, which is only listed when Frame_W_H_Raio is nonzero.
    ''' </summary>
    Private WHName(10) As String
    Private WHValue(10) As String
    ''' <summary>
    ''' Width divided by height for the drag in progress. DragStarted sets it and the corner
    ''' handlers read it, so it is only valid between those two events.
    ''' </summary>
    Private W_H_raio As Double
    ''' <summary>
    ''' Grab point relative to Grid_Crop, recorded when the mouse goes down.
    ''' </summary>
    Private MoveImageStartPoint As Windows.Point
    ''' <summary>
    ''' Set on mouse down and cleared on mouse up and on any thumb drag start, so resizing and
    ''' moving never run together.
    ''' </summary>
    Private DoMoveImage As Boolean = False
    '旋轉角度
    Friend ImageRoate As Double = 0
    ''' <summary>
    ''' Zero means no frame. A nonzero value adds the "by frame" ratio entry and sets the initial
    ''' box.
    ''' </summary>
    Friend Frame_W_H_Raio As Double = 0
    ''' <summary>
    ''' Both input and output: read in Loaded to restore an earlier crop, replaced in
    ''' ButtonOK_Click, and set to Nothing by Button_NoCrop_Click.
    ''' </summary>
    Friend myCropSetting As CropSetting
    ''' <summary>
    ''' Builds the ratio table in a fixed order. Selecting index 0 raises SelectionChanged, but
    ''' index 0 is ignored there, so the box is not resized during construction.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

        ' 在 InitializeComponent() 呼叫之後新增任何初始設定。
        ButtonOK.Content = My.Resources.UI_Text.ButtonOK
        ButtonCancel.Content = My.Resources.UI_Text.ButtonCancel

        TextBlock.Text = My.Resources.UI_Text.PBY_WindowCrop_Text
        Button_NoCrop.Content = My.Resources.UI_Text.PBY_WindowCrop_Button_NoCrop
        CheckBox_ShowFrame.Content = My.Resources.UI_Text.PBY_WindowCrop_CheckBox_ShowFrame

        WHName(0) = My.Resources.UI_Text.PBY_WindowCrop_WH_None
        WHValue(0) = 0

        WHName(1) = My.Resources.UI_Text.PBY_WindowCrop_WH_1_1
        WHValue(1) = 1

        WHName(2) = My.Resources.UI_Text.PBY_WindowCrop_WH_4_3
        WHValue(2) = 4 / 3

        WHName(3) = My.Resources.UI_Text.PBY_WindowCrop_WH_3_4
        WHValue(3) = 3 / 4

        WHName(4) = My.Resources.UI_Text.PBY_WindowCrop_WH_5_3
        WHValue(4) = 5 / 3.5

        WHName(5) = My.Resources.UI_Text.PBY_WindowCrop_WH_3_5
        WHValue(5) = 3.5 / 5

        WHName(6) = My.Resources.UI_Text.PBY_WindowCrop_WH_3_2
        WHValue(6) = 3 / 2

        WHName(7) = My.Resources.UI_Text.PBY_WindowCrop_WH_2_3
        WHValue(7) = 2 / 3

        WHName(8) = My.Resources.UI_Text.PBY_WindowCrop_WH_16_9
        WHValue(8) = 16 / 9

        WHName(9) = My.Resources.UI_Text.PBY_WindowCrop_WH_16_10
        WHValue(9) = 16 / 10

        ' Only the name is set here. WHValue(10) is filled in Loaded once the rotation is known.
        WHName(10) = My.Resources.UI_Text.PBY_WindowCrop_ByFrame

        ' Indexes 0 to 9 only. Entry 10 is appended in Loaded so the combo index stays equal to
        ' the array index.
        For I As Integer = 0 To 9
            ComboBox_Raio.Items.Add(WHName(I))
        Next
        ComboBox_Raio.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Bottom-right corner: the top-left Margin stays fixed and only Width and Height change. Each
    ''' side is at least 30 and the far edges are clamped to Grid_image's actual size.
    ''' </summary>
    Private Sub myThumb_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles myThumb.DragDelta
        '右下
        Dim nWidth, nHeight As Double
        ' The ratio is kept while Ctrl is held or a preset ratio is selected. Otherwise the two
        ' sides resize independently.
        If My.Computer.Keyboard.CtrlKeyDown Or ComboBox_Raio.SelectedIndex > 0 Then
            ' The axis that moved more drives the change and the other side is derived from it.
            ' Example: ratio 4/3, height 150, VerticalChange 10, HorizontalChange 2 gives height
            ' 160 and width about 213.3.
            If e.VerticalChange > e.HorizontalChange Then
                Dim ntemp_height As Double = Grid_Crop.Height + e.VerticalChange
                If ntemp_height < 30 Then
                    nHeight = 30
                Else
                    nHeight = ntemp_height
                End If
                ' After clamping the driving side, the derived side may still overflow, so it is
                ' clamped and the driving side is recomputed to keep the ratio.
                If Grid_Crop.Margin.Top + nHeight > Grid_image.ActualHeight Then
                    nHeight = Grid_image.ActualHeight - Grid_Crop.Margin.Top
                End If
                nWidth = nHeight * W_H_raio
                If Grid_Crop.Margin.Left + nWidth > Grid_image.ActualWidth Then
                    nWidth = Grid_image.ActualWidth - Grid_Crop.Margin.Left
                    nHeight = nWidth / W_H_raio
                End If
                Grid_Crop.Width = nWidth
                Grid_Crop.Height = nHeight
            Else
                Dim ntemp_width As Double = Grid_Crop.Width + e.HorizontalChange
                If ntemp_width < 30 Then
                    nWidth = 30
                Else
                    nWidth = ntemp_width
                End If
                If Grid_Crop.Margin.Left + nWidth > Grid_image.ActualWidth Then
                    nWidth = Grid_image.ActualWidth - Grid_Crop.Margin.Left
                End If
                nHeight = nWidth / W_H_raio
                If Grid_Crop.Margin.Top + nHeight > Grid_image.ActualHeight Then
                    nHeight = Grid_image.ActualHeight - Grid_Crop.Margin.Top
                    nWidth = nHeight * W_H_raio
                End If
                Grid_Crop.Width = nWidth
                Grid_Crop.Height = nHeight
            End If
        Else
            ' Free resize: each side is floored at 30, then cut back to fit inside Grid_image on
            ' its own.
            Dim ntemp_height As Double = Grid_Crop.Height + e.VerticalChange
            Dim ntemp_width As Double = Grid_Crop.Width + e.HorizontalChange
            If ntemp_width < 30 Then : nWidth = 30 : Else : nWidth = ntemp_width : End If
            If ntemp_height < 30 Then : nHeight = 30 : Else : nHeight = ntemp_height : End If
            If Grid_Crop.Margin.Top + nHeight > Grid_image.ActualHeight Then
                Grid_Crop.Height = Grid_image.ActualHeight - Grid_Crop.Margin.Top
            Else
                Grid_Crop.Height = nHeight
            End If
            If Grid_Crop.Margin.Left + nWidth > Grid_image.ActualWidth Then
                Grid_Crop.Width = Grid_image.ActualWidth - Grid_Crop.Margin.Left
            Else
                Grid_Crop.Width = nWidth
            End If
        End If
    End Sub
    ''' <summary>
    ''' Bottom-left corner: the top edge stays put and the right edge is kept fixed by moving Left
    ''' by the change in width.
    ''' </summary>
    Private Sub myThumb1_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles myThumb1.DragDelta
        '左下
        Dim nLeft As Double = Grid_Crop.Margin.Left
        Dim nTop As Double = Grid_Crop.Margin.Top
        Dim nHeight, nWidth As Double
        If My.Computer.Keyboard.CtrlKeyDown Or ComboBox_Raio.SelectedIndex > 0 Then
            ' Dragging left makes HorizontalChange negative, so the leftward amount is compared
            ' with the downward amount to pick the driving axis.
            If e.VerticalChange > -e.HorizontalChange Then
                nHeight = Grid_Crop.Height + e.VerticalChange
                If nHeight < 30 Then : nHeight = 30 : End If
                If Grid_Crop.Margin.Top + nHeight > Grid_image.ActualHeight Then
                    nHeight = Grid_image.ActualHeight - Grid_Crop.Margin.Top
                End If
                ' New Left equals old right edge minus new width, which keeps the right edge in
                ' place.
                nLeft = nLeft + Grid_Crop.Width - nHeight * W_H_raio
                nWidth = nHeight * W_H_raio
                ' Past the left border, the width is cut by the overshoot, Left becomes 0 and the
                ' height is rederived from the ratio.
                If nLeft < 0 Then
                    Grid_Crop.Width = nWidth + nLeft
                    nLeft = 0
                    nHeight = Grid_Crop.Width / W_H_raio
                Else
                    Grid_Crop.Width = nWidth
                End If
                Grid_Crop.Height = nHeight
                Grid_Crop.Margin = New Thickness(nLeft, nTop, 0, 0)
            Else
                ' Width grows as the thumb moves left, so HorizontalChange is subtracted. At the
                ' 30 minimum, Left is placed 30 in from the old right edge.
                nWidth = Grid_Crop.Width - e.HorizontalChange
                If nWidth < 30 Then
                    nLeft = nLeft + Grid_Crop.Width - 30
                    nWidth = 30
                Else
                    nLeft = nLeft + Grid_Crop.Width - nWidth
                End If
                If nLeft < 0 Then
                    nWidth = nWidth + nLeft
                    nLeft = 0
                End If
                nHeight = nWidth / W_H_raio
                ' If the derived height reaches the bottom, the height is clamped and the width
                ' and Left are recomputed from the old right edge so that edge stays fixed.
                If Grid_Crop.Margin.Top + nHeight >= Grid_image.ActualHeight Then
                    Grid_Crop.Height = Grid_image.ActualHeight - Grid_Crop.Margin.Top
                    nWidth = Grid_Crop.Height * W_H_raio
                    nLeft = Grid_Crop.Margin.Left + Grid_Crop.Width - nWidth
                Else
                    Grid_Crop.Height = nHeight
                End If
                Grid_Crop.Width = nWidth
                Grid_Crop.Margin = New Thickness(nLeft, nTop, 0, 0)
            End If
        Else
            nHeight = Grid_Crop.Height + e.VerticalChange
            nWidth = Grid_Crop.Width - e.HorizontalChange
            ' Free mode: when the width hits the 30 floor, Left is set from the right edge instead
            ' of following the thumb, so the box does not slide.
            If nWidth < 30 Then
                nLeft = nLeft + Grid_Crop.Width - 30
                nWidth = 30
            Else
                nLeft = nLeft + e.HorizontalChange
            End If
            If nHeight < 30 Then
                nHeight = 30
            End If
            If Grid_Crop.Margin.Top + nHeight > Grid_image.ActualHeight Then
                Grid_Crop.Height = Grid_image.ActualHeight - Grid_Crop.Margin.Top
            Else
                Grid_Crop.Height = nHeight
            End If
            If nLeft < 0 Then
                Grid_Crop.Width = nWidth + nLeft
                nLeft = 0
            Else
                Grid_Crop.Width = nWidth
            End If
            Grid_Crop.Margin = New Thickness(nLeft, nTop, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Top-left corner: the bottom-right point is fixed, and all branches end by writing Width,
    ''' Height and Margin together.
    ''' </summary>
    Private Sub myThumb2_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles myThumb2.DragDelta
        '左上
        Dim nLeft As Double = Grid_Crop.Margin.Left
        Dim nTop As Double = Grid_Crop.Margin.Top
        Dim nHeight, nWidth As Double
        If My.Computer.Keyboard.CtrlKeyDown Or ComboBox_Raio.SelectedIndex > 0 Then
            ' Moving up and left gives negative changes, so the smaller (more negative) one is the
            ' larger pull and picks the driving axis.
            If e.VerticalChange < e.HorizontalChange Then
                nHeight = Grid_Crop.Height - e.VerticalChange
                If nHeight < 30 Then : nHeight = 30 : End If
                nTop = nTop + Grid_Crop.Height - nHeight
                If nTop < 0 Then
                    nHeight = nHeight + nTop
                    nTop = 0
                End If
                nWidth = nHeight * W_H_raio
                ' Left and Top are both measured back from the unchanged right and bottom edges.
                ' If either goes below 0, it is cut to 0 and the other side is rederived.
                nLeft = nLeft + Grid_Crop.Width - nWidth
                If nLeft < 0 Then
                    nWidth = nWidth + nLeft
                    nLeft = 0
                    nHeight = nWidth / W_H_raio
                    nTop = Grid_Crop.Margin.Top + Grid_Crop.Height - nHeight
                End If
            Else
                nWidth = Grid_Crop.Width - e.HorizontalChange
                If nWidth < 30 Then
                    nWidth = 30
                End If
                nLeft = nLeft + Grid_Crop.Width - nWidth
                If nLeft < 0 Then
                    nWidth = nWidth + nLeft
                    nLeft = 0
                End If
                nHeight = nWidth / W_H_raio
                nTop = nTop + Grid_Crop.Height - nHeight
                If nTop < 0 Then
                    nHeight = nHeight + nTop
                    nTop = 0
                    nWidth = nHeight * W_H_raio
                    nLeft = Grid_Crop.Margin.Left + Grid_Crop.Width - nWidth
                End If
            End If
        Else
            ' Free mode: each side is floored at 30 before Top and Left are derived, so a box
            ' already at the minimum stays anchored at its bottom-right.
            nHeight = Grid_Crop.Height - e.VerticalChange
            nWidth = Grid_Crop.Width - e.HorizontalChange
            If nWidth < 30 Then
                nWidth = 30
            End If
            If nHeight < 30 Then
                nHeight = 30
            End If
            nTop = nTop + Grid_Crop.Height - nHeight
            nLeft = nLeft + Grid_Crop.Width - nWidth
            If nTop < 0 Then
                nHeight = nHeight + nTop
                nTop = 0
            End If
            If nLeft < 0 Then
                nWidth = nWidth + nLeft
                nLeft = 0
            End If
        End If
        Grid_Crop.Width = nWidth
        Grid_Crop.Height = nHeight
        Grid_Crop.Margin = New Thickness(nLeft, nTop, 0, 0)
    End Sub

    ''' <summary>
    ''' Top-right corner: Left and the bottom edge stay fixed. The height grows upward and the width
    ''' grows to the right.
    ''' </summary>
    Private Sub myThumb3_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles myThumb3.DragDelta
        '右上
        Dim nTop As Double = Grid_Crop.Margin.Top
        Dim nLeft As Double = Grid_Crop.Margin.Left
        Dim nHeight, nWidth As Double
        If My.Computer.Keyboard.CtrlKeyDown Or ComboBox_Raio.SelectedIndex > 0 Then
            ' Upward motion is negative VerticalChange, so its negation is compared with the
            ' rightward change.
            If -e.VerticalChange > e.HorizontalChange Then
                nHeight = Grid_Crop.Height - e.VerticalChange
                If nHeight < 30 Then
                    nTop = nTop + Grid_Crop.Height - 30
                    nHeight = 30
                Else
                    nTop = nTop + Grid_Crop.Height - nHeight
                End If
                If nTop < 0 Then
                    nHeight = nHeight + nTop
                    nTop = 0
                End If
                nWidth = nHeight * W_H_raio
                If Grid_Crop.Margin.Left + nWidth >= Grid_image.ActualWidth Then
                    Grid_Crop.Width = Grid_image.ActualWidth - Grid_Crop.Margin.Left
                    nHeight = Grid_Crop.Width / W_H_raio
                    nTop = Grid_Crop.Margin.Top + Grid_Crop.Height - nHeight
                Else
                    Grid_Crop.Width = nWidth
                End If
                Grid_Crop.Height = nHeight
            Else
                nWidth = Grid_Crop.Width + e.HorizontalChange
                If nWidth < 30 Then
                    nWidth = 30
                End If
                If Grid_Crop.Margin.Left + nWidth > Grid_image.ActualWidth Then
                    nWidth = Grid_image.ActualWidth - Grid_Crop.Margin.Left
                End If
                ' Top moves by the height difference, keeping the bottom edge fixed. If Top goes
                ' negative, the height is cut to fit and the width is rederived.
                nTop = nTop + Grid_Crop.Height - nWidth / W_H_raio
                nHeight = nWidth / W_H_raio
                If nTop < 0 Then
                    Grid_Crop.Height = nHeight + nTop
                    nTop = 0
                    nWidth = Grid_Crop.Height * W_H_raio
                Else
                    Grid_Crop.Height = nHeight
                End If
                Grid_Crop.Width = nWidth
            End If
        Else
            nHeight = Grid_Crop.Height - e.VerticalChange
            nWidth = Grid_Crop.Width + e.HorizontalChange
            If nWidth < 30 Then
                nWidth = 30
            End If
            If nHeight < 30 Then
                nTop = nTop + Grid_Crop.Height - 30
                nHeight = 30
            Else
                ' Same as old Top plus old height minus new height, since the new height is old
                ' height minus VerticalChange.
                nTop = nTop + e.VerticalChange
            End If
            If Grid_Crop.Margin.Left + nWidth > Grid_image.ActualWidth Then
                Grid_Crop.Width = Grid_image.ActualWidth - Grid_Crop.Margin.Left
            Else
                Grid_Crop.Width = nWidth
            End If
            If nTop < 0 Then
                Grid_Crop.Height = nHeight + nTop
                nTop = 0
            Else
                Grid_Crop.Height = nHeight
            End If
        End If
        Grid_Crop.Margin = New Thickness(nLeft, nTop, 0, 0)
    End Sub
    ''' <summary>
    ''' Shared by all four thumbs and runs once per drag. Preset ratios are inverted on odd quarter
    ''' turns because the box lies in the unrotated grid. Without a preset, the current proportions
    ''' are kept; for example a 200 by 100 box gives 2.
    ''' </summary>
    Private Sub myThumb_DragStarted(sender As Object, e As Primitives.DragStartedEventArgs) Handles myThumb.DragStarted, myThumb1.DragStarted, myThumb2.DragStarted, myThumb3.DragStarted
        DoMoveImage = False
        If ComboBox_Raio.SelectedIndex > 0 Then
            If ImageRoate Mod 180 = 0 Then
                W_H_raio = WHValue(ComboBox_Raio.SelectedIndex)
            Else
                W_H_raio = 1 / WHValue(ComboBox_Raio.SelectedIndex)
            End If
        Else
            ' With no preset this ratio is used only when Ctrl is held during the drag.
            W_H_raio = Grid_Crop.Width / Grid_Crop.Height
        End If
    End Sub

    ''' <summary>
    ''' Wired to Grid_image, so a press anywhere on it starts a move, with the grab offset measured
    ''' inside the box.
    ''' </summary>
    Private Sub Grid_Crop_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Grid_image.MouseDown
        MoveImageStartPoint = e.GetPosition(Grid_Crop)
        DoMoveImage = True
    End Sub

    ''' <summary>
    ''' Because the position is read relative to the box, which moves on each event, the difference
    ''' from the grab point is just the movement since the last event, and the grab point stays
    ''' under the pointer.
    ''' </summary>
    Private Sub Grid_Crop_MouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles Grid_image.MouseMove
        If DoMoveImage And (e.LeftButton = Input.MouseButtonState.Pressed) Then
            Dim translationTargetPoint As Point = e.GetPosition(Grid_Crop)
            ' Negative offsets are clamped first and then the far edges, so the box ends fully
            ' inside Grid_image.
            Dim nTop As Double = Grid_Crop.Margin.Top + translationTargetPoint.Y - MoveImageStartPoint.Y
            Dim nLeft As Double = Grid_Crop.Margin.Left + translationTargetPoint.X - MoveImageStartPoint.X
            If nTop < 0 Then
                nTop = 0
            End If
            If nLeft < 0 Then
                nLeft = 0
            End If
            If nTop + Grid_Crop.Height > Grid_image.ActualHeight Then
                nTop = Grid_image.ActualHeight - Grid_Crop.Height
            End If
            If nLeft + Grid_Crop.Width > Grid_image.ActualWidth Then
                nLeft = Grid_image.ActualWidth - Grid_Crop.Width
            End If
            Grid_Crop.Margin = New Thickness(nLeft, nTop, 0, 0)
            ' Marking the event handled stops it from bubbling further while a move is in
            ' progress.
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Ends a move started by Grid_Crop_MouseDown.
    ''' </summary>
    Private Sub Grid_Crop_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Grid_image.MouseUp
        DoMoveImage = False
    End Sub
    ''' <summary>
    ''' Must run before the ratio entries are set up in Loaded, because it may invert
    ''' Frame_W_H_Raio.
    ''' </summary>
    Private Sub SetImageRoate()

        Grid_image.LayoutTransform = New System.Windows.Media.RotateTransform(ImageRoate)
        ' The frame overlay is turned the opposite way, so it is shown unrotated inside the
        ' rotated grid.
        Image_frame.LayoutTransform = New System.Windows.Media.RotateTransform(-ImageRoate)
        ' On a quarter turn, each thumb's on-screen diagonal swaps, so the resize cursors are
        ' swapped to match.
        If (ImageRoate Mod 180) <> 0 Then
            myThumb.Cursor = Input.Cursors.SizeNESW
            myThumb2.Cursor = Input.Cursors.SizeNESW
            myThumb1.Cursor = Input.Cursors.SizeNWSE
            myThumb3.Cursor = Input.Cursors.SizeNWSE
            ' The frame ratio is expressed in the unrotated grid's coordinates so that it can be
            ' passed straight to Set_W_H_Raio.
            If Frame_W_H_Raio <> 0 Then
                Frame_W_H_Raio = 1 / Frame_W_H_Raio
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets the rotation, then the frame entry and its ratio, then either restores myCropSetting or
    ''' fits a box to the frame ratio.
    ''' </summary>
    Private Sub WindowCrop_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        '注意，執行本程式時，應在M_Image.Source 載入圖片後執行本表單對話窗
        SetImageRoate()
        If Image_frame.Source Is Nothing Then
            CheckBox_ShowFrame.IsEnabled = False
            CheckBox_ShowFrame.Foreground = Media.Brushes.DarkGray
        End If
        If Frame_W_H_Raio <> 0 Then
            ComboBox_Raio.Items.Add(WHName(10))
            ' Frame_W_H_Raio was already inverted for odd quarter turns. Inverting it again stores
            ' the value in the same orientation as the preset entries, which SelectionChanged
            ' inverts once more.
            If ImageRoate Mod 180 = 0 Then
                WHValue(10) = Frame_W_H_Raio
            Else
                WHValue(10) = 1 / Frame_W_H_Raio
            End If
            ' Selecting the entry raises SelectionChanged, which fits the box to the frame ratio
            ' before any saved setting is applied below.
            ComboBox_Raio.SelectedIndex = 10
        End If
        If myCropSetting Is Nothing Then
            If Frame_W_H_Raio <> 0 Then
                Set_W_H_Raio(Frame_W_H_Raio)
            End If
        Else
            ' A saved setting holds fractions of Image1's size, so multiplying by the current size
            ' gives pixels. Example: 0.5 of a 400 by 300 image gives 200 by 150.
            Dim nWidth As Double = Image1.ActualWidth * myCropSetting.Width
            Dim nHeight As Double = Image1.ActualHeight * myCropSetting.Height
            If ComboBox_Raio.SelectedIndex = 10 Then
                ' Ratios are compared to five decimal places. Example: 200/150 and 4/3 both give
                ' 133333, so the saved box is kept; otherwise the box is refit to the frame.
                If CInt(Frame_W_H_Raio * 100000) = CInt((nWidth / nHeight) * 100000) Then
                    Grid_Crop.Margin = New Thickness(Image1.ActualWidth * myCropSetting.Left, Image1.ActualHeight * myCropSetting.Top, 0, 0)
                    Grid_Crop.Width = nWidth
                    Grid_Crop.Height = nHeight
                Else
                    Set_W_H_Raio(Frame_W_H_Raio)
                End If
            Else
                Grid_Crop.Margin = New Thickness(Image1.ActualWidth * myCropSetting.Left, Image1.ActualHeight * myCropSetting.Top, 0, 0)
                Grid_Crop.Width = nWidth
                Grid_Crop.Height = nHeight
            End If
        End If
    End Sub


    ''' <summary>
    ''' Holds the crop as fractions of Image1's width and height, so it does not depend on the
    ''' displayed size.
    ''' </summary>
    Friend Class CropSetting
        Friend Left, Top, Width, Height As Double
    End Class

    ''' <summary>
    ''' Converts the pixel box into fractions of Image1's current size, the inverse of the
    ''' conversion in Loaded, and closes the dialog with a true result.
    ''' </summary>
    Private Sub ButtonOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonOK.Click
        myCropSetting = New CropSetting()
        myCropSetting.Width = Grid_Crop.Width / Image1.ActualWidth
        myCropSetting.Height = Grid_Crop.Height / Image1.ActualHeight
        myCropSetting.Left = Grid_Crop.Margin.Left / Image1.ActualWidth
        myCropSetting.Top = Grid_Crop.Margin.Top / Image1.ActualHeight
        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' Also closes with a true result, so the caller tells "no crop" apart from OK by myCropSetting
    ''' being Nothing.
    ''' </summary>
    Private Sub Button_NoCrop_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Button_NoCrop.Click
        '清空裁剪設定
        myCropSetting = Nothing
        DialogResult = True
        Close()
    End Sub


    ''' <summary>
    ''' Keeps the box in the same relative place when the image is laid out at a new size. Example:
    ''' old width 400, new width 800 turns a 100-wide box at Left 50 into 200 wide at Left 100.
    ''' </summary>
    Private Sub image1_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Image1.SizeChanged
        ' A zero previous size makes the quotients non-finite. Any exception from assigning them
        ' is caught and this size change is skipped.
        Try
            Dim nWidth As Double = Grid_Crop.Width / e.PreviousSize.Width * e.NewSize.Width
            Dim nHeight As Double = Grid_Crop.Height / e.PreviousSize.Height * e.NewSize.Height
            Dim nLeft As Double = Grid_Crop.Margin.Left / e.PreviousSize.Width * e.NewSize.Width
            Dim nTop As Double = Grid_Crop.Margin.Top / e.PreviousSize.Height * e.NewSize.Height
            Grid_Crop.Margin = New Thickness(nLeft, nTop, 0, 0)
            Grid_Crop.Width = nWidth
            Grid_Crop.Height = nHeight
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fits the largest box of the given ratio inside Grid_image and centres it on the other axis.
    ''' Example: an 800 by 400 grid with ratio 4/3 gives a 533.3 by 400 box at Left 133.3.
    ''' </summary>
    Private Sub Set_W_H_Raio(Raio As Double)
        ' A grid wider than the ratio limits the height, and a narrower one limits the width.
        If (Grid_image.ActualWidth / Grid_image.ActualHeight) < Raio Then
            Grid_Crop.Width = Grid_image.ActualWidth
            Grid_Crop.Height = Grid_Crop.Width / Raio
            Grid_Crop.Margin = New Thickness(0, (Grid_image.ActualHeight - Grid_Crop.Height) / 2, 0, 0)
        Else
            Grid_Crop.Height = Grid_image.ActualHeight
            Grid_Crop.Width = Grid_Crop.Height * Raio
            Grid_Crop.Margin = New Thickness((Grid_image.ActualWidth - Grid_Crop.Width) / 2, 0, 0, 0)
        End If
    End Sub

    Private Sub CheckBox_ShowFrame_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CheckBox_ShowFrame.Checked
        Image_frame.Visibility = Visibility.Visible
    End Sub

    Private Sub CheckBox_ShowFrame_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CheckBox_ShowFrame.Unchecked
        Image_frame.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Index 0 leaves the box as it is. Any other entry resizes and recentres the box, with the
    ''' ratio inverted on odd quarter turns as in DragStarted.
    ''' </summary>
    Private Sub ComboBox_Raio_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBox_Raio.SelectionChanged
        If ComboBox_Raio.SelectedIndex > 0 Then
            If ImageRoate Mod 180 = 0 Then
                Set_W_H_Raio(WHValue(ComboBox_Raio.SelectedIndex))
            Else
                Set_W_H_Raio(1 / WHValue(ComboBox_Raio.SelectedIndex))
            End If
        End If
    End Sub

End Class
