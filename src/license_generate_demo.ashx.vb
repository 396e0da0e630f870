Imports System.Web
Imports System.Web.Services

''' <summary>
''' Builds a demo provisioning file for a phone and then releases that phone's registration on the
''' given key.
''' </summary>
Public Class license_generate_demo
    Implements System.Web.IHttpHandler
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim Response As New HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI
        Dim json As New Web.Script.Serialization.JavaScriptSerializer
        Dim response_status As HelpersAutoprov.Enums.ResponseStatus = Nothing

        ' The request body arrives as JSON in the data query string parameter, not in the POST
        ' body.
        Dim requestString As String = context.Request.QueryString("data")
        Dim requestObj As HelpersLicensing_2015.structures.HandlerRequest.RegisterPhone = json.Deserialize(Of HelpersLicensing_2015.structures.HandlerRequest.RegisterPhone)(requestString)
        ' Every later step, including the unregister call, uses the value returned by GetClearCode
        ' and not the raw key from the request.
        requestObj.LicenseKey = AutoprovLibs.v1.JugglerLicenser.GetClearCode(requestObj.LicenseKey)
        ' License settings are read from application state under AppVarName_License. Only
        ' autoprovURL is used from them here.
        Dim lic As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
        Dim requestUrl As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)
        Dim doAction As New HelpersLicensing_2015.DoAction
        Dim apr As Byte()
        Dim errTxt As String = ""
        ' For brand 12 or 652, a request that sends neither customer number nor key gets fixed
        ' values for both. If either field is filled, both are passed on as sent.
        If requestUrl.BrandID = 12 Or requestUrl.BrandID = 652 Then
            If requestObj.CustomerNumber = "" And requestObj.LicenseKey = "" Then
                requestObj.CustomerNumber = "00000000"
                requestObj.LicenseKey = "00000000000000000000"
            End If
        End If


        ' apr and errTxt are read back after this call as its outputs.
        HelpersLicensing_2015.GenerateDemoAPR(context.Request.PhysicalApplicationPath, requestObj.CustomerNumber, requestObj.LicenseKey, requestUrl.BrandID, requestUrl.scheme.GUID, lic.autoprovURL, requestUrl.schemeParams, apr, errTxt)
        ' Success needs an empty error text and a non-empty file. Only then is the phone released
        ' from the key and the status set. Otherwise response_status keeps the enum's zero value.
        If errTxt = "" And apr IsNot Nothing Then
            If apr.Length > 0 Then
                ' The result of UnregisterPhone is not used. The status is always
                ' DEMOPHONE_REGISTERED_SUCCESS once a file exists.
                doAction.UnregisterPhone(requestObj.LicenseKey, requestUrl.LicID, requestUrl.LicID_Left, requestUrl.PreviousLicID)
                response_status = HelpersAutoprov.Enums.ResponseStatus.DEMOPHONE_REGISTERED_SUCCESS
            End If
        End If
        Response.Error = errTxt
        Response.ResponseStatus = response_status
        Response.ResponseStatusString = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), response_status)
        ' The file goes back base64-encoded in LicenseKey, together with the softphone API XML
        ' built for the session.
        If apr IsNot Nothing Then
            If apr.Length > 0 Then
                Response.LicenseKey = Convert.ToBase64String(apr)
                Response.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(requestUrl.SessionID, HelpersLicenseForm.SoftphoneApiResponses.Licensing, True, True)
            End If
        End If
        HelpersObnorelPublic.json.ResponseJSonObject(Response)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' Returning False makes ASP.NET use a new handler instance for each request.
            Return False
        End Get
    End Property

End Class
