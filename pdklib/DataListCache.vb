''' <summary>
''' The operating systems of spPDK_GetOS, read once per process and kept.
''' </summary>
Public Class DataListCache

    ''' <summary>
    ''' An operating system: its ID, long name and short name.
    ''' </summary>
    Public Class OSDetails
        Public ID As Integer
        Public Name As String
        Public ShortName As String
    End Class

    Private Shared byLongName As Dictionary(Of String, OSDetails)
    Private Shared byID As Dictionary(Of String, OSDetails)
    Private Shared ReadOnly lockObject As New Object

    ''' <summary>
    ''' Keyed by the upper-case OperatingSystem_Name.
    ''' </summary>
    Public Shared Function GetOSLongToDetailsList(ByRef session As Session) As Dictionary(Of String, OSDetails)
        Load(session)
        Return byLongName
    End Function

    ''' <summary>
    ''' Keyed by the OperatingSystem_ID as text.
    ''' </summary>
    Public Shared Function GetOSIDHash(ByRef session As Session) As Dictionary(Of String, OSDetails)
        Load(session)
        Return byID
    End Function

    ''' <summary>
    ''' An empty list (the query failed or found nothing) is read again on the next call.
    ''' </summary>
    Private Shared Sub Load(ByRef session As Session)
        SyncLock lockObject
            If byID IsNot Nothing AndAlso byID.Count > 0 Then Exit Sub
            Dim names As New Dictionary(Of String, OSDetails)
            Dim ids As New Dictionary(Of String, OSDetails)
            Dim rst As ADODB.Recordset = SQLCommand(session, "spPDK_GetOS")
            While Not rst Is Nothing AndAlso Not rst.EOF
                Dim os As New OSDetails
                os.ID = RSRead(rst, "OperatingSystem_ID", RESULT_NUM)
                os.Name = RSRead(rst, "OperatingSystem_Name", RESULT_STR)
                os.ShortName = RSRead(rst, "OperatingSystem_ShortName", RESULT_STR)
                names(UCase(os.Name)) = os
                ids(CStr(os.ID)) = os
                rst.MoveNext()
            End While
            byLongName = names
            byID = ids
        End SyncLock
    End Sub
End Class
