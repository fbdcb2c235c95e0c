Public Class CensusTests

    <Fact>
    Public Sub ReadSeriesGivesNAForTheMonthTheServiceLacks()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing, err As String = ""
        ' The ID names the dataset, then after ___ the variable, then each __KEY=VALUE predicate.
        Assert.True(NewCensus().ReadSeries("resconst___cell_value__CATEGORY_CODE=STARTS__DATA_TYPE_CODE=TOTAL", attr, vals, ids, err))
        ' Twelve periods come back although the service lacks June, so a missing month is filled
        ' in rather than dropped.
        Assert.Equal(12, ids.Length)
        Assert.Equal("2019M06", ids(5))
        ' Index 5 is the sixth month, 2019M06, and its value is NaN, while its neighbours keep
        ' their numbers.
        Assert.True(Double.IsNaN(vals(5)))
        Assert.Equal(1215.0, vals(4))
        Assert.Equal(1236.0, vals(11))
        Assert.Equal("M", Attributes(attr)("freq"))
    End Sub

    <Fact>
    Public Sub ReadSeriesAttributesDescribesACountySeries()
        Dim attr As Object = Nothing, err As String = ""
        Assert.True(NewCensus().ReadSeriesAttributes("charage___POP__STATE=06__COUNTY=001__AGEGROUP=1", attr, err))
        Dim table = Attributes(attr)
        Assert.Equal("Total Population", table("description"))
        Assert.Equal("06", table("STATE"))
        ' A series with no time dimension reads as frequency u, unlike the M of the monthly series
        ' above.
        Assert.Equal("u", table("freq"))
        Assert.Equal("2019", table("Dataset Vintage"))
        ' A variable document that cannot be had adds no attributes.
        Dim parser As jsonResponseReader = NewCensus().mPrefs.parser
        Dim extra As New Hashtable
        parser.GetAdditionalVarAttributes(BaseURL() & "/census/data/2019/pep/charage", "NOPE", extra)
        Assert.Empty(extra)
        ' A geography list whose Default Geography comes first still selects the levels of the id.
        Dim own As StandIn.ServiceStandIn = StartStandIn()
        Try
            Dim mgr As CensusDatabaseMgr = NewCensus()
            mgr.mPrefs.ServerURL = own.BaseURL & "/census"
            clsDownloadCache.AddFile(own.BaseURL & "/census/data/2019/pep/charage/geography.json?key=" & CensusKey,
                                     "{""fips"":[{""name"":""state"",""geoLevelDisplay"":""040""},{""name"":""county"",""geoLevelDisplay"":""050"",""requires"":[""state""]}," &
                                     "{""default"":[{""geoLevelId"":""000""}],""isDefault"":""true""}]}", "application/json")
            Assert.True(mgr.ReadSeriesAttributes("charage___POP__STATE=06__COUNTY=001__AGEGROUP=1", attr, err))
            Assert.Equal(1, Attributes(attr)("end"))
        Finally
            own.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SearchSeriesByAttributesMatchesTheWildCard()
        Dim err As String = ""
        Dim found As Hashtable = NewCensus().SearchSeriesByAttributes("resconst___c*", err)
        ' Keys come back lower-cased, and only the two variables starting with c match.
        Assert.Equal({"resconst___category_code", "resconst___cell_value"}, found.Keys.Cast(Of String).OrderBy(Function(k) k))
        ' An upper-case pattern finds the same two, so the match ignores case.
        Assert.Equal(2, NewCensus().SearchSeriesByAttributes("RESCONST___C*", err).Count)
        ' A wild card in the dataset name is refused, with no error box.
        Dim errorBox As UiDriver = New UiDriver().Step("error box", AddressOf UiDriver.CloseMessageBox)
        Assert.Empty(NewCensus().SearchSeriesByAttributes("res*___cell_value", err))
        ' No step was taken, so no message box was shown, and the reason is returned in err
        ' instead.
        Assert.Equal(0, errorBox.StepsTaken())
        Assert.Contains("Dataset", err)
        ' Without a * nothing is searched.
        Assert.Empty(NewCensus().SearchSeriesByAttributes("resconst___cell_value", err))
    End Sub

    <Fact>
    Public Sub KeyDialogStaysOpenOnABlankKey()
        ' An empty key makes the read open the key dialog, frmPreferences, before any request is
        ' sent.
        Dim mgr As CensusDatabaseMgr = NewCensus("")
        Dim driver As New UiDriver()
        driver.Step("blank key", Function()
                                     Dim frm = UiDriver.Shown(Of frmPreferences)()
                                     If frm Is Nothing Then Return False
                                     UiDriver.Ctl(Of TextBox)(frm, "ApiKeyTextBox").Text = "   "
                                     UiDriver.Click(frm, "OKButton")
                                     Return True
                                 End Function).
               Step("its message", AddressOf UiDriver.CloseMessageBox).
               Step("dialog still open", Function()
                                             Dim frm = UiDriver.Shown(Of frmPreferences)()
                                             If frm Is Nothing Then Return False
                                             ' DialogResult still None means OK on a blank key
                                             ' left the dialog open after its message.
                                             Assert.Equal(DialogResult.None, frm.DialogResult)
                                             UiDriver.Ctl(Of TextBox)(frm, "ApiKeyTextBox").Text = " " & CensusKey & " "
                                             UiDriver.Click(frm, "OKButton")
                                             Return True
                                         End Function)
        Dim attr As Object = Nothing, err As String = ""
        Assert.True(mgr.ReadSeriesAttributes("resconst___cell_value__CATEGORY_CODE=STARTS__DATA_TYPE_CODE=TOTAL", attr, err))
        driver.AssertDone()
        ' The key was typed with spaces around it but is stored without them.
        Assert.Equal(CensusKey, mgr.mPrefs.APIKey)
    End Sub

    <Fact>
    Public Sub RefusedKeyPageIsShownInTheHtmlErrorDialog()
        Dim parser As jsonResponseReader = NewCensus("refused-key").mPrefs.parser
        Dim err As String = ""
        Dim reply As String = parser.DownloadData(Nothing, BaseURL() & "/census/data.json?key=refused-key", err)
        Dim seen As Boolean = False
        ' The driver is set up only after the download, so the HTML dialog is expected from the
        ' parse, not from the download.
        Dim driver As New UiDriver()
        driver.Step("html error", Function()
                                      Dim frm = UiDriver.Shown(Of frmHTMLError)()
                                      If frm Is Nothing Then Return False
                                      seen = True
                                      frm.Close()
                                      Return True
                                  End Function)
        ' Parsing the HTML page gives no datasets and opens frmHTMLError instead.
        Assert.Empty(parser.ParseDataSetsResponse(reply))
        driver.AssertDone()
        Assert.True(seen)
    End Sub

    <Fact>
    Public Sub RepliesAreAnsweredFromTheCacheOnceTheServiceHasGone()
        Dim own As StandIn.ServiceStandIn = StartStandIn()
        Dim parser As jsonResponseReader = NewCensus().mPrefs.parser
        Dim url As String = own.BaseURL & "/census/data/2019/pep/charage/variables.json?key=" & CensusKey
        Dim err As String = ""
        Dim first As String = parser.DownloadData(Nothing, url, err)
        own.Stop()
        Assert.Contains("Total Population", first)
        Assert.Equal(first, parser.DownloadData(Nothing, url, err))
        Assert.Equal("", err)
        ' A URL not asked before has no answer now.
        parser.DownloadData(Nothing, own.BaseURL & "/census/data.json?key=" & CensusKey, err)
        Assert.NotEqual("", err)
    End Sub

    <Fact>
    Public Sub WaitDialogCancelEndsADownloadThatHangs()
        Dim silent As TcpListener = SilentListener()
        Try
            Dim driver As UiDriver = New UiDriver().Step("cancel", AddressOf UiDriver.CancelWait)
            Dim err As String = ""
            Dim url As String = URLOf(silent) & "/data.json"
            ' The cancelled download returns "User cancelled" and puts the same text in err.
            Assert.Equal("User cancelled", NewCensus().mPrefs.parser.DownloadData(Nothing, url, err))
            driver.AssertDone()
            Assert.Equal("User cancelled", err)
            ' The NOAA twin shows the dialog without a parent while frmMain is shown.
            frmMain.sbDisplayed = True
            driver = New UiDriver().Step("cancel NOAA", AddressOf UiDriver.CancelWait)
            ' The changed URL has never been cached, so the check below shows that a cancelled
            ' download stores nothing.
            url &= "?noaa"
            Assert.Equal("User cancelled", NewNoaa().parser.DownloadData(Nothing, url, err))
            driver.AssertDone()
            Assert.Equal("User cancelled", err)
            Assert.False(clsDownloadCache.GetContent(url, ""))
        Finally
            frmMain.sbDisplayed = False
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GeoSettingsGiveTheNameFieldsOfADataset()
        Dim config As Hashtable = ReadJsonGeoConfig()
        ' The settings are keyed by the dataset path, here pep/charage.
        Dim dsObj As dsGeoObject = config("pep/charage")
        Assert.Equal("GEONAME", dsObj.geoInfoHT("Default"))
        ' Only one geography attribute is set for this dataset, and Single fails if there are
        ' more.
        Assert.Equal("county", dsObj.geoAttrs.Single().name)
        Assert.Equal("CTYNAME", dsObj.geoAttrs.Single().useName)
    End Sub

    <Fact>
    Public Sub DataResponseKeepsEveryRecord()
        Dim parser As jsonResponseReader = NewCensus().mPrefs.parser
        ' The header row names the columns; each of the three data rows gives one entry for the
        ' POP column.
        Dim data As SortedList = parser.ParseDataResponse("[[""POP"",""state""],[""5"",""06""],[""6"",""41""],[""7"",""53""]]", "POP", False)
        Assert.Equal({"5", "6", "7"}, data.Values.Cast(Of String))
    End Sub

    <Fact>
    Public Sub RefusedIdsAndFailedDownloadsReadAsFalseWithTheReason()
        Dim mgr As CensusDatabaseMgr = NewCensus()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing, err As String = ""
        ' A wild card in the dataset name is refused before any request is made.
        Assert.False(mgr.ReadSeries("res*___cell_value", attr, vals, ids, err))
        Assert.Contains("Dataset", err)
        ' A predicate given as * is refused, and the reason mentions "required".
        Assert.False(mgr.ReadSeries("resconst___cell_value__CATEGORY_CODE=*", attr, vals, ids, err))
        Assert.Contains("required", err)
        ' An unknown variable is named in the reason.
        Assert.False(mgr.ReadSeries("resconst___NOPE__CATEGORY_CODE=STARTS", attr, vals, ids, err))
        Assert.Contains("NOPE", err)
        ' The service refuses the data request: its error is not read as data.
        Dim errorBox As UiDriver = New UiDriver().Step("error box", AddressOf UiDriver.CloseMessageBox)
        err = ""
        Assert.False(mgr.ReadSeries("charage___POP__STATE=06__NOPE=1", attr, vals, ids, err))
        Assert.Equal(0, errorBox.StepsTaken())
        Assert.NotEqual("", err)
        ' The catalog cannot be had: its error is shown, and the read fails.
        Dim closed As TcpListener = SilentListener()
        mgr.mPrefs.ServerURL = URLOf(closed)
        ' The listener is stopped before the read, so the catalog request fails to connect.
        closed.Stop()
        errorBox = New UiDriver().Step("catalog error box", AddressOf UiDriver.CloseMessageBox)
        ' This time the error box is expected, and its reason mentions the catalog.
        Assert.False(mgr.ReadSeries("charage___POP__STATE=06", attr, vals, ids, err))
        errorBox.AssertDone()
        Assert.Contains("catalog", err)
    End Sub

    <Fact>
    Public Sub QuarterlyDataEndAtTheirLastQuarter()
        Dim data As New SortedList From {{"2019Q2", "5"}, {"2020Q3", "7"}}
        Dim filled As Dictionary(Of String, String) = NewCensus().mPrefs.parser.AddMissingData("Q", data)
        ' From 2019Q2 to 2020Q3 the four missing quarters are added, six in all, and the list ends
        ' at the last quarter given rather than at the year's end.
        Assert.Equal({"2019Q2", "2019Q3", "2019Q4", "2020Q1", "2020Q2", "2020Q3"}, filled.Keys)
        Assert.Equal("7", filled("2020Q3"))
    End Sub

End Class
