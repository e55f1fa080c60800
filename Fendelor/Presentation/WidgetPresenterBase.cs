using System;
using System.Collections;
using Fendelor.Caching;
using Fendelor.Logging;

namespace Fendelor.Presentation
{
	/// <summary>
	/// The anatomy of DataSharePresenter. This is part of the
	/// container-independent MVP pattern specifically applied for grids
	/// Base MVP can be subclassed as well.
	/// </summary>
	/// <typeparam name="TDataSourceType"></typeparam>
	public abstract class WidgetPresenterBase<TDataSourceType> : DataPresenterBase where TDataSourceType : class, IList
	{
		/// <summary>
		/// To be implemented in the derived classes to return the <typeparamref name="TDataSourceType"/> object.
		/// </summary>
		/// <returns></returns>
		protected abstract TDataSourceType GetDataSource();

		/// <summary>
		/// Constructor for the base DataSourceShare presenter
		/// </summary>
		/// <param name="listView"></param>
		protected WidgetPresenterBase(IDataView listView)
			: base(listView)
		{
		}

		/// <summary>
		/// Apply the data to the DataView or yse the cache. We use the configured
		/// cache provider in order to load the data. If the cache returns a null instance
		/// the protected <see cref="GetDataSource"/> is invoked.
		/// </summary>
		public override void Initialize()
		{
			try
			{
				TDataSourceType cache = GetCachedDataSource();

				IList dataSource = cache;

				// When DataError is set, the loaded data is not bound and the view keeps its
				// previous source.
				if (!DataError)
				{
					DataView.ListDataSource = dataSource;
				}
			}
			catch (Exception e)
			{
				Logger.Log(LogLevel.Error, e);
				DataView.Alert(e);
			}
		}

		/// <summary>
		/// Clears the item(s) from the cache
		/// </summary>
		public override void ClearCache()
		{
			// Both calls pass false as a second argument, matching the reads and writes in
			// GetCachedDataSource; without a provider there is nothing to clear.
			if (CacheManager.CacheProvider != null && CacheManager.CacheProvider.Get(GetCacheKey(), false) != null)
			{
				CacheManager.CacheProvider.Remove(GetCacheKey(), false);
			}
		}

		/// <summary>
		/// Gets the cached data source
		/// </summary>
		/// <returns>Datasource</returns>
		protected virtual TDataSourceType GetCachedDataSource()
		{
			TDataSourceType cachedEntry = default(TDataSourceType);

			object cacheValue = null;

			//Do we allow caching, and is there a provider?
			if (DataView.AllowCache && CacheManager.CacheProvider != null)
			{
				//Let's see if we have something in the cache
				cacheValue = CacheManager.CacheProvider.Get(GetCacheKey(), false);

				// A cached boolean false is treated as no usable entry, and a value of another
				// type also leaves cachedEntry null.
				if (cacheValue != null && !cacheValue.Equals(false))
				{
					cachedEntry = cacheValue as TDataSourceType;
				}
			}

			// GetDataSource runs only when nothing was found in the cache; a cached false or a
			// cached value of the wrong type returns null without reloading.
			if (cachedEntry == null && cacheValue == null)
			{
				cachedEntry = GetDataSource();

				AddCacheEntry(cachedEntry);
			}

			return cachedEntry;
		}

		protected virtual void AddCacheEntry(TDataSourceType dataSource)
		{
			if (CacheManager.CacheProvider != null && dataSource != null)
			{
				CacheManager.CacheProvider.Set(GetCacheKey(),
											   dataSource,
											   CacheExpirationType.AbsoluteExpiration,
											   TimeSpan.FromMinutes(15.0), false);
			}
		}

		/// <summary>
		/// Resolves the entity from the datasource
		/// </summary>
		/// <param name="entity"></param>
		/// <returns></returns>
		protected virtual object ResolveEntity(TDataSourceType entity)
		{
			return entity;
		}
	}
}
