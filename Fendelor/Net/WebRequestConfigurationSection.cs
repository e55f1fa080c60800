/*
 * Reads the required defaultProvider attribute of a configuration section, which WebRequestFactory
 * instantiates as a type name.
 */
using System.Configuration;

namespace Fendelor.Net
{
	public sealed class WebRequestConfigurationSection : ConfigurationSection
	{
		[ConfigurationProperty("defaultProvider", IsRequired = true)]
		public string Provider
		{
			get
			{
				return (string)base["defaultProvider"];
			}
			set
			{
				base["defaultProvider"] = value;
			}
        }
	}
}
