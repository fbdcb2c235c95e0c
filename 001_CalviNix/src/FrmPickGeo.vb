Imports CensusDatabaseMgr

''' <summary>
''' The wizard's geography step, one form per step. Step 1 picks a geography level; a level that
''' requires others asks for those first, one step each, and every later step lists only the units
''' within the earlier picks. Each pick is kept as its codes, such as state=06__county=001.
''' </summary>
Public Class FrmPickGeo
    Dim mfrmParent As frmMain
    Dim mPrefs As CensusPrefs
    Dim mdsInfo As jsonResponseReader.datasetObject
    Dim mSelectedVariables As Hashtable
    Dim mGeoInfoHT As Hashtable
    Dim mRequiredList As List(Of String)
    Dim mfilterGeoDlgsHT As Hashtable
    ''' <summary>
    ''' The levels to pick, the prerequisites first and the level picked in step 1 last.
    ''' </summary>
    Dim mGeoLevels As List(Of String)
    ''' <summary>
    ''' The picks of the step before, whose units this step lists.
    ''' </summary>
    Dim mParentGeoList As List(Of String)
    ''' <summary>
    ''' This step's number, counted from 1; the form is kept in filterGeoDlgsHT under one less.
    ''' </summary>
    Public mPreReqIdx As Integer
    Public mbReloadFrm As Boolean = True

    Public Sub New(frmParent As frmMain, ByRef rPrefs As CensusPrefs, ByRef rdsInfo As jsonResponseReader.datasetObject,
                   ByRef rvariablesHT As Hashtable, ByRef rGeoInfoHT As Hashtable, ByRef requiredList As List(Of String),
                   ByRef filterGeoDlgsHT As Hashtable, preReqIdx As Integer,
                   geoLevels As List(Of String), parentGeoList As List(Of String))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mfrmParent = frmParent
        mPrefs = rPrefs
        mdsInfo = rdsInfo
        mSelectedVariables = rvariablesHT
        mGeoInfoHT = rGeoInfoHT
        mRequiredList = requiredList
        mfilterGeoDlgsHT = filterGeoDlgsHT
        mPreReqIdx = preReqIdx
        mGeoLevels = geoLevels
        mParentGeoList = parentGeoList
    End Sub

    Private Sub FrmPickGeo_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Under Mono a form hidden while a later step opened stays disabled when Back shows it again.
    ''' </summary>
    Private Sub FrmPickGeo_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Visible Then Enabled = True
    End Sub

    Private Sub FrmPickGeo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "US Census"
        If mbReloadFrm Then
            Timer2.Enabled = True
        End If
    End Sub

    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        Timer2.Enabled = False
        If mGeoLevels Is Nothing Then
            ' Step 1 offers every level of the dataset, in the order of their level codes.
            SelectedItemsText.Text = "Select Geography:" & vbCrLf & vbCrLf & "DataSet: " & mdsInfo.title
            Dim levelCodes As New List(Of String)
            For Each code As String In mGeoInfoHT.Keys
                levelCodes.Add(code)
            Next
            levelCodes.Sort()
            For Each code As String In levelCodes
                GeoLevelCB.Items.Add(CType(mGeoInfoHT(code), jsonResponseReader.fipObject).name)
            Next
        Else
            GeoLevelCB.Items.Add(mGeoLevels(mGeoLevels.Count - 1))
            GeoLevelCB.SelectedIndex = 0
            GeoLevelCB.Enabled = False
        End If
    End Sub

    Private Sub GeoLevelCB_SelectedIndexChanged(sender As Object, e As EventArgs) Handles GeoLevelCB.SelectedIndexChanged
        If mPreReqIdx = 1 Then
            Dim level As String = GeoLevelCB.SelectedItem.ToString
            mGeoLevels = New List(Of String)
            For Each geo As jsonResponseReader.fipObject In mGeoInfoHT.Values
                If geo.name.Equals(level) Then
                    mGeoLevels.AddRange(geo.prereqList)
                End If
            Next
            mGeoLevels.Add(level)
        End If
        ListUnits()
    End Sub

    ''' <summary>
    ''' Lists the units of this step's level, within each pick of the step before. The name field
    ''' and the URL that lists them come from the dataset's entry in geoSettings.json; without one,
    ''' NAME and the dataset's accessURL.
    ''' </summary>
    Private Sub ListUnits()
        Dim level As String = mGeoLevels(mPreReqIdx - 1)
        Dim nameField As String = "NAME"
        Dim listURL As String = mdsInfo.accessURl
        For Each dsObj As dsGeoObject In ReadJsonGeoConfig().Values
            If mdsInfo.c_dataset_path IsNot Nothing AndAlso mdsInfo.c_dataset_path.Contains(dsObj.dsPath) AndAlso dsObj.geoInfoHT IsNot Nothing Then
                If dsObj.geoInfoHT.ContainsKey("Default") Then nameField = dsObj.geoInfoHT("Default")
                If dsObj.geoInfoHT.ContainsKey("UseURL") Then listURL = dsObj.geoInfoHT("UseURL")
                For Each geoSpec As geoSpecificAttributes In dsObj.geoAttrs
                    If level.Equals(geoSpec.name) Then
                        If geoSpec.useName IsNot Nothing Then nameField = geoSpec.useName
                        If geoSpec.useURL IsNot Nothing Then listURL = geoSpec.useURL
                    End If
                Next
            End If
        Next

        SelectedItemsText.Text = "Select " & level & ":" & vbCrLf & vbCrLf & "DataSet: " & mdsInfo.title
        GeoUnitsCLB.Items.Clear()
        Dim parents As New List(Of String) From {""}
        If mParentGeoList IsNot Nothing Then
            parents = mParentGeoList
        End If
        For Each parent As String In parents
            Dim inList As New List(Of String)
            If parent.Length > 0 Then
                For Each geoPart As String In Split(parent, "__")
                    inList.Add(geoPart.Replace("=", ":"))
                Next
            End If
            Dim geoTitleList As New List(Of String) From {nameField}
            mPrefs.parser.GetGeographies(listURL, New List(Of String), inList, "&for=" & level & ":*", level, geoTitleList)
            For Each label As String In geoTitleList
                GeoUnitsCLB.Items.Add(label)
            Next
        Next
        SelectionsLabel.Text = "0/" & GeoUnitsCLB.Items.Count & " selected."
    End Sub

    Private Sub GeoUnitsCLB_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles GeoUnitsCLB.ItemCheck
        Dim checkedCount As Integer = GeoUnitsCLB.CheckedItems.Count + If(e.NewValue = CheckState.Checked, 1, -1)
        SelectionsLabel.Text = checkedCount & "/" & GeoUnitsCLB.Items.Count & " selected."
    End Sub

    ''' <summary>
    ''' The codes of each ticked unit, from the label GetGeographies gives it: the unit
    ''' "Alameda County, California (state=06,county=001)" gives state=06__county=001.
    ''' </summary>
    Public Function GetGeoList() As List(Of String)
        Dim geoList As New List(Of String)
        For Each label As String In GeoUnitsCLB.CheckedItems
            Dim codes As String = label.Substring(label.LastIndexOf(" (") + 2).TrimEnd(")"c)
            geoList.Add(codes.Replace(",", "__"))
        Next
        Return geoList
    End Function

    ''' <summary>
    ''' The for clause of the last level's picks, such as &amp;for=state:06,41.
    ''' </summary>
    Public Function GetForPredicate(geoList As List(Of String)) As String
        Dim codes As New List(Of String)
        For Each geo As String In geoList
            Dim geoAr() As String = Split(geo, "__")
            codes.Add(Split(geoAr(geoAr.Count - 1), "=")(1))
        Next
        Return "&for=" & mGeoLevels(mGeoLevels.Count - 1) & ":" & String.Join(",", codes)
    End Function

    Private Sub cmdBack_Click(sender As Object, e As EventArgs) Handles cmdBack.Click
        Me.Hide()
        If mPreReqIdx > 1 Then
            Dim pickGeoDlg As FrmPickGeo = mfilterGeoDlgsHT(mPreReqIdx - 2)
            pickGeoDlg.mbReloadFrm = False
            pickGeoDlg.Show()
        Else
            Dim frmPV As frmPickVariables = mfrmParent.frmDict("frmPickVariables")
            frmPV.mbReload = False
            frmPV.Show()
        End If
    End Sub

    Private Sub cmdNext_Click(sender As Object, e As EventArgs) Handles cmdNext.Click
        Dim geoList As List(Of String) = GetGeoList()
        If geoList.Count = 0 Then
            MsgBox("Please make a selection")
            Exit Sub
        End If
        Me.Hide()

        Dim rtn As DialogResult
        If mPreReqIdx < mGeoLevels.Count Then
            Dim pickGeoDlg As New FrmPickGeo(mfrmParent, mPrefs, mdsInfo, mSelectedVariables, mGeoInfoHT, mRequiredList,
                                             mfilterGeoDlgsHT, mPreReqIdx + 1, mGeoLevels, geoList)
            mfilterGeoDlgsHT(mPreReqIdx) = pickGeoDlg
            pickGeoDlg.Size = Me.Size
            rtn = pickGeoDlg.ShowDialog(mfrmParent)
        ElseIf mRequiredList.Count > 0 Then
            Dim frmPickRequire As New frmPickRequiredValues(mfrmParent, mPrefs, mdsInfo, mRequiredList, mSelectedVariables,
                                                            mGeoInfoHT, geoList, mfilterGeoDlgsHT, New Hashtable,
                                                            GetForPredicate(geoList), mPreReqIdx, New Hashtable, New Hashtable, 0)
            frmPickRequire.StartPosition = FormStartPosition.CenterParent
            frmPickRequire.Size = Me.Size
            rtn = frmPickRequire.ShowDialog(mfrmParent)
        Else
            Dim frmSeries As New frmPickSeries(mfrmParent, mPrefs, mdsInfo, mSelectedVariables, mGeoInfoHT, mRequiredList,
                                               geoList, String.Join(",", geoList), New Hashtable, mfilterGeoDlgsHT,
                                               mPreReqIdx, New Hashtable, 0)
            frmSeries.Size = Me.Size
            rtn = frmSeries.ShowDialog(mfrmParent)
        End If
        If rtn = DialogResult.OK Then
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

End Class
