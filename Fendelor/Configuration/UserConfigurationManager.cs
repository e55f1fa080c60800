using System;

using Fendelor.Logging;

namespace Fendelor.Configuration
{
    /// <summary>
    /// Holds the configured provider and a prototype IParent for the whole AppDomain.
    /// </summary>
    public static class UserConfigurationManager
    {
        // Load the configured User Configuration Provider into memory
        private static UserConfigurationBase _provider;
        private static IParent _parent;

        /// <summary>
        /// The static constructor retrieves the User Configuration Provider and the parent provider into memory
        /// </summary>
        static UserConfigurationManager()
        {
            _provider = UserConfigurationFactory.GetConfigurationProvider();
            // If either factory call logs and returns null, the field stays null. The static
            // constructor itself does not throw.
            _parent = UserConfigurationFactory.GetIParent();
        }

        /// <summary>
        /// The ConfigurationProvider property holds the User Configuration Provider.  
        /// </summary>
        public static UserConfigurationBase ConfigurationProvider { get { return _provider; } }

        /// <summary>
        /// Gets a copy of the parent hierarchal chain for a specific object
        /// </summary>
        /// <param name="controlObject"></param>
        /// <returns></returns>
        public static IParent GetIParent(object controlObject)
        {
            // The shared prototype is cloned so that SetObject never changes _parent, which every
            // caller shares.
            IParent parent = _parent.Clone();
            // A failed SetObject is only logged, and the clone is still returned with no control
            // set.
            try { parent.SetObject(controlObject); } catch (Exception e) { Logger.Log(LogLevel.Error, e); }
            return parent;
        }
    }
}
