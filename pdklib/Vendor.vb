''' <summary>
''' Fields start as Nothing (ID as 0) until the caller sets them.
''' </summary>
Public Class Vendor
    Public ID As Integer
    Public Name As String
    Public Url As String
End Class
