/*
 * These tests run IISConfigurationManager end to end and check the files and values it leaves
 * behind: applicationHost.config, the state file, SSL bindings, the site's Web.config and metabase
 * data. xUnit builds a fresh class instance for each test. So the constructor points three
 * environment variables at files in a new temporary folder, and Dispose deletes that folder
 * afterwards. The IIS version comes from a registry value that outlives any single test, so each
 * test that runs IISConfigurationManager sets or clears it first. Xml writes one site description
 * whose Version attributes must match that registry value. With 7.5 the tests expect
 * applicationHost.config output, and with 6.0 metabase output.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Linq;
using Fendelor.Configuration.IIS;
using Fendelor.Net;
using Microsoft.Win32;
using Windows.Services.Iis.Metabase;
using Xunit;

namespace Fendelor.IIS.Tests
{
    /// <summary>
    /// Runs IISConfigurationManager on the IIS stand-ins, in a folder of its own: the IIS version is
    /// HKLM\Software\Microsoft\InetStp VersionString in the test registry (MONO_REGISTRY_PATH).
    /// </summary>
    public class IISConfigurationManagerTests : IDisposable
    {
        /// <summary>
        /// A new GUID per instance, and xUnit creates a new instance for every test method, so no
        /// two tests share configuration, state or binding files.
        /// </summary>
        readonly string folder = Path.Combine(Path.GetTempPath(), "iis-" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// Environment variables are process-wide, so each instance repoints them at its own folder
        /// before any code under test reads them.
        /// </summary>
        public IISConfigurationManagerTests()
        {
            Directory.CreateDirectory(Path.Combine(folder, "site"));
            // The Web.config has to exist because GenerateMachineKey='true' is expected to add a
            // machineKey element to it; the IIS 7 test reads that element back.
            File.WriteAllText(Path.Combine(folder, "site", "Web.config"), "<configuration />");
            Environment.SetEnvironmentVariable("IIS_APPLICATIONHOST_CONFIG", Path.Combine(folder, "applicationHost.config"));
            Environment.SetEnvironmentVariable("HTTPSYS_SSL_BINDINGS", Path.Combine(folder, "sslbindings.txt"));
            Environment.SetEnvironmentVariable("IIS_METABASE_FILE", Path.Combine(folder, "MetaBase.xml"));
        }

        public void Dispose()
        {
            Directory.Delete(folder, true);
        }

        /// <summary>
        /// CreateSubKey opens the key, or creates it if missing. A null version removes the value,
        /// and the false argument to DeleteValue stops it throwing when the value is already gone.
        /// </summary>
        static void SetIisVersion(string version)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"Software\Microsoft\InetStp"))
            {
                if (version == null) key.DeleteValue("VersionString", false);
                else key.SetValue("VersionString", version);
            }
        }

        /// <summary>
        /// Every test uses this same description. The version argument stamps both the pool and the
        /// site, so Xml(7) suits a 7.5 registry value and Xml(6) does not. Tests change single
        /// attributes with string Replace.
        /// </summary>
        string Xml(int version)
        {
            return @"<WebConfiguration>
  <WebApplicationPools><WebApplicationPool Name='ShopPool' AutoStart='true' UserName='svc' Password='pw' Version='" + version + @"' /></WebApplicationPools>
  <WebSites>
    <WebSite Version='" + version + @"' Id='2' Path='Shop' Port='8080' SslPort='8443' EnableSsl='true' AssignDefaultCert='true' CertStore='MY'
             AppPool='ShopPool' PhysicalPath='" + Path.Combine(folder, "site") + @"' ShouldStart='true' DynamicCompression='true'
             GenerateMachineKey='true' AnonymousAuth='true' WindowsAuth='true' CacheControl='UseMaxAge' CacheExpiration='7'>
      <WebDefaultDocuments><WebDefaultDocument Name='index.html' /><WebDefaultDocument Name='default.aspx' /></WebDefaultDocuments>
      <WebErrorPages><WebErrorPage StatusCode='404' Path='/errors/404.html' /></WebErrorPages>
      <WebHttpHeaders><WebHttpHeader Name='X-Shop' Value='1' /></WebHttpHeaders>
      <WebMimeTypes><WebMimeType Extension='.json' ContentType='application/json' /></WebMimeTypes>
      <WebDirectories><WebDirectory Path='images' AllowExecution='true' InheritedAuth='true' /></WebDirectories>
      <WebVirtualDirectories><WebVirtualDirectory Path='api' AppPool='ShopPool' PhysicalPath='/srv/api' BasicAuth='true' /></WebVirtualDirectories>
    </WebSite>
  </WebSites>
</WebConfiguration>";
        }

        /// <summary>
        /// Reloads from disk on every call, so assertions see what CommitChanges actually wrote.
        /// </summary>
        XElement HostConfig() { return XElement.Load(Path.Combine(folder, "applicationHost.config")); }

        [Fact]
        public void CreatesAndDeletesAWebSiteOnIis7()
        {
            SetIisVersion("Version 7.5");
            HttpApi.DoSslSet(Guid.NewGuid(), StoreName.My, new byte[] { 0xAB, 0x01 }, "0.0.0.0:8443");
            new IISConfigurationManager().CreateWebSite(Xml(7));

            XElement config = HostConfig();
            XElement site = config.Descendants("site").Single();
            Assert.Equal("Shop", (string)site.Attribute("name"));
            // Port='8080' and SslPort='8443' with EnableSsl='true' are expected as an http binding
            // and then an https binding, each with an empty host name.
            Assert.Equal(new[] { "http *:8080:", "https *:8443:" }, site.Descendants("binding").Select(b => b.Attribute("protocol").Value + " " + b.Attribute("bindingInformation").Value));
            // The virtual directory's Path 'api' is expected as the application path '/api', and
            // its pool comes from the AppPool attribute.
            Assert.Equal("ShopPool", (string)site.Elements("application").Single(a => (string)a.Attribute("path") == "/api").Attribute("applicationPool"));
            XElement pool = config.Descendants("applicationPools").Single().Element("add");
            // The pool gives a UserName and Password, and its identity is expected as
            // SpecificUser.
            Assert.Equal("SpecificUser", (string)pool.Element("processModel").Attribute("identityType"));

            // Site-level settings are expected under a location whose path is the site name.
            // Subdirectories get 'Shop/images' and 'Shop/api'.
            XElement root = config.Elements("location").Single(l => (string)l.Attribute("path") == "Shop").Element("system.webServer");
            Assert.Equal(new[] { "index.html", "default.aspx" }, root.Element("defaultDocument").Descendants("add").Select(a => a.Attribute("value").Value));
            Assert.Equal("/errors/404.html", (string)root.Element("httpErrors").Element("error").Attribute("path"));
            Assert.Equal("1", (string)root.Element("httpProtocol").Descendants("add").Single().Attribute("value"));
            Assert.Equal("application/json", (string)root.Element("staticContent").Element("mimeMap").Attribute("mimeType"));
            // CacheExpiration='7' with UseMaxAge is expected as TimeSpan text for seven days, in
            // days.hours:minutes:seconds form.
            Assert.Equal("7.00:00:00", (string)root.Element("staticContent").Element("clientCache").Attribute("cacheControlMaxAge"));
            Assert.Equal("true", (string)root.Descendants("windowsAuthentication").Single().Attribute("enabled"));
            Assert.Equal("true", (string)root.Element("urlCompression").Attribute("doDynamicCompression"));
            // AllowExecution='true' on the images directory is expected to widen its handler
            // access policy to include Execute.
            Assert.Equal("Read, Execute, Script", (string)config.Elements("location").Single(l => (string)l.Attribute("path") == "Shop/images").Descendants("handlers").Single().Attribute("accessPolicy"));
            // With InheritedAuth='true', the directory's location is expected to have no
            // anonymousAuthentication element of its own.
            Assert.Null(config.Elements("location").Single(l => (string)l.Attribute("path") == "Shop/images").Descendants("anonymousAuthentication").FirstOrDefault());
            Assert.Equal("true", (string)config.Elements("location").Single(l => (string)l.Attribute("path") == "Shop/api").Descendants("basicAuthentication").Single().Attribute("enabled"));
            // The state file holds one name, tab, state line per site, and this site is the only
            // one. Trim drops the line ending that WriteAllLines adds, so 'Shop', a tab and
            // 'Started' plus a newline gives 'Started'; that state follows from
            // ShouldStart='true'.
            Assert.Equal("Started", File.ReadAllText(Path.Combine(folder, "applicationHost.config.state")).Split('\t')[1].Trim());
            Assert.Equal(128, XElement.Load(Path.Combine(folder, "site", "Web.config")).Descendants("machineKey").Single().Attribute("validationKey").Value.Length);
            // The pre-set hash is expected to still be bound, so creating the site leaves an
            // existing SSL binding alone.
            Assert.Equal(new byte[] { 0xAB, 0x01 }, HttpApi.DoSslQuery("0.0.0.0:8443"));

            // A known virtual directory returns true and has its new physical path saved. An
            // unknown one returns false.
            Assert.True(new IISConfigurationManager().UpdateVirtualDirectoryPath(new WebSite { Path = "Shop" }, new WebVirtualDirectory { Path = "api", PhysicalPath = "/srv/api2" }));
            Assert.False(new IISConfigurationManager().UpdateVirtualDirectoryPath(new WebSite { Path = "Shop" }, new WebVirtualDirectory { Path = "none", PhysicalPath = "/x" }));
            Assert.Contains("/srv/api2", HostConfig().ToString());

            // The Replace adds LeaveOnRemoval only to the pool element, because the site's
            // AppPool='ShopPool' does not contain the text Name='ShopPool'.
            new IISConfigurationManager().DeleteWebSite(Xml(7).Replace("Name='ShopPool'", "Name='ShopPool' LeaveOnRemoval='true'"));
            Assert.Empty(HostConfig().Descendants("site"));
            // With LeaveOnRemoval set, the site is removed but the pool's add element is expected
            // to stay.
            Assert.Single(HostConfig().Descendants("applicationPools").Single().Elements("add"));
        }

        [Fact]
        public void CertSerialBindsTheCertificateItNames()
        {
            SetIisVersion("Version 7.5");
            string der = Path.Combine(folder, "shop.cer");
            // WaitForExit makes sure openssl has written the DER file before it is loaded. The key
            // file it also writes is never read by the test.
            System.Diagnostics.Process.Start("openssl", "req -x509 -newkey rsa:2048 -nodes -subj /CN=shop -days 1 -outform DER -keyout "
                + Path.Combine(folder, "shop.key") + " -out " + der).WaitForExit();
            X509Certificate2 certificate = new X509Certificate2(der);
            X509Store store = new X509Store("MY", StoreLocation.LocalMachine);
            store.Open(OpenFlags.ReadWrite);
            store.Add(certificate);
            store.Close();
            // This is the same pre-set binding as in the IIS 7 test. Here, though, naming the
            // certificate by serial number is expected to replace it.
            HttpApi.DoSslSet(Guid.NewGuid(), StoreName.My, new byte[] { 0xAB, 0x01 }, "0.0.0.0:8443");

            new IISConfigurationManager().CreateWebSite(Xml(7).Replace("CertStore='MY'", "CertStore='MY' CertSerial='" + certificate.SerialNumber + "'"));
            // GetCertHash gives the certificate's SHA-1 hash bytes, which are expected in place of
            // the pre-set 0xAB 0x01.
            Assert.Equal(certificate.GetCertHash(), HttpApi.DoSslQuery("0.0.0.0:8443"));
            // Takes the certificate back out of the LocalMachine MY store it was added to.
            store.Open(OpenFlags.ReadWrite);
            store.Remove(certificate);
            store.Close();
        }

        [Fact]
        public void ItemsForAnotherIisVersionAreSkipped()
        {
            SetIisVersion("Version 7.5");
            // The registry says 7.5 but every item is stamped Version='6', so nothing is expected
            // to be written, not even an empty applicationHost.config.
            new IISConfigurationManager().CreateWebSite(Xml(6));
            Assert.False(File.Exists(Path.Combine(folder, "applicationHost.config")));
        }

        [Fact]
        public void CreatesAndDeletesAWebSiteOnIis6()
        {
            SetIisVersion("Version 6.0");
            string site = Path.Combine(folder, "site");
            // The two extension paths point at files in the site folder: this empty a.dll with
            // Allowed='true', and the constructor's Web.config with no Allowed attribute.
            File.WriteAllText(Path.Combine(site, "a.dll"), "");
            string xml = Xml(6).Replace("<WebSites>", "<WebIsapiExtensions><WebIsapiExtension Version='6' Path='" + Path.Combine(site, "a.dll")
                + "' Allowed='true' /><WebIsapiExtension Version='6' Path='" + Path.Combine(site, "Web.config") + "' /></WebIsapiExtensions><WebSites>");
            new IISConfigurationManager().CreateWebSite(xml);

            MSAdminBaseClass metabase = new MSAdminBaseClass();
            // Metabase values are read by numeric id under '/W3SVC/' plus the site Id, so Id='2'
            // gives '/W3SVC/2', with ROOT and its subdirectories beneath it.
            Assert.Equal("Shop", metabase.GetMetabaseData(1015, "/W3SVC/2"));
            Assert.Equal(new[] { ":8080:" }, metabase.GetMetabaseData(1023, "/W3SVC/2"));
            Assert.Equal(Path.Combine(folder, "site"), metabase.GetMetabaseData(3001, "/W3SVC/2/ROOT"));
            Assert.Equal("index.html,default.aspx", metabase.GetMetabaseData(6006, "/W3SVC/2/ROOT"));
            Assert.Equal(new[] { "404,*,FILE,/errors/404.html" }, metabase.GetMetabaseData(6008, "/W3SVC/2/ROOT"));
            Assert.Equal(new[] { ".json,application/json" }, metabase.GetMetabaseData(6015, "/W3SVC/2/ROOT"));
            Assert.Equal("D, 0x93a80", metabase.GetMetabaseData(6002, "/W3SVC/2/ROOT"));
            Assert.Equal(5u, metabase.GetMetabaseData(6000, "/W3SVC/2/ROOT"));
            Assert.Equal(0x205u, metabase.GetMetabaseData(6016, "/W3SVC/2/ROOT/images"));
            Assert.Equal("ShopPool", metabase.GetMetabaseData(9101, "/W3SVC/2/ROOT/api"));
            Assert.Equal("svc", metabase.GetMetabaseData(7001, "/W3SVC/AppPools/ShopPool"));
            Assert.Equal(1u, metabase.GetMetabaseData(1012, "/W3SVC/2"));

            Assert.Equal(2, ((string[])metabase.GetMetabaseData(2168, "/W3SVC")).Length);

            new IISConfigurationManager().DeleteWebSite(xml);
            Assert.Null(metabase.GetMetabaseData(1015, "/W3SVC/2"));
            Assert.Null(metabase.GetMetabaseData(7001, "/W3SVC/AppPools/ShopPool"));
            // After deletion, the list at this id is expected as a single empty string, not null.
            Assert.Equal(new[] { "" }, metabase.GetMetabaseData(2168, "/W3SVC"));
            // A second create and delete checks that the cycle can be repeated and still leaves no
            // site behind.
            new IISConfigurationManager().CreateWebSite(xml);
            new IISConfigurationManager().DeleteWebSite(xml);
            Assert.Null(metabase.GetMetabaseData(1015, "/W3SVC/2"));
        }

        [Fact]
        public void WithoutAnIisVersionNothingIsConfigured()
        {
            SetIisVersion(null);
            // xUnit's Assert.Throws matches the exact type, so without a version value the manager
            // must throw System.Exception itself, not a subclass.
            Exception error = Assert.Throws<Exception>(() => new IISConfigurationManager().CreateWebSite(Xml(0)));
            Assert.Equal("Unable to determine the IIS version.", error.Message);
            // With no version set and a root element other than WebConfiguration, DeleteWebSite
            // must throw exactly InvalidOperationException.
            Assert.Throws<InvalidOperationException>(() => new IISConfigurationManager().DeleteWebSite("<NotAConfiguration />"));
        }

        [Fact]
        public void SslBindingsAreSetQueriedAndDeleted()
        {
            Assert.Null(HttpApi.DoSslQuery("127.0.0.1:9443"));
            // DoSslSet returns true when it adds a binding. It returns false when the address
            // already has one, and the first hash stays bound.
            Assert.True(HttpApi.DoSslSet(Guid.NewGuid(), StoreName.My, new byte[] { 1, 2, 3 }, "127.0.0.1:9443"));
            Assert.False(HttpApi.DoSslSet(Guid.NewGuid(), StoreName.My, new byte[] { 4 }, "127.0.0.1:9443"));
            Assert.Equal(new byte[] { 1, 2, 3 }, HttpApi.DoSslQuery("127.0.0.1:9443"));
            HttpApi.DoSslDelete("127.0.0.1:9443");
            Assert.Null(HttpApi.DoSslQuery("127.0.0.1:9443"));
            // Deleting an address that has no binding is expected to throw rather than do nothing.
            Assert.Throws<InvalidOperationException>(() => HttpApi.DoSslDelete("127.0.0.1:9443"));
        }

        [Fact]
        public void MetabaseDataRoundTripsEachType()
        {
            MSAdminBaseClass metabase = new MSAdminBaseClass();
            // One id per value type (string, uint, byte array and string array), and each reads
            // back as the same type.
            metabase.SetMetabaseData(1015, "/", "text");
            metabase.SetMetabaseData(1017, "/", 7u);
            metabase.SetMetabaseData(5506, "/", new byte[] { 9, 8 });
            metabase.SetMetabaseData(1023, "/", new[] { ":80:", ":81:" });
            Assert.Equal("text", metabase.GetMetabaseData(1015, "/"));
            Assert.Equal(7u, metabase.GetMetabaseData(1017, "/"));
            Assert.Equal(new byte[] { 9, 8 }, metabase.GetMetabaseData(5506, "/"));
            Assert.Equal(new[] { ":80:", ":81:" }, metabase.GetMetabaseData(1023, "/"));
            // An id never set on the path reads back as null.
            Assert.Null(metabase.GetMetabaseData(1016, "/"));
        }
    }
}
