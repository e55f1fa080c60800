using System.Configuration;

namespace Fendelor.Caching
{
    /// <summary>
    /// This class defines the ConfigurationHanderSection additions installed in the web.config
    /// </summary>
    public sealed class CacheConfigurationSection : ConfigurationSection
    {
        /// <summary>
        /// The default provider - this is the name searched for in the web.config
        /// </summary>
        [ConfigurationProperty("defaultProvider", IsRequired = true)]
        public string Provider { get { return (string)this["defaultProvider"]; } set { this["defaultProvider"] = value; } }
    }
}
