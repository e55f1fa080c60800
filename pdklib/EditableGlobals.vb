Public Module EditableGlobals
    ''' <summary>
    ''' The PLUS database versions (upper case) this library works with.
    ''' </summary>
    Public DBVersions As New List(Of String)
End Module
