''' <summary>
''' Holds a macro's ID, name and default value as public strings.
''' </summary>
Public Class Macro
    Public ID As String
    Public Name As String
    Public DefaultValue As String
End Class
