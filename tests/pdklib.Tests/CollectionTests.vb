''' <summary>
''' Tests how the pdklib collections treat repeated or removed items, and how codes, fingerprints,
''' packages and signatures survive a write to disk and a read back. The first test adds the same
''' object twice to each collection. Signatures, packages and file items keep one entry,
''' fingerprints throw ArgumentException, and codes keep the order they were added in. The other two
''' tests export objects into the temporary folder from FolderTest, or into a PatchArchive's working
''' folder. They import the files into fresh objects and compare fields, passing one RefusingServer
''' session to every call.
''' </summary>
Public Class CollectionTests
    Inherits FolderTest

    <Fact>
    Public Sub CollectionsKeyTheirItems()
        Dim sigs As New Signatures
        Dim a As New Signature
        a.GUID = "{A}"
        sigs.Add(a)
        ' The second Add of the same object leaves the count at one, so Signatures ignores a
        ' repeated GUID instead of throwing.
        sigs.Add(a)
        Assert.Equal(1, sigs.Count)
        ' Items are removed by GUID while sigs.List is being enumerated, so the test needs that
        ' enumeration to survive the removals; a count of 0 afterwards shows every one went.
        For Each s As Signature In sigs.List
            sigs.Remove(s.GUID)
        Next
        Assert.Equal(0, sigs.Count)

        Dim codes As New Codes
        Dim first As New Code
        first.Label = "CVE-1"
        Dim second As New Code
        second.Label = "CVE-2"
        codes.Add(first)
        codes.Add(second)
        Dim labels As New List(Of String)
        ' Codes can be enumerated directly and yields items in the order they were added; List(1)
        ' uses the same order, so the second code added sits at index 1.
        For Each c As Code In codes
            labels.Add(c.Label)
        Next
        Assert.Equal(New String() {"CVE-1", "CVE-2"}, labels.ToArray())
        Assert.Same(second, codes.List(1))

        Dim packages As New Packages
        Dim pkg As New Package
        pkg.GUID = "{P}"
        packages.Add(pkg)
        packages.Add(pkg)
        Assert.Equal(1, packages.Count)
        ' The default indexer looks a package up by its GUID string and returns the very instance
        ' that was added.
        Assert.Same(pkg, packages("{P}"))

        Dim prints As New FingerPrints
        Dim print As New FingerPrint
        print.GUID = "{F}"
        prints.Add(print)
        ' Unlike the other collections, FingerPrints throws ArgumentException on a second Add with
        ' the same GUID, so callers must not add a fingerprint twice.
        Assert.Throws(Of ArgumentException)(Sub() prints.Add(print))
        prints.Remove("{F}")
        Assert.Equal(0, prints.Count)

        Dim items As New FileItems
        Dim item As New FileItem
        item.ID = "7"
        items.Add(item)
        ' FileItems is keyed on ID, so the repeat is ignored and List(0) still holds the first
        ' instance.
        items.Add(item)
        Assert.Equal(1, items.Count)
        Assert.Same(item, items.List(0))
    End Sub

    <Fact>
    Public Sub CodesAndFingerPrintsExportAndImportTheirFiles()
        Using server As New RefusingServer
        Dim session As Session = server.NewSession()

        Dim code As New Code
        code.Label = "CVE-2024-0001"
        code.Desc = "Remote <code> execution"
        code.Text = "details"
        ' Export writes a file named after Label straight into folder. Its second line holds the
        ' label and its third the description in EncodeScript form, so markup such as "<code>" is
        ' stored encoded.
        Assert.True(code.Export(session, Nothing, folder))
        Dim lines() As String = System.IO.File.ReadAllLines(Path.Combine(folder, "CVE-2024-0001"))
        Assert.Equal("CVE-2024-0001", lines(1))
        Assert.Equal(Helpers.EncodeScript("Remote <code> execution"), lines(2))

        Dim back As New Code
        ' Import takes the label and the file path, and gives back Desc decoded and Text
        ' unchanged.
        back.Import(session, Nothing, "CVE-2024-0001", Path.Combine(folder, "CVE-2024-0001"))
        Assert.Equal("Remote <code> execution", back.Desc)
        Assert.Equal("details", back.Text)

        Dim fp As New FingerPrint
        fp.GUID = "{11111111-2222-3333-4444-555555555555}"
        fp.Definition = "<contents>x</contents>"
        fp.Name = "file check"
        Assert.True(fp.Export(session, Nothing, folder))
        Dim fpBack As New FingerPrint
        ' Fingerprint files are named with Helpers.TrimGuid of the GUID, so the path must be built
        ' the same way; this Import takes only the path.
        Assert.True(fpBack.Import(session, Nothing, Path.Combine(folder, Helpers.TrimGuid(fp.GUID))))
        Assert.Equal("<contents>x</contents>", fpBack.Definition)
        Assert.Equal("file check", fpBack.Name)
        End Using
    End Sub

    <Fact>
    Public Sub PackagesAndSignaturesExportAndImportThroughFolders()
        Using server As New RefusingServer
        Dim session As Session = server.NewSession()
        Dim archive As New PatchArchive
        Dim patch As New Patch
        patch.UID = "{99999999-0000-0000-0000-000000000000}"
        ' Package and signature folders go under a patch folder named by the trimmed UID inside
        ' the archive's working folder.
        Dim patchFolder As String = Path.Combine(archive.ArchivePath, Helpers.TrimGuid(patch.UID))

        Dim pkg As New Package
        pkg.GUID = "11111111-0000-0000-0000-000000000001"
        pkg.Name = "tools"
        pkg.FileItems = New FileItems
        pkg.OSTypes = New List(Of String)
        pkg.Description = "tools"
        pkg.PreScript = New Script : pkg.PostScript = New Script : pkg.CommandScript = New Script
        pkg.PreScript.ScriptText = "" : pkg.PostScript.ScriptText = "" : pkg.CommandScript.ScriptText = ""
        Dim names() As String = {"a.exe", "b.dll"}
        For Each name As String In names
            Dim item As New FileItem
            ' Each item gets a new GUID as its ID, which becomes its file name once exported.
            item.ID = Guid.NewGuid().ToString()
            item.FileName = name
            pkg.FileItems.Add(item)
        Next
        Dim pkgFolder As String = Path.Combine(patchFolder, "PKG")
        Assert.True(pkg.Export(session, archive, pkgFolder))
        For Each item As FileItem In pkg.FileItems.List
            ' Export lays each file item out as pkgFolder/F<package GUID>/<item ID>; this GUID has
            ' no braces, so the folder name is "F" followed by the bare GUID.
            Assert.True(File.Exists(Path.Combine(pkgFolder, "F" & pkg.GUID, item.ID)))
        Next
        ' Without the PLUS database the OS lookup leaves its error on the session, so the import
        ' stops after the first file item it finds beside the package file.
        Dim pkgBack As New Package
        pkgBack.Import(session, archive, pkg.GUID, Path.Combine(pkgFolder, pkg.GUID), patch)
        Assert.Equal("tools", pkgBack.Name)
        ' Contains is used because the test does not fix which of the two file names the import
        ' finds first.
        Assert.Contains(pkgBack.FileItems.List(0).FileName, names)

        Dim sig As New Signature
        sig.GUID = "{22222222-0000-0000-0000-000000000002}"
        sig.Title = "check"
        sig.Description = "checks a file"
        sig.FingerPrints = New FingerPrints
        Dim fp As New FingerPrint
        fp.GUID = "{33333333-0000-0000-0000-000000000003}"
        fp.Name = "file check"
        fp.Definition = "<contents>x</contents>"
        sig.FingerPrints.Add(fp)
        Dim rptFolder As String = Path.Combine(patchFolder, "RPT")
        ' The test creates the RPT folder itself before Signature.Export writes into it.
        Directory.CreateDirectory(rptFolder)
        Assert.True(sig.Export(session, archive, rptFolder))
        Dim sigBack As New Signature
        ' The signature file is read from rptFolder/TrimGuid(GUID), and its fingerprint comes back
        ' with it; Single also checks that exactly one was imported.
        Assert.True(sigBack.Import(session, archive, sig.GUID, Path.Combine(rptFolder, Helpers.TrimGuid(sig.GUID)), patch))
        Assert.Equal("check", sigBack.Title)
        Assert.Equal("file check", sigBack.FingerPrints.List.Single().Name)
        archive.Close()
        End Using
    End Sub
End Class
