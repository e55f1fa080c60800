''' <summary>
''' Plain data holder for one patch record, with public fields and no logic of its own.
''' </summary>
Public Class PatchHeader
    Public ID As Integer
    Public Label As String
    Public Version As String
    Public URL As String
    Public Enabled As Boolean
    Public Name As String
    Public Status As String
    Public Impact As String
    Public Cached As Boolean
    Public LastModifiedDate As Date
End Class
