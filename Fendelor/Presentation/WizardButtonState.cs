/*
 * Holds the visible and enabled flags for a wizard's Back, Next, Finish and Cancel buttons.
 */
namespace Fendelor.Presentation
{
	public class WizardButtonStates
	{
		public WizardButtonState Back { get; set; }
		public WizardButtonState Next { get; set; }
		public WizardButtonState Finish { get; set; }
		public WizardButtonState Cancel { get; set; }

		/// <summary>
		/// Each button gets its own state object, so none is null and all flags start false.
		/// </summary>
		public WizardButtonStates()
		{
			Back = new WizardButtonState();
			Next = new WizardButtonState();
			Finish = new WizardButtonState();
			Cancel = new WizardButtonState();
		}
	}

	public class WizardButtonState
	{
		public bool Visible { get; set; }
		public bool Enabled { get; set; }
	}
}
