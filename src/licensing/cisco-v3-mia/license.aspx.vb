' An ASP.NET page that finds the license key that applies to the caller, shows it, and lets the
' user activate it through a registration handler. Init reads the server license from application
' state, parses the request, and then runs four steps in a fixed order. LoadHTML registers scripts
' and styles. LoadLabels loads the localized strings. LoadLicense picks the key, stores it in data
' attributes on btn_continue and, for a trial key, starts a countdown. LoadJS emits the client
' script that talks to a Qt host over QWebChannel and posts the chosen key to the handler. The
' labels must load first, because both later steps embed those strings into generated script.
Imports System.Text

Partial Public Class licensing_cisco_v3_mia_license
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region ":: DECLARATIONS ::"
    ''' <summary>
    ''' Localized countdown unit labels, filled by LoadLabels and embedded by LoadLicense as quoted
    ''' arguments to the countdown init call.
    ''' </summary>
    Private pt_countdown_days, pt_countdown_hours, pt_countdown_minutes, pt_countdown_seconds As String
    ''' <summary>
    ''' Localized error text, filled by LoadLabels and inserted into the ajax error snippet built by
    ''' jQueryAjax_OnError.
    ''' </summary>
    Private pt_handlerError As String


    Private pXLicense As AutoprovLibs.ServerLicense.Lic
    Private pRM As System.Resources.ResourceManager
    Private pRequest As HelpersLicenseForm.RequestUrlParams
    ''' <summary>
    ''' Created by the field initializer so that Init can set TrialDays before any Load step reads
    ''' it.
    ''' </summary>
    Private pPageSettings As New PageSettings
#End Region


#Region ":: PAGE EVENTS ::"
    Private Sub licensing_cisco_v3_mia_license_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        Try
            ' If the application entry is missing, CType yields Nothing without throwing; only a
            ' value of another type raises an exception, which is logged and ends Init before any
            ' Load step runs.
            pXLicense = CType(Application("AppVarName_License"), AutoprovLibs.ServerLicense.Lic)
        Catch ex As Exception
            HelpersAutoprov.Log.WriteLog("license.aspx", "LIC = NOTHING" & ex.Message)
            Exit Sub
        End Try
        pRequest = New HelpersLicenseForm.RequestUrlParams(Me.Page.Request, 1033)
        ' The session ID is encrypted with itself as the key, and the result is stored in a hidden
        ' field for the client.
        hid_SoftphoneSession.Value = HelpersAutoprov.HelpersNinjaTools.EncryptString(pRequest.SessionID, pRequest.SessionID)
        Response.Headers.Add("melvarex_provisioning", "valid")

        ' Enforces a minimum trial length of 7 days: a scheme value of 3 gives 7, while 14 stays
        ' 14.
        pPageSettings.TrialDays = Math.Max(pRequest.scheme.trialDays, 7)

        LoadHTML()
        LoadLabels()
        LoadLicense()
        LoadJS()
    End Sub

    Private Sub LoadHTML()
        HelpersObnorelPublic.Scripts.RegisterFileHeader(Page, "~/js/jquery.js", True)
        HelpersObnorelPublic.Scripts.RegisterFileHeader(Page, "~/js/jquery.ak.js", True)
        HelpersObnorelPublic.Scripts.RegisterFileHeader(Page, "~/licensing/cisco-v3-mia/assets/bootstrap/bootstrap.min.js", True)
        HelpersObnorelPublic.Scripts.RegisterFileHeader(Page, "~/js/qwebchannel.js", True)
        HelpersObnorelPublic.Scripts.RegisterFileHeader(Page, "~/js/jquery.ak_countdown_1_2.js", True)
        HelpersObnorelPublic.Scripts.RegisterFileHeader(Page, "~/js/jquery.clipboard.js", True)
        HelpersObnorelPublic.Styles.RegisterStyleFile(Page, "~/licensing/cisco-v3-mia/assets/bootstrap/bootstrap.min.css", True)
        HelpersObnorelPublic.Styles.RegisterStyleFile(Page, "~/licensing/cisco-v3-mia/assets/font-awesome/font-awesome-all.css", True)
        HelpersObnorelPublic.Styles.RegisterStyleFile(Page, "~/licensing/cisco-v3-mia/assets/styles.css", True)
    End Sub

    Private Sub LoadJS()
        Dim sb As New StringBuilder

        ' When the page runs inside a Qt web view that exposes qt.webChannelTransport, it opens a
        ' channel, keeps the host object as window.qtChannel, and asks the host for a fixed
        ' 720×480 window.
        sb.AppendLine("if (typeof qt != 'undefined') {")
        sb.AppendLine("     if (typeof qt.webChannelTransport != 'undefined') {")
        sb.AppendLine("         new QWebChannel(qt.webChannelTransport, function(channel){")
        sb.AppendLine("             var webobj = channel.objects.webobj;")
        sb.AppendLine("             window.qtChannel = webobj;")
        sb.AppendFormat("           ak__qtChannel__jsSetFixedSize({0}, {1});", 720, 480)
        ' AppendFormat adds no line break, so this empty AppendLine ends the formatted line; later
        ' AppendFormat calls rely on the next AppendLine continuing the same line.
        sb.AppendLine("")
        sb.AppendLine("       });")
        sb.AppendLine("   }")
        sb.AppendLine("}")

        sb.AppendLine()
        sb.AppendLine(" var g_dataCustomerNumber, g_dataLicenseKey, g_dataLicenseKeyGUID;")

        'PRELOADER
        sb.AppendLine(" function showPreloader(autoHide){")
        sb.AppendLine("     clear_span_check();")
        sb.AppendFormat("   $preloader = $('#{0}');", git_section_preloader.ClientID)
        sb.AppendLine("     $preloader.show();")
        sb.AppendLine("     if (autoHide) {")
        sb.AppendLine("         window.setTimeout(function () {")
        sb.AppendLine("             $preloader.hide();")
        sb.AppendLine("         }, 2000);")
        sb.AppendLine("     }")
        sb.AppendLine(" }")
        sb.AppendLine(" function hidePreloader() {")
        sb.AppendFormat("   $('#{0}').hide();", git_section_preloader.ClientID)
        sb.AppendLine("     $('#preloader_text').html('');")
        sb.AppendLine(" }")
        sb.AppendLine("function clear_span_check(){")
        sb.AppendLine("     $('#span_check').removeClass().addClass('span_check').html('');")
        sb.AppendLine("     $('.git_check').hide();")
        sb.AppendLine("}")

        'RELOAD PAGE OUTSIDE (TO OPEN LICENSING)
        sb.AppendLine(" function QT___CloseInternalBrowser(doReloadPage, navigateTo) {")
        sb.AppendLine("     window.setTimeout(function() {")
        If pRequest.Window = HelpersLicenseForm.ParentWindow.WPF_Dialog_Browser Then
            sb.AppendLine("     ak__qtChannel__jsCloseInternalBrowser();")
        ElseIf pRequest.Window = HelpersLicenseForm.ParentWindow.QT_PhoneWindow Then
            sb.AppendLine("     if (doReloadPage) {")
            sb.AppendLine("         if (typeof navigateTo !== 'undefined') {")
            sb.AppendLine("             console.log(navigateTo);")
            sb.AppendLine("             ak__qtChannel__jsOpenInInternalBrowser(navigateTo);")
            sb.AppendLine("         } else {")
            sb.AppendLine("             ak__qtChannel__jsOpenInInternalBrowser(window.location.href + '&isInternalRealod=1');")
            sb.AppendLine("         }")
            sb.AppendLine("     }")
        End If
        sb.AppendLine("     }, 500)")
        sb.AppendLine(" }")


        sb.AppendLine("$(function(){")

        If pRequest.Window = HelpersLicenseForm.ParentWindow.WPF_Dialog_Browser Then
            sb.AppendLine("     $('html, body, form').each(function(){")
            sb.AppendLine("     });")
        End If

        ' Each wrapper calls the Qt host object when qt exists and otherwise falls back to
        ' console.log or window.open, so the page also works in a plain browser.
        sb.AppendLine(" ak__qtChannel__jsSetFixedSize = function(width, height) {")
        sb.AppendLine("     (typeof qt !== 'undefined') ? qtChannel.jsSetFixedSize(width, height) : console.log('QT-SetFixedSize', width + ':' + height);")
        sb.AppendLine(" }")
        sb.AppendLine(" ak__qtChannel__jsSetLicInfo = function(data) {")
        sb.AppendLine("     (typeof qt !== 'undefined') ? qtChannel.jsSetLicInfo(data) : console.log('QT-SetLicInfo', data);")
        sb.AppendLine(" }")
        sb.AppendLine(" ak__qtChannel__jsCloseInternalBrowser = function() {")
        sb.AppendLine("     (typeof qt !== 'undefined') ? qtChannel.jsCloseInternalBrowser() : console.log('QT-CloseInternalBrowser');")
        sb.AppendLine(" }")
        sb.AppendLine(" ak__qtChannel__jsTerminatePhone = function() {")
        sb.AppendLine("     (typeof qt !== 'undefined') ? qtChannel.jsTerminatePhone() : console.log('QT-TerminatePhone');")
        sb.AppendLine(" }")
        sb.AppendLine(" ak__qtChannel__jsOpenExternalBrowser = function(uri) {")
        sb.AppendLine("     (typeof qt !== 'undefined') ? qtChannel.jsOpenExternalBrowser(uri) : window.open(uri);")
        sb.AppendLine(" }")
        sb.AppendLine(" ak__qtChannel__jsOpenInInternalBrowser = function(uri) {")
        sb.AppendLine("     (typeof qt !== 'undefined') ? qtChannel.jsOpenInInternalBrowser(uri) : window.open(uri);")
        sb.AppendLine(" }")

        sb.AppendFormat("   $('#{0}').click(function(e){{", btn_terminateApplication.ClientID)
        sb.AppendLine("         e.preventDefault();")
        ' preventDefault stops the button's normal postback; the host is told to terminate after a
        ' 500 ms delay.
        sb.AppendLine("         window.setTimeout(function() { ak__qtChannel__jsTerminatePhone() }, 500);")
        sb.AppendLine("     });")

        sb.AppendFormat("   $('#{0}').click(function(e){{", btn_continue.ClientID)
        sb.AppendLine("         e.preventDefault();")
        ' Sets the preloader message before showing it, because showPreloader itself clears only
        ' span_check.
        sb.AppendFormat("       $('#{0}').html('{1}');", preloader_text.ClientID, "ACTIVIERUNG LÄUFT")
        sb.AppendLine("         showPreloader();")
        sb.AppendLine("         let $thisButton = $(this);")
        sb.AppendLine("         window.setTimeout(function(){")
        ' Reads the values that LoadLicense placed in data attributes into globals; form_data in
        ' the ajax call reads these globals, so they must be set before the appended request code
        ' runs.
        sb.AppendLine("             g_dataCustomerNumber = $thisButton.attr('data-customer-number');")
        sb.AppendLine("             g_dataLicenseKey = $thisButton.attr('data-license-key');")
        sb.AppendLine("             g_dataLicenseKeyGUID = $thisButton.attr('data-license-key-guid');")
        ' The ajax request code is inlined here, so it runs inside the 1-second timeout after the
        ' globals are assigned.
        sb.Append(jQueryAjax_RegisterPhone())
        sb.AppendLine("         }, 1000);")
        sb.AppendLine("     });")

        sb.AppendLine("});")

        ' Registered under its own key, so it does not collide with the trial countdown block.
        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "js_licensing_license", sb.ToString(), True)
    End Sub


#End Region


#Region ":: JS & JQuery Ajax Functions ::"
    ''' <summary>
    ''' The snippet refers to xhr and enable_xhr, which must be in scope where it is placed, and it
    ''' writes the localized error into span_check.
    ''' </summary>
    Private Function jQueryAjax_OnError() As String
        Dim sb As New StringBuilder
        sb.AppendFormat("$('#{0}').AK_AjaxCheckError({{ html:'{1}', enable_xhr:enable_xhr, status:xhr.status, statusText:xhr.statusText }});", span_check.ClientID, pt_handlerError)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' On completion, the result area is faded in and the preloader is faded out, whatever the
    ''' outcome.
    ''' </summary>
    Private Function jQueryAjax_OnComplete() As String
        Dim sb As New StringBuilder
        sb.AppendFormat("$('#{0}').fadeIn();", git_check.ClientID)
        sb.AppendFormat("$('#{0}').fadeOut();", git_section_preloader.ClientID)
        Return sb.ToString
    End Function
#Region ":: REGISTER PHONE ::"
    Private Function jQueryAjax_RegisterPhone() As StringBuilder
        Dim retVal_ok As String = "SOFTWARE ACTIVATED SUCCESSFULLY"
        Dim handlerTimeout As Integer = 20
        Dim handlerURL As String
        Dim sbFormData As StringBuilder
        Dim sbProcessData As StringBuilder

        'DEFINICION DE PARAMETROS DE LA LLAMADA
        handlerURL = "~/licensing/handlers/license_register_phone.ashx" & Me.Request.Url.Query.Replace("\", "%5C").Replace("'", "%27")
        sbFormData = New StringBuilder
        sbFormData.Append("'form_data': function() {")
        ' The body is produced lazily as JSON from the three globals set by the continue click
        ' handler.
        sbFormData.Append(" return JSON.stringify({ CustomerNumber:g_dataCustomerNumber, LicenseKey:g_dataLicenseKey, LicenseKeyGUID:g_dataLicenseKeyGUID })")
        sbFormData.Append("}")
        'DEFINICION DE PARAMETROS DE LA LLAMADA

        'PROCESAMIENTO DE RESPUESTA
        sbProcessData = New StringBuilder
        ' The defaults describe an empty response, so a missing data object shows this message
        ' with the error class.
        sbProcessData.AppendLine("  var check_message = 'jqx no data (register phone)', check_class = 'span_check_error';")
        sbProcessData.AppendLine("  if (data) {")
        ' Success needs a status strictly above 9000: 9001 succeeds, while 9000 falls through to
        ' the error checks. On success, the license key is sent to the host and the browser is
        ' closed or reloaded at data.UriReplaced.
        sbProcessData.AppendFormat("    if ((data.ResponseStatus)>{0}) {{", 9000)
        sbProcessData.AppendFormat("        check_message = '{0}';", retVal_ok)
        sbProcessData.AppendLine("          check_class = 'span_check_ok';")
        sbProcessData.AppendLine("          ak__qtChannel__jsSetLicInfo(data.LicenseKey);")
        sbProcessData.AppendLine("          QT___CloseInternalBrowser(true, data.UriReplaced);")
        ' Comparing with an empty string is true only for a non-empty Error. Status 3061 also
        ' appends a separate notice below the check area.
        sbProcessData.AppendLine("      } else if (data.Error>'') {")
        sbProcessData.AppendLine("          check_message = data.Error;")
        sbProcessData.AppendFormat("        if ((data.ResponseStatus)=={0}) {{", 3061)
        sbProcessData.AppendLine("              $('.div_check_wrapper').append(")
        sbProcessData.AppendFormat("                $('<div>').html('Max number of licenses reached')")
        sbProcessData.AppendLine("              );")
        sbProcessData.AppendLine("          }")
        sbProcessData.AppendLine("      } else {")
        sbProcessData.AppendLine("          check_message = getResponseStatusString(data.ResponseStatus);")
        sbProcessData.AppendLine("      }")
        sbProcessData.AppendLine("  };")
        ' Runs whether or not data arrived, showing the final message and class in span_check.
        sbProcessData.AppendFormat("$('#{0}').AK_AjaxCheckOK( {{ html:check_message, addClass:check_class }} );", span_check.ClientID)
        'PROCESAMIENTO DE RESPUESTA

        Return HelpersObnorelPublic.jQuery.jQueryAjax(handlerURL, handlerTimeout, sbFormData.ToString, sbProcessData.ToString, jQueryAjax_OnError, jQueryAjax_OnComplete)
    End Function
#End Region
#End Region


#Region ":: LOAD PAGE STUFF ::"
    Private Sub LoadLabels()
        ' Builds the resource manager from the request's language code; each SetString call fills
        ' the named field by reference.
        pRM = HelpersAutoprov.Helpers.Resources.GetResourceManager(1033, pRequest.LangCode, "")
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_handlerError", pt_handlerError)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, False, "pt_countdown_days", pt_countdown_days)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, False, "pt_countdown_hours", pt_countdown_hours)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, False, "pt_countdown_minutes", pt_countdown_minutes)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, False, "pt_countdown_seconds", pt_countdown_seconds)
    End Sub

    Private Sub LoadLicense()
        Dim dbtable_schemes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.tbSchemes)
        Dim dbtable_ninja_keys_license_codes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.tbNinjaKeysLcodes)
        Dim dbtable_ninja_keys_dl As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.tbNinjaKeysDl)
        ' The trial length computed in Init and the resolved table names configure the key
        ' library.
        Dim AviBaseLicense As New AutoprovLibs.v1.KeysLicense(pPageSettings.TrialDays, "YOUR_LICENSE_SECRET", dbtable_schemes, dbtable_ninja_keys_license_codes, dbtable_ninja_keys_dl)
        Dim xAutoProv As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
        ' Collects candidate keys from the scheme, current and previous license IDs, license key,
        ' customer number and the server license.
        Dim xPossibleKeys As List(Of AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey) = xAutoProv.GetPossibleLicenseKeys(pRequest.SchemeGUID, pRequest.LicID, pRequest.PreviousLicID, pRequest.LicenseKey, pRequest.CuNr, pXLicense)
        Dim xActuallyInUse As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = Nothing
        ' A real key must be active, not deleted and not a test key, with ValidUntil either in
        ' year 1899 or after today; a trial key below needs a future ValidUntil.
        Dim xKey_REAL As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = xPossibleKeys.Find(Function(x) x.IsActive And Not x.Deleted And (x.ValidUntil.Year = 1899 Or x.ValidUntil > Today) And Not x.IsTestKey)
        If Not xKey_REAL Is Nothing Then
            xActuallyInUse = xKey_REAL
        End If

        ' The trial check runs second, so when both a real and a trial key match, the trial key
        ' becomes the one in use.
        Dim xKey_TRIAL As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = xPossibleKeys.Find(Function(x) x.IsActive And Not x.Deleted And x.ValidUntil > Today And x.IsTestKey)
        If Not xKey_TRIAL Is Nothing Then
            xActuallyInUse = xKey_TRIAL
        End If

        ' Shows the chosen key as "licenseKey//customerNumber".
        div_licInfo.InnerHtml = String.Format("{0}//{1}", xActuallyInUse.LicenseKey, xActuallyInUse.CustomerNumber)
        ' These attributes are the only route by which the chosen key reaches the client-side
        ' activation call.
        btn_continue.Attributes.Add("data-customer-number", xActuallyInUse.CustomerNumber)
        btn_continue.Attributes.Add("data-license-key", xActuallyInUse.LicenseKey)
        btn_continue.Attributes.Add("data-license-key-guid", xActuallyInUse.GUID)


        ' Non-trial keys hide the countdown wrapper; for trial keys, a countdown script is
        ' registered instead.
        If Not CType(xActuallyInUse, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).IsTestKey Then
            div_trialCountdown_wrapper.Visible = False
        Else
            Dim cssClass As String = "div_ak_countdown div_ak_countdown_S"
            Dim fontSize As Integer = 35

            Dim sb As New StringBuilder
            sb.AppendLine("$(function(){")
            ' Passes the target element, CSS classes, font size 35 and the four localized unit
            ' labels to the countdown widget.
            sb.AppendFormat("_fn_ak_countdown.init($('#{0}'), '{1}', {2}, '{3}', '{4}', '{5}', '{6}');", div_trialCountdown.ClientID, cssClass, fontSize, pt_countdown_days, pt_countdown_hours, pt_countdown_minutes, pt_countdown_seconds)
            ' The custom format writes the year, month, day, hour, minute and second of ValidUntil
            ' as six comma-separated numeric arguments.
            sb.AppendFormat("_fn_ak_countdown.set_date({0:yyyy, MM, dd, HH, mm, ss});", CType(xActuallyInUse, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).ValidUntil)
            sb.AppendLine("_fn_ak_countdown.start();")
            sb.AppendLine("});")

            Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "js_licensing_trial_countdown", sb.ToString(), True)
        End If


    End Sub
#End Region


#Region ":: NESTED CLASSES ::"
    ''' <summary>
    ''' A plain settings container created once per page instance; Init sets TrialDays and
    ''' LoadLicense reads it.
    ''' </summary>
    Public Class PageSettings
        '' COMPROBACIONES PRELIMINARES
        Public is_ninja As Boolean
        Public license_is_deleted As Boolean
        Public license_is_not_active As Boolean
        Public disable_td_start_have_no_license As Boolean
        Public skip_script_lnk_gotoActivateTrial As Boolean

        '' USADO POR EL SCRIPT
        Public LicenseKey_TRIAL As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
        Public LicenseKey_REAL As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
        Public LicenseKey_ActuallyInUse As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
        Public IsDemo As Boolean
        Public Have_REAL_LicenseKey As Boolean
        Public RealLicenseKeyIsRegistered As Boolean
        Public Have_TRIAL_LicenseKey As Boolean
        Public TrialLicenseKeyExpired As Boolean
        Public TrialLicenseKeyIsRegistered As Boolean
        Public foreignServerLicenseInfoCollected_lic1 As Boolean
        Public foreignServerLicenseInfoCollected_lic2 As Boolean

        ''' <summary>
        ''' Holds the trial length in days, at least 7 after Init, and is passed to the KeysLicense
        ''' constructor.
        ''' </summary>
        Public TrialDays As Integer
    End Class
#End Region
End Class
