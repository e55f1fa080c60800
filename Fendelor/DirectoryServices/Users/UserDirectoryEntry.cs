using System.Linq;

namespace Fendelor.DirectoryServices.Users
{
    /// <summary>
    /// Carries only data. Nothing here fills it, and each property may be null.
    /// </summary>
    public class UserDirectoryEntry
    {
        /// <summary>
        /// Gets or sets the display name (FullName) of the user
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the LDAP path of the object
        /// </summary>
        public string Path { get; set; }

        /// <summary>
        /// Gets or sets the domain of the user if the user object came from a domain user
        /// </summary>
        public string Domain { get; set; }
    }
}
