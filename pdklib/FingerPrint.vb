' Represents one fingerprint component and moves it between the database and a plain text file.
' LoadFingerPrint reads a row by ID through stored procedures, decodes Script definitions and
' derives a display name from the definition. Save writes the definition back by GUID, encoding
' the contents block of Script types, then re-reads the row to learn its ID. Export and Import
' share a four-line file layout, so their line order must stay in step. Database errors are
' reported through the session's error message, while file errors go to the debug logs and a False
' return.
Imports System.IO

Public Class FingerPrint

    Public key As String

    Private mvarGUID As String
    Private mvarDefinition As String

    Private mvarID As Integer
    Private mvarTypeID As Integer

    Private mvarName As String
    ''' <summary>
    ''' Save sets this True for Script types and LoadFingerPrint sets it False after decoding, so it
    ''' tracks the form last written or read.
    ''' </summary>
    Private mvarScriptEncoded As Boolean

    ''' <summary>
    ''' Assigned only in LoadFingerPrint, so TypeName_Renamed returns an empty string until that has
    ''' run.
    ''' </summary>
    Private mvarSession As Session
    Private mvarTypeName As String

    ''' <summary>
    ''' Decides whether a type name fits the platform, ignoring case: FILE fits both, REGISTRY and
    ''' SCRIPT only Windows signatures, and SYSTEMINFO, EXPRESSION, PATCH and RPM only others.
    ''' Unknown names fit neither. For WMI on a non-Windows signature the ByRef typeName is
    ''' overwritten with the remapped "Shell Script" name, so the caller's variable changes too.
    ''' </summary>
    Public Shared Function IsValidFingerPrint(ByVal isWindowsSig As Boolean, ByRef typeName As String) As Boolean

        Dim Result As Boolean = False
        Select Case typeName.ToUpper

            Case "FILE"
                Result = True

            Case "REGISTRY", "SCRIPT"
                If isWindowsSig Then
                    Result = True
                End If

            Case "SYSTEMINFO", "EXPRESSION", "PATCH", "RPM"
                If Not isWindowsSig Then
                    Result = True
                End If

            Case "WMI"
                If Not isWindowsSig Then
                    typeName = Helpers.RemapFingerPrintName("Shell Script")
                    Result = True
                End If

        End Select

        Return Result

    End Function

    Public Sub Save(ByRef session As Session, ByRef signature As Signature, ByVal createCopy As Boolean, ByVal importMode As Boolean)

        On Error GoTo Err_Handler

        ' With createCopy the object takes a new GUID before saving, so the row written is keyed
        ' by that GUID instead of the old one.
        If createCopy Then
            mvarGUID = Module1.CreateGUID()
        End If
        Dim sql As String
        Dim tmpContents As String

        tmpContents = mvarDefinition

        ' Only the local copy is encoded, so mvarDefinition keeps its readable form in memory
        ' while the flag records that the stored text is encoded.
        If mvarTypeID = Helpers.GetSigTypeID(session, "Script") Then
            tmpContents = EncodeContents(mvarDefinition)
            mvarScriptEncoded = True
        End If

        Dim rs As ADODB.Recordset
        sql = "spPDK_UpdateComponent @GUID='" & Replace(Helpers.TrimGuid(mvarGUID), "'", "''") & "', @TypeID=" & Helpers.MakeStr(mvarTypeID) & ", @CompDef='" & Helpers.FixString(tmpContents, tmpContents.Length) & "', @RepID=" & Helpers.MakeStr(signature.ID) & ", @mode='update'"

        rs = Module1.SQLCommand(session, sql)

        ' Err.Source is also checked after each call, so an error that was recorded without being
        ' raised still reaches the handler.
        If Err.Source <> "" Then
            GoTo Err_Handler
        End If

        If Not rs Is Nothing Then

            io.WriteDebugLog(False, "<font color=#0074B4>Confirming Fingerprint Existence</font>", "")


            ' The row is re-read by GUID to pick up its ReportComponent_ID; if no row comes back,
            ' mvarID keeps its earlier value.
            sql = "spPDK_GetComponent @GUID='" & Replace(Helpers.TrimGuid(mvarGUID), "'", "''") & "', @SearchField='DraroRoComponent_UID'"

            rs = Module1.SQLCommand(session, sql)

            If Err.Source <> "" Then
                GoTo Err_Handler
            End If

            If Not rs Is Nothing Then

                If Not rs.EOF Then

                    mvarID = Module1.RSRead(rs, "ReportComponent_ID", 1)
                    io.WriteDebugLog(False, "<font color=#0074B4>Fingerprint Existence Confirmed</font>", "")

                End If

            End If


        End If

        rs = Nothing

        Exit Sub

' The report is built only when Err.Source is set, and Err is then cleared, so Save never raises
' and callers must check the session's error message.
Err_Handler:
        If Err.Source <> "" Then
            Dim f_Error As String = "An error occurred attempting to save the signature." & ControlChars.NewLine
            f_Error &= "Number: " & Err.Number & ControlChars.NewLine
            f_Error &= "Source: " & Err.Source & ControlChars.NewLine
            f_Error &= "Description: " & Err.Description & ControlChars.NewLine
            session.SetErrorMessage(f_Error)
            Err.Clear()
        End If

        rs = Nothing


    End Sub

    ''' <summary>
    ''' Encodes only the text between the first &lt;contents&gt; and the first &lt;/contents&gt;,
    ''' keeping the tags. For "&lt;x&gt;&lt;contents&gt;abc&lt;/contents&gt;&lt;/x&gt;", f_Start is
    ''' 4 + 10 = 14 and f_Finish is 17, so "abc" is encoded and placed between
    ''' "&lt;x&gt;&lt;contents&gt;" and "&lt;/contents&gt;&lt;/x&gt;". Without an opening tag the
    ''' definition is returned unchanged.
    ''' </summary>
    Private Function EncodeContents(ByRef Definition As String) As String
        If InStr(1, Definition, "<contents>", vbTextCompare) = 0 Then
            EncodeContents = Definition

        Else

            Dim f_Start As Integer = InStr(1, Definition, "<contents>", vbTextCompare) + Len("<contents>")
            Dim f_Finish As Integer = InStr(1, Definition, "</contents>", vbTextCompare)
            Dim f_tmpContents As String = Mid(Definition, f_Start, f_Finish - f_Start)
            Dim f_Encoded As String = Helpers.EncodeScript(f_tmpContents)
            ' The block between the tags is replaced where it was found, whatever the tags' case.
            EncodeContents = Left(Definition, f_Start - 1) & f_Encoded & Mid(Definition, f_Finish)
        End If

    End Function

    ''' <summary>
    ''' Stores the session for later type-name lookups and reads the row by ID using positional
    ''' stored-procedure arguments. It then looks up the type's name, which decides both decoding
    ''' and which tag supplies the display name.
    ''' </summary>
    Public Sub LoadFingerPrint(ByRef session As Session, ByRef ID As Integer)

        On Error GoTo Err_Handler

        mvarSession = session

        Dim sql As String
        Dim Name As String

        Dim rs As ADODB.Recordset

        sql = "spPDK_GetComponent NULL, '" & Helpers.MakeStr(ID) & "', NULL, 'ReportComponent_ID'"

        rs = Module1.SQLCommand(session, sql)

        If Err.Source <> "" Then
            GoTo Err_Handler
        End If

        If Not rs Is Nothing Then

            mvarID = Val(ID)
            mvarTypeID = Module1.RSRead(rs, "ReportComponentType_ID", 3)
            mvarDefinition = Module1.RSRead(rs, "ReportComponent_Definition", 1)
            mvarGUID = Module1.RSRead(rs, "DraroRoComponent_UID", 1)

            ' Now locate the Fingerprint Type by using the TypeID value:

            sql = "spPDK_GetComponentTypes " & mvarTypeID & ", NULL, 'ReportComponentType_ID'"

            rs = Module1.SQLCommand(session, sql)

            If Not rs Is Nothing Then

                Name = Module1.RSRead(rs, "ReportComponentType_Name", 1)

                ' This test is case-sensitive, unlike the Select below, so only a type named
                ' exactly "Script" is decoded; the flag is cleared because the definition now
                ' holds plain text.
                If Name = "Script" Then
                    ' This is to ensure that a Script fingerprint is properly opened.
                    mvarDefinition = DecodeContents(mvarDefinition)
                    mvarScriptEncoded = False
                End If

                ' The display name comes from a different tag for each type: KEY for REGISTRY,
                ' SYSTEMATTRIBUTE for SYSTEMINFO, and NAME for the other listed types; an unlisted
                ' type gets "New Fingerprint".
                Select Case UCase(Name)

                    Case "FILE", "WMI", "PATCH", "EXPRESSION", "SCRIPT", "RPM"
                        mvarName = Helpers.GetComponentNoUIName("NAME", mvarDefinition)

                    Case "REGISTRY"
                        mvarName = Helpers.GetComponentNoUIName("KEY", mvarDefinition)

                    Case "SYSTEMINFO"
                        mvarName = Helpers.GetComponentNoUIName("SYSTEMATTRIBUTE", mvarDefinition)

                    Case Else
                        mvarName = "New Fingerprint"

                End Select

            End If

        End If

        rs = Nothing


        Exit Sub


Err_Handler:
        ' Reports the same way as Save: fields assigned before the failure keep their new values,
        ' the rest keep their old ones, and nothing is raised.
        If Err.Source <> "" Then
            Dim f_Error As String = "An error occurred attempting to load the signature." & ControlChars.NewLine
            f_Error &= "Number: " & Err.Number & ControlChars.NewLine
            f_Error &= "Source: " & Err.Source & ControlChars.NewLine
            f_Error &= "Description: " & Err.Description & ControlChars.NewLine
            session.SetErrorMessage(f_Error)
            Err.Clear()
        End If


        rs = Nothing

    End Sub

    ''' <summary>
    ''' Delegates entirely to Helpers.DecodeContents; LoadFingerPrint calls it on Script
    ''' definitions.
    ''' </summary>
    Public Function DecodeContents(ByRef Definition As String) As String

        DecodeContents = Helpers.DecodeContents(Definition)

    End Function

    ''' <summary>
    ''' Writes a file named after the trimmed GUID inside the SigPath folder, replacing any existing
    ''' file. The lines are the GUID as stored, the script-encoded definition, the type name
    ''' resolved through the session, and the display name, and Import reads them in this order.
    ''' Returns False for a missing path or GUID, or on any exception.
    ''' </summary>
    Public Function Export(ByRef session As Session, ByRef Arch As PatchArchive, ByRef SigPath As String) As Boolean

        Dim fullpath As String = String.Empty
        Dim Result As Boolean = True
        Dim msg As String = String.Empty
        Try

            If String.IsNullOrEmpty(SigPath) Then
                msg = "<font color=Red>Error: Invalid fingerprint signature path.</font>"
                io.WriteDebugLog(False, msg, "")
                io.WriteDebugLog(False, msg, "Export")
                ' Returning here skips the logging at the end, so these cases write to both the
                ' default log and the "Export" log themselves.
                Return False
            End If

            If String.IsNullOrEmpty(Helpers.TrimGuid(mvarGUID)) Then
                msg = "<font color=Red>Error: Invalid fingerprint signature GUID.</font>"
                io.WriteDebugLog(False, msg, "")
                io.WriteDebugLog(False, msg, "Export")
                Return False
            End If
            fullpath = System.IO.Path.Combine(SigPath, Helpers.TrimGuid(mvarGUID))
            ' The writer is created before the inner Try, so a failure opening the file is caught
            ' by the outer Catch.
            Dim sw As New StreamWriter(fullpath, False)
            Try
                sw.WriteLine(mvarGUID)
                sw.WriteLine(Helpers.EncodeScript(mvarDefinition))
                sw.WriteLine(Helpers.GetSigType(session, mvarTypeID))
                sw.WriteLine(mvarName)
            Catch ex As Exception
                Result = False
                msg = "<font color=Red>An exception occurred attempting to export the fingerprint signature file: " & fullpath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
            Finally
                If Not sw Is Nothing Then
                    sw.Flush()
                    sw.Close()
                    sw.Dispose()
                End If
            End Try
        Catch e As Exception
            Result = False
            msg = "<font color=Red>An exception occurred attempting to export the fingerprint signature file: " & fullpath & ".<br>Description: " & e.Message & "<br>Stack Trace: " & e.StackTrace & "</font>"
        End Try

        ' msg is set only on a failure path, so a successful export writes nothing to the logs.
        If Not String.IsNullOrEmpty(msg) Then
            io.WriteDebugLog(False, msg, "")
            io.WriteDebugLog(False, msg, "Export")
        End If


        Return Result


    End Function

    ''' <summary>
    ''' Treats SigPath as a full file path, unlike Export, which treats it as a folder. The
    ''' definition goes through DecodeScript, and the type name is turned back into an ID through
    ''' the session. mvarID and the stored session are left unchanged.
    ''' </summary>
    Public Function Import(ByRef session As Session, ByRef Arch As PatchArchive, ByRef SigPath As String) As Boolean

        Dim Result As Boolean = True

        Dim sr As StreamReader
        Dim msg As String = String.Empty
        Dim encoded As String = String.Empty
        Try


            If String.IsNullOrEmpty(SigPath) Then
                msg = "<font color=Red>Error: Invalid fingerprint signature path.</font>"
                io.WriteDebugLog(False, msg, "")
                io.WriteDebugLog(False, msg, "Import")
                Return False
            End If

            sr = New StreamReader(SigPath)
            Try
                mvarGUID = sr.ReadLine()
                encoded = sr.ReadLine()
                mvarDefinition = Helpers.DecodeScript(encoded)
                encoded = sr.ReadLine()
                mvarTypeID = Helpers.GetSigTypeID(session, encoded)
                ' In a file with fewer lines, ReadLine returns Nothing once the end of the stream
                ' is reached.
                mvarName = sr.ReadLine()
            Catch ex As Exception
                Result = False
                msg = "<font color=Red>An exception occurred attempting to import the fingerprint signature file: " & SigPath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
            Finally
                If Not sr Is Nothing Then
                    sr.Close()
                    sr.Dispose()
                End If
            End Try
        Catch e As Exception
            Result = False
            msg = "<font color=Red>An exception occurred attempting to import the fingerprint signature file: " & SigPath & ".<br>Description: " & e.Message & "<br>Stack Trace: " & e.StackTrace & "</font>"
        End Try

        If Not String.IsNullOrEmpty(msg) Then
            io.WriteDebugLog(False, msg, "")
            io.WriteDebugLog(False, msg, "Import")
        End If


        Return Result


    End Function

    Public Property TypeID() As Integer
        Get
            TypeID = mvarTypeID
        End Get
        Set(ByVal Value As Integer)
            mvarTypeID = Value
        End Set
    End Property

    ''' <summary>
    ''' Resolved on each read through the session stored by LoadFingerPrint; the setter discards its
    ''' value.
    ''' </summary>
    Public Property TypeName_Renamed() As String

        Get

            If mvarSession Is Nothing Then
                TypeName_Renamed = ""
            Else
                TypeName_Renamed = Helpers.GetSigType(mvarSession, mvarTypeID)

            End If


        End Get

        Set(ByVal Value As String)

        End Set

    End Property

    Public Property ID() As Integer
        Get
            ID = mvarID
        End Get
        Set(ByVal Value As Integer)
            mvarID = Value
        End Set
    End Property

    Public Property Definition() As String
        Get
            Definition = mvarDefinition
        End Get
        Set(ByVal Value As String)
            mvarDefinition = Value
        End Set
    End Property

    Public Property GUID() As String
        Get
            GUID = mvarGUID
        End Get
        Set(ByVal Value As String)
            mvarGUID = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Name = mvarName
        End Get
        Set(ByVal Value As String)
            mvarName = Value
        End Set
    End Property
    Public Property IsScriptEncoded() As Boolean
        Get
            IsScriptEncoded = mvarScriptEncoded
        End Get
        Set(ByVal Value As Boolean)
            mvarScriptEncoded = Value
        End Set
    End Property
End Class
