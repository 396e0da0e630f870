Namespace HelpersLicensing_2015

    Namespace structures.HandlerRequest
        ''' <summary>
        ''' The data JSON of a phone's request.
        ''' </summary>
        Public Class RegisterPhone
            Public Property CustomerNumber As String
            Public Property LicenseKey As String
        End Class
    End Namespace

    Namespace structures.HandlerResponse
        Public Class ResponseSoftphoneAPI
            Public Property [Error] As String
            Public Property ResponseStatus As HelpersAutoprov.Enums.ResponseStatus
            Public Property ResponseStatusString As String
            Public Property LicenseKey As String
            Public Property SoftphoneAPI As String
        End Class
    End Namespace

    Public Module AprBuilder
        ''' <summary>
        ''' The XML that tells the softphone what to do with the answer.
        ''' </summary>
        Public Function BuildXmlSoftphoneApi(sessionID As String, response As HelpersLicenseForm.SoftphoneApiResponses, loadLicense As Boolean, skipResetSettings As Boolean) As String
            Return <SoftphoneAPI SessionID=<%= sessionID %> Response=<%= CInt(response) %> LoadLicense=<%= loadLicense %> SkipResetSettings=<%= skipResetSettings %>/>.ToString()
        End Function

        ''' <summary>
        ''' A demo APR: the scheme's parameters, the customer number and key given and autoprovURL;
        ''' errorText and no APR for a scheme without parameters.
        ''' </summary>
        Public Sub GenerateDemoAPR(appPath As String, customerNumber As String, licenseKey As String, brandID As Integer, schemeGUID As String, autoprovURL As String, schemeParams As List(Of HelpersAutoprov.PhoneParams.AprParam), ByRef apr As Byte(), ByRef errorText As String)
            If schemeParams.Count = 0 Then
                errorText = "Unknown scheme: " & schemeGUID
                Return
            End If
            apr = HelpersAutoprov.PhoneParams.BuildAPR(schemeParams,
                New HelpersAutoprov.PhoneParams.AprParam("\License\CustomerNumber", customerNumber),
                New HelpersAutoprov.PhoneParams.AprParam("\License\LicenseKey", licenseKey),
                New HelpersAutoprov.PhoneParams.AprParam("\License\AutoprovURL", autoprovURL))
        End Sub
    End Module

    ''' <summary>
    ''' The saved keys and the phones registered on them.
    ''' </summary>
    Public Class DoAction
        Private Shared ReadOnly MappingTable As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.AutoprovSchemeMapping)

        ''' <summary>
        ''' A new 20-character key, not yet saved: T for a trial, B for a brand, else K; the date; 13 random characters.
        ''' </summary>
        Public Function GenerateLicenseKey(isBrand As Boolean, [date] As DateTime, isTrial As Boolean) As String
            Return If(isTrial, "T", If(isBrand, "B", "K")) & [date].ToString("yyMMdd") & HelpersObnorelPublic.Common.GetRandomString(13, HelpersObnorelPublic.Enums.RandomType.ALPHA_NUMERIC_AZ)
        End Function

        ''' <summary>
        ''' The key's APR and COPY_PASTE_LICENSE_1_2_GEN_SUCCESS; LICENSE_NOT_FOUND and its text for an unknown key.
        ''' </summary>
        Public Sub GenerateKeyAPR(licenseKey As String, [date] As DateTime, reason As HelpersAutoprov.Enums.RegUnregReason, enableP2P As Boolean, licID As String, licID_Left As String, previousLicID As String, ByRef status As HelpersAutoprov.Enums.ResponseStatus, ByRef apr As Byte(), ByRef errorText As String)
            Dim key As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.Find(licenseKey, Nothing)
            If key.LicenseKey = "" Then
                status = HelpersAutoprov.Enums.ResponseStatus.LICENSE_NOT_FOUND
                errorText = "License key not found"
                Return
            End If
            apr = HelpersAutoprov.PhoneParams.BuildAPR(HelpersAutoprov.PhoneParams.Load(key.SchemeGUID),
                New HelpersAutoprov.PhoneParams.AprParam("\License\CustomerNumber", key.CustomerNumber),
                New HelpersAutoprov.PhoneParams.AprParam("\License\LicenseKey", key.LicenseKey),
                New HelpersAutoprov.PhoneParams.AprParam("\License\Expiration", key.Expiration.ToString("yyyy-MM-dd HH:mm:ss")),
                New HelpersAutoprov.PhoneParams.AprParam("\License\Date", [date].ToString("yyyy-MM-dd HH:mm:ss")),
                New HelpersAutoprov.PhoneParams.AprParam("\License\Reason", reason.ToString()),
                New HelpersAutoprov.PhoneParams.AprParam("\License\EnableP2PEncryption", If(enableP2P, "1", "0")),
                New HelpersAutoprov.PhoneParams.AprParam("\License\LicID", licID))
            status = HelpersAutoprov.Enums.ResponseStatus.COPY_PASTE_LICENSE_1_2_GEN_SUCCESS
        End Sub

        Public Sub RegisterPhone(customerNumber As String, licenseKey As String, licID As String)
            RegisterPhone(AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.Find(licenseKey, Nothing), licID)
        End Sub

        ''' <summary>
        ''' Records the phone on the key, once.
        ''' </summary>
        Public Sub RegisterPhone(key As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey, licID As String)
            HelpersAutoprov.DB.Execute("INSERT INTO " & MappingTable & " (LicenseKey, LicID, SchemeGUID, Date) SELECT @p0, @p1, @p2, @p3 WHERE NOT EXISTS (SELECT 1 FROM " & MappingTable & " WHERE LicenseKey = @p0 AND LicID IS @p1)", key.LicenseKey, licID, key.SchemeGUID, Now)
        End Sub

        ''' <summary>
        ''' Removes the phone's rows on the key: DEMOPHONE_REGISTERED_SUCCESS, or PHONE_NOT_REGISTERED where it had none.
        ''' </summary>
        Public Function UnregisterPhone(licenseKey As String, licID As String, licID_Left As String, previousLicID As String) As HelpersAutoprov.Enums.ResponseStatus
            If HelpersAutoprov.DB.Execute("DELETE FROM " & MappingTable & " WHERE LicenseKey = @p0" & HelpersAutoprov.DB.PhoneIDs, licenseKey, licID, licID_Left, previousLicID) > 0 Then
                Return HelpersAutoprov.Enums.ResponseStatus.DEMOPHONE_REGISTERED_SUCCESS
            End If
            Return HelpersAutoprov.Enums.ResponseStatus.PHONE_NOT_REGISTERED
        End Function

        ''' <summary>
        ''' That key in that scheme, LicenseKey "" if none.
        ''' </summary>
        Public Function GetActivationKey(licenseKey As String, schemeGUID As String) As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
            Return AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.Find(licenseKey, If(schemeGUID, ""))
        End Function

        ''' <summary>
        ''' The key that this phone is on in the scheme, else "".
        ''' </summary>
        Public Function GetExistingLicenseKey(schemeGUID As String, licID As String, licID_Left As String, previousLicID As String) As String
            Dim rows = HelpersAutoprov.DB.Query("SELECT LicenseKey FROM " & MappingTable & " WHERE SchemeGUID = @p0" & HelpersAutoprov.DB.PhoneIDs, schemeGUID, licID, licID_Left, previousLicID)
            Return If(rows.Count > 0, rows(0)("LicenseKey"), "")
        End Function

        Public Function HasBrandLicense(schemeGUID As String, licID As String, licID_Left As String, previousLicID As String) As Boolean
            Return GetExistingLicenseKey(schemeGUID, licID, licID_Left, previousLicID) > ""
        End Function
    End Class

End Namespace
