/*
 * Filter view that can save or clear defaults and raises FilterChanged.
 */
using System;

namespace Fendelor.Presentation
{
	public interface IFilterView : IView
	{
		void SaveAsDefault();

		void ClearDefault();

		event EventHandler FilterChanged;
	}
}
