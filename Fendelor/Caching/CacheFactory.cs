using System;
using System.Configuration;
using System.Reflection;

using Fendelor.Reflection;
using Fendelor.Logging;

namespace Fendelor.Caching
{
    /// <summary>
    /// This class returns the cache provider as defined in the web.config
    /// </summary>
    public sealed class CacheFactory
    {
        /// <summary>
        /// Read once when the type is first touched. A missing "fendelorConfiguration/caching"
        /// section leaves this null, and the Provider access below then throws inside the try, so
        /// the failure is only logged.
        /// </summary>
        private static CacheConfigurationSection sectionHandler = (CacheConfigurationSection)ConfigurationManager.GetSection("fendelorConfiguration/caching");

        /// <summary>
        /// Private Constructor ensures our class cannot be constructed externally
        /// </summary>
        private CacheFactory() { }

        /// <summary>
        /// Returns the default cache provider as defined in the web.config
        /// </summary>
        /// <returns></returns>
        public static ICacheProvider GetCacheProvider()
        {
            // Stays null on any failure, including a type that loads but does not implement
            // ICacheProvider, because the "as" cast yields null rather than throwing.
            ICacheProvider provider = null;
            try
            {
                // An empty provider name is turned into a logged error. Callers then see a null
                // provider instead of an exception.
                if (sectionHandler.Provider.Length == 0) { throw new Exception("Cache Provider not defined in fendelorConfiguration/caching section of web.config."); }
                provider = TypeManager.CreateInstance(sectionHandler.Provider) as ICacheProvider;
            }
            catch (Exception e) { Logger.Log(LogLevel.Error, e, MethodBase.GetCurrentMethod()); }
            // Callers must null-check the result, since every failure path ends here with null.
            return provider;
        }
    }
}
