using System;
using System.Configuration;
using System.Reflection;

using Fendelor.Reflection;
using Fendelor.Logging;

namespace Fendelor.Configuration
{
    /// <summary>
    /// This class returns the user configuration provider as defined in the web.config
    /// </summary>
    public sealed class UserConfigurationFactory
    {
        /// <summary>
        /// Read once on first use of the type. If the "fendelorConfiguration/webUserConfiguration"
        /// section is missing, this is null, and both methods below log and return null.
        /// </summary>
        private static UserConfigurationConfigurationSection sectionHandler = (UserConfigurationConfigurationSection)ConfigurationManager.GetSection("fendelorConfiguration/webUserConfiguration");

        /// <summary>
        /// Private Constructor ensures our class cannot be constructed externally
        /// </summary>
        private UserConfigurationFactory() { }

        /// <summary>
        /// Returns null on any failure, including a type that is not a UserConfigurationBase,
        /// because the "as" cast yields null rather than throwing.
        /// </summary>
        public static UserConfigurationBase GetConfigurationProvider()
        {
            UserConfigurationBase provider = null;
            try
            {
                if (sectionHandler.Provider.Length == 0) { throw new Exception("User Configuration Provider not defined in fendelorConfiguration/webUserConfiguration section of web.config or app.config."); }
                provider = TypeManager.CreateInstance(sectionHandler.Provider) as UserConfigurationBase;
            }
            catch (Exception e) { Logger.Log(LogLevel.Error, e, MethodBase.GetCurrentMethod()); }
            return provider;
        }

        public static IParent GetIParent()
        {
            IParent parent = null;
            try
            {
                // The message names the user configuration provider even though this checks
                // defaultParentProvider, so the log wording alone does not tell which setting is
                // empty.
                if (sectionHandler.ParentProvider.Length == 0) { throw new Exception("User Configuration Provider not defined in fendelorConfiguration/webUserConfiguration section of web.config or app.config."); }
                parent = TypeManager.CreateInstance(sectionHandler.ParentProvider) as IParent;
            }
            catch (Exception e) { Logger.Log(LogLevel.Error, e, MethodBase.GetCurrentMethod()); }
            // A null result here makes every later UserConfigurationManager.GetIParent call fail
            // on Clone.
            return parent;
        }
    }
}
