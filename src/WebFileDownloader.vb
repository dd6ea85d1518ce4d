''' <summary>
''' Downloads the file at URL to Location synchronously through a WebClient.
''' </summary>
Public Class WebFileDownloader

    Public Sub DownloadFileWithProgress(ByVal URL As String, ByVal Location As String)
        Dim web As New System.Net.WebClient
        web.DownloadFile(URL, Location)
    End Sub

End Class
