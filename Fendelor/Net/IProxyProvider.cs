/*
 * Read-only proxy settings: address, port, SSL flag and optional credentials, plus GetWebProxy
 * returning a System.Net.WebProxy.
 */
using System;

using System.Net;
using System.ServiceProcess;

namespace Fendelor.Net
{
	public interface IProxyProvider
	{
		Boolean UseProxy
		{
			get;
		}

		Boolean IsAuthenticated
		{
			get;
		}

		Boolean UseSSL
		{
			get;
		}

		String UserName
		{
			get;
		}

		String Password
		{
			get;
		}

		String Address
		{
			get;
		}

		Int32 Port
		{
			get;
		}

		WebProxy GetWebProxy();
	}
}
