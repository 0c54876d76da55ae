/*
 * Adapts a ZalteVik vendor to IExternalMarketDataVendor by translating the platform's symbol ids
 * into the vendor's own ids on the way in and back again on the way out. Connect writes the vendor
 * key and the requested data types into the registered vendor's connection settings, connects a
 * new ZalteVik with them, and caches its symbol list. Every later symbol-based call resolves the
 * symbol through that list via ChangeSymbolIdIfNeededAndPrepareVendor, which also records the
 * reverse mapping. Live trades are forwarded only for symbols recorded that way, renamed to the
 * caller's id, given strictly increasing times per symbol and, where the predicate allows, a quote
 * asset volume.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using HistoryGateway.Client.Models;
using ZalteVik;
using Resources;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.DataLayer.ExternalMarketDataVendor
{
    internal sealed class ExternalMarketDataVendorInternal : IExternalMarketDataVendor
    {
        /// <summary>
        /// Null until Connect reaches vendor creation. While it is null, every symbol lookup fails,
        /// so history loads return empty lists, volume analysis returns an error and subscribing
        /// throws.
        /// </summary>
        private ZalteVik.ZalteVik m_KrakenVendor;
        private readonly string m_ExternalMarketDataVendorKey;
        private readonly Predicate<QInstrument> m_instrumentsFilter;
        private readonly Predicate<string> m_allowCalculateQuoteAssetVolumePredicate;
        private readonly QClientProvidedData m_dataTypes;
        /// <summary>
        /// Filled once at the end of a successful Connect. It is the only source
        /// TryGetMessageSymbol searches.
        /// </summary>
        private IList<MessageSymbol> m_KrakenVendorSymbols;
        /// <summary>
        /// Maps the vendor's symbol id to the caller's symbol id. Each successful lookup writes it
        /// and incoming trades read it. If two caller ids resolve to the same vendor id, the most
        /// recent lookup wins.
        /// </summary>
        private readonly Dictionary<string, string> m_nativeSymbolInternal;
        /// <summary>
        /// Holds the last time forwarded for each caller symbol id, so that forwarded trade times
        /// stay strictly increasing.
        /// </summary>
        private readonly Dictionary<string, DateTime> m_SymbolLastTimeInternal;

        public ExternalMarketDataVendorInternal(string externalMarketDataVendorKey, Predicate<QInstrument> instrumentsFilter, Predicate<string> allowCalculateQuoteAssetVolumePredicate, QClientProvidedData dataTypes = QClientProvidedData.All)
        {
            m_ExternalMarketDataVendorKey = externalMarketDataVendorKey;
            m_instrumentsFilter = instrumentsFilter;
            m_allowCalculateQuoteAssetVolumePredicate = allowCalculateQuoteAssetVolumePredicate;
            m_dataTypes = dataTypes;
            m_nativeSymbolInternal = new Dictionary<string, string>();
            m_SymbolLastTimeInternal = new Dictionary<string, DateTime>();
        }

        public ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var cancellationToken = connectRequestParameters.CancellationToken;
            // The registered vendor is found by its metadata name. The key and data types are then
            // written into its settings items before ZalteVik connects with those parameters.
            var vendorInfo = Core.Instance.Vendors.Vendors.FirstOrDefault(i => i.MetaData.VendorName == StringResources.ExternalVendorMetadataTitle());
            if (vendorInfo == null)
            {
                return ConnectionResult.CreateFail(StringResources.UnableToFindVendor(), null);
            }
            var connectionParameters = vendorInfo.ConnectionParameters;
            var connectVendorKeyItem = connectionParameters.GetItemByPath(StringResources.SettingsCategoryGeneral(), StringResources.SettingsLabelVendorKey());
            if (connectVendorKeyItem == null)
            {
                return ConnectionResult.CreateFail(StringResources.InvalidVendorKey(), null);
            }
            connectVendorKeyItem.Value = m_ExternalMarketDataVendorKey;
            var connectDataProvidedTypeItem = connectionParameters.GetItemByPath(StringResources.SettingsCategoryGeneral(), StringResources.SettingsLabelDataProvidedType());
            if (connectDataProvidedTypeItem == null)
            {
                return ConnectionResult.CreateFail(StringResources.InvalidDataProvideType(), null);
            }
            // The enum is stored as its int value.
            connectDataProvidedTypeItem.Value = (int)m_dataTypes;

            m_KrakenVendor = new ZalteVik.ZalteVik {InstrumentsFilter = m_instrumentsFilter};
            // Attached before connecting, so any message raised during Connect already reaches the
            // handler.
            m_KrakenVendor.NewMessage += M_KrakenVendor_NewMessage;

            var connectParameters = new ConnectRequestParameters(connectionParameters);
            connectParameters.CancellationToken = cancellationToken;
            var connectResult = m_KrakenVendor.Connect(connectParameters);

            if (connectResult.State != ConnectionState.Success)
            {
                return connectResult;
            }

            // A cancellation that arrives after the vendor has connected still ends Connect here,
            // before the symbol list is requested.
            if (cancellationToken.IsCancellationRequested)
            {
                return ConnectionResult.CreateCancelled(StringResources.GetConnectionCancelled());
            }

            // Without this list TryGetMessageSymbol finds nothing, so no symbol can be loaded or
            // subscribed.
            m_KrakenVendorSymbols = m_KrakenVendor.GetSymbols(cancellationToken);
            return ConnectionResult.CreateSuccess(StringResources.GetConnectionCancelled());
        }

        public void Disconnect()
        {
            if (m_KrakenVendor != null)
            {
                m_KrakenVendor.NewMessage -= M_KrakenVendor_NewMessage;
                m_KrakenVendor.Disconnect();
            }
        }

        public HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            return m_KrakenVendor?.GetHistoryMetadata(cancelationToken) ?? new HistoryMetadata();
        }

        public IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {            
            // An unresolved symbol, or a call made before Connect, yields an empty list rather
            // than an error.
            if (!ChangeSymbolIdIfNeededAndPrepareVendor(requestParameters.SymbolId, out var changedSymbolId))
            {
                return new List<IHistoryItem>();
            }

            try
            {
                Core.Instance.Loggers.Log(StringResources.LogPrefix() + StringResources.LogSeparator() + StringResources.LoadHistory() + StringResources.For() + changedSymbolId + StringResources.From() + requestParameters.FromTime + StringResources.To() + requestParameters.ToTime + StringResources.RequestEnd(), LoggingLevel.Trading);

                var stopWatch = Stopwatch.StartNew();

                // The request sent to the vendor carries the vendor's symbol id. The caller's
                // requestParameters keep the original id.
                var loadedValues = m_KrakenVendor.LoadHistory(new HistoryRequestParameters(requestParameters)
                {
                    SymbolId = changedSymbolId
                });
                Core.Instance.Loggers.Log(StringResources.LogPrefix() + StringResources.LogSeparator() + StringResources.LoadHistory() + StringResources.Count() + loadedValues.Count + StringResources.TimeSpent() + stopWatch.ElapsedMilliseconds + StringResources.ms(), LoggingLevel.Trading);

                // The predicate is asked with the caller's symbol id, not the vendor's.
                if (requestParameters.Aggregation is HistoryAggregationTick && m_allowCalculateQuoteAssetVolumePredicate != null && m_allowCalculateQuoteAssetVolumePredicate(requestParameters.SymbolId))
                {
                    // Only items that are a HistoryItemLast get the quote asset volume.
                    foreach (HistoryItemLast tick in loadedValues.OfType<HistoryItemLast>())
                    {
                        // A Price of 2.5 and a Volume of 4 give a quote asset volume of 10.
                        tick.QuoteAssetVolume = tick.Price * tick.Volume;
                    }
                }

                return loadedValues;
            }
            catch (Exception exception)
            {
                // Any exception from loading or logging is logged and turned into an empty list.
                // The finally block logs completion on every path, including this one.
                Core.Instance.Loggers.Log(exception);
                return new List<IHistoryItem>();
            }
            finally
            {
                Core.Instance.Loggers.Log(StringResources.LoadHistoryFinished(), LoggingLevel.Trading);
            }
        }

        public VolumeAnalysisMetadata GetVolumeAnalysisMetadata()
        {
            return m_KrakenVendor?.GetVolumeAnalysisMetadata() ?? new VolumeAnalysisMetadata();
        }

        public VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
        {
            if (!ChangeSymbolIdIfNeededAndPrepareVendor(requestParameters.SymbolId, out var changedSymbolId))
            {
                return VendorVolumeAnalysisByPeriodResponse.CreateError(StringResources.TryToLoadVolumeAnalysisInfoForUnavailableSymbol() + requestParameters.SymbolId);
            }

            // The copy keeps the caller's request intact while the vendor receives its own symbol
            // id.
            var requestFirstDayVolumeAnalysisParametersChangedSymbolId = requestParameters.Copy;
            requestFirstDayVolumeAnalysisParametersChangedSymbolId.SymbolId = changedSymbolId;
            return m_KrakenVendor.LoadVolumeAnalysis(requestFirstDayVolumeAnalysisParametersChangedSymbolId);
        }

        public bool TryGetMessageSymbol(string symbolId, out MessageSymbol messageSymbol)
        {
            // The caller's id is compared with the string form of each symbol's native-id
            // additional info item. The symbol found carries the vendor's own id in its Id. Before
            // Connect the list is null, and the method returns false.
            messageSymbol = m_KrakenVendorSymbols?.FirstOrDefault(i => i.SymbolAdditionalInfo.FirstOrDefault(i => i.Id == StringResources.ExternalVendorNativeSymbolId())?.Value?.ToString() == symbolId);
            return messageSymbol != null;
        }

        public event EventHandler<VendorEventArgs> NewMessage;

        public void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!ChangeSymbolIdIfNeededAndPrepareVendor(parameters.SymbolId, out var changedSymbolId))
            {
                // Unlike the other symbol-based calls, subscribing to an unresolved symbol throws
                // instead of returning quietly.
                throw new Exception(StringResources.TrySubscribeToUnavailableSymbol() + parameters.SymbolId + StringResources.Try());
            }
            m_KrakenVendor.SubscribeSymbol(new SubscribeQuotesParameters(changedSymbolId, parameters.SubscribeType));
        }

        public void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!ChangeSymbolIdIfNeededAndPrepareVendor(parameters.SymbolId, out var changedSymbolId))
            {
                // Unsubscribing from an unresolved symbol is ignored.
                return;
            }
            m_KrakenVendor.UnSubscribeSymbol(new SubscribeQuotesParameters(changedSymbolId, parameters.SubscribeType));
        }

        private bool ChangeSymbolIdIfNeededAndPrepareVendor(string symbolId, out string changedSymbolId)
        {
            changedSymbolId = null;
            if (m_KrakenVendor == null)
            {
                return false;
            }
            if (!TryGetMessageSymbol(symbolId, out var messageSymbol))
            {
                return false;
            }
            changedSymbolId = messageSymbol.Id;

            // Recorded on every lookup, including history, volume and unsubscribe calls. From then
            // on, trades for this vendor id are forwarded under symbolId.
            m_nativeSymbolInternal[changedSymbolId] = symbolId;
            return true;
        }

        private void M_KrakenVendor_NewMessage(object sender, VendorEventArgs e)
        {
            var message = e.Message as MessageQuote;
            // Only trade messages of type Last whose vendor id has been recorded pass this check.
            // All other quotes and unmapped symbols are dropped.
            if (!(message is Last last) || !m_nativeSymbolInternal.TryGetValue(last.SymbolId, out var symbolId))
            {
                return;
            }

            var time = last.Time;
            // Times are forced to rise strictly for each caller symbol. Two trades both stamped
            // 10:00:00.0000000 go out as that time and then one tick later, and an older trade is
            // likewise moved to one tick after the last forwarded time.
            if (m_SymbolLastTimeInternal.TryGetValue(symbolId, out var oldTime) && time <= oldTime)
            {
                time = oldTime.AddTicks(1);
            }
            m_SymbolLastTimeInternal[symbolId] = time;

            // A new Last is built so that it carries the caller's symbol id and the adjusted time.
            // The listed fields are copied from the vendor's message.
            var newLast = new Last(symbolId, last.Price, last.Size, time)
            {
                Buyer = last.Buyer,
                Seller = last.Seller,
                AggressorFlag = last.AggressorFlag,
                OpenInterest = last.OpenInterest,
                TradeId = last.TradeId
            };
            if (m_allowCalculateQuoteAssetVolumePredicate != null && m_allowCalculateQuoteAssetVolumePredicate(symbolId))
            {
                // Computed as Price times Size, the same rule LoadHistory applies to historical
                // ticks.
                newLast.QuoteAssetVolume = last.Price * last.Size;
            }

            NewMessage?.InvokeSafely(sender, new VendorEventArgs(e.VendorKey, newLast));
        }
    }
}
