/*
 * Contract for objects that save their state and load it from a StrategyInfo.
 */
using TradingPlatform.BusinessLayer;

namespace BacktestOptimizePanel
{
    interface ISaveOnClose
    {
        void Save();
        void Laod(StrategyInfo strategyInfo);
    }
}
