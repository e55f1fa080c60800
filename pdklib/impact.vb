''' <summary>
''' Holds a name and an id as public strings, with no behavior.
''' </summary>
Public Class Impact
    Public name As String
    Public id As String
End Class
