''' <summary>
''' Bundles the URL and token-header value passed to the download thread.
''' </summary>
Public Class DownloadInputData
    Public surl As String
    Public vRegKey As String
End Class
