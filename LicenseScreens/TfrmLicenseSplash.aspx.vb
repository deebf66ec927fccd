' Builds a license splash page for an embedded Qt browser. During Init it reads the application's
' license object and the request parameters, works out which real or trial license key applies to
' the requesting phone, and renders panels and a client script from that result. LoadLabels must
' run before LoadLicense and LoadJS, because both use the resource manager and countdown texts it
' loads. LoadLicense must run before LoadJS, because the generated click handlers and Ajax calls
' branch on the PageSettings it fills. The script reaches the host application through a
' QWebChannel object and calls three .ashx handlers: one registers the phone, one requests a new
' trial key and one switches to BASIC mode.
Imports System.Text
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports HelpersLicensing_2015
Imports HelpersLicenseForm

Partial Public Class licensing_calranex_v3_mia_license_TfrmLicenseSplash
   Inherits System.Web.UI.Page

   ''' <summary>
   ''' Per-request license decision made by LoadLicense and read by LoadJS to choose which client
   ''' behaviour is generated.
   ''' </summary>
   Public Class PageSettings
      ''' <summary>
      ''' The real or trial key chosen for this phone. It stays Nothing when no usable key was
      ''' found, which turns on the trial request path.
      ''' </summary>
      Public LicenseKeyInUse As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = Nothing

      ''' <summary>
      ''' True when the chosen key is inactive or expired. The continue button then offers the BASIC
      ''' switch, and a silent BASIC request is fired on load.
      ''' </summary>
      Public IsBASIC As Boolean = False
      Public IsTrial As Boolean = False
      Public IsExpired As Boolean = False
      ''' <summary>
      ''' Set only when no key is in use. The continue button then requests a new trial key instead
      ''' of registering the phone.
      ''' </summary>
      Public EnableTrialRequest As Boolean = False
      ''' <summary>
      ''' Nothing when GetPossibleLicenseKeys returned no non-deleted real key. LoadLicense uses
      ''' Nothing to mean no real key exists.
      ''' </summary>
      Public REALLicenseKeyState As LicenseState = Nothing
      Public TRIALLicenseKeyState As LicenseState = Nothing

      ''' <summary>
      ''' Customer number sent to the new-trial handler. It is filled only in the no-key case and
      ''' otherwise stays empty.
      ''' </summary>
      Public CustomerReferenceForNotFoundLicenseKey As String = String.Empty

      ''' <summary>
      ''' Never below 7. See the assignment in Init.
      ''' </summary>
      Public TrialDays As Integer

      Public Class LicenseState
         ''' <summary>
         ''' Defaults describe a key that is inactive, expired and unregistered. LoadLicense
         ''' overwrites IsActive and IsExpired for every state it creates.
         ''' </summary>
         Public IsActive As Boolean = False
         Public IsExpired As Boolean = True
         Public IsRegistered As Boolean = False
         ''' <summary>
         ''' GUID of this phone's entry under the key. It stays empty when the phone ID is not
         ''' listed, and that empty value is what RegisterPhone then receives.
         ''' </summary>
         Public phoneIdGUID As String = String.Empty
      End Class
   End Class

   ''' <summary>
   ''' Localised countdown unit labels, filled in LoadLabels and embedded into the trial countdown
   ''' script.
   ''' </summary>
   Private pt_countdown_days As String
   Private pt_countdown_hours As String
   Private pt_countdown_minutes As String
   Private pt_countdown_seconds As String
   ''' <summary>
   ''' Localised text shown by the Ajax error snippet once retries run out.
   ''' </summary>
   Private pt_handlerError As String

   ''' <summary>
   ''' License object taken from application state in Init and passed to GetPossibleLicenseKeys.
   ''' </summary>
   Private pXLicense As AutoprovLibs.ServerLicense.Lic
   ''' <summary>
   ''' Resource manager created in LoadLabels. LoadJS uses it for the response status descriptions,
   ''' so LoadLabels must have run first.
   ''' </summary>
   Private pRM As System.Resources.ResourceManager
   Private pRequest As RequestUrlParams
   ''' <summary>
   ''' Created fresh for each page instance, so no decision carries over between requests.
   ''' </summary>
   Private pPageSettings As New PageSettings()

   Private Sub licensing_calranex_v3_mia_license_TfrmLicenseSplash_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
      '-------------------------------------------------------------------------
      Try
         ' If reading the application variable throws, the error is logged and the rest of Init is
         ' skipped, so no scripts, labels or license panels are prepared.
         pXLicense = Application("AppVarName_License")
      Catch ex As Exception
         Log.WriteLog("license.aspx", "LIC = NOTHING" & ex.Message)
         Exit Sub
      End Try
      ' 1033 is passed as the fallback language code, the same value LoadLabels marks as English.
      pRequest = New RequestUrlParams(Page.Request, 1033)
      ' Encrypts the session ID using the session ID itself as the key, and stores the result in a
      ' hidden field for the client side.
      hid_SoftphoneSession.Value = HelpersNinjaTools.EncryptString(pRequest.SessionID, pRequest.SessionID)
      Response.Headers.Add("melvarex_provisioning", "valid")

      ' Raises short trial periods to a minimum of seven days: a scheme value of 3 becomes 7,
      ' while 30 stays 30.
      pPageSettings.TrialDays = Math.Max(pRequest.scheme.trialDays, 7)

      ' Order matters: labels before license and script, and license before script. See the file
      ' overview.
      LoadHTML()
      LoadLabels()
      LoadLicense()
      LoadJS()
   End Sub

   Private Sub LoadHTML()
      '-------------------------------------------------------------------------
      'SCRIPTS
      Scripts.RegisterFileHeader(Page, "~/js/jquery.js", True)
      ' Registered in dependency order: jQuery first, then plugins and bootstrap, then the Qt
      ' channel library before the engine script that uses it, then the countdown and clipboard
      ' plugins.
      Scripts.RegisterFileHeader(Page, "~/js/jquery.ak.js", True)
      Scripts.RegisterFileHeader(Page, "~/licensing/calranex-v3-mia/assets/bootstrap/bootstrap.min.js", True)
      Scripts.RegisterFileHeader(Page, "~/js/qwebchannel.js", True)
      Scripts.RegisterFileHeader(Page, "~/js/qtMiaEngine.js", True)
      Scripts.RegisterFileHeader(Page, "~/js/jquery.ak_countdown_1_2.js", True)
      Scripts.RegisterFileHeader(Page, "~/js/jquery.clipboard.js", True)

      'STYLES
      Styles.RegisterStyleFile(Page, "~/licensing/calranex-v3-mia/assets/bootstrap/bootstrap.min.css", True)
      Styles.RegisterStyleFile(Page, "~/licensing/calranex-v3-mia/assets/font-awesome/font-awesome-all.css", True)
      Styles.RegisterStyleFile(Page, "~/licensing/calranex-v3-mia/assets/styles.css", True)
   End Sub

   ''' <summary>
   ''' Assembles the page's main client script as one block. Which handlers and Ajax calls it
   ''' contains depends on the PageSettings filled by LoadLicense.
   ''' </summary>
   Private Sub LoadJS()
      '-------------------------------------------------------------------------
      Dim js As New StringBuilder

      js.AppendLine("let enable_xhr = true;") 'disable for debug
      ' Only inside the Qt host is qt.webChannelTransport defined. There the page stores the host
      ' object in window.qtChannel and asks the host to fix the window at 800 by 600. In a normal
      ' browser this block is skipped.
      js.AppendLine("if (typeof qt != 'undefined') {")
      js.AppendLine("     if (typeof qt.webChannelTransport != 'undefined') {")
      js.AppendLine("         new QWebChannel(qt.webChannelTransport, function(channel){")
      js.AppendLine("             var webobj = channel.objects.webobj;")
      js.AppendLine("             window.qtChannel = webobj;")
      js.AppendFormat("           ak__qtChannel__jsSetFixedSize({0}, {1});", 800, 600)
      js.AppendLine("")
      js.AppendLine("       });")
      js.AppendLine("   }")
      js.AppendLine("}")

      ' Clears any earlier status message before showing the preloader. Passing true hides it
      ' again after two seconds.
      js.AppendLine(" function showPreloader(autoHide){")
      js.AppendLine("     clear_span_check();")
      js.AppendFormat("   $preloader = $('#{0}');", git_section_preloader.ClientID)
      js.AppendLine("     $preloader.show();")
      js.AppendLine("     if (autoHide) {")
      js.AppendLine("         window.setTimeout(function () {")
      js.AppendLine("             $preloader.hide();")
      js.AppendLine("         }, 2000);")
      js.AppendLine("     }")
      js.AppendLine(" }")

      js.AppendLine(" function hidePreloader() {")
      js.AppendFormat("   $('#{0}').hide();", git_section_preloader.ClientID)
      js.AppendLine("     $('#preloader_text').html('');")
      js.AppendLine(" }")

      ' Empties the status span and resets its classes, and hides the check panels shown once
      ' retries run out.
      js.AppendLine("function clear_span_check(){")
      js.AppendLine("     $('#span_check').removeClass().addClass('span_check').html('');")
      js.AppendLine("     $('.git_check').hide();")
      js.AppendLine("}")

      js.AppendLine(" function showGotoBASIC(){")
      js.AppendFormat("   $('#{0}').show();", git_section_isBASIC.ClientID)
      js.AppendLine(" }")

      js.AppendLine(" function hideGotoBASIC() {")
      js.AppendFormat("   $('#{0}').hide();", git_section_isBASIC.ClientID)
      js.AppendLine(" }")

      'converts enum ResponseStatus to a js object
      'usage getResponseStatusString(9001)
      'RETURNS string representation of the numeric code
      Dim _enum As HelpersAutoprov.Enums.ResponseStatus
      ' Builds a client-side table of every ResponseStatus value with its localised description
      ' from pRM. For example, an entry with index 9001 is returned by
      ' getResponseStatusString(9001).
      js.AppendLine(" var enumResponseStatus = [];")
      For Each item As Integer In System.Enum.GetValues(GetType(HelpersAutoprov.Enums.ResponseStatus))
         _enum = CType(item, HelpersAutoprov.Enums.ResponseStatus)
         js.AppendFormat("   enumResponseStatus.push( {{ index:{0}, desc:'{1}' }} );", item, PageTools.GetEnumDescription_v2(pRM, _enum))
         js.AppendLine()
      Next
      js.AppendLine(" function getResponseStatusString(index){")
      js.AppendLine("     var result = $.grep(enumResponseStatus, function(e){ return e.index == index });")
      ' Unknown codes return a fallback sentence rather than undefined, so the status span always
      ' gets text.
      js.AppendLine("     if (result.length == 0) return 'No description found for ResponseStatus index ' + index;")
      js.AppendLine("     else return result[0].desc;")
      js.AppendLine(" }")

      'closes the qt internal browswer
      js.AppendLine(" function QT___CloseInternalBrowser(doRaloadPage, navigateTo) {")
      js.AppendLine("     window.setTimeout(function() {")
      If pRequest.Window = ParentWindow.InstanceSettings Then
         js.AppendLine("     ak__qtChannel__jsCloseInternalBrowser();") 'settings
      ElseIf pRequest.Window = ParentWindow.Softphone Then
         js.AppendLine("     if (doRaloadPage) {")
         js.AppendLine("         if (typeof navigateTo !== 'undefined') {")
         js.AppendLine("             console.log(navigateTo);")
         js.AppendLine("             ak__qtChannel__jsOpenInInternalBrowser(navigateTo);")
         js.AppendLine("         } else {")
         js.AppendLine("             ak__qtChannel__jsOpenInInternalBrowser(window.location.href + '&isInternalRealod=1');") 'actcode
         js.AppendLine("         }")
         js.AppendLine("     }")
      End If
      js.AppendLine("     }, 500)") '////calla non subito ma dopo 500 msec ( v. gt_checkInternalSecUrl )
      js.AppendLine(" }")



      ' Everything below runs on DOM ready. The click handlers and fn_ajax_* functions are defined
      ' inside this closure.
      js.AppendLine("$(function(){")

      If pRequest.Window = ParentWindow.InstanceSettings Then
         js.AppendLine("     $('html, body, form').each(function(){")
         js.AppendLine("     });")
      End If

      js.AppendFormat("   $('#{0}').click(function(e){{", lnk_versionComparison.ClientID)
      js.AppendLine("         e.preventDefault();")
      js.AppendFormat("       ak__qtChannel__jsOpenExternalBrowser('{0}');", "https://www.telco.example/hilfe/telefonanlage/vergleich-der-softphones")
      js.AppendLine("     });")

      ' Asks the host to terminate the phone application after a half-second delay.
      js.AppendFormat("   $('#{0}').click(function(e){{", btn_terminateApplication.ClientID)
      js.AppendLine("         e.preventDefault();")
      js.AppendLine("         window.setTimeout(function() { ak__qtChannel__jsTerminatePhone() }, 500);")
      js.AppendLine("     });")

      ' The continue button's behaviour is fixed on the server. BASIC keys show the BASIC
      ' confirmation panel. A missing key requests a new trial key. Otherwise the current key is
      ' registered for this phone.
      js.AppendFormat("   $('#{0}').click(function(e){{", btn_continue.ClientID)
      js.AppendLine("         e.preventDefault();")
      If pPageSettings.IsBASIC Then
         js.AppendLine("         showGotoBASIC();")
      Else
         js.AppendLine("         showPreloader();")
         If pPageSettings.EnableTrialRequest Then
            js.AppendFormat("   $('#{0}').html('{1}');", preloader_text.ClientID, "TRIAL KEY WIRD ANGEFORDERT")
            js.AppendLine("     fn_ajax_activateNewTrial();")
         Else
            js.AppendFormat("   $('#{0}').html('{1}');", preloader_text.ClientID, "ACTIVIERUNG LÄUFT")
            js.AppendLine("fn_ajax_registerPhone();")
         End If
      End If
      js.AppendLine("     });")

      ' Confirming BASIC hides the panel, shows the preloader and sends the non-silent BASIC
      ' request, which restarts the application on success.
      js.AppendFormat("   $('#{0}').click(function(e){{", btn_gotoBasic.ClientID)
      js.AppendLine("         e.preventDefault();")
      js.AppendLine("         hideGotoBASIC();")
      js.AppendLine("         showPreloader();")
      js.AppendFormat("       $('#{0}').html('{1}');", preloader_text.ClientID, "ANFORDERUNG WIRD DURCHGEFÜHRT...")
      js.AppendLine("fn_ajax_setToBasic();")
      js.AppendLine("     });")

      ' Shared by all three Ajax functions. The completion snippet increments it and the error
      ' snippet checks it, so retries across all calls together are limited.
      js.AppendLine("     var ajaxRequestCounter = 0;")

      js.AppendLine("     fn_ajax_registerPhone = function() {")
      ' An empty GUID is sent when no key is in use.
      js.AppendFormat("       window.setTimeout(function(){{ {0} }}, 1000);", jQueryAjax_RegisterPhone(If(pPageSettings.LicenseKeyInUse Is Nothing, String.Empty, pPageSettings.LicenseKeyInUse.GUID)))
      js.AppendLine("         ")
      js.AppendLine("     }")

      js.AppendLine("     fn_ajax_activateNewTrial = function() {")
      ' Sends the customer number that was stored only when no key was found.
      js.AppendFormat("       window.setTimeout(function(){{ {0} }}, 1000);", jQueryAjax_ActivateNewTrial(pPageSettings.CustomerReferenceForNotFoundLicenseKey))
      js.AppendLine("         ")
      js.AppendLine("     }")

      js.AppendLine("     fn_ajax_setToBasic = function(isSilent) {")
      js.AppendFormat("       window.setTimeout(function(){{ {0} }}, 1000);", jQueryAjax_SetToBasic(False))
      js.AppendLine("         ")
      js.AppendLine("     }")

      ' BASIC keys trigger a silent BASIC request 250 ms after load. It updates the host's license
      ' info but shows no message and does not restart.
      If pPageSettings.IsBASIC Then
         js.AppendFormat("   window.setTimeout(function(){{ {0} }}, 250);", jQueryAjax_SetToBasic(True))
      End If

      ' Resets a shared licensing counter to zero each time this script is built.
      Consts.Licensing.TEMP_Counter = 0
      js.AppendLine("});")
      ' Registered under a fixed key, so the block is emitted once per page.
      Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "js_licensing_license", js.ToString, True)
   End Sub

   ''' <summary>
   ''' Tells the error snippet which fn_ajax_* function to call again on retry.
   ''' </summary>
   Private Enum jQueryAjax_OnErrorCaller
      RegisterPhone = 1
      ActivateNewTrial = 2
      SetToBasic = 3
   End Enum

   ''' <summary>
   ''' Builds the Ajax error handler. While ajaxRequestCounter is 5 or less the same request is
   ''' re-sent through its fn_ajax_* wrapper, which adds another one-second delay. After that, the
   ''' localised handler error and the xhr status go to the status span.
   ''' </summary>
   Private Function jQueryAjax_OnError(ByVal caller As jQueryAjax_OnErrorCaller) As String
      '-------------------------------------------------------------------------
      Dim js As New StringBuilder

      js.AppendLine("if (ajaxRequestCounter <= 5) {")
      js.AppendLine("console.info('onError cnt', ajaxRequestCounter);")
      If caller = jQueryAjax_OnErrorCaller.RegisterPhone Then
         js.AppendLine(" fn_ajax_registerPhone();")
      ElseIf caller = jQueryAjax_OnErrorCaller.ActivateNewTrial Then
         js.AppendLine(" fn_ajax_activateNewTrial();")
      ElseIf caller = jQueryAjax_OnErrorCaller.SetToBasic Then
         js.AppendLine(" fn_ajax_setToBasic();")
      End If
      js.AppendLine("} else {")
      js.AppendFormat("  $('#{0}').AK_AjaxCheckError({{ html:'{1}', enable_xhr:enable_xhr, status:xhr.status, statusText:xhr.statusText }});", span_check.ClientID, pt_handlerError)
      js.AppendLine("}")

      Return js.ToString
   End Function

   ''' <summary>
   ''' Builds the Ajax completion handler. Each finished request adds one to the shared counter.
   ''' From the fifth onward the check panel fades in and the preloader fades out, so the page does
   ''' not wait forever.
   ''' </summary>
   Private Function jQueryAjax_OnComplete() As String
      Dim js As New StringBuilder

      js.AppendLine("ajaxRequestCounter += 1;")
      js.AppendLine("console.info('onComplete cnt', ajaxRequestCounter);")
      js.AppendLine("if (ajaxRequestCounter >= 5) {")
      js.AppendFormat("   $('#{0}').fadeIn();", git_check.ClientID)
      js.AppendFormat("   $('#{0}').fadeOut();", git_section_preloader.ClientID)
      js.AppendLine("}")

      Return js.ToString
   End Function

   ''' <summary>
   ''' Appends the current page's query string to a handler path, so the handlers receive the same
   ''' request parameters as this page.
   ''' </summary>
   Private Function SetURLandQuery(ByVal baseURI As String) As String
      '-------------------------------------------------------------------------
      Dim sessionQuery As String = Request.Url.Query

      If Not String.IsNullOrEmpty(sessionQuery) Then

         ' A query beginning with two question marks loses one: "??a=1" becomes "?a=1". A normal
         ' "?a=1" is kept as is, and an empty query leaves baseURI unchanged.
         If sessionQuery.StartsWith("??") Then
            sessionQuery = sessionQuery.Substring(1)
         End If

      End If

      Return baseURI & sessionQuery
   End Function

   ''' <summary>
   ''' Builds the register-phone Ajax call, including its form data, success, error and completion
   ''' snippets.
   ''' </summary>
   Private Function jQueryAjax_RegisterPhone(ByVal licenseKeyGUID As String) As Text.StringBuilder
      '-------------------------------------------------------------------------
      Dim success_message As String = "SOFTWARE ACTIVATED SUCCESSFULLY"

      Dim js_fnOnSuccess As Text.StringBuilder
      Dim js_timeout As String = CStr(20)
      Dim js_fnFormData As Text.StringBuilder
      Dim baseUri As String = SetURLandQuery("~/licensing/handlers/license_register_phone.ashx")

      js_fnFormData = New Text.StringBuilder
      js_fnFormData.Append("'form_data': function() {")
      ' The GUID is JavaScript-string-encoded, so quotes in it cannot end the literal inside the
      ' generated script.
      js_fnFormData.AppendFormat(" return JSON.stringify({{ LicenseKeyGUID:'{0}' }})", System.Web.HttpUtility.JavaScriptStringEncode(licenseKeyGUID))
      js_fnFormData.Append("}")

      js_fnOnSuccess = New Text.StringBuilder
      ' Starts from an error message and class, so a response without data still shows an error.
      js_fnOnSuccess.AppendLine("  var check_message = 'jqx no data (register phone)', check_class = 'span_check_error';")
      js_fnOnSuccess.AppendLine("  if (data) {")
      ' Any ResponseStatus above 9000 counts as success. For example 9001 succeeds, while 9000
      ' falls through to the error branches.
      js_fnOnSuccess.AppendFormat("    if ((data.ResponseStatus)>{0}) {{", 9000)
      js_fnOnSuccess.AppendFormat("        check_message = '{0}';", success_message)
      js_fnOnSuccess.AppendLine("          check_class = 'span_check_ok';")
      js_fnOnSuccess.AppendLine("          ak__qtChannel__jsSetLicInfo(data.LicenseKey);")
      ' On success the key is handed to the host, and the application restarts after two seconds
      ' so the message can be read first.
      js_fnOnSuccess.AppendLine("          window.setTimeout(function(){ ak__qtChannel__jsRestartApplication(); }, 2000);")
      js_fnOnSuccess.AppendLine("      } else if (data.Error>'') {")
      js_fnOnSuccess.AppendLine("          check_message = data.Error;")
      ' When the maximum-phones status is returned, an extra notice is appended under the check
      ' wrapper in addition to the server error text.
      js_fnOnSuccess.AppendFormat("        if ((data.ResponseStatus)=={0}) {{", CInt(HelpersAutoprov.Enums.ResponseStatus.NINJA_VALIDATION_MAXPHONES_REACHED))
      js_fnOnSuccess.AppendLine("              $('.div_check_wrapper').append(")
      js_fnOnSuccess.AppendFormat("                $('<div>').html('Max number of licenses reached')")
      js_fnOnSuccess.AppendLine("              );")
      js_fnOnSuccess.AppendLine("          }")
      js_fnOnSuccess.AppendLine("      } else {")
      ' With no error text, the numeric status is turned into a description through the table
      ' built in LoadJS.
      js_fnOnSuccess.AppendLine("          check_message = getResponseStatusString(data.ResponseStatus);")
      js_fnOnSuccess.AppendLine("      }")
      js_fnOnSuccess.AppendLine("  };")
      js_fnOnSuccess.AppendFormat("$('#{0}').AK_AjaxCheckOK( {{ html:check_message, addClass:check_class }} );", span_check.ClientID)

      Return HelpersObnorelPublic.jQuery.jQueryAjax(baseUri, js_timeout, js_fnFormData.ToString, js_fnOnSuccess.ToString, jQueryAjax_OnError(jQueryAjax_OnErrorCaller.RegisterPhone), jQueryAjax_OnComplete)
   End Function

   ''' <summary>
   ''' Same structure as the register-phone call, but it posts the customer number to the new-trial
   ''' handler.
   ''' </summary>
   Private Function jQueryAjax_ActivateNewTrial(ByVal referenceID As String) As Text.StringBuilder
      '-------------------------------------------------------------------------
      Dim success_message As String = "TRIAL KEY ACTIVATED SUCCESSFULLY"

      Dim js_fnOnSuccess As Text.StringBuilder
      Dim js_timeout As String = CStr(20)
      Dim js_fnFormData As Text.StringBuilder
      Dim baseUri As String = SetURLandQuery("~/licensing/handlers/license_activate_new_trial.ashx")

      js_fnFormData = New Text.StringBuilder
      js_fnFormData.Append("'form_data': function() {")
      js_fnFormData.AppendFormat(" return JSON.stringify({{ CustomerNumber:'{0}' }})", System.Web.HttpUtility.JavaScriptStringEncode(referenceID))
      js_fnFormData.Append("}")

      js_fnOnSuccess = New Text.StringBuilder
      js_fnOnSuccess.AppendLine("  var check_message = 'jqx no data (new trial)', check_class = 'span_check_error';")
      js_fnOnSuccess.AppendLine("  if (data) {")
      js_fnOnSuccess.AppendFormat("    if ((data.ResponseStatus)>{0}) {{", 9000)
      js_fnOnSuccess.AppendFormat("        check_message = '{0}';", success_message)
      js_fnOnSuccess.AppendLine("          check_class = 'span_check_ok';")
      js_fnOnSuccess.AppendLine("          ak__qtChannel__jsSetLicInfo(data.LicenseKey);")
      js_fnOnSuccess.AppendLine("          window.setTimeout(function(){ ak__qtChannel__jsRestartApplication(); }, 2000);")
      js_fnOnSuccess.AppendLine("      } else if (data.Error>'') {")
      js_fnOnSuccess.AppendLine("          console.log('data.Error', data.Error);")
      js_fnOnSuccess.AppendLine("          check_message = data.Error;")
      js_fnOnSuccess.AppendLine("      } else {")
      js_fnOnSuccess.AppendLine("          console.log('data.ResponseStatus', data.ResponseStatus);")
      js_fnOnSuccess.AppendLine("          check_message = getResponseStatusString(data.ResponseStatus);")
      js_fnOnSuccess.AppendLine("         }")
      js_fnOnSuccess.AppendLine("  }")
      js_fnOnSuccess.AppendFormat("$('#{0}').AK_AjaxCheckOK( {{ html:check_message, addClass:check_class }} );", span_check.ClientID)

      Return HelpersObnorelPublic.jQuery.jQueryAjax(baseUri, js_timeout, js_fnFormData.ToString, js_fnOnSuccess.ToString, jQueryAjax_OnError(jQueryAjax_OnErrorCaller.ActivateNewTrial), jQueryAjax_OnComplete)
   End Function

   ''' <summary>
   ''' With isSilent true, no restart is scheduled and no message is written to the status span.
   ''' Empty error and completion handlers are also passed, so a silent failure is neither retried
   ''' nor counted in ajaxRequestCounter.
   ''' </summary>
   Private Function jQueryAjax_SetToBasic(ByVal isSilent As Boolean) As Text.StringBuilder
      '-------------------------------------------------------------------------
      Dim success_message As String = "SOFTWARE IS NOW SET TO BASIC MODE"

      Dim js_fnOnSuccess As Text.StringBuilder
      Dim js_timeout As String = CStr(20)
      ' No form data is sent. The handler works only from the query string appended here.
      Dim baseUri As String = SetURLandQuery("~/licensing/handlers/license_set_basic.ashx")

      js_fnOnSuccess = New Text.StringBuilder
      js_fnOnSuccess.AppendLine("  var check_message = 'jqx no data (new trial)', check_class = 'span_check_error';")
      js_fnOnSuccess.AppendLine("  if (data) {")
      js_fnOnSuccess.AppendFormat("    if ((data.ResponseStatus)>{0}) {{", 9000)
      js_fnOnSuccess.AppendFormat("        check_message = '{0}';", success_message)
      js_fnOnSuccess.AppendLine("          check_class = 'span_check_ok';")
      js_fnOnSuccess.AppendLine("          ak__qtChannel__jsSetLicInfo(data.LicenseKey);")
      If Not isSilent Then
         js_fnOnSuccess.AppendLine("      window.setTimeout(function(){ ak__qtChannel__jsRestartApplication(); }, 2000);")
      End If

      js_fnOnSuccess.AppendLine("      } else if (data.Error>'') {")
      js_fnOnSuccess.AppendLine("          console.log('data.Error', data.Error);")
      js_fnOnSuccess.AppendLine("          check_message = data.Error;")
      js_fnOnSuccess.AppendLine("      } else {")
      js_fnOnSuccess.AppendLine("          console.log('data.ResponseStatus', data.ResponseStatus);")
      js_fnOnSuccess.AppendLine("          check_message = getResponseStatusString(data.ResponseStatus);")
      js_fnOnSuccess.AppendLine("         }")
      js_fnOnSuccess.AppendLine("  }")
      If Not isSilent Then
         js_fnOnSuccess.AppendFormat("$('#{0}').AK_AjaxCheckOK( {{ html:check_message, addClass:check_class }} );", span_check.ClientID)
      End If

      Dim scriptOutput As New Text.StringBuilder
      If isSilent Then
         ' Silent mode, used for the automatic request on load when the key is BASIC.
         scriptOutput.Append(HelpersObnorelPublic.jQuery.jQueryAjax(baseUri, js_timeout, "", js_fnOnSuccess.ToString, "", ""))
      Else
         scriptOutput.Append(HelpersObnorelPublic.jQuery.jQueryAjax(baseUri, js_timeout, "", js_fnOnSuccess.ToString, jQueryAjax_OnError(jQueryAjax_OnErrorCaller.SetToBasic), jQueryAjax_OnComplete))
      End If
      Return scriptOutput
   End Function

   Private Sub LoadLabels()
      '--------------------------------------------------------------------------
      pRM = Helpers.Resources.GetResourceManager(1033, pRequest.LangCode, "") '1033 = EN

      ' Each field is passed together with the resource key of the same name and is filled from
      ' the resource manager.
      Helpers.Resources.SetString(pRM, False, True, "pt_handlerError", pt_handlerError)
      Helpers.Resources.SetString(pRM, False, False, "pt_countdown_days", pt_countdown_days)
      Helpers.Resources.SetString(pRM, False, False, "pt_countdown_hours", pt_countdown_hours)
      Helpers.Resources.SetString(pRM, False, False, "pt_countdown_minutes", pt_countdown_minutes)
      Helpers.Resources.SetString(pRM, False, False, "pt_countdown_seconds", pt_countdown_seconds)
   End Sub

   ''' <summary>
   ''' Picks the license key for this phone, registers the phone on an active, unexpired key when
   ''' needed, and sets the panels and countdown.
   ''' </summary>
   Private Sub LoadLicense()
      '--------------------------------------------------------------------------'
      div_LICID.InnerHtml = String.Format("Phone-ID: {0}", System.Web.HttpUtility.HtmlEncode(pRequest.LicID))

      Dim vssTrialLicenseKey As String = DB.GetTableName(AutoprovConsts.dbTables.LicensingKeys_TRIAL)
      Dim vssRealLicenseKey As String = DB.GetTableName(AutoprovConsts.dbTables.LicensingKeys_REAL),
          vssRealLicensePhoneIDs As String = DB.GetTableName(AutoprovConsts.dbTables.LicensingKeys_REAL_PhoneIDs)

      Dim cls As New AutoprovLibs.v1.KeysLicense(pPageSettings.TrialDays, "3800400887653800", vssTrialLicenseKey, vssRealLicenseKey, vssRealLicensePhoneIDs)
      Dim autoprovisioning As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
      ' Candidate keys are found from the scheme, current and previous phone ID, the license key,
      ' the customer number and the application license.
      Dim cc As List(Of AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey) = autoprovisioning.GetPossibleLicenseKeys(pRequest.SchemeGUID, pRequest.LicID, pRequest.PreviousLicID, pRequest.LicenseKey, pRequest.CuNr, pXLicense)

      ' The real key is the first non-deleted non-test key, and the trial key below is the first
      ' non-deleted test key. Either is Nothing when no such candidate exists.
      Dim REAL_key As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = cc.Find(Function(x) x.Deleted = False And x.IsTestKey = False)
      If REAL_key IsNot Nothing Then
         ' A ValidUntil year of 1899 or earlier, such as an unset date, means the key never
         ' expires. Any later date in the past marks it expired.
         pPageSettings.REALLicenseKeyState = New PageSettings.LicenseState With
            {
               .IsActive = REAL_key.IsActive,
               .IsExpired = REAL_key.ValidUntil.Year > 1899 And REAL_key.ValidUntil < Now
            }

         ' Looks up this phone's entry under the key. PhoneStatus 0 means registered. Without an
         ' entry the state stays unregistered with an empty GUID.
         Dim phoneId As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID = REAL_key.PhoneIDs.Find(Function(x) x.PhoneId = pRequest.LicID)
         If phoneId IsNot Nothing Then
            pPageSettings.REALLicenseKeyState.phoneIdGUID = phoneId.GUID
            pPageSettings.REALLicenseKeyState.IsRegistered = phoneId.PhoneStatus = 0
         End If
      End If

      Dim TRIAL_key As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = cc.Find(Function(x) x.Deleted = False And x.IsTestKey = True)
      If TRIAL_key IsNot Nothing Then
         pPageSettings.TRIALLicenseKeyState = New PageSettings.LicenseState With
            {
               .IsActive = TRIAL_key.IsActive,
               .IsExpired = TRIAL_key.ValidUntil.Year > 1899 And TRIAL_key.ValidUntil < Now
            }

         Dim phoneId As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID = TRIAL_key.PhoneIDs.Find(Function(x) x.PhoneId = pRequest.LicID)
         If phoneId IsNot Nothing Then
            pPageSettings.TRIALLicenseKeyState.phoneIdGUID = phoneId.GUID
            pPageSettings.TRIALLicenseKeyState.IsRegistered = phoneId.PhoneStatus = 0
         End If
      End If

      ' Customer numbers starting with "basic_" skip the real key entirely, so only a trial key
      ' can be chosen for them.
      If Not Common.StringStartsWith(pRequest.CuNr, "basic_") Then

         ' A real key wins whenever one exists, even if inactive or expired. Registration is
         ' attempted only for an active, unexpired, unregistered key, and its result replaces
         ' IsRegistered.
         If pPageSettings.REALLicenseKeyState IsNot Nothing Then
            If pPageSettings.REALLicenseKeyState.IsActive And
                Not pPageSettings.REALLicenseKeyState.IsExpired And
                Not pPageSettings.REALLicenseKeyState.IsRegistered Then

               pPageSettings.REALLicenseKeyState.IsRegistered = AutoprovLibs.v2017.Queries.PhoneLicensing.RegisterPhone(pPageSettings.REALLicenseKeyState.phoneIdGUID, REAL_key.LicenseKey, pRequest.LicID, True)
            End If

            pPageSettings.LicenseKeyInUse = REAL_key
            pPageSettings.IsTrial = False
            pPageSettings.IsExpired = pPageSettings.REALLicenseKeyState.IsExpired
         End If

      End If

      ' The trial key is used only when no real key was chosen, with the same registration rule.
      If pPageSettings.LicenseKeyInUse Is Nothing AndAlso pPageSettings.TRIALLicenseKeyState IsNot Nothing Then
         If pPageSettings.TRIALLicenseKeyState.IsActive And
             Not pPageSettings.TRIALLicenseKeyState.IsExpired And
             Not pPageSettings.TRIALLicenseKeyState.IsRegistered Then

            pPageSettings.TRIALLicenseKeyState.IsRegistered = AutoprovLibs.v2017.Queries.PhoneLicensing.RegisterPhone(pPageSettings.TRIALLicenseKeyState.phoneIdGUID, TRIAL_key.LicenseKey, pRequest.LicID, True)
         End If

         pPageSettings.LicenseKeyInUse = TRIAL_key
         pPageSettings.IsTrial = True
         pPageSettings.IsExpired = pPageSettings.TRIALLicenseKeyState.IsExpired
      End If

      ' Defaults before branching: real-license-not-ok shown, real-ok and BASIC panels hidden. The
      ' branches below override these.
      div_lic_real_ok.Visible = False
      div_lic_real_nok.Visible = True
      div_lic_basic_true.Visible = False

      ' No key at all: the continue button will request a new trial for the customer number, and
      ' the countdown is hidden.
      If pPageSettings.LicenseKeyInUse Is Nothing Then
         'NO LICENSE KEY IN DB
         pPageSettings.EnableTrialRequest = True
         pPageSettings.CustomerReferenceForNotFoundLicenseKey = pRequest.CuNr

         div_trialCountdown_wrapper.Visible = False
      Else
         'LICENSE KEY IN DB
         If CType(pPageSettings.LicenseKeyInUse, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).IsActive = False Then
            pPageSettings.IsBASIC = True
         Else
            pPageSettings.IsBASIC = pPageSettings.IsExpired
         End If

         ' The inactive message takes precedence, so an inactive and expired key shows only the
         ' inactive text.
         If CType(pPageSettings.LicenseKeyInUse, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).IsActive = False Then
            div_isBasic_text.InnerHtml = "Lizenz ist nicht mehr aktiv!<br />Die Software wird im BASIC Modus gestartet.<br />Bitte drücken Sie den Knopf um fortzufahren"
         ElseIf pPageSettings.IsExpired Then
            div_isBasic_text.InnerHtml = "Testlizenz ist abgelaufen <br />Die Software wird im BASIC Modus gestartet.<br />Bitte drücken Sie den Knopf um fortzufahren"
         End If

         If pPageSettings.IsBASIC Then
            div_trialCountdown_header.InnerHtml = "Testzeitraum ist abgelaufen"
            div_lic_basic_true.Visible = True
            div_lic_basic_false.Visible = False
         Else
            ' An active, unexpired trial key gets a live countdown. An active, unexpired real key
            ' shows the OK panel instead.
            If pPageSettings.IsTrial Then
               div_trialCountdown_header.InnerHtml = "Testphase endet in:"

               Dim countdownClass As String = "div_ak_countdown div_ak_countdown_S"
               Dim countdownHtmlOffset As Integer = 35

               Dim js As New System.Text.StringBuilder
               js.AppendLine("$(function(){")
               js.AppendFormat("_fn_ak_countdown.init($('#{0}'), '{1}', {2}, '{3}', '{4}', '{5}', '{6}');", div_trialCountdown.ClientID, countdownClass, countdownHtmlOffset, pt_countdown_days, pt_countdown_hours, pt_countdown_minutes, pt_countdown_seconds)
               ' ValidUntil is written as comma-separated year, month, day, hour, minute and
               ' second numbers, which become the arguments of set_date.
               js.AppendFormat("_fn_ak_countdown.set_date({0:yyyy, MM, dd, HH, mm, ss});", pPageSettings.LicenseKeyInUse.ValidUntil)
               js.AppendLine("_fn_ak_countdown.start();")
               js.AppendLine("});")
               ' Uses a different registration key from LoadJS, so both script blocks are emitted.
               Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "js_licensing_trial_countdown", js.ToString, True)
            Else
               div_lic_real_ok.Visible = True
               div_lic_real_nok.Visible = False
            End If
         End If
      End If
   End Sub

End Class
