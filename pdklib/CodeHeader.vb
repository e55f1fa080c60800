''' <summary>
''' Plain container for a bulletin code's label, URL, ID, version and enabled flag.
''' </summary>
Public Class CodeHeader
  Public Label As String
  Public URL As String
  Public ID As Integer
  Public Version As String
  Public Enabled As Boolean
End Class
