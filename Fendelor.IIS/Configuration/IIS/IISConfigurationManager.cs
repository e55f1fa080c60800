/*
 * Applies or removes IIS settings described by a WebConfiguration, either passed in or
 * deserialized from XML. It walks the configuration's application pools, ISAPI extensions and
 * sites and hands each item to an IWebConfigurationManager chosen from the IIS version found in
 * the registry. Every item carries a Version number, and appliesToVersion lets it through when
 * that number is 0 or equals the detected version, so one configuration can hold settings for both
 * IIS 6 and IIS 7. Creation goes pools, extensions, then sites with their directories, files and
 * virtual directories; removal goes sites, pools, extensions. A site can also get its SSL
 * certificate binding set and a newly generated machineKey written into its Web.config.
 */
using System;
using System.IO;
using System.Text;
using System.Xml.Linq;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

using Fendelor.IO;
using Fendelor.Win32;
using Fendelor.Net;
using Fendelor.Reflection;
using Fendelor.Configuration.IIS.Managers;

namespace Fendelor.Configuration.IIS
{
    /// <summary>
    /// The detected manager, _iisVersion and _iis6CompressionSet live for the lifetime of the
    /// object, so the IIS 6 compression step runs once per instance, not once per call.
    /// </summary>
    public class IISConfigurationManager
    {

        /// <summary>
        /// Tracks the manager.
        /// </summary>
        private IWebConfigurationManager _manager = null;
        /// <summary>
        /// Gets the manager from the specific IIS version.
        /// </summary>
        /// <value>The manager.</value>
        private IWebConfigurationManager manager
        {
            get
            {
                // Detection runs once, on the first read of this property; appliesToVersion reads
                // it first, so _iisVersion is known before any item is filtered.
                if (_manager == null)
                {
                    // A missing InetStp VersionString throws. A present value is matched by
                    // substring, so a string containing "7" picks the IIS 7 manager before "6" is
                    // tested. If neither digit is found, _manager stays null and detection runs
                    // again on the next read.
                    object value = null;
                    if (RegistryManager.RegistryKeyValueExists("Software\\Microsoft\\InetStp", "VersionString", out value))
                    {
                        string versionString = (string)value;
                        if (versionString.IndexOf("7") > -1)
                        {
                            _manager = new IIS7WebConfigurationManager();
                            // _iisVersion is set together with the manager because
                            // appliesToVersion compares item versions against it.
                            _iisVersion = 7;
                        }
                        else if (versionString.IndexOf("6") > -1)
                        {
                            _manager = new IIS6WebConfigurationManager();
                            _iisVersion = 6;
                        }
                    }
                    else
                    {
                        throw new Exception("Unable to determine the IIS version.");
                    }
                }
                return _manager;
            }
        }

        /// <summary>
        /// Creates the web site.
        /// </summary>
        /// <param name="xml">The XML.</param>
        public void CreateWebSite(string xml)
        {
            // An empty string is rejected the same way as null, with ArgumentNullException.
            if (String.IsNullOrEmpty(xml))
                throw new ArgumentNullException("xml");

            // If deserialization yields null or an object that is not a WebConfiguration, the as
            // cast gives null and this becomes InvalidOperationException rather than a silent
            // no-op.
            WebConfiguration webConfiguration = getConfigurationFromXml(xml);
            if (webConfiguration != null)
                CreateWebSite(webConfiguration);
            else
                throw new InvalidOperationException("Unable to deserialize the xml.");
        }

        /// <summary>
        /// Creates the web site.
        /// </summary>
        /// <param name="config">The config.</param>
        public void CreateWebSite(WebConfiguration config)
        {
            if (config == null)
                throw new ArgumentNullException("config");
            updateConfiguration(config);
        }

        /// <summary>
        /// Deletes the web site.
        /// </summary>
        /// <param name="xml">The XML.</param>
        public void DeleteWebSite(string xml)
        {
            if (String.IsNullOrEmpty(xml))
                throw new ArgumentNullException("xml");

            WebConfiguration webConfiguration = getConfigurationFromXml(xml);
            if (webConfiguration != null)
                DeleteWebSite(webConfiguration);
            else
                throw new InvalidOperationException("Unable to deserialize the xml.");
        }

        /// <summary>
        /// Deletes the web site.
        /// </summary>
        /// <param name="config">The config.</param>
        public void DeleteWebSite(WebConfiguration config)
        {
            if (config == null)
                throw new ArgumentNullException("config");
            removeConfiguration(config);
        }

        /// <summary>
        /// Updates the physical path.
        /// </summary>
        /// <param name="webSite">The web site.</param>
        /// <param name="webVirtualDirectory">The web virtual directory.</param>
        /// <returns></returns>
        public bool UpdateVirtualDirectoryPath(WebSite webSite, WebVirtualDirectory webVirtualDirectory)
        {
            // Reading manager here runs IIS detection if no earlier call did, and the result comes
            // straight from the version-specific manager.
            return manager.SetVirtualDirectoryPath(webSite, webVirtualDirectory);
        }

        /// <summary>
        /// Updates the configuration.
        /// </summary>
        /// <param name="config">The config.</param>
        private void updateConfiguration(WebConfiguration config)
        {
            // Order is application pools, then ISAPI extensions, then sites; removeConfiguration
            // handles sites first.
            if (config.WebApplicationPools != null)
            {
                for (int n = 0; n < config.WebApplicationPools.Count; n++)
                {
                    if (appliesToVersion(config.WebApplicationPools[n].Version))
                        manager.SetApplicationPool(config.WebApplicationPools[n]);
                }
            }
            if (config.WebIsapiExtensions != null)
            {
                for (int n = 0; n < config.WebIsapiExtensions.Count; n++)
                {
                    // Environment variables in the path are expanded, so a path starting with
                    // %windir% becomes the full Windows path. The extension is registered only if
                    // that expanded file exists, and a missing file is skipped without error. The
                    // item is passed on with its Path unexpanded.
                    string path = Environment.ExpandEnvironmentVariables(config.WebIsapiExtensions[n].Path);
                    if (File.Exists(path) && appliesToVersion(config.WebIsapiExtensions[n].Version))
                        manager.SetIsapiExtension(config.WebIsapiExtensions[n]);
                }
            }
            if (config.WebSites != null)
            {
                for (int n = 0; n < config.WebSites.Count; n++)
                {
                    if (appliesToVersion(config.WebSites[n].Version))
                        updateWebSite(config.WebSites[n]);
                }
            }
        }

        /// <summary>
        /// Updates the web site.
        /// </summary>
        /// <param name="webSite">The web site.</param>
        private void updateWebSite(WebSite webSite)
        {
            // Sites sharing this site's port are stopped first. Starting this site waits until
            // every setting below has been applied, and happens only when ShouldStart is true.
            manager.StopWebSitesOnSamePort(webSite);

            // Runs before the certificate, compression and directory steps below, which all take
            // this site as their target.
            manager.SetWebSite(webSite);
            // Sets the Web site cert for ssl.
            if (webSite.AssignDefaultCert && webSite.EnableSsl && webSite.SslPort > 0)
                setCert(webSite);

            // Sets the compression (iis6)
            if (_iisVersion != 6 || _iis6CompressionSet == false)
            {
                // On IIS 6, compression is applied only for the first site this instance
                // processes, after which _iis6CompressionSet blocks it; on other versions every
                // site gets it. For example, with two IIS 6 sites the first sets it and the second
                // skips it.
                manager.SetHttpCompression(webSite);
                _iis6CompressionSet = true;
            }

            // Updates the site directories.
            updateDirectory(webSite, webSite);

            // Plain directories and files get the site as their parent. Virtual directories go
            // through updateVirtualDirectory, which makes itself the parent of its own children.
            // An item filtered out by version is not descended into.
            if (webSite.WebDirectories != null)
            {
                for (int n = 0; n < webSite.WebDirectories.Count; n++)
                {
                    if (appliesToVersion(webSite.WebDirectories[n].Version))
                        updateDirectory(webSite, webSite.WebDirectories[n]);
                }
            }
            if (webSite.WebFiles != null)
            {
                for (int n = 0; n < webSite.WebFiles.Count; n++)
                {
                    if (appliesToVersion(webSite.WebFiles[n].Version))
                        updateWebFile(webSite, webSite.WebFiles[n]);
                }
            }
            if (webSite.WebVirtualDirectories != null)
            {
                for (int n = 0; n < webSite.WebVirtualDirectories.Count; n++)
                {
                    if (appliesToVersion(webSite.WebVirtualDirectories[n].Version))
                        updateVirtualDirectory(webSite, webSite.WebVirtualDirectories[n]);
                }
            }

            // The machine key goes into the Web.config under the site's PhysicalPath after all
            // directory and file steps; nothing happens if that file does not exist.
            if (webSite.GenerateMachineKey)
                setMachineKey(webSite.PhysicalPath);

            if(webSite.ShouldStart) manager.StartWebSite(webSite);

        }

        /// <summary>
        /// Updates the directory.
        /// </summary>
        /// <param name="parent">The parent.</param>
        /// <param name="directory">The directory.</param>
        private void updateDirectory(WebVirtualDirectory parent, WebDirectory directory)
        {
            // Each setting is sent only when the directory asks for it. NoControl caching,
            // AllowExecution false or an empty default document list result in no manager call for
            // that setting.
            if (directory.CacheControl != WebDirectoryCacheControl.NoControl)
                manager.SetContentExpiration(parent, directory);
            if (directory.AllowExecution)
                manager.SetAllowExecution(parent, directory);
            if (directory.WebDefaultDocuments != null && directory.WebDefaultDocuments.Count > 0)
                manager.SetDefaultDocuments(parent, directory, directory.WebDefaultDocuments);
            // Error pages, headers and MIME types are filtered one by one by version, so a
            // directory can mix entries for different IIS versions.
            if (directory.WebErrorPages != null)
            {
                for (int n = 0; n < directory.WebErrorPages.Count; n++)
                {
                    if (appliesToVersion(directory.WebErrorPages[n].Version))
                        manager.SetErrorPage(parent, directory, directory.WebErrorPages[n]);
                }
            }
            if (directory.WebHttpHeaders != null)
            {
                for (int n = 0; n < directory.WebHttpHeaders.Count; n++)
                {
                    if (appliesToVersion(directory.WebHttpHeaders[n].Version))
                        manager.SetHttpHeader(parent, directory, directory.WebHttpHeaders[n]);
                }
            }
            if (directory.WebMimeTypes != null)
            {
                for (int n = 0; n < directory.WebMimeTypes.Count; n++)
                {
                    if (appliesToVersion(directory.WebMimeTypes[n].Version))
                        manager.SetMimeType(parent, directory, directory.WebMimeTypes[n]);
                }
            }

            // Auth settings
            updateWebContent(parent, directory);
        }

        /// <summary>
        /// Updates the virtual directory.
        /// </summary>
        /// <param name="parent">The parent.</param>
        /// <param name="directory">The directory.</param>
        private void updateVirtualDirectory(WebSite parent, WebVirtualDirectory directory)
        {
            // The virtual directory is created or updated before its own settings. It then becomes
            // the parent for its nested directories and files, whereas updateWebSite passes the
            // site as parent.
            manager.SetVirtualDirectory(parent, directory);
            updateDirectory(parent, directory);

            if (directory.WebDirectories != null)
            {
                for (int n = 0; n < directory.WebDirectories.Count; n++)
                {
                    if (appliesToVersion(directory.WebDirectories[n].Version))
                        updateDirectory(directory, directory.WebDirectories[n]);
                }
            }
            if (directory.WebFiles != null)
            {
                for (int n = 0; n < directory.WebFiles.Count; n++)
                {
                    if (appliesToVersion(directory.WebFiles[n].Version))
                        updateWebFile(directory, directory.WebFiles[n]);
                }
            }
        }

        /// <summary>
        /// Files carry only authentication settings here, so this forwards straight to
        /// updateWebContent.
        /// </summary>
        private void updateWebFile(WebVirtualDirectory parent, WebFile file)
        {
            updateWebContent(parent, file);
        }

        private void updateWebContent(WebVirtualDirectory parent, WebContent content)
        {
            // Auth is sent only when the content does not inherit it; with InheritedAuth true no
            // manager call is made.
            if (!content.InheritedAuth)
                manager.SetAuth(parent, content);
        }

        /// <summary>
        /// Removes the configuration.
        /// </summary>
        /// <param name="config">The config.</param>
        private void removeConfiguration(WebConfiguration config)
        {
            // Any item marked LeaveOnRemoval, or meant for another IIS version, is skipped.
            if (config.WebSites != null)
            {
                for (int n = 0; n < config.WebSites.Count; n++)
                {
                    if (appliesToVersion(config.WebSites[n].Version) && config.WebSites[n].LeaveOnRemoval == false)
                        manager.RemoveWebSite(config.WebSites[n]);
                }
            }
            if (config.WebApplicationPools != null)
            {
                for (int n = 0; n < config.WebApplicationPools.Count; n++)
                {
                    if (appliesToVersion(config.WebApplicationPools[n].Version) && config.WebApplicationPools[n].LeaveOnRemoval == false)
                        manager.RemoveApplicationPool(config.WebApplicationPools[n]);
                }
            }
            if (config.WebIsapiExtensions != null)
            {
                for (int n = 0; n < config.WebIsapiExtensions.Count; n++)
                {
                    if (appliesToVersion(config.WebIsapiExtensions[n].Version) && config.WebIsapiExtensions[n].LeaveOnRemoval == false)
                        manager.RemoveIsapiExtension(config.WebIsapiExtensions[n]);
                }
            }
        }

        /// <summary>
        /// Sets the cert.
        /// </summary>
        /// <param name="webSite">The web site.</param>
        private void setCert(WebSite webSite)
        {
            // The store is opened only when a CertSerial is given, and the finally closes it even
            // if a lookup or SetCert throws.
            X509Store store = null;
            try
            {
                byte[] hash = HttpApi.DoSslQuery(String.Format("0.0.0.0:{0}", webSite.SslPort));
                if (hash != null && hash.Length > 0)
                {
                    // Converts the hash into thumbprint form for the store lookup: BitConverter
                    // gives "AB-01-FF" and removing the dashes gives "AB01FF".
                    string str = BitConverter.ToString(hash).Replace("-", null);
                    bool hashAssigned = false;

                    // If we are to use a specific cert, check the current certificate for a match to avoid
                    // unnecessary changes to the SSL Site Setting.
                    if (!String.IsNullOrEmpty(webSite.CertSerial))
                    {
                        store = new X509Store(webSite.CertStore, StoreLocation.LocalMachine);
                        store.Open(OpenFlags.ReadOnly);

                        X509CertificateCollection certificates = store.Certificates.Find(X509FindType.FindByThumbprint, str, false);
                        // hashAssigned is true only when the bound thumbprint is found in
                        // CertStore and that certificate's serial equals CertSerial, ignoring
                        // case.
                        hashAssigned = (certificates != null && certificates.Count > 0
                            && String.Compare(((X509Certificate2)certificates[0]).SerialNumber, webSite.CertSerial, StringComparison.InvariantCultureIgnoreCase) == 0);

                        // Otherwise the certificate that CertSerial names is bound.
                        X509Certificate2Collection named = store.Certificates.Find(X509FindType.FindBySerialNumber, webSite.CertSerial, false);
                        // If CertSerial is not found in the store, str keeps the currently bound
                        // thumbprint, so SetCert rewrites the existing binding.
                        if (!hashAssigned && named.Count > 0)
                            str = named[0].Thumbprint;
                    }

                    // Without a CertSerial, hashAssigned stays false, so SetCert is called with
                    // the hash already bound on that port.
                    if (!hashAssigned)
                    {
                        manager.SetCert(webSite, str);
                    }
                }
            }
            finally
            {
                if (store != null)
                    store.Close();
            }
        }

        /// <summary>
        /// Gets the configuration from XML.
        /// </summary>
        /// <param name="xml">The XML.</param>
        /// <returns></returns>
        private WebConfiguration getConfigurationFromXml(string xml)
        {
            // Returns null when the deserialized object is not a WebConfiguration; the public
            // callers turn that into InvalidOperationException.
            return XmlSerialization.DeserializeFromXml(xml, typeof(WebConfiguration)) as WebConfiguration;
        }

        /// <summary>
        /// Appliesto versions.
        /// </summary>
        /// <param name="version">The version.</param>
        /// <returns></returns>
        private bool appliesToVersion(int version)
        {
            // Version 0 accepts the item for any IIS version without running detection. Any other
            // value goes through manager, which may throw if IIS is not found, and must equal
            // _iisVersion; for example, an item marked 6 is skipped on IIS 7. A null manager
            // rejects the item.
            return version == 0 || (manager != null && version == _iisVersion);
        }

        /// <summary>
        /// Sets the machine key.
        /// </summary>
        /// <param name="rootPath">The root path.</param>
        private void setMachineKey(string rootPath)
        {
            // A missing path or missing Web.config leaves everything unchanged. An existing
            // machineKey element keeps its other attributes, and only the four set below are
            // overwritten.
            if (!String.IsNullOrEmpty(rootPath))
            {
                string config = Path.Combine(rootPath, "Web.config");
                if (File.Exists(config))
                {
                    // Names are looked up without a namespace, and only among direct children:
                    // system.web under the root and machineKey under system.web. Missing elements
                    // are appended.
                    XElement root = XElement.Load(config);
                    if (root != null)
                    {
                        XElement system_web = addOrGetElement(root, "system.web");
                        XElement machineKey = addOrGetElement(system_web, "machineKey");
                        if (machineKey != null)
                        {
                            // validationKey gets 128 hex characters and decryptionKey 48, which
                            // fit the SHA1 and 3DES algorithms named on the next lines.
                            addOrSetAttribute(machineKey, "validationKey", generateKey(KeySize.SHA1));
                            addOrSetAttribute(machineKey, "decryptionKey", generateKey(KeySize.TripleDES));
                            addOrSetAttribute(machineKey, "validation", "SHA1");
                            addOrSetAttribute(machineKey, "decryption", "3DES");
                            // The read-only attribute is cleared first so Save can overwrite the
                            // file.
                            FileManager.RemoveReadOnly(config);
                            root.Save(config);
                        }

                    }
                }
            }
        }

        /// <summary>
        /// Adds or gets the element.
        /// </summary>
        /// <param name="parent">The parent.</param>
        /// <param name="elementName">Name of the element.</param>
        /// <returns></returns>
        private XElement addOrGetElement(XElement parent, string elementName)
        {
            // Returns null only when parent is null. Otherwise it returns the first direct child
            // with that name, or a new empty child appended to parent.
            XElement xElement = null;
            if (parent != null)
            {
                xElement = parent.Element(elementName);
                if (xElement == null)
                {
                    xElement = new XElement(elementName);
                    parent.Add(xElement);
                }
            }
            return xElement;
        }

        /// <summary>
        /// Adds or sets the attribute.
        /// </summary>
        /// <param name="element">The element.</param>
        /// <param name="attributeName">Name of the attribute.</param>
        /// <param name="attributeValue">The attribute value.</param>
        private void addOrSetAttribute(XElement element, string attributeName, string attributeValue)
        {
            // element must not be null. An existing attribute keeps its place and only its value
            // changes.
            XAttribute attribute = element.Attribute(attributeName);
            if (attribute == null)
            {
                attribute = new XAttribute(attributeName, attributeValue);
                element.Add(attribute);
            }
            else
            {
                attribute.Value = attributeValue;
            }
        }

        /// <summary>
        /// Generates the key.
        /// </summary>
        /// <param name="keySize">Size of the key.</param>
        /// <returns></returns>
        private string generateKey(KeySize keySize)
        {
            // The enum value is the key length in hex characters, so half that many random bytes
            // are drawn: SHA1 = 128 gives 64 bytes and TripleDES = 48 gives 24 bytes.
            int size = (int)keySize;
            Byte[] data = new Byte[size / 2];

            new RNGCryptoServiceProvider().GetBytes(data);

            //create the actual key
            StringBuilder key = new StringBuilder(size);
            for (int i = 0; i < data.Length; i++)
            {
                // Each byte becomes two uppercase hex digits, so 0x0A gives "0A" and the final
                // string length equals size.
                key.Append(String.Format("{0:X2}", data[i]));
            }

            //return the key
            return key.ToString();
        }

        /// <summary>
        /// Stays 0 until manager runs detection; items with version 0 never read it.
        /// </summary>
        private int _iisVersion;
        /// <summary>
        /// Becomes true after the first SetHttpCompression call and is only consulted when
        /// _iisVersion is 6.
        /// </summary>
        private bool _iis6CompressionSet = false;

        private enum KeySize
        {
            TripleDES = 48,
            AES = 64,
            SHA1 = 128
        }

    }

}
