using System;
using TradingPlatform.BusinessLayer;

namespace AdvancedBracketsPlacingStrategy.Models
{
    /// <summary>
    /// Represents the event parameters for strategy log event.
    /// </summary>
    class StrategyLogEventArgs(string message, StrategyLoggingLevel loggingLevel) : EventArgs
    {
        #region Properties
        /// <summary>
        /// Gets the message that describes the event.
        /// </summary>
        public string Message { get; init; } = message;

        /// <summary>
        /// Gets the strategy logging level.
        /// </summary>
        public StrategyLoggingLevel LoggingLevel { get; init; } = loggingLevel;
        #endregion Properties
    }
}
