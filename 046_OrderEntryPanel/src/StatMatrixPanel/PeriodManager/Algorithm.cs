/*
 * A closed set of two algorithm choices: the private constructor means only Correlation and
 * Rsquare exist. Each pairs a display name passed through loc.key with an AlgorithmType, the type
 * that CorrelationPlugin.SetAlgorithm accepts.
 */
namespace StatMatrixPanel.PeriodManager
{
    using StatMatrixPanel.Core.Algorithm;
    using TradingPlatform.BusinessLayer;

    internal sealed class Algorithm
    {
        public static readonly Algorithm Correlation = new Algorithm(loc.key("Correlation"), AlgorithmType.Correlation);
        public static readonly Algorithm Rsquare = new Algorithm(loc.key("R square"), AlgorithmType.RSquare);

        private Algorithm(string algoName, AlgorithmType type)
        {
            this.Name = algoName;
            this.Value = type;
        }

        public string Name { get; private set; }
        public AlgorithmType Value { get; private set; }
    }
}
