// Stand-in for Microsoft.Web.Administration's ServerManager and its site, application, binding and
// pool classes (IIS 7; not served here): only the members Fendelor's IIS7WebConfigurationManager calls.
// The configuration lives in the applicationHost.config-style file that the IIS_APPLICATIONHOST_CONFIG
// environment variable names (default /var/lib/iis/applicationHost.config); CommitChanges saves it.
// Site states are kept beside it in <file>.state, and SSL bindings in the http.sys stand-in's file
// (HTTPSYS_SSL_BINDINGS, default /var/lib/iis/sslbindings.txt): both change at once, as IIS's do.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public enum ObjectState
    {
        Starting,
        Started,
        Stopping,
        Stopped,
        Unknown
    }

    public enum ProcessModelIdentityType
    {
        LocalSystem,
        LocalService,
        NetworkService,
        SpecificUser,
        ApplicationPoolIdentity
    }

    public class ServerManagerException : Exception
    {
        public ServerManagerException(string message) : base(message) { }
    }

    public sealed class ServerManager : IDisposable
    {
        readonly XElement root;

        public ServerManager()
        {
            root = File.Exists(ConfigPath) ? XElement.Load(ConfigPath) : new XElement("configuration");
        }

        internal static string ConfigPath
        {
            get { return Setting("IIS_APPLICATIONHOST_CONFIG", "/var/lib/iis/applicationHost.config"); }
        }

        internal static string Setting(string name, string fallback)
        {
            string value = Environment.GetEnvironmentVariable(name);
            return string.IsNullOrEmpty(value) ? fallback : value;
        }

        XElement Host { get { return ConfigurationElement.Child(root, "system.applicationHost"); } }

        public SiteCollection Sites { get { return new SiteCollection(ConfigurationElement.Child(Host, "sites")); } }

        public ApplicationPoolCollection ApplicationPools { get { return new ApplicationPoolCollection(ConfigurationElement.Child(Host, "applicationPools")); } }

        public Configuration GetApplicationHostConfiguration() { return new Configuration(root); }

        public void CommitChanges()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(ConfigPath)));
            root.Save(ConfigPath);
        }

        /// <summary>
        /// Dispose does nothing in this stub, unlike the library's ServerManager, which releases
        /// the configuration objects it holds. Here the loaded XML is just dropped.
        /// </summary>
        public void Dispose() { }
    }

    public sealed class SiteCollection : ConfigurationElementCollectionBase<Site>
    {
        internal SiteCollection(XElement element) : base(element, "site") { }
        internal override Site Wrap(XElement element) { return new Site(element); }
        public Site this[string name] { get { return Find("name", name); } }
    }

    public sealed class Site : ConfigurationElement
    {
        internal Site(XElement element) : base(element) { }

        public long Id
        {
            get { return (long?)Element.Attribute("id") ?? 0; }
            set { SetAttributeValue("id", value); }
        }

        public string Name
        {
            get { return (string)Element.Attribute("name"); }
            set { SetAttributeValue("name", value); }
        }

        public bool ServerAutoStart
        {
            get { return (bool?)Element.Attribute("serverAutoStart") ?? true; }
            set { SetAttributeValue("serverAutoStart", value); }
        }

        public ApplicationCollection Applications { get { return new ApplicationCollection(Element); } }

        public BindingCollection Bindings { get { return new BindingCollection(Child(Element, "bindings")); } }

        static string StatePath { get { return ServerManager.ConfigPath + ".state"; } }

        static Dictionary<string, string> States()
        {
            return File.Exists(StatePath)
                ? File.ReadAllLines(StatePath).Select(l => l.Split('\t')).Where(p => p.Length == 2).ToDictionary(p => p[0], p => p[1])
                : new Dictionary<string, string>();
        }

        /// <summary>A site that was never started or stopped is Stopped.</summary>
        public ObjectState State
        {
            get
            {
                string state;
                return States().TryGetValue(Name, out state) ? (ObjectState)Enum.Parse(typeof(ObjectState), state) : ObjectState.Stopped;
            }
        }

        public ObjectState Start() { return SetState(ObjectState.Started); }

        public ObjectState Stop() { return SetState(ObjectState.Stopped); }

        ObjectState SetState(ObjectState state)
        {
            Dictionary<string, string> states = States();
            states[Name] = state.ToString();
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(StatePath)));
            File.WriteAllLines(StatePath, states.Select(p => p.Key + "\t" + p.Value).ToArray());
            return state;
        }
    }

    public sealed class ApplicationCollection : ConfigurationElementCollectionBase<Application>
    {
        internal ApplicationCollection(XElement element) : base(element, "application") { }
        internal override Application Wrap(XElement element) { return new Application(element); }
        public Application this[string path] { get { return Find("path", path); } }
    }

    public sealed class Application : ConfigurationElement
    {
        internal Application(XElement element) : base(element) { }

        public string Path
        {
            get { return (string)Element.Attribute("path"); }
            set { SetAttributeValue("path", value); }
        }

        public string ApplicationPoolName
        {
            get { return (string)Element.Attribute("applicationPool"); }
            set { SetAttributeValue("applicationPool", value); }
        }

        public VirtualDirectoryCollection VirtualDirectories { get { return new VirtualDirectoryCollection(Element); } }
    }

    public sealed class VirtualDirectoryCollection : ConfigurationElementCollectionBase<VirtualDirectory>
    {
        internal VirtualDirectoryCollection(XElement element) : base(element, "virtualDirectory") { }
        internal override VirtualDirectory Wrap(XElement element) { return new VirtualDirectory(element); }
        public VirtualDirectory this[string path] { get { return Find("path", path); } }
    }

    public sealed class VirtualDirectory : ConfigurationElement
    {
        internal VirtualDirectory(XElement element) : base(element) { }

        public string Path
        {
            get { return (string)Element.Attribute("path"); }
            set { SetAttributeValue("path", value); }
        }

        public string PhysicalPath
        {
            get { return (string)Element.Attribute("physicalPath"); }
            set { SetAttributeValue("physicalPath", value); }
        }
    }

    public sealed class BindingCollection : ConfigurationElementCollectionBase<Binding>
    {
        internal BindingCollection(XElement element) : base(element, "binding") { }
        internal override Binding Wrap(XElement element) { return new Binding(element); }
    }

    public sealed class Binding : ConfigurationElement
    {
        internal Binding(XElement element) : base(element) { }

        public string Protocol
        {
            get { return (string)Element.Attribute("protocol"); }
            set { SetAttributeValue("protocol", value); }
        }

        public string BindingInformation
        {
            get { return (string)Element.Attribute("bindingInformation"); }
            set { SetAttributeValue("bindingInformation", value); }
        }
    }

    public sealed class ConfigurationMethodCollection
    {
        readonly ConfigurationElement owner;

        internal ConfigurationMethodCollection(ConfigurationElement owner) { this.owner = owner; }

        /// <summary>Bindings have AddSslCertificate; nothing else has methods.</summary>
        public ConfigurationMethod this[string name]
        {
            get { return owner is Binding && name == "AddSslCertificate" ? new ConfigurationMethod((Binding)owner) : null; }
        }
    }

    public sealed class ConfigurationMethod
    {
        readonly Binding binding;

        internal ConfigurationMethod(Binding binding) { this.binding = binding; }

        public ConfigurationMethodInstance CreateInstance() { return new ConfigurationMethodInstance(binding); }
    }

    public sealed class ConfigurationMethodInstance
    {
        readonly Binding binding;

        internal ConfigurationMethodInstance(Binding binding)
        {
            this.binding = binding;
            Input = new ConfigurationElement(new XElement("input"));
        }

        public ConfigurationElement Input { get; private set; }

        /// <summary>
        /// Binds the certificate to 0.0.0.0 on the binding's port in the http.sys binding file,
        /// replacing a binding that is there.
        /// </summary>
        public void Execute()
        {
            string path = ServerManager.Setting("HTTPSYS_SSL_BINDINGS", "/var/lib/iis/sslbindings.txt");
            string key = "0.0.0.0:" + binding.BindingInformation.Split(':')[1];
            List<string> lines = File.Exists(path) ? File.ReadAllLines(path).ToList() : new List<string>();
            lines.RemoveAll(l => l.Split(' ')[0] == key);
            lines.Add(key + " " + Input.GetAttributeValue("certificateHash") + " " + (Input.GetAttributeValue("certificateStoreName") ?? "MY"));
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path)));
            File.WriteAllLines(path, lines.ToArray());
        }
    }

    public sealed class ApplicationPoolCollection : ConfigurationElementCollectionBase<ApplicationPool>
    {
        internal ApplicationPoolCollection(XElement element) : base(element, "add") { }
        internal override ApplicationPool Wrap(XElement element) { return new ApplicationPool(element); }
        public ApplicationPool this[string name] { get { return Find("name", name); } }
    }

    public sealed class ApplicationPool : ConfigurationElement
    {
        internal ApplicationPool(XElement element) : base(element) { }

        public string Name
        {
            get { return (string)Element.Attribute("name"); }
            set { SetAttributeValue("name", value); }
        }

        public bool AutoStart
        {
            get { return (bool?)Element.Attribute("autoStart") ?? true; }
            set { SetAttributeValue("autoStart", value); }
        }

        public bool Enable32BitAppOnWin64
        {
            get { return (bool?)Element.Attribute("enable32BitAppOnWin64") ?? false; }
            set { SetAttributeValue("enable32BitAppOnWin64", value); }
        }

        public ApplicationPoolProcessModel ProcessModel { get { return new ApplicationPoolProcessModel(Child(Element, "processModel")); } }
    }

    public sealed class ApplicationPoolProcessModel : ConfigurationElement
    {
        internal ApplicationPoolProcessModel(XElement element) : base(element) { }

        public ProcessModelIdentityType IdentityType
        {
            get { string v = (string)Element.Attribute("identityType"); return v == null ? ProcessModelIdentityType.ApplicationPoolIdentity : (ProcessModelIdentityType)Enum.Parse(typeof(ProcessModelIdentityType), v); }
            set { SetAttributeValue("identityType", value.ToString()); }
        }

        public string UserName
        {
            get { return (string)Element.Attribute("userName"); }
            set { SetAttributeValue("userName", value); }
        }

        public string Password
        {
            get { return (string)Element.Attribute("password"); }
            set { SetAttributeValue("password", value); }
        }
    }
}
