''' <summary>
''' STAND-IN for the host program that loads the back ends: it creates a start class, makes one
''' call, and prints what comes back. Nothing more of the host is here.
''' Usage: Example census|noaa browse|read ID|attrs ID|search EXPRESSION SERVER_URL KEY
''' </summary>
Module Program

    <STAThread>
    Sub Main(ByVal args() As String)
        ' The command is the second argument; browse takes no ID, so args(2) is read only for the
        ' other commands.
        Dim command As String = args(1)
        Dim arg As String = If(command = "browse", "", args(2))
        ' Declared As Object so each call on mgr is late-bound: a start class only needs members
        ' with these names, and a missing one fails at run time and lands in the Catch below.
        Dim mgr As Object
        If args(0) = "census" Then
            mgr = New CensusDatabaseMgr()
        Else
            mgr = New ZallaTor.NOAADatabaseMgr()
        End If
        ' The server URL and key are counted from the end, so they are found both for browse (four
        ' arguments) and for the commands that take an ID (five).
        mgr.mPrefs.ServerURL = args(args.Length - 2)
        mgr.mPrefs.APIKey = args(args.Length - 1)

        Dim errorMsg As String = ""
        Dim attr As Object = Nothing
        Try
            Select Case command
                Case "browse"
                    ' A Nothing result means nothing was picked; otherwise each picked ID is
                    ' printed and then read in full.
                    Dim ids() As String = mgr.BrowseSeries()
                    If ids Is Nothing Then
                        Console.WriteLine("No series picked.")
                        Return
                    End If
                    For Each id As String In ids
                        Console.WriteLine(id)
                        PrintSeries(mgr, id)
                    Next
                Case "read"
                    PrintSeries(mgr, arg)
                Case "attrs"
                    If mgr.ReadSeriesAttributes(arg, attr, errorMsg) Then
                        ' attr is read as a two-dimensional array, with the attribute name in
                        ' column 0 and its value in column 1, one row per attribute up to
                        ' GetUpperBound(0).
                        For i As Integer = 0 To attr.GetUpperBound(0)
                            Console.WriteLine(attr(i, 0) & " = " & CStr(attr(i, 1)))
                        Next
                    Else
                        Console.WriteLine("Error: " & errorMsg)
                    End If
                Case "search"
                    Dim found As Hashtable = mgr.SearchSeriesByAttributes(arg, errorMsg)
                    If found Is Nothing Then
                        Console.WriteLine("Error: " & errorMsg)
                    Else
                        Console.WriteLine(found.Count & " series found")
                        For Each id As String In found.Keys
                            Console.WriteLine(id)
                        Next
                    End If
            End Select
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each date with its value; NA where the series has none.
    ''' </summary>
    Private Sub PrintSeries(ByVal mgr As Object, ByVal id As String)
        Dim attr As Object = Nothing
        Dim vals As Object = Nothing
        Dim ids As Object = Nothing
        Dim errorMsg As String = ""
        ' ids is checked as well, because a True result alone does not guard the loop below.
        If mgr.ReadSeries(id, attr, vals, ids, errorMsg) AndAlso ids IsNot Nothing Then
            For i As Integer = 0 To ids.Length - 1
                ' vals holds Doubles in step with ids, and NaN marks a period without a value,
                ' printed as NA.
                Console.WriteLine(ids(i) & " " & If(Double.IsNaN(vals(i)), "NA", CStr(vals(i))))
            Next
        Else
            Console.WriteLine("Error: " & errorMsg)
        End If
    End Sub

End Module
