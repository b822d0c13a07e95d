Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly typed resource class for the texts of the windows.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module UI_Text
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("BraviMex.UI_Text", GetType(UI_Text).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ButtonCancel() As String
            Get
                Return ResourceManager.GetString("ButtonCancel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ButtonDefault() As String
            Get
                Return ResourceManager.GetString("ButtonDefault", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ButtonOK() As String
            Get
                Return ResourceManager.GetString("ButtonOK", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ButtonOpen() As String
            Get
                Return ResourceManager.GetString("ButtonOpen", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ButtonRoateL() As String
            Get
                Return ResourceManager.GetString("ButtonRoateL", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ButtonRoateR() As String
            Get
                Return ResourceManager.GetString("ButtonRoateR", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ButtonSave() As String
            Get
                Return ResourceManager.GetString("ButtonSave", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Done() As String
            Get
                Return ResourceManager.GetString("Done", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EXIF_Author() As String
            Get
                Return ResourceManager.GetString("EXIF_Author", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Million() As String
            Get
                Return ResourceManager.GetString("Million", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MyControlPBYButton_About_ToolTip() As String
            Get
                Return ResourceManager.GetString("MyControlPBYButton_About_ToolTip", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MyControlPBYButton_HomePage_ToolTip() As String
            Get
                Return ResourceManager.GetString("MyControlPBYButton_HomePage_ToolTip", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MyControlPBYButton_Setup_ToolTip() As String
            Get
                Return ResourceManager.GetString("MyControlPBYButton_Setup_ToolTip", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_ButtonCrop() As String
            Get
                Return ResourceManager.GetString("PBY_ButtonCrop", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_Button_FrameDel() As String
            Get
                Return ResourceManager.GetString("PBY_Button_FrameDel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_Button_IconDel() As String
            Get
                Return ResourceManager.GetString("PBY_Button_IconDel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_CheckBoxSaveEXIF() As String
            Get
                Return ResourceManager.GetString("PBY_CheckBoxSaveEXIF", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_CheckBoxSaveUserName() As String
            Get
                Return ResourceManager.GetString("PBY_CheckBoxSaveUserName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_CheckcBoxAutoSetFileAssoc() As String
            Get
                Return ResourceManager.GetString("PBY_CheckcBoxAutoSetFileAssoc", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_FileOpenErr() As String
            Get
                Return ResourceManager.GetString("PBY_FileOpenErr", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_FrameSize() As String
            Get
                Return ResourceManager.GetString("PBY_FrameSize", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_IconAdd() As String
            Get
                Return ResourceManager.GetString("PBY_IconAdd", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_IconSize() As String
            Get
                Return ResourceManager.GetString("PBY_IconSize", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_ImageOpen_Filter() As String
            Get
                Return ResourceManager.GetString("PBY_ImageOpen_Filter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_InfoAutoSetFileAssoc() As String
            Get
                Return ResourceManager.GetString("PBY_InfoAutoSetFileAssoc", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_InfoSaveEXIF() As String
            Get
                Return ResourceManager.GetString("PBY_InfoSaveEXIF", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_InfoSaveUserName() As String
            Get
                Return ResourceManager.GetString("PBY_InfoSaveUserName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_MoreFrame() As String
            Get
                Return ResourceManager.GetString("PBY_MoreFrame", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_MoreIcon() As String
            Get
                Return ResourceManager.GetString("PBY_MoreIcon", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_Pencil_Clear() As String
            Get
                Return ResourceManager.GetString("PBY_Pencil_Clear", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_RB_Erase() As String
            Get
                Return ResourceManager.GetString("PBY_RB_Erase", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_ResizeTitle() As String
            Get
                Return ResourceManager.GetString("PBY_ResizeTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_Resize_1280() As String
            Get
                Return ResourceManager.GetString("PBY_Resize_1280", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_Resize_1600() As String
            Get
                Return ResourceManager.GetString("PBY_Resize_1600", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_Resize_2560() As String
            Get
                Return ResourceManager.GetString("PBY_Resize_2560", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_Resize_320() As String
            Get
                Return ResourceManager.GetString("PBY_Resize_320", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_Resize_3264() As String
            Get
                Return ResourceManager.GetString("PBY_Resize_3264", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_Resize_4000() As String
            Get
                Return ResourceManager.GetString("PBY_Resize_4000", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_Resize_640() As String
            Get
                Return ResourceManager.GetString("PBY_Resize_640", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_Resize_800() As String
            Get
                Return ResourceManager.GetString("PBY_Resize_800", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_Resize_96() As String
            Get
                Return ResourceManager.GetString("PBY_Resize_96", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_Resize_Osize() As String
            Get
                Return ResourceManager.GetString("PBY_Resize_Osize", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_TextBlock_PencilSize() As String
            Get
                Return ResourceManager.GetString("PBY_TextBlock_PencilSize", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_Button_NoCrop() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_Button_NoCrop", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_ByFrame() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_ByFrame", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_CheckBox_ShowFrame() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_CheckBox_ShowFrame", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_Text() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_Text", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_WH_16_10() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_WH_16_10", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_WH_16_9() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_WH_16_9", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_WH_1_1() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_WH_1_1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_WH_2_3() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_WH_2_3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_WH_3_2() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_WH_3_2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_WH_3_4() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_WH_3_4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_WH_3_5() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_WH_3_5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_WH_4_3() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_WH_4_3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_WH_5_3() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_WH_5_3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowCrop_WH_None() As String
            Get
                Return ResourceManager.GetString("PBY_WindowCrop_WH_None", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowMain_Frist() As String
            Get
                Return ResourceManager.GetString("PBY_WindowMain_Frist", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowSetupCopyright() As String
            Get
                Return ResourceManager.GetString("PBY_WindowSetupCopyright", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowSetup_ButtonOpenLib() As String
            Get
                Return ResourceManager.GetString("PBY_WindowSetup_ButtonOpenLib", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowSetup_CanotOpenLib() As String
            Get
                Return ResourceManager.GetString("PBY_WindowSetup_CanotOpenLib", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PBY_WindowSetup_InfoOpenLib() As String
            Get
                Return ResourceManager.GetString("PBY_WindowSetup_InfoOpenLib", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TenMillion() As String
            Get
                Return ResourceManager.GetString("TenMillion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WindowMainTitle() As String
            Get
                Return ResourceManager.GetString("WindowMainTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WindowSetupTitle() As String
            Get
                Return ResourceManager.GetString("WindowSetupTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Window_MainTitle() As String
            Get
                Return ResourceManager.GetString("Window_MainTitle", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
