' Keeps Package objects in a Hashtable keyed by their GUID, so each GUID is stored at most once.
' Add ignores Nothing and GUIDs already present, while Item and Remove find entries by scanning
' every value and comparing GUIDs rather than by a direct key lookup. List copies the values out
' as an array, or replaces the whole table from one. The constructor creates the table before any
' other member uses it.
Imports System.Collections

Public Class Packages

    Private mCol As New Hashtable

    Public Sub Add(ByRef package As Package)
        If Not package Is Nothing Then
            If Not mCol.ContainsKey(package.GUID) Then
                mCol.Add(package.GUID, package)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks every entry and returns the last Package whose GUID equals the key, or Nothing when
    ''' none matches; errors raised inside the getter are suppressed by On Error Resume Next.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As Package
        Get
            'return the object reference in the collection corresponding
            'to the Key passed into this routine
            On Error Resume Next
            Dim retObj As Package
            Dim de As IDictionaryEnumerator

            de = mCol.GetEnumerator
            Do While de.MoveNext
                Dim tObj As Package = CType(de.Value, Package)
                If tObj.GUID = vntIndexKey Then
                    retObj = tObj
                End If
            Loop
            Item = retObj
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Dim tI As Integer = mCol.Count
            Count = tI
        End Get
    End Property

    ''' <summary>
    ''' Yields DictionaryEntry items holding the GUID key and the Package value, not the Packages
    ''' themselves.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
        GetEnumerator = mCol.GetEnumerator
    End Function

    Public Property List() As Package()
        Get
            ' An upper bound of Count - 1 gives exactly Count slots, so an empty table yields an
            ' empty array; element order is whatever the Hashtable enumerates.
            Dim tx(Count - 1) As Package
            mCol.Values.CopyTo(tx, 0)
            List = tx
        End Get
        Set(ByVal value As Package())
            ' Discards the old table; unlike Add, a repeated GUID in the array makes Hashtable.Add
            ' throw.
            mCol = New Hashtable
            For Each cur As Package In value
                mCol.Add(cur.GUID, cur)
            Next
        End Set
    End Property

    Public Sub Remove(ByRef vntIndexKey As Object)
        ' Matches are gathered first and deleted after the scan, because changing a Hashtable
        ' during enumeration makes its enumerator throw.
        Dim toRemove As New ArrayList
        Dim de As IDictionaryEnumerator

        de = mCol.GetEnumerator

        Do While de.MoveNext
            Dim tObj As Package = CType(de.Value, Package)
            If tObj.GUID = vntIndexKey Then
                If mCol.ContainsKey(tObj.GUID) Then
                    toRemove.Add(tObj)
                End If
            End If
        Loop
        For Each cur As Package In toRemove
            If cur.GUID = vntIndexKey Then
                If mCol.ContainsKey(cur.GUID) Then
                    mCol.Remove(cur.GUID)
                End If
            End If
        Next

    End Sub

    'UPGRADE_NOTE: Class_Initialize was upgraded to Class_Initialize_Renamed.
    Private Sub Class_Initialize_Renamed()
        mCol = New Hashtable
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    'UPGRADE_NOTE: Class_Terminate was upgraded to Class_Terminate_Renamed.
    Private Sub Class_Terminate_Renamed()
        'nothing to terminate here but this is where
        'it would be done if we allocated memory, disconnected
        'from a database, etc.
    End Sub
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

End Class
