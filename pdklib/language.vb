''' <summary>
''' Holds a language's ID, its name text and a selected flag; the three-argument constructor sets
''' all three at once.
''' </summary>
Public Class Language
    Public LanguageID As String
    Public Language_Renamed As String
    Public Selected As Boolean

    Public Sub New()

    End Sub

    Public Sub New(ByVal langID As String, ByVal langRenamed As String, ByVal selected As Boolean)
        Me.LanguageID = langID
        Me.Language_Renamed = langRenamed
        Me.Selected = selected
    End Sub
End Class
