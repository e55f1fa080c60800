/*
 * Fixes a class key at construction, so each lookup passes only a resource key to the static
 * ResourceBase lookup.
 */
namespace Fendelor.ResourceConfiguration
{
	/// <summary>
	/// Summary description for CustomResource.
	/// </summary>
	public class CustomResource : ResourceBase
	{
		private string _classKey;

		public CustomResource(string classKey) : base()
		{
			_classKey = classKey;
		}

		public string GetResource(string resourceKey)
		{
			return GetResource(_classKey, resourceKey);
		}
	}
}
