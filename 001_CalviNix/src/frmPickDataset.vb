' Downloads the census dataset catalog, shows it in a grid sorted by title, and opens a variables
' form for the dataset the user picks. Load only starts Timer1, and its tick fetches the catalog
' through the shared jsonResponseReader, keeps the parsed objects in datasetsHT, and copies them
' into a single DataTable inside mds. The filter button and the checkbox rebind the grid to new
' DataViews over that same table. Double-click or Next looks up the selected row's id in
' datasetsHT. It then shows a matching variables form from the parent's frmDict modally, or
' creates and registers one.
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.IO
Imports CensusDatabaseMgr

Public Class frmPickDataset
    ''' <summary>
    ''' PickVariables looks up entries here by the value of the hidden first grid column, the
    ''' dataset identifier.
    ''' </summary>
    Private datasetsHT As New Hashtable
    ''' <summary>
    ''' Holds at most one table, because only the first download's table is added. Every filter
    ''' reads Tables(0).
    ''' </summary>
    Private mds As New DataSet
    Private mdv As DataView
    Private mfrmParent As frmMain
    Private mPrefs As CensusPrefs

    Public parser As jsonResponseReader
    Public Sub New(ByVal frmParent As Form, ByRef rPrefs As CensusPrefs)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mfrmParent = frmParent
        ' The reader is built from the prefs and stored back on them, so code holding the prefs
        ' uses this same parser.
        parser = New jsonResponseReader(rPrefs)
        mPrefs = rPrefs
        mPrefs.parser = parser
    End Sub

    Private Sub frmPickDataset_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Under Mono a form hidden while a later step opened stays disabled when Back shows it again.
    ''' </summary>
    Private Sub frmPickDataset_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Visible Then Enabled = True
    End Sub

    Private Sub frmPickDataset_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.CenterToParent()
        Me.Text = "Census Bureau"
        CrumbLabel.Text = "Select Dataset"

        ' Deferring the download to a timer tick lets Load return and the form appear before the
        ' catalog is fetched.
        Timer1.Enabled = True
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Turned off first so the catalog is fetched only once per enable.
        Timer1.Enabled = False

        Dim url As String = mPrefs.ServerURL & "/data.json?key=" & mPrefs.APIKey
        Dim jsonReply As String = ""
        Dim errorMessage As String = ""
        Dim contentType As String = ""
        ' Failure text comes back in errorMessage, which is checked below before the reply is
        ' used.
        jsonReply = parser.DownloadData(Me, url, errorMessage, "DataSets", contentType)

        ' A cancelled download leaves the grid unbound, and mds stays without a table.
        If jsonReply.Equals("User cancelled") Then
            Return
        End If

        If errorMessage.Length > 0 Then
            MsgBox(errorMessage, vbCritical, "Census Database Error")
            Return
        End If

        Dim dt As New DataTable("DataSets")
        dt.Columns.Add("DataSetId")
        dt.Columns.Add("DataSetTitle")
        dt.Columns.Add("DataSetYear")
        dt.Columns.Add("DataSetPath")
        dt.Columns.Add("DataSetDescription")

        ' An empty reply or "{}" skips parsing, so the grid is bound to an empty table with the
        ' same columns.
        If jsonReply.Length > 0 And jsonReply.Equals("{}") = False Then
            datasetsHT = parser.ParseDataSetsResponse(jsonReply)
            Dim en As IDictionaryEnumerator = datasetsHT.GetEnumerator()
            While en.MoveNext()
                Dim entry As DictionaryEntry = en.Current
                Dim dso As jsonResponseReader.datasetObject
                dso = entry.Value

                Dim title As String = dso.title
                Dim year As String = dso.c_vintage
                Dim dataSetDescr As String = dso.description
                Dim dataSetPath As String = dso.c_dataset_path

                Dim dtid As String

                dtid = dso.identifier
                Dim dr As DataRow = dt.NewRow
                dr.Item("DataSetId") = dtid
                dr.Item("DataSetYear") = year
                dr.Item("DataSetTitle") = title
                dr.Item("DataSetDescription") = dataSetDescr
                dr.Item("DataSetPath") = dataSetPath
                dt.Rows.Add(dr)

            End While
        End If
        ' A table from any later tick is discarded, because the view always uses the first one.
        If mds.Tables.Count = 0 Then
            mds.Tables.Add(dt)
        End If
        mdv = New DataView(mds.Tables(0))
        mdv.Sort = "DataSetTitle"
        DataSetsGridView.DataSource = mdv

        ' Grid column indices follow the order the columns were added: 0 id, 1 title, 2 year, 3
        ' path, 4 description.
        DataSetsGridView.Columns(0).Visible = False ' dataset id
        DataSetsGridView.Columns(1).ReadOnly = True

        DataSetsGridView.Columns(1).HeaderText = "Dataset"
        DataSetsGridView.Columns(2).ReadOnly = True
        DataSetsGridView.Columns(2).HeaderText = "Year"
        DataSetsGridView.Columns(3).ReadOnly = True
        DataSetsGridView.Columns(3).HeaderText = "Path"
        DataSetsGridView.Columns(4).ReadOnly = True
        DataSetsGridView.Columns(4).HeaderText = "Description"

        DataSetsGridView.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        DataSetsGridView.Columns(2).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        DataSetsGridView.Columns(3).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        DataSetsGridView.Columns(1).Width = 200
        DataSetsGridView.Columns(2).Width = 60
        DataSetsGridView.Columns(3).Width = 100

        SelectionsLabel.Text = "Datasets: " & DataSetsGridView.RowCount.ToString

        ' If the box was unchecked, this raises CheckedChanged, which narrows the grid to
        ' timeseries rows right away.
        TimeSeriesOnlyCB.CheckState = CheckState.Checked
    End Sub

    ''' <summary>
    ''' Makes user text literal inside a DataView LIKE pattern. It brackets the wildcard and bracket
    ''' characters and doubles single quotes so the quoted literal stays closed. For example, "50%
    ''' a'b" becomes "50[%] a''b".
    ''' </summary>
    Private Function EscapeLikeValue(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In value
            Select Case c
                Case "["c, "]"c, "%"c, "*"c
                    sb.Append("[").Append(c).Append("]")
                Case "'"c
                    sb.Append("''")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    Private Sub ApplyFilter_Click(sender As Object, e As EventArgs) Handles ApplyFilter.Click
        ' A cancelled or failed catalog download left no table to filter.
        If mds.Tables.Count = 0 Then Return
        Dim cbstate As CheckState = TimeSeriesOnlyCB.CheckState
        Dim rowFilter As String = ""
        If cbstate = CheckState.Checked Then
            If FilterTB.TextLength > 0 Then
                Dim dv As New DataView(mds.Tables(0))
                ' When checked with text, the text must appear in title or description, and the
                ' path must also contain "timeseries".
                rowFilter = String.Format("(DataSetTitle like '%{0}%'  Or DataSetDescription like '%{0}%')  And DataSetPath like '%{1}%'", EscapeLikeValue(FilterTB.Text), "timeseries")
                dv.RowFilter = rowFilter
                DataSetsGridView.DataSource = dv
            Else
                Dim dv As New DataView(mds.Tables(0))
                rowFilter = String.Format("DataSetPath like '%{0}%'", "timeseries")
                dv.RowFilter = rowFilter
                DataSetsGridView.DataSource = dv
            End If
        Else
            Dim dv As New DataView(mds.Tables(0))
            ' When unchecked, the text is searched in all three columns. Empty text gives the
            ' pattern '%%'.
            rowFilter = String.Format("DataSetTitle like '%{0}%' Or DataSetPath like '%{0}%' Or DataSetDescription like '%{0}%'", EscapeLikeValue(FilterTB.Text))
            dv.RowFilter = rowFilter
            DataSetsGridView.DataSource = dv
        End If
        ' The count is shown only when some filter was applied.
        If FilterTB.TextLength > 0 OrElse cbstate = CheckState.Checked Then
            TotalFoundLabel.Text = DataSetsGridView.RowCount & " item(s) found"
        Else
            TotalFoundLabel.Text = ""
        End If
    End Sub

    Private Sub DataSetsGridView_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataSetsGridView.CellContentDoubleClick
        PickVariables()
        Return

    End Sub

    Private Sub PickVariables()
        If DataSetsGridView.SelectedRows.Count = 0 Then
            Return
        End If
        ' Only the first selected row is used. Its hidden column 0 supplies the key into
        ' datasetsHT.
        Dim i As Integer = DataSetsGridView.SelectedRows(0).Index
        Dim id As String = DataSetsGridView.Item(0, i).Value
        Dim dso As jsonResponseReader.datasetObject
        ' dso is Nothing when the id is not a key, and it is passed on as is.
        dso = datasetsHT.Item(id)
        ' Hidden rather than closed, so Back can show it again. The VisibleChanged handler
        ' re-enables it then.
        Me.Hide()

        Dim frmNames As New List(Of String)
        Dim frmPV As frmPickVariables = Nothing
        Dim bfound As Boolean = False
        For Each pair As KeyValuePair(Of String, Form) In mfrmParent.frmDict
            If TypeOf pair.Value Is frmPickVariables Then
                frmPV = pair.Value
                If frmPV.mdsInfo.identifier.Equals(id) Then
                    frmPV.StartPosition = FormStartPosition.CenterParent
                    frmPV.mbReload = False
                    frmPV.Size = Me.Size
                    frmPV.ShowDialog(mfrmParent)
                    bfound = True
                    Exit For
                End If
                ' Variables forms for other datasets met before a match are collected for removal.
                ' Once a match is shown the loop exits, so entries after it stay.
                frmNames.Add(pair.Key)
            End If
        Next

        ' Removal waits until after the loop, because changing frmDict inside its own For Each
        ' would throw.
        For Each frmName As String In frmNames ' close any existing variable forms
            mfrmParent.frmDict.Remove(frmName)
        Next
        If bfound = False Then
            frmPV = New frmPickVariables(mfrmParent, mPrefs, dso)
            ' The new form is registered under its Name so a later pick of the same dataset finds
            ' and reuses it.
            mfrmParent.frmDict.Add(frmPV.Name, frmPV)

            frmPV.StartPosition = FormStartPosition.CenterParent
            frmPV.Size = Me.Size
            frmPV.ShowDialog(mfrmParent)
        End If

    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        PickVariables()
    End Sub

    Private Sub TimeSeriesOnlyCB_CheckedChanged(sender As Object, e As EventArgs) Handles TimeSeriesOnlyCB.CheckedChanged
        If mds.Tables.Count = 0 Then Return
        Dim cbstate As CheckState = TimeSeriesOnlyCB.CheckState
        Dim dv As New DataView(mds.Tables(0))
        Dim rowFilter As String
        If cbstate = CheckState.Checked Then
            ' Checking the box searches "timeseries" in title, path and description and ignores
            ' the filter text. ApplyFilter instead requires it in the path.
            rowFilter = String.Format("DataSetTitle like '%{0}%' Or DataSetPath like '%{0}%' Or DataSetDescription like '%{0}%'", "timeseries")
            dv.RowFilter = rowFilter
        Else
            ' When unchecked with empty text, no RowFilter is set and every row shows.
            If FilterTB.TextLength > 0 Then
                rowFilter = String.Format("DataSetTitle like '%{0}%' Or DataSetPath like '%{0}%' Or DataSetDescription like '%{0}%'", EscapeLikeValue(FilterTB.Text))
                dv.RowFilter = rowFilter
            End If
        End If
        DataSetsGridView.DataSource = dv
        ' Unlike ApplyFilter, the count is always written here, even when no filter applies.
        TotalFoundLabel.Text = DataSetsGridView.RowCount & " item(s) found"
    End Sub
End Class
