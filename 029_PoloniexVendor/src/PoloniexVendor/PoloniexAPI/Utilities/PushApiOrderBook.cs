/*
 * Keeps the live order book and best prices of one symbol, built from "book" channel messages.
 * Update walks the events in each message. A snapshot event rebuilds the book, an order event is
 * applied to it, and a trade event is turned into a trade. After each event the book recomputes
 * the Level1 quote where needed and raises the Level1, order book or trade event, but only for
 * channels in the subscription flags. Subscribe replays the cached quote or book, so a late
 * subscriber gets current data without waiting for the next message.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PoloniexVendor.PoloniexAPI.Models;
using System;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
    /// <summary>
    /// Represents the storage for data related with "book" channel of a single symbol.
    /// </summary>
    internal partial class PushApiOrderBook
    {
        private PoloniexTicker _ticker;

        /// <summary>
        /// The channels the observers are subscribed to.
        /// </summary>
        private PoloniexSubscriptionChannel _subscriptions;

        /// <summary>
        /// Recomputed after each snapshot and after each update the book accepts.
        /// </summary>
        private PushApiQuote _lastLevel1;

        private PushApiOrderBookData _orderBook;

        /// <summary>
        /// The last best prices taken from the order book.
        /// </summary>
        public PushApiQuote LastLevel1
        {
            get { return _lastLevel1; }
        }

        public event Action<PushApiQuote> Level1Received;

        public event Action<PushApiOrderBookData> OrderBookReceived;

        public event Action<PushApiTrade> TradeReceived;

        /// <summary>
        /// The default constructor.
        /// </summary>
        /// <param name="ticker"></param>
        public PushApiOrderBook(PoloniexTicker ticker)
        {
            _ticker = ticker;
        }

        /// <summary>
        /// Adds the channel to the subscriptions and sends the data already received for it.
        /// </summary>
        public void Subscribe(PoloniexSubscriptionChannel channel)
        {
            // Subscribing twice does nothing, so cached data is not replayed again.
            if (_subscriptions.HasFlag(channel))
                return;

            _subscriptions |= channel;

            // Replay compares with ==, so it happens only when a single channel is passed; a
            // combined value sets the flags without replaying.
            if (channel == PoloniexSubscriptionChannel.Level1 && _lastLevel1 != null)
                Notify(_lastLevel1);

            // The replay sends the stored book itself, while a fresh snapshot sends GetSnapshot().
            if (channel == PoloniexSubscriptionChannel.Level2 && _orderBook != null)
                Notify(_orderBook);
        }

        public void Unsubscribe(PoloniexSubscriptionChannel channel)
        {
            // XOR clears this channel's bit and leaves the others; the cached book and quote are
            // kept for a later Subscribe.
            _subscriptions ^= channel;
        }

        /// <summary>
        /// Processes the new incoming notification from on "book" channel.
        /// The third element of the notification holds the order book snapshot, the order book updates and the trades.
        /// </summary>
        /// <param name="container"></param>
        public void Update(JContainer container)
        {
            // Messages with fewer than three elements carry no event array and are ignored.
            if (container.Count < 3)
                return;

            foreach (JToken item in container[2])
            {
                string type = item[0].Value<string>();

                if (type == InitialEventKey)
                {
                    // A snapshot replaces the whole book, so updates applied earlier are dropped.
                    var snapshot = JsonConvert.DeserializeObject<PushApiOrderBookSnapshot>(item[1].ToString());
                    _orderBook = new PushApiOrderBookData
                    {
                        Symbol = snapshot.Symbol,
                        Asks = snapshot.Asks,
                        Bids = snapshot.Bids
                    };
                    _lastLevel1 = _orderBook.GetLevel1();

                    if (_subscriptions.HasFlag(PoloniexSubscriptionChannel.Level1))
                        Notify(_lastLevel1);

                    if (_subscriptions.HasFlag(PoloniexSubscriptionChannel.Level2))
                        Notify(_orderBook.GetSnapshot());
                }
                else if (type == OrderEventKey)
                {
                    // item[1] true means bid and false means ask, e.g. true, 0.025, 3.1 gives a
                    // bid of size 3.1 at 0.025.
                    var update = new PushApiOrderBookData
                    {
                        Symbol = _ticker.PoloniexSymbol,
                        Side = item[1].Value<bool>() ? PushApiSide.Bid : PushApiSide.Ask,
                        Price = item[2].Value<double>(),
                        Size = item[3].Value<double>()
                    };

                    // Updates that arrive before any snapshot, or that Apply rejects, leave the
                    // book and quote unchanged, yet Level2 subscribers still get the raw update
                    // below.
                    if (_orderBook != null && _orderBook.Apply(update))
                    {
                        _lastLevel1 = _orderBook.GetLevel1();

                        if (_subscriptions.HasFlag(PoloniexSubscriptionChannel.Level1))
                            Notify(_lastLevel1);
                    }

                    if (_subscriptions.HasFlag(PoloniexSubscriptionChannel.Level2))
                        Notify(update);
                }
                else if (type == TradeEventKey)
                {
                    // Trades are parsed only when someone is subscribed; otherwise they are
                    // skipped entirely.
                    if (_subscriptions.HasFlag(PoloniexSubscriptionChannel.Trades))
                    {
                        var trade = new PushApiTrade
                        {
                            Symbol = _ticker.PoloniexSymbol,
                            Side = item[2].Value<bool>() ? PushApiSide.Buy : PushApiSide.Sell,
                            Price = item[3].Value<double>()
                        };
                        double amount = item[4].Value<double>();
                        // Size is the traded amount, e.g. 5 for 5 units at 0.02.
                        trade.Size = amount;
                        // item[5] holds Unix time in seconds, converted to a UTC DateTime.
                        trade.DateTime = DateTimeOffset.FromUnixTimeSeconds((int)item[5].Value<long>()).UtcDateTime;

                        Notify(trade);
                    }
                }
            }
        }

        private void Notify(PushApiQuote quote)
        {
            if (quote == null)
                return;

            // Handlers run synchronously on the thread calling Update or Subscribe; with no
            // handlers nothing happens.
            Level1Received?.Invoke(quote);
        }

        private void Notify(PushApiOrderBookData orderBook)
        {
            if (orderBook == null)
                return;

            OrderBookReceived?.Invoke(orderBook);
        }

        private void Notify(PushApiTrade trade)
        {
            if (trade == null)
                return;

            TradeReceived?.Invoke(trade);
        }
    }
}
