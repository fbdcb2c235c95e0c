Imports System.Collections.Specialized

''' <summary>
''' STAND-IN for the US Census Data API: the catalog, each dataset's variables and geography, and
''' data queries over the rows of census.json.
''' </summary>
Public Class CensusStandIn
    Private mData As JObject
    Private mBaseURL As String

    Public Sub New(ByVal data As JObject, ByVal baseURL As String)
        mData = data
        mBaseURL = baseURL
    End Sub

    Public Function Answer(ByVal urlPath As String, ByVal query As NameValueCollection) As Reply
        ' A key the service does not know gets an HTML page, whatever was asked.
        If Not mData("keys").Values(Of String)().Contains(query("key")) Then
            Return New Reply(200, "text/html", "<html><head><title>Invalid Key</title></head><body>" &
                             "<p>A valid <em>key</em> must be included with each data API request.</p></body></html>")
        End If
        ' This stub refuses the catalog without a listed key; the real Census Data API serves
        ' data.json without any key.
        If urlPath = "/data.json" Then
            Return Reply.Json(New JObject(New JProperty("dataset", New JArray(mData("datasets").Select(AddressOf CatalogEntry)))))
        End If
        For Each ds As JObject In mData("datasets")
            Dim dsPath As String = "/data/" & String.Join("/", ds("c_dataset").Values(Of String)())
            If urlPath = dsPath Then
                Return QueryData(ds, query)
            ElseIf urlPath = dsPath & "/variables.json" Then
                Return Reply.Json(New JObject(New JProperty("variables", ds("variables"))))
            ElseIf urlPath = dsPath & "/geography.json" Then
                Return Reply.Json(ds("geography"))
            ElseIf urlPath.StartsWith(dsPath & "/variables/") AndAlso urlPath.EndsWith(".json") Then
                Dim name As String = urlPath.Substring(dsPath.Length + "/variables/".Length).Replace(".json", "")
                Dim variable As JObject = ds("variables")(name)
                If variable Is Nothing Then Exit For
                variable = variable.DeepClone()
                variable.AddFirst(New JProperty("name", name))
                Return Reply.Json(variable)
            End If
        Next
        Return New Reply(404, "text/plain", "error: unknown dataset or file " & urlPath)
    End Function

    Private Function CatalogEntry(ByVal ds As JToken) As JObject
        Dim accessURL As String = mBaseURL & "/data/" & String.Join("/", ds("c_dataset").Values(Of String)())
        Dim entry As New JObject(New JProperty("c_dataset", ds("c_dataset")))
        If ds("c_vintage") IsNot Nothing Then entry.Add("c_vintage", ds("c_vintage"))
        entry.Add("c_variablesLink", accessURL & "/variables.json")
        entry.Add("c_geographyLink", accessURL & "/geography.json")
        entry.Add("title", ds("title"))
        entry.Add("description", ds("description"))
        entry.Add("identifier", accessURL)
        entry.Add("distribution", New JArray(New JObject(New JProperty("accessURL", accessURL), New JProperty("format", "api"))))
        Return entry
    End Function

    ''' <summary>
    ''' The columns of the reply are the get fields, then each predicate given (time too), then the
    ''' in levels, then the for level; a row for each record that matches them all.
    ''' </summary>
    Private Function QueryData(ByVal ds As JObject, ByVal query As NameValueCollection) As Reply
        Dim variables As JObject = ds("variables")
        Dim columns As List(Of String) = ds("columns").Values(Of String)().ToList()
        Dim levels As New List(Of String)
        If ds("geography")("fips") IsNot Nothing Then
            levels = ds("geography")("fips").Select(Function(f) f("name").ToString()).ToList()
        End If
        Dim rows As IEnumerable(Of String()) = ds("rows").Select(Function(r) r.Values(Of String)().ToArray())
        Dim cell = Function(row As String(), name As String) row(columns.IndexOf(name))
        ' A record belongs to the last geography level it has a code for.
        Dim levelOf = Function(row As String()) levels.LastOrDefault(Function(l) cell(row, l).Length > 0)

        Dim header As New List(Of String)
        For Each field As String In Split(query("get"), ",")
            If variables(field) Is Nothing AndAlso Not levels.Contains(field) Then Return UnknownVariable(field)
            header.Add(field)
        Next
        For Each name As String In query.AllKeys
            If {"get", "for", "in", "key"}.Contains(name) Then Continue For
            Dim value As String = query(name)
            If name = "time" Then
                rows = rows.Where(Function(r) TimeMatches(cell(r, "time"), value))
            ElseIf variables(name) Is Nothing Then
                Return UnknownVariable(name)
            Else
                rows = rows.Where(Function(r) cell(r, name) = value)
            End If
            header.Add(name)
        Next
        If query("in") IsNot Nothing Then
            For Each levelCode As String In query("in").Split(" "c, "+"c)
                Dim parts() As String = levelCode.Split(":"c)
                If Not levels.Contains(parts(0)) Then Return UnknownGeography()
                rows = rows.Where(Function(r) parts(1) = "*" OrElse cell(r, parts(0)) = parts(1))
                header.Add(parts(0))
            Next
        End If
        If query("for") IsNot Nothing Then
            Dim parts() As String = query("for").Split(":"c)
            If Not levels.Contains(parts(0)) Then Return UnknownGeography()
            Dim codes() As String = parts(1).Split(","c)
            rows = rows.Where(Function(r) levelOf(r) = parts(0) AndAlso (codes.Contains("*") OrElse codes.Contains(cell(r, parts(0)))))
            header.Add(parts(0))
        End If

        ' A query that matches no record still gets its header row here; the real service answers
        ' such a query with status 204 and an empty body.
        Dim table As New JArray()
        table.Add(New JArray(header))
        For Each row As String() In rows
            table.Add(New JArray(header.Select(Function(h) cell(row, h))))
        Next
        Return Reply.Json(table)
    End Function

    ''' <summary>
    ''' "from 2010 to 2019" takes the periods of those years; any other value one period.
    ''' </summary>
    Private Function TimeMatches(ByVal period As String, ByVal value As String) As Boolean
        Dim words() As String = value.Split(" "c)
        If words.Length = 4 AndAlso words(0) = "from" AndAlso words(2) = "to" Then
            Dim year As Integer = CInt(period.Substring(0, 4))
            Return year >= CInt(words(1)) AndAlso year <= CInt(words(3))
        End If
        Return period = value
    End Function

    Private Function UnknownVariable(ByVal name As String) As Reply
        Return New Reply(400, "text/plain", "error: unknown variable '" & name & "'")
    End Function

    Private Function UnknownGeography() As Reply
        Return New Reply(400, "text/plain", "error: unknown/unsupported geography hierarchy")
    End Function
End Class
