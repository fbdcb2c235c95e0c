' Shows a wait dialog while a background thread performs one HTTP GET. The thread keeps the body,
' the content type or an error message for the caller to read through the getter functions.
' Loading the form starts the thread with the URL and token bundle and enables a 400 ms timer.
' Once the thread has flagged that it started, each tick checks whether it has ended and sets the
' dialog result from whether an error was recorded; while it runs, the tick animates one to three
' dots on the label. Cancel stops the timer, aborts a running thread and hides the form with a
' Cancel result.
Imports System.Threading
Imports System.Net

Public Class frmWait

    Dim miDotCnt As Integer = 0
    Dim mdLastEvent As Date
    Public mbCancelled As Boolean

    Private msMsg As String = ""
    Private msErrorMsg As String = ""
    Private msContentType As String = ""
    Private mThrd As Thread
    Private msContents As String = ""
    Private mStatusCode As HttpStatusCode = HttpStatusCode.MultipleChoices
    Private mbDownloadTaskStarted As Boolean = False
    ''' <summary>
    ''' Lock object guarding mbDownloadTaskStarted, which the download thread writes and the timer
    ''' tick reads.
    ''' </summary>
    Private mObj As Object = New Object
    Dim downloadData As New DownloadInputData

    Public Sub New(ByVal vsMsg As String, ByVal vsURL As String, registrationKey As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        miDotCnt = 0
        ' An old date makes the first timer check see at least a second elapsed, so the first dot
        ' appears on the first tick after the thread starts.
        mdLastEvent = #1/1/1999#
        mbCancelled = False
        msMsg = "Getting " & vsMsg
        downloadData.surl = vsURL
        downloadData.vRegKey = registrationKey
    End Sub

    Public Function GetErrorMsg() As String
        Return (msErrorMsg)
    End Function

    Public Function GetContentType() As String
        Return (msContentType)
    End Function

    Public Function GetContent() As String
        Return (msContents)
    End Function

    Public Function GetResponseCode() As HttpStatusCode
        Return (mStatusCode)
    End Function


    Private Sub frmWait_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Cursor = Cursors.WaitCursor

        If msMsg.Length > 0 Then
            Label1.Text = msMsg
        End If

        mbDownloadTaskStarted = False
        mThrd = New Thread(New ParameterizedThreadStart(AddressOf Me.DownloadTask))
        ' A background thread cannot keep the process alive after the UI exits.
        mThrd.IsBackground = True
        mThrd.Start(downloadData)

        'Set the interval for timer ticks to 400 ms.
        TimerProgress.Interval = 400

        'Start the timer.
        TimerProgress.Enabled = True

    End Sub


    Public Sub DownloadTask(ByVal data As Object)
        Dim sURL As String

        ' The timer ignores the thread until this flag is set, and only then reads IsAlive to
        ' decide whether the download finished.
        SyncLock mObj
            mbDownloadTaskStarted = True
        End SyncLock

        sURL = CType(data, DownloadInputData).surl

        Try
            Dim receiveStream As IO.Stream
            Dim objResponse As WebResponse = Nothing
            Dim objReader As IO.StreamReader
            Dim objWebReq As HttpWebRequest


            ' SecurityProtocol is process-wide, so this choice of TLS 1.2 also applies to any
            ' later requests in the process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            objWebReq = CType(WebRequest.Create(New Uri(sURL)), HttpWebRequest)
            Try
                objWebReq.Method = "GET"
                objWebReq.KeepAlive = False
                ' The registration key travels in a custom header named token.
                objWebReq.Headers("token") = CType(data, DownloadInputData).vRegKey
                objResponse = objWebReq.GetResponse()

                ' Error statuses normally arrive as a WebException, so this catches success codes
                ' other than 200, such as 204.
                If DirectCast(objResponse, System.Net.HttpWebResponse).StatusCode <> HttpStatusCode.OK Then
                    msErrorMsg = "Could not get response object"
                    Exit Sub
                End If

                If objResponse Is Nothing Then
                    msErrorMsg = "Could not get response object"
                    Exit Sub
                End If

                receiveStream = objResponse.GetResponseStream()
                objReader = New System.IO.StreamReader(receiveStream)
                Dim webstring As String = objReader.ReadToEnd
                msContents = webstring
                objReader.Close()
                msContentType = DirectCast(objResponse, System.Net.HttpWebResponse).ContentType

            Catch we As WebException
                ' A server error reply supplies its status description; failures with no response,
                ' such as a timeout or name lookup failure, fall back to the exception text.
                If we.Response IsNot Nothing Then
                    msErrorMsg = CType(we.Response, System.Net.HttpWebResponse).StatusDescription
                Else
                    msErrorMsg = we.Message
                End If
            Finally
                ' Release resources of response object.

                objWebReq = Nothing
                ' Runs even after the early Exit Sub above, so the connection is released on every
                ' path.
                If Not objResponse Is Nothing Then
                    objResponse.Close()
                    objResponse = Nothing
                End If
            End Try

        Catch ex As Threading.ThreadAbortException

        Catch ex As Exception
            ' Catches other failures, such as a malformed URL rejected by the Uri constructor.
            msErrorMsg = ex.Message

        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        TimerProgress.Enabled = False
        cmdCancel.Enabled = False
        mbCancelled = True
        Label1.Text = "Cancelling..."
        If mThrd.IsAlive Then
            mThrd.Abort()
        End If
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Hide()
    End Sub

    Private Sub TimerProgress_Tick(sender As Object, e As EventArgs) Handles TimerProgress.Tick
        Dim lblTextOld As String

        SyncLock mObj
            If Not mbDownloadTaskStarted Then
                Exit Sub
            End If
        End SyncLock

        ' Once the thread has ended, an empty error message means the body was read. Setting
        ' DialogResult on a modal form closes it.
        If Not mThrd.IsAlive Then
            If msErrorMsg.Length > 0 Then
                DialogResult = System.Windows.Forms.DialogResult.No
                TimerProgress.Enabled = False
            Else
                DialogResult = System.Windows.Forms.DialogResult.OK
            End If
            Exit Sub
        End If

        If mbCancelled Then
            Exit Sub
        End If

        If DateDiff(DateInterval.Second, mdLastEvent, Now) >= 1 Then
            mdLastEvent = Now
            miDotCnt += 1
            ' Cycles the count 1, 2, 3, 1, and so on, one step per elapsed second.
            If miDotCnt = 4 Then
                miDotCnt = 1
            End If
            lblTextOld = Label1.Text
            ' Strips the old dots so the label ends with exactly miDotCnt dots; for example,
            ' "Getting data.." with a count of 3 becomes "Getting data...".
            Do While lblTextOld.EndsWith(".")
                lblTextOld = Mid(lblTextOld, 1, lblTextOld.Length - 1)
            Loop
            For i As Integer = 1 To miDotCnt
                lblTextOld = lblTextOld & "."
            Next
            Label1.Text = lblTextOld
        End If

    End Sub

End Class
