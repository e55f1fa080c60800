Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

Namespace Compress

    ''' <summary>
    ''' Storage compression of one file: a zip archive holding the file under its own name.
    ''' </summary>
    Public Class PatchZipper

        Public Shared Sub Compress(ByVal source As String, ByVal dest As String)
            Using zip As New ZipOutputStream(File.Create(dest))
                zip.PutNextEntry(New ZipEntry(Path.GetFileName(source)))
                Using input As FileStream = File.OpenRead(source)
                    input.CopyTo(zip)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Writes the archive's first file to dest.
        ''' </summary>
        Public Shared Sub Expand(ByVal source As String, ByVal dest As String)
            Using zip As New ZipInputStream(File.OpenRead(source))
                Dim entry As ZipEntry = zip.GetNextEntry()
                Do While entry IsNot Nothing AndAlso Not entry.IsFile
                    entry = zip.GetNextEntry()
                Loop
                If entry Is Nothing Then Throw New InvalidDataException("No file in " & source)
                Using output As FileStream = File.Create(dest)
                    zip.CopyTo(output)
                End Using
            End Using
        End Sub
    End Class

    Public Class CRC
        ''' <summary>
        ''' The file's CRC-32 (io.GetCRC32).
        ''' </summary>
        Public Shared Function GetCRC(ByVal fileName As String) As Double
            Return GetCRC32(fileName)
        End Function
    End Class
End Namespace
