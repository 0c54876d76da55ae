/*
 * Adapts the Coinbase client to the platform's vendor contract. Connect checks that a network is
 * available, builds a fresh Net.Coinbase client wrapped in a Net.Vendor, hooks its message event
 * and hands the connect request to it. Incoming messages flow from that inner vendor through
 * CoinbaseProVendor_OnMessageReceived into PushMessage. Every override except GetHistoryMetadata
 * delegates to the inner vendor, so Connect must run first because it assigns the field they all
 * use.
 */
using System;
using System.Collections.Generic;
using System.Net.NetworkInformation;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CoinbaseProVendor
{
    public class CoinbaseVendor : Vendor
    {
        /// <summary>
        /// Assigned only by Connect and null until then. Each Connect replaces it with a new client
        /// pair.
        /// </summary>
        private Net.Vendor CoinbaseProVendor;

        static CoinbaseVendor()
        {
        }

        public static VendorMetaData GetVendorMetaData()
        {
            var data = new VendorMetaData();
            return data;
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // The check runs before anything is built, so a failed check leaves the previous inner
            // vendor, or null, in place.
            if (!NetworkInterface.GetIsNetworkAvailable())
            {
                return ConnectionResult.CreateFail(loc._("No internet connection"));
            }

            var coinbaseConn = new Net.Coinbase();
            CoinbaseProVendor = new Net.Vendor(coinbaseConn);

            // The handler is attached before Connect, so any message the inner vendor raises
            // during connection is already forwarded.
            CoinbaseProVendor.OnMessageReceived += CoinbaseProVendor_OnMessageReceived;
            return CoinbaseProVendor.Connect(connectRequestParameters);
        }

        /// <summary>
        /// Passes each message from the inner vendor to the platform unchanged.
        /// </summary>
        private void CoinbaseProVendor_OnMessageReceived(Message message)
        {
            PushMessage(message);
        }

        public override void OnConnected(CancellationToken token)
        {
            CoinbaseProVendor.OnConnected(token);
        }

        /// <summary>
        /// Unhooks before disconnecting so no messages are pushed during teardown. Does nothing if
        /// Connect never got past the network check.
        /// </summary>
        public override void Disconnect()
        {
            if (CoinbaseProVendor == null)
                return;

            CoinbaseProVendor.OnMessageReceived -= this.CoinbaseProVendor_OnMessageReceived;

            CoinbaseProVendor.Disconnect();
        }

        public override PingResult Ping()
        {
            return CoinbaseProVendor.Ping();
        }

        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            return CoinbaseProVendor.GetAccounts(token);
        }

        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            return CoinbaseProVendor.GetCryptoAssetBalances(token);
        }

        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return CoinbaseProVendor.GetRules(token);
        }

        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            return CoinbaseProVendor.GetSymbols(token);
        }

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return CoinbaseProVendor.GetSymbolTypes(token);
        }

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            return CoinbaseProVendor.GetAssets(token);
        }

        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            return CoinbaseProVendor.GetExchanges(token);
        }

        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            CoinbaseProVendor.SubscribeSymbol(parameters);
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            CoinbaseProVendor.UnSubscribeSymbol(parameters);
        }

        /// <summary>
        /// Built locally rather than asked of the inner vendor. It allows minute and tick
        /// aggregation, candle periods from one minute to one day, and only Last-price history for
        /// both aggregation kinds.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var metadata = new HistoryMetadata();
            metadata.AllowedAggregations = [Constants.HistoryTypeMinute, Constants.HistoryTypeTick];
            metadata.AllowedPeriodsHistoryAggregationTime = [ Period.MIN1, Period.MIN5,
                Period.MIN15, Period.HOUR1,
                Period.HOUR6, Period.DAY1];
            metadata.AllowedHistoryTypesHistoryAggregationTime =[ HistoryType.Last ];
            metadata.AllowedHistoryTypesHistoryAggregationTick =[ HistoryType.Last ];
            // Sets the tick history download step to one hour.
            metadata.DownloadingStep_Tick = TimeSpan.FromHours(1);

            return metadata;
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            return CoinbaseProVendor.LoadHistory(requestParameters);
        }
    }
}
