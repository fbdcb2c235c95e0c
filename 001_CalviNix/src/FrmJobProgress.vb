Imports System.Threading

''' <summary>
''' Runs a job's DownloadTask off the UI thread and shows its progress. JobCompleted closes the
''' dialog with OK; Cancel asks the job to stop and closes it with Cancel.
''' </summary>
Public Class FrmJobProgress
    Private WithEvents mJob As BaseJob
    Private mThrd As Thread

    Public Sub New(ByVal job As BaseJob)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mJob = job
        Me.Text = job.GetTitle()
        ProgressBar1.Maximum = Math.Max(job.GetWorkUnits(), 1)
    End Sub

    Private Sub FrmJobProgress_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        mThrd = New Thread(New ParameterizedThreadStart(AddressOf mJob.DownloadTask))
        mThrd.IsBackground = True
        mThrd.Start(Nothing)
    End Sub

    ' The job raises its events on the worker thread, so each one is handed to the UI thread.
    Private Sub mJob_ResetProgress(viWorkUnits As Integer) Handles mJob.ResetProgress
        RunOnUI(Sub()
                        ProgressBar1.Maximum = Math.Max(viWorkUnits, 1)
                        ProgressBar1.Value = 0
                    End Sub)
    End Sub

    Private Sub mJob_UpdateProgress() Handles mJob.UpdateProgress
        RunOnUI(Sub() ProgressBar1.Value = Math.Min(ProgressBar1.Value + 1, ProgressBar1.Maximum))
    End Sub

    Private Sub mJob_ChangeProgressText(vsText As String) Handles mJob.ChangeProgressText
        RunOnUI(Sub() Label1.Text = vsText)
    End Sub

    Private Sub mJob_JobCompleted() Handles mJob.JobCompleted
        RunOnUI(Sub() DialogResult = DialogResult.OK)
    End Sub

    ''' <summary>
    ''' Events that come after the dialog has closed have nothing left to show.
    ''' </summary>
    Private Sub RunOnUI(ByVal action As Action)
        Try
            If IsHandleCreated Then BeginInvoke(action)
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        mJob.CancelOperation()
        DialogResult = DialogResult.Cancel
    End Sub

End Class
