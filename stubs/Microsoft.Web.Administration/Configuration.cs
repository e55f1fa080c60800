// Stand-in for Microsoft.Web.Administration's configuration classes (IIS 7; not served here):
// only the members Fendelor's IIS7WebConfigurationManager calls. Elements and attributes are those
// of the applicationHost.config file that ServerManager loads.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public class ConfigurationElementSchema
    {
        internal ConfigurationElementSchema(string name) { Name = name; }
        public string Name { get; private set; }
    }

    public class ConfigurationElement
    {
        // Schema defaults of the attributes the callers read back.
        static readonly Dictionary<string, object> defaults = new Dictionary<string, object>
        {
            { "statusCode", 0 }, { "subStatusCode", -1 }, { "name", "" }, { "fileExtension", "" }, { "mimeType", "" }
        };

        internal readonly XElement Element;

        internal ConfigurationElement(XElement element) { Element = element; }

        public ConfigurationElementSchema Schema { get { return new ConfigurationElementSchema(Element.Name.LocalName); } }

        public object this[string attributeName]
        {
            get { return GetAttributeValue(attributeName); }
            set { SetAttributeValue(attributeName, value); }
        }

        public object GetAttributeValue(string attributeName)
        {
            // A stored attribute comes back as its string text, and a missing one gets a default
            // only for the five names above, otherwise null; Microsoft.Web.Administration returns
            // schema-typed values and defaults.
            XAttribute attribute = Element.Attribute(attributeName);
            if (attribute != null) return attribute.Value;
            object value;
            return defaults.TryGetValue(attributeName, out value) ? value : null;
        }

        /// <summary>Writes the value as applicationHost.config holds it; null removes the attribute.</summary>
        public void SetAttributeValue(string attributeName, object value)
        {
            string text = value == null ? null
                : value is bool ? ((bool)value ? "true" : "false")
                : Convert.ToString(value, CultureInfo.InvariantCulture);
            Element.SetAttributeValue(attributeName, text);
        }

        public ConfigurationElement GetChildElement(string elementName)
        {
            return new ConfigurationElement(Child(Element, elementName));
        }

        /// <summary>The element's own items (add, error, mimeMap).</summary>
        public ConfigurationElementCollection GetCollection()
        {
            return new ConfigurationElementCollection(Element);
        }

        public ConfigurationElementCollection GetCollection(string collectionName)
        {
            return new ConfigurationElementCollection(Child(Element, collectionName));
        }

        public ConfigurationMethodCollection Methods { get { return new ConfigurationMethodCollection(this); } }

        internal static XElement Child(XElement parent, string name)
        {
            XElement child = parent.Element(name);
            if (child == null)
            {
                child = new XElement(name);
                parent.Add(child);
            }
            return child;
        }
    }

    public class ConfigurationSection : ConfigurationElement
    {
        internal ConfigurationSection(XElement element) : base(element) { }
    }

    public abstract class ConfigurationElementCollectionBase<T> : ConfigurationElement, IEnumerable<T> where T : ConfigurationElement
    {
        readonly string[] itemNames;

        internal ConfigurationElementCollectionBase(XElement element, params string[] itemNames) : base(element)
        {
            this.itemNames = itemNames;
        }

        internal abstract T Wrap(XElement element);

        internal IEnumerable<XElement> Items { get { return Element.Elements().Where(e => itemNames.Contains(e.Name.LocalName)); } }

        public int Count { get { return Items.Count(); } }

        /// <summary>
        /// itemNames[0] is always add, so under httpErrors or staticContent this makes an add
        /// element, where the real class uses error or mimeMap.
        /// </summary>
        public T CreateElement() { return CreateElement(itemNames[0]); }

        public T CreateElement(string elementTagName) { return Wrap(new XElement(elementTagName)); }

        /// <summary>
        /// Duplicates are appended as given; Microsoft.Web.Administration throws when an entry with
        /// the same key is already present.
        /// </summary>
        public T Add(T element)
        {
            Element.Add(element.Element);
            return element;
        }

        public void Remove(T element) { element.Element.Remove(); }

        public void Clear() { Items.ToList().ForEach(e => e.Remove()); }

        public IEnumerator<T> GetEnumerator() { return Items.Select(Wrap).ToList().GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        internal T Find(string attributeName, string value)
        {
            XElement found = Items.FirstOrDefault(e => string.Equals((string)e.Attribute(attributeName), value, StringComparison.OrdinalIgnoreCase));
            return found == null ? null : Wrap(found);
        }
    }

    public sealed class ConfigurationElementCollection : ConfigurationElementCollectionBase<ConfigurationElement>
    {
        internal ConfigurationElementCollection(XElement element) : base(element, "add", "error", "mimeMap") { }
        internal override ConfigurationElement Wrap(XElement element) { return new ConfigurationElement(element); }
    }

    public sealed class Configuration
    {
        readonly XElement root;

        internal Configuration(XElement root) { this.root = root; }

        /// <summary>A section path such as "system.webServer/staticContent" at the top level.</summary>
        public ConfigurationSection GetSection(string sectionPath)
        {
            return Section(root, sectionPath);
        }

        /// <summary>The section under &lt;location path="..."&gt;, which is made when missing.</summary>
        public ConfigurationSection GetSection(string sectionPath, string locationPath)
        {
            if (string.IsNullOrEmpty(locationPath)) return GetSection(sectionPath);
            XElement location = root.Elements("location").FirstOrDefault(l => string.Equals((string)l.Attribute("path"), locationPath, StringComparison.OrdinalIgnoreCase));
            if (location == null)
            {
                location = new XElement("location", new XAttribute("path", locationPath));
                root.Add(location);
            }
            return Section(location, sectionPath);
        }

        static ConfigurationSection Section(XElement parent, string sectionPath)
        {
            // Missing elements on the path are created, so any section name is accepted; the real
            // Configuration throws for an undeclared section.
            foreach (string name in sectionPath.Split('/'))
                parent = ConfigurationElement.Child(parent, name);
            return new ConfigurationSection(parent);
        }
    }
}
