Imports System.Web
Imports System.Web.Services

''' <summary>
''' Issues a provisioning file to a phone for an existing key, or creates, saves and activates a new
''' license when no key can be found for it.
''' </summary>
Public Class license_register_dalmetro
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim Response As New HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI
        Dim response_status As HelpersAutoprov.Enums.ResponseStatus = Nothing

        Dim apr As Byte()
        Dim errorText As String = ""
        Dim lic As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
        Dim requestUrl As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)
        Dim doAction As New HelpersLicensing_2015.DoAction

        ' If the URL carries no key, the code looks for a key already tied to this scheme and
        ' these phone IDs. A phone that registered before therefore gets its old key again.
        If requestUrl.LicenseKey = "" Then
            requestUrl.LicenseKey = doAction.GetExistingLicenseKey(requestUrl.scheme.GUID, requestUrl.LicID, requestUrl.LicID_Left, requestUrl.PreviousLicID)
        End If
        ' Every file issued by this handler, new or existing key, gets this same fixed expiry
        ' time.
        Dim apr_expiration_date As DateTime = New DateTime(2099, 12, 31, 23, 59, 59)
        If requestUrl.LicenseKey = "" Then
            ' Brand IDs from 100 up to 599 count as brand keys for GenerateLicenseKey. For
            ' example, 250 gives True, while 99 and 600 give False.
            Dim isBrand As Boolean = requestUrl.BrandID >= 100 And requestUrl.BrandID < 600

            ' Generate new LicenseKey
            Dim customerNumber As String = Format(Now, "yyMMddHHmm")
            ' Account and customer numbers both start with the current time down to the minute in
            ' yyMMddHHmm form. Each then gets its own upper-cased four-character suffix from
            ' NewGUID.
            Dim AccountID As String = "4160261_" & customerNumber & HelpersObnorelPublic.Common.NewGUID(4).ToUpper()
            Dim customerNumberFull As String = "4160261_" & customerNumber & HelpersObnorelPublic.Common.NewGUID(4).ToUpper()
            Dim sipusername As String = "4160261_" & HelpersObnorelPublic.Common.NewGUID(10).ToUpper
            Dim sippassword As String = "4160261_" & HelpersObnorelPublic.Common.NewGUID(10).ToUpper
            Dim devicepassword As String = ""
            Dim licKey As String = doAction.GenerateLicenseKey(isBrand, Now, False)
            ' The license is saved before its file is generated. When SaveLicense returns False,
            ' the reply carries CREATION_OF_TEST_LICENSE_FAILED and no file.
            If Queries2.NinjaLicensing.SaveLicense(lic.Licensing.UseInternRequest, lic.customerGUID, "", "", "", AccountID, customerNumberFull, requestUrl.scheme.GUID, requestUrl.BrandID, Now, licKey, 1, 1, False, Now, New DateTime(1899, 12, 31), sipusername, sippassword, devicepassword) Then
                ' response_status, apr and errorText are read back after this call and used in the
                ' reply below.
                doAction.GenerateKeyAPR(licKey, apr_expiration_date, HelpersAutoprov.Enums.RegUnregReason.AutoActivation, False, requestUrl.LicID, requestUrl.LicID_Left, requestUrl.PreviousLicID, response_status, apr, errorText)
                If errorText = "" And apr IsNot Nothing AndAlso apr.Length > 0 Then
                    ' The new key is registered by its string with an empty first argument. The
                    ' existing-key branch instead passes the looked-up key object.
                    doAction.RegisterPhone("", licKey, requestUrl.LicID)
                Else
                    ' If no usable file was produced, the license just saved is removed again, so
                    ' a failed attempt leaves no unissued license stored.
                    Queries2.NinjaLicensing.RemoveLicense(licKey)
                End If
            Else
                'save fehlgeschlagen
                response_status = HelpersAutoprov.Enums.ResponseStatus.CREATION_OF_TEST_LICENSE_FAILED

            End If
        Else
            ' An existing key must be found and active before a file is generated. Otherwise only
            ' the status is returned.
            Dim jKS As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = doAction.GetActivationKey(requestUrl.LicenseKey, requestUrl.scheme.GUID)
            If jKS.LicenseKey = "" Then
                response_status = HelpersAutoprov.Enums.ResponseStatus.LICENSE_NOT_FOUND
            ElseIf Not jKS.IsActive Then
                response_status = HelpersAutoprov.Enums.ResponseStatus.LICENSE_NOT_ACTIVE
            Else
                ' The key string comes from the lookup result, not from the URL value.
                doAction.GenerateKeyAPR(jKS.LicenseKey, apr_expiration_date, HelpersAutoprov.Enums.RegUnregReason.AutoActivation, False, requestUrl.LicID, requestUrl.LicID_Left, requestUrl.PreviousLicID, response_status, apr, errorText)
                If errorText = "" And apr IsNot Nothing Then
                    If apr.Length > 0 Then
                        doAction.RegisterPhone(jKS, requestUrl.LicID)
                    End If
                End If
            End If


        End If
        Response.Error = errorText
        Response.ResponseStatus = response_status
        Response.ResponseStatusString = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), response_status)
        ' The file and softphone API XML are added only when generation produced a non-empty file.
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
