Option Strict On
Option Explicit On


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ControlImageIcon
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''UserControl 名称。
    '''</summary>
    Friend WithEvents UserControl As BraviMex.ControlImageIcon
    
    '''<summary>
    '''LayoutRoot 名称。
    '''</summary>
    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    
    '''<summary>
    '''Image1 名称。
    '''</summary>
    Friend WithEvents Image1 As System.Windows.Controls.Image
    
    '''<summary>
    '''myThumb 名称。
    '''</summary>
    Friend WithEvents myThumb As System.Windows.Controls.Primitives.Thumb
    
    '''<summary>
    '''myThumb_Roate 名称。
    '''</summary>
    Friend WithEvents myThumb_Roate As System.Windows.Controls.Primitives.Thumb
    
    '''<summary>
    '''myThumb3 名称。
    '''</summary>
    Friend WithEvents myThumb3 As System.Windows.Controls.Primitives.Thumb
    
    '''<summary>
    '''myThumb1 名称。
    '''</summary>
    Friend WithEvents myThumb1 As System.Windows.Controls.Primitives.Thumb
    
    '''<summary>
    '''myThumb2 名称。
    '''</summary>
    Friend WithEvents myThumb2 As System.Windows.Controls.Primitives.Thumb
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/BraviMex;component/controlimageicon.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.UserControl = CType(target,BraviMex.ControlImageIcon)
            Return
        End If
        If (connectionId = 2) Then
            Me.LayoutRoot = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 3) Then
            Me.Image1 = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 4) Then
            Me.myThumb = CType(target,System.Windows.Controls.Primitives.Thumb)
            Return
        End If
        If (connectionId = 5) Then
            Me.myThumb_Roate = CType(target,System.Windows.Controls.Primitives.Thumb)
            Return
        End If
        If (connectionId = 6) Then
            Me.myThumb3 = CType(target,System.Windows.Controls.Primitives.Thumb)
            Return
        End If
        If (connectionId = 7) Then
            Me.myThumb1 = CType(target,System.Windows.Controls.Primitives.Thumb)
            Return
        End If
        If (connectionId = 8) Then
            Me.myThumb2 = CType(target,System.Windows.Controls.Primitives.Thumb)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
