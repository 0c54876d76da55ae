using System;
using System.Collections.Generic;

using TradingPlatform.BusinessLayer;
using AuthenticodeExaminer;
using System.Runtime.CompilerServices;

namespace HistoryProcesorLevel2
{
    /// <summary>
    /// HistoryProcessor class for building an Level2 history based on incoming Level2 quotes.
    /// </summary>
    public sealed class HistoryProcessorLevel2 : HistoryProcessor
    {
        /// <summary>
        /// Method for quick access in HistoryAggregations handling to the class instance information.
        /// </summary>
        /// <returns>
        ///     <para>A <see cref="HistoryAggregation" /> object.</para>
        /// </returns>
        public static new HistoryAggregation GetInfo()
        {
            // Level2 history has no parameters, so the descriptor is the bare aggregation.
            return new HistoryAggregationLevel2();
        }

        /// <summary>
        /// Indicates type of quotes that need subscribe from data source for appropriate work through current <see cref="HistoryProcessor" />.
        /// </summary>
        public override SubscribeQuoteType? GetSubscribeQuoteType => SubscribeQuoteType.Level2Quote;

        /// <summary>
        /// The HistoryProcessorLevel2 initialization method.
        /// The history request parameters are sets through this method.
        /// </summary>
        /// <param name="historyRequestParameters">Object that contains common and system information for history request.</param>
        public override void Initialize(HistoryRequestParameters historyRequestParameters)
        {
            // The aggregation type is checked before base initialization, so a wrong aggregation
            // leaves the processor uninitialized.
            if (!(historyRequestParameters.Aggregation is HistoryAggregationLevel2))
            {
                throw new InvalidOperationException($"This history processor can not be subscribed for the history and will not provide history. Check this processor aggregation class, it must be inherited from the required aggregation class instead of {historyRequestParameters.Aggregation.Name}");
            }

            base.Initialize(historyRequestParameters);
        }

        /// <summary>
        /// The main method that processes a history array.
        /// </summary>
        /// <param name="historyHolder">The container with a base history array for aggregation.</param>
        /// <returns>
        /// <para>The returned <see cref="IList{IHistoryItem}" /> collection with aggregated history items.</para>
        /// </returns>
        public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
        {
            if (historyHolder == null)
            {
                throw new ArgumentNullException(nameof(historyHolder));
            }

            if (historyHolder.History == null)
            {
                throw new ArgumentNullException(nameof(historyHolder.History));
            }

            // Stored Level2 history is already in item form and is returned as is, with no
            // aggregation.
            return historyHolder.History;
        }

        /// <summary>
        /// Processes new incoming quote.
        /// </summary>
        /// <param name="messageQuote">Message quote with new incoming data.</param>
        public override void ProcessQuote(MessageQuote messageQuote)
        {
            switch (messageQuote)
            {
                // A single Level2 quote becomes one history item.
                case Level2Quote level2Quote:
                    {
                        this.OnNewHistoryItem(new HistoryEventArgs { HistoryItem = new HistoryItemLevel2(level2Quote) });
                        break;
                    }
                // A depth snapshot is flattened into one item per level, all asks first and then
                // all bids. Subscribers get no sign of where a snapshot starts or ends.
                case DOMQuote domQuote:
                    {
                        // An empty side raises no items.
                        foreach (var askQuote in domQuote.Asks)
                        {
                            this.OnNewHistoryItem(new HistoryEventArgs { HistoryItem = new HistoryItemLevel2(askQuote) });
                        }

                        foreach (var bidQuote in domQuote.Bids)
                        {
                            this.OnNewHistoryItem(new HistoryEventArgs { HistoryItem = new HistoryItemLevel2(bidQuote) });
                        }

                        break;
                    }
            }
        }
    }
}
