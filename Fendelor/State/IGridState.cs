/*
 * Saves, loads and clears a grid view's settings, with a SettingKeys map from
 * UserConfigurationAction to a string.
 */
using System.Collections.Generic;

using Fendelor.Configuration;

namespace Fendelor.State
{
	public interface IGridState<GridViewType>
	{
		GridViewType GridView { get; }
		Dictionary<UserConfigurationAction, string> SettingKeys { get; set; }

		void SaveSettings();
		void LoadSettings();
		void ClearSettings();
	}
}
