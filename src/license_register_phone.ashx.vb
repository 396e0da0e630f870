Imports System.Web
Imports System.Web.Services

''' <summary>
''' Registers a phone on a customer's license key after checking the key, customer number, scheme or
''' brand, and license count, and returns the provisioning file for it.
''' </summary>
Public Class license_register_phone
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim apr As Byte()
        Dim lic As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("AppVarName_License")

        Dim requestObj As HelpersLicensing_2015.structures.HandlerRequest.RegisterPhone = Nothing

        Dim requestUrl As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)

        ' Table names are resolved from enum values and handed to the license library below.
        Dim tableNameLicensingMappingApp As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.AutoprovSchemeMapping)
        Dim tableNameCustomerLicensing As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.LicensingImportCustomer)

        Dim tableNameAppLicensing As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.LicensingImportApp)

        Dim Licensing As New AutoprovLibs.v1.KeysLicense(lic.Licensing.TrialDays, "3800400887653800", tableNameLicensingMappingApp, tableNameCustomerLicensing, tableNameAppLicensing)
        Dim Autoprovisioning As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
        Dim jsonData As String = context.Request.QueryString("data")
        Dim response_status As HelpersAutoprov.Enums.ResponseStatus
        Dim json As New Web.Script.Serialization.JavaScriptSerializer
        Dim customerNumber As String = ""
        Dim licenseKey As String = ""
        ' Two input forms are accepted. Without a data parameter, customer number and key come
        ' from the URL. With one, they come from the JSON body, and a body that deserializes to
        ' Nothing leaves both empty for the key lookup to reject.
        If jsonData Is Nothing Then
            customerNumber = requestUrl.CuNr
            licenseKey = requestUrl.LicenseKey
        Else

            requestObj = json.Deserialize(Of HelpersLicensing_2015.structures.HandlerRequest.RegisterPhone)(jsonData)
            If Not requestObj Is Nothing Then

                ' The customer number is trimmed and a leading 7107- is removed once. For example,
                ' " 7107-12345 " becomes "12345".
                customerNumber = Trim(requestObj.CustomerNumber)
                ' String comparison with "" is true for any non-empty value.
                If customerNumber > "" Then
                    If customerNumber.StartsWith("7107-") Then
                        ' Start 1 and count 1 remove only the first occurrence, which StartsWith
                        ' has already placed at the front.
                        customerNumber = Replace(customerNumber, "7107-", "", 1, 1)
                    End If
                End If
                licenseKey = requestObj.LicenseKey
            End If
        End If
        ' The key from either source goes through GetClearCode before the lookup, which also takes
        ' the three phone IDs.
        licenseKey = AutoprovLibs.v1.JugglerLicenser.GetClearCode(licenseKey)

        'Load License Data
        Dim jKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = Autoprovisioning.GetJugglerKey(licenseKey, requestUrl.LicID, requestUrl.LicID_Left, requestUrl.PreviousLicID)

        ' Each failed check sends a localized error through DoResponse(status, lcid) and leaves
        ' with Exit Sub. The later checks therefore only run for a found key whose customer number
        ' matches.
        If jKey.LicenseKey = "" Then
            ' Return error Key not found
            DoResponse(HelpersAutoprov.Enums.ResponseStatus.LICENSE_NOT_FOUND, requestUrl.LangCode)
            Exit Sub
        ElseIf Not Autoprovisioning.CustomerNumberMatches(customerNumber, jKey.CustomerNumber) Then
            ' Customernumber doesn't match
            DoResponse(HelpersAutoprov.Enums.ResponseStatus.LICENSE_UNKOWN_ERROR, requestUrl.LangCode)
            Exit Sub
        Else

            'BrandCheck of schemeParam to BrandID of key
            If jKey.IsTestKey Or Not requestUrl.scheme.isBrand Then
                ' Test keys, and schemes that are not brands, must match the scheme GUID exactly.
                ' Brand schemes are checked by brand ID instead.
                If jKey.SchemeGUID <> requestUrl.scheme.GUID Then
                    DoResponse(HelpersAutoprov.Enums.ResponseStatus.SchemeNotCompatible, requestUrl.LangCode)
                    Exit Sub
                End If
            Else
                Dim lngBrandID As Integer = -1
                ' The brand ID is read from the scheme parameters. A non-numeric value, including
                ' an empty one, is rejected with ERROR_DBKEY_NOT_GIVEN.
                Dim strBrandID As String = HelpersAutoprov.PhoneParams.GetAprParamValue(requestUrl.schemeParams, "\Brand\BrandID")

                If IsNumeric(strBrandID) Then
                    lngBrandID = CInt(strBrandID)
                Else
                    DoResponse(HelpersAutoprov.Enums.ResponseStatus.ERROR_DBKEY_NOT_GIVEN, requestUrl.LangCode)
                    Exit Sub
                End If
                ' A numeric but negative brand ID, such as -1, gives ERROR_BRAND_NOT_FOUND.
                If lngBrandID < 0 Then
                    DoResponse(HelpersAutoprov.Enums.ResponseStatus.ERROR_BRAND_NOT_FOUND, requestUrl.LangCode)
                    Exit Sub
                Else
                    ' The key's brand may be the scheme's brand or any numeric entry in the
                    ' semicolon-separated alternative list, and non-numeric entries are skipped.
                    ' For example, brand 300 with "301;x;302" accepts keys of 300, 301 or 302.
                    Dim arrAltBrands() As String = Split(HelpersAutoprov.PhoneParams.GetAprParamValue(requestUrl.schemeParams, "\CompilerValue\License\Wizard\AlternativeBrandIDs"), ";")
                    Dim lngBrands As New ArrayList
                    lngBrands.Add(lngBrandID)
                    For Each strBrand As String In arrAltBrands
                        If IsNumeric(strBrand) Then
                            lngBrands.Add(CInt(strBrand))
                        End If
                    Next strBrand

                    If Not lngBrands.Contains(jKey.BrandID) Then
                        DoResponse(HelpersAutoprov.Enums.ResponseStatus.LICENSE_WRONG_BRAND, requestUrl.LangCode)
                        Exit Sub
                    End If

                End If

            End If

            apr = Nothing
            Dim errTxt As String = ""
            ' License counting is skipped only when the DontCheckLicenseCount scheme value is
            ' exactly "1".
            Dim dontCheckLicenseCount As Boolean = ("1" = HelpersAutoprov.PhoneParams.GetAprParamValue(requestUrl.schemeParams, "\CompilerValue\DontCheckLicenseCount"))
            response_status = Autoprovisioning.CheckRegisterPhone(jKey.CustomerNumber, jKey.LicenseKey, requestUrl.LicID, requestUrl.LicID_Left, requestUrl.PreviousLicID, dontCheckLicenseCount)
            ' Three outcomes let a file be issued: not registered, registered on a different
            ' client, or already registered. Any other status goes back as a localized error with
            ' no file.
            If response_status = HelpersAutoprov.Enums.ResponseStatus.PHONE_NOT_REGISTERED _
            Or response_status = HelpersAutoprov.Enums.ResponseStatus.REGISTERED_ON_DIFFERENT_CLIENT _
            Or response_status = HelpersAutoprov.Enums.ResponseStatus.PHONE_ALREADY_REGISTERED Then

                Dim doAction As New HelpersLicensing_2015.DoAction
                ' The expiry is the key's LicenseDate, except for the one customer GUID compared
                ' here, where it is the current time. IIf evaluates both arguments before
                ' choosing.
                Dim apr_expiration_date As DateTime = IIf(lic.customerGUID = "6147583a1be845a5b015058a12f2844c", Now, jKey.LicenseDate)
                ' The decision to turn on encryption comes from an outside service, based on the
                ' key's shop customer, invoice and article GUIDs.
                Dim enableP2PEncryption As Boolean = CheckEnableP2PEncryption(jKey.ShopCustomerGUID, jKey.ShopInvoiceGUID, jKey.ShopArticleGUID)
                ' response_status is passed into the call, and its value afterwards is the one
                ' sent to the client, replacing the CheckRegisterPhone result.
                doAction.GenerateKeyAPR(jKey.LicenseKey, apr_expiration_date, HelpersAutoprov.Enums.RegUnregReason.FirstActivation, enableP2PEncryption, requestUrl.LicID, requestUrl.LicID_Left, requestUrl.PreviousLicID, response_status, apr, errTxt)
                If errTxt = "" And apr IsNot Nothing Then
                    If apr.Length > 0 Then
                        ' The phone is recorded against the key only when a non-empty file was
                        ' made without error.
                        doAction.RegisterPhone(jKey, requestUrl.LicID)
                    End If
                End If

                ' The reply is sent whether or not a file was made. The skip flag is true only
                ' when the request came from the licVb window, and the error field is left empty
                ' on this path.
                DoResponse(response_status, apr, requestUrl.SessionID, requestUrl.Window = HelpersLicenseForm.ParentWindow.licVb, "")
            Else
                DoResponse(response_status, requestUrl.LangCode)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Asks the enabled EnableP2PEncryption service whether to turn encryption on. It returns False
    ''' when no such service with a URI is configured, and also when any step throws.
    ''' </summary>
    Private Function CheckEnableP2PEncryption(customerGUID As String, invoiceGUID As String, articleGUID As String) As Boolean
        Try
            Dim cfg = AutoprovLibs.v2.Config.GetConfig(False, 0)
            ' Find returns the first service that is both enabled and of the encryption type.
            Dim svcP2PEncryption = cfg.Services.Find(Function(x) x.Enabled = True And x.Type = AutoprovSharedLibs.Enums.ServiceType.EnableP2PEncryption)
            If svcP2PEncryption IsNot Nothing AndAlso svcP2PEncryption.URI > "" Then
                ' One 32-character trace GUID goes into the URL and into both serialize and
                ' deserialize, tying the request to its response.
                Dim requestTraceGUID As String = HelpersObnorelPublic.Common.NewGUID(32)
                ' The service URI is a format string: {0} takes the trace GUID and {1} takes the
                ' request type as an integer.
                Dim requestUrl As String = String.Format(svcP2PEncryption.URI, requestTraceGUID, CInt(AutoprovSharedLibs.Structures.ObnorelAdmin.Request.RequestType.EnableP2PEncryption))
                Dim requestData = New AutoprovSharedLibs.Structures.ObnorelAdmin.Request.RequestEnableP2PEncryption With {
                    .TimeStamp = Now,
                    .RequestType = AutoprovSharedLibs.Structures.ObnorelAdmin.Request.RequestType.EnableP2PEncryption,
                    .CustomerGUID = customerGUID,
                    .InvoiceGUID = invoiceGUID,
                    .ArticleGUID = articleGUID
                }
                Dim requestBytes As Byte() = HelpersObnorelPublic.Data.SerializeObject(requestData, True, requestTraceGUID)
                Dim responseBytes As Byte() = Nothing
                Dim responseHttpStatusCode As System.Net.HttpStatusCode = Net.HttpStatusCode.OK
                Dim httpException As Exception = Nothing
                ' The status code and exception outputs are not inspected. A failed call only
                ' shows up if deserializing responseBytes throws, which the Catch turns into
                ' False.
                HelpersObnorelPublic.HTTP.RequestPostFromURL(requestUrl, requestBytes, 3, responseBytes, responseHttpStatusCode, httpException)

                Dim responseData = HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovSharedLibs.Structures.ObnorelAdmin.Response.ResponseEnableP2PEncryption)(responseBytes, True, requestTraceGUID)
                Return responseData.EnableP2PEncryption
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Error path: looks up the status text under license_ENUMSTR in the resource manager for lcid,
    ''' and sends it without a file.
    ''' </summary>
    Private Sub DoResponse(responseStatus As HelpersAutoprov.Enums.ResponseStatus, lcid As Integer)
        Dim responseStatusText As String = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), responseStatus)
        responseStatusText = Replace(responseStatusText, "_", " ")
        Dim rm As System.Resources.ResourceManager = HelpersAutoprov.Helpers.Resources.GetResourceManager(1033, lcid, "")
        responseStatusText = HelpersObnorelPublic.Resources.GetString(rm, "license_ENUMSTR", "", responseStatus, False)
        DoResponse(responseStatus, Nothing, 0, False, responseStatusText)
    End Sub

    ''' <summary>
    ''' Builds the JSON reply. APR, the softphone API XML and the size log are added only when APR
    ''' is non-empty.
    ''' </summary>
    Private Sub DoResponse(responseStatus As HelpersAutoprov.Enums.ResponseStatus, APR As Byte(), sessionID As String, skipResetSettings As Boolean, [error] As String)


        Dim Response As New HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI

        Response.Error = [error]
        Response.ResponseStatus = responseStatus
        Response.ResponseStatusString = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), responseStatus)
        If Not APR Is Nothing Then
            If APR.Length > 0 Then
                Response.LicenseKey = Convert.ToBase64String(APR)
                Response.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(sessionID, HelpersLicenseForm.SoftphoneApiResponses.Licensing, True, skipResetSettings)


                ' The logged size is APR.Length formatted by GetFileSize.
                HelpersAutoprov.Log.Licensing("APR length: " & HelpersObnorelPublic.Common.GetFileSize(APR.Length, False), "")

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
