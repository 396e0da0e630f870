Imports System.Web
Imports System.Web.Services

''' <summary>
''' Reports whether a license key exists, is active and still holds a license for the phone named in
''' the URL, as a JSON status.
''' </summary>
Public Class license_dalmetro_get_status
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim Response As New HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI
        Dim response_status As HelpersAutoprov.Enums.ResponseStatus = Nothing

        Dim requestUrl As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)
        Dim doAction As New HelpersLicensing_2015.DoAction

        ' The key is looked up with the scheme GUID from the URL. A miss is detected by an empty
        ' LicenseKey on the result, so this code relies on the lookup returning an object rather
        ' than Nothing.
        Dim jKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = doAction.GetActivationKey(requestUrl.LicenseKey, requestUrl.scheme.GUID)
        If jKey.LicenseKey = "" Then
            response_status = HelpersAutoprov.Enums.ResponseStatus.LICENSE_NOT_FOUND
        ElseIf Not jKey.IsActive Then
            ' Key is unregistered
            response_status = HelpersAutoprov.Enums.ResponseStatus.LICENSE_NOT_ACTIVE
        Else

            ' The phone is identified by three IDs from the URL: current, left and previous. Only
            ' the error value of PhoneStatus maps to NO_ACTIVE_LICENSE_ON_THIS_PHONE, and every
            ' other phone status is reported as LICENSE_ACTIVE.
            Dim phoneStatus As HelpersAutoprov.Enums.PhoneStatus = HelpersAutoprov.LICID.GetPhoneStatus(jKey, requestUrl.LicID, requestUrl.LicID_Left, requestUrl.PreviousLicID)
            If phoneStatus = HelpersAutoprov.Enums.PhoneStatus.An_error_occured_while_processing_the_request Then
                response_status = HelpersAutoprov.Enums.ResponseStatus.NO_ACTIVE_LICENSE_ON_THIS_PHONE
            Else
                response_status = HelpersAutoprov.Enums.ResponseStatus.LICENSE_ACTIVE
            End If

        End If

        Response.ResponseStatus = response_status
        ' The enum member name is sent next to the numeric status.
        Response.ResponseStatusString = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), response_status)
        HelpersObnorelPublic.json.ResponseJSonObject(Response)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' Returning False makes ASP.NET use a new handler instance for each request.
            Return False
        End Get
    End Property

End Class
