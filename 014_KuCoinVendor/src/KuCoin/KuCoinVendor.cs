/*
 * Presents several sub-vendors to the trading platform as one vendor. The constructor fixes the
 * full set of sub-vendors. Connect walks that set in order, hooks each one's NewMessage to
 * PushMessage, adds it to the active list, and stops at the first one that is cancelled or not
 * connected. Catalogue and metadata queries merge the results of every active sub-vendor, while
 * history and quote subscriptions go to the first active sub-vendor that reports owning the
 * symbol. Disconnect unhooks and disconnects each active sub-vendor and empties the active list,
 * so the merging queries then return empty lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using KuCoin.SubVendors;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace KuCoin
{
    class KuCoinVendor : Vendor
    {
        /// <summary>
        /// Sub-vendors in the current connection, in constructor order. Each is added before its
        /// Connect call, so one that failed is still listed and Disconnect will unhook it.
        /// </summary>
        protected List<KuCoinVendorSubVendor> _subVendors;
        /// <summary>
        /// Every sub-vendor given to the constructor. Connect copies from it, so the same set can
        /// be connected again after Disconnect clears _subVendors.
        /// </summary>
        private readonly KuCoinVendorSubVendor[] _allSubVendors;
        public KuCoinVendor(params KuCoinVendorSubVendor[] vendors)
        {
            _subVendors = new List<KuCoinVendorSubVendor>();
            _allSubVendors = vendors;
        }

        /// <summary>
        /// Returns the first result that is cancelled or not Connected unchanged, which leaves the
        /// later sub-vendors unconnected. With an empty constructor list the loop is skipped and
        /// success is reported.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            _subVendors.Clear();
            foreach (var subVendor in _allSubVendors)
            {
                _subVendors.Add(subVendor);
                subVendor.NewMessage += on_sub_vendor_new_message;
                var connectResult = subVendor.Connect(connectRequestParameters);
                if (connectResult.Cancelled || connectResult.State != ConnectionState.Connected)
                    return connectResult;
            }
            return ConnectionResult.CreateSuccess(Strings.Successfully);
        }

        public override void OnConnected(CancellationToken token)
        {
            foreach (var subVendor in _subVendors)
                subVendor.OnConnected(token);
        }

        public override PingResult Ping()
        {
            // Reports Disconnected when nothing is active or any sub-vendor has dropped. When all
            // are connected, the first sub-vendor's ping stands for the whole vendor.
            if (_subVendors.Count == 0 || _subVendors.Any(x => !x.IsConnected))
                 return new PingResult { State = PingEnum.Disconnected };

            return _subVendors[0].Ping();
        }

        public override void Disconnect()
        {
            foreach (var subVendor in _subVendors)
            {
                subVendor.NewMessage -= on_sub_vendor_new_message;
                subVendor.Disconnect();
            }

            _subVendors.Clear();
            base.Disconnect();
        }

        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return new List<MessageRule>
            {
                new MessageRule{ Name = Strings.Use_Train_History, Value = false},
            };
        }

        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            return new List<MessageExchange>
            {
                new MessageExchange{ Id = Strings.Exchange, ExchangeName = Strings.Exchange_Name },
            };
        }

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            var symbolTypes = new List<SymbolType>();

            // Concatenates each sub-vendor's symbol types without removing duplicates and skips a
            // sub-vendor that returns null.
            foreach (var subVendor in _subVendors)
            {
                var subSymbolTypes = subVendor.GetSymbolTypes(token);
                if (subSymbolTypes != null)
                    symbolTypes.AddRange(subSymbolTypes.SymbolTypes);
            }

            return new MessageSymbolTypes { SymbolTypes = symbolTypes };
        }

        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            var symbols = new List<MessageSymbol>();

            foreach (var subVendor in _subVendors)
            {
                var subSymbols = subVendor.GetSymbols(token);
                if (subSymbols != null)
                    symbols.AddRange(subSymbols);
            }

            return symbols;
        }

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            // Assets are keyed by Id, so an asset reported by more than one sub-vendor appears
            // once, and the later sub-vendor in list order wins. For example, two sub-vendors both
            // listing Id X leave only the second one's X.
            var assetDict = new Dictionary<string, MessageAsset>();

            foreach (var subVendor in _subVendors)
            {
                var subAssets = subVendor.GetAssets(token);
                if (subAssets != null)
                    foreach (var asset in subAssets)
                        assetDict[asset.Id] = asset;
            }

            return assetDict.Values.ToList();
        }

        /// <summary>
        /// Takes the union of all sub-vendors' aggregations, periods and history types, with
        /// Distinct dropping repeats. The download steps are fixed here, at one day for minute data
        /// and 1400 days for day data.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var allowedAggregations = new List<string>();
            var allowedPeriodsHistoryAggregationTime = new List<Period>();
            var allowedHistoryTypesHistoryAggregationTime = new List<HistoryType>();
            var allowedHistoryTypesHistoryAggregationTick = new List<HistoryType>();

            foreach (var subVendor in _subVendors)
            {
                var subMetadata = subVendor.GetHistoryMetadata(cancelationToken);
                if (subMetadata != null)
                {
                    allowedAggregations.AddRange(subMetadata.AllowedAggregations);
                    allowedPeriodsHistoryAggregationTime.AddRange(subMetadata.AllowedPeriodsHistoryAggregationTime);
                    allowedHistoryTypesHistoryAggregationTime.AddRange(subMetadata.AllowedHistoryTypesHistoryAggregationTime);
                    allowedHistoryTypesHistoryAggregationTick.AddRange(subMetadata.AllowedHistoryTypesHistoryAggregationTick);
                }
            }

            return new HistoryMetadata
            {
                AllowedAggregations = allowedAggregations.Distinct().ToArray(),
                AllowedPeriodsHistoryAggregationTime = allowedPeriodsHistoryAggregationTime.Distinct().ToArray(),
                AllowedHistoryTypesHistoryAggregationTime = allowedHistoryTypesHistoryAggregationTime.Distinct().ToArray(),
                AllowedHistoryTypesHistoryAggregationTick = allowedHistoryTypesHistoryAggregationTick.Distinct().ToArray(),
                DownloadingStep_Minute = TimeSpan.FromDays(1.0),
                DownloadingStep_Day = TimeSpan.FromDays(1400.0)
            };
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            // A symbol that no active sub-vendor owns falls through to the base Vendor
            // implementation.
            if (try_get_sub_vendor(requestParameters.SymbolId, out var subVendor))
                return subVendor.LoadHistory(requestParameters);

            return base.LoadHistory(requestParameters);
        }

        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // Subscribe and unsubscribe requests for a symbol that no active sub-vendor owns are
            // dropped silently.
            if (try_get_sub_vendor(parameters.SymbolId, out var subVendor))
                subVendor.SubscribeSymbol(parameters);
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (try_get_sub_vendor(parameters.SymbolId, out var subVendor))
                subVendor.UnSubscribeSymbol(parameters);
        }

        /// <summary>
        /// Picks the first active sub-vendor in connection order that accepts the id, so the
        /// earlier one wins if two own it. Returns false with a null out value when none does.
        /// </summary>
        protected bool try_get_sub_vendor(string symbolId, out KuCoinVendorSubVendor subVendor)
        {
            subVendor = _subVendors?.FirstOrDefault(x => x.IsContainsSymbol(symbolId));
            return subVendor != null;
        }

        /// <summary>
        /// Forwards each sub-vendor message to the platform, which is why Connect and Disconnect
        /// hook and unhook this handler.
        /// </summary>
        private void on_sub_vendor_new_message(object sender, VendorEventArgs e)
        {
            PushMessage(e.Message);
        }
    }
}
