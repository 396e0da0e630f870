''' <summary>
''' Stand-in for the admin server, a billing service that can't be had here. It answers register's
''' question whether a shop purchase enables P2P encryption, always unpaid: EnableP2PEncryption = False.
''' Run: mono AdminServer.exe PORT; it prints each request that it reads.
''' </summary>
Module AdminServer
    Sub Main(args As String())
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Do
            Dim context As Net.HttpListenerContext = listener.GetContext()
            Dim traceGUID As String = context.Request.QueryString("traceGUID")
            Dim body As New IO.MemoryStream
            context.Request.InputStream.CopyTo(body)
            Dim request = HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovSharedLibs.Structures.ObnorelAdmin.Request.RequestEnableP2PEncryption)(body.ToArray(), True, traceGUID)
            If request Is Nothing Then
                context.Response.StatusCode = 400
            Else
                Console.WriteLine("{0} {1} customer {2} invoice {3} article {4}: unpaid", traceGUID, request.RequestType, request.CustomerGUID, request.InvoiceGUID, request.ArticleGUID)
                Dim answer As Byte() = HelpersObnorelPublic.Data.SerializeObject(New AutoprovSharedLibs.Structures.ObnorelAdmin.Response.ResponseEnableP2PEncryption With {.EnableP2PEncryption = False}, True, traceGUID)
                context.Response.OutputStream.Write(answer, 0, answer.Length)
            End If
            context.Response.Close()
        Loop
    End Sub
End Module
