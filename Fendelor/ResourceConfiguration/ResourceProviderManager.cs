/*
 * Creates the resource provider once, in its static constructor, and hands that instance, or null
 * if creation failed, to every caller.
 */
namespace Fendelor.ResourceConfiguration
{
	/// <summary>
	/// Summary description for ResourceProviderLoader.
	/// </summary>
	public class ResourceProviderManager
	{
		static private IResourceProvider _provider;

		static ResourceProviderManager()
		{
			_provider = ResourceProviderFactory.GetResourceProvider();
		}

		internal static IResourceProvider ResourceProvider
		{
			get { return _provider; }
		}
	}
}
