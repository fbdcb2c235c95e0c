Imports System.IO
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions

Public Class clsJsonResponseReader

    Private mPrefs As NOAADatabaseMgr.NOAAPrefs
    Private frmParent As Form
    ''' <summary>
    ''' Sent as limit= on data and station queries, and used in ReadSeries to size the job's loop
    ''' count.
    ''' </summary>
    Const Limit As Integer = 1000

    Private miResultsCount As Integer
    ''' <summary>
    ''' Set by ReadSeriesAttributes from the dataset's yrsPerQuery, and read by ReadSeries right
    ''' after that call.
    ''' </summary>
    Private mYearsPerQuery As Integer

    '*PUBLIC METHOD TO INITIALIZE CLASS
    Public Sub New(ByRef rPrefs As NOAADatabaseMgr.NOAAPrefs)
        mPrefs = rPrefs
    End Sub


    Public Function GetRegistrationKey() As String
        Return mPrefs.APIKey
    End Function

    ' METHOD: union_ReadSeries
    '
    '   Arguments:
    '       seriesId        I   NOAA descriptor Id 
    '                           (i.e ncdc:gsom.fips:CA.snow.20140101.20141231)
    '       attr            O   Pointer to xts values for data points
    '       vals            O   Pointer to array of series values
    '       ids             O   Pointer to array of series dates
    '       errorMsg        O
    '
    '
    ' get all of the data for seriesId that is contained in the date range [startDate,endDate]
    Public Function ReadSeries(id As String, ByRef attr As Object, ByRef vals As Object,
                               ByRef ids As Object, ByRef errorMsg As String) As Boolean

        ' Fetches every value of a series. It reads its attributes first, splits the date range
        ' into windows of mYearsPerQuery years, downloads them in one job, then fills missing
        ' steps with NA. vals and ids come back as parallel arrays.
        Dim attributeHT As New Hashtable
        Dim sDataUrl As New List(Of String)
        Dim seriesInfo As New Hashtable
        Dim sStartDate As String
        Dim sEndDate As String
        Dim vDatasetName As String
        Dim vStationId As String
        Dim vDatatypeId As String
        Dim vNumOfObs As Integer
        Dim vFrequency As String
        Dim vDatesToGet As Integer
        Dim vNumOfYears As Integer
        Dim vExtra As Integer
        Dim mySDate As DateTime
        Dim myEDate As DateTime

        If Not ReadSeriesAttributes(id, attr, errorMsg, seriesInfo) Then
            Return False
        End If

        sStartDate = seriesInfo.Item("start")
        sEndDate = seriesInfo.Item("end")
        vDatasetName = seriesInfo.Item("dataset")
        vStationId = seriesInfo.Item("description")
        vDatatypeId = seriesInfo.Item("datatype")
        vNumOfObs = seriesInfo.Item("obs")
        vFrequency = seriesInfo.Item("freq")

        ' get number of years from start to END, both counted, so that the windows reach the end
        vNumOfYears = Convert.ToDateTime(sEndDate).Year - Convert.ToDateTime(sStartDate).Year + 1
        vDatesToGet = vNumOfYears \ mYearsPerQuery
        vExtra = 0

        'vNumOfYears should be less than the max given yrsPerQuery


        'can only return 3 years of data at a time
        '*First needs to get the data for the start and end dates provided
        If vNumOfYears <= mYearsPerQuery Then
            Dim sOneQueryurl As String
            sOneQueryurl = mPrefs.ServerURL
            mySDate = Convert.ToDateTime(sStartDate)
            ' The single window always spans mYearsPerQuery years from the series start, not up to
            ' the series end. Example: with 1 year per query, 2014-03-01..2014-11-30 is requested
            ' as 2014-03-01..2015-03-01.
            myEDate = Convert.ToDateTime(sStartDate).AddYears(mYearsPerQuery)
            sStartDate = mySDate.ToString("yyyy-MM-ddTHH:mm:ss")
            sEndDate = myEDate.ToString("yyyy-MM-ddTHH:mm:ss")

            sOneQueryurl = sOneQueryurl & "/data?datasetid=" & vDatasetName & "&stationid=" & vStationId &
                "&datatypeid=" & vDatatypeId & "&startdate=" & sStartDate & "&enddate=" & sEndDate &
                "&sortorder=asc&includemetadata=true&limit=" & Limit

            sDataUrl.Add(sOneQueryurl)

        End If
        ' if time period is greater than max, calc the number of queries and get remainder of years
        ' sent a list of URLs to job perform to first get the dates, then have job perform go and download data
        If (vNumOfYears > mYearsPerQuery) Then

            'query l=nour data by 3 year intervals
            vExtra = vNumOfYears Mod mYearsPerQuery

            For i As Integer = 0 To vDatesToGet - 1 Step 1
                Dim sQueryIurl As String
                sQueryIurl = mPrefs.ServerURL
                mySDate = Convert.ToDateTime(sStartDate)
                myEDate = mySDate.AddYears(mYearsPerQuery)

                sStartDate = mySDate.ToString("yyyy-MM-ddTHH:mm:ss")
                sEndDate = myEDate.ToString("yyyy-MM-ddTHH:mm:ss")

                sQueryIurl = sQueryIurl & "/data?datasetid=" & vDatasetName & "&stationid=" & vStationId &
                    "&datatypeid=" & vDatatypeId & "&startdate=" & sStartDate & "&enddate=" & sEndDate &
                    "&sortorder=asc&includemetadata=true&limit=" & Limit
                sDataUrl.Add(sQueryIurl)
                ' Each window starts on the instant the previous one ended, so a value on that
                ' boundary can come back from two queries. AddMissingData keeps only one value per
                ' date key.
                sStartDate = sEndDate
            Next
            'if there is an odd number of years ex -2005 ( 2001 thru 2005) it is only getting two
            'years (2003 and 2004). we added the extra 2005

            'Add extra to the end of the list (this would be the least amount of years)
            If vExtra > 0 Then
                Dim sExtraurl As String
                sExtraurl = mPrefs.ServerURL

                ' This extends myEDate from the last loop pass, so it relies on the loop having
                ' run at least once and left myEDate at the end of the final full window.
                myEDate = myEDate.AddYears(vExtra)
                sStartDate = sEndDate
                sEndDate = myEDate.ToString("yyyy-MM-ddTHH:mm:ss")
                sExtraurl = sExtraurl & "/data?datasetid=" & vDatasetName & "&stationid=" & vStationId &
                    "&datatypeid=" & vDatatypeId & "&startdate=" & sStartDate & "&enddate=" & sEndDate &
                    "&sortorder=asc&includemetadata=true&limit=" & Limit
                sDataUrl.Add(sExtraurl)
            End If
        End If

        ' When the observation count is 0, vals and ids are left as passed in and the function
        ' still returns True.
        If vNumOfObs > 0 Then

            ' This is the loop bound handed to the job for progress. Example: 3650 observations
            ' over 4 URLs gives 3.65 + 4 = 7.65, which is stored as 8.
            Dim vmaxLoops As Integer = vNumOfObs / Limit + sDataUrl.Count
            Dim bResult As IJob = New jobDownloadData(attributeHT, vmaxLoops, "Getting results", sDataUrl, mPrefs.APIKey, Me)
            PerformAction(bResult)

            Dim vRawResults As New List(Of KeyValuePair(Of String, String))

            'Returns a string of the results, converts string to JToken (built in JSON parser) and adds values to dictionary
            'each query result could contain up to 1000 Records. RawResults should have all results to fill all records. 
            For Each vSeriesUrl As String In sDataUrl

                ' Results are looked up by the exact URL strings handed to the job, so the keys
                ' the job writes into attributeHT must be those same strings.
                Dim vQueryResults As String = attributeHT(vSeriesUrl)
                If vQueryResults.Length > 0 And vQueryResults.Equals("{}") = False Then
                    vRawResults = ParseDataResponse(vQueryResults, vRawResults)
                End If

            Next
            If vRawResults.Count > 0 Then
                'checks for gaps in the data (NOAA does not return NAs) adds a (vFreq) observation at a time, 
                'ordered by the vRawResults
                Dim vDataWithoutGaps As Dictionary(Of String, String) = AddMissingData(vFrequency, vRawResults)
                ConvertHT_2_ObjectArray(vDataWithoutGaps, vals, ids)
            Else
                'if there is no data, add NAs for the time period
                Dim vDataNotFound As Dictionary(Of String, String) = AddAllNAs(vFrequency, seriesInfo.Item("start"), CStr(myEDate))
                ConvertHT_2_ObjectArray(vDataNotFound, vals, ids)
            End If

        End If

        Return True
    End Function

    'Add dates within the time period with NA for values
    ' this is used when the server returns no data at all for a station
    Public Function AddAllNAs(vFreq As String, start As String, ends As String) As Dictionary(Of String, String)
        ' Used when no values came back at all. It produces the same date grid as AddMissingData,
        ' with every value NA, from start through at least ends.
        Dim vDataNotFound = New Dictionary(Of String, String)

        Dim vStartDate As DateTime = Convert.ToDateTime(start)
        Dim vEndDate As DateTime = Convert.ToDateTime(ends)


        'add the start date to the dictionary 
        ' the first date will always be a data point
        vDataNotFound.Add(vStartDate.ToString, "NA")

        ' vFreq must be one of the five codes set in ParseDataSetsResponse, since only those
        ' advance vStartDate. The last step may pass the end date: monthly from 2014-01-15 to
        ' 2014-03-01 yields 01-15, 02-15 and 03-15.
        While vStartDate < vEndDate
            Select Case (vFreq)
                Case "A" 'Annual
                    Dim vnewDate As DateTime = vStartDate.AddYears(1)
                    vDataNotFound.Add(vnewDate.ToString, "NA")
                    vStartDate = vnewDate
                Case "M" 'Monthly
                    Dim vnewDate As DateTime = vStartDate.AddMonths(1)
                    vDataNotFound.Add(vnewDate.ToString, "NA")
                    vStartDate = vnewDate
                Case "D" 'Daily
                    Dim vnewDate As DateTime = vStartDate.AddDays(1)
                    vDataNotFound.Add(vnewDate.ToString, "NA")
                    vStartDate = vnewDate
                Case "H" 'Hourly
                    Dim vnewDate As DateTime = vStartDate.AddHours(1)
                    vDataNotFound.Add(vnewDate.ToString, "NA")
                    vStartDate = vnewDate
                Case "15Minute"
                    Dim vnewDate As DateTime = vStartDate.AddMinutes(15)
                    vDataNotFound.Add(vnewDate.ToString, "NA")
                    vStartDate = vnewDate
            End Select
        End While

        Return vDataNotFound
    End Function

    'Goes through Time Series and adds NA where gaps exist
    Public Function AddMissingData(vFreq As String, vData As List(Of KeyValuePair(Of String, String))) As Dictionary(Of String, String)


        ' Builds a full, evenly stepped date grid with NA everywhere, then overwrites the dates
        ' the service did return. Because the service leaves gaps out rather than sending them,
        ' missing steps stay NA.
        Dim vMissingData As Dictionary(Of String, String)

        'sets up a dictionary to interact with
        Dim lastIdx As Integer = vData.Count - 1
        ' vData must be non-empty and in ascending date order (every data URL asks for
        ' sortorder=asc). Its first and last keys set the bounds of the grid.
        Dim vStartDate As DateTime = Convert.ToDateTime(vData(0).Key)
        Dim vEndDate As DateTime = Convert.ToDateTime(vData(lastIdx).Key)

        vMissingData = New Dictionary(Of String, String)

        ' The grid starts at the first returned date and steps from its time of day. Each key is
        ' the DateTime.ToString() text in the current culture.
        vMissingData.Add(vStartDate.ToString, "NA")

        'loop through the time series and add NA where all records are not present
        While vStartDate < vEndDate
            Select Case (vFreq)
                Case "A" 'Annual
                    Dim vnewDate As DateTime = vStartDate.AddYears(1)
                    vMissingData.Add(vnewDate.ToString, "NA")
                    vStartDate = vnewDate
                Case "M" 'Monthly
                    Dim vnewDate As DateTime = vStartDate.AddMonths(1)
                    vMissingData.Add(vnewDate.ToString, "NA")
                    vStartDate = vnewDate
                Case "D" 'Daily
                    Dim vnewDate As DateTime = vStartDate.AddDays(1)
                    vMissingData.Add(vnewDate.ToString, "NA")
                    vStartDate = vnewDate
                Case "H" 'Hourly
                    Dim vnewDate As DateTime = vStartDate.AddHours(1)
                    vMissingData.Add(vnewDate.ToString, "NA")
                    vStartDate = vnewDate
                Case "15Minute"
                    Dim vnewDate As DateTime = vStartDate.AddMinutes(15)
                    vMissingData.Add(vnewDate.ToString, "NA")
                    vStartDate = vnewDate
            End Select
        End While

        'add the data from vdata to the dictionary
        For Each mRow As KeyValuePair(Of String, String) In vData
            ' Only keys already on the grid are filled. A returned date that falls between steps,
            ' or whose text differs from the grid key for the same instant, is dropped. Of two
            ' rows with the same key, the later value wins.
            If vMissingData.ContainsKey(mRow.Key) Then
                vMissingData.Item(mRow.Key) = mRow.Value
            End If
        Next

        Return vMissingData
    End Function

    'Searches for available series given a partially specified series name
    'Finds Unique StationName, DatatypeID, DatasetID, that has a series name that matches search criteria
    'What is being returned in the hashtable key (every series that matches criteria found) (val: seriesname, locationID, datatypeID, datasetID)
    'searchExpression = *gsom* (inputed by user)

    Public Function SearchSeriesByAttributes(searchExpression As String, ByRef errorMsg As String) As Hashtable
        ' Lists the series matching a name whose station part may hold "*". Each result key is a
        ' series name, and its value is a metadata table with freq, last_update, description,
        ' start and end.
        Dim vResults As Hashtable = New Hashtable
        Dim vResponse As String = ""
        Dim vErrorMsg As String = ""
        Dim vContentType As String = ""
        'parses the searchExpression into the different parts
        Dim vLocationId As String = ""
        Dim vDatatypeid As String = ""
        Dim vDatasetid As String = ""

        Dim objId As NOAAObjectIdentifier

        'Return an error message if there is the appearance of a wildcard in the parts of the search query
        objId = ParseObjectId(searchExpression, errorMsg)
        'if user does not specify a full series name
        If objId Is Nothing Then
            Return Nothing
        Else
            vLocationId = objId.locationID
            vDatatypeid = objId.datatypeID
            vDatasetid = objId.datasetID


        End If

        Dim datasetInfo As Hashtable = ReadDataSetInfo(vDatasetid.ToUpper)

        ' The same yyyyMMdd rule as in ReadSeriesAttributes applies: an empty fromTime makes
        ' Substring throw.
        Dim sStartDate As DateTime = New DateTime(objId.fromTime.Substring(0, 4), objId.fromTime.Substring(4, 2), objId.fromTime.Substring(6, 2))
        Dim sStartStr As String = sStartDate.ToString("yyyy-MM-dd")
        Dim sEndDate As DateTime
        Dim sEndStr As String

        If objId.toTime.Length > 0 Then

            sEndDate = New DateTime(objId.toTime.Substring(0, 4), objId.toTime.Substring(4, 2), objId.toTime.Substring(6, 2))
            sEndStr = sEndDate.ToString("yyyy-MM-dd")
        Else
            ' With no end date, the dataset's maxdate closes the range, and the series name below
            ' then leaves out the end part.
            sEndStr = datasetInfo.Item("maxdate")
            sEndDate = DateTime.Parse(sEndStr)
        End If

        Dim sStationUrl As String = mPrefs.ServerURL & "/stations?limit=" & Limit.ToString &
        "&locationid=" & vLocationId & "&datatypeid=" & vDatatypeid & "&datasetid=" & vDatasetid &
        "&startdate=" & sStartStr & "&enddate=" & sEndStr

        'vResults is a list of unique station names
        'if the json file doesn't exist
        vResponse = DownloadData(Nothing, sStationUrl, vErrorMsg, "Stations", vContentType)
        Dim StationResults As New Hashtable

        'Converts Json files, to hashtable, and add unique station values to vResults hash table
        If vResponse.Length > 0 And vResponse.Equals("{}") = False Then
            ParseResultsArrayResponse(vResponse, StationResults)
        End If

        'adding stations and series names to results to display to the user
        If StationResults.Count > 0 Then
            For Each station As DictionaryEntry In StationResults

                'creates name <stationID dataTypeName_datasetname_locationID_startdate_enddate>
                Dim vMetadata As New Hashtable

                'Add other series attributes 
                vMetadata.Add("freq", datasetInfo.Item("freq"))
                vMetadata.Add("last_update", datasetInfo.Item("last_update"))
                vMetadata.Add("description", station.Key)
                vMetadata.Add("start", sStartStr)

                Dim vSeriesName As String

                'if user has not provided an end date for search, display the max date for the dataset 
                If objId.toTime.Length = 0 Then
                    vMetadata.Add("end", datasetInfo.Item("maxdate"))

                    vSeriesName = station.Key & "." & vDatatypeid & "." & vDatasetid & "." &
                                vLocationId & "." & objId.fromTime
                Else
                    vMetadata.Add("end", sEndStr)

                    vSeriesName = station.Key & "." & vDatatypeid & "." & vDatasetid & "." &
                       vLocationId & "." & objId.fromTime & "." & objId.toTime
                End If

                ' Only wildcard searches add results; a search without "*" returns an empty table.
                If InStr(searchExpression, "*") > 0 Then
                    ' The name and the pattern are lower-cased before the Like test. "*" matches
                    ' any run of characters, but the pattern must cover the whole name.
                    If vSeriesName.ToLower Like searchExpression.ToLower Then
                        vResults.Add(vSeriesName, vMetadata)
                    End If
                End If
            Next
        End If

        Return vResults

    End Function


    ''' <summary>
    ''' Resolves a series name into its attributes: station details, dataset, frequency, first and
    ''' last dates, and the expected observation count. attr receives key/value rows; attribHT
    ''' receives the same table.
    ''' </summary>
    Function ReadSeriesAttributes(seriesid As String, ByRef attr As Object, ByRef errorMsg As String, Optional ByRef attribHT As Hashtable = Nothing) As Boolean
        Dim vSeriesInfo As New Hashtable

        Dim vErrorMsg = ""

        Dim vDatasetEndDate As DateTime
        Dim vFrequency As String
        Dim vNumOfObs As Integer

        Dim objId = ParseObjectId(seriesid, errorMsg)
        If objId Is Nothing Then
            Return False
        End If

        Dim vStationInfo As Hashtable = ReadStationInfo(objId.stationID)

        vSeriesInfo.Add("description", objId.stationID)

        If vStationInfo.Count > 0 Then
            vSeriesInfo.Add("station name", vStationInfo.Item("name"))
            vSeriesInfo.Add("elevation", vStationInfo.Item("elevation"))
            vSeriesInfo.Add("latitude", vStationInfo.Item("latitude"))
            vSeriesInfo.Add("longitude", vStationInfo.Item("longitude"))
            vSeriesInfo.Add("datacoverage", vStationInfo.Item("datacoverage"))
        End If
        vSeriesInfo.Add("datatype", objId.datatypeID)

        'Queries Data Set Information based on Dataset ID 
        'called here one time to access current state of dataset and data in dataset
        Dim vDataSetInfo As Hashtable = ReadDataSetInfo(objId.datasetID)
        ' Nothing for a dataset the service does not list, or a list that could not be read.
        If vDataSetInfo Is Nothing Then
            errorMsg = "Dataset " & objId.datasetID & " not found"
            Return False
        End If

        vSeriesInfo.Add("dataset", objId.datasetID)
        vSeriesInfo.Add("dataset name", vDataSetInfo.Item("name"))

        vDatasetEndDate = Convert.ToDateTime(vDataSetInfo.Item("maxdate"))

        ' fromTime must hold eight digits in yyyyMMdd form. ParseObjectId leaves it empty when the
        ' name carries no date, and Substring then throws.
        Dim vStartDate1 As DateTime = New DateTime(objId.fromTime.Substring(0, 4), objId.fromTime.Substring(4, 2), objId.fromTime.Substring(6, 2)) 'format given
        Dim vStartDate2 As String = vStartDate1.ToString("yyyy-MM-dd") 'format needed by web service
        vFrequency = vDataSetInfo.Item("freq")

        Dim vEndDate1 As String = "" 'format given
        ' This side effect sets the chunk size that ReadSeries divides by. The stored value is the
        ' string "1" or "10", converted implicitly. A dataset outside the Select Case in
        ' ParseDataSetsResponse has no yrsPerQuery, so the value becomes 0.
        mYearsPerQuery = vDataSetInfo.Item("yrsPerQuery")

        'if user has provided an end date--set value
        Dim vEndDate2 As DateTime
        If objId.toTime.Length > 0 Then
            vEndDate2 = New DateTime(objId.toTime.Substring(0, 4), objId.toTime.Substring(4, 2), objId.toTime.Substring(6, 2))
            vEndDate1 = vEndDate2.ToString("yyyy-MM-dd") 'format web service
        Else
            'else user has not provided an end date--set values
            vEndDate1 = vDataSetInfo.Item("maxdate")
            vEndDate2 = DateTime.Parse(vEndDate1)
        End If

        'gets jObject of one data value for series start date that is provided
        Dim vOnlyStartDataResponse As String = ""
        Dim vSeriesStartUrl As String = mPrefs.ServerURL
        ' With limit=1 this returns the first value in the requested range. Its metadata count is
        ' the total number of values in that range.
        vSeriesStartUrl = vSeriesStartUrl & "/data?datasetid=" & vSeriesInfo.Item("dataset") &
                 "&stationid=" & vSeriesInfo.Item("description") & "&datatypeid=" & vSeriesInfo.Item("datatype") &
                 "&startdate=" & vStartDate2 & "&enddate=" & vEndDate1 & "&limit=1"

        'get start date from dataset (what date to look for in the JObject)
        vOnlyStartDataResponse = DownloadData(frmParent, vSeriesStartUrl, vErrorMsg, "results for " & vSeriesInfo.Item("description"))

        'how many datavalues occurred during the start date provided
        'result count does not equal 0--then data data exists!
        If vOnlyStartDataResponse.Length > 0 And vOnlyStartDataResponse.Equals("{}") = False Then
            ' 0 would mean you just have start date, no actual data values for start date
            miResultsCount = GetResultSetCount(vOnlyStartDataResponse)

            'a data value exists for the start date
            If miResultsCount > 0 Then
                Dim vStartDate As DateTime = ParseDataResponse(vOnlyStartDataResponse)(0).Key
                vSeriesInfo.Add("start", vStartDate.ToString("yyyy-MM-ddTHH:mm:ss"))

                'get last value in dataset
                'implement the offset to jump to the last result, limit=1 means pick one result and offset=miresultscount is end date
                vNumOfObs = miResultsCount

                'if the given end date reflects the start of the last message, then do not need to reassign the date variables
                'if they are still going to query the data then reassign them

                Dim vOnlyEndResponse As String = ""
                Dim vEndResponse As String = ""
                Dim vSeriesEndUrl As String = mPrefs.ServerURL

                'if user time interval is greater than the yrsPerQuery, set new intervals for end urls
                If vEndDate2.Year - vStartDate1.Year > mYearsPerQuery Then
                    vStartDate2 = vEndDate2.AddYears(-mYearsPerQuery).ToString("yyyy-MM-dd")
                    vEndDate1 = vEndDate2.ToString("yyyy-MM-dd")

                End If
                vSeriesEndUrl = vSeriesEndUrl & "/data?datasetid=" & vSeriesInfo.Item("dataset") & "&stationid=" &
                    vSeriesInfo.Item("description") & "&datatypeid=" & vSeriesInfo.Item("datatype") & "&startdate=" _
                     & vStartDate2 & "&enddate=" & vEndDate1 & "&limit=1"

                vOnlyEndResponse = DownloadData(frmParent, vSeriesEndUrl, vErrorMsg, "results for " & vSeriesInfo.Item("description"))
                'need the result count to find last result of query
                miResultsCount = GetResultSetCount(vOnlyEndResponse)
                ' With no value in those last years, the last value is the last of the whole range.
                If miResultsCount = 0 Then
                    vStartDate2 = vStartDate1.ToString("yyyy-MM-dd")
                    miResultsCount = vNumOfObs
                End If

                Dim vLastUpdated As DateTime
                Dim vEndDateUrl As String = ""

                vEndDateUrl = mPrefs.ServerURL & "/data?datasetid=" & vSeriesInfo.Item("dataset") & "&stationid=" &
                     vSeriesInfo.Item("description") & "&datatypeid=" & vSeriesInfo.Item("datatype") & "&startdate=" _
                     & vStartDate2 & "&enddate=" & vEndDate1 & "&limit=1" _
                     & "&offset=" & miResultsCount

                vEndResponse = DownloadData(frmParent, vEndDateUrl, vErrorMsg, "results for " & vSeriesInfo.Item("description"))

                'get the date of the last value to be put in to end date
                vLastUpdated = ParseDataResponse(vEndResponse)(0).Key

                'since startDate is old date enddate is the future date
                vSeriesInfo.Add("freq", vDataSetInfo.Item("freq"))
                vSeriesInfo.Add("end", vLastUpdated.ToString("yyyy-MM-ddTHH:mm:ss"))
                vSeriesInfo.Add("last_update", vLastUpdated.ToString("yyyy-MM-dd"))

                Dim vMaxObs As Integer = GetNumberOfObservations(vDataSetInfo.Item("freq"), vStartDate, vLastUpdated)
                ' Both end dates are counted, so one is added: monthly from 2014-01 to 2014-12
                ' gives DateDiff 11 and obs 12.
                vSeriesInfo.Add("obs", vMaxObs + 1)

            End If

            ConvertHT_2_ObjectArray(attr, vSeriesInfo)

        Else
            ' When the first query returns nothing, start, end and obs come from the requested
            ' range in yyyy-MM-dd form rather than from returned data.
            Dim vMaxObs As Integer = GetNumberOfObservations(vDataSetInfo.Item("freq"), vStartDate1, vEndDate2)
            vSeriesInfo.Add("obs", vMaxObs + 1)
            vSeriesInfo.Add("freq", vDataSetInfo.Item("freq"))
            vSeriesInfo.Add("end", vEndDate1)
            vSeriesInfo.Add("start", vStartDate2)

            'Return list that contains all information needed for the time series and its data values
            ConvertHT_2_ObjectArray(attr, vSeriesInfo)
        End If

        ' ReadSeries reads the keys start, end, dataset, description, datatype, obs and freq from
        ' this table.
        attribHT = vSeriesInfo

        Return True

    End Function


    Private Function GetNumberOfObservations(freq As String, startDate As DateTime, endDate As DateTime) As Long
        Dim vNumOfObs As Long = 0
        Select Case (freq)
            Case "A"
                ' DateDiff counts boundaries crossed, not full periods: 2014-12-31 to 2015-01-01
                ' is 1 year. An unknown freq returns 0.
                vNumOfObs = DateDiff(DateInterval.Year, startDate, endDate)
            Case "M"
                vNumOfObs = DateDiff(DateInterval.Month, startDate, endDate)
            Case "D"
                vNumOfObs = DateDiff(DateInterval.Day, startDate, endDate)
            Case "H"
                vNumOfObs = DateDiff(DateInterval.Hour, startDate, endDate)
            Case "15Minute"
                ' Whole minutes are divided by 15 and CLng rounds the result, so 2014-01-01 00:00
                ' to 00:40 gives 40/15 = 2.67, stored as 3.
                vNumOfObs = CLng(DateDiff(DateInterval.Minute, startDate, endDate) / 15)
        End Select

        Return vNumOfObs
    End Function

    Public Function ReadStationInfo(vStationId As String) As Hashtable

        Dim stationInfo As Hashtable = New Hashtable

        Dim sResponse As String = ""
        Dim sErrorMsg As String = ""
        Dim sContentType As String = ""
        'Get content of URL specifically relevant to dataset
        Dim stationUrl = mPrefs.ServerURL & "/stations/" & vStationId
        'Returns a string of the results, converts string to JToken (built in JSON parser), 
        'asks user for token if needed

        sResponse = DownloadData(frmParent, stationUrl, sErrorMsg, "Station Info", sContentType)
        'Stores dataset info
        If sResponse.Length > 0 And sResponse.Equals("{}") = False Then
            stationInfo = ParseStationInformation(sResponse)
        End If

        Dim myHashtable As Hashtable = New Hashtable

        ' The response holds one station keyed by its id token. The loop returns that station's
        ' table, or an empty table when nothing was parsed.
        For Each station As DictionaryEntry In stationInfo
            Dim vKey As String = CStr(station.Key)
            myHashtable = station.Value
            If vKey.Equals(vStationId) Then
                Exit For
            End If
        Next
        Return myHashtable
    End Function

    Public Function ReadDataSetInfo(vDataSetId As String) As Hashtable
        'calls the dataset end point and get information for all datasets
        Dim vDatasetUrl As String = mPrefs.ServerURL & "/datasets/"

        Dim sResponse As String = ""
        Dim sErrorMsg As String = ""
        Dim sContentType As String = ""
        Dim datasetInfo As New Hashtable

        'Returns a string of the results, converts string to JToken (built in JSON parser), 
        'asks user for token if needed
        sResponse = DownloadData(frmParent, vDatasetUrl, sErrorMsg, "DataSets", sContentType)
        'Stores dataset info
        If sResponse.Length > 0 And sResponse.Equals("{}") = False Then
            datasetInfo = ParseDataSetsResponse(sResponse)
        End If

        ' Returns Nothing when the id is not in the list or the response was empty. Every call
        ' fetches the whole dataset list, and repeat calls are answered by the download cache.
        Return datasetInfo(vDataSetId)
    End Function

    Public Function PerformAction(ByRef rJob As IJob)

        ' Runs the job in a progress dialog when the main form is shown, otherwise inline. A job
        ' error is checked before Cancel, so it is raised as COMException code vbObjectError +
        ' 2117 even after Cancel.
        Dim vSuccess = Windows.Forms.DialogResult.OK

        If frmMain.sbDisplayed Then
            ' On the dialog path rJob must be a BaseJob, or this conversion throws.
            Dim vJob As BaseJob = rJob
            Dim pForm As New FrmJobProgress(vJob)
            rJob = vJob
            pForm.StartPosition = FormStartPosition.CenterParent
            vSuccess = pForm.ShowDialog(frmParent)
        Else
            rJob.DownloadTask(Nothing)
        End If

        If rJob.GetErrorMsg().Length > 0 Then
            Throw New COMException(rJob.GetErrorMsg, vbObjectError + 2117)
        End If


        If vSuccess = Windows.Forms.DialogResult.Cancel Then
            Return False
        Else
            Return True
        End If

    End Function

    'Returns a string of the results, converts string to JToken (built in JSON parser), asks user for token if needed

    Public Function DownloadData(ByRef rfrmParent As Form, vURL As String, ByRef rsErrorMsg As String, Optional vDisplayMessage As String = Nothing, Optional ByRef rsContentType As String = Nothing) As String

        ' Returns the body of vURL. Known URLs come from clsDownloadCache; otherwise the body is
        ' fetched through frmWait, with a dialog when the main form is shown and inline when it is
        ' not.
        rsErrorMsg = ""

        Dim response As String = ""
        Dim vContentType As String = ""
        Dim vErrorMsg As String = ""

        Dim vKey As String = vURL

        ' The cache key is the full URL, including dates, limit and offset, so every window and
        ' offset is cached on its own.
        If clsDownloadCache.GetContent(vKey, response) = True Then
            If vContentType IsNot Nothing Then
                rsContentType = clsDownloadCache.GetContentType(vURL)
            End If
            Return response
        End If

        Dim frmWait As New frmWait(vDisplayMessage, vURL, mPrefs.APIKey)
        Dim vResult = Windows.Forms.DialogResult.OK

        'get the content from nooa servers. In webform, download the text in the frmWait.
        If frmMain.sbDisplayed Then
            If rfrmParent IsNot Nothing Then
                frmWait.StartPosition = FormStartPosition.CenterParent
                vResult = frmWait.ShowDialog(rfrmParent)
            Else
                frmWait.StartPosition = FormStartPosition.CenterScreen
                vResult = frmWait.ShowDialog()
            End If

            vErrorMsg = frmWait.GetErrorMsg()

            ' On Cancel or No the error text is returned in place of content, and the early return
            ' skips AddFile, so nothing is cached.
            If vResult = Windows.Forms.DialogResult.Cancel Then
                vErrorMsg = "User cancelled"
                rsErrorMsg = vErrorMsg
                Return vErrorMsg
            ElseIf vResult = Windows.Forms.DialogResult.No Then
                vErrorMsg = frmWait.GetErrorMsg()
                rsErrorMsg = vErrorMsg
                Return vErrorMsg

            Else


                vContentType = frmWait.GetContentType
                If vContentType IsNot Nothing Then
                    rsContentType = vContentType
                End If

                response = frmWait.GetContent()
            End If

        Else
            Dim vDownloadInput As New DownloadInputData
            vDownloadInput.surl = vURL
            vDownloadInput.vRegKey = mPrefs.APIKey
            frmWait.DownloadTask(vDownloadInput)

            ' A failed download is reported and not cached, so a later call tries again.
            rsErrorMsg = frmWait.GetErrorMsg()
            If rsErrorMsg.Length > 0 Then Return ""
            response = frmWait.GetContent()

            vContentType = frmWait.GetContentType
            rsContentType = vContentType
        End If
        ' Everything that reaches this point is cached; later calls with the same URL never
        ' contact the server again.
        clsDownloadCache.AddFile(vKey, response, vContentType)

        Return response
    End Function

    'this is the function that takes a JSON file and returns a list of
    '   Parses JSON file and returns results as a list containing Time Stamp, Value
    Public Function ParseDataResponse(vResponse As String, Optional previousResults As List(Of KeyValuePair(Of String, String)) = Nothing) As List(Of KeyValuePair(Of String, String))

        ' Turns the results array into (date, value) pairs. When previousResults is given, rows
        ' are appended to that same list and it is returned. A parse exception stops the loop and
        ' keeps the rows already added.
        Dim vResults As New List(Of KeyValuePair(Of String, String))

        Try
            Dim vObject As JToken = JToken.Parse(vResponse)

            If vObject.Type = JTokenType.Object Then
                Dim results As JToken = vObject("results")

                'add previous results
                If previousResults IsNot Nothing Then
                    vResults = previousResults
                End If

                If results IsNot Nothing Then
                    If TypeOf (results) Is JArray Then
                        Dim resultsArray As JArray = results

                        'loop through and get all the results
                        For Each resultObject As JObject In resultsArray
                            Dim dateObject As JToken = resultObject("date")
                            Dim dataValue As JToken = resultObject("value")

                            ' These two values are stored as NA, and ConvertHT_2_ObjectArray later
                            ' turns NA into Double.NaN.
                            If dataValue.ToString.Equals("-7777") Or dataValue.ToString.Equals("99999") Then
                                dataValue = "NA"
                            End If
                            vResults.Add(New KeyValuePair(Of String, String)(dateObject.ToString, dataValue.ToString))
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Return vResults


    End Function

    '   Parses JSON file on datasets endpoint and returns results based on datasetID in request url as a HashTable containing
    '   dataset name, start date, end date, frequency, yrsPerQuery
    Public Function ParseDataSetsResponse(vResponse As String) As Hashtable

        ' Keyed by dataset id without regard to case, as the service compares ids.
        Dim vResults As New Hashtable(StringComparer.OrdinalIgnoreCase)

        Try
            Dim results As JToken = JObject.Parse(vResponse)("results")
            If results IsNot Nothing Then
                If TypeOf (results) Is JArray Then
                    'loop through and get all the results

                    Dim resultsArray As JArray = results

                    For Each resultObject As JObject In resultsArray

                        Dim vDatasetinfo As Hashtable = New Hashtable
                        Dim uid As JToken = resultObject("uid")
                        vDatasetinfo.Add("uid", uid.ToString)
                        Dim mindate As JToken = resultObject("mindate")
                        vDatasetinfo.Add("mindate", mindate.ToString)
                        Dim maxdate As JToken = resultObject("maxdate")
                        vDatasetinfo.Add("maxdate", maxdate.ToString)
                        vDatasetinfo.Add("startdate", mindate.ToString)
                        vDatasetinfo.Add("enddate", maxdate.ToString)
                        Dim name As JToken = resultObject("name")
                        vDatasetinfo.Add("name", name.ToString)
                        Dim datacoverage As JToken = resultObject("datacoverage")
                        vDatasetinfo.Add("datacoverage", datacoverage.ToString)
                        Dim id As JToken = resultObject("id")
                        ' The id is stored as a JToken, not a string.
                        vDatasetinfo.Add("id", id)

                        'String values from NOAA data sets end point (ex "GHCND")   
                        Select Case (id.ToString)

                            Case "GHCND"
                                vDatasetinfo.Add("freq", "D")
                                vDatasetinfo.Add("yrsPerQuery", "1")
                            Case "GSOM"
                                vDatasetinfo.Add("freq", "M")
                                vDatasetinfo.Add("yrsPerQuery", "10")
                            Case "GSOY"
                                vDatasetinfo.Add("freq", "A")
                                vDatasetinfo.Add("yrsPerQuery", "10")
                            Case "NEXRAD2"
                                vDatasetinfo.Add("freq", "D")
                                vDatasetinfo.Add("yrsPerQuery", "1")
                            Case "NEXRAD3"
                                vDatasetinfo.Add("freq", "D")
                                vDatasetinfo.Add("yrsPerQuery", "1")
                            Case "NORMAL_ANN"
                                vDatasetinfo.Add("freq", "A")
                                vDatasetinfo.Add("yrsPerQuery", "10")
                            Case "NORMAL_DLY"
                                vDatasetinfo.Add("freq", "D")
                                vDatasetinfo.Add("yrsPerQuery", "1")
                            Case "NORMAL_HLY"
                                vDatasetinfo.Add("freq", "H")
                                vDatasetinfo.Add("yrsPerQuery", "1")
                            Case "NORMAL_MLY"
                                vDatasetinfo.Add("freq", "M")
                                vDatasetinfo.Add("yrsPerQuery", "10")
                            Case "PRECIP_15"
                                vDatasetinfo.Add("freq", "15Minute")
                                vDatasetinfo.Add("yrsPerQuery", "1")
                            Case "PRECIP_HLY"
                                vDatasetinfo.Add("freq", "H")
                                vDatasetinfo.Add("yrsPerQuery", "1")

                        End Select

                        'creates a hash of the data by dataset ID
                        If Not vResults(id.ToString()) Then
                            vResults.Add(id.ToString(), vDatasetinfo)
                        End If


                    Next

                End If
            End If
        Catch ex As Exception
        End Try

        Return vResults

    End Function

    Public Function ParseLocationCategoriesResponse(vResponse As String) As Hashtable

        Dim vResults As New Hashtable

        Dim results As JToken = JObject.Parse(vResponse)("results")
        If results IsNot Nothing Then
            If TypeOf (results) Is JArray Then
                'loop through and get all the results

                Dim resultsArray As JArray = results

                For Each resultObject As JObject In resultsArray

                    ' Categories are keyed by name, so two categories with the same name make Add
                    ' throw. There is no Try here.
                    Dim id As JToken = resultObject("id")
                    Dim name As JToken = resultObject("name")
                    vResults.Add(name.ToString(), id.ToString())

                Next

            End If
        End If

        Return vResults

    End Function

    'Creates a hash table with only the name of station and associated location 
    Public Function ParseStationInformation(vResponse As String) As Hashtable

        ' this is a list that contains stations with it's own hash table of info
        Dim vStationList = New Hashtable
        ' Parses a single-station response, a bare object rather than a results array. Values are
        ' stored as JTokens and the key is the id token, so ReadStationInfo converts the key with
        ' CStr.
        Dim vObject As JToken = JObject.Parse(vResponse)
        Dim stationInfo As New Hashtable

        If vObject IsNot Nothing Then
            Dim stationID As JToken = vObject("id")
            stationInfo.Add("name", vObject("name"))
            stationInfo.Add("elevation", vObject("elevation"))
            stationInfo.Add("latitude", vObject("latitude"))
            stationInfo.Add("datacoverage", vObject("datacoverage"))
            stationInfo.Add("elevationUnit", vObject("elevationUnit"))
            stationInfo.Add("longitude", vObject("longitude"))


            vStationList.Add(stationID, stationInfo)
        End If

        Return vStationList
    End Function

    'Get number of results which is found in the metadata of a web call
    Public Function GetResultSetCount(vResponse As String) As Integer
        ' Reads metadata.resultset.count. It gives 0 when the response has no metadata, e.g. "{}",
        ' and throws if the text is not JSON.
        Dim vNumofResults As Integer = 0
        Dim tToken As JToken = JToken.Parse(vResponse)
        If tToken IsNot Nothing Then
            If tToken.Type = JTokenType.Object Then
                Dim metadata As JToken = tToken("metadata")
                If metadata IsNot Nothing Then
                    vNumofResults = metadata("resultset")("count")
                End If
            End If
        End If
        Return vNumofResults
    End Function

    'Returns a Hash Table With the Station ID and the name of the Station
    Public Function ParseResultsArrayResponse(vResponse As String, Optional vPrevResults As Hashtable = Nothing) As Hashtable
        ' When vPrevResults is given, it is filled in place and returned. Keys are station ids and
        ' values are station names; a repeated id is skipped.
        Dim vUniqueResults As Hashtable = New Hashtable

        If vPrevResults IsNot Nothing Then
            vUniqueResults = vPrevResults
        End If
        'Uses the JSON parser to parse the JSON files and return the server, Name, etc...
        Try
            Dim results As JToken = JObject.Parse(vResponse)("results")
            If results IsNot Nothing Then
                If TypeOf (results) Is JArray Then
                    'loop through and get all the results
                    Dim resultsArray As JArray = results
                    For Each resultObject As JObject In resultsArray
                        Dim stationID As String = resultObject("id").ToString
                        Dim stationName As String = resultObject("name").ToString
                        'Creates a list of unique objects and adds the station name and the ID to the hash table

                        If vUniqueResults.Item(stationName) Is Nothing Then
                            If Not vUniqueResults.Contains(stationID) Then
                                vUniqueResults.Add(stationID, stationName)
                            End If

                        End If
                    Next
                End If
            End If
        Catch ex As Exception
        End Try

        Return vUniqueResults
    End Function

    ''' <summary>
    ''' Returns "" for Nothing, DBNull, or a value CStr cannot convert.
    ''' </summary>
    Function myCStr(ByRef robj As Object) As String
        If robj Is Nothing Then
            Return ""
        ElseIf robj Is DBNull.Value Then
            Return ""
        Else
            Try
                Return CStr(robj)
            Catch
                Return ""
            End Try
        End If
    End Function

    Public Shared Sub ConvertHT_2_ObjectArray(ByRef attr As Object, seriesAttributeInfo As Hashtable)
        clsUtil.ConvertHT_2_ObjectArray(attr, seriesAttributeInfo)
    End Sub

    Public Shared Sub ConvertHT_2_ObjectArray(ByRef seriesObservationInfo As Dictionary(Of String, String), ByRef vals As Object, ByRef ids As Object)
        clsUtil.ConvertHT_2_ObjectArray(seriesObservationInfo, vals, ids)
    End Sub


    ' REQUIRES ID TO HAVE FOUR DOTS IN IT
    ' we are parsing an id like ncdc:gsom.FIPS:CA001.snow.19780101.20130101
    '                           locationID:datatypeID.datasetID.fromtime.totime
    Public Function ParseObjectId(vObjectId As String, ByRef errorMsg As String) As NOAAObjectIdentifier
        ' Splits a series name into station, location, datatype, dataset and dates. It returns
        ' Nothing with errorMsg set when a required part is missing or "*" appears outside the
        ' first dot-separated part.
        Dim vReturnObj As New NOAAObjectIdentifier

        Dim stationId As String = ""
        Dim locationId As String = ""
        Dim datatypeId As String = ""
        Dim datasetId As String = ""
        Dim fromTime As String = ""
        Dim toTime As String = ""


        ' Determine the regexes that match each part (use sections?) of the id 
        ' example id: ncdc:gsom.fips:CA.snow.20140101.20141231
        '             locationID:datatypeID.datasetID.fromtime.totime
        ' break up the identifier on the period
        '     Exception to above:  ncdc:...., for the odd exceptional year dataset Ocean Heat Content Anomalies 
        ' split along the period
        Const WILDCARD As String = "*"

        Dim vParts = vObjectId.Split("."c)

        'if there is a wildcard in the series id 

        For i As Integer = 1 To vParts.Count - 1
            ' The loop starts at 1, so only the first segment, the station, may contain "*".
            If vParts(i).Contains(WILDCARD) Then
                errorMsg = "Wild card * Is Not allowed For: " & vParts(i)
                Return Nothing
            End If
        Next

        Dim stationPattern = New Regex("[a-zA-Z\*]*:[a-zA-Z0-9\*]*")
        Dim stationMatch As Match = stationPattern.Match(vObjectId)
        ' this part is required
        If stationMatch.Success Then
            stationId = stationMatch.Value
        Else
            errorMsg = "Valid Station Id is required."
            Return Nothing
        End If

        Dim locationPattern = New Regex("\b(fips|FIPS|city|ZIP|zip|huc|HUC|clim|CLIM|CITY):[a-zA-Z0-9]*")
        Dim locationMatch As Match = locationPattern.Match(vObjectId)
        ' this part is optional
        If locationMatch.Success Then
            locationId = locationMatch.Value
        End If
        ' A wildcard station needs a location part to narrow the station query.
        If (vParts(0).Contains(WILDCARD)) AndAlso locationId.Length = 0 Then
            errorMsg = "When wildcard (*) is used for Station Id then a Location Id is required (i.e. noaa::ghcnd:ca001206197.snow.gsom.fips:02.20090101)"
            Return Nothing
        End If

        ' Worked example: in GHCND:ABC123.PRCP.GHCND.20140101.20141231 the matches are ".PRCP.",
        ' "GHCND." and a lone ".", so datatype is PRCP and dataset is GHCND.
        Dim typePattern = New Regex("\.[a-zA-Z]*-[a-zA-Z]*-[a-zA-Z]*|\.[a-zA-Z]*\.|[a-zA-Z_]*\.")
        Dim dtypeMatch As Match = typePattern.Match(vObjectId)


        ' this part is required
        Dim vAList As New List(Of String)
        While dtypeMatch.Success
            If Not dtypeMatch.Value.Equals(".") Then
                vAList.Add(dtypeMatch.Value)
            End If
            dtypeMatch = dtypeMatch.NextMatch()
        End While

        If vAList.Count = 2 Then
            datatypeId = vAList.Item(0).Replace(".", "")
            datasetId = vAList.Item(1).Replace(".", "")

        ElseIf vAList.Count > 2 Then
            datatypeId = vAList.Item(1).Replace(".", "")
            datasetId = vAList.Item(2).Replace(".", "")
        Else
            errorMsg = "Both DatasetId and DataType are required in the series name"
            Return Nothing
        End If

        ' The first eight-digit group with a dot on both sides is the start date. The group at the
        ' very end of the name is the end date.
        Dim startPattern = New Regex("\.[0-9]{8}\.")
        Dim startMatch As Match = startPattern.Match(vObjectId)
        ' this part is optional
        Dim vStartDate = ""
        If startMatch.Success Then
            vStartDate = startMatch.Value.Replace(".", "")
        End If

        Dim endPattern = New Regex("[0-9]{8}$")
        Dim endMatch As Match = endPattern.Match(vObjectId)
        ' this part is optional
        Dim vEndDate = ""
        If endMatch.Success Then
            vEndDate = endMatch.Value
        End If

        If vStartDate.Length > 0 AndAlso (vEndDate.Length > 0) Then
            fromTime = vStartDate
            toTime = vEndDate

        ElseIf (vEndDate.Length > 0) AndAlso (vStartDate.Length = 0) Then
            fromTime = vEndDate
        End If


        vReturnObj.stationID = stationId
        vReturnObj.locationID = locationId
        vReturnObj.datatypeID = datatypeId
        vReturnObj.datasetID = datasetId
        vReturnObj.fromTime = fromTime
        vReturnObj.toTime = toTime

        Return vReturnObj
    End Function

End Class
