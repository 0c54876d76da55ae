/*
 * Handles spot-market REST requests and stream messages on top of KuCoinApiBase. Each REST call
 * appends a path to Config.RestAPI and sends it through get_response. It copies the response's
 * FormattedMessage to the out parameter and returns Data, or an empty array or new object when
 * Data is null. Callers therefore test the message for errors, not the result for null. History is
 * fetched in time-based pages, subscriptions get spot topics, and incoming JSON sections become
 * spot-specific data types for the base class.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;

namespace KuCoin.SubVendors
{
    class KuCoinSpotApi : KuCoinApiBase, KuCoin.IKuCoinApi
    {
        public KuCoinSpotApi(KuCoin.KuCoinApiConfig apiConfig) : base(apiConfig) { }

        public KuCoinSpotApi(string apiKey, string apiSecretKey, string apiPassphrase, KuCoin.KuCoinApiConfig apiConfig)
            : base(apiKey, apiSecretKey, apiPassphrase, apiConfig)
        { }

        /// <summary>
        /// Returns the spot symbol list. The caller in KuCoinVendorSpotSubVendor treats a non-empty
        /// message as failure, even though an empty array still comes back.
        /// </summary>
        internal KuCoinSpotSymbol[] GetSymbols(CancellationToken token, out string message)
        {
            var response = get_response<KuCoinSpotSymbol[]>(Config.RestAPI + Strings.Get_Symbols, token, false);
            message = response.FormattedMessage;
            return response.Data ?? new KuCoinSpotSymbol[0];
        }

        internal KuCoin.KuCoinCurrency[] GetAssets(CancellationToken token, out string message)
        {
            var response = get_response<KuCoin.KuCoinCurrency[]>(Config.RestAPI + Strings.Get_Currencies, token, false);
            message = response.FormattedMessage;
            return response.Data ?? new KuCoin.KuCoinCurrency[0];
        }

        /// <summary>
        /// Passes get_pagingation the page lambda, the since-until range,
        /// Config.MaxCandlesCountPerRequest as page size and time paging mode, then joins the
        /// pages. The lambda gets a window start and end and builds the kline query from the symbol
        /// id, both bounds in Unix seconds and the period's GetEnumMember value, joined with
        /// Strings.Delimiter_Ampersand.
        /// </summary>
        internal override KuCoinCandle[] GetHistory(KuCoinSymbol symbolItem, KuCoin.KuCoinPeriod period, DateTime since, DateTime until, CancellationToken token, out string message)
        {
            // The page lambda captures this so that a message from the pages can be returned after
            // paging ends.
            string responseMessage = null;
            var candlesList = get_pagingation((s, u) =>
            {
                var requestParams = new List<string>()
                {
                     $"{Strings.Request_Param_Symbol}{symbolItem.SymbolId}",
                     $"{Strings.Request_Param_FromUnixTimestamp}{s.ToUnixSeconds()}",
                     $"{Strings.Request_Param_ToUnixTimestamp}{u.ToUnixSeconds()}",
                     $"{Strings.Request_Param_Type}{period.GetEnumMember()}"
                };
                var getHistoryResp = get_response<KuCoin.KuCoinCandlesResponse>(Config.RestAPI + Strings.Get_Klines + string.Join(Strings.Delimiter_Ampersand, requestParams), token, true);
                // The first error message from any page is kept. Later pages do not overwrite it.
                if (string.IsNullOrEmpty(responseMessage))
                    responseMessage = getHistoryResp.FormattedMessage;
                var candles = getHistoryResp.Data?.Candles;
                // A page without data yields an empty array, never null, so paging can still join
                // it.
                return candles?.ToArray() ?? new KuCoinCandle[0];
            }, since, until, Config.MaxCandlesCountPerRequest, KuCoin.KuCoinPagingMode.Time, token);
            message = responseMessage;

            return candlesList.ToArray();
        }

        internal override KuCoinTradeItem[] get_trades_history(KuCoinSymbol symbolItem, DateTime since, DateTime until, CancellationToken token, out string message)
        {
            var getTradesResp = get_response<KuCoinTradeItem[]>(Config.RestAPI + Strings.Get_Trade_History + symbolItem.SymbolId, token, true);
            message = getTradesResp.FormattedMessage;
            return getTradesResp.Data ?? new KuCoinTradeItem[0];
        }

        /// <summary>
        /// Fetches one symbol's ticker. A null Data becomes an empty ticker, so the message is the
        /// only sign of failure.
        /// </summary>
        public override KuCoinTicker GetPing(KuCoinSymbol symbolItem, CancellationToken token, out string message)
        {
            var getPingResp = get_response<KuCoinTicker>(Config.RestAPI + Strings.Get_Ticker + symbolItem.SymbolId, token, false);
            message = getPingResp.FormattedMessage;
            return getPingResp.Data ?? new KuCoinTicker();
        }

        internal KuCoin.KuCoinServerTime GetServerTime(CancellationToken token, out string message)
        {
            var serverTime = get_response<KuCoin.KuCoinServerTime>(Config.RestAPI + Strings.Get_Server_Time, token, false);
            message = serverTime.FormattedMessage;
            return serverTime.Data ?? new KuCoin.KuCoinServerTime();
        }

        /// <summary>
        /// Handles spot level-2 messages here, applying every ask and then every bid to the
        /// symbol's Level2Builder one entry at a time. Other message kinds go to the base
        /// implementation.
        /// </summary>
        protected override void update_level2_data(KuCoinDepthItem depthItem, string prop, string message, JObject quoteObj)
        {
            if (message == Strings.Subscribe_QuoteField_Level2_Spot)
            {
                var quoteData = (quoteObj.SelectToken(Strings.Quote_SectionData))?.ToObject<KuCoin.KuCoinLevel2Values>();
                foreach (var itemAsk in quoteData.Asks)
                    depthItem.Level2Builder.update_by_quotes(itemAsk);
                foreach (var itemBid in quoteData.Bids)
                    depthItem.Level2Builder.update_by_quotes(itemBid);
            }
            else
                base.update_level2_data(depthItem, prop, message, quoteObj);
        }

        /// <summary>
        /// Builds a one-symbol subscription. The quote type picks the spot topic, all four spot
        /// topics are marked batch-capable, and any other quote type throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        protected override KuCoinSubscription create_subscription(KuCoinSymbol symbolItem, KuCoin.KuCoinQuoteType quoteType, bool isMarginAccount)
        {
            var subscriptionItem = new KuCoinSubscription(isMarginAccount);
            switch (quoteType)
            {
                case KuCoin.KuCoinQuoteType.LastTrade:
                    subscriptionItem.BaseTopic = Strings.Subscribe_LastTrade_Spot;
                    subscriptionItem.IsBatchSupported = true;
                    break;
                case KuCoin.KuCoinQuoteType.Level2:
                    subscriptionItem.BaseTopic = Strings.Subscribe_Level2_Spot;
                    subscriptionItem.IsBatchSupported = true;
                    break;
                case KuCoin.KuCoinQuoteType.Quote:
                    subscriptionItem.BaseTopic = Strings.Subscribe_Quotes_Spot;
                    subscriptionItem.IsBatchSupported = true;
                    break;
                case KuCoin.KuCoinQuoteType.Snapshot:
                    subscriptionItem.BaseTopic = Strings.Subscribe_Snapshots_Spot;
                    subscriptionItem.IsBatchSupported = true;
                    break;
                default:
                    throw new ArgumentOutOfRangeException($"{Strings.QuoteType}{quoteType}");
            }
            subscriptionItem.Add(symbolItem.SymbolId);

            return subscriptionItem;
        }

        /// <summary>
        /// Deserializes the trade section of a stream message into the spot trade type and returns
        /// null when the section is absent. get_ping_success does the same for the ticker section.
        /// </summary>
        protected override KuCoin.KuCoinTradeData get_last_data_sucess(JObject quoteObj)
        {
            var quoteData = quoteObj.SelectToken(Strings.Trade_SectionData);
            return quoteData?.ToObject<KuCoinSpotTradeData>();
        }

        protected override KuCoin.KuCoinQuoteData get_ping_success(JObject quoteObj)
        {
            var quoteData = quoteObj.SelectToken(Strings.Ticker_SectionData);
            return quoteData?.ToObject<KuCoinSpotQuoteData>();
        }
    }
}
