''' <summary>
''' Pairs a list of URL strings with one key string.
''' </summary>
Public Class InputData
    Public urlList As List(Of String)
    Public regKey As String

End Class
