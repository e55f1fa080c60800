''' <summary>
''' A test class with a temporary folder of its own.
''' </summary>
Public MustInherit Class FolderTest
    Implements IDisposable

    Protected ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "pdk-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub
End Class
