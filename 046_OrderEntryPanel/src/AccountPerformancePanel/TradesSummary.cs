/*
 * Keeps running trade statistics that grow one trade at a time as ProcessTrade is called. Each
 * trade's result goes into totals, commission, a drawdown clamped at zero, and win or loss
 * counters with streaks. Derived ratios are recomputed after every trade. The values depend on the
 * order of calls, so trades have to be fed in the order they happened.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace AccountPerformancePanel
{
    /// <summary>
    /// Statistics for one class of trades (wins, losses or all). Probability is that class's share
    /// of every trade processed.
    /// </summary>
    internal class TradesImpact
    {
        public int TradesCount { get; set; }
        public StatsticsItem<double> SumImpact { get; set; } = new();
        public StatsticsItem<int> Streak { get; private set; } = new();
        public double Probability { get; set; }
    }

    /// <summary>
    /// Value is the running figure and Max the extreme seen so far; Avg is set only for the sums of
    /// trade results.
    /// </summary>
    internal class StatsticsItem<T>
    {
        public T Value { get; set; }
        public T Max { get; set; }
        public T Avg { get; set; }
    }

    internal class TradesSummary
    {
        public double Commission { get; private set; }

        public double ProfitFactor { get; private set; }

        public double RecoveryFactor { get; private set; }

        public double WinLossRatio { get; private set; }

        /// <summary>
        /// Value is the running sum of results, clamped so it never rises above 0. Max holds the
        /// lowest value reached. For results +5, -3, -4, +2, Value goes 0, -3, -7, -5 and Max ends
        /// at -7.
        /// </summary>
        public StatsticsItem<double> Drawdown { get; private set; } = new();

        public TradesImpact Win { get; } = new();

        public TradesImpact Loss { get; } = new();

        public TradesImpact Total { get; } = new();

        /// <summary>
        /// The percentage return of the latest trade relative to the balance before it.
        /// </summary>
        public double Retuns { get; private set; }

        public Asset Asset { get; internal set; }

        public void ProcessTrade(Trade trade)
        {
            // NetPnl is preferred, GrossPnl is used when NetPnl is missing, and the result is 0
            // when both are null.
            double tradeResult = trade.NetPnl?.Value ??  trade.GrossPnl?.Value ?? 0d;
            // Computed before the trade is added, so the base is the previous total.
            Retuns = GetReturnsValue(tradeResult, Total.SumImpact.Value);
            Total.TradesCount++;
            Total.SumImpact.Value += tradeResult;
            // Max starts at 0, so a run of losses leaves it at 0.
            Total.SumImpact.Max = Math.Max(Total.SumImpact.Max, tradeResult);
            Total.SumImpact.Avg = Total.SumImpact.Value / Total.TradesCount;
            Commission += trade.Fee?.Value ?? 0.0;
            Drawdown.Value += tradeResult;
            if (Drawdown.Value > 0)
                Drawdown.Value = 0;
            Drawdown.Max = Math.Min(Drawdown.Max, Drawdown.Value);

            // True when only NetPnl and Fee are present and the absolute net result is not greater
            // than the absolute fee. Such a trade counts in the totals but not as a win or a loss.
            bool IsOnlyCommissionInProfit = trade.NetPnl != null && trade.Fee != null && Math.Abs(trade.NetPnl.Value) - Math.Abs(trade.Fee.Value) < double.Epsilon && trade.GrossPnl == null;
            if (tradeResult > 0 && !IsOnlyCommissionInProfit)
            {
                Win.TradesCount++;
                Win.SumImpact.Value += tradeResult;
                Win.SumImpact.Max = Math.Max(Win.SumImpact.Max, tradeResult);
                Win.SumImpact.Avg = Win.SumImpact.Value / Win.TradesCount;
                Win.Probability = (double)Win.TradesCount / Total.TradesCount;
                Win.Streak.Value++;
                Win.Streak.Max = Math.Max(Win.Streak.Max, Win.Streak.Value);
                // A win resets the loss streak and a loss resets the win streak. A zero or
                // fee-only trade changes neither streak.
                Loss.Streak.Value = 0;
            }
            else if (tradeResult < 0 && !IsOnlyCommissionInProfit)
            {
                Loss.TradesCount++;
                Loss.SumImpact.Value += tradeResult;
                // Min is used here, so Max keeps the largest loss, the most negative result.
                Loss.SumImpact.Max = Math.Min(Loss.SumImpact.Max, tradeResult);
                Loss.SumImpact.Avg = Loss.SumImpact.Value / Loss.TradesCount;
                Loss.Probability = (double)Loss.TradesCount / Total.TradesCount;
                Loss.Streak.Value++;
                Loss.Streak.Max = Math.Max(Loss.Streak.Max, Loss.Streak.Value);
                Win.Streak.Value = 0;
            }
            // Both probabilities are refreshed after every trade, including neutral ones, since
            // Total.TradesCount has grown.
            Win.Probability = (double)Win.TradesCount / Total.TradesCount;
            Loss.Probability = (double)Loss.TradesCount / Total.TradesCount;
            WinLossRatio = Loss.TradesCount > 0 ? (double)Win.TradesCount / Loss.TradesCount : 0.0;
            // The ratio of total profit to total loss, as an absolute value, e.g. wins 30 and
            // losses -10 give 3. It is 0 while there are no losses.
            ProfitFactor = Loss.SumImpact.Value != 0.0 ? Math.Abs((double)Win.SumImpact.Value / Loss.SumImpact.Value) : 0.0;
            // Total result divided by the depth of the worst drawdown, e.g. total 10 and worst
            // drawdown -5 give 2. It is 0 when there has been no drawdown.
            RecoveryFactor = Drawdown.Max == 0.0 ? 0.0 : Total.SumImpact.Value / -Drawdown.Max;
        }

        /// <summary>
        /// The result as a percentage of the previous balance, rounded to 2 decimals, e.g. 5 on 200
        /// gives 2.5. It is 0 when the previous balance is within 0.01 of zero.
        /// </summary>
        private double GetReturnsValue(double tradeResult, double previousBalance)
            => Math.Abs(previousBalance) < 1e-2 ? 0d : Math.Round( tradeResult / previousBalance * 100 , 2 );
    }
}
