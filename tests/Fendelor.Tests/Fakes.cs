/*
 * In-memory implementations of the cache, user-settings, parent-walking and resource interfaces
 * that the test configuration names, with public dictionaries and LastBatch that tests read
 * directly. MemoryUserConfiguration receives the string keys and batch XML that
 * UserConfigurationBase builds from a control and an action. ControlParent supplies the Parent
 * chain for that key to be built from.
 */
using System;
using System.Collections.Generic;
using Fendelor.Caching;
using Fendelor.Configuration;
using Fendelor.ResourceConfiguration;

namespace Fendelor.Tests
{
    /// <summary>The cache provider a caller names in fendelorConfiguration/caching.</summary>
    public class MemoryCacheProvider : ICacheProvider
    {
        /// <summary>
        /// Every Set overload writes this one dictionary and ignores expiry, duration and session,
        /// so an item stays until it is removed or the process ends.
        /// </summary>
        public readonly Dictionary<string, object> Items = new Dictionary<string, object>();
        public void Set(string key, object value) { Items[key] = value; }
        public void Set(string key, object value, bool useSession) { Items[key] = value; }
        public void Set(string key, object value, TimeSpan cacheDuration) { Items[key] = value; }
        public void Set(string key, object value, CacheExpirationType expiration) { Items[key] = value; }
        public void Set(string key, object value, CacheExpirationType expiration, TimeSpan cacheDuration, bool useSession) { Items[key] = value; }
        /// <summary>
        /// A missing key yields null, which is what a cache miss looks like to callers.
        /// </summary>
        public object Get(string key) { object value; return Items.TryGetValue(key, out value) ? value : null; }
        public object Get(string key, bool useSession) { return Get(key); }
        public void Remove(string key) { Items.Remove(key); }
        public void Remove(string key, bool useSession) { Items.Remove(key); }
    }

    /// <summary>A user-settings store kept in memory, as a host's provider would keep it in a database.</summary>
    public class MemoryUserConfiguration : UserConfigurationBase
    {
        public readonly Dictionary<string, string> Values = new Dictionary<string, string>();
        public string LastBatch;
        public override void SetConfig(string key, string value) { Values[key] = value; }
        /// <summary>
        /// A missing key reads as an empty string rather than null.
        /// </summary>
        public override string GetConfig(string key) { string v; return Values.TryGetValue(key, out v) ? v : ""; }
        public override void SetConfigXml(string key, string valueXml) { SetConfig(key, valueXml); }
        public override string GetConfigXml(string key) { return GetConfig(key); }
        /// <summary>
        /// System and preference settings share the one dictionary, kept apart by the "system." and
        /// "pref." prefixes.
        /// </summary>
        public override string GetSystemConfig(string key) { return GetConfig("system." + key); }
        public override void SetSystemConfig(string key, string value) { SetConfig("system." + key, value); }
        public override string GetSystemPreferenceConfig(string key) { return GetConfig("pref." + key); }
        public override bool SetSystemPreferenceConfig(string key, string value) { SetConfig("pref." + key, value); return true; }
        /// <summary>
        /// Records the batch XML and answers each item element by its key attribute, giving an
        /// empty string for keys with nothing stored.
        /// </summary>
        protected override Dictionary<string, string> GetUserSettingsBatch(string batchXml)
        {
            LastBatch = batchXml;
            Dictionary<string, string> result = new Dictionary<string, string>();
            foreach (System.Xml.Linq.XElement item in System.Xml.Linq.XElement.Parse(batchXml).Elements("item"))
                result[(string)item.Attribute("key")] = GetConfig((string)item.Attribute("key"));
            return result;
        }
        /// <summary>
        /// Only records the XML; values in the batch are not stored, so tests check LastBatch
        /// instead.
        /// </summary>
        protected override void SetUserSettingsBatch(string batchXml) { LastBatch = batchXml; }
    }

    /// <summary>A control in a UI tree.</summary>
    public class Control : IUserConfigurable
    {
        public Control Parent;
        public string UserConfigurationKey { get; set; }
    }

    /// <summary>The IParent prototype a host names in webUserConfiguration: walks Control.Parent.</summary>
    public class ControlParent : IParent
    {
        Control control;
        /// <summary>
        /// Wraps the parent in a new ControlParent at each step and returns null at the top, so a
        /// walk ends at the first control without a parent.
        /// </summary>
        public IParent Parent { get { if (control.Parent == null) return null; ControlParent p = new ControlParent(); p.SetObject(control.Parent); return p; } }
        /// <summary>
        /// Follows Parent links to the top; a control with no parent is its own root.
        /// </summary>
        public object HierarchalRoot { get { Control c = control; while (c.Parent != null) c = c.Parent; return c; } }
        public object Control { get { return control; } }
        public void SetObject(object baseObject) { control = (Control)baseObject; }
        /// <summary>
        /// Returns an unbound instance, so SetObject must be called before Parent or
        /// HierarchalRoot, both of which dereference the control.
        /// </summary>
        public IParent Clone() { return new ControlParent(); }
    }

    public class DictionaryResourceProvider : IResourceProvider
    {
        public string GetResource(string classKey, string resourceKey)
        {
            // Only Page/Title resolves; null for everything else is what lets expression lookups
            // fall back to a default or the not-found marker.
            return classKey == "Page" && resourceKey == "Title" ? "Welcome" : null;
        }
    }
}
