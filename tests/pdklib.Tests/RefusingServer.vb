Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' A database address on this machine that accepts connections and closes them at once, so
''' pdklib's connection attempts fail without waiting out their timeout. It becomes the SQL server
''' pdklib reads from the registry (HKLM\SOFTWARE\Draroro\Update Server, SQLServer).
''' </summary>
Public Class RefusingServer
    Implements IDisposable

    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Public ReadOnly Address As String

    Public Sub New()
        listener.Start()
        Address = "localhost," & CType(listener.LocalEndpoint, IPEndPoint).Port
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Draroro\Update Server", "SQLServer", Address)
        Dim worker As New Thread(AddressOf Refuse)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub Refuse()
        Try
            Do
                listener.AcceptTcpClient().Close()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Public Function NewSession() As Session
        Dim session As New Session
        session.conn = New ADODB.Connection
        session.sqlSvrName = Address
        Return session
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
