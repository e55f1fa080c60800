using System;
using System.Collections;

using Fendelor.Logging;
using Fendelor.Reflection;

namespace Fendelor.Presentation
{
	/// <summary>
	/// Factory for all manner of presenters belonging in module use
	/// </summary>
	public static class PresenterFactory
	{
		/// <summary>
		/// Gets the content source presenter.
		/// </summary>
		/// <remarks>
		/// This represents the generic data source/share presenter that can load a generic
		/// type object to be shared amongst callers.
		/// </remarks>
		/// <typeparam name="CollectionType"></typeparam>
		/// <param name="type"></param>
		/// <param name="view"></param>
		/// <param name="filterview"></param>
		/// <param name="dataSourceView"></param>
		/// <returns></returns>
		public static DataSourcePresenter<CollectionType> GetDataSourcePresenter<CollectionType>(Type type, IView view, IView filterView, IDataSourceView dataSourceView) where CollectionType : class, IList, new()
		{
			DataSourcePresenter<CollectionType> presenter = null;
			// The order of these values must match a public constructor of the target type; types
			// are taken from the runtime argument values.
			object[] unPackedArgs = new object[] {view, filterView, dataSourceView};

			// A null argument makes TypeManager fail when it reads argument types; the cast throws
			// InvalidCastException when type does not derive from this presenter type.
			presenter = (DataSourcePresenter<CollectionType>)TypeManager.CreateInstance(type.AssemblyQualifiedName, unPackedArgs);

			return presenter;
		}

		/// <summary>
		/// Gets the content source presenter.
		/// </summary>
		/// <remarks>
		/// This represents the generic data source/share presenter that can load a generic
		/// type object to be shared amongst callers.
		/// </remarks>
		/// <typeparam name="CollectionType"></typeparam>
		/// <param name="type"></param>
		/// <param name="view"></param>
		/// <param name="dataSourceView"></param>
		/// <returns></returns>
		public static DataSourcePresenter<CollectionType> GetDataSourcePresenter<CollectionType>(Type type, IView view, IDataSourceView dataSourceView) where CollectionType : class, IList, new()
		{
			DataSourcePresenter<CollectionType> presenter = null;
			// Only two values are passed, so the target type needs a constructor taking a view and
			// a data source view, in that order.
			object[] unPackedArgs = new object[] {view, dataSourceView};

			// TypeManager looks the type up by its assembly-qualified name and then runs the
			// matching constructor.
			presenter = (DataSourcePresenter<CollectionType>)TypeManager.CreateInstance(type.AssemblyQualifiedName, unPackedArgs);

			return presenter;
		}
	}
}
