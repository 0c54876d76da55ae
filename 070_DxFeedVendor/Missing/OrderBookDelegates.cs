// Missing from the part: the handler types of OrderBookReconstructor's events (written from their invocations).
namespace 냡
{
    internal delegate void OrderBookHadlerDelegate(string symbol, IEnumerable<com.dxfeed.api.events.IDxOrder> asks, IEnumerable<com.dxfeed.api.events.IDxOrder> bids);

    internal delegate void DXFeedDePthOrderHandlerDelegate(string symbol, com.dxfeed.api.events.IDxOrder order, bool needRemoveFromAsks, bool needRemoveFromBids, bool isRemoveEventOnly);
}

// Missing from the part: the handler types of OrderbookSubscriber's events (written from their invocations).
namespace DxFeedVendor
{
    internal delegate void NewOrderSnapsShotArrived(string symbol, IEnumerable<com.dxfeed.api.events.IDxOrder> asks, IEnumerable<com.dxfeed.api.events.IDxOrder> bids);

    internal delegate void NewOrderIncreamentalArrived(string symbol, com.dxfeed.api.events.IDxOrder order, bool needRemoveFromAsks, bool needRemoveFromBids, bool isRemoveEventOnly);
}
