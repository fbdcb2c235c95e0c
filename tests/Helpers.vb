' Forms and the process-wide download cache are shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The stand-in for both web services, started in this process on a free loopback port.
''' </summary>
Public Module Services
    Public Const CensusKey As String = "census-stand-in-key"
    Public Const NoaaToken As String = "noaa-stand-in-token"
    Private mStandIn As StandIn.ServiceStandIn

    ''' <summary>
    ''' A loopback listener that takes connections and never answers them.
    ''' </summary>
    Public Function SilentListener() As TcpListener
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Return listener
    End Function

    Public Function URLOf(listener As TcpListener) As String
        Return "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Public Function StartStandIn() As StandIn.ServiceStandIn
        Dim probe As TcpListener = SilentListener()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim standIn As New StandIn.ServiceStandIn(port)
        standIn.Start()
        Return standIn
    End Function

    Public Function BaseURL() As String
        If mStandIn Is Nothing Then mStandIn = StartStandIn()
        Return mStandIn.BaseURL
    End Function

    Public Function NewCensus(Optional key As String = CensusKey) As CensusDatabaseMgr
        Dim mgr As New CensusDatabaseMgr()
        mgr.mPrefs.ServerURL = BaseURL() & "/census"
        mgr.mPrefs.APIKey = key
        Return mgr
    End Function

    ''' <summary>
    ''' The name = value rows of a COM-style attributes array, by name.
    ''' </summary>
    Public Function Attributes(attr As Object) As Dictionary(Of String, Object)
        Dim table As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To attr.GetUpperBound(0)
            table(attr(i, 0)) = attr(i, 1)
        Next
        Return table
    End Function

    Public Function NewNoaa() As NOAADatabaseMgr
        Dim mgr As New NOAADatabaseMgr()
        mgr.mPrefs.ServerURL = BaseURL() & "/noaa"
        mgr.mPrefs.APIKey = NoaaToken
        Return mgr
    End Function
End Module

''' <summary>
''' Plays the user while a call shows its forms: each step is tried on every tick of a timer, which
''' also ticks inside the modal loops of those forms, until it returns True.
''' </summary>
Public Class UiDriver
    Private ReadOnly mSteps As New List(Of KeyValuePair(Of String, Func(Of Boolean)))
    Private mNext As Integer
    Private ReadOnly mStarted As Date = Now
    Private WithEvents mTimer As New Timer With {.Interval = 100}
    Public Failure As String

    Public Function [Step](name As String, stepFunc As Func(Of Boolean)) As UiDriver
        mSteps.Add(New KeyValuePair(Of String, Func(Of Boolean))(name, stepFunc))
        mTimer.Start()
        Return Me
    End Function

    ''' <summary>
    ''' The steps not taken yet; with a failure, what went wrong.
    ''' </summary>
    Public Sub AssertDone()
        mTimer.Stop()
        Assert.Null(Failure)
        Assert.Equal(mSteps.Count, mNext)
    End Sub

    ''' <summary>
    ''' Stops the steps; how many were taken.
    ''' </summary>
    Public Function StepsTaken() As Integer
        mTimer.Stop()
        Return mNext
    End Function

    Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
        If mNext >= mSteps.Count Then
            mTimer.Stop()
            Return
        End If
        Dim current As Integer = mNext
        If (Now - mStarted).TotalSeconds > 60 Then
            Fail("timed out at step " & mSteps(current).Key)
            Return
        End If
        mNext += 1
        Try
            If Not mSteps(current).Value.Invoke() Then mNext = current
        Catch ex As Exception
            Fail(mSteps(current).Key & ": " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Closing every form ends every modal loop, so the call under test returns; frmMain closes itself
    ''' once its steps have closed.
    ''' </summary>
    Private Sub Fail(reason As String)
        mTimer.Stop()
        If Failure Is Nothing Then Failure = reason
        For Each frm As Form In Application.OpenForms.Cast(Of Form)().Reverse().ToList()
            If Not TypeOf frm Is frmMain Then frm.Close()
        Next
    End Sub

    ''' <summary>
    ''' The shown, usable form of that type, or Nothing.
    ''' </summary>
    Public Shared Function Shown(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible AndAlso f.Enabled)
    End Function

    Public Shared Function Ctl(Of T As Control)(frm As Form, name As String) As T
        Return CType(frm.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Runs an action from the form's message queue: Mono's timer does not tick while its own tick
    ''' handler waits in a modal loop, so whatever may open a modal form is posted.
    ''' </summary>
    Public Shared Sub Post(frm As Form, action As Action)
        frm.BeginInvoke(action)
    End Sub

    Public Shared Sub Click(frm As Form, name As String)
        Dim button As Button = Ctl(Of Button)(frm, name)
        Post(frm, Sub() button.PerformClick())
    End Sub

    ''' <summary>
    ''' Cancels the wait dialog that is shown, if any; True when there was one.
    ''' </summary>
    Public Shared Function CancelWait() As Boolean
        Dim frm = Shown(Of frmWait)()
        If frm Is Nothing Then Return False
        Click(frm, "cmdCancel")
        Return True
    End Function

    ''' <summary>
    ''' Closes the message box that is shown, if any; True when there was one.
    ''' </summary>
    Public Shared Function CloseMessageBox() As Boolean
        Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name.Contains("MessageBox"))
        If box Is Nothing Then Return False
        box.Close()
        Return True
    End Function

    ''' <summary>
    ''' Ticks the items of a checked list whose text starts with one of the given texts.
    ''' </summary>
    Public Shared Sub Tick(list As CheckedListBox, ParamArray starts() As String)
        For i As Integer = 0 To list.Items.Count - 1
            Dim text As String = list.Items(i).ToString()
            If starts.Any(Function(s) text.StartsWith(s)) Then list.SetItemChecked(i, True)
        Next
    End Sub
End Class
