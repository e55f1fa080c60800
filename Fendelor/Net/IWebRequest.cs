/*
 * Connection details for a remote request: server, port and client version as strings, plus
 * credentials, a settable proxy provider and an ordered dictionary of extra properties.
 */
using System.Net;

using Fendelor.Net;
using Fendelor.Security.Cryptography;

namespace Fendelor.Net
{
	/// <summary>
	/// Provides implementation for a plugin WebServiceLoader object 
	/// </summary>
	public interface IWebRequest
	{
		string Server 
		{
			get;
		}

		string Port 
		{
			get;
		}

		string ClientVersion
		{
			get;
		}

		ICredentials Credentials
		{
			get;
		}

		IProxyProvider Proxy
		{
			get;
			set;
		}

		System.Collections.Specialized.OrderedDictionary Properties
		{
			get;
		}
	}
}
