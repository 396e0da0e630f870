Namespace HelpersLicenseForm

    Public Enum SoftphoneApiResponses
        Licensing = 1
        LoadExistingLicense_25 = 25
    End Enum

    Public Enum ParentWindow
        licVb = 1
    End Enum

    Public Class Scheme
        Public ReadOnly Property GUID As String
        ''' <summary>
        ''' The scheme's \Brand\BrandID is from 100 to 599.
        ''' </summary>
        Public ReadOnly Property isBrand As Boolean

        Public Sub New(guid As String, schemeParams As List(Of HelpersAutoprov.PhoneParams.AprParam))
            Me.GUID = guid
            ' Val reads the leading number and gives 0 for "", so a scheme without \Brand\BrandID
            ' is not a brand; 120 counts as a brand and 600 does not.
            Dim brandID As Integer = Val(HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\Brand\BrandID"))
            isBrand = brandID >= 100 And brandID < 600
        End Sub
    End Class

    ''' <summary>
    ''' The query parameters of a phone's request, each by its own name, case ignored.
    ''' </summary>
    Public Class RequestUrlParams
        Public ReadOnly Property LicID As String
        Public ReadOnly Property LicID_Left As String
        Public ReadOnly Property PreviousLicID As String
        Public Property LicenseKey As String
        Public ReadOnly Property BrandID As Integer
        Public ReadOnly Property SessionID As String
        Public ReadOnly Property CuNr As String
        Public ReadOnly Property Window As ParentWindow
        Public ReadOnly Property LangCode As Integer
        Public ReadOnly Property scheme As Scheme
        Public ReadOnly Property schemeParams As List(Of HelpersAutoprov.PhoneParams.AprParam)

        Public Sub New(request As HttpRequest, defaultLcid As Integer)
            Dim query As Specialized.NameValueCollection = request.QueryString
            ' A parameter missing from the query string leaves its property Nothing.
            LicID = query("LicID")
            LicID_Left = query("LicID_Left")
            PreviousLicID = query("PreviousLicID")
            LicenseKey = query("LicenseKey")
            BrandID = Val(query("BrandID"))
            SessionID = query("SessionID")
            CuNr = query("CuNr")
            Dim requested As ParentWindow
            ' TryParse ignores case and also accepts numbers. When parsing fails, Window keeps 0,
            ' which names no ParentWindow member.
            If [Enum].TryParse(query("Window"), True, requested) Then Window = requested
            ' A languageID that is missing or not numeric falls back to defaultLcid.
            LangCode = If(IsNumeric(query("languageID")), CInt(query("languageID")), defaultLcid)
            ' The Scheme is built from the parameters just loaded, so an unknown schemeGUID gives
            ' an empty list and a Scheme that is not a brand.
            schemeParams = HelpersAutoprov.PhoneParams.Load(query("schemeGUID"))
            scheme = New Scheme(query("schemeGUID"), schemeParams)
        End Sub
    End Class

End Namespace
