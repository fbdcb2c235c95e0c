''' <summary>
''' Shows an HTML reply, such as the page the service sends for a key it does not know.
''' </summary>
Public Class frmHTMLError

End Class
