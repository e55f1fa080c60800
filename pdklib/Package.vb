' Keeps one deployable package's metadata, OS list, locations, file items and its pre, post and
' command scripts, and moves them between the database, through stored procedures run by
' SQLCommand, and a line-per-field export file. LoadPackage and Import both call
' Class_Initialize_Renamed first to reset collections and defaults, then fill fields from rows or
' file lines. SavePackage writes the header row, reads it back, and only then replaces the text,
' OS, location, file item and script rows. Export and Import depend on the same fixed line order,
' so a change to one must be made in the other.
Option Strict Off
Option Explicit On

Imports ADODB

Public Class Package
    Private gPKGID As Integer
    Private mvarPackageName As String
    Private mvarGUID As String
    ''' <summary>
    ''' Holds the package's previous GUID after SavePackage gives it a new one, for example when
    ''' saving a copy.
    ''' </summary>
    Private mvarCopyGUID As String
    Private mvarAccountGUID As String
    ''' <summary>
    ''' Records the account ID as it stood before SavePackage may move the package to another
    ''' account.
    ''' </summary>
    Private mvarCopyAccountGUID As String
    Private mvarDescription As String
    Private mvarTitle As String
    Private mvarStatus As Boolean
    ''' <summary>
    ''' OS type names. SavePackage maps each one to an ID with GetPkgOSID, and LoadPackage maps IDs
    ''' back to names with GetOSType.
    ''' </summary>
    Private mvarOSTypes As List(Of String)
    Private mvarBackupDir As String
    Private mvarSourceLocation As String
    ''' <summary>
    ''' Set through the Patch property, LoadPackage and Import, and cleared by
    ''' Class_Terminate_Renamed.
    ''' </summary>
    Private mvarBulletin As Patch
    Private mvarFileItems As FileItems
    Private mvarPreScript As Script
    Private mvarPostScript As Script
    Private mvarCommandScript As Script
    Private mvarCreatedBy As String
    Private mvarCreatedDate As Date
    Private mvarLastModifiedBy As String
    Private mvarLastModifiedDate As Date
    Private mvarVersion As Integer
    ''' <summary>
    ''' LoadPackage sets this True at the start and clears it as soon as any module row or script
    ''' row is found for the package.
    ''' </summary>
    Private mvarNotCached As Boolean
    Private mvarHyperlink As String
    Private mvarLicense As String
    ''' <summary>
    ''' Decides in SavePackage whether the version is bumped and which modified-by values are sent.
    ''' A save that runs to completion resets it to False.
    ''' </summary>
    Private mvarChanged As Boolean
    ''' <summary>
    ''' LoadPackage and Import zero both counts and add one per file item, choosing by the item's
    ''' Directory flag.
    ''' </summary>
    Private mvarFolderCount As Integer
    Private mvarFileCount As Integer
    Private mvarReadOnly As Boolean

    Public Property CommandScript As Script
        Get
            Return mvarCommandScript
        End Get
        Set(ByVal value As Script)
            mvarCommandScript = value
        End Set
    End Property
    Public Property PostScript As Script
        Get
            Return mvarPostScript
        End Get
        Set(ByVal value As Script)
            mvarPostScript = value
        End Set
    End Property
    Public Property PreScript As Script
        Get
            Return mvarPreScript
        End Get
        Set(ByVal value As Script)
            mvarPreScript = value
        End Set
    End Property
    Public Property GUID As String
        Get
            Return mvarGUID
        End Get
        Set(ByVal value As String)
            mvarGUID = value
        End Set
    End Property
    Public Property CopyGUID As String
        Get
            Return mvarCopyGUID
        End Get
        Set(ByVal value As String)
            mvarCopyGUID = value
        End Set
    End Property
    Public Property CopyAccountGUID As String
        Get
            Return mvarCopyAccountGUID
        End Get
        Set(ByVal value As String)
            mvarCopyAccountGUID = value
        End Set
    End Property
    Public Property AccountGUID As String
        Get
            Return mvarAccountGUID
        End Get
        Set(ByVal value As String)
            mvarAccountGUID = value
        End Set
    End Property
    Public Property Name As String
        Get
            Return mvarPackageName
        End Get
        Set(ByVal value As String)
            mvarPackageName = value
        End Set
    End Property
    Public Property Description As String
        Get
            Return mvarDescription
        End Get
        Set(ByVal value As String)
            mvarDescription = value
        End Set
    End Property
    ''' <summary>
    ''' Write-only: the stored Patch is never read back through this class's public surface.
    ''' </summary>
    Public WriteOnly Property Patch As Patch
        Set(ByVal value As Patch)
            mvarBulletin = value
        End Set
    End Property
    Public Property Title As String
        Get
            Return mvarTitle
        End Get
        Set(ByVal value As String)
            mvarTitle = value
        End Set
    End Property
    Public Property BackupDir As String
        Get
            Return mvarBackupDir
        End Get
        Set(ByVal value As String)
            mvarBackupDir = value
        End Set
    End Property
    Public Property SourceLocation As String
        Get
            Return mvarSourceLocation
        End Get
        Set(ByVal value As String)
            ' A null or empty value is replaced by the default source token, so a set never leaves
            ' the field empty.
            If Not String.IsNullOrEmpty(value) Then
                mvarSourceLocation = value
            Else
                mvarSourceLocation = "%GHS%"
            End If
        End Set
    End Property
    Public Property Changed As Boolean
        Get
            Return mvarChanged
        End Get
        Set(ByVal value As Boolean)
            mvarChanged = value
        End Set
    End Property
    ''' <summary>
    ''' Sent to and read from the ReadOnly column only when not running as IsPLHost.
    ''' </summary>
    Public Property ReadOnly_Renamed As Boolean
        Get
            Return mvarReadOnly
        End Get
        Set(ByVal value As Boolean)
            mvarReadOnly = value
        End Set
    End Property
    Public Property Status As Boolean
        Get
            Return mvarStatus
        End Get
        Set(ByVal value As Boolean)
            mvarStatus = value
        End Set
    End Property
    Public Property NotCached As Boolean
        Get
            Return mvarNotCached
        End Get
        Set(ByVal value As Boolean)
            mvarNotCached = value
        End Set
    End Property
    Public Property Version As Integer
        Get
            Return mvarVersion
        End Get
        Set(ByVal value As Integer)
            mvarVersion = value
        End Set
    End Property
    Public Property OSTypes As List(Of String)
        Get
            ' Returns the live list, so changes a caller makes to it decide which OS rows
            ' SavePackage keeps.
            Return mvarOSTypes
        End Get
        Set(ByVal value As List(Of String))
            mvarOSTypes = value
        End Set
    End Property
    Public Property FileItems As FileItems
        Get
            Return mvarFileItems
        End Get
        Set(ByVal value As FileItems)
            mvarFileItems = value
        End Set
    End Property
    Public Property CreatedDate As Date
        Get
            Return mvarCreatedDate
        End Get
        Set(ByVal value As Date)
            mvarCreatedDate = value
        End Set
    End Property
    Public Property CreatedBy As String
        Get
            Return mvarCreatedBy
        End Get
        Set(ByVal value As String)
            mvarCreatedBy = value
        End Set
    End Property
    Public Property LastModifiedDate As Date
        Get
            Return mvarLastModifiedDate
        End Get
        Set(ByVal value As Date)
            mvarLastModifiedDate = value
        End Set
    End Property
    Public Property LastModifiedBy As String
        Get
            Return mvarLastModifiedBy
        End Get
        Set(ByVal value As String)
            mvarLastModifiedBy = value
        End Set
    End Property
    Public Property License As String
        Get
            Return mvarLicense
        End Get
        Set(ByVal value As String)
            mvarLicense = value
        End Set
    End Property
    Public Property Hyperlink As String
        Get
            Return mvarHyperlink
        End Get
        Set(ByVal value As String)
            mvarHyperlink = value
        End Set
    End Property
    Public Property FolderCount As Integer
        Get
            Return mvarFolderCount
        End Get
        Set(ByVal value As Integer)
            mvarFolderCount = value
        End Set
    End Property
    Public Property FileCount As Integer
        Get
            Return mvarFileCount
        End Get
        Set(ByVal value As Integer)
            mvarFileCount = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the header row can be read back after the update. Any error jumps to
    ''' LocalError, which records a message on the session and leaves the result False. Changed is
    ''' reset only on the normal path.
    ''' </summary>
    Public Function SavePackage(ByRef session As Session, ByVal createCopy As Boolean, ByVal importMode As Boolean) As Boolean
        On Error GoTo LocalError

        Dim bSaved As Boolean
        bSaved = False

        ' The field can still be empty if it was never set through the property, for example on an
        ' instance built with New and filled by the caller.
        If String.IsNullOrEmpty(mvarSourceLocation) Then
            mvarSourceLocation = "%GHS%"
        End If

        'add entry for package
        Dim oFileItem As FileItem
        Dim oOS As Object
        Dim oOSRs As Recordset
        Dim strSQL As String
        Dim oOSIDs As Dictionary(Of String, Boolean)
        Dim oOSID As Object
        Dim sOSTypeID As String
        Dim sOSID As String
        WriteDebugLog(False, "<font color=#0074B4>Saving Package """ & mvarPackageName & """</font>", "")
        ' A package with no GUID, or one being copied, gets a fresh trimmed GUID, and the old one
        ' is kept in CopyGUID. Copying package A gives CopyGUID = A and a new GUID.
        If mvarGUID = "" Or createCopy Then
            mvarCopyGUID = mvarGUID
            mvarGUID = TrimGuid(CreateGUID())
        End If
        ' An empty account falls back to the constant all-zero ID, and the account is then
        ' remembered in CopyAccountGUID before any override below.
        If mvarAccountGUID = "" Then mvarAccountGUID = "00000000-0000-0000-0000-000000000000"
        mvarCopyAccountGUID = mvarAccountGUID
        ' Account type 5 on a PL host always saves under the constant ID. A non-import copy for
        ' account types up to 4 moves to the first account that spPDK_GetAccounts returns. If that
        ' returns no rows, the account stays as it was.
        If session.AccountType = 5 And IsPLHost Then
            mvarAccountGUID = "00000000-0000-0000-0000-000000000000"
        ElseIf Not importMode And createCopy And session.AccountType <= 4 Then
            oOSRs = SQLCommand(session, "spPDK_GetAccounts")
            If Not oOSRs Is Nothing Then
                If Not oOSRs.EOF Then
                    mvarAccountGUID = RSRead(oOSRs, "ID", 1S)
                End If
            End If
        End If

        ' The default creator is the company name from XMLParse, unless that is empty or
        ' "Unknown", in which case a fixed vendor string is used.
        If String.IsNullOrEmpty(mvarCreatedBy) Then
            If Not String.IsNullOrEmpty(XMLParse.CompanyName) AndAlso XMLParse.CompanyName <> "Unknown" Then
                mvarCreatedBy = XMLParse.CompanyName
            Else
                mvarCreatedBy = "Fendelor Security, Inc."
            End If
        End If

        strSQL = "spPDK_UpdateUPPackages"
        strSQL = strSQL & " @PackageID='" & SqlEscape(mvarGUID) & "'"
        strSQL = strSQL & ", @AccountID='" & SqlEscape(mvarAccountGUID) & "'"

        ' A copy always starts again at version 1. Otherwise the version goes up by one only when
        ' Changed is set: version 3 changed is saved as 4, and version 3 unchanged stays 3. The
        ' bump happens in memory before the database call.
        If createCopy Then
            strSQL = strSQL & ", @Version=1"
        Else
            If mvarChanged Then
                mvarVersion = mvarVersion + 1
            End If
            strSQL = strSQL & ", @Version=" & MakeStr(mvarVersion)
        End If
        strSQL = strSQL & ", @Visible=1"
        If mvarStatus = True Then
            strSQL = strSQL & ", @Status=1"
        Else
            strSQL = strSQL & ", @Status=0"
        End If
        strSQL = strSQL & ", @Flags=0"
        strSQL = strSQL & ", @CreatedBy='" & SqlEscape(mvarCreatedBy) & "'"
        strSQL = strSQL & ", @CreatedDate='" & Format(mvarCreatedDate, "YYYY-MM-DD hh:mm:ss.000") & "'"
        ' Imports and unchanged packages keep their stored modified-by and modified date. A
        ' changed package sends the current company name as modified-by and passes no modified
        ' date at all.
        If importMode Or Not mvarChanged Then
            strSQL = strSQL & ", @ModifiedBy='" & SqlEscape(mvarLastModifiedBy) & "', @ModifiedDate='" & Format(mvarLastModifiedDate, "YYYY-MM-DD hh:mm:ss.000") & "'"
        Else
            strSQL = strSQL & ", @ModifiedBy='" & SqlEscape(XMLParse.CompanyName) & "'"
        End If

        ' This pairs with LoadPackage, which reads ReadOnly under the same IsPLHost condition.
        If Not IsPLHost Then
            If mvarReadOnly Then
                strSQL = strSQL & ", @ReadOnly=1"
            Else
                strSQL = strSQL & ", @ReadOnly=0"
            End If
        End If

        oOSRs = SQLCommand(session, strSQL)
        ' This is the same test on the Err object that the LocalError block uses to decide whether
        ' to report.
        If Err().Source <> "" Then GoTo LocalError
        ' Every child write below is gated on a successful read-back by GUID. If the header row is
        ' not found, bSaved stays False and nothing else is written.
        If Not oOSRs Is Nothing Then

            WriteDebugLog(False, "<font color=#0074B4>Confirming Package Existence</font>", "")
            strSQL = "spPDK_GetUpPackages @GUID='" & SqlEscape(mvarGUID) & "', @SearchField='PackageID'"
            oOSRs = SQLCommand(session, strSQL)

            If Not oOSRs Is Nothing Then
                If Not oOSRs.EOF Then
                    bSaved = True
                    WriteDebugLog(False, "<font color=#0074B4>Package Existence Confirmed</font>", "")
                End If
            End If
            If bSaved Then

                WriteDebugLog(False, "<font color=#0074B4>Updating Package Text</font>", "")

                'save title
                SQLCommand(session, "spPDK_UpdateUPPkgText @PackageID='" & SqlEscape(mvarGUID) & "', @mode='delete'")
                SQLCommand(session, "spPDK_UpdateUPPkgText @PackageID='" & SqlEscape(mvarGUID) & "', @Type=0, @LangID=0, @Text='" + FixString(mvarPackageName, 1024) + "', @mode='insert'")
                If Err().Source <> "" Then GoTo LocalError
                'save description
                SQLCommand(session, "spPDK_UpdateUPPkgText @PackageID='" & SqlEscape(mvarGUID) & "', @Type=1, @LangID=0, @Text='" + FixString(RemoveSpace(mvarDescription), 1024) + "', @mode='insert'")
                If Err().Source <> "" Then GoTo LocalError
                'save Hyperlink
                SQLCommand(session, "spPDK_UpdateUPPkgText @PackageID='" & SqlEscape(mvarGUID) & "', @Type=4, @LangID=0, @Text='" + FixString(mvarHyperlink, 1024) + "', @mode='insert'")
                If Err().Source <> "" Then GoTo LocalError
                'save License Agreement
                SQLCommand(session, "spPDK_UpdateUPPkgText @PackageID='" & SqlEscape(mvarGUID) & "', @Type=5, @LangID=0, @Text='" + FixString(mvarLicense, 1024) + "', @mode='insert'")
                If Err().Source <> "" Then GoTo LocalError

                ' Reconciles the OS rows. Stored OS IDs are loaded as False, current ones are
                ' marked True or inserted, and any left False are removed. With stored {A,B} and
                ' current {B,C}, B is kept, C is inserted and A is removed.
                oOSIDs = New Dictionary(Of String, Boolean)
                oOSRs = SQLCommand(session, "spPDK_GetUpPackageOS '" & SqlEscape(mvarGUID) & "', 'PackageID'")
                If Err().Source <> "" Then GoTo LocalError
                If Not oOSRs Is Nothing Then
                    While Not oOSRs.EOF
                        oOSID = RSRead(oOSRs, "OSID", 1S)
                        ' Dictionary.Add throws on a repeated key, so duplicate OSID rows send
                        ' control to LocalError.
                        oOSIDs.Add(CStr(oOSID), False)
                        oOSRs.MoveNext()
                    End While
                End If

                'loop OS types

                WriteDebugLog(False, "<font color=#0074B4>Updating Package Operating Systems</font>", "")

                For Each oOS In mvarOSTypes

                    ' An empty ID is not inserted but is still recorded as a key, so a later name
                    ' that also maps to empty takes the ContainsKey branch instead of a second
                    ' Add.
                    sOSTypeID = GetPkgOSID(session, CStr(oOS))
                    WriteDebugLog(False, "saving OS:  " + oOS, "")
                    If oOSIDs.ContainsKey(sOSTypeID) Then
                        WriteDebugLog(False, "OS Found in cache for:  " + oOS, "")
                        oOSIDs(sOSTypeID) = True
                    Else
                        If Not String.IsNullOrEmpty(sOSTypeID) Then
                            WriteDebugLog(False, "OS being saved:  " + oOS, "")
                            SQLCommand(session, "spPDK_UpdateUPPkgOS @PackageID='" & SqlEscape(mvarGUID) & "', @OSID='" & SqlEscape(sOSTypeID) & "', @mode='insert'")
                            If Err().Source <> "" Then GoTo LocalError
                        End If
                        oOSIDs.Add(sOSTypeID, True)
                    End If
                Next oOS

                WriteDebugLog(False, "Cleaning old OS's", "")

                ' The removal pass only reads the flags, so the dictionary is not changed while
                ' its keys are being enumerated.
                For Each sOSID In oOSIDs.Keys
                    If Not oOSIDs(sOSID) Then
                        strSQL = "spPDK_RemovePackageOS @PackageID = '" & SqlEscape(mvarGUID) & "', @OS_ID = '" & SqlEscape(sOSID) & "'"
                        SQLCommand(session, strSQL)
                    End If
                Next sOSID

                'save Locations
                WriteDebugLog(False, "<font color=#0074B4>Updating Package Locations</font>", "")

                ' Backup location rows (type 1) are replaced and reinserted only when BackupDir is
                ' non-empty. The source location row (type 0) is always reinserted at Seq 0.
                ' LoadPackage reads the first row of each type.
                SQLCommand(session, "spPDK_UpdateUPPkgLocations @PackageID='" & SqlEscape(mvarGUID) & "', @Type=1, @mode='delete'")

                If mvarBackupDir <> "" Then
                    SQLCommand(session, "spPDK_UpdateUPPkgLocations @PackageID='" & SqlEscape(mvarGUID) & "', @URL='" & SqlEscape(mvarBackupDir) & "', @Seq=0, @Type=1, @mode='insert'")
                    If Err().Source <> "" Then GoTo LocalError
                End If

                SQLCommand(session, "spPDK_UpdateUPPkgLocations @PackageID='" & SqlEscape(mvarGUID) & "', @Type=0, @mode='delete'")
                SQLCommand(session, "spPDK_UpdateUPPkgLocations @PackageID='" & SqlEscape(mvarGUID) & "', @URL='" & SqlEscape(mvarSourceLocation) & "', @Seq=0, @Type=0, @mode='insert'")
                If Err().Source <> "" Then GoTo LocalError

                'save fileitems
                WriteDebugLog(False, "<font color=#0074B4>Saving Package Files</font>", "")

                ' File items are saved in list order. The first failure jumps to LocalError with
                ' text, OS and location rows already written. FileItems must be non-null here.
                For Each oFileItem In Me.FileItems.List
                    WriteDebugLog(False, "Saving package file:  " & oFileItem.FilePath & "\" & oFileItem.FileName, "")
                    If Not oFileItem.Save(session, Me, createCopy, importMode) Then
                        WriteDebugLog(False, "ERROR - Saving package file:  " & oFileItem.FilePath & "\" & oFileItem.FileName, "")
                        GoTo LocalError
                    End If
                Next oFileItem

                ' All script rows are deleted before the three scripts are saved again. Any
                ' missing script is created with action types 0 (pre), 1 (post) and 2 (command)
                ' and script types 0, 0 and 2, the same defaults Import uses.
                SQLCommand(session, "spPDK_UpdateScript @PackageID='" & SqlEscape(mvarGUID) & "', @mode='delete'")

                'actions and scripts at the package level
                If mvarPreScript Is Nothing Then
                    mvarPreScript = New Script
                    mvarPreScript.ActionType = 0
                    mvarPreScript.ScriptType = 0
                End If
                If mvarPostScript Is Nothing Then
                    mvarPostScript = New Script
                    mvarPostScript.ActionType = 1
                    mvarPostScript.ScriptType = 0
                End If
                If mvarCommandScript Is Nothing Then
                    mvarCommandScript = New Script
                    mvarCommandScript.ActionType = 2
                    mvarCommandScript.ScriptType = 2
                End If
                ' The parentheses make GUID an expression, so even a ByRef parameter in SaveScript
                ' cannot write back into the property.
                mvarPreScript.SaveScript(session, (GUID))
                mvarPostScript.SaveScript(session, (GUID))
                mvarCommandScript.SaveScript(session, (GUID))

            End If
        End If
        ' This is reached whether or not the existence check succeeded, so Changed is cleared in
        ' both cases.
        mvarChanged = False
        SavePackage = bSaved

        Exit Function
LocalError:
        ' A jump caused by a failed file item leaves Err without a source, so no message is added
        ' here, and the function still returns False.
        If Err().Source <> "" Then
            Dim sMsg As String
            sMsg = "An error occurred attempting to save the package." & vbCrLf
            sMsg = sMsg & "Number: " & Err().Number & vbCrLf & "Source: " & Err().Source & vbCrLf & "Description: " & Err().Description & vbCrLf
            session.SetErrorMessage(sMsg)
            Err().Clear()
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the object from the database rows for PackageID. It returns nothing, so callers
    ''' learn of failure only through the session's error message.
    ''' </summary>
    Public Sub LoadPackage(ByRef session As Session, ByRef PackageID As String, ByRef Bull As Patch)
        On Error GoTo LocalError
        'load up package from db
        Dim oPackageItem As FileItem
        Dim oOSRs As Recordset
        Dim strSQL As String
        Dim sRelativePath As String
        Dim sOSID As String
        Dim oRS As Recordset
        Dim sMsg As String

        mvarBulletin = Bull

        ' This must run before LoadScript, because it creates the three Script objects that
        ' LoadScript fills.
        Class_Initialize_Renamed(session)

        'load Pre,Post Scripts and Commands
        mvarPreScript.LoadScript(session, PackageID)
        mvarPostScript.LoadScript(session, PackageID)
        mvarCommandScript.LoadScript(session, PackageID)

        strSQL = "spPDK_GetUpPackages '" & SqlEscape(PackageID) & "', 'PackageID'"
        oOSRs = SQLCommand(session, strSQL)
        If Err().Source <> "" Then GoTo LocalError

        ' The header is read from the current row without an EOF check. Status becomes True only
        ' for the text "1", and ReadOnly is read only when not running as IsPLHost.
        If Not oOSRs Is Nothing Then
            If RSRead(oOSRs, "Status", 1S) = "1" Then
                mvarStatus = True
            Else
                mvarStatus = False
            End If
            mvarCreatedBy = RSRead(oOSRs, "CreatedBy", 1S)
            mvarCreatedDate = RSRead(oOSRs, "CreatedDate", 2S)
            mvarLastModifiedBy = RSRead(oOSRs, "LastModifiedBy", 1S)
            mvarLastModifiedDate = RSRead(oOSRs, "LastModifiedDate", 2S)
            mvarVersion = RSRead(oOSRs, "Version", 3S)
            mvarAccountGUID = RSRead(oOSRs, "AccountID", 1S)
            If Not IsPLHost Then mvarReadOnly = RSRead(oOSRs, "ReadOnly", 4S)

        End If

        'load package title
        strSQL = "spPDK_GetUpPackageText '" & SqlEscape(PackageID) & "', '0', 'Type'"
        ' The text types 0, 1, 4 and 5 mirror SavePackage. Type 0 fills both the name and the
        ' title.
        oOSRs = SQLCommand(session, strSQL)
        If Err().Source <> "" Then GoTo LocalError

        If Not oOSRs Is Nothing Then
            mvarPackageName = RSRead(oOSRs, "Text", 1S)
            mvarTitle = RSRead(oOSRs, "Text", 1S)
        End If

        'load package description
        strSQL = "spPDK_GetUpPackageText '" & SqlEscape(PackageID) & "', '1', 'Type'"
        oOSRs = SQLCommand(session, strSQL)
        If Err().Source <> "" Then GoTo LocalError
        If Not oOSRs Is Nothing Then
            mvarDescription = RSRead(oOSRs, "Text", 1S)
        End If

        'load Hyperlink
        strSQL = "spPDK_GetUpPackageText '" & SqlEscape(PackageID) & "', '4', 'Type'"
        oOSRs = SQLCommand(session, strSQL)
        If Err().Source <> "" Then GoTo LocalError
        If Not oOSRs Is Nothing Then
            mvarHyperlink = RSRead(oOSRs, "Text", 1S)
        End If

        'load License Agreement
        strSQL = "spPDK_GetUpPackageText '" & SqlEscape(PackageID) & "', '5', 'Type'"
        oOSRs = SQLCommand(session, strSQL)
        If Err().Source <> "" Then GoTo LocalError
        If Not oOSRs Is Nothing Then
            mvarLicense = RSRead(oOSRs, "Text", 1S)
        End If

        ' GUID is assigned only after the header and text loads have succeeded, so an earlier
        ' error leaves it unchanged.
        mvarGUID = PackageID
        'reset OS collection
        While mvarOSTypes.Count > 0
            mvarOSTypes.Remove(1)
        End While

        strSQL = "spPDK_GetUpPackageOS '" & SqlEscape(PackageID) & "', 'PackageID'"
        ' Each OSID row is turned back into a type name, in row order.
        oOSRs = SQLCommand(session, strSQL)
        If Err().Source <> "" Then GoTo LocalError
        If Not oOSRs Is Nothing Then
            While Not oOSRs.EOF
                sOSID = RSRead(oOSRs, "OSID", 1S)
                mvarOSTypes.Add(GetOSType(session, sOSID))
                oOSRs.MoveNext()
            End While
        End If

        'fw client locations are subdirectories of the Backup directory.
        'the first Location with type 1 in tblPackageLocations is always the Backup Dir

        mvarBackupDir = ""
        ' BackupDir defaults to empty and takes the URL of the first type 1 row, if there is one.
        strSQL = "spPDK_GetUpPkgLocations '" & SqlEscape(PackageID) & "', '1', 'Type'"
        oOSRs = SQLCommand(session, strSQL)
        If Err().Source <> "" Then GoTo LocalError
        If Not oOSRs Is Nothing Then
            If Not oOSRs.EOF Then
                mvarBackupDir = RSRead(oOSRs, "URL", 1S)
            End If
        End If


        ' SourceLocation defaults to the source token and takes the URL of the first type 0 row,
        ' if there is one.
        mvarSourceLocation = "%GHS%"
        strSQL = "spPDK_GetUpPkgLocations '" & SqlEscape(PackageID) & "', '0', 'Type'"
        oOSRs = SQLCommand(session, strSQL)
        If Err().Source <> "" Then GoTo LocalError
        If Not oOSRs Is Nothing Then
            If Not oOSRs.EOF Then
                mvarSourceLocation = RSRead(oOSRs, "URL", 1S)
            End If
        End If

        mvarNotCached = True
        ' Any module row here, or any script row below, clears NotCached. A package with no
        ' modules but one script ends with NotCached False.
        strSQL = "spPDK_GetPkgModules @PackageID='" & SqlEscape(PackageID) & "', @SearchField='PackageID'"
        oRS = SQLCommand(session, strSQL)
        If Err().Source <> "" Then GoTo LocalError
        mvarFolderCount = 0
        mvarFileCount = 0

        If Not oRS Is Nothing Then
            While Not oRS.EOF
                mvarNotCached = False
                sRelativePath = RSRead(oRS, "ModuleID", 1S)
                oPackageItem = New FileItem
                oPackageItem.ID = sRelativePath
                ' The session message is cleared before each item, so HasErrorMessage reflects
                ' only this item. The item is added to FileItems before the check, so a failed
                ' item still stays in the list.
                session.ClearErrorMessage()
                oPackageItem.LoadFileItem(session, sRelativePath, Me)
                Me.FileItems.Add(oPackageItem)
                If session.HasErrorMessage() Then GoTo LocalError
                ' The Directory flag decides which count goes up, so FolderCount + FileCount
                ' equals the number of module rows loaded.
                If oPackageItem.Directory Then
                    mvarFolderCount += 1
                Else
                    mvarFileCount += 1
                End If
                oRS.MoveNext()
            End While
        End If

        strSQL = "spPDK_GetScript '" & SqlEscape(PackageID) & "', NULL, 'PackageID'"
        oRS = SQLCommand(session, strSQL)
        If Err().Source <> "" Then GoTo LocalError
        If oRS IsNot Nothing Then
            If oRS.EOF = False Then
                mvarNotCached = False
            End If
        End If
        Exit Sub
LocalError:
        ' A jump caused by a FileItem failure has no Err source, so the item's own session message
        ' is left as it is.
        If Err().Source <> "" Then
            sMsg = "An error occurred attempting to load the package." & vbCrLf
            sMsg = sMsg & "Number: " & Err().Number & vbCrLf & "Source: " & Err().Source & vbCrLf & "Description: " & Err().Description & vbCrLf
            session.SetErrorMessage(sMsg)
            Err().Clear()
        End If
    End Sub

    ''' <summary>
    ''' Only runs when not IsPLHost. It asks sp_Packages_RemoveFromList to drop this GUID for this
    ''' account and returns True only when the trimmed deletedList equals the GUID exactly, a
    ''' case-sensitive match. It then deletes the folder &lt;storage
    ''' dir&gt;&lt;account&gt;&lt;separator&gt;&lt;GUID&gt;. Errors are cleared silently and give
    ''' False.
    ''' </summary>
    Public Function Remove(ByRef session As Session) As Boolean
        On Error GoTo LocalError

        Dim oRS As Recordset = Nothing
        Remove = False

        If IsPLHost = False Then
            oRS = SQLCommand(session, "sp_Packages_RemoveFromList @packageList = N'" & SqlEscape(mvarGUID) & "', @accountID = N'" & SqlEscape(mvarAccountGUID) & "'")
            ' State 1 is ADO's open state. A closed or empty recordset counts as not removed.
            If Not oRS Is Nothing AndAlso oRS.State = 1 AndAlso oRS.EOF = False Then
                Dim deletedList As String = Trim(RSRead(oRS, "deletedList", 1S))
                If deletedList = mvarGUID Then
                    Remove = True
                    Dim path As String = GetStorageDir(session) & mvarAccountGUID & System.IO.Path.DirectorySeparatorChar & mvarGUID
                    DeleteFolder(path)
                End If
            End If
        End If
        oRS = Nothing
        Exit Function

LocalError:
        oRS = Nothing
        Remove = False
        Err().Clear()

    End Function

    ''' <summary>
    ''' Writes the header file, named by the GUID, inside PacPath, and exports file items into the
    ''' sibling folder "F"+GUID. With PacPath "C:\out" and GUID g, that gives the file "C:\out\g"
    ''' and the folder "C:\out\Fg". Item failures are only logged and do not change the result.
    ''' </summary>
    Public Function Export(ByRef session As Session, ByRef Arch As PatchArchive, ByRef PacPath As String) As Boolean
        Dim sbPath As String = String.Empty
        Dim success As Boolean = True
        Dim fileStream As System.IO.StreamWriter
        Dim oPackageItem As FileItem
        Dim sRet As String = String.Empty
        Dim sFilesPath As String = String.Empty
        Dim bSuccess As Boolean

        Try
            'assert assumptions for error handling
            If String.IsNullOrEmpty(PacPath) Then
                sRet = "<font color=Red>Error: Invalid package file path.</font>"
                WriteDebugLog(False, sRet, "")
                WriteDebugLog(False, sRet, "Export")
                Return False
            End If

            If Not FolderExists(PacPath) Then
                CreateFolder(PacPath)
            End If
            sbPath = PacPath & System.IO.Path.DirectorySeparatorChar & mvarGUID

            ' Passing False overwrites any existing header file for this GUID.
            fileStream = New System.IO.StreamWriter(sbPath, False)
            Try
                'begin package export

                fileStream.WriteLine(mvarPackageName)
                fileStream.WriteLine(mvarGUID)
                fileStream.WriteLine(mvarAccountGUID)
                ' Description and script texts go through EncodeScript, and Import reverses them
                ' with DecodeScript.
                fileStream.WriteLine(EncodeScript(mvarDescription))
                fileStream.WriteLine(mvarTitle)
                ' The Boolean is written as its text form, which Import assigns straight back
                ' through implicit conversion under Option Strict Off.
                fileStream.WriteLine(mvarStatus)
                ' OS types are written as a GUID list, which Import turns back into names with
                ' GetPkgOSTypes.
                fileStream.WriteLine(GetPkgOSGUIDs(session, mvarOSTypes))
                fileStream.WriteLine(mvarBackupDir)
                fileStream.WriteLine(mvarSourceLocation)
                'pre script
                fileStream.WriteLine(mvarPreScript.ScriptType)
                fileStream.WriteLine(EncodeScript((mvarPreScript.ScriptText)))
                fileStream.WriteLine(mvarPreScript.WorkingDir)
                'post script
                fileStream.WriteLine(mvarPostScript.ScriptType)
                fileStream.WriteLine(EncodeScript((mvarPostScript.ScriptText)))
                fileStream.WriteLine(mvarPostScript.WorkingDir)
                'command script
                fileStream.WriteLine(mvarCommandScript.ScriptType)
                fileStream.WriteLine(EncodeScript((mvarCommandScript.ScriptText)))
                fileStream.WriteLine(mvarCommandScript.WorkingDir)
                fileStream.WriteLine(mvarCreatedBy)
                ' Dates use this fixed text pattern, and Import parses it with ConvertToDate.
                fileStream.WriteLine(Format(mvarCreatedDate, "MM/DD/YYYY hh:mm:ss AM/PM"))
                fileStream.WriteLine(mvarLastModifiedBy)
                fileStream.WriteLine(Format(mvarLastModifiedDate, "MM/DD/YYYY hh:mm:ss AM/PM"))
                fileStream.WriteLine(mvarVersion)
                ' The last three lines (hyperlink, license, read-only) are read by Import only if
                ' present, so shorter files still import.
                fileStream.WriteLine(mvarHyperlink)
                fileStream.WriteLine(mvarLicense)
                fileStream.WriteLine(mvarReadOnly)
                'end package export

                sFilesPath = PacPath & System.IO.Path.DirectorySeparatorChar & "F" & mvarGUID
                If Not FolderExists(sFilesPath) Then
                    CreateFolder(sFilesPath)
                End If

                'fileitems export
                WriteDebugLog(False, "<font color=Green>Package.Export() - Begin: " & mvarGUID & "</font>", "Export")
                For Each oPackageItem In mvarFileItems.List
                    bSuccess = oPackageItem.Export(session, Arch, sFilesPath)
                    If session.HasErrorMessage() Then
                        WriteDebugLog(False, "<font color=Red>An error occurred attempting to export the package file item: " & oPackageItem.FileName & "</font>", "Export")
                    End If
                Next oPackageItem
                WriteDebugLog(False, "<font color=Green>Package.Export() - End</font>", "Export")
                'end of package export

            Catch ex As Exception
                success = False
                sRet = "<font color=Red>An exception occurred attempting to export the package file: " & sbPath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
            Finally
                ' The writer is closed here even after an exception. It is assigned before the
                ' inner Try, so it is set by the time this block runs.
                If Not fileStream Is Nothing Then
                    fileStream.Flush()
                    fileStream.Close()
                    fileStream.Dispose()
                End If
            End Try
        Catch ex As Exception
            success = False
            sRet = "<font color=Red>An exception occurred attempting to export the package file: " & PacPath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
        End Try

        ' Any error message is written both to the general debug log and to the Export log.
        If Not String.IsNullOrEmpty(sRet) Then
            WriteDebugLog(False, sRet, "")
            WriteDebugLog(False, sRet, "Export")

        End If
        Return success
    End Function

    ''' <summary>
    ''' Reads the header file line by line in Export's order, rebuilds the object, then imports
    ''' every file in the sibling folder "F"+GUID. It returns False for an empty path, a GUID
    ''' containing invalid file-name characters, an exception, or a file item that leaves an error
    ''' on the session.
    ''' </summary>
    Public Function Import(ByRef session As Session, ByRef Arch As PatchArchive, ByRef GUID As String, ByRef PacPath As String, ByRef Bull As Patch) As Boolean
        Dim success As Boolean = True
        Dim sMsg As String = String.Empty
        Dim sRet As String = String.Empty
        Dim sFile As String = String.Empty

        Try
            'begin assert assumptions for error handling
            If String.IsNullOrEmpty(PacPath) Then
                sMsg = "<font color=Red>Error: Invalid package path.</font>"
                WriteDebugLog(False, sMsg, "")
                WriteDebugLog(False, sMsg, "Import")
                Return False
            End If
            'end assert assumptions for error handling
            mvarBulletin = Bull
            ' Resets state first, then replaces the scripts so they also get script types 0, 0 and
            ' 2, which Class_Initialize_Renamed does not set.
            Class_Initialize_Renamed(session)

            mvarPreScript = New Script
            mvarPreScript.ActionType = 0
            mvarPreScript.ScriptType = 0

            mvarPostScript = New Script
            mvarPostScript.ActionType = 1
            mvarPostScript.ScriptType = 0

            mvarCommandScript = New Script
            mvarCommandScript.ActionType = 2
            mvarCommandScript.ScriptType = 2

            'load up package from file
            Dim fileStream As New System.IO.StreamReader(PacPath) 'open package file

            Try
                mvarPackageName = fileStream.ReadLine()
                mvarGUID = fileStream.ReadLine()
                mvarAccountGUID = fileStream.ReadLine()
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                mvarDescription = DecodeScript(sRet)
                mvarTitle = fileStream.ReadLine()
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                ' The text "True" or "False" is converted implicitly. Any other text throws and is
                ' caught below as an import exception.
                mvarStatus = sRet
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                mvarOSTypes = GetPkgOSTypes(session, sRet)
                mvarBackupDir = fileStream.ReadLine()
                mvarSourceLocation = fileStream.ReadLine()
                sRet = String.Empty

                'pre script
                sRet = fileStream.ReadLine()
                ' Val returns 0 for non-numeric text, so a damaged script-type line becomes type
                ' 0.
                mvarPreScript.ScriptType = Val(sRet)
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                mvarPreScript.ScriptText = DecodeScript(sRet)
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                mvarPreScript.WorkingDir = sRet

                'post script
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                mvarPostScript.ScriptType = Val(sRet)
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                mvarPostScript.ScriptText = DecodeScript(sRet)
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                mvarPostScript.WorkingDir = sRet

                'command script
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                mvarCommandScript.ScriptType = Val(sRet)
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                mvarCommandScript.ScriptText = DecodeScript(sRet)
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                mvarCommandScript.WorkingDir = sRet

                mvarCreatedBy = fileStream.ReadLine()
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                mvarCreatedDate = ConvertToDate(sRet)
                mvarLastModifiedBy = fileStream.ReadLine()
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                mvarLastModifiedDate = ConvertToDate(sRet)
                sRet = String.Empty
                sRet = fileStream.ReadLine()
                mvarVersion = Val(sRet)

                ' Peek checks that more characters remain before each optional trailing line is
                ' read. An empty read-only line keeps the default False.
                If fileStream.Peek > 0 Then
                    sRet = String.Empty
                    sRet = fileStream.ReadLine()
                    mvarHyperlink = sRet
                End If
                If fileStream.Peek > 0 Then
                    sRet = String.Empty
                    sRet = fileStream.ReadLine()
                    mvarLicense = sRet
                End If

                If fileStream.Peek > 0 Then
                    sRet = String.Empty
                    sRet = fileStream.ReadLine()
                    If Not String.IsNullOrEmpty(sRet) Then
                        mvarReadOnly = sRet
                    End If
                End If

                ' Account IDs that IsLocalPackage accepts are replaced with this system's local
                ' account.
                If IsLocalPackage(mvarAccountGUID) Then
                    mvarAccountGUID = GetLocalAccountID(session)
                End If

                ' The literal "CREATEGUID", in any letter case, is replaced by a new unique
                ' package GUID.
                If UCase(mvarGUID) = "CREATEGUID" Then mvarGUID = CreateUniqueGUID(session, "PACKAGE")
                mvarFolderCount = 0
                mvarFileCount = 0

                'see if package file items exist
                If Not String.IsNullOrEmpty(mvarGUID) AndAlso mvarGUID.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then
                    success = False
                    sMsg = "<font color=Red>Error: Invalid package identifier in package file: " & PacPath & "</font>"
                    Return False
                End If
                ' The items folder is the header file's directory, up to and including the last
                ' separator, plus "F"+GUID. PacPath "C:\in\g" gives "C:\in\Fg".
                sFile = Left(PacPath, InStrRev(PacPath, System.IO.Path.DirectorySeparatorChar)) & "F" & mvarGUID
                If FolderExists(sFile) Then
                    Dim sFiles() As String = System.IO.Directory.GetFiles(sFile)
                    For Each file As String In sFiles
                        Dim oFileItem As New FileItem
                        ' An item whose Import returns False is skipped without a message. An item
                        ' that is added but leaves an error on the session stops the loop and
                        ' fails the import.
                        If oFileItem.Import(session, Arch, Me, file) Then
                            Me.FileItems.Add(oFileItem)
                            If Not session.HasErrorMessage Then
                                If oFileItem.Directory Then
                                    mvarFolderCount += 1
                                Else
                                    mvarFileCount += 1
                                End If
                            Else
                                sMsg = "<font color=Red>An error occurred attempting to import the package file: " & oFileItem.FileName & "</font>"
                                success = False
                                Exit For
                            End If
                        End If
                    Next
                End If

            Catch ex As Exception
                success = False
                sMsg = "<font color=Red>An exception occurred attempting to import the package file: " & PacPath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
            Finally
                ' The reader is always closed here, whether the read finished, returned early or
                ' threw.
                If Not fileStream Is Nothing Then
                    fileStream.Close()
                    fileStream.Dispose()
                End If
                If Not success AndAlso Not String.IsNullOrEmpty(sMsg) AndAlso sMsg.StartsWith("<font color=Red>Error: Invalid package identifier") Then
                    WriteDebugLog(False, sMsg, "")
                    WriteDebugLog(False, sMsg, "Import")
                End If
            End Try
        Catch ex As Exception
            success = False
            sMsg = "<font color=Red>An exception occurred attempting to import the package file: " & PacPath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
        End Try

        If Not String.IsNullOrEmpty(sMsg) Then
            WriteDebugLog(False, sMsg, "")
            WriteDebugLog(False, sMsg, "Import")
        End If
        Return success
    End Function

    ''' <summary>
    ''' Drops the Patch reference held by the object.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        mvarBulletin = Nothing
    End Sub

    ''' <summary>
    ''' Resets collections and creates the three scripts with only their action types set. The
    ''' account becomes the constant ID for account type 5, or otherwise the first account from
    ''' spPDK_GetAccounts. Both dates are set to the current UTC time and modified-by to the fixed
    ''' vendor string. An existing CreatedBy is kept.
    ''' </summary>
    Private Sub Class_Initialize_Renamed(ByRef session As Session)
        'set class constants
        mvarOSTypes = New List(Of String)()
        mvarFileItems = New FileItems
        mvarPreScript = New Script
        mvarPreScript.ActionType = 0

        mvarPostScript = New Script
        mvarPostScript.ActionType = 1

        mvarCommandScript = New Script
        mvarCommandScript.ActionType = 2

        ' If spPDK_GetAccounts returns no rows, the account ID keeps whatever value it held
        ' before.
        Dim rsAccounts As New Recordset

        If session.AccountType = 5 Then
            mvarAccountGUID = "00000000-0000-0000-0000-000000000000"
        Else
            rsAccounts = SQLCommand(session, "spPDK_GetAccounts")
            If Not rsAccounts Is Nothing Then
                If Not rsAccounts.EOF Then
                    mvarAccountGUID = RSRead(rsAccounts, "ID", 1S)
                End If
            End If
            rsAccounts = Nothing
        End If

        If String.IsNullOrEmpty(mvarCreatedBy) Then
            If Not String.IsNullOrEmpty(XMLParse.CompanyName) AndAlso XMLParse.CompanyName <> "Unknown" Then
                mvarCreatedBy = XMLParse.CompanyName
            Else
                mvarCreatedBy = "Fendelor Security, Inc."
            End If
        End If

        mvarCreatedDate = Date.UtcNow

        mvarLastModifiedBy = "Fendelor Security, Inc."
        mvarLastModifiedDate = Date.UtcNow

        mvarNotCached = False
        mvarLicense = ""
        mvarHyperlink = ""
        mvarSourceLocation = "%GHS%"
        mvarChanged = False
        mvarReadOnly = False

    End Sub

    ''' <summary>
    ''' Collections and scripts stay Nothing until LoadPackage or Import runs, or the caller sets
    ''' them. SavePackage reads OSTypes and FileItems, so both must be set first.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Removes the child rows (actions, locations, modules, OS entries, text) before the package
    ''' row itself. There is no local error handling here.
    ''' </summary>
    Public Sub Delete(ByRef session As Session)
        SQLCommand(session, "spPDK_RemovePackageActions @PackageID = '" & SqlEscape(GUID) & "'")
        SQLCommand(session, "spPDK_RemovePackageLocations @PackageID = '" & SqlEscape(GUID) & "'")
        SQLCommand(session, "spPDK_RemovePackageModules @PackageID = '" & SqlEscape(GUID) & "'")
        SQLCommand(session, "spPDK_RemoveAllPackageOSs @PackageID = '" & SqlEscape(GUID) & "'")
        SQLCommand(session, "spPDK_RemovePackageText @PackageID ='" & SqlEscape(GUID) & "'")
        SQLCommand(session, "spPDK_RemovePackage @PackageID ='" & SqlEscape(GUID) & "'")
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted string literal: it's becomes
    ''' it''s.
    ''' </summary>
    Private Function SqlEscape(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

End Class
