Imports CensusDatabaseMgr

''' <summary>
''' The wizard's variables step: lists the dataset's variables with their labels. Next goes on to
''' the geography step, or to the required values, or straight to the series.
''' </summary>
Public Class frmPickVariables
    Dim mfrmParent As frmMain
    Dim mPrefs As CensusPrefs
    Public mdsInfo As jsonResponseReader.datasetObject
    ''' <summary>
    ''' False when the form is shown again: it keeps its list and ticks.
    ''' </summary>
    Public mbReload As Boolean = True
    ''' <summary>
    ''' Keyed by variable name without regard to case, so the name that cmdNext_Click cuts from a
    ''' list entry finds its entry even if its case differs from the downloaded key.
    ''' </summary>
    Dim mVariablesHT As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
    Dim mAllItems As New List(Of String)
    Dim mselectedOptionsList As New List(Of String)
    ''' <summary>
    ''' True while code rebuilds the list or sets SelectAllCB, so that those changes neither edit
    ''' mselectedOptionsList nor tick every shown item.
    ''' </summary>
    Dim mbSkipCheckChange As Boolean

    Public Sub New(frmParent As frmMain, ByRef rPrefs As CensusPrefs, ByRef rdsInfo As jsonResponseReader.datasetObject)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mfrmParent = frmParent
        mPrefs = rPrefs
        mdsInfo = rdsInfo
    End Sub

    Private Sub frmPickVariables_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Under Mono a form hidden while a later step opened stays disabled when Back shows it again.
    ''' </summary>
    Private Sub frmPickVariables_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Visible Then Enabled = True
    End Sub

    Private Sub frmPickVariables_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "US Census"
        SelectedItemsText.Text = "Select Variables:" & vbCrLf & vbCrLf & "DataSet: " & mdsInfo.title
        ' Load runs before the form is visible; the timer lets the download start once the form is
        ' shown.
        If mbReload Then
            Timer2.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Downloads the variables once the form shows, in FrmJobProgress.
    ''' </summary>
    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        Timer2.Enabled = False
        ' Cleared first, so a later show of this form does not download the variables again.
        mbReload = False
        mVariablesHT.Clear()
        Dim job As New jobDownloadVariables(mVariablesHT, "Getting variables", mPrefs.parser, mPrefs, mdsInfo)
        Dim frmProgress As New FrmJobProgress(job)
        frmProgress.ShowDialog(Me)
        ' The list is still built from whatever entries reached mVariablesHT before the error.
        If job.GetErrorMsg().Length > 0 Then
            MsgBox(job.GetErrorMsg(), MsgBoxStyle.Critical, "Census Database Error")
        End If
        mAllItems.Clear()
        For Each de As DictionaryEntry In mVariablesHT
            Dim variable As jsonResponseReader.variableObject = de.Value
            mAllItems.Add(variable.variableName & " - " & variable.label)
        Next
        ' Fills the list through the filter, so any text already in FindTextBox applies.
        btnFilter_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Shows the variables whose text holds the filter text. Ticks live in mselectedOptionsList, so
    ''' they survive a filter.
    ''' </summary>
    Private Sub btnFilter_Click(sender As Object, e As EventArgs) Handles btnFilter.Click
        mbSkipCheckChange = True
        VariablesCLB.BeginUpdate()
        VariablesCLB.Items.Clear()
        For Each item As String In mAllItems
            ' An empty filter text matches every item, since IndexOf of an empty string returns 0.
            If item.IndexOf(FindTextBox.Text, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                VariablesCLB.Items.Add(item, mselectedOptionsList.Contains(item))
            End If
        Next
        VariablesCLB.EndUpdate()
        ' Setting Checked raises CheckedChanged, which mbSkipCheckChange turns into a no-op. For
        ' example, 3 shown and 3 ticked ticks the box; 0 shown leaves it unticked.
        SelectAllCB.Checked = VariablesCLB.Items.Count > 0 AndAlso VariablesCLB.CheckedItems.Count = VariablesCLB.Items.Count
        mbSkipCheckChange = False
        If FindTextBox.Text.Length > 0 Then
            TotalFoundLabel.Text = VariablesCLB.Items.Count & " item(s) found"
        Else
            TotalFoundLabel.Text = ""
        End If
        UpdateLabel()
    End Sub

    Private Sub UpdateLabel()
        ' Counts against every variable, not only those shown: 2 ticks among 500 variables reads
        ' "2/500 selected." even while the filter shows 10.
        SelectionsLabel.Text = mselectedOptionsList.Count & "/" & mAllItems.Count & " selected."
    End Sub

    Private Sub VariablesCLB_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles VariablesCLB.ItemCheck
        If mbSkipCheckChange Then Return
        ' ItemCheck comes before the tick changes, so the new state is read from e.NewValue.
        Dim optionstr As String = VariablesCLB.Items.Item(e.Index).ToString
        ' Removing first keeps each item in the list at most once; a tick adds it back and an
        ' untick leaves it out.
        mselectedOptionsList.Remove(optionstr)
        If e.NewValue = CheckState.Checked Then
            mselectedOptionsList.Add(optionstr)
        End If
        UpdateLabel()
    End Sub

    Private Sub SelectAllCB_CheckedChanged(sender As Object, e As EventArgs) Handles SelectAllCB.CheckedChanged
        If Not mbSkipCheckChange Then
            ' Only the variables now shown are changed.
            For idx = 0 To VariablesCLB.Items.Count - 1
                ' Each SetItemChecked raises ItemCheck, which records the change in
                ' mselectedOptionsList.
                VariablesCLB.SetItemChecked(idx, SelectAllCB.Checked)
            Next
        End If
    End Sub

    Private Sub cmdBack_Click(sender As Object, e As EventArgs) Handles cmdBack.Click
        Me.Hide()
        ' frmDict holds the dataset step under its form Name, as RunWizard added it.
        mfrmParent.frmDict("frmPickDataset").Show()
    End Sub

    Private Sub cmdNext_Click(sender As Object, e As EventArgs) Handles cmdNext.Click
        If mselectedOptionsList.Count = 0 Then
            MsgBox("Please make a selection")
            Exit Sub
        End If
        Dim selectedVariables As New Hashtable
        For Each item As String In mselectedOptionsList
            ' The name is the text before the first " - ": "B01001_001E - Total" gives
            ' "B01001_001E".
            Dim name As String = Split(item, " - ")(0)
            ' Hashtable.Add throws on a duplicate key; mselectedOptionsList holds no duplicates.
            selectedVariables.Add(name, mVariablesHT(name))
        Next
        Dim geoInfoHT As Hashtable = mPrefs.parser.GetGeographyInfo(mdsInfo.c_geography_link)
        Dim requiredList As List(Of String) = mPrefs.parser.GetRequiredVariablesForUrl(Me, mdsInfo.accessURl)
        ' Nothing means the download was cancelled or failed, and the failure has been shown.
        If requiredList Is Nothing Then
            Exit Sub
        End If

        Me.Hide()
        Dim rtn As DialogResult
        ' The next step is the geography when the dataset has levels and none is keyed "000";
        ' otherwise the required values when there are any; otherwise the series.
        If geoInfoHT.Count > 0 AndAlso Not geoInfoHT.ContainsKey("000") Then
            Dim filterGeoDlgsHT As New Hashtable
            Dim frmGeo As New FrmPickGeo(mfrmParent, mPrefs, mdsInfo, selectedVariables, geoInfoHT, requiredList,
                                         filterGeoDlgsHT, 1, Nothing, Nothing)
            ' Step 1 is kept under key 0, one less than its step number, as FrmPickGeo's Back and
            ' frmPickSeries' Back read it.
            filterGeoDlgsHT.Add(0, frmGeo)
            ' Each step opens at the size of the one before.
            frmGeo.Size = Me.Size
            rtn = frmGeo.ShowDialog(mfrmParent)
        ElseIf requiredList.Count > 0 Then
            Dim frmPickRequire As New frmPickRequiredValues(mfrmParent, mPrefs, mdsInfo, requiredList, selectedVariables,
                                                            geoInfoHT, Nothing, New Hashtable, New Hashtable, "", 0,
                                                            New Hashtable, New Hashtable, 0)
            frmPickRequire.StartPosition = FormStartPosition.CenterParent
            frmPickRequire.Size = Me.Size
            rtn = frmPickRequire.ShowDialog(mfrmParent)
        Else
            Dim frmSeries As New frmPickSeries(mfrmParent, mPrefs, mdsInfo, selectedVariables, geoInfoHT, requiredList,
                                               Nothing, "", New Hashtable, New Hashtable, 0, New Hashtable, 0)
            frmSeries.Size = Me.Size
            rtn = frmSeries.ShowDialog(mfrmParent)
        End If
        ' An OK from the later steps is passed back to the form that opened this one. Any other
        ' result leaves this form's DialogResult unset.
        If rtn = DialogResult.OK Then
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

End Class
