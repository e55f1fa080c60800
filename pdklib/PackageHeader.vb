''' <summary>
''' Plain holder of three public string fields, with no behavior.
''' </summary>
Public Class PackageHeader
    Public OSShort As String
    Public Text As String
    Public PkgID As String
End Class
