Imports System
Imports System.IO
Imports System.Math
Imports Microsoft.VisualBasic
Imports ADODB
Imports System.Runtime.InteropServices
''' <summary>
''' Patch holds one bulletin's header fields and three lazily created child collections (codes,
''' signatures and packages). It moves that data between the database, through stored procedures,
''' and a folder-based archive through Export and Import. Header fields are always written or read
''' before the children, because child saves and loads use the bulletin ID or GUID that the header
''' step establishes.
''' </summary>
<ComClass(Patch.ClassId, Patch.InterfaceId, Patch.EventsId)> _
Public Class Patch

    ''' <summary>
    ''' These three constants feed the ComClass attribute as the COM class, interface and events
    ''' identifiers, so changing any of them changes the identity that COM clients bind to.
    ''' </summary>
    Public Const ClassId As String = "3e210b83-d3f6-4ddf-86f8-b67443367c13"
    Public Const InterfaceId As String = "1a1700ad-656c-4a25-89ef-229b3d36c713"
    Public Const EventsId As String = "130a7c3d-4c73-4cb4-ae51-9c6e0bc818b3"

    ''' <summary>
    ''' Save writes these header fields to the bulletin row and Load reads them back. Export writes
    ''' them one per line in a fixed order, and Import reads them in that same order, so adding a
    ''' field means changing all four methods together.
    ''' </summary>
    Private mvarTitle As String
    Private mvarIdentifier As String
    Private mvarHyperlink As String
    Private mvarDescription As String
    Private mvarImpactID As Integer
    Private mvarVendorID As Integer
    Private mvarStatusID As Integer
    Private mvarReleaseDate As Date
    Private mvarModifiedDate As Date
    Private mvarCreatedBy As String
    Private mvarHidden As Boolean

    'local variable(s) to hold property value(s)
    Private mvarBulletinID As Integer   'local copy
    ''' <summary>
    ''' The GUID is the key Save uses to find the row it just wrote. It also names this patch's
    ''' export folder and file. When it is empty, Save creates a new one and Export refuses to run.
    ''' </summary>
    Private mvarGUID As String 'local copy

    ''' <summary>
    ''' The child collections start as Nothing and are built on first access by their properties.
    ''' LoadCodes, LoadReports, LoadPackages and Import only append to them, so loading twice into
    ''' the same instance adds the rows again.
    ''' </summary>
    Private mvarSignatures As Signatures
    Private mvarPackages As Packages
    Private mvarCodes As Codes

    ''' <summary>
    ''' The field behind Status is separate from the StatusID field. Import appends it after a "%"
    ''' when it names the TEMP folders it stages package files into.
    ''' </summary>
    Private mvarStatus As Short                   'local copy

    ''' <summary>
    ''' Only read and written through the Cached property. Nothing else in this class looks at it.
    ''' </summary>
    Private mvarCached As Boolean
    ''' <summary>
    ''' Only doImport sets this flag. Once it is True, Load returns at once, so values read from an
    ''' archive are not replaced by a database read.
    ''' </summary>
    Private mvarIsPatchLoaded As Boolean = False
    'This value is only used during PLHost Bulletin imports
    Private mvarVersion As String

    'Export Related Constants
    Private Const RptPath As String = "RPT"
    ''' <summary>
    ''' These are the subfolder names under each patch's archive folder. Export creates them and
    ''' Import looks for them, so both sides must use the same names.
    ''' </summary>
    Private Const PkgPath As String = "PKG"
    Private Const DatPath As String = "DAT"
    Private Const CVEPath As String = "CVE"

    ''' <summary>
    ''' Stores the version string, then loads through doLoad. vulID goes into the Integer ID field,
    ''' so it must be numeric text.
    ''' </summary>
    Public Sub doSimpleCache(ByRef session As Session, ByVal vulName As String, ByVal vulID As String, ByVal version As String)
        mvarBulletinID = vulID
        mvarVersion = version
        doLoad(session, vulID)
    End Sub

    ''' <summary>
    ''' Sets the ID first because Load builds its query from the ID property. Load does nothing if
    ''' this instance was already filled by an import.
    ''' </summary>
    Public Sub doLoad(ByRef session As Session, ByVal vulID As String)
        mvarBulletinID = vulID
        Load(session)
    End Sub

    ''' <summary>
    ''' Runs Import and then marks the patch as loaded, whatever Import returned. Any later Load
    ''' call on this instance therefore leaves the imported values alone.
    ''' </summary>
    Friend Sub doImport(ByRef session As Session, _
                        ByRef Arch As PatchArchive, _
                        ByRef GUID As String, _
                        Optional ByRef ImportNum As Short = 0)
        Import(session, Arch, GUID, ImportNum)
        mvarIsPatchLoaded = True
    End Sub

    ''' <summary>
    ''' Writes the header row through one stored procedure call, then reads the row back by GUID to
    ''' learn its database ID. It then saves CVE codes (when UseCodes allows) and signatures with
    ''' their packages under that ID. Returns True only if the first command returned a recordset
    ''' and nothing in SaveReports set a session error. In all other cases it returns False and,
    ''' when Err holds a source, leaves a formatted message on the session.
    ''' </summary>
    Public Function Save(ByRef session As Session, ByVal createCopy As Boolean, ByVal importMode As Boolean) As Boolean

        On Error GoTo HandleError
        Dim RS As Recordset
        Dim Query As String
        Dim TmpCode As Code
        Dim ErrMsg As String

        ' An empty creator is filled from XMLParse.CompanyName. When that is empty or "Unknown", a
        ' fixed literal is used instead.
        If (String.IsNullOrEmpty(mvarCreatedBy)) Then
            If (Not String.IsNullOrEmpty(XMLParse.CompanyName) AndAlso XMLParse.CompanyName <> "Unknown") Then
                mvarCreatedBy = XMLParse.CompanyName
            Else ' PLHOST-400
                mvarCreatedBy = "Fendelor Security, Inc."
            End If
        End If

        ' A copy always gets a fresh GUID. The lookup by GUID after the update then finds the row
        ' written under that new GUID, not the row of the bulletin it was copied from.
        If ((createCopy = True) Or (mvarGUID = "")) Then
            mvarGUID = CreateGUID()
        End If

        WriteDebugLog(False, "<font color=#0074B4>Saving Bulletin """ & mvarTitle & """</font>", "")
        ' PLHost mode calls a different procedure and adds the @Destroy argument further down.
        ' Both procedures take the same named parameters otherwise.
        If (IsPLHost) Then
            Query = "spPDK_UpdateHostBulletins "
        Else
            Query = "spPDK_UpdateBulletins "
        End If
        ' FixString limits the title to 120 and the space-stripped description to 3498 characters.
        ' The other text values only have their single quotes doubled before being placed inside
        ' quotes.
        Query &= "@BullName='" + FixString(mvarTitle, 120) + "'"
        Query &= ", @BullDesc='" + FixString(RemoveSpace(mvarDescription), 3498) + "'"
        Query &= ", @ImpactID='" & MakeStr(mvarImpactID) & "'"
        Query &= ", @CreatedBy='" & Replace(mvarCreatedBy, "'", "''") & "'"
        If (mvarHidden) Then
            Query &= ", @Hidden='1' "
        Else
            Query &= ", @Hidden='0' "
        End If
        Query &= ", @BullVendorID='" & Replace(mvarIdentifier, "'", "''") & "'"
        Query &= ", @BullVendorRel='" & Format(mvarReleaseDate, "YYYY-MM-DD hh:mm:ss.000") & "'"
        Query &= ", @InfoURL='" & Replace(mvarHyperlink, "'", "''") & "'"
        ' A StatusID of zero converts to False, so @StateID is left out entirely rather than sent
        ' as 0.
        If (mvarStatusID) Then
            Query &= ", @StateID='" & MakeStr(mvarStatusID) & "'"
        End If
        Query &= ", @ModBy='" & Replace(XMLParse.CompanyName, "'", "''") & "'"
        ' In import mode the modified date read from the archive is kept and @ModDate is not sent.
        ' Otherwise the date is stamped with the current UTC time and sent.
        If (Not (importMode)) Then
            mvarModifiedDate = Date.UtcNow
            Query &= ", @ModDate='" & Format(mvarModifiedDate, "YYYY-MM-DD hh:mm:ss.000") & "'"
        End If
        Query &= ", @GUID='" & Replace(mvarGUID, "'", "''") & "'"
        Query &= ", @VendorID='" & MakeStr(mvarVendorID) & "'"
        If (IsPLHost) Then
            ' Status ID 39 is the only value that sets @Destroy to 1. Every other status sends 0.
            If (mvarStatusID = 39) Then
                Query &= ", @Destroy='1'"
            Else
                Query &= ", @Destroy='0'"
            End If
        End If

        RS = SQLCommand(session, Query)
        If (Err.Source <> "") Then GoTo HandleError
        ' If the update returns no recordset, every later step is skipped. Control falls through
        ' to HandleError and the method returns False.
        If (IsNothing(RS) = False) Then
            WriteDebugLog(False, "<font color=#0074B4>Confirming Bulletin Existence</font>", "")
            ' The ID property reads the field that this lookup assigns, and every code and report
            ' save below uses ID. The lookup must therefore stay ahead of them. With no matching
            ' row, the ID keeps its previous value, which is 0 for a never-loaded patch.
            Query = "spPDK_GetBulletins @GUID='" & Replace(mvarGUID, "'", "''") & "', @SearchField='DraroRo_UID'"
            RS = SQLCommand(session, Query)
            If (IsNothing(RS) = False) Then
                If (RS.EOF = False) Then
                    mvarBulletinID = RSRead(RS, "Bulletin_ID", 1)
                    mvarModifiedDate = RSRead(RS, "LastModifiedDate", 2)
                    WriteDebugLog(False, "<font color=#0074B4>Bulletin Existence Confirmed</font>", "")
                End If
            End If

            If (UseCodes(session)) Then
                WriteDebugLog(False, "<font color=#0074B4>Checking CVE Codes</font>", "")
                ' On import, every existing code association of the bulletin is removed first.
                ' Saving the codes below then replaces the stored set instead of adding to it.
                If (importMode) Then
                    WriteDebugLog(False, "<font color=#0074B4>" & "Removing the CVE Code associations for Bulletin ID: " & ID.ToString & "</font>", "")
                    RS = SQLCommand(session, "spPDK_GetCodes @BulletinID='" & mvarBulletinID & "', @SearchField='Bulletin_ID'")
                    If (IsNothing(RS) = False) Then
                        Do While (RS.EOF = False)
                            WriteDebugLog(False, "<font color=#0074B4>Removing CVE Code</font>", "")
                            Query = "spPDK_RemoveCVE @Bulletin_ID=" & mvarBulletinID & ", @BulletinCode_ID="
                            Query &= RSRead(RS, "BulletinCode_ID", 3)
                            SQLCommand(session, Query)
                            If (Err.Source <> "") Then GoTo HandleError
                            RS.MoveNext()
                        Loop
                    End If
                End If

                WriteDebugLog(False, "<font color=#0074B4>Importing CVE Codes</font>", "")
                ' Nothing entries in the collection are skipped. Each remaining code is saved
                ' against the bulletin ID found above.
                For Each TmpCode In Codes
                    If (IsNothing(TmpCode) = False) Then
                        WriteDebugLog(False, "<font color=#0074B4>" & "Saving code for bulletin ID: " & ID.ToString & "</font>", "")
                        TmpCode.SaveCode(session, ID, createCopy, importMode)
                    End If
                Next TmpCode
            End If
            ' Signature and package failures show up only as a session error message, so that is
            ' checked here rather than Err.
            SaveReports(session, ID, createCopy, importMode)
            If (session.HasErrorMessage) Then
                GoTo HandleError
            End If
            Return True
        End If
' This label is reached both by GoTo and by falling out of the If above. A message is only built
' when Err has a source. Err is cleared so the error state does not leak into the caller's next
' check.
HandleError:
        If (Err.Source <> "") Then
            ErrMsg = "An error occurred attempting to save the bulletin." & vbCrLf
            ErrMsg &= "Number: " & Err.Number & vbCrLf
            ErrMsg &= "Source: " & Err.Source & vbCrLf
            ErrMsg &= "Description: " & Err.Description & vbCrLf
            session.SetErrorMessage(ErrMsg)
            Err.Clear()
        End If
        Return False
    End Function


    ''' <summary>
    ''' Reads the bulletin row for the current ID into the header fields. If no recordset comes
    ''' back, every field is reset to its default. It then loads codes (only when UseCodes allows)
    ''' and the signatures with their packages. A failure in any step is wrapped into one session
    ''' error message.
    ''' </summary>
    Public Sub Load(ByRef session As Session)

        Dim ErrMsg As String
        Dim RS As Recordset

        On Error GoTo HandleError
        ' A patch filled by doImport keeps its archive values, and this returns without touching
        ' the collections.
        If (mvarIsPatchLoaded) Then
            Exit Sub
        End If

        ' Clears leftover error state so the Err.Source check after the query reacts only to this
        ' query.
        Err.Clear()

        ' Arguments are positional: NULL, the ID as text, an empty string, and the search field
        ' name.
        RS = SQLCommand(session, "spPDK_GetBulletins NULL, '" & ID & "', '', 'Bulletin_ID'")
        If (Err.Source <> "") Then GoTo HandleError

        If (IsNothing(RS) = False) Then
            ' The ID is already an Integer, so Val round-trips it through text.
            mvarBulletinID = Val(ID)
            mvarTitle = RSRead(RS, "Bulletin_Name", 1)
            mvarHyperlink = RSRead(RS, "Bulletin_InfoURL", 1)
            mvarDescription = RSRead(RS, "Bulletin_Description", 1)
            mvarIdentifier = RSRead(RS, "Bulletin_VendorID", 1)
            mvarImpactID = Val(RSRead(RS, "ReportImpact_ID", 3))
            mvarVendorID = Val(RSRead(RS, "Vendor_ID", 3))
            ' A null state column leaves StatusID at whatever value it held before this call.
            If (Not IsDBNull(RSRead(RS, "ReportState_ID", 3))) Then
                mvarStatusID = Val(RSRead(RS, "ReportState_ID", 3))
            End If
            mvarReleaseDate = RSRead(RS, "Bulletin_VendorRelDate", 2)
            mvarModifiedDate = RSRead(RS, "LastModifiedDate", 2)
            ' Any nonzero stored value counts as hidden.
            mvarHidden = (RSRead(RS, "Bulletin_Hidden", 3) <> 0)
            mvarCreatedBy = RSRead(RS, "CreatedBy", 1)
            mvarGUID = RSRead(RS, "Draroro_UID", 1)
        Else
            mvarBulletinID = 0
            mvarTitle = ""
            mvarHyperlink = ""
            mvarDescription = ""
            mvarIdentifier = ""
            mvarImpactID = 0
            mvarVendorID = 0
            mvarStatusID = 0
            mvarReleaseDate = #1/1/1900#
            mvarModifiedDate = #1/1/1900#
            mvarHidden = False
            mvarCreatedBy = ""
            mvarGUID = ""
        End If

        'Load child data - only if we can
        If (UseCodes(session)) Then
            ' Codes are only loaded when UseCodes allows. A failure inside stops the load before
            ' any reports are read.
            LoadCodes(session, ID)
            If session.HasErrorMessage Then
                GoTo HandleError
            End If
        End If
        'Load child collections
        LoadReports(session, ID)
        ' LoadReports reports its own failures through the session message, so that is what is
        ' checked here.
        If session.HasErrorMessage Then
            GoTo HandleError
        End If

        RS = Nothing
        Exit Sub

HandleError:
        ' The Or also sends session errors raised by child loads through here, with the existing
        ' session message placed after the load prefix. The Number, Source and Description lines
        ' can then be empty, because Err itself holds nothing.
        If Not Err.Source = "" Or session.HasErrorMessage Then
            ErrMsg = "An error occurred attempting to load the patch." & vbCrLf & session.GetErrorMessage()
            ErrMsg += "Number: " & Err.Number & vbCrLf
            ErrMsg += "Source: " & Err.Source & vbCrLf
            ErrMsg += "Description: " & Err.Description & vbCrLf
            session.SetErrorMessage(ErrMsg)
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Queries the code rows for the bulletin and builds one Code object for each row with a
    ''' nonzero BulletinCode_ID. Each object loads its own details. The first failure stops the
    ''' loop, with the message left on the session.
    ''' </summary>
    Private Sub LoadCodes(ByRef session As Session, ByRef BulletinID As String)

        Dim RS As Recordset
        Dim CodeID As Integer
        Dim TmpCode As Code
        Dim ErrMsg As String

        On Error GoTo HandleError
        RS = SQLCommand(session, "spPDK_GetCodes '" & BulletinID & "', NULL, NULL, 'Bulletin_ID'")
        If (Err.Source <> "") Then GoTo HandleError

        If (IsNothing(RS) = False) Then
            Do While (RS.EOF = False)
                CodeID = RSRead(RS, "BulletinCode_ID", 3)
                ' A zero or missing code ID converts to False, so that row is skipped silently.
                If (CodeID) Then
                    'Create new Code object
                    TmpCode = New Code
                    TmpCode.CodeID = CodeID
                    TmpCode.LoadCode(session, CodeID)
                    ' The code is added before the error check, so a code whose LoadCode failed
                    ' still sits in the collection when the method exits.
                    Codes.Add(TmpCode)
                    If session.HasErrorMessage Then
                        GoTo HandleError
                    End If
                End If
                RS.MoveNext()
            Loop
        End If

        RS = Nothing
        Exit Sub
HandleError:
        If Not Err.Source = "" Then
            ErrMsg = "An error occurred attempting to load the bulletin codes." & vbCrLf
            ErrMsg = ErrMsg & "Number: " & Err.Number & vbCrLf
            ErrMsg = ErrMsg & "Source: " & Err.Source & vbCrLf
            ErrMsg = ErrMsg & "Description: " & Err.Description & vbCrLf
            session.SetErrorMessage(ErrMsg)
            Err.Clear()
        End If
        RS = Nothing
    End Sub

    ''' <summary>
    ''' Reads each report row of the bulletin into a Signature. The signature gets its GUID from
    ''' DraroRo_UID and is loaded by Report_ID with this patch as its parent. That report's packages
    ''' are then loaded, so each signature exists before its packages are linked to it. The first
    ''' failure stops the loop.
    ''' </summary>
    Private Sub LoadReports(ByRef session As Session, ByRef BulletinID As String)
        Dim RS As Recordset
        Dim ReportID As String
        Dim Sig As Signature
        Dim ErrMsg As String
        Dim index As Integer

        On Error GoTo HandleError
        'BEGIN DEBUG LOAD CODE
        index = 1
        'END DEBUG LOAD CODE

        RS = SQLCommand(session, "spPDK_GetReports '" & BulletinID & "', NULL, NULL, 'Bulletin_ID'")
        If (Err.Source <> "") Then GoTo HandleError

        If (IsNothing(RS) = False) Then
            Do While (RS.EOF = False)
                ReportID = RSRead(RS, "DraroRo_UID", 1)
                Sig = New Signature
                Sig.GUID = ReportID
                Sig.LoadSignature(session, RSRead(RS, "Report_ID", 1), Me)
                ' Like the codes, the signature is added before its load error is checked, so a
                ' failed signature stays in the collection.
                Signatures.Add(Sig)
                If session.HasErrorMessage Then
                    GoTo HandleError
                End If

                'Load child objects (packages)
                LoadPackages(session, RSRead(RS, "Report_ID", 1), Sig)

                If session.HasErrorMessage Then
                    GoTo HandleError
                End If

                'BEGIN DEBUG LOAD CODE
                index = index + 1
                'END DEBUG LOAD CODE

                RS.MoveNext()
            Loop
        End If

        RS = Nothing
        Exit Sub
HandleError:
        If (Err.Source <> "") Then
            ErrMsg = "An error occurred attempting to load the bulletin report." & vbCrLf
            ErrMsg = ErrMsg & "Number: " & Err.Number & vbCrLf
            ErrMsg = ErrMsg & "Source: " & Err.Source & vbCrLf
            ErrMsg = ErrMsg & "Description: " & Err.Description & vbCrLf
            session.SetErrorMessage(ErrMsg)
            Err.Clear()
        End If
        RS = Nothing
    End Sub

    ''' <summary>
    ''' Outside PLHost mode, it first deletes the report summary rows for every report already
    ''' stored for the bulletin. Each signature is then either deleted with its packages (status ID
    ''' 39) or saved followed by its packages. A signature whose own save fails is retried once
    ''' after all the others. A second failure, or any package failure, ends the method with the
    ''' session message set.
    ''' </summary>
    Private Sub SaveReports(ByRef session As Session, ByRef BulletinID As String, ByVal createCopy As Boolean, ByVal importMode As Boolean)

        On Error GoTo HandleError
        Dim ErrMsg As String
        Dim ReportID As Integer
        Dim Query As String
        Dim RS As Recordset
        ' The cleanup uses the reports stored in the database, not the in-memory signatures, so
        ' stored reports that are no longer in the collection also lose their summary rows.
        If (IsPLHost = False) Then
            Query = "spPDK_GetReports @BulletinID=" & BulletinID & ", @SearchField='Bulletin_ID'"
            RS = SQLCommand(session, Query)
            If (IsNothing(RS) = False) Then
                WriteDebugLog(False, "<font color=#0074B4>Cleaning the Report Summary table</font>", "")
                Do While (RS.EOF = False)
                    ReportID = RSRead(RS, "Report_ID", 3)
                    Query = "spPDK_UpdateRptSummary @ReportID=" & MakeStr(ReportID) & ", @mode='delete'"
                    SQLCommand(session, Query)
                    If (Err.Source <> "") Then GoTo HandleError
                    RS.MoveNext()
                Loop
            End If
        End If
        ' In copy mode, status ID 39 signatures are dropped from the collection first. The loop
        ' below then neither saves nor deletes them.
        If createCopy Then
            For Each sig As Signature In Signatures.List
                If sig.StatusID = 39 Then
                    Signatures.Remove(sig.GUID)
                End If
            Next
        End If
        Dim deferredSignatures As New List(Of Signature)
        ' Clears any earlier session message. Otherwise the first HasErrorMessage check would
        ' wrongly defer a signature that saved without error.
        session.ClearErrorMessage()
        For Each sig As Signature In Signatures.List

            If (sig.StatusId = 39) Then
                sig.Delete(session)
                For Each pkg As Package In sig.Packages.List
                    pkg.Delete(session)
                Next
            Else
                ' A failed signature save is deferred and its message cleared, but its packages
                ' are still saved right away. Only a package error aborts at this point.
                sig.Save(session, Me, createCopy, importMode)
                If session.HasErrorMessage Then
                    deferredSignatures.Add(sig)
                    session.ClearErrorMessage()
                End If
                SavePackages(session, sig, createCopy, importMode)
                If session.HasErrorMessage Then
                    GoTo HandleError
                End If
            End If
        Next
        ' LS-36126 fixed
        For Each sig As Signature In deferredSignatures
            ' This is the second and last attempt. For example, if signatures A, B and C are saved
            ' and B fails, the order becomes A, C and then B again. If B fails a second time, the
            ' method stops with B's message on the session.
            sig.Save(session, Me, createCopy, importMode)
            If session.HasErrorMessage Then
                GoTo HandleError
            End If
        Next

        Exit Sub
HandleError:
        If (Err.Source <> "") Then
            ErrMsg = "An error occurred attempting to save the bulletin report." & vbCrLf
            ErrMsg = ErrMsg & "Number: " & Err.Number & vbCrLf
            ErrMsg = ErrMsg & "Source: " & Err.Source & vbCrLf
            ErrMsg = ErrMsg & "Description: " & Err.Description & vbCrLf
            session.SetErrorMessage(ErrMsg)
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Drops every package link of the report, then saves each package and links it again by GUID.
    ''' After a full run, the stored links match Report.Packages exactly. The first failure stops
    ''' the loop, leaving the remaining packages unlinked.
    ''' </summary>
    Private Sub SavePackages(ByRef session As Session, ByRef Report As Signature, ByVal createCopy As Boolean, ByVal importMode As Boolean)
        Dim ErrMsg As String
        Dim TmpPackage As Package

        On Error GoTo HandleError

        ' The delete must come before the inserts. Otherwise links to packages that were removed
        ' from the report would remain in the database.
        DisassociatePackages(session, Report)
        If (session.HasErrorMessage) Then
            GoTo HandleError
        End If

        For Each TmpPackage In Report.Packages.List
            TmpPackage.SavePackage(session, createCopy, importMode)
            If (session.HasErrorMessage) Then
                GoTo HandleError
            End If
            WriteDebugLog(False, "<font color=#0074B4>Updating Report to Package Association</font>", "")
            SQLCommand(session, "spPDK_UpdateRptToPkg @ReportID=" & MakeStr(Report.ID) & ", @PackageID='" & Replace(TmpPackage.GUID, "'", "''") & "', @mode='insert'")
            If (session.HasErrorMessage) Then
                GoTo HandleError
            End If
        Next

        Exit Sub
HandleError:
        If (Err.Source <> "") Then
            ErrMsg = "An error occurred attempting to save the bulletin package." & vbCrLf
            ErrMsg = ErrMsg & "Number: " & Err.Number & vbCrLf
            ErrMsg = ErrMsg & "Source: " & Err.Source & vbCrLf
            ErrMsg = ErrMsg & "Description: " & Err.Description & vbCrLf
            session.SetErrorMessage(ErrMsg)
            Err.Clear()
        End If

        ' Releases the loop variable on both the normal path and the error path.
        TmpPackage = Nothing
    End Sub

    ''' <summary>
    ''' A single call removes every report-to-package link for the report's ID. Only errors raised
    ''' through Err are turned into a session message here.
    ''' </summary>
    Private Sub DisassociatePackages(ByRef session As Session, ByRef Report As Signature)
        Dim ErrMsg As String
        On Error GoTo HandleError

        WriteDebugLog(False, "<font color=#0074B4>Delete Existing Report to Package Association</font>", "")
        SQLCommand(session, "spPDK_UpdateRptToPkg @ReportID=" & MakeStr(Report.ID) & ", @mode='delete'")
        Exit Sub

HandleError:
        If Not Err.Source = "" Then
            ErrMsg = "An error occurred attempting to disassociate packages from a signiture." & vbCrLf
            ErrMsg = ErrMsg & "Number: " & Err.Number & vbCrLf
            ErrMsg = ErrMsg & "Source: " & Err.Source & vbCrLf
            ErrMsg = ErrMsg & "Description: " & Err.Description & vbCrLf
            session.SetErrorMessage(ErrMsg)
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Writes the patch into Arch.ArchivePath under a folder named by the trimmed GUID. That folder
    ''' holds a header file with the same name, plus CVE, RPT, PKG and DAT subfolders filled by the
    ''' child objects' own Export methods. Each stage runs only if the previous one succeeded.
    ''' Returns False on an empty archive path or GUID, on any child failure, or on an exception,
    ''' and every failure is logged to both logs.
    ''' </summary>
    Friend Function Export(ByRef session As Session, ByRef Arch As PatchArchive) As Boolean
        Dim ErrMsg As String = String.Empty
        Dim RetVal As Boolean = True

        'Required for generating zips
        Dim PF As StreamWriter = Nothing
        Dim DestPath As String = String.Empty
        Dim ReportsPath As String = String.Empty
        Dim PackagesPath As String = String.Empty
        Dim PatchFilePath As String = String.Empty
        Dim DatFilePath As String = String.Empty
        Dim CodeIndex As Short = 0

        'Objects used during export
        Dim Report As Signature
        Dim Code As Code
        Dim Package As Package

        Try
            ' These checks return before any folder or file is created, so a bad call leaves
            ' nothing on disk.
            If (String.IsNullOrEmpty(Arch.ArchivePath)) Then
                ErrMsg = "<font color=Red>Patch.Export() - Error: Invalid patch file path.</font>"
                WriteDebugLog(False, ErrMsg, "")
                WriteDebugLog(False, ErrMsg, "Export")
                ErrMsg = String.Empty
                Return False
            End If
            If (String.IsNullOrEmpty(mvarGUID)) Then
                ErrMsg = "<font color=Red>Patch.Export() - Error: Invalid patch GUID.</font>"
                WriteDebugLog(False, ErrMsg, "")
                WriteDebugLog(False, ErrMsg, "Export")
                ErrMsg = String.Empty
                Return False
            End If

            WriteDebugLog(False, "<font color=Red>Patch.Export() - Begin export of patch " & mvarGUID & ".</font>", "Export")

            'Set the destination folder path
            DestPath = Arch.ArchivePath & System.IO.Path.DirectorySeparatorChar & TrimGuid(mvarGUID)
            ' Existing folders are reused. The header file below is opened with append set to
            ' False, so it is overwritten.
            If (FolderExists(DestPath) = False) Then
                CreateFolder(DestPath)
            End If

            'Write all the Bulletin properties
            PatchFilePath = DestPath & System.IO.Path.DirectorySeparatorChar & TrimGuid(mvarGUID)
            ' Writes 12 lines in the order Import reads them. Impact, vendor and status go out as
            ' names from GetImpact, GetVendor and GetStatus, and Import maps them back to IDs with
            ' GetImpactID, GetVendorID and GetStatusID.
            PF = New StreamWriter(PatchFilePath, False)
            Try
                PF.WriteLine(mvarTitle)
                PF.WriteLine(mvarIdentifier)
                PF.WriteLine(mvarHyperlink)

                ' Import passes this line to DecodeScript, so the two encodings must stay paired.
                PF.WriteLine(EncodeScript(mvarDescription))

                PF.WriteLine(GetImpact(session, mvarImpactID))
                PF.WriteLine(GetVendor(session, mvarVendorID))
                PF.WriteLine(GetStatus(session, mvarStatusID))

                ' The format string leaves a trailing space. Import trims spaces from the release
                ' date line before ConvertToDate.
                PF.WriteLine(Format(mvarReleaseDate, "MM/DD/YYYY "))
                PF.WriteLine(mvarCreatedBy)
                ' A Boolean is written as its text form, and Import assigns that text straight
                ' back to the Boolean field.
                PF.WriteLine(mvarHidden)
                PF.WriteLine(mvarGUID)

                PF.WriteLine(Format(mvarModifiedDate, "MM/DD/YYYY hh:mm:ss "))

                'Create the CVE directory
                If (UseCodes(session)) Then
                    DatFilePath = DestPath & System.IO.Path.DirectorySeparatorChar & CVEPath
                    If (FolderExists(DatFilePath) = False) Then
                        CreateFolder(DatFilePath)
                    End If

                    ' Codes without a label only log a warning and are left out of the archive.
                    ' The first code whose Export fails stops the loop and sets the result to
                    ' False.
                    For CodeIndex = 0 To Codes.List.Length - 1
                        Code = Codes.List(CodeIndex)
                        If (IsNothing(Code) = False) Then
                            If (String.IsNullOrEmpty(Code.Label) = False) Then
                                If (Code.Export(session, Arch, DatFilePath) = False) Then
                                    ErrMsg = "<font color=Red>Patch.Export() - Error: Exporting CVE codes.</font>"
                                    WriteDebugLog(False, ErrMsg, "")
                                    WriteDebugLog(False, ErrMsg, "Export")
                                    ErrMsg = String.Empty
                                    RetVal = False
                                    Exit For
                                End If
                            Else
                                ErrMsg = "Patch.Export() - Warning: A CVE code for this patch exists, but is missing a label and will not be exported."
                                WriteDebugLog(False, ErrMsg, "")
                                WriteDebugLog(False, ErrMsg, "Export")
                                ErrMsg = String.Empty
                            End If
                        End If
                    Next
                End If

                'Create the reports directory
                If (RetVal) Then
                    ' Reports are exported only if every code exported. Each Signature writes
                    ' itself into the RPT folder.
                    ReportsPath = DestPath & System.IO.Path.DirectorySeparatorChar & RptPath
                    If (FolderExists(ReportsPath) = False) Then
                        CreateFolder(ReportsPath)
                    End If

                    'Add all the Bulletin Reports
                    For Each Report In Signatures.List
                        If (Report.Export(session, Arch, ReportsPath) = False) Then
                            ErrMsg = "<font color=Red>Patch.Export() - Error exporting signature: " & Report.Title & ".</font>"
                            WriteDebugLog(False, ErrMsg, "")
                            WriteDebugLog(False, ErrMsg, "Export")
                            ErrMsg = String.Empty
                            RetVal = False
                            Exit For
                        End If
                    Next

                    'Create the packages directories
                    If (RetVal) Then
                        PackagesPath = DestPath & System.IO.Path.DirectorySeparatorChar & PkgPath
                        If (FolderExists(PackagesPath) = False) Then
                            CreateFolder(PackagesPath)
                        End If

                        'Add all the Bulletin Packages (whether they have files or not)
                        For Each Package In Packages.List
                            ' This pass walks the patch-level Packages collection, not the
                            ' per-report lists, so each package loaded once is exported once,
                            ' whether or not it has files.
                            If (Package.Export(session, Arch, PackagesPath) = False) Then
                                ErrMsg = "<font color=Red>Patch.Export() - Error: Exporting packages.</font>"
                                WriteDebugLog(False, ErrMsg, "")
                                WriteDebugLog(False, ErrMsg, "Export")
                                ErrMsg = String.Empty
                                RetVal = False
                                Exit For
                            End If
                        Next

                        'Add all the Bulletin Packages (only if they have files)
                        If (RetVal) Then
                            DatFilePath = DestPath & System.IO.Path.DirectorySeparatorChar & DatPath
                            If (FolderExists(DatFilePath) = False) Then
                                CreateFolder(DatFilePath)
                            End If

                            ' The second pass creates a DAT subfolder only for packages with a
                            ' nonzero FileCount.
                            For Each Package In Packages.List
                                If (Package.FileCount > 0) Then
                                    DatFilePath = String.Empty
                                    DatFilePath = DestPath & System.IO.Path.DirectorySeparatorChar & DatPath & System.IO.Path.DirectorySeparatorChar & Package.GUID
                                    If (FolderExists(DatFilePath) = False) Then
                                        CreateFolder(DatFilePath)
                                    End If

                                    'Copy package files
                                    If (gDeepCopy = True Or session.AccountType = "1") Then 'If full package (or LAM) export
                                        ' File content is copied only for a deep copy or account
                                        ' type "1". Otherwise the package folder is created but
                                        ' left empty. ReportsPath is reused here to hold the
                                        ' source storage path.
                                        ReportsPath = GetStorageDir(session) & Package.AccountGUID & System.IO.Path.DirectorySeparatorChar & Package.GUID
                                        If (FolderExists(ReportsPath)) Then
                                            CopyFolder(session, GetStorageDir(session) & Package.AccountGUID & System.IO.Path.DirectorySeparatorChar & Package.GUID, DatFilePath, True)
                                            ' After the copy, the existence of the destination
                                            ' folder is the only success check.
                                            If (FolderExists(DatFilePath) = False) Then
                                                ErrMsg = "<font color=Red>Patch.Export() - Error: Copying package.  Destination folder does not exist.</font>"
                                                WriteDebugLog(False, ErrMsg, "")
                                                WriteDebugLog(False, ErrMsg, "Export")
                                                ErrMsg = String.Empty
                                                RetVal = False
                                                Exit For
                                            End If
                                        Else
                                            ErrMsg = "<font color=Red>Patch.Export() - Error: Copying package.  Source folder does not exist.</font>"
                                            WriteDebugLog(False, ErrMsg, "")
                                            WriteDebugLog(False, ErrMsg, "Export")
                                            ErrMsg = String.Empty
                                            RetVal = False
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                RetVal = False
                ErrMsg = "<font color=Red>Patch.Export() - An exception occurred attempting to export the patch file: " & PatchFilePath & ".<br>" & _
                         "Description: " & ex.Message & "<br>" & _
                         "Stack Trace: " & ex.StackTrace & "</font>"
            Finally
                If (PF IsNot Nothing) Then
                    PF.Flush()
                    PF.Close()
                    PF.Dispose()
                End If
            End Try
        Catch ex As Exception
            RetVal = False
            ErrMsg = "<font color=Red>Patch.Export() - An exception occurred attempting to export the patch file: " & PatchFilePath & ".<br>" & _
                     "Description: " & ex.Message & "<br>" & _
                     "Stack Trace: " & ex.StackTrace & "</font>"
        End Try

        ' Only exception messages reach this point, because every other branch logs and then
        ' empties ErrMsg itself.
        If (String.IsNullOrEmpty(ErrMsg) = False) Then
            WriteDebugLog(False, ErrMsg, "")
            WriteDebugLog(False, ErrMsg, "Export")
            ErrMsg = String.Empty
        End If
        WriteDebugLog(False, "<font color=Red>Patch.Export() - End export of patch " & mvarGUID & ".</font>", "Export")
        Return RetVal
    End Function

    ''' <summary>
    ''' Flattens the per-report package lists in report order. A package linked to two reports
    ''' appears twice, since LoadPackages puts the same object into each report's list.
    ''' </summary>
    Public Function GetPackages() As Package()
        Dim TmpList As New List(Of Package)

        For Each Report As Signature In Signatures.List
            For Each Pkg As Package In Report.Packages.List
                TmpList.Add(Pkg)
            Next
        Next

        Return TmpList.ToArray()
    End Function

    ''' <summary>
    ''' Reads back what Export writes. It parses the header file, converts the impact, vendor and
    ''' status names to IDs, then imports the CVE code files and the signature files into the
    ''' collections. If those succeed, it copies each package's DAT folder into a TEMP folder under
    ''' storage. The staged folder and its account are recorded in the global lists gPkgImportNames
    ''' and gPkgImportLocs. Returns False on a missing archive path, an unknown status, any failed
    ''' child import, or an exception.
    ''' </summary>
    Public Function Import(ByRef session As Session, _
                           ByRef Arch As PatchArchive, _
                           ByRef GUID As String, _
                           Optional ByRef ImportNum As Short = 0) As Boolean
        Dim ErrMsg As String = String.Empty
        Dim RetVal As Boolean = True
        Dim containsPkgFiles As Boolean

        'Required for reading data from files
        Dim FH As StreamReader = Nothing
        Dim Line As String = String.Empty

        'Required for importing from archive
        Dim PatchPath As String = String.Empty
        Dim CodePath As String = String.Empty
        Dim ReportsPath As String = String.Empty
        Dim PatchFilePath As String = String.Empty
        Dim DatFilePath As String = String.Empty
        Dim VendorStr As String = String.Empty
        Dim StatusStr As String = String.Empty
        ' This local array hides the Signatures property inside this method, so the collection has
        ' to be reached as Me.Signatures below.
        Dim Signatures As String()

        'Objects used during import
        Dim Code As Code
        Dim Report As Signature
        Dim SubFoldersTemp As String()
        Dim SrcFoldersPath As String = String.Empty
        Dim RootFolderPath As String = String.Empty
        Dim SubFolderPath As String = String.Empty

        Try
            If (String.IsNullOrEmpty(Arch.ArchivePath)) Then
                ErrMsg = "<font color=Red>Error: Invalid patch archive path.</font>"
                WriteDebugLog(False, ErrMsg, "")
                WriteDebugLog(False, ErrMsg, "Import")
                ErrMsg = String.Empty
                Return False
            End If

            'Set the patch file path
            containsPkgFiles = False 'TFS-335
            ' The archive folder and the header file inside it are both named by the trimmed GUID
            ' passed in, matching the layout Export writes.
            PatchPath = Arch.ArchivePath & System.IO.Path.DirectorySeparatorChar & TrimGuid(GUID)
            FH = New StreamReader(PatchPath & System.IO.Path.DirectorySeparatorChar & TrimGuid(GUID))
            Try
                mvarTitle = FH.ReadLine
                mvarIdentifier = FH.ReadLine
                mvarHyperlink = FH.ReadLine

                Line = FH.ReadLine
                mvarDescription = DecodeScript(Line)

                Line = FH.ReadLine
                mvarImpactID = GetImpactID(session, Line)

                VendorStr = FH.ReadLine
                mvarVendorID = GetVendorID(session, VendorStr)

                StatusStr = FH.ReadLine
                mvarStatusID = GetStatusID(session, StatusStr)

                Line = FH.ReadLine
                mvarReleaseDate = ConvertToDate(Line.Trim(" "c))

                mvarCreatedBy = FH.ReadLine

                Line = FH.ReadLine
                ' The text "True" or "False" converts to the Boolean. Any other text throws and is
                ' caught by the Catch below.
                mvarHidden = Line

                mvarGUID = FH.ReadLine
                ' The modified date line is optional. Without it, the field keeps whatever value
                ' it held before the import.
                If FH.Peek > 0 Then
                    Line = FH.ReadLine
                    mvarModifiedDate = ConvertToDate(Line)
                End If

                'PLHOST-519 - Halt import when the mvarStatusID (ReportState_?ID) is 0
                If (IsPLHost And (mvarStatusID = 0)) Then
                    ErrMsg = "<font color=Red>Error - The status """ & StatusStr & """ does not exist in the database.</font>"
                    WriteDebugLog(False, ErrMsg, "Import")
                    ErrMsg = String.Empty
                    RetVal = False
                End If

                'LS-25877
                If RetVal AndAlso (UCase(StatusStr) = "AUTOMATED" And mvarStatusID = 0) Then
                    ErrMsg = "<font color=Red>Error - The Automated status does not exist in the database.</font>"
                    WriteDebugLog(False, ErrMsg, "Import")
                    ErrMsg = String.Empty
                    RetVal = False
                End If

                'FB-4184 - If NOT pre-req report and the status is Preconfigured
                If RetVal AndAlso (ImportNum = 1 And gVerifyFiles And mvarStatusID = 36 And Not IsPreReqReport(session, GUID)) Then
                    mvarStatusID = 35
                End If

                If (RetVal) Then
                    'Load CVE Code
                    If (UseCodes(session)) Then
                        CodePath = PatchPath & System.IO.Path.DirectorySeparatorChar & CVEPath
                        If (FolderExists(CodePath)) Then
                            ' Each file in the CVE folder becomes one Code. A failed file sets the
                            ' result to False but the loop goes on, so later files are still tried
                            ' and added.
                            Dim CodeFiles As String() = Directory.GetFiles(CodePath)
                            For Each CodeFile As String In CodeFiles
                                Code = New Code
                                If (Code.Import(session, Arch, Path.GetFileName(CodeFile), CodeFile)) Then
                                    Codes.Add(Code)
                                Else
                                    ErrMsg = "<font color=Red>Error - Importing CVE codes from path: " & CodePath & "</font>"
                                    WriteDebugLog(False, ErrMsg, "Import")
                                    RetVal = False
                                    ErrMsg = String.Empty
                                End If
                            Next
                        End If
                    End If

                    'Load Reports
                    If (RetVal = True) Then
                        ReportsPath = PatchPath & System.IO.Path.DirectorySeparatorChar & RptPath
                        If (FolderExists(ReportsPath)) Then
                            Signatures = Directory.GetFiles(ReportsPath)
                            For Each SignatureFile As String In Signatures
                                Report = New Signature
                                ' This patch is passed as the parent. Only signatures whose Import
                                ' succeeds are added, and a failure does not stop the remaining
                                ' files.
                                If (Report.Import(session, Arch, Path.GetFileName(SignatureFile), SignatureFile, Me)) Then
                                    Me.Signatures.Add(Report)
                                Else
                                    ErrMsg = "<font color=Red>Error - Importing signatures from path: " & ReportsPath & "</font>"
                                    WriteDebugLog(False, ErrMsg, "Import")
                                    ErrMsg = String.Empty
                                    RetVal = False
                                End If
                            Next
                        End If
                    End If

                    'If everything is successful so far, get the impport status of this bulletin.
                    If (RetVal = True) Then
                        ' Runs only after codes and reports imported cleanly, and before any
                        ' package files are staged.
                        GetBullImportStatus(Me)

                        DatFilePath = PatchPath & System.IO.Path.DirectorySeparatorChar & DatPath
                        If (FolderExists(DatFilePath)) Then
                            ' Every package is compared against every subfolder of DAT by folder
                            ' name against the package's trimmed GUID. A match is copied to TEMP
                            ' under the name trimmed GUID, "%", then Status. For example, Status 2
                            ' gives TEMP\<trimmed GUID>%2. The two global lists are appended
                            ' together, so the same index pairs a staged folder with its account.
                            Dim TmpPkgList As Package() = GetPackages()
                            For Each PKG As Package In TmpPkgList
                                SubFoldersTemp = Directory.GetDirectories(DatFilePath)
                                For Each SrcFoldersPath In SubFoldersTemp
                                    ' PLHost mode stages every package under one fixed account
                                    ' folder. Otherwise the package's own AccountGUID folder is
                                    ' used. Both the account folder and its TEMP folder are
                                    ' created if missing.
                                    If (IsPLHost) Then
                                        'Create the FENDELOR_GOLD_IMAGES account directory
                                        RootFolderPath = GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar
                                        If (FolderExists(RootFolderPath) = False) Then
                                            CreateFolder(RootFolderPath)
                                        End If

                                        'Create the temp directory
                                        SubFolderPath = GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar & "TEMP" & System.IO.Path.DirectorySeparatorChar
                                        If (FolderExists(SubFolderPath) = False) Then
                                            CreateFolder(SubFolderPath)
                                        End If

                                        If (Path.GetFileName(SrcFoldersPath) = TrimGuid(PKG.GUID)) Then
                                            containsPkgFiles = True

                                            'Move all files to temp directory first
                                            CopyFolder(session, SrcFoldersPath, GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar & "TEMP" & System.IO.Path.DirectorySeparatorChar & TrimGuid(PKG.GUID) & "%" & mvarStatus, False)
                                            containsPkgFiles = False
                                            gPkgImportNames.Add(GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar & "TEMP" & System.IO.Path.DirectorySeparatorChar & TrimGuid(PKG.GUID) & "%" & mvarStatus)
                                            gPkgImportLocs.Add("00000000-0000-0000-0000-000000000000")
                                        End If
                                    Else
                                        'Create the account directory
                                        RootFolderPath = GetStorageDir(session) & PKG.AccountGUID & System.IO.Path.DirectorySeparatorChar
                                        If (FolderExists(RootFolderPath) = False) Then
                                            CreateFolder(RootFolderPath)
                                        End If

                                        'Create the temp directory
                                        SubFolderPath = GetStorageDir(session) & PKG.AccountGUID & System.IO.Path.DirectorySeparatorChar & "TEMP" & System.IO.Path.DirectorySeparatorChar
                                        If (FolderExists(SubFolderPath) = False) Then
                                            CreateFolder(SubFolderPath)
                                        End If

                                        If (Path.GetFileName(SrcFoldersPath) = TrimGuid(PKG.GUID)) Then
                                            containsPkgFiles = True
                                            'Move all files to temp directory first
                                            CopyFolder(session, SrcFoldersPath, GetStorageDir(session) & PKG.AccountGUID & System.IO.Path.DirectorySeparatorChar & "TEMP" & System.IO.Path.DirectorySeparatorChar & TrimGuid(PKG.GUID) & "%" & mvarStatus, False)
                                            containsPkgFiles = False
                                            gPkgImportNames.Add(GetStorageDir(session) & PKG.AccountGUID & System.IO.Path.DirectorySeparatorChar & "TEMP" & System.IO.Path.DirectorySeparatorChar & TrimGuid(PKG.GUID) & "%" & mvarStatus)
                                            gPkgImportLocs.Add(PKG.AccountGUID)
                                        End If
                                    End If
                                Next

                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any exception while reading the header or staging files is logged to both logs
                ' and turns the result to False.
                RetVal = False
                ErrMsg = "<font color=Red>An exception occurred attempting to open and read the patch file: " & PatchPath & ".<br>" & _
                         "Description: " & ex.Message & "<br>" & _
                         "Stack Trace: " & ex.StackTrace & "</font>"
                WriteDebugLog(False, ErrMsg, "Import")
                WriteDebugLog(False, ErrMsg, "")
                ErrMsg = String.Empty
            Finally
                ' The reader is closed even when the import fails. The success line is only logged
                ' when nothing set the result to False.
                If (FH IsNot Nothing) Then
                    FH.Close()
                    FH.Dispose()
                End If
                If (RetVal = True) Then
                    WriteDebugLog(False, "Patch successfully imported.", "Import")
                End If
            End Try
        Catch ex As Exception
            RetVal = False
            ErrMsg = "<font color=Red>An exception occurred attempting to import the patch file: " & PatchPath & ".<br>" & _
                     "Description: " & ex.Message & "<br>" & _
                     "Stack Trace: " & ex.StackTrace & "</font>"
            WriteDebugLog(False, ErrMsg, "Import")
            WriteDebugLog(False, ErrMsg, "")
            ErrMsg = String.Empty
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Reads the report-to-package rows for one report. A package GUID not yet in the patch-level
    ''' collection is loaded once, added there and added to the report. A GUID already present is
    ''' shared by reference, so one Package object serves every report that links to it.
    ''' </summary>
    Public Sub LoadPackages(ByRef session As Session, ByRef ReportID As String, ByRef Report As Signature)
        Dim RS As Recordset
        Dim PackageID As String
        Dim Pkg As Package
        Dim ErrMsg As String

        On Error GoTo HandleError
        'BEGIN DEBUG LOAD CODE
        Dim index As Integer = 1
        'END DEBUG LOAD CODE

        RS = SQLCommand(session, "spPDK_GetRptToPkg '" & Replace(ReportID, "'", "''") & "', 'Report_ID'")
        If (Err.Source <> "") Then GoTo HandleError

        If (IsNothing(RS) = False) Then
            Do While RS.EOF = False
                PackageID = RSRead(RS, "PackageID", 1)
                ' The collection is indexed by the package GUID, and Nothing means this bulletin
                ' has not loaded that package yet.
                If (Packages(PackageID) Is Nothing) Then
                    Pkg = New Package
                    Pkg.GUID = PackageID
                    Pkg.LoadPackage(session, RSRead(RS, "PackageID", 1), Me)

                    ' The package enters the patch-level collection before its load error is
                    ' checked. A failed package is therefore kept there but never added to the
                    ' report.
                    Packages.Add(Pkg)

                    If (session.HasErrorMessage) Then
                        GoTo HandleError
                    End If
                    Report.Packages.Add(Pkg)
                    'BEGIN DEBUG LOAD CODE
                    index = index + 1
                    'END DEBUG LOAD CODE
                Else
                    ' A package an earlier report of this bulletin loaded is linked to this one too.
                    Report.Packages.Add(Packages(PackageID))
                End If
                RS.MoveNext()
            Loop
        End If

        Exit Sub

HandleError:
        If (Err.Source <> "") Then
            ErrMsg = "An error occurred attempting to load the bulletin package." & vbCrLf
            ErrMsg = ErrMsg & "Number: " & Err.Number & vbCrLf
            ErrMsg = ErrMsg & "Source: " & Err.Source & vbCrLf
            ErrMsg = ErrMsg & "Description: " & Err.Description & vbCrLf
            session.SetErrorMessage(ErrMsg)
            Err.Clear()
        End If
    End Sub

    Public Property Cached() As Boolean
        Get
            Cached = mvarCached
        End Get
        Set(ByVal Value As Boolean)
            mvarCached = Value
        End Set
    End Property

    Public Property UID() As String
        Get
            UID = mvarGUID
        End Get
        Set(ByVal Value As String)
            mvarGUID = Value
        End Set
    End Property

    ''' <summary>
    ''' ID is the integer database key that Save refreshes after its GUID lookup. Load, LoadCodes,
    ''' LoadReports, SaveReports and Delete all build their queries from it.
    ''' </summary>
    Public Property ID() As Integer
        Get
            ID = mvarBulletinID
        End Get
        Set(ByVal Value As Integer)
            mvarBulletinID = Value
        End Set
    End Property

    Public Property ReleaseDate() As Date
        Get
            ReleaseDate = mvarReleaseDate
        End Get
        Set(ByVal Value As Date)
            mvarReleaseDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this to Nothing is allowed, because the next read creates a new empty collection.
    ''' Packages and Signatures behave the same way.
    ''' </summary>
    Public Property Codes() As Codes
        Get
            If mvarCodes Is Nothing Then
                mvarCodes = New Codes
            End If

            Codes = mvarCodes
        End Get
        Set(ByVal value As Codes)
            mvarCodes = value
        End Set
    End Property

    ''' <summary>
    ''' This is the patch-level package set, built by LoadPackages. Each report's own Packages list
    ''' holds references into it.
    ''' </summary>
    Public Property Packages() As Packages
        Get
            If mvarPackages Is Nothing Then
                mvarPackages = New Packages
            End If

            Packages = mvarPackages
        End Get
        Set(ByVal value As Packages)
            mvarPackages = value
        End Set
    End Property

    Public Property Signatures() As Signatures
        Get
            If mvarSignatures Is Nothing Then
                mvarSignatures = New Signatures
            End If

            Signatures = mvarSignatures
        End Get
        Set(ByVal value As Signatures)
            mvarSignatures = value
        End Set
    End Property

    Public Property ImpactID() As Integer
        Get
            ImpactID = mvarImpactID
        End Get
        Set(ByVal Value As Integer)
            mvarImpactID = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = mvarDescription
        End Get
        Set(ByVal Value As String)
            mvarDescription = Value
        End Set
    End Property

    Public Property Hyperlink() As String
        Get
            Hyperlink = mvarHyperlink
        End Get
        Set(ByVal Value As String)
            mvarHyperlink = Value
        End Set
    End Property

    Public Property Identifier() As String
        Get
            Identifier = mvarIdentifier
        End Get
        Set(ByVal Value As String)
            mvarIdentifier = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Title = mvarTitle
        End Get
        Set(ByVal Value As String)
            mvarTitle = Value
        End Set
    End Property

    Public Property VendorID() As Integer
        Get
            VendorID = mvarVendorID
        End Get
        Set(ByVal Value As Integer)
            mvarVendorID = Value
        End Set
    End Property

    Public Property StatusID() As Integer
        Get
            StatusID = mvarStatusID
        End Get
        Set(ByVal Value As Integer)
            mvarStatusID = Value
        End Set
    End Property

    Public Property Hidden() As Boolean
        Get
            Hidden = mvarHidden
        End Get
        Set(ByVal Value As Boolean)
            mvarHidden = Value
        End Set
    End Property

    Public Property CreatedBy() As String
        Get
            CreatedBy = mvarCreatedBy
        End Get
        Set(ByVal Value As String)
            mvarCreatedBy = Value
        End Set
    End Property

    Public Property LastModifiedDate() As Date
        Get
            LastModifiedDate = mvarModifiedDate
        End Get
        Set(ByVal Value As Date)
            mvarModifiedDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Import uses this value as the suffix of staged TEMP folder names, so changing it between
    ''' imports changes those names.
    ''' </summary>
    Public Property Status() As Short
        Get
            Status = mvarStatus
        End Get
        Set(ByVal Value As Short)
            mvarStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' Drops the references to the three child collections. A later read of Codes, Packages or
    ''' Signatures then starts a new empty collection.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        'Make sure all child objects are terminated
        mvarPackages = Nothing
        mvarSignatures = Nothing
        mvarCodes = Nothing
    End Sub

    ''' <summary>
    ''' Deletes in child-first order: every code, every signature, then every patch-level package
    ''' along with its storage folders. The last step removes the bulletin's row by ID. No step
    ''' checks the session for errors, so a failure in one child does not stop the rest.
    ''' </summary>
    Public Sub Delete(ByRef session As Session)
        Dim tmpCode As Code
        Dim tmpSignature As Signature
        Dim tmpPackage As Package

        'First, delete the codes
        For Each tmpCode In Codes
            tmpCode.Delete(session)
        Next tmpCode

        'Second, delete the signatures
        For Each tmpSignature In Signatures.List
            tmpSignature.Delete(session)
        Next tmpSignature


        For Each tmpPackage In Packages.List
            tmpPackage.Delete(session)
            ' The folder path uses the trimmed GUID under the package's account folder, and it is
            ' removed only if it exists.
            Dim packPath As String = GetStorageDir(session) & tmpPackage.AccountGUID & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPackage.GUID)

            'LS-27910  Removing the GUID folder under each ACCOUNT folder in the STORAGE folder
            If (FolderExists(packPath)) Then
                DeleteFolder(GetStorageDir(session) & tmpPackage.AccountGUID & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPackage.GUID))
            End If

            'LS-27910  Removing the GUID folder under FENDELORGOLD in the STORAGE folder
            Dim packGoldPath As String = GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPackage.GUID)
            ' The same trimmed GUID folder is also removed under the fixed account folder that
            ' Import uses in PLHost mode, if it exists there.
            If (FolderExists(packGoldPath)) Then
                DeleteFolder(GetStorageDir(session) & "00000000-0000-0000-0000-000000000000" & System.IO.Path.DirectorySeparatorChar & TrimGuid(tmpPackage.GUID))
            End If
        Next tmpPackage

        'Delete the Patches joining row.
        SQLCommand(session, "spPDK_RemovePatches @BulletinID = " & ID.ToString)

    End Sub
End Class
