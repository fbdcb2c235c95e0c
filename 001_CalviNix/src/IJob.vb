''' <summary>
''' A download job that a progress dialog or a caller runs: BaseJob implements it.
''' </summary>
Public Interface IJob
    Sub DownloadTask(data As Object)
    Function GetWorkUnits() As Integer
    Sub CancelOperation()
    Function GetErrorMsg() As String
    Function GetTitle() As String
End Interface
