' Handles an HTTP request that creates a trial license, saves it, builds its APR and registers the
' phone, then answers with JSON. Request parameters and the application-wide license settings
' choose between two paths. If the caller already holds a brand license, nothing is created.
' Otherwise the new key is saved first, and it is removed again if APR generation yields an error
' or no bytes.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Serialization

Imports HelpersAutoprov
Imports HelpersLicensing_2015
Imports Queries2

Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.json

Imports HelpersLicenseForm.RequestUrlParams

Public Class license_activate_new_trial
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Creates new trial license and registers it. <![CDATA[ ~/license.activate.new.trial.ashx?languageID=1033 ]]>
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim _response As New HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI()

        Dim _responseStatus As HelpersAutoprov.Enums.ResponseStatus = 0
        Dim _APR() As Byte = Nothing
        Dim _errorMessage As String = ""


        ' The license settings come from application state, so every request shares the same
        ' object.
        Dim xLic As HelpersAutoprov.XLicense.Lic = CType(HttpContext.Current.Application.Get("AppVarName_License"), HelpersAutoprov.XLicense.Lic)

        Dim _params As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)

        Dim _doAction As New DoAction


        ' On this path no APR is built, so the response carries only the status and an empty
        ' error.
        If _doAction.HasBrandLicense(_params.scheme.GUID, _params.LicID, _params.LicID_Left, _params.PreviousLicID) Then
            _responseStatus = 2281 'Hmm.. odd behaviour. ABORT.

            If _params.LicenseKey > "" AndAlso (_params.LicID = _params.PreviousLicID And _params.PreviousLicID <> _params.LicID) Then
                HelpersAutoprov.Queries.Licensing.UpdatePhoneID(_params.LicenseKey, _params.PreviousLicID, _params.LicID)
            End If


        Else


            ' The name is TRIAL_ plus ten digits of year, month, day, hour and minute, plus four
            ' random characters, which makes 20 characters in all.
            Dim _getrandomstring As String = String.Format("TRIAL_{0:yyMMddHHmm}{1}", Now(), Common.GetRandomString(4, HelpersObnorelPublic.Enums.RandomType.ALPHA_NUMERIC_AZ))


            Dim CompanyName As String = _getrandomstring
            Dim UserName As String = _getrandomstring
            Dim FirstName As String = _getrandomstring
            Dim LastName As String = _getrandomstring
            Dim Email As String = ""

            ' The range is inclusive of 100 and exclusive of 600: BrandID 100 and 599 count as
            ' brands, and 600 does not.
            Dim _isBrand As Boolean = _params.BrandID >= 100 And _params.BrandID < 600

            Dim newLicense As String = _doAction.GenerateLicenseKey(_isBrand, Now, True)
            ' The trial lasts at least 7 days: TrialDays of 3 gives 7 days, and 30 gives 30.
            Dim expiration As DateTime = Now.AddDays(Math.Max(xLic.Licensing.TrialDays, 7))

            Dim _saved As Boolean = NinjaLicensing.SaveLicense(xLic.Licensing.UseInternRequest, xLic.customerGUID, "", "", "", CompanyName, UserName, _params.scheme.GUID, _params.BrandID, Now, newLicense, 1, 1, True, Now, expiration, FirstName, LastName, Email)

            If _saved Then

                ' The code below decides success by reading _APR and _errorMessage after this
                ' call.
                _doAction.GenerateKeyAPR(newLicense, Now, HelpersAutoprov.Enums.RegUnregReason.NEW_TRIAL__FREE_UNLIMITED, False, _params.LicID, _params.LicID_Left, _params.PreviousLicID, _responseStatus, _APR, _errorMessage)

                If _errorMessage = "" And _APR IsNot Nothing AndAlso _APR.Length > 0 Then
                    _doAction.RegisterPhone("", newLicense, _params.LicID)
                Else
                    ' This undoes the save above, so a stored license is not left without an APR.
                    NinjaLicensing.RemoveLicense(newLicense)
                End If
            Else
                _responseStatus = HelpersAutoprov.Enums.ResponseStatus.CREATION_OF_TEST_LICENSE_FAILED
            End If

        End If


        _response.Error = _errorMessage
        _response.ResponseStatus = _responseStatus
        ' If the status is not a defined enum member, GetName yields Nothing.
        _response.ResponseStatusString = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), _responseStatus)


        ' The license key and softphone XML are added only when APR bytes exist; failures return
        ' just the status and error.
        If _APR IsNot Nothing AndAlso _APR.Length > 0 Then
            _response.LicenseKey = Convert.ToBase64String(_APR)
            _response.SoftphoneAPI = BuildXmlSoftphoneApi(_params.SessionID, HelpersLicenseForm.SoftphoneApiResponses.LoadExistingLicense_25, True, False)
        End If


        ResponseJSonObject(_response)

    End Sub

    ''' <summary>
    ''' A new handler instance is used for each request.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
