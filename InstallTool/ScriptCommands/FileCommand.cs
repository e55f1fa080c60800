/*
 * Runs one file step of an install script, chosen by its "action" parameter, against the file
 * system or a password-protected zip archive. The steps can read a file's existence, size or
 * version into an output variable, change file ACLs, delete, copy or rename files, extract entries
 * from the archive, or add a file to it. Steps that change files register an undo with the
 * context's rollback before each change and commit it once the change returns. Wildcard sources
 * are expanded with Directory.GetFiles, and ContinueOnError decides whether a failing file is
 * logged or stops the step.
 */
#define RELEASE
using System;
using System.Diagnostics;
using System.IO;
using System.Security.AccessControl;
using Ionic.Zip;
using Fendelor.InstallManager.InstallTool.Rollback;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
	public class FileCommand : ScriptCommandBase, IScriptCommand
	{
		enum FileProperty { Exists, Size, Version };

		/// <summary>
		/// Sets the install type, then hands the script XML to ParseXML; the parameter properties
		/// below read their values back through GetParam.
		/// </summary>
		public FileCommand(string xml, InstallToolContext context)
			: base(context)
		{
			_installtype = eInstallType.File;
			ParseXML(xml);
			return;
		}

		/// <summary>
		/// Action is lower-cased, so "Copy" and "COPY" both run CopyFile, and an unmatched action
		/// goes to InvalidAction. base.Start runs only after the chosen action returns, so an
		/// exception from the action skips it.
		/// </summary>
		public override void Start()
		{
			switch (Action.ToLower())
			{
				case "add":
					{
						AddFile();
						break;
					}
				case "addsecurity":
					{
						AddSecurity();
						break;
					}
				case "clearsecurity":
					{
						ClearSecurity();
						break;
					}
				case "copy":
					{
						CopyFile();
						break;
					}
				case "delete":
					{
						DeleteFile();
						break;
					}
				case "extract":
					{
						ExtractFile();
						break;
					}
				case "getinfo":
					{
						GetFileInfo();
						break;
					}
				case "rename":
					{
						RenameFile();
						break;
					}
				case "removesecurity":
					{
						RemoveSecurity();
						break;
					}
				default:
					{
						InvalidAction();
						break;
					}
			}

			base.Start();
			
			return;
		}

		void GetFileInfo()
		{
			InstallUtility.ValidateParameter(VarOut, "varout", LineNumber);
			InstallUtility.ValidateParameter(Prop, "prop", LineNumber);
			// Exists skips ValidateFile because a missing file is a valid answer here ("0"). Size
			// and Version need the file to be present first. Each read of Prop parses the
			// parameter again and throws for an unknown name.
			if (Prop != FileProperty.Exists)
			{
				InstallUtility.ValidateFile(Filepath, LineNumber);
			}
			switch (Prop)
			{
				case FileProperty.Exists:
					{
						if (File.Exists(Filepath))
						{
							SetVarOut("1");
						}
						else
						{
							SetVarOut("0");
						}
						break;
					}
				case FileProperty.Size:
					{
						FileInfo fileInfo = new FileInfo(Filepath);
						SetVarOut(fileInfo.Length);
						break;
					}
				case FileProperty.Version:
					{
						// FileVersion comes from the file's version resource and can be null for a
						// file that has none.
						FileVersionInfo fileInfo = FileVersionInfo.GetVersionInfo(Filepath);
						SetVarOut(fileInfo.FileVersion);
						break;
					}
				default:
					{
						throw new Exception(ErrorString("Unknown property"));
					}
			}
			
			return;
		}

		void ClearSecurity()
		{
			string sourcePath = string.Empty;
			string file = string.Empty;
			string[] files = new string[0];
			sourcePath = Path.Combine(Source, Filename);
			file = Path.GetFileName(sourcePath);
			if(sourcePath.LastIndexOf(file) != -1)
			{
				sourcePath = sourcePath.Substring(0, sourcePath.LastIndexOf(file));
			}
			// No match gives an empty array, and the step does nothing. A folder that does not
			// exist makes GetFiles throw outside the per-file try, whatever ContinueOnError says.
			files = Directory.GetFiles(sourcePath, file);
			foreach(string filepath in files)
			{
				try
				{
					// The undo that restores the file's present security is registered before the
					// ACL is touched. Commit is reached only if ClearFileSecurity returned without
					// throwing.
					RollbackInstance rollback = Context.Rollback.FileOps.RestoreFileSecurityOnRollback(filepath);
					FileUtility.ClearFileSecurity(filepath);
					rollback.Commit();
				}
				catch(Exception ex)
				{
					string errorMessage = ErrorString("Error clearing security on " + filepath);
					// With ContinueOnError the failure is logged and the loop moves on to the next
					// matching file. Otherwise the wrapped exception ends the step, and the
					// remaining files are left unchanged.
					if(ContinueOnError)
					{
						LogAndNotify(errorMessage, ex);
					}
					else
					{
						throw new Exception(errorMessage, ex);
					}
				}
			}

			return;
		}

		/// <summary>
		/// Uses the same folder-and-pattern split and per-file error handling as ClearSecurity.
		/// Each matching file gets one rule built from the account, rights and access type
		/// parameters.
		/// </summary>
		void AddSecurity()
		{
			string sourcePath = string.Empty;
			string file = string.Empty;
			string[] files = new string[0];
			sourcePath = Path.Combine(Source, Filename);
			file = Path.GetFileName(sourcePath);
			if (sourcePath.LastIndexOf(file) != -1)
			{
				sourcePath = sourcePath.Substring(0, sourcePath.LastIndexOf(file));
			}
			files = Directory.GetFiles(sourcePath, file);
			foreach (string filepath in files)
			{
				try
				{
					RollbackInstance rollback = Context.Rollback.FileOps.RestoreFileSecurityOnRollback(filepath);
					FileUtility.AddFileSecurity(filepath,
									Account,
									FileSystemRights,
									AccessControlType);
					rollback.Commit();
				}
				catch (Exception ex)
				{
					string errorMessage = ErrorString("Error adding security on " + filepath);
					if (ContinueOnError)
					{
						LogAndNotify(errorMessage, ex);
					}
					else
					{
						throw new Exception(errorMessage, ex);
					}
				}
			}
			return;
		}

		void RemoveSecurity()
		{
			string sourcePath = string.Empty;
			string file = string.Empty;
			string[] files = new string[0];
			sourcePath = Path.Combine(Source, Filename);
			file = Path.GetFileName(sourcePath);
			if (sourcePath.LastIndexOf(file) != -1)
			{
				sourcePath = sourcePath.Substring(0, sourcePath.LastIndexOf(file));
			}
			files = Directory.GetFiles(sourcePath, file);
			foreach (string filepath in files)
			{
				try
				{
					// The undo adds back the very rule that is about to be removed, with the same
					// account, rights and access type.
					RollbackInstance rollback = Context.Rollback.FileOps.AddFileSecurityOnRollback(filepath, Account, FileSystemRights, AccessControlType);
					FileUtility.RemoveFileSecurity(filepath,
									Account,
									FileSystemRights,
									AccessControlType);
					rollback.Commit();
				}
				catch (Exception ex)
				{
					string errorMessage = ErrorString("Error removing security on " + filepath);
					if (ContinueOnError)
					{
						LogAndNotify(errorMessage, ex);
					}
					else
					{
						throw new Exception(errorMessage, ex);
					}
				}
			}
			return;
		}

		void DeleteFile()
		{
			string sourcePath = string.Empty;
			string file = string.Empty;
			string[] files = new string[0];
			sourcePath = Path.Combine(Source, Filename);
			file = Path.GetFileName(sourcePath);
			if (sourcePath.LastIndexOf(file) != -1)
			{
				sourcePath = sourcePath.Substring(0, sourcePath.LastIndexOf(file));
			}
			// The folder part is empty when the combined path is a bare name. For example, Source
			// "" and Filename "log.txt" give "log.txt" with nothing before it, so such patterns
			// are searched in the user's temp folder.
			if (string.IsNullOrEmpty(sourcePath))
			{
				sourcePath = Path.GetTempPath();
			}
			files = Directory.GetFiles(sourcePath, file);
			foreach (string filepath in files)
			{
				try
				{
					if (File.Exists(filepath))
					{
						RollbackInstance rollback = Context.Rollback.FileOps.RestoreFileOnRollback(filepath);
						// Resetting attributes clears a read-only flag that would make File.Delete
						// fail. The restore undo is registered before this, so the deleted file
						// can be brought back.
						File.SetAttributes(filepath, FileAttributes.Normal);
						File.Delete(filepath);
						rollback.Commit();
					}
				}
				catch (Exception ex)
				{
					string errorMessage = ErrorString("Error deleting " + filepath);
					if (ContinueOnError)
					{
						LogAndNotify(errorMessage, ex);
					}
					else
					{
						throw new Exception(errorMessage, ex);
					}
				}
			}
			return;
		}

		void CopyFile()
		{
			string sourcePath = string.Empty;
			string file = string.Empty;
			string[] files = new string[0];
			InstallUtility.ValidateParameter(Destination, "Destination", LineNumber);
			// A missing destination folder is created with its own undo that removes it, committed
			// separately from the per-file undos below.
			if (!Directory.Exists(Destination))
			{
				RollbackInstance rollback = Context.Rollback.DirectoryOps.RemoveDirectoryOnRollback(Destination);
				Directory.CreateDirectory(Destination);
				rollback.Commit();
			}
			sourcePath = Path.Combine(Source, Filename);
			file = Path.GetFileName(sourcePath);
			if (sourcePath.LastIndexOf(file) != -1)
			{
				sourcePath = sourcePath.Substring(0, sourcePath.LastIndexOf(file));
			}
			files = Directory.GetFiles(sourcePath, file);
			foreach (string filepath in files)
			{
				try
				{
					if (File.Exists(filepath))
					{
						// Destination is treated as a folder, and each copy keeps its source file
						// name.
						string destinationPath = Path.Combine(Destination, Path.GetFileName(filepath));
						RollbackInstance rollback;
						// An existing target gets a restore undo and has its attributes reset, so
						// a read-only target can be overwritten. A new target gets an undo that
						// deletes it.
						if (File.Exists(destinationPath))
						{
							rollback = Context.Rollback.FileOps.RestoreFileOnRollback(destinationPath);
							(new FileInfo(destinationPath)).Attributes = FileAttributes.Normal;
						}
						else
						{
							rollback = Context.Rollback.FileOps.DeleteFileOnRollback(destinationPath);
						}
						File.Copy(filepath, destinationPath, true);
						rollback.Commit();
					}
				}
				catch (Exception ex)
				{
					string errorMessage = ErrorString("Error copying " + filepath);
					if (ContinueOnError)
					{
						LogAndNotify(errorMessage, ex);
					}
					else
					{
						throw new Exception(errorMessage, ex);
					}
				}
			}
			return;
		}

		void ExtractFile()
		{
			string[] sourcePath;
			string embeddedSourceDirectory = string.Empty;
			string filter;

			sourcePath = Filename.Split('/');

			if (Filename.LastIndexOf('/') != -1)
			{
				embeddedSourceDirectory = Filename.Substring(0, Filename.LastIndexOf('/'));
			}
			filter = sourcePath[sourcePath.Length - 1];

			// RELEASE is defined at the top of this file, so ValidateDebug is kept. Debug mode
			// with an existing directory at ArchivePath therefore throws instead of extracting,
			// and every other case reads the zip at ArchivePath.
			if (Context.Config.IsDebugMode && Directory.Exists(Context.Config.ArchivePath))
			{
				ValidateDebug();
			}
			else
			{
				ExtractFiles(embeddedSourceDirectory, filter, Recursive);
			}

			return;
		}

		[Conditional("RELEASE")]
		void ValidateDebug()
		{
			if (Directory.Exists(Context.Config.ArchivePath))
			{
				throw new InvalidOperationException(ErrorString("Extract functionality cannot run in debug mode with a Release build. Please use a Debug assembly or perform the operation without the debug flag."));
			}
		}

		[Conditional("DEBUG")]
		void CopyFiles(string embeddedSourceDirectory, string filter, bool recursive)
		{
			string sourcePath = Path.Combine(Context.Config.ArchivePath, embeddedSourceDirectory);
			string[] files = Directory.GetFiles(sourcePath, filter, recursive ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
			string filename = string.Empty;
			string archivedirectory = string.Empty;
			string destinationDirectory = string.Empty;
			foreach (string s in files)
			{
				archivedirectory = s.Replace(Context.Config.ArchivePath, string.Empty);
				destinationDirectory = Path.GetDirectoryName(Destination + archivedirectory);
				filename = Path.GetFileName(s);
				if (!Directory.Exists(destinationDirectory))
				{
					Directory.CreateDirectory(destinationDirectory);
				}
				File.Copy(s, Path.Combine(destinationDirectory, filename), true);
			}
		}

		void ExtractFiles(string embeddedSourceDirectory, string filter, bool recursive)
		{
			// Scans every entry, skips directory entries, and matches each file entry first on its
			// folder and then on its name against the filter.
			using (ZipFile zipFile = InstallUtility.GetZipFile(Context.Config.ArchivePath, Context.Config.ArchivePassword))
			{
				// Each file goes straight into destinationPath, without its archive folders.
				zipFile.FlattenFoldersOnExtract = true;
				foreach (ZipEntry entry in zipFile.Entries)
				{
					if (!entry.IsDirectory)
					{
						string[] filenameArray = entry.FileName.Split('/');
						string archiveFileDirectory = string.Empty;

						if (entry.FileName.LastIndexOf('/') != -1)
						{
							archiveFileDirectory = entry.FileName.Substring(0, entry.FileName.LastIndexOf('/'));
						}
						// Recursive mode accepts any entry whose folder starts with the requested
						// folder, ignoring case, so an empty requested folder accepts the whole
						// archive. Otherwise the folder must equal the requested one apart from
						// case.
						if ((recursive && archiveFileDirectory.IndexOf(embeddedSourceDirectory, System.StringComparison.CurrentCultureIgnoreCase) == 0)
							|| (!recursive && archiveFileDirectory.ToLower() == embeddedSourceDirectory.ToLower()))
						{
							string filename = filenameArray[filenameArray.Length - 1];
							if (FileFilterMatch(filename, filter))
							{
								// The part of the entry's folder after the requested folder
								// becomes a subfolder under Destination. For example, requested
								// "bin" and entry "bin/sub/a.dll" leave "/sub", written with the
								// platform separator. An entry directly in "bin" leaves nothing
								// and lands in Destination itself.
								int endIndex = archiveFileDirectory.Length - embeddedSourceDirectory.Length;
								string destinationDirectory = archiveFileDirectory.Substring(embeddedSourceDirectory.Length, endIndex).Replace('/', Path.DirectorySeparatorChar);
								string destinationPath = Destination;

								if (string.IsNullOrEmpty(destinationPath))
								{
									destinationPath = Path.GetTempPath();
								}
								if (destinationDirectory.Trim() != string.Empty)
								{
									destinationPath = destinationPath + Path.DirectorySeparatorChar + destinationDirectory;
								}

								string archive_filename = Path.GetFileName(entry.FileName);
								string destinationFilepath = Path.Combine(destinationPath, archive_filename);
								// One composite rollback collects the undo for a folder that does
								// not exist yet and the undo for the file (restore if it exists,
								// delete if new). It is committed once the entry has been
								// extracted.
								RollbackInstance rollback = new RollbackInstance();

								if (!Directory.Exists(Path.GetDirectoryName(destinationFilepath)))
								{
									rollback.Add(Context.Rollback.DirectoryOps.DeleteDirectoryOnRollback(Path.GetDirectoryName(destinationFilepath)));
								}
								if (File.Exists(destinationFilepath))
								{
									rollback.Add(Context.Rollback.FileOps.RestoreFileOnRollback(destinationFilepath));
								}
								else
								{
									rollback.Add(Context.Rollback.FileOps.DeleteFileOnRollback(destinationFilepath));
								}
								// The entry is selected by its file name within its archive
								// folder. Because folders are flattened, it is written straight
								// into destinationPath, replacing any existing file without
								// prompting.
								zipFile.ExtractSelectedEntries(archive_filename, Path.GetDirectoryName(entry.FileName), destinationPath, ExtractExistingFileAction.OverwriteSilently);
								rollback.Commit();
							}
						}
					}
				}
			}
			return;
		}

		/// <summary>
		/// Matches ignoring case, and recognizes only a whole name, "*", "*.*", "*.ext" and
		/// "name.*". Partial wildcards such as "a*.txt" never match.
		/// </summary>
		bool FileFilterMatch(string filename, string filter)
		{
			filename = filename.ToLower();
			filter = filter.ToLower();

			if (filename == filter)
			{
				return true;
			}

			string[] filterArray = filter.Split('.');

			switch (filterArray.Length)
			{
				// After the equality test above, a dotless filter other than "*" cannot match,
				// because equal single parts would have meant equal names.
				case 1:
					if (filterArray[0] == "*") //"*"
					{
						return true;
					}

					string[] filenameArray = filename.Split('.');
					if (filterArray.Length != filenameArray.Length) // "*.*" will never reach this case
					{
						return false;
					}

					if (filterArray[0] == filenameArray[0])
					{
						return true;
					}
					return false;
				case 2:
					if (filterArray[0] == "*" && filterArray[1] == "*") //"*.*"
					{
						return true;
					}

					string[] filenameArray2 = filename.Split('.');
					if (filterArray.Length != filenameArray2.Length) // "*.*" will never reach this case
					{
						return false;
					}

					// Both wildcard forms need the name to contain exactly one dot. For example,
					// "*.txt" matches "notes.txt" but not "notes.old.txt", which splits into three
					// parts.
					if ((filterArray[0] == "*") && (filterArray[1] == filenameArray2[1])) //"*.txt"
					{
						return true;
					}

					if ((filterArray[1] == "*") && (filterArray[0] == filenameArray2[0])) //"temp.*"
					{
						return true;
					}

					return false;
				// A filter with two or more dots, such as "a.b.txt", matches only an identical
				// name, through the earlier equality test.
				default:
					//Filter can contain one "dot" only
					return false;
			}
		}

		/// <summary>
		/// Adds a file to the archive instead of extracting one. Source must name an existing file,
		/// the archive at ArchivePath is opened with the configured password, and the change
		/// reaches the zip when Save runs.
		/// </summary>
		void AddFile()
		{
			InstallUtility.ValidateParameter(Source, "Source", LineNumber);
			InstallUtility.ValidateFile(Source, LineNumber);
			using (ZipFile zipFile = InstallUtility.GetZipFile(Context.Config.ArchivePath, Context.Config.ArchivePassword))
			{
				// An empty Destination adds the file under its own folder path.
				if (Destination == string.Empty)
				{
					zipFile.AddFile(Source);
				}
				else
				{
					// Here Destination names the folder inside the archive that receives the file.
					zipFile.AddFile(Source, Destination);
				}
				zipFile.Save();
			}
			return;
		}

		void RenameFile()
		{
			string sourceFilepath;
			string destinationPath;
			string destinationFilepath;
			RollbackInstance instance;

			InstallUtility.ValidateParameter(Filename, "filename", LineNumber);
			InstallUtility.ValidateParameter(NewName, "newname", LineNumber);
			sourceFilepath = Path.Combine(Source, Filename);
			destinationPath = Destination;

			// Without a Destination the file is renamed in place inside Source; with one, it is
			// moved there under NewName.
			if (string.IsNullOrEmpty(destinationPath))
			{
				destinationPath = Source;
			}

			destinationFilepath = Path.Combine(destinationPath, NewName);
			if (!File.Exists(sourceFilepath))
			{
				throw new Exception(ErrorString(string.Format("Can't rename {0}.  It doesn't exist", sourceFilepath)));
			}

			// The undo that renames the file back is registered first. File.Move fails if a file
			// already exists at the new path, so Commit follows only a successful move.
			instance = Context.Rollback.FileOps.RenameFileOnRollback(destinationFilepath, sourceFilepath);
			File.Move(sourceFilepath, destinationFilepath);
			instance.Commit();
		}

		string Account
		{
			get { return GetParam("account"); }
		}

		AccessControlType AccessControlType
		{
			get { return FileUtility.ParseAccessControlType(GetParam("accessControlType")); }
		}

		string Destination
		{
			get { return GetParam("destination"); }
		}

		string Filename
		{
			// Backslashes become '/', so ExtractFile can split archive paths on '/' alone. The
			// file-system steps pass the same text through Path.Combine and Directory.GetFiles,
			// which accept either separator.
			get { return GetParam("filename").Replace(@"\", "/"); }
		}

		string Filepath
		{
			get
			{
				string path = string.Empty;
				path = Path.Combine(Source, Filename);
				return path;
			}
		}

		FileSystemRights FileSystemRights
		{
			get { return FileUtility.ParseFileSystemRights(GetParam("fileSystemRights")); }
		}

		string NewName
		{
			get { return GetParam("newName"); }
		}

		/// <summary>
		/// Names are compared case-sensitively, so "Size" is rejected, and any unknown name throws.
		/// </summary>
		FileProperty Prop
		{
			get
			{
				switch (GetParam("prop"))
				{
					case "exists":
						{
							return FileProperty.Exists;
						}
					case "size":
						{
							return FileProperty.Size;
						}
					case "version":
						{
							return FileProperty.Version;
						}
				}
				throw new InvalidOperationException(ErrorString("Invalid property"));
			}
		}

		bool Recursive
		{
			get { return InstallUtility.ParseBoolean(GetParam("recursive")); }
		}

		string Source
		{
			get { return GetParam("source"); }
		}

		string Type
		{
			get { return GetParam("type"); }
		}
	}
}
