' Makes the application the handler and default program for JPEG, TIFF, BMP, GIF and PNG files,
' both by writing shell registry keys and through the Windows default-programs COM interfaces.
' SetFileAssoc runs the static registry pass SetRegFileAssoc first and then SetVistaFileAssoc,
' which asks IApplicationAssociationRegistration whether the registered name is already the
' effective default and claims all its associations if not. In the window flow, CheckFileAss
' queries first, and the Yes button then calls SetFileAssVista, which works on the pAAR object
' that the query left alive. The pAAR field is the state shared by these calls, and it is released
' again when the window closes.
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Text


''' <summary>
''' Logik-Klasse für WindowSetFileAss.xaml
''' </summary>
Public Class WindowSetFileAss
    ''' <summary>
    ''' Members keep the native enumeration order, so their implicit values 0 to 3 are what the COM
    ''' methods receive; reordering them would change the meaning of each call.
    ''' </summary>
    Enum ASSOCIATIONTYPE
        AT_FILEEXTENSION
        AT_URLPROTOCOL
        AT_STARTMENUCLIENT
        AT_MIMETYPE
    End Enum

    ''' <summary>
    ''' Implicit values 0, 1 and 2 follow the native order; AL_EFFECTIVE (1) is the level the
    ''' queries below use, the one that reflects what the current user actually gets.
    ''' </summary>
    Enum ASSOCIATIONLEVEL
        AL_MACHINE
        AL_EFFECTIVE
        AL_USER
    End Enum

    ''' <summary>
    ''' With InterfaceIsIUnknown, methods are bound by their position in the native vtable after the
    ''' three IUnknown slots, so every method keeps its slot and its declared order whether or not
    ''' it is called; the Guid must equal IID_ApplicationAssociationRegistration below.
    ''' </summary>
    <ComImport()> _
        <Guid("4e530b0a-e611-4c77-a3ac-9031d022281b")> _
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Interface IApplicationAssociationRegistration
        Function QueryCurrentDefault( _
            <[In](), MarshalAs(UnmanagedType.LPWStr)> ByRef pszQuery As StringBuilder, _
            <[In]()> ByRef atQueryType As ASSOCIATIONTYPE, _
            <[In]()> ByRef alQueryLevel As ASSOCIATIONLEVEL, _
            <MarshalAs(UnmanagedType.LPWStr), Out()> ByRef ppszAssociation As String) As IntPtr

        Function QueryAppIsDefault( _
            <[In](), MarshalAs(UnmanagedType.LPWStr)> ByRef ByRefpszQuery As StringBuilder, _
            <[In]()> ByRef atQueryType As ASSOCIATIONTYPE, _
            <[In]()> ByRef alQueryLevel As ASSOCIATIONLEVEL, _
            <[In](), MarshalAs(UnmanagedType.LPWStr)> ByRef pszAppRegistryName As StringBuilder, _
            <Out()> ByVal pfDefault As Boolean) As IntPtr

        ''' <summary>
        ''' PreserveSig hands the native HRESULT back as the IntPtr result instead of turning a
        ''' failing HRESULT into an exception; the default flag comes back through the ByRef out
        ''' parameter.
        ''' </summary>
        <PreserveSig()> _
        Function QueryAppIsDefaultAll( _
            <[In]()> ByVal alQueryLevel As ASSOCIATIONLEVEL, _
            <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszAppRegistryName As String, _
            <Out()> ByRef pfDefault As Boolean) As IntPtr

        Function SetAppAsDefault( _
            <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszAppRegistryName As StringBuilder, _
            <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszSet As StringBuilder, _
            <[In]()> ByVal atSetType As ASSOCIATIONTYPE) As IntPtr

        ''' <summary>
        ''' PreserveSig again, so a failure comes back as a returned HRESULT rather than an
        ''' exception; this call claims every association that the registered application lists
        ''' under its Capabilities key.
        ''' </summary>
        <PreserveSig()> _
        Function SetAppAsDefaultAll( _
            <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszAppRegistryName As String) As IntPtr

        Function ClearUserAssociations()

    End Interface

    ''' <summary>
    ''' The native interface has this one method after IUnknown, so its slot position is fixed.
    ''' </summary>
    <ComImport()> _
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        <Guid("1f76a169-f994-40ac-8fc8-0959e8874710")> _
    Interface IApplicationAssociationRegistrationUI

        Function LaunchAdvancedAssociationUI( _
               <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszAppRegName As String)
    End Interface
    ''' <summary>
    ''' Each IID repeats the Guid attribute of its interface and each CLSID names the system class
    ''' that implements it; CoCreateInstance needs both, and a mismatched pair makes creation fail
    ''' with a nonzero HRESULT.
    ''' </summary>
    Private Shared IID_ApplicationAssociationRegistration As New Guid("{4E530B0A-E611-4C77-A3AC-9031D022281B}")
    Private Shared CLSID_ApplicationAssociationRegistration As New Guid("{591209C7-767B-42B2-9FBA-44EE4615F2C7}")
    Private Shared IID_ApplicationAssociationRegistrationUI As New Guid("{1F76A169-F994-40AC-8FC8-0959E8874710}")
    Private Shared CLSID_ApplicationAssociationRegistrationUI As New Guid("{1968106D-F3B5-44CF-890E-116FCB9ECEF1}")

    ''' <summary>
    ''' Context flag for an in-process server, so the COM object is loaded into this process.
    ''' </summary>
    Private Const CLSCTX_INPROC = 1
    ''' <summary>
    ''' The registered-application name passed to the COM calls ends in an explicit null char. It
    ''' must match the RegisteredApplications value name written by
    ''' PBYFunctionClass.FileAssoc.SetRegFileAssoc, because the default-programs interface looks
    ''' the application up by that name.
    ''' </summary>
    Private Const FileAssName As String = "Photo-Bonny2Viewer" & vbNullChar
    ''' <summary>
    ''' Created and released within LoadUI only.
    ''' </summary>
    Private pAARUI As IApplicationAssociationRegistrationUI
    ''' <summary>
    ''' Shared state: CheckFileAss and SetVistaFileAssoc create it, SetFileAssVista uses it without
    ''' creating it, and the Closing handler releases it.
    ''' </summary>
    Private pAAR As IApplicationAssociationRegistration

    ''' <summary>
    ''' The two overloads differ only in the type of Result, so the marshaler wraps the returned
    ''' interface pointer in the matching runtime-callable wrapper; the Guids go ByRef because the
    ''' native function takes pointers to them.
    ''' </summary>
    <DllImport("OLE32.DLL")> _
    Public Shared Function CoCreateInstance(ByRef ClassGuid As Guid, ByVal pUnkOuter As IntPtr, ByVal dwClsContext As Integer, ByRef InterfaceGuid As Guid, ByRef Result As IApplicationAssociationRegistration) As IntPtr
    End Function

    <DllImport("OLE32.DLL")> _
    Public Shared Function CoCreateInstance(ByRef ClassGuid As Guid, ByVal pUnkOuter As IntPtr, ByVal dwClsContext As Integer, ByRef InterfaceGuid As Guid, ByRef Result As IApplicationAssociationRegistrationUI) As IntPtr
    End Function
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Opens the system dialog where the user picks which file types go to the registered
    ''' application. A nonzero HRESULT skips the launch, and the object is released as soon as the
    ''' call returns.
    ''' </summary>
    Private Sub LoadUI()
        Dim hresult As Integer
        Try
            hresult = CoCreateInstance(CLSID_ApplicationAssociationRegistrationUI, IntPtr.Zero, CLSCTX_INPROC, IID_ApplicationAssociationRegistrationUI, pAARUI)
            If hresult = 0 Then
                pAARUI.LaunchAdvancedAssociationUI(FileAssName)
                Marshal.ReleaseComObject(pAARUI)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when QueryAppIsDefaultAll reports the registered name as the default at
    ''' the effective level. A nonzero creation HRESULT falls through to the implicit False, a
    ''' throwing query sets False, and an outer exception returns Nothing, which is False for a
    ''' Boolean. On True the object is released; on False pAAR stays alive so SetFileAssVista can
    ''' use it.
    ''' </summary>
    Friend Function CheckFileAss() As Boolean
        Dim hresult As Integer
        Dim pDefault As Boolean
        Try
            hresult = CoCreateInstance(CLSID_ApplicationAssociationRegistration, IntPtr.Zero, CLSCTX_INPROC, IID_ApplicationAssociationRegistration, pAAR)
            If hresult = 0 Then
                Try
                    pAAR.QueryAppIsDefaultAll(ASSOCIATIONLEVEL.AL_EFFECTIVE, FileAssName, pDefault)
                Catch ex As Exception
                    pDefault = False
                End Try
                If pDefault Then
                    Marshal.ReleaseComObject(pAAR)
                End If
                Return pDefault
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Precondition: pAAR must already hold an object, as left by CheckFileAss returning False. If
    ''' it is Nothing, the calls throw and the Try blocks absorb the exceptions, so no association
    ''' is set.
    ''' </summary>
    Friend Sub SetFileAssVista()
        Dim hresult As Integer = 0
        Try
            If hresult = 0 Then
                Try
                    pAAR.SetAppAsDefaultAll(FileAssName)
                Catch ex As Exception

                End Try
                ' Releases the wrapper after the attempt, whether or not SetAppAsDefaultAll threw.
                Marshal.ReleaseComObject(pAAR)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Me.Close raises Closing, whose handler also releases pAAR inside its own Try.
    ''' </summary>
    Private Sub ButtonYes_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonYes.Click
        SetFileAssVista()
        Me.Close()
    End Sub
    ''' <summary>
    ''' Releases whatever pAAR holds when the window closes. This covers the path where CheckFileAss
    ''' returned False and the user never pressed Yes. Exceptions, such as those from a pAAR that is
    ''' Nothing, are discarded.
    ''' </summary>
    Private Sub WindowSetFileAss_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            Marshal.ReleaseComObject(pAAR)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs the same query as CheckFileAss but acts on the result itself. When the name is not yet
    ''' the effective default, it calls SetAppAsDefaultAll and releases pAAR. When the name is
    ''' already the default, pAAR stays held until the window's Closing handler releases it.
    ''' </summary>
    Friend Sub SetVistaFileAssoc()
        Dim hresult As Integer
        Dim pDefault As Boolean
        Try
            hresult = CoCreateInstance(CLSID_ApplicationAssociationRegistration, IntPtr.Zero, CLSCTX_INPROC, IID_ApplicationAssociationRegistration, pAAR)
            If hresult = 0 Then
                Try
                    pAAR.QueryAppIsDefaultAll(ASSOCIATIONLEVEL.AL_EFFECTIVE, FileAssName, pDefault)
                Catch ex As Exception
                    pDefault = False
                End Try
                ' A failing query leaves pDefault False, so the set is still attempted.
                If pDefault = False Then
                    Try
                        pAAR.SetAppAsDefaultAll(FileAssName)
                    Catch ex As Exception
                    End Try
                    Marshal.ReleaseComObject(pAAR)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Order matters: the registry pass writes the Capabilities and ProgID keys that
    ''' SetAppAsDefaultAll reads, so it must run before SetVistaFileAssoc.
    ''' </summary>
    Friend Sub SetFileAssoc()
        SetRegFileAssoc()
        SetVistaFileAssoc()
    End Sub

    ''' <summary>
    ''' Shared and independent of pAAR, so it can run without the window's COM state. Each hive is
    ''' written in its own Try block, so a failure in one, for example when the process may not
    ''' write HKEY_LOCAL_MACHINE, still lets the later blocks run. CreateSubKey opens existing keys
    ''' or creates missing ones, so repeated runs overwrite the same values.
    ''' </summary>
    Friend Shared Sub SetRegFileAssoc()
        'Anmelden
        'HKEY_CLASSES_ROOT
        '   Applications
        '       'BraviMexViewer.exe'
        '           shell
        '              open
        '                 command = ""C:\Program Files (x86)\BraviMex\BraviMexViewer.exe" "%1""
        '  'BraviMexViewer.jpgimage' 
        '  shell
        '     open
        '       command = ""C:\Program Files (x86)\BraviMex\BraviMexViewer.exe" "%1""
        '  'RegisteredApplications'
        Dim RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot
        Try
            ' The Applications key gives the executable an open command that the shell can use
            ' from Open With, independent of any ProgID.
            RegKey = Registry.ClassesRoot.CreateSubKey("Applications\BraviMexViewer.exe\shell\open\command")
            ' With DirectoryPath C:\My Apps this writes "C:\My Apps\BraviMexViewer.exe" "%1". The
            ' quotes keep a path with spaces as one argument, and the shell replaces %1 with the
            ' opened file's path.
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey.Close()
        Catch ex As Exception

        End Try

        Try
            ' Writes one ProgID per image format, each with the same quoted command, so every
            ' format opens in the same executable.
            RegKey = Registry.ClassesRoot.CreateSubKey("BraviMexViewer.jpgimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey = Registry.ClassesRoot.CreateSubKey("BraviMexViewer.tifimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey = Registry.ClassesRoot.CreateSubKey("BraviMexViewer.bmpimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey = Registry.ClassesRoot.CreateSubKey("BraviMexViewer.gifimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey = Registry.ClassesRoot.CreateSubKey("BraviMexViewer.pngimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey.Close()
        Catch ex As Exception

        End Try

        Try
            ' Writes the same ProgIDs under HKEY_LOCAL_MACHINE\Software\Classes, the machine-wide
            ' source that HKEY_CLASSES_ROOT merges with the per-user classes.
            RegKey = Registry.LocalMachine.CreateSubKey("Software\Classes\BraviMexViewer.jpgimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey = Registry.LocalMachine.CreateSubKey("Software\Classes\BraviMexViewer.tifimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey = Registry.LocalMachine.CreateSubKey("Software\Classes\BraviMexViewer.bmpimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey = Registry.LocalMachine.CreateSubKey("Software\Classes\BraviMexViewer.gifimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey = Registry.LocalMachine.CreateSubKey("Software\Classes\BraviMexViewer.pngimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey.Close()
        Catch ex As Exception

        End Try

        Try
            ' The Capabilities key describes the application to the default-programs system with a
            ' display name and a description value.
            RegKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\BraviMex\Viewer\Capabilities")
            RegKey.SetValue("ApplicationName", "LanleVan")
            RegKey.SetValue("ApplicationDescription", "http://www.viewer-app.example")
            ' Maps seven extensions onto five ProgIDs: .jpg and .jpeg both use the jpgimage
            ' ProgID, and .tif and .tiff both use the tifimage ProgID. Each ProgID named here must
            ' match one written in the blocks above.
            RegKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\BraviMex\Viewer\Capabilities\FileAssociations")
            RegKey.SetValue(".jpeg", "BraviMexViewer.jpgimage")
            RegKey.SetValue(".jpg", "BraviMexViewer.jpgimage")
            RegKey.SetValue(".tif", "BraviMexViewer.tifimage")
            RegKey.SetValue(".tiff", "BraviMexViewer.tifimage")
            RegKey.SetValue(".bmp", "BraviMexViewer.bmpimage")
            RegKey.SetValue(".gif", "BraviMexViewer.gifimage")
            RegKey.SetValue(".png", "BraviMexViewer.pngimage")
            ' This entry under RegisteredApplications is how the default-programs system finds the
            ' Capabilities key.
            RegKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\RegisteredApplications")
            ' The value data is the Capabilities path relative to HKEY_LOCAL_MACHINE.
            RegKey.SetValue("BraviMexViewer", "Software\BraviMex\Viewer\Capabilities")
            RegKey.Close()
        Catch ex As Exception

        End Try

        Try
            ' Per-user copies of the ProgIDs. HKEY_CURRENT_USER\Software\Classes takes precedence
            ' over the machine entries in the merged HKEY_CLASSES_ROOT view, so these still apply
            ' when the machine blocks failed.
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Classes\BraviMexViewer.jpgimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")

            RegKey = Registry.CurrentUser.CreateSubKey("Software\Classes\BraviMexViewer.tifimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Classes\BraviMexViewer.bmpimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Classes\BraviMexViewer.gifimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Classes\BraviMexViewer.pngimage\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")
            RegKey.Close()
        Catch ex As Exception

        End Try

        Try
            ' Per-user version of the Applications key, which the UserChoice Progid values further
            ' down name.
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Classes\Applications\BraviMexViewer.exe\shell\open\command")
            RegKey.SetValue("", """" + My.Application.Info.DirectoryPath + "\BraviMexViewer.exe"" ""%1""")

            ' Explorer's per-user FileExts entries, whose Application value names the executable
            ' chosen for each extension; they cover the same seven extensions as FileAssociations.
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.jpg")
            RegKey.SetValue("Application", "BraviMexViewer.exe")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.bmp")
            RegKey.SetValue("Application", "BraviMexViewer.exe")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.png")
            RegKey.SetValue("Application", "BraviMexViewer.exe")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.gif")
            RegKey.SetValue("Application", "BraviMexViewer.exe")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.tif")
            RegKey.SetValue("Application", "BraviMexViewer.exe")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.jpeg")
            RegKey.SetValue("Application", "BraviMexViewer.exe")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.tiff")
            RegKey.SetValue("Application", "BraviMexViewer.exe")
            ' This Progid names the Applications\BraviMexViewer.exe key, whose open command is
            ' written above in this block.
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.jpg\UserChoice")
            RegKey.SetValue("Progid", "Applications\BraviMexViewer.exe")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.bmp\UserChoice")
            RegKey.SetValue("Progid", "Applications\BraviMexViewer.exe")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.png\UserChoice")
            RegKey.SetValue("Progid", "Applications\BraviMexViewer.exe")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.gif\UserChoice")
            RegKey.SetValue("Progid", "Applications\BraviMexViewer.exe")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.tif\UserChoice")
            RegKey.SetValue("Progid", "Applications\BraviMexViewer.exe")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.jpeg\UserChoice")
            RegKey.SetValue("Progid", "Applications\BraviMexViewer.exe")
            RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.tiff\UserChoice")
            RegKey.SetValue("Progid", "Applications\BraviMexViewer.exe")
            RegKey.Close()
        Catch ex As Exception

        End Try


    End Sub
End Class
