/*
 * Callback signatures that pass dxFeed events along with a port string: an order book snapshot
 * split into bid and ask sequences, a single order update with three flags, and a quote combining
 * trade, quote, summary and profile events.
 */
namespace DxFeedVendor.VendorModel
{
    using System.Collections.Generic;

    internal delegate void OrderBookSnapshotHandler(string port, IEnumerable<com.dxfeed.api.events.IDxOrder> bidOrders, IEnumerable<com.dxfeed.api.events.IDxOrder> askOrders);

    internal delegate void OrderUpdateHandler(
        string port,
        com.dxfeed.api.events.IDxOrder order,
        bool removed,
        bool _internal,
        bool completed);

    internal delegate void QuoteHandler(
        string port,
        com.dxfeed.api.events.IDxTradeBase trade,
        com.dxfeed.api.events.IDxQuote quote,
        com.dxfeed.api.events.IDxSummary summary,
        com.dxfeed.api.events.IDxProfile profile,
        bool isLastBeforeSubscribe = false);
}
