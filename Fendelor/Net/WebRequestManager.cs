/*
 * Lazily resolves an IWebRequest by provider name and keeps it on the instance and in a static
 * table shared by all managers, so later managers with the same name reuse it.
 */
using System.Collections;

namespace Fendelor.Net
{
	public class WebRequestManager
	{
		private static Hashtable _providerHashtable;

		private IWebRequest _provider;
		private string _providerName;

		#region Constructors
		public WebRequestManager(string name)
		{
			_providerName = name;
		}		
		#endregion
		
		#region Properties
		public IWebRequest WebRequestProvider
		{
			get
			{
				if (_provider == null)
				{
					// On the first call the table is created and the lookup skipped because it is
					// empty; a null from the factory is stored, so the factory is asked again next
					// time.
					if (_providerHashtable == null)
					{
						_providerHashtable = new Hashtable();
					}
					else
					{
						_provider = _providerHashtable[_providerName] as IWebRequest;
					}

					if (_provider == null)
					{
						_provider = Net.WebRequestFactory.GetWebRequestProvider(_providerName);
						_providerHashtable[_providerName] = _provider;
					}
				}
				return _provider;
			}
		}
		#endregion
	}
}
