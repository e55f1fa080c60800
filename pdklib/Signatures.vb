Imports System.Collections

''' <summary>
''' Signatures keyed by GUID; a duplicate GUID is skipped, so the first signature added stays.
''' </summary>
Public Class Signatures

    Private mCol As New Hashtable

    Public Sub Add(ByRef signature As Signature)
        If Not signature Is Nothing Then
            If Not mCol.ContainsKey(signature.GUID) Then
                mCol.Add(signature.GUID, signature)
            End If
        End If
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property

    ''' <summary>
    ''' A copy, so callers may remove signatures while going through it.
    ''' </summary>
    Public ReadOnly Property List() As Signature()
        Get
            Dim tx(Count - 1) As Signature
            mCol.Values.CopyTo(tx, 0)
            List = tx
        End Get
    End Property

    Public Sub Remove(ByRef vntIndexKey As Object)
        If mCol.ContainsKey(vntIndexKey) Then
            mCol.Remove(vntIndexKey)
        End If
    End Sub

End Class
