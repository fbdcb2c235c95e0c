' Downloads a dataset's variables list over HTTPS, parses it, and adds each variable to a
' caller-supplied Hashtable keyed by variable path. The constructor receives three things: the
' shared table, preferences holding the API key and parser, and dataset info holding the variables
' link. DownloadTask then builds the URL, fires progress events, fetches and parses the response,
' and raises JobCompleted. Failures are stored in the error message rather than thrown.
Imports System.Net
Imports System.IO

Public Class jobDownloadVariables
    Inherits BaseJob

    Private msContentType As String = ""
    Private msContents As String = ""
    ''' <summary>
    ''' The constructor replaces this with the caller's table, so every entry added here is visible
    ''' to the caller.
    ''' </summary>
    Private mColl As Hashtable = New Hashtable
    ''' <summary>
    ''' Lock object for the started flag.
    ''' </summary>
    Private mObj As Object = New Object()
    Private miWorkUnits As Integer = 1
    Private mbDownloadTaskStarted As Boolean = False

    Private parser As jsonResponseReader

    Public mPrefs As CensusDatabaseMgr.CensusPrefs
    Private mdsInfo As jsonResponseReader.datasetObject


    ''' <summary>
    ''' ByRef on these reference types would only let the constructor reassign the caller's
    ''' variables, which it never does, so the objects are simply shared.
    ''' </summary>
    Public Sub New(ByRef rColl As Hashtable, vsJobTitle As String, vparser As jsonResponseReader, ByRef rPrefs As CensusDatabaseMgr.CensusPrefs, ByRef rdsInfo As jsonResponseReader.datasetObject)
        MyBase.New(vsJobTitle)

        mColl = rColl
        mbCancelled = False
        miWorkUnits = 1

        mPrefs = rPrefs
        mdsInfo = rdsInfo

        parser = vparser

    End Sub

    Public Overrides Sub DownloadTask(data As Object)

        SyncLock mObj
            mbDownloadTaskStarted = True
        End SyncLock

        ' For example, a link ending in variables.json with key ABC gives variables.json?key=ABC;
        ' the key is appended as-is.
        Dim url As String = mdsInfo.c_variables_link + "?key=" + mPrefs.APIKey


        Try
            Dim theResponse As WebResponse = Nothing
            ' This setting is process-wide, so every later request in the process also uses TLS
            ' 1.2.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim theRequest As HttpWebRequest = WebRequest.Create(New System.Uri(url))

            RaiseUpdateProgress()
            RaiseChangeProgressText("Getting variable results...")

            Try
                theRequest.Method = "GET"
                theRequest.KeepAlive = False

                ' GetResponse throws a WebException for HTTP error statuses, and the inner Catch
                ' turns it into an error message.
                theResponse = theRequest.GetResponse()

                ' A cancel requested during the request returns here. Finally still closes the
                ' response, but JobCompleted is not raised on this path.
                If mbCancelled = True Then
                    Exit Sub
                End If

                If CType(theResponse, HttpWebResponse).StatusCode <> HttpStatusCode.OK Then
                    msErrorMsg = "Could not get response object"
                    Me.RaiseJobCompleted()
                    Exit Sub
                End If

                If (theResponse Is Nothing) Then
                    msErrorMsg = "Could not get response object"
                    Exit Sub
                End If

                Dim theResponseStream As Stream = theResponse.GetResponseStream()
                Dim sr As StreamReader = New StreamReader(theResponseStream)
                Dim ls_contents As String = sr.ReadToEnd()
                msContents = ls_contents

                sr.Close()

                msContentType = CType(theResponse, HttpWebResponse).ContentType

                ' Parsing is skipped when the body is empty or an empty JSON object.
                If ls_contents.Length > 0 And Not ls_contents.Equals("{}") Then

                    ' Each item is cast to a DictionaryEntry that maps a variable path to its
                    ' variableObject.
                    For Each de In mPrefs.parser.ParseVariablesResponse(ls_contents)

                        Dim o = CType(de, DictionaryEntry)
                        Dim path As String = o.Key.ToString()
                        Dim toAdd As jsonResponseReader.variableObject = CType(o.Value, jsonResponseReader.variableObject)

                        ' The for and in entries are not stored. Hashtable.Add throws on a path
                        ' already in the shared table, and the outer Catch records that message.
                        If Not path.Equals("for") And Not path.Equals("in") Then
                            mColl.Add(path, toAdd)
                        End If

                    Next

                End If

                If mbCancelled = True Then
                    Exit Sub
                End If

            Catch we As System.Net.WebException

                ' HTTP error responses supply their status description; failures that carry no
                ' response use the exception message.
                If we.Response IsNot Nothing Then
                    msErrorMsg = CType(we.Response, HttpWebResponse).StatusDescription
                Else
                    msErrorMsg = we.Message
                End If

            Finally
                theRequest = Nothing

                ' Runs on every exit from the inner block, including the cancel returns.
                If theResponse IsNot Nothing Then
                    theResponse.Close()
                    theResponse = Nothing
                End If

            End Try

        Catch ex As Threading.ThreadAbortException
            'ignore
        Catch ex As Exception
            msErrorMsg = ex.Message
        End Try

        ' Raised after success and after caught errors, so listeners can then read GetErrorMsg.
        Me.RaiseJobCompleted()

    End Sub

    ''' <summary>
    ''' Always 1, because miWorkUnits is only ever set to 1.
    ''' </summary>
    Public Overrides Function GetWorkUnits() As Integer
        Return miWorkUnits
    End Function

End Class
