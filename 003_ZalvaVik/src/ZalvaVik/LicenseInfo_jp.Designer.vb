Option Strict On
Option Explicit On


Namespace ZalvaVik
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class LicenseInfo_jp
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
            MyBase.New()
        End Sub
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ZalvaVik.LicenseInfo_jp", GetType(LicenseInfo_jp).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_AboutDialog_Shown() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_AboutDialog_Shown", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_cmdChangeAppDataFolder() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_cmdChangeAppDataFolder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_cmdClose() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_cmdClose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_cmdClose_Start_() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_cmdClose_Start_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_cmdLicenseAgreement() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_cmdLicenseAgreement", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_cmdRegister() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_cmdRegister", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_cmdUpgrade() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_cmdUpgrade", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_cmdUpgrade_Purchase_() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_cmdUpgrade_Purchase_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_Label1() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_Label1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_Label2() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_Label2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadDetails_About() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadDetails_About", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadEvalDetails_Alert_for_empty_license_type_0_() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadEvalDetails_Alert_for_empty_license_type_0_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadEvalDetails_Alert_for_empty_license_type_1_() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadEvalDetails_Alert_for_empty_license_type_1_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadEvalDetails_Eval_expired_0_() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadEvalDetails_Eval_expired_0_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadEvalDetails_Eval_expired_1_() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadEvalDetails_Eval_expired_1_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadEvalDetails_Eval_expired_2_() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadEvalDetails_Eval_expired_2_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadEvalDetails_Eval_expired_3_() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadEvalDetails_Eval_expired_3_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadEvalDetails_EvaluationLicenseType() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadEvalDetails_EvaluationLicenseType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadEvalDetails_Exception() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadEvalDetails_Exception", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadEvalDetails_For_Consulting_License() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadEvalDetails_For_Consulting_License", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadEvalDetails_For_NFR_License_0_() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadEvalDetails_For_NFR_License_0_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadEvalDetails_For_NFR_License_1_() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadEvalDetails_For_NFR_License_1_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadEvalDetails_For_NFR_License_2_() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadEvalDetails_For_NFR_License_2_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutDialog_vb_LoadEvalDetails_strOutputLicenseDescription__For_Torbeno_() As String
            Get
                Return ResourceManager.GetString("AboutDialog_vb_LoadEvalDetails_strOutputLicenseDescription__For_Torbeno_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cAutoCfg_vb_ConfigureMechine() As String
            Get
                Return ResourceManager.GetString("cAutoCfg_vb_ConfigureMechine", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cAutoCfg_vb_IsItFirstTime() As String
            Get
                Return ResourceManager.GetString("cAutoCfg_vb_IsItFirstTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cInsClass_vb_Evaluation_Case_3_() As String
            Get
                Return ResourceManager.GetString("cInsClass_vb_Evaluation_Case_3_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cInsClass_vb_Evaluation_Case_4_() As String
            Get
                Return ResourceManager.GetString("cInsClass_vb_Evaluation_Case_4_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cInsClass_vb_Evaluation_Case_5_() As String
            Get
                Return ResourceManager.GetString("cInsClass_vb_Evaluation_Case_5_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cInsClass_vb_Evaluation_Case_6_() As String
            Get
                Return ResourceManager.GetString("cInsClass_vb_Evaluation_Case_6_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cInsClass_vb_SetProductTitle() As String
            Get
                Return ResourceManager.GetString("cInsClass_vb_SetProductTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cInsClass_vb_ValidFromDisplayName() As String
            Get
                Return ResourceManager.GetString("cInsClass_vb_ValidFromDisplayName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cInsClass_vb_ValidUntilDisplayName() As String
            Get
                Return ResourceManager.GetString("cInsClass_vb_ValidUntilDisplayName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property flicense_vb() As String
            Get
                Return ResourceManager.GetString("flicense_vb", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property flicense_vb_imgSampleLicenseKey_Begin_License() As String
            Get
                Return ResourceManager.GetString("flicense_vb_imgSampleLicenseKey_Begin_License", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property flicense_vb_imgSampleLicenseKey_End_License() As String
            Get
                Return ResourceManager.GetString("flicense_vb_imgSampleLicenseKey_End_License", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property flicense_vb_imgSampleLicenseKey_Text_Selection() As String
            Get
                Return ResourceManager.GetString("flicense_vb_imgSampleLicenseKey_Text_Selection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property fPassword_vb() As String
            Get
                Return ResourceManager.GetString("fPassword_vb", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property fPassword_vb_cmdCancel() As String
            Get
                Return ResourceManager.GetString("fPassword_vb_cmdCancel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property fPassword_vb_cmdOk() As String
            Get
                Return ResourceManager.GetString("fPassword_vb_cmdOk", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property fPassword_vb_lblPassword() As String
            Get
                Return ResourceManager.GetString("fPassword_vb_lblPassword", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property fPassword_vb_lblRegisterDesc() As String
            Get
                Return ResourceManager.GetString("fPassword_vb_lblRegisterDesc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property fPassword_vb_lblSampleLicenseKey() As String
            Get
                Return ResourceManager.GetString("fPassword_vb_lblSampleLicenseKey", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property fPassword_vb_License_Type_() As String
            Get
                Return ResourceManager.GetString("fPassword_vb_License_Type_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LicenseViewerDialog_vb() As String
            Get
                Return ResourceManager.GetString("LicenseViewerDialog_vb", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LicenseViewerDialog_vb_cmdClose() As String
            Get
                Return ResourceManager.GetString("LicenseViewerDialog_vb_cmdClose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LicenseViewerDialog_vb_LoadFile_Exception_0_() As String
            Get
                Return ResourceManager.GetString("LicenseViewerDialog_vb_LoadFile_Exception_0_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LicenseViewerDialog_vb_LoadFile_Exception_1_() As String
            Get
                Return ResourceManager.GetString("LicenseViewerDialog_vb_LoadFile_Exception_1_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LicenseViewerDialog_vb_OnActivated_Exception() As String
            Get
                Return ResourceManager.GetString("LicenseViewerDialog_vb_OnActivated_Exception", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_alert_text_for_before_activation_0_() As String
            Get
                Return ResourceManager.GetString("mMain_vb_alert_text_for_before_activation_0_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_alert_text_for_before_activation_1_() As String
            Get
                Return ResourceManager.GetString("mMain_vb_alert_text_for_before_activation_1_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_cmdOk_Click_Alert_for_invalid_key() As String
            Get
                Return ResourceManager.GetString("mMain_vb_cmdOk_Click_Alert_for_invalid_key", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_cmdOk_Click_Alert_for_invalid_path() As String
            Get
                Return ResourceManager.GetString("mMain_vb_cmdOk_Click_Alert_for_invalid_path", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_cmdOk_Click_Alert_for_invalid_path_1_() As String
            Get
                Return ResourceManager.GetString("mMain_vb_cmdOk_Click_Alert_for_invalid_path_1_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_GetProductCommonInfo_torbeno_0_() As String
            Get
                Return ResourceManager.GetString("mMain_vb_GetProductCommonInfo_torbeno_0_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_GetProductCommonInfo_torbeno_1_() As String
            Get
                Return ResourceManager.GetString("mMain_vb_GetProductCommonInfo_torbeno_1_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_GetProductCommonInfo_torbeno_2_() As String
            Get
                Return ResourceManager.GetString("mMain_vb_GetProductCommonInfo_torbeno_2_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_ShowMismatchMsgBox_0_() As String
            Get
                Return ResourceManager.GetString("mMain_vb_ShowMismatchMsgBox_0_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_ShowMismatchMsgBox_1_() As String
            Get
                Return ResourceManager.GetString("mMain_vb_ShowMismatchMsgBox_1_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_ShowMismatchMsgBox_2_() As String
            Get
                Return ResourceManager.GetString("mMain_vb_ShowMismatchMsgBox_2_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_ShowMismatchMsgBox_3_() As String
            Get
                Return ResourceManager.GetString("mMain_vb_ShowMismatchMsgBox_3_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_ShowMismatchMsgBox_4_() As String
            Get
                Return ResourceManager.GetString("mMain_vb_ShowMismatchMsgBox_4_", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property mMain_vb_ShowMismatchMsgBox_else_() As String
            Get
                Return ResourceManager.GetString("mMain_vb_ShowMismatchMsgBox_else_", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
