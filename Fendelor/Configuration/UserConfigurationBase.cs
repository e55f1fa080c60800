using System;
using System.Xml.Linq;
using System.Collections.Generic;

using Fendelor.Reflection;

namespace Fendelor.Configuration
{
    /// <summary>
    /// Holds the per-user settings store. Subclasses supply the raw key/value storage, and this
    /// base builds keys from a control's place in the screen hierarchy.
    /// </summary>
    public abstract class UserConfigurationBase
    {
        public abstract void SetConfig(string key, string value);
        public abstract string GetConfig(string key);

        public abstract void SetConfigXml(string key, string valueXml);
        public abstract string GetConfigXml(string key);

        public abstract string GetSystemConfig(string key);
        public abstract void SetSystemConfig(string key, string value);
        public abstract string GetSystemPreferenceConfig(string key);

        /// <summary>
        /// ManagementTools.common.WebConfigurableProperties.SetSystemPreferenceConfig(string key, string value)
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public abstract bool SetSystemPreferenceConfig(string key, string value);

        /// <summary>
        /// Receives the XML built by GetBatchLoadXml: an "items" root with one "item" child per
        /// key, each having a "key" attribute.
        /// </summary>
        protected abstract Dictionary<string, string> GetUserSettingsBatch(string batchXml);
        /// <summary>
        /// Receives the XML built by GetBatchSaveXml, where each "item" carries both "key" and
        /// "value" attributes.
        /// </summary>
        protected abstract void SetUserSettingsBatch(string batchXml);

        public void SetConfig(object sender, UserConfigurationAction action, string value)
        {
            string key = GetConfigKey(sender, action);
            // GetConfigKey throws rather than returning empty, so this guard never skips the save
            // in practice.
            if (!key.Equals(string.Empty))
                SetConfig(key, value);
        }

        /// <summary>
        /// Returns an empty string when no key is found. A stored value can come back empty too, so
        /// the two cases look the same to the caller.
        /// </summary>
        public string GetConfig(object sender, UserConfigurationAction action)
        {
            string result = string.Empty;
            string key = GetConfigKey(sender, action);
            if (!key.Equals(string.Empty))
                result = GetConfig(key);
            return result;
        }

        /// <summary>
        /// ManagementTools.common.WebConfigurableProperties.SetRawConfigUserSetting(string configurationKey, string valueXml)
        /// </summary>
        /// <param name="configurationKey"></param>
        /// <param name="valueXml"></param>
        /// <returns>bool</returns>
        public bool SetRawConfigUserSetting(string configurationKey, string valueXml)
        {
            bool retVal = false;
            // A null or empty key is ignored and reported as false. This method only reports
            // whether it delegated, not whether the store succeeded.
            if (!string.IsNullOrEmpty(configurationKey))
            {
                SetConfigXml(configurationKey, valueXml);
                retVal = true;
            }

            return retVal;
        }

        public void SetConfigXml(object sender, UserConfigurationAction action, string valueXml)
        {
            string key = GetConfigKey(sender, action);
            if (!key.Equals(string.Empty))
                SetConfigXml(key, valueXml);
        }

        public string GetConfigXml(object sender, UserConfigurationAction action)
        {
            string result = string.Empty;
            string key = GetConfigKey(sender, action);
            if (!key.Equals(string.Empty))
                result = GetConfigXml(key);
            return result;
        }

        /// <summary>
        /// Throws when no IUserConfigurable with a non-empty key exists anywhere up the chain, so
        /// callers never get an empty key from here.
        /// </summary>
        public static string GetConfigKey(object control, UserConfigurationAction action)
        {
            string key = string.Empty;
            IParent iparent = UserConfigurationManager.GetIParent(control);
            key = GetConfigKey(iparent, action);

            if (string.IsNullOrEmpty(key))
                throw new Exception("Could not evaluate a configuration key.  Please ensure a control in the chain implements Fendelor.Configuration.IUserConfigurable and that the UserConfigurationKey property is set.");

            return key;
        }

        /// <summary>
        /// Walks up from the given level and uses the nearest IUserConfigurable that has a key. It
        /// returns an empty string, without throwing, when none is found.
        /// </summary>
        public static string GetConfigKey(IParent iParent, UserConfigurationAction action)
        {
            string key = string.Empty;

            if (iParent.Control is IUserConfigurable)
            {
                IUserConfigurable userconfigurable = (IUserConfigurable)iParent.Control;
                if (!string.IsNullOrEmpty(userconfigurable.UserConfigurationKey))
                {
                    // Key format is the root type's full name, then the control key, then the
                    // action, joined by underscores. For example, root "App.Screens.Orders", key
                    // "grid" and action Sort give "App.Screens.Orders_grid_Sort".
                    key = string.Concat(iParent.HierarchalRoot.GetType().FullName, "_", userconfigurable.UserConfigurationKey, "_", action.ToString());
                }
            }

            // Recursion depth equals the chain length. It stops at the first level whose Parent is
            // null.
            if (key.Equals(string.Empty) && iParent.Parent != null)
                key = GetConfigKey(iParent.Parent, action);

            return key;
        }

        /// <summary>
        /// This method will accept a batch of user settings objects at once.  The passed object parent chain does not matter, the configuration keys which will be used to retrieve
        /// user configurations will be auto-generated
        /// </summary>
        /// <param name="sender">The parent sender object, this is the parent object for a view control, include the parent controller, the view control and its children</param>
        /// <param name="actions">An array of UserConfigurationActions; these will be looked up and the config keys will be generated based on these</param>
        /// <returns>Dictionary<string, string></returns>
        public Dictionary<string, string> GetUserSettingsBatch(object sender, UserConfigurationAction[] actions)
        {
            // Create the batch loading xml based on the controls and actions
            string batchXml = GetBatchLoadXml(sender, actions);
            // Pull back the values of the actions in a dictionary
            return GetUserSettingsBatch(batchXml);
        }

        /// <summary>
        /// This method will accept a batch user settings objects for saving.  The passed object parent chain does not matter, the configuration keys which will be used to save the
        /// settings will be auto-generated.
        /// </summary>
        /// <param name="sender">The parent sender object, this is the parent object for a view control, include the parent controller, the view control and its children</param>
        /// <param name="settings">A dictionary of UserConfigurationAction/string pairs.  The action is passed to lookup the configuration key and the string value is the setting 
        /// which will be saved.</param>
        public void SetUserSettingsBatch(object sender, Dictionary<UserConfigurationAction, string> settings)
        {
            // Create the batch save xml based on the actions in the dictionary
            string batchXml = GetBatchSaveXml(sender, settings);
            // Save all the settings at once.
            SetUserSettingsBatch(batchXml);
        }

        /// <summary>
        /// All actions share one resolved chain for the sender. A key that cannot be resolved is
        /// written as an empty "key" attribute rather than causing an exception.
        /// </summary>
        protected static string GetBatchLoadXml(object sender, UserConfigurationAction[] actions)
        {
            XElement feedChildXml = new XElement("items");
            XElement feedChildItemXml;
            string key;
            // Get the hierarchal parent of the sender
            IParent iParent = UserConfigurationManager.GetIParent(sender);
            // Loop through the actions
            for (int i = 0; i < actions.Length; i++)
            {
                // Get the config key
                key = GetConfigKey(iParent, actions[i]);
                // Create the xml element
                feedChildItemXml = new XElement("item", new XAttribute("key", key));
                // Add to the parent feed xml
                feedChildXml.Add(feedChildItemXml);
            }
            // Return the childItems xml string
            return feedChildXml.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>
        /// The output follows the dictionary's enumeration order. A null value leaves
        /// the "value" attribute out, since XAttribute cannot hold null.
        /// </summary>
        protected static string GetBatchSaveXml(object sender, Dictionary<UserConfigurationAction, string> settings)
        {
            XElement feedChildXml = new XElement("items");
            XElement feedChildItemXml;
            string key;
            // Get the hierarchal parent of the sender
            IParent iParent = UserConfigurationManager.GetIParent(sender);
            // Loop through the settings objects
            foreach (KeyValuePair<UserConfigurationAction, string> kvp in settings)
            {
                // Get the config key
                key = GetConfigKey(iParent, kvp.Key);
                // Create the xml element
                feedChildItemXml = new XElement("item", new XAttribute("key", key), kvp.Value == null ? null : new XAttribute("value", kvp.Value));
                // Add to the parent feed xml
                feedChildXml.Add(feedChildItemXml);
            }
            // Return the childItems xml string
            return feedChildXml.ToString(SaveOptions.DisableFormatting);
        }
    }
}
