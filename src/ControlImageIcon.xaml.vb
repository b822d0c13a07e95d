' Lets a user move, resize and rotate a user control that is placed by its top-left Margin.
' Pressing on Image1 and dragging shifts the Margin. Five thumbs appear while the pointer is over
' the control: four resize it from different corners and one adds to the myRoate dependency
' property. The resize handlers read and write Me.Width, Me.Height and Me.Margin directly, so the
' control needs explicit sizes, because WPF leaves Width and Height as NaN until they are set.
' Holding Ctrl keeps the width-to-height ratio that W_H_raio captured when the resize drag
' started.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Partial Public Class ControlImageIcon
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' Holds one icon's name, bitmap, position, size and angle as plain fields; Margin is a view
    ''' over Left and Top rather than a stored value.
    ''' </summary>
    Public Class Item
        Implements INotifyPropertyChanged

        Private _name As String
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        ''' <summary>
        ''' Declared to satisfy INotifyPropertyChanged; OnPropertyChanged raises it with whatever
        ''' property name it is given.
        ''' </summary>
        Public Event PropertyChanged(ByVal obj As Object, ByVal name As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub OnPropertyChanged(ByVal name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

        Protected _left As Double
        Public Property Left() As Double
            Get
                Return _left
            End Get
            Set(ByVal value As Double)
                _left = value
            End Set
        End Property
        Private _Top As Double
        Public Property Top() As Double
            Get
                Return _Top
            End Get
            Set(ByVal value As Double)
                _Top = value
            End Set
        End Property
        Private _IconSource As Imaging.BitmapSource
        Public Property IconSource() As Imaging.BitmapSource
            Get
                Return _IconSource
            End Get
            Set(ByVal value As Imaging.BitmapSource)
                _IconSource = value
            End Set
        End Property
        ''' <summary>
        ''' Built from Left and Top on each read with right and bottom set to 0; setting it keeps
        ''' only Left and Top, so assigning Thickness(5, 6, 7, 8) reads back as (5, 6, 0, 0).
        ''' </summary>
        Public Property Margin() As System.Windows.Thickness
            Get
                Return New System.Windows.Thickness(_left, _Top, 0, 0)
            End Get
            Set(ByVal value As System.Windows.Thickness)
                _left = value.Left
                _Top = value.Top
            End Set
        End Property

        ''' <summary>
        ''' Returns Name, so lists and debuggers that fall back on ToString show the item's name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function

        Private _Width As Double
        Public Property Width() As Double
            Get
                Return _Width
            End Get
            Set(ByVal value As Double)
                _Width = value
            End Set
        End Property
        Private _Height As Double
        Public Property Height() As Double
            Get
                Return _Height
            End Get
            Set(ByVal value As Double)
                _Height = value
            End Set
        End Property

        Private _Roate As Double = 0
        Public Property Roate() As Double
            Get
                Return _Roate
            End Get
            Set(ByVal value As Double)
                _Roate = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Pointer position relative to this control when Image1 was pressed; it can stay fixed for the
    ''' whole drag because shifting the Margin moves the control's own coordinate space along with
    ''' the pointer.
    ''' </summary>
    Dim MoveImageStartPoint As Point
    ''' <summary>
    ''' Set on press and cleared only on MouseLeave; the move handler also requires the left button
    ''' to be held, so hovering after a release moves nothing.
    ''' </summary>
    Dim DoMoveImage As Boolean = False

    ''' <summary>
    ''' Registered with empty metadata, so its default is 0 for Double and no change callback runs;
    ''' the rotate thumb adds to it through the myRoate wrapper.
    ''' </summary>
    Public Shared ReadOnly myRoateProperty As DependencyProperty = DependencyProperty.Register( _
   "myRoate", GetType(Double), GetType(ControlImageIcon), New PropertyMetadata())

    ''' <summary>
    ''' CLR wrapper that must only call GetValue and SetValue, since XAML and bindings set the value
    ''' through myRoateProperty and bypass this property.
    ''' </summary>
    Public Property myRoate() As Double
        Get
            Return GetValue(myRoateProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(myRoateProperty, value)
        End Set
    End Property

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' Preview events see the press before Image1's own handling; this records the grab point and
    ''' arms moving.
    ''' </summary>
    Private Sub Image1_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Image1.PreviewMouseDown
        MoveImageStartPoint = e.GetPosition(Me)
        DoMoveImage = True
    End Sub
    Private Sub Image1_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Image1.PreviewMouseMove
        If DoMoveImage And (e.LeftButton = Windows.Input.MouseButtonState.Pressed) Then
            Dim MoveImageCurrentPoint As Point = e.GetPosition(Me)
            ' New margin is the old margin plus the pointer travel since the press; for example, a
            ' left margin of 50 with the press at X 20 and the pointer now at X 26 gives 56.
            Dim left As Double = Me.Margin.Left + MoveImageCurrentPoint.X - MoveImageStartPoint.X
            Dim top As Double = Me.Margin.Top + MoveImageCurrentPoint.Y - MoveImageStartPoint.Y

            Me.Margin = New System.Windows.Thickness(left, top, 0, 0)
            ' Marks the preview handled so the bubbling MouseMove and other elements on the route
            ' don't react to the same move.
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Thumbs are shown only while the pointer is over the control.
    ''' </summary>
    Private Sub ControlImageIcon_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        myThumb.Visibility = Windows.Visibility.Visible
        myThumb1.Visibility = Windows.Visibility.Visible
        myThumb2.Visibility = Windows.Visibility.Visible
        myThumb3.Visibility = Windows.Visibility.Visible
        myThumb_Roate.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub ControlImageIcon_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        ' Leaving also ends an image move, so a new press is needed to resume.
        DoMoveImage = False

        ' Collapsed rather than Hidden, so the thumbs take no layout space while hidden.
        myThumb.Visibility = Windows.Visibility.Collapsed
        myThumb1.Visibility = Windows.Visibility.Collapsed
        myThumb2.Visibility = Windows.Visibility.Collapsed
        myThumb3.Visibility = Windows.Visibility.Collapsed
        myThumb_Roate.Visibility = Windows.Visibility.Collapsed

    End Sub

    Private Sub myThumb_Roate_DragDelta(ByVal sender As System.Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles myThumb_Roate.DragDelta
        Dim left As Double

        If left >= 0 Then
            ' Adds 0.7 times this event's horizontal change to myRoate, so a change of 100 turns
            ' it 70 degrees further and a later drag goes on from the angle already set.
            myRoate += e.HorizontalChange * 0.7
        End If
    End Sub

    ''' <summary>
    ''' Grows Width with the horizontal change and Height with the vertical change and leaves Margin
    ''' alone, so the top-left corner stays put; each side is held at 10 or more.
    ''' </summary>
    Private Sub myThumb_DragDelta(ByVal sender As System.Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles myThumb.DragDelta
        Dim left As Double
        Dim top As Double
        ' With Ctrl, the larger change drives one side and the other follows W_H_raio; for
        ' example, 200 by 100 gives a ratio of 2, and a drag of 5 across and 20 down makes the
        ' height 120 and the width 240.
        If My.Computer.Keyboard.CtrlKeyDown Then

            If e.VerticalChange > e.HorizontalChange Then

                top = Me.Height + e.VerticalChange
                If top < 10 Then
                    Me.Height = 10
                Else
                    Me.Height = top
                End If
                Me.Width = Me.Height * W_H_raio
            Else

                'da kuasuo shubiao
                left = Me.Width + e.HorizontalChange
                If left < 10 Then
                    Me.Width = 10
                Else
                    Me.Width = left
                End If
                Me.Height = Me.Width / W_H_raio
            End If
        Else
            If left >= 0 And top >= 0 Then
                top = Me.Height + e.VerticalChange
                left = Me.Width + e.HorizontalChange

                If left < 10 Then

                    Me.Width = 10
                Else

                    Me.Width = left
                End If

                If top < 10 Then

                    Me.Height = 10
                Else

                    Me.Height = top
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Dragging left widens and dragging down heightens; Margin.Left moves by the width change so
    ''' the right edge stays fixed, while the top never moves.
    ''' </summary>
    Private Sub myThumb1_DragDelta(ByVal sender As System.Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles myThumb1.DragDelta
        Dim left As Double = Me.Margin.Left
        Dim top As Double = Me.Margin.Top
        If My.Computer.Keyboard.CtrlKeyDown Then

            ' Compares against the negated horizontal change, since leftward travel is what widens
            ' with this thumb.
            If e.VerticalChange > -e.HorizontalChange Then

                Dim Height As Double = Me.Height + e.VerticalChange
                If Height < 10 Then
                    Me.Height = 10
                Else
                    Me.Height = Height
                End If

                ' Shifts the left edge by the width change before Width is overwritten, because
                ' the shift needs the old width; width 100 growing to 120 moves left by -20.
                left += Me.Width - Me.Height * W_H_raio
                Me.Width = Me.Height * W_H_raio
            Else

                Dim Width As Double = Me.Width - e.HorizontalChange
                If Width < 10 Then
                    ' At the 10 minimum the left edge moves by exactly the width removed, not by
                    ' the pointer travel.
                    left += Me.Width - 10
                    Me.Width = 10
                Else
                    left += Me.Width - Width
                    Me.Width = Width
                End If
                Me.Height = Me.Width / W_H_raio
            End If
            Me.Margin = New System.Windows.Thickness(left, top, 0, 0)
        Else
            '二不管点的比例
            Dim Height As Double = Me.Height + e.VerticalChange
            Dim Width As Double = Me.Width - e.HorizontalChange


            If Width < 10 Then
                left += Me.Width - 10
                Me.Width = 10
            Else
                Me.Width = Width
                ' Equals old width minus new width here, because Width was computed as Me.Width
                ' minus HorizontalChange; dragging 20 left widens by 20 and shifts left by -20.
                left += e.HorizontalChange
            End If

            If Height < 10 Then
                Me.Height = 10
            Else
                Me.Height = Height
            End If

            Me.Margin = New System.Windows.Thickness(left, top, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Dragging up or left grows both sides, and the top and left margins move by the size change
    ''' so the bottom-right corner stays fixed. New sizes are computed first, and the margin shift
    ''' reads the old Me.Width and Me.Height, so the assignments must come after it.
    ''' </summary>
    Private Sub myThumb2_DragDelta(ByVal sender As System.Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles myThumb2.DragDelta
        Dim left As Double = Me.Margin.Left
        Dim top As Double = Me.Margin.Top


        Dim Height As Double
        Dim Width As Double
        If My.Computer.Keyboard.CtrlKeyDown Then
            ' With Ctrl, a vertical change more negative than the horizontal one drives from the
            ' height; 200 by 100 dragged 2 left and 10 up becomes 220 by 110, moving top by -10
            ' and left by -20.
            If e.VerticalChange < e.HorizontalChange Then

                Height = Me.Height - e.VerticalChange
                If Height < 10 Then
                    Height = 10
                End If
                Width = Height * W_H_raio


            Else

                Width = Me.Width - e.HorizontalChange
                If Width < 10 Then
                    Width = 10
                End If
                Height = Width / W_H_raio
            End If
        Else
            Height = Me.Height - e.VerticalChange
            Width = Me.Width - e.HorizontalChange
            If Width < 10 Then
                Width = 10
            End If
            If Height < 10 Then
                Height = 10
            End If
        End If
        top += (Me.Height - Height)
        left += (Me.Width - Width)

        Me.Width = Width
        Me.Height = Height
        Me.Margin = New System.Windows.Thickness(left, top, 0, 0)

    End Sub

    ''' <summary>
    ''' Dragging right widens and dragging up heightens; the left margin never changes and top moves
    ''' by the height change, so the bottom-left corner stays fixed.
    ''' </summary>
    Private Sub myThumb3_DragDelta(ByVal sender As System.Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles myThumb3.DragDelta
        Dim left As Double = Me.Margin.Left
        Dim top As Double = Me.Margin.Top
        If My.Computer.Keyboard.CtrlKeyDown Then
            If -e.VerticalChange > e.HorizontalChange Then


                Dim Height As Double = Me.Height - e.VerticalChange
                If Height < 10 Then
                    top += (Me.Height - 10)
                    Me.Height = 10
                Else
                    top += (Me.Height - Height)
                    Me.Height = Height
                End If
                Me.Width = Me.Height * W_H_raio

            Else
                Dim Width As Double = Me.Width + e.HorizontalChange

                'da kuasuo shubiao
                If Width < 10 Then

                    Me.Width = 10
                Else
                    Me.Width = Width
                End If
                ' Shifts top before Height is overwritten, because the shift reads the old height.
                top += (Me.Height - Me.Width / W_H_raio)
                Me.Height = Me.Width / W_H_raio
            End If
        Else
            Dim Height As Double = Me.Height - e.VerticalChange
            Dim Width As Double = Me.Width + e.HorizontalChange

            'da kuasuo shubiao

            If Width < 10 Then

                Me.Width = 10
            Else
                Me.Width = Width
            End If

            If Height < 10 Then

                ' At the 10 minimum, top moves only by the height actually removed.
                top += (Me.Height - 10)
                Me.Height = 10
            Else
                Me.Height = Height
                ' Equals old height minus new height here, because Height was Me.Height minus
                ' VerticalChange.
                top += e.VerticalChange
            End If
        End If

        Me.Margin = New System.Windows.Thickness(left, top, 0, 0)

    End Sub

    ''' <summary>
    ''' Width-to-height ratio captured when any of the four resize thumbs starts a drag, so Ctrl
    ''' resizing keeps that shape for the whole drag; a zero height at that moment makes it infinite
    ''' or NaN.
    ''' </summary>
    Private W_H_raio As Double
    ''' <summary>
    ''' The rotate thumb is not in this list, so rotating leaves the ratio unchanged.
    ''' </summary>
    Private Sub myThumb_DragStarted(ByVal sender As System.Object, ByVal e As System.Windows.Controls.Primitives.DragStartedEventArgs) Handles myThumb.DragStarted, myThumb1.DragStarted, myThumb2.DragStarted, myThumb3.DragStarted
        W_H_raio = Me.Width / Me.Height
    End Sub
End Class
