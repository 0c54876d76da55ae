/*
 * Callback signatures for dxFeed data: day bars built from optional trade, quote, summary and
 * profile events, order book snapshots of asks and bids, and single-order book updates.
 */
using com.dxfeed.api.events;

namespace DxFeedVendor
{
    delegate void OnDayBarHandler(string symbol, IDxTradeBase? trade, IDxQuote? quote, IDxSummary? summary, IDxProfile? profile, bool isFirstTrade = false);

    delegate void OnOrderBookSnapshotHandler(string symbol, IEnumerable<IDxOrder> asks, IEnumerable<IDxOrder> bids);

    delegate void OnOrderBookUpdateHandler(string symbol, IDxOrder order, bool needRemoveFromAsks, bool needRemoveFromBids, bool isRemoveEventOnly);
}
