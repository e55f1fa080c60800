/*
 * Modes a view can take; Create is the default zero value.
 */
namespace Fendelor.Enums
{
	public enum ViewMode
	{
		Create,
		View,
		Edit,
		Copy
	}
}
