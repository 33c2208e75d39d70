''' <summary>
''' Downloads one file over HTTP and reports its size, its progress and its end through events.
''' DownloadFileWithProgress returns only when the download has completed or failed.
''' </summary>
Public Class WebFileDownloader

    Public Event FileDownloadSizeObtained(ByVal iFileSize As Long)
    Public Event AmountDownloadedChanged(ByVal iNewProgress As Long)
    Public Event FileDownloadComplete()
    Public Event FileDownloadFailed(ByVal ex As Exception)

    Public Sub DownloadFileWithProgress(ByVal URL As String, ByVal Location As String)
        Try
            Using Response As Net.WebResponse = Net.WebRequest.Create(URL).GetResponse(),
                  Body As IO.Stream = Response.GetResponseStream(),
                  Target As IO.FileStream = IO.File.Create(Location)
                RaiseEvent FileDownloadSizeObtained(Response.ContentLength)
                Dim Buffer(65535) As Byte
                Dim Total As Long = 0
                Dim Count As Integer = Body.Read(Buffer, 0, Buffer.Length)
                Do While Count > 0
                    Target.Write(Buffer, 0, Count)
                    Total = Total + Count
                    RaiseEvent AmountDownloadedChanged(Total)
                    Count = Body.Read(Buffer, 0, Buffer.Length)
                Loop
            End Using
            RaiseEvent FileDownloadComplete()
        Catch ex As Exception
            RaiseEvent FileDownloadFailed(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For example 512 gives "512 bytes" and 1572864 gives "1.50 MB".
    ''' </summary>
    Public Shared Function FormatFileSize(ByVal Size As Long) As String
        If Size < 1024 Then Return Size & " bytes"
        If Size < 1024 ^ 2 Then Return Format(Size / 1024, "0.00") & " KB"
        If Size < 1024 ^ 3 Then Return Format(Size / 1024 ^ 2, "0.00") & " MB"
        Return Format(Size / 1024 ^ 3, "0.00") & " GB"
    End Function

End Class
