' Supplies My.Application, My.Computer, My.User, My.Log and My.Windows for a WPF project, compiled
' only when _MyType is not Empty. The service objects come from ThreadSafeObjectProvider, which
' creates one instance per thread on first use; ControlImageIcon reads Ctrl state through
' My.Computer. MyWindows keeps one field per window type, creates each window the first time its
' property is read, and keeps it until the property is set to Nothing. A thread-static table of
' types under construction stops a window's constructor from reading its own My.Windows property
' and recursing.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Casts the running WPF Application to the project's Application class; when no
        ''' application is running, Application.Current is Nothing and so is this.
        ''' </summary>
        Friend ReadOnly Property Application() As Application
            Get
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property

        ''' <summary>
        ''' Each thread gets its own Computer instance on first access rather than sharing one.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property

        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property

        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property

        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        ''' <summary>
        ''' DebuggerHidden on the getter keeps the debugger from stepping into the lazy creation.
        ''' </summary>
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Provides access to WPF windows added to this project.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' Used to store Window instances
            ''' </summary>
            <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            ''' <summary>
            ''' These backing fields are Public, so reading them directly skips lazy creation and
            ''' can give Nothing.
            ''' </summary>
            Public m_Window_Main As Window_Main
            Public m_WindowCrop As WindowCrop
            Public m_WindowSetFileAss As WindowSetFileAss
            Public m_WindowSetup As WindowSetup
            Public m_WindowStart As WindowStart

            ''' <summary>
            ''' Reading creates the window if the field is Nothing. Setting accepts only Nothing or
            ''' the current window, and any other value throws ArgumentException. Setting Nothing
            ''' just drops the reference; it does not close the window.
            ''' </summary>
            Public Property Window_Main() As Window_Main
                Get
                    Me.m_Window_Main = Create__Instance__(Me.m_Window_Main)
                    Return Me.m_Window_Main
                End Get
                Set(ByVal value As Window_Main)
                    If value Is Me.m_Window_Main Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Me.m_Window_Main)
                End Set
            End Property

            ''' <summary>
            ''' Same create-on-read, Nothing-only-set pattern as Window_Main, applied to its own
            ''' field.
            ''' </summary>
            Public Property WindowCrop() As WindowCrop
                Get
                    Me.m_WindowCrop = Create__Instance__(Me.m_WindowCrop)
                    Return Me.m_WindowCrop
                End Get
                Set(ByVal value As WindowCrop)
                    If value Is Me.m_WindowCrop Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Me.m_WindowCrop)
                End Set
            End Property

            Public Property WindowSetFileAss() As WindowSetFileAss
                Get
                    Me.m_WindowSetFileAss = Create__Instance__(Me.m_WindowSetFileAss)
                    Return Me.m_WindowSetFileAss
                End Get
                Set(ByVal value As WindowSetFileAss)
                    If value Is Me.m_WindowSetFileAss Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Me.m_WindowSetFileAss)
                End Set
            End Property

            Public Property WindowSetup() As WindowSetup
                Get
                    Me.m_WindowSetup = Create__Instance__(Me.m_WindowSetup)
                    Return Me.m_WindowSetup
                End Get
                Set(ByVal value As WindowSetup)
                    If value Is Me.m_WindowSetup Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Me.m_WindowSetup)
                End Set
            End Property

            Public Property WindowStart() As WindowStart
                Get
                    Me.m_WindowStart = Create__Instance__(Me.m_WindowStart)
                    Return Me.m_WindowStart
                End Get
                Set(ByVal value As WindowStart)
                    If value Is Me.m_WindowStart Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Me.m_WindowStart)
                End Set
            End Property
            ''' <summary>
            ''' Returns the given instance unchanged unless it is Nothing, and only then constructs
            ''' T. The per-thread table makes T's constructor throw InvalidOperationException if it
            ''' reads the same My.Windows property, instead of recursing without end.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    If MyWindows.s_WindowBeingCreated IsNot Nothing Then
                        If MyWindows.s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' The table is ThreadStatic, so each thread creates its own lazily and one
                        ' thread's construction never trips another's guard.
                        MyWindows.s_WindowBeingCreated = New Global.System.Collections.Hashtable()

                    End If
                    MyWindows.s_WindowBeingCreated.Add(GetType(T), Nothing)
                    ' A new window is made only when the stored field is Nothing; otherwise the
                    ' existing one is returned. The type leaves the table once its constructor
                    ' ends, so a property set to Nothing makes a new window when read again.
                    Try
                        Return New T()
                    Finally
                        ' Finally removes the key even when the constructor throws, so a later
                        ' read can retry rather than hit the guard.
                        MyWindows.s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                End If
                Return instance
            End Function
            ''' <summary>
            ''' Takes the field ByRef so that clearing it clears the caller's field; the window
            ''' object itself is not touched.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)

                instance = Nothing

            End Sub
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub
            ''' <summary>
            ''' Equals, GetHashCode, ToString and the Friend GetType overload each defer to the base
            ''' or return MyWindows, and carry EditorBrowsable Never so they are hidden from
            ''' IntelliSense.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Global.System.Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function
        End Class
    End Module
End Namespace

#End If
