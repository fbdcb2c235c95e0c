''' <summary>
''' Turns the readers' tables into the COM-style arrays that the host reads: one copy for both back
''' ends.
''' </summary>
Public Class clsUtil

    Public Shared Sub ConvertHT_2_ObjectArray(ByRef attr As Object, seriesAttributeInfo As Hashtable)
        Dim myCount As Integer = seriesAttributeInfo.Count
        Dim i As Integer = 0

        ' The result has one row per entry: the key in column 0, the value in column 1, in
        ' Hashtable enumeration order. An empty table gives zero rows.
        attr = New Object(myCount - 1, 1) {}

        ' for each series
        For Each s As DictionaryEntry In seriesAttributeInfo

            attr(i, 0) = s.Key
            attr(i, 1) = s.Value
            i += 1


        Next
    End Sub

    ''' <summary>
    ''' ids and vals share an index. A value that is neither numeric nor NA is left at 0.0, the
    ''' Double default. IsNumeric follows the current culture.
    ''' </summary>
    Public Shared Sub ConvertHT_2_ObjectArray(ByRef seriesObservationInfo As Dictionary(Of String, String), ByRef vals As Object, ByRef ids As Object)
        'convert seriesInforamtion. Dictionary of dates w/ Nas to Data array
        Dim vCount As Integer = 0
        Dim vNumOfValues As Integer = seriesObservationInfo.Count
        ids = New String(vNumOfValues - 1) {}
        'vals as doubles
        vals = New Double(vNumOfValues - 1) {}

        'move through a list and add whatever information is in seriesInforamtion into 'ids' and then push 'id' into the dataframe
        For Each row As KeyValuePair(Of String, String) In seriesObservationInfo

            ids(vCount) = row.Key

            'if val is numeric add it to the vals
            If IsNumeric(row.Value) Then
                vals(vCount) = CDbl(row.Value)

            ElseIf row.Value.Equals("NA") Then
                vals(vCount) = Double.NaN
            End If

            vCount = vCount + 1
        Next
    End Sub

End Class
