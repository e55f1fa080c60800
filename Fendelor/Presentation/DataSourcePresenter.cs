using System;
using System.Collections;
using Fendelor.Caching;
using Fendelor.Logging;

#pragma warning disable 1591

namespace Fendelor.Presentation
{
    public abstract class DataSourcePresenter<DataSourceType> : PresenterBase where DataSourceType : class, IList, new()
    {
        private readonly IDataSourceView _dataSourceView;

        protected abstract string GetMasterCacheKey();

        /// <summary>
        /// Must return data from your data source here
        /// via your data access method, and encapsulated
        /// in an appropriate DataSourceType, or null.
        /// </summary>
        protected abstract DataSourceType GetPresenterDataSource();

        #region Constructors
        /// <summary>
        /// Default constructor
        /// </summary>
        public DataSourcePresenter()
        {
            // do not do any initialization
        }

        /// <summary>
        /// Constructor that takes an IDataSourceView interface as its parameter.
        /// Any IDataSourceView passed to the constructor also has its OnNeedDataSource handler
        /// wired up with the DataSourceView_NeedDataSource method.  If you need to write a class
        /// that implements IDataSourceView but you don't want this behavior, use the default constructor
        /// and assign your view to the DataSourceView property on your presenter.
        /// </summary>
        /// <param name="dataSourceView"></param>
        public DataSourcePresenter(IDataSourceView dataSourceView)
        {
            if (dataSourceView == null)
            {
                throw new ArgumentNullException("dataSourceView");
            }
            _dataSourceView = dataSourceView;
            _dataSourceView.NeedDataSource += new EventHandler(DataSourceView_NeedDataSource);
        }
        #endregion

        #region Properties

        protected IDataSourceView DataSourceView
        {
            get
            {
                return _dataSourceView;
            }
        }

        #endregion Properties

        #region Events

        private void DataSourceView_NeedDataSource(object sender, EventArgs e)
        {
            bool loadResults = true;
            if (e is NeedDataSourceEventArgs)
            {
                loadResults = ((NeedDataSourceEventArgs)e).LoadResults;
            }
            if (loadResults)
            {
                DataSourceView.DataSource = DataSource;
            }
            else
            {
                DataSourceView.DataSource = new DataSourceType();
            }
        }

        #endregion Events

        #region Helper & Other Methods

        private string MasterCacheKey
        {
            get
            {
                string cacheKey = string.Empty;
                if (DataSourceView != null && !string.IsNullOrEmpty(DataSourceView.CacheKey))
                {
                    cacheKey = this.GetMasterCacheKey() + "." + DataSourceView.CacheKey;
                }
                else
                {
                    cacheKey = this.GetMasterCacheKey();
                }
                return cacheKey;
            }
        }

        private string SubCacheKey
        {
            get
            {
                return GetSubCacheKey();
            }
        }

        protected virtual string GetSubCacheKey()
        {
            return string.Empty;
        }

        protected DataSourceType DataSource
        {
            get
            {
                return GetDataSource();
            }
        }

        private DataSourceType GetDataSource()
        {
            DataSourceType dataSource = default(DataSourceType);
            try
            {
                object resultObject = null;
                Hashtable cacheHashtable = null;
                bool foundInCache = false;

                if (CacheManager.CacheProvider != null)
                {
                    // Fetching all the cached content for all the filter conditions from the cache...
                    resultObject = CacheManager.CacheProvider.Get(MasterCacheKey);

                    // Based on the stored tyoe in the above fetch operation, convert it to the type we want after null value checks

                    if (resultObject == null)
                    {
                        cacheHashtable = new Hashtable();
                        resultObject = cacheHashtable;
                    }
                    else
                    {
                        cacheHashtable = (Hashtable)resultObject;
                    }
                }

                // Check if the cache table contains the data for the current filter
                // combination, and will be used instead of a fresh database call to give a performance boost

                if (CacheManager.CacheProvider != null && cacheHashtable != null)
                {
                    if (DataSourceView == null || DataSourceView.AllowCaching)
                    {
                        if (cacheHashtable.Contains(SubCacheKey))
                        {
                            // Fetches the cache stored in the hash table for the current Filter combination
                            dataSource = (DataSourceType)cacheHashtable[SubCacheKey];
                            foundInCache = true;
                        }
                    }
                }

                if (!foundInCache)
                {
                    // No cache information is available for the specified filter combination
                    // Go and fetch the data from the database now, and update the cache hash table and
                    // cache input

                    dataSource = GetPresenterDataSource();
                    if (CacheManager.CacheProvider != null && cacheHashtable != null)
                    {
                        // Cache the ListPresenter DataSource
                        if (cacheHashtable.Contains(SubCacheKey))
                        {
                            cacheHashtable[SubCacheKey] = dataSource;
                        }
                        else
                        {
                            cacheHashtable.Add(SubCacheKey, dataSource);
                        }
                        // Update the cache content now
                        if (CacheManager.CacheProvider != null && cacheHashtable != null)
                        {
                            CacheManager.CacheProvider.Set(MasterCacheKey, cacheHashtable);
                        }

                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Log(LogLevel.Error, ex);
                RaisePresenterError(new PresenterErrorEventArgs(ex));
            }
            finally
            {
                if (dataSource == null)
                {
                    dataSource = new DataSourceType();
                }
            }
            return dataSource;
        }

        protected void RemoveFromCache()
        {
            if (CacheManager.CacheProvider != null)
            {
                CacheManager.CacheProvider.Remove(MasterCacheKey);
            }
        }

        #endregion Helper & Other Methods
    }
}
