/*
 * Runs platform callbacks on the WPF application dispatcher at Normal priority, swallowing any
 * exception so callers never see one.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;

namespace WPFCreator
{
    internal sealed class WindowsDispatcher : INativeDispatcher
    {
        public void Invoke(Action action)
        {
            try
            {
                System.Windows.Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, action);
            }
            catch
            {
                // ignored
            }
        }

        public TResult InvokeAsync<TResult>(Func<TResult> callback)
        {
            try
            {
                // Blocks until the queued callback finishes and returns its value; any failure
                // returns default(TResult) instead.
                return System.Windows.Application.Current.Dispatcher
                    .InvokeAsync(callback, System.Windows.Threading.DispatcherPriority.Normal).Result;
            }
            catch
            {
                return default(TResult);
            }
        }
    }
}
