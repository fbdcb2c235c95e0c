Imports CensusDatabaseMgr

''' <summary>
''' Drives the Census browse wizard through its chain of modal step forms with UiDriver, and builds
''' single steps directly to test their id, filter and geography logic.
''' </summary>
Public Class WizardTests

    ''' <summary>
    ''' The shown step of that type once its list has items, and not the form given.
    ''' </summary>
    Private Shared Function StepWithList(Of T As Form)(listName As String, Optional notThis As Form = Nothing) As T
        ' Returning Nothing makes the calling step retry on the next tick.
        Dim frm As T = UiDriver.Shown(Of T)()
        ' A list that is still empty means the step is still loading, and notThis tells apart two
        ' steps of the same form type.
        If frm Is Nothing OrElse frm Is notThis OrElse UiDriver.Ctl(Of CheckedListBox)(frm, listName).Items.Count = 0 Then Return Nothing
        Return frm
    End Function

    ''' <summary>
    ''' Builds a step that waits for the variables list, ticks the items that start with name, and
    ''' moves on.
    ''' </summary>
    Private Shared Function PickVariable(name As String) As Func(Of Boolean)
        Return Function()
                   Dim frm = StepWithList(Of frmPickVariables)("VariablesCLB")
                   If frm Is Nothing Then Return False
                   UiDriver.Tick(UiDriver.Ctl(Of CheckedListBox)(frm, "VariablesCLB"), name)
                   UiDriver.Click(frm, "cmdNext")
                   Return True
               End Function
    End Function

    ''' <summary>
    ''' Accepts the series step as shown once its list has filled; what it holds becomes the result
    ''' of BrowseSeries.
    ''' </summary>
    Private Shared Function FinishSeries() As Boolean
        Dim frm = StepWithList(Of frmPickSeries)("SeriesCLB")
        If frm Is Nothing Then Return False
        UiDriver.Click(frm, "cmdNext")
        Return True
    End Function

    ''' <summary>
    ''' Reads a series by id, fails the test if the read fails, and returns only the values.
    ''' </summary>
    Private Shared Function ReadValues(mgr As CensusDatabaseMgr, id As String) As Object
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing, err As String = ""
        Assert.True(mgr.ReadSeries(id, attr, vals, ids, err))
        Return vals
    End Function

    <Fact>
    Public Sub BrowsePicksATimeSeries()
        Dim mgr As CensusDatabaseMgr = NewCensus()
        Dim firstValues As Form = Nothing
        Dim secondValues As Form = Nothing
        Dim secondTicks As Integer = 0
        Dim driver As New UiDriver()
        driver.Step("datasets", Function()
                                    Dim frm = UiDriver.Shown(Of frmPickDataset)()
                                    If frm Is Nothing Then Return False
                                    Dim grid = UiDriver.Ctl(Of DataGridView)(frm, "DataSetsGridView")
                                    ' An empty grid means the dataset catalog has not arrived yet.
                                    If grid.RowCount = 0 Then Return False
                                    ' Time series only at first; both datasets once unticked; the
                                    ' filter text narrows them again.
                                    Assert.Equal(1, grid.RowCount)
                                    Dim timeSeriesOnly = UiDriver.Ctl(Of CheckBox)(frm, "TimeSeriesOnlyCB")
                                    ' Unticking refilters at once, since the row count is checked
                                    ' on the very next line.
                                    timeSeriesOnly.Checked = False
                                    Assert.Equal(2, grid.RowCount)
                                    UiDriver.Ctl(Of TextBox)(frm, "FilterTB").Text = "Population"
                                    ' The Apply click is posted, so its result is checked in the
                                    ' next step.
                                    UiDriver.Click(frm, "ApplyFilter")
                                    Return True
                                End Function).
               Step("filtered", Function()
                                    Dim frm = UiDriver.Shown(Of frmPickDataset)()
                                    Dim grid = UiDriver.Ctl(Of DataGridView)(frm, "DataSetsGridView")
                                    ' The step retries until the text filter has cut the grid to
                                    ' one row.
                                    If grid.RowCount <> 1 Then Return False
                                    Assert.Equal("charage", grid.Item(0, 0).Value)
                                    UiDriver.Ctl(Of TextBox)(frm, "FilterTB").Text = ""
                                    UiDriver.Ctl(Of CheckBox)(frm, "TimeSeriesOnlyCB").Checked = True
                                    ' Clearing the text and ticking the box again filters at once,
                                    ' leaving only the time-series dataset.
                                    Assert.Equal("resconst", grid.Item(0, 0).Value)
                                    grid.Rows(0).Selected = True
                                    UiDriver.Click(frm, "btnNext")
                                    Return True
                                End Function).
               Step("variables", PickVariable("cell_value")).
               Step("first required values", Function()
                                                 ' The first form is kept so that later steps can
                                                 ' check which instance is shown.
                                                 firstValues = StepWithList(Of frmPickRequiredValues)("RequiredOptionsCLB")
                                                 If firstValues Is Nothing Then Return False
                                                 UiDriver.Tick(UiDriver.Ctl(Of CheckedListBox)(firstValues, "RequiredOptionsCLB"), "STARTS", "TOTAL")
                                                 UiDriver.Click(firstValues, "cmdNext")
                                                 Return True
                                             End Function).
               Step("second required values, then back", Function()
                                                            ' The second required-values form has the same type
                                                            ' as the first, so the first is excluded by
                                                            ' instance.
                                                            secondValues = StepWithList(Of frmPickRequiredValues)("RequiredOptionsCLB", firstValues)
                                                            If secondValues Is Nothing Then Return False
                                                            Dim list = UiDriver.Ctl(Of CheckedListBox)(secondValues, "RequiredOptionsCLB")
                                                            UiDriver.Tick(list, "STARTS", "TOTAL")
                                                            ' The number of ticked items is kept to compare
                                                            ' after going back and forward.
                                                            secondTicks = list.CheckedItems.Count
                                                            UiDriver.Click(secondValues, "cmdBack")
                                                            Return True
                                                        End Function).
               Step("first again, same choices", Function()
                                                     ' Back must show the first form instance again, not
                                                     ' a new one.
                                                     If UiDriver.Shown(Of frmPickRequiredValues)() IsNot firstValues Then Return False
                                                     UiDriver.Click(firstValues, "cmdNext")
                                                     Return True
                                                 End Function).
               Step("second again, ticks kept", Function()
                                                    Dim frm = StepWithList(Of frmPickRequiredValues)("RequiredOptionsCLB", firstValues)
                                                    If frm Is Nothing Then Return False
                                                    ' Going Next again reuses the second form rather
                                                    ' than building a new one, so its ticks are kept.
                                                    Assert.Same(secondValues, frm)
                                                    Assert.Equal(secondTicks, UiDriver.Ctl(Of CheckedListBox)(frm, "RequiredOptionsCLB").CheckedItems.Count)
                                                    UiDriver.Click(frm, "cmdNext")
                                                    Return True
                                                End Function).
               Step("series", AddressOf FinishSeries)
        ' BrowseSeries blocks in the modal loops of the steps while the timer plays them, and
        ' returns the ids that were chosen.
        Dim ids() As String = mgr.BrowseSeries()
        driver.AssertDone()
        ' One dataset, one variable and one value for each required option gives exactly one
        ' series.
        Dim id As String = ids.Single()
        ' An id is the dataset, three underscores, the variable, then two underscores before each
        ' KEY=VALUE pair.
        Assert.StartsWith("resconst___cell_value__", id)
        Assert.Contains("__CATEGORY_CODE=STARTS", id)
        Assert.Contains("__DATA_TYPE_CODE=TOTAL", id)
        Dim vals As Object = ReadValues(mgr, id)
        ' Reading the id gives 12 values, and a gap in the data reads back as NaN.
        Assert.Equal(12, vals.Length)
        Assert.True(Double.IsNaN(vals(5)))
        ' Browsing alone leaves the main-window flag off.
        Assert.False(frmMain.sbDisplayed)
    End Sub

    <Fact>
    Public Sub BrowsePicksCountiesThroughTheirStatesAndBack()
        Dim mgr As CensusDatabaseMgr = NewCensus()
        Dim states As FrmPickGeo = Nothing
        Dim counties As FrmPickGeo = Nothing
        Dim driver As New UiDriver()
        driver.Step("datasets", Function()
                                    Dim frm = UiDriver.Shown(Of frmPickDataset)()
                                    If frm Is Nothing Then Return False
                                    Dim grid = UiDriver.Ctl(Of DataGridView)(frm, "DataSetsGridView")
                                    If grid.RowCount = 0 Then Return False
                                    ' charage appears only once the time-series-only box is
                                    ' cleared.
                                    UiDriver.Ctl(Of CheckBox)(frm, "TimeSeriesOnlyCB").Checked = False
                                    grid.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.Cells(0).Value = "charage").Selected = True
                                    UiDriver.Click(frm, "btnNext")
                                    Return True
                                End Function).
               Step("variables", PickVariable("POP")).
               Step("geography level", Function()
                                           ' The geography form for states is kept to check later
                                           ' that back returns to it.
                                           states = UiDriver.Shown(Of FrmPickGeo)()
                                           If states Is Nothing Then Return False
                                           Dim levels = UiDriver.Ctl(Of ComboBox)(states, "GeoLevelCB")
                                           ' The step retries until the levels have loaded.
                                           If levels.Items.Count = 0 Then Return False
                                           Assert.Equal({"us", "state", "county", "tract"}, levels.Items.Cast(Of String))
                                           ' Changing the level may open a wait dialog, so the
                                           ' change is posted.
                                           UiDriver.Post(states, Sub() levels.SelectedItem = "county")
                                           Return True
                                       End Function).
               Step("states", Function()
                                  ' The step waits until some geography form is shown whose units
                                  ' list has filled.
                                  If StepWithList(Of FrmPickGeo)("GeoUnitsCLB") Is Nothing Then Return False
                                  Dim list = UiDriver.Ctl(Of CheckedListBox)(states, "GeoUnitsCLB")
                                  ' State labels show the name followed by the key in parentheses.
                                  Assert.Equal({"California (state=06)", "Oregon (state=41)"}, list.Items.Cast(Of String))
                                  UiDriver.Tick(list, "California", "Oregon")
                                  UiDriver.Click(states, "cmdNext")
                                  Return True
                              End Function).
               Step("counties, then back", Function()
                                               ' The county step is a second FrmPickGeo, told apart
                                               ' from the states form by instance.
                                               counties = StepWithList(Of FrmPickGeo)("GeoUnitsCLB", states)
                                               If counties Is Nothing Then Return False
                                               ' The four counties come from the two ticked states
                                               ' together.
                                               Assert.Equal(4, UiDriver.Ctl(Of CheckedListBox)(counties, "GeoUnitsCLB").Items.Count)
                                               UiDriver.Click(counties, "cmdBack")
                                               Return True
                                           End Function).
               Step("states again", Function()
                                        ' Back shows the same states form with both ticks kept.
                                        If UiDriver.Shown(Of FrmPickGeo)() IsNot states Then Return False
                                        Assert.Equal(2, UiDriver.Ctl(Of CheckedListBox)(states, "GeoUnitsCLB").CheckedItems.Count)
                                        UiDriver.Click(states, "cmdNext")
                                        Return True
                                    End Function).
               Step("counties again", Function()
                                          Dim frm = StepWithList(Of FrmPickGeo)("GeoUnitsCLB", states)
                                          ' Unlike the required-values steps, going Next again
                                          ' builds a new county form, so the old instance means
                                          ' keep waiting.
                                          If frm Is Nothing OrElse frm Is counties Then Return False
                                          ' Alameda and Baker are the counties numbered 001 in
                                          ' states 06 and 41, as the ids below show.
                                          UiDriver.Tick(UiDriver.Ctl(Of CheckedListBox)(frm, "GeoUnitsCLB"), "Alameda", "Baker")
                                          UiDriver.Click(frm, "cmdNext")
                                          Return True
                                      End Function).
               Step("age groups", Function()
                                      Dim frm = StepWithList(Of frmPickRequiredValues)("RequiredOptionsCLB")
                                      If frm Is Nothing Then Return False
                                      ' Only the age group whose text starts with 1 is ticked.
                                      UiDriver.Tick(UiDriver.Ctl(Of CheckedListBox)(frm, "RequiredOptionsCLB"), "1")
                                      UiDriver.Click(frm, "cmdNext")
                                      Return True
                                  End Function).
               Step("series", AddressOf FinishSeries)
        Dim ids() As String = mgr.BrowseSeries()
        driver.AssertDone()
        ' Two counties times one age group gives two ids, with the keys in upper case.
        Assert.Equal({"charage___POP__STATE=06__COUNTY=001__AGEGROUP=1", "charage___POP__STATE=41__COUNTY=001__AGEGROUP=1"}, ids.OrderBy(Function(i) i))
        ' The smaller id is the California county, so each id reads back its own values.
        Assert.Equal(100279.0, ReadValues(mgr, ids.Min())(0))
        Assert.Equal(967.0, ReadValues(mgr, ids.Max())(0))
    End Sub

    <Fact>
    Public Sub ClosingAStepEndsTheBrowseWithNothing()
        ' The catalog request hangs and is cancelled; the filters then have no table to filter.
        Dim silent As TcpListener = SilentListener()
        Dim mgr As CensusDatabaseMgr = NewCensus()
        ' The catalog request goes to a listener that never answers, so a wait dialog appears.
        mgr.mPrefs.ServerURL = URLOf(silent)
        Dim driver As New UiDriver()
        ' CancelWait returns False until the wait dialog is shown, so the step retries until then.
        driver.Step("cancel the catalog", AddressOf UiDriver.CancelWait).
               Step("filters, then close datasets", Function()
                                                        Dim frm = UiDriver.Shown(Of frmPickDataset)()
                                                        If frm Is Nothing Then Return False
                                                        Dim timeSeriesOnly = UiDriver.Ctl(Of CheckBox)(frm, "TimeSeriesOnlyCB")
                                                        ' Toggling the box filters with no catalog table
                                                        ' loaded.
                                                        timeSeriesOnly.Checked = Not timeSeriesOnly.Checked
                                                        ' The click is made directly rather than posted, so
                                                        ' any exception from filtering surfaces in this step
                                                        ' and is recorded as a failure.
                                                        UiDriver.Ctl(Of Button)(frm, "ApplyFilter").PerformClick()
                                                        ' Closing a step is posted, and it ends the browse.
                                                        UiDriver.Post(frm, AddressOf frm.Close)
                                                        Return True
                                                    End Function)
        Try
            ' A closed step makes BrowseSeries return Nothing rather than an empty array.
            Assert.Null(mgr.BrowseSeries())
            driver.AssertDone()
        Finally
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub RequiredValuesOfATractAreFilteredFromTheWholeList()
        Dim mgr As CensusDatabaseMgr = NewCensus()
        Dim dsInfo As New jsonResponseReader.datasetObject With {.accessURl = BaseURL() & "/census/data/2019/pep/charage", .title = "charage"}
        ' The step is built alone, with a single tract-level geography and AGEGROUP as its one
        ' required option.
        Dim frm As New frmPickRequiredValues(New frmMain(mgr.mPrefs), mgr.mPrefs, dsInfo, New List(Of String) From {"AGEGROUP"},
                                             New Hashtable From {{"POP", Nothing}}, New Hashtable,
                                             New List(Of String) From {"state=06__county=001__tract=400100"}, New Hashtable,
                                             New Hashtable, "", 3, New Hashtable, New Hashtable, 0)
        Dim driver As New UiDriver()
        driver.Step("filter twice", Function()
                                        If StepWithList(Of frmPickRequiredValues)("RequiredOptionsCLB") Is Nothing Then Return False
                                        Dim list = UiDriver.Ctl(Of CheckedListBox)(frm, "RequiredOptionsCLB")
                                        ' Before any filter, the list holds every option.
                                        Assert.Equal({"0", "1"}, list.Items.Cast(Of String))
                                        ' Filtering to 0 and then to 1 still finds 1, so each
                                        ' filter starts from the whole list, not from the last
                                        ' result.
                                        For Each value As String In {"0", "1"}
                                            UiDriver.Ctl(Of TextBox)(frm, "FindTextBox").Text = value
                                            UiDriver.Ctl(Of Button)(frm, "btnFilter").PerformClick()
                                            Assert.Equal({value}, list.Items.Cast(Of String))
                                        Next
                                        ' The posted Close ends the ShowDialog call below.
                                        UiDriver.Post(frm, AddressOf frm.Close)
                                        Return True
                                    End Function)
        ' ShowDialog runs a modal loop in which the driver's timer ticks.
        frm.ShowDialog()
        driver.AssertDone()
    End Sub

    ''' <summary>
    ''' Builds the series step alone, with charage, the variable POP and the given geographies and
    ''' required picks, so that its ids can be built without the wizard.
    ''' </summary>
    Private Shared Function NewSeriesStep(geoList As List(Of String), requiredSelections As Hashtable) As frmPickSeries
        Dim mgr As CensusDatabaseMgr = NewCensus()
        Dim dsInfo As New jsonResponseReader.datasetObject With {.identifier = "charage"}
        Dim variables As New Hashtable From {{"POP", Nothing}}
        Return New frmPickSeries(New frmMain(mgr.mPrefs), mgr.mPrefs, dsInfo, variables, New Hashtable, New List(Of String),
                                 geoList, String.Join(",", geoList), requiredSelections, New Hashtable, 0, New Hashtable, 0)
    End Function

    <Fact>
    Public Sub SeriesIdsCombineEveryPickAndReadBack()
        Dim geoList As New List(Of String) From {"state=06__county=001", "state=41__county=003"}
        Dim required As New Hashtable From {{"agegroup", New List(Of String) From {"0", "1"}}}
        ' Two geographies times two age groups give four ids.
        Dim ids As List(Of String) = NewSeriesStep(geoList, required).BuildSeriesIds()
        Assert.Equal(4, ids.Count)
        ' Both the lower-case geography keys and the lower-case agegroup key come out in upper
        ' case.
        Assert.Contains("charage___POP__STATE=41__COUNTY=003__AGEGROUP=0", ids)

        Dim parser As jsonResponseReader = NewCensus().mPrefs.parser
        Dim dataset As String = "", variable As String = "", parameters As String = "", err As String = ""
        ' The id is split back into its dataset, its variable and its pairs, in the order they
        ' were written.
        Dim pairs = parser.BuildParamsListForObject(ids(0), dataset, variable, parameters, err)
        Assert.Equal("charage", dataset)
        Assert.Equal("POP", variable)
        Assert.Equal({"STATE", "COUNTY", "AGEGROUP"}, pairs.Select(Function(p) p.Key))
    End Sub

    <Fact>
    Public Sub GeographyLabelsBecomeTheGeographyListAndForPredicate()
        Dim mgr As CensusDatabaseMgr = NewCensus()
        Dim labels As New List(Of String) From {"CTYNAME"}
        ' labels goes in holding the name column and comes back holding only the unit labels.
        mgr.mPrefs.parser.GetGeographies(BaseURL() & "/census/data/2019/pep/charage", New List(Of String),
                                         New List(Of String) From {"state:06"}, "&for=county:*", "county", labels)
        ' Each label is the unit name with its geography keys in parentheses.
        Assert.Equal({"Alameda County (state=06,county=001)", "Alpine County (state=06,county=003)"}, labels.OrderBy(Function(l) l))

        ' The form is built for the county level beneath California, with no catalog and no
        ' wizard.
        Dim frm As New FrmPickGeo(New frmMain(mgr.mPrefs), mgr.mPrefs, New jsonResponseReader.datasetObject, New Hashtable,
                                  New Hashtable, New List(Of String), New Hashtable, 2,
                                  New List(Of String) From {"state", "county"}, New List(Of String) From {"state=06"})
        Dim list = UiDriver.Ctl(Of CheckedListBox)(frm, "GeoUnitsCLB")
        For Each label As String In labels
            ' Items are added already ticked, as if the user had picked them.
            list.Items.Add(label, True)
        Next
        ' The ticked labels become keys, with each level written as name=code and the levels
        ' joined by two underscores.
        Dim geoList As List(Of String) = frm.GetGeoList()
        Assert.Equal({"state=06__county=001", "state=06__county=003"}, geoList)
        ' The for predicate keeps only the county codes, joined by commas.
        Assert.Equal("&for=county:001,003", frm.GetForPredicate(geoList))
    End Sub

End Class
