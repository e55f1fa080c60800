' Represents one signature, stored as a report row, and moves it between the database, this object
' and a line-per-field export file. LoadSignature fills the fields from database commands. Save
' writes them back as an insert or update and then rebuilds the report's OS, language,
' pre-requisite and fingerprint rows. Export and Import write and read the same fields in a fixed
' line order, plus a sibling folder of fingerprint files. LoadSignature and Import keep the passed
' session in a member that LoadLanguages, SyncOSNames, Compare and the Status getter reuse, so one
' of them has to run before those members. Import also appends GUID pairs to shared fixup lists
' that are resolved later.
Option Strict Off
Option Explicit On
Imports System.IO

''' <summary>
''' Class_Initialize_Renamed gives every instance empty OS, language and pre-requisite lists and a
''' Packages collection, so callers can add to them without creating them first.
''' </summary>
Public Class Signature

    ''' <summary>
    ''' Local GUID of the report. Save replaces it with a new GUID when it is empty or a copy is
    ''' requested, and its trimmed form names the export file and the fingerprint folder.
    ''' </summary>
    Private mvarGUID As String 'local copy
    ''' <summary>
    ''' GUID from another server that the local GUID is mapped to. Save writes that mapping in
    ''' import mode, and LoadSignature fills this field only on non-host builds.
    ''' </summary>
    Private mvarGlobalGUID As String 'local copy
    Private mvarTitle As String 'local copy
    Private mvarStatusID As Integer
    Private mvarRptDesc As String 'local copy
    Private mvarRptVendID As String 'local copy
    Private mvarRptURL As String 'local copy
    Private mvarVendorDate As Date 'local copy
    Private mvarHidden As Boolean 'local copy

    ''' <summary>
    ''' Database Report_ID, which the ID property also exposes. A value of 0 makes Save issue an
    ''' insert, and after a save it holds the ID read back by GUID.
    ''' </summary>
    Private mvarReportID As Integer 'local copy
    Private mvarPatchID As Integer

    Private mvarReportName As String

    ''' <summary>
    ''' Status name as read by Import. The Status getter does not return it and derives the name
    ''' from mvarStatusID instead.
    ''' </summary>
    Private mvarStatus As String 'local copy
    Private mvarCreatedBy As String 'local copy
    Private mvarCreatedDate As Date 'local copy
    Private mvarLastModifiedBy As String
    Private mvarLastModifiedDate As Date
    ''' <summary>
    ''' Short OS names. mvarOSNames holds the matching full names, and SyncOSNames rebuilds those
    ''' names from this list.
    ''' </summary>
    Private mvarOSTypes As List(Of String)
    Private mvarLanguages As List(Of Language)

    'The ids here will be for local DB
    Private mvarPreReqIDs As List(Of String)
    ''' <summary>
    ''' Pre-requisite GUIDs. Save resolves them to report IDs only in import mode.
    ''' </summary>
    Private mvarPreReqGUIDs As List(Of String)

    'The IDs here will be local DB
    Private mvarPackages As Packages
    ''' <summary>
    ''' Read through the FingerPrints property, which creates it on first use.
    ''' </summary>
    Private mvarFingerPrints As FingerPrints

    ''' <summary>
    ''' Full OS names joined with "|", for example "A|B". Save splits this string to rebuild the OS
    ''' rows, and Export writes it as one line.
    ''' </summary>
    Private mvarOSNames As String

    ' reference to session object passed in from Auto-Deployer.
    ' used in class_initialize/terminate.
    Private session As Session

    ''' <summary>
    ''' Returns the name with every "Entreprise" replaced by "Enterprise", before the name is stored
    ''' or looked up. For example, "Server Entreprise" becomes "Server Enterprise". Null or empty
    ''' names come back unchanged, and the ByRef argument itself is not modified.
    ''' </summary>
    Private Function GetRealOSName(ByRef name As String) As String

        Dim newName As String = name

        If Not String.IsNullOrEmpty(name) = True Then

            If name.Contains("Entreprise") = True Then

                newName = name.Replace("Entreprise", "Enterprise")
            End If
        End If


        Return newName
    End Function

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' literal in the command strings
    ''' built below. For example, it's becomes it''s. Null or empty input is returned as is, which
    ''' concatenates as an empty literal.
    ''' </summary>
    Private Function QuoteSql(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Return value.Replace("'", "''")
    End Function

    ' pass by ref is important for Auto-Deployer session to be updated for proper cleanup.
    Public Function Save(ByRef session As Session, ByRef patch As Patch, ByVal createCopy As Boolean, ByVal importMode As Boolean) As Boolean

        ' Save runs in three phases. First it settles the GUID and ID, either finding an existing
        ' row or starting a copy. Then it sends one insert or update for the report row and reads
        ' back its ID. Finally it rebuilds the OS, language, pre-requisite and fingerprint rows.
        ' It can return True only when the report command returned a recordset; when that command
        ' returns Nothing, Save stays False and no child rows are touched.
        Dim rs As ADODB.Recordset
        Dim spArray As Object
        Dim f As Object
        Dim PreReq As Object
        Dim lang As Language
        Dim Prnt As FingerPrint

        Dim cmd As String
        Dim guid As String
        Dim currentId As String
        Dim ErrStr As String

        Dim preReqId As Integer

        ' Runtime errors jump to ErrorHandler. The Err.Source checks after each command also jump
        ' there whenever a source has been set.
        On Error GoTo ErrorHandler

        io.WriteDebugLog(False, "<font color=#0074B4>Saving Report """ + mvarTitle + """</font>", "")

        ' A report with no creator takes the configured company name, unless that name is empty or
        ' "Unknown", in which case a fixed default name is used.
        If String.IsNullOrEmpty(mvarCreatedBy) Then
            If String.IsNullOrEmpty(XMLParse.CompanyName) = False AndAlso XMLParse.CompanyName <> "Unknown" Then
                mvarCreatedBy = XMLParse.CompanyName
            Else
                mvarCreatedBy = "Fendelor Security, Inc."
            End If
        End If

        'Store the global ID for later if we are saving a signature from a LM server
        currentId = mvarGUID

        ' With a GUID and no copy requested, the existing row is looked up by GUID. If
        ' GetSignatureID returns 0, the insert branch below runs under the same GUID.
        If mvarGUID <> "" And createCopy = False Then

            'Get signature ID.
            'NOTE:
            'LMD server version 6.0.0 exports the signature's Report ID instead of DraroRo ID.
            'Therefore, we use ID first to find report. If we can't find the report base on its ID and we Have the DraroRo ID, 
            'we try to find the report base on its DraroRo ID. Then we're able to import the signature regardless of the LMD version.
            mvarReportID = Helpers.GetSignatureID(session, mvarGUID)

        Else

            ' A copy or a GUID-less signature always becomes a new row: ID 0 forces the insert
            ' branch, and a fresh GUID keeps it apart from the source row.
            mvarReportID = 0
            mvarGUID = Module1.CreateGUID()

            ' hook up a local guid to the global guid.  this gets pre-reqs fixed up properly.
            If Not IsPLHost And session.AccountType <= 4 And session.AccountType >= 3 Then
                cmd = "spPDK_RptToLocalRpt @ReportID='" & QuoteSql(currentId) & "', @LocalReportID='" & QuoteSql(mvarGUID) & "', @mode='insert'"
                Call SQLCommand(session, cmd)
            End If
        End If

        ' Runs after the GUID is settled, so in import mode the global GUID from the file is
        ' linked to whichever local GUID this save will use.
        If importMode = True And mvarGlobalGUID <> "" And IsPLHost = False Then
            'If we are importing then make sure this signature is mapped 
            cmd = "spPDK_RptToLocalRpt @ReportID='" & QuoteSql(mvarGlobalGUID) & "', @LocalReportID='" & QuoteSql(mvarGUID) & "', @mode='insert'"
            Call SQLCommand(session, cmd)
        End If

        ' Save stays False unless the report command below returns a recordset.
        Save = False

        ' Both branches build the same parameter list. They differ only in @mode and in @Hidden
        ' being quoted for insert and unquoted for update, so a change to one parameter has to be
        ' made in both.
        If Me.mvarReportID = 0 Then

            If IsPLHost Then
                guid = "spPDK_UpdateHOSTReports "
            Else
                guid = "spPDK_UpdateReports "
            End If
            ' Text values go through QuoteSql, numbers through MakeStr and dates through Format,
            ' and all of them are placed inline in one command string.
            guid = guid & " @GUID='" & QuoteSql(mvarGUID) & "'"
            guid = guid & ", @BulletinID=" & Helpers.MakeStr(patch.ID)
            guid = guid & ", @CreatedBy='" & QuoteSql(mvarCreatedBy) & "'"
            ' Dates use the 'YYYY-MM-DD hh:mm:ss.000' pattern. CreatedDate is sent as stored,
            ' while the imported ModDate is converted to UTC first.
            guid = guid & ", @CreatedDate='" & Helpers.Format(mvarCreatedDate, "YYYY-MM-DD hh:mm:ss.000") & "'"
            ' Imported signatures keep the modifier and modification date from the file. Otherwise
            ' the company name is sent as modifier and no @ModDate is passed.
            If importMode = True Then
                guid = guid & ", @ModBy='" & QuoteSql(mvarLastModifiedBy) & "'"
                guid = guid & ", @ModDate='" & Helpers.Format(mvarLastModifiedDate.ToUniversalTime, "YYYY-MM-DD hh:mm:ss.000") & "'"
            Else
                guid = guid & ", @ModBy='" & QuoteSql(XMLParse.CompanyName) & "'"
            End If

            guid = guid & ", @StateID=" & Helpers.MakeStr(mvarStatusID)
            If mvarHidden = True Then
                guid = guid & ", @Hidden='1' "
            Else
                guid = guid & ", @Hidden='0' "
            End If

            ' The title and description pass through FixString with their full length instead of
            ' through QuoteSql.
            guid = guid & ", @ReportName='" + Helpers.FixString(mvarTitle, Len(mvarTitle)) + "'"
            guid = guid & ", @ReportDesc='" + Helpers.FixString(mvarRptDesc, Len(mvarRptDesc)) + "'"
            guid = guid & ", @VendorID=" & Helpers.MakeStr(patch.VendorID)
            guid = guid & ", @RptVendorID='" & QuoteSql(mvarRptVendID) & "'"
            guid = guid & ", @RptVendorDate='" & Helpers.Format(mvarVendorDate, "YYYY-MM-DD hh:mm:ss.000") & "'"
            guid = guid & ", @URL='" & QuoteSql(mvarRptURL) & "'"
            guid = guid & ", @ImpactID=" & Helpers.MakeStr(patch.ImpactID)
            'This is tied into a script parameter
            If IsPLHost Then
                'Implement hidden row deletion. When a mode='insert' and @StateID=39 and @Destroy=1 the report will not be created in the target database.
                If mvarStatusID = 39 Then
                    guid = guid & ", @Destroy=1"
                Else
                    guid = guid & ", @Destroy=0"
                End If
            End If

            guid = guid & ", @mode='insert'"
        Else
            If IsPLHost Then
                guid = "spPDK_UpdateHOSTReports "
            Else
                guid = "spPDK_UpdateReports "
            End If
            ' Same parameter order as the insert branch above.
            guid = guid & " @GUID='" & QuoteSql(mvarGUID) & "'"
            guid = guid & ", @BulletinID=" & Helpers.MakeStr(patch.ID)
            guid = guid & ", @CreatedBy='" & QuoteSql(mvarCreatedBy) & "'"
            guid = guid & ", @CreatedDate='" & Helpers.Format(mvarCreatedDate, "YYYY-MM-DD hh:mm:ss.000") & "'"
            If importMode = True Then
                guid = guid & ", @ModBy='" & QuoteSql(mvarLastModifiedBy) & "'"
                guid = guid & ", @ModDate='" & Helpers.Format(mvarLastModifiedDate.ToUniversalTime, "YYYY-MM-DD hh:mm:ss.000") & "'"
            Else
                guid = guid & ", @ModBy='" & QuoteSql(XMLParse.CompanyName) & "'"
            End If
            guid = guid & ", @StateID=" & Helpers.MakeStr(mvarStatusID)
            If mvarHidden = True Then
                guid = guid & ", @Hidden=1 "
            Else
                guid = guid & ", @Hidden=0 "
            End If
            guid = guid & ", @ReportName='" + Helpers.FixString(mvarTitle, Len(mvarTitle)) + "'"
            guid = guid & ", @ReportDesc='" + Helpers.FixString(mvarRptDesc, Len(mvarRptDesc)) + "'"
            guid = guid & ", @VendorID=" & Helpers.MakeStr(patch.VendorID)
            guid = guid & ", @RptVendorID='" & QuoteSql(mvarRptVendID) & "'"
            guid = guid & ", @RptVendorDate='" & Helpers.Format(mvarVendorDate, "YYYY-MM-DD hh:mm:ss.000") & "'"
            guid = guid & ", @URL='" & QuoteSql(mvarRptURL) & "'"
            guid = guid & ", @ImpactID=" & Helpers.MakeStr(patch.ImpactID)
            'This is tied into a script parameter
            If IsPLHost Then
                'Support for hidden signatures. 
                'When a mode='insert' and @StateID=39 and @Destroy=1 the report will not be created in the target database.
                If mvarStatusID = 39 Then
                    guid = guid & ", @Destroy=1"
                Else
                    guid = guid & ", @Destroy=0"
                End If
            End If

            guid = guid & ", @mode='update'"
        End If

        ' Runs the insert or update. A returned recordset is treated as success and leads to the
        ' read-back of the row's ID.
        rs = SQLCommand(session, guid)
        If Err.Source <> "" Then 'See if there was an error executing sql command
            GoTo ErrorHandler
        End If
        If rs Is Nothing = False Then
            io.WriteDebugLog(False, "<font color=#0074B4>Confirming Report Existence</font>", "")
            'If this report is in the database lets get the id
            rs = SQLCommand(session, "spPDK_GetReports @GUID='" & QuoteSql(mvarGUID) & "', @SearchField='DraroRo_UID'")
            If Err.Source <> "" Then 'See if there was an error executing sql command
                GoTo ErrorHandler
            End If
            If rs Is Nothing = False Then
                rs.MoveFirst()
                ' Reading the ID back by local GUID is how an insert learns its new Report_ID.
                ' Every child command below uses this ID, through the ID property or directly.
                mvarReportID = RSRead(rs, "Report_ID", 1)
                mvarLastModifiedDate = RSRead(rs, "LastModifiedDate", 2)
                io.WriteDebugLog(False, "<font color=#0074B4>Report Existence Confirmed</font>", "")
            End If
            ' Save becomes True even if the read-back returned Nothing. In that case mvarReportID
            ' keeps the value it had before.
            Save = True
        End If

        If Save = True Then

            io.WriteDebugLog(False, "<font color=#0074B4>Updating Report Operating Systems</font>", "")
            'Delete all the OSes for this report to allow for multiple import/exports 
            'This will allow for one signature to be imported multiple times under different OSs
            SQLCommand(session, "spPDK_UpdateRptToOS @ReportID=" & Helpers.MakeStr(mvarReportID) & ", @mode='delete'")
            ' All OS links were deleted just above, so each save starts from none. Each name in
            ' mvarOSNames is then normalised and inserted; for example, "A|B" gives two links. An
            ' empty OSNames leaves the report with no OS rows.
            If mvarOSNames <> "" Then
                spArray = Split(mvarOSNames, "|")

                For Each f In spArray
                    f = Me.GetRealOSName(f)

                    'If this is a known OS then use it, if not do not save the report
                    If Helpers.GetOSID(session, f) Is Nothing = False Then
                        ' GetOSID is called twice per OS: once to test that the name is known, and
                        ' once to get the @OSID value.
                        rs = SQLCommand(session, "spPDK_UpdateRptToOS @ReportID=" & Helpers.MakeStr(mvarReportID) &
                                        ", @OSID=" & Helpers.GetOSID(session, f) & ", @mode='insert'")
                        If Err.Source <> "" Then 'See if there was an error executing sql command
                            GoTo ErrorHandler
                        End If
                    Else
                        ' An unknown OS ends the save. Setting Err.Source makes ErrorHandler put
                        ' this text on the session and return False.
                        ErrStr = "Import signature with an unknown OS: """ & f & """ found in signature " & mvarTitle & " will be skipped." & vbCrLf
                        io.WriteDebugLog(False, "<font color=red>" + ErrStr + "</font>", "")
                        Err.Source = ErrStr

                        GoTo ErrorHandler

                    End If
                Next
            End If

            ' Language links are written only on a host with languages enabled. Each link passes
            ' the language's Selected flag, converted with CInt, as @mode.
            If (IsPLHost And gUseLaunguage) Then

                io.WriteDebugLog(False, "<font color=#0074B4>Updating Report Languages</font>", "")
                For Each lang In mvarLanguages
                    ' Any language command that sets Err.Source stops the save before the
                    ' pre-requisites.
                    SQLCommand(session, "spPDK_UpdateRptToLanguage @ReportID=" & Helpers.MakeStr(mvarReportID) & ", @LanguageID=" & Helpers.MakeStr(CInt(lang.LanguageID)) & ", @mode=" & Helpers.MakeStr(CInt(lang.Selected)))
                    If Err.Source <> "" Then 'See if there was an error executing sql command
                        GoTo ErrorHandler
                    End If
                Next
            End If

            io.WriteDebugLog(False, "<font color=#0074B4>Updating Report Pre-Requisites</font>", "")
            '1. Delete all the pre-reqs for this report 
            ' if one can't be found this will create references in the prereq base for guids.
            SQLCommand(session, "spPDK_UpdateRptToRpt @ReportID=" & Helpers.MakeStr(ID) & ", @mode='delete'")

            ' ID is the property over mvarReportID, so the pre-requisite rows deleted above and
            ' inserted below use the ID that was just read back.
            io.WriteDebugLog(False, "<font color=#0074B4>Updating " + mvarPreReqGUIDs.Count.ToString + " Report Pre-Requisite guids</font>", "")
            io.WriteDebugLog(False, "<font color=#0074B4>Updating " + mvarPreReqIDs.Count.ToString + " Report Pre-Requisite ids</font>", "")


            ' the data for import comes from a local database in media format
            ' however if we are exporting for media this needs to duplicate the 
            ' individual signature ah3 format but we don't get the data until the post fix phase.
            If importMode = True Then
                ' Each pre-requisite GUID is resolved to a local report ID, first as stored and
                ' then trimmed by TrimGuid. A GUID that resolves neither way stops the save with a
                ' message naming it. Empty entries are skipped, such as the single empty element
                ' Import produces from a blank line.
                For Each PreReq In mvarPreReqGUIDs
                    preReqId = 0
                    If String.IsNullOrEmpty(CStr(PreReq)) = False Then
                        guid = CStr(PreReq)
                        preReqId = Helpers.GetSignatureID(session, guid)
                        If preReqId > 0 Then
                            SQLCommand(session, "spPDK_UpdateRptToRpt @ReportID=" & Helpers.MakeStr(ID) & ", @ParentID=" & Str(Helpers.GetSignatureID(session, guid)) & ", @mode='insert'")
                            If Err.Source <> "" Then 'See if there was an error executing sql command
                                GoTo ErrorHandler
                            End If
                        Else
                            'Try again with DraroRo_UID for version 6.0.0 and earlier.
                            guid = Helpers.TrimGuid(PreReq)
                            preReqId = Helpers.GetSignatureID(session, guid)
                            If preReqId > 0 Then
                                SQLCommand(session, "spPDK_UpdateRptToRpt @ReportID=" & Helpers.MakeStr(ID) & ", @ParentID=" & Str(Helpers.GetSignatureID(session, guid)) & ", @mode='insert'")
                                If Err.Source <> "" Then 'See if there was an error executing sql command
                                    GoTo ErrorHandler
                                End If
                            Else
                                Err.Source = "Failed to get signature ID for PreReq: " & guid
                                GoTo ErrorHandler
                            End If
                        End If
                    End If
                Next
            End If

            ' Numeric pre-requisite IDs are inserted in every mode. Val parses each string, so a
            ' non-numeric entry becomes 0.
            For Each PreReq In mvarPreReqIDs
                SQLCommand(session, "spPDK_UpdateRptToRpt @ReportID=" & Helpers.MakeStr(ID) & ", @ParentID=" & Helpers.MakeStr(CInt(Val(PreReq))) & ", @mode='insert'")
                If Err.Source <> "" Then 'See if there was an error executing sql command
                    GoTo ErrorHandler
                End If
            Next

            io.WriteDebugLog(False, "<font color=#0074B4>Delete Existing Fingerprints</font>", "")
            ' Existing components are deleted before each fingerprint saves itself with this
            ' signature as parent, so saving the same signature again does not duplicate them.
            SQLCommand(session, "spPDK_UpdateComponent @RepID=" & Helpers.MakeStr(ID) & ", @mode='delete'")

            io.WriteDebugLog(False, "<font color=#0074B4>Saving Fingerprints</font>", "")
            ' The loop goes through the FingerPrints property, which creates an empty collection
            ' if none exists. It stops at the first fingerprint that leaves an error message on
            ' the session.
            For Each Prnt In FingerPrints.List
                Prnt.Save(session, Me, createCopy, importMode)
                If session.HasErrorMessage Then
                    GoTo ErrorHandler
                End If
            Next
        End If

        ' Keeps the normal path from falling through into ErrorHandler.
        Exit Function

ErrorHandler:
        ' Only errors with a non-empty Source are turned into a session message and a failed save.
        ' Err.Clear stops the error from reaching the next check in the caller.
        If Err.Source <> "" Then
            Save = False
            ErrStr = "An error occurred attempting to save the report." + vbCrLf
            ErrStr = ErrStr & "Number: " & Err.Number & vbCrLf
            ErrStr = ErrStr & "Source: " & Err.Source & vbCrLf
            ErrStr = ErrStr & "Description: " & Err.Description & vbCrLf

            session.SetErrorMessage(ErrStr)
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Fills this object from the report row with the given Report_ID, then loads its OS links, its
    ''' languages (host with languages enabled), its pre-requisite IDs and GUIDs, its global GUID
    ''' (non-host) and its fingerprints. When the report query returns Nothing, the scalar fields
    ''' are reset instead. Errors become a session message rather than an exception.
    ''' </summary>
    Public Sub LoadSignature(ByRef session As Session, ByRef ReportID As Integer, ByRef patch As Patch)

        Dim rs As ADODB.Recordset
        Dim rsOS As ADODB.Recordset
        Dim rsPreReq As ADODB.Recordset

        Dim FingerPrint As FingerPrint
        Dim compGuid As String
        Dim rsComponent As ADODB.Recordset

        Dim DisayData As String

        On Error GoTo ErrorHandler

        ' This assignment must come before LoadLanguages, which queries through the member
        ' session.
        Me.session = session

        rs = SQLCommand(session, "spPDK_GetReports NULL, '" & Helpers.MakeStr(ReportID) & "', NULL, 'Report_ID'")
        If Err.Source <> "" Then 'See if there was an error executing sql command
            GoTo ErrorHandler
        End If
        If rs Is Nothing = False Then
            mvarReportID = Val(ReportID)

            mvarGUID = RSRead(rs, "Draroro_UID", 1)
            mvarPatchID = RSRead(rs, "Bulletin_ID", 3)
            mvarCreatedBy = RSRead(rs, "CreatedBy", 1)
            mvarCreatedDate = RSRead(rs, "CreatedDate", 2)
            mvarLastModifiedBy = RSRead(rs, "LastModifiedBy", 1)
            mvarLastModifiedDate = RSRead(rs, "LastModifiedDate", 2)
            mvarVendorDate = RSRead(rs, "Report_VendorRelDate", 2)
            mvarStatusID = Val(RSRead(rs, "ReportState_ID", 3))
            ' The hidden flag is stored as a number, and any non-zero value means hidden.
            mvarHidden = RSRead(rs, "Report_Hidden", 3) <> 0
            mvarTitle = RSRead(rs, "Report_Name", 1)
            ' Name starts as a copy of the title.
            mvarReportName = mvarTitle
            mvarRptDesc = RSRead(rs, "Report_Description", 1)
            mvarRptVendID = RSRead(rs, "Report_VendorID", 1)
            mvarRptURL = RSRead(rs, "Report_InfoURL", 1)
            ' The status name is looked up from the ID, not read from the row.
            mvarStatus = Helpers.GetStatus(session, mvarStatusID)

            ' OSNames is rebuilt from scratch here, while OSTypes is only appended to.
            mvarOSNames = ""
            rsOS = SQLCommand(session, "spPDK_GetRptToOS '" & Helpers.MakeStr(ReportID) & "', 'Report_ID'")
            If Err.Source <> "" Then 'See if there was an error executing sql command
                GoTo ErrorHandler
            End If
            If rsOS Is Nothing = False Then

                Dim osId As Integer
                Dim oslist As Dictionary(Of String, DataListCache.OSDetails)
                Dim osdtl As DataListCache.OSDetails

                ' OS IDs are resolved through a cached map from the ID as text to OS details. An
                ' ID missing from the map adds neither a short name nor a full name.
                oslist = DataListCache.GetOSIDHash(session)

                While rsOS.EOF = False
                    ' MakeStr returns text, which Option Strict Off converts back to an Integer
                    ' for osId.
                    osId = Helpers.MakeStr(RSRead(rsOS, "OperatingSystem_ID", 3))
                    If oslist.ContainsKey(osId.ToString) = True Then
                        osdtl = oslist(osId.ToString)
                        mvarOSTypes.Add(osdtl.ShortName)

                        ' Full names are normalised and joined with "|"; for example, two OSes
                        ' give "A|B", the same form that Save splits.
                        osdtl.Name = Me.GetRealOSName(osdtl.Name)
                        If mvarOSNames <> "" Then
                            mvarOSNames = mvarOSNames & "|" & osdtl.Name
                        Else
                            mvarOSNames = osdtl.Name
                        End If

                    End If
                    rsOS.MoveNext()
                End While
            End If


            ' LoadLanguages is called with no names here, so it reads this report's languages and
            ' their Selected flags from the database.
            If IsPLHost And gUseLaunguage Then
                LoadLanguages()
                If Err.Source <> "" Then 'See if there was an error executing sql command
                    GoTo ErrorHandler
                End If
            End If

            rsPreReq = SQLCommand(session, "spPDK_GetRptToRpt '" & Helpers.MakeStr(ReportID) & "', 'Report_ID'")
            If Err.Source <> "" Then 'See if there was an error executing sql command
                GoTo ErrorHandler
            End If
            If rsPreReq Is Nothing = False Then
                While rsPreReq.EOF = False
                    ' Pre-requisite IDs and GUIDs come from two queries that differ only in their
                    ' last argument. Both lists are appended to, not cleared.
                    mvarPreReqIDs.Add(RSRead(rsPreReq, "Parent_Report_ID", 3))
                    rsPreReq.MoveNext()
                End While
            End If

            rsPreReq = SQLCommand(session, "spPDK_GetRptToRpt '" & Helpers.MakeStr(ReportID) & "', 'Report_ID GUIDs'")
            If Err.Source <> "" Then 'See if there was an error executing sql command
                GoTo ErrorHandler
            End If
            If rsPreReq Is Nothing = False Then
                While rsPreReq.EOF = False
                    mvarPreReqGUIDs.Add(RSRead(rsPreReq, "DraroRo_UID", 1))
                    rsPreReq.MoveNext()
                End While
            End If

            If Not IsPLHost Then
                ' The global GUID mapped to this local GUID is read only on non-host builds. When
                ' no row exists, the field keeps its earlier value.
                rs = SQLCommand(session, "spPDK_RptToLocalRpt NULL, '" & QuoteSql(mvarGUID) & "', 'GetGlobal'")

                If Err.Source <> "" Then 'See if there was an error executing sql command
                    GoTo ErrorHandler
                End If

                If rs Is Nothing = False Then
                    If rs.EOF = False Then
                        mvarGlobalGUID = RSRead(rs, "Report_GUID", 1)
                    End If
                End If
            End If

            rsComponent = SQLCommand(session, "spPDK_GetComponent NULL, NULL, '" & Helpers.MakeStr(ReportID) & "', 'Report_ID'")
            If Err.Source <> "" Then 'See if there was an error executing sql command
                GoTo ErrorHandler
            End If
            If rsComponent Is Nothing = False Then
                While rsComponent.EOF = False
                    ' Each component row becomes a FingerPrint with a trimmed GUID, which loads
                    ' its own details by component ID. Loading stops at the first fingerprint that
                    ' sets a session error.
                    compGuid = Helpers.TrimGuid(RSRead(rsComponent, "DraroRoComponent_UID", 1))
                    FingerPrint = New FingerPrint
                    FingerPrint.GUID = compGuid
                    FingerPrint.LoadFingerPrint(session, RSRead(rsComponent, "ReportComponent_ID", 1))
                    FingerPrints.Add(FingerPrint)

                    If session.HasErrorMessage Then
                        GoTo ErrorHandler
                    End If
                    rsComponent.MoveNext()
                End While
            End If

            ' A report that was found returns here. The reset below runs only when the report
            ' query returned Nothing.
            Exit Sub
        End If

        'Clear values so stuff doesn't leak from object to object
        mvarReportID = 0
        mvarGUID = ""
        mvarCreatedBy = ""
        mvarCreatedDate = #1/1/1900#
        mvarVendorDate = #1/1/1900#
        mvarStatusID = 0
        mvarStatus = ""
        mvarHidden = False
        mvarTitle = ""
        mvarRptDesc = ""
        mvarRptVendID = ""
        mvarRptURL = ""

        Exit Sub

ErrorHandler:
        ' Same reporting as in Save: an error with a source becomes a session message and is then
        ' cleared.
        If Err.Source <> "" Then
            DisayData = "An error occurred attempting to load the report." + vbCrLf
            DisayData = DisayData & "Number: " & Err.Number & vbCrLf
            DisayData = DisayData & "Source: " & Err.Source & vbCrLf
            DisayData = DisayData & "Description: " & Err.Description & vbCrLf

            session.SetErrorMessage(DisayData)
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Writes this signature as a text file, named by its trimmed GUID inside RepPath, with one
    ''' field per line. It then exports the fingerprints into a sibling folder named "S" plus the
    ''' trimmed GUID, and queues the bulletins of its pre-requisites. It returns False for an empty
    ''' path or GUID, any fingerprint or pre-requisite failure, or an exception. Errors are logged
    ''' and never thrown.
    ''' </summary>
    Public Function Export(ByRef session As Session, ByRef Arch As PatchArchive, ByRef RepPath As String) As Boolean

        Dim ErrString As String = String.Empty
        Dim retVal As Boolean = True
        Dim FilePath As String
        Dim s As StreamWriter
        Dim VarA As Object
        Dim VarB As String = String.Empty
        Dim rs As ADODB.Recordset = New ADODB.Recordset
        Dim bulletinID As Integer = 0
        Dim IsDependent As Boolean = False
        Dim Prnt As FingerPrint
        Dim GlobalGUID As String
        Dim bullGUID As String
        Dim bulletinID2 As Object
        Dim REDContent As String
        Dim bullName As String

        Try
            GlobalGUID = ""


            io.WriteDebugLog(False, "<font color=Blue>Signature.Export() - Begin exporting signature: " & mvarTitle & "</font>", "Export")

            ' The global GUID written to the file comes from this lookup, not from mvarGlobalGUID.
            ' It stays empty on host builds or when no mapping row exists.
            If Not IsPLHost Then
                rs = SQLCommand(session, "spPDK_RptToLocalRpt NULL, '" & QuoteSql(mvarGUID) & "', 'GetGlobal'")

                If rs Is Nothing = False Then
                    If rs.EOF = False Then
                        GlobalGUID = RSRead(rs, "Report_GUID", 1)
                    End If
                End If
            End If


            If String.IsNullOrEmpty(RepPath) = True Then

                ErrString = "<font color=Red>Signature.Export() - Error: Invalid signature path.</font>"
                io.WriteDebugLog(False, ErrString, "")
                io.WriteDebugLog(False, ErrString, "Export")
                io.WriteDebugLog(False, "<font color=Blue>Signature.Export() - End exporting signature: " & mvarTitle & "</font>", "Export")

                ' Both early exits jump past the Try blocks to ExitAndCleanup, which returns False
                ' without creating a file.
                GoTo ExitAndCleanup
            End If

            If String.IsNullOrEmpty(Helpers.TrimGuid(mvarGUID)) = True Then

                ErrString = "<font color=Red>Signature.Export() - Error: Invalid signature GUID.</font>"
                io.WriteDebugLog(False, ErrString, "")
                io.WriteDebugLog(False, ErrString, "Export")
                io.WriteDebugLog(False, "<font color=Blue>Signature.Export() - End exporting signature: " & mvarTitle & "</font>", "Export")

                GoTo ExitAndCleanup
            End If

            ' For example, RepPath "C:\out" and trimmed GUID G give the file "C:\out\G" on
            ' Windows, and the fingerprint folder below becomes "C:\out\SG".
            FilePath = RepPath & System.IO.Path.DirectorySeparatorChar & Helpers.TrimGuid(mvarGUID)

            'Catch exception.
            'Example: FilePath length > 259 (or 260)
            s = New StreamWriter(FilePath, False)
            Try

                ' This line order is the file format. Import reads the same 18 lines in the same
                ' order and reads the last six only when present, so a line inserted in the middle
                ' would shift every later field on import.
                s.WriteLine(mvarGUID)
                s.WriteLine(Me.mvarTitle)
                ' The status is written by name, and Import maps the name back to an ID with
                ' GetStatusID.
                s.WriteLine(Helpers.GetStatus(session, mvarStatusID))
                ' The Boolean is written as its text, "True" or "False", which Import converts
                ' back when assigning it to mvarHidden.
                s.WriteLine(Me.mvarHidden)
                s.WriteLine(Me.mvarReportName)
                s.WriteLine(mvarCreatedBy)
                ' Dates use the 'MM/DD/YYYY hh:mm:ss AM/PM' pattern, and Import parses them back
                ' with ConvertToDate.
                s.WriteLine(Helpers.Format(mvarCreatedDate, "MM/DD/YYYY hh:mm:ss AM/PM"))
                s.WriteLine(mvarLastModifiedBy)
                s.WriteLine(Helpers.Format(mvarLastModifiedDate, "MM/DD/YYYY hh:mm:ss AM/PM"))
                s.WriteLine(mvarOSNames)
                ' Import splits this line and the package line below on "|". The two helpers
                ' must keep producing that separator.
                s.WriteLine(Helpers.GetReportGuids(session, mvarPreReqIDs))
                s.WriteLine(Helpers.GetPackageGuids(mvarPackages.List))
                s.WriteLine(Helpers.Format(mvarVendorDate, "MM/DD/YYYY "))
                ' Import reverses this encoding with DecodeScript.
                s.WriteLine(Helpers.EncodeScript(mvarRptDesc))
                s.WriteLine(Me.mvarRptVendID)
                s.WriteLine(Me.mvarRptURL)
                s.WriteLine(GlobalGUID)
                ' The labels of the selected languages, joined by "|".
                s.WriteLine(Me.LanguageNames())

                ' Fingerprint files go into a folder next to the signature file, which is created
                ' if it is absent.
                VarB = RepPath & System.IO.Path.DirectorySeparatorChar & "S" & Helpers.TrimGuid(mvarGUID)

                If io.FolderExists(VarB) = False Then
                    io.CreateFolder(VarB)
                End If

                ' --------------
                ' export fingerprints
                ' --------------

                If Me.mvarFingerPrints Is Nothing = False Then

                    io.WriteDebugLog(False, "Signature.Export() - Exporting " & mvarFingerPrints.List.Count().ToString & " fingerprints.", "Export")

                    ' A failing fingerprint marks the export as failed, but the loop continues
                    ' with the rest.
                    For Each Prnt In mvarFingerPrints.List
                        If Not Prnt.Export(session, Arch, VarB) Then
                            io.WriteDebugLog(False, "<font color=Red>Signature.Export() - Error - Exporting signature's fingerprints to path: " & VarB & "</font>", "Export")
                            retVal = False
                        End If
                    Next
                End If

                'Added to export pre-reqs
                If retVal = True Then
                    IsDependent = False

                    io.WriteDebugLog(False, "Signature.Export() - Found " & mvarPreReqIDs.Count.ToString & " pre-requsites.", "Export")

                    ' Each pre-requisite report ID is mapped to its bulletin. A bulletin not yet
                    ' in gAllPreReqBulletins is added to both global lists, so each dependent
                    ' bulletin is queued once across all signatures exported in the run. A
                    ' pre-requisite with no bulletin marks failure, but the loop goes on.
                    For Each VarA In mvarPreReqIDs
                        bulletinID = Helpers.GetAssocBulletinID(session, VarA)
                        If bulletinID > 0 Then
                            bullGUID = Helpers.GetBulletinGUID(session, bulletinID)
                            bullName = Helpers.GetBulletinName(session, bulletinID)
                            For Each bulletinID2 In gAllPreReqBulletins
                                If bulletinID2 = bulletinID Then
                                    IsDependent = True
                                End If
                            Next

                            If IsDependent = False Then

                                gPreReqBulletins.Add(bulletinID)
                                gAllPreReqBulletins.Add(bulletinID)
                                io.WriteDebugLog(False, "Signature.Export() - Dependent pre-requisite patch: " & bullGUID & "    " & bullName & " will be exported.", "Export")

                            Else
                                io.WriteDebugLog(False, "Signature.Export() - Dependent pre-requisite patch: " & bullGUID & "    " & bullName & " already exported.", "Export")
                            End If
                        Else

                            io.WriteDebugLog(False, "<font color=Red>Signature.Export() - Error - Unknown associated patch for pre-req signature: " & mvarTitle & "</font>", "Export")
                            retVal = False
                        End If
                        ' Reset so the next pre-requisite starts as not yet exported.
                        IsDependent = False
                    Next
                End If

            Catch ex As Exception
                ' The inner handler covers writing the fields and the child exports.
                retVal = False

                REDContent = "<font color=Red>Signature.Export() - An exception occurred attempting to export the signature file: " & FilePath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
            Finally
                ' Flushed and closed here whether or not writing failed, so the file is released
                ' even after an exception.
                If s Is Nothing = False Then
                    s.Flush()
                    s.Close()
                    s.Dispose()
                End If
            End Try

        Catch ex As Exception
            ' The outer handler catches failures outside the inner Try, such as the StreamWriter
            ' constructor throwing.
            retVal = False

            REDContent = "<font color=Red>Signature.Export() - An exception occurred attempting to export the signature file: " & FilePath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"


        End Try

        ' Any exception text is logged once, to both the main log and the Export log, after both
        ' handlers have run.
        If String.IsNullOrEmpty(REDContent) = False Then
            io.WriteDebugLog(False, REDContent, "")
            io.WriteDebugLog(False, REDContent, "Export")
            REDContent = String.Empty
        End If


        io.WriteDebugLog(False, "<font color=Blue>Signature.Export() - End exporting signature: " & mvarTitle & "</font>", "Export")

        Return retVal

' Reached only through the early-exit GoTo statements above.
ExitAndCleanup:
        Return False
    End Function

    ''' <summary>
    ''' Reads a signature file written by Export into this object, field by field. It imports the
    ''' listed packages from the archive's PKG folder and the fingerprints from the sibling "S"
    ''' folder, and records fixup pairs in shared lists for later resolution. It returns False for
    ''' an empty path, an unknown status on a host, a failing package or fingerprint, or an
    ''' exception. The reason is logged and no exception escapes.
    ''' </summary>
    Public Function Import(ByRef session As Session, ByRef Arch As PatchArchive, ByRef GUID As String, ByRef RepPath As String, ByRef Bull As Patch) As Boolean

        Dim retVal As Boolean = True
        Dim REDContent As String = String.Empty
        Dim D As String = String.Empty
        Dim VarB As String = String.Empty
        Dim StatusName As String = String.Empty
        Dim FilePath As String
        Dim s As StreamReader
        Dim f As Object
        Dim z() As String
        Dim PkgPath As Object
        Dim pack As Package
        Dim Prnt As FingerPrint

        Try

            If String.IsNullOrEmpty(RepPath) = True Then

                REDContent = "<font color=Red>Error: Invalid signature path.</font>"
                io.WriteDebugLog(False, REDContent, "")
                io.WriteDebugLog(False, REDContent, "Import")

                REDContent = String.Empty


                Return False
            End If

            ' As in LoadSignature, the member session serves LoadLanguages and later calls.
            Me.session = session
            ' RepPath is the signature file itself. If opening it throws, the outer Catch handles
            ' the exception.
            s = New StreamReader(RepPath)

            Try


                ' Fields are read in the same order that Export writes them.
                mvarGUID = s.ReadLine()
                mvarTitle = s.ReadLine()

                StatusName = s.ReadLine
                mvarStatus = StatusName
                ' hack which will go patter if status names change fro LMD
                mvarStatusID = Helpers.GetStatusID(session, mvarStatus)
                D = s.ReadLine
                ' Option Strict Off converts the text "True" or "False", as written by Export,
                ' into the Boolean.
                mvarHidden = D
                mvarReportName = s.ReadLine
                mvarCreatedBy = s.ReadLine
                D = s.ReadLine
                mvarCreatedDate = Helpers.ConvertToDate(D)
                mvarLastModifiedBy = s.ReadLine
                D = s.ReadLine
                mvarLastModifiedDate = Helpers.ConvertToDate(D)
                mvarOSNames = s.ReadLine ' OS read here
                Helpers.GetOSTypes(session, mvarOSTypes, mvarOSNames)
                ' check that OSes and status is known

                If IsPLHost = True And mvarStatusID = 0 Then

                    ' On host builds the rest of the file is skipped and the import fails; other
                    ' builds keep the status with ID 0.
                    REDContent = "<font color=Red>Error - The signature cannot be imported because its status """ + StatusName + """ does not exist in the database.</font>"
                    retVal = False

                End If

                If retVal = True Then

                    D = s.ReadLine   ' pre-req signature GUID
                    ' Split on "|" always yields at least one element, so a blank line adds one
                    ' empty GUID, which Save later skips. Each GUID also goes into
                    ' gFixupReport2Report as "localGUID|prereqGUID".
                    z = Split(D, "|")
                    For Each f In z
                        'Enhance the performance of inserting a global report.
                        gFixupReport2Report.Add(mvarGUID & "|" + f)
                        mvarPreReqGUIDs.Add(f)
                    Next

                    D = s.ReadLine ' package guid to AQ file name 
                    ' Each package name is matched against the file names in the archive folder of
                    ' the trimmed bulletin UID, under PKG. A match is imported as a Package and
                    ' added to this signature. A failed import stops this loop and fails the
                    ' signature.
                    z = Split(D, "|")
                    For Each f In z
                        ' as long as the file is in the media file this is all good.
                        PkgPath = Arch.ArchivePath & System.IO.Path.DirectorySeparatorChar & Helpers.TrimGuid(Bull.UID) & System.IO.Path.DirectorySeparatorChar & "PKG"
                        If io.FolderExists(PkgPath) = True Then

                            For Each FilePath In Directory.GetFiles(PkgPath)

                                If Path.GetFileName(FilePath) = f Then


                                    pack = New Package
                                    If pack.Import(session, Arch, System.IO.Path.GetFileName(FilePath), FilePath, Bull) = True Then
                                        Packages.Add(pack)
                                        mvarPackages.Add(pack)
                                    Else

                                        REDContent = "<font color=Red>Error - Importing packages from path: " & PkgPath & "</font>"
                                        retVal = False
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        If retVal = False Then
                            Exit For
                        End If

                        ' Every listed name, whether found or not, is recorded in
                        ' gFixupReport2Package as "localGUID|packageName".
                        gFixupReport2Package.Add(mvarGUID & "|" + f)
                    Next

                    'Added check for end of file on VendorDate field.
                    'Exports from LMD 5 will not have vender date set
                    If retVal = True Then
                        ' Peek returns -1 at end of file, so each trailing field is read only when
                        ' text remains and otherwise keeps its current value. An empty line still
                        ' starts with a line break, so it is read as an empty field.
                        If s.Peek > 0 Then
                            D = s.ReadLine
                            mvarVendorDate = Helpers.ConvertToDate(D)
                        End If

                        If s.Peek > 0 Then
                            D = s.ReadLine
                            mvarRptDesc = Helpers.DecodeScript(D)
                        End If

                        If s.Peek > 0 Then
                            mvarRptVendID = s.ReadLine
                        End If

                        If s.Peek > 0 Then
                            mvarRptURL = s.ReadLine
                        End If

                        If s.Peek > 0 Then
                            'NOTE: This is the global GUID, not DraroRo UID.
                            'For Media Data (AOQ, AOC, AOP) --> this is a false guid
                            mvarGlobalGUID = s.ReadLine

                        End If

                        'Always read languages
                        If s.Peek > 0 Then
                            D = s.ReadLine
                            If IsPLHost And gUseLaunguage Then
                                ' Names from the file select languages only on a host with
                                ' languages enabled; otherwise this line is read and discarded.
                                LoadLanguages(D)
                            End If
                        End If

                        'If the signature being imported has a global GUID, then add it to the table fixupGLb2Report.
                        'The idea is to replace the association "signature global GUID - signature local GUID" by ("signature draroro UID - signature local GUID")
                        'if "signature global GUID - signature draroro UID" exists in table PDirect DB.Signature (probably in the local Signature too).
                        'Only fix up global report GUIDs if there is a global section.
                        If mvarGlobalGUID <> "" And gImportReqs Then
                            'If the report had been already deployed on the current LMD, the entry "report draroro UID - report local GUID" is created in local PDirect DB.Signature.
                            'If the report had not been already deployed on the current LMD, there is no entry in local PDirect DB.Signature
                            gFixGlobal.Add(mvarGUID + "|" + mvarGlobalGUID)
                        End If

                        ' dir names 
                        VarB = Left(RepPath, InStrRev(RepPath, System.IO.Path.DirectorySeparatorChar)) + "S" + Helpers.TrimGuid(mvarGUID)

                        ' if the path exists for these fort the import process them if not bummer bailout.
                        If io.FolderExists(VarB) = True Then

                            ' The folder is the signature file's directory plus "S" and the
                            ' trimmed local GUID, matching Export. For example, the file
                            ' "...\rep\G1" with trimmed GUID G1 gives "...\rep\SG1". A missing
                            ' folder imports no fingerprints and does not fail the import.
                            For Each FilePath In Directory.GetFiles(VarB)

                                Prnt = New FingerPrint
                                ' The first fingerprint that fails to import stops the loop and
                                ' fails the signature.
                                If Prnt.Import(session, Arch, FilePath) Then

                                    FingerPrints.Add(Prnt)
                                Else

                                    REDContent = "<font color=Red>Error - Importing fingerprint(s) from path: " & VarB & "</font>"
                                    retVal = False
                                    Exit For
                                End If
                            Next

                        End If

                    End If

                End If


            Catch ex As Exception
                ' The inner handler covers reading the file; Finally closes the reader either way.
                retVal = False

                REDContent = "<font color=Red>An exception occurred attempting to import the signature file: " & RepPath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
            Finally
                If s Is Nothing = False Then
                    s.Close()
                    s.Dispose()
                End If
            End Try

            ' bigger exception handler.
        Catch ex As Exception
            ' The outer handler catches failures outside the inner Try, such as the StreamReader
            ' constructor throwing.
            retVal = False

            REDContent = "<font color=Red>An exception occurred attempting to import the signature file: " & RepPath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"

        End Try

        ' Any error text is logged once, to both the main log and the Import log.
        If String.IsNullOrEmpty(REDContent) = False Then
            io.WriteDebugLog(False, REDContent, "")
            io.WriteDebugLog(False, REDContent, "Import")

            REDContent = String.Empty
        End If


        Return retVal
    End Function

    ''' <summary>
    ''' Loads two report rows by ID and returns the names of the fields that differ, joined with
    ''' "|". For example, a differing GUID, title and URL give "GUID|TITLE|URL", while title and URL
    ''' alone give "|TITLE|URL" with a leading separator. It returns Nothing when nothing differs.
    ''' The queries use the member session, so LoadSignature or Import must have set it first.
    ''' </summary>
    Public Function Compare(ByRef ReportID1 As Integer, ByRef ReportID2 As Integer) As String

        Dim returnValue As String
        Dim rs As ADODB.Recordset
        Dim rsTemp As ADODB.Recordset
        ' Each array holds the first report at index 1 and the second at index 2; index 0 is not
        ' used.
        Dim DraroRoUid(2) As String
        Dim CreatedBy(2) As String
        Dim CreatedDate(2) As String
        Dim LastModifiedBy(2) As String
        Dim LastModifiedDate(2) As String
        Dim VendorDate(2) As String
        Dim StatID(2) As Short
        Dim Hidden(2) As Short
        Dim Title(2) As String
        Dim ReportDesc(2) As String
        Dim VendorID(2) As String
        Dim InfoURL(2) As String

        returnValue = Nothing

        rs = SQLCommand(session, "spPDK_GetReports NULL, '" + Helpers.MakeStr(ReportID1) + "', NULL, 'Report_ID'")
        ' A failed query shows a message box and returns Nothing, the same value as "no
        ' differences".
        If Err.Source <> "" Then
            MsgBox("error", MsgBoxStyle.OkOnly)
            Exit Function
        End If

        rsTemp = SQLCommand(session, "spPDK_GetReports NULL, '" + Helpers.MakeStr(ReportID2) + "', NULL, 'Report_ID'")
        If Err.Source <> "" Then
            MsgBox("error", MsgBoxStyle.OkOnly)
            Exit Function
        End If

        If rs Is Nothing = False Then
            DraroRoUid(1) = RSRead(rs, "Draroro_UID", 1)
            CreatedBy(1) = RSRead(rs, "CreatedBy", 1)
            CreatedDate(1) = RSRead(rs, "CreatedDate", 2)
            LastModifiedBy(1) = RSRead(rs, "LastModifiedBy", 1)
            LastModifiedDate(1) = RSRead(rs, "LastModifiedDate", 2)
            VendorDate(1) = RSRead(rs, "Report_VendorRelDate", 2)
            StatID(1) = CShort(Val(RSRead(rs, "ReportState_ID", 3)))
            ' The Boolean result is stored in a Short, and both sides use the same conversion, so
            ' equal flags compare equal.
            Hidden(1) = RSRead(rs, "Report_Hidden", 3) <> 0
            Title(1) = RSRead(rs, "Report_Name", 1)
            ReportDesc(1) = RSRead(rs, "Report_Description", 1)
            VendorID(1) = RSRead(rs, "Report_VendorID", 1)
            InfoURL(1) = RSRead(rs, "Report_InfoURL", 1)
        End If

        If rsTemp Is Nothing = False Then
            DraroRoUid(2) = RSRead(rsTemp, "Draroro_UID", 1)
            CreatedBy(2) = RSRead(rsTemp, "CreatedBy", 1)
            CreatedDate(2) = RSRead(rsTemp, "CreatedDate", 2)
            LastModifiedBy(2) = RSRead(rsTemp, "LastModifiedBy", 1)
            LastModifiedDate(2) = RSRead(rsTemp, "LastModifiedDate", 2)
            VendorDate(2) = RSRead(rsTemp, "Report_VendorRelDate", 2)
            StatID(2) = CShort(Val(RSRead(rsTemp, "ReportState_ID", 3)))
            Hidden(2) = RSRead(rsTemp, "Report_Hidden", 3) <> 0
            Title(2) = RSRead(rsTemp, "Report_Name", 1)
            ReportDesc(2) = RSRead(rsTemp, "Report_Description", 1)
            VendorID(2) = RSRead(rsTemp, "Report_VendorID", 1)
            InfoURL(2) = RSRead(rsTemp, "Report_InfoURL", 1)
        End If

        If DraroRoUid(1) <> DraroRoUid(2) Then
            returnValue = "GUID"
        End If

        If CreatedBy(1) <> CreatedBy(2) Then
            returnValue = returnValue & "|CREATEBY"
        End If

        If CreatedDate(1) <> CreatedDate(2) Then
            returnValue = returnValue & "|CREATEDATE"
        End If

        If LastModifiedBy(1) <> LastModifiedBy(2) Then
            returnValue = returnValue & "|MODBY"
        End If

        If LastModifiedDate(1) <> LastModifiedDate(2) Then
            returnValue = returnValue & "|MODDATE"
        End If

        If VendorDate(1) <> VendorDate(2) Then
            returnValue = returnValue & "|VENDATE"
        End If

        If StatID(1) <> StatID(2) Then
            returnValue = returnValue & "|STATID"
        End If

        If Hidden(1) <> Hidden(2) Then
            returnValue = returnValue & "|HIDDEN"
        End If

        If Title(1) <> Title(2) Then
            returnValue = returnValue & "|TITLE"
        End If

        If ReportDesc(1) <> ReportDesc(2) Then
            returnValue = returnValue & "|DESC"
        End If

        If VendorID(1) <> VendorID(2) Then
            returnValue = returnValue & "|VENDID"
        End If

        If InfoURL(1) <> InfoURL(2) Then
            returnValue = returnValue & "|URL"
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Joins the labels of the selected languages with "|". For example, selected English and
    ''' French give "|English|French", which the Mid call below cuts to "English|French".
    ''' </summary>
    Private Function LanguageNames() As String

        Dim lang As Language

        Dim sLang As String

        sLang = ""

        For Each lang In mvarLanguages
            If lang.Selected Then
                sLang = sLang + "|" + lang.Language_Renamed
            End If
        Next

        ' Mid from position 2 drops the leading "|". With no language selected, the result is an
        ' empty string.
        sLang = Mid(sLang, 2)

        LanguageNames = sLang

    End Function

    ''' <summary>
    ''' Rebuilds the language list through the member session. With names given, it reads every
    ''' language and selects one when its label exactly equals one of the names. Without names, it
    ''' reads the languages of the report with this ID, together with their Selected flags.
    ''' </summary>
    Private Sub LoadLanguages(Optional ByRef LanguageNames As String = "")

        Dim rs As ADODB.Recordset
        Dim Language As Language
        Dim f As Object
        Dim LanguageNamesArray() As String
        Dim ReadFromFile As Boolean

        mvarLanguages = New List(Of Language)

        'If LanguageNames is not set, then we get the langauges from the server,
        'otherwise, we must get the languages with that are selected in the file
        ReadFromFile = False
        If LanguageNames <> "" Then ReadFromFile = True
        ' Split of an empty string yields one empty element, but the array is used only when names
        ' were given.
        LanguageNamesArray = Split(LanguageNames, "|")

        If ReadFromFile Then
            rs = SQLCommand(session, "spPDK_GetRptToLng")
        Else
            rs = SQLCommand(session, "spPDK_GetRptToLng " + Helpers.MakeStr(ID))
        End If

        If rs Is Nothing = False Then

            While rs.EOF = False
                Language = New Language
                Language.LanguageID = RSRead(rs, "ReportCode_ID", 3)
                Language.Language_Renamed = RSRead(rs, "ReportCode_Label", 1)
                If ReadFromFile Then
                    Language.Selected = False
                    For Each f In LanguageNamesArray
                        If Language.Language_Renamed = f Then
                            Language.Selected = True
                        End If
                    Next
                Else
                    Language.Selected = RSRead(rs, "Selected", 3)
                End If
                mvarLanguages.Add(Language)

                rs.MoveNext()
            End While
        End If

        Exit Sub

    End Sub

    ''' <summary>
    ''' The same field that Save and LoadSignature fill from Report_ID; 0 makes Save insert a new
    ''' row.
    ''' </summary>
    Public Property ID() As Integer
        Get
            ID = mvarReportID
        End Get
        Set(ByVal value As Integer)
            mvarReportID = value
        End Set
    End Property

    Public Property PatchID() As Integer
        Get
            PatchID = mvarPatchID
        End Get
        Set(ByVal value As Integer)
            mvarPatchID = value
        End Set
    End Property

    Public Property GlobalGUID() As String
        Get

            GlobalGUID = mvarGlobalGUID
        End Get
        Set(ByVal value As String)
            mvarGlobalGUID = value
        End Set
    End Property

    Public Property GUID() As String
        Get

            GUID = mvarGUID
        End Get
        Set(ByVal value As String)
            mvarGUID = value
        End Set
    End Property

    Public Property Description() As String
        Get

            Description = mvarRptDesc
        End Get
        Set(ByVal value As String)
            mvarRptDesc = value
        End Set
    End Property

    Public Property VendorID() As String
        Get

            VendorID = mvarRptVendID
        End Get
        Set(ByVal value As String)
            mvarRptVendID = value
        End Set
    End Property

    Public Property URL() As String
        Get

            URL = mvarRptURL
        End Get
        Set(ByVal value As String)
            mvarRptURL = value
        End Set
    End Property

    ' REPORT TITLE
    Public Property Name() As String
        Get

            Name = mvarReportName
        End Get
        Set(ByVal value As String)
            mvarReportName = value
        End Set
    End Property

    Public Property CreatedDate() As Date
        Get

            CreatedDate = mvarCreatedDate
        End Get
        Set(ByVal value As Date)
            mvarCreatedDate = value
        End Set
    End Property

    Public Property VendorDate() As Date
        Get

            VendorDate = mvarVendorDate
        End Get
        Set(ByVal value As Date)
            mvarVendorDate = value
        End Set
    End Property

    Public Property CreatedBy() As String
        Get

            CreatedBy = mvarCreatedBy
        End Get
        Set(ByVal value As String)
            mvarCreatedBy = value
        End Set
    End Property

    ' used to be status
    Public Property Hidden() As Boolean
        Get

            Hidden = mvarHidden
        End Get
        Set(ByVal value As Boolean)
            mvarHidden = value
        End Set
    End Property

    Public Property StatusID() As Integer
        Get
            StatusID = mvarStatusID
        End Get
        Set(ByVal value As Integer)
            mvarStatusID = value
        End Set
    End Property


    Public Property Title() As String
        Get

            Title = mvarTitle
        End Get
        Set(ByVal value As String)
            mvarTitle = value
        End Set
    End Property

    ''' <summary>
    ''' The getter derives the name from StatusID through the member session. It returns "" until
    ''' LoadSignature or Import has set a session.
    ''' </summary>
    Public Property Status() As String
        Get
            If session Is Nothing = False Then
                Return Helpers.GetStatus(session, mvarStatusID)
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            mvarStatus = value
        End Set
    End Property

    ''' <summary>
    ''' These read-only properties return the live lists, so changes made by callers affect this
    ''' object and what Save writes.
    ''' </summary>
    Public ReadOnly Property OSTypes() As List(Of String)
        Get
            OSTypes = mvarOSTypes
        End Get
    End Property

    Public ReadOnly Property Languages() As List(Of Language)
        Get
            Languages = mvarLanguages
        End Get
    End Property

    Public ReadOnly Property PreReqGUIDs() As List(Of String)
        Get
            PreReqGUIDs = mvarPreReqGUIDs
        End Get
    End Property

    Public ReadOnly Property PreReqIDs() As List(Of String)
        Get
            PreReqIDs = mvarPreReqIDs
        End Get
    End Property

    ''' <summary>
    ''' Created on first read, so callers and Save can add to it without checking for Nothing.
    ''' </summary>
    Public Property FingerPrints() As FingerPrints
        Get

            If mvarFingerPrints Is Nothing Then mvarFingerPrints = New FingerPrints
            FingerPrints = mvarFingerPrints
        End Get
        Set(ByVal value As FingerPrints)
            mvarFingerPrints = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike FingerPrints, this collection is not created on read; the constructor supplies the
    ''' initial one.
    ''' </summary>
    Public Property Packages() As Packages
        Get

            Packages = mvarPackages
        End Get
        Set(ByVal value As Packages)
            mvarPackages = value
        End Set
    End Property

    Public Property LastModifiedDate() As Date
        Get

            LastModifiedDate = mvarLastModifiedDate
        End Get
        Set(ByVal value As Date)
            mvarLastModifiedDate = value
        End Set
    End Property

    Public Property LastModifiedBy() As String
        Get

            LastModifiedBy = mvarLastModifiedBy
        End Get
        Set(ByVal value As String)
            mvarLastModifiedBy = value
        End Set
    End Property

    Public Property OSNames() As String
        Get

            OSNames = mvarOSNames
        End Get
        Set(ByVal value As String)
            mvarOSNames = value
        End Set
    End Property

    Private Sub Class_Terminate_Renamed()
        Dim DisayData As Object = Nothing

    End Sub

    ''' <summary>
    ''' Rebuilds OSNames from OSTypes. It reads every OS and keeps the full names whose short name
    ''' matches a type, ignoring case, in the order the OS query returns them. For example, OSTypes
    ''' {"xp"} and a row with short name "XP" add that row's full name. It uses the member session,
    ''' and a query that returns Nothing leaves OSNames empty.
    ''' </summary>
    Public Sub SyncOSNames()
        Dim HasOS As Boolean
        Dim rs As ADODB.Recordset
        Dim f As Object
        Dim ostype As String

        'must be called after OSTypes is initialized
        mvarOSNames = ""

        rs = SQLCommand(session, "spPDK_GetOS")
        If rs Is Nothing = False Then
            While rs.EOF = False
                HasOS = False
                ostype = RSRead(rs, "OperatingSystem_ShortName", 1)

                For Each f In mvarOSTypes
                    If UCase(ostype) = UCase(f) Then
                        HasOS = True
                    End If
                Next

                If HasOS Then
                    If mvarOSNames <> "" Then
                        mvarOSNames = mvarOSNames & "|" + RSRead(rs, "OperatingSystem_Name", 1)
                    Else
                        mvarOSNames = RSRead(rs, "OperatingSystem_Name", 1)
                    End If
                End If


                rs.MoveNext()
            End While
        End If
    End Sub

    ''' <summary>
    ''' Creates the collections and defaults CreatedDate to the current UTC time, so a new signature
    ''' saved without a date is stamped with its creation time.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()

        Dim IsHidden As Object
        Dim IsPLpro As Object

        mvarOSTypes = New List(Of String)
        mvarLanguages = New List(Of Language)

        mvarPreReqIDs = New List(Of String)
        mvarPreReqGUIDs = New List(Of String)

        mvarPackages = New Packages
        mvarCreatedDate = Date.UtcNow


        mvarStatus = ""

        ' On a host with languages enabled, the list is filled by LoadLanguages with no names.
        ' LoadSignature and Import later replace it.
        If IsPLHost And gUseLaunguage Then
            LoadLanguages()
        End If


        IsPLpro = False
        IsHidden = False

    End Sub

    ''' <summary>
    ''' Runs the initializer, so every instance starts with its lists, Packages collection and
    ''' default date.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Removes the report's OS links, report-to-report links, summary, package links and components
    ''' by ID, and only then removes the report row itself.
    ''' </summary>
    Public Sub Delete(ByRef session As Session)
        SQLCommand(session, "spPDK_RemoveReportsToOss @ReportID = '" + Helpers.MakeStr(ID) + "'")
        SQLCommand(session, "spPDK_RemoveReportsToReports @ReportID = '" + Helpers.MakeStr(ID) + "'")
        SQLCommand(session, "spPDK_RemoveReportSummaryBase @ReportID = '" + Helpers.MakeStr(ID) + "'")
        SQLCommand(session, "spPDK_RemoveReportToPackage @ReportID = '" + Helpers.MakeStr(ID) + "'")
        SQLCommand(session, "spPDK_RemoveComponent @ReportID = '" + Helpers.MakeStr(ID) + "'")
        SQLCommand(session, "spPDK_RemoveReport @ReportID = '" + Helpers.MakeStr(ID) + "'")
    End Sub

End Class
