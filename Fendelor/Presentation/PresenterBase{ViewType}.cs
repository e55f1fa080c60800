using System;

namespace Fendelor.Presentation
{
	/// <summary>
	/// The Document Presenter.
	/// </summary>
	public abstract class PresenterBase<ViewType>
		: PresenterBase
	{
		/// <summary>
		/// ViewType target instance for the presenter base
		/// </summary>
		protected ViewType _view = default(ViewType);

		/// <summary>
		/// Initialize a new instance.
		/// </summary>
		/// <param name="view"></param>
		protected PresenterBase(ViewType view)
		{
			// Checked at construction so every derived presenter can use _view without testing it
			// for null.
			if (view == null)
			{
				throw new ArgumentNullException("view");
			}

			_view = view;
		}
	}
}
