''' <summary>
''' Keeps fingerprints in a hashtable keyed by GUID; List copies them out in table order, and its
''' setter rebuilds the table from an array.
''' </summary>
Public Class FingerPrints

    Private mCol As Hashtable = New Hashtable


    Public Sub Add(ByRef fingerPrint As FingerPrint)

        ' A repeated GUID makes Hashtable.Add raise, whereas FileItems skips duplicates.
        If Not fingerPrint Is Nothing Then mCol.Add(fingerPrint.GUID, fingerPrint)

    End Sub

    Public ReadOnly Property Count() As Integer

        Get

            Count = mCol.Values.Count

        End Get

    End Property


    Public Sub Remove(ByRef vntIndexKey As Object)

        ' An empty key is skipped, and so is Nothing, which VB compares equal to an empty string.
        If vntIndexKey <> "" Then
            mCol.Remove(vntIndexKey)
        End If

    End Sub


    Private Sub Class_Initialize_Renamed()

        mCol = New Hashtable

    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


    Public Property List() As FingerPrint()

        Get

            Dim result(Count - 1) As FingerPrint

            mCol.Values.CopyTo(result, 0)
            List = result

        End Get

        Set(ByVal Value As FingerPrint())
            mCol = New Hashtable

            Dim fp As FingerPrint
            For Each fp In Value

                mCol.Add(fp.GUID, fp)

            Next

        End Set

    End Property

    Private Sub Class_Terminate_Renamed()

        mCol = Nothing

    End Sub

End Class
