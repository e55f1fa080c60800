''' <summary>
''' Manages a temporary working folder for a patch archive. The constructor creates a uniquely named
''' subfolder under the temp path, LoadPLF extracts a 7-Zip archive into that subfolder, SavePLF
''' packs its contents into a self-extracting executable, and Close deletes the subfolder. Load and
''' save both switch the current drive and directory to the temp root, because the subfolder is
''' passed to 7-Zip as a relative name, and they switch back afterwards. Failures become a session
''' error message, and the method returns False.
''' </summary>
Public Class PatchArchive
	Private mvarArchivePath As String
	Private mvarPrivateKey As String
	Private mvarCertificateFile As String
	Private mvarSubdir As String
	Private mvarTemproot As String
	Public Function LoadPLF(ByRef session As Session, ByRef FileName As String, ByRef verifySignature As Boolean) As Boolean

		On Error GoTo err_LoadPLF

		Dim s7zPath As String
		Dim fsCurrent As System.IO.FileInfo
		Dim msg As String
		Dim OldDirectory As String = String.Empty
		Dim cmdline As String = String.Empty

		Call WriteDebugLog(False, "LoadPLF() - " & FileName, "Import")

		' A failed signature check raises error 130, so control goes to the handler and the
		' function returns False with a message.
		If verifySignature Then
			If VerifyCabSignature(FileName) = False Then
				Call WriteDebugLog(False, "LoadPLF() - Invalid digital signature for file: " & FileName, "Import")
				Err.Raise(130, , "Invalid digital signature for file: " & FileName)
				Exit Function
			End If
		End If

		fsCurrent = New System.IO.FileInfo(FileName)
		s7zPath = Get7zipPathServer()
		' Falls back to 7za.exe resolved against the current directory, and raises 105 if that is
		' missing too.
		If FileExists(s7zPath) = False Then
			s7zPath = "7za.exe"
			If FileExists(s7zPath) = False Then
				Err.Raise(105)
			End If
		End If

		' The -o target below is the relative subfolder name, so the working directory must be the
		' temp root for files to land in ArchivePath.
		OldDirectory = FileSystem.CurDir()
		ChDrive(mvarTemproot)
		FileSystem.ChDir(mvarTemproot)
		' x keeps the folder structure inside the archive, -y answers every prompt with yes, and
		' -aoa overwrites existing files.
		cmdline = """" & s7zPath & """ x """ & fsCurrent.FullName & """ -o" & mvarSubdir & " -r -y -aoa"
		Launch(cmdline)

		ChDrive(OldDirectory)
		FileSystem.ChDir(OldDirectory)

		Return True
err_LoadPLF:
		' Prefers the text from GetError for this number, and otherwise builds a generic message
		' from the number, source and description.
		If Err.Source <> "" Then
			msg = pdklib.GetError(Err.Number, "LoadPLF", "")
			If msg = "" Then
				msg = "An error occurred attempting to load the PLF." & vbCrLf & _
				 "Number: " & Err.Number & vbCrLf & _
				 "Source: " & Err.Source & vbCrLf & _
				 "Description: " & Err.Description() & vbCrLf
			End If
			session.SetErrorMessage(msg)
			Err.Clear()
		End If
		Return False
	End Function

	Public Function SavePLF(ByRef session As Session, ByRef FileName As String) As Boolean
		On Error GoTo err_SavePLF
		Dim cmdline As String
		Dim OldDirectory As String = CurDir()
		ChDrive(mvarTemproot)
		ChDir(mvarTemproot)

		Dim sfx7zpath As String
		Dim sfx7zmodulepath As String
		Dim command As String
		Dim s7zPath As String
		' Both SFX paths are derived by swapping the file name in the 7za path. The stub is
		' replaced on each call by a fresh copy of the module file, and error 105 is raised if the
		' module file is absent.
		sfx7zpath = Get7zipPathServer().Replace("7za.exe", "7zCon.sfx")
		sfx7zmodulepath = Get7zipPathServer().Replace("7za.exe", "7zConModule.sfx")
		s7zPath = Get7zipPathServer()

		If FileExists(sfx7zpath) = True Then
			System.IO.File.Delete(sfx7zpath)
		End If
		If FileExists(sfx7zmodulepath) = True Then
			System.IO.File.Copy(sfx7zmodulepath, sfx7zpath)
		Else
			Err.Raise(105)
		End If

		If FileExists(s7zPath) = False Then
			Err.Raise(105)
		End If

		' Signing runs only when both the global key file and the certificate file are set. It
		' signs the SFX stub, which 7-Zip places in front of the archive when -sfx is used.
		If gPVKFile <> "" And gSPCFile <> "" Then
			command = "-spc """ & gSPCFile & """ -v """ & gPVKFile & """ -t ""http://timestamp.verisign.com/scripts/timstamp.dll"" -n """ & XMLParse.CompanyName & """ """ & sfx7zpath & """"
		Else
			command = ""
		End If
		Dim signcodePath As String
		If command <> "" Then
			signcodePath = GetAppPathServer() & "SIGNCODE.EXE"
			If FileExists(signcodePath) = False Then
				Err.Raise(104)
			End If
			cmdline = """" & GetAppPathServer() & "SIGNCODE.EXE"" " & command
			Launch(cmdline)
		End If
		' The relative path .\subdir\* resolves under the temp root set above. If no output file
		' appears, error 101 is raised.
		cmdline = """" & Get7zipPathServer() & """ a -sfx """ & FileName & """ "".\" & mvarSubdir & "\*"" -r"
		Launch(cmdline)
		If FileExists(FileName) = False Then
			Err.Raise(101)
		End If
		ChDrive(OldDirectory)
		ChDir(OldDirectory)
		SavePLF = True
		Exit Function
' SavePLF is set True only on success, so this path returns the default False.
err_SavePLF:
		If Err.Source <> "" Then
			Dim msg As String = pdklib.GetError(Err.Number, "SavePLF", "")
			If msg = "" Then
				msg = "There was an error creating the PLF." & vbCrLf & _
				 "Number: " & Err.Number & vbCrLf & _
				 "Source: " & Err.Source & vbCrLf & _
				 "Description: " & Err.Description() & vbCrLf
			End If
			Call WriteDebugLog(False, "SavePLF() - Error : " & msg, "Export")
			session.SetErrorMessage(msg)
			Err.Clear()
		End If
	End Function


	Public Property CertificateFile() As String
		Get
			CertificateFile = mvarCertificateFile
		End Get
		Set(ByVal Value As String)
			mvarCertificateFile = Value
		End Set
	End Property


	Public Property PrivateKey() As String
		Get
			PrivateKey = mvarPrivateKey
		End Get
		Set(ByVal Value As String)
			mvarPrivateKey = Value
		End Set
	End Property

	Public ReadOnly Property ArchivePath() As String
		Get
			ArchivePath = mvarArchivePath
		End Get
	End Property

	Public ReadOnly Property RootPath() As String
		Get
			Return mvarTemproot
		End Get
	End Property
	Public ReadOnly Property ProfileName() As String
		Get
			' Expects CONTENTS.INI at the top of the extracted subfolder.
			ProfileName = System.IO.Path.Combine(mvarArchivePath, "CONTENTS.INI")
		End Get
	End Property
	''' <summary>
	''' The subfolder name is the first eight characters of the TrimGuid result. Errors are ignored,
	''' so a failure leaves the fields as they were set up to that point.
	''' </summary>
	Private Sub Class_Initialize_Renamed()
		On Error Resume Next
		mvarArchivePath = FindTempPath()
		mvarTemproot = mvarArchivePath
		mvarSubdir = Left(TrimGuid(CreateGUID()), 8)
		If System.IO.Directory.Exists(mvarArchivePath) = False Then
			MkDir(mvarArchivePath)
		End If
		' Avoids a doubled separator when the temp path already ends in one.
		If mvarArchivePath.Chars(mvarArchivePath.Length - 1) = System.IO.Path.DirectorySeparatorChar Then
			mvarArchivePath = mvarArchivePath & mvarSubdir
		Else
			mvarArchivePath = mvarArchivePath & System.IO.Path.DirectorySeparatorChar & mvarSubdir
		End If
		If System.IO.Directory.Exists(mvarArchivePath) = False Then
			MkDir(mvarArchivePath)
		End If
	End Sub
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
	''' <summary>
	''' Deletes the whole working folder, including any extracted files, and ignores errors.
	''' </summary>
	Public Sub Close()
		Class_Terminate_Renamed()
	End Sub
	Private Sub Class_Terminate_Renamed()
		On Error Resume Next
		Call DeleteFolder(mvarArchivePath)

	End Sub
End Class
