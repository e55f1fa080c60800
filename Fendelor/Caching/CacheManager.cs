namespace Fendelor.Caching
{
    /// <summary>
    /// This class handles and provides the cache provider to all applications which reference it
    /// </summary>
    public class CacheManager
    {
        // Load the configured Cache Provider into memory
        private static ICacheProvider _provider;

        /// <summary>
        /// The static constructor retrieves the Cache Provider object into memory
        /// </summary>
        static CacheManager() { _provider = CacheFactory.GetCacheProvider(); }

        /// <summary>
        /// The CacheProvider property holds the Cache Provider.  
        /// </summary>
        public static ICacheProvider CacheProvider { get { return _provider; } }
    }
}
