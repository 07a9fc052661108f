''' <summary>
''' Stand-in for the order service's REST API (not the real service): serves the calls that LanviRia
''' makes, on HttpListener, from the files of a data folder; nothing is answered from code.
'''   GET api/orders?status=S&amp;modifiedSince=T   the orders/*.json whose status is S and whose
'''                                             modificationDate is at or after T
'''   GET api/&lt;path&gt;                         the file &lt;data folder&gt;/&lt;path&gt;.* (orders/1001.json,
'''        orders/1001/attributes.json, orders/1001/documents.json, orders/1001/documents/5001.pdf,
'''        users/7.json); 404 where there is none
''' Every request must carry "Authorization: Bearer &lt;token&gt;", else 401.
''' Start: dotnet run --project stubs/OrderService -- &lt;data folder&gt; [prefix] [token]
''' </summary>
Public Module OrderService
    Sub Main(args As String())
        Dim prefix As String = If(args.Length > 1, args(1), "http://localhost:8085/")
        Start(args(0), prefix, If(args.Length > 2, args(2), "changeme"))
        Console.WriteLine("Order service stand-in on " & prefix & "api, data from " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Starts answering on prefix in the background; Stop the listener to end.</summary>
    Public Function Start(data As String, prefix As String, token As String) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Task.Run(Sub()
                     Do While listener.IsListening
                         Dim context As HttpListenerContext = Nothing
                         Try
                             context = listener.GetContext()
                             Answer(context, data, token)
                         Catch ex As Exception
                             If context IsNot Nothing Then context.Response.StatusCode = 500 : context.Response.Close()
                         End Try
                     Loop
                 End Sub)
        Return listener
    End Function

    Private Sub Answer(context As HttpListenerContext, data As String, token As String)
        If context.Request.Headers("Authorization") <> "Bearer " & token Then
            context.Response.StatusCode = 401
        Else
            Dim body As Byte() = Find(data, context.Request)
            If body Is Nothing Then
                context.Response.StatusCode = 404
            Else
                context.Response.OutputStream.Write(body, 0, body.Length)
            End If
        End If
        context.Response.Close()
    End Sub

    ''' <summary>What the request asks for, or Nothing where the data folder has no such thing.</summary>
    Private Function Find(data As String, request As HttpListenerRequest) As Byte()
        Dim path As String = request.Url.AbsolutePath
        If path = "/api/orders" Then
            Return Text.Encoding.UTF8.GetBytes(ListOrders(data, request.QueryString("status"), Date.Parse(request.QueryString("modifiedSince"))))
        ElseIf path.StartsWith("/api/") Then
            Dim folder As String = IO.Path.Combine(data, IO.Path.GetDirectoryName(path.Substring(5)))
            Dim found As String = If(Directory.Exists(folder), Directory.GetFiles(folder, IO.Path.GetFileName(path) & ".*").FirstOrDefault(), Nothing)
            If found IsNot Nothing Then Return File.ReadAllBytes(found)
        End If
        Return Nothing
    End Function

    Private Function ListOrders(data As String, status As String, since As Date) As String
        Dim content As New JArray()
        For Each file As String In Directory.GetFiles(IO.Path.Combine(data, "orders"), "*.json")
            Dim order As JObject = JObject.Parse(IO.File.ReadAllText(file))
            If order.Value(Of String)("status") = status AndAlso order.Value(Of Date)("modificationDate") >= since Then content.Add(order)
        Next
        Return "{""content"":" & content.ToString() & ",""page"":{""size"":" & content.Count & ",""totalElements"":" & content.Count &
               ",""totalPages"":1,""number"":0},""links"":[]}"
    End Function
End Module
