' Shared helpers for a tool that works against a SQL Server database through ADO: SQLConnect opens
' the connection kept on a Session, and SQLCommand and SQLCommandParam lock that Session, reopen
' the connection through SQLConnect when it is closed, then execute. RunSQLUpdate,
' CreateUniqueGUID and the version checks are built on SQLCommand, and RSRead reads typed values
' back from the recordsets it returns. The other routines find install, work, storage and tool
' paths from the registry or the application folder, strip file names of characters Windows
' rejects, and launch or count processes through Win32 calls. ParseCommand turns command-line
' import switches into module-level globals that the rest of the program reads. Several routines
' read the shared Opt settings, and ParseCommand also writes some of them.
Imports System.IO
Imports System.Text.RegularExpressions
Imports pdklib.ModuleListNT
Imports pdklib.Security.WinTrust
Imports Microsoft.Win32

Public Module Module1

    ''' <summary>
    ''' Pairs an identifier with its replacement; gNewReq below holds 201 of these, because VB array
    ''' bounds run from 0 through 200.
    ''' </summary>
    Public Structure NewRpt
        Dim OldID As String
        Dim NewID As String
    End Structure

    Public Structure NewBull
        Dim OldID As String
        Dim NewID As String
    End Structure

    Public Structure PLHOSTs
        Dim Name As String
        Dim Storage As String
        Dim Verify As String
        Dim Location As String
    End Structure

    '*************************************************
    'for process existence checking
    Public Structure OSVERSIONINFO
        ''' <summary>
        ''' Passed by reference to GetVersionExA. IsWinNT sets dwOSVersionInfoSize to Len of the
        ''' whole structure before the call, so the field sizes here decide the size the native side
        ''' is given.
        ''' </summary>
        Dim dwOSVersionInfoSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformId As Integer
        ''' <summary>
        ''' The 128-character fixed array keeps the structure the same length on every call, instead
        ''' of depending on a variable-length string.
        ''' </summary>
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=128)> Public szCSDVersion As Char()
    End Structure

    ''' <summary>
    ''' Filled by Process32First and Process32Next in GetProcessCount. dwSize must hold the
    ''' structure's own length before the first call, and szexeFile comes back as a NUL-terminated
    ''' name in a MAX_PATH-character buffer.
    ''' </summary>
    Public Structure PROCESSENTRY32
        Dim dwSize As Integer
        Dim cntUsage As Integer
        Dim th32ProcessID As Integer ' this process
        Dim th32DefaultHeapID As Integer
        Dim th32ModuleID As Integer ' associated exe
        Dim cntThreads As Integer
        Dim th32ParentProcessID As Integer
        Dim pcPriClassBase As Integer ' Base priority of process's threads
        Dim dwFlags As Integer
        <VBFixedString(MAX_PATH), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=MAX_PATH)> Public szexeFile As Char()
    End Structure

    Public Const MAXLEN_TITLE As Short = 120
    Public Const MAXLEN_DESCRIPTION As Short = 3498
    Public Const MAXLEN_VENDORID As Short = 62
    Public Const MAXLEN_FILEPATH As Short = 258
    Public Const MAXLEN_PTITLE As Short = 1024
    Public Const MAXLEN_PDESCRIPTION As Short = 1024

    Public Const VER_PLATFORM_WIN32s As Short = 0
    Public Const VER_PLATFORM_WIN32_WINDOWS As Short = 1
    Public Const VER_PLATFORM_WIN32_NT As Short = 2
    Public Const TOKEN_QUERY As Integer = &H8
    Public Const SE_PRIVILEGE_ENABLED As Integer = &H2
    Public Const TH32CS_SNAPPROCESS As Integer = &H2
    Public Const PROCESS_ALL_ACCESS As Integer = &H1F0FFF
    Public Const MAX_PATH As Integer = 260

    Public Const TOKEN_ADJUST_PRIVILEGES As Integer = &H20
    '*************************************************

    Public Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Public Const HKEY_CURRENT_CONFIG As Integer = &H80000005
    Public Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public Const HKEY_PERFORMANCE_DATA As Integer = &H80000004
    Public Const REG_DWORD As Short = 4
    Public Const REG_SZ As Short = 1

    Public gEditReq(10) As String

    Public gFixupReport2Report As New Collection
    Public gFixupReport2Package As New Collection

    Public gPreReqBulletins As New Collection
    Public gAllPreReqBulletins As New Collection
    Public gFixGlobal As New Collection

    Public gNewReq(200) As NewRpt

    Public IsPLHost As Boolean

    ''' <summary>
    ''' IsLoaded only tests the sign of this packed result.
    ''' </summary>
    Public Declare Function GetVersion Lib "kernel32" () As Integer
    Private Declare Function GetModuleHandle Lib "Kernel" (ByVal lpModuleName As String) As Short
    Private Declare Function GetModuleUsage Lib "Kernel" (ByVal hModule As Short) As Short
    ' The strings go in as plain ANSI pointers (LPStr), so that Nothing reaches the function as NULL.
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpApplicationName As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpKeyName As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpString As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Unlike the write call, the text comes back into a caller-supplied byte buffer of nSize
    ''' bytes, so the caller decodes the ANSI bytes itself. The return value is the number of
    ''' characters copied.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpApplicationName As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpKeyName As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpDefault As String, ByVal lpReturnedString() As Byte, ByVal nSize As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer
    Public Declare Function GetVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFO) As Integer
    ''' <summary>
    ''' Used by GetProcessCount when IsWinNT returns 1. The snapshot handle from
    ''' CreateToolhelp32Snapshot is walked with Process32First and Process32Next, then closed.
    ''' </summary>
    Public Declare Function CreateToolhelpSnapshot Lib "kernel32" Alias "CreateToolhelp32Snapshot" (ByVal lFlags As Integer, ByRef lProcessID As Integer) As Integer
    Public Declare Function ProcessFirst Lib "kernel32" Alias "Process32First" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Public Declare Function ProcessNext Lib "kernel32" Alias "Process32Next" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer

    Public Const LISTVIEW_MODE0 As String = "View Large Icons"
    Public Const LISTVIEW_MODE1 As String = "View Small Icons"
    Public Const LISTVIEW_MODE2 As String = "View List"
    Public Const LISTVIEW_MODE3 As String = "View Details"

    ''' <summary>
    ''' Type codes for RSRead. Only RESULT_STR changes its behaviour; any other code returns the
    ''' field value untouched.
    ''' </summary>
    Public Const RESULT_STR As Short = 1
    Public Const RESULT_DATE As Short = 2
    Public Const RESULT_NUM As Short = 3
    Public Const RESULT_BOOL As Short = 4

    Public Const MODFLAG_SAVED As Short = 0
    Public Const MODFLAG_NEW As Short = 1
    Public Const MODFLAG_DELETED As Short = 2
    Public Const MODFLAG_EDITED As Short = 3

    Public APP_TITLE As String

    Public QuitMain As Boolean
    Public gOpenMnu(4) As String

    Public gToolTips(500) As String
    Public gExportReqs As Boolean
    Public gImportReqs As Boolean
    Public gLoadReqs As Boolean
    Public gServerName As String
    Public gSQLServerName As String
    Public gSQLServerInstance As String
    Public gSQLUseTrustedCnt As Boolean

    Public gUserName As String
    Public gServerPass As String
    Public gDebugMsg As String
    Public OldGuid As String
    Public OldGuid2 As String

    Public gUseLaunguage As Boolean
    Public gUseTemplates As Boolean

    Public gCheckConnect As Boolean
    Public ImportOnly As Boolean
    Public UnattendedImport As Boolean
    ''' <summary>
    ''' ParseCommand fills this only when it detects an import mode. Otherwise it keeps its earlier
    ''' value, which is Nothing at start.
    ''' </summary>
    Public colImportFiles As List(Of String)

    Public gVerifyFiles As Boolean
    Public gintNewReq As Short
    Public gintNewBull As Short
    Public colImportBulls As Collection
    Public gPkgImportLocs As Collection
    Public gPkgImportNames As Collection

    ''' <summary>
    ''' Shared settings read throughout this module, including the trace flag, the command timeout,
    ''' the fallback password, the storage folder and the logging switches. ParseCommand also writes
    ''' the logging fields.
    ''' </summary>
    Public Opt As Options

    ''' <summary>
    ''' A version passed in is checked exactly as given. Without one, the current version is read
    ''' from the database, upper-cased, and String.Empty when no row comes back. The result is
    ''' whether EditableGlobals.DBVersions contains that text.
    ''' </summary>
    Public Function IsLCWDatabaseCompatible(ByRef session As Session, Optional dbVerToChk As String = Nothing) As Boolean
        Dim _isCompatible As Boolean = False
        Dim _dbVerToChk As String

        If Opt.InitTest = 1 Then WriteDebugLog(True, "<b>Checking database version</b><br>", "Init Test")

        If String.IsNullOrEmpty(dbVerToChk) Then
            _dbVerToChk = GetCurrentDBVersion(session)
        Else
            _dbVerToChk = dbVerToChk
        End If

        _isCompatible = EditableGlobals.DBVersions.Contains(_dbVerToChk)

        Return _isCompatible

    End Function

    ''' <summary>
    ''' Runs the check procedure for the version key and returns its Result column upper-cased. A
    ''' failed command (a Nothing recordset) or an empty result leaves String.Empty.
    ''' </summary>
    Public Function GetCurrentDBVersion(ByRef session As Session) As String
        GetCurrentDBVersion = String.Empty

        Dim rs As New ADODB.Recordset

        If Opt.InitTest = 1 Then WriteDebugLog(True, "<b>Loading database version</b><br>", "Init Test")
        rs = SQLCommand(session, "spPDK_Check 'PDK_Version', ''")

        If Not rs Is Nothing Then
            If Not rs.EOF Then
                GetCurrentDBVersion = UCase(RSRead(rs, "Result", RESULT_STR))
            End If
        End If

    End Function

    ''' <summary>
    ''' Joins the supported versions with a comma and a space. With versions "A" and "B", the first
    ''' pass adds "A" because the text is still empty, and the second adds ", B", giving "A, B". An
    ''' empty list gives String.Empty.
    ''' </summary>
    Public Function GetSupportedLCWDBVersions() As String
        GetSupportedLCWDBVersions = String.Empty
        For Each supportedVer As String In EditableGlobals.DBVersions
            GetSupportedLCWDBVersions &= IIf(GetSupportedLCWDBVersions = String.Empty, supportedVer, ", " & supportedVer)
        Next
    End Function

    ''' <summary>
    ''' Opens session.conn by trying credential sets in a fixed order until the connection is
    ''' neither closed nor in state 16. Returns "" on success; otherwise returns an error message,
    ''' which is also stored through session.SetErrorMessage. Because On Error Resume Next is in
    ''' force, a failing Open falls through to the next State check, and Err.Description ends up
    ''' holding the last failure for the message.
    ''' </summary>
    Public Function SQLConnect(ByRef session As Session) As String

        On Error GoTo L0

        Dim retval As String = Nothing
        Dim connc As String = Nothing
        Dim vnu As String = Nothing
        Dim vnp As String = Nothing
        Dim vinst As String = Nothing
        Dim trustedcnt As String = Nothing

        On Error Resume Next

        ' The instance suffix is used only in the log line. The data source itself always comes
        ' from GetSQLServerPath.
        vinst = IIf(session.sqlSvrInstance = String.Empty, String.Empty, "\" + session.sqlSvrInstance)

        WriteDebugLog(False, "<b>Logging into server: </b>" + vinst, "SQLConnect")
        WriteDebugLog(False, "Data source: " + GetSQLServerPath(), "SQLConnect")

        ' Logs the Windows account this process runs under; every integrated-security attempt
        ' below connects as that account.
        trustedcnt = System.Security.Principal.WindowsIdentity.GetCurrent.Name
        WriteDebugLog(True, "User identity: " + trustedcnt, "SQLConnect")

        ' The connection object is created once and reused, so later calls reopen the same object.
        If session.conn Is Nothing Then session.conn = New ADODB.Connection

        ' These values are built only for a trimmed password of 17 characters with a hyphen at
        ' position 9, such as ABCDEFGH-IJKLMNOP. Each is a DecryptString prefix followed by the
        ' first six characters of the upper-cased, untrimmed password, ABCDEF here. Otherwise both
        ' stay Nothing.
        If Len(Trim(session.strPass)) = 17 And (Mid$(Trim(session.strPass), 9, 1) = "-") Then
            vnu = DecryptString("250257267269248251") + Left(UCase(session.strPass), 6)
            vnp = DecryptString("250257299269242251") + Left(UCase(session.strPass), 6)
        End If

        ' With a trusted connection requested, integrated security is the only OLE DB attempt; the
        ' ODBC attempts below still run if it fails.
        If session.useTrusted Then
            connc = "Provider=SQLOLEDB.1;Integrated Security=SSPI;Initial Catalog=PLUS;Data Source=" & GetSQLServerPath() & ";" + "Packet Size=4096;Trusted_Connection=True"
            session.conn.Open(connc, "", "")
        Else
            'connect up using the given username and password
            connc = "Provider=SQLOLEDB.1;UserId=" & session.sqlUserName & ";Password=" & session.sqlPassword & ";Initial Catalog=PLUS;Data Source=" & GetSQLServerPath() & ";" + "Packet Size=4096;Trusted_Connection=False"
            session.conn.Open(connc, "", "")
            'if that failed look in the registry
            If session.conn.State = ADODB.ObjectStateEnum.adStateClosed Or session.conn.State = 16 Then
                connc = "Provider=SQLOLEDB.1;UserId=" & session.strUserName & ";Password=" & session.strPass & ";Initial Catalog=PLUS;Data Source=" & GetSQLServerPath() & ";" + "Packet Size=4096;Trusted_Connection=False"
                session.conn.Open(connc, "", "")
                'if all else fails try the sa password the host set in Opt.SAPassword
                If session.conn.State = ADODB.ObjectStateEnum.adStateClosed Or session.conn.State = 16 Then
                    If Opt.SAPassword <> "" Then
                        connc = "Provider=SQLOLEDB.1;UserId=sa;Password=" & Opt.SAPassword & ";Initial Catalog=PLUS;Data Source=" & GetSQLServerPath() & ";" + "Packet Size=4096;Trusted_Connection=False"
                        session.conn.Open(connc, "", "")
                    End If
                    'and as a last attempt use windows permissions
                    If session.conn.State = ADODB.ObjectStateEnum.adStateClosed Or session.conn.State = 16 Then
                        connc = "Provider=SQLOLEDB.1;Integrated Security=SSPI;Initial Catalog=PLUS;Data Source=" & GetSQLServerPath() & ";" + "Packet Size=4096;Trusted_Connection=True"
                        session.conn.Open(connc, "", "")
                    End If
                End If
            End If
        End If
        ' If every OLE DB attempt left the connection closed, the same server is tried through the
        ' ODBC SQL Server driver. This time the credentials go to Open as arguments rather than
        ' into the connection string.
        If session.conn.State = ADODB.ObjectStateEnum.adStateClosed Or session.conn.State = 16 Then
            'These are undocumented in general use, and maintained
            'mysterious due to the difficulty of obtaining Microsoft
            'authorization to document them.
            connc = "DRIVER=SQL Server;SERVER=" + session.sqlSvrName + ";database=PLUS"
            session.conn.Open(connc, session.sqlUserName, session.sqlPassword)
            If (session.conn.State <> ADODB.ObjectStateEnum.adStateClosed) And (session.conn.State <> 16) Then
                ' On ODBC success gServerPass gets the derived value, which is Nothing unless the
                ' password matched the 17-character pattern above.
                gServerPass = vnu
            Else
                connc = "DRIVER=SQL Server;SERVER=" + session.sqlSvrName + ";database=PLUS"
                session.conn.Open(connc, session.sqlUserName, session.sqlPassword)
                If session.conn.State = ADODB.ObjectStateEnum.adStateOpen Then
                    gServerPass = vnu
                Else
                    ' The last ODBC attempt keeps the session password but uses sa as the user
                    ' name.
                    session.conn.Open(connc, "sa", session.sqlPassword)
                End If
            End If
        End If

        ' Any state other than closed and 16 counts as success and yields the empty string, so
        ' callers test the result against "" rather than a Boolean.
        If (session.conn.State <> ADODB.ObjectStateEnum.adStateClosed) And (session.conn.State <> 16) Then
            retval = ""
            WriteDebugLog(True, "Successfully connected to server database.", "SQLConnect")
        Else
            If Err.Description <> "" Then
                WriteDebugLog(True, "<font color=red><b>Failed to connect to database.<br>Description: " & Err.Description & "</b></font>", "SQLConnect")
                retval = "Unable to connect to the database. " + vbCrLf + vbCrLf + "Error Message: " & vbCrLf + vbCrLf + Err.Description
            Else
                WriteDebugLog(True, "Failed to connect to database", "SQLConnect")
                retval = "Unable to connect to the database. "
            End If
            session.SetErrorMessage(retval)
        End If

        SQLConnect = retval
        Exit Function

L0:
        WriteDebugLog(True, "<font color=red><b>An error occured connecting to the database." & retval & "<br>Description: " & Err.Description & "</b></font>", "")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns True only when session.conn exists and its State is neither closed nor 16. Unlike
    ''' SQLCommand, it never tries to reconnect. An error while reading the state jumps to L0, which
    ''' returns False.
    ''' </summary>
    Public Function VerifyConnection(ByRef session As Session) As Boolean

        On Error GoTo L0

        VerifyConnection = True

        If session.conn Is Nothing Then
            VerifyConnection = False
        ElseIf session.conn.State = ADODB.ObjectStateEnum.adStateClosed Or session.conn.State = 16 Then
            VerifyConnection = False
        End If

        If VerifyConnection = False Then
            WriteDebugLog(False, "VerifyConnection() - SQL Server connection not open", "SQLConnect")
        End If
        Exit Function

L0:
        VerifyConnection = False

    End Function

    ''' <summary>
    ''' Returns Nothing when the recordset is Nothing, positioned at EOF, or when the field holds
    ''' DBNull. With RESULT_STR the value goes through CStr and FixText; any other type code returns
    ''' the raw field value. fname goes straight to Fields, so it may be a column name or an index.
    ''' </summary>
    Public Function RSRead(ByRef rslt As ADODB.Recordset, ByRef fname As Object, ByRef datatype As Object) As Object
        RSRead = Nothing
        If rslt Is Nothing Then Exit Function
        If Not rslt.EOF Then
            If Not IsDBNull(rslt.Fields(fname).Value) Then
                If datatype = RESULT_STR Then
                    RSRead = FixText(CStr(rslt.Fields(fname).Value))
                Else
                    RSRead = rslt.Fields(fname).Value
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns "" when every batch runs, otherwise the error text. The split is on CR LF followed
    ''' by GO, so "A" CR LF "GO" CR LF "B" gives the batches "A" and CR LF "B". Batches that are
    ''' blank after trimming are skipped.
    ''' </summary>
    Public Function RunSQLUpdate(ByRef session As Session, ByRef strUpdate As String) As String
        On Error GoTo L0

        Dim sts As String
        Dim sqls() As String
        Dim i As Integer
        Dim j As Object
        Dim b As Boolean

        sts = ""
        sqls = Split(strUpdate, vbCrLf & "GO")
        b = False
        b = True

        ' Each batch between GO lines runs in turn; a failed batch ends the update.
        For j = 0 To UBound(sqls)
            ' SQLCommand logs and swallows its own errors, so a failed batch shows up only as a
            ' Nothing result. The raised error jumps to L0 and becomes the return text; the second
            ' piece failing gives "The update failed at batch 2.".
            If Trim(sqls(j)) <> "" AndAlso SQLCommand(session, sqls(j), True) Is Nothing Then
                Err.Raise(vbObjectError + 1, "RunSQLUpdate", "The update failed at batch " & (j + 1) & ".")
            End If
        Next

        RunSQLUpdate = sts
        Exit Function

' Err.Description can be empty, so the generic text keeps the return value non-empty on every
' failure.
L0:
        sts = Err.Description
        If Trim(sts) = "" Then sts = "An error occurred attempting to update the database."
        RunSQLUpdate = sts

    End Function

    ''' <summary>
    ''' Passes False, so logging goes through the update-procedure check that runs the three update
    ''' procedures through ReplaceHTML.
    ''' </summary>
    Public Function SQLCommand(ByRef session As Session, ByRef SQLCmd As String) As ADODB.Recordset
        Return SQLCommand(session, SQLCmd, False)
    End Function

    ''' <summary>
    ''' Appends a named input text parameter for SQLCommandParam.
    ''' </summary>
    Public Sub AddTextParam(ByRef Cmd As ADODB.Command, ByVal name As String, ByVal value As String)
        ' Named binding is switched on at every append, so the stored procedure receives
        ' parameters by name rather than by position. The declared size is the value's length but
        ' at least 1, so an empty or Nothing value still declares a size of 1.
        Cmd.NamedParameters = True
        Cmd.Parameters.Append(Cmd.CreateParameter(name, ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(Len(value), 1), value))
    End Sub

    ''' <summary>
    ''' Runs a prepared Command as a stored procedure on the session's connection. The SyncLock on
    ''' the session keeps this and SQLCommand from using the one shared connection at once. A closed
    ''' connection, or one in state 16, is reopened through SQLConnect first; if it is still not
    ''' open, Nothing is returned without executing. There is no error handler here, so an exception
    ''' from Execute reaches the caller, and the lock is released as it leaves.
    ''' </summary>
    Public Function SQLCommandParam(ByRef session As Session, ByRef Cmd As ADODB.Command) As ADODB.Recordset
        SQLCommandParam = Nothing

        Dim retval As ADODB.Recordset = Nothing
        Dim goodExec As Boolean = False
        Dim query As String = String.Empty

        SyncLock session
            If (session.conn.State = ADODB.ObjectStateEnum.adStateClosed) Or (session.conn.State = 16) Then
                WriteDebugLog(False, "Reconnecting to server...state(" + session.conn.State.ToString() + ")", "SQLConnect")
                SQLConnect(session)
            End If
            goodExec = session.conn.State = ADODB.ObjectStateEnum.adStateOpen

            If goodExec Then
                session.conn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                Cmd.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                ' The timeout comes from Opt.CmdTimeout, unlike the fixed 300 seconds used in
                ' SQLCommand.
                Cmd.CommandTimeout = Opt.CmdTimeout

                Cmd.ActiveConnection = session.conn
                retval = Cmd.Execute

                If Not retval Is Nothing Then
                    retval.CacheSize = 200
                End If
                If Err.Description <> "" Then
                    WriteDebugLog(False, "<font color=red><b>An error occured executing the procedure: " & query & ".<br>Description: " & Err.Description & "</b></font>", "")
                End If
            End If
        End SyncLock
        Return retval
    End Function

    ''' <summary>
    ''' Runs SQLCmd as a text command on the session connection, under the same session lock as
    ''' SQLCommandParam, reconnecting first when the connection is closed. Errors go to L0, which
    ''' logs them and resumes at the next line. A failed Execute therefore leaves re as Nothing, and
    ''' callers detect failure only by that Nothing result.
    ''' </summary>
    Public Function SQLCommand(ByRef session As Session, ByRef SQLCmd As String, ByVal ignoreUpdateCheck As Boolean) As ADODB.Recordset
        On Error GoTo L0
        Dim Cmd As New ADODB.Command
        Dim query As String = String.Empty
        Dim re As ADODB.Recordset = Nothing
        Dim ok As Boolean = True

        SyncLock session
            If (session.conn.State = ADODB.ObjectStateEnum.adStateClosed) Or (session.conn.State = 16) Then
                WriteDebugLog(False, "Reconnecting to server...state(" + session.conn.State.ToString() + ")", "SQLConnect")
                SQLConnect(session)
            End If

            If ok Then
                ' query is only the text written to the log. For the three update procedures it is
                ' passed through ReplaceHTML, and with ignoreUpdateCheck set it stays empty. The
                ' command that actually runs is always FixText of the original SQLCmd.
                If Not ignoreUpdateCheck Then
                    If InStr(1, SQLCmd, "spPDK_UpdateUPPkgText") Or InStr(1, SQLCmd, "spPDK_UpdateBulletins") Or InStr(1, SQLCmd, "spPDK_UpdateHOSTBulletins") Then
                        query = ReplaceHTML(SQLCmd)
                    Else
                        query = SQLCmd
                    End If
                End If

                session.conn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                Cmd.CommandText = ""
                Cmd.CommandText = FixText(SQLCmd)

                Cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
                ' This timeout is fixed at 300 seconds whatever Opt.CmdTimeout holds.
                Cmd.CommandTimeout = 300
                Cmd.ActiveConnection = session.conn
                re = Cmd.Execute

                If re IsNot Nothing Then
                    re.CacheSize = 200
                End If
                If Err.Description <> "" Then
                    WriteDebugLog(False, "<font color=red><b>An error occured executing the procedure: " & query & ".<br>Description: " & Err.Description & "</b></font>", "")
                End If
            End If
        End SyncLock
        Return re
        Exit Function
L0:
        WriteDebugLog(True, "<font color=red><b>An error occured executing the following SQL." & query & ".<br>Description: " & Err.Description & "</b></font>", "")
        Resume Next

    End Function

    ''' <summary>
    ''' Draws GUIDs until the lookup procedure for strType finds no existing row, then returns that
    ''' GUID. A Nothing recordset from a failed query also ends the loop, so that GUID is returned
    ''' without having been checked. An unrecognized strType returns the first GUID with no lookup
    ''' at all.
    ''' </summary>
    Public Function CreateUniqueGUID(ByRef session As Session, ByRef strType As String) As String
        Dim valid As Boolean
        Dim newguid As String
        Dim rec As New ADODB.Recordset

        valid = True
        newguid = CreateGUID()

        Select Case strType
            Case "BULLETIN"
                ' Each lookup passes the candidate and a search-field name to that type's get
                ' procedure. Any returned row means the GUID is taken, and a new one is drawn.
                Do While valid
                    rec = SQLCommand(session, "spPDK_GetBulletins @GUID='" & newguid & "', @SearchField='DraroRo_UID'")
                    If Not rec Is Nothing Then
                        If rec.EOF Then
                            valid = False
                        Else
                            newguid = CreateGUID()
                        End If
                    Else
                        valid = False
                    End If
                Loop
            Case "FILEITEM"
                ' File items use TrimGuid's form for the first value and for every redraw, so the
                ' lookup and the result share one format.
                newguid = TrimGuid(newguid)
                Do While valid
                    rec = SQLCommand(session, "spPDK_GetPkgModules @ModuleID='" & newguid & "', @SearchField='ModuleExists'")
                    If Not rec Is Nothing Then
                        If rec.EOF Then
                            valid = False
                        Else
                            newguid = CreateGUID()
                            newguid = TrimGuid(newguid)
                        End If
                    Else
                        valid = False
                    End If
                Loop
            Case "PACKAGE"
                Do While valid
                    rec = SQLCommand(session, "spPDK_GetUpPackages @GUID='" & newguid & "', @SearchField='PackageID'")
                    If Not rec Is Nothing Then
                        If rec.EOF Then
                            valid = False
                        Else
                            newguid = CreateGUID()
                        End If
                    Else
                        valid = False
                    End If
                Loop
            Case "REPORT"
                Do While valid
                    rec = SQLCommand(session, "spPDK_GetReports @GUID='" & newguid & "', @SearchField='DraroRo_UID'")
                    If Not rec Is Nothing Then
                        If rec.EOF Then
                            valid = False
                        Else
                            newguid = CreateGUID()
                        End If
                    Else
                        valid = False
                    End If
                Loop
            Case "SIGNATURE"
                Do While valid
                    rec = SQLCommand(session, "spPDK_GetComponent @GUID='" & newguid & "', @SearchField='DraroRoComponent_UID'")
                    If Not rec Is Nothing Then
                        If rec.EOF Then
                            valid = False
                        Else
                            newguid = CreateGUID()
                        End If
                    Else
                        valid = False
                    End If
                Loop
        End Select
        CreateUniqueGUID = newguid
        rec = Nothing
    End Function

    ''' <summary>
    ''' Upper-case 36-character form with hyphens, laid out as XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX.
    ''' </summary>
    Public Function CreateGUID() As String
        Return Guid.NewGuid().ToString().ToUpper()
    End Function

    ''' <summary>
    ''' Runs a command line with a hidden window and blocks until the process exits. A nonzero exit
    ''' code throws, and the message quotes the executable part of the line.
    ''' </summary>
    Public Sub Launch(ByRef CmdLine As String)
        'the commandline should be formatted as this
        '"EXE_PATH" ARGS
        'aka - quote the path containing no spaces followed by a space and then the arguments
        'this is necessary because the OS will prefer to use CorrectPath as the exe path
        'rather than actually figuring out the correct exe path
        Dim i As Integer = CmdLine.IndexOf("" & Chr(34) & " ")
        Dim p As New Process()
        p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden

        ' i is the index of the first quote followed by a space. For "\"C:\t\x.exe\" -a b", i =
        ' 12, FileName = "C:\t\x.exe" without its quotes, and Arguments = "-a b". If there is no
        ' such pair, i = -1, FileName is empty and Start fails.
        p.StartInfo.FileName = CmdLine.Substring(0, i + 1).Trim(Chr(34))
        p.StartInfo.Arguments = CmdLine.Substring(i + 2)
        p.Start()
        p.WaitForExit()
        If p.ExitCode <> 0 Then Throw New Exception("Failed launching process: " & CmdLine.Substring(0, i + 1) & "  Errorcode: " & p.ExitCode)
    End Sub

    ''' <summary>
    ''' Returns 0 unless GetVersion's result is positive; in that case ModuleListNT.IsLoadedNT gives
    ''' the answer. Errors are skipped under Resume Next, which leaves the value set last.
    ''' </summary>
    Public Function IsLoaded(ByRef EXEName As String) As Integer
        On Error Resume Next

        Dim IsWinNT As Integer
        Dim Ret As Integer

        IsLoaded = 0
        IsWinNT = GetVersion()
        If IsWinNT > 0 Then
            'If the OS is WinNT, the high order bit will not be set.
            IsLoaded = ModuleListNT.IsLoadedNT(EXEName)
        End If
    End Function

    ''' <summary>
    ''' Returns 1 for any non-NT platform and for NT versions other than major 3 or 4. Returns 0 for
    ''' NT major 3 or 4, and -1 when GetVersionExA fails or raises an error. GetProcessCount picks
    ''' its enumeration method from this value.
    ''' </summary>
    Private Function IsWinNT() As Single

        On Error GoTo L0
        Dim typOSInfo As OSVERSIONINFO
        Dim rc As Integer

        'Used for error: "can't find initiator" detection
        'note, errors only occur on non-win NT systems
        Err.Clear()

        ' The size field must hold the structure's own length before the call; Len counts the
        ' 128-character fixed array in it.
        typOSInfo.dwOSVersionInfoSize = Len(typOSInfo)
        rc = GetVersionEx(typOSInfo)
        If rc Then
            If typOSInfo.dwPlatformId = VER_PLATFORM_WIN32_NT Then
                If typOSInfo.dwMajorVersion = 3 Or typOSInfo.dwMajorVersion = 4 Then
                    IsWinNT = 0
                Else
                    IsWinNT = 1
                End If
            Else
                IsWinNT = 1
            End If
        Else
            IsWinNT = -1
        End If
        Exit Function
L0:
        Err.Clear()
        IsWinNT = -1
    End Function

    Public Function GetProcessCount(ByVal MyName As String) As Short

        '***************************************************************************************************
        ' function     : GetProcessCounst
        '
        ' description  : Returns the number of like processes currently running

        ' methods      : calls IsWinNT to determine OS type
        '                if NT then calls NT32, else calls 95
        '
        ' parameter(s) : the name of the the process (case insensitive)
        '
        ' notes        : this function replaces AppNT and App95
        '***************************************************************************************************
        On Error GoTo L0

        Dim VersionNT As Single
        Dim hwndprocess As Integer
        Dim hProcess As Integer
        Dim hProcessNext As Integer
        Dim lProcessID As Integer
        Dim i As Integer
        Dim cb As Integer
        Dim cbNeeded As Integer
        Dim numProcesses As Integer
        Dim uProcess As PROCESSENTRY32
        Dim buf1() As Integer
        Dim buf2(200) As Integer
        Dim Name As String
        Dim OK As Integer
        Dim retval As Integer
        Dim ModuleName As String
        Dim sz As Integer
        Dim length As Integer
        Dim index As Short
        Dim where As Short

        GetProcessCount = 0
        'Used for error: "can't find initiator" detection
        'note, errors only occur on non-win NT systems
        Err.Clear()

        VersionNT = IsWinNT()
        ' A value of 1 walks a toolhelp snapshot and counts names that end with MyName. A value of
        ' 0 enumerates process IDs and counts exact module-name matches. The value -1 leaves the
        ' count at 0.
        If VersionNT = 1 Then
            'Set the initial size of the Process Information structure.
            uProcess.dwSize = Len(uProcess)

            '*** Create Process snapshot
            OK = CreateToolhelpSnapshot(TH32CS_SNAPPROCESS, 0)

            ' Get first process identified in snapshot
            retval = ProcessFirst(OK, uProcess)

            Do Until (retval = 0)
                ' Check if we found our process
                index = InStr(1, uProcess.szexeFile, Chr(0))
                Name = LCase$(Left$(uProcess.szexeFile, index - 1))

                If Right$(Name, Len(MyName)) = LCase(MyName) Then
                    GetProcessCount = GetProcessCount + 1
                End If

                ' Get next process identified in snapshot
                retval = ProcessNext(OK, uProcess)
            Loop

            ' The snapshot handle is closed once the walk has ended.
            CloseHandle(OK)

        ElseIf VersionNT = 0 Then
            ' The buffer doubles until it is larger than the byte count EnumProcesses reports,
            ' which shows every ID fitted. With 40 processes (160 bytes), cb of 16, 32, 64 and 128
            ' each come back full; at 256 the reported 160 is smaller, the loop stops, and
            ' numProcesses is 40. ReDim to cb/4 with the call starting at element 1 gives exactly
            ' cb/4 slots.
            cb = 8
            cbNeeded = 96

            Do While cb <= cbNeeded
                cb = cb * 2
                ReDim buf1(cb / 4)
                retval = EnumProcesses(buf1(1), cb, cbNeeded)
            Loop
            numProcesses = cbNeeded / 4
            For i = 1 To numProcesses
                ' Processes that cannot be opened with the requested rights are skipped.
                ' CloseHandle is called for every ID whether or not the open succeeded.
                hwndprocess = OpenProcess((&H400 Or &H10), 0, buf1(i))
                If hwndprocess <> 0 Then
                    ' Only the first module handle, the process's main executable, is used for the
                    ' name.
                    retval = EnumProcessModules(hwndprocess, buf2(1), 200, sz)
                    If retval <> 0 Then
                        ModuleName = Space$(MAX_PATH)
                        length = 500
                        retval = GetModuleFileNameExA(hwndprocess, buf2(1), ModuleName, length)
                        ModuleName = Left$(ModuleName, retval)
                        where = Len(ModuleName)
                        ' Walks back from the end to the last backslash and keeps what follows it.
                        ' For C:\a\x.exe, 10 characters with the last backslash at 5, the loop
                        ' stops at where = 5 and keeps the last 5 characters, x.exe, lower-cased.
                        Do While where
                            where = where - 1
                            index = InStr(CInt(where), ModuleName, "\", 1)
                            If index <> 0 Then
                                ModuleName = LCase(Right$(ModuleName, Len(ModuleName) - where))
                                Exit Do
                            End If
                        Loop
                        ' This path needs an exact name match, ignoring case, unlike the suffix
                        ' match used in the snapshot walk.
                        If LCase(MyName) = ModuleName Then
                            GetProcessCount = GetProcessCount + 1
                        End If
                    End If
                End If
                Call CloseHandle(hwndprocess)
            Next
        Else
            'could not successfully determine OS type
            'might want to return -1 here, but return zero will work
        End If
        Exit Function
L0:
        Err.Clear()
        GetProcessCount = 0

    End Function

    ''' <summary>
    ''' Reads the server name from the native key, then from the 32-bit view. "localhost" is
    ''' returned only when neither key exists. If a key exists without an SQLServer value, GetValue
    ''' yields Nothing, which replaces the default.
    ''' </summary>
    Public Function GetSQLServerPath() As String
        '
        '  Get the SQL Server name.
        '
        Dim SubKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Draroro\Update Server")
        Dim SQLServerPath As String = "localhost"

        ' Try the 32-bit registry on 64-bit systems
        If SubKey Is Nothing Then
            SubKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Draroro\Update Server")
        End If

        If Not SubKey Is Nothing Then
            SQLServerPath = SubKey.GetValue("SQLServer")
            SubKey.Close()
        End If

        Return SQLServerPath
    End Function

    Public Function GetCabArcPathClient() As String
        Return Path.Combine(GetAppPathClient(), "cabarc.exe")
    End Function

    ''' <summary>
    ''' Builds the cabarc.exe path from the server's registry Path value plus the Services bin
    ''' folder. It falls back to the copy beside this application when the key is missing or that
    ''' file does not exist.
    ''' </summary>
    Public Function GetCabArcPathServer() As String
        Dim SubKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Draroro\Update Server")
        Dim ccpath As Object = Nothing

        ' Try the 32-bit registry on 64-bit systems
        If SubKey Is Nothing Then
            SubKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Draroro\Update Server")
        End If

        If Not SubKey Is Nothing Then
            ccpath = SubKey.GetValue("Path")
            ccpath = Path.Combine(ccpath, "Services", "ContentWizard", "bin", "cabarc.exe")
            SubKey.Close()
        End If

        If Not System.IO.File.Exists(ccpath) Then
            ccpath = GetCabArcPathClient()
        End If

        Return ccpath
    End Function

    Public Function Get7zipPathClient() As String
        Return Path.Combine(GetAppPathClient(), "7za.exe")
    End Function

    'NOTE - This current returns the client path if the Draroro server bin directory is not found 
    Public Function Get7zipPathServer() As String
        ' Uses the same lookup and fallback as GetCabArcPathServer, for 7za.exe.
        Dim SubKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Draroro\Update Server")
        Dim zip7Path As Object = Nothing

        ' Try the 32-bit registry on 64-bit systems
        If SubKey Is Nothing Then
            SubKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Draroro\Update Server")
        End If

        If Not SubKey Is Nothing Then
            zip7Path = SubKey.GetValue("Path")
            zip7Path = Path.Combine(zip7Path, "Services", "ContentWizard", "bin", "7za.exe")
            SubKey.Close()
        End If

        If Not System.IO.File.Exists(zip7Path) Then
            zip7Path = Get7zipPathClient()
        End If

        Return zip7Path
    End Function

    ''' <summary>
    ''' The Static variable caches the application folder after the first call, always ending in a
    ''' directory separator, so the client tool paths can combine file names onto it.
    ''' </summary>
    Public Function GetAppPathClient() As String
        Static AppPath As Object = Nothing

        If AppPath Is Nothing Then
            AppPath = My.Application.Info.DirectoryPath

            If Microsoft.VisualBasic.Right(AppPath, 1) <> Path.DirectorySeparatorChar Then
                AppPath = AppPath & Path.DirectorySeparatorChar
            End If
        End If

        Return AppPath
    End Function

    'notes - this should convert http links to a complient local filename
    Public Function FixFilename(ByRef Filname As String) As Object
        Dim bits() As String
        Dim bit As Object
        bits = Split(Filname, ":")
        Filname = ""
        For Each bit In bits
            Filname = Filname + bit
        Next bit

        bits = Split(Filname, "/")
        Filname = ""
        For Each bit In bits
            Filname = Filname + bit
        Next bit

        bits = Split(Filname, "\")
        Filname = ""
        For Each bit In bits
            Filname = Filname + bit
        Next bit

        bits = Split(Filname, "*")
        Filname = ""
        For Each bit In bits
            Filname = Filname + bit
        Next bit

        bits = Split(Filname, "?")
        Filname = ""
        For Each bit In bits
            Filname = Filname + bit
        Next bit

        bits = Split(Filname, Chr(34))
        Filname = ""
        For Each bit In bits
            Filname = Filname + bit
        Next bit

        bits = Split(Filname, "<")
        Filname = ""
        For Each bit In bits
            Filname = Filname + bit
        Next bit

        bits = Split(Filname, ">")
        Filname = ""
        For Each bit In bits
            Filname = Filname + bit
        Next bit

        bits = Split(Filname, "|")
        Filname = ""
        For Each bit In bits
            Filname = Filname + bit
        Next bit

        FixFilename = Filname
    End Function

    ''' <summary>
    ''' Returns "" for an empty title, for an empty or non-positive id, or for an id Convert.ToInt32
    ''' cannot parse (that exception is caught and logged). The title loses the same nine characters
    ''' as the one-argument overload, but here the caller's title is left unchanged.
    ''' </summary>
    Public Function FixFilename(ByRef PatchTitle As String, ByRef PatchId As String, ByRef DuplicatesExist As Boolean) As String
        Dim bits() As String
        Dim bit As Object
        Dim strReturn As String = String.Empty
        Dim strWipList As New List(Of String)
        Dim uid As Integer = 0

        Try
            If String.IsNullOrEmpty(PatchTitle) Then
                WriteDebugLog(False, "Module1.FixFilename() - Invalid patch title specified.", "")
                Return "" 'shouldn't happen but just in case
            End If

            If String.IsNullOrEmpty(PatchId) Then
                WriteDebugLog(False, "Module1.FixFilename() - Invalid patch id specified.", "")
                Return "" 'shouldn't happen but just in case
            End If

            uid = Convert.ToInt32(PatchId)
            If uid <= 0 Then
                WriteDebugLog(False, "Module1.FixFilename() - Invalid patch id specified.", "")
                Return "" 'shouldn't happen but just in case
            End If

            strWipList.Add(":")
            strWipList.Add("/")
            strWipList.Add("\")
            strWipList.Add("*")
            strWipList.Add("?")
            strWipList.Add(Chr(34))
            strWipList.Add("<")
            strWipList.Add(">")
            strWipList.Add("|")

            Dim tempTitle As String = PatchTitle

            For Each strWip In strWipList
                bits = Split(tempTitle, strWip)
                strReturn = String.Empty

                For Each bit In bits
                    strReturn += bit
                Next bit

                tempTitle = strReturn
            Next strWip

            strReturn = tempTitle

            If DuplicatesExist Then
                ' The suffix is a hyphen plus the id in upper-case hex, so id 300 gives "-12C".
                ' With this suffix the result is held to 120 characters; without duplicates no
                ' length limit applies.
                Dim uniqueEnd As String = "-" + uid.ToString("X").ToUpper()
                Dim strLen As Integer = strReturn.Length
                If strLen + uniqueEnd.Length > 120 Then
                    Dim addBack As String = String.Empty
                    ' A trailing "(KB..." part from its last occurrence is kept and the middle of
                    ' the title is cut instead. For example, a 130-character title ending in
                    ' "(KB123456)" with id 255 keeps its first 107 characters, then adds
                    ' "(KB123456)" and "-FF", for 120 in total. A part too long to fit is cut like the
                    ' rest of the title.
                    Dim beginKBPos As Integer = strReturn.LastIndexOf("(KB")
                    Dim trimCount As Integer = 0
                    If (beginKBPos > -1) AndAlso strReturn.Length - beginKBPos + uniqueEnd.Length <= 120 Then
                        addBack = strReturn.Substring(beginKBPos)
                    End If
                    strLen = uniqueEnd.Length + addBack.Length
                    strReturn = strReturn.Substring(0, (120 - strLen)) + addBack

                End If
                strReturn += uniqueEnd
            End If

            Return strReturn

        Catch ex As Exception
            WriteDebugLog(False, "Module1.FixFilename() - An exception has occurred mangeling a duplicate patch title." & vbCrLf & "Message: " & ex.Message & vbCrLf & "Trace: " & ex.StackTrace, "")
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Returns the text after a flag, up to the next " -", with one pair of double quotes and then
    ''' one pair of single quotes stripped. For -p in "-i -u admin -p 'x y'", the match is at index
    ''' 12, the value starts as 'x y', and x y is returned. The match ignores case but the value
    ''' keeps its own case. A missing flag returns "", and a value containing " -" is cut at that
    ''' point.
    ''' </summary>
    Public Function ExtractParameter(ByVal param As String, ByVal commandString As String) As String
        Dim result As String = ""
        ' The flag is matched with the separator after it, so "-p" does not match "-plf".
        Dim paramPos As Integer = commandString.ToUpper().IndexOf(param.ToUpper() & " ")

        If paramPos <> -1 Then
            Dim nextParamPos As Integer
            Dim value As String = commandString.Substring(param.Count() + paramPos + 1)

            nextParamPos = value.IndexOf(" -")
            If nextParamPos <> -1 Then
                value = value.Substring(0, nextParamPos)
            End If

            If value.StartsWith("""") Then
                value = value.Substring(1)
            End If
            If value.EndsWith("""") Then
                value = value.Substring(0, value.Count() - 1)
            End If
            If value.StartsWith("'") Then
                value = value.Substring(1)
            End If
            If value.EndsWith("'") Then
                value = value.Substring(0, value.Count() - 1)
            End If

            result = value
        End If

        Return result
    End Function

    ''' <summary>
    ''' Acts only when a standalone -i switch is present, matched without regard to case and bounded
    ''' by whitespace or the end of the line. -u, -p and -s give the user, password and server, -plf
    ''' gives a |-separated file list, and -l chooses logging. Import-only mode needs -i plus at
    ''' least one file; either import mode copies the values into the globals and fills
    ''' colImportFiles.
    ''' </summary>
    Public Sub ParseCommand(ByRef session As Session, ByVal CommandString As String)
        Dim FilesToImport As Collection
        Dim ImportOnlyRes As Short
        Dim iurls, ifile, iunsigned As Short
        Dim importMatch As Match
        Dim theFile, dirbuf, prections, prefile, regline, notused, newreg, oldreg As String
        theFile = Nothing
        prections = Nothing
        prefile = Nothing
        dirbuf = Nothing
        regline = Nothing

        FilesToImport = New Collection

        importMatch = Regex.Match(CommandString, "[ \t]*(?<ImportModeFlag>-i)(?:[ \t]|$)", RegexOptions.IgnoreCase)
        If importMatch.Success Then
            'we are in a form requested import mode
            ImportOnlyRes = 1
            prefile = ExtractParameter("-u", CommandString)
            prections = ExtractParameter("-p", CommandString)
            theFile = ExtractParameter("-s", CommandString)

            iurls = InStr(1, CommandString, "-plf")
            If iurls > 0 Then
                dirbuf = ExtractTextFromQuotes(CommandString, iurls)
                'Assume the format is -plf “package1|package2|package3….”
                FilesToImport = SplitStringToCol(dirbuf, "|")
            End If

            ' Check for the old format
            ifile = InStr(1, CommandString, "-f")
            ' -f takes the quoted path of a file whose lines become the import list. It runs after
            ' -plf, so it replaces a list read from -plf when both appear.
            If ifile > 0 Then
                dirbuf = ExtractTextFromQuotes(CommandString, ifile)
                FilesToImport = ReadFileLineToColl(dirbuf, True)
            End If

            ' New: Check for logging
            iunsigned = InStr(1, CommandString, "-l")
            ' From PackageLifeCycleManager upward, -l turns on full logging and uses the quoted
            ' folder as LogDir only if that folder exists. Lower accounts take the quoted text as
            ' a basic log file and turn basic logging on only when that text is not empty.
            If iunsigned > 0 Then ' Import does not depend on log so no else anymore.
                ' And below we check the current account to see if pro's input is allowed.
                ' Also note that the virtual registry will not set -l even though PL-Console will set log dir.
                If session.AccountType >= AccountTypes.PackageLifeCycleManager Then
                    Opt.Logging = 1
                    notused = ExtractTextFromQuotes(CommandString, iunsigned)
                    If notused = "" Then
                        ' Use the default logging location set by ReadIniFile
                    Else
                        If FolderExists(notused) Then Opt.LogDir = notused
                    End If
                Else
                    ' In case there is an older style -l in the registry.  But we overwrite with a simple string.
                    Opt.BasicLogFile = ExtractTextFromQuotes(CommandString, iunsigned)
                    If Opt.BasicLogFile <> "" Then Opt.BasicLog = True
                End If
            Else
                ' Without -l, logging is switched off, but only in import mode; outside -i the
                ' logging options are left untouched.
                Opt.Logging = 0
            End If

        End If

        ImportOnly = IIf(ImportOnlyRes > 0 And FilesToImport.Count > 0, True, False)

        UnattendedImport = False
        ' All of -u, -s and -p must have produced non-empty text; ExtractParameter returns "" for
        ' an absent switch.
        If Not String.IsNullOrEmpty(prefile) And Not String.IsNullOrEmpty(theFile) Then
            If theFile <> "" And prections <> "" Then
                UnattendedImport = True
            End If
        End If

        If UnattendedImport Or ImportOnly Then
            gServerName = theFile
            gServerPass = prections
            gUserName = prefile


            colImportFiles = New List(Of String)
            For Each strFile As String In FilesToImport
                colImportFiles.Add(strFile)
            Next
        End If

        FilesToImport.Clear()
        FilesToImport = Nothing

    End Sub

    ''' <summary>
    ''' Returns the per-user application data folder with a trailing separator, creating it if it is
    ''' missing. When the path contains the searched folder name followed by a separator, it is cut
    ''' 14 characters past the match, the length of that name, which drops any folders below it. If
    ''' creation fails, an error box is shown, the failure is logged and String.Empty is returned.
    ''' </summary>
    Public Function GetClientOptionsPath() As String
        Dim userPath As String = String.Empty
        Dim index As Integer = -1
        Dim userPrefPath As String = String.Empty

        userPath = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData

        index = userPath.IndexOf("Content Wizard" & System.IO.Path.DirectorySeparatorChar)
        If (index > -1) Then
            userPrefPath = userPath.Substring(0, index + 14)
        Else
            userPrefPath = userPath
        End If

        Try
            If Directory.Exists(userPrefPath) = False Then Directory.CreateDirectory(userPrefPath)
        Catch ex As Exception
            Dim errorMsg As String = String.Empty
            errorMsg = "GetClientOptionsPath() - An exception has occurred attempting to create the user options folder: " & userPrefPath
            MessageBox.Show(errorMsg, APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
            WriteDebugLog(False, "GetClientOptionsPath() - An exception has occurred attempting to create the user options folder: " & userPrefPath & " - Description: " & ex.Message & ".  Stack: " & ex.StackTrace, "")
            Return String.Empty
        End Try

        userPrefPath = userPrefPath & System.IO.Path.DirectorySeparatorChar

        Return userPrefPath
    End Function

    ''' <summary>
    ''' Returns the same value as GetAppPathServer, the LCW-Work folder path.
    ''' </summary>
    Public Function GetWorkPath() As String
        Dim uppath As String = Nothing
        uppath = GetAppPathServer()
        Return uppath
    End Function

    ''' <summary>
    ''' The result is whatever WinTrust.VerifyEmbeddedSignature reports for the file; the initial
    ''' True is always overwritten.
    ''' </summary>
    Public Function VerifyCabSignature(cabFile As String) As Boolean
        Dim result As Boolean = True
        result = WinTrust.VerifyEmbeddedSignature(cabFile)
        Return result
    End Function

    ''' <summary>
    ''' Finds a writable storage folder and returns it with a trailing slash, or "" when none works.
    ''' Candidates are tried in order: the registry Storage value turned into an administrative
    ''' share on the core server, the same value as a local path, Opt.PLStorage, and finally a
    ''' folder typed in by the user. Each counts only if a test file PDKTest.tmp can be created
    ''' there, and that file is then deleted.
    ''' </summary>
    Public Function ReadStorageDir(ByRef session As Session) As String
        Dim vStorDir As String = ""

        Dim Rval As Short
        Dim tmp As String
        Dim sDirOK As String = ""
        Dim slocalOK As String = ""
        Dim tDirOK As String = False

        Dim corereg As RegistryKey, isapi As RegistryKey, storagereg As RegistryKey, remReg As RegistryKey

        If Opt.UseTrusted = True Then
            ' Registry.GetValue returns Nothing when the key is missing, and the given default,
            ' here the core server name, when only the value is missing. With trusted mode the
            ' remote registry is read only if both local views gave nothing.
            vStorDir = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Draroro.com\Update\ISAPI", "Storage", session.coreServer)

            ' Try the 32-bit registry on 64-bit systems
            If String.IsNullOrEmpty(vStorDir) Then
                vStorDir = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Draroro.com\Update\ISAPI", "Storage", session.coreServer)
            End If

            If String.IsNullOrEmpty(vStorDir) Then
                corereg = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, session.coreServer)

                If corereg IsNot Nothing Then
                    isapi = corereg.OpenSubKey("SOFTWARE\Draroro.com\Update\ISAPI", False)
                    If isapi IsNot Nothing Then
                        vStorDir = isapi.GetValue("Storage")
                        isapi.Close()
                    End If
                    corereg.Close()
                End If
            End If
        Else
            remReg = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, session.coreServer)

            If remReg IsNot Nothing Then
                storagereg = remReg.OpenSubKey("SOFTWARE\Draroro.com\Update\ISAPI", False)
                If storagereg IsNot Nothing Then
                    vStorDir = storagereg.GetValue("Storage")
                    storagereg.Close()
                End If
                remReg.Close()
            End If
        End If

        ' The local form is saved before the drive colon is rewritten, so it keeps the path as it
        ' reads on the server.
        slocalOK = AddSlash(vStorDir)

        ' A drive path becomes a share path: D:\Store becomes D$\Store, and on core server SRV
        ' that becomes \\SRV\D$\Store plus the slash from AddSlash. Without a colon, "$" is simply
        ' put in front of the whole value.
        Rval = InStr(1, vStorDir, ":")
        If Rval <> 0 Then
            vStorDir = Left(vStorDir, Rval - 1) + "$" + Right(vStorDir, Len(vStorDir) - Rval)
        Else
            vStorDir = Left(vStorDir, Rval) + "$" + Right(vStorDir, Len(vStorDir) - Rval)
        End If

        vStorDir = "\\" + session.coreServer + "\" + vStorDir

        vStorDir = AddSlash(vStorDir)

        If vStorDir <> "" Then
            If FolderExists(vStorDir) = True Then
                'check to see if we can write to that folder
                CreateTextFile(vStorDir, "PDKTest.tmp", "")
                If FileExists(vStorDir + "PDKTest.tmp") Then
                    WriteDebugLog(False, "Storage Directory Test Succeeded", "")
                    DeleteFile(vStorDir + "PDKTest.tmp")
                    sDirOK = vStorDir
                    tDirOK = True
                End If
            End If
            If tDirOK = False Then
                If FolderExists(slocalOK) = True Then
                    'check to see if we can write to that folder
                    CreateTextFile(slocalOK, "PDKTest.tmp", "")
                    If FileExists(slocalOK + "PDKTest.tmp") Then
                        WriteDebugLog(False, "Local Storage Directory Test Succeeded", "")
                        DeleteFile(slocalOK + "PDKTest.tmp")
                        sDirOK = slocalOK
                        tDirOK = True
                    End If
                End If
            End If
            If tDirOK = False Then
                If Opt.PLStorage <> "" Then
                    tmp = AddSlash(Opt.PLStorage)
                    If FolderExists(tmp) Then
                        'check to see if we can write to that folder
                        CreateTextFile(tmp, "PDKTest.tmp", "")
                        If FileExists(tmp + "PDKTest.tmp") Then
                            WriteDebugLog(False, "Options Storage Directory Test Succeeded", "")
                            DeleteFile(tmp + "PDKTest.tmp")
                            sDirOK = tmp
                            tDirOK = True
                        End If
                    End If
                End If
            End If
        End If
        ' The user is asked only when every automatic candidate has failed. An entry that fails
        ' the same write test also leaves the result empty.
        If tDirOK = False Then
            WriteDebugLog(False, "<font color=red><b>The storage directory was not found. Trying manual.</b></font>", "")
            vStorDir = InputBox("Unable to read the storage directory. Please enter it manually.", APP_TITLE)
            tmp = AddSlash(vStorDir)
            If tmp <> "" Then
                If FolderExists(tmp) = True Then
                    'check to see if we can write to that folder
                    CreateTextFile(tmp, "PDKTest.tmp", "")
                    If FileExists(tmp + "PDKTest.tmp") Then
                        WriteDebugLog(False, "Manual Storage Directory Test Succeeded", "")
                        DeleteFile(tmp + "PDKTest.tmp")
                        sDirOK = tmp
                        tDirOK = True
                    End If
                End If
            End If
        End If

        Return sDirOK
    End Function

    ''' <summary>
    ''' The Static value is overwritten on every call, so the path is recomputed each time. It is
    ''' the registry Path value (native key, then the 32-bit view), or else the application folder
    ''' with a trailing separator, always followed by the LCW-Work subfolder with its own trailing
    ''' separator.
    ''' </summary>
    Public Function GetAppPathServer() As String
        Static AppPath As String = ""
        Dim subKeyName As String = ""
        Dim wowSubKeyName As String = ""

        subKeyName = "HKEY_LOCAL_MACHINE\SOFTWARE\Draroro\Update Server"
        wowSubKeyName = "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Draroro\Update Server"

        AppPath = Registry.GetValue(subKeyName, "Path", "")

        ' Try the 32-bit registry on 64-bit systems
        If String.IsNullOrEmpty(AppPath) Then

            AppPath = Registry.GetValue(wowSubKeyName, "Path", "")

            If String.IsNullOrEmpty(AppPath) Then
                AppPath = My.Application.Info.DirectoryPath

                If Microsoft.VisualBasic.Right(AppPath, 1) <> Path.DirectorySeparatorChar Then
                    AppPath = AppPath & Path.DirectorySeparatorChar
                End If
            End If
        End If

        If Not String.IsNullOrEmpty(AppPath) Then
            AppPath = Path.Combine(AppPath, "LCW-Work" & Path.DirectorySeparatorChar)
        End If

        Return AppPath
    End Function

    ''' <summary>
    ''' Joins filename onto the content folder under the work path, creating that folder first if
    ''' needed. The file itself is neither created nor checked.
    ''' </summary>
    Public Function GetUploadPath(filename As String) As String
        Dim uppath As String = Path.Combine(GetAppPathServer(), "content")
        If Not FolderExists(uppath) Then
            Directory.CreateDirectory(uppath)
        End If

        GetUploadPath = Path.Combine(uppath, filename)
        Return GetUploadPath
    End Function

End Module
