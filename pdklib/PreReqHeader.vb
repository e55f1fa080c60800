''' <summary>
''' Plain data holder pairing a prerequisite's ID and name with an OS short name.
''' </summary>
Public Class PreReqHeader
    Public ID As Integer
    Public Name As String
    Public OSShortName As String
End Class
