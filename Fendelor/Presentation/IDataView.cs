/*
 * IView that receives a list through a write-only property and reports AllowCache.
 */
using System.Collections;

namespace Fendelor.Presentation
{
	public interface IDataView : IView
	{
		IList ListDataSource { set; }

		bool AllowCache { get; }
	}
}
