/*
 * Error reporting for presenters: a PresenterError event and RaisePresenterError, which takes
 * PresenterErrorEventArgs.
 */
namespace Fendelor.Presentation
{
	public delegate void PresenterErrorHandler(object sender, PresenterErrorEventArgs e);

	public interface IPresenter
	{
		event PresenterErrorHandler PresenterError;

		void RaisePresenterError(PresenterErrorEventArgs e);
	}
}
