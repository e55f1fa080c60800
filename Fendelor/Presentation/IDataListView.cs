/*
 * A list view's full and selected key arrays, both settable.
 */
namespace Fendelor.Presentation
{
	public interface IDataListView
	{
		IDataListViewKey[] SelectedDataListViewKeys { get; set; }

		IDataListViewKey[] DataListViewKeys { get; set; }
	}
}
