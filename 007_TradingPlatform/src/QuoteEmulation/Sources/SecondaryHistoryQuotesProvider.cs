/*
 * Builds a history quotes provider for the secondary history type. It chooses aggregations the
 * same way the primary provider does, but builds the secondary variant of each quote generator.
 * Loading starts when construction ends.
 */
namespace QuoteEmulation.Sources {
    using SimulationEnvironmentControls.Models;
    using EmulatorBasedHelper;
    using System;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    internal sealed class SecondaryHistoryQuotesProvider : QuoteEmulation.HistoryQuotesProvider {
        /// <summary>
        /// History type passed to the aggregation this provider requests.
        /// </summary>
        private const HistoryType SourceHistoryType = (HistoryType)5;

        public SecondaryHistoryQuotesProvider(string symbolId, Symbol symbol, QuoteGenerationParametersBase parameters, DateTime from, DateTime to) : base(symbol, parameters, from, to) {
            var messageSymbol = new MessageSymbol(symbolId) {
                MaxLot = symbol.MaxLot,
                VariableTickList = symbol.VariableTickList,
            };

            // Raw ticks for a multiplier-1 tick period, tick bars for other tick multipliers, and
            // time bars for every other period.
            var aggregations = parameters.Period.BasePeriod == BasePeriod.Tick ? new HistoryAggregation[] { parameters.Period.PeriodMultiplier != 1 ? new HistoryAggregationTickBars(parameters.Period.PeriodMultiplier, SourceHistoryType) : new HistoryAggregationTick(SourceHistoryType) } : new HistoryAggregation[] { new HistoryAggregationTime(parameters.Period, SourceHistoryType) };

            // A one-tick period uses the secondary tick generator regardless of the modelling
            // schema.
            if (parameters.Period == Period.TICK1) {
                _quoteGenerator = new SecondaryTickQuoteGenerator(messageSymbol);
            } else {
                switch (parameters.ModellingSchema) {
                    case ModellingSchema.OHLC: _quoteGenerator = new SecondaryOhlcQuoteGenerator(messageSymbol); break;
                    case ModellingSchema.ControlPoints: _quoteGenerator = new SecondaryControlPointsQuoteGenerator(messageSymbol); break;
                    case ModellingSchema.RandomWalk: _quoteGenerator = new SecondaryRandomWalkQuoteGenerator(messageSymbol); break;
                    case ModellingSchema.EveryPriceInsideBar: _quoteGenerator = new SecondaryEveryPriceQuoteGenerator(messageSymbol, parameters.EveryPriceInsideBarDirection, parameters.TickSizeStep); break;
                    // An unsupported schema throws from the constructor, so no loading task is
                    // started.
                    default: throw new Exception(Messages.UnknownModellingSchema());
                }
            }

            _aggregations = aggregations;

            // Starts the background task after both generator and aggregations are assigned; it
            // fetches nothing until RequestQuotes opens the gate.
            StartLoading(_cancellationTokenSource.Token);
        }
    }
}
