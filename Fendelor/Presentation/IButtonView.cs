/*
 * Settable visibility and enabled state of a button, as IWizardDialogView uses.
 */
namespace Fendelor.Presentation
{
	public interface IButtonView
	{
		bool Visible { get; set; }

		bool Enabled { get; set; }
	}
}
