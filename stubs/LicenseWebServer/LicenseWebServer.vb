' Stand-in for the licence / contract web server that etr10lib's contracts.Contract asks through
' utils.webClientItem (the URIs of etr10.env: InitContractURI, UsablePeriodURI, and the ID/password
' web API). It listens on loopback only (http://localhost:<port>/), holds no licences and so refuses
' every question, answering in the lines "key=value" that webClientItem reads:
'   ?init_key=...      -> stat=-1  (Contract.WEB_INIT_REG_CODE.NotFound: no such install key)
'   ?id=...&pw=...     -> stat=3   (Contract.ONLINE_USABLE_STATUS.UnknownUser: no such licence)
'   anything else      -> HTTP 400
' Start: mono LicenseWebServer.exe <port>

Public Module LicenseWebServer

    Public Sub Main(ByVal args As String())
        Dim port As Integer = 18093
        If args.Length > 0 Then port = Integer.Parse(args(0))
        Start(port)
        Console.WriteLine("licence web server stand-in: http://localhost:" & port.ToString & "/ (refuses every licence)")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Starts answering on http://localhost:pPort/ in a background thread.</summary>
    Public Function Start(ByVal pPort As Integer) As HttpListener
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://localhost:" & pPort.ToString & "/")
        listener.Start()
        Dim worker As New Threading.Thread(Sub() serve(listener))
        worker.IsBackground = True
        worker.Start()
        Return listener
    End Function

    Private Sub serve(ByVal pListener As HttpListener)
        Do While pListener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = pListener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try

            Dim answer As String = getAnswer(ctx.Request.QueryString)
            Console.WriteLine(ctx.Request.Url.AbsolutePath & " " & If(answer, "400").Replace(vbCrLf, " "))
            If answer Is Nothing Then
                ctx.Response.StatusCode = 400
                answer = String.Empty
            End If
            Dim body As Byte() = Text.Encoding.ASCII.GetBytes(answer)
            ctx.Response.ContentType = "text/plain"
            ctx.Response.ContentLength64 = body.Length
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        Loop
    End Sub

    ''' <summary>The refusal for a question, or Nothing when the request asks nothing this server knows.</summary>
    Private Function getAnswer(ByVal pQuery As NameValueCollection) As String
        If Not String.IsNullOrEmpty(pQuery("init_key")) Then
            Return "stat=-1" & vbCrLf
        ElseIf Not String.IsNullOrEmpty(pQuery("id")) Then
            Return "stat=3" & vbCrLf & "summary=ID " & pQuery("id") & " is not registered." & vbCrLf
        Else
            Return Nothing
        End If
    End Function

End Module
