using System.Configuration;

namespace Fendelor.Configuration
{
    /// <summary>
    /// This class defines the ConfigurationHanderSection additions installed in the web.config
    /// </summary>
    public sealed class UserConfigurationConfigurationSection : ConfigurationSection
    {
        /// <summary>
        /// The default provider - this is the name searched for in the web.config
        /// </summary>
        [ConfigurationProperty("defaultProvider", IsRequired = true)]
        public string Provider { get { return (string)this["defaultProvider"]; } set { this["defaultProvider"] = value; } }

        /// <summary>
        /// Type name of the IParent implementation that UserConfigurationManager clones for every
        /// lookup. Being required, it makes the section fail to load when the attribute is absent.
        /// </summary>
        [ConfigurationProperty("defaultParentProvider", IsRequired = true)]
        public string ParentProvider { get { return (string)this["defaultParentProvider"]; } set { this["defaultParentProvider"] = value; } }
    }
}
