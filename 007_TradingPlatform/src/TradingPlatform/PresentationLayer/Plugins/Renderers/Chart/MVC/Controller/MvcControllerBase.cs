/*
 * Runs commands one at a time: ExecuteCommand records the running command, passes it to the
 * overridable ExecuteCommandInner, and clears the record in finally even if that throws.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Controller
{
    public class MvcControllerBase<T> : IMvcController<T>
    {
        private IMvcCommand<T> _executingCommand;
        public void ExecuteCommand(IMvcCommand<T> command, object value)
        {
            // A call made while another command is still running is dropped without running.
            if (_executingCommand != null)
                return;

            try
            {
                _executingCommand = command;
                ExecuteCommandInner(command, value);
            }
            finally
            {
                _executingCommand = null;
            }
        }

        protected virtual void ExecuteCommandInner(IMvcCommand<T> command, object value){}

        public virtual void Dispose()
        {
        }
    }
}
