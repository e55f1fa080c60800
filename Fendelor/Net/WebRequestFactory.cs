/*
 * Builds an IWebRequest from configuration by reading the section named fendelorConfiguration/
 * plus the given name, taking its defaultProvider string as a type name and creating that type
 * through TypeManager. Any failure, including a missing section or an empty provider string, is
 * logged, and the method returns null instead of throwing.
 */
using System;
using System.Globalization;
using Fendelor.Logging;

using System.Configuration;
using System.Reflection;

namespace Fendelor.Net
{
    public sealed class WebRequestFactory
    {
        private const string _sectionName = "fendelorConfiguration/";

        private WebRequestFactory()
        {

        }

        public static IWebRequest GetWebRequestProvider(string name)
        {
            IWebRequest cacheProvider = null;
            try
            {
                WebRequestConfigurationSection section = (WebRequestConfigurationSection)ConfigurationManager.GetSection(_sectionName + name);
                if (section.Provider.Length == 0)
                    throw new InvalidOperationException(
                        string.Format(System.Globalization.CultureInfo.InvariantCulture,
                            "Cache Provider not defined in {0}{1} section of web.config.",
                            _sectionName, name));

                // The as cast gives null when the created object does not implement IWebRequest.
                cacheProvider = Reflection.TypeManager.CreateInstance(section.Provider) as IWebRequest;
            }
            catch (Exception ex)
            {
                Logger.Log(LogLevel.Error, ex, MethodInfo.GetCurrentMethod());
            }
            return cacheProvider;
        }
    }
}
