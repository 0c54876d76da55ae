/*
 * Logging callback signature whose level defaults to Info when omitted.
 */
using TradingPlatform.BusinessLayer;

namespace LocalBracketsPlacingStrategy.Models;

delegate void LogHandler(string message, StrategyLoggingLevel loggingLevel = StrategyLoggingLevel.Info);
