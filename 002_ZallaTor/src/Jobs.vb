' Runs background download jobs against a JSON web service. Each job sends a GET with a "token"
' header for each of its urls and reports progress and completion through base-class events. The
' location-data job stores raw reply bodies keyed by url and uses the download cache when it holds
' the url. The data-types job builds one query per location filter and merges the parsed data
' types into the caller's table as dataTypeInfo records, whose notes list the locations that
' returned them. The station-data job pages through each url and adds CollInfo rows only where a
' dataTypeInfo table allows the pairing, so it needs a table shaped like the data-types job's
' output; failures are recorded in msErrorMsg rather than thrown.
Imports System.IO
Imports System.Net
''' <summary>
''' Fetches every url in its list and puts each reply body into the caller's Hashtable under the
''' url. A cached copy is used instead of a request when the download cache has one, and every
''' fetched body is added to the cache.
''' </summary>
Public Class jobDownloadLocationData
    Inherits BaseJob
    Private msContentType As String = ""

    Private msContents As String = ""
    ''' <summary>
    ''' Replaced in the constructor by the caller's table, so entries added here are what the caller
    ''' reads back; keys are urls, so a url listed twice makes Add throw.
    ''' </summary>
    Private mColl As New Hashtable
    ''' <summary>
    ''' Lock object that guards the write of mbDownloadTaskStarted.
    ''' </summary>
    Private mObj = New Object
    ''' <summary>
    ''' Work-unit count passed in by the caller and handed back unchanged by GetWorkUnits.
    ''' </summary>
    Private miWorkUnits As Integer = 1
    ''' <summary>
    ''' Set to True under mObj as soon as DownloadTask begins.
    ''' </summary>
    Private mbDownloadTaskStarted As Boolean = False
    ''' <summary>
    ''' Urls are fetched one at a time in list order.
    ''' </summary>
    Private murlList As List(Of String)
    ''' <summary>
    ''' Sent as the "token" request header on every request.
    ''' </summary>
    Private mRegistrationKey As String
    Private parser As clsJsonResponseReader
    ''' <summary>
    ''' Built once in the constructor, so the same progress text is shown for every url.
    ''' </summary>
    Dim msProgress As String
    Public Sub New(ByRef rColl As Hashtable, ByVal workUnits As Integer, _
                   ByVal vsJobTitle As String, _
                   ByVal vurlList As List(Of String), _
                   ByVal locCategory As String,
                   ByVal locname As String,
                   ByVal vRegistrationKey As String, _
                   ByVal vparser As clsJsonResponseReader)
        MyBase.New(vsJobTitle)
        ' Keeps the caller's table reference; nothing is copied.
        mColl = rColl
        ' Starts the job uncancelled; the flag is checked after each blocking request so a cancel
        ' takes effect between network calls.
        mbCancelled = False
        miWorkUnits = workUnits
        murlList = vurlList
        mRegistrationKey = vRegistrationKey
        parser = vparser
        msProgress = "Getting results for " & locname

    End Sub

    ''' <summary>
    ''' Walks the url list once and fills mColl. A WebException or other error records msErrorMsg
    ''' and moves on to the next url. Cancellation or a non-OK status leaves the method at once,
    ''' without RaiseJobCompleted.
    ''' </summary>
    Public Overrides Sub DownloadTask(ByVal data As Object)

        SyncLock mObj
            mbDownloadTaskStarted = True
        End SyncLock

        'Loop through the url's


        For Each url As String In murlList


            ' One progress step per url, raised before the url is fetched.
            RaiseUpdateProgress()
            RaiseChangeProgressText(msProgress)

            Dim vUrl As String = url
            Dim sContent As String = ""
            Dim sContentType As String = ""

            ' On a cache hit the body goes straight into mColl and no request is sent.
            If clsDownloadCache.GetContent(vUrl, sContent) Then
                If sContentType IsNot Nothing Then
                    sContentType = clsDownloadCache.GetContentType(url)
                    mColl.Add(url, sContent)
                End If
            Else

                Try

                    Dim wReply As WebResponse = Nothing
                    ' Sets the protocol for the whole process through ServicePointManager, so it
                    ' also affects connections made elsewhere after this point.
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                    Try
                        Dim wReq As WebRequest = WebRequest.Create(url)
                        wReq.ContentType = "application/x-www-form-urlencoded"
                        wReq.Method = "GET"
                        ' The registration key is the only credential sent; the body is not used
                        ' because this is a GET.
                        wReq.Headers("token") = mRegistrationKey

                        ' GetResponse blocks until headers arrive; 4xx and 5xx replies surface as
                        ' a WebException, handled below.
                        wReply = wReq.GetResponse

                        If mbCancelled Then Exit Sub


                        ' A reply other than 200 OK ends the whole job, not just this url:
                        ' remaining urls are skipped and no completion event is raised.
                        If DirectCast(wReply, HttpWebResponse).StatusCode <> HttpStatusCode.OK Then
                            msErrorMsg = "Could not get response object"
                            Exit Sub
                        End If
                        If wReply Is Nothing Then
                            msErrorMsg = "Could not get response object"
                            Exit Sub
                        End If


                        Dim ioStream As Stream = wReply.GetResponseStream
                        Dim tr As StreamReader
                        tr = New StreamReader(ioStream)
                        Dim sContents As String
                        ' Reads the entire reply as one string before anything is stored.
                        sContents = tr.ReadToEnd

                        msContents = sContents

                        ' Closing the reader also closes the response stream it wraps.
                        tr.Close()

                        Me.msContentType = DirectCast(wReply, HttpWebResponse).ContentType

                        ' If the url is already in mColl, Add throws; the outer handler records
                        ' the message and the loop continues with the next url.
                        mColl.Add(url, msContents)

                        ' Caching the body lets a later request for the same url in any of these
                        ' jobs skip the network.
                        clsDownloadCache.AddFile(url, msContents, msContentType)

                        If mbCancelled Then Exit Sub


                    Catch ex As System.Net.WebException
                        ' HTTP error replies carry a response, so the server's status description
                        ' is kept; timeouts or name failures have none and fall back to the
                        ' exception text.
                        If Not ex.Response Is Nothing Then
                            msErrorMsg = DirectCast(ex.Response, HttpWebResponse).StatusDescription
                        Else
                            msErrorMsg = ex.Message
                        End If

                    Finally
                        ' Runs on every exit, including the Exit Sub paths, so the connection is
                        ' always released.
                        If Not wReply Is Nothing Then
                            wReply.Close()
                            wReply = Nothing
                        End If
                    End Try

                Catch ex As System.Threading.ThreadAbortException
                    'Do Nothing
                Catch ex As Exception
                    ' Only the most recent error survives, because each failure overwrites
                    ' msErrorMsg.
                    msErrorMsg = ex.Message
                End Try
            End If


        Next


        ' Reached only when every url has been handled without cancellation or a non-OK exit.
        RaiseJobCompleted()


    End Sub
    Public Overrides Function GetWorkUnits() As Integer
        Return miWorkUnits
    End Function

End Class
''' <summary>
''' One data type's name plus the location ids whose queries returned it.
''' </summary>
Public Class dataTypeInfo
    Public datatypeName As String
    ''' <summary>
    ''' Location ids, each stored once; the station-data job uses this list to decide whether a row
    ''' may be added for a station or location.
    ''' </summary>
    Public datatypeNotes As New List(Of String)
End Class
''' <summary>
''' Queries the datatypes endpoint once per location filter, parses each reply, and merges the
''' results into the caller's Hashtable keyed by data type id.
''' </summary>
Public Class jobDownloadStationDataTypes
    Inherits BaseJob
    Private msContentType As String = ""

    Private msContents As String = ""
    ''' <summary>
    ''' The caller's table after construction: key is the data type id, value a dataTypeInfo shared
    ''' across all locations.
    ''' </summary>
    Private mColl As New Hashtable
    Dim mPrefs As NOAADatabaseMgr.NOAAPrefs
    ''' <summary>
    ''' Sent as the limit parameter; no offset is ever requested here, so at most one page of up to
    ''' 1000 data types per location is read.
    ''' </summary>
    Const Limit As Integer = 1000
    Dim datasetId As String
    Private mObj = New Object
    Private miWorkUnits As Integer = 1
    Private mbDownloadTaskStarted As Boolean = False
    Private msCategory As String
    Private parser As clsJsonResponseReader

    ''' <summary>
    ''' Each item is a ready query fragment such as "locationid=FIPS:13" and is appended to the url
    ''' as-is.
    ''' </summary>
    Private mLocationIds As List(Of String)
    Private mRegistrationKey As String
    Public Sub New(ByRef rColl As Hashtable, ByVal workUnits As Integer,
                   ByVal vsJobTitle As String,
                   ByVal vsCategory As String,
                   ByVal vparser As clsJsonResponseReader,
                   ByRef rPrefs As NOAADatabaseMgr.NOAAPrefs,
                   ByVal vDatasetId As String,
                   ByVal vLocationIds As List(Of String),
                   ByVal vRegistrationKey As String)
        MyBase.New(vsJobTitle)
        msCategory = vsCategory
        mColl = rColl
        mbCancelled = False
        miWorkUnits = workUnits
        parser = vparser
        mPrefs = rPrefs
        datasetId = vDatasetId
        mLocationIds = vLocationIds
        mRegistrationKey = vRegistrationKey
    End Sub

    ''' <summary>
    ''' Builds all urls first, keyed by location id, then fetches and merges them one by one. A
    ''' failed location records msErrorMsg and the loop moves on; cancellation or a non-OK status
    ''' ends the job without a completion event.
    ''' </summary>
    Public Overrides Sub DownloadTask(ByVal data As Object)

        Dim stationUrlHT As New Hashtable 'key=stationID, value=url
        Dim stationContentHT As New Hashtable 'key = stationID, value= url content
        For Each item As String In mLocationIds
            Dim url As String = mPrefs.ServerURL
            ' For item "locationid=FIPS:13" and dataset X this gives ServerURL &
            ' "/datatypes?limit=1000&sortfield=name&sortorder=asc&locationid=FIPS:13&datasetid=X".
            url &= "/datatypes?" &
            "limit=" & Limit.ToString() & "&sortfield=name&sortorder=asc" &
            "&" & item 'item is: locationid = and locationscateogry= contains i.e.: locationid=FIPS:13

            If datasetId <> "" Then
                url &= "&datasetid=" & datasetId
            End If

            ' "locationid=FIPS:13" splits into {"locationid", "FIPS:13"}, and the second part
            ' becomes the key; two items with the same id make Add throw here, outside any
            ' handler.
            Dim keyValue() = Split(item, "=")
            If keyValue.Count > 0 Then
                stationUrlHT.Add(keyValue(1), url) 'key will be a locationid like "FIPS:13" (State of Georgia id)
            End If


        Next
        ' The progress bar gets one step per location id.
        RaiseResetProgress(mLocationIds.Count)
        Dim curUrl As String = ""
        Dim curStationId As String = ""
        Dim counter As Integer = 0
        ' Hashtable enumeration order is unspecified, so locations are fetched in no fixed order;
        ' counter numbers them 1 to n only for the progress text.
        For Each item As DictionaryEntry In stationUrlHT
            counter += 1
            curUrl = item.Value 'url
            curStationId = item.Key 'stationId, fips key
            RaiseUpdateProgress()
            ' For example "Getting Data Types for FIPS:13 ( 2/5)".
            RaiseChangeProgressText("Getting Data Types for " & curStationId & " ( " & counter & "/" & stationUrlHT.Count & ")")

            Try
                Dim wReply As WebResponse = Nothing
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                Try
                    Dim wReq As WebRequest = WebRequest.Create(curUrl)
                    wReq.ContentType = "application/x-www-form-urlencoded"
                    wReq.Method = "GET"
                    wReq.Headers("token") = mRegistrationKey

                    wReply = wReq.GetResponse

                    If mbCancelled Then Exit Sub


                    If DirectCast(wReply, HttpWebResponse).StatusCode <> HttpStatusCode.OK Then
                        msErrorMsg = "Could not get response object"
                        Exit Sub
                    End If
                    If wReply Is Nothing Then
                        msErrorMsg = "Could not get response object"
                        Exit Sub
                    End If


                    Dim ioStream As Stream = wReply.GetResponseStream
                    Dim tr As StreamReader
                    tr = New StreamReader(ioStream)
                    Dim sContents As String
                    sContents = tr.ReadToEnd

                    msContents = sContents

                    tr.Close()

                    Me.msContentType = DirectCast(wReply, HttpWebResponse).ContentType

                    stationContentHT.Add(curStationId, msContents)

                    ' This job writes replies to the cache but never reads from it, so every
                    ' location is requested again on each run.
                    clsDownloadCache.AddFile(curUrl, msContents, msContentType)

                    Dim content As String = msContents

                    ' A reply of "{}" means no results, so it adds nothing.
                    If content.Length > 0 And content.Equals("{}") = False Then 'Not the empty json doc: {}
                        ' Judging by the loop below, the parser's table maps data type id to data
                        ' type name.
                        Dim locationDataTypesHT As Hashtable = parser.ParseResultsArrayResponse(content, Nothing)
                        For Each dret As DictionaryEntry In locationDataTypesHT
                            Dim coreDataId As String = dret.Key
                            Dim coreDataName As String = dret.Value
                            Dim dti As New dataTypeInfo

                            ' Merge step. If TMAX comes back for FIPS:13 and then for FIPS:01,
                            ' mColl holds one record for TMAX with notes {FIPS:13, FIPS:01}.
                            If Not mColl(coreDataId) Is Nothing Then
                                ' dti now points to the stored record, so adding the note updates
                                ' mColl directly and no re-add is needed.
                                dti = mColl(coreDataId)
                                If Not dti.datatypeNotes.Contains(curStationId) Then
                                    dti.datatypeNotes.Add(curStationId)
                                End If
                            Else
                                dti.datatypeName = coreDataName
                                If Not dti.datatypeNotes.Contains(curStationId) Then
                                    dti.datatypeNotes.Add(curStationId) 'add the stationId to the datatype's note list. Later we use the notes as a RULE - populate and whether or not to add when populating rows
                                End If
                                mColl.Add(coreDataId, dti)
                            End If


                        Next

                    End If

                    If mbCancelled Then Exit Sub


                Catch ex As System.Net.WebException
                    If Not ex.Response Is Nothing Then
                        msErrorMsg = DirectCast(ex.Response, HttpWebResponse).StatusDescription
                    Else
                        msErrorMsg = ex.Message
                    End If

                Finally
                    If Not wReply Is Nothing Then
                        wReply.Close()
                        wReply = Nothing
                    End If
                End Try

            Catch ex As System.Threading.ThreadAbortException
                'Do Nothing
            Catch ex As Exception
                ' Any other failure, such as a duplicate key in the tables, is recorded and the
                ' next location is tried.
                msErrorMsg = ex.Message
            End Try
        Next
        ' Raised only after all locations are processed without an early exit.
        RaiseJobCompleted()

    End Sub
    Public Overrides Function GetWorkUnits() As Integer
        Return miWorkUnits
    End Function

End Class
''' <summary>
''' Pages through each url and fills the caller's Collection with CollInfo rows, one per station and
''' data type pair that the supplied data-type table allows.
''' </summary>
Public Class jobDownloadStationData
    Inherits BaseJob
    Private msContentType As String = ""

    Private msContents As String = ""
    ''' <summary>
    ''' The caller's Collection after construction, keyed "stationId_dataTypeId"; the Contains
    ''' checks below keep Add from throwing on repeats.
    ''' </summary>
    Private mColl As New Collection
    Private mObj = New Object
    Private miWorkUnits As Integer = 1
    Private mbDownloadTaskStarted As Boolean = False
    Private msCategory As String
    Private parser As clsJsonResponseReader
    Private dataTypeIdslist As List(Of KeyValuePair(Of String, String))
    ''' <summary>
    ''' Query fragment joined in the constructor: pairs with keys TMAX and TMIN give
    ''' "datatypeid=TMAX&amp;datatypeid=TMIN".
    ''' </summary>
    Private mdatatypeIds As String = ""
    Dim mPrefs As NOAADatabaseMgr.NOAAPrefs
    Const Limit As Integer = 1000
    Dim datasetId As String
    Public Sub New(ByRef rColl As Collection,
                   ByVal workUnits As Integer,
                   ByVal vsJobTitle As String,
                   ByVal vsCategory As String,
                   ByVal vparser As clsJsonResponseReader,
                   ByRef rPrefs As NOAADatabaseMgr.NOAAPrefs,
                   ByVal vDatasetId As String,
                   ByVal vDataTypesList As List(Of KeyValuePair(Of String, String)),
                   ByVal vurlList As List(Of String),
                   ByVal vRegistrationKey As String,
                   ByVal allDataTypesForStationsHT As Hashtable)
        MyBase.New(vsJobTitle)
        msCategory = vsCategory
        mColl = rColl
        mbCancelled = False
        miWorkUnits = workUnits
        parser = vparser
        mPrefs = rPrefs
        dataTypeIdslist = vDataTypesList
        datasetId = vDatasetId
        'The datatypes object constituted by key value pairs where the key represents the datatypeid and value the datatypename
        'Construct the data type id set from the arraylist object
        Dim datatypeArrayList As New List(Of String)
        For Each kvp As KeyValuePair(Of String, String) In dataTypeIdslist
            datatypeArrayList.Add("datatypeid=" & kvp.Key)
        Next

        mdatatypeIds = String.Join("&", datatypeArrayList.ToArray)

        murlList = vurlList
        mRegistrationKey = vRegistrationKey
        ' Table of data type id to dataTypeInfo; its notes filter which rows DownloadTask may add.
        mAllDataTypesForStationsHT = allDataTypesForStationsHT
    End Sub

#Region "Nested Type: CollInfo"

    ''' <summary>
    ''' One output row: a station with its name, a data type with its name, and the location id
    ''' taken from the url.
    ''' </summary>
    Public Structure CollInfo
        Public StationID As String
        Public StationNm As String
        Public DataTypeID As String
        Public DataTypeNm As String
        Public LocationID As String
    End Structure

#End Region

    Dim murlList As List(Of String)
    Private mRegistrationKey As String
    ''' <summary>
    ''' The empty table created here is replaced by the constructor argument.
    ''' </summary>
    Dim mAllDataTypesForStationsHT As New Hashtable
    ''' <summary>
    ''' For each url, repeats requests with growing offsets until every page reported by the first
    ''' reply has been read, turning each page's entries into CollInfo rows. Cancellation or a
    ''' non-OK status exits at once without RaiseJobCompleted.
    ''' </summary>
    Public Overrides Sub DownloadTask(ByVal data As Object)

        SyncLock mObj
            mbDownloadTaskStarted = True
        End SyncLock

        ' Urls handled in this run. A cache hit is used only the first time a url appears; a url
        ' already in tHT is fetched from the network again.
        Dim tHT As New Hashtable

        For Each url As String In murlList
            ' Offset sent to the service: starts at 1 and grows by Limit, so the pages after the
            ' first use offset=1001, 2001 and so on.
            Dim counter As Integer = 1
            ' Number of pages processed for this url so far; the loop ends when it equals
            ' pageCount.
            Dim resultSet_offset As Integer = 0

            ' Base url kept unchanged so each offset is appended to it rather than added on top of
            ' the previous one.
            Dim sUrl As String = url
            Dim pageCount As Integer = 1
            RaiseUpdateProgress()

            Do ' Here we're handling the nesting of the offset=(resultsetindex) and making sure if we have multiple sets we finish the first before continuing

                'Retrieve the locationid
                Dim locationId As String = Me.GetLocationIdFromUrl(url)
                Dim dtypeids As ArrayList = Me.GetDataTypeIdFromUrl(url)

                RaiseChangeProgressText("Getting results for " & locationId)

                Dim vUrl As String = url
                Dim sContent As String = ""
                Dim sContentType As String = ""
                ' Cleared so that a failed request does not reuse the previous url's body.
                msContents = ""

                Dim contentIsFromCache As Boolean = False
                If clsDownloadCache.GetContent(vUrl, sContent) Then
                    If sContentType IsNot Nothing Then
                        sContentType = clsDownloadCache.GetContentType(url)
                        If Not tHT.Contains(url) Then
                            tHT.Add(url, sContent)
                            msContents = sContent
                            contentIsFromCache = True
                        End If
                    End If
                End If

                ' Network path, taken on a cache miss or when the url has already been seen in
                ' this run.
                If contentIsFromCache = False Then

                    Try

                        Dim wReply As WebResponse = Nothing
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                        Try
                            Dim wReq As WebRequest = WebRequest.Create(url)
                            wReq.ContentType = "application/x-www-form-urlencoded"
                            wReq.Method = "GET"
                            wReq.Headers("token") = mRegistrationKey

                            wReply = wReq.GetResponse

                            If mbCancelled Then Exit Sub


                            If DirectCast(wReply, HttpWebResponse).StatusCode <> HttpStatusCode.OK Then
                                msErrorMsg = "Could not get response object"
                                Exit Sub
                            End If
                            If wReply Is Nothing Then
                                msErrorMsg = "Could not get response object"
                                Exit Sub
                            End If


                            Dim ioStream As Stream = wReply.GetResponseStream
                            Dim tr As StreamReader
                            tr = New StreamReader(ioStream)
                            Dim sContents As String
                            sContents = tr.ReadToEnd

                            msContents = sContents

                            tr.Close()

                            Me.msContentType = DirectCast(wReply, HttpWebResponse).ContentType

                            If Not tHT.Contains(url) Then
                                tHT.Add(url, msContents)
                            End If

                            clsDownloadCache.AddFile(url, msContents, msContentType)

                            If mbCancelled Then Exit Sub


                        Catch ex As System.Net.WebException
                            If Not ex.Response Is Nothing Then
                                msErrorMsg = DirectCast(ex.Response, HttpWebResponse).StatusDescription
                            Else
                                msErrorMsg = ex.Message
                            End If

                        Finally
                            If Not wReply Is Nothing Then
                                wReply.Close()
                                wReply = Nothing
                            End If
                        End Try

                    Catch ex As System.Threading.ThreadAbortException
                        'Do Nothing
                    Catch ex As Exception
                        msErrorMsg = ex.Message
                    End Try
                End If

                ' A url whose request failed adds no rows; its error stays in msErrorMsg.
                If msContents.Length = 0 Then Exit Do
                ' pageCount is resultCount divided by Limit, rounded up: 2500 results give 2 and
                ' then 3 pages.
                Dim resultCount As Integer = parser.GetResultSetCount(msContents)
                pageCount = resultCount \ Limit
                If resultCount Mod Limit > 0 Then pageCount += 1
                ' With 3 pages the first pass sets offset=1001, the second offset=2001, and the
                ' third pass sets a url that is never used because resultSet_offset then reaches
                ' 3.
                If pageCount > resultSet_offset Then
                    counter += Limit
                    url = sUrl & "&offset=" & counter
                End If

                ' With zero results pageCount is 0 and resultSet_offset stays 0, so the Loop Until
                ' test ends after this single pass.
                If pageCount > 0 Then resultSet_offset += 1
                Dim tRslt As New Hashtable
                ' For stations the parser yields station id mapped to a table of fields, and only
                ' the "name" field is kept.
                If msCategory.Equals("stations") Then
                    For Each dict As DictionaryEntry In parser.ParseStationInformation(msContents)

                        Dim stationInfo As Hashtable = dict.Value
                        'for station info the name is is not constituted within an array
                        If DirectCast(tRslt(dict.Key), Hashtable) Is Nothing Then
                            tRslt.Add(dict.Key.ToString, stationInfo("name"))
                        End If
                    Next
                Else
                    If msContents.Length > 0 And msContents.Equals("{}") = False Then 'Not the empty json doc: {}
                        ' For other categories the parser fills tRslt directly with id and name
                        ' pairs.
                        parser.ParseResultsArrayResponse(msContents, tRslt)
                    End If

                End If
                ' Every result entry is checked against every data type in the table, so the work
                ' grows with the product of the two counts.
                If tRslt.Count > 0 Then
                    For Each dkvp As DictionaryEntry In tRslt
                        Dim pair As KeyValuePair(Of String, String) = New KeyValuePair(Of String, String)(dkvp.Key, dkvp.Value) 'We have the station id and location from the tresults.
                        For Each dictDataType As Object In mAllDataTypesForStationsHT
                            ' Late-bound access to the Hashtable entry's key and value, which
                            ' depends on Option Strict being off.
                            Dim dataType As dataTypeInfo = dictDataType.value
                            If Me.msCategory.Equals("stations") Then
                                ' Station rows need the station id itself in the data type's
                                ' notes.
                                If dataType.datatypeNotes.Contains(dkvp.Key) Then
                                    Dim ci As New CollInfo
                                    ci.StationID = dkvp.Key
                                    ci.StationNm = dkvp.Value
                                    ci.DataTypeID = dictDataType.key
                                    ci.DataTypeNm = dataType.datatypeName
                                    ci.LocationID = locationId

                                    ' For example "GHCND:USW00013874_TMAX"; the same pair on a
                                    ' later page or url is skipped.
                                    Dim ciKey As String = dkvp.Key & "_" & dictDataType.key
                                    If Not mColl.Contains(ciKey) Then
                                        mColl.Add(ci, ciKey)
                                    End If
                                End If
                            Else 'Category is anything but stations
                                ' Non-station rows need the data type to be among the url's
                                ' datatypeid values and the url's location id in its notes.
                                If dtypeids.Contains(dictDataType.key) Then
                                    If dataType.datatypeNotes.Contains(locationId) Then
                                        Dim ci As New CollInfo
                                        ci.StationID = dkvp.Key
                                        ci.StationNm = dkvp.Value
                                        ci.DataTypeID = dictDataType.key
                                        ci.DataTypeNm = dataType.datatypeName
                                        ci.LocationID = locationId
                                        Dim ciKey As String = dkvp.Key & "_" & dictDataType.key
                                        If Not mColl.Contains(ciKey) Then
                                            mColl.Add(ci, ciKey)
                                        End If
                                    End If
                                End If

                            End If

                        Next

                    Next
                End If

            Loop Until resultSet_offset = pageCount

        Next
        RaiseJobCompleted()

    End Sub
    Public Overrides Function GetWorkUnits() As Integer
        Return miWorkUnits
    End Function
    ''' <summary>
    ''' Reads the query part after the first "?", splits it on "&amp;", and returns the value of the
    ''' first parameter named exactly "locationid" (case-sensitive). It returns "" when none
    ''' matches, or when the value itself contains "=", since the split then gives more than two
    ''' parts.
    ''' </summary>
    Public Function GetLocationIdFromUrl(ByVal vUrl As String) As String
        If vUrl.Contains("?") Then
            vUrl = vUrl.Substring(vUrl.IndexOf("?") + 1)
        End If
        Dim params() As String = vUrl.Split("&"c)

        For i As Integer = 0 To params.Length - 1
            Dim nVp() As String = params(i).Split("="c)
            If nVp.Length = 2 AndAlso nVp(0).Equals("locationid") Then
                Return nVp(1)
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Collects every datatypeid value in url order, matching the parameter name in any letter
    ''' case; the list is empty when there are none.
    ''' </summary>
    Public Function GetDataTypeIdFromUrl(ByVal vUrl As String) As ArrayList
        If vUrl.Contains("?") Then
            vUrl = vUrl.Substring(vUrl.IndexOf("?") + 1)
        End If
        Dim rslt As New ArrayList
        Dim params() As String = vUrl.Split("&"c)

        For i As Integer = 0 To params.Length - 1
            Dim ndVp() As String = params(i).Split("="c)
            If ndVp.Length = 2 AndAlso LCase(ndVp(0)) = "datatypeid" Then
                rslt.Add(ndVp(1))
            End If
        Next
        Return rslt
    End Function
    ''' <summary>
    ''' Same matching as GetDataTypeIdFromUrl but returns only the first value, or "" when there is
    ''' none.
    ''' </summary>
    Public Function GetFirstDataTypeIdFromUrl(ByVal vUrl As String) As String
        If vUrl.Contains("?") Then
            vUrl = vUrl.Substring(vUrl.IndexOf("?") + 1)
        End If
        Dim params() As String = vUrl.Split("&"c)

        For i As Integer = 0 To params.Length - 1
            Dim ndVp() As String = params(i).Split("="c)
            If ndVp.Length = 2 AndAlso LCase(ndVp(0)) = "datatypeid" Then
                Return ndVp(1)
            End If
        Next
        Return ""
    End Function
End Class
''' <summary>
''' The job that ReadSeries runs: each url's reply goes into the caller's table, keyed by the url,
''' as jobDownloadLocationData does it.
''' </summary>
Public Class jobDownloadData
    Inherits jobDownloadLocationData

    Public Sub New(ByRef rColl As Hashtable, ByVal workUnits As Integer, ByVal vsJobTitle As String,
                   ByVal vurlList As List(Of String), ByVal vRegistrationKey As String, ByVal vparser As clsJsonResponseReader)
        ' No location category is passed, and "the series" fills the progress text, which reads
        ' "Getting results for the series".
        MyBase.New(rColl, workUnits, vsJobTitle, vurlList, "", "the series", vRegistrationKey, vparser)
    End Sub
End Class
