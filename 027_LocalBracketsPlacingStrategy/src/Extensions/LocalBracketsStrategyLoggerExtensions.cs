/*
 * Thin helpers that forward a message to ILocalBracketsStrategyLogger.Log with a fixed level
 * (Info, Trading or Error), so callers need not pass the level each time.
 */
using LocalBracketsPlacingStrategy.Models;
using TradingPlatform.BusinessLayer;

namespace LocalBracketsPlacingStrategy.Extensions;

static class LocalBracketsStrategyLoggerExtensions
{
    public static void LogInfo(this ILocalBracketsStrategyLogger logger, string message)
    {
        logger.Log(message, StrategyLoggingLevel.Info);
    }

    public static void LogTrading(this ILocalBracketsStrategyLogger logger, string message)
    {
        logger.Log(message, StrategyLoggingLevel.Trading);
    }

    public static void LogError(this ILocalBracketsStrategyLogger logger, string message)
    {
        logger.Log(message, StrategyLoggingLevel.Error);
    }
}
