/*
 * Wraps an IExternalMarketDataVendor in a facade that decides for each call whether to use the
 * external vendor, the platform's native history loader, or both. Connect builds a fresh
 * ExternalMarketDataVendorInternal and stores in m_IsAPIAvailable whether it succeeded. That flag
 * gates the metadata and history calls, while subscription calls go through whenever an inner
 * instance exists. For tick history, the vendor's result is extended with native ticks for the
 * recent part of the range, which MaxNativeTicksLoadingPeriod limits.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using ZalteVik;
using Resources;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.DataLayer.ExternalMarketDataVendor
{
    public sealed class ExternalMarketDataVendor
    {
        /// <summary>
        /// Null until the first Connect and replaced on each later one, which is why Disconnect and
        /// the subscription calls check it.
        /// </summary>
        private IExternalMarketDataVendor m_ExternalMarketDataVendorInternal;

        /// <summary>
        /// False until a Connect returns Success. While it is false, metadata calls return empty
        /// objects and LoadHistory leaves the whole request to the native delegate.
        /// </summary>
        private bool m_IsAPIAvailable;

        public event EventHandler<VendorEventArgs> NewMessage;

        /// This property is responsible for how much we load historical ticks natively from the server 
        /// and how much is loaded from historical data vendor.
        /// Thus fresh ticks can be loaded directly from the exchange, older tick data will be loaded from the historical vendor
        public TimeSpan MaxNativeTicksLoadingPeriod { private get; set; }

        /// This predicate can be customized from outside based on SymbolId.
        public Predicate<string> AllowCalculateQuoteAssetVolumePredicate { private get; set; }

        public ConnectionResult Connect(ConnectRequestParameters connectRequestParameters, Predicate<HistoryGateway.Client.Models.QInstrument> instrumentsFilter, HistoryGateway.Client.Models.QClientProvidedData providedData = HistoryGateway.Client.Models.QClientProvidedData.All)
        {
            // The predicate is read here, so it must be set before Connect. Setting it afterwards
            // does not reach the existing inner instance.
            m_ExternalMarketDataVendorInternal = new ExternalMarketDataVendorInternal(StringResources.ExternalVendorKey(), instrumentsFilter, AllowCalculateQuoteAssetVolumePredicate, providedData);
            var connectResult = m_ExternalMarketDataVendorInternal.Connect(connectRequestParameters);
            m_IsAPIAvailable = connectResult.State == ConnectionState.Success;
            if (m_IsAPIAvailable)
            {
                Core.Instance.Loggers.Log(StringResources.VendorMetadataToString(), LoggingLevel.System);
                // The handler is attached only on success, so NewMessage never fires after a
                // failed Connect.
                m_ExternalMarketDataVendorInternal.NewMessage += M_ExternalMarketDataVendorInternal_NewMessage;
            }
            else
            {
                Core.Instance.Loggers.Log(StringResources.UnConnectionIsCompletedUnsuccessfully(), LoggingLevel.System);
                connectResult.Message = StringResources.UnConnectionIsCompletedUnsuccessfully();
            }
            return connectResult;
        }

        public void Disconnect()
        {
            if (m_ExternalMarketDataVendorInternal != null)
            {
                m_ExternalMarketDataVendorInternal.NewMessage -= M_ExternalMarketDataVendorInternal_NewMessage;
                m_ExternalMarketDataVendorInternal.Disconnect();
            }
        }

        public void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            m_ExternalMarketDataVendorInternal?.SubscribeSymbol(parameters);
        }

        public void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            m_ExternalMarketDataVendorInternal?.UnSubscribeSymbol(parameters);
        }

        public HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            if (!m_IsAPIAvailable)
            {
                return new HistoryMetadata();
            }
            return m_ExternalMarketDataVendorInternal.GetHistoryMetadata(cancelationToken);
        }

        public IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters, LoadHistoryNativeDelegate loadNativeDelegate)
        {
            if (!m_IsAPIAvailable)
            {
                // A null delegate makes the result null.
                return loadNativeDelegate?.Invoke(requestParameters);
            }

            var historyItems = m_ExternalMarketDataVendorInternal.LoadHistory(requestParameters);
            if (historyItems == null)
            {
                return null;
            }

            // Only tick requests are merged with native data. Other aggregations return the
            // vendor's items as they are.
            if (requestParameters.Aggregation is HistoryAggregationTick)
            {
                var fromTime = requestParameters.FromTime;
                var toTime = requestParameters.ToTime;

                var lastHistoryItem = historyItems.LastOrDefault();
                if (lastHistoryItem != null)
                {
                    var lastHistoryItemTime = lastHistoryItem.TimeLeft;
                    // Native ticks fill the gap after the vendor's last tick only when that tick
                    // is younger than MaxNativeTicksLoadingPeriod and ToTime lies past it. With a
                    // one-hour period, now at 12:00, a last vendor tick at 11:30 and ToTime at
                    // 12:00, native loading starts one tick after 11:30. With the last tick at
                    // 10:00, the vendor's items are returned alone.
                    if (Core.Instance.TimeUtils.DateTimeUtcNow - lastHistoryItemTime < MaxNativeTicksLoadingPeriod && toTime > lastHistoryItemTime)
                    {
                        // Starting one tick later keeps the vendor's last tick from being loaded a
                        // second time.
                        fromTime = lastHistoryItemTime.AddTicks(1);
                    }
                    else
                    {
                        return historyItems;
                    }
                }
                else if (Core.Instance.TimeUtils.DateTimeUtcNow - fromTime >= MaxNativeTicksLoadingPeriod)
                {
                    // The vendor returned nothing and the range starts outside the native window,
                    // so neither source is used. For example, FromTime 09:00 with now at 12:00 and
                    // a one-hour period ends here, while FromTime 11:15 falls through and native
                    // loading covers the whole range.
                    return new List<IHistoryItem>();
                }

                // A copy is changed so that the caller's requestParameters keep their original
                // FromTime.
                var requestParametersNative = requestParameters.Copy;
                requestParametersNative.FromTime = fromTime;

                var historyItemsFromVendor = loadNativeDelegate?.Invoke(requestParametersNative);
                if (historyItemsFromVendor != null)
                {
                    // Native ticks are appended after the vendor's. Because they start after the
                    // vendor's last tick, the list stays in time order when each source returns
                    // ascending ticks.
                    historyItems.AddRange(historyItemsFromVendor);
                }
            }
            return historyItems;
        }

        public VolumeAnalysisMetadata GetVolumeAnalysisMetadata()
        {
            if (!m_IsAPIAvailable)
            {
                return new VolumeAnalysisMetadata();
            }
            return m_ExternalMarketDataVendorInternal.GetVolumeAnalysisMetadata();
        }

        public VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
        {
            return m_ExternalMarketDataVendorInternal.LoadVolumeAnalysis(requestParameters);
        }

        public bool TryGetMessageSymbol(string symbolId, out MessageSymbol messageSymbol)
        {
            return m_ExternalMarketDataVendorInternal.TryGetMessageSymbol(symbolId, out messageSymbol);
        }

        private void M_ExternalMarketDataVendorInternal_NewMessage(object sender, VendorEventArgs e)
        {
            NewMessage?.InvokeSafely(sender, e);
        }
    }
}
