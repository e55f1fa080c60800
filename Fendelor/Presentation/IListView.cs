/*
 * Data view given a received count that exposes a read-only CacheKey.
 */
namespace Fendelor.Presentation
{
	public interface IListView : IDataView
	{
		int ReceivedCount { set; }

        string CacheKey { get; }
	}
}
