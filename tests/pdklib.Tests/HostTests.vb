Imports System.Diagnostics
Imports Microsoft.Win32

''' <summary>
''' PLF archives and the host helpers, with the Windows tools' stand-ins that build.sh lays out in
''' bin/pdk-host (the update server's Path in the test registry).
''' </summary>
Public Class HostTests
    Inherits FolderTest
    ''' <summary>
    ''' The host helpers read the Path value under this key; the constructor points it at host.
    ''' </summary>
    Private Const ServerKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Draroro\Update Server"
    ''' <summary>
    ''' Resolves to a pdk-host folder beside the folder of the test assembly.
    ''' </summary>
    Private ReadOnly host As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(HostTests).Assembly.Location), "..", "pdk-host"))

    Public Sub New()
        ' Each test starts with the server Path at host; WithoutSevenZipThePlfIsNotLoaded points
        ' it elsewhere.
        Registry.SetValue(ServerKey, "Path", host)
    End Sub

    Public Overrides Sub Dispose()
        ' The signing files are module globals, and clearing them here stops later SavePLF calls
        ' from signing.
        gPVKFile = ""
        gSPCFile = ""
        MyBase.Dispose()
    End Sub

    Private Shared Sub Run(program As String, arguments As String)
        ' The program runs directly, without the shell, and WaitForExit makes its output files
        ' exist before the next step.
        Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False}).WaitForExit()
    End Sub

    ''' <summary>
    ''' Fills a new archive's working folder with a top-level file and a nested PKG/DAT file, saves
    ''' it as a PLF, and checks that Close deletes the working folder.
    ''' </summary>
    Private Function PackedPlf(name As String) As String
        Dim archive As New PatchArchive
        File.WriteAllText(Path.Combine(archive.ArchivePath, "{ABC}"), "patch")
        Directory.CreateDirectory(Path.Combine(archive.ArchivePath, "PKG", "DAT"))
        File.WriteAllText(Path.Combine(archive.ArchivePath, "PKG", "DAT", "setup.bin"), "binary")
        Dim plf As String = Path.Combine(folder, name)
        Assert.True(archive.SavePLF(New Session, plf))
        Dim working As String = archive.ArchivePath
        archive.Close()
        Assert.False(Directory.Exists(working))
        Return plf
    End Function

    <Fact>
    Public Sub PlfArchivesSaveAndLoadTheirFolder()
        Dim plf As String = PackedPlf("content.plf")
        Dim archive As New PatchArchive
        Assert.True(archive.LoadPLF(New Session, plf, False))
        Assert.Equal("patch", File.ReadAllText(Path.Combine(archive.ArchivePath, "{ABC}")))
        Assert.Equal("binary", File.ReadAllText(Path.Combine(archive.ArchivePath, "PKG", "DAT", "setup.bin")))
        ' After a load, ProfileName is CONTENTS.INI inside the working folder.
        Assert.Equal(Path.Combine(archive.ArchivePath, "CONTENTS.INI"), archive.ProfileName)
        archive.Close()
    End Sub

    <Fact>
    Public Sub SignedPlfsLoadWithTheirSignatureCheckedAndUnsignedOnesAreRefused()
        ' Makes a self-signed key and certificate, then converts them to PVK and DER PKCS#7 (.spc)
        ' files for gPVKFile and gSPCFile.
        Run("openssl", "req -x509 -newkey rsa:2048 -nodes -subj /CN=pdk -days 2 -keyout " & folder & "/key.pem -out " & folder & "/cert.pem")
        Run("openssl", "rsa -in " & folder & "/key.pem -outform PVK -pvk-none -out " & folder & "/key.pvk")
        Run("openssl", "crl2pkcs7 -nocrl -certfile " & folder & "/cert.pem -outform DER -out " & folder & "/cert.spc")
        Environment.SetEnvironmentVariable("WINTRUST_CAFILE", folder & "/cert.pem")
        XMLParse.CompanyName = "Fendelor"

        Dim unsigned As String = PackedPlf("unsigned.plf")
        gPVKFile = folder & "/key.pvk"
        gSPCFile = folder & "/cert.spc"
        ' Only this PLF is saved after the signing files are set, so only it is signed; its name
        ' has non-ASCII letters.
        Dim signed As String = PackedPlf("Prüfung.plf")

        Dim archive As New PatchArchive
        Assert.True(archive.LoadPLF(New Session, signed, True))
        Assert.Equal("patch", File.ReadAllText(Path.Combine(archive.ArchivePath, "{ABC}")))
        archive.Close()

        Dim session As New Session
        archive = New PatchArchive
        ' With the check on, the unsigned PLF is refused with the error message and none of its
        ' files are extracted.
        Assert.False(archive.LoadPLF(session, unsigned, True))
        Assert.Equal("LoadPLF: The file's digital signature is not valid.", session.GetErrorMessage())
        Assert.False(File.Exists(Path.Combine(archive.ArchivePath, "{ABC}")))
        archive.Close()
    End Sub

    <Fact>
    Public Sub WithoutSevenZipThePlfIsNotLoaded()
        ' The server Path now points at a folder without the archiver, so LoadPLF fails with error
        ' 105; any.plf itself never exists.
        Registry.SetValue(ServerKey, "Path", folder)
        Dim session As New Session
        Dim archive As New PatchArchive
        Assert.False(archive.LoadPLF(session, Path.Combine(folder, "any.plf"), False))
        Assert.Equal(GetError(105, "LoadPLF", ""), session.GetErrorMessage())
        archive.Close()
    End Sub

    <Fact>
    Public Sub IniValuesAndKeysAreRead()
        Dim ini As String = Path.Combine(folder, "CONTENTS.INI")
        File.WriteAllText(ini, "[Profile]" & vbLf & "Name = Monthly" & vbLf & "Count=3" & vbLf & "[Other]" & vbLf & "Name=x" & vbLf)
        ' Sections and keys match regardless of case, and spaces around "=" are trimmed; a missing
        ' key gives Nothing.
        Assert.Equal("Monthly", Helpers.GetINIValue(ini, "profile", "NAME"))
        ' Returns only the keys of the named section, in file order.
        Assert.Equal(New String() {"Name", "Count"}, Helpers.GetINIKeys(ini, "Profile", Nothing).ToArray())
        Assert.Null(Helpers.GetINIValue(ini, "Profile", "Missing"))
        WritePrivateProfileString("Profile", "Count", "4", ini)
        Assert.Equal("4", Helpers.GetINIValue(ini, "Profile", "Count"))
    End Sub

    <Fact>
    Public Sub RunningProcessesAreFoundAndCounted()
        Dim sleeper As String = Path.Combine(folder, "pdksleeper")
        ' A uniquely named copy of sleep lets the lookups count only this process.
        File.Copy("/bin/sleep", sleeper)
        Run("chmod", "+x " & sleeper)
        Dim p As Process = Process.Start(New ProcessStartInfo(sleeper, "30") With {.UseShellExecute = False})
        Try
            ' The pause gives the new process time to show up before it is looked up.
            System.Threading.Thread.Sleep(200)
            Assert.Equal(1, IsLoaded("pdksleeper"))
            Assert.Equal(1, GetProcessCount("pdksleeper"))
            Assert.Equal(0, IsLoaded("no-such-program"))
        Finally
            p.Kill()
        End Try
        ' Launch takes a quoted program path followed by its arguments; here the shell writes
        ' "launched" into the folder.
        Launch("""/bin/sh"" -c ""echo launched > " & folder & "/launched.txt""")
        Assert.Equal("launched", File.ReadAllText(Path.Combine(folder, "launched.txt")).Trim())
    End Sub

    <Fact>
    Public Sub HostPathsFollowTheServerPath()
        ' The archiver path sits under host/Services/ContentWizard/bin. The app path is
        ' host/LCW-Work with a trailing separator, the work path equals it, and FindTempPath gives
        ' the system temp path.
        Assert.Equal(Path.Combine(host, "Services", "ContentWizard", "bin", "7za.exe"), Get7zipPathServer())
        Assert.Equal(Path.Combine(host, "LCW-Work") & Path.DirectorySeparatorChar, GetAppPathServer())
        Assert.Equal(GetAppPathServer(), GetWorkPath())
        Assert.Equal(Path.GetTempPath(), FindTempPath())
    End Sub
End Class
