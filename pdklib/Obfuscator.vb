''' <summary>
''' The maker's package-key scheme behind Helpers.DoKey. It is not part of this source, so both
''' members refuse.
''' </summary>
Public Class Obfuscator

    Public Function Obfuscate(ByVal key As Integer, ByVal value As String) As String
        Throw New NotSupportedException("The package key scheme is not part of this source.")
    End Function

    Public Function Deobfuscate(ByVal key As Integer, ByVal value As String) As String
        Throw New NotSupportedException("The package key scheme is not part of this source.")
    End Function
End Class
