/*
 * Lets presenters report errors through the PresenterError event; raising it with no subscribers
 * does nothing.
 */
namespace Fendelor.Presentation
{
    public abstract class PresenterBase : IPresenter
    {
        #region IPresenter Members

        public event PresenterErrorHandler PresenterError;

        public void RaisePresenterError(PresenterErrorEventArgs e)
        {
            if (PresenterError != null)
            {
                PresenterError(this, e);
            }
        }
        #endregion
    }
}
