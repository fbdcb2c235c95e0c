Imports System.Collections.Specialized

''' <summary>
''' STAND-IN for the NOAA Climate Data Online web services v2: datasets, stations, data types,
''' location categories and data, from noaa.json. A value follows a rule of its station, data type
''' and date, and the dates noaa.json names as gaps have none.
''' </summary>
Public Class NoaaStandIn
    Private mData As JObject

    Public Sub New(ByVal data As JObject)
        mData = data
    End Sub

    Public Function Answer(ByVal urlPath As String, ByVal query As NameValueCollection, ByVal token As String) As Reply
        If Not mData("tokens").Values(Of String)().Contains(token) Then
            Return New Reply(400, "application/json", "{""status"":""400"",""message"":""Token parameter is required.""}")
        End If
        urlPath = urlPath.TrimEnd("/"c)
        Select Case urlPath
            Case "/datasets", "/locationcategories"
                Return Page(mData(urlPath.Substring(1)).Cast(Of JObject)(), query)
            Case "/stations"
                Return Page(Stations(query).Select(AddressOf StationReply), query)
            Case "/datatypes"
                Dim found As List(Of JObject) = Stations(query).ToList()
                Return Page(mData("datatypes").Cast(Of JObject)().
                            Where(Function(t) Has(t("datasets"), query("datasetid")) AndAlso
                                      found.Any(Function(s) Has(s("datatypes"), t("id").ToString()))).
                            Select(Function(t) New JObject(t.Properties().Where(Function(p) p.Name <> "datasets" AndAlso p.Name <> "base"))), query)
            Case "/data"
                Return Page(Data(query), query)
        End Select
        If urlPath.StartsWith("/stations/") Then
            Dim station As JObject = FindById("stations", urlPath.Substring("/stations/".Length))
            If station IsNot Nothing Then Return Reply.Json(StationReply(station))
            Return Reply.Json(New JObject())
        End If
        Return New Reply(404, "application/json", "{}")
    End Function

    ''' <summary>
    ''' True when no value is asked for, or when the list holds it, without regard to case.
    ''' </summary>
    Private Shared Function Has(ByVal list As JToken, ByVal value As String) As Boolean
        Return value Is Nothing OrElse list.Values(Of String)().Any(Function(v) v.Equals(value, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function FindById(ByVal listName As String, ByVal id As String) As JObject
        Return mData(listName).Cast(Of JObject)().FirstOrDefault(Function(o) o("id").ToString().Equals(id, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The stations of the location, station, dataset and data types asked for, active at some
    ''' time between startdate and enddate.
    ''' </summary>
    Private Function Stations(ByVal query As NameValueCollection) As IEnumerable(Of JObject)
        Dim startDate As Date = If(query("startdate") Is Nothing, Date.MinValue, CDate(query("startdate")))
        Dim endDate As Date = If(query("enddate") Is Nothing, Date.MaxValue, CDate(query("enddate")))
        Dim datatypeIds() As String = If(query.GetValues("datatypeid"), New String() {})
        Return mData("stations").Cast(Of JObject)().Where(
            Function(s) Has(s("locations"), query("locationid")) AndAlso Has(New JArray(s("id")), query("stationid")) AndAlso
                        Has(s("datasets"), query("datasetid")) AndAlso datatypeIds.All(Function(t) Has(s("datatypes"), t)) AndAlso
                        CDate(s("mindate")) <= endDate AndAlso CDate(s("maxdate")) >= startDate)
    End Function

    Private Function StationReply(ByVal station As JObject) As JObject
        Return New JObject(station.Properties().Where(Function(p) Not {"locations", "datasets", "datatypes", "offset"}.Contains(p.Name)))
    End Function

    ''' <summary>
    ''' Every value of the stations and data types asked for, in the dataset and date range asked
    ''' for, by date. A daily dataset has one a day, a monthly one one a month, on its first day.
    ''' </summary>
    Private Function Data(ByVal query As NameValueCollection) As IEnumerable(Of JObject)
        Dim results As New List(Of JObject)
        Dim dataset As JObject = FindById("datasets", query("datasetid"))
        If dataset Is Nothing Then Return results
        Dim monthly As Boolean = mData("frequencies")(dataset("id").ToString()).ToString() = "monthly"
        For Each station As JObject In Stations(New NameValueCollection From {{"datasetid", query("datasetid")}})
            If Not Has(New JArray(station("id")), query("stationid")) Then Continue For
            For Each datatypeId As String In query.GetValues("datatypeid")
                Dim datatype As JObject = FindById("datatypes", datatypeId)
                If datatype Is Nothing OrElse Not Has(station("datatypes"), datatypeId) Then Continue For
                Dim first As Date = {CDate(query("startdate")), CDate(station("mindate")), CDate(dataset("mindate"))}.Max()
                Dim last As Date = {CDate(query("enddate")), CDate(station("maxdate")), CDate(dataset("maxdate"))}.Min()
                Dim day As Date = first.Date
                If monthly AndAlso day.Day > 1 Then day = New Date(day.Year, day.Month, 1).AddMonths(1)
                While day <= last
                    If Not (If(monthly, day.Month = CInt(mData("gapMonth")), day.Day = CInt(mData("gapDay")))) Then
                        ' The rule: the data type's base, plus the station's offset, plus ten for each
                        ' month of the year, plus the day of the month.
                        results.Add(New JObject(New JProperty("date", day.ToString("yyyy-MM-ddTHH:mm:ss")),
                                                New JProperty("datatype", datatype("id")), New JProperty("station", station("id")),
                                                New JProperty("attributes", ",,W,"),
                                                New JProperty("value", CInt(datatype("base")) + CInt(station("offset")) + day.Month * 10 + day.Day)))
                    End If
                    day = If(monthly, day.AddMonths(1), day.AddDays(1))
                End While
            Next
        Next
        Dim byDate = results.OrderBy(Function(r) r("date").ToString())
        If query("sortorder") = "desc" Then Return byDate.Reverse()
        Return byDate
    End Function

    ''' <summary>
    ''' One page of a list: offset counts from 1, limit is 25 unless asked (1000 at most), and count
    ''' is the number of all matches. An empty list is {}.
    ''' </summary>
    Private Function Page(ByVal items As IEnumerable(Of JObject), ByVal query As NameValueCollection) As Reply
        Dim all As List(Of JObject) = items.ToList()
        If all.Count = 0 Then Return Reply.Json(New JObject())
        Dim offset As Integer = If(query("offset") Is Nothing, 1, CInt(query("offset")))
        Dim limit As Integer = Math.Min(If(query("limit") Is Nothing, 25, CInt(query("limit"))), 1000)
        If query("sortfield") IsNot Nothing Then
            all = all.OrderBy(Function(o) o(query("sortfield")).ToString()).ToList()
            If query("sortorder") = "desc" Then all.Reverse()
        End If
        Dim resultset As New JObject(New JProperty("offset", offset), New JProperty("count", all.Count), New JProperty("limit", limit))
        Return Reply.Json(New JObject(New JProperty("metadata", New JObject(New JProperty("resultset", resultset))),
                                      New JProperty("results", New JArray(all.Skip(offset - 1).Take(limit)))))
    End Function
End Class
