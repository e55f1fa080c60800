/*
 * View-side proxy settings, all settable, with an integer ProxyPasswordHashCode alongside the
 * password.
 */
namespace Fendelor.Presentation
{
	public interface IProxyDataView
	{
		bool UseProxy { get; set; }
		string ProxyServerName { get; set; }
		int ProxyPort { get; set; }
		bool ProxyAuthenticated { get; set; }
		string ProxyUserName { get; set; }
		string ProxyPassword { get; set; }
		int ProxyPasswordHashCode { get; set; }
	}
}
