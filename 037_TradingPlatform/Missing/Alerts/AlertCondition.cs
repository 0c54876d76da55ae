using System;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace AlertMonitors
{
    // One condition of an alert monitor (absent from the sources): the state of a binary expression, which
    // BinaryExpressionStateObserver follows; AlertMonitorBase creates it, initializes it and listens to its changes.
    internal class AlertCondition : BinaryExpressionStateObserver
    {
        public AlertCondition(IBinaryExpression expression)
            : base(expression)
        {
        }

        /// <summary>Creates the operands' value sources and starts following them.</summary>
        public void Initialize() => Subscribe();

        public void AddStateChangedHandler(EventHandler handler) => StateChanged += handler;

        public void RemoveStateChangedHandler(EventHandler handler) => StateChanged -= handler;
    }
}
