''' <summary>
''' The NOAA back end's start class, the one the host program creates. It holds the settings that
''' every part reads and the reader that serves the host's calls.
''' </summary>
Public Class NOAADatabaseMgr

    Public Class NOAAPrefs
        ''' <summary>
        ''' The token that every request sends in its token header.
        ''' </summary>
        Public APIKey As String = ""
        Public ServerURL As String = "https://www.ncdc.noaa.gov/cdo-web/api/v2"
    End Class

    Public mPrefs As New NOAAPrefs
    Public parser As clsJsonResponseReader

    Public Sub New()
        parser = New clsJsonResponseReader(mPrefs)
    End Sub

    Public Function ReadSeries(ByVal id As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object, ByRef errorMsg As String) As Boolean
        Return parser.ReadSeries(id, attr, vals, ids, errorMsg)
    End Function

    Public Function ReadSeriesAttributes(ByVal id As String, ByRef attr As Object, ByRef errorMsg As String) As Boolean
        Return parser.ReadSeriesAttributes(id, attr, errorMsg)
    End Function

    Public Function SearchSeriesByAttributes(ByVal searchExpression As String, ByRef errorMsg As String) As Hashtable
        Return parser.SearchSeriesByAttributes(searchExpression, errorMsg)
    End Function

End Class
