Namespace AutoprovConsts
    ''' <summary>
    ''' GetTableName uses these member names as the table names themselves, so renaming a member
    ''' renames the table that every query uses.
    ''' </summary>
    Public Enum dbTables
        AutoprovSchemeMapping
        LicensingImportCustomer
        LicensingImportApp
    End Enum
End Namespace

Namespace HelpersAutoprov

    Namespace Enums
        ''' <summary>
        ''' 0 and 2281 stay unnamed: their string is Nothing.
        ''' </summary>
        Public Enum ResponseStatus
            ''' <summary>
            ''' ResponseSoftphoneAPI carries this enum, and JavaScriptSerializer writes enums as
            ''' their numbers, so changing a value changes the serialized answer.
            ''' </summary>
            COPY_PASTE_LICENSE_1_2_GEN_SUCCESS = 2200
            DEMOPHONE_REGISTERED_SUCCESS = 2201
            LICENSE_ACTIVE = 2202
            PHONE_NOT_REGISTERED = 2203
            PHONE_ALREADY_REGISTERED = 2204
            REGISTERED_ON_DIFFERENT_CLIENT = 2205
            LICENSE_NOT_FOUND = 2300
            LICENSE_NOT_ACTIVE = 2301
            NO_ACTIVE_LICENSE_ON_THIS_PHONE = 2302
            LICENSE_UNKOWN_ERROR = 2303
            SchemeNotCompatible = 2304
            ERROR_DBKEY_NOT_GIVEN = 2305
            ERROR_BRAND_NOT_FOUND = 2306
            CREATION_OF_TEST_LICENSE_FAILED = 2307
            LICENSE_WRONG_BRAND = 2308
            LICENSE_COUNT_EXCEEDED = 2309
        End Enum

        ''' <summary>
        ''' GenerateKeyAPR writes the member's name into the APR as \License\Reason, so these names
        ''' are part of that output.
        ''' </summary>
        Public Enum RegUnregReason
            NEW_TRIAL__FREE_UNLIMITED
            FirstActivation
            AutoActivation
        End Enum

        ''' <summary>
        ''' GetPhoneStatus returns the first member whenever no mapping row matches, not only when
        ''' an error occurs.
        ''' </summary>
        Public Enum PhoneStatus
            An_error_occured_while_processing_the_request
            Phone_registered_on_key
        End Enum
    End Namespace

    Namespace XLicense
        ''' <summary>
        ''' The licensing settings of Web.config's appSettings.
        ''' </summary>
        Public Class Lic
            Public customerGUID As String
            Public autoprovURL As String
            Public Licensing As New LicensingSettings

            Public Class LicensingSettings
                Public TrialDays As Integer
                Public UseInternRequest As Boolean
            End Class
        End Class

        ''' <summary>
        ''' Registered in Web.config: stores one Lic in Application("AppVarName_License") at start.
        ''' </summary>
        Public Class LicModule
            Implements IHttpModule

            ''' <summary>
            ''' Init runs for each HttpApplication instance the runtime creates. The lock and the
            ''' Nothing test mean only the first instance builds and stores the Lic, and later ones
            ''' keep it.
            ''' </summary>
            Public Sub Init(app As HttpApplication) Implements IHttpModule.Init
                app.Application.Lock()
                If app.Application("AppVarName_License") Is Nothing Then
                    Dim settings = Configuration.ConfigurationManager.AppSettings
                    Dim lic As New Lic With {.customerGUID = settings("customerGUID"), .autoprovURL = settings("autoprovURL")}
                    ' CInt and CBool throw InvalidCastException on text they cannot convert, which
                    ' makes Init fail.
                    lic.Licensing.TrialDays = CInt(settings("TrialDays"))
                    lic.Licensing.UseInternRequest = CBool(settings("UseInternRequest"))
                    app.Application("AppVarName_License") = lic
                End If
                app.Application.UnLock()
            End Sub

            ''' <summary>
            ''' The module holds nothing of its own to release; the Lic stays in application state.
            ''' </summary>
            Public Sub Dispose() Implements IHttpModule.Dispose
            End Sub
        End Class
    End Namespace

    ''' <summary>
    ''' The licence database in App_Data, made from its schema file the first time it is opened.
    ''' </summary>
    Public Class DB
        ''' <summary>
        ''' Computed once per AppDomain from the application's root folder; the database, schema,
        ''' scheme files, services.json and the log all live here.
        ''' </summary>
        Public Shared ReadOnly Property AppData As String = Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data")
        ''' <summary>
        ''' The phone under any of its three IDs, as @p1, @p2 and @p3.
        ''' </summary>
        Public Const PhoneIDs As String = " AND LicID IN (@p1, @p2, @p3)"
        ''' <summary>
        ''' This flag is Shared per AppDomain, so the schema script runs on the first connection
        ''' opened after start, whether or not the database file already holds tables.
        ''' </summary>
        Private Shared _created As Boolean

        Public Shared Function GetTableName(table As AutoprovConsts.dbTables) As String
            Return table.ToString()
        End Function

        ''' <summary>
        ''' Runs sql with values as @p0, @p1, ...; the rows that it reads.
        ''' </summary>
        Public Shared Function Query(sql As String, ParamArray values() As Object) As List(Of Dictionary(Of String, Object))
            Dim rows As New List(Of Dictionary(Of String, Object))
            ' The Using statement disposes the reader, command and connection in reverse order,
            ' also when the query throws.
            Using connection = Open(), command = NewCommand(connection, sql, values), reader = command.ExecuteReader()
                While reader.Read()
                    ' Column names are matched case-insensitively, so row("active") finds Active;
                    ' NULL columns stay as DBNull.Value.
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = reader.GetValue(i)
                    Next
                    ' Each row is copied out while the reader is open, so callers can use the rows
                    ' after the connection has closed.
                    rows.Add(row)
                End While
            End Using
            Return rows
        End Function

        ''' <summary>
        ''' Runs sql with values as @p0, @p1, ...; the number of rows changed.
        ''' </summary>
        Public Shared Function Execute(sql As String, ParamArray values() As Object) As Integer
            Using connection = Open(), command = NewCommand(connection, sql, values)
                ' Returns the count the provider reports, so 0 means that no row matched.
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Private Shared Function NewCommand(connection As Mono.Data.Sqlite.SqliteConnection, sql As String, values() As Object) As Mono.Data.Sqlite.SqliteCommand
            Dim command As New Mono.Data.Sqlite.SqliteCommand(sql, connection)
            ' Names the values @p0, @p1 and so on in the order given, so a value's position in the
            ' call decides which placeholder it fills; the SQL text must use these names.
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return command
        End Function

        Private Shared Function Open() As Mono.Data.Sqlite.SqliteConnection
            ' A missing "Licensing" connection string throws a NullReferenceException here.
            ' |DataDirectory| in it is then replaced with the App_Data path.
            Dim connectionString As String = Configuration.ConfigurationManager.ConnectionStrings("Licensing").ConnectionString
            Dim connection As New Mono.Data.Sqlite.SqliteConnection(connectionString.Replace("|DataDirectory|", AppData))
            connection.Open()
            ' The script runs again in every new AppDomain, so schema.sql must succeed against a
            ' database it has already built. _created is set only after the script succeeds, so a
            ' failing script is tried again on the next Open.
            If Not _created Then
                Using command As New Mono.Data.Sqlite.SqliteCommand(File.ReadAllText(Path.Combine(AppData, "schema.sql")), connection)
                    command.ExecuteNonQuery()
                End Using
                _created = True
            End If
            Return connection
        End Function
    End Class

    Namespace Queries
        Public Class Licensing
            ''' <summary>
            ''' Moves the phone on the key from its previous ID to its new one.
            ''' </summary>
            Public Shared Sub UpdatePhoneID(licenseKey As String, previousLicID As String, licID As String)
                ' Parameter order is new ID, key, then old ID. When no row holds the old ID on the
                ' key, nothing changes and no error is raised.
                DB.Execute("UPDATE " & DB.GetTableName(AutoprovConsts.dbTables.AutoprovSchemeMapping) & " SET LicID = @p0 WHERE LicenseKey = @p1 AND LicID = @p2", licID, licenseKey, previousLicID)
            End Sub
        End Class
    End Namespace

    Public Class LICID
        Public Shared Function GetPhoneStatus(key As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey, licID As String, licID_Left As String, previousLicID As String) As Enums.PhoneStatus
            ' Any row pairing the key with one of the three IDs counts, in any scheme.
            If DB.Query("SELECT LicID FROM " & DB.GetTableName(AutoprovConsts.dbTables.AutoprovSchemeMapping) & " WHERE LicenseKey = @p0" & DB.PhoneIDs, key.LicenseKey, licID, licID_Left, previousLicID).Count > 0 Then
                Return Enums.PhoneStatus.Phone_registered_on_key
            End If
            Return Enums.PhoneStatus.An_error_occured_while_processing_the_request
        End Function
    End Class

    Public Class PhoneParams
        Public Class AprParam
            ''' <summary>
            ''' The parameter's backslash-separated name, such as \Brand\BrandID.
            ''' </summary>
            Public Path As String
            Public Value As String

            Public Sub New(path As String, value As String)
                Me.Path = path
                Me.Value = value
            End Sub
        End Class

        ''' <summary>
        ''' The value of the parameter at path, "" if absent.
        ''' </summary>
        Public Shared Function GetAprParamValue(params As List(Of AprParam), path As String) As String
            ' Takes the first parameter whose path matches, ignoring case, so where Load read a
            ' path twice, the earlier line wins.
            Dim param As AprParam = params.Find(Function(p) String.Equals(p.Path, path, StringComparison.OrdinalIgnoreCase))
            Return If(param Is Nothing, "", param.Value)
        End Function

        ''' <summary>
        ''' A scheme's parameters from its file in App_Data; none for an unknown scheme.
        ''' </summary>
        Public Shared Function Load(schemeGUID As String) As List(Of AprParam)
            Dim params As New List(Of AprParam)
            ' GetFileName drops any folder part of schemeGUID, so only a file directly in App_Data
            ' is read; Nothing gives the name ".scheme".
            Dim file As String = IO.Path.Combine(DB.AppData, IO.Path.GetFileName(schemeGUID & ".scheme"))
            If IO.File.Exists(file) Then
                For Each line As String In IO.File.ReadAllLines(file)
                    ' Splits at the first = only, so values may contain =. "\Brand\BrandID=120"
                    ' gives path \Brand\BrandID and value 120, and lines without = are skipped.
                    Dim parts() As String = line.Split(New Char() {"="c}, 2)
                    If parts.Length = 2 Then params.Add(New AprParam(parts(0), parts(1)))
                Next
            End If
            Return params
        End Function

        ''' <summary>
        ''' The bytes that a phone loads: the scheme's parameters, then the licence's, a \Path\Name=value line each.
        ''' </summary>
        Public Shared Function BuildAPR(schemeParams As List(Of AprParam), ParamArray licenseParams() As AprParam) As Byte()
            Dim apr As New Text.StringBuilder
            ' Scheme parameters come first, so a licence parameter with the same path is written
            ' after the scheme's line rather than replacing it.
            For Each param As AprParam In schemeParams.Concat(licenseParams)
                apr.Append(param.Path).Append("="c).Append(param.Value).Append(vbCrLf)
            Next
            ' Each line ends in CRLF, and Encoding.UTF8.GetBytes writes no byte order mark.
            Return Text.Encoding.UTF8.GetBytes(apr.ToString())
        End Function
    End Class

    Namespace Helpers
        Public Class Resources
            ''' <summary>
            ''' The texts for lcid, else for defaultLcid; resourceName "" gives the licence texts.
            ''' </summary>
            Public Shared Function GetResourceManager(defaultLcid As Integer, lcid As Integer, resourceName As String) As System.Resources.ResourceManager
                If resourceName = "" Then resourceName = "LicenseTexts"
                Dim assembly As Reflection.Assembly = GetType(Resources).Assembly
                ' Probes the embedded resource, for example LicenseTexts.1031.resources for lcid
                ' 1031. When it is absent, the code falls back to defaultLcid without checking
                ' that resource, so a missing default fails only when a text is read.
                If assembly.GetManifestResourceInfo(resourceName & "." & lcid & ".resources") Is Nothing Then lcid = defaultLcid
                Return New System.Resources.ResourceManager(resourceName & "." & lcid, assembly)
            End Function
        End Class
    End Namespace

    Public Class Log
        Private Shared ReadOnly _lock As New Object

        ''' <summary>
        ''' Appends a dated line to App_Data/licensing.log.
        ''' </summary>
        Public Shared Sub Licensing(text As String, traceGUID As String)
            ' The lock stops concurrent writers in this process from interleaving. Each line holds
            ' the local time, the trace GUID and the text, and ends in LF.
            SyncLock _lock
                File.AppendAllText(Path.Combine(DB.AppData, "licensing.log"), String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2}", Now, traceGUID, text) & vbLf)
            End SyncLock
        End Sub
    End Class

End Namespace
