/*
 * Builds detached <directory> XML elements, each describing one directory operation through its
 * action attribute plus the attributes that operation needs. Each method is independent and shares
 * no state. It only assembles the element: nothing here touches the file system or checks that
 * paths, accounts or rights exist.
 */
using System.Xml.Linq;
using System.Security.AccessControl;
using System.Security.Principal;

namespace Fendelor.InstallManager.InstallTool.ElementFactories
{
    public static class DirectoryElementFactory
    {
        /// <summary>
        /// The rights and access-control type are copied as given, so their text must already be in
        /// the form the reader of this element expects. A null argument makes the XAttribute
        /// constructor throw.
        /// </summary>
        public static XElement AddSecurity(string account, string dirname, string rightsString, string accessControlType)
        {
            return new XElement("directory",
                new XAttribute("action", "addsecurity"),
                new XAttribute("dirname", dirname),
                new XAttribute("account", account),
                new XAttribute("filesystemrights", rightsString),
                new XAttribute("accesscontroltype", accessControlType));
        }

        public static XElement ClearSecurity(string dirname)
        {
            return new XElement("directory",
                new XAttribute("action", "clearsecurity"),
                new XAttribute("dirname", dirname));
        }

        public static XElement CopyDirectory(string dirname, string destination)
        {
            return new XElement("directory",
                new XAttribute("action", "copy"),
                new XAttribute("dirname", dirname),
                new XAttribute("destination", destination));
        }

        public static XElement DeleteDirectory(string dirname)
        {
            return new XElement("directory",
                new XAttribute("action", "delete"),
                new XAttribute("dirname", dirname));
        }

        internal static XElement CreateDirectory(string dirname)
        {
            return new XElement("directory",
                new XAttribute("action", "create"),
                new XAttribute("dirname", dirname));
        }

        internal static XElement RenameDirectory(string currentName, string newName)
        {
            return new XElement("directory",
                new XAttribute("action", "rename"),
                new XAttribute("dirname", currentName),
                new XAttribute("newname", newName));
        }

        /// <summary>
        /// Takes dirname first and account second, the reverse of AddSecurity, though both write
        /// the same attributes in the same order.
        /// </summary>
        internal static XElement RemoveDirectorySecurity(string dirname, string account, string rightsString, string accessControlString)
        {
            return new XElement("directory",
                new XAttribute("action", "removesecurity"),
                new XAttribute("dirname", dirname),
                new XAttribute("account", account),
                new XAttribute("filesystemrights", rightsString),
                new XAttribute("accesscontroltype", accessControlString));
        }
    }
}
