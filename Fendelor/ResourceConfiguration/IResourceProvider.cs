/*
 * Looks up a resource string by class key and resource key.
 */
namespace Fendelor.ResourceConfiguration
{
	public interface IResourceProvider
	{
		string GetResource(string classKey, string resourceKey);
	}
}
