using System;
using System.Collections;
using System.Linq;
using System.Text;
using System.Linq.Dynamic;

using Fendelor.Caching;
using Fendelor.Logging;

namespace Fendelor.Presentation
{
	/// <summary>
	/// The list presenter base provides all functionality for binding to the IListView
	/// </summary>
	public abstract class ListPresenterBase<TDataSourceType> : ListPresenterBase
	{
		/// <summary>
		/// Abstract implementation of where to get the data from
		/// </summary>
		/// <returns>IList implementation</returns>
		protected abstract IQueryable<TDataSourceType> GetDataSource();

		/// <summary>
		/// Constructor for the list presenter base
		/// </summary>
		/// <param name="listView">IListView from the view</param>
		protected ListPresenterBase(IListView listView)
			: base(listView)
		{
		}

		/// <summary>
		/// Builds a Dynamic LINQ projection such as "new (Id, Name)" from the view's column list,
		/// in column order; an empty list gives "new ()".
		/// </summary>
		private string BuildColumnQuery(IQueryableListView queryableListView)
		{
			StringBuilder builder = new StringBuilder();

			foreach (string column in queryableListView.Columns)
			{
				if (builder.Length > 0)
				{
					builder.Append(", ");
				}

				builder.Append(column);
			}

			builder.Insert(0, "new (");
			builder.Append(")");

			return builder.ToString();
		}

		/// <summary>
		/// Initializes the list
		/// </summary>
		/// <param name="dataSource">Incoming dataSource</param>
		private void InitializeList(IQueryable<TDataSourceType> dataSource)
		{
			IList list = null;

			//Are we using a queryable list view?
			IQueryableListView queryableListView = ListView as IQueryableListView;

			if (queryableListView != null)
			{
				if (!String.IsNullOrEmpty(queryableListView.SortExpression))
				{
					// Sorting happens before Skip and Take so that each page is cut from the
					// sorted sequence rather than sorted after paging.
					dataSource = dataSource.OrderBy(queryableListView.SortExpression, new object[] {});
				}

				string columns = BuildColumnQuery(queryableListView);
                // Only the requested page is materialized and projected onto the view's columns,
                // so the items are anonymous objects rather than TDataSourceType.
                IQueryable<object> result = dataSource.Skip(queryableListView.Skip)
                                                 .Take(queryableListView.Take)
                                                 .Select(columns)
                                                 .Cast<object>();

                list = result.ToList();
				// The total count runs on the sorted but unpaged source, so a view asking for 10
				// rows out of 250 still gets 250 here.
				queryableListView.VirtualItemCount = dataSource.Count();
			}
			else
			{
				list = dataSource.ToList();
			}

			ListView.ListDataSource = list;
			// ReceivedCount is the size of the page actually bound, which can be smaller than
			// VirtualItemCount.
			ListView.ReceivedCount = list.Count;
		}

		private string GetCacheKey()
		{
			string cacheKey = ListView.CacheKey;

			if (String.IsNullOrEmpty(cacheKey))
			{
				// Without a view-specific key, every instance of the same presenter class shares
				// one cache entry.
				cacheKey = GetType().Name;
			}

			return cacheKey;
		}

		/// <summary>
		/// Initializes the list presenter base
		/// </summary>
		public override void Initialize()
		{
			try
			{
				// Any failure while loading or binding is logged and shown through the view
				// instead of being rethrown.
				InitializeList(GetCachedDataSource());
			}
			catch (Exception e)
			{
				Logger.Log(LogLevel.Error, e);
				ListView.Alert(e);
			}
		}

		/// <summary>
		/// Initializes the export functionality
		/// </summary>
		public override void InitializeExport()
		{
			try
			{
				InitializeList(GetExportDataSource());
			}
			catch (Exception e)
			{
				Logger.Log(LogLevel.Error, e);
				ListView.Alert(e);
			}
		}

		protected IQueryable<TDataSourceType> GetCachedDataSource()
		{
			IQueryable<TDataSourceType> cachedData = null;
 			string cacheKey = GetCacheKey();

			// The cache is read only when the view allows it, but a freshly loaded source is
			// stored whenever a provider exists.
			if (ListView.AllowCache && CacheManager.CacheProvider != null)
			{
				cachedData = CacheManager.CacheProvider.Get(cacheKey) as IQueryable<TDataSourceType>;
			}

			if (cachedData == null)
			{
				cachedData = GetDataSource();

				if (CacheManager.CacheProvider != null && cachedData != null)
				{
					// The stored value is the query itself, so later reads may run the query again
					// rather than reuse results.
					CacheManager.CacheProvider.Set(cacheKey, cachedData);
				}
			}

			return cachedData;
		}

		/// <summary>
		/// Exports go through the cache by default; override this to export from a different
		/// source.
		/// </summary>
		protected virtual IQueryable<TDataSourceType> GetExportDataSource()
		{
			return GetCachedDataSource();
		}
	}
}
