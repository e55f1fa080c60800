using System.IO;
using System.Security.AccessControl;
using System.Xml.Linq;

namespace Fendelor.InstallManager.InstallTool.ElementFactories
{
    public class FileElementFactory
    {
        public static XElement AddSecurity(string account, string source, string filename, string rightsString, string accessControlType)
        {
            return new XElement("file",
                new XAttribute("action", "addsecurity"), 
                new XAttribute("source", source),
                new XAttribute("filename", filename),
                new XAttribute("account", account),
                new XAttribute("filesystemrights", rightsString),
                new XAttribute("accesscontroltype", accessControlType));
        }

        /// <summary>
        /// The enum is written by name, so AccessControlType.Deny gives accesscontroltype="Deny".
        /// For a root path such as C:\, GetDirectoryName returns null, and the XAttribute
        /// constructor rejects a null value.
        /// </summary>
        public static XElement AddSecurity(string account, string filepath, string rightsString, AccessControlType act)
        {
            string source = Path.GetDirectoryName(filepath);
            string filename = Path.GetFileName(filepath);
            return AddSecurity(account, source, filename, rightsString, act.ToString());
        }

        public static XElement ClearSecurity(string source, string filename)
        {
            return new XElement("file",
                new XAttribute("action", "clearsecurity"),
                new XAttribute("source", source),
                new XAttribute("filename", filename));
        }

        public static XElement ClearSecurity(string filepath)
        {
            string source = Path.GetDirectoryName(filepath);
            string filename = Path.GetFileName(filepath);
            
            return ClearSecurity(source, filename);
        }

        public static XElement Copy(string source, string destination, string filename)
        {
            return new XElement("file",
                new XAttribute("action", "copy"),
                new XAttribute("source", source),
                new XAttribute("destination", destination),
                new XAttribute("filename", filename));
        }

        /// <summary>
        /// Only the source is split. For example, Copy(@"C:\pkg\app.dll", @"D:\bin") gives source
        /// C:\pkg, filename app.dll and destination D:\bin, so the file keeps its name.
        /// </summary>
        public static XElement Copy(string sourceFilepath, string destinationDirectory)
        {
            string source = Path.GetDirectoryName(sourceFilepath);
            string destination = destinationDirectory;
            string filename = Path.GetFileName(sourceFilepath);

            return Copy(source, destination, filename);
        }

        public static XElement Delete(string source, string filename)
        {
            return new XElement("file",
                new XAttribute("action", "delete"),
                new XAttribute("source", source),
                new XAttribute("filename", filename));
        }

        /// <summary>
        /// A bare name such as app.dll yields an empty source rather than a directory.
        /// </summary>
        public static XElement Delete(string destinationFilepath)
        {
            string source = Path.GetDirectoryName(destinationFilepath);
            string filename = Path.GetFileName(destinationFilepath);

            return Delete(source, filename);
        }

        public static XElement Rename(string source, string destination, string filename, string newname)
        {
            return new XElement("file",
                new XAttribute("action", "rename"),
                new XAttribute("source", source),
                new XAttribute("destination", destination),
                new XAttribute("filename", filename),
                new XAttribute("newname", newname));
        }

        /// <summary>
        /// Both paths are split, so one element can move and rename at once: C:\a\x.txt to
        /// D:\b\y.txt gives source C:\a, destination D:\b, filename x.txt and newname y.txt.
        /// </summary>
        public static XElement Rename(string fromFilepath, string toFilepath)
        {
            string source = Path.GetDirectoryName(fromFilepath);
            string destination = Path.GetDirectoryName(toFilepath);
            string filename = Path.GetFileName(fromFilepath);
            string newname = Path.GetFileName(toFilepath);

            return Rename(source, destination, filename, newname);
        }
    }
}
