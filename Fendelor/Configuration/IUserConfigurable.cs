/*
 * Names the kinds of per-user settings, such as row count, dashboard layout and grid states, plus
 * the key a configurable object exposes.
 */
namespace Fendelor.Configuration
{
	public enum UserConfigurationAction
	{
		RowCount,
		AutoLoad,
		FiltersCollapsed,
		HasDefaultView,
		DashboardDockState,
		DashboardLayout,
		DashboardShowDescriptions,
		GridSortingState,
		GridGroupingState,
		GridColumnReorderState,
		GridColumnSizeState,
		GridFilterRowState,
		GridAdvancedFilterState,
		GridGeneralState,
		CopyMode
	}

	public interface IUserConfigurable
	{
		string UserConfigurationKey { get; set; }
	}
}
