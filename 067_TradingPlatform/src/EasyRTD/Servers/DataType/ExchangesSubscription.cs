/*
 * Runs one symbol search on a background task, across every symbol type and exchange known to Core
 * and narrowed by the filter name. It publishes the IDs it finds to the cell as one array string,
 * and nothing runs it again later. The CancellationTokenSource is owned by this instance and is
 * cancelled and disposed in Dispose.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace EasyRTD.Servers.DataType
{
    /// <summary>
    /// A subscription for exchanges list update.
    /// </summary>
    sealed class ExchangesSubscription : SubscriptionBase
    {
        private readonly CancellationTokenSource cts;

        /// <summary>
        /// Creates a new subscription for exchanges list update.
        /// </summary>
        /// <param name="topicId">The topic identifier.</param>
        /// <param name="onDataUpdate">The callback invoked when data is updated.</param>
        /// <param name="filterName">The symbols "filter" name.</param>
        public ExchangesSubscription(int topicId, Action<RtdMessageDataBase> onDataUpdate, string filterName) : base(topicId, onDataUpdate)
        {
            this.cts = new CancellationTokenSource();

            this.UpdateAsync(filterName, this.cts.Token);
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            // Cancelling stops the task only if it has not started yet, because the search call
            // itself is not given the token.
            this.cts.Cancel();
            this.cts.Dispose();
            base.Dispose();
        }

        private void UpdateAsync(string filterName, CancellationToken token)
        {
            Task.Factory.StartNew(() =>
            {
                var symbols = Core.Instance.SearchSymbols(new SearchSymbolsRequestParameters
                {
                    FilterName = filterName,
                    SymbolTypes = Core.Instance.SymbolTypes,
                    ExchangeIds = Core.Instance.Exchanges.Select(x => x.Id).ToList()
                });

                var symbolsIds = symbols.Select(x => x.Id);
                this.OnDataUpdate?.Invoke(
                    new RtdMessageDataUpdate<string>
                    {
                        TopicId = this.TopicId,
                        Data = Strings.ArrayPrefix + string.Join(Strings.DataSeparatorSemicolon, symbolsIds) + Strings.ArraySuffix
                    });

            }, token);
        }
    }
}
