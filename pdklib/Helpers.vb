Imports System.IO
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text

Imports ADODB

''' <summary>
''' Every member is Shared because this is a Module, so the fields below hold one value for the
''' whole process and are seen by every session that calls in.
''' </summary>
Public Module Helpers

    ''' <summary>
    ''' Public module-level flag, so any value set here is visible to every caller in the process.
    ''' </summary>
    Public gDeepCopy As Boolean
    Public gPVKFile As String
    Public gSPCFile As String

    ''' <summary>
    ''' Cache for GetStorageDir. It stays Nothing or empty until ReadStorageDir returns a non-empty
    ''' path, and after that it is never read again, even by another session.
    ''' </summary>
    Private storageDir As String = Nothing

    ''' <summary>
    ''' Lazy cache built by GetPkgOSID that maps upper-cased OS names to their OSID values. It is
    ''' filled on the first call that finds it empty and is not refreshed after that.
    ''' </summary>
    Private packageOSHash As New Dictionary(Of String, String)

    Public Function GetVersionString() As String
        'build a string of the version numbers
        'we know we're only using 1 digit for the minor number, as in the seventh month
        Dim revisionMajor As String = CStr(CShort(My.Application.Info.Version.Revision \ 1000))
        ' The remainder is not zero-padded, so Revision 7005 yields "7.5" as the last two parts,
        ' not "7.005".
        Dim revisionMinor As String = CStr(My.Application.Info.Version.Revision Mod 1000)
        Dim verInfo As String = CStr(My.Application.Info.Version.Major) & "." & _
            CStr(My.Application.Info.Version.Minor) & "." & revisionMajor & "." & revisionMinor

        Return verInfo
    End Function

    Public Sub DoKey(ByRef Packager As Object, ByRef PackageKey As String, ByRef ObsKey As Integer)
        Dim deapp As String
        Dim tmpkey As String
        Dim tmpint As Integer
        Dim objObf As New Obfuscator

        'deobfuscate the current package key using system-based key
        deapp = objObf.Deobfuscate(ObsKey, PackageKey)
        'obfuscate the package CAB key using Packager-based key
        tmpint = Packager.key
        tmpkey = objObf.Obfuscate(tmpint, deapp)
        Packager.key = tmpkey
    End Sub

    ''' <summary>
    ''' Looks up one system configuration item by name and returns the "Value" column of the first
    ''' row, as read by RSRead.
    ''' </summary>
    Public Function GetPlusConfigItem(ByRef session As Session, ByRef ConfigName As String) As String
        Dim rst As Recordset
        ' Single quotes in the name are doubled so the name stays inside the quoted T-SQL literal.
        ' For example, O'Hara is sent as 'O''Hara'.
        rst = SQLCommand(session, "EXEC dbo.spSystemConfig_GetConfigItem @configName = '" & Replace(ConfigName, "'", "''") & "'")
        GetPlusConfigItem = RSRead(rst, "Value", 1)
    End Function

    ''' <summary>
    ''' Returns the CompanyName of the first row. "Unknown" comes back when the procedure returns no
    ''' recordset or no rows.
    ''' </summary>
    Public Function GetCompanyName(ByRef session As Session) As String
        Dim rst As Recordset
        rst = SQLCommand(session, "EXEC dbo.spGet_WelcomeData")
        If (Not rst Is Nothing) Then
            ' The loop body returns right away, so this acts as an "if there is a first row" test
            ' and never advances the recordset.
            Do While Not rst.EOF
                Return RSRead(rst, "CompanyName", 1)
            Loop
        End If
        Return "Unknown"
    End Function

    ''' <summary>
    ''' The parameter is ByRef, so the caller's variable is rewritten to its trimmed, lower-case
    ''' form as a side effect, whether or not it matches.
    ''' </summary>
    Public Function IsLocalHost(ByRef SelectedServer As String) As Boolean
        IsLocalHost = False
        ' Only the two exact names "(local)" and "localhost" are recognised after normalising. An
        ' IP address or the machine name returns False.
        SelectedServer = Trim(LCase(SelectedServer))
        If SelectedServer = "(local)" Or SelectedServer = "localhost" Then IsLocalHost = True
    End Function

    ''' <summary>
    ''' Returns the per-user temp path from the framework. If that call raises an error, the On
    ''' Error handler switches to a TEMP folder under the application's server path.
    ''' </summary>
    Public Function FindTempPath() As String
        Const bufferLen As Integer = 300
        Dim buffer As New String("A", bufferLen)

        ' The handler at L0 covers only the GetTempPath call. Exit Function keeps the normal path
        ' from falling through into it.
        On Error GoTo L0

        'System.IO.Path.GetTempPath gets the C:\DOCUME~1\someuser\LOCALS~1\Temp
        '(env variable TEMP but it requires .net 2) but  does not IsPLHost fall into the c chaine ie
        'C:\Program Files\Draroro\TEMP\
        FindTempPath = Path.GetTempPath()
        Exit Function

L0:
        ' GetTempPath returns a path ending in a separator, but this fallback appends "TEMP" with
        ' none. Callers that join file names should pass the result through AddSlash.
        FindTempPath = GetAppPathServer() & "TEMP"
    End Function

    ''' <summary>
    ''' Returns the text between the first pair of double quotes found at or after the 1-based
    ''' position intFlagPOS. For example, with text a "bc" d and position 1, the opening quote is at
    ''' 3 and the closing one at 6, so Mid(text, 4, 2) gives "bc". The result is Nothing when no
    ''' complete pair is found.
    ''' </summary>
    Public Function ExtractTextFromQuotes(ByRef strText As String, ByRef intFlagPOS As Short) As String
        Dim iStartPOS As Short
        Dim iEndPOS As Short
        Dim iSearchPOS As Short
        Dim strTmpText As String = Nothing

        ' Positions are stored in Short variables, so a quote found past character 32767 raises an
        ' overflow when assigned.
        iStartPOS = InStr(intFlagPOS, strText, """")
        If iStartPOS > 0 Then
            iSearchPOS = iStartPOS + 1
            iEndPOS = InStr(iSearchPOS, strText, """")
            If iEndPOS > 0 Then
                strTmpText = Mid(strText, iStartPOS + 1, iEndPOS - iStartPOS - 1)
            End If
        End If
        ExtractTextFromQuotes = strTmpText
    End Function

    ''' <summary>
    ''' Splits on the whole delimiter string and copies each piece, in order, into a 1-based VB
    ''' Collection.
    ''' </summary>
    Public Function SplitStringToCol(ByRef strTemp As String, ByRef strSplitChar As String) As Collection
        Dim tmpCollection As New Collection
        Dim separators() As String
        ' Adjacent delimiters yield empty items. An empty input string yields a single empty item,
        ' not an empty collection.
        separators = Split(strTemp, strSplitChar)

        For Each strTmp As Object In separators
            tmpCollection.Add(strTmp)
        Next
        SplitStringToCol = tmpCollection
        tmpCollection = Nothing
    End Function

    ''' <summary>
    ''' Reads a text file into a Collection with one item per non-blank line. When CheckFilePath is
    ''' True, a line is kept only if it names a file that exists. Failures are logged, never thrown,
    ''' and produce an empty collection.
    ''' </summary>
    Public Function ReadFileLineToColl(ByRef FileName As String, Optional ByRef CheckFilePath As Boolean = False) As Collection
        Dim fReader As StreamReader
        Dim colString As New Collection()

        Dim errMessage As String = String.Empty

        Try
            colString.Clear()

            ' A missing name or missing file is logged straight away and returns an empty
            ' collection. These early exits skip the single log call at the end of the method.
            If String.IsNullOrEmpty(FileName) Then
                errMessage = "<font color=Red>ReadFileLineToColl(1) - Error: Invalid file name.</font>"
                WriteDebugLog(False, errMessage)
                Return colString
            End If

            'verify the file exists
            If Not FileExists(FileName) Then
                errMessage = "<font color=Red>ReadFileLineToColl(2) - Error: Non-existent file name: " & FileName & ".</font>"
                WriteDebugLog(False, errMessage)
                Return colString
            End If

            'open a text file using the default encoding.
            fReader = New StreamReader(FileName)

            Try
                Dim line As String
                ' Peek returns -1 at end of stream, so the loop reads until every line has been
                ' consumed.
                While fReader.Peek >= 0
                    line = String.Empty
                    line = fReader.ReadLine()
                    If Not String.IsNullOrEmpty(line) Then
                        If CheckFilePath Then 'check for an existing file
                            If FileExists(line) Then
                                colString.Add(line)
                            Else
                                errMessage = "ReadFileLineToColl(3) - Non-existent file skipped: " & line
                                WriteDebugLog(False, errMessage)
                                ' The skipped-line message has already been logged here. Clearing
                                ' it keeps the final check from logging it a second time as if it
                                ' were an error.
                                errMessage = String.Empty
                            End If
                        Else
                            colString.Add(line)
                        End If
                    End If 'not blank line
                End While
            Catch ex As Exception
                ' Any lines gathered before the exception are discarded, so a read failure looks
                ' the same to the caller as an empty file. Only the debug log tells the two apart.
                colString.Clear()
                errMessage = "<font color=Red>ReadFileLineToColl(4) - An exception occurred attempting to read the file: " & FileName & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
                'just let it drop through and return the empty collection
            Finally
                If Not fReader Is Nothing Then
                    fReader.Close()
                    fReader.Dispose()
                End If
            End Try
        Catch ex As Exception
            colString.Clear()
            errMessage = "<font color=Red>ReadFileLineToColl(5) - An exception occurred attempting to read the file: " & FileName & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
            'just let it drop through and return the collection
        End Try

        ' Only exception messages reach this point unlogged. Validation failures returned earlier,
        ' and skipped-line messages were cleared after being logged.
        If Not String.IsNullOrEmpty(errMessage) Then
            WriteDebugLog(False, errMessage)
        End If

        Return colString
    End Function

    ''' <summary>
    ''' Appends strText plus a line terminator to the file. Open or write failures are logged
    ''' through WriteDebugLog and never raised to the caller.
    ''' </summary>
    Public Sub AppendFile(ByRef FileName As String, ByRef strText As String)
        Dim fWriter As StreamWriter
        Dim errMessage As String = String.Empty
        Dim ex As Exception

        Try
            ' The True argument opens in append mode, which creates the file if it does not exist
            ' and otherwise writes after the existing content.
            fWriter = New StreamWriter(FileName, True)
            Try
                fWriter.WriteLine(strText)
            Catch ex
                errMessage = "<font color=Red>AppendFile(1) - An exception occurred attempting to read the file: " & FileName & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
                'just let it drop through, since if file creation fails and attempting to write to an unopen file will throw an exception anyway.
            Finally
                If Not fWriter Is Nothing Then
                    fWriter.Flush()
                    fWriter.Close()
                    fWriter.Dispose()
                End If
            End Try
        Catch ex
            errMessage = "<font color=Red>AppendFile(2) - An exception occurred attempting to open the file: " & FileName & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
            'just let it drop through, since if file creation fails, attempting to write to an unopen file will throw an exception anyway.
        End Try

        ' At most one message is logged. If both handlers ran, the open-failure text from the
        ' outer handler would have replaced the inner one.
        If Not String.IsNullOrEmpty(errMessage) Then
            WriteDebugLog(False, errMessage)
        End If
    End Sub

    ''' <summary>
    ''' Escapes only angle brackets. For example, "&lt;b&gt;" becomes "&amp;lt;b&amp;gt;".
    ''' Ampersands and quotes pass through unchanged, and the order of the two replacements does not
    ''' matter because neither produces the other's character.
    ''' </summary>
    Public Function ReplaceHTML(ByRef strHTML As String) As String
        Dim strTmpHTML As String = Replace(strHTML, ">", "&gt;")
        strTmpHTML = Replace(strTmpHTML, "<", "&lt;")
        ReplaceHTML = strTmpHTML
    End Function

    ''' <summary>
    ''' Any error from the rollback, such as having no open transaction, is swallowed. Err is then
    ''' cleared so that a caller checking Err afterwards does not see this failure.
    ''' </summary>
    Public Sub RollBackTrans(ByRef session As Session)
        On Error Resume Next
        session.conn.RollbackTrans()
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Adds a platform directory separator unless the last separator is already the final
    ''' character. For example, "C:\a" becomes "C:\a\", and "C:\a\" is returned unchanged.
    ''' </summary>
    Public Function AddSlash(ByRef PathStr As String) As String

        AddSlash = PathStr
        ' For an empty string, InStrRev and Len both give 0, so the input comes back without a
        ' separator. A path ending in "/" on Windows still gets a "\" appended, because only the
        ' platform separator is checked.
        If InStrRev(PathStr, System.IO.Path.DirectorySeparatorChar) <> Len(PathStr) Then AddSlash = PathStr & System.IO.Path.DirectorySeparatorChar

    End Function

    ''' <summary>
    ''' Returns the inner text of the index-th &lt;ValName&gt;…&lt;/ValName&gt; element, matching
    ''' tag names case-insensitively. Each pass cuts XMLData past the pair it just read. An index of
    ''' zero or less returns Nothing, and asking for more occurrences than exist returns "".
    ''' </summary>
    Public Function ExtractXMLData(ByVal XMLData As String, ByRef ValName As String, ByRef index As Short) As String
        Dim i As Short
        Dim c As Integer
        Dim DataVal As String = Nothing
        For i = 1 To index
            DataVal = ""
            c = InStr(1, XMLData, "<" & ValName & ">", CompareMethod.Text)
            If c <> 0 Then
                ' Removes everything up to and including the opening tag, which is c - 1 +
                ' Len(ValName) + 2 characters. For "<a>1</a><a>2</a>" with ValName "a", 16 - 1 - 1
                ' - 1 = 13 characters are kept: "1</a><a>2</a>".
                XMLData = Microsoft.VisualBasic.Right(XMLData, Len(XMLData) - c - Len(ValName) - 1)
                c = InStr(1, XMLData, "</" & ValName & ">", CompareMethod.Text)
                If c <> 0 Then
                    DataVal = Microsoft.VisualBasic.Left(XMLData, c - 1)
                    ' Removes the value and the closing tag, which is c - 1 + Len(ValName) + 3
                    ' characters. Continuing the example, c = 2 and 13 - 2 - 1 - 2 = 8, which
                    ' leaves "<a>2</a>", so the second pass returns "2".
                    XMLData = Microsoft.VisualBasic.Right(XMLData, Len(XMLData) - c - Len(ValName) - 2)
                End If
            Else
                DataVal = ""
            End If
        Next i
        ExtractXMLData = DataVal
    End Function

    ''' <summary>
    ''' A 38-character value is taken to be a GUID wrapped in braces. The first and last characters
    ''' are removed without checking what they are. Any other length, including the 36-character
    ''' bare form, is returned unchanged.
    ''' </summary>
    Public Function TrimGuid(ByRef GuidStr As String) As String
        ' For example, "{12345678-…}" of length 38 becomes the 36-character inner GUID.
        If Len(GuidStr) = 38 Then
            TrimGuid = Microsoft.VisualBasic.Left(GuidStr, Len(GuidStr) - 1)
            TrimGuid = Microsoft.VisualBasic.Right(TrimGuid, Len(TrimGuid) - 1)
        Else
            TrimGuid = GuidStr
        End If
    End Function

    ' selects the vendors, groups and pkgs that the currently in use account has access to
    Public Sub CreateAccessList(ByRef session As Session)
        ' Rebuilds the two per-session lists of CreatedBy values from the access-list and
        ' save-list procedures for the session's AccountType. It also refreshes the shared company
        ' name used by XMLParse.
        XMLParse.CompanyName = GetCompanyName(session)

        ' Both collections are replaced on every call, so calling this again (GetPreReqList does
        ' so each time) reloads the lists instead of adding duplicates.
        session.colAccessList = New Collection()
        session.colSaveList = New Collection()
        'create the access list
        ' note that this is done only once per session because of the temp tables
        Dim rst As Recordset = SQLCommand(session, "EXEC dbo.spPDK_GetAccessList @edition = " & session.AccountType)
        If Not rst Is Nothing Then
            Do While Not rst.EOF
                session.colAccessList.Add(rst.Fields("CreatedBy").Value)
                rst.MoveNext()
            Loop
        End If

        ' This result is used without a Nothing check, so SQLCommand must return a recordset for
        ' the save-list call.
        rst = SQLCommand(session, "EXEC dbo.spPDK_GetSaveList @edition = " & session.AccountType)
        Do While Not rst.EOF
            session.colSaveList.Add(rst.Fields("CreatedBy").Value)
            rst.MoveNext()
        Loop
    End Sub

    'Helper function to trim "\r\n" combinations at the end of a string
    Public Function RemoveSpace(ByRef strString As String) As String
        ' Repeatedly strips a trailing CR LF pair and then trailing or leading spaces. For
        ' example, "abc \r\n \r\n" becomes "abc \r\n" and then "abc". Tabs and a lone LF are left
        ' alone because Trim removes spaces only.
        Dim blnCut As Boolean = True
        Do While blnCut = True
            ' strString is ByRef, so each cut inside the loop is written back to the caller's
            ' variable. Only the final Trim on the return line is not.
            If Right(strString, 2) = vbCrLf Then
                strString = Trim(Microsoft.VisualBasic.Left(strString, Len(strString) - 2))
            Else
                blnCut = False
            End If
        Loop

        ' An empty or Nothing input skips the loop and returns "".
        RemoveSpace = Trim(strString)
    End Function
    'Format date to sql readable string used in various places in the code
    Public Function FormatDate(ByRef TheDate As Date) As String
        ' Uses this module's own Format(Date, String) overload further down, which takes the
        ' VB6-style pattern, to produce year-month-day, hour:minute:second and a literal ".000"
        ' for SQL text.
        FormatDate = Format(TheDate, "YYYY-MM-DD hh:mm:ss.000")
    End Function
    'Saves a vendor object to the database
    Public Function SaveVendor(ByRef session As Session, ByRef vendor As Vendor) As Integer
        'Determine if the object is "new" or otherwise
        On Error Resume Next
        ' With On Error Resume Next in effect, any failure in this method, including a database
        ' error, lets execution continue. An ID of 0 chooses the insert path, and any other value
        ' updates that vendor in place.
        If vendor.ID = 0 Then
            Call SQLCommand(session, "spPDK_UpdateVendors NULL, '" & Replace(Trim(vendor.Name), "'", "''") & "', '" & Replace(Trim(vendor.Url), "'", "''") & "', 1, 'insert'")
            'In order to retrieve the ID of the new entry, query the database to get the ID of the vendor name entered
            SaveVendor = GetVendorID(session, vendor.Name)
        Else
            'Update an existing entry, the name will not change so no harm in updating it with the same value
            Call SQLCommand(session, "spPDK_UpdateVendors '" & vendor.ID & "', '" & Replace(Trim(vendor.Name), "'", "''") & "', '" & Replace(Trim(vendor.Url), "'", "''") & "', 0, 'update'")
            ' The update path returns the ID it was given without checking whether a row was
            ' changed. The insert path instead returns whatever GetVendorID finds by name, which
            ' is 0 if the lookup fails.
            SaveVendor = vendor.ID
        End If
    End Function

    ''' <summary>
    ''' Sends a delete for any non-zero ID and returns True in every case. The return value
    ''' therefore does not report whether a row was removed.
    ''' </summary>
    Public Function DeleteVendor(ByRef session As Session, ByVal vendorID As Integer) As Boolean
        If vendorID <> 0 Then
            Call SQLCommand(session, "spPDK_UpdateVendors '" & vendorID & "', NULL, NULL, NULL, 'delete'")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Adds the short names of the "|"-separated OS names in OSNames to the caller's OSTypes list.
    ''' Results come back through that ByRef list rather than through the function's value.
    ''' </summary>
    Public Function GetOSTypes(ByRef session As Session, ByRef OSTypes As System.Collections.Generic.List(Of String), ByRef OSNames As String)
        On Error Resume Next

        Dim rst As Recordset
        Dim i
        Dim OSArr() As String
        ' For example, "Windows 10|Windows 11" runs two lookups. A name with no match or a failing
        ' query does not stop the others, because On Error Resume Next is in effect.
        OSArr = Split(OSNames, "|")

        For i = LBound(OSArr) To UBound(OSArr)
            rst = SQLCommand(session, "spPDK_GetOS @OSName='" & Replace(OSArr(i), "'", "''") & "', @SearchField='OperatingSystem_Name'")
            If Not rst Is Nothing Then
                ' Each short name is added only once, so the same name arriving from two OS names
                ' yields a single entry.
                If Not OSTypes.Contains(RSRead(rst, "OperatingSystem_ShortName", 3)) Then
                    OSTypes.Add(RSRead(rst, "OperatingSystem_ShortName", 3))
                End If
            End If
        Next i
    End Function

    ''' <summary>
    ''' Returns the ID column of the first account row. When the procedure returns no recordset or
    ''' no rows, it returns the fixed literal GUID assigned below.
    ''' </summary>
    Public Function GetLocalAccountID(ByRef session As Session) As String
        Dim rs As New Recordset
        GetLocalAccountID = "00000000-0000-0000-0000-000000000000"
        rs = SQLCommand(session, "spPDK_GetAccounts")
        If Not rs Is Nothing Then
            If Not rs.EOF Then
                GetLocalAccountID = RSRead(rs, "ID", 1)
            End If
        End If
        rs = Nothing
    End Function

    ''' <summary>
    ''' Walks every role of the user and, for each role, every access right. It returns True on the
    ''' first access right ID of 14 or 5 and sets session.bHasManageAccessRights to match. Otherwise
    ''' it returns False.
    ''' </summary>
    Public Function IsAdministratorRole(ByRef session As Session, ByRef user As String) As Boolean
        Dim rs As New Recordset
        Dim rsTwo As New Recordset
        Dim cmd As String
        Dim rolid As Integer
        Dim AccessID As Integer
        IsAdministratorRole = False
        ' The session flag is cleared before any query, so a True value left from an earlier check
        ' never survives a check that fails.
        session.bHasManageAccessRights = False

        WriteDebugLog(True, "<b>Checking access rights for user account - " & user & "</b>")

        cmd = ""
        cmd = "spPDK_GetUserRoleID @User = '" & Replace(user, "'", "''") & "'"
        rs = SQLCommand(session, cmd)
        If Not rs Is Nothing Then
            While (Not rs.EOF)
                rolid = RSRead(rs, "UserRole_ID", 3)
                cmd = "spPDK_GetUserContentAccess @UserRole_ID = " & rolid.ToString()
                rsTwo = SQLCommand(session, cmd)
                If Not rsTwo Is Nothing Then
                    While (Not rsTwo.EOF)
                        AccessID = RSRead(rsTwo, "AccessRight_ID", 3)
                        ' Only IDs 14 and 5 grant the right. Both branches set the same flags and
                        ' differ only in the debug text they log.
                        If AccessID = 14 Then
                            IsAdministratorRole = True
                            session.bHasManageAccessRights = True
                            WriteDebugLog(False, "<b>Manage Packages access right granted.</b>")
                            Return True
                        ElseIf AccessID = 5 Then
                            IsAdministratorRole = True
                            session.bHasManageAccessRights = True
                            WriteDebugLog(False, "<b>Manage Contents access right granted.</b>")
                            Return True
                        End If
                        rsTwo.MoveNext()
                    End While
                Else
                    WriteDebugLog(True, "<b>No content/package access rights found for user role - " & rolid.ToString() & "</b>")
                End If
                rs.MoveNext()
            End While
        Else
            WriteDebugLog(True, "<b>No user roles found for user account - " & user & "</b>")
        End If
    End Function

    ''' <summary>
    ''' Returns False only for the two exact literal GUID strings below. Every other value returns
    ''' True, including "", a differently cased GUID and the braced "{…}" form.
    ''' </summary>
    Public Function IsLocalPackage(ByRef GUID As String) As Boolean
        IsLocalPackage = True
        If GUID = "00000000-0000-0000-0000-000000000000" Or GUID = "00000000-0000-0000-0000-000000000001" Then
            IsLocalPackage = False
        End If
    End Function
    ''' <summary>
    ''' Despite the name, returns the Report_GUID mapped from a local report ID, or "" when there is
    ''' no mapping. The lookup runs only when IsPLHost is False and GUID is non-empty.
    ''' </summary>
    Public Function IsLocalReport(ByRef session As Session, ByRef GUID As String) As String
        Dim rst As New Recordset
        IsLocalReport = ""
        If IsPLHost = False And GUID <> "" Then
            rst = SQLCommand(session, "spPDK_RptToLocalRpt @LocalReportID='" & Replace(GUID, "'", "''") & "', @mode='GetGlobal'")
            If Not rst Is Nothing Then
                If Not rst.EOF Then
                    IsLocalReport = RSRead(rst, "Report_GUID", 1)
                End If
            End If
        End If

        rst = Nothing
    End Function
    ''' <summary>
    ''' Resolves the GUID to a bulletin ID through GetPatchID, then checks each of that bulletin's
    ''' reports for rows in which it appears as Parent_Report_ID. It returns True as soon as one
    ''' report has such a row.
    ''' </summary>
    Public Function IsPreReqReport(ByRef session As Session, ByRef GUID As String) As Boolean
        Dim rst As New Recordset
        Dim rstTwo As New Recordset
        Dim id As Integer
        Dim cmd As String
        IsPreReqReport = False
        ' GetPatchID returns "" for an unknown GUID, so the search then runs with an empty
        ' @BulletinID.
        cmd = "spPDK_GetReports @BulletinID='" & GetPatchID(session, GUID) & "', @SearchField='Bulletin_ID'"
        rst = SQLCommand(session, cmd)
        If Not rst Is Nothing Then
            ' Because the loop condition also tests IsPreReqReport, the loop stops after the row
            ' that set it to True. MoveNext still runs once more before the condition is checked.
            Do While Not rst.EOF And IsPreReqReport = False
                id = RSRead(rst, "Report_ID", 3)
                If id <> 0 Then
                    cmd = "spPDK_GetRptToRpt '" & MakeStr(id) & "', 'Parent_Report_ID'"
                    rstTwo = SQLCommand(session, cmd)
                    If Not rstTwo Is Nothing Then
                        If Not rstTwo.EOF Then
                            IsPreReqReport = True
                        End If
                    End If
                End If
                rst.MoveNext()
            Loop
        End If
    End Function

    ''' <summary>
    ''' Returns the ReportState_Name for a state ID, or "" when none is found.
    ''' </summary>
    Public Function GetStatus(ByRef session As Session, ByRef selection As String) As String
        Dim rst As Recordset
        GetStatus = ""
        ' selection is placed unquoted into the statement, so it must be numeric text such as "3".
        rst = SQLCommand(session, "spPDK_GetStates @RptID=" & selection & ", @SearchField='ReportState_ID'")
        If Not rst Is Nothing Then
            If Not rst.EOF Then
                GetStatus = RSRead(rst, "ReportState_Name", 1)
            End If
        End If
        rst = Nothing
    End Function

    'Returns the status of bulletins in the global collection colImportBulls

    Public Sub GetBullImportStatus(ByRef Bull As Patch)
        ' Sets Bull.Status from entries in the global colImportBulls that share its UID. It takes
        ' the last matching entry whose status is higher than the last one taken, or equal to 0,
        ' and adds 1. If there is no match, Bull.Status is left unchanged.
        Dim flag As Boolean = False
        Dim tmpStatus As Patch
        Dim tmpLastStatus As Short = 0
        Dim retStatus As Short

        If Not colImportBulls Is Nothing Then
            For Each tmpStatus In colImportBulls
                ' For statuses 0, 2, 1 in that order: 0 matches (ret = 1), 2 > 0 matches (ret =
                ' 3), and 1 > 2 fails, so the result is 3. A later 0, as in 2 then 0, matches
                ' again and resets the result to 1.
                If tmpStatus.UID = Bull.UID AndAlso (tmpStatus.Status > tmpLastStatus Or tmpStatus.Status = 0) Then
                    retStatus = CShort(tmpStatus.Status + 1)
                    tmpLastStatus = tmpStatus.Status
                    flag = True
                End If
            Next
        End If
        ' MoveFromTempSilent uses Bull.Status as the "%" suffix of the package folder names.
        If flag Then Bull.Status = retStatus
    End Sub

    ''' <summary>
    ''' Looks up a state ID by name through a parameterised command, so quotes in the name need no
    ''' doubling. Returns 0 when the name is not found.
    ''' </summary>
    Public Function GetStatusID(ByRef session As Session, ByRef selection As Object) As Integer
        Dim rst As Recordset
        Dim cmd As New ADODB.Command
        GetStatusID = 0
        cmd.CommandText = "spPDK_GetStates"
        ' selection is Object and is passed as given to AddTextParam.
        AddTextParam(cmd, "@Name", selection)
        AddTextParam(cmd, "@SearchField", "ReportState_Name")
        rst = SQLCommandParam(session, cmd)
        If Not rst Is Nothing Then
            If Not rst.EOF Then
                GetStatusID = RSRead(rst, "ReportState_ID", 3)
            End If
        End If
        rst = Nothing
    End Function
    ''' <summary>
    ''' Returns the Vendor_Name for a vendor ID, or "" when none is found.
    ''' </summary>
    Public Function GetVendor(ByRef session As Session, ByRef selection As Object) As String
        Dim rst As Recordset
        GetVendor = ""
        ' Str adds a leading space for non-negative numbers, so ID 5 is sent as "@VendorID= 5".
        rst = SQLCommand(session, "spPDK_GetVendors @VendorID=" & Str(selection) & ", @SearchField='Vendor_ID'")
        If Not rst Is Nothing Then
            If Not rst.EOF Then
                GetVendor = RSRead(rst, "Vendor_Name", 1)
            End If
        End If
        rst = Nothing
    End Function

    ''' <summary>
    ''' Returns the Vendor_ID for a vendor name. When the name is missing and IsPLHost is False, it
    ''' inserts the vendor as a user entry and returns the new ID. Otherwise it returns 0.
    ''' </summary>
    Public Function GetVendorID(ByRef session As Session, ByRef selection As String) As Integer
        Dim rst As Recordset
        GetVendorID = 0
        rst = SQLCommand(session, "spPDK_GetVendors @VendorName='" & Replace(selection, "'", "''") & "', @SearchField='Vendor_Name'")
        If Not rst Is Nothing Then
            If Not rst.EOF Then
                GetVendorID = RSRead(rst, "Vendor_ID", 3)
            Else
                ' After the insert, VendorNameExists must see the new row before the recursive
                ' call. If it does, the recursive call finds the name on its first query and does
                ' not recurse again. If it does not, 0 is returned without another insert.
                If Not IsPLHost Then
                    'If a vendor is not found in the PLUS vendor list, add it to the vendor table as a user entry
                    Call SQLCommand(session, "spPDK_UpdateVendors @VendorName='" & Replace(Trim(selection), "'", "''") & "', @Type=" & Str(GetVendorType(session)) & ", @mode='insert'")
                    'Query it again to get the ID of the vendor, once the insert has made its row
                    If VendorNameExists(session, selection) Then GetVendorID = GetVendorID(session, selection)
                End If
            End If
        End If
        rst = Nothing
    End Function

    ''' <summary>
    ''' Reports whether any vendor row has the given name.
    ''' </summary>
    Public Function VendorNameExists(ByRef session As Session, ByRef CheckVendor As String) As Boolean
        Dim rst As Recordset
        Dim vendorExists As Boolean = False
        rst = SQLCommand(session, "spPDK_GetVendors @VendorName='" & Replace(CheckVendor, "'", "''") & "', @SearchField='Vendor_Name'")
        If Not rst Is Nothing Then
            ' The answer depends on RecordCount. ADO reports -1 when the cursor cannot count its
            ' rows, and this check treats that as "not found".
            If rst.RecordCount > 0 Then vendorExists = True
        End If

        VendorNameExists = vendorExists

        rst = Nothing
    End Function

    ''' <summary>
    ''' Reports whether a vendor row has the given ID, using the same RecordCount test as
    ''' VendorNameExists.
    ''' </summary>
    Public Function VendorIDExists(ByRef session As Session, ByRef CheckVendor As Short) As Boolean
        Dim rst As Recordset
        Dim vendorExists As Boolean = False
        ' Str leaves a leading space inside the quotes for non-negative IDs, so 7 is sent as ' 7'.
        rst = SQLCommand(session, "spPDK_GetVendors @VendorID='" & Str(CheckVendor) & "', @SearchField='Vendor_ID'")
        If Not rst Is Nothing Then
            If rst.RecordCount > 0 Then vendorExists = True
        End If

        VendorIDExists = vendorExists

        rst = Nothing
    End Function

    ''' <summary>
    ''' Gives the vendor type stored for user-added vendors: 0 when the account type is 5 (set by
    ''' SetMode for the Internal edition) and 1 for every other type.
    ''' </summary>
    Public Function GetVendorType(ByRef session As Session) As Short
        Dim tmpID As Short = 1

        ' Val reads the leading number from AccountType, so a non-numeric value gives 0 and
        ' therefore type 1.
        If Val(session.AccountType) = 5 Then tmpID = 0
        GetVendorType = tmpID
    End Function

    ''' <summary>
    ''' Returns the ReportImpact_Name for an impact ID, or "" when none is found. As in GetVendor,
    ''' Str prefixes a space for non-negative IDs.
    ''' </summary>
    Public Function GetImpact(ByRef session As Session, ByRef selection As Object) As String
        Dim rst As Recordset
        GetImpact = ""
        rst = SQLCommand(session, "spPDK_GetImpacts @ImpactID=" & Str(selection) & ", @SearchField='ReportImpact_ID'")
        If Not rst Is Nothing Then
            If Not rst.EOF Then
                GetImpact = RSRead(rst, "ReportImpact_Name", 1)
            End If
        End If
        rst = Nothing
    End Function

    ''' <summary>
    ''' Looks up an impact ID by name through a parameterised command. Returns 0 when the name is
    ''' not found.
    ''' </summary>
    Public Function GetImpactID(ByRef session As Session, ByRef selection As Object) As Integer
        Dim rst As Recordset
        Dim cmd As New ADODB.Command
        GetImpactID = 0
        cmd.CommandText = "spPDK_GetImpacts"
        AddTextParam(cmd, "@ImpactName", selection)
        AddTextParam(cmd, "@SearchField", "ReportImpact_Name")
        rst = SQLCommandParam(session, cmd)
        If Not rst Is Nothing Then
            If Not rst.EOF Then
                GetImpactID = RSRead(rst, "ReportImpact_ID", 3)
            End If
        End If
        rst = Nothing
    End Function

    ''' <summary>
    ''' Returns the Report_Name whose DraroRo_UID equals the given GUID.
    ''' </summary>
    Public Function GetReportNameByGUID(ByRef session As Session, ByRef strGUID As String) As String
        Dim rst As Recordset
        ' vbNullString is Nothing in VB.NET, so an unknown GUID returns Nothing, not "". Callers
        ' comparing to "" with = still match, because VB treats Nothing as equal to "".
        GetReportNameByGUID = vbNullString
        rst = SQLCommand(session, "spPDK_GetReports @GUID='" & Replace(strGUID, "'", "''") & "', @SearchField='DraroRo_UID'")
        If Not rst Is Nothing Then
            If Not rst.EOF Then
                GetReportNameByGUID = RSRead(rst, "Report_Name", 1)
            End If
        End If
    End Function

    'This function is used in the editing dialog in Import/Export where it is not
    'necessary to worry about relationships
    Public Function GetPreReqName(ByRef session As Session, ByRef reqID As Integer) As String
        ' Looks up a report name by Report_ID.
        Dim rst As Recordset
        Dim tmpID As Integer
        GetPreReqName = vbNullString
        tmpID = CInt(reqID)
        rst = SQLCommand(session, "spPDK_GetReports @ReportID=" & MakeStr(tmpID) & ", @SearchField='Report_ID'")
        If Not rst Is Nothing Then
            ' The first row is read without an EOF check, so the value for an unknown ID is
            ' whatever RSRead returns at end of file.
            GetPreReqName = RSRead(rst, "Report_Name", 1)
        End If
    End Function

    'Get the name of a particular type
    Public Function GetSigType(ByRef session As Session, ByRef TypeID As Integer) As String
        ' Looks up a component type name by ID.
        Dim rst As Recordset
        GetSigType = ""
        ' The ID travels in the @ImpactID argument while the search field names
        ' ReportComponentType_ID. As in GetPreReqName, the row is read without an EOF check.
        rst = SQLCommand(session, "spPDK_GetComponentTypes @ImpactID=" & MakeStr(TypeID) & ", @SearchField='ReportComponentType_ID'")
        If Not rst Is Nothing Then
            GetSigType = RSRead(rst, "ReportComponentType_Name", 1)
        End If
    End Function
    ''' <summary>
    ''' Cuts sqlstr to Length characters first and then doubles every single quote. For example,
    ''' "O'Neil" with Length 10 becomes "O''Neil". Because the cut happens before the doubling, the
    ''' result can be longer than Length.
    ''' </summary>
    Public Function FixString(ByRef sqlstr As String, ByRef Length As Integer) As Object
        Dim strComp As String
        Dim strArr() As String
        Dim element As Object
        ' A negative Length makes Left throw an ArgumentException. A Length of 0 or an empty input
        ' gives "".
        strComp = Microsoft.VisualBasic.Left(sqlstr, Length)
        strArr = Split(strComp, "'")
        strComp = ""
        For Each element In strArr
            strComp = strComp & element & "''"
        Next
        ' The loop appends "''" after every piece, including the last one, so the final two
        ' characters are removed here. Split always returns at least one piece, so this trim
        ' always runs.
        If strComp <> "" Then strComp = Microsoft.VisualBasic.Left(strComp, Len(strComp) - 2)
        FixString = strComp
    End Function
    Public Function CurrentLoginName() As String
        Return Environment.UserName
    End Function
    Public Function CurrentDomainLoginName() As String
        Return Environment.UserDomainName & "\" & Environment.UserName
    End Function
    'converts a mb value to bytes
    Public Function ConvertMBtoByte(ByRef dblMB As Double) As Double
        ' For example, 1.5 MB gives 1.5 * 1024 * 1024 = 1572864. Math.Round rounds halves to the
        ' nearest even number by default.
        ConvertMBtoByte = System.Math.Round(1024 * (1024 * dblMB), 0)
    End Function
    'Construct a string from an integer value
    Public Function MakeStr(ByRef L As Integer) As String
        Return L.ToString()
    End Function
    'Decode the Content Tag
    Public Function DecodeScript(ByRef S As String) As String
        ' FromBase64String throws a FormatException for text that is not valid Base64, and this
        ' method does not catch it, so DecodeContents passes it on to its caller.
        Dim sDecode As String = Nothing
        Dim byteConverted() As Byte

        'Convert the base64 string to byte array
        byteConverted = System.Convert.FromBase64String(S)
        'Use UTF8 encoding to convert back the string
        sDecode = System.Text.Encoding.UTF8.GetString(byteConverted)

        Return sDecode
    End Function

    'Encode the Content Tag
    Public Function EncodeScript(ByRef S As String) As String
        ' This is the inverse of DecodeScript: DecodeScript(EncodeScript(s)) returns s for any
        ' string.
        Dim Sencode As String = Nothing
        Dim byteConverted() As Byte

        'Use UTF8 converted to byte array
        byteConverted = System.Text.Encoding.UTF8.GetBytes(S)
        'Convert the byte array back into base 64
        Sencode = System.Convert.ToBase64String(byteConverted)

        Return Sencode
    End Function

    'Retrieve the GUIDs of the entries in the array of report IDs and return it
    Public Function GetReportGuids(ByRef session As Session, ByRef ReportIDs As System.Collections.Generic.List(Of String)) As String
        ' Joins the GUIDs of the listed report IDs with "|". Val turns each key into a number, so
        ' "12abc" looks up 12 and non-numeric text looks up 0.
        GetReportGuids = ""
        For Each Key As Object In ReportIDs
            If GetReportGuids <> "" Then
                ' An unfound ID yields "". At the start of the list it simply disappears, because
                ' the next GUID is treated as the first, but in the middle or at the end it leaves
                ' an empty segment, as in "a||b".
                GetReportGuids = GetReportGuids & "|" & GetReportGUID(session, Val(Key))
            Else
                GetReportGuids = GetReportGUID(session, Val(Key))
            End If
        Next
    End Function

    'Retrieve the GUID of a particular record
    Public Function GetReportGUID(ByRef session As Session, ByRef ReportID As Integer) As String
        ' Returns the DraroRo_UID of a Report_ID, or "" when none is found.
        Dim rst As Recordset
        GetReportGUID = ""
        rst = SQLCommand(session, "spPDK_GetReports @ReportID=" & MakeStr(ReportID) & ", @SearchField='Report_ID'")
        If Not rst Is Nothing Then
            If Not rst.EOF Then
                GetReportGUID = RSRead(rst, "DraroRo_UID", 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Despite the name, returns the Report_ID of the report with this GUID, not its Bulletin_ID.
    ''' GetReportSigID below returns the Bulletin_ID for the same lookup.
    ''' </summary>
    Public Function GetSignatureID(ByRef session As Session, ByRef GUID As String) As Integer
        Dim rst As Recordset
        GetSignatureID = 0
        rst = SQLCommand(session, "spPDK_GetReports @GUID='" & Replace(GUID, "'", "''") & "', @SearchField='DraroRo_UID'")
        If Not rst Is Nothing Then
            If Not rst.EOF Then
                GetSignatureID = RSRead(rst, "Report_ID", 3)
            End If
        End If
    End Function

    ''' <summary>
    ''' Maps a Report_ID to its Bulletin_ID. Returns 0 when the report is not found.
    ''' </summary>
    Public Function GetSigIDUsingReportID(ByRef session As Session, ByRef ID As Integer) As Integer
        Dim rst As Recordset
        GetSigIDUsingReportID = 0
        rst = SQLCommand(session, "spPDK_GetReports @SearchField='Report_ID', @ReportID='" & ID & "'")
        If Not rst Is Nothing Then
            If Not rst.EOF Then
                GetSigIDUsingReportID = RSRead(rst, "Bulletin_ID", 3)
            End If
        End If
    End Function

    ''' <summary>
    ''' Maps a report GUID to its Bulletin_ID. Returns 0 when the report is not found.
    ''' </summary>
    Public Function GetReportSigID(ByRef session As Session, ByRef GUID As String) As Integer
        Dim rst As Recordset
        GetReportSigID = 0
        rst = SQLCommand(session, "spPDK_GetReports @GUID='" & Replace(GUID, "'", "''") & "', @SearchField='DraroRo_UID'")
        If Not rst Is Nothing Then
            If Not rst.EOF Then GetReportSigID = RSRead(rst, "Bulletin_ID", 3)
        End If
        rst = Nothing
    End Function

    ''' <summary>
    ''' Joins the GUID of each package in the array with "|" and runs no database query. An empty
    ''' GUID at the start is dropped in the same way as in GetReportGuids.
    ''' </summary>
    Public Function GetPackageGuids(ByRef PackageIDs() As Package) As String
        GetPackageGuids = ""
        For Each element As Package In PackageIDs
            If GetPackageGuids <> "" Then
                GetPackageGuids = GetPackageGuids & "|" & element.GUID
            Else
                GetPackageGuids = element.GUID
            End If
        Next

    End Function

    ''' <summary>
    ''' Looks up a component type ID by name. Returns 0 when the name is not found.
    ''' </summary>
    Public Function GetSigTypeID(ByRef session As Session, ByRef selection As String) As Integer
        Dim rst As Recordset
        GetSigTypeID = 0
        rst = SQLCommand(session, "spPDK_GetComponentTypes @TypeName='" & Replace(selection, "'", "''") & "', @SearchField='ReportComponentType_Name'")
        If Not rst Is Nothing Then
            If Not rst.EOF Then
                GetSigTypeID = RSRead(rst, "ReportComponentType_ID", 3)
            End If
        End If
        rst = Nothing
    End Function
    ''' <summary>
    ''' Collects the OSID of every package OS row whose name matches one of OSTypes, ignoring case,
    ''' and joins them with "|". The output follows the row order of the recordset, not the order of
    ''' OSTypes.
    ''' </summary>
    Public Function GetPkgOSGUIDs(ByRef session As Session, ByRef OSTypes As System.Collections.Generic.List(Of String)) As String
        Dim rst As Recordset
        GetPkgOSGUIDs = ""
        rst = SQLCommand(session, "spPDK_GetUPOSs")
        If Not rst Is Nothing Then
            While Not rst.EOF
                For Each os As Object In OSTypes
                    ' Every entry of OSTypes is compared with every row, so a name listed twice in
                    ' OSTypes produces its OSID twice.
                    If UCase(RSRead(rst, "Name", 1)) = UCase(os) Then
                        If GetPkgOSGUIDs = "" Then
                            GetPkgOSGUIDs = RSRead(rst, "OSID", 1)
                        Else
                            GetPkgOSGUIDs = GetPkgOSGUIDs & "|" & RSRead(rst, "OSID", 1)
                        End If
                    End If
                Next
                rst.MoveNext()
            End While
        End If
    End Function

    ''' <summary>
    ''' Splits a "|"-separated list of OS IDs and maps each one to its OS name through GetOSType.
    ''' </summary>
    Public Function GetPkgOSTypes(ByRef session As Session, ByRef OSL As String) As System.Collections.Generic.List(Of String)
        Dim Temp = New System.Collections.Generic.List(Of String)()
        Dim Separators As String() = Split(OSL, "|")
        For Each strTmp As String In Separators
            Dim osType As String = GetOSType(session, strTmp)
            ' Only a Nothing result is dropped. GetOSType returns "" when the query yields no
            ' recordset, and that empty name is still added.
            If osType IsNot Nothing Then
                Temp.Add(osType)
            End If
        Next

        Return Temp
    End Function

    ''' <summary>
    ''' Returns the Name of the package OS with the given OSID.
    ''' </summary>
    Public Function GetOSType(ByRef session As Session, ByRef OSId As String) As String
        Dim rst As Recordset
        GetOSType = ""
        rst = SQLCommand(session, "spPDK_GetUPOSs @OSGUID='" & Replace(OSId, "'", "''") & "', @SearchField='OSID'")
        If Not rst Is Nothing Then
            ' The row is read without an EOF check, so for an unknown ID the value depends on what
            ' RSRead returns at end of file.
            GetOSType = RSRead(rst, "Name", 1)
        End If
    End Function

    ''' <summary>
    ''' Looks the upper-cased long OS name up in the cached list held by DataListCache. Returns
    ''' Nothing, not "", when the name is absent, unlike GetPkgOSID.
    ''' </summary>
    Public Function GetOSID(ByRef session As Session, ByRef OSName As String) As String
        GetOSID = Nothing

        ' The cache accessor is called twice, once for the check and once for the value. Both
        ' calls use OSName.ToUpper(), so the stored keys must already be upper case.
        If DataListCache.GetOSLongToDetailsList(session).ContainsKey(OSName.ToUpper()) Then
            GetOSID = DataListCache.GetOSLongToDetailsList(session).Item(OSName.ToUpper()).ID
        End If
    End Function

    ''' <summary>
    ''' Returns the OSID for an OS name using the shared packageOSHash, which is filled once from
    ''' spPDK_GetUPOSs. Returns "" when the name is not found.
    ''' </summary>
    Public Function GetPkgOSID(ByRef session As Session, ByRef OSName As String) As String
        Dim rst As Recordset
        GetPkgOSID = ""

        ' The lock covers both the fill and the lookup, so threads calling in together do not read
        ' a half-built dictionary.
        SyncLock packageOSHash
            ' An empty dictionary means the cache has not been filled yet. If the query returns no
            ' rows, it stays empty and the next call queries again.
            If packageOSHash.Count = 0 Then
                packageOSHash = New Dictionary(Of String, String)
                rst = SQLCommand(session, "spPDK_GetUPOSs")
                If Not rst Is Nothing Then
                    While Not rst.EOF
                        ' The key is taken by position from the second column while the value is
                        ' taken by name. The column order of spPDK_GetUPOSs therefore matters, and
                        ' two names that differ only in case make Add throw an ArgumentException.
                        Dim name As String = rst.Fields(1).Value
                        packageOSHash.Add(name.ToUpper(), RSRead(rst, "OSID", 1))
                        rst.MoveNext()
                    End While
                End If
            End If

            ' Lookups upper-case the name in the same way as the keys, so the match ignores case.
            If packageOSHash.ContainsKey(OSName.ToUpper()) Then
                GetPkgOSID = packageOSHash.Item(OSName.ToUpper())
            End If
        End SyncLock

        'Adding Debug logging for Import Patch issues
        WriteDebugLog(False, "Returning OSID for: " & OSName & "  ID: " & GetPkgOSID)
    End Function

    ''' <summary>
    ''' Returns the Bulletin_ID of a report. Str adds a leading space to the ID, and the row is read
    ''' without an EOF check.
    ''' </summary>
    Public Function GetAssocBulletinID(ByRef session As Session, ByRef ReportID As Object) As Integer
        Dim rst As Recordset
        GetAssocBulletinID = 0
        rst = SQLCommand(session, "spPDK_GetReports @ReportID=" & Str(ReportID) & ", @SearchField='Report_ID'")
        If Not rst Is Nothing Then
            GetAssocBulletinID = RSRead(rst, "Bulletin_ID", 3)
        End If
        rst = Nothing
    End Function

    ''' <summary>
    ''' Returns the DraroRo_UID of a bulletin ID. The first row is read without an EOF check.
    ''' </summary>
    Public Function GetBulletinGUID(ByRef session As Session, ByRef BulletinID As Object) As String
        Dim rst As Recordset
        GetBulletinGUID = ""
        rst = SQLCommand(session, "spPDK_GetBulletins @Bulletin_ID=" & Str(BulletinID) & ", @SearchField='Bulletin_ID'")
        If Not rst Is Nothing Then
            GetBulletinGUID = RSRead(rst, "DraroRo_UID", 1)
        End If

        rst = Nothing

    End Function

    ''' <summary>
    ''' Maps a bulletin GUID to its Bulletin_ID, returned as a string. IsPreReqReport places this
    ''' string inside quotes in its own query.
    ''' </summary>
    Public Function GetPatchID(ByRef session As Session, ByRef BulletinGUID As String) As String
        Dim rst As Recordset
        GetPatchID = ""
        rst = SQLCommand(session, "spPDK_GetBulletins @SearchField='DraroRo_UID', @GUID='" & Replace(BulletinGUID, "'", "''") & "'")
        If Not rst Is Nothing Then
            If Not rst.EOF Then
                GetPatchID = RSRead(rst, "Bulletin_ID", 1)
            End If
        End If
        rst = Nothing
    End Function

    ''' <summary>
    ''' Returns the Bulletin_Name for a bulletin ID. The ID is concatenated as given, with no Str
    ''' conversion.
    ''' </summary>
    Public Function GetBulletinName(ByRef session As Session, ByRef BulletinID As Object) As String
        Dim rst As Recordset
        GetBulletinName = ""
        rst = SQLCommand(session, "spPDK_GetBulletins @Bulletin_ID=" & BulletinID & ", @SearchField='Bulletin_ID'")
        If Not rst Is Nothing Then
            GetBulletinName = RSRead(rst, "Bulletin_Name", 3)
        End If

        rst = Nothing
    End Function

    ''' <summary>
    ''' Writes each character as its character code in decimal, preceded by a single digit giving
    ''' the code's length. For example, "Hi" gives 'H' = 72 → "272" and 'i' = 105 → "3105", so the
    ''' result is "2723105". An empty string gives "".
    ''' </summary>
    Public Function EncryptString(ByRef StringToEncrypt As String) As String
        Dim str As String = ""
        Dim intChar As String
        Dim ErrMsg As Object
        Dim i As Object
        On Error GoTo errHandler
        ' i is Object because it is declared without a type. The loop still runs from 1 to the
        ' length of the string.
        For i = 1 To Len(StringToEncrypt)
            intChar = Asc(Mid(StringToEncrypt, i, 1))
            ' intChar is a String, so Len returns the number of digits in the code rather than the
            ' size of a number.
            str = str & Len(intChar) & intChar
        Next i

        EncryptString = str
        Exit Function
errHandler:
        ErrMsg = "Unable to encrypt the string."
        ' On error the function returns True converted to String, that is "True", rather than an
        ' encoded value.
        EncryptString = True
    End Function

    ''' <summary>
    ''' Reverses EncryptString. It reads one length digit, then that many digits, and converts them
    ''' to a character with Chr, repeating until the input is used up. For example, "2723105" gives
    ''' 72 → 'H' and then 105 → 'i'.
    ''' </summary>
    Public Function DecryptString(ByRef StringToDecrypt As String) As String
        Dim Separatestr As String = ""
        Dim intLength As Short
        On Error GoTo errHandler
        Do
            ' StringToDecrypt is ByRef and is consumed as it is read, so after a successful call
            ' the caller's variable is "".
            intLength = Left(StringToDecrypt, 1)
            StringToDecrypt = Mid(StringToDecrypt, 2)
            Separatestr = Left(StringToDecrypt, intLength)
            StringToDecrypt = Mid(StringToDecrypt, Len(Separatestr) + 1)

            ' The return value starts as Nothing, which VB concatenates as "".
            DecryptString = DecryptString & Chr(Separatestr)

        Loop While StringToDecrypt <> ""
        Exit Function
errHandler:
        ' Input that is empty or cannot be parsed ends here, returning this message text instead
        ' of a decoded string.
        DecryptString = "Unable to decrypt the string."
    End Function

    ''' <summary>
    ''' Returns the first non-empty value from GetINIKeys, or Nothing when the key is missing or
    ''' empty.
    ''' </summary>
    Public Function GetINIValue(ByVal iniFile As String, ByVal category As String, ByVal key As String) As String
        Dim keyVals As List(Of String) = GetINIKeys(iniFile, category, key)
        If Not keyVals Is Nothing AndAlso keyVals.Count > 0 Then
            Return keyVals(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads an INI file through the Win32 GetPrivateProfileString call and splits its
    ''' null-separated output into a list of non-empty strings. When key is Nothing, the call
    ''' returns every key name in the section, one per string.
    ''' </summary>
    Public Function GetINIKeys(ByVal iniFile As String, ByVal category As String, ByVal key As String) As List(Of String)
        Dim char_capacity As Integer = 32768 'kind of arbitrary since we are dealing with a list here.
        Dim ret_val As Integer
        Dim ret_buffer As Byte()
        Dim sb As StringBuilder
        Dim ret_vals As List(Of String)
        Dim i As Integer
        Dim tmpVal As String

        'allocate the byte array
        ret_buffer = New Byte(char_capacity) {}
        sb = New StringBuilder()
        ret_vals = New List(Of String)

        'get the value. if the key does not exists, the default value is returned.
        'if the key has no value, we get an empty string appended to the default value.
        ' Ex: Foo=
        '
        ret_val = GetPrivateProfileString(category, key, Nothing, ret_buffer, char_capacity, iniFile)

        ' The return value counts the characters copied without the final null. Looping to ret_val
        ' inclusive reaches that null and flushes the last string. A missing key returns 0, so
        ' only buffer(0) = 0 is read and the list stays empty.
        For i = 0 To ret_val
            If ret_buffer(i) <> 0 Then
                sb.Append(ChrW(ret_buffer(i)))
            Else
                tmpVal = sb.ToString
                If Not String.IsNullOrEmpty(tmpVal) Then
                    ret_vals.Add(tmpVal)
                End If
                sb.Length = 0
            End If
        Next

        Return ret_vals
    End Function

    ''' <summary>
    ''' Moves each package's files from TEMP\&lt;guid&gt;%&lt;status&gt; into its live folder. Any
    ''' existing live folder is first renamed to &lt;guid&gt;.bak. Each step is recorded so that
    ''' either all backups are deleted or every move is reversed and the backups are restored.
    ''' </summary>
    Private Sub MoveFromTempSilent(ByRef session As Session, ByRef Bull As Patch)
        On Error Resume Next
        'Declare variables
        Dim OKtoMove As Boolean
        Dim errstr As String
        Dim FI As FileItem
        Dim colRollback As New Collection
        Dim colCommit As New Collection
        Dim itm As Object

        OKtoMove = False

        ' Err is never cleared inside the loop, so a failure on any package sends the whole batch
        ' to the rollback branch. Under Resume Next, the packages after a failure are still
        ' processed.
        For Each tmpPkg As Package In Bull.Packages
            ' Only packages that have file items are moved. OKtoMove is reset at the bottom of
            ' each pass.
            OKtoMove = ContainsFileItems(tmpPkg.FileItems.List)
            If OKtoMove = True Then
                WriteDebugLog(False, "<font color=#0074B4>Moving package files for """ & Bull.Title & """</font>")

                'Move files from TEMP to main
                If IsPLHost Then
                    ' Both branches do the same steps. When IsPLHost is True the root is the fixed
                    ' literal GUID folder under the storage directory; otherwise it is the
                    ' package's AccountGUID folder.
                    If FolderExists(GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar & "TEMP" & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPkg.GUID) & "%" & Bull.Status) Then
                        If FolderExists(GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPkg.GUID)) Then
                            ' Check if temp already has a backup folder for the package
                            RenameFolder(session, GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPkg.GUID), TrimGuid(tmpPkg.GUID) & ".bak")
                            ' colRollback holds the full path of each .bak backup, so it can be
                            ' deleted on success or renamed back on failure.
                            colRollback.Add(GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPkg.GUID) & ".bak")
                        End If
                        ' The TEMP folder is moved under the root first and renamed to the bare
                        ' GUID second. For example, TEMP\abc%2 becomes <root>\abc%2 and then
                        ' <root>\abc.
                        MoveFolder(session, GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar & "TEMP" & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPkg.GUID) & "%" & Bull.Status, GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar)
                        RenameFolder(session, GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPkg.GUID) & "%" & Bull.Status, TrimGuid(tmpPkg.GUID))
                        ' Each entry is stored as "<root>\|<guid>|<status>" so the rollback loop
                        ' can Split on "|" and rebuild both folder names.
                        colCommit.Add(GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar & "|" & TrimGuid(tmpPkg.GUID) & "|" & Bull.Status)
                    Else
                        WriteDebugLog(False, "<font color=red><b>Unable to locate the package files in the storage directory</b></font>")
                        ' With Resume Next in effect, Raise does not leave the loop. It only sets
                        ' Err so that the check after the loop takes the rollback path.
                        Err.Raise(102)
                    End If
                Else
                    'Rename files in TEMP so they won't be used when there is file movement really fast (.Net optimization)
                    If FolderExists(GetStorageDir(session) & tmpPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & "TEMP" & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPkg.GUID) & "%" & Bull.Status) Then
                        If FolderExists(GetStorageDir(session) & tmpPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPkg.GUID)) Then
                            ' Check if temp already has a backup folder for the package
                            RenameFolder(session, GetStorageDir(session) & tmpPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPkg.GUID), TrimGuid(tmpPkg.GUID) & ".bak")
                            colRollback.Add(GetStorageDir(session) & tmpPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPkg.GUID) & ".bak")
                        End If
                        MoveFolder(session, GetStorageDir(session) & tmpPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & "TEMP" & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPkg.GUID) & "%" & Bull.Status, GetStorageDir(session) & tmpPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar)
                        RenameFolder(session, GetStorageDir(session) & tmpPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPkg.GUID) & "%" & Bull.Status, TrimGuid(tmpPkg.GUID))
                        colCommit.Add(GetStorageDir(session) & tmpPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & "|" & TrimGuid(tmpPkg.GUID) & "|" & Bull.Status)
                    Else
                        WriteDebugLog(False, "<font color=red><b>Unable to locate the package files in the storage directory</b></font>")
                        Err.Raise(102)
                    End If
                End If
            End If
            ' Reset so that the next package is judged only by its own file items.
            OKtoMove = False
        Next

        errstr = ""

        ' Success is judged only by Err.Description being empty. It is the accumulated Err state
        ' from the whole loop, not from the last step.
        If Err.Description = "" And errstr = "" Then
            For Each itm In colRollback
                DeleteFolder(CStr(itm))
            Next
        Else
            If errstr = "" Then
                errstr = GetError(Err.Number, "MovingFiles", "")
                If errstr = "" Then errstr = Err.Description
            End If


            'Error occurred during the file move, rollback the operation, put whatever is in the proper extension back in temp and restore the TEMP\* folder
            WriteDebugLog(False, "<font color=red><b>An error occurred moving the package files. Rolling back the transaction.</b></font>")
            ' Reverses each completed move. For example, "S\acct\|abc|2" renames S\acct\abc to
            ' abc%2 and then moves S\acct\abc%2 back to S\acct\TEMP\.
            For Each itm In colCommit
                Dim arrTmp() As String = Split(CStr(itm), "|")
                ' arrTmp(0) ends in a separator, so joining it directly with the GUID forms the
                ' live folder path.
                RenameFolder(session, arrTmp(0) & arrTmp(1), arrTmp(1) & "%" & arrTmp(2))
                MoveFolder(session, arrTmp(0) & arrTmp(1) & "%" & arrTmp(2), arrTmp(0) & "TEMP" & System.IO.Path.DirectorySeparatorChar)
            Next

            ' The backups are restored after the moved folders have been renamed away, so each
            ' .bak can take back its plain GUID name.
            For Each itm In colRollback
                Dim folder As String = CStr(itm)
                WriteDebugLog(False, "Restoring old package """ & folder & """")
                RenameFolder(session, folder, GetOrgFolder(folder))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns only the final folder name, with a trailing ".bak" removed, for use as a new name in
    ''' RenameFolder. Returns Nothing when the folder does not exist. The ".bak" test is
    ''' case-sensitive.
    ''' </summary>
    Public Function GetOrgFolder(ByRef FolderName As String) As String
        Dim tmpFolder As String = Nothing

        If FolderExists(FolderName) Then
            ' Path.GetFileName takes the last segment, so "S\acct\abc.bak" gives "abc.bak" and
            ' then "abc".
            tmpFolder = Path.GetFileName(FolderName)
            If Right(tmpFolder, 4) = ".bak" Then
                GetOrgFolder = Microsoft.VisualBasic.Left(tmpFolder, Len(tmpFolder) - 4)
            Else
                GetOrgFolder = tmpFolder
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the inner text of the last non-empty &lt;componenttype&gt; element found in
    ''' componenttext. The search runs on an upper-cased copy, so componenttype must be given in
    ''' upper case to match. Returns Nothing when nothing matches.
    ''' </summary>
    Public Function GetComponentNoUIName(ByRef componenttype As String, ByRef componenttext As String)
        Dim lenStartTag As Short
        Dim posEndVal As Object
        Dim startPos As Short
        Dim posStartVal As Object
        Dim pathValue As Object
        GetComponentNoUIName = Nothing
        lenStartTag = Len(componenttype) + 2
        startPos = 1

        ' The value is cut from the original text at the positions found in the upper-cased copy.
        ' This relies on UCase keeping each character at the same position.
        Dim componentTextUpper As String = UCase(componenttext)

        Do While InStr(startPos, componentTextUpper, "<" & componenttype & ">") > 0
            posStartVal = InStr(startPos, componentTextUpper, "<" & componenttype & ">")
            posEndVal = InStr(posStartVal, componentTextUpper, "</" & componenttype & ">")
            If posEndVal = 0 Then Exit Do
            ' For example, with type "PATH" and text "<path>a</path><path>b</path>", the first end
            ' tag is at 8, so the search resumes at 14 and then finds "b" between 15 and 22.
            startPos = posEndVal + 6
            ' The length is the end position minus the start position minus the opening tag's
            ' length, Len(type) + 2. In the example, 8 - 1 - 6 = 1 character, "a".
            pathValue = Mid(componenttext, posStartVal + lenStartTag, posEndVal - posStartVal - lenStartTag)
            If pathValue <> "" Then
                GetComponentNoUIName = pathValue
            End If
        Loop

    End Function
    ''' <summary>
    ''' Reads a whole file and builds a zip entry named by its path below baseFolder, with a CRC
    ''' set. The bytes are returned, and the entry is passed back through the ByRef e.
    ''' </summary>
    Private Function CreateEntry(ByVal filename As String, ByVal baseFolder As String, ByRef e As ZipEntry) As Byte()
        Dim bytes() As Byte

        Dim fs As New System.IO.FileStream(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        ' ReDim takes an upper bound, so the array holds fs.Length + 1 bytes. Both Size and the
        ' CRC below cover that final zero byte.
        ReDim bytes(CInt(fs.Length))
        fs.Read(bytes, 0, bytes.Length)
        fs.Close()

        Dim crc As New Checksum.Crc32()
        crc.Reset()
        crc.Update(bytes)

        ' Replace removes baseFolder wherever it appears in the path, and Trim then strips leading
        ' and trailing "/" and "\" so the name is relative.
        Dim ze As New ZipEntry(filename.Replace(baseFolder, "").Trim(New Char() {"/"c, "\"c}))

        ze.DateTime = DateTime.Now
        ze.Size = bytes.Length
        ze.Crc = crc.Value

        e = ze
        Return bytes
    End Function

    ''' <summary>
    ''' Zips every file under path, including subfolders, into target. Entry names are relative to
    ''' path, so DecompressDirectory rebuilds the same tree. Empty folders are not stored.
    ''' </summary>
    Public Sub CompressDirectory(ByVal path As String, ByVal target As String)
        Dim ms As New System.IO.FileStream(target, System.IO.FileMode.Create, System.IO.FileAccess.Write)
        Dim zs As New ZipOutputStream(ms)
        ' Level 9 is the highest compression level SharpZipLib accepts.
        zs.SetLevel(9)
        Dim parentDirectory As New System.IO.DirectoryInfo(path)

        Dim buffer(4096) As Byte

        For Each filename As String In System.IO.Directory.GetFiles(path, "*", System.IO.SearchOption.AllDirectories)
            ' Entries keep their path below the folder, so DecompressDirectory rebuilds the tree.
            Dim entry As New ZipEntry(ZipEntry.CleanName(filename.Substring(path.Length).TrimStart(System.IO.Path.DirectorySeparatorChar)))

            entry.DateTime = DateTime.Now
            zs.PutNextEntry(entry)

            Dim fs As System.IO.FileStream = System.IO.File.OpenRead(filename)

            ' Starting at 1 makes the loop run at least once. The final Read returns 0, and
            ' writing a zero-length block is harmless.
            Dim sourceBytes As Integer = 1
            Do While sourceBytes > 0
                sourceBytes = fs.Read(buffer, 0, buffer.Length)
                zs.Write(buffer, 0, sourceBytes)
            Loop

            fs.Close()
        Next

        ' Finish writes the zip central directory. Closing without it would leave an archive that
        ' cannot be opened.
        zs.Finish()
        zs.Close()
        ms.Close()
    End Sub

    ''' <summary>
    ''' Extracts each zip entry under target, creating folders as needed and overwriting files that
    ''' exist. Entries whose resolved path falls outside target are logged and skipped.
    ''' </summary>
    Public Sub DecompressDirectory(ByVal filename As String, ByVal target As String)
        Dim ms As New System.IO.FileStream(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim zs As New ZipInputStream(ms)

        Dim theEntry As ZipEntry
        Do
            Try
                ' Any exception, such as a corrupt entry, ends extraction through the Catch below
                ' without telling the caller. Files already written stay on disk.
                theEntry = zs.GetNextEntry()

                ' GetNextEntry returns Nothing after the last entry.
                If IsNothing(theEntry) Then
                    Exit Do
                ElseIf Not IsInsideFolder(target, System.IO.Path.Combine(target, theEntry.Name)) Then
                    WriteDebugLog(False, "DecompressDirectory - Skipped entry outside the target folder: " & theEntry.Name)
                Else
                    ' A top-level file has an empty directory name, so Combine yields target
                    ' itself, and target is created if it is missing.
                    Dim folder As String = System.IO.Path.GetDirectoryName(theEntry.Name)
                    If Not System.IO.Directory.Exists(System.IO.Path.Combine(target, folder)) Then
                        System.IO.Directory.CreateDirectory(System.IO.Path.Combine(target, folder))
                    End If

                    If theEntry.IsDirectory = False Then
                        ' FileMode.Create truncates an existing file of the same name.
                        Dim fs As System.IO.FileStream = New System.IO.FileStream(System.IO.Path.Combine(target, theEntry.Name), System.IO.FileMode.Create, System.IO.FileAccess.Write)
                        Dim size As Integer = 2048
                        Dim data(size - 1) As Byte
                        While True
                            size = zs.Read(data, 0, data.Length)
                            If size > 0 Then
                                fs.Write(data, 0, size)
                            Else
                                Exit While
                            End If
                        End While
                        fs.Flush()
                        fs.Close()
                    End If
                End If

            Catch ex As Exception
                ' Leaving the loop still reaches the Close calls below, so the archive stream is
                ' released even after a failure.
                Exit Do
            End Try
        Loop

        zs.Close()
        ms.Close()
    End Sub

    ''' <summary>
    ''' Tells whether candidate resolves to baseFolder or to a path beneath it. GetFullPath resolves
    ''' ".." and relative parts against the current directory, and an empty argument is treated as
    ''' ".".
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Dim sep As Char = System.IO.Path.DirectorySeparatorChar
        ' Trailing separators are trimmed so that "C:\t\" and "C:\t" compare as equal roots.
        Dim root As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder)).TrimEnd(sep, System.IO.Path.AltDirectorySeparatorChar)
        Dim full As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(candidate), ".", candidate)).TrimEnd(sep, System.IO.Path.AltDirectorySeparatorChar)
        If String.Equals(full, root, StringComparison.OrdinalIgnoreCase) Then Return True
        ' Adding the separator keeps "C:\tmp2" from counting as inside "C:\tmp". "C:\t\..\x"
        ' resolves to "C:\x" and fails the test.
        Return full.StartsWith(root & sep, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns a DateTime, boxed as Object because no return type is declared. It first tries the
    ''' en-US parser, then a manual month/day/year split on "/".
    ''' </summary>
    Public Function ConvertToDate(ByVal DateString_Renamed As String)
        ' convert a date string, based on the PLUS Date format 
        '  Date string for FormatDateTime(DateTime As DateString As NamedFormat As Boolean)
        Dim DateNumber As DateTime    ' declare variable to hold date
        Dim validDate As Boolean = False
        Dim DateInfo As New CultureInfo("en-US")
        Dim MonthISO As Short
        Dim DayISO As Short
        Dim YearISO As Short
        Dim sDate As String()

        Try
            DateString_Renamed = DateString_Renamed.Trim(" "c)
            ' A Nothing input fails here on Trim, inside the Try, and then falls through to the
            ' manual split.
            DateNumber = DateTime.Parse(DateString_Renamed, DateInfo)
            validDate = True
        Catch ex As Exception
        End Try

        ' This is reached only when the en-US parse fails. Failures inside this block are not
        ' caught, so they reach the caller.
        If validDate = False Then
            ' Parse the date out to components
            'in a string format 03/21/2008
            sDate = Split(DateString_Renamed, "/")
            ' Fewer than three "/" parts raise IndexOutOfRange, and non-numeric parts raise
            ' InvalidCast. DateSerial then builds the date from year, month and day.
            MonthISO = CShort(sDate(0))
            DayISO = CShort(sDate(1))
            YearISO = CShort(sDate(2))
            DateNumber = DateSerial(YearISO, MonthISO, DayISO)
        End If

        Return DateNumber
    End Function

    ''' <summary>
    ''' Always returns True, because the second assignment replaces the first.
    ''' </summary>
    Public Function UseCodes(ByRef session As Session) As Boolean
        UseCodes = False
        UseCodes = True
    End Function

    ''' <summary>
    ''' Reads every row of spPDK_GetPatchInfo1 into a CodeHeader array. Returns an empty array when
    ''' no recordset comes back.
    ''' </summary>
    Public Function GetCodes(ByRef Session As Object) As CodeHeader()
        Dim ret As New System.Collections.Generic.List(Of CodeHeader)
        Dim codeHdr As CodeHeader
        Dim tmpRst As Recordset
        tmpRst = SQLCommand(Session, "spPDK_GetPatchInfo1")
        If Not tmpRst Is Nothing Then
            Do While Not tmpRst.EOF
                codeHdr = New CodeHeader()
                codeHdr.Label = RSRead(tmpRst, "BulletinCode_Label", 1)
                codeHdr.URL = RSRead(tmpRst, "BulletinCode_URL", 1)
                codeHdr.ID = RSRead(tmpRst, "BulletinCode_ID", 3)
                codeHdr.Version = RSRead(tmpRst, "BulletinCode_Version", 1)
                codeHdr.Enabled = RSRead(tmpRst, "BulletinCode_Enabled", 4)
                ret.Add(codeHdr)
                tmpRst.MoveNext()
            Loop
        End If
        Return ret.ToArray()
    End Function

    Public Function GetParentReportIDList(ByRef session As Session, ByRef GUID As String) As Integer()
        Dim ndxReportID As Integer
        Dim ret As New List(Of Integer)
        Dim tmpRst As Recordset
        tmpRst = SQLCommand(session, "spPDK_GetRptToRpt @SearchField='Parent_Report_ID', @ReportID='" & Replace(GUID, "'", "''") & "'")
        ' State is read without a Nothing check, so SQLCommand must return a recordset. Only an
        ' open recordset is walked, and a closed one yields an empty array.
        If tmpRst.State = ObjectStateEnum.adStateOpen Then
            Do While Not tmpRst.EOF()
                ndxReportID = RSRead(tmpRst, "Report_ID", 3)
                ret.Add(ndxReportID)
                tmpRst.MoveNext()
            Loop
        End If
        Return ret.ToArray()
    End Function

    ' Returns information about every vendor listed in the database.
    Public Function GetVendorList(ByRef session As Session) As List(Of Vendor)
        ' Builds one Vendor per row of the full vendor list. Returns an empty list when no
        ' recordset comes back.
        Dim rst As Recordset
        Dim output As List(Of Vendor) = New List(Of Vendor)
        Dim tmp As Vendor

        rst = SQLCommand(session, "spPDK_GetVendors")
        If Not (rst Is Nothing) Then
            Do While rst.EOF = False
                tmp = New Vendor()

                tmp.Name = RSRead(rst, "Vendor_Name", 1)
                tmp.ID = RSRead(rst, "Vendor_ID", 1)
                tmp.Url = RSRead(rst, "Vendor_URL", 1)

                output.Add(tmp)

                rst.MoveNext()
            Loop
        End If

        Return output
    End Function

    ' Returns information about every status listed
    Public Function GetStatusList(ByRef session As Session) As List(Of Status)
        ' Builds one Status per state row. Returns an empty list when no recordset comes back.
        Dim rst As Recordset
        Dim output As List(Of Status) = New List(Of Status)
        Dim tmp As Status

        rst = SQLCommand(session, "spPDK_GetStates")
        If Not (rst Is Nothing) Then
            Do While rst.EOF = False
                tmp = New Status()

                tmp.name = RSRead(rst, "ReportState_Name", 1)
                tmp.id = RSRead(rst, "ReportState_ID", 1)

                output.Add(tmp)

                rst.MoveNext()
            Loop
        End If

        Return output
    End Function

    ''' <summary>
    ''' Builds one FingerPrintType per component type row. Returns an empty list when no recordset
    ''' comes back.
    ''' </summary>
    Public Function GetFingerPrintTypeList(ByRef session As Session) As List(Of FingerPrintType)
        Dim rst As Recordset
        Dim output As List(Of FingerPrintType) = New List(Of FingerPrintType)()
        Dim tmp As FingerPrintType

        rst = SQLCommand(session, "spPDK_GetComponentTypes")
        If Not (rst Is Nothing) Then
            Do While rst.EOF = False
                tmp = New FingerPrintType()

                tmp.name = RSRead(rst, "ReportComponentType_Name", 1)
                tmp.id = RSRead(rst, "ReportComponentType_ID", 3)

                output.Add(tmp)
                rst.MoveNext()
            Loop
        End If
        Return output
    End Function

    ' Returns information about every impact listed
    Public Function GetImpactList(ByRef session As Session) As List(Of Impact)
        ' Builds one Impact per impact row. Returns an empty list when no recordset comes back.
        Dim rst As Recordset
        Dim output As List(Of Impact) = New List(Of Impact)
        Dim tmp As Impact

        rst = SQLCommand(session, "spPDK_GetImpacts")
        If Not (rst Is Nothing) Then
            Do While rst.EOF = False
                tmp = New Impact()

                tmp.name = RSRead(rst, "ReportImpact_Name", 1)
                tmp.id = RSRead(rst, "ReportImpact_ID", 3)

                output.Add(tmp)
                rst.MoveNext()
            Loop
        End If

        Return output
    End Function

    ' Returns an array of macros associated with a template id
    Public Function GetMacrosByTempID(ByRef session As Session, ByVal templateID As String) As List(Of Macro)
        ' The template ID is sent quoted with its quotes doubled, and each row becomes one Macro.
        Dim rst As Recordset
        Dim output As List(Of Macro) = New List(Of Macro)()
        Dim tmp As Macro

        rst = SQLCommand(session, "spPDK_Templates @TemplateID = '" & Replace(templateID, "'", "''") & "', @mode='GetMacrosByTempID'")
        If Not (rst Is Nothing) Then
            Do While (rst.EOF = False)
                tmp = New Macro()

                tmp.Name = RSRead(rst, "MacroName", 1)
                tmp.DefaultValue = RSRead(rst, "DefaultValue", 1)
                tmp.ID = RSRead(rst, "MacroID", 3)

                output.Add(tmp)

                rst.MoveNext()
            Loop
        End If

        Return output
    End Function

    ''' <summary>
    ''' Builds a T-SQL script that re-inserts the current rows of five lookup sets, each guarded by
    ''' IF NOT EXISTS on its name, so running it twice adds nothing new. The last block links every
    ''' OS to each package of one fixed account. Returns Nothing when every query is empty.
    ''' </summary>
    Public Function CreateTableData(ByRef session As Session) As String
        Dim rst As New Recordset
        Dim cmd As String = Nothing

        ' cmd starts as Nothing, which VB concatenates as "". Row values are copied into the
        ' script as they are, without doubling quotes.
        rst = SQLCommand(session, "spPDK_GetUPOSs")
        While Not rst.EOF
            cmd = cmd & "IF NOT EXISTS ( SELECT NULL FROM UP_OperatingSystems WHERE [Name] = '" & rst.Fields("Name").Value & "')" & vbCrLf & "BEGIN" & vbCrLf & _
                "     INSERT INTO UP_OperatingSystems (OSID, [Name]) VALUES ('" & rst.Fields("OSID").Value & "', '" & rst.Fields("Name").Value & "')" & vbCrLf & _
                "END" & vbCrLf
            rst.MoveNext()
        End While

        rst = SQLCommand(session, "spPDK_GetOS")
        While Not rst.EOF
            cmd = cmd & "IF NOT EXISTS (SELECT NULL FROM OperatingSystems WHERE OperatingSystem_Name = '" & rst.Fields("OperatingSystem_Name").Value & "')" & vbCrLf & _
                "BEGIN" & vbCrLf & _
                "     INSERT INTO OperatingSystems (OperatingSystem_Name, OperatingSystem_ShortName, OperatingSystem_Version, OperatingSystem_URL) VALUES ('" & _
                    rst.Fields("OperatingSystem_Name").Value & "', '" & _
                    rst.Fields("OperatingSystem_ShortName").Value & "', '" & _
                    rst.Fields("OperatingSystem_Version").Value & "', '" & _
                    rst.Fields("OperatingSystem_URL").Value & "')" & vbCrLf & _
                "END" & vbCrLf
            rst.MoveNext()
        End While

        rst = SQLCommand(session, "spPDK_GetImpacts")
        While Not rst.EOF
            cmd = cmd & "IF NOT EXISTS ( SELECT NULL FROM ReportImpacts WHERE ReportImpact_Name = '" & rst.Fields("ReportImpact_Name").Value & "')" & vbCrLf & _
                "BEGIN" & vbCrLf & _
                "     INSERT INTO ReportImpacts (ReportImpact_Name, ReportImpact_Definition, ReportImpact_ShortDescription, ReportImpact_IsPatchImpact) VALUES ('" & _
                    rst.Fields("ReportImpact_Name").Value & "', '" & _
                    rst.Fields("ReportImpact_Definition").Value & "', '" & _
                    rst.Fields("ReportImpact_ShortDescription").Value & "', '" & _
                    rst.Fields("ReportImpact_IsPatchImpact").Value & "')" & vbCrLf & _
                "END" & vbCrLf
            rst.MoveNext()
        End While

        rst = SQLCommand(session, "spPDK_GetComponentTypes")
        While Not rst.EOF
            cmd = cmd & "IF NOT EXISTS ( SELECT NULL FROM ReportComponentTypes WHERE ReportComponentType_Name = '" & rst.Fields("ReportComponentType_Name").Value & "')" & vbCrLf & _
                "BEGIN" & vbCrLf & _
                "     INSERT INTO ReportComponentTypes (ReportComponentType_Name) VALUES ('" & rst.Fields("ReportComponentType_Name").Value & "')" & vbCrLf & _
                "END" & vbCrLf
            rst.MoveNext()
        End While

        ' These package-OS inserts come after the UP_OperatingSystems inserts in the script, so
        ' when it runs in order those OS rows are already present.
        rst = SQLCommand(session, "spPDK_GetUPOSs")
        While Not rst.EOF
            ' By default add all package OSes before package importing
            cmd = cmd & "INSERT  UP_PackageOS (PackageID, OSID)" & vbCrLf
            ' This INSERT…SELECT adds one row for each package of the fixed account that does not
            ' yet have this OSID.
            cmd = cmd & "SELECT  up.PackageID, '" & rst.Fields("OSID").Value & "' AS OSID FROM UP_Packages up" & vbCrLf
            cmd = cmd & "WHERE   up.AccountID = '00000000-0000-0000-0000-000000000001'" & vbCrLf
            cmd = cmd & "AND     NOT EXISTS (SELECT * FROM UP_PackageOS upo WHERE up.PackageID = upo.PackageID AND upo.OSID = '" & rst.Fields("OSID").Value & "' )" & vbCrLf & vbCrLf
            rst.MoveNext()
        End While

        ' Returns only the script text; this method executes none of it.
        Return cmd
    End Function

    ''' <summary>
    ''' Reads the template fields from the first row of the same GetMacrosByTempID call that
    ''' GetMacrosByTempID uses. When nothing is found it returns a new, empty Template, never
    ''' Nothing.
    ''' </summary>
    Public Function GetTemplateByID(ByRef session As Session, ByVal templateID As String) As Template
        Dim rst As Recordset
        Dim output As Template = New Template()

        rst = SQLCommand(session, "spPDK_Templates @TemplateID = '" & Replace(templateID, "'", "''") & "', @mode='GetMacrosByTempID'")
        ' AndAlso keeps EOF from being read on a Nothing recordset.
        If (Not rst Is Nothing) AndAlso Not rst.EOF Then
            output.Version = RSRead(rst, "Version", 3)
            output.CreatedDate = RSRead(rst, "CreatedDate", 2)
            output.ModifiedDate = RSRead(rst, "ModifiedDate", 2)
            output.Script = RSRead(rst, "Script", 1)
            output.CreatedBy = RSRead(rst, "CreatedBy", 1)
            output.ModifiedBy = RSRead(rst, "ModifiedBy", 1)
        End If

        Return output
    End Function

    ''' <summary>
    ''' Returns the Count column from the first row of the refresh procedure, or 0 when no recordset
    ''' comes back.
    ''' </summary>
    Public Function RefreshPackageCache(ByRef session As Session, ByVal id As String) As Integer
        Dim rst As Recordset
        Dim output As Template = New Template()

        Dim count As Integer = 0
        rst = SQLCommand(session, "sp_Packages_RefreshCache '" & Replace(id, "'", "''") & "'")
        If Not (rst Is Nothing) Then
            ' The row is read without an EOF check.
            count = RSRead(rst, "Count", 3)
        End If

        Return count
    End Function

    ''' <summary>
    ''' Returns True when at least one bulletin row matches the name.
    ''' </summary>
    Public Function DoesPatchNameExist(ByRef session As Session, ByVal patchName As String) As Boolean
        Dim isFound = False

        Dim rst As Recordset

        ' The arguments are positional: two NULLs, then the quoted name, then the search field, so
        ' this order must match the procedure's parameter list.
        rst = SQLCommand(session, "spPDK_GetBulletins NULL, NULL, '" & Replace(patchName, "'", "''") & "', 'Bulletin_Name'")
        If Not (rst Is Nothing) Then
            If Not rst.EOF Then
                isFound = True
            End If
        End If

        Return isFound
    End Function

    ''' <summary>
    ''' Returns True only when the first row's Status is exactly "YES". The comparison is
    ''' case-sensitive under the default Option Compare Binary.
    ''' </summary>
    Public Function DoesLanguageExist(ByRef session As Session) As Boolean
        Dim isFound = False

        Dim rst As Recordset

        rst = SQLCommand(session, "spPDK_CheckLanguageExists")
        If Not (rst Is Nothing) Then
            If Not rst.EOF Then
                If (RSRead(rst, "Status", 1) = "YES") Then
                    isFound = True
                End If
            End If
        End If

        Return isFound
    End Function


    ' Returns if templates are being used or not (Check)
    Public Function UseTemplates(ByRef session As Session) As Boolean
        ' Returns True only when the check returns a first row whose Result is exactly "SUCCESS".
        Dim rst As Recordset
        Dim output As Boolean = False

        rst = SQLCommand(session, "spPDK_Check @mode='CheckTemplates'")
        If (Not rst Is Nothing) AndAlso Not rst.EOF Then
            If (RSRead(rst, "Result", 1) = "SUCCESS") Then
                output = True
            End If
        End If

        Return output
    End Function

    ' Returns information about every patch headers 
    Public Function GetPatchList(ByRef session As Session) As List(Of PatchHeader)
        ' Builds one PatchHeader per row of spPDK_GetPatchList and closes the recordset
        ' afterwards.
        Dim cmd As String
        Dim rst As Recordset
        Dim Count As Integer
        Dim tmp As PatchHeader
        Dim patchList As New List(Of PatchHeader)

        cmd = "spPDK_GetPatchList"
        rst = SQLCommand(session, cmd)

        Count = 0
        ' A State of 1 is ADO's adStateOpen. A closed recordset, as returned for a statement with
        ' no result set, is skipped.
        If Not rst Is Nothing AndAlso rst.State = 1 Then
            Do While Not rst.EOF
                tmp = New PatchHeader()

                tmp.Label = RSRead(rst, "BulletinCode_Label", 1)
                tmp.Version = RSRead(rst, "BulletinCode_Version", 1)
                tmp.Enabled = RSRead(rst, "BulletinCode_Enabled", 4)
                tmp.ID = RSRead(rst, "BulletinCode_ID", 1)

                patchList.Add(tmp)

                rst.MoveNext()
            Loop
            rst.Close()
        End If

        Return patchList
    End Function

    ''' <summary>
    ''' Parses SearchName for an optional state-filter prefix and optionally gathers the allowed IDs
    ''' for that state. It then runs spPDK_SearchPatches and filters its rows by cache status,
    ''' detection impact, impact name and those IDs before building PatchHeaders.
    ''' </summary>
    Public Function SearchPatches(ByRef session As Session, ByRef NoDetect As Boolean, ByRef SearchName As String, ByVal Vendor As String, ByVal Impact As String, ByRef SearchDateComp As String, ByRef SearchDate As DateTime, ByVal cacheOnly As Boolean) As List(Of PatchHeader)
        'declare variables
        Dim display As Boolean
        Dim tmpstr As Object
        Dim prevcnt As Integer
        Dim rst As Recordset
        Dim cached As Boolean
        Dim searchCacheFlag As New ArrayList()
        Dim notCachedFlag As Integer = "Not Cached".GetHashCode()
        Dim movingFlag As Integer = "Requested".GetHashCode()
        Dim cmd As String
        Dim dateStr As String

        ' make everything visible at first
        display = True
        cached = True
        Dim list As New List(Of PatchHeader)
        prevcnt = 0
        Dim VendStr As String = String.Empty
        Dim success As Boolean = True
        Dim advFilterName As String = String.Empty
        Dim advFilterState As String = String.Empty

        Dim advParseDate As Boolean = True
        ' An empty SearchName means no name filter and no state filter, and Vendor is passed on as
        ' the caller gave it.
        If Not String.IsNullOrEmpty(SearchName) Then
            Dim advSearchIndicator As String = ">"
            Dim advSearchIndex As Integer = SearchName.IndexOf(advSearchIndicator)
            Dim enableIndicator As String = "<Filter-State-Enable>"
            Dim disableIndicator As String = "<Filter-State-Disable>"
            Dim allIndicator As String = "<Filter-State-All>"

            ' Advanced mode needs a ">" after the first character. For example,
            ' "<Filter-State-Enable>foo" has ">" at index 20, which gives name "foo" and state
            ' "Enabled".
            If advSearchIndex > 0 Then 'it's an advance search
                advFilterName = SearchName.Substring(advSearchIndex + 1)

                ' An unknown prefix leaves the state empty while still using the text after the
                ' first ">" as the name.
                If SearchName.StartsWith(allIndicator) Then
                    advFilterState = String.Empty
                ElseIf SearchName.StartsWith(enableIndicator) Then
                    advFilterState = "Enabled"
                ElseIf SearchName.StartsWith(disableIndicator) Then
                    advFilterState = "Disabled"
                End If

                ' In advanced mode the vendor name is turned into its ID. GetVendorID inserts the
                ' vendor when it is not found and IsPLHost is False, so a search can add a vendor
                ' row.
                If Not String.IsNullOrEmpty(Vendor) Then
                    prevcnt = GetVendorID(session, Vendor)
                    VendStr = prevcnt.ToString()
                End If
            Else
                advFilterName = SearchName
                VendStr = Vendor
            End If
        Else
            VendStr = Vendor
            advFilterState = String.Empty
            advFilterName = String.Empty
        End If

        Dim internalBullList As New List(Of Integer)
        ' A state filter fetches every report in that state once. Rows from the main search are
        ' kept later only if their Bulletin_ID appears among these ID values.
        If Not String.IsNullOrEmpty(advFilterState) Then
            Dim advCMD As String = String.Empty

            'DE22040 - Can not use spPDK_FillPreReqList anymore because 
            'it filters out the "Published" report. In the WAN and AgentOnly case the published reports are fetched, so 
            'if the filter state is enabled the published reports are not returned. I modified the summary search page to 
            'call a different SP instead - spReports_GetList_Rev2, which is used by Web App. 
            advCMD = "spReports_GetList_Rev2 @CVEText=N'', @ContentType='ALL', @State='" & advFilterState & "', @DStatus='ALL', @Contact_ID='054ff75b-54d8-4a62-a67e-d28594235c48', @applicable=0, @IncludeChildren=0, @AgentID=NULL, @GroupID=0"
            ' Contains is linear, so the de-duplication below costs O(n²) over the returned rows.
            Dim advRst As Recordset = SQLCommand(session, advCMD)
            If Not advRst Is Nothing AndAlso advRst.State = 1 Then
                Dim advReportID As Integer
                Dim advReportStatus As String
                Do While Not advRst.EOF
                    advReportID = RSRead(advRst, "ID", 3)
                    advReportStatus = RSRead(advRst, "Report_Paused", 1)

                    If Not internalBullList.Contains(advReportID) Then
                        internalBullList.Add(advReportID)
                    End If

                    advRst.MoveNext()
                Loop

                advRst.Close()
            End If

        End If

        cmd = String.Empty
        ' NoDetect is written in as "True" or "False" inside quotes, and SearchDate goes through
        ' this module's Format overload. The text fields have their quotes doubled.
        cmd = "spPDK_SearchPatches @NoDetect = '" & NoDetect & _
                                            "', @Vendor = '" & Replace(VendStr, "'", "''") & _
                                            "', @SearchName = '" & Replace(advFilterName, "'", "''") & _
                                            "', @SearchDateComp = '" & Replace(SearchDateComp, "'", "''") & _
                                            "', @SearchDate = '" & Format(SearchDate, "YYYY-MM-DD hh:mm:ss.000") & _
                                            "', @Impact = '" & Replace(Impact, "'", "''") & "'"

        WriteDebugLog(False, "SearchPatches():  cmd = " & cmd)

        rst = SQLCommand(session, cmd)
        If Not rst Is Nothing Then
            If rst.State = 1 Then

                Do While Not rst.EOF
                    display = True

                    ' Status strings are compared through GetHashCode, so the match is exact and
                    ' case-sensitive. "Not Cached" and "Requested" both count as uncached here.
                    tmpstr = RSRead(rst, "PackageStatus", 1).GetHashCode()
                    If tmpstr = notCachedFlag Or tmpstr = movingFlag Then
                        cached = False
                    Else
                        cached = True
                    End If

                    ' With cacheOnly set, uncached rows are hidden, including "Requested" ones.
                    If cacheOnly AndAlso Not cached Then
                        display = False
                    End If

                    'If only bullets containing detections are to be shown
                    If display = True And (NoDetect = True Or Not String.IsNullOrEmpty(Impact)) Then
                        ' This block runs only when NoDetect is set or an impact is given, and
                        ' only for rows still visible.
                        tmpstr = RSRead(rst, "ReportImpact_Name", 1)
                        If (NoDetect = True) Then
                            ' NoDetect hides rows whose impact is exactly "Detection".
                            If tmpstr = "Detection" Then
                                display = False
                            End If
                        End If

                        If Not String.IsNullOrEmpty(Impact) Then
                            ' The impact filter is an exact, case-sensitive match on
                            ' ReportImpact_Name.
                            If Not Impact.Equals(tmpstr) Then
                                display = False
                            End If
                        End If

                    End If
                    'If the name is given and no match is found, don't display the record
                    'If the user has entered text in the bulltin name search field
                    'Note that, the user enter vendor and impact at the same time makes no sense
                    If display = True Then
                        ' Only visible rows are read into a PatchHeader, so hidden rows cost no
                        ' further RSRead calls.
                        Dim tmpPatch As New PatchHeader

                        tmpPatch.Name = RSRead(rst, "Bulletin_Name", 1)
                        tmpPatch.Status = RSRead(rst, "ReportState_Name", 1)
                        tmpPatch.Impact = RSRead(rst, "ReportImpact_Name", 1)
                        ' Only "Not Cached" marks the header as uncached, so a "Requested" row
                        ' that passes the filters is reported as cached.
                        If (RSRead(rst, "PackageStatus", 1).GetHashCode() = notCachedFlag) Then
                            tmpPatch.Cached = False
                        Else
                            tmpPatch.Cached = True
                        End If
                        dateStr = RSRead(rst, "LastModifiedDate", 1)

                        Try
                            ' When parsing fails, TryParse writes DateTime.MinValue and only a log
                            ' line follows. The ParseExact attempts in the Catch run only if
                            ' TryParse itself throws.
                            If Not (DateTime.TryParse(dateStr, tmpPatch.LastModifiedDate)) Then
                                WriteDebugLog(False, "Trying to Parse:  " + dateStr + " Failed", "TEST")
                            End If
                        Catch ex As Exception
                            Try
                                WriteDebugLog(False, "Trying to Parse:  " + dateStr, "TEST")

                                WriteDebugLog(False, "Failed First parse trying again:  " + dateStr, "TEST")

                                tmpPatch.LastModifiedDate = DateTime.ParseExact(dateStr, "MM-dd-yyyy", CultureInfo.InvariantCulture)
                            Catch ex2 As Exception
                                Try
                                    WriteDebugLog(False, "Failed Sencond parse trying again:  " + dateStr, "TEST")
                                    tmpPatch.LastModifiedDate = DateTime.ParseExact(dateStr, "MM/dd/yyyy h:m:s", CultureInfo.InvariantCulture)
                                Catch ex3 As Exception
                                    WriteDebugLog(False, "Failed Third parse trying again:  " + dateStr, "TEST")
                                    tmpPatch.LastModifiedDate = DateTime.ParseExact(dateStr, "MM/dd/yyyy hh:mm:ss", CultureInfo.InvariantCulture)
                                End Try
                            End Try
                        End Try

                        tmpPatch.ID = RSRead(rst, "Bulletin_ID", 3)
                        ' The state filter is applied last, against the IDs collected from
                        ' spReports_GetList_Rev2.
                        If display = True And Not String.IsNullOrEmpty(advFilterState) Then

                            If Not internalBullList.Contains(tmpPatch.ID) Then
                                display = False
                            End If
                        End If

                        If display = True Then
                            searchCacheFlag.Add(tmpPatch)

                            ' Add it to the list of patches to be returned.
                            list.Add(tmpPatch)
                        End If

                    End If

                    rst.MoveNext()
                Loop
                rst.Close()
            Else
                success = False
            End If
        Else
            success = False
        End If

        Return list
    End Function

    ''' <summary>
    ''' Maps a licensed edition to the session's AccountType (1 to 5) and the matching single mode
    ''' flag. CreateAccessList and GetVendorType later read AccountType.
    ''' </summary>
    Public Sub SetMode(ByRef session As Session, ByRef Edition As Licensing.EditionEnum)
        Select Case Edition
            Case Licensing.EditionEnum.ImportExport
                session.AccountType = 1
                session.ImpExpOnly = True
                session.bozomode = False
                session.partnermode = False
                session.advmode = False
            Case Licensing.EditionEnum.Standard
                session.AccountType = 2
                session.ImpExpOnly = False
                session.bozomode = True
                session.partnermode = False
                session.advmode = False
            Case Licensing.EditionEnum.NDA
                session.AccountType = 3
                session.ImpExpOnly = False
                session.bozomode = False
                session.partnermode = False
                session.advmode = False
            Case Licensing.EditionEnum.Partner
                session.AccountType = 4
                session.ImpExpOnly = False
                session.bozomode = False
                session.partnermode = True
                session.advmode = False
            Case Licensing.EditionEnum.Internal
                session.AccountType = 5
                session.ImpExpOnly = False
                session.bozomode = False
                session.partnermode = False
                session.advmode = True
            ' An unknown edition sets only AccountType to 0 and leaves the four flags as they
            ' were.
            Case Else
                ' No mode selected, indicates problem
                session.AccountType = 0
        End Select
    End Sub

    ''' <summary>
    ''' Base64-decodes the text between the first &lt;contents&gt; and &lt;/contents&gt; tags,
    ''' matched without regard to case, and keeps the tags around it. For example,
    ''' "x&lt;contents&gt;aGk=&lt;/contents&gt;y" becomes "x&lt;contents&gt;hi&lt;/contents&gt;y".
    ''' </summary>
    Public Function DecodeContents(ByRef Definition As String) As String
        Dim ContentsTagStart As Integer
        Dim ContentsTagEnd As Integer
        Dim VulScript As String
        Dim DecodedScript As String

        ' If doesn't contain <contents> </contents> tags, return the self
        If InStr(1, Definition, "<contents>", CompareMethod.Text) = 0 Then
            ' Text without an opening tag is returned unchanged and is not decoded.
            DecodeContents = Definition
            Exit Function
        End If

        ' Extract the script between the <contents> </contents> tags 
        ContentsTagStart = InStr(1, Definition, "<contents>", CompareMethod.Text) + Len("<contents>")
        ' A closing tag is required: if it is missing, ContentsTagEnd is 0, and Mid then receives
        ' a negative length and throws.
        ContentsTagEnd = InStr(1, Definition, "</contents>", CompareMethod.Text)
        VulScript = Mid(Definition, ContentsTagStart, ContentsTagEnd - ContentsTagStart)

        ' Decode the VulScript and replace it where it was found, whatever the tags' case
        DecodedScript = DecodeScript(VulScript)
        ' Only the first tag pair is decoded, and invalid Base64 raises a FormatException from
        ' DecodeScript.
        DecodeContents = Left(Definition, ContentsTagStart - 1) & DecodedScript & Mid(Definition, ContentsTagEnd)
    End Function

    ''' <summary>
    ''' Renames only the exact, case-sensitive "WMI" and returns every other name unchanged.
    ''' </summary>
    Public Function RemapFingerPrintName(ByVal typeName As String) As String
        If typeName = "WMI" Then
            Return "Shell Script"
        End If

        'default 
        Return typeName
    End Function

    ''' <summary>
    ''' Returns True only when the first PackageID row, after trimming, is exactly equal to guid, so
    ''' case must match.
    ''' </summary>
    Public Function DoesPackageExistsInDB(ByRef session As Session, ByVal guid As String) As Boolean
        ' Any runtime error jumps to L0 and returns False.
        On Error GoTo L0

        Dim returnVal As Boolean = False
        Dim rst As Recordset
        Dim tstr As String
        Dim description As String = Nothing

        DoesPackageExistsInDB = False
        returnVal = False

        rst = SQLCommand(session, "spPDK_GetUpPackages @GUID = N'" & Replace(guid, "'", "''") & "', @SearchField = N'PackageID'")
        If (Not rst Is Nothing) AndAlso rst.State = 1 AndAlso Not rst.EOF Then
            tstr = Trim(RSRead(rst, "PackageID", 1))
            ' Trim strips the padding a fixed-width column may return before the comparison.
            If tstr = guid Then
                returnVal = True
            End If
        End If

        Return returnVal
L0:
        Return returnVal
    End Function

    ''' <summary>
    ''' Rebuilds the session's access list, then runs the parameterised prerequisite search once per
    ''' CreatedBy value. Results are merged, keeping only the first row seen for each Report_ID.
    ''' </summary>
    Public Function GetPreReqList(ByRef session As Session, ByRef searchString As String) As PreReqHeader()
        Dim list As New List(Of PreReqHeader)
        Dim rst As Recordset
        Dim Vendor As String
        Dim tmpe As PreReqHeader

        ' Each call re-runs the company name, access list and save list queries, because
        ' CreateAccessList replaces those collections.
        CreateAccessList(session)
        Dim prereqIDs As New List(Of Integer)

        For Each Vendor In session.colAccessList
            Dim cmd As New ADODB.Command
            cmd.CommandText = "spPDK_FillPreReqList"
            AddTextParam(cmd, "@Mode", "0")
            AddTextParam(cmd, "@Vendor", Vendor)
            AddTextParam(cmd, "@SearchField", searchString)
            rst = SQLCommandParam(session, cmd)
            If Not rst Is Nothing Then
                Do While Not rst.EOF
                    tmpe = New PreReqHeader()

                    tmpe.OSShortName = RSRead(rst, "OperatingSystem_ShortName", 1)
                    tmpe.Name = RSRead(rst, "Report_Name", 3)
                    tmpe.ID = RSRead(rst, "Report_ID", 3)
                    ' The same report can come back for several vendors, so de-duplicating by ID
                    ' keeps one entry, the one from the earliest vendor.
                    If Not prereqIDs.Contains(tmpe.ID) Then
                        prereqIDs.Add(tmpe.ID)
                        list.Add(tmpe)
                    End If

                    rst.MoveNext()
                Loop
            End If
        Next

        Return list.ToArray()
    End Function

    ''' <summary>
    ''' Returns the storage directory from the shared cache, calling ReadStorageDir only while the
    ''' cache is empty. The first non-empty value is served to every session from then on.
    ''' </summary>
    Public Function GetStorageDir(ByRef session As Session) As String
        If String.IsNullOrEmpty(storageDir) Then
            storageDir = ReadStorageDir(session)
            ' Turns Nothing into "", so callers concatenating paths never receive Nothing.
            If String.IsNullOrEmpty(storageDir) Then
                storageDir = ""
            End If
        End If

        Return storageDir
    End Function

    ''' <summary>
    ''' Returns its input unchanged.
    ''' </summary>
    Public Function FixText(ByVal ValueStr As String) As String
        Return ValueStr
    End Function

    ''' <summary>
    ''' Lists packages that match searchText. advanceMode True sends mode 0 and False sends mode 1.
    ''' The text is sent in full with its quotes doubled by the helper above.
    ''' </summary>
    Public Function GetPackageList(ByRef session As Session, ByVal advanceMode As Boolean, ByVal searchText As String) As List(Of PackageHeader)
        Dim rst As Recordset
        Dim list As New List(Of PackageHeader)
        Dim pkg As PackageHeader

        ' Len(searchText) is used as the length limit, so nothing is cut off. A Nothing searchText
        ' becomes "".
        If (advanceMode) Then
            rst = SQLCommand(session, "spPDK_FillPackageList 0, '" & _
                        FixString(searchText, Len(searchText)) & "'")
        Else
            rst = SQLCommand(session, "spPDK_FillPackageList 1, '" & _
                        FixString(searchText, Len(searchText)) & "'")
        End If

        ' EOF is read without a Nothing check, so SQLCommand must return a recordset here.
        While Not rst.EOF
            pkg = New PackageHeader()

            pkg.OSShort = RSRead(rst, "Name", 1)
            pkg.Text = RSRead(rst, "Text", 1)
            pkg.PkgID = RSRead(rst, "PackageID", 1)

            list.Add(pkg)

            rst.MoveNext()
        End While

        Return list
    End Function

    ''' <summary>
    ''' These two overloads hide VB's own Format inside this module, so the unqualified Format calls
    ''' above use the VB6 compatibility Format with VB6-style patterns.
    ''' </summary>
    Public Function Format(ByVal currentDate As DateTime, ByVal newFormat As String) As String
        Dim tmp As String = ""

        tmp = Microsoft.VisualBasic.Compatibility.VB6.Format(currentDate, newFormat)

        Return tmp
    End Function

    Public Function Format(ByVal currentDouble As Double, ByVal newFormat As String) As String
        Dim tmp As String = ""

        tmp = Microsoft.VisualBasic.Compatibility.VB6.Format(currentDouble, newFormat)

        Return tmp
    End Function

End Module
