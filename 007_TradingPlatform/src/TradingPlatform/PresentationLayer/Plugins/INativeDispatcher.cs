using System;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide invoke action across threads and services control.
    /// </summary>
    public interface INativeDispatcher
    {
        /// <summary>
        /// Runs the action through this dispatcher, so code on another thread can reach the window.
        /// </summary>
        void Invoke(Action action);

        /// <summary>
        /// Runs the callback through the dispatcher and returns its result of type TResult
        /// directly, not a task, despite the name.
        /// </summary>
        TResult InvokeAsync<TResult>(Func<TResult> callback);
    }
}
