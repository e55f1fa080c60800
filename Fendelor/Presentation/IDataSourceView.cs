/*
 * View holding an IList data source, a NeedDataSource event, and a caching flag and key.
 */
using System;
using System.Collections;

namespace Fendelor.Presentation
{
	public interface IDataSourceView
	{
		IList DataSource { get; set; }

		event EventHandler NeedDataSource;

		bool AllowCaching { get; set; }
		string CacheKey { get; set; }
	}
}
