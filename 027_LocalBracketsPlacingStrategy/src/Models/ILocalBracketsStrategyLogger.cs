/*
 * Contract for writing a message at a given strategy logging level.
 */
using TradingPlatform.BusinessLayer;

namespace LocalBracketsPlacingStrategy.Models;

interface ILocalBracketsStrategyLogger
{
    void Log(string message, StrategyLoggingLevel level);
}
