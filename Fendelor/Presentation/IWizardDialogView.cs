/*
 * Wizard dialog that exposes its current page index, page count and Back, Next, Finish and Cancel
 * buttons, plus ValidateButtonStates, which takes WizardButtonStates.
 */
namespace Fendelor.Presentation
{
	public interface IWizardDialogView
	{
		int CurrentPageIndex { get; }
		int WizardPageCount { get; }

		IButtonView BackButton { get; }
		IButtonView NextButton { get; }
		IButtonView FinishButton { get; }
		IButtonView CancelButton { get; }

		void ValidateButtonStates(WizardButtonStates buttonStates);
	}
}
