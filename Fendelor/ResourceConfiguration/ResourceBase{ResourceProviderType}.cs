namespace Fendelor.ResourceConfiguration
{
	/// <summary>
	/// Summary description for ResourceBase.
	/// </summary>
	public class ResourceBase<ResourceProviderType> : ResourceBase where ResourceProviderType : IResourceProvider, new()
	{
		/// <summary>
		/// Static fields in a generic type are separate for each closed type, so every
		/// ResourceProviderType gets its own instance.
		/// </summary>
		protected static ResourceProviderType _provider;

		/// <summary>
		/// Returns true if there is a provider available for this configuration
		/// </summary>
		public new static bool IsProviderAvailable
		{
			get
			{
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
