Partial Class licensing_cisco_v3_mia_license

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
    '''div_licInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_licInfo As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
