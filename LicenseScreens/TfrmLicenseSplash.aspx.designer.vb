Option Strict On
Option Explicit On


Partial Public Class licensing_calranex_v3_mia_license_TfrmLicenseSplash

    '''<summary>
    '''hid_SoftphoneSession control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hid_SoftphoneSession As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''preloader_text control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents preloader_text As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''git_section_preloader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents git_section_preloader As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''span_check control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents span_check As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_check_wrapper control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_check_wrapper As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''git_check control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents git_check As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_isBasic_text control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_isBasic_text As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''btn_gotoBasic control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_gotoBasic As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''git_section_isBASIC control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents git_section_isBASIC As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''btn_terminateApplication control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_terminateApplication As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_continue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_continue As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''div_lic_real_ok control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_lic_real_ok As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_lic_basic_true control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_lic_basic_true As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_lic_basic_false control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_lic_basic_false As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lnk_versionComparison control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_versionComparison As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''div_trialCountdown_header control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_trialCountdown_header As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_trialCountdown control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_trialCountdown As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_trialCountdown_wrapper control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_trialCountdown_wrapper As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_LICID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_LICID As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_licInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_licInfo As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_lic_real_nok control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_lic_real_nok As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Profile property.
    '''</summary>
    '''<remarks>
    '''Auto-generated property.
    '''</remarks>
    Protected Shadows ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile,Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    '''<summary>
    '''ApplicationInstance property.
    '''</summary>
    '''<remarks>
    '''Auto-generated property.
    '''</remarks>
    Protected Shadows ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance,Global.ASP.global_asax)
        End Get
    End Property
End Class
