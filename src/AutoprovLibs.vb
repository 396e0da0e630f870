Namespace AutoprovLibs.v1

    Public Class JugglerLicenser
        ''' <summary>
        ''' Only the letters and digits of the key, upper case; "" for Nothing.
        ''' </summary>
        Public Shared Function GetClearCode(licenseKey As String) As String
            If licenseKey Is Nothing Then Return ""
            ' Drops every character outside A-Z, a-z and 0-9, then upper-cases the rest, so "ab-12
            ' cd" gives "AB12CD".
            Return Text.RegularExpressions.Regex.Replace(licenseKey, "[^A-Za-z0-9]", "").ToUpperInvariant()
        End Function
    End Class

    ''' <summary>
    ''' Sets, Shared, the tables that its nested Autoprovisioning reads.
    ''' </summary>
    Public Class KeysLicense
        ''' <summary>
        ''' Each table name starts as the name of its dbTables member, since GetTableName returns
        ''' that name. The fields are Shared, so constructing any KeysLicense replaces all three for
        ''' every user of the class, nested Autoprovisioning included.
        ''' </summary>
        Private Shared _mappingTable As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.AutoprovSchemeMapping)
        Private Shared _customerTable As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.LicensingImportCustomer)
        Private Shared _appTable As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.LicensingImportApp)

        Public Sub New(trialDays As Integer, code As String, mappingTable As String, customerTable As String, appTable As String)
            _mappingTable = mappingTable
            _customerTable = customerTable
            _appTable = appTable
        End Sub

        Public Class Autoprovisioning

            ''' <summary>
            ''' Holds one row of the app table together with the customer's ShopCustomerGUID. A
            ''' default instance, whose LicenseKey is "", stands for "not found", and callers test
            ''' for that instead of Nothing.
            ''' </summary>
            Public Class JugglerKey
                Public LicenseKey As String = ""
                Public CustomerNumber As String
                Public IsActive As Boolean
                Public IsTestKey As Boolean
                Public SchemeGUID As String
                Public BrandID As Integer
                Public LicenseDate As DateTime
                Public LicenseCount As Integer
                Public Expiration As DateTime
                Public ShopCustomerGUID As String
                Public ShopInvoiceGUID As String
                Public ShopArticleGUID As String

                ''' <summary>
                ''' The saved key, in the scheme unless schemeGUID is Nothing; LicenseKey "" if none.
                ''' </summary>
                Friend Shared Function Find(licenseKey As String, schemeGUID As String) As JugglerKey
                    Dim key As New JugglerKey
                    ' Passing Nothing as schemeGUID makes "@p1 IS NULL" true, so the key matches
                    ' in any scheme. The LEFT JOIN keeps keys whose customer number has no
                    ' customer row.
                    Dim rows = HelpersAutoprov.DB.Query("SELECT a.*, c.ShopCustomerGUID FROM " & _appTable & " a LEFT JOIN " & _customerTable & " c ON c.CustomerNumber = a.CustomerNumber WHERE a.LicenseKey = @p0 AND (@p1 IS NULL OR a.SchemeGUID = @p1)", licenseKey, schemeGUID)
                    If rows.Count = 0 Then Return key
                    ' Where the key is saved in several schemes, only the first row the query
                    ' returns is used.
                    Dim row = rows(0)
                    ' These assignments convert the column values implicitly, so a NULL in any of
                    ' these columns fails to convert. The three GUIDs below go through ToString
                    ' instead, which turns DBNull into "".
                    key.LicenseKey = row("LicenseKey")
                    key.CustomerNumber = row("CustomerNumber")
                    key.IsActive = row("Active")
                    key.IsTestKey = row("IsTestKey")
                    key.SchemeGUID = row("SchemeGUID")
                    key.BrandID = row("BrandID")
                    key.LicenseDate = row("LicenseDate")
                    key.LicenseCount = row("LicenseCount")
                    key.Expiration = row("Expiration")
                    key.ShopCustomerGUID = row("ShopCustomerGUID").ToString()
                    key.ShopInvoiceGUID = row("ShopInvoiceGUID").ToString()
                    key.ShopArticleGUID = row("ShopArticleGUID").ToString()
                    Return key
                End Function
            End Class

            Public Function GetJugglerKey(licenseKey As String, licID As String, licID_Left As String, previousLicID As String) As JugglerKey
                ' Looks the key up in any scheme.
                Return JugglerKey.Find(licenseKey, Nothing)
            End Function

            ''' <summary>
            ''' Equal once trimmed, case ignored.
            ''' </summary>
            Public Function CustomerNumberMatches(given As String, stored As String) As Boolean
                ' Trim turns Nothing into "", so Nothing, "" and all-blank strings match each
                ' other; " ab12 " and "AB12" match as well.
                Return String.Equals(Trim(given), Trim(stored), StringComparison.OrdinalIgnoreCase)
            End Function

            ''' <summary>
            ''' Whether the phone may be registered on the key, and how it stands there.
            ''' </summary>
            Public Function CheckRegisterPhone(customerNumber As String, licenseKey As String, licID As String, licID_Left As String, previousLicID As String, dontCheckLicenseCount As Boolean) As HelpersAutoprov.Enums.ResponseStatus
                ' Gathers every phone ID recorded on the key, across all schemes, in one query;
                ' the checks below work on this list.
                Dim phones As List(Of String) = HelpersAutoprov.DB.Query("SELECT LicID FROM " & _mappingTable & " WHERE LicenseKey = @p0", licenseKey).Select(Function(row) row("LicID").ToString()).ToList()
                ' A string compared with > "" is False for Nothing and "", so an absent ID never
                ' counts as found. The exact ID is tested first, so a phone listed under licID
                ' reports PHONE_ALREADY_REGISTERED even when its other IDs are listed too.
                If licID > "" AndAlso phones.Contains(licID) Then Return HelpersAutoprov.Enums.ResponseStatus.PHONE_ALREADY_REGISTERED
                If (licID_Left > "" AndAlso phones.Contains(licID_Left)) OrElse (previousLicID > "" AndAlso phones.Contains(previousLicID)) Then
                    Return HelpersAutoprov.Enums.ResponseStatus.REGISTERED_ON_DIFFERENT_CLIENT
                End If
                ' An unknown key comes back with IsActive False, so it reports LICENSE_NOT_ACTIVE,
                ' not LICENSE_NOT_FOUND.
                Dim key As JugglerKey = JugglerKey.Find(licenseKey, Nothing)
                If Not key.IsActive Then Return HelpersAutoprov.Enums.ResponseStatus.LICENSE_NOT_ACTIVE
                ' Compares the phones already on the key with LicenseCount. With LicenseCount 3,
                ' two phones give PHONE_NOT_REGISTERED, leaving room for this one, and three give
                ' LICENSE_COUNT_EXCEEDED.
                If dontCheckLicenseCount OrElse phones.Count < key.LicenseCount Then Return HelpersAutoprov.Enums.ResponseStatus.PHONE_NOT_REGISTERED
                Return HelpersAutoprov.Enums.ResponseStatus.LICENSE_COUNT_EXCEEDED
            End Function
        End Class
    End Class

End Namespace

Namespace AutoprovLibs.v2
    Public Class Config
        ''' <summary>
        ''' Starts as an empty list, so a services.json that leaves Services out still yields an
        ''' empty list rather than Nothing.
        ''' </summary>
        Public Property Services As New List(Of Service)

        Public Class Service
            Public Property Enabled As Boolean
            Public Property Type As AutoprovSharedLibs.Enums.ServiceType
            ''' <summary>
            ''' {0} stands for the trace GUID, {1} for the request type.
            ''' </summary>
            Public Property URI As String
        End Class

        ''' <summary>
        ''' The services of App_Data/services.json.
        ''' </summary>
        Public Shared Function GetConfig(reload As Boolean, configID As Integer) As Config
            ' Reads and parses the file again on every call; a missing file throws from
            ' File.ReadAllText.
            Return New JavaScriptSerializer().Deserialize(Of Config)(File.ReadAllText(Path.Combine(HelpersAutoprov.DB.AppData, "services.json")))
        End Function
    End Class
End Namespace

Namespace AutoprovSharedLibs
    Namespace Enums
        Public Enum ServiceType
            EnableP2PEncryption = 1
        End Enum
    End Namespace

    Namespace Structures.ObnorelAdmin.Request
        Public Enum RequestType
            EnableP2PEncryption = 1
        End Enum

        Public Class RequestEnableP2PEncryption
            Public Property TimeStamp As DateTime
            Public Property RequestType As RequestType
            Public Property CustomerGUID As String
            Public Property InvoiceGUID As String
            Public Property ArticleGUID As String
        End Class
    End Namespace

    Namespace Structures.ObnorelAdmin.Response
        Public Class ResponseEnableP2PEncryption
            Public Property EnableP2PEncryption As Boolean
        End Class
    End Namespace
End Namespace
