Namespace HelpersObnorelPublic

    Namespace Enums
        Public Enum RandomType
            ALPHA_NUMERIC_AZ
        End Enum
    End Namespace

    ''' <summary>
    ''' Writes the JSON answer of a handler.
    ''' </summary>
    Public Module json
        Public Sub ResponseJSonObject(obj As Object)
            Dim response As HttpResponse = HttpContext.Current.Response
            response.ContentType = "application/json"
            response.Write(New JavaScriptSerializer().Serialize(obj))
        End Sub
    End Module

    Public Class Common
        Private Shared ReadOnly _random As New Random()

        ''' <summary>
        ''' Random characters A-Z and 0-9.
        ''' </summary>
        Public Shared Function GetRandomString(length As Integer, type As Enums.RandomType) As String
            Const chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
            Dim result As New Text.StringBuilder
            SyncLock _random
                For i As Integer = 1 To length
                    result.Append(chars(_random.Next(chars.Length)))
                Next
            End SyncLock
            Return result.ToString()
        End Function

        ''' <summary>
        ''' The first length hex characters of a new GUID.
        ''' </summary>
        Public Shared Function NewGUID(length As Integer) As String
            Return Guid.NewGuid().ToString("N").Substring(0, length)
        End Function

        ''' <summary>
        ''' A size as text, like "1.2 KB"; si counts in 1000 instead of 1024.
        ''' </summary>
        Public Shared Function GetFileSize(bytes As Long, si As Boolean) As String
            Dim unit As Integer = If(si, 1000, 1024)
            Dim units() As String = {"B", "KB", "MB", "GB"}
            Dim size As Double = bytes
            Dim i As Integer = 0
            While size >= unit And i < units.Length - 1
                size /= unit
                i += 1
            End While
            Return size.ToString("0.#", Globalization.CultureInfo.InvariantCulture) & " " & units(i)
        End Function
    End Class

    ''' <summary>
    ''' Objects as JSON bytes behind the trace GUID of their exchange, GZip when asked.
    ''' </summary>
    Public Class Data
        Public Shared Function SerializeObject(obj As Object, gzip As Boolean, traceGUID As String) As Byte()
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(traceGUID & vbLf & New JavaScriptSerializer().Serialize(obj))
            If Not gzip Then Return bytes
            Using ms As New MemoryStream
                Using zip As New Compression.GZipStream(ms, Compression.CompressionMode.Compress)
                    zip.Write(bytes, 0, bytes.Length)
                End Using
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Nothing when the bytes are missing or belong to another exchange.
        ''' </summary>
        Public Shared Function DeserializeObject(Of T)(bytes As Byte(), gzip As Boolean, traceGUID As String) As T
            If bytes Is Nothing Then Return Nothing
            Dim input As Stream = New MemoryStream(bytes)
            If gzip Then input = New Compression.GZipStream(input, Compression.CompressionMode.Decompress)
            Dim content As String = New StreamReader(input, Text.Encoding.UTF8).ReadToEnd()
            Dim parts() As String = content.Split(New Char() {vbLf}, 2)
            If parts.Length < 2 OrElse parts(0) <> traceGUID Then Return Nothing
            Return New JavaScriptSerializer().Deserialize(Of T)(parts(1))
        End Function
    End Class

    Public Class HTTP
        ''' <summary>
        ''' POSTs the bytes and hands back the answer, its status and any exception instead of throwing.
        ''' </summary>
        Public Shared Sub RequestPostFromURL(url As String, data As Byte(), timeoutSeconds As Integer, ByRef responseBytes As Byte(), ByRef statusCode As Net.HttpStatusCode, ByRef exception As Exception)
            Try
                Dim request As Net.HttpWebRequest = Net.WebRequest.Create(url)
                request.Method = "POST"
                request.Timeout = timeoutSeconds * 1000
                request.ReadWriteTimeout = request.Timeout
                request.ContentType = "application/octet-stream"
                Using body As Stream = request.GetRequestStream()
                    body.Write(data, 0, data.Length)
                End Using
                Dim response As Net.HttpWebResponse
                Try
                    response = request.GetResponse()
                Catch ex As Net.WebException When ex.Response IsNot Nothing
                    response = ex.Response
                    exception = ex
                End Try
                Using response
                    statusCode = response.StatusCode
                    Using ms As New MemoryStream
                        response.GetResponseStream().CopyTo(ms)
                        responseBytes = ms.ToArray()
                    End Using
                End Using
            Catch ex As Exception
                exception = ex
            End Try
        End Sub
    End Class

    Public Class Resources
        ''' <summary>
        ''' The text of key, where ENUMSTR stands for the name of value; defaultText where there is none.
        ''' </summary>
        Public Shared Function GetString(rm As System.Resources.ResourceManager, key As String, defaultText As String, value As [Enum], htmlEncode As Boolean) As String
            Dim text As String = rm.GetString(key.Replace("ENUMSTR", value.ToString()))
            If text Is Nothing Then text = defaultText
            Return If(htmlEncode, HttpUtility.HtmlEncode(text), text)
        End Function
    End Class

End Namespace
