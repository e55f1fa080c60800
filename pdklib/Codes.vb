''' <summary>
''' Codes in the order they were added; For Each yields Code.
''' </summary>
Public Class Codes

    Private mCol As New List(Of Code)

    Public Sub Add(ByRef code As Code)
        If Not code Is Nothing Then
            mCol.Add(code)
        End If
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property

    Public ReadOnly Property List() As Code()
        Get
            List = mCol.ToArray()
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator
        GetEnumerator = mCol.GetEnumerator()
    End Function

End Class
