/*
 * Holds the channel-name strings for websocket subscriptions as compile-time constants, covering
 * market data channels and account channels.
 */
using System;

namespace CryptoComVendor.Api.Connection
{
    class CryptoComWSChannels
    {

        internal const string Trade = "trade";
        internal const string Ticker = "ticker";
        internal const string Book = "book";
        internal const string Index = "index";
        internal const string Mark = "mark";
        internal const string Funding = "funding";
        /// <summary>
        /// From here down the names start with "user."; the three margin channels add a further
        /// "margin." segment.
        /// </summary>
        internal const string UserBalance = "user.balance";
        internal const string UserOrder = "user.order";
        internal const string UserTrade = "user.trade";
        internal const string UserPositions = "user.positions";
        internal const string AccountMarginBalanceUpdate = "user.margin.balance";
        internal const string AccountMarginOrdersUpdate = "user.margin.order";
        internal const string AccountMarginTradesUpdate = "user.margin.trade";

    }
}
