''' <summary>
''' Exercises the NOAA manager and its download jobs against the local service that Services starts
''' on loopback. Each test takes a new manager from NewNoaa, so the server URL and token are already
''' set. Series reads and attribute reads take a dotted id whose parts the tests vary one at a time.
''' The data-type table built by DataTypesOf is passed into the station-data job, which uses it when
''' it builds its rows. The PerformAction test points a job at a listener that never answers, so the
''' progress form stays up until the UiDriver step cancels it.
''' </summary>
Public Class NoaaTests
    ''' <summary>
    ''' The dotted parts are varied by the tests below as station, data type, dataset, location,
    ''' first date and last date.
    ''' </summary>
    Private Const DailyId As String = "GHCND:USW00023174.TMAX.GHCND.FIPS:06.20120101.20141231"

    <Fact>
    Public Sub ReadSeriesJoinsItsYearlyWindowsWithNAInTheGaps()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing, err As String = ""
        ' ReadSeries fills attr, vals and ids through its ByRef arguments and returns True on
        ' success.
        Assert.True(NewNoaa().ReadSeries(DailyId, attr, vals, ids, err))
        ' Three years of days, one window a year; the stand-in has no value on the 13th.
        Assert.Equal(1096, ids.Length)
        ' 1096 days is 366 for leap year 2012 plus 365 each for 2013 and 2014, so index 0 is the
        ' first day asked for.
        Assert.Equal(#1/1/2012#, CDate(ids(0)))
        ' Index 1095 is the last of the 1096 days, so the joined windows neither skip nor repeat a
        ' day.
        Assert.Equal(#12/31/2014#, CDate(ids(1095)))
        Assert.Equal(216.0, vals(0))
        ' Index 12 is 13 January 2012, a day with no value, which is filled with NaN rather than
        ' dropped.
        Assert.True(Double.IsNaN(vals(12)))
        ' One gap on the 13th of each month over 36 months gives 36 NaN values; the cast also
        ' checks that vals is a Double array.
        Assert.Equal(36, CType(vals, Double()).Count(Function(v) Double.IsNaN(v)))
    End Sub

    <Fact>
    Public Sub ReadSeriesAttributesFindsTheFirstAndLastValues()
        Dim attr As Object = Nothing, err As String = ""
        Assert.True(NewNoaa().ReadSeriesAttributes(DailyId, attr, err))
        Dim table = Attributes(attr)
        ' Dates come back as ISO-style text rather than Date values.
        Assert.Equal("2012-01-01T00:00:00", table("start"))
        Assert.Equal("2014-12-31T00:00:00", table("end"))
        ' The count equals the 1096 dates returned by ReadSeries, so gap days are counted too.
        Assert.Equal(1096, table("obs"))
        Assert.Equal("D", table("freq"))
        Assert.Equal("LOS ANGELES INTERNATIONAL AIRPORT, CA US", table("station name").ToString())
        ' A lower-case dataset id, as the search gives it.
        Assert.True(NewNoaa().ReadSeriesAttributes("GHCND:USW00023174.tmax.ghcnd.fips:06.20120101.20141231", attr, err))
        ' The dataset part is matched whatever its case, and its display name is filled in.
        Assert.Equal("Daily Summaries", Attributes(attr)("dataset name"))
        ' No value in the last year asked for: the last value is the last of the whole range.
        Assert.True(NewNoaa().ReadSeriesAttributes("GHCND:USW00023174.TMAX.GHCND.FIPS:06.20120101.20161231", attr, err))
        ' Asking past the data still reports the last day that has a value.
        Assert.Equal("2014-12-31T00:00:00", Attributes(attr)("end"))
        ' A dataset the service does not list.
        Assert.False(NewNoaa().ReadSeriesAttributes("GHCND:USW00023174.TMAX.NOPE.FIPS:06.20120101.20141231", attr, err))
        ' The error names the unknown dataset part.
        Assert.Contains("NOPE", err)
    End Sub

    <Fact>
    Public Sub SearchSeriesByAttributesListsTheStationsOfTheLocation()
        Dim err As String = ""
        ' A * in the station part returns a Hashtable keyed by full ids, with each station filled
        ' in and the rest of the query kept in its own case.
        Dim found As Hashtable = NewNoaa().SearchSeriesByAttributes("*.tmax.ghcnd.fips:06.20120101.20141231", err)
        Assert.Equal({"GHCND:USW00023174.tmax.ghcnd.fips:06.20120101.20141231", "GHCND:USW00093230.tmax.ghcnd.fips:06.20120101.20141231"},
                     found.Keys.Cast(Of String).OrderBy(Function(k) k))
        ' The upper-case form of the same query finds the same two stations.
        Assert.Equal(2, NewNoaa().SearchSeriesByAttributes("*.TMAX.GHCND.FIPS:06.20120101.20141231", err).Count)
        ' A wild card outside the station part is refused.
        Assert.Null(NewNoaa().SearchSeriesByAttributes("GHCND:USW00023174.t*.ghcnd.fips:06.20120101", err))
        ' The call returns Nothing and explains itself in err.
        Assert.StartsWith("Wild card", err)
    End Sub

    <Fact>
    Public Sub StationAndDataSetInfoComeFromTheServerSetting()
        ' A refused token is reported and not kept, so the next call asks again.
        Dim refused As NOAADatabaseMgr = NewNoaa()
        ' The manager's own token is replaced, so only this manager is refused.
        refused.mPrefs.APIKey = "refused-token"
        Dim err As String = ""
        ' A refused request gives an empty reply and a non-empty err instead of an exception.
        Assert.Equal("", refused.parser.DownloadData(Nothing, BaseURL() & "/noaa/stations/GHCND:USW00024229", err))
        Assert.NotEqual("", err)
        ' A new manager carries the accepted token again.
        Dim parser As clsJsonResponseReader = NewNoaa().parser
        Dim station As Hashtable = parser.ReadStationInfo("GHCND:USW00024229")
        Assert.Equal("PORTLAND INTERNATIONAL AIRPORT, OR US", station("name").ToString())
        ' Elevation arrives as a number, with no text to parse.
        Assert.Equal(5.8, CDbl(station("elevation")))
        Dim dataset As Hashtable = parser.ReadDataSetInfo("GSOM")
        Assert.Equal("Global Summary of the Month", dataset("name"))
        Assert.Equal("M", dataset("freq"))
        ' The value is compared as text, not as a number.
        Assert.Equal("10", dataset("yrsPerQuery"))
    End Sub

    <Fact>
    Public Sub LocationDataJobPutsEachReplyUnderItsUrl()
        Dim replies As New Hashtable
        Dim urls As New List(Of String) From {BaseURL() & "/noaa/stations/GHCND:USW00093230", BaseURL() & "/noaa/locationcategories?limit=2"}
        ' The 2 matches the number of urls, just as DataTypesOf passes locations.Length in the
        ' same place.
        Dim job As New jobDownloadLocationData(replies, 2, "Locations", urls, "ST", "California", NoaaToken, NewNoaa().parser)
        ' DownloadTask runs to the end on the test thread before the replies are checked.
        job.DownloadTask(Nothing)
        Assert.Equal("", job.GetErrorMsg())
        Assert.Contains("SOUTH LAKE TAHOE", replies(urls(0)))
        ' The count of 4 matches the four categories parsed in LocationCategoriesAreKeyedByName.
        Assert.Contains("""count"":4", replies(urls(1)))
    End Sub

    ''' <summary>
    ''' Runs a station data-type job over the given location predicates and returns its table keyed
    ''' by data type id, failing the test on any download error.
    ''' </summary>
    Private Shared Function DataTypesOf(ParamArray locations() As String) As Hashtable
        Dim mgr As NOAADatabaseMgr = NewNoaa()
        Dim dataTypes As New Hashtable
        Dim job As New jobDownloadStationDataTypes(dataTypes, locations.Length, "Data types", "ST", mgr.parser, mgr.mPrefs, "GHCND",
                                                   locations.ToList(), NoaaToken)
        job.DownloadTask(Nothing)
        Assert.Equal("", job.GetErrorMsg())
        Return dataTypes
    End Function

    <Fact>
    Public Sub StationDataTypesJobNotesTheLocationsOfEachDataType()
        Dim dataTypes As Hashtable = DataTypesOf("locationid=FIPS:06", "locationid=FIPS:41")
        ' The keys are the union of the data types found in both locations.
        Assert.Equal({"PRCP", "SNOW", "TMAX"}, dataTypes.Keys.Cast(Of String).OrderBy(Function(k) k))
        Dim snow As dataTypeInfo = dataTypes("SNOW")
        Assert.Equal("Snowfall", snow.datatypeName)
        ' The notes list every location where the data type was found, so SNOW shows up in
        ' California only.
        Assert.Equal({"FIPS:06"}, snow.datatypeNotes)
        ' TMAX is found in both locations, so it gets two notes.
        Assert.Equal(2, CType(dataTypes("TMAX"), dataTypeInfo).datatypeNotes.Count)
    End Sub

    <Fact>
    Public Sub StationDataJobGivesARowForEachStationAndDataType()
        Dim mgr As NOAADatabaseMgr = NewNoaa()
        ' Rows are keyed as station id, underscore, data type.
        Dim rows As New Collection
        ' The second url fails, and adds no rows of the first one's reply.
        Dim urls As New List(Of String) From {mgr.mPrefs.ServerURL & "/stations?limit=1000&locationid=FIPS:06&datasetid=GHCND&datatypeid=TMAX&datatypeid=SNOW",
                                              mgr.mPrefs.ServerURL & "/nostations?limit=1000&locationid=FIPS:06&datasetid=GHCND&datatypeid=PRCP"}
        Dim job As New jobDownloadStationData(rows, 2, "Stations", "ST", mgr.parser, mgr.mPrefs, "GHCND",
                                              New List(Of KeyValuePair(Of String, String)), urls, NoaaToken,
                                              DataTypesOf("locationid=FIPS:06"))
        job.DownloadTask(Nothing)
        Assert.NotEqual("", job.GetErrorMsg())
        Assert.Equal(2, rows.Count)
        ' The row keeps the station name and the location it was found under.
        Dim snow As jobDownloadStationData.CollInfo = rows("GHCND:USW00093230_SNOW")
        Assert.Equal("SOUTH LAKE TAHOE AIRPORT, CA US", snow.StationNm)
        Assert.Equal("FIPS:06", snow.LocationID)
        Assert.True(rows.Contains("GHCND:USW00093230_TMAX"))
    End Sub

    <Fact>
    Public Sub PerformActionShowsTheJobWhileTheMainWindowIsShown()
        ' The listener accepts the request but never replies, so the job stays running until it is
        ' cancelled.
        Dim silent As TcpListener = SilentListener()
        ' The flag is shared by every test, and WizardTests checks that it is False, so it is
        ' reset in Finally.
        frmMain.sbDisplayed = True
        Try
            Dim url As String = URLOf(silent) & "/data"
            Dim job As New jobDownloadData(New Hashtable, 1, "Getting results", New List(Of String) From {url}, NoaaToken, NewNoaa().parser)
            Dim driver As New UiDriver()
            ' The step retries until the progress form is shown, then checks its caption and
            ' cancels.
            driver.Step("progress, cancelled", Function()
                                                   Dim frm = UiDriver.Shown(Of FrmJobProgress)()
                                                   If frm Is Nothing Then Return False
                                                   Assert.Equal("Getting results", frm.Text)
                                                   UiDriver.Click(frm, "cmdCancel")
                                                   Return True
                                               End Function)
            ' A cancelled job makes PerformAction return False.
            Assert.False(NewNoaa().parser.PerformAction(job))
            driver.AssertDone()
        Finally
            frmMain.sbDisplayed = False
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub LocationCategoriesAreKeyedByName()
        Dim parser As clsJsonResponseReader = NewNoaa().parser
        Dim err As String = ""
        ' The parsed table maps each category name to its id.
        Dim categories As Hashtable = parser.ParseLocationCategoriesResponse(parser.DownloadData(Nothing, BaseURL() & "/noaa/locationcategories", err))
        Assert.Equal(4, categories.Count)
        Assert.Equal("ST", categories("State"))
        Assert.Equal("ZIP", categories("Zip Code"))
    End Sub

End Class
