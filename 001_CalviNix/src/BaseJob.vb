''' <summary>
''' Abstract base for background jobs. It holds a title, a cancellation flag that subclasses check,
''' and an error message that stays empty unless a failure is recorded. Subclasses implement
''' DownloadTask and GetWorkUnits. They fire the progress, text, reset and completion events through
''' the public Raise helpers, because Visual Basic lets only the declaring class raise its events.
''' </summary>
Public MustInherit Class BaseJob
    Implements IJob

    Protected mbCancelled As Boolean
    Protected msTitle As String
    Protected msErrorMsg As String

    Public Sub New(vsTitle As String)
        msTitle = vsTitle
        mbCancelled = False
        msErrorMsg = ""
    End Sub

    Public MustOverride Sub DownloadTask(data As Object) Implements IJob.DownloadTask
    Public MustOverride Function GetWorkUnits() As Integer Implements IJob.GetWorkUnits

    Public Sub CancelOperation() Implements IJob.CancelOperation
        mbCancelled = True
    End Sub

    Public Function GetErrorMsg() As String Implements IJob.GetErrorMsg
        Return msErrorMsg
    End Function

    Public Function GetTitle() As String Implements IJob.GetTitle
        Return msTitle
    End Function

    Public Sub RaiseUpdateProgress()
        RaiseEvent UpdateProgress()
    End Sub

    Public Sub RaiseChangeProgressText(vsText As String)
        RaiseEvent ChangeProgressText(vsText)
    End Sub

    Public Sub RaiseJobCompleted()
        RaiseEvent JobCompleted()
    End Sub

    Public Sub RaiseResetProgress(viWorkUnits As Integer)
        RaiseEvent ResetProgress(viWorkUnits)
    End Sub

    Public Event UpdateProgress()
    Public Event JobCompleted()
    Public Event ChangeProgressText(vsText As String)
    Public Event ResetProgress(viWorkUnits As Integer)

End Class
