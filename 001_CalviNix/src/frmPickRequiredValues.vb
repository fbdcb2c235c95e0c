' A wizard step dialog where the user ticks the values of one required dataset field per step,
' before the series dialog opens. Step 0 downloads the distinct values of every required field
' from the dataset's access URL, using the geography chosen earlier. Later steps are built with
' that table and show the field at their own step index. Each step registers itself in a table
' shared by all steps and keyed by step index, so Back and Next reuse hidden forms. Next stores
' the ticked values under the field name in a shared selections table, then opens the next step
' modally or, after the last field, the series dialog.
Imports System.ComponentModel
Imports System.Drawing
Imports CensusDatabaseMgr

Public Class frmPickRequiredValues
    Dim mfrmParent As frmMain
    Public mPrefs As CensusPrefs
    Public mdsInfo As jsonResponseReader.datasetObject
    Dim mRequiredList As List(Of String)
    ''' <summary>
    ''' Shared across every step: maps a step index to the dialog for that step. Back and Next look
    ''' up neighbouring steps here, so each form must be stored under its own index.
    ''' </summary>
    Public mfilterOptionsDlgsHT As Hashtable
    ''' <summary>
    ''' Maps a field name to its list of distinct values. Step 0 fills it from the download, and
    ''' later steps receive the filtered table through the constructor.
    ''' </summary>
    Dim mrequiredItemsInfo As New Hashtable
    ''' <summary>
    ''' True makes Load start Timer2, which fills the list. Back and Next clear it on a form they
    ''' show again, so that form keeps its list and ticks.
    ''' </summary>
    Public mbReloadFrm As Boolean = True
    Public mRequired As String
    Public mSelectedVariables As Hashtable
    Dim mgeolist As New List(Of String)
    Dim mGeoInfoHT As Hashtable
    Public mGeoQueryStr As String
    Dim mfilterGeoDlgsHT As New Hashtable
    ''' <summary>
    ''' Index of the geography dialog that precedes this chain. Back at step 0 returns to the dialog
    ''' stored at one less than this value.
    ''' </summary>
    Dim mPreReqIdx As Integer
    Dim mForPredicate As String = ""
    ''' <summary>
    ''' Position of this step in the chain. It selects both the field shown and this form's key in
    ''' mfilterOptionsDlgsHT.
    ''' </summary>
    Public mpickRequiredIdx As Integer
    ''' <summary>
    ''' Name of the field this step edits, taken from the key at mpickRequiredIdx. It is also the
    ''' key under which the selection is saved.
    ''' </summary>
    Dim mOption As String = ""
    ''' <summary>
    ''' While True, ItemCheck leaves mselectedOptionsList alone and SelectAllCB_CheckedChanged does
    ''' nothing. It is set around changes the code itself makes to the controls.
    ''' </summary>
    Dim mbSkipCheckChange As Boolean
    ''' <summary>
    ''' Values the user has ticked on this step, in tick order. They are kept apart from the list
    ''' box, so a search that hides items does not drop them.
    ''' </summary>
    Dim mselectedOptionsList As New List(Of String)
    ''' <summary>
    ''' Caps how many names each side of the selection summary lists.
    ''' </summary>
    Dim mMaxFilters As Integer = 20
    ''' <summary>
    ''' Shared table mapping a field name to its selected values. It is handed on to every later
    ''' step and to the series dialog.
    ''' </summary>
    Dim mRequiredSelections As Hashtable
    ''' <summary>
    ''' Holds one '&amp;for=...&amp;in=...' query fragment for each geography entry that has parent
    ''' levels. It is built in Load.
    ''' </summary>
    Dim mqueryParamsList As New List(Of String)
    ''' <summary>
    ''' This step's selection when it last went Next.
    ''' </summary>
    Dim mNextSelection As String = ""

    ''' <summary>
    ''' Stores the state passed along the chain. The tables are shared objects, so whatever one step
    ''' adds to them, such as its form or its selections, is seen by the other steps.
    ''' </summary>
    Public Sub New(frmParent As Form, ByRef rPrefs As CensusPrefs, ByRef rdsInfo As jsonResponseReader.datasetObject,
                   ByRef requiredList As List(Of String), ByRef rvariablesHT As Hashtable,
                   ByRef rGeoInfoHT As Hashtable, ByRef rGeoList As List(Of String),
                   ByRef filterGeoDlgsHT As Hashtable, ByRef requiredItemsInfo As Hashtable,
                   forPredicate As String, preReqIdx As Integer, ByRef requiredSelections As Hashtable,
                   ByRef filterOptionsDlgsHT As Hashtable, ByRef pickRequiredIdx As Integer)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        mfrmParent = frmParent
        mPrefs = rPrefs
        mdsInfo = rdsInfo
        mfilterGeoDlgsHT = filterGeoDlgsHT
        mRequiredList = requiredList
        mRequired = String.Join(",", mRequiredList)
        mSelectedVariables = rvariablesHT
        mGeoInfoHT = rGeoInfoHT
        mgeolist = rGeoList
        mPreReqIdx = preReqIdx
        mForPredicate = forPredicate
        mpickRequiredIdx = pickRequiredIdx
        mbSkipCheckChange = False
        mGeoQueryStr = mForPredicate
        mfilterOptionsDlgsHT = filterOptionsDlgsHT
        mRequiredSelections = requiredSelections
        mrequiredItemsInfo = requiredItemsInfo
    End Sub

    ''' <summary>
    ''' A form whose window is destroyed reports Cancel, so a caller waiting in ShowDialog sees
    ''' Cancel.
    ''' </summary>
    Private Sub frmPickRequiredValues_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        Me.DialogResult = DialogResult.Cancel
    End Sub


    ''' <summary>
    ''' Under Mono a form hidden while a later step opened stays disabled when Back shows it again.
    ''' </summary>
    Private Sub frmPickRequiredValues_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Visible Then Enabled = True
    End Sub


    Private Sub frmPickRequiredValues_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim qstr As String = ""
        Dim inq As String = ""
        Dim fullqueryStr As String = ""

        If mgeolist IsNot Nothing Then
            For Each gstr In mgeolist
                ' Each entry lists geography levels separated by '__': the last is the target
                ' level and the others are its parents. Example: 'state=06__county=001__tract=*'
                ' gives '&for=tract:*&in=state:06+county:001'.
                Dim geoAr() = Split(gstr, "__")
                ' A single-level entry sets qstr only. Only entries with parents reach
                ' mqueryParamsList, and when that list ends up empty, GetRequiredVariablesData
                ' uses mForPredicate instead.
                If geoAr.Count = 1 Then
                    Dim geoStr = geoAr(0).Replace("=", ":")
                    qstr = "&for=" & geoStr
                Else
                    Dim IsFirst As Boolean = True
                    qstr = "&for=" & geoAr(geoAr.Count - 1).Replace("=", ":")
                    For Ic = 0 To geoAr.Count - 2
                        Dim geostr = geoAr(Ic).Replace("=", ":")
                        ' Parent levels are joined with +, as in in=state:06+county:001.
                        If IsFirst Then
                            inq = "&in="
                        Else
                            inq += "+"
                        End If
                        inq += geostr
                        IsFirst = False
                    Next
                    fullqueryStr = qstr & inq
                    mqueryParamsList.Add(fullqueryStr)
                End If
            Next
        End If

        ' Registers this form under its step index unless a form is already there, so that Back
        ' from the next step can find it.
        If Not mfilterOptionsDlgsHT.ContainsKey(mpickRequiredIdx) Then
            mfilterOptionsDlgsHT.Add(mpickRequiredIdx, Me)
        End If

        ' The list is filled on a timer tick rather than in Load. This lets the form appear before
        ' the possibly slow download in Timer2_Tick.
        If mbReloadFrm Then
            Timer2.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the list box applies the new state, so counts read there would be one
    ''' behind. This one-shot tick runs after the change and refreshes the select-all box and the
    ''' labels.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        RestoreSelectAllCB()
        UpdateLabel()
    End Sub

    ''' <summary>
    ''' Ticks the select-all box only when no search text is entered and every item of a non-empty
    ''' list is ticked. The guard flag stops this change from being treated as a user click, which
    ''' would re-tick or untick every item.
    ''' </summary>
    Private Sub RestoreSelectAllCB()
        Dim selectallCheckstate As Boolean = False
        If FindTextBox.TextLength <= 0 AndAlso
            RequiredOptionsCLB.Items.Count = RequiredOptionsCLB.CheckedItems.Count AndAlso
            RequiredOptionsCLB.Items.Count > 0 Then
            selectallCheckstate = True
        End If
        mbSkipCheckChange = True
        SelectAllCB.Checked = selectallCheckstate
        mbSkipCheckChange = False
    End Sub


    ''' <summary>
    ''' Returns a table mapping each required field name to its distinct values, in first-seen
    ''' order. One request goes out per geography query fragment, or a single one using
    ''' mForPredicate when there are none. A cancelled or failed download returns whatever was
    ''' gathered before it.
    ''' </summary>
    Public Function GetRequiredVariablesData() As Hashtable
        Dim requiredDataHT As New Hashtable
        Dim IsTimeInReq As Boolean = False
        Dim requiredstr = ""
        Dim requiredDataAr(,) As String = New String(-1, -1) {}
        Dim IsFirst As Boolean = False

        If mRequiredList.Count > 0 Then
            ' 'time' is left out of the get= list. When time, year or quarter is required, a time
            ' range parameter is appended instead.
            For Each reqvariable In mRequiredList
                If reqvariable.Equals("time") Then
                    Continue For
                End If
                If IsFirst Then
                    requiredstr += ","
                End If
                requiredstr += reqvariable
                IsFirst = True
            Next
        End If

        If mRequiredList.Contains("time") OrElse mRequiredList.Contains("year") OrElse mRequiredList.Contains("quarter") Then
            IsTimeInReq = True
        End If

        Dim stimeQry As String = ""
        Dim accessURL As String = mdsInfo.accessURl & "?get=" & requiredstr
        If IsTimeInReq = True Then
            ' The range starts at 2010 and ends at today's calendar year.
            stimeQry = "&time=" & "from+2010+to+" & Date.Today.Year
        End If

        Dim errorMsg As String = ""
        Dim contentType = ""
        Dim response As String = ""

        Dim queryStrList As New List(Of String)
        Dim withQueryStr As String = ""

        If mqueryParamsList.Count > 0 Then
            For Each str As String In mqueryParamsList
                ' Each URL is built in this order: access URL, get list, one geography fragment,
                ' optional time range, then the user's key.
                withQueryStr = accessURL & str & stimeQry & "&key=" & mPrefs.APIKey
                queryStrList.Add(withQueryStr)
            Next
        Else
            withQueryStr = accessURL & mForPredicate & stimeQry & "&key=" & mPrefs.APIKey
            queryStrList.Add(withQueryStr)
        End If


        For Each str As String In queryStrList
            response = mPrefs.parser.DownloadData(Me, str, errorMsg, "Required Variables", contentType)

            ' The download helper signals a cancel with this exact string.
            If response.Equals("User cancelled") Then
                Return requiredDataHT
            End If

            ' A non-empty errorMsg reports a failed download.
            If errorMsg.Length > 0 Then
                MsgBox(mdsInfo.accessURl & " " & "returned an error.", MsgBoxStyle.Critical, "Census Database Error")
                Return requiredDataHT
            End If

            If response.Length > 0 And Not (response.Equals("")) Then
                requiredDataAr = mPrefs.parser.ParseJSONDataToArray(response)

                ' Each first-index row of the parsed array is read as one field: column 0 holds
                ' its name and columns 1 onward hold its values. Rows whose name is not a required
                ' field are skipped.
                Dim rowCount As Integer = requiredDataAr.GetUpperBound(0)
                For rowPos As Integer = 0 To rowCount
                    Dim ReqDataStr As New List(Of String)
                    Dim filterFieldname As String = requiredDataAr(rowPos, 0)
                    If mRequiredList.Contains(filterFieldname) Then
                        For colPos As Integer = 1 To requiredDataAr.GetUpperBound(1)
                            Dim value = requiredDataAr(rowPos, colPos)
                            ' Duplicates are dropped while first-seen order is kept. For example,
                            ' values 06, 06, 01 become 06, 01.
                            If Not ReqDataStr.Contains(value) Then
                                ReqDataStr.Add(value)
                            End If
                        Next
                        ' When several URLs return the same field, only the first download's
                        ' values are kept.
                        If requiredDataHT(filterFieldname) Is Nothing Then
                            requiredDataHT.Add(filterFieldname, ReqDataStr)
                        End If
                    End If
                Next
            End If
        Next

        GetRequiredVariablesData = requiredDataHT
    End Function

    ''' <summary>
    ''' Goes back one step: to the previous value step if there is one, else to the last geography
    ''' dialog, else to the variables form held by the parent. The form shown has its reload flag
    ''' cleared, so it keeps its list and ticks.
    ''' </summary>
    Private Sub cmdBack_Click(sender As Object, e As EventArgs) Handles cmdBack.Click
        Me.Hide()
        If mpickRequiredIdx > 0 Then
            ' The decremented index is handed to the earlier form, so it knows its own step when
            ' it moves on again.
            mpickRequiredIdx -= 1
            Dim frmPickRequire As frmPickRequiredValues = mfilterOptionsDlgsHT(mpickRequiredIdx)
            If frmPickRequire IsNot Nothing Then
                frmPickRequire.mbReloadFrm = False
                frmPickRequire.mpickRequiredIdx = mpickRequiredIdx
                frmPickRequire.StartPosition = FormStartPosition.CenterParent
                frmPickRequire.Show()
                Exit Sub
            End If
        ElseIf mfilterGeoDlgsHT.Count > 0 Then
            ' Geography dialogs are keyed by prerequisite index, so mPreReqIdx - 1 is the last one
            ' shown before these steps.
            Dim pickGeoDlg As FrmPickGeo = mfilterGeoDlgsHT.Item(mPreReqIdx - 1)
            If pickGeoDlg IsNot Nothing Then
                pickGeoDlg.mbReloadFrm = False
                pickGeoDlg.mPreReqIdx = mPreReqIdx
                pickGeoDlg.StartPosition = FormStartPosition.CenterParent
                pickGeoDlg.Show()
                Exit Sub
            End If
        Else
            ' With no geography steps, the first frmPickVariables found in the parent's form
            ' dictionary is shown at this form's size.
            For Each kvp As KeyValuePair(Of String, Form) In mfrmParent.frmDict
                If TypeOf kvp.Value Is frmPickVariables Then
                    Dim frmPickVariables As frmPickVariables = kvp.Value
                    frmPickVariables.mbReload = False
                    frmPickVariables.Size = Me.Size
                    frmPickVariables.StartPosition = mfrmParent.StartPosition
                    frmPickVariables.Show()
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Saves this step's ticks under the field name, then advances. An empty selection stops here
    ''' with a prompt.
    ''' </summary>
    Private Sub cmdNext_Click(sender As Object, e As EventArgs) Handles cmdNext.Click
        If mselectedOptionsList.Count > 0 Then
            If mRequiredSelections Is Nothing Then
                mRequiredSelections = New Hashtable
            End If
            If Not mRequiredSelections.ContainsKey(mOption) Then
                ' The stored value is this form's own list object, so ticks changed later on this
                ' form also change the saved selection.
                mRequiredSelections.Add(mOption, mselectedOptionsList)
            Else
                mRequiredSelections(mOption) = mselectedOptionsList
            End If
        Else
            MsgBox("Please make a selection")
            Exit Sub
        End If

        mpickRequiredIdx += 1

        ' The joined string keeps tick order. The same values ticked in a different order
        ' therefore count as a different selection and rebuild the next step.
        Dim currSelection As String = String.Join(",", mselectedOptionsList)
        Me.Hide()

        ' Another step follows when the value table holds a field at the new index. Example: with
        ' three fields, Next on step 0 gives index 1 and opens step 1, while Next on step 2 gives
        ' index 3 and opens the series dialog.
        If mRequiredList.Count > 1 AndAlso mrequiredItemsInfo.Count > mpickRequiredIdx Then
            ' A missing key yields Nothing from a Hashtable, which leads to building the step's
            ' form.
            Dim frmPickRequire As frmPickRequiredValues = mfilterOptionsDlgsHT.Item(mpickRequiredIdx)
            If frmPickRequire Is Nothing Then
                frmPickRequire = New frmPickRequiredValues(mfrmParent, mPrefs, mdsInfo,
                                 mRequiredList, mSelectedVariables, mGeoInfoHT, mgeolist,
                                 mfilterGeoDlgsHT, mrequiredItemsInfo,
                                 mForPredicate, mPreReqIdx, mRequiredSelections, mfilterOptionsDlgsHT,
                                 mpickRequiredIdx)
                If Not mfilterOptionsDlgsHT.ContainsKey(mpickRequiredIdx) Then
                    mfilterOptionsDlgsHT.Add(mpickRequiredIdx, frmPickRequire)
                End If
            Else
                Dim lastSelection As String = mNextSelection
                ' The next step keeps its list and ticks only when this step's selection is the one
                ' it last went Next with. Otherwise a fresh form replaces it in the shared table.
                If currSelection.Equals(lastSelection) Then
                    frmPickRequire.mbReloadFrm = False
                Else
                    frmPickRequire = New frmPickRequiredValues(mfrmParent, mPrefs, mdsInfo, mRequiredList,
                                                       mSelectedVariables, mGeoInfoHT, mgeolist, mfilterGeoDlgsHT,
                                                       mrequiredItemsInfo, mForPredicate,
                                                       mPreReqIdx, mRequiredSelections, mfilterOptionsDlgsHT, mpickRequiredIdx)
                    ' Replacing the entry removes the stale form from the shared table, so a later
                    ' Back reaches the rebuilt form.
                    mfilterOptionsDlgsHT(mpickRequiredIdx) = frmPickRequire
                End If
            End If
            frmPickRequire.mpickRequiredIdx = mpickRequiredIdx
            ' Recorded before the next step is shown, so the next Next from this form can compare
            ' against it.
            mNextSelection = currSelection

            frmPickRequire.StartPosition = FormStartPosition.CenterParent
            ' Steps are shown modally, one inside another. When a later step ends with OK and this
            ' form was itself shown modally, setting its DialogResult closes it too, which unwinds
            ' the chain.
            Dim rtn As DialogResult = frmPickRequire.ShowDialog(mfrmParent)
            If rtn = DialogResult.OK Then
                Me.DialogResult = DialogResult.OK
                Exit Sub
            ElseIf rtn = Windows.Forms.DialogResult.Retry Then
                Me.Hide()
                mpickRequiredIdx -= 1
                frmPickRequire = mfilterGeoDlgsHT(mpickRequiredIdx)
                frmPickRequire.mpickRequiredIdx = mpickRequiredIdx
                frmPickRequire.Show()
                Exit Sub
            End If
        Else
            openPickSeriesDlg()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Opens the series dialog for the current variables and geography. An existing one in the
    ''' parent's form dictionary is reused, with its earlier state, when both its geography string
    ''' and variables string match. Otherwise a new one is built with reload on, registered in the
    ''' dictionary by name, and shown modally at this form's size.
    ''' </summary>
    Private Sub openPickSeriesDlg()

        Dim IsFound As Boolean = False
        Dim frmSeries As frmPickSeries = Nothing
        Dim IsDuplicate As Boolean = False
        Me.Hide()
        Dim variables = New List(Of String)
        ' Variables are listed in the selected-variables table's enumeration order. The string
        ' must match the series form's stored one exactly for that form to be reused.
        For Each elem As DictionaryEntry In mSelectedVariables
            variables.Add(elem.Key.ToString)
        Next
        Dim requiredVariablesStr = String.Join(",", variables)
        Dim geoStr As String = ""
        If mgeolist IsNot Nothing Then
            geoStr = String.Join(",", mgeolist)
        End If
        For Each kvp As KeyValuePair(Of String, Form) In mfrmParent.frmDict
            If TypeOf kvp.Value Is frmPickSeries Then
                frmSeries = kvp.Value
                If (geoStr.Equals(frmSeries.mFilterQryStr) AndAlso
                     requiredVariablesStr.Equals(frmSeries.mvariablesStr)) Then
                    frmSeries.mbReload = False
                    frmSeries.StartPosition = FormStartPosition.CenterParent
                    frmSeries.Size = Me.Size
                    frmSeries.ShowDialog(mfrmParent)
                    IsFound = True
                    Exit For
                Else
                    ' A series form that does not match marks a removal from the parent's
                    ' dictionary.
                    IsDuplicate = True
                End If
            End If
        Next

        ' The removal happens after the loop because the dictionary must not change while it is
        ' being enumerated. It removes the form last held in frmSeries.
        If IsDuplicate Then
            mfrmParent.frmDict.Remove(frmSeries.Name)
        End If

        If Not IsFound Then
            frmSeries = New frmPickSeries(mfrmParent, mPrefs, mdsInfo, mSelectedVariables,
                                        mGeoInfoHT, mRequiredList, mgeolist,
                                        geoStr, mRequiredSelections, mfilterGeoDlgsHT,
                                        mPreReqIdx, mfilterOptionsDlgsHT, mpickRequiredIdx)
            frmSeries.mbReload = True
            mfrmParent.frmDict.Add(frmSeries.Name, frmSeries)
            frmSeries.StartPosition = FormStartPosition.CenterParent
            frmSeries.Size = Me.Size
            frmSeries.ShowDialog(mfrmParent)
        End If
    End Sub

    ''' <summary>
    ''' Shows the tick count and a one-line summary. With the select-all box ticked the summary
    ''' reads All, and with nothing ticked it reads None. Otherwise it uses whichever is shorter:
    ''' the ticked list or an 'All except' list of unticked values. Example: with ten values and
    ''' nine ticked, the single unticked value gives the shorter 'All except' text.
    ''' </summary>
    Private Sub UpdateLabel()
        Dim checked As Integer = RequiredOptionsCLB.CheckedItems.Count
        Dim total As Integer = RequiredOptionsCLB.Items.Count
        SelectionsLabel.Text = checked & "/" & total & " selected."

        Dim filterDescr = GetCurrentFilterDescription()
        If filterDescr.GetNegDescr.Equals("*") Or filterDescr.GetPosDescr.Equals("*") Then
            SelectedItemsText.Text = mOption.ToUpper() & " filters: All"
        ElseIf filterDescr.GetPosDescr.Equals("") Then
            SelectedItemsText.Text = mOption.ToUpper() & " filters: None"
        Else
            Dim posFilterStr As String = mOption.ToUpper() & " filters: " & filterDescr.GetPosDescr
            Dim negFilterStr As String = mOption.ToUpper() & " filters: All except " & filterDescr.GetNegDescr
            If posFilterStr.Length > negFilterStr.Length AndAlso filterDescr.GetNegDescr.Length > 0 Then
                SelectedItemsText.Text = negFilterStr
            Else
                SelectedItemsText.Text = posFilterStr
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps mselectedOptionsList in step with user clicks. The state read here is the one before
    ''' the click, because ItemCheck fires before the change is applied.
    ''' </summary>
    Private Sub RequiredOptionsCLB_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles RequiredOptionsCLB.ItemCheck
        Dim IsItemFound As Boolean
        Dim myChkState As CheckState = RequiredOptionsCLB.GetItemCheckState(e.Index)
        If Not mbSkipCheckChange Then
            Dim optionstr As String = RequiredOptionsCLB.Items.Item(e.Index).ToString
            IsItemFound = mselectedOptionsList.Contains(optionstr)
            If myChkState = CheckState.Checked Then
                'if item to be UnChecked - remove it
                If IsItemFound Then
                    mselectedOptionsList.Remove(optionstr)
                End If
            Else
                'if item to be checked and not in list - Add it
                If Not IsItemFound Then
                    mselectedOptionsList.Add(optionstr)
                End If
            End If
        End If
        ' Programmatic changes cancel any pending refresh. User changes start Timer1, so the
        ' labels update once the new state is applied.
        If Not mbSkipCheckChange Then
            Timer1.Enabled = True
        Else
            Timer1.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Ticks or unticks every item currently listed, so with a search active only the matching
    ''' items change. Each SetItemChecked raises ItemCheck with the guard off, so
    ''' mselectedOptionsList follows.
    ''' </summary>
    Private Sub SelectAllCB_CheckedChanged(sender As Object, e As EventArgs) Handles SelectAllCB.CheckedChanged
        If Not mbSkipCheckChange Then
            For idx = 0 To RequiredOptionsCLB.Items.Count - 1
                RequiredOptionsCLB.SetItemChecked(idx, (SelectAllCB.CheckState = CheckState.Checked))
            Next
            UpdateLabel()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the search text. The guard flag is held for the whole rebuild, so
    ''' clearing and re-adding items does not alter the saved selection.
    ''' </summary>
    Private Sub btnFilter_Click(sender As Object, e As EventArgs) Handles btnFilter.Click
        Dim ItemsCount As Integer = 0
        mbSkipCheckChange = True
        If FindTextBox.Text.Length = 0 Or FindTextBox.Text.Equals("") Then
            ' With empty search text, the field is picked again from the key at this step's
            ' position in the value table's key order, and its full list is restored.
            mOption = mrequiredItemsInfo.Keys.Cast(Of Object)()(mpickRequiredIdx).ToString()
            Dim varList As List(Of String) = mrequiredItemsInfo(mOption)
            If varList.Count > 0 Then
                RequiredOptionsCLB.Items.Clear()
                For Each operand In varList
                    RequiredOptionsCLB.Items.Add(operand)
                Next
            End If
            SelectionsLabel.Visible = True
        End If

        Dim i As Integer = -1
        ' Each filter searches the field's full value list, not the items an earlier filter left.
        ' A failed download left no list.
        Dim fitems As List(Of Object) =
         (From it In If(CType(mrequiredItemsInfo(mOption), List(Of String)), New List(Of String)).Cast(Of Object)()
          Where it.ToString.IndexOf(FindTextBox.Text, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList
        ' BeginUpdate and EndUpdate stop the list box from redrawing for each added item.
        RequiredOptionsCLB.BeginUpdate()
        RequiredOptionsCLB.Items.Clear()
        For Each citem In fitems
            i = RequiredOptionsCLB.Items.Add(citem)
            ' Re-ticks values selected before the search, so ticks survive both narrowing and
            ' widening the list.
            If mselectedOptionsList.Contains(citem.ToString) Then
                RequiredOptionsCLB.SetItemChecked(i, True)
            End If
        Next
        RequiredOptionsCLB.EndUpdate()
        ItemsCount = RequiredOptionsCLB.Items.Count

        ' While a search is active, the found count replaces the selection count label.
        If FindTextBox.Text.Length > 0 Then
            SelectionsLabel.Visible = False
            TotalFoundLabel.Text = ItemsCount & " item(s) found"
        Else
            TotalFoundLabel.Text = ""
            SelectionsLabel.Visible = True
            UpdateLabel()
        End If
        mbSkipCheckChange = False
    End Sub

    ''' <summary>
    ''' Holds two summary strings: the ticked values and the unticked ones. '*' in both means all,
    ''' and empty in both means none.
    ''' </summary>
    Private Class DescriptionInfo
        Dim msDescrPos As String
        Dim msDescrNeg As String
        Public Sub New(vsPosStr As String, vsNegStr As String)
            msDescrPos = vsPosStr
            msDescrNeg = vsNegStr
        End Sub

        Public Function GetPosDescr() As String
            Return msDescrPos
        End Function

        Public Function GetNegDescr() As String
            Return msDescrNeg
        End Function
    End Class

    ''' <summary>
    ''' Builds the summary pair. A select-all box in any state other than unchecked gives '*'.
    ''' Unchecked with nothing ticked gives empty strings. Otherwise it lists the unticked and the
    ''' ticked values, each cut to the first mMaxFilters names and joined by a comma and space.
    ''' </summary>
    Private Function GetCurrentFilterDescription() As DescriptionInfo
        Dim vDscr As DescriptionInfo = Nothing
        If SelectAllCB.CheckState = CheckState.Unchecked AndAlso
            RequiredOptionsCLB.CheckedItems.Count > 0 Then
            Dim includeList As New List(Of String)
            Dim excludeList As New List(Of String)
            For Ic = 0 To RequiredOptionsCLB.Items.Count - 1
                If RequiredOptionsCLB.GetItemChecked(Ic) = False Then
                    Dim nstr As String = RequiredOptionsCLB.Items(Ic)
                    excludeList.Add(nstr)
                End If
            Next
            For Idx = 0 To mMaxFilters - 1
                If Idx < RequiredOptionsCLB.CheckedItems.Count Then
                    Dim pstr As String = RequiredOptionsCLB.CheckedItems(Idx)
                    includeList.Add(pstr)
                End If
            Next
            Dim maxDisplayItems As Integer = mMaxFilters
            Dim filterNotValuesList As String = String.Join(", ", excludeList.ToArray.Take(maxDisplayItems))
            Dim filterValuesList As String = String.Join(", ", includeList.ToArray.Take(maxDisplayItems))
            vDscr = New DescriptionInfo(filterValuesList, filterNotValuesList)
        ElseIf SelectAllCB.CheckState = CheckState.Unchecked AndAlso
            RequiredOptionsCLB.CheckedItems.Count = 0 Then
            vDscr = New DescriptionInfo("", "")
        Else
            vDscr = New DescriptionInfo("*", "*")
        End If
        Return vDscr
    End Function

    ''' <summary>
    ''' One-shot loader run after Load. Only step 0 downloads, and it drops 'time' and 'cell_value'
    ''' so the table holds only fields the user chooses. Later steps get that table through the
    ''' constructor.
    ''' </summary>
    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        Timer2.Enabled = False
        Me.Text = "US Census"
        SelectedItemsText.Text = "Select Required Options:" & vbCrLf & vbCrLf & "DataSet: " & mdsInfo.title
        mOption = mRequiredList(mpickRequiredIdx)
        If mpickRequiredIdx = 0 Then
            ' A wait cursor is shown while the download blocks.
            Me.Cursor = Cursors.WaitCursor
            mrequiredItemsInfo = GetRequiredVariablesData()
            Me.Cursor = Cursors.Default
            Dim vnewHT As Hashtable = New Hashtable
            For Each it As DictionaryEntry In mrequiredItemsInfo
                Dim reqField As String = it.Key
                If Not reqField.Equals("time") And Not reqField.Equals("cell_value") Then
                    vnewHT.Add(reqField, it.Value)
                End If
            Next
            mrequiredItemsInfo = vnewHT
        End If

        ' A failed or cancelled download leaves the table empty and the list blank.
        If mrequiredItemsInfo.Count > 0 Then
            ' The field shown is the key at this step's position in the table's key order, which
            ' overrides the name first read from mRequiredList.
            mOption = mrequiredItemsInfo.Keys.Cast(Of Object)()(mpickRequiredIdx).ToString()
            Dim varList As List(Of String) = mrequiredItemsInfo(mOption)
            If varList.Count > 0 Then
                For Each operand In varList
                    RequiredOptionsCLB.Items.Add(operand)
                Next
            End If
        End If

        UpdateLabel()
    End Sub

End Class
