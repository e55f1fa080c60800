/*
 * Static file-system helpers used by the install commands: decrypting a file into a reader,
 * adding, removing, checking and clearing explicit ACL rules on files and directories, turning
 * FileSystemRights values to and from text, adding a directory tree to a zip archive, and deleting
 * a directory that contains read-only files. Each method works independently on the paths it is
 * given; none shares state.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Security.Cryptography;

using Ionic.Zip;

namespace Fendelor.InstallManager.InstallTool.Utility
{
    public class FileUtility
    {
        /// <summary>
        /// This method takes a file that has been encrypted with Rijndael and decrypts it.
        /// </summary>
        /// <returns>
        /// StreamReader of the decrypted file contents
        /// </returns>
        public static StreamReader DecryptFile(string filename, string password)
        {
            // The password is turned into UTF-16 bytes (two per character), and the same byte
            // array serves as both key and IV, so its length must be one the algorithm accepts for
            // each.
            UnicodeEncoding byteConverter = new UnicodeEncoding();
            byte[] keyBytes = byteConverter.GetBytes(password);
            RijndaelManaged cspManaged = new RijndaelManaged();
            // The file stream is not closed here; disposing the returned reader closes the crypto
            // stream and the file along with it.
            FileStream fileInput = new FileStream(filename, FileMode.Open);
            CryptoStream crypt = new CryptoStream(fileInput, cspManaged.CreateDecryptor(keyBytes, keyBytes), CryptoStreamMode.Read);
            return new StreamReader(crypt);
        }

        public static void AddFileSecurity(string fileName, string account, FileSystemRights rights, AccessControlType controlType)
        {
            FileSecurity fileSecurity = File.GetAccessControl(fileName);

            // Add the FileSystemAccessRule to the security settings. 
            fileSecurity.AddAccessRule(new FileSystemAccessRule(account, rights, controlType));

            // Set the new access settings.
            File.SetAccessControl(fileName, fileSecurity);
        }

        public static void AddDirectoryToArchive(ZipFile zf, string directory, string directoryPathInArchive, string searchPattern, bool recursive)
        {
            // The folder entry is added even when no file matches the pattern.
            zf.AddDirectoryByName(directoryPathInArchive);

            foreach (string filename in Directory.GetFiles(directory, searchPattern))
            {
                zf.AddFile(filename, directoryPathInArchive);
            }

            if (recursive)
            {
                foreach (string dirname in Directory.GetDirectories(directory))
                {
                    // Archive paths are joined with a backslash, e.g. "root" plus the subfolder
                    // "bin" gives "root\bin".
                    string dirInArchivePathString = directoryPathInArchive + "\\" + GetDirectoryName(dirname);
                    AddDirectoryToArchive(zf, dirname, dirInArchivePathString, searchPattern, recursive);
                }
            }
        }

        public static string GetDirectoryName(string directoryPath)
        {
            // One trailing separator is removed first, so "C:\a\b\" gives "b" rather than an empty
            // string.
            if (directoryPath.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                directoryPath = directoryPath.Substring(0, directoryPath.Length - 1);
            }

            int backslashIndex = directoryPath.LastIndexOf(Path.DirectorySeparatorChar);
            // A path with no separator is returned as it is.
            if (backslashIndex != -1)
            {
                directoryPath = directoryPath.Substring(backslashIndex + 1, directoryPath.Length - backslashIndex - 1);
            }

            return directoryPath;
        }

        public static void RemoveFileSecurity(string fileName, string account, FileSystemRights rights, AccessControlType controlType)
        {
            // Get the file's current ACL
            FileSecurity fs = File.GetAccessControl(fileName);

            // remove the rule from the ACL
            fs.RemoveAccessRule(new FileSystemAccessRule(account, rights, controlType));

            File.SetAccessControl(fileName, fs);
        }

        public static bool AreRightsSet(string filename, string account, FileSystemRights rights, AccessControlType accessControlType)
        {
            // Only explicit rules are searched; a right granted only through inheritance returns
            // false.
            AuthorizationRuleCollection accessRules = File.GetAccessControl(filename).GetAccessRules(true, false, typeof(NTAccount));
            foreach (FileSystemAccessRule accessRule in accessRules)
            {
                // The rule must contain every requested bit, so a rule granting Modify satisfies a
                // request for Write, and the account name is compared without regard to case.
                if (accessRule.AccessControlType == accessControlType && (accessRule.FileSystemRights & rights) == rights
                    && string.Equals(accessRule.IdentityReference.Value, account, StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }

        public static string GetFileSystemRightsString(FileSystemRights fileSystemRights)
        {
            StringBuilder builder = new StringBuilder();

            Array enumValues = Enum.GetValues(typeof(FileSystemRights));
            string[] enumNames = Enum.GetNames(typeof(FileSystemRights));
            for (int i = 0; i < enumValues.Length; i++)
            {
                int mask = (int)enumValues.GetValue(i);
                // Only enum values that pass the IsPowerOfTwo check are tested, so composite names
                // such as Read are not emitted; the result lists the individual rights instead.
                if (InstallUtility.IsPowerOfTwo((ulong)mask))
                {
                    if ((fileSystemRights & (FileSystemRights)mask) == (FileSystemRights)mask)
                    {
                        builder.AppendFormat("{0},", enumNames[i]);
                    }
                }
            }
            string rightsString = builder.ToString();
            // The trailing comma from the last name is removed, so "Delete," becomes "Delete"; if
            // nothing matches, the result is empty.
            if (rightsString.EndsWith(","))
            {
                rightsString = rightsString.Substring(0, rightsString.Length - 1);
            }

            return rightsString;
        }

        public static void AddDirectorySecurity(string dirname, string account, FileSystemRights rights, AccessControlType accessControlType)
        {
            // Create a new DirectoryInfo object.
            DirectoryInfo dInfo = new DirectoryInfo(dirname);

            // Get a DirectorySecurity object that represents the current security settings.
            DirectorySecurity dSecurity = dInfo.GetAccessControl();

            // Add the FileSystemAccessRule to the security settings.
            dSecurity.AddAccessRule(new FileSystemAccessRule(account, rights, accessControlType));

            // Set the new access settings.
            dInfo.SetAccessControl(dSecurity);
        }

        public static void RemoveDirectorySecurity(string dirname, string account, FileSystemRights rights, AccessControlType accessControlType)
        {
            // Create a new DirectoryInfo object.
            DirectoryInfo dInfo = new DirectoryInfo(dirname);

            // Get a DirectorySecurity object that represents the current security settings.
            DirectorySecurity dSecurity = dInfo.GetAccessControl();

            // remove the rule for the ACL
            dSecurity.RemoveAccessRule(new FileSystemAccessRule(account, rights, accessControlType));

            // Set the new access settings.
            dInfo.SetAccessControl(dSecurity);
        }

        public static FileSystemRights ParseFileSystemRights(string parameterString)
        {
            FileSystemRights rights = 0;
            // An empty string yields no rights (0).
            if (parameterString != string.Empty)
            {
                parameterString = parameterString.ToLower();
                // Names may be separated by commas or pipes, e.g. "read, write" or "Read|Write"
                // gives Read | Write; an unknown name makes Enum.Parse throw.
                string[] rightsStrings = parameterString.Split(',', '|');

                foreach (string rightsString in rightsStrings)
                {
                    rights |= (FileSystemRights)Enum.Parse(typeof(FileSystemRights), rightsString.Trim(), true);
                }
            }

            return rights;
        }

        public static AccessControlType ParseAccessControlType(string parameter)
        {
            // Any value other than "allow" or "deny", in any case, falls back to Allow.
            switch (parameter.ToLower())
            {
                case "allow": return AccessControlType.Allow;
                case "deny": return AccessControlType.Deny;
            }

            return AccessControlType.Allow;
        }

        public static void ShredDirectory(string dirname)
        {
            if (Directory.Exists(dirname) == true)
            {
                foreach (string filename in Directory.GetFiles(dirname, "*.*", SearchOption.AllDirectories))
                {
                    FileInfo fileInfo = new FileInfo(filename);
                    // Directory.Delete fails on read-only files, so the flag is cleared on every
                    // file in the tree first.
                    fileInfo.IsReadOnly = false;
                }

                // A directory that does not exist is left alone without error.
                Directory.Delete(dirname, true);
            }
        }

        public static void ClearFileSecurity(string filename)
        {
            FileSystemSecurity fss = File.GetAccessControl(filename);
            ClearSecurity(fss);
            File.SetAccessControl(filename, fss as FileSecurity);
        }

        public static void ClearDirectorySecurity(string dirname)
        {
            FileSystemSecurity fss = Directory.GetAccessControl(dirname);
            ClearSecurity(fss);
            Directory.SetAccessControl(dirname, fss as DirectorySecurity);
        }

        private static void ClearSecurity(FileSystemSecurity fss)
        {
            // Only explicit rules are removed; inherited entries remain, and the object is written
            // back afterwards by the caller.
            AuthorizationRuleCollection acl = fss.GetAccessRules(true, false, typeof(NTAccount));
            foreach (FileSystemAccessRule fsar in acl)
            {
                fss.RemoveAccessRuleSpecific(fsar);
            }
        }           
       
     }
}
