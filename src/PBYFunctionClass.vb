Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Windows

Friend Class PBYFunctionClass
#Region "Security"

    Friend Shared Sub CheckTrueFB(ByVal s As String)
        If s Is Nothing OrElse s.Length <= 1 OrElse Left(s, 2) <> "fb" Then Exit Sub
        s = s.Replace("fb", "")
        Dim str As String
        str = ReadRegistryKey("Face-Bon Pro", "SNCode", "SN", "FBP")
        If str.ToLower.Contains("sn") Then
            Try
                WriteRegistryKey("Face-Bon Pro", "SNCode", "SN", " " + s)
                WriteRegistryKey("Face-Bon Pro", "SNCode", "PCode", " " + s)
                WriteRegistryKey("Face-Bon Pro", "SNCode", "ACode", " " + s)
                System.Diagnostics.Process.Start("http://www.image-tools.example/?Form=PBY2FBP")
            Catch ex As Exception
            End Try
        End If
        str = ReadRegistryKey("Face-Bon", "SNCode", "SN", "FB1")
        If str.ToLower.Contains("fb160717846") Or str.ToLower.Contains("fb161021942") Then
            Try
                WriteRegistryKey("Face-Bon", "SNCode", "SN", " " + s)
                WriteRegistryKey("Face-Bon", "SNCode", "PCode", " " + s)
                System.Diagnostics.Process.Start("http://www.image-tools.example/?Form=PBY2FB")
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region


#Region "Public Property"
    Private NotInheritable Class StateBinder
        Inherits SerializationBinder
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            For Each t As Type In New Type() {GetType(myState1), GetType(mySetting), GetType(System.Windows.WindowState)}
                If t.FullName = typeName Then Return t
            Next
            Throw New SerializationException("Unexpected type: " & typeName)
        End Function
    End Class

    <Serializable()> Friend Class myState1
        Public WindowState As WindowState
        Public WindowWidth As Double
        Public WindowHeight As Double
        Public LastUpdateDate As Date
        Public LastadBackDate As Date
        Public LastHomeByYearDate As Date
        Public SizeOfFrames As Double
        Public SizeOfIcons As Double
        Public ShowFrameOnCrop As Boolean
        Friend Sub New()
            SetDefault()
        End Sub
        Friend Sub SetDefault()
            WindowState = Windows.WindowState.Normal
            WindowWidth = 800.0
            WindowHeight = 600.0
            LastUpdateDate = Now()
            LastadBackDate = Now()
            LastHomeByYearDate = Now.AddDays(45)
            SizeOfFrames = 100.0
            SizeOfIcons = 75.0
            ShowFrameOnCrop = False
        End Sub
        Friend Sub GetValue(ByVal Value As myState1)
            WindowState = Value.WindowState
            WindowWidth = Value.WindowWidth
            WindowHeight = Value.WindowHeight
            LastUpdateDate = Value.LastUpdateDate
            LastadBackDate = Value.LastadBackDate
            LastHomeByYearDate = Value.LastHomeByYearDate
            SizeOfFrames = Value.SizeOfFrames
            SizeOfIcons = Value.SizeOfIcons
            ShowFrameOnCrop = Value.ShowFrameOnCrop
        End Sub
        Friend Sub Load()
            Dim strpath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Photo-Selvotec")
            If Not Directory.Exists(strpath) Then
                Directory.CreateDirectory(strpath)
            End If
            strpath = System.IO.Path.Combine(strpath, "PBYState.pby")
            If IO.File.Exists(strpath) Then
                Try
                    Dim st As Stream
                    Dim sf As IFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    sf.Binder = New StateBinder()
                    st = New FileStream(strpath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Try
                        Dim rd As myState1 = DirectCast(sf.Deserialize(st), myState1)
                        GetValue(rd)
                    Catch ex As Exception
                    End Try
                    st.Close()
                Catch ex As Exception
                    SetDefault()
                Finally
                End Try
            Else
                SetDefault()
                LastHomeByYearDate = Nothing
            End If
        End Sub
        Friend Sub Save()
            Dim strpath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Photo-Selvotec")
            If Not Directory.Exists(strpath) Then
                Directory.CreateDirectory(strpath)
            End If
            strpath = System.IO.Path.Combine(strpath, "PBYState.pby")
            Try
                Dim st As FileStream
                Dim sf As IFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                st = New FileStream(strpath, FileMode.Create, FileAccess.Write, FileShare.None)
                Try
                    sf.Serialize(st, Me)
                Catch ex As Exception
                End Try
                st.Close()
            Catch ex As Exception
            Finally
                Try
                Catch ex As Exception
                End Try
            End Try
        End Sub
    End Class
    <Serializable()> Friend Class mySetting
        Public SaveEXIF As Boolean
        Public AutoSetFileAssoc As Boolean
        Public SaveUserName As Boolean
        Public AuthorName As String = ""
        Public Copyright As String = ""
        Friend Sub New()
            SetDefault()
        End Sub
        Friend Sub SetDefault()
            SaveEXIF = True
            AutoSetFileAssoc = False
            SaveUserName = True
        End Sub
        Friend Sub GetValue(ByVal Value As mySetting)
            SaveEXIF = Value.SaveEXIF
            AutoSetFileAssoc = Value.AutoSetFileAssoc
            SaveUserName = Value.SaveUserName
            AuthorName = Value.AuthorName
            Copyright = Value.Copyright
        End Sub
        Friend Sub Load()
            Dim strpath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Photo-Selvotec")
            If Not Directory.Exists(strpath) Then
                Directory.CreateDirectory(strpath)
            End If
            strpath = System.IO.Path.Combine(strpath, "PBYSetting.pby")
            If IO.File.Exists(strpath) Then
                Try
                    Dim st As Stream
                    Dim sf As IFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    sf.Binder = New StateBinder()
                    st = New FileStream(strpath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Try
                        Dim rd As mySetting = DirectCast(sf.Deserialize(st), mySetting)
                        GetValue(rd)
                    Catch ex As Exception
                    End Try
                    st.Close()
                Catch ex As Exception
                    SetDefault()
                Finally
                End Try
            Else
                SetDefault()
            End If
        End Sub
        Friend Sub Save()
            Dim strpath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Photo-Selvotec")
            If Not Directory.Exists(strpath) Then
                Directory.CreateDirectory(strpath)
            End If
            strpath = System.IO.Path.Combine(strpath, "PBYSetting.pby")
            Try
                Dim st As FileStream
                Dim sf As IFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                st = New FileStream(strpath, FileMode.Create, FileAccess.Write, FileShare.Write)
                Try
                    sf.Serialize(st, Me)
                Catch ex As Exception
                End Try
                st.Close()
            Catch ex As Exception
            Finally
                Try
                Catch ex As Exception
                End Try
            End Try
        End Sub
    End Class



    Friend Class FileAssoc
        <DllImport("OLE32.DLL", EntryPoint:="CoCreateInstance")> _
        Public Shared Function CoCreateInstance( _
            ByRef ClassGuid As Guid, _
            ByVal pUnkOuter As IntPtr, _
            ByVal dwClsContext As Integer, _
            ByRef InterfaceGuid As Guid, _
            ByRef Result As IApplicationAssociationRegistration) As IntPtr
        End Function

        <DllImport("OLE32.DLL", EntryPoint:="CoCreateInstance")> _
        Public Shared Function CoCreateInstance( _
            ByRef ClassGuid As Guid, _
            ByVal pUnkOuter As IntPtr, _
            ByVal dwClsContext As Integer, _
            ByRef InterfaceGuid As Guid, _
            ByRef Result As IApplicationAssociationRegistrationUI) As IntPtr
        End Function

        Private Shared IID_ApplicationAssociationRegistration As New Guid("{4E530B0A-E611-4C77-A3AC-9031D022281B}")
        Private Shared CLSID_ApplicationAssociationRegistration As New Guid("{591209C7-767B-42B2-9FBA-44EE4615F2C7}")
        Private Shared IID_ApplicationAssociationRegistrationUI As New Guid("{1F76A169-F994-40AC-8FC8-0959E8874710}")
        Private Shared CLSID_ApplicationAssociationRegistrationUI As New Guid("{1968106D-F3B5-44CF-890E-116FCB9ECEF1}")

        Private Const CLSCTX_INPROC As Integer = &H1
        Private Const FileAssName As String = "Photo-Bonny2Viewer" & vbNullChar

        Private pAAR As IApplicationAssociationRegistration
        Public Enum ASSOCIATIONLEVEL
            AL_MACHINE
            AL_EFFECTIVE
            AL_USER
        End Enum

        Public Enum ASSOCIATIONTYPE
            AT_FILEEXTENSION
            AT_URLPROTOCOL
            AT_STARTMENUCLIENT
            AT_MIMETYPE
        End Enum

        <ComImport(), Guid("4e530b0a-e611-4c77-a3ac-9031d022281b"), _
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        Public Interface IApplicationAssociationRegistration
            Function QueryCurrentDefault( _
              <[In](), MarshalAs(UnmanagedType.LPWStr)> ByRef pszQuery As System.Text.StringBuilder, _
              <[In]()> ByRef atQueryType As ASSOCIATIONTYPE, _
              <[In]()> ByRef alQueryLevel As ASSOCIATIONLEVEL, _
              <Out(), MarshalAs(UnmanagedType.LPWStr)> ByRef ppszAssociation As String) As IntPtr

            Function QueryAppIsDefault( _
              <[In](), MarshalAs(UnmanagedType.LPWStr)> ByRef ByRefpszQuery As System.Text.StringBuilder, _
              <[In]()> ByRef atQueryType As ASSOCIATIONTYPE, _
              <[In]()> ByRef alQueryLevel As ASSOCIATIONLEVEL, _
              <[In](), MarshalAs(UnmanagedType.LPWStr)> ByRef pszAppRegistryName As System.Text.StringBuilder, _
              <Out()> ByVal pfDefault As Boolean) As IntPtr

            <PreserveSig()> _
            Function QueryAppIsDefaultAll(<[In]()> ByVal alQueryLevel As ASSOCIATIONLEVEL, <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszAppRegistryName As String, <Out()> ByRef pfDefault As Boolean) As IntPtr

            Function SetAppAsDefault( _
              <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszAppRegistryName As System.Text.StringBuilder, _
              <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszSet As System.Text.StringBuilder, _
              <[In]()> ByVal atSetType As ASSOCIATIONTYPE) As IntPtr

            <PreserveSig()> _
            Function SetAppAsDefaultAll( _
              <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszAppRegistryName As String) As IntPtr

            Function ClearUserAssociations() As Object
        End Interface

        <ComImport(), Guid("1f76a169-f994-40ac-8fc8-0959e8874710"), _
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        Public Interface IApplicationAssociationRegistrationUI
            Function LaunchAdvancedAssociationUI(<[In](), MarshalAs(UnmanagedType.LPWStr)> _
                                                 ByVal pszAppRegName As String) As Object
        End Interface

        Friend Sub SetVistaFileAssoc()
            Try
                Dim HResult As Integer
                HResult = CInt(CoCreateInstance(CLSID_ApplicationAssociationRegistration, _
                                            IntPtr.Zero, CLSCTX_INPROC, _
                                            IID_ApplicationAssociationRegistration, _
                                            pAAR))
                If HResult = 0 Then
                    Dim pfDefault As Boolean
                    Try
                        pAAR.QueryAppIsDefaultAll(ASSOCIATIONLEVEL.AL_EFFECTIVE, FileAssName, pfDefault)
                    Catch ex As Exception
                        pfDefault = False
                    End Try
                    If (Not pfDefault) Then
                        Try
                            pAAR.SetAppAsDefaultAll(FileAssName)
                        Catch ex As Exception
                        End Try
                    End If
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pAAR)
                End If
            Catch ex As Exception
            End Try
        End Sub

        Friend Sub SetFileAssoc()
            SetRegFileAssoc()
            SetVistaFileAssoc()
        End Sub

        Friend Sub SetRegFileAssoc()
            Dim rkUser As RegistryKey
            rkUser = Registry.ClassesRoot
            Try
                rkUser = Registry.ClassesRoot.CreateSubKey("Applications\Photo-Bonny2Viewer.exe\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser.Close()
            Catch ex As Exception
            End Try

            Try
                rkUser = Registry.ClassesRoot.CreateSubKey("BraviMexViewer.jpgimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser = Registry.ClassesRoot.CreateSubKey("BraviMexViewer.tifimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser = Registry.ClassesRoot.CreateSubKey("BraviMexViewer.bmpimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser = Registry.ClassesRoot.CreateSubKey("BraviMexViewer.gifimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser = Registry.ClassesRoot.CreateSubKey("BraviMexViewer.pngimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser.Close()
            Catch ex As Exception
            End Try


            Try
                rkUser = Registry.LocalMachine.CreateSubKey("Software\Classes\BraviMexViewer.jpgimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser = Registry.LocalMachine.CreateSubKey("Software\Classes\BraviMexViewer.tifimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser = Registry.LocalMachine.CreateSubKey("Software\Classes\BraviMexViewer.bmpimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser = Registry.LocalMachine.CreateSubKey("Software\Classes\BraviMexViewer.gifimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser = Registry.LocalMachine.CreateSubKey("Software\Classes\BraviMexViewer.pngimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser.Close()
            Catch ex As Exception
            End Try


            Try

                rkUser = Registry.LocalMachine.CreateSubKey("SOFTWARE\BraviMex\Viewer\Capabilities")
                rkUser.SetValue("ApplicationName", "Photo-Bonny")
                rkUser.SetValue("ApplicationDescription", "http://www.image-viewer.example")
                rkUser = Registry.LocalMachine.CreateSubKey("SOFTWARE\BraviMex\Viewer\Capabilities\FileAssociations")
                rkUser.SetValue(".jpeg", "BraviMexViewer.jpgimage")
                rkUser.SetValue(".jpg", "BraviMexViewer.jpgimage")
                rkUser.SetValue(".tif", "BraviMexViewer.tifimage")
                rkUser.SetValue(".tiff", "BraviMexViewer.tifimage")
                rkUser.SetValue(".bmp", "BraviMexViewer.bmpimage")
                rkUser.SetValue(".gif", "BraviMexViewer.gifimage")
                rkUser.SetValue(".png", "BraviMexViewer.pngimage")
                rkUser = Registry.LocalMachine.CreateSubKey("SOFTWARE\RegisteredApplications")
                rkUser.SetValue("Photo-Bonny2Viewer", "Software\BraviMex\Viewer\Capabilities")
                rkUser.Close()
            Catch ex As Exception
            End Try

            Try
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Classes\BraviMexViewer.jpgimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Classes\BraviMexViewer.tifimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Classes\BraviMexViewer.bmpimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Classes\BraviMexViewer.gifimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Classes\BraviMexViewer.pngimage\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser.Close()
            Catch ex As Exception
            End Try

            Try
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Classes\Applications\Photo-Bonny2Viewer.exe\shell\open\command")
                rkUser.SetValue("", """" & My.Application.Info.DirectoryPath & "\Photo-Bonny2Viewer.exe"" ""%1""")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.jpg")
                rkUser.SetValue("Application", "Photo-Bonny2Viewer.exe")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.bmp")
                rkUser.SetValue("Application", "Photo-Bonny2Viewer.exe")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.png")
                rkUser.SetValue("Application", "Photo-Bonny2Viewer.exe")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.gif")
                rkUser.SetValue("Application", "Photo-Bonny2Viewer.exe")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.tif")
                rkUser.SetValue("Application", "Photo-Bonny2Viewer.exe")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.jpeg")
                rkUser.SetValue("Application", "Photo-Bonny2Viewer.exe")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.tiff")
                rkUser.SetValue("Application", "Photo-Bonny2Viewer.exe")
                rkUser.Close()
            Catch ex As Exception
            End Try

            Try
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.jpg")
                rkUser.SetValue("Progid", "BraviMexViewer.jpgimage")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.bmp")
                rkUser.SetValue("Progid", "BraviMexViewer.bmpimage")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.png")
                rkUser.SetValue("Progid", "BraviMexViewer.pngimage")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.gif")
                rkUser.SetValue("Progid", "BraviMexViewer.gifimage")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.tif")
                rkUser.SetValue("Progid", "BraviMexViewer.tifimage")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.jpeg")
                rkUser.SetValue("Progid", "BraviMexViewer.jpgimage")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.tiff")
                rkUser.SetValue("Progid", "BraviMexViewer.tifimage")
                rkUser.Close()
            Catch ex As Exception
            End Try

            Try
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.jpg\UserChoice")
                rkUser.SetValue("Progid", "Applications\Photo-Bonny2Viewer.exe")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.bmp\UserChoice")
                rkUser.SetValue("Progid", "Applications\Photo-Bonny2Viewer.exe")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.png\UserChoice")
                rkUser.SetValue("Progid", "Applications\Photo-Bonny2Viewer.exe")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.gif\UserChoice")
                rkUser.SetValue("Progid", "Applications\Photo-Bonny2Viewer.exe")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.tif\UserChoice")
                rkUser.SetValue("Progid", "Applications\Photo-Bonny2Viewer.exe")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.jpeg\UserChoice")
                rkUser.SetValue("Progid", "Applications\Photo-Bonny2Viewer.exe")
                rkUser = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.tiff\UserChoice")
                rkUser.SetValue("Progid", "Applications\Photo-Bonny2Viewer.exe")
                rkUser.Close()
            Catch ex As Exception
            End Try

        End Sub

    End Class



#End Region


#Region "Enhance Api "
    Friend Shared Sub WriteRegistryKey(ByVal AppName As String,
                                  ByVal Section As String,
                                  ByVal Key As String,
                                  ByVal Value As Object)
        If Value IsNot Nothing Then
            Dim TempRegistry As RegistryKey = Registry.CurrentUser
            If Registry.CurrentUser.GetValue(AppName + "\" + Section) = Nothing Then
                TempRegistry = TempRegistry.CreateSubKey("Software\" + AppName + "\" + Section)
            End If
            TempRegistry.SetValue(Key, Value)
        End If
    End Sub

    Friend Shared Function ReadRegistryKey(ByVal AppName As String,
                                      ByVal Section As String,
                                      ByVal Key As String,
                                      Optional ByVal DefaultValue As Object = Nothing) As Object
        Try
            Dim TempRegistry As RegistryKey = Registry.CurrentUser
            Dim TempKey As Object
            TempRegistry = TempRegistry.OpenSubKey("Software\\" + AppName + "\\" + Section)
            TempKey = TempRegistry.GetValue(Key, DefaultValue)
            ReadRegistryKey = TempKey
        Catch
            ReadRegistryKey = DefaultValue
        End Try
    End Function
#End Region
End Class
