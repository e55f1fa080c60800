/*
 * Builds RollbackInstance objects that describe how to undo file, XML-attribute and ACL changes.
 * Each public method, when CanWrite is true, queues a delegate that writes a rollback element from
 * an element factory to RollbackWriter; when CanWrite is false it returns an empty instance,
 * except that RestoreFileSecurityOnRollback still reads the file's ACL. RestoreFileOnRollback also
 * copies the file right away into a numbered subdirectory of RollbackDirectory, chosen by
 * GetSavedFileLocation from the _directoryMap and _dirIndex state shared by all calls on this
 * helper, so a later rollback can copy it back.
 */
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;

using Fendelor.InstallManager.InstallTool.ElementFactories;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.Rollback
{
    /// <summary>
    /// Commands to undo file/directory related actions during rollback
    /// </summary>
    public class FileRollbackHelper : CommandRollbackHelper
    {
        #region Fields

        /// <summary>
        /// Maps each source directory to the numbered subfolder its saved files go into.
        /// </summary>
        private Dictionary<string, ulong> _directoryMap = new Dictionary<string, ulong>();
        /// <summary>
        /// Next subfolder number to hand out; it grows only when a new directory is seen.
        /// </summary>
        private ulong _dirIndex = 0;

        #endregion

        #region Construction and Initialization

        public FileRollbackHelper(RollbackManager manager)
            : base(manager)
        { }

        #endregion

        public RollbackInstance SetAttributeOnRollback(string filename, string xpath, string name, string value)
        {
            RollbackInstance instance = new RollbackInstance();

            if (CanWrite)
            {
                instance.Commands.Add(() => XmlEditElementFactory.SetAttribute(filename, xpath, name, value).WriteTo(RollbackWriter));
            }

            return instance;
        }

        public RollbackInstance DelAttributeOnRollback(string filename, string xpath, string name)
        {
            RollbackInstance instance = new RollbackInstance();

            if (CanWrite)
            {
                instance.Commands.Add(() => XmlEditElementFactory.DelAttribute(filename, xpath, name).WriteTo(RollbackWriter));
            }

            return instance;
        }

        public RollbackInstance RenameFileOnRollback(string newFilepath, string oldFilepath)
        {
            RollbackInstance instance = new RollbackInstance();

            if (CanWrite)
            {
                // The element is built with the paths in the order given, newFilepath first and
                // oldFilepath second.
                instance.Commands.Add(() => FileElementFactory.Rename(newFilepath, oldFilepath).WriteTo(RollbackWriter));
            }

            return instance;
        }

        /// <summary>
        /// When called, generates a file with the same name that can be retreived when uninstalling if this script's
        /// rollback instance gets executed.
        /// </summary>
        public RollbackInstance RestoreFileOnRollback(string filepath)
        {
            RollbackInstance instance = new RollbackInstance();

            if (CanWrite)
            {
                // Works out the saved location now, so the copy below and the delegate both use
                // the same path.
                string savedFilepath = GetSavedFileLocation(filepath);

                // Save the directory structure of the file we're copying, since we might have
                // files with the same name
                string savedFilepathDirectory = Path.GetDirectoryName(savedFilepath);
                if (!Directory.Exists(savedFilepathDirectory))
                {
                    // The numbered subfolder is created the first time a file from that source
                    // directory is saved.
                    Directory.CreateDirectory(savedFilepathDirectory);
                }

                // If the file we're going to copy is already there, remove the RO flag
                if (File.Exists(savedFilepath))
                {
                    FileInfo fileInfo = new FileInfo(savedFilepath);
                    // Overwriting a read-only file with File.Copy fails, so a copy left by an
                    // earlier save is made writable first.
                    fileInfo.IsReadOnly = false;
                }

                // The ACL restore commands are gathered before the copy is made, from the file's
                // current rules.
                instance.Add(RestoreFileSecurityOnRollback(filepath));
                // The backup is taken at once, before the caller changes the file, and overwrites
                // any earlier backup at the same path.
                File.Copy(filepath, savedFilepath, true);

                // On rollback the saved copy goes back into the original file's directory under
                // its own file name.
                instance.Commands.Add(() => FileElementFactory.Copy(savedFilepath, Path.GetDirectoryName(filepath)).WriteTo(RollbackWriter));
            }

            return instance;
        }

        public RollbackInstance RestoreFileSecurityOnRollback(string file)
        {
            RollbackInstance instance = new RollbackInstance();

            // Only explicit rules are read (inherited ones are left out), with identities resolved
            // as account names.
            AuthorizationRuleCollection acl = File.GetAccessControl(file).GetAccessRules(true, false, typeof(NTAccount));
            foreach (FileSystemAccessRule fsar in acl)
            {
                // One add-rule command is queued per explicit rule, carrying its account, rights
                // and allow/deny type.
                instance.Add(AddFileSecurityOnRollback(file, fsar.IdentityReference.Value, fsar.FileSystemRights, fsar.AccessControlType));
            }

            // A clear command is added after the add-rule commands.
            instance.Add(ClearFileSecurityOnRollback(file));
            return instance;
        }

        public RollbackInstance AddFileSecurityOnRollback(string file, string account, FileSystemRights fileSystemRights, AccessControlType accessControlType)
        {
            RollbackInstance instance = new RollbackInstance();

            if (CanWrite)
            {
                // The rights are turned into text now, e.g. a single-bit right such as Delete
                // becomes "Delete".
                string rights = FileUtility.GetFileSystemRightsString(fileSystemRights);
                instance.Commands.Add(() => FileElementFactory.AddSecurity(account, file, rights, accessControlType).WriteTo(RollbackWriter));
            }

            return instance;
        }

        /// <summary>
        /// This method will reset the access control on the given file to contain only
        /// those entries that are inherited (which are not directly applied to the object).
        /// </summary>
        /// <param name="filename">The file to clear the security from.</param>
        public RollbackInstance ClearFileSecurityOnRollback(string filename)
        {
            RollbackInstance instance = new RollbackInstance();

            if (CanWrite)
            {
                instance.Commands.Add(() => FileElementFactory.ClearSecurity(filename).WriteTo(RollbackWriter));
            }

            return instance;
        }

        /// <summary>
        /// Remove files that were created during install.
        /// </summary>
        public RollbackInstance DeleteFileOnRollback(string destinationFilepath)
        {
            RollbackInstance instance = new RollbackInstance();

            if (CanWrite)
            {
                instance.Commands.Add(() => FileElementFactory.Delete(destinationFilepath).WriteTo(RollbackWriter));
            }

            return instance;
        }

        private string GetSavedFileLocation(string filepath)
        {
            // Files are grouped by their directory, so "C:\a\x.txt" goes to
            // RollbackDirectory\0\x.txt, "C:\b\x.txt" to RollbackDirectory\1\x.txt, and
            // "C:\a\y.txt" again into folder 0.
            string key = Path.GetDirectoryName(filepath);
            ulong dirIndex = _dirIndex;
            if (_directoryMap.ContainsKey(key))
            {
                dirIndex = _directoryMap[key];
            }
            else
            {
                // A new directory takes the current counter value, and then the counter moves on.
                _directoryMap.Add(key, dirIndex);
                _dirIndex++;
            }

            string directory = Path.Combine(RollbackDirectory, dirIndex.ToString());

            return Path.Combine(directory, Path.GetFileName(filepath));
        }
    }
}
