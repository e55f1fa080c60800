''' <summary>
''' A versioned script, with who created and last modified it, and when.
''' </summary>
Public Class Template
    Public Version As Integer
    Public Script As String
    Public CreatedBy As String
    Public CreatedDate As Date
    Public ModifiedBy As String
    Public ModifiedDate As Date
End Class
