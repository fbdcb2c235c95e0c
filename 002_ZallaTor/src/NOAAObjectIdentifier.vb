''' <summary>
''' The parts of a series name that ParseObjectId splits out, such as
''' GHCND:USW00023174.TMAX.GHCND.FIPS:06.20120101.20141231. Parts the name leaves out stay empty.
''' </summary>
Public Class NOAAObjectIdentifier
    Public stationID As String = ""
    Public locationID As String = ""
    Public datatypeID As String = ""
    Public datasetID As String = ""
    Public fromTime As String = ""
    Public toTime As String = ""
End Class
