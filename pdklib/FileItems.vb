''' <summary>
''' Keeps file items in a hashtable keyed by each item's ID, so removal goes by ID and List returns
''' items in table order, not insertion order.
''' </summary>
Public Class FileItems

    Private mCol As Hashtable


    Public Sub Add(ByRef fileitem As FileItem)

        If Not fileitem Is Nothing Then
            ' A second item with an ID already present is ignored silently.
            If Not mCol.ContainsKey(fileitem.ID) Then mCol.Add(fileitem.ID, fileitem)
        End If

    End Sub


    Public ReadOnly Property Count() As Integer

        Get

            Count = mCol.Count

        End Get

    End Property


    Public Sub Remove(ByRef vntIndexKey As Object)

        mCol.Remove(vntIndexKey)

    End Sub


    Public Property List() As FileItem()

        Get

            ' With no items the upper bound is -1, which gives an empty array.
            Dim result(Count - 1) As FileItem

            mCol.Values.CopyTo(result, 0)
            List = result

        End Get

        Set(ByVal Value As FileItem())
            mCol = New Hashtable

            Dim fi As FileItem
            For Each fi In Value

                ' Unlike Add, a repeated ID here makes the Hashtable raise an ArgumentException.
                mCol.Add(fi.ID, fi)

            Next

        End Set

    End Property


    Private Sub Class_Initialize_Renamed()

        mCol = New Hashtable

    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()

        mCol = Nothing

    End Sub

End Class
