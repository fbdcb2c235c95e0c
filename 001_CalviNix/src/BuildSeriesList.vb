''' <summary>
''' Builds every combination that takes one string from each given array, in array order; Combine
''' starts the recursion with no partial rows.
''' </summary>
Public Class BuildSeriesList
    Public Function Combine(ParamArray ByVal toPermute As String()()) As String()()
        Return DoCombine(Nothing, toPermute)
    End Function

#Region "ByLinq"
    ' https://stackoverflow.com/questions/545703/combination-of-listlistint-return-all-possible-combinations
    '        ByLinq
    Private Function DoCombine(ByVal working As String()(), ByVal toCombine As String()()) As String()()
        Dim newWorking As String()()
        If working Is Nothing Then
            ' On the first pass each value becomes a one-item row, so at least one array must be
            ' passed.
            newWorking = toCombine(0).Select(Function(a) New String() {a}).ToArray()
        Else
            ' For example, rows {a},{b} with array {x,y} give {a,x},{a,y},{b,x},{b,y}; an empty
            ' array yields no rows.
            newWorking = working.SelectMany(Function(a) toCombine(0), Function(a, b) a.Concat(New String() {b}).ToArray()).ToArray()
        End If

        If toCombine.Length > 1 Then
            Dim remaining As String()() = toCombine.Skip(1).ToArray()
            Return DoCombine(newWorking, remaining)
        Else
            Return newWorking
        End If
    End Function

#End Region
End Class
