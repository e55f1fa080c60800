using System;
using Fendelor.Logging;
using Fendelor.Caching;

namespace Fendelor.Presentation
{
    /// <summary>
    /// Base class for all the presenters.
    /// </summary>
    public abstract class DataPresenterBase
    {
        protected readonly IDataView _dataView;

        #region Constructor
        protected DataPresenterBase(IDataView dataView)
        {
            // no point to have an instantiated presenter if no view to interact with
            if (dataView == null)
                throw new ArgumentNullException("dataView", "DataPresenterBase expects an instance of IDataView.");

            _dataView = dataView;
        } 
        #endregion

        #region Properties
        protected IDataView DataView
        {
            get
            {
                return _dataView;
            }
        } 
        #endregion

        #region Abstract Methods  
          
        public abstract void Initialize();

        /// <summary>
        /// Retrieves any filtering used by derived classes, to be used
        /// in cache key indexing.  Assumes an empty string if null.
        /// </summary>
        /// <returns>String of filters</returns>
        protected abstract string GetSubKeyFilters();
        #endregion

        #region protected Methods

        /// <summary>
        /// Clears the cache for the current presenter.  This cache has to be the one identified with the 
        /// presenter and only this one, because the other presenters tend to store the cache information based
        /// on the type of the presenter only (no additional cachekeys in those instances)
        /// </summary>
        public virtual void ClearCache()
        {
            if (CacheManager.CacheProvider != null && CacheManager.CacheProvider.Get(this.GetCacheKey(), false) != null)
            {
                CacheManager.CacheProvider.Remove(this.GetCacheKey(), false);
            }
        }

        /// <summary>
        /// Determines this data presenter's cachekey
        /// </summary>
        public virtual string GetCacheKey()
        {
            string cacheKey = null;
            cacheKey = string.Format("{0}.{1}", this.GetType().Name, this.GetSubKeyFilters() ?? string.Empty);
            return cacheKey;
        }

        /// <summary>
        /// Check cache for errors for this presenter's data
        /// </summary>
        public bool DataError
        {
            get
            {
                bool retVal = false;
                object dataPresenterData = CacheManager.CacheProvider == null ? null : CacheManager.CacheProvider.Get(this.GetCacheKey(), false);
                retVal = dataPresenterData != null && dataPresenterData is Exception;
                return retVal;
            }
        }
        #endregion
    }
}
