namespace Fendelor.Configuration
{
	/// <summary>
	/// This interface must be added to configurable controls
	/// that provide a URL or session configuration.
	/// </summary>
	public interface IParent
	{
		/// <summary>
		/// The direct parent name configuration
		/// object.
		/// </summary>
		IParent Parent { get; }

		/// <summary>
		/// The name configuration object root.
		/// </summary>
		object HierarchalRoot { get; }

		/// <summary>
		/// The associated configuration object.
		/// </summary>
		object Control { get; }

		/// <summary>
		/// Sets the object into the container for storage.
		/// Must throw an error if it is not the correct object.
		/// </summary>
		void SetObject(object baseObject);

		/// <summary>
		/// Returns a fully parented clone of this object.
		/// </summary>
		IParent Clone();
	}
}
