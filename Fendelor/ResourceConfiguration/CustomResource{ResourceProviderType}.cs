namespace Fendelor.ResourceConfiguration
{
	/// <summary>
	/// Summary description for CustomResource.
	/// </summary>
	public class CustomResource<ResourceProviderType> : CustomResource
		where ResourceProviderType : IResourceProvider, new()
	{
		protected static ResourceProviderType _provider;

		public CustomResource(string classKey) : base(classKey)
		{
		}

		/// <summary>
		/// Returns true if there is a provider available for this configuration
		/// </summary>
		public new static bool IsProviderAvailable
		{
			get
			{
				// Always true, because GetResourceProvider creates the provider on first access.
				return GetResourceProvider() != null;
			}
		}

		protected new static ResourceProviderType GetResourceProvider()
		{
			// The lazy creation has no locking, so concurrent first calls may each construct a
			// provider.
			if (_provider == null)
			{
				_provider = new ResourceProviderType();
			}

			return _provider;
		}
	}
}
