Public Module Errors

    Public Const CompressionTypeNone As Integer = 0
    Public Const CompressionTypeZip As Integer = 1

    ''' <summary>
    ''' The message for an error number the library raises, in the context that raised it; ""
    ''' when the number is not one of them.
    ''' </summary>
    Public Function GetError(ByVal number As Integer, ByVal context As String, ByVal extra As String) As String
        Dim message As String
        Select Case number
            Case 12
                message = "Unable to add the file to the storage directory."
            Case 101
                message = "The PLF file was not created."
            Case 102
                message = "The package files are missing."
            Case 104
                message = "SIGNCODE.EXE was not found."
            Case 105
                message = "The 7-Zip program or its SFX module was not found."
            Case 130
                message = "The file's digital signature is not valid."
            Case Else
                Return ""
        End Select
        If context <> "" Then message = context & ": " & message
        If extra <> "" Then message = message & " " & extra
        Return message
    End Function

    ''' <summary>
    ''' True when the package has file items to move.
    ''' </summary>
    Public Function ContainsFileItems(ByVal items As FileItem()) As Boolean
        Return items IsNot Nothing AndAlso items.Length > 0
    End Function
End Module
