/*
 * Builds a history quotes provider for the primary history type. The requested period picks a
 * single aggregation and, together with the modelling schema, a quote generator. Loading starts
 * when construction ends.
 */
namespace QuoteEmulation.Sources {
    using SimulationEnvironmentControls.Models;
    using EmulatorBasedHelper;
    using System;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    internal sealed class PrimaryHistoryQuotesProvider : QuoteEmulation.HistoryQuotesProvider {
        /// <summary>
        /// History type passed to the aggregation this provider requests.
        /// </summary>
        private const HistoryType SourceHistoryType = (HistoryType)3;

        public PrimaryHistoryQuotesProvider(string symbolId, Symbol symbol, QuoteGenerationParametersBase parameters, DateTime from, DateTime to) : base(symbol, parameters, from, to) {
            var messageSymbol = new MessageSymbol(symbolId) {
                MaxLot = symbol.MaxLot,
                VariableTickList = symbol.VariableTickList,
            };

            // A tick period with multiplier 1 requests raw ticks, a tick period with multiplier
            // 100 requests 100-tick bars, and any other period requests time bars of that period.
            var aggregations = parameters.Period.BasePeriod == BasePeriod.Tick ? new HistoryAggregation[] { parameters.Period.PeriodMultiplier != 1 ? new HistoryAggregationTickBars(parameters.Period.PeriodMultiplier, SourceHistoryType) : new HistoryAggregationTick(SourceHistoryType) } : new HistoryAggregation[] { new HistoryAggregationTime(parameters.Period, SourceHistoryType) };

            // A one-tick period always uses the tick generator, whatever the modelling schema.
            if (parameters.Period == Period.TICK1) {
                _quoteGenerator = new TickQuoteGenerator(messageSymbol);
            } else {
                switch (parameters.ModellingSchema) {
                    case ModellingSchema.OHLC: _quoteGenerator = new OhlcQuoteGenerator(messageSymbol); break;
                    case ModellingSchema.ControlPoints: _quoteGenerator = new ControlPointsQuoteGenerator(messageSymbol); break;
                    case ModellingSchema.RandomWalk: _quoteGenerator = new RandomWalkQuoteGenerator(messageSymbol); break;
                    case ModellingSchema.EveryPriceInsideBar: _quoteGenerator = new EveryPriceQuoteGenerator(messageSymbol, parameters.EveryPriceInsideBarDirection, parameters.TickSizeStep); break;
                    // An unknown schema throws here, before any loading task starts.
                    default: throw new Exception(Messages.UnknownModellingSchema());
                }
            }

            // Must be set before StartLoading, because the loading task reads the first
            // aggregation to size its steps.
            _aggregations = aggregations;

            StartLoading(_cancellationTokenSource.Token);
        }
    }
}
