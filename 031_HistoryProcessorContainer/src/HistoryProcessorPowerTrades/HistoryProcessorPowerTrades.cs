/*
 * Adapts the power-trades aggregation to the platform's history pipeline. The static constructor
 * verifies assembly signatures and consistency before any instance exists. Initialize checks
 * licensing and builds a PowerTradesProcessor from the aggregation's parameters. Historical Last
 * items (AggregateHistory) and live Last quotes (ProcessQuote) are both converted to TradeItem and
 * fed through that one processor, so live trades continue the zone state left by history.
 * Completed zones are returned as a list for history and raised one event each for live data;
 * Initialize has to run before either feed.
 */
namespace HistoryProcessorPowerTrades
{
    using System;
    using System.Collections.Generic;
    using System.Reflection;
    using PowerTradesProcessing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils.Extensions;

    public class HistoryProcessorPowerTrades : HistoryProcessor
    {
        private PowerTradesProcessor powerTradesProcessor;
        /// <summary>
        /// Runs once, before the type is first used. A failed check ends the process inside Verify
        /// instead of throwing, so no instance is ever created.
        /// </summary>
        static HistoryProcessorPowerTrades()
        {
SignatureChecker.Verify(typeof(Core).Assembly.Location);
SignatureChecker.Verify(typeof(HistoryProcessorPowerTrades).Assembly.Location);
AssemblyConsistencyChecker.Verify(typeof(Core).Assembly, typeof(HistoryProcessorPowerTrades).Assembly);
        }


        /// <summary>
        /// Supplies the aggregation descriptor that pairs with this processor.
        /// </summary>
        public static HistoryAggregation GetInfo()
        {
            return new HistoryAggregationPowerTrades();
        }

        /// <summary>
        /// Asks for Last (trade) quotes, the only quote kind ProcessQuote acts on.
        /// </summary>
        public override SubscribeQuoteType? GetSubscribeQuoteType => SubscribeQuoteType.Last;

        /// <summary>
        /// Licensing passes when a rule exists for the aggregation type name (item1) or for the
        /// combined name (item2), or when the rules manager allows item2 for the symbol. For
        /// example, aggregation type A and processor type P give item2 "A.P".
        /// </summary>
        public override void Initialize(HistoryRequestParameters historyRequestParameters)
        {
            var item1 = historyRequestParameters?.Aggregation?.GetType().FullName ?? string.Empty;
            var item2 = $"{item1}.{this.GetType().FullName}";

            if ((Core.Instance.Licences.GetLicenceRuleItem(item1) ?? Core.Instance.Licences.GetLicenceRuleItem(item2)) == null
                && !Core.Instance.RulesManager.IsAllowedBySymbol(historyRequestParameters?.Symbol, item2))
            {
                // Reports the failure and then throws before base initialization, so a refused
                // request never gets a processor.
                Core.Instance.Licences.OnLicenceCheckError($"{item2} - " + 
                    $"{historyRequestParameters.Aggregation.Name} - " + 
                    "A licence error occurs after the period has expired or this aggregation is not allowed for this symbol", string.Empty);
                throw new ArgumentException("LICENCE ERROR");
            }

            base.Initialize(historyRequestParameters);

            // For any other aggregation type the method returns here without creating a processor.
            if (!(historyRequestParameters.Aggregation is HistoryAggregationPowerTrades historyAggregation)) { return; }

            // A set CustomTickSize overrides the symbol's tick size. Symbol is assigned here,
            // which is why the Initialize call below is needed.
            this.powerTradesProcessor = new PowerTradesProcessor(historyAggregation.Parameters)
            {
                Symbol = historyRequestParameters.Symbol,
                UseCustomTickSize = historyAggregation.Parameters.CustomTickSize.HasValue,
                CurrentTickSize = historyAggregation.Parameters.CustomTickSize ?? default,
            };
            // Runs Initialize again now that Symbol is set, so priceRange is derived from the tick
            // size. The constructor's own call ran with no symbol.
            this.powerTradesProcessor.Initialize();
        }

        /// <summary>
        /// Accepts only a tick aggregation of Last history. It walks the items in order and
        /// collects every zone the processor completes.
        /// </summary>
        public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
        {
            var result = new List<IHistoryItem>();
            var cancellationToken = historyHolder.RequestParameters.CancellationToken;

            if (!(historyHolder.RequestParameters.Aggregation is HistoryAggregationTick historyAggregation))
            {
                throw new InvalidOperationException("Only tick data supported by aggregation");
            }

            if (historyAggregation.HistoryType != HistoryType.Last)
            {
                throw new InvalidOperationException("Only Last data supported by aggregation");
            }

            for (var i = 0; i < historyHolder.History.Count; i++)
            {
                if (cancellationToken.IsCancellationRequested)
                {
                    // On cancellation, the zones found so far are returned rather than discarded.
                    return result;
                }

                // Items that are not HistoryItemLast are skipped; the bar's TimeLeft serves as the
                // trade time.
                if (historyHolder.History[i] is HistoryItemLast historyItemLast)
                {
                    var last = new TradeItem
                    {
                        Price = historyItemLast.Price,
                        Volume = historyItemLast.Volume,
                        Time = historyItemLast.TimeLeft,
                        AggressorFlag = historyItemLast.AggressorFlag,
                    };

                    // Process returns null when no zone closed. Its list is emptied after its
                    // items are copied into result.
                    if (this.powerTradesProcessor.Process(last) is { } processHistoryItem)
                    {
                        result.AddRange(processHistoryItem);
                        processHistoryItem.Clear();
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// The live path: Size maps to Volume, and each completed zone is raised as its own history
        /// event.
        /// </summary>
        public override void ProcessQuote(MessageQuote messageQuote)
        {
            if (messageQuote is Last last)
            {
                var last1 = new TradeItem
                {
                    Price = last.Price,
                    Volume = last.Size,
                    Time = last.Time,
                    AggressorFlag = last.AggressorFlag,
                };

                if (this.powerTradesProcessor.Process(last1) is { } processHistoryItem)
                {
                    foreach (var historyItem in processHistoryItem)
                    {
                        this.OnNewHistoryItem(new HistoryEventArgs { HistoryItem = historyItem });
                    }
                }
            }
        }

        public override void Dispose()
        {
            // The processor is disposed before the base class.
            this.powerTradesProcessor?.Dispose();
            base.Dispose();
        }
    }
}
