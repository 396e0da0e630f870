' Handles an HTTP request that produces a free demo APR without saving any license record, and
' returns it as JSON. The phone ID may be updated first, and the APR is then built from the brand,
' scheme and autoprov URL. The success status is set only when bytes come back without an error.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Serialization


Imports HelpersAutoprov
Imports HelpersLicensing_2015

Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.json

Imports HelpersLicenseForm.RequestUrlParams

Public Class license_reset_lite
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Generates new free unlimited APR.  <![CDATA[ ~/license.reset.lite.ashx?languageID=1033 ]]>
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim _response As New HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI()

        ' These are the shared application-wide license settings; only autoprovURL is used here.
        Dim xLic As HelpersAutoprov.XLicense.Lic = CType(HttpContext.Current.Application.Get("AppVarName_License"), HelpersAutoprov.XLicense.Lic)
        Dim _params = New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)

        Dim _responseStatus As HelpersAutoprov.Enums.ResponseStatus = 0
        Dim _APR() As Byte = Nothing
        Dim _errorMessage As String = ""


        If _params.LicenseKey > "" AndAlso (_params.LicID = _params.PreviousLicID And _params.PreviousLicID <> _params.LicID) Then
            HelpersAutoprov.Queries.Licensing.UpdatePhoneID(_params.LicenseKey, _params.PreviousLicID, _params.LicID)
        End If


        ' Unlike the trial handler, nothing is saved or registered; the generated bytes go
        ' straight into the response.
        HelpersLicensing_2015.GenerateDemoAPR(context.Request.PhysicalApplicationPath, "", "", _params.BrandID, _params.scheme.GUID, xLic.autoprovURL, _params.schemeParams, _APR, _errorMessage)

        ' Any failure leaves the status at 0, with the error text passed through to the response.
        If _errorMessage = "" And _APR IsNot Nothing AndAlso _APR.Length > 0 Then
            _responseStatus = HelpersAutoprov.Enums.ResponseStatus.COPY_PASTE_LICENSE_1_2_GEN_SUCCESS
        End If


        _response.Error = _errorMessage
        _response.ResponseStatus = _responseStatus
        _response.ResponseStatusString = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), _responseStatus)

        If _APR IsNot Nothing AndAlso _APR.Length > 0 Then
            _response.LicenseKey = Convert.ToBase64String(_APR)
            ' The fourth argument is True here, whereas the trial handler passes False.
            _response.SoftphoneAPI = BuildXmlSoftphoneApi(_params.SessionID, HelpersLicenseForm.SoftphoneApiResponses.LoadExistingLicense_25, True, True)

        End If


        ResponseJSonObject(_response)

    End Sub


    ''' <summary>
    ''' Each request gets its own handler instance.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property


End Class
