''' <summary>
''' The director, API and file server for the code that the tests run in their own process, on
''' localhost:8766 (the tests' App.config). Reply answers a request's path and query, where a post
''' has its form as the query; Nothing answers 404. Asked keeps the requests in order.
''' </summary>
Friend Module Web

    Public Reply As Func(Of String, String) = Function(Request) Nothing
    Public ReadOnly Asked As New List(Of String)

    Sub New()
        Dim Listener As New Net.HttpListener()
        Listener.Prefixes.Add("http://localhost:8766/")
        Listener.Start()
        Dim Serve As New Threading.Thread(
            Sub()
                Do
                    Dim Context As Net.HttpListenerContext = Listener.GetContext()
                    Dim Request As String = Context.Request.RawUrl
                    If Context.Request.HasEntityBody Then Request = Request & "?" & New IO.StreamReader(Context.Request.InputStream).ReadToEnd()
                    Asked.Add(Request)
                    Dim Answer As String = Reply(Request)
                    If Answer Is Nothing Then
                        Context.Response.StatusCode = 404
                    Else
                        Dim Body() As Byte = Text.Encoding.UTF8.GetBytes(Answer)
                        Context.Response.ContentLength64 = Body.Length
                        Context.Response.OutputStream.Write(Body, 0, Body.Length)
                    End If
                    Context.Response.Close()
                Loop
            End Sub)
        Serve.IsBackground = True
        Serve.Start()
    End Sub

End Module
