/*
 * Lists the rows of an account performance summary: calculation type, profit, recovery and
 * win/loss ratios, drawdown, trade counts, total profit and loss, fee, and win and loss counts,
 * amounts and streaks.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace AccountPerformancePanel
{
    public enum AccountPerformanceItemType
    {
        CalculationType,
        ProfitFactor,
        RecoveryFactor,
        WinLossRatio,
        Drawdown,
        TotalTradesCount,
        TotalProfitLoss,
        Fee,
        WinTradesCount,
        Profit,
        WinStreak,
        LossTradesCount,
        Loss,
        LossStreak
    }
}
