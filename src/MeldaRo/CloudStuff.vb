''' <summary>
''' The web calls both programs share: the director names the API location for a site code, the
''' API answers the calls posted to it, and downloaded .gz files are unpacked here. The launcher
''' compiles this same file.
''' </summary>
Module CloudStuff

    Public SiteCode As String
    Public IPAddress As String

    ''' <summary>
    ''' Asks the director (DirectorLocation in App.config) which API location serves SiteCode. On a
    ''' failure DirectorIP holds the reason, for the caller's log.
    ''' </summary>
    Public Function DirectorCall(ByRef DirectorIP As String) As Boolean
        Try
            Using Client As New Net.WebClient()
                DirectorIP = Client.DownloadString(Configuration.ConfigurationManager.AppSettings("DirectorLocation") & "?SiteCode=" & Uri.EscapeDataString(SiteCode)).Trim()
            End Using
            IPAddress = DirectorIP
            Return Len(DirectorIP) > 0
        Catch ex As Exception
            DirectorIP = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts the values, in order, as the form fields Value0, Value1... to the API at DirectorIP and
    ''' returns its text reply in Response.
    ''' </summary>
    Public Function APIPostCall(ByRef Response As String, DirectorIP As String, APIValues() As String) As Boolean
        Try
            Dim Fields As New Specialized.NameValueCollection()
            For i = 0 To UBound(APIValues)
                Fields.Add("Value" & i, APIValues(i))
            Next
            Using Client As New Net.WebClient()
                Response = Text.Encoding.UTF8.GetString(Client.UploadValues("http://" & DirectorIP & "/api", Fields))
            End Using
            Return True
        Catch ex As Exception
            Response = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unpacks the gzip file fi to the same name less its ".gz".
    ''' </summary>
    Public Sub Decompress(fi As IO.FileInfo)
        Using Source As IO.FileStream = fi.OpenRead(),
              Unzip As New IO.Compression.GZipStream(Source, IO.Compression.CompressionMode.Decompress),
              Target As IO.FileStream = IO.File.Create(fi.FullName.Remove(fi.FullName.Length - fi.Extension.Length))
            Unzip.CopyTo(Target)
        End Using
    End Sub

End Module
