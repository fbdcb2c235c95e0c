Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' STAND-IN, not the real services: a small working replacement for the two web services that the
''' back ends read, the US Census Data API (under /census) and the NOAA Climate Data Online web
''' services v2 (under /noaa). It listens on 127.0.0.1 on the port given on its command line and
''' computes every answer from its data files, census.json and noaa.json.
''' </summary>
Public Class ServiceStandIn
    Private mListener As New HttpListener()
    Private mCensus As CensusStandIn
    Private mNoaa As NoaaStandIn
    Public ReadOnly BaseURL As String

    Public Sub New(ByVal port As Integer)
        Dim dataDir As String = Path.GetDirectoryName(New Uri(GetType(ServiceStandIn).Assembly.CodeBase).LocalPath)
        BaseURL = "http://127.0.0.1:" & port
        mCensus = New CensusStandIn(JObject.Parse(File.ReadAllText(Path.Combine(dataDir, "census.json"))), BaseURL & "/census")
        mNoaa = New NoaaStandIn(JObject.Parse(File.ReadAllText(Path.Combine(dataDir, "noaa.json"))))
        mListener.Prefixes.Add(BaseURL & "/")
    End Sub

    Public Sub Start()
        mListener.Start()
        Dim thrd As New Thread(AddressOf Serve)
        thrd.IsBackground = True
        thrd.Start()
    End Sub

    Public Sub [Stop]()
        mListener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = mListener.GetContext()
            Catch ex As Exception
                ' The listener was stopped.
                Exit Do
            End Try
            ThreadPool.QueueUserWorkItem(Sub() Answer(context))
        Loop
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim reply As Reply
        Try
            Dim urlPath As String = request.Url.AbsolutePath
            If urlPath.StartsWith("/census/") Then
                reply = mCensus.Answer(urlPath.Substring("/census".Length), request.QueryString)
            ElseIf urlPath.StartsWith("/noaa/") Then
                reply = mNoaa.Answer(urlPath.Substring("/noaa".Length), request.QueryString, request.Headers("token"))
            Else
                reply = New Reply(404, "text/plain", "not found")
            End If
        Catch ex As Exception
            reply = New Reply(500, "text/plain", ex.Message)
        End Try
        Try
            Dim body() As Byte = Encoding.UTF8.GetBytes(reply.Body)
            context.Response.StatusCode = reply.Status
            context.Response.ContentType = reply.ContentType
            context.Response.ContentLength64 = body.Length
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Catch ex As Exception
            ' The client has gone.
        End Try
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Dim standIn As New ServiceStandIn(CInt(args(0)))
        standIn.Start()
        Console.WriteLine("Stand-in for the Census and NOAA web services: " & standIn.BaseURL & "/census and " & standIn.BaseURL & "/noaa")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Class

Public Class Reply
    Public Status As Integer
    Public ContentType As String
    Public Body As String

    Public Sub New(ByVal vStatus As Integer, ByVal vContentType As String, ByVal vBody As String)
        Status = vStatus
        ContentType = vContentType
        Body = vBody
    End Sub

    Public Shared Function Json(ByVal token As JToken) As Reply
        Return New Reply(200, "application/json;charset=utf-8", token.ToString(Newtonsoft.Json.Formatting.None))
    End Function
End Class
