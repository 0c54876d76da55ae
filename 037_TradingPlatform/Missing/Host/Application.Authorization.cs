namespace TradingPlatform.PresentationLayer
{
    public partial class Application
    {
        /// <summary>
        /// Start without (or before) the user's sign-in: as after the sign-in browser closes, ApplicationStarted is
        /// raised and the post-start steps (workspaces, wizard, reconnection) run on the dispatcher.
        /// </summary>
        private void UserNotAuthorizeYet()
        {
            Dispatcher.InvokeAsync(() =>
            {
                this.applicationStarted?.Invoke();
                this.AfterApplicationStart();
                return true;
            });
        }
    }
}
