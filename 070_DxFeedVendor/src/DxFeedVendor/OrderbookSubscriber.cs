/*
 * Keeps the bid and ask order books for one base symbol and order source, filled from a feed
 * subscription that calls this object back with snapshots and incremental updates. Several
 * platform subscribers, keyed by SymbolId, can share the same book, and each update is fanned out
 * to every one of them through the two events. All changes to the books and the subscriber map
 * happen under lock(this), which keeps feed callbacks and Subscribe and Unsubscribe from
 * interleaving.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using DxFeedVendor.API;
using DxFeedVendor.Utils;

using Newtonsoft.Json.Linq;

using TradingPlatform.BusinessLayer;

using com.dxfeed.api;
using com.dxfeed.api.candle;
using com.dxfeed.api.data;
using com.dxfeed.api.events;
using Instrument = com.dxfeed.ipf.InstrumentProfile;
using Side = com.dxfeed.api.data.Side;
namespace DxFeedVendor
{
    class OrderbookSubscriber : IDxIncOrderSnapshotListener, IDisposable
    {
        /// <summary>
        /// Ask and bid orders are keyed by the feed's order Index, so an update carrying an
        /// existing Index replaces or removes that entry.
        /// </summary>
        private readonly IDictionary<long, IDxOrder> askOrders;

        private readonly IDictionary<long, IDxOrder> bidOrders;

        /// <summary>
        /// Keyed by SymbolId, so subscribing again with the same SymbolId replaces the earlier
        /// subscriber.
        /// </summary>
        private readonly IDictionary<string, DxFeedSubscriber> subscribers;
        private readonly string baseSymbol;
        private readonly OrderSource orderSource;

        public string BaseSymbol => baseSymbol;
        public OrderSource OrderSource => orderSource;

        public IDxSubscription Subscription { get; private set; }
        public bool HasSubscribers => subscribers.Count > 0;

        internal event OnOrderBookSnapshotHandler newOrderSnapshotArrived;
        internal event OnOrderBookUpdateHandler newOrderIncreamentalArrived;

        /// <summary>
        /// Passes this object to the creator as the listener, so the subscription's callbacks
        /// arrive in OnOrderSnapshot. It then adds the base symbol when the subscription does not
        /// already have it, and adds the source unless it is EMPTY.
        /// </summary>
        public OrderbookSubscriber(Func<IDxIncOrderSnapshotListener, IDxSubscription> creator, string baseSymbol, OrderSource orderSource)
        {
            this.baseSymbol = baseSymbol;
            this.orderSource = orderSource;
            askOrders = new Dictionary<long, IDxOrder>();
            bidOrders = new Dictionary<long, IDxOrder>();
            subscribers = new Dictionary<string, DxFeedSubscriber>();
            Subscription = creator?.Invoke(this);
            if (!Subscription.GetSymbols().Contains(baseSymbol))
            {
                Subscription.AddSymbol(baseSymbol);
            }

            if (orderSource != OrderSource.EMPTY)
            {
                Subscription.AddSource((string)orderSource);
            }
        }

        /// <summary>
        /// When the book is already shared, the newcomer immediately gets a copy of the current
        /// asks and bids. The first subscriber instead waits for the next snapshot from the feed.
        /// </summary>
        internal void Subscribe(DxFeedSubscriber subscriber)
        {
            lock (this)
            {
                if (subscribers.Count != 0)
                {
                    newOrderSnapshotArrived?.Invoke(subscriber.SymbolId,
                    askOrders.Values.ToList(), bidOrders.Values.ToList());
                }
                subscribers[subscriber.SymbolId] = subscriber;
            }
        }


        internal void Unsubscribe(DxFeedSubscriber subscriber)
        {
            lock (this)
            {
                subscribers.Remove(subscriber.SymbolId);
            }
        }

        /// <summary>
        /// In snapshot mode both books are rebuilt from the buffer, and each subscriber receives
        /// the full lists once at the end. In incremental mode each order changes the books and is
        /// forwarded to every subscriber at once.
        /// </summary>
        public void OnOrderSnapshot<TB, TE>(TB buf, bool newSnapshot) where TB : IDxEventBuf<TE> where TE : IDxOrder
        {
            lock (this)
            {
                if (newSnapshot)
                {
                    askOrders.Clear();
                    bidOrders.Clear();
                }
                foreach (IDxOrder lvl in buf)
                {
                    // In a snapshot, orders are only added or replaced. The books are cleared before
                    // the snapshot is applied, and orders with an undefined side are ignored.
                    if (newSnapshot)
                    {
                        if (lvl.Side == Side.Sell)
                            askOrders[lvl.Index] = lvl;
                        else if (lvl.Side == Side.Buy)
                            bidOrders[lvl.Index] = lvl;
                    }
                    else
                    {
                        var hasAskOrder = false;
                        var hasBidOrder = false;
                        // The flags hasAskOrder and hasBidOrder report whether an entry was
                        // actually removed from that side, which tells subscribers which book lost
                        // the order.
                        var isRemoved = lvl.EventFlags.HasFlag(EventFlag.RemoveEvent);
                        // A remove flag or an undefined side deletes the Index from both books.
                        if (lvl.Side == Side.Undefined || isRemoved)
                        {
                            hasAskOrder = askOrders.Remove(lvl.Index);
                            hasBidOrder = bidOrders.Remove(lvl.Index);
                        }
                        else if (lvl.Side == Side.Buy)
                        {
                            // A buy order with a NaN price is not stored, but it is still removed
                            // from the asks, so an order that switches sides leaves the other
                            // book.
                            if (!double.IsNaN(lvl.Price))
                                bidOrders[lvl.Index] = lvl;
                            hasAskOrder = askOrders.Remove(lvl.Index);
                        }
                        else if (lvl.Side == Side.Sell)
                        {
                            if (!double.IsNaN(lvl.Price))
                                askOrders[lvl.Index] = lvl;
                            hasBidOrder = bidOrders.Remove(lvl.Index);
                        }
                        foreach (DxFeedSubscriber subscriber in subscribers.Values)
                        {
                            newOrderIncreamentalArrived?.Invoke(subscriber.SymbolId, lvl, hasAskOrder, hasBidOrder, isRemoved);
                        }
                    }
                }

                if (newSnapshot)
                {
                    foreach (var subscriber in subscribers.Values)
                    {
                        newOrderSnapshotArrived?.Invoke(subscriber.SymbolId, askOrders.Values.ToList(),
                        bidOrders.Values.ToList());
                    }
                }
            }
        }




        /// <summary>
        /// Releases the subscription and empties both books. The subscriber map is left unchanged.
        /// </summary>
        public void Dispose()
        {
            Subscription?.Dispose();
            Subscription = null;
            askOrders.Clear();
            bidOrders.Clear();
        }
    }
}
