/*
 * One persisted setting tied to a UserConfigurationAction, holding a string-keyed state list;
 * SaveState receives the map from action to string.
 */
using System.Collections.Generic;

using Fendelor.Configuration;

namespace Fendelor.State
{
	public interface IPersistenceStateSetting<TargetType, StateListType>
	{
		UserConfigurationAction Action { get; }
		Dictionary<string, StateListType> StateList { get; }

		void LoadState();
		void SaveState(Dictionary<UserConfigurationAction, string> settings);
		void ClearState();
	}
}
