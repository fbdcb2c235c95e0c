Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Reads Census API catalog, variable, geography and data documents through a download cache keyed
''' by URL, and turns them into datasets, variables, geography levels and period-keyed series.
''' </summary>
Public Class jsonResponseReader

    '  "c_dataset": [
    '      "pep",
    '      "charage"
    '  ],
    '      "c_geographyLink": "https://api.census.gov/data/2011/pep/charage/geography.html",
    '      "c_variablesLink": 
    '"http://api.census.gov/data/2011/pep/charage/variables.html",
    '"c_vintage": 2011,
    '"description": "Annual Estimates of the Total Resident Population by Single Year of Age, Sex, Race, and Hispanic Origin for the United States
    'and States: 2000 to 2010. For more information visit:http://www.census.gov/popest/data/state/asrh/2010/SC-EST2010-ALLDATA6.html",
    '"distribution": [
    '      {
    '        "accessURL": "http://api.census.gov/data/2011/pep/charage",
    '        "format": "api"
    '      }
    '],
    '      "identifier": "http://api.census.gov/data/2011/pep/charage",
    '      "keyword": [
    '        "Population",
    '        "Estimates"
    '      ],
    '      "license": "http://creativecommons.org/publicdomain/zero/1.0/",
    '      "modified": "2011",
    '      "publisher": {
    '        "@type": "org:Organization",
    '        "name": "U.S. Census Bureau"
    '      },
    '      "title": "Population Estimates Program 2010-2011 PEP Estimates.,
    '  (Annual estimates of the resident population by single year of age,"

    Public Class datasetObject
        ''' <summary>
        ''' Stays empty unless the catalog gives c_vintage as a JSON integer.
        ''' </summary>
        Public c_vintage As String = ""
        Public c_dataset_path As String
        Public c_variables_link As String                     'Dataset specific additional variables descriptions
        Public c_geography_link As String                     'Dataset specific geograhic codes
        Public title As String
        Public description As String
        ''' <summary>
        ''' Holds only the last path segment of the catalog identifier, and is used as the dataset
        ''' key.
        ''' </summary>
        Public identifier As String
        Public accessURl As String
    End Class

    ''' <summary>
    '''  Used to build geography objects
    ''' </summary>
    Public Class fipObject
        Public name As String
        Public prereqList As New List(Of String)
        Public wildcardList As New List(Of String)
        ''' <summary>
        ''' The key of the geography table: 00 is used for us and 000 for the default geography.
        ''' </summary>
        Public geoLevel As String = ""
    End Class

    Public Class variableObject
        Public variableName As String
        Public label As String
        ''' <summary>
        ''' Kept as text; GetRequiredVariablesForUrl counts only required or true.
        ''' </summary>
        Public required As String = ""
        Public concept As String
        Public predicateType As String
        Public predicateOnly As Boolean = False
        ''' <summary>
        ''' Holds only the first entry of a comma-separated attributes list.
        ''' </summary>
        Public attributes As String = ""
        Public selectableGeography As Boolean = False ' name, geoid and geo_tlt are false
    End Class

    ''' <summary>
    ''' Supplies the API key, the server URL and the parser used by GetGeographies.
    ''' </summary>
    Private mPrefs As CensusDatabaseMgr.CensusPrefs


    ''' <summary>
    ''' jsonResponseReader - Handles downloading json datasets from the US Census database.  As json documents are encountered, they are read 
    ''' and stored in a local download cache.  The URL of the json Dataset is the key to cache table.
    ''' 
    ''' Note that the base URL for the dissemination service is always the http://api.census.gov/data
    ''' 
    ''' 1) Discovery service is enabled so that we can enumerate the datasets that the API can provide via the following base url:
    ''' http://api.census.gov/data.json
    ''' 
    ''' 2) A dataset can contain different data series.  To enumerate the data series available in a specifc dataset use:
    ''' base url + /<dataset id>/variables.json
    ''' 
    ''' 3) The descriptions for each of the datseries:
    ''' base url + /<dataset id>/variables/<series id>.json
    ''' 
    ''' 4) The data table containing the data for a specific data series:
    '''  http://api.census.gov/<dataset id>?get=<series id>&in=<geo level id>:<geo level code>&for<entity levd id>:<entity level code>
    ''' </summary>
    ''' <param name="rPrefs"></param>
    Public Sub New(ByRef rPrefs As CensusDatabaseMgr.CensusPrefs)
        mPrefs = rPrefs
    End Sub

    ''' <summary>
    ''' a Census key is required for download dissemination Census data.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetRegistrationKey() As String
        Return mPrefs.APIKey
    End Function

    Public Sub GetGeographies(ByVal accessURl As String,
                               ByRef requiredList As List(Of String),
                               ByRef rInPredicateList As List(Of String),
                               ByVal vForPredicate As String,
                               ByVal vGeoType As String,
                               ByRef rGeoTitleList As List(Of String))


        'api.census.gov/data/2017/pep/population?get=NAME,POP&for=us:*
        Dim jsonDoc As String = ""
        Dim insPredicate As String = ""
        Dim forPredicate As String = ""
        Dim requiredListStr As String = ""
        Dim geotitleListSTr As String = ""

        ' time, year and quarter are skipped when building the required list.
        If (requiredList.Count > 0) Then
            requiredListStr = ","
            Dim bFirstParam As Boolean = False
            If (requiredList.Count > 0) Then
                For Each varName As String In requiredList
                    If Not (varName.Equals("time") OrElse varName.Equals("year") Or varName.Equals("quarter")) Then
                        If bFirstParam Then
                            requiredListStr = requiredListStr & ","
                        End If
                        requiredListStr = requiredListStr & varName
                        bFirstParam = True
                    End If
                Next
            End If
        End If

        ' The geography title fields make up the get list.
        If (rGeoTitleList.Count > 0) Then
            geotitleListSTr = geotitleListSTr & String.Join(",", rGeoTitleList)
        End If

        If rInPredicateList.Count > 0 Then
            insPredicate = "&in="
            insPredicate = insPredicate & String.Join("+", rInPredicateList)


        End If
        ' vForPredicate is appended as given, right after the get list, so it must bring its own
        ' &for=... text. The in clause follows, with its parts joined by +.
        forPredicate = forPredicate & vForPredicate
        Dim geoPredicate As String = forPredicate & insPredicate
        Dim url As String = accessURl & "?get=" & geotitleListSTr & geoPredicate & "&key=" & mPrefs.APIKey
        ' From here on rGeoTitleList gives the caller back one label per unit.
        rGeoTitleList.Clear()

        Dim vErrorDescription As String = ""
        Dim sContentType As String = ""

        jsonDoc = mPrefs.parser.DownloadData(Nothing, url, vErrorDescription, "Geography", sContentType) ' The caller should verify cached data.
        ' Test for the cancel text before the error text, since a cancel sets both.
        If jsonDoc.Equals("User cancelled") Then
            Return
        End If
        If vErrorDescription.Length > 0 Then
            MsgBox(vErrorDescription, MsgBoxStyle.Critical, "Census Database Error")
            Return
        End If
        Dim dsHT As Hashtable = New Hashtable
        Dim geosHT As Hashtable
        ' {} counts as an empty reply.
        If (jsonDoc.Length > 0) And Not jsonDoc.Equals("{}") Then
            ' Fill the dataset hash table.
            geosHT = mPrefs.parser.ParseLocationDataResponse(jsonDoc, requiredList)
            ' geosHT is keyed by each record's first field. Pairs whose code equals that key are
            ' left out of the label.
            Dim de As IDictionaryEnumerator = geosHT.GetEnumerator
            While de.MoveNext
                Dim de_value As DictionaryEntry = CType(de.Current, DictionaryEntry)
                Dim geoval As String = de_value.Key.ToString
                Dim geoNameStr As String = ""
                Dim geoActuals As List(Of KeyValuePair(Of String, String)) = CType(de_value.Value, List(Of KeyValuePair(Of String, String)))
                Dim bFirstParam As Boolean = True
                For Each geoPair As KeyValuePair(Of String, String) In geoActuals
                    Dim geoDimension As String = geoPair.Key
                    Dim geoDimensionCode As String = geoPair.Value
                    If geoDimensionCode.Equals(geoval) = False Then
                        If bFirstParam = False Then
                            geoNameStr = geoNameStr & ","
                        End If
                        geoNameStr = geoNameStr & geoDimension & "=" & geoDimensionCode
                        bFirstParam = False
                    End If
                Next
                geoval = geoval & " (" & geoNameStr & ")"
                rGeoTitleList.Add(geoval)
            End While

        End If

    End Sub

    ''' <summary>
    ''' Any json request requires user specific authentication.  However non registered users with
    ''' high traffic request can get access denied.
    ''' </summary>
    ''' <param name="rfrmParent"></param>
    ''' <param name="vURL"></param>
    ''' <param name="vDisplayMessage"></param>
    ''' <returns></returns>
    Public Function DownloadData(ByRef rfrmParent As Form, ByVal vURL As String, ByRef rsErrorMsg As String, Optional ByVal vDisplayMessage As String = Nothing, Optional ByRef rsContentType As String = Nothing) As String
        ' The cache is keyed by the full URL, including the key= parameter, so the same request
        ' made with another API key is downloaded again.
        rsErrorMsg = ""
        Dim sContent As String = ""
        Dim sError As String = ""
        Dim sType As String = ""
        Dim sURL As String = vURL

        ' A cache hit returns at once without showing the wait dialog.
        If (clsDownloadCache.GetContent(sURL, sContent)) Then
            ' The returned content is a json file.
            If (Not (sType Is Nothing)) Then
                rsContentType = clsDownloadCache.GetContentType(vURL)
            End If

            Return sContent

        Else

            ' The content, content type and error text are read back from frmWait after its modal
            ' dialog closes. Its result tells cancel (Cancel), failure (No) and success apart.
            Dim frmWait As frmWait = New frmWait(vDisplayMessage, vURL, mPrefs.APIKey)
            Dim dlgResult As DialogResult = DialogResult.OK
            Dim errorMsg As String = ""
            If (Not (rfrmParent Is Nothing)) Then
                frmWait.StartPosition = FormStartPosition.CenterParent
                dlgResult = frmWait.ShowDialog(rfrmParent)
            Else
                frmWait.StartPosition = FormStartPosition.CenterScreen
                dlgResult = frmWait.ShowDialog()
            End If

            errorMsg = frmWait.GetErrorMsg()
            If errorMsg.Length > 0 Then
                rsErrorMsg = errorMsg
            End If
            ' On cancel, the text "User cancelled" is both the return value and the error message.
            ' Callers test the return value for it first so that a cancel is not shown as an
            ' error.
            If (dlgResult = Windows.Forms.DialogResult.Cancel) Then
                sError = "User cancelled"
                rsErrorMsg = sError
                frmWait.Dispose()
                Return sError

            ElseIf (dlgResult = DialogResult.No) Then
                ' On failure, the error text is returned in place of content and is not cached.
                sError = frmWait.GetErrorMsg
                rsErrorMsg = sError
                frmWait.Dispose()
                Return sError

            End If
            sType = frmWait.GetContentType
            If (Not (sType Is Nothing)) Then
                rsContentType = sType
            End If
            sContent = frmWait.GetContent()
            frmWait.Dispose()
            ' Only results that got past the cancel and failure checks are stored under the URL
            ' for later calls.
            clsDownloadCache.AddFile(sURL, sContent, sType)
        End If
        DownloadData = sContent
    End Function

    ''' <summary>
    ''' Read and store Dataset objects. 
    ''' 
    ''' Note that the base URL for the dissemination service is always the http://api.census.gov/data
    ''' </summary>
    Public Function ParseDataSetsResponse(ByVal vResponse As String) As Hashtable

        ' and then get the dataset attributes.
        Dim data_HT As New Hashtable(StringComparer.InvariantCultureIgnoreCase)

        ' The check is a case-sensitive search for the lower-case tag. The HTML is shown and an
        ' empty table is returned.
        If vResponse.IndexOf("<html>") > -1 Then
            ' some errors report html access denied messages.  Double check the access key if this is encountered
            ' Error message
            Dim frmHTMLerr As New frmHTMLError()

            frmHTMLerr.WebBrowser1.DocumentText = vResponse
            Beep()

            frmHTMLerr.ShowDialog(frmMain.mainInstance)

            Return data_HT
        End If

        ' Any failure while reading leaves the datasets added so far in the table, reports once,
        ' and returns them.
        Try
            ' access is the dataset of interets
            Dim datasetList As JArray = JObject.Parse(vResponse).Item("dataset")

            Dim datasetObj As JObject = Nothing
            Dim dupControl As Integer = 0
            ' Walk down the  path to the unique access URL. 
            For i = 0 To datasetList.Count - 1
                Dim dataset As New datasetObject
                Dim bFirstpath As Boolean = True
                Dim datasetPathStr As String = ""

                datasetObj = JObject.Parse(datasetList(i).ToString)
                Dim datasetToken As JToken
                datasetToken = datasetObj("c_dataset")
                ' c_dataset parts are joined with /, so ["pep","charage"] becomes pep/charage.
                If datasetToken.Type = JTokenType.Array Then
                    For Each pathtoken As String In datasetToken
                        If Not bFirstpath Then
                            datasetPathStr = datasetPathStr & "/"
                        End If
                        datasetPathStr = datasetPathStr & pathtoken
                        bFirstpath = False
                    Next
                    dataset.c_dataset_path = datasetPathStr
                End If

                Dim verptoken As JToken
                verptoken = datasetObj("c_vintage")
                If verptoken IsNot Nothing Then
                    ' c_vintage is taken only when it is a JSON integer; a string vintage leaves
                    ' the field empty.
                    If verptoken.Type = JTokenType.Integer Then ' treat it as an integer
                        dataset.c_vintage = verptoken.ToString
                    End If
                End If
                ' Fill out other items in the query
                Dim variableLink As JToken = datasetObj("c_variablesLink")
                If variableLink IsNot Nothing Then
                    If variableLink.Type = JTokenType.String Then
                        dataset.c_variables_link = variableLink
                    End If
                End If
                Dim geographyLink As JToken = datasetObj("c_geographyLink")
                If geographyLink IsNot Nothing Then
                    If geographyLink.Type = JTokenType.String Then
                        dataset.c_geography_link = geographyLink
                    End If
                End If
                Dim titletoken As JToken = datasetObj("title")
                If titletoken IsNot Nothing Then
                    If titletoken.Type = JTokenType.String Then
                        dataset.title = titletoken.ToString
                    End If
                End If
                Dim descriptionToken As JToken = datasetObj("description")
                If descriptionToken IsNot Nothing Then
                    If descriptionToken.Type = JTokenType.String Then
                        dataset.description = descriptionToken.ToString
                    End If
                End If
                Dim identifierToken As JToken = datasetObj("identifier")
                If identifierToken IsNot Nothing Then
                    If identifierToken.Type = JTokenType.String Then
                        Dim urlid As String = identifierToken.ToString
                        ' The identifier keeps only the text after the last /, so
                        ' .../2011/pep/charage becomes charage. This short name is the key
                        ' FindDataset looks up by.
                        Dim startpos As Integer = urlid.LastIndexOf("/")
                        dataset.identifier = urlid.Substring(startpos + 1)
                    End If
                End If
                Dim distributionToken As JToken = datasetObj("distribution")
                If distributionToken IsNot Nothing Then
                    ' When there are several distribution entries, the last accessURL wins.
                    For Each urlobj As JObject In distributionToken
                        Dim accessURLtoken As JToken
                        accessURLtoken = urlobj("accessURL")
                        If accessURLtoken.Type = JTokenType.String Then
                            dataset.accessURl = accessURLtoken.ToString
                        End If
                    Next
                End If
                ' Stripping the path lets identifiers of different vintages collide, and the table
                ' ignores case. A repeat is stored under the identifier plus _ and a counter that
                ' runs across the whole response. The first repeat of any identifier gets _1, and
                ' the next repeat of any identifier gets _2.
                If (Not data_HT.Contains(dataset.identifier)) Then
                    data_HT.Add(dataset.identifier, dataset)
                Else
                    dupControl = dupControl + 1
                    data_HT.Add(dataset.identifier & "_" & dupControl, dataset)
                End If
            Next
        Catch ex As Exception
            MsgBox("ParseDataSetsResponse : Unable to read datasets.")
        End Try

        Return data_HT
    End Function

    ''' <summary>
    ''' The list of geography objects provides the codes and names of geographic codes for the data table.
    ''' The fips object is the collection that defines the reach of a specific geography. 
    ''' </summary>
    ''' <param name="vResponse"></param>
    ''' <returns></returns>
    Public Function ParseGeographyResponse(ByVal vResponse As String) As Hashtable
        'The fips object looks like this
        '{"fips":
        '[
        '{"name": "State of Alabama",
        '	"geoLevelDisplay": "040",
        '	"referenceDate": "2018-01-01",
        '	"requires": ["state"],
        '	"wildcard": ["place"]
        '    }
        ' cannot be guranteed toget a fip object in the correct order so create a map of
        '  geographies
        Dim geoHT As New Hashtable
        Try
            Dim jsonObj As JObject = JObject.Parse(vResponse)

            ' parse and store the total datasets in json dissemination system
            Dim defaultArray As JArray = jsonObj.Item("default")
            ' When a top-level default array is present, only the us entry or the default entry is
            ' recorded, and this branch always returns.
            If defaultArray IsNot Nothing Then
                Dim geotokenarray As JArray = jsonObj.Item("fips")
                If geotokenarray IsNot Nothing Then
                    For i = 0 To geotokenarray.Count - 1
                        Dim fipobj As New fipObject
                        Dim fipo As JObject = JObject.Parse(geotokenarray(i).ToString)
                        Dim namtoken As JToken
                        namtoken = fipo.Item("name")
                        If namtoken IsNot Nothing Then
                            If namtoken.Type = JTokenType.String Then
                                fipobj.name = namtoken.ToString
                            End If
                        End If
                        ' Convert fips/us default geography into something unique.
                        If fipobj.name.Equals("us") Then
                            ' us is stored under level 00, a fixed key of its own.
                            fipobj.geoLevel = "00"
                            geoHT.Add(fipobj.geoLevel, fipobj)
                        End If
                    Next
                Else
                    ' With no fips list, only the first default element's isDefault is read. TRUE
                    ' in any case adds the Default Geography under 000.
                    Dim isdefault As String = CType(defaultArray.Item(0), JObject)("isDefault")
                    If isdefault.ToUpper.Equals("TRUE") Then
                        Dim fipobj As New fipObject
                        fipobj.name = "Default Geography"
                        fipobj.geoLevel = "000"
                        If geoHT.ContainsKey(fipobj.geoLevel) = False Then
                            geoHT.Add(fipobj.geoLevel, fipobj)
                        End If
                    End If
                End If
                Return geoHT
            End If
            ' All other geographies
            ' The hierarchichal geography
            ' "isDefault": "false",
            ' "geoLevelId": "010",
            ' "requires": null,
            ' "wildcard": null,
            '  "optionalWithWCFor": null,
            '  "optionalWithWCXor": null,
            '  "referenceDate": "2018-07-01",
            '  "name": "us",
            '  "geoLevelDisplay": null
            '},
            '{"values": [
            '{"geoLevelId": "000"},
            '{"name": "here"}
            '],
            '"isDefault": "true"
            '}
            Dim geotokenArray1 As JArray = jsonObj.Item("fips")
            If geotokenArray1 IsNot Nothing Then
                ' Search for the end object.
                Dim defFipo As JObject = Nothing
                ' Entries are read in array order. The first entry carrying a default array ends
                ' the walk, so entries after it are not read.
                For i = 0 To geotokenArray1.Count - 1
                    Dim hierarchgeoobj As New fipObject
                    defFipo = JObject.Parse(geotokenArray1(i).ToString)

                    Dim jtoken As JToken
                    jtoken = defFipo.Item("default")

                    If jtoken IsNot Nothing Then
                        Dim geoLevelId As JObject = CType(jtoken(0), JObject)
                        Dim isdefault As String = defFipo("isDefault")
                        If isdefault.ToUpper.Equals("TRUE") Then
                            hierarchgeoobj.name = "Default Geography"
                            hierarchgeoobj.geoLevel = "000"
                            geoHT.Add(hierarchgeoobj.geoLevel, hierarchgeoobj)
                        End If
                        Return geoHT
                    End If

                    Dim namToken As JToken
                    namToken = defFipo.Item("name")
                    If namToken IsNot Nothing Then
                        If namToken.Type = JTokenType.String Then
                            hierarchgeoobj.name = namToken.ToString
                        End If
                    End If
                    Dim geoLevelDisplayToken As JToken
                    geoLevelDisplayToken = defFipo.Item("geoLevelDisplay")
                    If geoLevelDisplayToken IsNot Nothing Then
                        If geoLevelDisplayToken.Type = JTokenType.String Then
                            hierarchgeoobj.geoLevel = geoLevelDisplayToken.ToString
                        End If
                    End If
                    ' geoLevelId is read after geoLevelDisplay, so when both are strings the id
                    ' wins.
                    Dim geoLevelIdToken As JToken
                    geoLevelIdToken = defFipo.Item("geoLevelId")
                    If geoLevelIdToken IsNot Nothing Then
                        If geoLevelIdToken.Type = JTokenType.String Then
                            hierarchgeoobj.geoLevel = geoLevelIdToken.ToString
                        End If
                    End If

                    ' requires list
                    Dim requiresToken As JToken
                    requiresToken = defFipo.Item("requires")
                    If requiresToken IsNot Nothing AndAlso requiresToken.Type = JTokenType.Array Then
                        Dim requireslist As List(Of String) = New List(Of String)
                        For Each reqStr As String In requiresToken
                            requireslist.Add(reqStr)
                        Next
                        hierarchgeoobj.prereqList = requireslist
                    End If

                    Dim wildcardToken As JToken
                    wildcardToken = defFipo.Item("wildcard")
                    If wildcardToken IsNot Nothing AndAlso wildcardToken.Type = JTokenType.Array Then
                        Dim wclist As List(Of String) = New List(Of String)
                        For Each wcStr As String In wildcardToken
                            wclist.Add(wcStr)
                        Next
                        hierarchgeoobj.wildcardList = wclist
                    End If

                    ' Custom string indexes for the input fips objects
                    If geoHT.ContainsKey(hierarchgeoobj.geoLevel) = False AndAlso hierarchgeoobj.geoLevel.Equals("") = False Then
                        ' Entries with no level are dropped, and for a repeated level the first
                        ' entry is kept.
                        geoHT.Add(hierarchgeoobj.geoLevel, hierarchgeoobj)
                    End If
                Next

            End If

        Catch ex As Exception
            ' Add Default Geography 
            Dim hierarchgeoobj As New fipObject
            ' On a parse failure, Default Geography is added under 000 to the entries read so far.
            hierarchgeoobj.name = "Default Geography"
            hierarchgeoobj.geoLevel = "000"
            geoHT.Add(hierarchgeoobj.geoLevel, hierarchgeoobj)
            Return geoHT
        End Try
        Return geoHT
    End Function

    ''' <summary>
    ''' Copies every top-level property of a variable document into varAttrs as text, renaming label
    ''' to description. Nested values are stored as their JSON text. Hashtable.Add throws on a key
    ''' already present, so these names must not clash with keys the caller has already set.
    ''' </summary>
    Public Sub ParseSingleVariableResponse(ByVal vResponse As String, ByRef varAttrs As Hashtable)
        If varAttrs Is Nothing Then
            varAttrs = New Hashtable
        End If
        Dim jsonObj As JObject = JObject.Parse(vResponse)

        For Each variableAttr As JProperty In jsonObj.Children(Of JProperty)()

            Dim name As String = variableAttr.Name.ToString()
            Dim value As String = variableAttr.Value.ToString()

            If name.Equals("label") Then
                name = "description"
            End If

            varAttrs.Add(name, value)
        Next

    End Sub

    ''' <summary>
    ''' Read and store all of the variables from a Dissemination server response.
    ''' 
    ''' Note that the base URL for the dissemination service is always the http://api.census.gov/data
    ''' 
    ''' the goal for the variable attributes is to discover the id of the variable (acscp5y2016-b08301_001e' for example) returns a json document
    ''' with several values.
    ''' </summary>
    Public Function ParseVariablesResponse(ByVal vResponse As String) As Hashtable

        ' Case-insensitive, so later lookups by variable name ignore case.
        Dim variables_HT As New Hashtable(StringComparer.InvariantCultureIgnoreCase)

        Try
            Dim variableObj As Object = JObject.Parse(vResponse).Item("variables")


            For Each variableAttr As JProperty In variableObj.Children(Of JProperty)()

                Dim name As String = variableAttr.Name
                Dim token As JToken = variableAttr.Value

                ' Only object entries describe variables; any other entry under variables is
                ' skipped.
                If token.Type = JTokenType.Object Then
                    Dim variableItem As New variableObject
                    variableItem.variableName = name

                    For Each valueAttr As JProperty In token.Children(Of JProperty)()
                        Dim propName = valueAttr.Name

                        ' Only string-valued properties are read; numbers, booleans and arrays are
                        ' skipped.
                        If valueAttr.Value.Type = JTokenType.String Then
                            Dim strvalue As String = valueAttr.Value

                            If propName.Equals("label") Then
                                variableItem.label = strvalue
                                ' Note that the name variable has concept name = N/A.
                                If name.Equals("NAME") Then
                                    ' NAME counts as a geography field only when its label
                                    ' mentions a geographic or school system name.
                                    If strvalue.Contains("Geographic") OrElse strvalue.Contains("School System Name") Then
                                        variableItem.selectableGeography = True
                                    End If
                                End If
                                ' Any variable whose label mentions FIPS is treated as a geography
                                ' field.
                                If strvalue.Contains("FIPS") Then
                                    variableItem.selectableGeography = True
                                End If

                            ElseIf propName.Equals("concept") Then
                                variableItem.concept = strvalue
                                If strvalue.Contains("Geographies") OrElse
                                   strvalue.Contains("Geography") OrElse
                                   strvalue.Contains("Geographic Characteristics") Then
                                    variableItem.selectableGeography = True
                                End If
                            ElseIf propName.Equals("required") OrElse propName.Equals("Required") Then
                                ' Both spellings of the key are accepted. The value is kept as
                                ' text and is later tested against required and true.
                                variableItem.required = strvalue
                            ElseIf propName.Equals("predicateType") Then ' default to string
                                variableItem.predicateType = strvalue
                            ElseIf propName.Equals("predicateOnly") Then
                                ' The text is converted to Boolean, so only values such as true or
                                ' false are accepted. Other text raises an error that ends the
                                ' parse with the variables read so far.
                                variableItem.predicateOnly = strvalue
                            ElseIf propName.Equals("attributes") Then
                                Dim sEls() As String
                                sEls = Split(strvalue, ",")
                                ' Only the first comma-separated attribute is kept.
                                variableItem.attributes = sEls(0)

                                ' These tests compare the whole attributes string, so they match
                                ' only when NAME or GEO_TTL is the sole entry.
                                If strvalue.Equals("NAME") Then
                                    variableItem.selectableGeography = True
                                End If
                                If strvalue.Equals("GEO_TTL") Then
                                    variableItem.selectableGeography = True
                                End If

                            End If
                        End If

                    Next

                    ' Can ignore predicate only variables.

                    If variableItem.predicateOnly = False Then
                        ' Predicate-only variables are left out, so FindVariableName and the
                        ' required list never see them. For a repeated name, the first entry is
                        ' kept.
                        If Not variables_HT.Contains(name) Then
                            variables_HT.Add(name, variableItem)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            MsgBox("ParseVariablesResponse : Unable to read variables.")
        End Try

        Return variables_HT

    End Function

    ''' <summary>
    ''' Extracts one variable's column from a data response. Time series are keyed by normalized
    ''' period, so they sort by period text. Other data are keyed by record number.
    ''' </summary>
    Public Function ParseDataResponse(ByVal vResponse As String, ByVal variableName As String, ByVal vbIsTimeSeries As Boolean) As SortedList
        Dim dataHT As New SortedList
        If vResponse.Length > 0 And vResponse.Equals("") = False Then
            Dim datastrings As String(,) = ParseJSONDataToArray(vResponse)
            Dim variableValues As New List(Of String)
            Dim variableTimeperiods As New List(Of String)
            Dim vCol = datastrings.GetUpperBound(0)
            Dim hCol = datastrings.GetUpperBound(1)

            ' Row 0 of each field is its header name. The field whose header matches the variable
            ' supplies the values, and the time field supplies the periods.
            For i = 0 To vCol
                Dim dimension As String = datastrings(i, 0)
                If Not vbIsTimeSeries Then
                    If variableName.Equals(dimension) Then
                        For k = 1 To datastrings.GetUpperBound(1)
                            Dim value As String = datastrings(i, k)
                            If Not dataHT.ContainsKey(CStr(k)) Then
                                ' Non-time values are keyed by record number as text, starting at
                                ' 1 for the first data row.
                                dataHT.Add(CStr(k), value)
                            End If
                        Next
                    End If
                Else
                    If dimension.Equals(variableName) Then
                        For k = 1 To datastrings.GetUpperBound(1)
                            Dim value As String = datastrings(i, k)
                            variableValues.Add(value)
                        Next
                    End If
                    If dimension.Equals("time") OrElse dimension.Equals("year") Or dimension.Equals("quarter") Then
                        For k = 1 To datastrings.GetUpperBound(1)
                            Dim value As String = datastrings(i, k)
                            ' Periods are normalized to the keys that AddMissingData and the
                            ' frequency test in GetData expect. 2019-Q1 becomes 2019Q1, and both
                            ' 2019-M03 and 2019-03 become 2019M03. A plain year is left as is.
                            If value.Contains("-Q") Then
                                value = value.Replace("-", "")
                            ElseIf value.Contains("-M") Then
                                value = value.Replace("-", "")
                            ElseIf value.Contains("-") Then
                                value = value.Replace("-", "M")
                            End If
                            variableTimeperiods.Add(value)
                        Next
                    End If
                End If
            Next
            If vbIsTimeSeries Then
                ' Values and periods are paired by record position. hCol is the last record index,
                ' which equals the number of data records. When a period repeats, the first value
                ' is kept.
                For j = 0 To hCol - 1
                    If Not dataHT.ContainsKey(variableTimeperiods.Item(j)) Then
                        dataHT.Add(variableTimeperiods.Item(j), variableValues.Item(j))
                    End If
                Next
            End If
        End If
        Return dataHT
    End Function

    ''' <summary>
    ''' returns a list of the geo units for each required variable.
    ''' </summary>
    ''' <param name="vResponse"></param>
    ''' <param name="rRequiredList"></param>
    ''' <returns></returns>
    Public Function ParseLocationDataResponse(ByVal vResponse As String, ByRef rRequiredList As List(Of String)) As Hashtable
        ' Returns a table keyed on the primary geo type and contains a list of key value pairs for all
        ' geo units in teh table.
        Dim dataHT As New Hashtable()

        If vResponse.Length > 0 And vResponse.Equals("") = False Then
            Dim datastrings As String(,) = ParseJSONDataToArray(vResponse)
            Dim vCol = datastrings.GetUpperBound(0)
            Dim hCol = datastrings.GetUpperBound(1)

            ' Record 0 is the header row, so records start at 1.
            For i = 1 To hCol
                ' for each unique geo designator.
                ' Add a list of each geodimension, geo value key pair.
                Dim geoList As New List(Of KeyValuePair(Of String, String))
                For k = 0 To vCol
                    Dim geodimension As String = datastrings(k, 0)
                    ' Fields named in rRequiredList are left out of each record's pairs.
                    If Not rRequiredList.Contains(geodimension) Then
                        Dim geoUnit As String = datastrings(k, i)
                        Dim kvp As New KeyValuePair(Of String, String)(geodimension, geoUnit)
                        geoList.Add(kvp)
                    End If
                Next
                ' Records are keyed by their first field. When two records share that value, the
                ' first one is kept.
                If dataHT.Item(datastrings(0, i)) Is Nothing Then
                    dataHT.Add(datastrings(0, i), geoList)
                End If

            Next

        End If


        Return dataHT
    End Function

    ''' <summary>
    ''' ParseJSONDataToArray - takes a JSON data response and returns a array with all of the values for testing - provides a parsable
    ''' 2 dimensional array
    ''' </summary>
    ''' <param name="vResponse"></param>
    ''' <returns></returns>
    Public Function ParseJSONDataToArray(ByVal vResponse As String) As String(,)
        ' The result is indexed (field, record). The first index is the position within each JSON
        ' row and the second is the row number, with row 0 holding the headers. For
        ' [["NAME","POP"],["A","12"]] this gives (0,0)=NAME, (1,0)=POP, (0,1)=A and (1,1)=12.
        ' Empty input yields a 0 by 0 array whose upper bounds are -1, so the callers' loops run
        ' zero times.
        Dim rowArray(,) As String = New String(-1, -1) {}
        If vResponse.Length > 0 And vResponse.Equals("") = False Then

            Try

                Dim jsonObj As JToken = JArray.Parse(vResponse)

                ' now read the data into a 2 D array.
                If jsonObj.Type = JTokenType.Array Then

                    ' The width comes from the header row only. After the ReDim below, hCol - 1 is
                    ' the last field index and tvCol - 1 is the last record index.
                    Dim tvCol As Integer = jsonObj.Count
                    Dim hCol As Integer = 0
                    Dim jtH As JToken = jsonObj(0)

                    If jtH.Type = JTokenType.Array Then
                        hCol = jtH.Count()
                    End If
                    ' read the column headers and get the total number of observations

                    ReDim rowArray(0 To hCol - 1, 0 To tvCol - 1)
                    Dim colcnt As Integer = 0
                    For Each jt As JToken In jsonObj
                        ' for each dimension grab all of the jason object
                        If jt.Type = JTokenType.Array Then
                            Dim rowCnt As Integer = 0
                            For Each jtVal As JToken In jt
                                Dim value As String = jtVal.ToString
                                rowArray(rowCnt, colcnt) = value
                                rowCnt = rowCnt + 1
                            Next
                        End If
                        colcnt = colcnt + 1
                    Next
                End If
            Catch ex As Exception
                ' A failure while reading is reported and the array is returned as filled so far.
                ' If JArray.Parse itself fails, it is still the empty 0 by 0 array.
                MsgBox("ParseJSONDataToArray : Unable to read data.")

            End Try

        End If
        Return rowArray

    End Function

    ''' <summary>
    ''' All Census id's have the format dataset-id___variable-id__geocode__geocode[__geocode|*...]
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    Public Function BuildParamsListForObject(ByVal id As String, ByRef rDatasetname As String, ByRef rVariableName As String, ByRef parametersStr As String, ByRef rErrorMessage As String) As List(Of KeyValuePair(Of String, String))

        ' An id splits once on ___ into the dataset and the rest, then the rest splits on __ into
        ' the variable and name=value pairs. For charage___AGE__state=01__county=003 this gives
        ' dataset charage, variable AGE, parametersStr state=01__county=003 and the pairs
        ' (state,01) and (county,003).
        Dim seasonadj As String = "seasonally_adj"
        Dim idEls() As String = Split(id, "___")


        Dim queryParams As New List(Of KeyValuePair(Of String, String))
        ' An id that does not split into exactly two parts returns an empty list and leaves the
        ' ByRef outputs as they were.
        If idEls.Count = 2 Then
            rDatasetname = idEls(0)

            ' Nothing, not an empty list, signals a rejected id, and rErrorMessage holds the
            ' reason.
            If rDatasetname.Contains("*") Then
                rErrorMessage = "Wild card * Is Not allowed For Dataset name "
                Return Nothing
            End If
            Dim keyValSplits() As String = Split(idEls(1), "__")
            rVariableName = keyValSplits(0) ' The first part is always the variable ids
            Dim bFirstParams = True
            For i = 1 To keyValSplits.Count - 1
                Dim keyval As String = keyValSplits(i)
                ' parametersStr is appended to, so callers pass it empty. It keeps empty segments
                ' too, so a trailing __ survives in it.
                If (bFirstParams = False) Then
                    parametersStr = parametersStr & "__"
                End If
                bFirstParams = False
                parametersStr = parametersStr & keyval
                ' Empty segments, such as one left by a trailing __, add no pair.
                If keyval.Equals("") Then
                    Continue For
                End If
                Dim keyValArray() As String = keyval.Split("="c)
                Dim paramName = keyValArray(0)
                Dim paramvalue = keyValArray(1)
                ' The name test is case-sensitive against SEASONALLY_ADJ, and only then is the
                ' value lowered.
                If paramName.Equals(seasonadj.ToUpper) Then
                    paramvalue = paramvalue.ToLower ' Modification for census db
                End If
                ' A * in any pair name or value rejects the whole id.
                If (paramName.Contains("*") Or paramvalue.Contains("*")) Then
                    rErrorMessage = "Wild card * Is Not allowed For required variables"
                    Return Nothing
                Else
                    queryParams.Add(New KeyValuePair(Of String, String)(paramName, paramvalue))
                End If
            Next
        End If
        Return queryParams
    End Function

    ''' <summary>
    ''' These are the ancilliary variables for the dataset to which this timeseries belongs.
    ''' </summary>
    ''' <param name="datasetURL"></param>
    ''' <param name="varName"></param>
    ''' <param name="seriesAttributeInfo"></param>
    Public Sub GetAdditionalVarAttributes(ByVal datasetURL As String, ByVal varName As String, ByRef seriesAttributeInfo As Hashtable)

        ' Construct the url
        '  api.census.gov/data/2016/pop/population/variables/DATE_DESC.json

        Dim vURL = datasetURL + "/variables/" + varName + ".json" + "?key=" + mPrefs.APIKey
        Dim jsonDoc As String = ""

        Dim sContentType As String = ""
        Dim errorMsg As String = ""
        Dim msgTitle = "Attributes for " + varName
        jsonDoc = DownloadData(Nothing, vURL, errorMsg, msgTitle, sContentType) ' The caller should verify cached data.
        ' A reply of {}, a cancel or a failed download is treated as having no attributes.
        If errorMsg.Length = 0 And jsonDoc.Length > 0 And jsonDoc.Equals("{}") = False Then

            ParseSingleVariableResponse(jsonDoc, seriesAttributeInfo)
        End If
    End Sub

    ''' <summary>
    ''' Connect to the server for the actual table data.  No need to access the variables.xml doc
    ''' as the properties are stored in the variables list.
    ''' 1) make a get data request
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    Private Function GetData(ByVal id As String, ByRef seriesAttributeInfo As Hashtable, ByRef rErrorMessage As String) As SortedList
        Dim dataHT As New SortedList
        Dim bIsTimeseries As Boolean = False
        Dim datasetname As String = ""
        Dim variableName As String = ""
        Dim forparam As String = ""
        ' the in parem is the geo filter for all variables in this dataset/series
        Dim inparam As String = "" ' the allowed geographies for this set of series attributes
        Dim extraparam As String = "" ' Allows access to other variables to assign in the geo tables
        Dim bFirstInParam As Boolean = True ' Tracks whether to add an & to the end of hte inparam being built
        Dim bInParam As Boolean = False ' if one in is present then subsequent ins need a +
        Dim bFirstExtraParam As Boolean = True
        Dim predicates As List(Of KeyValuePair(Of String, String)) = Nothing
        Dim parametersStr As String = ""
        ' Nothing means the id was rejected; rErrorMessage already holds the reason, and GetData
        ' returns Nothing too.
        predicates = BuildParamsListForObject(id, datasetname, variableName, parametersStr, rErrorMessage)
        If (predicates Is Nothing) Then Return Nothing

        ' The dataset catalog, variable list and geography list each come through DownloadData, so
        ' the download cache is checked before any request.
        Dim ds = FindDataset(datasetname)
        ' Nothing when the catalog download was cancelled or failed, as FindDataset has shown.
        If ds Is Nothing Then
            rErrorMessage = "The dataset catalog could not be read"
            Return Nothing
        End If
        Dim jsonUrl = ds.accessURl
        Dim variableTitle = ds.title
        Dim vintage = ds.c_vintage

        ' If there is no geo filter, there should be a default.

        Dim requiredList As List(Of String) = GetRequiredVariablesForUrl(Nothing, jsonUrl)
        Dim variable As variableObject = FindVariableName(Nothing, jsonUrl, variableName)
        If variable Is Nothing Then
            rErrorMessage = "Variable " & variableName & " not found in dataset " & datasetname
            Return Nothing
        End If
        ' variableName takes the dataset's own spelling, since the variable lookup ignores case.
        variableName = variable.variableName

        ' Optional or separate call to the geo ID request
        Dim variablesHT As Hashtable
        Dim geoURL As String
        Dim geoSelectionHT As Hashtable

        geoURL = jsonUrl + "/geography.json"
        variablesHT = GetGeographyInfo(geoURL)
        '   add to the geo selection ht, all of the geographies that match the predicates
        geoSelectionHT = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        Dim k = 0

        For Each predicate As KeyValuePair(Of String, String) In predicates
            Dim paramname = predicate.Key

            ' Predicate values are recorded as attributes first. The later adds that check
            ' ContainsKey leave them in place.
            If Not seriesAttributeInfo.ContainsKey(paramname) Then
                seriesAttributeInfo.Add(paramname, predicate.Value)
            End If
            For Each de As DictionaryEntry In variablesHT
                Dim geolevel As fipObject = CType(de.Value, fipObject)
                Dim testgeo = geolevel.name.ToUpper
                Dim testName = "Default Geography"
                If testgeo.ToLower.Equals(testName.ToLower) Then ' bypasss the default geo (should happen only once)
                    Continue For
                End If
                ' The geography name is upper-cased before the comparison, so a predicate selects
                ' a geography only when its name is written in upper case in the id, such as
                ' STATE=01. Only the first matching geography is taken.
                If paramname.Equals(testgeo) Then
                    ' Selected geographies are numbered 0, 1, ... in the order their predicates
                    ' appear in the id. That order decides which one becomes the for clause.
                    geoSelectionHT.Add(k, geolevel)
                    k = k + 1
                    Exit For
                End If
            Next
        Next


        ' All supported geos to a for clause except the last geo
        If geoSelectionHT.Count = 1 Then
            Dim geoObj As fipObject = geoSelectionHT(0)
            Dim reqParamValue As String = findParamValue(geoObj.name, predicates)
            forparam = "for=" & geoObj.name & ":" & reqParamValue
            ' An id value of 00 for us is sent as the * wildcard.
            If (forparam.Equals("for=us:00")) Then
                forparam = "for=us:*"
            End If
        ElseIf geoSelectionHT.Count > 1 Then
            ' With several geographies, the last one in the id becomes the for clause and the ones
            ' before it are joined with + into one in clause. STATE=01__COUNTY=003 gives
            ' for=county:003 and in=state:01.
            Dim geoObj As fipObject = geoSelectionHT(geoSelectionHT.Count - 1)
            Dim forValue As String = findParamValue(geoObj.name, predicates)
            forparam = "for=" & geoObj.name & ":" & forValue
            For i = 0 To geoSelectionHT.Count - 2
                Dim fipO As fipObject = geoSelectionHT(i)
                If bFirstInParam Then
                    inparam = "in="
                End If
                If bInParam Then
                    inparam = inparam & "+"
                End If
                forValue = findParamValue(fipO.name, predicates)
                inparam = inparam & fipO.name & ":" & forValue
                If (seriesAttributeInfo.ContainsKey(fipO.name) = False) Then
                    seriesAttributeInfo.Add(fipO.name, forValue)
                End If


                bInParam = True
                bFirstInParam = False
            Next
        End If


        For Each predicate As KeyValuePair(Of String, String) In predicates
            Dim paramName = predicate.Key
            Dim paramValue = predicate.Value
            ' A predicate that names a known variable is sent under the dataset's spelling of that
            ' name.
            variable = FindVariableName(Nothing, jsonUrl, predicate.Key)
            If variable IsNot Nothing Then
                paramName = variable.variableName
            End If


            ' Predicates that are not selected geographies go out as plain name=value filters
            ' joined with &.
            If (IsGeographicValue(paramName, geoSelectionHT) = False) Then
                ' Add the include that applies to all variables
                If (bFirstExtraParam = False) Then extraparam = extraparam & "&"
                extraparam = extraparam & paramName & "=" & paramValue
                bFirstExtraParam = False
            End If

        Next

        ' now build the geo filter string
        Dim geoparam As String = ""

        ' The URL order is for, then in, then the other filters, each led by &.
        If forparam.Equals("") = False Then
            geoparam = geoparam + "&" + forparam
        End If
        If inparam.Equals("") = False Then
            geoparam = geoparam + "&" + inparam
        End If

        If extraparam.Equals("") = False Then
            geoparam = geoparam + "&" + extraparam
        End If


        Dim reqvarstr As String = ""
        Dim reqlistIncludesTime As Boolean = False

        If requiredList.Count > 0 Then

            For Each varname As String In requiredList

                ' time, year and quarter all count as a time variable.
                If varname.Equals("time") OrElse varname.Equals("year") Or varname.Equals("quarter") Then
                    reqlistIncludesTime = True
                    Exit For
                End If
            Next
        End If

        ' A dataset is a time series when its access URL contains timeseries. That also changes
        ' how the parsed data are keyed and which attribute defaults apply below.
        If jsonUrl.Contains("timeseries") Then
            bIsTimeseries = True
        End If
        ' Handle Timeseries
        Dim periodStr As String = ""
        If bIsTimeseries Then

            ' Time series ask for every period from 1900 to the current year.
            periodStr = "&time=from+1900+to+" & Date.Today.Year
            geoparam = geoparam + periodStr
            ' Usually more than one variable is involved but the primary variable is required at time of call
            If requiredList.Contains("cell_value") AndAlso Not variableName.Equals("cell_value") Then
                ' cell_value is requested beside the variable when the dataset requires it and it
                ' is not already the variable.
                reqvarstr = ",cell_value"
            End If
        End If


        ' A dataset outside the timeseries path that still requires a time variable gets the same
        ' range.
        If reqlistIncludesTime AndAlso bIsTimeseries = False Then
            geoparam = geoparam + "&time=from+1900+to+" & Date.Today.Year
        End If

        ' Example: <accessURL>?get=AGE&for=county:003&in=state:01&key=...
        Dim url As String = jsonUrl & "?get=" & variableName & reqvarstr & geoparam & "&key=" & mPrefs.APIKey
        Dim jsonDoc As String = ""
        Dim vErrorDescription As String = ""
        Dim sContentType As String = ""
        Dim msgTitle = "Data for " + variableName
        jsonDoc = DownloadData(Nothing, url, vErrorDescription, msgTitle, sContentType) ' The caller should verify cached data.
        If vErrorDescription.Length > 0 Then
            rErrorMessage = vErrorDescription
            Return Nothing
        End If
        dataHT = ParseDataResponse(jsonDoc, variableName, bIsTimeseries)

        If dataHT.Count > 0 Then

            ' Non-time data get frequency u and a range from 1 to the number of values, matching
            ' the record-number keys from ParseDataResponse.
            If bIsTimeseries = False Then
                If Not seriesAttributeInfo.ContainsKey("freq") Then
                    seriesAttributeInfo.Add("freq", "u")
                End If
                Dim size = dataHT.Count
                If Not seriesAttributeInfo.ContainsKey("start") Then
                    seriesAttributeInfo.Add("start", 1)
                End If
                If Not seriesAttributeInfo.ContainsKey("end") Then
                    seriesAttributeInfo.Add("end", size)
                End If
            Else
                ' The SortedList keeps period keys in text order, so the first and last keys are
                ' the earliest and latest periods when all use the same format.
                If Not seriesAttributeInfo.ContainsKey("start") Then
                    seriesAttributeInfo.Add("start", dataHT.GetKey(0))
                End If
                If Not seriesAttributeInfo.ContainsKey("end") Then
                    seriesAttributeInfo.Add("end", dataHT.GetKey(dataHT.Count - 1))
                End If
                Dim keyStr As String = dataHT.GetKey(0)
                ' The series is marked alpha when its latest value is not numeric.
                If Not IsNumeric(dataHT.GetByIndex(dataHT.Count - 1)) Then
                    seriesAttributeInfo.Add("type", "alpha")
                End If
                ' The frequency comes from the first key's form: 2019M03 is monthly, 2019Q1 is
                ' quarterly, and anything else is yearly.
                If keyStr.Contains("M") Then
                    If Not seriesAttributeInfo.ContainsKey("freq") Then
                        seriesAttributeInfo.Add("freq", "M")
                    End If
                ElseIf keyStr.Contains("Q") Then
                    If Not seriesAttributeInfo.ContainsKey("freq") Then
                        seriesAttributeInfo.Add("freq", "Q")
                    End If
                Else
                    If Not seriesAttributeInfo.ContainsKey("freq") Then
                        seriesAttributeInfo.Add("freq", "y")
                    End If
                End If
            End If


        Else
            ' With no data, the defaults are yearly from 1990 to the current year.
            If Not seriesAttributeInfo.ContainsKey("freq") Then
                seriesAttributeInfo.Add("freq", "y")
            End If
            If Not seriesAttributeInfo.ContainsKey("start") Then
                seriesAttributeInfo.Add("start", 1990)
            End If
            If Not seriesAttributeInfo.ContainsKey("end") Then
                seriesAttributeInfo.Add("end", Date.Today.Year)
            End If
        End If

        GetAdditionalVarAttributes(jsonUrl, variableName, seriesAttributeInfo)

        ' The dataset attributes are added last, and only when absent.
        If Not seriesAttributeInfo.ContainsKey("Dataset Title") Then
            seriesAttributeInfo.Add("Dataset Title", variableTitle)
        End If
        If Not seriesAttributeInfo.ContainsKey("Dataset URL") Then
            seriesAttributeInfo.Add("Dataset URL", jsonUrl)
        End If
        If Not seriesAttributeInfo.ContainsKey("Dataset Vintage") Then
            seriesAttributeInfo.Add("Dataset Vintage", vintage)
        End If


        Return dataHT
    End Function

    ''' <summary>
    ''' Geography artifacts - just in case there is an overlap in names...
    ''' </summary>
    ''' <param name="paramName"></param>
    ''' <returns></returns>
    Private Function IsGeographicValue(ByRef paramName As String, geonames As Hashtable) As Boolean
        ' Compares names, ignoring case, against the geographies selected for the for and in
        ' clauses.
        For Each de As DictionaryEntry In geonames
            Dim geolevel As fipObject = CType(de.Value, fipObject)
            If paramName.ToUpper.Equals(geolevel.name.ToUpper) OrElse paramName.Equals(geolevel.name) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Only the predicate name is lowered, so paramName must already be lower case to match. The
    ''' first match wins, and an empty string is returned when no predicate has that name.
    ''' </summary>
    Private Function findParamValue(paramName As String, queryparams As List(Of KeyValuePair(Of String, String))) As String
        Dim paramvalue = ""
        For Each queryparam As KeyValuePair(Of String, String) In queryparams
            Dim keyname = queryparam.Key
            If paramName.Equals(keyname.ToLower) Then
                paramvalue = queryparam.Value
                Exit For
            End If
        Next
        Return paramvalue
    End Function


    Public Function ReadSeriesAttributes(ByVal id As String, ByRef attr As Object, ByRef rErrorMessage As String) As Boolean
        Dim datasetHT As Hashtable = GetAttributes(id, rErrorMessage)
        If datasetHT IsNot Nothing And datasetHT.Count > 0 Then
            clsUtil.ConvertHT_2_ObjectArray(attr, datasetHT)
            Return True
        End If
        Return False

    End Function


    ''' <summary>
    ''' We will store variables instead of data series.  If a data series is added, change the 'freq' attribute in ReadSeriesAttrs and ReadSeries
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="attr"></param>
    ''' <param name="vals"></param>
    ''' <param name="ids"></param>
    ''' <returns></returns>
    Public Function ReadSeries(ByVal id As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object, ByRef rErrorMessage As String) As Boolean


        Dim seriesAttrHT As Hashtable
        seriesAttrHT = New Hashtable(StringComparer.InvariantCultureIgnoreCase)

        ' The attribute table ignores case, so FREQ and freq are one key.
        Dim dataHT As SortedList = GetData(id, seriesAttrHT, rErrorMessage)
        ' A rejected id or a failed download gives False, with rErrorMessage set.
        If dataHT Is Nothing Then Return False
        ' With data, the attributes are returned and the values are widened to a full period range
        ' with NA in the gaps.
        If dataHT IsNot Nothing And dataHT.Count > 0 Then
            clsUtil.ConvertHT_2_ObjectArray(attr, seriesAttrHT)
            Dim expandedHT As Dictionary(Of String, String) = AddMissingData(CType(seriesAttrHT("freq"), String), dataHT)
            clsUtil.ConvertHT_2_ObjectArray(expandedHT, vals, ids)
            Return True
        End If

        ' With no data, attr is left unset, and vals and ids get an all-NA range built from the
        ' frequency, start and end set by GetData. The method returns True either way.
        Dim allNAs As Dictionary(Of String, String) = AddAllNAs(CType(seriesAttrHT("freq"), String), CType(seriesAttrHT("start"), String), CType(seriesAttrHT("end"), String))
        clsUtil.ConvertHT_2_ObjectArray(allNAs, vals, ids)

        Return True

    End Function

    ''' <summary>
    ''' Builds a gap-free period range from the first to the last key of vData, fills every period
    ''' with NA, then copies in the values whose keys match. vData must hold at least one entry;
    ''' ReadSeries calls this only when it does. Yearly example: 2015=5 and 2017=7 give 2015=5,
    ''' 2016=NA and 2017=7. Monthly keys are yyyyMmm, so 2019M11 to 2020M02 gives 2019M11, 2019M12,
    ''' 2020M01 and 2020M02.
    ''' </summary>
    Public Function AddMissingData(ByVal vFreq As String, ByVal vData As SortedList) As Dictionary(Of String, String)
        Dim expandedData As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim lastIdx As Integer = vData.Count - 1

        Dim startDate As DateTime = Nothing
        Dim lastDate As DateTime = Nothing
        vFreq = vFreq.ToUpper
        Dim startstr As String = vData.GetKey(0).ToString
        Dim laststr As String = vData.GetKey(lastIdx).ToString
        Dim quarterNo As Integer = 1

        Select Case vFreq
            Case "Y"
                startDate = New DateTime(startstr, 1, 1)
                lastDate = New DateTime(laststr, 1, 1)
            Case "M"
                ' The month is read at positions 5 and 6, right after the M of a yyyyMmm key.
                startDate = New DateTime(startstr.Substring(0, 4), startstr.Substring(5, 2), 1)
                lastDate = New DateTime(laststr.Substring(0, 4), laststr.Substring(5, 2), 1)
            Case "Q"
                startDate = GetQuarterStartDate(startstr)
                ' The loop ends once it has generated the last key's quarter.
                quarterNo = laststr.Substring(5, 1)
                If (startstr.Equals(laststr)) Then
                    lastDate = startDate
                Else
                    lastDate = GetQuarterEndDate(laststr)
                End If
            ' Any other frequency, such as u, copies the data unchanged in key order.
            Case Else
                ' case of enumeration with no estiamte
                Dim dataEnumerator As IDictionaryEnumerator
                dataEnumerator = vData.GetEnumerator()
                Dim de As Object

                While dataEnumerator.MoveNext()
                    de = dataEnumerator.Current
                    If Not expandedData.ContainsKey(de.Key) Then
                        expandedData.Add(de.Key, de.Value)
                    End If

                End While
                Return expandedData
        End Select
        ' fill in with NA's
        expandedData.Add(startstr, "NA")
        ' The start key is added as given, and each following period is generated until the
        ' generated date reaches the last date.
        While (startDate < lastDate)
            Select Case vFreq
                Case "Y"
                    Dim tempdt As DateTime = startDate.AddYears(1)
                    expandedData.Add(tempdt.Year, "NA")

                    startDate = tempdt
                Case "M"
                    Dim tempDate As DateTime = startDate.AddMonths(1)
                    Dim yr As Integer = tempDate.Year
                    Dim mo As String = tempDate.Month
                    mo = mo.PadLeft(2, "0"c)
                    expandedData.Add(yr & "M" & mo, "NA")
                    startDate = tempDate
                Case "Q"
                    Dim tempDate As DateTime = startDate.AddMonths(3)
                    Dim yr As Integer = tempDate.Year
                    Dim quarter As Integer = (tempDate.Month - 1) \ 3 + 1
                    Dim qstr As String = quarter
                    expandedData.Add(yr & "Q" & qstr, "NA")
                    startDate = tempDate
                    If (yr = lastDate.Year AndAlso quarterNo = quarter) Then
                        Exit While
                    End If
            End Select
        End While

        Dim dataEnumerator1 As IDictionaryEnumerator
        dataEnumerator1 = vData.GetEnumerator()
        Dim de1 As Object

        ' Values whose key is not in the generated range are dropped, so data keys must use the
        ' same format as the generated ones.
        While dataEnumerator1.MoveNext()
            de1 = dataEnumerator1.Current
            If expandedData.ContainsKey(de1.Key) Then
                expandedData.Item(de1.Key) = de1.Value
            End If
        End While
        Return expandedData

    End Function

    ''' <summary>
    ''' Takes a key such as 2019Q2. The year is the first four characters and the quarter is the
    ''' sixth, giving 2019-04-01. A key of four characters or fewer, or a quarter digit outside 1 to
    ''' 4, gives the default Date.
    ''' </summary>
    Public Function GetQuarterStartDate(startStr As String) As Date
        Dim vDate As Date = Nothing
        If startStr.Length > 4 Then
            Dim qtr As Integer = startStr.Substring(5, 1)
            Select Case qtr
                Case 1 : vDate = New Date(startStr.Substring(0, 4), 1, 1)
                Case 2 : vDate = New Date(startStr.Substring(0, 4), 4, 1)
                Case 3 : vDate = New Date(startStr.Substring(0, 4), 7, 1)
                Case 4 : vDate = New Date(startStr.Substring(0, 4), 10, 1)
            End Select
        End If
        Return vDate
    End Function

    ''' <summary>
    ''' 2019Q2 gives 2019-06-30, the last day of the quarter. Short keys or other digits give the
    ''' default Date.
    ''' </summary>
    Public Function GetQuarterEndDate(endStr As String) As Date
        Dim vDate As Date = Nothing

        If endStr.Length > 4 Then
            Dim qtr As Integer = endStr.Substring(5, 1)
            Select Case qtr
                Case 1 : vDate = New Date(endStr.Substring(0, 4), 3, 31)
                Case 2 : vDate = New Date(endStr.Substring(0, 4), 6, 30)
                Case 3 : vDate = New Date(endStr.Substring(0, 4), 9, 30)
                Case 4 : vDate = New Date(endStr.Substring(0, 4), 12, 31)
            End Select
        End If
        Return vDate
    End Function


    ''' <summary>
    ''' Same range as AddMissingData, but every period is NA. vFreq is upper-cased as there, so Y,
    ''' M or Q in either case expand a range. Any other value leaves a single entry for startdt.
    ''' </summary>
    Public Function AddAllNAs(ByVal vFreq As String, ByVal startdt As String, ByVal lastdt As String) As Dictionary(Of String, String)
        Dim expandedData As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim startDate As DateTime
        Dim lastDate As DateTime
        Dim quarterNo As Integer = 1
        vFreq = vFreq.ToUpper
        Select Case vFreq
            Case "Y"
                startDate = New DateTime(startdt, 1, 1)
                lastDate = New DateTime(lastdt, 1, 1)
            Case "M"
                startDate = New DateTime(startdt.Substring(0, 4), startdt.Substring(5, 2), 1)
                lastDate = New DateTime(lastdt.Substring(0, 4), lastdt.Substring(5, 2), 1)
            Case "Q"
                startDate = GetQuarterStartDate(startdt)
                quarterNo = lastdt.Substring(5, 1)
                If (startdt.Equals(lastdt)) Then
                    lastDate = startDate
                Else
                    lastDate = GetQuarterEndDate(lastdt)
                End If
        End Select
        ' fill in with NA's
        expandedData.Add(startdt, "NA")
        While (startDate < lastDate)
            Select Case vFreq
                Case "Y"
                    Dim tempdt As DateTime = startDate.AddYears(1)
                    expandedData.Add(tempdt.Year, "NA")

                    startDate = tempdt
                Case "M"
                    Dim tempDate As DateTime = startDate.AddMonths(1)
                    Dim yr As Integer = tempDate.Year
                    Dim mo As String = tempDate.Month
                    mo = mo.PadLeft(2, "0"c)
                    expandedData.Add(yr & "M" & mo, "NA")
                    startDate = tempDate
                Case "Q"
                    Dim tempDate As DateTime = startDate.AddMonths(3)
                    Dim yr As Integer = tempDate.Year
                    Dim quarter As Integer = (tempDate.Month - 1) \ 3 + 1
                    Dim qstr As String = quarter
                    expandedData.Add(yr & "Q" & qstr, "NA")
                    startDate = tempDate
                    If (yr = lastDate.Year AndAlso quarterNo = quarter) Then
                        Exit While
                    End If
            End Select
        End While
        Return expandedData
    End Function

    ''' <summary>
    ''' All Dissemination series IDs have the format dataset-id___variable-id__geocode__geocode[__geocode|*...]
    ''' </summary>
    ''' <param name="dsId"></param>
    ''' <returns></returns>
    Private Function FindDataset(ByVal dsId As String) As datasetObject
        ' e.g. url="https://api.census.gov/data.json?key=<YOUR_API_KEY>"
        Dim vURL = mPrefs.ServerURL + "/data.json" + "?key=" + mPrefs.APIKey
        Dim jsonDoc As String = ""
        Dim vErrorDescription As String = ""
        Dim sContentType As String = ""

        Dim datasets_HT As Hashtable = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        ' The whole catalog is requested each time, through the cache.
        jsonDoc = DownloadData(Nothing, vURL, vErrorDescription, "DataSets", sContentType) ' The caller should verify cached data.
        ' Returns Nothing on cancel or download error. An unknown id returns an empty
        ' datasetObject, whose accessURl is Nothing.
        If jsonDoc.Equals("User cancelled") Then
            Return Nothing
        End If
        If vErrorDescription.Length > 0 Then
            MsgBox(vErrorDescription, MsgBoxStyle.Critical, "Census Database Error")
            Return Nothing
        End If

        If jsonDoc.Length > 0 And jsonDoc.Equals("{}") = False Then
            ' Fill the dataset hash table.
            datasets_HT = ParseDataSetsResponse(jsonDoc)
        End If
        Dim dataset As datasetObject = New datasetObject
        If datasets_HT.ContainsKey(dsId) Then
            dataset = CType(datasets_HT(dsId), datasetObject)
        End If
        Return dataset

    End Function

    ''' <summary>
    ''' In order to start resolving required variables  
    ''' http://api.census.gov/data/2016/acs/acs5/variables/B10051_007E.json
    ''' then get the variables for each timeperiod
    ''' 
    ''' Resolve the variable name :
    ''' Example:
    ''' http://api.census.gov/data/timeseries/eits/mrts/variables
    ''' has a variable YEAR1995 with a close match to ("199M3A01")
    ''' 
    ''' http://api.census.gov/data/timeseries/eits/mrts/variables/YEAR1995.json 
    ''' exists.
    ''' 
    ''' If the variable exists then access returns a document with the variable name in it which is then used
    ''' to make the final get table request.
    ''' </summary>
    ''' <param name="vDsUrl"></param>
    ''' <param name="vVariableName"></param>
    ''' <returns></returns>
    Public Function FindVariableName(ByRef rfrmParent As Form, ByVal vDsUrl As String, ByVal vVariableName As String) As variableObject
        ' Returns Nothing on cancel, download error or an unknown name. The name lookup ignores
        ' case.
        Dim variableHT As Hashtable = New Hashtable(StringComparer.InvariantCultureIgnoreCase)


        Dim jsonDoc As String = ""
        Dim vURL As String = ""
        Dim variable As variableObject = Nothing

        vURL = vDsUrl & "/variables" & ".json" & "?key=" & mPrefs.APIKey
        Dim vErrorDescription As String = ""
        Dim sContentType As String = ""
        jsonDoc = DownloadData(rfrmParent, vURL, vErrorDescription, "Variables", sContentType) ' The caller should verify cached data.
        If jsonDoc.Equals("User cancelled") Then
            Return Nothing
        End If
        If vErrorDescription.Length > 0 Then
            MsgBox(vErrorDescription, MsgBoxStyle.Critical, "Census Database Error")
            Return Nothing
        End If
        If jsonDoc.Length > 0 And jsonDoc.Equals("{}") = False Then
            ' Fill the dataset hash table.
            variableHT = ParseVariablesResponse(jsonDoc)
        End If
        If variableHT.ContainsKey(vVariableName) Then
            variable = CType(variableHT(vVariableName), variableObject)
        End If

        Return variable
    End Function

    ''' <summary>
    ''' This grabs the variables that are marked as required.
    ''' </summary>
    ''' <param name="rfrmParent"></param>
    ''' <param name="vURL"></param>
    ''' <returns>a list of the required variables for a dataset URL.</returns>
    Public Function GetRequiredVariablesForUrl(ByRef rfrmParent As Form, ByVal vURL As String) As List(Of String)

        Dim variableHT As Hashtable = New Hashtable(StringComparer.InvariantCultureIgnoreCase)

        Dim jsonDoc As String = ""
        vURL = vURL & "/variables" & ".json" & "?key=" & mPrefs.APIKey
        Dim vErrorDescription As String = ""
        Dim sContentType As String = ""
        jsonDoc = DownloadData(rfrmParent, vURL, vErrorDescription, "Variables", sContentType) ' The caller should verify cached data.
        ' Returns Nothing on cancel or error, unlike the empty list returned when no variable is
        ' required.
        If jsonDoc.Equals("User cancelled") Then
            Return Nothing
        End If
        If vErrorDescription.Length > 0 Then
            MsgBox(vErrorDescription, MsgBoxStyle.Critical, "Census Database Error")
            Return Nothing
        End If
        If jsonDoc.Length > 0 And jsonDoc.Equals("{}") = False Then
            ' Fill the dataset hash table.
            variableHT = ParseVariablesResponse(jsonDoc)
        End If
        ' Find and return the required variables
        Dim requiredVarsList As List(Of String) = New List(Of String)
        Dim variablesEnumerator As IDictionaryEnumerator
        variablesEnumerator = variableHT.GetEnumerator()


        While variablesEnumerator.MoveNext()
            Dim de_val As DictionaryEntry = CType(variablesEnumerator.Current, DictionaryEntry)
            Dim variable As variableObject = CType(de_val.Value, variableObject)
            ' required must read exactly required or true, and for is never listed.
            If variable.required.Equals("required") OrElse variable.required.Equals("true") Then
                If Not requiredVarsList.Contains(variable.variableName) AndAlso Not variable.variableName.Equals("for") Then
                    requiredVarsList.Add(variable.variableName)
                End If
            End If
        End While

        Return requiredVarsList
    End Function

    Public Function GetVariablesForUrl(ByRef rfrmParent As Form, ByVal vURL As String) As List(Of String)

        Dim variableHT As Hashtable = New Hashtable(StringComparer.InvariantCultureIgnoreCase)

        Dim jsonDoc As String = ""
        vURL = vURL & "/variables" & ".json" & "?key=" & mPrefs.APIKey
        Dim vErrorDescription As String = ""
        Dim sContentType As String = ""
        jsonDoc = DownloadData(rfrmParent, vURL, vErrorDescription, "Variables", sContentType) ' The caller should verify cached data.
        If jsonDoc.Equals("User cancelled") Then
            Return Nothing
        End If
        If vErrorDescription.Length > 0 Then
            MsgBox(vErrorDescription, MsgBoxStyle.Critical, "Census Database Error")
            Return Nothing
        End If
        If jsonDoc.Length > 0 And jsonDoc.Equals("{}") = False Then
            ' Fill the dataset hash table.
            variableHT = ParseVariablesResponse(jsonDoc)
        End If
        ' Find and return the variables
        Dim requiredVarsList As List(Of String) = New List(Of String)
        Dim variablesEnumerator As IDictionaryEnumerator
        variablesEnumerator = variableHT.GetEnumerator()


        While variablesEnumerator.MoveNext()
            Dim de_val As DictionaryEntry = CType(variablesEnumerator.Current, DictionaryEntry)
            Dim variable As variableObject = CType(de_val.Value, variableObject)
            ' for and in are left out. The order follows the hash table and is not defined.
            If Not (variable.variableName.Equals("for") Or variable.variableName.Equals("in")) Then
                requiredVarsList.Add(variable.variableName)
            End If
        End While

        Return requiredVarsList
    End Function

    ''' <summary>
    ''' Searches the variables of a dataset for ids that match a search expression with a '*' wild card.
    ''' </summary>
    ''' <param name="searchExpression"></param>
    ''' <returns></returns>
    Public Function SearchSeriesByAttributes(ByVal searchExpression As String, ByRef errorMsg As String) As Hashtable
        Dim matchHT As New Hashtable
        ' from the dataset load the variables and see if they match the '*' substitutions in the id
        Dim datasetname As String = ""
        Dim variableName As String = ""
        Dim parametersStr As String = ""
        ' Only the dataset and the parameter text are used from the parse; the wildcard is matched
        ' against the whole rebuilt id.
        Dim params = BuildParamsListForObject(searchExpression, datasetname, variableName, parametersStr, errorMsg)

        Dim dsURL As String = FindDataset(datasetname)?.accessURl
        ' A refused or unknown dataset name, or a catalog that could not be read, has no variables.
        If dsURL Is Nothing Then Return matchHT

        Dim varsForUrl As List(Of String)
        varsForUrl = GetVariablesForUrl(Nothing, dsURL)
        For Each testvariable As String In varsForUrl

            Dim wcindex As Long = InStr(searchExpression, "*")
            Dim ID As String
            If parametersStr.Equals("") = False Then
                ' Each candidate id is rebuilt with the same parameters, so matches keep the
                ' caller's filters.
                ID = datasetname & "___" & testvariable & "__" & parametersStr
            Else
                ID = datasetname & "___" & testvariable
            End If
            Dim hasTable As New Hashtable
            ' Placeholder attributes: non-time datasets get u with a range of 1 to 10, and time
            ' series get yearly from 1900 to the current year.
            If Not dsURL.Contains("timeseries") Then
                hasTable.Add("freq", "u")
                hasTable.Add("description", testvariable)
                hasTable.Add("start", 1)
                hasTable.Add("end", 10)
            Else
                hasTable.Add("freq", "y")
                hasTable.Add("description", testvariable)
                hasTable.Add("start", 1900)
                hasTable.Add("end", Date.Today.Year)
            End If
            ' Without a * in the expression nothing is added, so the result is empty.
            If wcindex > 0 Then ' the search expression has a wildcard '*'
                ' Now we need a match expression
                Dim testId As String = ID.ToLower
                ' Like treats * as any run of characters, ? as one character and # as one digit.
                ' The candidate and the expression are lower-cased first, and the lower-cased id
                ' is its key in the result.
                Dim searchTest As Boolean = testId Like searchExpression.ToLower
                If (searchTest) Then
                    matchHT.Add(testId, hasTable)
                End If
            End If
        Next

        Return matchHT

    End Function


    ''' <summary>
    ''' Collects the attributes of a series by reading its data.
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    Private Function GetAttributes(ByVal id As String, ByRef rErrorMessage As String) As Hashtable

        Dim attribsHT As Hashtable
        attribsHT = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        ' Attributes are found by fetching the data itself; the data are then discarded. When
        ' GetData fails, no attributes are returned.
        If GetData(id, attribsHT, rErrorMessage) Is Nothing Then attribsHT.Clear()

        Return attribsHT
    End Function

    ''' <summary>
    ''' Census uses states as fips codes
    ''' </summary>
    ''' <param name="vGeoURL"></param>
    ''' <returns></returns>
    Public Function GetGeographyInfo(ByVal vGeoURL) As Hashtable
        Dim dsResponse As String = ""
        Dim geoTableHT As New Hashtable()

        ' The key is appended with ?, so vGeoURL must not already carry a query string.
        vGeoURL &= "?key=" & mPrefs.APIKey
        Dim errorMsg As String = ""
        Dim contentType As String = ""
        dsResponse = DownloadData(Nothing, vGeoURL, errorMsg, "Geography", contentType) ' The caller should verify cached data.
        ' An empty table is returned on cancel or error.
        If dsResponse.Equals("User cancelled") Then
            Return geoTableHT
        End If
        If errorMsg.Length > 0 Then
            MsgBox(errorMsg, MsgBoxStyle.Critical, "Census Database Error")
            Return geoTableHT
        End If

        If dsResponse.Length > 0 And dsResponse.Equals("{}") = False Then
            ' Fill the dataset hash table.
            geoTableHT = ParseGeographyResponse(dsResponse)
        End If

        Return geoTableHT

    End Function

End Class
