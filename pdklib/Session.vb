''' <summary>
''' One user's connection to the PLUS database with its credentials, edition flags, access lists
''' and last error message. The host builds it and hands it to every call.
''' </summary>
Public Class Session
    Public conn As ADODB.Connection

    Public AccountType As Integer
    Public ImpExpOnly As Boolean
    Public bozomode As Boolean
    Public partnermode As Boolean
    Public advmode As Boolean

    Public strUserName As String = ""
    Public strPass As String = ""
    Public sqlSvrName As String = ""
    Public sqlSvrInstance As String = ""
    Public sqlUserName As String = ""
    Public sqlPassword As String = ""
    Public useTrusted As Boolean
    Public coreServer As String = ""

    Public colAccessList As New Collection
    Public colSaveList As New Collection
    Public bHasManageAccessRights As Boolean

    Private mErrorMessage As String = ""

    ''' <summary>
    ''' Replaces the stored message; "" clears it.
    ''' </summary>
    Public Sub SetErrorMessage(ByVal message As String)
        mErrorMessage = IIf(message Is Nothing, "", message)
    End Sub

    Public Function HasErrorMessage() As Boolean
        Return mErrorMessage <> ""
    End Function

    Public Function GetErrorMessage() As String
        Return mErrorMessage
    End Function

    Public Sub ClearErrorMessage()
        mErrorMessage = ""
    End Sub
End Class
