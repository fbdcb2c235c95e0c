Imports CensusDatabaseMgr

''' <summary>
''' The wizard's last step: combines the picked variables, geography and required values into
''' series ids, lists them ticked, and Finish hands the ticked ids to frmMain.
''' </summary>
Public Class frmPickSeries
    Dim mfrmParent As frmMain
    Dim mdsInfo As jsonResponseReader.datasetObject
    Dim mgeolist As List(Of String)
    Dim mRequiredSelections As Hashtable
    Dim mfilterGeoDlgsHT As Hashtable
    Dim mPreReqIdx As Integer
    Dim mfilterOptionsDlgsHT As Hashtable
    Dim mpickRequiredIdx As Integer
    ''' <summary>
    ''' The geography picks and the variables, joined with commas, that the ids were built from.
    ''' </summary>
    Public mFilterQryStr As String
    Public mvariablesStr As String
    Public mbReload As Boolean = True

    Public Sub New(frmParent As Form, ByRef rPrefs As CensusPrefs, ByRef rdsInfo As jsonResponseReader.datasetObject,
                   ByRef rvariablesHT As Hashtable, ByRef rGeoInfoHT As Hashtable, ByRef requiredList As List(Of String),
                   ByRef rGeoList As List(Of String), geoStr As String, ByRef requiredSelections As Hashtable,
                   ByRef filterGeoDlgsHT As Hashtable, preReqIdx As Integer,
                   ByRef filterOptionsDlgsHT As Hashtable, pickRequiredIdx As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mfrmParent = frmParent
        mdsInfo = rdsInfo
        mgeolist = rGeoList
        mFilterQryStr = geoStr
        mRequiredSelections = requiredSelections
        mfilterGeoDlgsHT = filterGeoDlgsHT
        mPreReqIdx = preReqIdx
        mfilterOptionsDlgsHT = filterOptionsDlgsHT
        mpickRequiredIdx = pickRequiredIdx
        Dim variables As New List(Of String)
        For Each elem As DictionaryEntry In rvariablesHT
            variables.Add(elem.Key.ToString)
        Next
        mvariablesStr = String.Join(",", variables)
    End Sub

    Private Sub frmPickSeries_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub frmPickSeries_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "US Census"
        SelectedItemsText.Text = "Select Series:" & vbCrLf & vbCrLf & "DataSet: " & mdsInfo.title
    End Sub

    ''' <summary>
    ''' The ids are built each time the step shows, since the values picked in the steps before may
    ''' have changed; shown again (mbReload False), it keeps the ticks taken off.
    ''' </summary>
    Private Sub frmPickSeries_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Not Visible Then Return
        Dim unticked As New List(Of String)
        If Not mbReload Then
            unticked = SeriesCLB.Items.Cast(Of String).Except(SeriesCLB.CheckedItems.Cast(Of String)).ToList()
        End If
        mbReload = False
        SeriesCLB.Items.Clear()
        For Each id As String In BuildSeriesIds()
            SeriesCLB.Items.Add(id, Not unticked.Contains(id))
        Next
        UpdateLabel()
    End Sub

    ''' <summary>
    ''' One id for each combination of a variable, a geography pick and a value of each required
    ''' variable, in the form BuildParamsListForObject reads back:
    ''' dataset___VARIABLE__STATE=06__COUNTY=001__REQUIRED=value. GetData matches geography names in
    ''' upper case, so every name after the variable is upper-cased.
    ''' </summary>
    Public Function BuildSeriesIds() As List(Of String)
        Dim toCombine As New List(Of String())
        toCombine.Add(mvariablesStr.Split(","c))
        If mgeolist IsNot Nothing AndAlso mgeolist.Count > 0 Then
            Dim geos As New List(Of String)
            For Each geo As String In mgeolist
                Dim geoParts As New List(Of String)
                For Each geoPart As String In Split(geo, "__")
                    Dim keyVal() As String = Split(geoPart, "=")
                    geoParts.Add(keyVal(0).ToUpper & "=" & keyVal(1))
                Next
                geos.Add(String.Join("__", geoParts))
            Next
            toCombine.Add(geos.ToArray)
        End If
        If mRequiredSelections IsNot Nothing Then
            For Each de As DictionaryEntry In mRequiredSelections
                Dim name As String = de.Key.ToString.ToUpper
                toCombine.Add(CType(de.Value, List(Of String)).Select(Function(v) name & "=" & v).ToArray)
            Next
        End If

        Dim ids As New List(Of String)
        For Each combination As String() In New BuildSeriesList().Combine(toCombine.ToArray)
            ids.Add(mdsInfo.identifier & "___" & String.Join("__", combination))
        Next
        Return ids
    End Function

    Private Sub UpdateLabel()
        SelectionsLabel.Text = SeriesCLB.CheckedItems.Count & "/" & SeriesCLB.Items.Count & " selected."
    End Sub

    Private Sub SeriesCLB_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles SeriesCLB.ItemCheck
        Dim checkedCount As Integer = SeriesCLB.CheckedItems.Count + If(e.NewValue = CheckState.Checked, 1, -1)
        SelectionsLabel.Text = checkedCount & "/" & SeriesCLB.Items.Count & " selected."
    End Sub

    ''' <summary>
    ''' Back goes to the last values step, else to the last geography step, else to the variables.
    ''' </summary>
    Private Sub cmdBack_Click(sender As Object, e As EventArgs) Handles cmdBack.Click
        Me.Hide()
        If mpickRequiredIdx > 0 AndAlso mfilterOptionsDlgsHT.ContainsKey(mpickRequiredIdx - 1) Then
            Dim frmPickRequire As frmPickRequiredValues = mfilterOptionsDlgsHT(mpickRequiredIdx - 1)
            frmPickRequire.mbReloadFrm = False
            frmPickRequire.mpickRequiredIdx = mpickRequiredIdx - 1
            frmPickRequire.Show()
        ElseIf mfilterGeoDlgsHT.Count > 0 Then
            Dim pickGeoDlg As FrmPickGeo = mfilterGeoDlgsHT(mPreReqIdx - 1)
            pickGeoDlg.mbReloadFrm = False
            pickGeoDlg.mPreReqIdx = mPreReqIdx
            pickGeoDlg.Show()
        Else
            Dim frmPV As frmPickVariables = mfrmParent.frmDict("frmPickVariables")
            frmPV.mbReload = False
            frmPV.Show()
        End If
    End Sub

    Private Sub cmdNext_Click(sender As Object, e As EventArgs) Handles cmdNext.Click
        If SeriesCLB.CheckedItems.Count = 0 Then
            MsgBox("Please make a selection")
            Exit Sub
        End If
        mfrmParent.mSeriesIds.Clear()
        For Each id As String In SeriesCLB.CheckedItems
            mfrmParent.mSeriesIds.Add(id)
        Next
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
