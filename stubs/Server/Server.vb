' Stand-in for the servers the two programs call, on this machine (HttpListener):
'   GET  /downloads/<file>          the file from the folder, with its length; 404 when it lacks it
'   GET  /director?SiteCode=<code>  the API location of the site; 404 for an unknown code
'   POST /api  Value0, Value1, ...  the answer to the call; a reply with "Failed" when unknown
' Director and API answers come from the data file, one "<call> <name> <answer>" a line.
' Usage: Server.exe <folder> <data file> [port]; the port defaults to the one in App.config.
Module Server

    Sub Main(Args() As String)
        Dim Answers As New Dictionary(Of String, String)
        For Each Line In IO.File.ReadAllLines(Args(1))
            Dim Parts() As String = Split(Line, " ", 3)
            If Parts.Length = 3 Then Answers(Parts(0) & " " & Parts(1)) = Parts(2)
        Next
        Dim Listener As New Net.HttpListener()
        Listener.Prefixes.Add("http://localhost:" & If(Args.Length > 2, Args(2), "8765") & "/")
        Listener.Start()
        Do
            Dim Context As Net.HttpListenerContext = Listener.GetContext()
            Dim Request As Net.HttpListenerRequest = Context.Request
            Dim Answer As String = Nothing
            Dim Reply() As Byte = Nothing
            Console.WriteLine(Request.HttpMethod & " " & Request.RawUrl)
            If Request.Url.AbsolutePath.StartsWith("/downloads/") Then
                Dim FileName As String = IO.Path.Combine(Args(0), IO.Path.GetFileName(Request.Url.LocalPath))
                If IO.File.Exists(FileName) Then Reply = IO.File.ReadAllBytes(FileName)
            ElseIf Request.Url.AbsolutePath = "/director" Then
                If Answers.TryGetValue("Director " & Request.QueryString("SiteCode"), Answer) Then Reply = Text.Encoding.UTF8.GetBytes(Answer)
            ElseIf Request.Url.AbsolutePath = "/api" Then
                Dim Fields = Web.HttpUtility.ParseQueryString(New IO.StreamReader(Request.InputStream).ReadToEnd())
                If Not Answers.TryGetValue(Fields("Value0") & " " & Fields("Value1"), Answer) Then Answer = "Failed: unknown call " & Fields("Value0") & " " & Fields("Value1")
                Reply = Text.Encoding.UTF8.GetBytes(Answer)
            End If
            If Reply Is Nothing Then
                Context.Response.StatusCode = 404
            Else
                Context.Response.ContentLength64 = Reply.Length
                Context.Response.OutputStream.Write(Reply, 0, Reply.Length)
            End If
            Context.Response.Close()
        Loop
    End Sub

End Module
