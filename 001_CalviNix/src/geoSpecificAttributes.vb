''' <summary>
''' One named geography with its alternate name and URL strings.
''' </summary>
Public Class geoSpecificAttributes
    Public name As String
    Public useName As String
    Public useURL As String
End Class
