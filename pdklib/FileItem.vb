Imports ADODB
Imports System.IO

''' <summary>
''' Holds one file or folder entry of a package. It keeps that entry's metadata in memory and syncs
''' it three ways: with the package-module table through stored procedures, with a per-account,
''' per-package storage folder on disk, and with a plain-text export file.
''' </summary>
Public Class FileItem 'local variable(s) to hold property value(s)
	''' <summary>
	''' Serves as the entry's module ID in the database and as the name of its stored file in the
	''' package folder, so it must be usable as a file name.
	''' </summary>
	Private mvarGUID As String 'local copy
	Private mvarFileName As String 'local copy
	Private mvarFilePath As Object 'local copy
	Private mvarCreatedDate As Date 'local copy
	Private mvarLastModifiedDate As Date 'local copy
	''' <summary>
	''' Size in bytes. It is filled from the source file when a new file is added, or from the
	''' source row when an entry is copied.
	''' </summary>
	Private mvarSize As Double 'local copy
	''' <summary>
	''' Filled from GetFileCRC when a file is added, and otherwise carried over from the database or
	''' from an import file.
	''' </summary>
	Private mvarChecksum As Double 'local copy
	''' <summary>
	''' Compared against CompressionTypeZip and CompressionTypeNone to decide whether the stored
	''' file is compressed, decompressed or copied as is.
	''' </summary>
	Private mvarCompressionType As Integer 'local copy
	Private mvarDirectory As Boolean 'local copy
	''' <summary>
	''' Defaults to 1 in LoadFileItem when the stored OverWrite value is blank.
	''' </summary>
	Private mvarOverwrite As Integer 'local copy
	''' <summary>
	''' Pending-change code that selects Save's branch: 0 leaves the entry alone unless it is being
	''' copied, 1 adds it from SourcePath, 2 removes it, and 3 re-stores an existing file. Save
	''' resets it to 0 on success.
	''' </summary>
	Private mvarFlag As Integer
	''' <summary>
	''' Local file that Save reads and stores when the flag is 1; it is cleared after each
	''' successful save.
	''' </summary>
	Private mvarSourcePath As String

	''' <summary>
	''' Doubles single quotes so a value stays inside its quoted literal in the hand-built
	''' stored-procedure calls; for example, "O'Brien" becomes "O''Brien".
	''' </summary>
	Private Shared Function SqlText(ByVal value As Object) As String
		Return Replace(Convert.ToString(value), "'", "''")
	End Function

	''' <summary>
	''' Accepts a value only if it has no character that Path.GetInvalidFileNameChars rejects and is
	''' not "." or "..". For example, "a/b" is rejected because '/' is invalid in file names. Null
	''' or empty input returns True.
	''' </summary>
	Private Shared Function IsStorageName(ByVal value As String) As Boolean
		If String.IsNullOrEmpty(value) Then Return True
		Return value.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso value <> "." AndAlso value <> ".."
	End Function

	''' <summary>
	''' Applies the pending change in mvarFlag to the database and, for files, to the storage
	''' folder; it returns True on success. Copy writes the entry under a new GUID into ParentPkg,
	''' reading from ParentPkg.CopyGUID. importMode skips reading the local source file. Failures go
	''' to ErrHand, which removes a half-added stored file and reports the error through
	''' session.SetErrorMessage.
	''' </summary>
	Public Function Save(ByRef session As Session, ByRef ParentPkg As Package, ByRef Copy As Boolean, ByRef importMode As Boolean) As Boolean
		On Error GoTo ErrHand

		Dim ErrStr As String
		Dim LocTypeID As Short
		Dim OldAcctID As String
		Dim SQLStr As String
		Dim RS As Recordset
		Dim SaveSuccess As Boolean
		Dim NewGUID As String
		Dim mvarSourceFile As String
		Dim mvarTargetFile As String
		Dim mvarPackageDir As String
		Dim mvarDestPath As String
		Dim mvarStoredFile As String

		SaveSuccess = False
		LocTypeID = 0
		OldAcctID = Nothing

		' Folder entries only have a database row with Type=1; nothing is written to the storage
		' directory for them.
		If mvarDirectory = True Then
			WriteDebugLog(False, "FileItem::Save() - Saving folder.", "Common")

			Select Case mvarFlag
				Case 2
					If Copy = False Then
						WriteDebugLog(False, "FileItem::Save() - Removing file item: " & mvarGUID, "Common")
						' Removes the entry from the parent's in-memory collection as well as from
						' the database, so the two stay in step.
						ParentPkg.FileItems.Remove(mvarGUID)
						SQLStr = "spPDK_UpdateUPPkgModules @PackageID='" & SqlText(ParentPkg.GUID) & "', @ModuleID='" & SqlText(mvarGUID) & "', @mode='delete', @DELmode='ModuleID'"
						SQLCommand(session, SQLStr)
						' Jumps to the error handler if Err holds an error after the command ran.
						If Err.Source <> "" Then GoTo ErrHand
						SaveSuccess = True
					End If

				Case Else
					If Copy = True Then
						' A copy needs its own module ID so it does not overwrite the source
						' package's row.
						mvarGUID = TrimGuid(CreateUniqueGUID(session, "FILEITEM"))
					End If

					WriteDebugLog(False, "FileItem::Save() - Updating file item: " & mvarFileName, "Common")

					' Folder entries are always recorded as uncompressed, whatever value was set
					' on them.
					mvarCompressionType = CompressionTypeNone

					SQLStr = "spPDK_UpdateUPPkgModules"
					SQLStr = SQLStr & " @PackageID='" & SqlText(ParentPkg.GUID) & "'"
					SQLStr = SQLStr & ", @ModuleID='" & SqlText(mvarGUID) & "'"
					SQLStr = SQLStr & ", @Type=1"
					SQLStr = SQLStr & ", @FileName='" & SqlText(mvarFileName) & "'"
					SQLStr = SQLStr & ", @CreatDate='" & FormatDate(mvarCreatedDate) & "'"
					SQLStr = SQLStr & ", @ModDate='" & FormatDate(mvarLastModifiedDate) & "'"
					SQLStr = SQLStr & ", @FileSize=" & mvarSize
					SQLStr = SQLStr & ", @CheckSum=" & mvarChecksum
					SQLStr = SQLStr & ", @Compression=" & mvarCompressionType
					SQLStr = SQLStr & ", @OverWrite=" & mvarOverwrite
					SQLStr = SQLStr & ", @URI='file://" + SqlText(mvarFilePath) & "'"
					SQLStr = SQLStr & ", @mode='update'"
					SQLCommand(session, SQLStr)

					If Err.Source <> "" Then GoTo ErrHand

					' Clearing the flag and the source path makes a repeated Save a no-op, and it
					' also keeps the cleanup at Finish from deleting the file.
					mvarFlag = 0
					mvarSourcePath = Nothing

					SaveSuccess = True
			End Select
		Else

			WriteDebugLog(False, "FileItem::Save() - Saving file.  " & importMode.ToString & "   " & mvarFlag.ToString, "Common")

			Select Case mvarFlag
				Case 2
					WriteDebugLog(False, "FileItem::Save() - Removing file item: " & mvarGUID, "Common")

					' Removes the entry when it is not being copied, or when a source path was set
					' even during a copy.
					If Copy = False Or mvarSourcePath Is Nothing = False Then
						ParentPkg.FileItems.Remove(mvarGUID)
						SQLStr = "spPDK_UpdateUPPkgModules @PackageID='" & SqlText(ParentPkg.GUID) & "', @ModuleID='" & SqlText(mvarGUID) & "', @mode='delete', @DELmode='ModuleID'"
						SQLCommand(session, SQLStr)

						' Stored files live at storage dir + account GUID + package GUID + item
						' GUID, and that path is rebuilt the same way throughout this method.
						DeleteFile(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID)

						' After the last item is deleted, the package folder is removed as well so
						' no empty folders are left behind.
						If FolderIsEmpty(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID) = True Then
							DeleteFolder(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID)
						End If

						SaveSuccess = True
					End If

				Case 1

					' On import the metadata came from the export file and the stored file is
					' supplied elsewhere, so only the database row is written.
					If importMode = False Then

						WriteDebugLog(False, "FileItem::Save() - Saving file item: " & mvarSourcePath, "Common")
						' Size, dates and CRC are taken from the local source file before it is
						' copied, so the database row describes the file as added.
						mvarSize = GetFileSize(mvarSourcePath)

						WriteDebugLog(False, "GetFileSize: " & mvarSize.ToString, "Common")
						mvarCreatedDate = GetFileDateCreated(mvarSourcePath)

						WriteDebugLog(False, "GetFileDateCreated: " & mvarCreatedDate, "Common")
						mvarLastModifiedDate = GetFileDateModified(mvarSourcePath)

						WriteDebugLog(False, "GetFileDateModified: " & mvarLastModifiedDate, "Common")
						mvarChecksum = GetFileCRC(mvarSourcePath)

						WriteDebugLog(False, "GetFileCRC: " & mvarChecksum.ToString, "Common")

						mvarTargetFile = GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID

						If File.Exists(mvarTargetFile) = True Then
							WriteDebugLog(False, "FileItem::Save() - Removing old file: " & mvarTargetFile, "Common")
							DeleteFile(mvarTargetFile)
						End If

						' The account folder is created first, and the package folder is then
						' created inside it.
						mvarDestPath = GetStorageDir(session) & ParentPkg.AccountGUID

						If FolderExists(mvarDestPath) = False Then
							WriteDebugLog(False, "FileItem::Save() - Creating package account folder: " & mvarDestPath, "Common")
							CreateFolder(mvarDestPath)
						End If

						mvarPackageDir = GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID
						If FolderExists(mvarPackageDir) = False Then
							WriteDebugLog(False, "FileItem::Save() - Creating package folder: " & mvarPackageDir, "Common")
							CreateFolder(mvarPackageDir)
						End If

						' The stored copy is named by the item GUID, not by its original file
						' name, which is kept only in the database.
						mvarSourceFile = GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID

						' The file is stored zipped or byte-for-byte according to the compression
						' type set on the item.
						If mvarCompressionType = CompressionTypeZip Then
							CompressFile(mvarSourcePath, mvarSourceFile)
						Else
							CopyFile(mvarSourcePath, mvarSourceFile)
						End If

						mvarStoredFile = GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID

						' Raising here sends control to ErrHand. Because the flag is still 1,
						' ErrHand deletes whatever partial file exists and removes the package
						' folder if it is empty.
						If FileExists(mvarStoredFile) = False Then
							Err.Raise(12, APP_TITLE, "Unable to add the file to the storage directory.")
							WriteDebugLog(False, "FileItem::Save() - Unable to add the file to the storage directory: " & mvarStoredFile, "Common")
						Else
							WriteDebugLog(False, "FileItem::Save() - File added to the storage directory: " & mvarStoredFile, "Common")
						End If
					End If

					' Files are written with Type=0, and LoadFileItem reads any type other than
					' "1" back as a file.
					SQLStr = "spPDK_UpdateUPPkgModules"
					SQLStr = SQLStr & " @PackageID='" & SqlText(ParentPkg.GUID) & "'"
					SQLStr = SQLStr & ", @ModuleID='" & SqlText(mvarGUID) & "'"
					SQLStr = SQLStr & ", @Type=0"
					SQLStr = SQLStr & ", @FileName='" & SqlText(mvarFileName) & "'"
					SQLStr = SQLStr & ", @CreatDate='" & FormatDate(mvarCreatedDate) & "'"
					SQLStr = SQLStr & ", @ModDate='" & FormatDate(mvarLastModifiedDate) & "'"
					SQLStr = SQLStr & ", @FileSize=" & mvarSize
					SQLStr = SQLStr & ", @CheckSum=" & mvarChecksum
					SQLStr = SQLStr & ", @Compression=" & mvarCompressionType
					SQLStr = SQLStr & ", @OverWrite=" & mvarOverwrite
					SQLStr = SQLStr & ", @URI='file://" + SqlText(mvarFilePath) & "'"
					SQLStr = SQLStr & ", @mode='update'"
					SQLCommand(session, SQLStr)

					If Err.Source <> "" Then GoTo ErrHand

					mvarFlag = 0
					mvarSourcePath = Nothing

					SaveSuccess = True

				' Re-stores an existing file, converting it when its compression setting has
				' changed since the row was last saved.
				Case 3
					If Copy = False Then

						' Reads the compression type currently recorded for the stored file. If no
						' row comes back, LocTypeID stays 0 and the stored file is treated as
						' uncompressed.
						RS = SQLCommand(session, "spPDK_GetPkgModules @PackageID='" & SqlText(ParentPkg.GUID) & "', @ModuleID='" & SqlText(mvarGUID) & "', @SearchField='ModuleID'")
						If RS Is Nothing = False Then
							If RS.State = 1 Then
								If Not RS.EOF Then
									' The check RS.State = 1 means the ADO recordset is open.
									LocTypeID = RSRead(RS, "CompressionType", 3S)
								End If
							End If
						End If

						' Only a switch from 0 to zip or from zip to none changes the file. Any
						' other mismatch leaves the stored bytes untouched and only updates the
						' row.
						If LocTypeID <> mvarCompressionType Then
							If LocTypeID = 0 And mvarCompressionType = CompressionTypeZip Then
								'COMPRESS
								RenameFile(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID, mvarGUID & ".old")
								CompressFile(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID & ".old", GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID)
								DeleteFile(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID & ".old")
							ElseIf LocTypeID = CompressionTypeZip And mvarCompressionType = CompressionTypeNone Then
								'DECOMPRESS
								RenameFile(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID, mvarGUID & ".old")
								DecompressFile(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID & ".old", GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID)
								DeleteFile(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID & ".old")
							End If
						End If
					Else 'COPYing file item

						' When copying, the new GUID names the file in the target package, while
						' mvarGUID still names the source file until the transfer is done.
						NewGUID = TrimGuid(CreateUniqueGUID(session, "FILEITEM"))
						' The source may belong to a different account; when CopyAccountGUID is
						' not set, the source is assumed to be in this package's account.
						If ParentPkg.CopyAccountGUID <> Nothing Then
							OldAcctID = ParentPkg.CopyAccountGUID
						Else
							OldAcctID = ParentPkg.AccountGUID
						End If

						' The source row is looked up under CopyGUID, the package being copied
						' from, and not under the target package.
						RS = SQLCommand(session, "spPDK_GetPkgModules @PackageID='" & SqlText(ParentPkg.CopyGUID) & "', @ModuleID='" & SqlText(mvarGUID) & "', @SearchField='ModuleID'")
						If RS Is Nothing = False Then
							If RS.State = 1 Then
								If Not RS.EOF Then
									LocTypeID = RSRead(RS, "CompressionType", 3S)
								End If
							End If
						End If

						' Both folders are created before the transfer, because the target path
						' depends on them.
						CreateFolder(GetStorageDir(session) & ParentPkg.AccountGUID)

						CreateFolder(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID)

						'deal with different zip types
						If LocTypeID = 0 And mvarCompressionType = CompressionTypeZip Then
							'COMPRESS
							CompressFile(GetStorageDir(session) & OldAcctID & System.IO.Path.DirectorySeparatorChar & ParentPkg.CopyGUID & System.IO.Path.DirectorySeparatorChar & mvarGUID, GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & NewGUID)
						ElseIf LocTypeID = CompressionTypeZip And mvarCompressionType = CompressionTypeNone Then
							'DECOMPRESS
							DecompressFile(GetStorageDir(session) & OldAcctID & System.IO.Path.DirectorySeparatorChar & ParentPkg.CopyGUID & System.IO.Path.DirectorySeparatorChar & mvarGUID, GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & NewGUID)
						Else
							'COPY
							CopyFile(GetStorageDir(session) & OldAcctID & System.IO.Path.DirectorySeparatorChar & ParentPkg.CopyGUID & System.IO.Path.DirectorySeparatorChar & mvarGUID, GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & NewGUID)
						End If

						' From here on, the item is known by its new ID, so the database row and
						' the existence check below use the copy's name.
						mvarGUID = NewGUID
					End If

					SQLStr = "spPDK_UpdateUPPkgModules"
					SQLStr = SQLStr & " @PackageID='" & SqlText(ParentPkg.GUID) & "'"
					SQLStr = SQLStr & ", @ModuleID='" & SqlText(mvarGUID) & "'"
					SQLStr = SQLStr & ", @Type=0"
					SQLStr = SQLStr & ", @FileName='" & SqlText(mvarFileName) & "'"
					SQLStr = SQLStr & ", @CreatDate='" & FormatDate(mvarCreatedDate) & "'"
					SQLStr = SQLStr & ", @ModDate='" & FormatDate(mvarLastModifiedDate) & "'"
					SQLStr = SQLStr & ", @FileSize=" & mvarSize
					SQLStr = SQLStr & ", @CheckSum=" & mvarChecksum
					SQLStr = SQLStr & ", @Compression=" & mvarCompressionType
					SQLStr = SQLStr & ", @OverWrite=" & mvarOverwrite
					SQLStr = SQLStr & ", @URI='file://" & SqlText(mvarFilePath) & "'"
					SQLStr = SQLStr & ", @mode='update'"
					SQLCommand(session, SQLStr)

					If Err.Source <> "" Then GoTo ErrHand

					' The database row has already been written, so a missing stored file is
					' reported as an error even though the row exists.
					If FileExists(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID) = False Then
						Err.Raise(12, APP_TITLE, "Unable to add the file to the storage directory.")
					End If

					mvarFlag = 0

					mvarSourcePath = Nothing

					SaveSuccess = True

				' An unchanged entry needs work only when it is being copied into another package.
				Case 0
					If Copy = True Then 'COPYing file item

						NewGUID = TrimGuid(CreateUniqueGUID(session, "FILEITEM"))
						If ParentPkg.CopyAccountGUID <> Nothing Then
							OldAcctID = ParentPkg.CopyAccountGUID
						Else
							OldAcctID = ParentPkg.AccountGUID
						End If

						RS = SQLCommand(session, "spPDK_GetPkgModules @PackageID='" & SqlText(ParentPkg.CopyGUID) & "', @ModuleID='" & SqlText(mvarGUID) & "', @SearchField='ModuleID'")
						If RS Is Nothing = False Then
							If RS.State = 1 Then
								If Not RS.EOF Then
									' A copy takes its size, dates, checksum and compression type
									' from the source row, not from values held in memory.
									mvarSize = RSRead(RS, "Size", 3S)
									mvarCreatedDate = RSRead(RS, "CreationDate", 2S)
									mvarLastModifiedDate = RSRead(RS, "ModificationDate", 2S)
									mvarChecksum = RSRead(RS, "CheckSum", 3S)
									LocTypeID = RSRead(RS, "CompressionType", 3S)
								End If
							End If
						End If

						CreateFolder(GetStorageDir(session) & ParentPkg.AccountGUID)

						CreateFolder(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID)

						'deal with different zip types
						If LocTypeID = 0 And mvarCompressionType = CompressionTypeZip Then
							'COMPRESS
							CompressFile(GetStorageDir(session) & OldAcctID & System.IO.Path.DirectorySeparatorChar & ParentPkg.CopyGUID & System.IO.Path.DirectorySeparatorChar & mvarGUID, GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & NewGUID)
						ElseIf LocTypeID = CompressionTypeZip And mvarCompressionType = CompressionTypeNone Then
							'DECOMPRESS
							DecompressFile(GetStorageDir(session) & OldAcctID & System.IO.Path.DirectorySeparatorChar & ParentPkg.CopyGUID & System.IO.Path.DirectorySeparatorChar & mvarGUID, GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & NewGUID)
						Else
							'COPY
							CopyFile(GetStorageDir(session) & OldAcctID & System.IO.Path.DirectorySeparatorChar & ParentPkg.CopyGUID & System.IO.Path.DirectorySeparatorChar & mvarGUID, GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & NewGUID)
						End If

						' The row below is written under the new GUID in the target package.
						mvarGUID = NewGUID

						SQLStr = "spPDK_UpdateUPPkgModules"
						SQLStr = SQLStr & " @PackageID='" & SqlText(ParentPkg.GUID) & "'"
						SQLStr = SQLStr & ", @ModuleID='" & SqlText(mvarGUID) & "'"
						SQLStr = SQLStr & ", @Type=0"
						SQLStr = SQLStr & ", @FileName='" & SqlText(mvarFileName) & "'"
						SQLStr = SQLStr & ", @CreatDate='" & FormatDate(mvarCreatedDate) & "'"
						SQLStr = SQLStr & ", @ModDate='" & FormatDate(mvarLastModifiedDate) & "'"
						SQLStr = SQLStr & ", @FileSize=" & mvarSize
						SQLStr = SQLStr & ", @CheckSum=" & mvarChecksum
						SQLStr = SQLStr & ", @Compression=" & mvarCompressionType
						SQLStr = SQLStr & ", @OverWrite=" & mvarOverwrite
						SQLStr = SQLStr & ", @URI='file://" & SqlText(mvarFilePath) & "'"
						SQLStr = SQLStr & ", @mode='update'"
						SQLCommand(session, SQLStr)

						If Err.Source <> "" Then GoTo ErrHand

						If FileExists(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID) = False Then
							Err.Raise(12, APP_TITLE, "Unable to add the file to the storage directory.")
						End If

						mvarFlag = 0

						mvarSourcePath = Nothing

						SaveSuccess = True
					Else
						' Unchanged and not copied: nothing to write, so the save counts as
						' successful.
						SaveSuccess = True
					End If
			End Select
		End If

' Normal exit path. The cleanup below runs only when SaveSuccess is still False.
Finish:
		Save = SaveSuccess
		' Make sure that any undone added files get pulled from the storage dir.
		If Save = False And mvarFlag = 1 And Not importMode And Not mvarDirectory And ParentPkg Is Nothing = False And (mvarGUID = Nothing) = False Then
			DeleteFile(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID)
		End If

		' Delete the folder if empty.
		If Save = False And importMode = False And ParentPkg Is Nothing = False Then
			' Removes the package folder if the failed save left it empty.
			If FolderIsEmpty(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID) = True Then
				DeleteFolder(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID)
			End If
		End If

		' The recordset is closed here on success; the error path below does not close it.
		If RS Is Nothing = False Then
			If RS.State = 1 Then
				RS.Close()
			End If
			RS = Nothing
		End If

		Exit Function

' Reached through On Error GoTo or an explicit GoTo. It repeats the cleanup from Finish and then
' records the error message on the session.
ErrHand:
		Save = False
		' Make sure that any undone added files get pulled from the storage dir.
		If Save = False And mvarFlag = 1 And Not importMode And Not mvarDirectory And ParentPkg Is Nothing = False And (mvarGUID = Nothing) = False Then
			DeleteFile(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID & System.IO.Path.DirectorySeparatorChar & mvarGUID)
		End If

		' Delete the folder if empty.
		If Save = False And importMode = False And ParentPkg Is Nothing = False Then
			If FolderIsEmpty(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID) = True Then
				DeleteFolder(GetStorageDir(session) & ParentPkg.AccountGUID & System.IO.Path.DirectorySeparatorChar & ParentPkg.GUID)
			End If
		End If

		ErrStr = ""

		' Error handling processing.
		If Err.Source <> "" Then
			' Builds a multi-line message from Err's number, source and description for the
			' session, then clears Err.
			ErrStr = "An error occurred attempting to save the file item." & vbNewLine
			ErrStr = ErrStr & "Number: " & Err.Number & vbNewLine
			ErrStr = ErrStr & "Source: " & Err.Source & vbNewLine
			ErrStr = ErrStr & "Description: " & Err.Description & vbNewLine
			session.SetErrorMessage(ErrStr)
			Err.Clear()
		Else
			' When no error is recorded, an empty message is set, which replaces any earlier
			' message on the session.
			session.SetErrorMessage(ErrStr)
		End If

		' Fill in a default vb error message if the err description is still empty.
		If ErrStr = Nothing Then
			ErrStr = "Unable to save the file item."
		End If

	End Function

	''' <summary>
	''' Fills this item from its database row, matched by package GUID and module ID. It sets the
	''' flag to 0 so that a later Save treats the entry as unchanged.
	''' </summary>
	Sub LoadFileItem(ByRef session As Session, ByRef FileItemID As String, ByRef Pkg As Package)
		On Error GoTo ErrHand

		Dim ErrStr As String
		Dim RS As Recordset
		Dim ov As String

		mvarFlag = 0

		' If the procedure returns no recordset, the fields keep their previous values and the
		' flag is still reset.
		RS = SQLCommand(session, "spPDK_GetPkgModules @PackageID='" & SqlText(Pkg.GUID) & "', @ModuleID='" & SqlText(FileItemID) & "', @SearchField='ModuleID'")
		If RS Is Nothing = False Then
			mvarGUID = RSRead(RS, "ModuleID", 1S)
			mvarFileName = RSRead(RS, "Name", 1S)
			mvarFilePath = RSRead(RS, "URI", 1S)
			mvarCreatedDate = RSRead(RS, "CreationDate", 2S)
			mvarLastModifiedDate = RSRead(RS, "ModificationDate", 2S)
			mvarFilePath = Right(mvarFilePath, Len(mvarFilePath) - 7)
			' Val reads the leading number and gives 0 for non-numeric text, so an unreadable size
			' or checksum becomes 0.
			mvarSize = Val(RSRead(RS, "Size", 1S))
			mvarChecksum = Val(RSRead(RS, "Checksum", 1S))
			mvarCompressionType = RSRead(RS, "CompressionType", 3S)
			ov = RSRead(RS, "OverWrite", 1S)
			' A blank or whitespace-only OverWrite value is treated as 1.
			If String.IsNullOrEmpty(ov) = True Or String.IsNullOrWhiteSpace(ov) = True Then
				mvarOverwrite = 1
			Else
				mvarOverwrite = Val(ov)
			End If
			' Type "1" marks a folder entry, matching the @Type=1 that Save writes for
			' directories.
			If RSRead(RS, "Type", 3S) = "1" Then
				mvarDirectory = True
			Else
				mvarDirectory = False
			End If
			OldGuid2 = mvarGUID
		End If

		Exit Sub

' Load errors are only reported through the session; the caller gets no return value to check.
ErrHand:
		If Err.Source <> "" Then
			ErrStr = "An error occurred attempting to load the file item." & vbNewLine
			ErrStr = ErrStr & "Number: " & Err.Number & vbNewLine
			ErrStr = ErrStr & "Source: " & Err.Source & vbNewLine
			ErrStr = ErrStr & "Description: " & Err.Description & vbNewLine
			session.SetErrorMessage(ErrStr)
			Err.Clear()
		End If
	End Sub

	''' <summary>
	''' Writes this item's metadata as ten lines to a file named by its GUID inside FilPath, in the
	''' same order Import reads them. It returns False when the path or GUID is empty or writing
	''' fails, and logs the reason to both the general and the Export debug logs.
	''' </summary>
	Public Function Export(ByRef session As Session, ByRef Arch As PatchArchive, ByRef FilPath As String) As Boolean
		Dim FilItmPath As String = String.Empty
		Export = True
		Dim SW As System.IO.StreamWriter
		Dim errmsg As String = String.Empty
		Try
			If String.IsNullOrEmpty(FilPath) Then
				errmsg = "<font color=Red>Error: Invalid file item path.</font>"
				WriteDebugLog(False, errmsg, "")
				WriteDebugLog(False, errmsg, "Export")
				Return False
			End If
			If String.IsNullOrEmpty(TrimGuid(Me.mvarGUID)) Then
				errmsg = "<font color=Red>Error: Invalid file item GUID.</font>"
				WriteDebugLog(False, errmsg, "")
				WriteDebugLog(False, errmsg, "Export")
				Return False
			End If
			' Uses the trimmed GUID as the file name so that Import finds one file per item.
			FilItmPath = FilPath & System.IO.Path.DirectorySeparatorChar & TrimGuid(Me.mvarGUID)
			' Opening with append set to False replaces any earlier export of the same item.
			SW = New System.IO.StreamWriter(FilItmPath, False)
			Try
				SW.WriteLine(Me.mvarGUID)
				SW.WriteLine(Me.mvarFileName)
				SW.WriteLine(Me.mvarFilePath)
				SW.WriteLine(Format(Me.mvarCreatedDate, "MM/DD/YYYY hh:mm:ss AM/PM"))
				SW.WriteLine(Format(Me.mvarLastModifiedDate, "MM/DD/YYYY hh:mm:ss AM/PM"))
				SW.WriteLine(Me.mvarSize)
				SW.WriteLine(Me.mvarChecksum)
				SW.WriteLine(Me.mvarCompressionType)
				' A Boolean is written as "True" or "False", which CType in Import turns back into
				' a Boolean.
				SW.WriteLine(Me.mvarDirectory)
				SW.WriteLine(Me.mvarOverwrite)
			Catch ex As Exception
				Export = False
				errmsg = "<font color=Red>An exception occurred attempting to export the file: " & FilItmPath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
			Finally
				If Not SW Is Nothing Then
					SW.Flush()
					SW.Close()
					SW.Dispose()
				End If
			End Try
		Catch ex As Exception
			' Catches failures that happen before the inner Try, such as the StreamWriter
			' constructor failing on a bad or locked path.
			Export = False
			errmsg = "<font color=Red>An exception occurred attempting to export the file: " & FilItmPath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
		End Try
		If Not String.IsNullOrEmpty(errmsg) Then
			WriteDebugLog(False, errmsg, "")
			WriteDebugLog(False, errmsg, "Export")
		End If
	End Function

	''' <summary>
	''' Reads the ten lines written by Export back into this item and sets the flag to 1, so a later
	''' Save with importMode adds it as a new entry. It returns False and logs the cause if the file
	''' is missing or malformed.
	''' </summary>
	Public Function Import(ByRef session As Session, ByRef Arch As PatchArchive, ByRef Packg As Package, ByRef FilPath As String) As Boolean
		Dim SR As System.IO.StreamReader = Nothing
		Import = True
		Dim errmsg As String = String.Empty
		Dim dtstr As String = String.Empty
		Try
			If String.IsNullOrEmpty(FilPath) Then
				errmsg = "<font color=Red>Error: Invalid file item path.</font>"
				WriteDebugLog(False, errmsg, "")
				WriteDebugLog(False, errmsg, "Import")
				Return False
			End If
			SR = New System.IO.StreamReader(FilPath)
			Try
				dtstr = SR.ReadLine
				' The first line becomes a storage file name and part of a path in Save, so path
				' separators and "." or ".." are refused here.
				If Not IsStorageName(dtstr) Then
					Throw New InvalidDataException("Invalid file item GUID.")
				End If
				Me.mvarFlag = 1
				Me.mvarGUID = dtstr
				' A GUID line of "CREATEGUID" in any letter case asks for a fresh module ID in
				' place of a fixed one.
				If UCase(Me.mvarGUID) = "CREATEGUID" Then
					Me.mvarGUID = CreateUniqueGUID(session, "FILEITEM")
				End If
				Me.mvarFileName = SR.ReadLine
				Me.mvarFilePath = SR.ReadLine
				dtstr = SR.ReadLine
				' Dates are parsed with ConvertToDate, which must accept the format that Export
				' writes.
				Me.mvarCreatedDate = ConvertToDate(dtstr)
				dtstr = SR.ReadLine
				Me.mvarLastModifiedDate = ConvertToDate(dtstr)
				dtstr = SR.ReadLine
				Me.mvarSize = Val(dtstr)
				dtstr = SR.ReadLine
				Me.mvarChecksum = Val(dtstr)
				dtstr = SR.ReadLine
				' Val followed by implicit conversion to Integer: a blank line gives 0, the
				' uncompressed type.
				Me.mvarCompressionType = Val(dtstr)
				dtstr = SR.ReadLine
				' CType throws on text other than a Boolean string, and the catch below turns that
				' into an import failure.
				Me.mvarDirectory = CType(dtstr, Boolean)
				dtstr = SR.ReadLine
				Me.mvarOverwrite = Val(dtstr)
			Catch ex As Exception
				Import = False
				errmsg = "<font color=Red>An exception occurred attempting to import the file item: " & FilPath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
			Finally
				' The reader is closed in Finally so the file is released even when parsing fails
				' partway through.
				If Not SR Is Nothing Then
					SR.Close()
					SR.Dispose()
				End If
			End Try

		Catch ex As Exception
			Import = False
			errmsg = "<font color=Red>An exception occurred attempting to import the file item: " & FilPath & ".<br>Description: " & ex.Message & "<br>Stack Trace: " & ex.StackTrace & "</font>"
		End Try
		If Not String.IsNullOrEmpty(errmsg) Then
			WriteDebugLog(False, errmsg, "")
			WriteDebugLog(False, errmsg, "Import")
		End If
	End Function

	''' <summary>
	''' Typed as Object to hold whatever the URI read returns; Save passes it through SqlText before
	''' use.
	''' </summary>
	Public Property FilePath() As Object
		Get
			If IsReference(mvarFilePath) Then
				FilePath = mvarFilePath
			Else
				FilePath = mvarFilePath
			End If
		End Get
		Set(ByVal value As Object)
			If IsReference(value) And Not TypeOf value Is String Then
				mvarFilePath = value
			Else
				mvarFilePath = value
			End If
		End Set
	End Property

	Public Property FileName() As String
		Get
			FileName = mvarFileName
		End Get
		Set(ByVal Value As String)
			mvarFileName = Value
		End Set
	End Property

	''' <summary>
	''' The same field names the database module and the stored file, so changing it detaches the
	''' item from an existing stored file.
	''' </summary>
	Public Property ID() As String
		Get
			ID = mvarGUID
		End Get
		Set(ByVal Value As String)
			mvarGUID = Value
		End Set
	End Property


	Public Property LastModifiedDate() As Date
		Get
			LastModifiedDate = mvarLastModifiedDate
		End Get
		Set(ByVal Value As Date)
			mvarLastModifiedDate = Value
		End Set
	End Property

	Public Property CreatedDate() As Date
		Get
			CreatedDate = mvarCreatedDate
		End Get
		Set(ByVal Value As Date)
			mvarCreatedDate = Value
		End Set
	End Property

	Public Property CompressionType() As Integer
		Get
			CompressionType = mvarCompressionType
		End Get
		Set(ByVal Value As Integer)
			mvarCompressionType = Value
		End Set
	End Property


	Public Property Overwrite() As Integer
		Get
			Overwrite = mvarOverwrite
		End Get
		Set(ByVal Value As Integer)
			mvarOverwrite = Value
		End Set
	End Property

	Public Property size() As Double
		Get
			size = mvarSize
		End Get
		Set(ByVal Value As Double)
			mvarSize = Value
		End Set
	End Property

	Public Property Checksum() As Double
		Get
			Checksum = mvarChecksum
		End Get
		Set(ByVal Value As Double)
			mvarChecksum = Value
		End Set
	End Property

	Public Property Directory() As Boolean
		Get
			Directory = mvarDirectory
		End Get
		Set(ByVal Value As Boolean)
			mvarDirectory = Value
		End Set
	End Property

	''' <summary>
	''' Set by callers to 1, 2 or 3 to queue an add, removal or re-store before calling Save.
	''' </summary>
	Public Property Flag() As Integer
		Get
			Flag = mvarFlag
		End Get
		Set(ByVal Value As Integer)
			mvarFlag = Value
		End Set
	End Property

	''' <summary>
	''' Read only when the flag is 1 and importMode is False; Save clears it after success.
	''' </summary>
	Public Property SourcePath() As String
		Get
			SourcePath = mvarSourcePath
		End Get
		Set(ByVal Value As String)
			mvarSourcePath = Value
		End Set
	End Property

	''' <summary>
	''' New items start with a created date of today at local midnight and a modified time of now in
	''' UTC, until a save or load replaces them.
	''' </summary>
	Public Sub New()
		mvarCreatedDate = Today

		mvarLastModifiedDate = System.DateTime.UtcNow
	End Sub
End Class
