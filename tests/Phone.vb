''' <summary>
''' Asks the running server as a phone would.
''' </summary>
Public Module Phone
    Public Const BrandScheme As String = "3f2c9a41-0d6e-4b7a-9c55-6a1e2b7d8f10"
    Public Const PlainScheme As String = "8d0e5b37-2c4f-4a19-b6e3-71f9a0c2d584"

    ''' <summary>
    ''' The JSON answer of handler.ashx to the query.
    ''' </summary>
    Public Function Ask(handler As String, query As String) As Dictionary(Of String, Object)
        Using client As New Net.WebClient
            Return New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(client.DownloadString("http://127.0.0.1:8086/" & handler & ".ashx?" & query))
        End Using
    End Function

    ''' <summary>
    ''' The lines of the answer's APR, by path.
    ''' </summary>
    Public Function Apr(answer As Dictionary(Of String, Object)) As Dictionary(Of String, String)
        Dim lines = Text.Encoding.UTF8.GetString(Convert.FromBase64String(answer("LicenseKey"))).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Return lines.ToDictionary(Function(line) line.Split("="c)(0), Function(line) line.Split({"="c}, 2)(1))
    End Function

    ''' <summary>
    ''' The query of a new phone in the scheme.
    ''' </summary>
    Public Function NewPhone(scheme As String) As String
        Return "schemeGUID=" & scheme & "&LicID=" & Guid.NewGuid().ToString("N")
    End Function

    Public Function Data(customerNumber As String, licenseKey As String) As String
        Return "&data=" & Uri.EscapeDataString(New JavaScriptSerializer().Serialize(New With {.CustomerNumber = customerNumber, .LicenseKey = licenseKey}))
    End Function
End Module
