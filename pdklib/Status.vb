''' <summary>
''' A status, pairing a name with an identifier held as text.
''' </summary>
Public Class Status
    Public name As String
    Public id As String
End Class
