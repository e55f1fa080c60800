/*
 * Runs a script's zip element: Start checks that action, zipfile and dirname are present, then
 * either packs a folder into a new archive or extracts an archive into a folder, and calls the
 * base Start last. Each branch registers undo steps with the context's rollback before it touches
 * disk, and commits them only after the work has finished. Zip registers one step for the archive
 * file. Unzip registers either one step for a newly created folder or one step per extracted file.
 * Optional parameters left empty fall back to no password, pattern "*" and recursive.
 */
using System.IO;
using Ionic.Zip;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    /// <summary>
    /// <code>
    /// <zip action="zip|unzip" zipfile="" dirname="" [zippassword=""] [filepattern="*"] [recursive="true"] />
    /// </code>
    /// zip packs the files of dirname that match filepattern (and its subfolders unless recursive
    /// is "false") into a new zipfile, under the folder's name; unzip extracts zipfile into dirname.
    /// </summary>
    public class ZipCommand : ScriptCommandBase, IScriptCommand
    {
        public ZipCommand(string xml, InstallToolContext context)
            : base(context)
        {
            _installtype = eInstallType.Zip;
            ParseXML(xml);
        }

        public override void Start()
        {
            InstallUtility.ValidateParameter(Action, "action", LineNumber);
            InstallUtility.ValidateParameter(GetParam("zipfile"), "zipfile", LineNumber);
            InstallUtility.ValidateParameter(GetParam("dirname"), "dirname", LineNumber);

            // Lower-cased so "Zip" or "UNZIP" match; any other value goes to InvalidAction.
            switch (Action.ToLower())
            {
                case "zip":
                    Zip();
                    break;
                case "unzip":
                    Unzip();
                    break;
                default:
                    InvalidAction();
                    break;
            }

            // Reached only when the chosen action returns normally; an exception from Zip or Unzip
            // skips it.
            base.Start();
        }

        private void Zip()
        {
            InstallUtility.ValidateDirectory(Dirname, LineNumber);
            // A trailing separator is removed, e.g. C:\Data\ becomes C:\Data, before the path is
            // used as the source folder and passed to GetDirectoryName.
            string dirname = Dirname.TrimEnd(Path.DirectorySeparatorChar);
            // Chosen before the delete below, while File.Exists still shows the original state: an
            // existing archive is to be restored on rollback, a new one deleted.
            Rollback.RollbackInstance rollback = File.Exists(ZipFilename)
                ? Context.Rollback.FileOps.RestoreFileOnRollback(ZipFilename)
                : Context.Rollback.FileOps.DeleteFileOnRollback(ZipFilename);

            // DotNetZip's ZipFile(name) reads an archive that already exists, so it is removed
            // first to build the new archive from empty rather than adding to the old entries.
            if (File.Exists(ZipFilename))
            {
                File.Delete(ZipFilename);
            }
            using (ZipFile zipFile = new ZipFile(ZipFilename))
            {
                // Set before entries are added, since DotNetZip applies Password to entries added
                // after it; null (an empty zippassword) adds them unencrypted.
                zipFile.Password = ZipPassword;
                // Entries go under the folder's own name inside the archive, filtered by
                // FilePattern and descending into subfolders only when Recursive is true.
                FileUtility.AddDirectoryToArchive(zipFile, dirname, FileUtility.GetDirectoryName(dirname), FilePattern, Recursive);
                zipFile.Save();
            }
            // Only reached after Save succeeds; a failure while adding or saving throws before the
            // commit.
            rollback.Commit();
        }

        private void Unzip()
        {
            // The archive must exist, but the target folder need not.
            InstallUtility.ValidateFile(ZipFilename, LineNumber);
            Rollback.RollbackInstance rollback = new Rollback.RollbackInstance();
            // For a folder that did not exist, the single directory-delete step covers everything
            // extracted, so per-file steps are registered only when the folder already existed.
            bool newDirectory = !Directory.Exists(Dirname);
            if (newDirectory)
            {
                rollback.Add(Context.Rollback.DirectoryOps.DeleteDirectoryOnRollback(Dirname));
            }

            using (ZipFile zipFile = InstallUtility.GetZipFile(ZipFilename, ZipPassword))
            {
                foreach (ZipEntry entry in zipFile)
                {
                    // Full path of the entry in the target folder, used only to choose between
                    // restore and delete; directory entries get no step.
                    string target = Path.Combine(Dirname, entry.FileName);
                    if (!newDirectory && !entry.IsDirectory)
                    {
                        rollback.Add(File.Exists(target)
                            ? Context.Rollback.FileOps.RestoreFileOnRollback(target)
                            : Context.Rollback.FileOps.DeleteFileOnRollback(target));
                    }
                    // OverwriteSilently replaces existing files without error; their earlier state
                    // is covered by the restore step registered just above.
                    entry.Extract(Dirname, ExtractExistingFileAction.OverwriteSilently);
                }
            }
            rollback.Commit();
        }

        /// <summary>
        /// Full paths, so that rollback finds the files from whatever folder it runs in.
        /// </summary>
        private string ZipFilename
        {
            get { return Path.GetFullPath(GetParam("zipfile")); }
        }

        private string ZipPassword
        {
            // An empty zippassword becomes null, which GetZipFile and the Password property take
            // as no password.
            get { return GetParam("zippassword") == string.Empty ? null : GetParam("zippassword"); }
        }

        private string Dirname
        {
            get { return Path.GetFullPath(GetParam("dirname")); }
        }

        private string FilePattern
        {
            get { return GetParam("filepattern") == string.Empty ? "*" : GetParam("filepattern"); }
        }

        private bool Recursive
        {
            // Only "false", in any case, turns recursion off; an empty or other value keeps it on.
            get { return GetParam("recursive").ToLower() != "false"; }
        }
    }
}
