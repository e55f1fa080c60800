Public Module XMLParse
    ''' <summary>
    ''' The company name read from the database (Helpers.CreateAccessList); "Unknown" or Nothing
    ''' when not known.
    ''' </summary>
    Public CompanyName As String
End Module
