''' <summary>
''' The replies of this process, kept by their full URL, so that a second request for a URL is
''' answered without the network.
''' </summary>
Public Class clsDownloadCache
    Private Shared mContents As New Dictionary(Of String, String)
    Private Shared mContentTypes As New Dictionary(Of String, String)
    Private Shared mObj As New Object

    Public Shared Function GetContent(ByVal vURL As String, ByRef rContent As String) As Boolean
        SyncLock mObj
            Return mContents.TryGetValue(vURL, rContent)
        End SyncLock
    End Function

    Public Shared Function GetContentType(ByVal vURL As String) As String
        Dim sType As String = ""
        SyncLock mObj
            mContentTypes.TryGetValue(vURL, sType)
        End SyncLock
        Return sType
    End Function

    ''' <summary>
    ''' A URL added again keeps the newer reply.
    ''' </summary>
    Public Shared Sub AddFile(ByVal vURL As String, ByVal vContent As String, ByVal vContentType As String)
        SyncLock mObj
            mContents(vURL) = vContent
            mContentTypes(vURL) = vContentType
        End SyncLock
    End Sub
End Class
