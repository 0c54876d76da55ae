/*
 * Reads one named metric from a backtest result and turns its formatted text into a number, behind
 * an abstract base that exposes a display text and a per-result value calculation.
 */
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace BacktestOptimizePanel
{
    internal abstract class OptimizationTargetValueCalculatorBase
    {
        public abstract string Text { get; }
        public abstract double CalculateValue(BacktestResult backtestResult);
    }

    internal sealed class OptimizationTargetValueMetric : OptimizationTargetValueCalculatorBase
    {
        private readonly string metricName;

        public OptimizationTargetValueMetric(string metricName)
        {
            this.metricName = metricName;
        }

        public override string Text => metricName ?? "";

        public override double CalculateValue(BacktestResult backtestResult)
        {
            // Takes the first metric whose name matches exactly, and gets null when no metric
            // matches.
            var str = backtestResult.Metrics.FirstOrDefault(x => x.Name == metricName)?.FormattedValue;
            // A missing metric, empty text or text that doesn't parse with invariant culture all
            // return 0, so a real zero can't be told apart from a failure.
            if (string.IsNullOrEmpty(str) || !double.TryParse(str, System.Globalization.CultureInfo.InvariantCulture, out double value))
            {
                return 0;
            }
            return value;
        }
    }
}
