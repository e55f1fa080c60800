/*
 * Writes IIS 6 web configuration into the metabase: sites, their root and virtual-directory
 * applications, per-folder settings, application pools, SSL certificates, server-wide compression
 * and the web service extension list. Each public method turns one configuration object into
 * metabase keys under /W3SVC/<site id>/ROOT or /W3SVC/AppPools and sets property ids on them.
 * Values are read and written through one MSAdminBaseClass instance, while keys are added or
 * deleted through a fresh admin object opened on /LM, which is why every path here is relative to
 * /LM. SetWebSite must run before any call whose content sits under a virtual directory, because
 * those paths are built from the remembered site.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using Fendelor.Parsing;
using Windows.Services.Iis.Metabase;

namespace Fendelor.Configuration.IIS.Managers
{
	/// <summary>
	/// Configures IIS 6 through its metabase, doing what IIS7WebConfigurationManager does on IIS 7.
	/// Sites are keyed by WebSite.Id under /LM/W3SVC, their content under ROOT, pools under AppPools.
	/// </summary>
	internal sealed class IIS6WebConfigurationManager : IWebConfigurationManager
	{
		#region Metabase property ids (iiscnfg.h)
		private const uint MD_KEY_TYPE = 1002;
		private const uint MD_SERVER_COMMAND = 1012;
		private const uint MD_SERVER_COMMENT = 1015;
		private const uint MD_SERVER_STATE = 1016;
		private const uint MD_SERVER_AUTOSTART = 1017;
		private const uint MD_SERVER_BINDINGS = 1023;
		private const uint MD_SECURE_BINDINGS = 2021;
		private const uint MD_APP_ROOT = 2103;
		private const uint MD_APP_ISOLATED = 2104;
		private const uint MD_WEB_SVC_EXT_RESTRICTION_LIST = 2168;
		private const uint MD_HC_DO_DYNAMIC_COMPRESSION = 2213;
		private const uint MD_HC_DO_STATIC_COMPRESSION = 2214;
		private const uint MD_VR_PATH = 3001;
		private const uint MD_SSL_CERT_HASH = 5506;
		private const uint MD_SSL_CERT_STORE_NAME = 5511;
		private const uint MD_AUTHORIZATION = 6000;
		private const uint MD_HTTP_EXPIRES = 6002;
		private const uint MD_HTTP_CUSTOM = 6004;
		private const uint MD_DIRECTORY_BROWSING = 6005;
		private const uint MD_DEFAULT_LOAD_FILE = 6006;
		private const uint MD_CUSTOM_ERROR = 6008;
		private const uint MD_MIME_MAP = 6015;
		private const uint MD_ACCESS_PERM = 6016;
		private const uint MD_ANONYMOUS_USER_NAME = 6020;
		private const uint MD_ANONYMOUS_PWD = 6021;
		private const uint MD_WAM_USER_NAME = 7001;
		private const uint MD_WAM_PWD = 7002;
		private const uint MD_APPPOOL_IDENTITY_TYPE = 9021;
		private const uint MD_APPPOOL_AUTO_START = 9028;
		private const uint MD_APP_APPPOOL_ID = 9101;

		private const uint MD_SERVER_COMMAND_START = 1;
		private const uint MD_SERVER_COMMAND_STOP = 2;
		private const uint MD_SERVER_STATE_STARTING = 1;
		private const uint MD_SERVER_STATE_STARTED = 2;
		private const uint MD_AUTH_ANONYMOUS = 1;
		private const uint MD_AUTH_BASIC = 2;
		private const uint MD_AUTH_NT = 4;
		private const uint MD_ACCESS_READ = 0x1;
		private const uint MD_ACCESS_EXECUTE = 0x4;
		private const uint MD_ACCESS_SCRIPT = 0x200;
		private const uint MD_DIRBROW_LOADDEFAULT = 0x40000000;
		private const uint MD_APPPOOL_IDENTITY_TYPE_SPECIFICUSER = 3;
		private const uint APP_POOLED = 2;
		private const uint METADATA_PERMISSION_READ = 0x1;
		private const uint METADATA_PERMISSION_WRITE = 0x2;
		#endregion

		private const string DEFAULT_WEB_SITE = "/W3SVC/1";
		private const string APP_POOLS = "/W3SVC/AppPools";
		private const string COMPRESSION = "/W3SVC/Filters/Compression/Parameters";

		/// <summary>
		/// Reads and writes property values; adding and deleting keys goes through withRoot
		/// instead.
		/// </summary>
		private readonly MSAdminBaseClass _metabase = new MSAdminBaseClass();
		/// <summary>
		/// The site from the last SetWebSite call, used by contentPath for directories nested under
		/// a virtual directory rather than directly under the site.
		/// </summary>
		private WebSite _site;

		public bool StartWebSite(WebSite webSite)
		{
			string path = sitePath(webSite);
			// A missing key type marks a missing key, so a site never configured reports false
			// instead of being created.
			if (_metabase.GetMetabaseData(MD_KEY_TYPE, path) == null)
			{
				return false;
			}

			object state = _metabase.GetMetabaseData(MD_SERVER_STATE, path);
			// The start command is sent only when the state is not started or starting; a missing
			// or non-uint state also counts as stopped.
			if (!(state is uint) || ((uint)state != MD_SERVER_STATE_STARTED && (uint)state != MD_SERVER_STATE_STARTING))
			{
				_metabase.SetMetabaseData(MD_SERVER_COMMAND, path, MD_SERVER_COMMAND_START);
			}
			return true;
		}

		/// <summary>
		/// The metabase interface here cannot enumerate keys, so the Default Web Site, the one that
		/// usually holds the port, is the site checked.
		/// </summary>
		public void StopWebSitesOnSamePort(WebSite webSite)
		{
			// The site being configured is never stopped by its own check, and nothing happens
			// when the Default Web Site key does not exist.
			if (sitePath(webSite) == DEFAULT_WEB_SITE || _metabase.GetMetabaseData(MD_KEY_TYPE, DEFAULT_WEB_SITE) == null)
			{
				return;
			}

			string httpPort = string.Format(":{0}:", webSite.Port);
			string httpsPort = string.Format(":{0}:", webSite.SslPort);
			bool samePort = getList(MD_SERVER_BINDINGS, DEFAULT_WEB_SITE).Any(b => b.IndexOf(httpPort) > -1)
				|| (webSite.EnableSsl && getList(MD_SECURE_BINDINGS, DEFAULT_WEB_SITE).Any(b => b.IndexOf(httpsPort) > -1));
			if (samePort)
			{
				// Autostart is cleared first so the stopped Default Web Site stays stopped after a
				// service restart.
				_metabase.SetMetabaseData(MD_SERVER_AUTOSTART, DEFAULT_WEB_SITE, 0u);
				_metabase.SetMetabaseData(MD_SERVER_COMMAND, DEFAULT_WEB_SITE, MD_SERVER_COMMAND_STOP);
			}
		}

		public void SetWebSite(WebSite webSite)
		{
			if (webSite == null)
			{
				throw new ArgumentNullException("webSite");
			}

			_site = webSite;
			string path = sitePath(webSite);
			ensureKey(path, "IIsWebServer");
			_metabase.SetMetabaseData(MD_SERVER_COMMENT, path, webSite.Path);
			_metabase.SetMetabaseData(MD_SERVER_AUTOSTART, path, 1u);
			// A port of zero or less leaves any existing binding untouched; a positive port
			// replaces the whole binding list with one all-addresses entry.
			if (webSite.Port > 0)
			{
				_metabase.SetMetabaseData(MD_SERVER_BINDINGS, path, new string[] { string.Format(":{0}:", webSite.Port) });
			}
			if (webSite.EnableSsl && webSite.SslPort > 0)
			{
				_metabase.SetMetabaseData(MD_SECURE_BINDINGS, path, new string[] { string.Format(":{0}:", webSite.SslPort) });
			}

			// The site's ROOT key is made an application in the same way as a virtual directory.
			setApplication(path + "/ROOT", webSite.PhysicalPath, webSite.AppPool);
		}

		public void SetDefaultDocuments(WebVirtualDirectory parent, WebDirectory directory, Collection<WebDefaultDocument> documents)
		{
			string path = contentPath(parent, directory);
			object browsing = _metabase.GetMetabaseData(MD_DIRECTORY_BROWSING, path);
			// OR-ing keeps the other browsing bits already set and adds only the load-default
			// flag; a missing value starts from 0.
			_metabase.SetMetabaseData(MD_DIRECTORY_BROWSING, path, (browsing is uint ? (uint)browsing : 0u) | MD_DIRBROW_LOADDEFAULT);
			// Replaces the whole default document list with the names in the given order, e.g.
			// "default.aspx,index.htm".
			_metabase.SetMetabaseData(MD_DEFAULT_LOAD_FILE, path, string.Join(",", documents.Select(d => d.Name).ToArray()));
		}

		public void SetErrorPage(WebVirtualDirectory parent, WebDirectory directory, WebErrorPage errorPage)
		{
			if (errorPage != null && !string.IsNullOrEmpty(errorPage.Path) && errorPage.StatusCode > 0)
			{
				// A sub-status of 0 or less becomes the wildcard: status 404 with no sub-status
				// gives the key "404,*," and the entry "404,*,FILE,<path>".
				string subStatus = errorPage.SubStatusCode > 0 ? errorPage.SubStatusCode.ToString() : "*";
				string key = errorPage.StatusCode + "," + subStatus + ",";
				setListEntry(MD_CUSTOM_ERROR, contentPath(parent, directory), key, key + "FILE," + errorPage.Path);
			}
		}

		public void SetHttpHeader(WebVirtualDirectory parent, WebDirectory directory, WebHttpHeader httpHeader)
		{
			// The trailing colon in the prefix keeps "X-Test" from replacing an "X-Test2" header.
			setListEntry(MD_HTTP_CUSTOM, contentPath(parent, directory), httpHeader.Name + ":", httpHeader.Name + ": " + httpHeader.Value);
		}

		public void SetMimeType(WebVirtualDirectory parent, WebDirectory directory, WebMimeType mimeType)
		{
			// The trailing comma keeps ".htm," from matching an ".html" entry.
			setListEntry(MD_MIME_MAP, contentPath(parent, directory), mimeType.Extension + ",", mimeType.Extension + "," + mimeType.ContentType);
		}

		public void SetAuth(WebVirtualDirectory parent, WebContent content)
		{
			string path = contentPath(parent, content);
			// Each enabled scheme adds its bit, e.g. anonymous plus Windows gives 1 | 4 = 5; all
			// false writes 0.
			uint flags = (content.AnonymousAuth ? MD_AUTH_ANONYMOUS : 0) | (content.BasicAuth ? MD_AUTH_BASIC : 0) | (content.WindowsAuth ? MD_AUTH_NT : 0);
			_metabase.SetMetabaseData(MD_AUTHORIZATION, path, flags);
			// Null user name or password leaves the stored value as it is.
			if (content.AnonymousAuthUserName != null)
			{
				_metabase.SetMetabaseData(MD_ANONYMOUS_USER_NAME, path, content.AnonymousAuthUserName);
			}
			if (content.AnonymousAuthPassword != null)
			{
				_metabase.SetMetabaseData(MD_ANONYMOUS_PWD, path, content.AnonymousAuthPassword);
			}
		}

		/// <summary>
		/// HttpExpires: "D, 0x0" expires at once, "D, 0x&lt;seconds&gt;" after CacheExpiration days,
		/// "S, &lt;date&gt;" at the date in CacheExpiration.
		/// </summary>
		public void SetContentExpiration(WebVirtualDirectory parent, WebDirectory directory)
		{
			string expires;
			switch (directory.CacheControl)
			{
				case WebDirectoryCacheControl.DisableCache:
					expires = "D, 0x0";
					break;
				case WebDirectoryCacheControl.UseMaxAge:
					// Days become seconds in hexadecimal: a CacheExpiration of "7" gives 7 * 86400
					// = 604800, written as "D, 0x93a80".
					expires = string.Format(CultureInfo.InvariantCulture, "D, 0x{0:x}", TypeParser.ParseInt(directory.CacheExpiration, 0) * 86400);
					break;
				case WebDirectoryCacheControl.UseExpires:
					expires = "S, " + directory.CacheExpiration;
					break;
				// Any other cache-control value writes nothing.
				default:
					return;
			}
			_metabase.SetMetabaseData(MD_HTTP_EXPIRES, contentPath(parent, directory), expires);
		}

		public void SetAllowExecution(WebVirtualDirectory parent, WebDirectory directory)
		{
			// Overwrites the permission mask rather than adding to it, so any other access bits
			// set on this key are dropped.
			_metabase.SetMetabaseData(MD_ACCESS_PERM, contentPath(parent, directory), MD_ACCESS_READ | MD_ACCESS_EXECUTE | MD_ACCESS_SCRIPT);
		}

		/// <summary>
		/// Web service extension entries are "allowed,path,deletable,group id,description".
		/// </summary>
		public void SetIsapiExtension(WebIsapiExtension isapiExtension)
		{
			if (isapiExtension != null)
			{
				List<string> list = getList(MD_WEB_SVC_EXT_RESTRICTION_LIST, "/W3SVC");
				// Entries are matched on their path field, raw or with environment variables
				// expanded.
				int index = list.FindIndex(entry => isIsapiEntry(entry, isapiExtension));
				string allowed = isapiExtension.Allowed ? "1" : "0";
				if (index > -1)
				{
					// Only the allowed flag before the first comma changes, so "0,path,1,,Desc"
					// becomes "1,path,1,,Desc".
					list[index] = allowed + list[index].Substring(list[index].IndexOf(','));
				}
				else
				{
					list.Add(string.Join(",", new string[] { allowed, isapiExtension.Path, "1", "", isapiExtension.Description }));
				}
				_metabase.SetMetabaseData(MD_WEB_SVC_EXT_RESTRICTION_LIST, "/W3SVC", list.ToArray());
			}
		}

		public void SetVirtualDirectory(WebSite webSite, WebVirtualDirectory directory)
		{
			setApplication(sitePath(webSite) + "/ROOT/" + directory.Path, directory.PhysicalPath, directory.AppPool);
		}

		public void SetApplicationPool(WebApplicationPool webAppPool)
		{
			string path = APP_POOLS + "/" + webAppPool.Name;
			// The AppPools container is ensured before the pool itself, so both keys carry a key
			// type.
			ensureKey(APP_POOLS, "IIsApplicationPools");
			ensureKey(path, "IIsApplicationPool");
			_metabase.SetMetabaseData(MD_APPPOOL_AUTO_START, path, webAppPool.AutoStart ? 1u : 0u);
			// The identity type is set to a specific user even when no user name is given.
			_metabase.SetMetabaseData(MD_APPPOOL_IDENTITY_TYPE, path, MD_APPPOOL_IDENTITY_TYPE_SPECIFICUSER);
			if (webAppPool.UserName != null)
			{
				_metabase.SetMetabaseData(MD_WAM_USER_NAME, path, webAppPool.UserName);
			}
			if (webAppPool.Password != null)
			{
				_metabase.SetMetabaseData(MD_WAM_PWD, path, webAppPool.Password);
			}
		}

		/// <summary>
		/// Compression is a server-wide setting on IIS 6.
		/// </summary>
		public void SetHttpCompression(WebSite webSite)
		{
			// Values come from the given site but apply to every site on the server, so the last
			// site configured wins.
			ensureKey(COMPRESSION, "IIsCompressionSchemes");
			_metabase.SetMetabaseData(MD_HC_DO_STATIC_COMPRESSION, COMPRESSION, webSite.StaticCompression ? 1u : 0u);
			_metabase.SetMetabaseData(MD_HC_DO_DYNAMIC_COMPRESSION, COMPRESSION, webSite.DynamicCompression ? 1u : 0u);
		}

		public void RemoveWebSite(WebSite webSite)
		{
			// Deleting the site key also removes its ROOT and everything below it; a missing key
			// is skipped.
			deleteKey(sitePath(webSite));
		}

		public void RemoveApplicationPool(WebApplicationPool webAppPool)
		{
			deleteKey(APP_POOLS + "/" + webAppPool.Name);
		}

		public void RemoveIsapiExtension(WebIsapiExtension isapiExtension)
		{
			List<string> list = getList(MD_WEB_SVC_EXT_RESTRICTION_LIST, "/W3SVC");
			if (list.RemoveAll(entry => isIsapiEntry(entry, isapiExtension)) > 0)
			{
				// An empty list is written as one empty string ("\0\0"), the shortest list that reads back.
				_metabase.SetMetabaseData(MD_WEB_SVC_EXT_RESTRICTION_LIST, "/W3SVC", list.Count > 0 ? list.ToArray() : new string[] { string.Empty });
			}
		}

		public bool SetVirtualDirectoryPath(WebSite webSite, WebVirtualDirectory directory)
		{
			// Unlike SetVirtualDirectory, this only updates an existing key and never creates one.
			string path = sitePath(webSite) + "/ROOT/" + directory.Path;
			if (_metabase.GetMetabaseData(MD_KEY_TYPE, path) == null)
			{
				return false;
			}
			_metabase.SetMetabaseData(MD_VR_PATH, path, directory.PhysicalPath);
			return true;
		}

		public void SetCert(WebSite webSite, string hash)
		{
			// Two hex digits per byte, so "A1B2" gives {0xA1, 0xB2}; a trailing odd character is
			// ignored and a non-hex pair throws.
			byte[] bytes = new byte[hash.Length / 2];
			for (int i = 0; i < bytes.Length; i++)
			{
				bytes[i] = byte.Parse(hash.Substring(2 * i, 2), NumberStyles.HexNumber);
			}
			_metabase.SetMetabaseData(MD_SSL_CERT_HASH, sitePath(webSite), bytes);
			// With no store named, the certificate is looked up in the "MY" store.
			_metabase.SetMetabaseData(MD_SSL_CERT_STORE_NAME, sitePath(webSite), webSite.CertStore ?? "MY");
		}

		#region Helpers
		private static string sitePath(WebSite webSite)
		{
			return "/W3SVC/" + webSite.Id;
		}

		/// <summary>
		/// The metabase key of a site's, virtual directory's, directory's or file's content, made
		/// when missing.
		/// </summary>
		private string contentPath(WebVirtualDirectory parent, WebContent content)
		{
			string path;
			if (content is WebSite)
			{
				// A site's own content is its ROOT key, returned without ensureKey because
				// SetWebSite creates that key.
				return sitePath((WebSite)content) + "/ROOT";
			}
			else if (parent is WebSite)
			{
				path = sitePath((WebSite)parent) + "/ROOT/" + content.Path;
			}
			else
			{
				// For a directory inside a virtual directory, e.g. site 3, parent "app" and
				// directory "images", this gives "/W3SVC/3/ROOT/app/images".
				path = sitePath(_site) + "/ROOT/" + parent.Path + "/" + content.Path;
			}

			if (content is WebVirtualDirectory)
			{
				ensureKey(path, "IIsWebVirtualDir");
			}
			else
			{
				// The key type decides how IIS treats the node: file, plain directory or virtual
				// directory.
				ensureKey(path, content is WebFile ? "IIsWebFile" : "IIsWebDirectory");
			}
			return path;
		}

		private void setApplication(string path, string physicalPath, string appPool)
		{
			ensureKey(path, "IIsWebVirtualDir");
			_metabase.SetMetabaseData(MD_VR_PATH, path, physicalPath ?? string.Empty);
			// The application root is the full metabase path, so "/W3SVC/3/ROOT" becomes
			// "/LM/W3SVC/3/ROOT".
			_metabase.SetMetabaseData(MD_APP_ROOT, path, "/LM" + path);
			_metabase.SetMetabaseData(MD_APP_ISOLATED, path, APP_POOLED);
			if (appPool != null)
			{
				_metabase.SetMetabaseData(MD_APP_APPPOOL_ID, path, appPool);
			}
		}

		private List<string> getList(uint id, string path)
		{
			string[] values = _metabase.GetMetabaseData(id, path) as string[];
			// Empty strings are dropped, so the one-empty-string form written for an empty list
			// reads back as no entries.
			return values == null ? new List<string>() : values.Where(v => v.Length > 0).ToList();
		}

		/// <summary>
		/// Replaces the list entry starting with the prefix (case ignored), or adds one.
		/// </summary>
		private void setListEntry(uint id, string path, string prefix, string entry)
		{
			List<string> list = getList(id, path);
			// Only the first entry starting with the prefix is replaced; any later matches stay.
			int index = list.FindIndex(e => e.StartsWith(prefix, StringComparison.OrdinalIgnoreCase));
			if (index > -1)
			{
				list[index] = entry;
			}
			else
			{
				list.Add(entry);
			}
			_metabase.SetMetabaseData(id, path, list.ToArray());
		}

		private static bool isIsapiEntry(string entry, WebIsapiExtension isapiExtension)
		{
			string[] parts = entry.Split(',');
			// Entries with no comma never match; the comparison ignores case.
			return parts.Length > 1 && (string.Compare(parts[1], isapiExtension.Path, StringComparison.InvariantCultureIgnoreCase) == 0
				|| string.Compare(parts[1], Environment.ExpandEnvironmentVariables(isapiExtension.Path), StringComparison.InvariantCultureIgnoreCase) == 0);
		}

		private void ensureKey(string path, string keyType)
		{
			if (_metabase.GetMetabaseData(MD_KEY_TYPE, path) == null)
			{
				withRoot(delegate(IMSAdminBase admin, IntPtr root) { admin.AddKey(root, path); });
				// The key type is written right after the key is added, because later existence
				// checks look only at the key type.
				_metabase.SetMetabaseData(MD_KEY_TYPE, path, keyType);
			}
		}

		private void deleteKey(string path)
		{
			if (_metabase.GetMetabaseData(MD_KEY_TYPE, path) != null)
			{
				withRoot(delegate(IMSAdminBase admin, IntPtr root) { admin.DeleteKey(root, path); });
			}
		}

		private static void withRoot(Action<IMSAdminBase, IntPtr> action)
		{
			// A separate admin object is used here, opened on /LM with read and write permission
			// and a 20 millisecond timeout.
			IMSAdminBase admin = (IMSAdminBase)new MSAdminBase();
			IntPtr root;
			admin.OpenKey(IntPtr.Zero, "/LM", METADATA_PERMISSION_READ | METADATA_PERMISSION_WRITE, 20, out root);
			try
			{
				action(admin, root);
			}
			finally
			{
				// The key is closed and the data saved in finally, so the handle is released and
				// the change flushed to disk even when the action throws.
				admin.CloseKey(root);
				admin.SaveData();
			}
		}
		#endregion
	}
}
