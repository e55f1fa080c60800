/*
 * Applies web site settings to IIS 7 and later through Microsoft.Web.Administration's
 * ServerManager. Each public method that does work opens its own ServerManager, finds or creates
 * the site, application, virtual directory or application pool, or opens a section of
 * applicationHost.config at a location path. It then changes values and mostly ends with
 * CommitChanges. Sites are looked up by using WebSite.Path as the IIS site name. SetWebSite stores
 * the site in _site, and getConfigPath needs it to build paths for content nested under a virtual
 * directory, so SetWebSite must run before those directory-level setters.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Microsoft.Web.Administration;
using Fendelor.Parsing;

namespace Fendelor.Configuration.IIS.Managers
{
	/// <summary>
	/// Each public method works alone on a fresh ServerManager, so changes from one call are
	/// committed before the next call reads the configuration.
	/// </summary>
	internal sealed class IIS7WebConfigurationManager : IWebConfigurationManager
	{
		/// <summary>
		/// Returns true when the site is already started or starting, when Start leaves it started
		/// or starting, or when Start throws ServerManagerException. Returns false when no site is
		/// named webSite.Path or when Start ends in another state. Nothing is committed, because
		/// Start acts on the running server and not on stored configuration.
		/// </summary>
		public bool StartWebSite(WebSite webSite)
		{
			bool result = false;

			using (ServerManager serverManager = new ServerManager())
			{
				Microsoft.Web.Administration.Site site = serverManager.Sites[webSite.Path];

				if (site != null)
				{
					if (site.State != ObjectState.Started && site.State != ObjectState.Starting)
					{
						try
						{
							site.Start();
							// State is read again after Start, and Starting counts as success
							// because the start may still be in progress when Start returns.
							result = site.State == ObjectState.Started || site.State == ObjectState.Starting;
						}
						catch (ServerManagerException)
						{
							// web site is already started
							result = true;
						}
					}
					else
					{
						// web site is already started or starting
						result = true;
					}
				}
			}

			return result;
		}

		public void StopWebSitesOnSamePort(WebSite webSite)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				bool commitChanges = false;

				string httpPort = string.Format(":{0}:", webSite.Port);
				// The SSL pattern is built every time but only tested when EnableSsl is set.
				string httpsPort = string.Format(":{0}:", webSite.SslPort);

				IEnumerable<Microsoft.Web.Administration.Site> discoveredWebSites = serverManager.Sites.Where(s => s.Id != webSite.Id && s.Bindings.Count > 0 && s.Bindings.Any(b => { return b.BindingInformation.IndexOf(httpPort) > -1 || (webSite.EnableSsl && b.BindingInformation.IndexOf(httpsPort) > -1); }));

				foreach (Microsoft.Web.Administration.Site discoveredWebSite in discoveredWebSites)
				{
					if (discoveredWebSite.ServerAutoStart)
					{
						discoveredWebSite.ServerAutoStart = false;
						commitChanges = true;
					}

					if (discoveredWebSite.State == ObjectState.Started || discoveredWebSite.State == ObjectState.Starting)
					{
						discoveredWebSite.Stop();
					}
				}

				// Only the ServerAutoStart change is stored configuration, so a commit is needed
				// only when at least one site had it turned on; Stop takes effect immediately.
				if (commitChanges)
				{
					serverManager.CommitChanges();
				}
			}
		}

		/// <summary>
		/// Creates or updates the site named webSite.Path with the given Id and auto-start on. It
		/// gives the site a root application "/" on the requested pool, a root virtual directory
		/// "/" pointing at PhysicalPath, and HTTP/HTTPS bindings, and then commits everything at
		/// once. A null webSite throws ArgumentNullException.
		/// </summary>
		public void SetWebSite(WebSite webSite)
		{
			if (webSite == null)
			{
				throw new ArgumentNullException("webSite");
			}

			// _site is assigned before any ServerManager work, so it holds this site even if the
			// commit below throws; getConfigPath reads it later.
			_site = webSite;

			using (ServerManager serverManager = new ServerManager())
			{
				string DEFAULT_APP_BASE_PATH = "/";

				Microsoft.Web.Administration.Site site = serverManager.Sites[webSite.Path];
				if (site == null)
				{
					site = serverManager.Sites.CreateElement();
					site.Id = webSite.Id;
					site.Name = webSite.Path;
					site.ServerAutoStart = true;
					serverManager.Sites.Add(site);
				}
				else
				{
					// An existing site keeps its name, but its Id is overwritten with webSite.Id.
					site.Id = webSite.Id;
					site.ServerAutoStart = true;
				}

				Microsoft.Web.Administration.Application app = site.Applications[DEFAULT_APP_BASE_PATH];
				if (app == null)
				{
					app = site.Applications.CreateElement();
					app.Path = DEFAULT_APP_BASE_PATH;
					site.Applications.Add(app);
				}

				app.ApplicationPoolName = webSite.AppPool;

				Microsoft.Web.Administration.VirtualDirectory vDir = app.VirtualDirectories[DEFAULT_APP_BASE_PATH];
				if (vDir == null)
				{
					vDir = app.VirtualDirectories.CreateElement();
					vDir.Path = DEFAULT_APP_BASE_PATH;
					app.VirtualDirectories.Add(vDir);
				}

				vDir.PhysicalPath = webSite.PhysicalPath;

				if (site.Bindings.Count > 0)
				{
					foreach (Binding binding in site.Bindings)
					{
						if (string.Compare(binding.Protocol, "http", StringComparison.OrdinalIgnoreCase) == 0 && webSite.Port > 0)
						{
							binding.BindingInformation = string.Format("*:{0}:", webSite.Port);
						}
						else if (string.Compare(binding.Protocol, "https", StringComparison.OrdinalIgnoreCase) == 0 && webSite.EnableSsl && webSite.SslPort > 0)
						{
							binding.BindingInformation = string.Format("*:{0}:", webSite.SslPort);
						}
					}
				}
				else
				{
					// create bindings
					Binding binding = null;

					// A site with no bindings gets http only when Port > 0 and https only when
					// EnableSsl is set and SslPort > 0, so the site can end up with no bindings at
					// all.
					if (webSite.Port > 0)
					{
						// http
						binding = site.Bindings.CreateElement();
						binding.Protocol = "http";
						binding.BindingInformation = string.Format("*:{0}:", webSite.Port);
						site.Bindings.Add(binding);
					}

					if (webSite.EnableSsl && webSite.SslPort > 0)
					{
						// https
						binding = site.Bindings.CreateElement();
						binding.Protocol = "https";
						binding.BindingInformation = string.Format("*:{0}:", webSite.SslPort);
						site.Bindings.Add(binding);
					}
				}

				serverManager.CommitChanges();
			}
		}

		/// <summary>
		/// Replaces the default document list at the location path: turns the feature on, clears
		/// every inherited or existing entry, then adds the documents in the order given. An empty
		/// collection leaves the feature enabled with an empty list.
		/// </summary>
		public void SetDefaultDocuments(WebVirtualDirectory parent, WebDirectory directory, Collection<WebDefaultDocument> documents)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				// Settings are written as location entries in applicationHost.config for this
				// path, not into the site's own web.config.
				string configPath = getConfigPath(parent, directory);
				Microsoft.Web.Administration.Configuration config = serverManager.GetApplicationHostConfiguration();
				ConfigurationSection section = config.GetSection("system.webServer/defaultDocument", configPath);

				section.SetAttributeValue("enabled", true);
				ConfigurationElementCollection collection = section.GetCollection("files");
				collection.Clear();

				for (int index = 0; index < documents.Count; index++)
				{
					ConfigurationElement element = collection.CreateElement("add");
					element["value"] = documents[index].Name;
					collection.Add(element);
				}

				serverManager.CommitChanges();
			}
		}

		/// <summary>
		/// Adds or updates one custom error entry at the location path. Nothing happens unless
		/// errorPage is non-null, has a path and has a positive StatusCode. An entry with the same
		/// status and sub-status is reused; otherwise a new "error" element is built and added. The
		/// raw values for errorMode and responseMode are written as given.
		/// </summary>
		public void SetErrorPage(WebVirtualDirectory parent, WebDirectory directory, WebErrorPage errorPage)
		{
			if (errorPage != null && !string.IsNullOrEmpty(errorPage.Path) && errorPage.StatusCode > 0)
			{
				using (ServerManager serverManager = new ServerManager())
				{
					string configPath = getConfigPath(parent, directory);

					Microsoft.Web.Administration.Configuration config = serverManager.GetApplicationHostConfiguration();
					ConfigurationSection section = config.GetSection("system.webServer/httpErrors", configPath);
					ConfigurationElementCollection collection = section.GetCollection();
					collection["errorMode"] = 1;

					// Status and sub-status are compared as strings, so StatusCode 404 with
					// SubStatusCode 0 matches an entry whose attributes render as "404" and "0".
					var existingErrors = collection.Select(error => new { error = error, code = error.GetAttributeValue("statusCode").ToString() }).Select(b => new { errorEntry = b, subCode = b.error.GetAttributeValue("subStatusCode").ToString() });
					var current = existingErrors.Where(b => b.errorEntry.code == errorPage.StatusCode.ToString() && b.subCode == errorPage.SubStatusCode.ToString()).Select(b => b.errorEntry.error);

					ConfigurationElement errorConfig = null;

					if (current.Count() > 0)
					{
						// already exists
						errorConfig = current.First();
					}
					else
					{
						// create new
						errorConfig = collection.CreateElement("error");
					}

					errorConfig["statusCode"] = errorPage.StatusCode;
					errorConfig["path"] = errorPage.Path;
					errorConfig["subStatusCode"] = errorPage.SubStatusCode;
					errorConfig["prefixLanguageFilePath"] = string.Empty;
					errorConfig["responseMode"] = 0;

					// current is a lazy query and is evaluated again here; a newly created element
					// is not in the collection until Add, so the count is still zero and Add runs
					// exactly once.
					if (current.Count() == 0)
					{
						collection.Add(errorConfig);
					}

					serverManager.CommitChanges();
				}
			}
		}

		/// <summary>
		/// Upserts one custom response header at the location path. The name is matched
		/// case-insensitively, and only the first match has its value replaced.
		/// </summary>
		public void SetHttpHeader(WebVirtualDirectory parent, WebDirectory directory, WebHttpHeader httpHeader)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				string configPath = getConfigPath(parent, directory);

				Microsoft.Web.Administration.Configuration config = serverManager.GetApplicationHostConfiguration();
				ConfigurationSection section = config.GetSection("system.webServer/httpProtocol", configPath);

				ConfigurationElementCollection collection = section.GetCollection("customHeaders");
				IEnumerable<ConfigurationElement> currentHeaders = collection.Where(header => string.Compare(header.GetAttributeValue("name").ToString(), httpHeader.Name, StringComparison.InvariantCultureIgnoreCase) == 0);

				if (currentHeaders.Count() > 0)
				{
					// already exists
					ConfigurationElement current = currentHeaders.First();
					current.SetAttributeValue("value", httpHeader.Value);
				}
				else
				{
					// create new
					ConfigurationElement element = collection.CreateElement("add");
					element.SetAttributeValue("name", httpHeader.Name);
					element.SetAttributeValue("value", httpHeader.Value);
					collection.Add(element);
				}

				serverManager.CommitChanges();
			}
		}

		/// <summary>
		/// Upserts the MIME mapping for one file extension at the location path.
		/// </summary>
		public void SetMimeType(WebVirtualDirectory parent, WebDirectory directory, WebMimeType mimeType)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				string configPath = getConfigPath(parent, directory);

				Microsoft.Web.Administration.Configuration config = serverManager.GetApplicationHostConfiguration();
				ConfigurationSection section = config.GetSection("system.webServer/staticContent", configPath);

				ConfigurationElementCollection collection = section.GetCollection();
				// The staticContent collection can hold other element types, so only elements
				// whose schema is "mimeMap" are considered; the extension is compared
				// case-insensitively.
				IEnumerable<ConfigurationElement> currentMimeTypes = collection.Where(mime => string.Compare(mime.Schema.Name, "mimeMap", StringComparison.InvariantCulture) == 0 && string.Compare(mime.GetAttributeValue("fileExtension").ToString(), mimeType.Extension, StringComparison.InvariantCultureIgnoreCase) == 0);

				if (currentMimeTypes.Count() > 0)
				{
					// already exists
					ConfigurationElement current = currentMimeTypes.First();
					current.SetAttributeValue("mimeType", mimeType.ContentType);
				}
				else
				{
					// create new
					ConfigurationElement element = collection.CreateElement("mimeMap");
					element.SetAttributeValue("fileExtension", mimeType.Extension);
					element.SetAttributeValue("mimeType", mimeType.ContentType);
					collection.Add(element);
				}

				serverManager.CommitChanges();
			}
		}

		/// <summary>
		/// Writes the anonymous authentication flag and credentials, and the basic and Windows
		/// authentication flags, at the path of the given content. All three sections are committed
		/// together.
		/// </summary>
		public void SetAuth(WebVirtualDirectory parent, WebContent content)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				string configPath = getConfigPath(parent, content);

				Microsoft.Web.Administration.Configuration config = serverManager.GetApplicationHostConfiguration();
				ConfigurationSection anonymousSection = config.GetSection("system.webServer/security/authentication/anonymousAuthentication", configPath);
				anonymousSection["enabled"] = content.AnonymousAuth;
				anonymousSection["userName"] = content.AnonymousAuthUserName;
				anonymousSection["password"] = content.AnonymousAuthPassword;

				ConfigurationSection basicSection = config.GetSection("system.webServer/security/authentication/basicAuthentication", configPath);
				basicSection["enabled"] = content.BasicAuth;

				ConfigurationSection windowsSection = config.GetSection("system.webServer/security/authentication/windowsAuthentication", configPath);
				windowsSection["enabled"] = content.WindowsAuth;

				serverManager.CommitChanges();
			}
		}

		/// <summary>
		/// Sets client cache headers for static content at the directory's path. cacheControlMode
		/// is written as the enum member's name.
		/// </summary>
		public void SetContentExpiration(WebVirtualDirectory parent, WebDirectory directory)
		{
			// don't do anything if we shouldn't set cache control
			if (directory.CacheControl == WebDirectoryCacheControl.NoControl)
			{
				return;
			}

			using (ServerManager serverManager = new ServerManager())
			{
				string configPath = getConfigPath(parent, directory);
				Microsoft.Web.Administration.Configuration config = serverManager.GetApplicationHostConfiguration();

				ConfigurationSection section = config.GetSection("system.webServer/staticContent", configPath);
				ConfigurationElement childElement = section.GetChildElement("clientCache");

				childElement.SetAttributeValue("cacheControlMode", directory.CacheControl.ToString());
				// For UseMaxAge, CacheExpiration is parsed as a whole number of days, so "7"
				// becomes TimeSpan.FromDays(7). For UseExpires, the string is passed through
				// unchanged as httpExpires. Any other mode sets only cacheControlMode.
				if (directory.CacheControl == WebDirectoryCacheControl.UseMaxAge)
				{
					// set max-age
					int age = TypeParser.ParseInt(directory.CacheExpiration, 0);
					childElement.SetAttributeValue("cacheControlMaxAge", TimeSpan.FromDays(age));
				}
				else if (directory.CacheControl == WebDirectoryCacheControl.UseExpires)
				{
					// set expires
					childElement.SetAttributeValue("httpExpires", directory.CacheExpiration);
				}

				serverManager.CommitChanges();
			}
		}

		/// <summary>
		/// Always sets the handlers access policy to Read, Execute and Script at the directory's
		/// path, whatever the directory's own settings are.
		/// </summary>
		public void SetAllowExecution(WebVirtualDirectory parent, WebDirectory directory)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				string configPath = getConfigPath(parent, directory);

				Microsoft.Web.Administration.Configuration config = serverManager.GetApplicationHostConfiguration();
				ConfigurationSection section = config.GetSection("system.webServer/handlers", configPath);

				section.SetAttributeValue("accessPolicy", "Read, Execute, Script");

				serverManager.CommitChanges();
			}
		}

		/// <summary>
		/// Upserts an ISAPI/CGI restriction entry in the server-wide section, so no location path
		/// is used. A null extension is ignored. An existing entry only has "allowed" updated; path
		/// and description are written only when the entry is created.
		/// </summary>
		public void SetIsapiExtension(WebIsapiExtension isapiExtension)
		{
			if (isapiExtension != null)
			{
				using (ServerManager serverManager = new ServerManager())
				{
					Microsoft.Web.Administration.Configuration config = serverManager.GetApplicationHostConfiguration();
					ConfigurationSection section = config.GetSection("system.webServer/security/isapiCgiRestriction");
					ConfigurationElementCollection collection = section.GetCollection();
					// Entries without a path attribute are skipped. A stored path matches either
					// the given path or its environment-expanded form, so "%windir%\x.dll" also
					// matches an entry stored with the expanded Windows folder.
					IEnumerable<ConfigurationElement> currentIsapiExtensions = collection.Select(ext => new { ext = ext, name = ext.GetAttributeValue("path") }).Where(b => b.name != null && (string.Compare(b.name.ToString(), isapiExtension.Path, StringComparison.InvariantCultureIgnoreCase) == 0 || string.Compare(b.name.ToString(), Environment.ExpandEnvironmentVariables(isapiExtension.Path), StringComparison.InvariantCultureIgnoreCase) == 0)).Select(b => b.ext);

					if (currentIsapiExtensions.Count() > 0)
					{
						// already exists
						ConfigurationElement current = currentIsapiExtensions.First();
						current.SetAttributeValue("allowed", isapiExtension.Allowed);
					}
					else
					{
						// create new
						ConfigurationElement element = collection.CreateElement();
						element.SetAttributeValue("path", isapiExtension.Path);
						element.SetAttributeValue("description", isapiExtension.Description);
						element.SetAttributeValue("allowed", isapiExtension.Allowed);
						collection.Add(element);
					}

					serverManager.CommitChanges();
				}
			}
		}

		/// <summary>
		/// Models each virtual directory as its own application "/{directory.Path}" under the site,
		/// with its own pool and a root virtual directory "/" on the physical path. The site named
		/// webSite.Path must already exist, because the lookup result is used without a null check.
		/// </summary>
		public void SetVirtualDirectory(WebSite webSite, WebVirtualDirectory directory)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				Microsoft.Web.Administration.Site site = serverManager.Sites[webSite.Path];

				// For directory.Path "images" the application path is "/images"; vDirPath "/" is
				// relative to that application, not to the site.
				string vDirParentAppPath = string.Format("/{0}", directory.Path);
				string vDirPath = "/";
				Microsoft.Web.Administration.Application parentApp = site.Applications[vDirParentAppPath];

				if (parentApp == null)
				{
					parentApp = site.Applications.CreateElement();
					parentApp.Path = vDirParentAppPath;
					site.Applications.Add(parentApp);
				}

				parentApp.ApplicationPoolName = directory.AppPool;

				Microsoft.Web.Administration.VirtualDirectory vDir = parentApp.VirtualDirectories[vDirPath];

				if (vDir == null)
				{
					vDir = parentApp.VirtualDirectories.CreateElement();
					vDir.Path = vDirPath;
					parentApp.VirtualDirectories.Add(vDir);
				}

				vDir.PhysicalPath = directory.PhysicalPath;
				serverManager.CommitChanges();
			}
		}

		/// <summary>
		/// Creates the pool if needed, then sets auto-start and always runs it under the given user
		/// name and password.
		/// </summary>
		public void SetApplicationPool(WebApplicationPool webAppPool)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				ApplicationPool appPool = serverManager.ApplicationPools[webAppPool.Name];

				if (appPool == null)
				{
					appPool = serverManager.ApplicationPools.CreateElement();
					appPool.Name = webAppPool.Name;
					serverManager.ApplicationPools.Add(appPool);
				}

				appPool.AutoStart = webAppPool.AutoStart;
				appPool.ProcessModel.IdentityType = ProcessModelIdentityType.SpecificUser;
				appPool.ProcessModel.UserName = webAppPool.UserName;
				appPool.ProcessModel.Password = webAppPool.Password;

				// IntPtr.Size is 8 only in a 64-bit process, so the 32-bit flag is set only there,
				// and it is never turned back off when Enable32Bit is false.
				if (webAppPool.Enable32Bit && IntPtr.Size == 8)
				{
					appPool.Enable32BitAppOnWin64 = true;
				}

				serverManager.CommitChanges();
			}
		}

		/// <summary>
		/// Writes the static and dynamic compression switches for the site's path. When dynamic
		/// compression is on, it also makes sure each type in _dynamicCompressionTypes is an
		/// enabled entry in the server-wide httpCompression dynamicTypes list. That list applies to
		/// every site, and entries are never removed here.
		/// </summary>
		public void SetHttpCompression(WebSite webSite)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				Microsoft.Web.Administration.Configuration serverConfig = serverManager.GetApplicationHostConfiguration();
				ConfigurationSection urlCompressionSection = serverConfig.GetSection("system.webServer/urlCompression", webSite.Path);
				urlCompressionSection.SetAttributeValue("doStaticCompression", webSite.StaticCompression);
				urlCompressionSection.SetAttributeValue("doDynamicCompression", webSite.DynamicCompression);

				if (webSite.DynamicCompression)
				{
					ConfigurationSection httpCompressionSection = serverConfig.GetSection("system.webServer/httpCompression");
					ConfigurationElementCollection dynamicTypesCollection = httpCompressionSection.GetCollection("dynamicTypes");

					// make sure the elements we need are in the dynamic compression collection
					foreach (string compressionType in _dynamicCompressionTypes)
					{
						// The MIME type is compared exactly and case-sensitively, so
						// "application/json" and "application/json; charset=utf-8" are kept as
						// separate entries.
						IEnumerable<ConfigurationElement> currentCompressions = dynamicTypesCollection.Where(dynamicType => string.Compare(dynamicType.GetAttributeValue("mimeType").ToString(), compressionType, StringComparison.InvariantCulture) == 0);

						if (currentCompressions.Count() > 0)
						{
							// already exists
							ConfigurationElement current = currentCompressions.First();
							current.SetAttributeValue("enabled", true);
						}
						else
						{
							// create new
							ConfigurationElement element = dynamicTypesCollection.CreateElement("add");
							element.SetAttributeValue("mimeType", compressionType);
							element.SetAttributeValue("enabled", true);
							dynamicTypesCollection.Add(element);
						}
					}
				}

				serverManager.CommitChanges();
			}
		}

		/// <summary>
		/// Does nothing and commits nothing when no site has that name.
		/// </summary>
		public void RemoveWebSite(WebSite webSite)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				Microsoft.Web.Administration.Site site = serverManager.Sites[webSite.Path];

				if (site != null)
				{
					serverManager.Sites.Remove(site);
					serverManager.CommitChanges();
				}
			}
		}

		/// <summary>
		/// Does nothing and commits nothing when no pool has that name.
		/// </summary>
		public void RemoveApplicationPool(WebApplicationPool webAppPool)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				ApplicationPool appPool = serverManager.ApplicationPools[webAppPool.Name];

				if (appPool != null)
				{
					serverManager.ApplicationPools.Remove(appPool);
					serverManager.CommitChanges();
				}
			}
		}

		/// <summary>
		/// Uses the same path matching as SetIsapiExtension and removes only the first matching
		/// entry; if none matches, nothing is committed.
		/// </summary>
		public void RemoveIsapiExtension(WebIsapiExtension isapiExtension)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				Microsoft.Web.Administration.Configuration config = serverManager.GetApplicationHostConfiguration();
				ConfigurationSection section = config.GetSection("system.webServer/security/isapiCgiRestriction");
				ConfigurationElementCollection collection = section.GetCollection();
				IEnumerable<ConfigurationElement> currentIsapiExtensions = collection.Select(ext => new { ext = ext, name = ext.GetAttributeValue("path") }).Where(b => b.name != null && (string.Compare(b.name.ToString(), isapiExtension.Path, StringComparison.InvariantCultureIgnoreCase) == 0 || string.Compare(b.name.ToString(), Environment.ExpandEnvironmentVariables(isapiExtension.Path), StringComparison.InvariantCultureIgnoreCase) == 0)).Select(b => b.ext);

				if (currentIsapiExtensions.Count() > 0)
				{
					collection.Remove(currentIsapiExtensions.First());
					serverManager.CommitChanges();
				}
			}
		}

		/// <summary>
		/// Changes only the physical path of an existing virtual directory application created by
		/// SetVirtualDirectory. Returns true after committing; returns false when the application
		/// or its root virtual directory does not exist. The site itself must exist.
		/// </summary>
		public bool SetVirtualDirectoryPath(WebSite webSite, WebVirtualDirectory directory)
		{
			bool result = false;

			using (ServerManager serverManager = new ServerManager())
			{
				Microsoft.Web.Administration.Site site = serverManager.Sites[webSite.Path];
				string vDirParentAppPath = string.Format("/{0}", directory.Path);
				string vDirPath = "/";
				Microsoft.Web.Administration.Application parentApp = site.Applications[vDirParentAppPath];

				if (parentApp != null)
				{
					Microsoft.Web.Administration.VirtualDirectory vDir = parentApp.VirtualDirectories[vDirPath];
					if (vDir != null)
					{
						vDir.PhysicalPath = directory.PhysicalPath;
						serverManager.CommitChanges();
						result = true;
					}
				}
			}

			return result;
		}

		/// <summary>
		/// Set the certificate on an SSL enabled IIS 7 web site.
		/// </summary>
		/// <param name="webSite">The website configuration being implemented on the machine.</param>
		/// <param name="hash">The unique identifier for the certificate to add.</param>
		public void SetCert(WebSite webSite, string hash)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				Microsoft.Web.Administration.Site site = serverManager.Sites[webSite.Path];

				if (site.Bindings != null && site.Bindings.Count > 0)
				{
					// Only an https binding whose information is exactly "*:SslPort:" is used,
					// which is the form SetWebSite writes; other https bindings are ignored.
					Binding binding = site.Bindings.Where(b => string.Compare(b.Protocol, "https", StringComparison.OrdinalIgnoreCase) == 0 && string.Compare(b.BindingInformation, string.Format("*:{0}:", webSite.SslPort), StringComparison.OrdinalIgnoreCase) == 0).FirstOrDefault();

					if (binding != null)
					{
						ConfigurationMethod method = binding.Methods["AddSslCertificate"];

						if (method != null)
						{
							ConfigurationMethodInstance methodInstance = method.CreateInstance();
							methodInstance.Input.SetAttributeValue("certificateHash", hash);
							methodInstance.Input.SetAttributeValue("certificateStoreName", webSite.CertStore);
							// The binding method runs at once against the server, so no
							// CommitChanges is needed; without a matching binding or method,
							// nothing happens.
							methodInstance.Execute();
						}
					}
				}
			}
		}

		/// <summary>
		/// Gets the correct IIS virtual directory path to apply the configuration relative to the root site virtual directory.
		/// </summary>
		/// <param name="parent">Is the context this configuration item needs to be applied to.</param>
		/// <param name="content">Is the content to be evaluated for the picking of the relative path to apply the configuration.</param>
		private string getConfigPath(WebVirtualDirectory parent, WebContent content)
		{
			// root level of site. apply to root site virtual directory, aka "/".
			string configPath = string.Empty;

			// A site maps to its own name, for example "Shop". A directory directly under the site
			// maps to "Shop/img". Content under a virtual directory "vd" maps to _site.Path +
			// "/vd/img", so SetWebSite must have been called first.
			if (content is WebSite)
			{
				// this is the root virtual directory of the site itself.
				configPath = parent.Path;
			}
			else
			{
				if (parent is WebSite)
				{
					// this is a root child
					configPath = parent.Path + "/" + content.Path;
				}
				else
				{
					// this is a directory or virtual directory child
					configPath = _site.Path + "/" + parent.Path + "/" + content.Path;
				}
			}

			return configPath;
		}

		/// <summary>
		/// Set by SetWebSite and read by getConfigPath for content nested below a virtual
		/// directory.
		/// </summary>
		private WebSite _site;
		/// <summary>
		/// MIME types that SetHttpCompression adds to or enables in the server-wide dynamic
		/// compression list.
		/// </summary>
		private static string[] _dynamicCompressionTypes = new string[] { "application/json", "application/json; charset=utf-8" };
		private const string _configFileName = "Web.config";
	}
}
