/*
 * Creates the resource provider from the type name in the fendelorConfiguration/resources section,
 * which is read once, in the static field initializer.
 */
using System;
using System.Configuration;
using System.Reflection;

using Fendelor.Logging;
using Fendelor.Reflection;

namespace Fendelor.ResourceConfiguration
{
	/// <summary>
	/// Summary description for ResourceProviderFactory.
	/// </summary>
	public sealed class ResourceProviderFactory
	{
		private static ResourceConfigurationSection sectionHandler =
			(ResourceConfigurationSection)ConfigurationManager.GetSection("fendelorConfiguration/resources");

		private ResourceProviderFactory()
		{
		}

		/// <summary>
		/// Returns the defined IResourceProvider or null if no provider
		/// is defined.
		/// </summary>
		/// <returns></returns>
		public static IResourceProvider GetResourceProvider()
		{
			IResourceProvider provider = null;

			try
			{
				// An empty provider name is thrown here and caught below, so the caller gets null.
				if (sectionHandler.Provider.Length == 0)
				{
					throw new Exception("Resource view not defined in fendelorConfiguration/resources section of web.config.");
				}

				// An object that isn't an IResourceProvider also yields null through the as cast.
				provider = TypeManager.CreateInstance(sectionHandler.Provider) as IResourceProvider;
			}
			catch (Exception e)
			{
				// Any failure, including a missing section, is logged and not rethrown.
				Logger.Log(LogLevel.Error, e, MethodBase.GetCurrentMethod());
			}

			return provider;
		}
	}
}
