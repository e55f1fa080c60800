' Wraps System.IO file and folder operations, checking existence first through FolderExists or
' FileExists and reporting most failures as HTML-formatted entries appended by WriteDebugLog
' rather than as exceptions. WriteDebugLog creates its own log folder and catches its own errors,
' which is why the other routines here can call it from their error paths. The folder routines
' that receive a session also set an error message on it, and CopyFolder turns the exceptions
' thrown by the recursive CopyDirectory into such messages. Several routines reassign ByRef
' parameters, so a caller's variable can come back changed. GetCRC32 computes a CRC-32 itself,
' while GetFileCRC and GetCRC delegate to other CRC classes.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports ADODB
Imports System.Web

Public Module io

    Public gSelLog As String
    Dim firstTime As Boolean = True


    ''' <summary>
    ''' Appends one timestamped line to a per-type .html file in Opt.LogDir; both Try blocks catch
    ''' everything, so a logging call cannot raise an exception back into the error handler that
    ''' made it.
    ''' </summary>
    Public Sub WriteDebugLog(ByRef StartNew As Boolean, ByRef strMsg As String, Optional ByRef LogType As String = "")
        'StartNew: True - Write new log entry, False - append to the older content of the log file, strMsg- Log Msg to write
        'LogType: Type of Log file, by default it will be Common.html

        Try

            ' Logging runs when either Opt.Logging or Opt.HostLogging equals 1; with both at any
            ' other value nothing is written and no folder is created.
            If Opt.Logging <> 1 And Opt.HostLogging <> 1 Then
                Exit Sub
            End If

            ' LogType is ByRef, so when a caller passes an empty variable that variable comes back
            ' set to Common.
            If String.IsNullOrEmpty(LogType) Then
                LogType = "Common"
            End If
            Dim strLogDate As String
            Dim strLogTime As String
            Dim tmpLogString As String
            Dim logfile As String

            ' Created directly: CreateFolder logs its failures here, which would recurse.
            If Directory.Exists(Opt.LogDir) = False Then
                Directory.CreateDirectory(Opt.LogDir)
            End If

            ' Each log type gets its own file, so omitting LogType sends the entry to Common.html
            ' in the log folder.
            logfile = AddSlash(Opt.LogDir) & LogType & ".html"

            ' The True argument opens the file in append mode and creates it on first use, so
            ' entries accumulate across calls.
            Dim objStreamWriter As New StreamWriter(logfile, True)
            Try

                strLogDate = Format(Today, "yyyy-mm-dd")
                strLogTime = Format(TimeOfDay, "hh:nn:ss")
                tmpLogString = ""
                ' The <br> prefix makes each entry start on a new line when the .html file is
                ' viewed in a browser, where the line breaks written by WriteLine do not render.
                tmpLogString = "<br>" & "[" & strLogDate & " " & strLogTime & "]" _
                    & ":  " & strMsg

                If Not FolderExists(Opt.LogDir) Then Directory.CreateDirectory(Opt.LogDir)
                objStreamWriter.WriteLine(tmpLogString)

            Catch ex As Exception
                'do nothing
            Finally
                ' Flush and Close run even when writing failed, so the handle is released before
                ' the next call reopens the file for append.
                objStreamWriter.Flush()
                objStreamWriter.Close()
                objStreamWriter.Dispose()
            End Try

        Catch ex As Exception
            'Any error while writing the log is ignored
        End Try

    End Sub

    Public Function FolderExists(ByRef FolderName As String) As Boolean

        If System.IO.Directory.Exists(FolderName) Then
            Return (True)
        Else
            Return (False)
        End If
    End Function

    ''' <summary>
    ''' Reads a text file and returns its lines joined with no separator, e.g. lines &lt;a&gt; and
    ''' &lt;/a&gt; give &lt;a&gt;&lt;/a&gt;. An empty or missing name is logged and returns an empty
    ''' string instead of throwing.
    ''' </summary>
    Public Function ReadFileText(ByRef FileName As String) As String
        Dim inputStreamReader As StreamReader = Nothing
        Dim strReadLine As String = String.Empty
        Dim strAll As String = String.Empty
        Dim strReturnString As String = String.Empty
        Dim strReturnMessage As String = String.Empty

        Try

            ' Make sure we are provided with an actual file name 
            If String.IsNullOrEmpty(FileName) Then
                strReturnMessage = "<font color=Red>ReadFileText() - Error: Invalid input file name.</font>"
                WriteDebugLog(False, strReturnMessage)
                Return strReturnString
            End If

            ' check if given file name exists 
            If Not FileExists(FileName) Then
                strReturnMessage = "<font color=Red>ReadFileText() - Error: Non-existent input file: " & FileName & ".</font>"
                WriteDebugLog(False, strReturnMessage)
                Return strReturnString
            End If

            ' Try to read from the given text file. 
            inputStreamReader = New StreamReader(FileName)
            Try

                ' Read contents of the file
                strAll = String.Empty
                ' Peek returns -1 at end of stream, which ends the loop; an empty file never
                ' enters it and yields an empty string.
                Do While inputStreamReader.Peek() >= 0
                    strReadLine = String.Empty
                    strReadLine = inputStreamReader.ReadLine
                    ' Only a line equal to this exact text is rewritten to the bare XML
                    ' declaration; any other line, including a declaration carrying an encoding
                    ' attribute, passes through unchanged.
                    If strReadLine = "ï»¿<?xml version=""1.0""?>" Then strReadLine = "<?xml version=""1.0""?>"
                    strAll = strAll & strReadLine
                Loop
            Catch ex As Exception
                strReturnString = String.Empty
                strReturnMessage = "<font color=Red>ReadFileText() - An exception occurred attempting to read the file: " & FileName & ".<br>" _
                    & "Description: " & ex.Message & "<br>" _
                    & "Stack Trace: " & ex.StackTrace & "</font>"
            Finally
                ' Close the file stream and streamreader if they are not already closed 
                If Not inputStreamReader Is Nothing Then
                    inputStreamReader.Close()
                    inputStreamReader.Dispose()
                End If
                ' Finally runs after the inner Catch, so strAll overwrites the empty string set
                ' there: whatever was read before a failure is returned, while the message is
                ' still logged below.
                strReturnString = strAll
            End Try

        Catch ex As Exception
            strReturnString = String.Empty
            strReturnMessage = "<font color=Red>ReadFileText() - An exception occurred attempting to read the file: " & FileName & ".<br>" _
                    & "Description: " & ex.Message & "<br>" _
                    & "Stack Trace: " & ex.StackTrace & "</font>"
        End Try

        ' If there are any errors, log it to file 
        If Not String.IsNullOrEmpty(strReturnMessage) Then
            WriteDebugLog(False, strReturnMessage)
        End If

        Return strReturnString
    End Function

    ''' <summary>
    ''' Returns the whole file text unaltered, line breaks included; a missing file returns Nothing
    ''' because the function value is never assigned, and a read error returns the fixed error text
    ''' below in place of content.
    ''' </summary>
    Function ReadFileText2(ByRef FileName As String) As String
        On Error GoTo ERR_LABEL
        Dim str As String = Nothing

        If FileExists(FileName) Then
            Dim text As String = File.ReadAllText(FileName)

            Return text
        End If

        Exit Function
ERR_LABEL:
        ReadFileText2 = "Error: Unable to read the text data."
    End Function

    ''' <summary>
    ''' Creates the folder along with any missing parents, then checks again that it exists, logging
    ''' a failure from either the check or a trapped error.
    ''' </summary>
    Public Sub CreateFolder(ByRef FolderName As String)
        On Error GoTo ERR_LABEL

        If Not (FolderExists(FolderName)) Then
            Directory.CreateDirectory(FolderName)
        End If
        ' This second check covers creation returning without an error while no folder is present
        ' afterwards.
        If (Not (FolderExists(FolderName))) Then
            Call WriteDebugLog(False, "<font color=red><b>Creating folder """ & FolderName & """ Failed" & "<br>" & Err.Description & "</b></font>")
        End If
        Exit Sub
ERR_LABEL:
        Call WriteDebugLog(False, "<font color=red><b>Creating folder """ & FolderName & """ Failed" & "<br>" & Err.Description & "</b></font>")
    End Sub

    ''' <summary>
    ''' Copies a tree depth-first: the files of each level, then each subfolder by recursion. Unlike
    ''' the other routines here it throws instead of logging, so callers must trap
    ''' DirectoryNotFoundException and copy errors from FileInfo.CopyTo.
    ''' </summary>
    Public Sub CopyDirectory(ByVal SourcePath As String, ByVal DestPath As String, Optional ByVal Overwrite As Boolean = False)
        Dim SourceDir As New DirectoryInfo(SourcePath)
        Dim DestDir As New DirectoryInfo(DestPath)

        ' the source directory must exist, otherwise throw an exception
        If SourceDir.Exists Then

            ' if destination SubDir's parent SubDir does not exist throw an exception
            If Not DestDir.Parent.Exists Then
                Throw New DirectoryNotFoundException _
                    ("Destination directory does not exist: " + DestDir.Parent.FullName)
            End If

            ' if destination SubDir does not exist, create a new SubDir
            If Not DestDir.Exists Then
                DestDir.Create()
            End If

            ' copy all the files of the current directory
            Dim ChildFile As FileInfo
            For Each ChildFile In SourceDir.GetFiles()
                If Overwrite Then
                    ChildFile.CopyTo(Path.Combine(DestDir.FullName, ChildFile.Name), True)
                Else
                    ' if Overwrite = false, copy the file only if it does not exist
                    ' this is done to avoid an IOException (file already exists)
                    If Not File.Exists(Path.Combine(DestDir.FullName, ChildFile.Name)) _
                        Then ChildFile.CopyTo(Path.Combine(DestDir.FullName, ChildFile.Name), False)
                End If
            Next

            ' copy all the sub-directories by recursively calling this same routine
            Dim SubDir As DirectoryInfo
            ' Each recursive call gets a child destination whose parent was just created above, so
            ' the parent check passes at every deeper level.
            For Each SubDir In SourceDir.GetDirectories()
                CopyDirectory(SubDir.FullName, Path.Combine(DestDir.FullName, _
                            SubDir.Name), Overwrite)
            Next

        Else
            ' if Source Path does not exist, throw an exception
            Throw New DirectoryNotFoundException("Source directory does not exist: " + SourceDir.FullName)
        End If

    End Sub

    ''' <summary>
    ''' Any exception from CopyDirectory lands in ERR_LABEL, which logs it and sets the session
    ''' error, so callers see no exception. Dest is the destination folder itself, not a parent: the
    ''' source's contents go directly into it.
    ''' </summary>
    Public Sub CopyFolder(ByRef session As Session, ByRef FolderName As String, ByRef Dest As String, Optional ByVal Overwrite As Boolean = False)
        On Error GoTo ERR_LABEL
        Dim TargetPath As String
        TargetPath = Dest

        If (FolderExists(FolderName)) Then
            CopyDirectory(FolderName, TargetPath, Overwrite)
        Else
            Call WriteDebugLog(False, "<font color=red><b>Unable to copy folder """ & FolderName & """ because the folder does not exist" & "</b></font>")
            session.SetErrorMessage("Unable to copy """ & FolderName & """ because the folder does not exist")
        End If

        Exit Sub
ERR_LABEL:
        Call WriteDebugLog(False, "<font color=red><b>Copying folder """ & FolderName & """ Failed" & "<br>" & Err.Description & "</b></font>")
        session.SetErrorMessage("Copying folder """ & FolderName & """ Failed" & vbCrLf & Err.Description)
    End Sub

    ''' <summary>
    ''' Renames within the same parent: NewName is a bare name joined to the folder's parent. An
    ''' empty NewName does nothing and reports nothing.
    ''' </summary>
    Public Sub RenameFolder(ByRef session As Session, ByRef FolderLoc As String, ByRef NewName As String)
        On Error GoTo ERR_LABEL
        If (FolderExists(FolderLoc)) Then
            If NewName <> "" Then
                Call WriteDebugLog(False, "<font color=#0074B4>Renaming folder """ & FolderLoc & """ to """ & NewName & """ </font>")
                Dim DirInfo As New DirectoryInfo(FolderLoc)
                ' NewName is ByRef, so the caller's variable now holds the full new path, e.g.
                ' C:\data\old with new becomes C:\data\new.
                NewName = Path.Combine(DirInfo.Parent.FullName, NewName)
                Directory.Move(FolderLoc, NewName)
            End If
        Else
            session.SetErrorMessage("Unable to rename """ & FolderLoc & """ because the folder does not exist")
        End If

        Exit Sub
ERR_LABEL:
        session.SetErrorMessage("Renaming folder """ & FolderLoc & """ Failed" & vbCrLf & Err.Description)
    End Sub

    ''' <summary>
    ''' Moves the folder under Dest while keeping its name: C:\a\proj moved to D:\b ends at
    ''' D:\b\proj. Dest is ByRef and is rewritten to that full path for the caller.
    ''' </summary>
    Public Sub MoveFolder(ByRef session As Session, ByRef FolderName As String, ByRef Dest As String)
        On Error GoTo ERR_LABEL
        If (FolderExists(FolderName)) Then

            Dim dir As DirectoryInfo = New DirectoryInfo(FolderName)
            Dest = Path.Combine(Dest, dir.Name)
            ' Directory.Move throws when the target already exists, which routes to ERR_LABEL and
            ' the session error.
            Directory.Move(FolderName, Dest)
        Else
            session.SetErrorMessage("Unable to move """ & FolderName & """ because the folder does not exist")
        End If

        Exit Sub
ERR_LABEL:
        session.SetErrorMessage("Moving folder """ & FolderName & """ Failed" & vbCrLf & Err.Description)
    End Sub

    ''' <summary>
    ''' Deletes the folder with all of its contents; a missing folder is ignored, and failures are
    ''' only logged.
    ''' </summary>
    Public Sub DeleteFolder(ByRef FolderName As String)
        On Error GoTo ERR_LABEL
        If (FolderExists(FolderName)) Then

            Directory.Delete(FolderName, True)

        End If
        Exit Sub
ERR_LABEL:
        Call WriteDebugLog(False, "<font color=red><b>Deleting folder """ & FolderName & """ Failed" & "<br>" & Err.Description & "</b></font>")
    End Sub

    ''' <summary>
    ''' Returns True only for an existing folder with no files and no subfolders.
    ''' </summary>
    Public Function FolderIsEmpty(ByRef FolderName As String) As Boolean
        ' Nothing converts to False for a Boolean, and that stays the result for a missing folder
        ' since neither Return below is reached.
        FolderIsEmpty = Nothing

        If FolderExists(FolderName) Then
            If Directory.GetFiles(FolderName).Length > 0 Or Directory.GetDirectories(FolderName).Length > 0 Then
                Return False
            Else
                Return True
            End If
        End If ' end folder exist

    End Function

    ''' <summary>
    ''' Deletes only the top-level files, leaving subfolders and their files in place. A failed
    ''' delete is skipped so the rest are still tried, but a missing folder makes GetFiles throw to
    ''' the caller.
    ''' </summary>
    Public Sub DeleteFilesInFolder(ByRef FolderName As String)

        Dim afiles As String() = Directory.GetFiles(FolderName)
        If afiles.Length > 0 Then
            For Each sfile As String In afiles
                Try
                    File.Delete(sfile)
                Catch ex As Exception
                    ' swallow it and continue           
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sums file lengths in bytes, recursing into subfolders unless IncludeSubFolders is False. An
    ''' error inside a subfolder is caught by that recursive call, which returns its partial sum, so
    ''' sibling folders are still counted; an error at this level ends this level's sum early.
    ''' </summary>
    Public Function GetFolderSize(ByVal DirPath As String, Optional ByVal IncludeSubFolders As Boolean = True) As Double
        Dim TotalSize As Double
        Dim dir As DirectoryInfo = New DirectoryInfo(DirPath)

        Try
            Dim File As FileInfo
            For Each File In dir.GetFiles()
                TotalSize += File.Length
            Next

            If IncludeSubFolders = True Then
                Dim SubDir As DirectoryInfo
                For Each SubDir In dir.GetDirectories()
                    TotalSize += GetFolderSize(SubDir.FullName, True)
                Next
            End If
        Catch ex As Exception
            ' swallow it and continue           
        End Try
        Return TotalSize
    End Function

    ''' <summary>
    ''' Writes FileText to FileName inside FolderName, replacing any existing file; nothing happens
    ''' when the folder is missing, and write errors are logged.
    ''' </summary>
    Public Sub CreateTextFile(ByRef FolderName As String, ByRef FileName As String, Optional ByRef FileText As String = "")

        If FolderExists(FolderName) Then
            Try
                File.WriteAllText(Path.Combine(FolderName, FileName), (FileText))
            Catch ex As Exception
                WriteDebugLog(False, ex.ToString)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' A missing file is not treated as an error; only a delete that fails is logged.
    ''' </summary>
    Public Sub DeleteFile(ByRef FileName As String)
        On Error GoTo ERR_LABEL
        If (FileExists(FileName)) Then
            File.Delete(FileName)
        End If

        Exit Sub
ERR_LABEL:
        Call WriteDebugLog(False, "<font color=red><b>Error: Deleting file """ & FileName & """ Failed" & "<br>" & Err.Description & "</b></font>")
    End Sub

    Public Function FileExists(ByRef FileName As String) As Boolean

        If File.Exists(FileName) Then
            Return (True)
        Else
            Return (False)
        End If
    End Function

    ''' <summary>
    ''' Dest is the full destination file path, not a folder, and the True flag replaces an existing
    ''' file there.
    ''' </summary>
    Public Sub CopyFile(ByRef FileName As String, ByRef Dest As String)
        On Error GoTo ERR_LABEL

        If (FileExists(FileName)) Then
            ' File.Copy() for better Overwrite
            File.Copy(FileName, Dest, True)
            Exit Sub
        Else
            Call WriteDebugLog(False, "<font color=red><b>Error: Unable to copy file """ & FileName & """ because the file does not exist" & "</b></font>")
        End If

        Exit Sub
ERR_LABEL:
        Call WriteDebugLog(False, "<font color=red><b>Error: Copying file """ & FileName & """ Failed" & "<br>" & Err.Description & "</b></font>")
    End Sub

    ''' <summary>
    ''' Returns the directory part for an existing file only, e.g. C:\a\b.txt gives C:\a; otherwise
    ''' an empty string.
    ''' </summary>
    Public Function GetFilePath(ByRef FileName As String) As String
        If FileExists(FileName) Then
            Return (Path.GetDirectoryName(FileName))
        Else
            Return ("")
        End If

    End Function

    ''' <summary>
    ''' Returns the name with its extension for an existing file, e.g. b.txt, else an empty string.
    ''' </summary>
    Public Function GetFileName(ByRef FileName As String) As String

        If FileExists(FileName) Then
            Return (Path.GetFileName(FileName))
        Else
            Return ("")
        End If
    End Function

    ''' <summary>
    ''' Size in bytes, or 0 for a missing file, so an empty file and a missing one both read as 0.
    ''' </summary>
    Public Function GetFileSize(ByRef FileName As String) As Double

        Dim dblsize As Double

        If FileExists(FileName) Then
            Dim fileobj As New FileInfo(FileName)
            dblsize = fileobj.Length
            Return dblsize
        Else
            Return (0.0)
        End If
    End Function

    ''' <summary>
    ''' A missing file yields Today, the current date at midnight, rather than an error.
    ''' </summary>
    Public Function GetFileDateCreated(ByRef FileName As String) As Date
        If FileExists(FileName) Then
            Return (File.GetCreationTime(FileName))
        Else
            Return (Today)
        End If
    End Function

    ''' <summary>
    ''' Same fallback as GetFileDateCreated: Today when the file does not exist.
    ''' </summary>
    Public Function GetFileDateModified(ByRef FileName As String) As Date
        If FileExists(FileName) Then
            Return (File.GetLastWriteTime(FileName))
        Else
            Return (Today)
        End If
    End Function

    ''' <summary>
    ''' NewName is the full destination path handed to File.Move, unlike RenameFolder, which joins a
    ''' bare name to the parent; a bare name here resolves against the current directory.
    ''' </summary>
    Public Sub RenameFile(ByRef FileLoc As String, ByRef NewName As String)
        On Error GoTo ERR_LABEL
        If (FileExists(FileLoc)) Then
            If NewName <> "" Then
                Call WriteDebugLog(False, "<font color=#0074B4>Renaming file """ & FileLoc & """ to """ & NewName & """ </font>")
                File.Move(FileLoc, NewName)
            End If
            Exit Sub
        Else
            Call WriteDebugLog(False, "<font color=red><b>Error: Unable to rename """ & FileLoc & """ because the folder does not exist" & "</b></font>")
        End If

        Exit Sub
ERR_LABEL:
        Call WriteDebugLog(False, "<font color=red><b>Error: Renaming file """ & FileLoc & """ Failed" & "<br>" & Err.Description & "</b></font>")
    End Sub


    ''' <summary>
    ''' FileSystem.ChDrive for a path that starts with a drive letter; a path without one (as on
    ''' this host) names no drive to change to, and nothing is done.
    ''' </summary>
    Public Sub ChDrive(ByVal Drive As String)
        ' Mid is 1-based, so this tests the second character: C:\work changes the drive, while
        ' \\server\share or /tmp do not.
        If Mid(Drive, 2, 1) = ":" Then FileSystem.ChDrive(Drive)
    End Sub

    ''' <summary>
    ''' A missing source is logged, and then, unless Dest already existed, logged again by the
    ''' existence check that follows.
    ''' </summary>
    Public Sub CompressFile(ByRef FileName As String, ByRef Dest As String)
        On Error GoTo ERR_LABEL

        If (FileExists(FileName)) Then
            Call Compress.PatchZipper.Compress(FileName, Dest)
        Else
            Call WriteDebugLog(False, "<font color=red><b>Error: Unable to compress """ & FileName & """ because the file does not exist" & "</b></font>")
        End If

        ' Existence of Dest is the only success test, so a Dest left from an earlier run passes it
        ' even when nothing was written now.
        If Not FileExists(Dest) Then
            Call WriteDebugLog(False, "<font color=red><b>Error: Unable to compress """ & FileName & """" & "<br>" & Err.Description & "</b></font>")
        End If
        Exit Sub

ERR_LABEL:
        Call WriteDebugLog(False, "<font color=red><b>Error: Compressing file """ & FileName & """ Failed" & "<br>" & Err.Description & "</b></font>")
    End Sub

    ''' <summary>
    ''' Same flow as CompressFile, but calls Expand; the final check still requires Dest to exist
    ''' afterwards.
    ''' </summary>
    Public Sub DecompressFile(ByRef FileName As String, ByRef Dest As String)
        On Error GoTo ERR_LABEL

        If (FileExists(FileName)) Then
            WriteDebugLog(False, "<font color=#0074B4>Compressing file """ & FileName & """ to """ & Dest & """ </font>")
            Call Compress.PatchZipper.Expand(FileName, Dest)
        Else
            Call WriteDebugLog(False, "<font color=red><b>Error: Unable to compress """ & FileName & """ because the file does not exist" & "</b></font>")
        End If

        If Not FileExists(Dest) Then
            Call WriteDebugLog(False, "<font color=red><b>Error: Unable to compress """ & FileName & """" & "<br>" & Err.Description & "</b></font>")
        End If
        Exit Sub

ERR_LABEL:
        Call WriteDebugLog(False, "<font color=red><b>Error: Compressing file """ & FileName & """ Failed" & "<br>" & Err.Description & "</b></font>")
    End Sub

    ''' <summary>
    ''' Returns 0 when the file is missing, otherwise the value from Compress.CRC.GetCRC held as a
    ''' Double.
    ''' </summary>
    Public Function GetFileCRC(ByRef FileName As String) As Double
        Dim crc As New StringBuilder
        Dim _crc As Double = 0


        If FileExists(FileName) Then
            _crc = Compress.CRC.GetCRC(FileName)
        End If

        Return _crc

    End Function

    ''' <summary>
    ''' Computes the standard CRC-32 (reflected polynomial EDB88320, all-ones start, final
    ''' inversion) by streaming the file in 4096-byte blocks. Signed Integer arithmetic forces the
    ''' shifts to be built from masks and division. Any failure, including a missing file, returns
    ''' 0.
    ''' </summary>
    Public Function GetCRC32(ByVal sFileName As String) As Double
        Try
            Using FS As New FileStream(sFileName, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
                ' As an Integer, &HFFFFFFFF is -1, meaning all 32 bits are set, which is the
                ' CRC-32 starting value.
                Dim CRC32Result As Integer = &HFFFFFFFF
                ' Buffer(4096) declares indexes 0 to 4096, and only the first Count bytes of each
                ' read are used.
                Dim Buffer(4096) As Byte
                Dim ReadSize As Integer = 4096
                Dim Count As Integer = FS.Read(Buffer, 0, ReadSize)
                ' Only entries 0 to 255 are filled, one for each possible byte value.
                Dim CRC32Table(256) As Integer
                Dim DWPolynomial As Integer = &HEDB88320
                Dim DWCRC As Integer
                Dim i, j, n As Integer

                ' Create CRC32 Table
                For i = 0 To 255
                    DWCRC = i
                    ' Eight shift steps per entry, one for each bit of the byte value.
                    For j = 8 To 1 Step -1
                        If (DWCRC And 1) Then
                            ' A logical right shift by one on a signed Integer: clearing bit 0
                            ' makes the division exact, and the &H7FFFFFFF mask clears the sign
                            ' bit that division keeps, e.g. &HFFFFFFFE \ 2 is -1, which masks to
                            ' &H7FFFFFFF.
                            DWCRC = ((DWCRC And &HFFFFFFFE) \ 2) And &H7FFFFFFF
                            ' When the dropped bit was 1 the polynomial is XORed in, the reflected
                            ' CRC-32 table step.
                            DWCRC = DWCRC Xor DWPolynomial
                        Else
                            DWCRC = ((DWCRC And &HFFFFFFFE) \ 2) And &H7FFFFFFF
                        End If
                    Next j
                    CRC32Table(i) = DWCRC
                Next i

                ' Calculating CRC32 Hash
                Do While (Count > 0)
                    For i = 0 To Count - 1
                        ' The low byte of the running CRC XOR the input byte selects the table
                        ' entry, always in 0 to 255.
                        n = (CRC32Result And &HFF) Xor Buffer(i)
                        ' The same trick shifts by 8: -1 masks to &HFFFFFF00, divides by 256 to
                        ' -1, and the last mask leaves &H00FFFFFF, the logical result.
                        CRC32Result = ((CRC32Result And &HFFFFFF00) \ &H100) And &HFFFFFF   ' shift 8 bits
                        CRC32Result = CRC32Result Xor CRC32Table(n)
                    Next i
                    ' A read returning 0 at end of file ends the loop; an empty file never enters
                    ' it and yields Not -1, which is 0.
                    Count = FS.Read(Buffer, 0, ReadSize)
                Loop
                ' Not inverts all 32 bits as the final CRC-32 step; the signed result then
                ' converts to Double, so checksums with the top bit set come back negative.
                Return Not (CRC32Result)
            End Using
        Catch Ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Hashes the whole file with the library's CRC32 class and returns the first four bytes of the
    ''' hash as an Integer, in the machine byte order that BitConverter uses.
    ''' </summary>
    Friend Function GetCRC(ByVal filename As String) As Integer
        Dim crc As New Global.pdklib.CRC32
        Dim hash As Integer
        Dim fs As New FileStream(filename, FileMode.Open)

        hash = BitConverter.ToInt32(crc.ComputeHash(fs), 0)

        ' FileMode.Open throws for a missing file, and nothing here catches it, so that exception
        ' reaches the caller.
        fs.Close()
        Return hash
    End Function

    ''' <summary>
    ''' Returns the root of the path, e.g. C:\data\x gives C:\; a relative path is first resolved
    ''' against the current directory.
    ''' </summary>
    Function GetDriveName(ByVal strDrive As String) As String
        Dim di As New DirectoryInfo(strDrive)
        Dim diroot As String = di.Root.FullName
        Return diroot
    End Function
End Module
