''' <summary>
''' pdklib's jobs that run without the PLUS database.
''' </summary>
Public Class HelperTests
    Inherits FolderTest

    ''' <summary>
    ''' Creates any missing parent folders first, so nested names such as "tree/sub/a.txt" work,
    ''' then writes the text and returns the full path.
    ''' </summary>
    Private Function WriteFile(name As String, text As String) As String
        Dim file As String = Path.Combine(folder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        System.IO.File.WriteAllText(file, text)
        Return file
    End Function

    <Fact>
    Public Sub DatesAndNumbersFormatWithVb6Tokens()
        Dim d As New Date(2024, 3, 5, 14, 7, 9)
        ' A date with no milliseconds still gets ".000" from FormatDate.
        Assert.Equal("2024-03-05 14:07:09.000", Helpers.FormatDate(d))
        ' Format reads VB6 tokens: with "AM/PM" present, hh is a 12-hour value, so 14:07 becomes
        ' "02:07:09 PM".
        Assert.Equal("03/05/2024 02:07:09 PM", Helpers.Format(d, "MM/DD/YYYY hh:mm:ss AM/PM"))
        ' Here mm follows yyyy and stands for the month, giving "03". In "hh:nn:ss" below, nn is
        ' minutes and hh stays 24-hour, giving "14".
        Assert.Equal("2024-03-05", Helpers.Format(d, "yyyy-mm-dd"))
        Assert.Equal("14:07:09", Helpers.Format(d, "hh:nn:ss"))
        Assert.Equal("3.50", Helpers.Format(3.5, "0.00"))
        ' ConvertToDate reads month/day/year, so "03/21/2008" is 21 March 2008.
        Assert.Equal(New Date(2008, 3, 21), Helpers.ConvertToDate("03/21/2008"))
    End Sub

    <Fact>
    Public Sub FileNamesLoseReservedCharacters()
        ' FixFilename drops : / \ * ? " < > and keeps spaces, so "a:b/ c\d*e?f"g<h>i" becomes "ab
        ' cdefghi".
        Assert.Equal("ab cdefghi", FixFilename("a:b/ c\d*e?f""g<h>i"))
        ' EncodeScript gives Base64 of the text's UTF-8 bytes, so non-ASCII letters and markup
        ' survive, and DecodeScript undoes it.
        Assert.Equal(EncodeText("ünïcode <script>"), Helpers.EncodeScript("ünïcode <script>"))
        Assert.Equal("ünïcode <script>", Helpers.DecodeScript(Helpers.EncodeScript("ünïcode <script>")))
        ' Contents tags in any case, and definitions past 32767 characters, are decoded.
        Dim script As String = New String("x"c, 40000)
        Assert.Equal("<R><CONTENTS>" & script & "</CONTENTS></R>", Helpers.DecodeContents("<R><CONTENTS>" & Helpers.EncodeScript(script) & "</CONTENTS></R>"))
        ' A duplicate's long title keeps a "(KB" part only where it fits in the 120 characters.
        Assert.Equal(New String("a"c, 5) & "(KB1" & New String("b"c, 108) & "-FF", FixFilename(New String("a"c, 5) & "(KB1" & New String("b"c, 150), "255", True))
    End Sub

    Private Shared Function EncodeText(text As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(text))
    End Function

    <Fact>
    Public Sub FilesGetTheirCrc32()
        Dim file As String = WriteFile("check.txt", "123456789")
        ' GetFileCRC and io.GetCRC32 must agree on the nine-byte file; both are compared as a
        ' Double.
        Assert.Equal(CDbl(&HCBF43926), GetFileCRC(file))
        Assert.Equal(CDbl(&HCBF43926), io.GetCRC32(file))
        ' The file is released once its CRC is read.
        System.IO.File.WriteAllText(file, "changed")
        ' A missing file yields 0 instead of an exception.
        Assert.Equal(0.0, GetFileCRC(Path.Combine(folder, "missing.txt")))
    End Sub

    <Fact>
    Public Sub FilesAndFoldersCompressAndExpand()
        Dim source As String = WriteFile("data.bin", New String("x"c, 5000))
        CompressFile(source, Path.Combine(folder, "data.zip"))
        ' 5000 identical characters must compress to fewer than 5000 bytes.
        Assert.True(New FileInfo(Path.Combine(folder, "data.zip")).Length < 5000)
        DecompressFile(Path.Combine(folder, "data.zip"), Path.Combine(folder, "back.bin"))
        Assert.Equal(New String("x"c, 5000), System.IO.File.ReadAllText(Path.Combine(folder, "back.bin")))

        WriteFile("tree/a.txt", "root")
        WriteFile("tree/sub/a.txt", "nested")
        ' Relative paths are kept in the zip, so sub/a.txt is restored under copy/sub.
        Helpers.CompressDirectory(Path.Combine(folder, "tree"), Path.Combine(folder, "tree.zip"))
        Helpers.DecompressDirectory(Path.Combine(folder, "tree.zip"), Path.Combine(folder, "copy"))
        Assert.Equal("root", System.IO.File.ReadAllText(Path.Combine(folder, "copy", "a.txt")))
        Assert.Equal("nested", System.IO.File.ReadAllText(Path.Combine(folder, "copy", "sub", "a.txt")))
    End Sub

    <Fact>
    Public Sub CommandLineFlagsSetImportMode()
        Dim session As New Session
        session.AccountType = 2
        ' The flags land in module-level globals: -i sets ImportOnly, the -plf value is split on
        ' "|", and with -u, -s and -p all given UnattendedImport is True.
        ParseCommand(session, "-i -plf ""one.plf|two.plf"" -u ""admin"" -s ""server1"" -p ""secret""")
        Assert.True(ImportOnly)
        Assert.True(UnattendedImport)
        Assert.Equal("server1", gServerName)
        Assert.Equal("secret", gServerPass)
        Assert.Equal(New String() {"one.plf", "two.plf"}, colImportFiles.ToArray())

        ' The same flags without -p leave UnattendedImport False.
        ParseCommand(session, "-i -plf ""one.plf"" -u ""admin"" -s ""server1""")
        Assert.False(UnattendedImport)
        ParseCommand(session, "-x")
        ' ImportOnly is False after parsing "-x" alone, even though the earlier calls set it.
        Assert.False(ImportOnly)
    End Sub

    <Fact>
    Public Sub ErrorNumbersHaveMessages()
        ' GetError puts the procedure name and a colon before the message; an unknown number such
        ' as 999 gives an empty string.
        Assert.Equal("LoadPLF: The 7-Zip program or its SFX module was not found.", GetError(105, "LoadPLF", ""))
        Assert.Equal("", GetError(999, "LoadPLF", ""))
        Dim session As New Session
        session.SetErrorMessage("")
        ' An empty message does not count as an error.
        Assert.False(session.HasErrorMessage())
        session.SetErrorMessage("broken")
        Assert.Equal("broken", session.GetErrorMessage())
        session.ClearErrorMessage()
        Assert.False(session.HasErrorMessage)
    End Sub

    <Fact>
    Public Sub LogLinesGoToTheLogFolder()
        ' Logging is turned back off in Finally, so a failing write cannot leave logging on for
        ' other tests.
        Opt.Logging = 1
        Opt.LogDir = Path.Combine(folder, "logs")
        Try
            WriteDebugLog(False, "<b>hello</b>", "Import")
        Finally
            Opt.Logging = 0
        End Try
        Dim text As String = System.IO.File.ReadAllText(Path.Combine(folder, "logs", "Import.html"))
        ' The entry is <br>, a bracketed "yyyy-MM-dd HH:mm:ss" stamp, a colon, two spaces and the
        ' message with its markup unescaped, in LogDir/Import.html.
        Assert.Matches("^<br>\[\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\]:  <b>hello</b>", text)

        ' A log folder that cannot be made leaves the entry unwritten.
        Opt.Logging = 1
        ' LogDir sits under a plain file, so its folder cannot be created; WriteDebugLog returns
        ' without throwing and writes nothing.
        Opt.LogDir = Path.Combine(WriteFile("plain.txt", ""), "logs")
        Try
            WriteDebugLog(False, "lost", "Import")
        Finally
            Opt.Logging = 0
        End Try
        Assert.False(Directory.Exists(Opt.LogDir))
    End Sub

    <Fact>
    Public Sub WithoutALicensedDatabaseTheEditionIsNone()
        Dim session As Session
        Using server As New RefusingServer
            session = server.NewSession()
            Assert.Equal(Licensing.EditionEnum.None, Licensing.DiscoverEdition(session))
        End Using
        ' SetMode needs no server: the session still works after the server is disposed, and None
        ' gives AccountType 0 while Standard gives 2.
        Helpers.SetMode(session, Licensing.EditionEnum.None)
        Assert.Equal(0, session.AccountType)
        Helpers.SetMode(session, Licensing.EditionEnum.Standard)
        Assert.Equal(2, session.AccountType)
    End Sub
End Class
