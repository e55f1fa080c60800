/*
 * List view that supplies query inputs (selected items, command, sort expression, filters,
 * Skip/Take/PageSize paging and requested columns) and receives a VirtualItemCount.
 */
using System.Collections.ObjectModel;

namespace Fendelor.Presentation
{
	public interface IQueryableListView : IListView // IDataView, IListView, IView
	{
		Collection<object> SelectedItems { get; }

		string CommandName { get; }

		object CommandArgs { get; }

		string SortExpression { get; }
		Collection<ListFilterItem> Filters { get; }

		int Skip { get; }
		int Take { get; }
		int PageSize { get; }

		int VirtualItemCount { set; }

        Collection<string> Columns { get; }
	}
}
