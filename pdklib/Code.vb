''' <summary>
''' Holds one bulletin code record (label, description, type, enabled flag, version, reference text,
''' URLs) and moves it between the database, a one-field-per-line text file and a bulletin. LoadCode
''' and LoadCodeWithLabel fill the fields from spPDK_GetCodes. Import reads a file written by
''' Export, then looks the label up in the database to set Status. SaveCode uses Status to choose
''' the update, add or remove procedure for a bulletin, and clears it on success, so Status is the
''' state that links loading and editing to saving. Database methods report errors through
''' session.SetErrorMessage, while the file methods log and return False.
''' </summary>
Public Class Code
  
  Private mvarCodeID As Integer
  Private mvarLabel As String
  Private mvarDesc As String
  Private mvarURL As String
  Private mvarTypeID As Short
  Private mvarEnabled As Boolean
  Private mvarVersion As String
  Private mvarText As String
  Private mvarRefURL As String
  ''' <summary>
  ''' SaveCode acts on the values "New", "Edited", "Added" and "Deleted"; a successful save sets it
  ''' to empty.
  ''' </summary>
  Private mvarStatus As String
  
  Private session As Session
  
  ''' <summary>
  ''' Writes this code's pending change for BulletinID, chosen by Status; with createCopy it also
  ''' links codes whose status is not "New", "Added" or "Deleted" to the bulletin.
  ''' </summary>
  Public Sub SaveCode(ByRef session As Session, ByRef BulletinID As String, ByVal createCopy As Boolean,
                      ByVal importMode As Boolean)
    ' Any runtime error jumps to Err0, which skips the Status reset, so a failed save keeps its
    ' status.
    On Error GoTo Err0
    
    Dim iChk As Short
    Dim rs As ADODB.Recordset
    Dim tmpSQL As String
    
    ' Debug logging
    WriteDebugLog(False, "<font color=#0074B4>SaveCode() - Bulletin Id: " & BulletinID & _
    "createCopy: " & createCopy.ToString & "importMode: " & importMode.ToString & "</font>", "")
    
    ' The update procedure takes the enabled flag as the integer 1 or 0.
    If Enabled Then
      iChk = 1
    Else
      iChk = 0
    End If
    
    tmpSQL = ""
    
    ' "New" and "Edited" update the stored fields, "Added" links the code ID to the bulletin, and
    ' "Deleted" unlinks it unless createCopy is set; any other status, including empty, leaves
    ' tmpSQL empty.
    Select Case Status
      Case "New", "Edited"
        ' Debug logging
        WriteDebugLog(False, "<font color=#0074B4>Updating CVE Code " & Label & " </font>", "")
        ' String fields go through Helpers.FixString with their own length, while BulletinID only
        ' has its single quotes doubled.
        tmpSQL = "spPDK_UpdateCVE @BulletinCode_Label='" & Helpers.FixString(Label, Len(Label)) & "', @BulletinCode_Desc='" & _
          Helpers.FixString(Desc, Len(Desc)) & _
          "', @BulletinCode_Enabled=" & iChk & ", @BulletinCode_Version='" & _
          Helpers.FixString(Version, Len(Version)) & _
          "', @BulletinCodeReferenceText='" & _
          Helpers.FixString(Text, Len(Text)) & "', @Bulletin_ID='" & Replace(BulletinID, "'", "''") & _
          "', @BulletinCode_URL='" & _
          Helpers.FixString(URL, Len(URL)) & "', @BulletinCodeReference_URL='" & _
          Helpers.FixString(ReferenceURL, Len(ReferenceURL)) & "'"
      Case "Added"
        ' Debug logging
        WriteDebugLog(False, "<font color=#0074B4>Adding CVE Code " & Label & " </font>", "")
        tmpSQL = "spPDK_AddCVE @Bulletin_ID='" & Replace(BulletinID, "'", "''") & "', @BulletinCode_ID=" & CodeID
        
      Case "Deleted"
        If Not createCopy Then
          ' Debug logging
          WriteDebugLog(False, "<font color=#0074B4>Removing CVE Code " & Label & " </font>", "")
          tmpSQL = "spPDK_RemoveCVE @Bulletin_ID='" & Replace(BulletinID, "'", "''") & "', @BulletinCode_ID=" & CodeID
        End If
    End Select
    
    If tmpSQL <> "" Then
      rs = SQLCommand(session, tmpSQL)
      ' A non-empty Err.Source after the call is treated as a failure and sent to the error
      ' report.
      If Err.Source <> "" Then GoTo Err0
    End If
    
    ' This runs after the status step, so with createCopy an "Edited" code is updated and then
    ' added, and a code with an empty status is only added; for example, Status "" with createCopy
    ' True runs just spPDK_AddCVE.
    If createCopy And Not Me.Status = "New" And Not Me.Status = "Deleted" And Not Me.Status = "Added" Then
      ' Debug logging
      WriteDebugLog(False, "<font color=#0074B4>Adding CVE Code " & Label & " </font>", "")
      tmpSQL = "spPDK_AddCVE @Bulletin_ID='" & Replace(BulletinID, "'", "''") & "', @BulletinCode_ID=" & CodeID
      rs = SQLCommand(session, tmpSQL)
      If Err.Source <> "" Then GoTo Err0
    End If
    
    rs = Nothing
    Status = ""
    Exit Sub
    
    Err0:
    ' The message is built only when Err.Source is set, and Err.Clear then resets the error state.
    If Err.Source <> "" Then
      session.SetErrorMessage("An error occurred attempting to save the CVE code." & vbNewLine & "Number: " & Err.Number & vbNewLine & "Source: " & Err.Source & vbNewLine & "Description: " & Err.Description & vbNewLine)
      Err.Clear()
    End If
    rs = Nothing
  End Sub
  
  ''' <summary>
  ''' Fills the fields from the row returned for CodeID; it leaves the stored ID, both URLs and
  ''' Status unchanged.
  ''' </summary>
  Public Sub LoadCode(ByRef session As Session, ByRef CodeID As Integer)
    On Error GoTo Err0
    
    Dim rs As ADODB.Recordset
    ' The ID is passed as a quoted string in the second argument, and the last argument names the
    ' lookup mode.
    rs = SQLCommand(session, "spPDK_GetCodes NULL, '" & CodeID & "', NULL, 'Code_ID'")
    If Err.Source <> "" Then GoTo Err0
    If Not rs Is Nothing Then
      mvarLabel = RSRead(rs, "BulletinCode_Label", 1)
      mvarDesc = RSRead(rs, "BulletinCode_Desc", 1)
      mvarTypeID = RSRead(rs, "BulletinCodeType_ID", 3)
      mvarEnabled = RSRead(rs, "BulletinCode_Enabled", 3)
      mvarVersion = RSRead(rs, "BulletinCode_Version", 1)
      mvarText = RSRead(rs, "BulletinCodeReferenceText", 1)
    End If

    Exit Sub

Err0:
  If Err.Source <> "" Then
    session.SetErrorMessage("An error occurred attempting to load the CVE code." & vbNewLine & "Number: " & Err.Number & vbNewLine & "Source: " & Err.Source & vbNewLine & "Description: " & Err.Description & vbNewLine)
    Err.Clear()
  End If
  End Sub
  
  ''' <summary>
  ''' Works like LoadCode but looks the code up by label using the 'Like BulletinCode_Label' mode,
  ''' and also sets the code ID from the returned row.
  ''' </summary>
  Public Sub LoadCodeWithLabel(ByRef session As Session, ByRef label As String)
    On Error GoTo Err0
    
    Dim rs As ADODB.Recordset
    rs = SQLCommand(session, "spPDK_GetCodes NULL, NULL, '" & Replace(label, "'", "''") & "', 'Like BulletinCode_Label'")
    If Err.Source <> "" Then GoTo Err0
    If Not rs Is Nothing Then
      mvarCodeID = RSRead(rs, "BulletinCode_ID", 3)
      mvarLabel = RSRead(rs, "BulletinCode_Label", 1)
      mvarDesc = RSRead(rs, "BulletinCode_Desc", 1)
      mvarTypeID = RSRead(rs, "BulletinCodeType_ID", 3)
      mvarEnabled = RSRead(rs, "BulletinCode_Enabled", 3)
      mvarVersion = RSRead(rs, "BulletinCode_Version", 1)
      mvarText = RSRead(rs, "BulletinCodeReferenceText", 1)
    End If

    Exit Sub
    
    Err0:
    If Err.Source <> "" Then
      session.SetErrorMessage("An error occurred attempting to load the CVE code." & vbNewLine & "Number: " & Err.Number & vbNewLine & "Source: " & Err.Source & vbNewLine & "Description: " & Err.Description & vbNewLine)
      Err.Clear()
    End If
  End Sub
  
  ''' <summary>
  ''' Writes seven lines in a fixed order (ID, label, encoded description, type, enabled, version,
  ''' encoded reference text) that Import reads back in the same order, so the two must change
  ''' together. An existing file is overwritten, and the method returns False on an empty path or an
  ''' exception.
  ''' </summary>
  Public Function Export(ByRef session As Session, ByRef Arch As PatchArchive, ByRef CVEPath As String) As Boolean
    
    Dim exportFile As String = String.Empty
    Export = True
    
    Dim sw As System.IO.StreamWriter
    Dim errMsg As String = String.Empty
    
    
    Try
      ' Validate CVE path
      If String.IsNullOrEmpty(CVEPath) Then
        errMsg = "<font color=Red>Error: Invalid CVE code file path.</font>"
        WriteDebugLog(False, errMsg, "")
        WriteDebugLog(False, errMsg, "Export")
        Return False
      End If
      
      ' Build CVE code file path
      exportFile = System.IO.Path.Combine(CVEPath, mvarLabel)
      
      ' Initialize stream writer
      sw = New System.IO.StreamWriter(exportFile, False)
      
      ' Write data to file
      Try
        sw.WriteLine(mvarCodeID)
        sw.WriteLine(mvarLabel)
        sw.WriteLine(Helpers.EncodeScript(mvarDesc))
        sw.WriteLine(mvarTypeID)
        ' The Boolean is written as text, and Import converts that line back by assigning it to
        ' mvarEnabled.
        sw.WriteLine(mvarEnabled)
        sw.WriteLine(mvarVersion)
        sw.WriteLine(Helpers.EncodeScript(mvarText))
      Catch e As Exception
        ' This handler only records the message; the Finally block closes the writer before the
        ' shared logging at the end.
        Export = False
        errMsg = "<font color=Red>An exception occurred attempting to export the CVE code file: " + exportFile + _
          ".<br>Description: " + e.Message + "<br>Stack Trace: " + e.StackTrace + "</font>"
      Finally
        If Not (sw Is Nothing) Then
          sw.Flush()
          sw.Close()
          sw.Dispose()
        End If
      End Try
      
    Catch e As Exception
      Export = False
      errMsg = "<font color=Red>An exception occurred attempting to export the CVE code path: " + CVEPath + _
        ".<br>Description: " + e.Message + "<br>Stack Trace: " + e.StackTrace + "</font>"
    End Try
    
    ' Both handlers only set errMsg, so logging happens once here; the empty-path case has already
    ' logged and returned.
    If Not String.IsNullOrEmpty(errMsg) Then
      WriteDebugLog(False, errMsg, "")
      WriteDebugLog(False, errMsg, "Export")
    End If
    
    Return Export
    
  End Function
  
  ''' <summary>
  ''' Reads the file at CVEPath (FileName appears only in error messages) in Export's order, then
  ''' compares it with the database. Status becomes "Edited" when a matching row differs and "New"
  ''' otherwise.
  ''' </summary>
  Public Function Import(ByRef session As Session, ByRef Arch As PatchArchive, ByRef FileName As String, ByRef CVEPath As String) As Boolean
    
    Dim sr As System.IO.StreamReader
    Dim errMsg As String = String.Empty
    Dim importFile As String = String.Empty
    
    Import = True
    
    Try
      ' Input validation
      If String.IsNullOrEmpty(CVEPath) Then
        errMsg = "<font color=Red>Error: Invalid CVE code file path.</font>"
        WriteDebugLog(False, errMsg, "")
        WriteDebugLog(False, errMsg, "Import")
        Return False
      End If
      
      ' Initialize stream reader
      sr = New System.IO.StreamReader(CVEPath)
      
      Dim tmpStr As String = ""
      
      Try
        ' Read the CVE code data
        tmpStr = sr.ReadLine()
        ' Val parses the leading number, so "12x" gives 12 and text with no digits gives 0.
        mvarCodeID = Val(tmpStr)
        mvarLabel = sr.ReadLine()
        tmpStr = sr.ReadLine()
        mvarDesc = Helpers.DecodeScript(tmpStr)
        tmpStr = sr.ReadLine()
        mvarTypeID = Val(tmpStr)
        tmpStr = sr.ReadLine()
        ' This implicit conversion accepts "True" or "False" as written by Export; other text
        ' throws and is caught below, which makes Import return False.
        mvarEnabled = tmpStr
        mvarVersion = sr.ReadLine()
        tmpStr = sr.ReadLine()
        mvarText = Helpers.DecodeScript(tmpStr)
        
      Catch e As Exception
        Import = False
        errMsg = "<font color=Red>An exception occurred attempting to import the CVE code file: " + FileName + _
          ".<br>Description: " + e.Message + "<br>Stack Trace: " + e.StackTrace + "</font>"
        WriteDebugLog(False, errMsg, "Import")
        WriteDebugLog(False, errMsg, "")
        ' The error has already been logged here, so it is cleared to keep the end-of-method
        ' logging from repeating it.
        errMsg = String.Empty
      Finally
        If Not (sr Is Nothing) Then
          sr.Close()
          sr.Dispose()
        End If
      End Try
      
      ' The database comparison only runs when every line was read without an exception.
      If (Import) Then
        Dim rs As New ADODB.Recordset
        Dim iEnabled As Short = 0
        Dim codePW As String = String.Empty
        
        ' Check if there's a matching CVE code in the DB
        If Len(mvarLabel) = 13 AndAlso (Mid(mvarLabel, 4, 1) = "-") And (Mid(mvarLabel, 9, 1) = "-") Then
          ' We know we have an SQJ patch so we can strip off the descriptor name and
          ' search only for the SQJ and QFE IDs: SQJ1234-1234-Description -> SQJ1234-1234
          codePW = Right(mvarLabel, 9)
        End If  ' Check if we have an SQJ patch
        
        If codePW = "" Then
          ' standard search case: Find exact matching code
          rs = SQLCommand(session, "spPDK_GetCodes NULL, NULL, '" & _
                          Replace(mvarLabel, "'", "''") & "', 'Code_Label'")
        Else
          ' Get all patches with the SQJ and QFE IDs
          rs = SQLCommand(session, "spPDK_GetCodes NULL, NULL, '" & _
                          Replace(codePW, "'", "''") & "', 'Like Code_Label'")
        End If
        
        ' "New" stays both when no row matches and when a matching row has identical fields.
        mvarStatus = "New"
        If (Not rs Is Nothing) AndAlso (Not rs.EOF) Then
          ' The flag is turned into 1 or 0 to compare with the numeric column.
          If mvarEnabled Then
            iEnabled = 1
          Else
            iEnabled = 0
          End If
          
          ' Check if the label, desc, type, enabled, version or reference text has been modified
          If (mvarLabel <> RSRead(rs, "BulletinCode_Label", 1)) Or _
             (mvarDesc <> RSRead(rs, "BulletinCode_Desc", 1)) Or _
             (mvarTypeID <> RSRead(rs, "BulletinCodeType_ID", 3)) Or _
             (iEnabled <> RSRead(rs, "BulletinCode_Enabled", 3)) Or _
             (mvarVersion <> RSRead(rs, "BulletinCode_Version", 1)) Or _
             (mvarText <> RSRead(rs, "BulletinCodeReferenceText", 1)) Then
               mvarStatus = "Edited"
          End If
        End If
      End If  ' If Import
      
    Catch e As Exception
      ' The outer handler covers failures to open the reader and failures in the database lookup.
      Import = False
      errMsg = "<font color=Red>An exception occurred attempting to import the CVE code file: " + FileName + _
        ".<br>Description: " + e.Message + "<br>Stack Trace: " + e.StackTrace + "</font>"
    End Try
    
    If Not String.IsNullOrEmpty(errMsg) Then
      WriteDebugLog(False, errMsg, "")
      WriteDebugLog(False, errMsg, "Import")
    End If
    
    Return Import
    
  End Function
  
  Public Property CodeID() As Integer
    Get
      CodeID = mvarCodeID
    End Get
    Set(ByVal value As Integer)
      mvarCodeID = value
    End Set
  End Property
  
  Public Property TypeID() As Short
    Get
      TypeID = mvarTypeID
    End Get
    Set(ByVal value As Short)
      mvarTypeID = value
    End Set
  End Property
  
  Public Property Enabled() As Boolean
    Get
      Enabled = mvarEnabled
    End Get
    Set(ByVal value As Boolean)
      mvarEnabled = value
    End Set
  End Property
  
  Public Property Label() As String
    Get
      Label = mvarLabel
    End Get
    Set(ByVal value As String)
      mvarLabel = value
    End Set
  End Property
  
  Public Property Version() As String
    Get
      Version = mvarVersion
    End Get
    Set(ByVal value As String)
      mvarVersion = value
    End Set
  End Property
  
  Public Property Text() As String
    Get
      Text = mvarText
    End Get
    Set(ByVal value As String)
      mvarText = value
    End Set
  End Property
  
  Public Property URL() As String
    Get
      URL = mvarURL
    End Get
    Set(ByVal value As String)
      mvarURL = value
    End Set
  End Property
  
  Public Property ReferenceURL() As String
    Get
      ReferenceURL = mvarRefURL
    End Get
    Set(ByVal value As String)
      mvarRefURL = value
    End Set
  End Property
  
  ''' <summary>
  ''' Import sets this, and SaveCode reads it to choose its procedure.
  ''' </summary>
  Public Property Status() As String
    Get
      Status = mvarStatus
    End Get
    Set(ByVal value As String)
      mvarStatus = value
    End Set
  End Property
  
  Public Property Desc() As String
    Get
      Desc = mvarDesc
    End Get
    Set(ByVal value As String)
      mvarDesc = value
    End Set
  End Property
  
  ''' <summary>
  ''' Removes the lookup entries for CodeID before the code row itself; it has no error handler of
  ''' its own.
  ''' </summary>
  Public Sub Delete(ByRef session As Session)
    Dim strSQL As String
    strSQL = "spPDK_RemoveBulletinCodeLookUp @BulletinCode = " & Me.CodeID
    SQLCommand(session, strSQL)
    strSQL = "spPDK_RemoveBulletinCode @BulletinCode = " & Me.CodeID
    SQLCommand(session, strSQL)
  End Sub
End Class
