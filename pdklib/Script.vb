''' <summary>
''' Holds one package script: its action type, language, text and working directory. LoadScript
''' fills the fields from spPDK_GetPackageActions for a package and the current action type.
''' SaveScript writes them back through spPDK_UpdateScript. ActionType must be set before
''' LoadScript, because it selects the row and the default script type. Both methods report failures
''' through the session's SetErrorMessage rather than raising them.
''' </summary>
Public Class Script
    Private mvarActionType As Integer
    Private mvarScriptType As Integer
    Private mvarScriptText As String
    Private mvarWorkingDir As String
    ''' <summary>
    ''' Set only by LoadScript; SaveScript uses its own session parameter, which shadows this field.
    ''' </summary>
    Dim session As pdklib.Session

    Public Sub SaveScript(ByRef session As Session, ByRef PackageID As String)
        On Error GoTo err_init

        Dim rs As ADODB.Recordset
        Dim SQL As String
        Dim sError As String
        Dim Dbg As Boolean
        Dim DbgText As String
        Dim DbgSubText As String

        ' Saves only when the RemoveSpace result is non-empty or the working directory is longer
        ' than one character; otherwise the sub ends without a database call.
        If Len(RemoveSpace(mvarScriptText)) > 0 Or Len(mvarWorkingDir) > 1 Then

            Dbg = False
            DbgText = "<font color=#0074B4>Saving Package Script</font>"
            DbgSubText = ""
            WriteDebugLog(Dbg, DbgText, DbgSubText)

            ' From here on, each detail goes in the second argument and an empty string in the
            ' third, the reverse of the heading entry above.
            Dbg = False
            DbgSubText = "Script type: " & MakeStr(mvarActionType)
            DbgText = ""
            WriteDebugLog(Dbg, DbgSubText, DbgText)

            Dbg = False
            DbgSubText = "Script language: " & MakeStr(mvarScriptType)
            DbgText = ""
            WriteDebugLog(Dbg, DbgSubText, DbgText)

            Dbg = False
            DbgSubText = "Script working directory: " & mvarWorkingDir
            DbgText = ""
            WriteDebugLog(Dbg, DbgSubText, DbgText)

            Dbg = False
            DbgSubText = "Script length: " & Len(mvarScriptText).ToString
            DbgText = ""
            WriteDebugLog(Dbg, DbgSubText, DbgText)

            ' Single quotes in PackageID and WorkingDir are doubled so they stay inside their
            ' string literals, e.g. O'Brien becomes O''Brien; the script text goes through
            ' RemoveSpace and EncodeScript instead.
            SQL = "spPDK_UpdateScript @PackageID='" & Replace(PackageID, "'", "''") & "', @ActionType=" & MakeStr(mvarActionType) & ", @WorkingDir='" & Replace(mvarWorkingDir, "'", "''") & "', @ScriptText='" & EncodeScript(RemoveSpace(mvarScriptText)) & "', @ScriptType=" & MakeStr(mvarScriptType) & ", @mode='insert'"

            rs = SQLCommand(session, SQL)

            ' Routes a non-empty Err.Source after the call into the same error path as a raised
            ' error.
            If Err.Source <> "" Then GoTo err_init

        End If

        rs = Nothing

        Exit Sub

err_init:

        ' A message is built only when Err.Source is set. Clearing Err afterwards keeps later
        ' Err.Source checks from seeing this error.
        If Err.Source <> "" Then
            sError = "An error occurred attempting to save the script." & vbCrLf
            sError = sError & "Number: " & Err.Number & vbCrLf & "Source: " & Err.Source & vbCrLf & "Description: " & Err.Description & vbCrLf
            session.SetErrorMessage(sError)
            Err.Clear()
        End If

        rs = Nothing

    End Sub

    Public Sub LoadScript(ByRef session As Session, ByRef PackageID As String)
        On Error GoTo err_init
        Dim rs As ADODB.Recordset
        Dim ScriptText As String
        Dim SQL As String
        Dim sError As String

        Me.session = session

        ' Default language is 2 for action type 2 and 0 otherwise; it survives only if no row is
        ' returned.
        If mvarActionType = 2 Then
            mvarScriptType = 2
        Else
            mvarScriptType = 0
        End If


        ' Cleared first so that a missing row leaves empty values rather than ones from an earlier
        ' load.
        mvarScriptText = ""
        mvarWorkingDir = ""
        SQL = "spPDK_GetPackageActions @PackageID = '" & Replace(PackageID, "'", "''") & "', @ActionType = '" & MakeStr(mvarActionType) & "'"
        rs = SQLCommand(session, SQL)

        If Err.Source <> "" Then GoTo err_init

        ' Handles both a Nothing result and an empty recordset; only the first row is read.
        If Not rs Is Nothing Then
            If Not rs.EOF Then
                mvarWorkingDir = RSRead(rs, "URI", 1)
                ScriptText = RSRead(rs, "Script", 1)
                If ScriptText <> "" Then
                    ' Trimmed to match the ScriptText setter, so loaded and assigned text are
                    ' stored the same way.
                    mvarScriptText = Trim(DecodeScript(ScriptText))
                Else
                    mvarScriptText = ""
                End If
                ' Replaces the default language chosen above whenever a row exists.
                mvarScriptType = RSRead(rs, "ScriptType", 3)
            End If
        End If

        rs = Nothing

        Exit Sub

err_init:

        If Err.Source <> "" Then
            sError = "An error occurred attempting to load the script." & vbCrLf
            sError = sError & "Number: " & Err.Number & vbCrLf & "Source: " & Err.Source & vbCrLf & "Description: " & Err.Description & vbCrLf
            session.SetErrorMessage(sError)
            Err.Clear()
        End If

        rs = Nothing

    End Sub

    Public Property WorkingDir() As String
        Get
            WorkingDir = mvarWorkingDir
        End Get
        Set(ByVal Value As String)
            ' Stored untrimmed, unlike ScriptText.
            mvarWorkingDir = Value
        End Set
    End Property

    Public Property ScriptText() As String
        Get
            ScriptText = mvarScriptText
        End Get
        Set(ByVal Value As String)
            mvarScriptText = Trim(Value)
        End Set
    End Property

    Public Property ScriptType() As Integer
        Get
            ScriptType = mvarScriptType
        End Get
        Set(ByVal Value As Integer)
            mvarScriptType = Value
        End Set
    End Property

    Public Property ActionType() As Integer
        Get
            ActionType = mvarActionType
        End Get
        Set(ByVal Value As Integer)
            mvarActionType = Value
        End Set
    End Property


End Class
