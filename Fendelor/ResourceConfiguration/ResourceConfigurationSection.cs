/*
 * Configuration section with the required defaultProvider attribute, which holds the type name
 * that the resource provider is created from.
 */
using System.Configuration;

namespace Fendelor.ResourceConfiguration
{
	/// <summary>
	/// Summary description for ResourceConfigurationSection.
	/// </summary>
	public sealed class ResourceConfigurationSection : ConfigurationSection
	{
		[ConfigurationProperty("defaultProvider", IsRequired = true)]
		public string Provider
		{
			get
			{
				return (string) this["defaultProvider"];
			}
			set
			{
				this["defaultProvider"] = value;
			}
		}
	}
}
