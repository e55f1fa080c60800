/*
 * Runs one directory step of an install script: create, delete, copy, rename, extract from the
 * install archive, grant, revoke or clear access rules, or produce a temp path. The constructor
 * parses the command's XML, and Start dispatches on the lowercased action before calling the base
 * Start. Each action reads its settings through properties that call GetParam on every access,
 * then validates them. Every filesystem change is wrapped the same way: a rollback record is
 * registered first and committed only after the change returns. Recursive walks decide per
 * subdirectory whether to log a failure and continue, or to rethrow it wrapped, according to
 * ContinueOnError.
 */
using System;
using System.IO;
using System.Security.AccessControl;
using Fendelor.InstallManager.InstallTool.Utility;
using Ionic.Zip;
using Fendelor.InstallManager.InstallTool.Rollback;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    /// <summary>
    /// Holds no fields of its own, so all settings come from the parsed parameters.
    /// </summary>
    public class DirectoryCommand : ScriptCommandBase
    {
        public DirectoryCommand(string xml, InstallToolContext context) : base(context)
        {
            _installtype = eInstallType.Directory;
            ParseXML(xml);
        }

        public override void Start()
        {
            // The action is lowercased, so a script may write it in any case; for example, CreATE
            // runs CreateDirectory.
            switch (Action.ToLower())
            {
                case "addsecurity":
                    AddSecurity();
                    break;

                case "copy":
                    CopyDirectory();
                    break;

                case "clearsecurity":
                    ClearSecurity();
                    break;

                case "create":
                    CreateDirectory();
                    break;

                case "delete":
                    DeleteDirectory();
                    break;

                case "extract":
                    ExtractDirectories();
                    break;

                case "gettemp":
                    GetTempDirectory();
                    break;

                case "rename":
                    RenameDirectory();
                    break;

                case "removesecurity":
                    RemoveSecurity();
                    break;

                default:
                    InvalidAction();
                    break;
            }

            // Runs after every branch, including the invalid-action branch, but is skipped when an
            // action throws.
            base.Start();
        }

        private void ClearSecurity()
        {
            InstallUtility.ValidateParameter(Dirname, "dirname", LineNumber);
            InstallUtility.ValidateDirectory(Dirname, LineNumber);

            if (Recursive)
            {
                ClearSecurityRecursive(Dirname);

            }
            else
            {
                // The record is registered before the change and committed only after
                // ClearDirectorySecurity returns, so an exception leaves it uncommitted.
                RollbackInstance directory_ri = Context.Rollback.DirectoryOps.RestoreDirectorySecurityOnRollback(Dirname);
                FileUtility.ClearDirectorySecurity(Dirname);
                directory_ri.Commit();
            }
        }

        /// <summary>
        /// Errors on dirname itself propagate unwrapped, and only failures inside subdirectories go
        /// through ContinueOnError. Without ContinueOnError, each level wraps the inner exception
        /// again, so a failure three levels below Dirname arrives wrapped three times.
        /// </summary>
        private void ClearSecurityRecursive(string dirname)
        {
            //put a rollback on the parent directory for each directory we would clear security on
            if (Directory.Exists(dirname))
            {
                // The record is taken on dirname itself, just before its own security changes.
                RollbackInstance directory_ri = Context.Rollback.DirectoryOps.RestoreDirectorySecurityOnRollback(dirname);
                FileUtility.ClearDirectorySecurity(dirname);
                directory_ri.Commit();
            }

            // GetDirectories lists only immediate children and throws for a missing path, which
            // the calling loop then handles like any other failure.
            string[] dirs = Directory.GetDirectories(dirname);
            foreach (string dir in dirs)
            {
                try
                {
                    ClearSecurityRecursive(dir);
                }
                catch (Exception ex)
                {
                    string message = ErrorString("Cannot clear security on directory " + dir);
                    if (ContinueOnError)
                    {
                        LogAndNotify(message, ex);
                    }
                    else
                    {
                        throw new Exception(message, ex);
                    }
                }
            }
        }

        private void CreateDirectory()
        {
            InstallUtility.ValidateParameter(Dirname, "dirName", LineNumber);

            //only try to attempt to create the directory if it doesn't already exist.
            //note that this will still silently fail if this directory already exists
            if (!Directory.Exists(Dirname))
            {
                // Directory.CreateDirectory also creates any missing parents, but only Dirname is
                // recorded for removal.
                RollbackInstance directory_ri = Context.Rollback.DirectoryOps.RemoveDirectoryOnRollback(Dirname);
                Directory.CreateDirectory(Dirname);
                directory_ri.Commit();
            }
        }

        private void ExtractDirectories()
        {
            // Extract folder
            using (ZipFile zip = InstallUtility.GetZipFile(Context.Config.ArchivePath, Context.Config.ArchivePassword))
            {
                // Each file goes straight into its target folder, without its archive folders.
                zip.FlattenFoldersOnExtract = true;
                foreach (ZipEntry e in zip)
                {
                    // Three independent tests decide extraction: folders match by prefix when
                    // Recursive and only exactly otherwise, while files match by prefix whatever
                    // Recursive says. StartsWith here is case-sensitive, so app/Bin does not match
                    // app/bin.
                    bool extract = false;

                    string archiveDir = Dirname.Replace('/', Path.DirectorySeparatorChar);
                    string entryPath = e.FileName.Replace('/', Path.DirectorySeparatorChar);
                    // Replace removes every occurrence of archiveDir, not only the leading one. On
                    // Windows with Dirname app/bin, entry app/bin/sub/x.dll gives \sub\x.dll, and
                    // folder entry app/bin/sub/ gives \sub\.
                    string strResult = entryPath.Replace(archiveDir, "");

                    // These tests compare the normalized forms, so Dirname may be written with
                    // either slash.
                    if (e.IsDirectory && Recursive && entryPath.StartsWith(archiveDir))
                    {
                        extract = true;
                    }

                    // Folder entries in the archive end with a slash, so here Dirname app/bin/
                    // matches entry app/bin/ while app/bin matches nothing. In the matching case
                    // strResult is empty, and the folder created is Destination itself.
                    if (e.IsDirectory && !Recursive && entryPath == archiveDir)
                    {
                        extract = true;
                    }

                    if (!e.IsDirectory && entryPath.StartsWith(archiveDir))
                    {
                        extract = true;
                    }

                    if (extract)
                    {
                        entryPath = entryPath.Replace(archiveDir, "");
                        if (e.IsDirectory)
                        {
                            // A bare separator is left when the entry is the Dirname folder itself,
                            // and that root folder is not recreated under Destination.
                            if (strResult != Path.DirectorySeparatorChar.ToString())
                            {
                                //Create the folder if not exist.
                                string strPath = string.Format("{0}{1}", Destination, strResult);
                                // The path is joined by plain concatenation: Destination C:\out
                                // plus \sub\ gives C:\out\sub\.
                                if (!Directory.Exists(strPath))
                                {
                                    // Only a folder this step creates gets a removal record, and
                                    // existing folders are left unrecorded.
                                    RollbackInstance z_ri = Context.Rollback.DirectoryOps.RemoveDirectoryOnRollback(strPath);
                                    Directory.CreateDirectory(strPath);
                                    z_ri.Commit();
                                }
                            }
                        }
                        else
                        {
                            //Extract specific file to selected path.
                            string[] file = strResult.Split(new char[] { Path.DirectorySeparatorChar });
                            // Removes the last segment to leave the folder part, so \sub\x.dll
                            // becomes \sub\.
                            strResult = strResult.Replace(file[file.Length - 1], "");

                            string filename = e.FileName;
                            // With Destination C:\out this gives C:\out\sub\x.dll, the same
                            // location that ExtractSelectedEntries writes to below.
                            string target = Path.Combine(string.Format("{0}{1}", Destination, strResult), Path.GetFileName(filename));
                            RollbackInstance f_ri;
                            // The rollback records are taken on the extracted location under
                            // Destination.
                            if (File.Exists(target))
                            {
                                // An existing file is restored on rollback and a new one is
                                // deleted, and either record is committed only after extraction
                                // succeeds.
                                f_ri = Context.Rollback.FileOps.RestoreFileOnRollback(target);
                            }
                            else
                            {
                                f_ri = Context.Rollback.FileOps.DeleteFileOnRollback(target);
                            }

                            // Selects entries by the file name within the entry's archive folder
                            // and writes them into the computed folder. Because folders are
                            // flattened, the file lands directly there, overwriting any existing
                            // copy without prompting.
                            zip.ExtractSelectedEntries(System.IO.Path.GetFileName(filename), System.IO.Path.GetDirectoryName(filename), string.Format("{0}{1}", Destination, strResult), ExtractExistingFileAction.OverwriteSilently);

                            f_ri.Commit();
                        }
                    }
                }
            }
        }

        private void AddSecurity()
        {
            InstallUtility.ValidateParameter(Dirname, "dirname",LineNumber);
            InstallUtility.ValidateDirectory(Dirname, LineNumber);

            if (Recursive)
            {
                AddSecurityRecursive(Dirname);
            }
            else
            {
                // AddSecurity uses a snapshot-restore record, unlike RemoveSecurity, whose
                // rollback re-grants the same rule.
                RollbackInstance directory_ri = Context.Rollback.DirectoryOps.RestoreDirectorySecurityOnRollback(Dirname);
                FileUtility.AddDirectorySecurity(Dirname,Account,FileSystemRights,AccessControlType);
                directory_ri.Commit();
            }
        }

        /// <summary>
        /// Mirrors ClearSecurityRecursive: failures on the root propagate, and subdirectory
        /// failures follow ContinueOnError with one wrap per level.
        /// </summary>
        private void AddSecurityRecursive(string dirname)
        {
            if (Directory.Exists(dirname))
            {
                RollbackInstance directory_ri = Context.Rollback.DirectoryOps.RestoreDirectorySecurityOnRollback(dirname);
                FileUtility.AddDirectorySecurity(dirname, Account, FileSystemRights, AccessControlType);
                directory_ri.Commit();
            }

            //traverse subdirectories
            string[] dirs = Directory.GetDirectories(dirname);
            foreach (string dir in dirs)
            {
                try
                {
                    AddSecurityRecursive(dir);
                }
                catch (Exception ex)
                {
                    string message = ErrorString("Cannot grant permissions on directory " + dir);
                    if (ContinueOnError)
                    {
                        LogAndNotify(message, ex);
                    }
                    else
                    {
                        throw new Exception(message, ex);
                    }
                }
            }
        }

        private void RemoveSecurity()
        {
            InstallUtility.ValidateParameter(Dirname, "dirname", LineNumber);
            InstallUtility.ValidateDirectory(Dirname, LineNumber);

            if (Recursive)
            {
                RemoveSecurityRecursive(Dirname);
            }
            else
            {
                // The rollback is the inverse grant, with the same account, rights and control
                // type as the rule being removed.
                RollbackInstance directory_ri = Context.Rollback.DirectoryOps.AddDirectorySecurityOnRollback(Dirname, Account, FileSystemRights, AccessControlType);
                FileUtility.RemoveDirectorySecurity(Dirname, Account, FileSystemRights, AccessControlType);
                directory_ri.Commit();
            }
        }

        private void RemoveSecurityRecursive(string dirname)
        {
            if (Directory.Exists(dirname))
            {
                RollbackInstance directory_ri = Context.Rollback.DirectoryOps.AddDirectorySecurityOnRollback(dirname, Account, FileSystemRights, AccessControlType);
                FileUtility.RemoveDirectorySecurity(dirname, Account, FileSystemRights, AccessControlType);
                directory_ri.Commit();
            }

            //traverse subdirectories
            string[] dirs = Directory.GetDirectories(dirname);
            foreach (string dir in dirs)
            {
                try
                {
                    RemoveSecurityRecursive(dir);
                }
                catch (Exception ex)
                {
                    string message = ErrorString("Error revoking permissions on directory " + dir);
                    if (ContinueOnError)
                    {
                        LogAndNotify(message, ex);
                    }
                    else
                    {
                        throw new Exception(message, ex);
                    }
                }
            }
        }

        private void DeleteDirectory()
        {
            InstallUtility.ValidateParameter(Dirname, "dirname",LineNumber);

            // A directory that does not exist is skipped without error.
            if (Directory.Exists(Dirname))
            {
                // The record is registered before any attribute or delete change and uses the same
                // Recursive flag as the delete.
                RollbackInstance directory_ri = Context.Rollback.DirectoryOps.RestoreDirectoryStructureOnRollback(Dirname, Recursive);
                if (Recursive)
                {
                    // A recursive Directory.Delete fails on read-only files, so attributes are
                    // reset first. A non-recursive delete of a non-empty folder throws IOException
                    // instead.
                    MakeFilesWritable(Dirname);
                }
                Directory.Delete(Dirname, Recursive);
                directory_ri.Commit();
            }
        }

        /// <summary>
        /// Resets each folder and then its files to Normal, top-down, clearing read-only, hidden
        /// and system flags alike.
        /// </summary>
        private void MakeFilesWritable(string dirname)
        {
            DirectoryInfo dir = new DirectoryInfo(dirname);
            dir.Attributes = FileAttributes.Normal;
            string[] files = Directory.GetFiles(dirname);
            foreach (string file in files)
            {
                File.SetAttributes(file, FileAttributes.Normal);
            }
            string[] dirs = Directory.GetDirectories(dirname);
            foreach (string d in dirs)
            {
                MakeFilesWritable(d);
            }
        }

        private void CopyDirectory()
        {
            InstallUtility.ValidateParameter(Dirname, "dirname",LineNumber);
            InstallUtility.ValidateParameter(Destination , "destination", LineNumber);
            InstallUtility.ValidateDirectory(Dirname, LineNumber);

            // Destination may already exist, and files already in it are overwritten rather than
            // cleared first.
            CopyRecursive(Dirname, Destination);
        }

        private void CopyRecursive(string sourceDirectoryName, string destinationDirectoryName)
        {
            //create new directory if necessary
            if (!Directory.Exists(destinationDirectoryName))
            {
                // Only a folder this call creates is recorded for deletion, even though
                // CreateDirectory also makes missing parents.
                RollbackInstance directory_ri = Context.Rollback.DirectoryOps.DeleteDirectoryOnRollback(destinationDirectoryName);
                Directory.CreateDirectory(destinationDirectoryName);
                directory_ri.Commit();
            }

            //copy all files over
            string[] files = Directory.GetFiles(sourceDirectoryName);
            foreach (string file in files)
            {
                string fileName = Path.GetFileName(file);
                string dname = Path.Combine(destinationDirectoryName, fileName);
                try
                {
                    RollbackInstance file_ri;
                    // Picks a restore record for a file being replaced and a delete record for a
                    // new file, before File.Copy runs.
                    if (File.Exists(dname))
                    {
                        file_ri = Context.Rollback.FileOps.RestoreFileOnRollback(dname);
                    }
                    else
                    {
                        file_ri = Context.Rollback.FileOps.DeleteFileOnRollback(dname);
                    }

                    // Overwrite is true, so an existing target is replaced instead of raising an
                    // IOException.
                    File.Copy(file, dname, true);

                    file_ri.Commit();
                }
                catch (Exception ex)
                {
                    // Per-file failures follow ContinueOnError: log and move to the next file, or
                    // stop the copy with a wrapped exception.
                    string message = ErrorString(string.Format("Error copying {0} to {1}", file, dname));
                    if (ContinueOnError)
                    {
                        LogAndNotify(message, ex);
                    }
                    else
                    {
                        throw new Exception(message, ex);
                    }
                }
            }

            //traverse subdirectories
            string[] dirs = Directory.GetDirectories(sourceDirectoryName);
            foreach (string dir in dirs)
            {
                string dirName = Path.GetFileName(dir);
                string dname = Path.Combine(destinationDirectoryName, dirName);
                try
                {
                    CopyRecursive(dir, dname);
                }
                catch (Exception ex)
                {
                    // Subdirectory failures go to ReportError instead of the ContinueOnError
                    // branch used for files.
                    ReportError(string.Format("Error copying directory {0} to {1}", dir, dname), ex);
                }
            }
        }

        private void RenameDirectory()
        {
            InstallUtility.ValidateParameter(Dirname, "dirname", LineNumber);
            InstallUtility.ValidateParameter(NewName, "newname", LineNumber);
            InstallUtility.ValidateDirectory(Dirname, LineNumber);

            // The new name stays under Dirname's parent unless NewName is rooted, in which case
            // Path.Combine returns NewName alone.
            string newName = Path.Combine(Directory.GetParent(Dirname).ToString(), NewName);
            Directory.Move(Dirname, newName);

            // Unlike the other actions, the record is made after the move, so a failed Move
            // registers nothing. The record maps newName back to Dirname.
            RollbackInstance renameRollback = Context.Rollback.DirectoryOps.RenameDirectoryOnRollback(newName, Dirname);
            renameRollback.Commit();
        }

        private void GetTempDirectory()
        {
            InstallUtility.ValidateParameter(VarOut, "varout", LineNumber);
            // Only a path is produced and no directory is created. GetRandomFileName yields a
            // random 8.3-style name, so repeated calls give different paths.
            string tempDirectory = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            SetVarOut(tempDirectory);
        }

        private AccessControlType AccessControlType
        {
            // The value is parsed on every access, so a bad value fails at first use rather than
            // at construction.
            get { return FileUtility.ParseAccessControlType(GetParam("accesscontroltype")); }
        }

        private string Account
        {
            get { return GetParam("account"); }
        }

        private string Destination
        {
            get { return GetParam("destination"); }
        }

        private string Dirname
        {
            get { return GetParam("dirname"); }
        }

        private string FilePattern
        {
            get { return GetParam("filepattern"); }
        }

        protected FileSystemRights FileSystemRights
        {
            get
            {
                FileSystemRights ret = FileUtility.ParseFileSystemRights(GetParam("filesystemrights"));
                return ret;
            }
        }

        private string NewName
        {
            get { return GetParam("newname"); }
        }

        private bool Recursive
        {
            get
            {
                // Any value other than false, in any case, counts as true; for example, no or 0
                // both enable recursion.
                bool ret = (GetParam("recursive").ToLower() == "false") ? false : true;
                return ret;
            }
        }

        private string Type
        {
            get { return GetParam("type"); }
        }

        private string ZipFile
        {
            get { return GetParam("zipfile"); }
        }

        private string ZipPassword
        {
            get { return GetParam("zippassword"); }
        }
    }
}
