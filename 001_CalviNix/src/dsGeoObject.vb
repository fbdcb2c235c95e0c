''' <summary>
''' Geography settings for one dataset, keyed by its name-match text.
''' </summary>
Public Class dsGeoObject
    Public dsPath As String
    Public geoInfoHT As Hashtable
    Public geoAttrs As New List(Of geoSpecificAttributes)
End Class
