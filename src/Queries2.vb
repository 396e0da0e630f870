Namespace Queries2
    Public Class NinjaLicensing
        ''' <summary>
        ''' Table names are resolved once, when the class is first used, and concatenated into the
        ''' SQL text, while caller values go only through parameters.
        ''' </summary>
        Private Shared ReadOnly CustomerTable As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.LicensingImportCustomer)
        Private Shared ReadOnly AppTable As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.LicensingImportApp)
        Private Shared ReadOnly MappingTable As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.AutoprovSchemeMapping)

        ''' <summary>
        ''' Saves the customer and the key together; False when they could not be saved.
        ''' </summary>
        Public Shared Function SaveLicense(useInternRequest As Boolean, customerGUID As String, shopCustomerGUID As String, shopInvoiceGUID As String, shopArticleGUID As String, companyName As String, customerNumber As String, schemeGUID As String, brandID As Integer, licenseDate As DateTime, licenseKey As String, licenseCount As Integer, active As Integer, isTestKey As Boolean, [date] As DateTime, expiration As DateTime, firstName As String, lastName As String, email As String) As Boolean
            Try
                ' Arguments bind to @p0 upward in the order given; @p0 (customerNumber) feeds both
                ' inserts, which ties the app row to its customer row, and active is passed as
                ' active <> 0, so 2 is stored as True and 0 as False.
                HelpersAutoprov.DB.Execute("BEGIN; INSERT INTO " & CustomerTable & " (CustomerNumber, CompanyName, FirstName, LastName, Email, ShopCustomerGUID, CustomerGUID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6); " &
                    "INSERT INTO " & AppTable & " (LicenseKey, CustomerNumber, SchemeGUID, BrandID, LicenseDate, LicenseCount, Active, IsTestKey, Created, Expiration, ShopInvoiceGUID, ShopArticleGUID) VALUES (@p7, @p0, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17); COMMIT;",
                    customerNumber, companyName, firstName, lastName, email, shopCustomerGUID, customerGUID,
                    licenseKey, schemeGUID, brandID, licenseDate, licenseCount, active <> 0, isTestKey, [date], expiration, shopInvoiceGUID, shopArticleGUID)
                Return True
            Catch ex As Exception
                ' An exception from either insert is logged by its message only and turned into
                ' False, so callers learn nothing beyond the failure.
                HelpersAutoprov.Log.Licensing("SaveLicense failed: " & ex.Message, "")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Undoes SaveLicense: the key, its customer and its phones.
        ''' </summary>
        Public Shared Sub RemoveLicense(licenseKey As String)
            ' The customer delete must run first because its subquery finds the customer number
            ' through the app row, which the second statement removes; in the other order no
            ' customer would match.
            HelpersAutoprov.DB.Execute("DELETE FROM " & CustomerTable & " WHERE CustomerNumber IN (SELECT CustomerNumber FROM " & AppTable & " WHERE LicenseKey = @p0); " &
                "DELETE FROM " & AppTable & " WHERE LicenseKey = @p0; DELETE FROM " & MappingTable & " WHERE LicenseKey = @p0;", licenseKey)
        End Sub
    End Class
End Namespace
