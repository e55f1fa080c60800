''' <summary>
''' Pairs a fingerprint type's name with its numeric ID and has no behavior of its own.
''' </summary>
Public Class FingerPrintType
    Public name As String
    Public id As Integer
End Class
