using System.Collections.Generic;

namespace Fendelor.Presentation
{
	/// <summary>
	/// Summary description for WizardDialogPresenter.
	/// </summary>
	public class WizardDialogPresenter : PresenterBase<IWizardDialogView>
	{
		private WizardButtonStates _buttonStates;

		/// <summary>
		/// Initialize a new instance
		/// </summary>
		/// <param name="view"></param>
		public WizardDialogPresenter(IWizardDialogView view)
			: base(view)
		{
		}

		/// <summary>
		/// Retrieves the wizard's button states, building these the first time around.
		/// </summary>
		protected WizardButtonStates ButtonStates
		{
			get
			{
				// Built on first use and then reused, so state carried over from earlier calls is
				// kept.
				if (_buttonStates == null)
				{
					_buttonStates = new WizardButtonStates();
				}

				return _buttonStates;
			}
		}

		/// <summary>
		/// Validates the states of the Back, Next, Finish and Cancel.
		/// This also calls the IView which allows derived wizard to manipulate
		/// visibility of these buttons with access to the view-specific controls
		/// on the dialog
		/// </summary>
		/// <param name="buttonStates"></param>
		/// <param name="finishStartPage"></param>
		protected virtual void ValidateButtonStates(WizardButtonStates buttonStates, int finishStartPage)
		{
			bool isAtStartPage = _view.CurrentPageIndex == 0;
			// With a WizardPageCount of 4, the end page index is 3.
			bool isAtEndPage = _view.CurrentPageIndex == (_view.WizardPageCount - 1);

			buttonStates.Back.Visible = !isAtStartPage;
			buttonStates.Back.Enabled = !isAtStartPage;

			buttonStates.Next.Visible = !isAtEndPage;
			buttonStates.Next.Enabled = !isAtEndPage;

			buttonStates.Finish.Visible = _view.CurrentPageIndex >= finishStartPage;
			// Finish keeps its previous Enabled value and is only switched off here, never
			// switched on; it starts disabled.
			buttonStates.Finish.Enabled &= _view.CurrentPageIndex >= finishStartPage;

			buttonStates.Cancel.Visible = true;
			buttonStates.Cancel.Enabled = true;

			// The view gets the final say and may override any of the states computed above.
			_view.ValidateButtonStates(buttonStates);
        }

		/// <summary>
		/// Apply the button states based on each button's state validation method overloaded
		/// from this class
		/// </summary>
		public virtual void ApplyButtonStates(int finishStartPage)
		{
			ValidateButtonStates(ButtonStates, finishStartPage);

			Dictionary<IButtonView, WizardButtonState> buttonList = new Dictionary<IButtonView, WizardButtonState>();

			// Dictionary.Add throws if two of these buttons are the same instance.
			buttonList.Add(_view.BackButton, ButtonStates.Back);
			buttonList.Add(_view.NextButton, ButtonStates.Next);
			buttonList.Add(_view.FinishButton, ButtonStates.Finish);
			buttonList.Add(_view.CancelButton, ButtonStates.Cancel);

			foreach (KeyValuePair<IButtonView, WizardButtonState> kvp in buttonList)
			{
				kvp.Key.Visible = kvp.Value.Visible;
				kvp.Key.Enabled = kvp.Value.Enabled;
			}
		}
	}
}
