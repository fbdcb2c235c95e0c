' The files reach CensusPrefs through "Imports CensusDatabaseMgr", which names a type of the global
' namespace, outside the root namespace.
Namespace Global

    ''' <summary>
    ''' The Census back end's start class, the one the host program creates. It holds the settings that
    ''' every part reads and asks for an API key before any call while none is set.
    ''' </summary>
    Public Class CensusDatabaseMgr

        Public Class CensusPrefs
            Public APIKey As String = ""
            ''' <summary>
            ''' The base that ServerURL &amp; "/data.json" expects, with no trailing slash.
            ''' </summary>
            Public ServerURL As String = "https://api.census.gov"
            Public parser As CalviNix.jsonResponseReader
        End Class

        Public mPrefs As New CensusPrefs

        Public Sub New()
            mPrefs.parser = New CalviNix.jsonResponseReader(mPrefs)
        End Sub

        ''' <summary>
        ''' Shows the main window and returns the ids of the series picked, or Nothing when none were.
        ''' </summary>
        Public Function BrowseSeries() As String()
            If Not HasAPIKey() Then Return Nothing
            Dim frm As New CalviNix.frmMain(mPrefs)
            frm.ShowDialog()
            If frm.mSeriesIds.Count = 0 Then Return Nothing
            Return frm.mSeriesIds.ToArray()
        End Function

        Public Function ReadSeries(ByVal id As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object, ByRef errorMsg As String) As Boolean
            If Not HasAPIKey() Then Return False
            Return mPrefs.parser.ReadSeries(id, attr, vals, ids, errorMsg)
        End Function

        Public Function ReadSeriesAttributes(ByVal id As String, ByRef attr As Object, ByRef errorMsg As String) As Boolean
            If Not HasAPIKey() Then Return False
            Return mPrefs.parser.ReadSeriesAttributes(id, attr, errorMsg)
        End Function

        Public Function SearchSeriesByAttributes(ByVal searchExpression As String, ByRef errorMsg As String) As Hashtable
            If Not HasAPIKey() Then Return Nothing
            Return mPrefs.parser.SearchSeriesByAttributes(searchExpression, errorMsg)
        End Function

        ''' <summary>
        ''' While no key is set, frmPreferences asks for one; its Cancel leaves the key unset.
        ''' </summary>
        Private Function HasAPIKey() As Boolean
            If mPrefs.APIKey.Length = 0 Then
                Dim frmPrefs As New CalviNix.frmPreferences()
                If frmPrefs.ShowDialog() = DialogResult.OK Then
                    mPrefs.APIKey = frmPrefs.ApiKeyTextBox.Text
                End If
            End If
            Return mPrefs.APIKey.Length > 0
        End Function

    End Class

End Namespace
