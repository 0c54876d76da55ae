using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PoloniexVendor.PoloniexAPI.Models;
using PoloniexVendor.PoloniexAPI.Utilities;
using TradingPlatform.BusinessLayer;

namespace PoloniexVendor.PoloniexAPI.Classes
{
    /// <summary>
    /// One pair's channel of the push socket: keeps the pair's book and turns the book snapshot "i",
    /// the book changes "o" and the trades "t" into the events of the subscribed types.
    /// </summary>
    internal sealed class PoloniexTickerChannel
    {
        private readonly PoloniexTicker ticker;
        private readonly HashSet<PoloniexSubscribeType> types = new();
        private PoloniexQuoteLevelII book;

        /// <summary>
        /// Reads the book snapshot with the part's OrderBookSnapshotConverter (the pair, its asks and bids).
        /// </summary>
        private static readonly OrderBookSnapshotConverter SnapshotConverter = new();

        public PoloniexTickerChannel(PoloniexTicker ticker) => this.ticker = ticker;

        public event Action<PoloniexQuote> NewLevel1;
        public event Action<PoloniexQuoteLevelII> NewOrderBook;
        public event Action<PoloniexTrade> NewTrade;

        /// <summary>
        /// Best bid and ask of the book; null until both sides hold a level.
        /// </summary>
        public PoloniexQuote LastLevel1 { get; private set; }

        public void AddSubscriptionType(PoloniexSubscribeType type)
        {
            lock (types)
            {
                if (!types.Add(type))
                    return;
            }

            // A new book user gets the book held already.
            PoloniexQuoteLevelII held;
            lock (this)
                held = book?.Clone();
            if (type == PoloniexSubscribeType.Level2 && held != null)
                NewOrderBook?.Invoke(held);
        }

        public void RemoveSubscriptionType(PoloniexSubscribeType type)
        {
            lock (types)
                types.Remove(type);
        }

        private bool Has(PoloniexSubscribeType type)
        {
            lock (types)
                return types.Contains(type);
        }

        public void ProcessMessage(JContainer message)
        {
            if (message.Count < 3 || message[2] is not JArray updates)
                return;
            foreach (var update in updates.OfType<JArray>())
                Process(update);
        }

        private void Process(JArray update)
        {
            var symbol = ticker.PoloniexSymbol;
            var now = Core.Instance.TimeUtils.DateTimeUtcNow;
            switch (update[0].Value<string>())
            {
                case "i":
                {
                    var snapshot = (PushApiOrderBookSnapshot)SnapshotConverter.ReadJson(update[1].CreateReader(), typeof(PushApiOrderBookSnapshot), null, JsonSerializer.CreateDefault());
                    snapshot.DateTime = now;
                    PoloniexQuoteLevelII copy;
                    lock (this)
                    {
                        book = snapshot;
                        LastLevel1 = Top();
                        copy = book.Clone();
                    }

                    if (Has(PoloniexSubscribeType.Level2))
                        NewOrderBook?.Invoke(copy);
                    if (Has(PoloniexSubscribeType.Quote) && LastLevel1 != null)
                        NewLevel1?.Invoke(LastLevel1);
                    break;
                }
                case "o":
                {
                    var change = new PoloniexQuoteLevelII
                    {
                        Symbol = symbol,
                        DateTime = now,
                        Side = update[1].Value<int>() == 1 ? PoloniexOrderSide.Bid : PoloniexOrderSide.Sell,
                        Price = update[2].Value<double>(),
                        Size = update[3].Value<double>(),
                    };
                    var topChanged = false;
                    lock (this)
                    {
                        if (book != null)
                        {
                            try
                            {
                                topChanged = book.ApplyUpdate(change);
                            }
                            catch (InvalidOperationException)
                            {
                                // a side was or became empty
                                topChanged = true;
                            }

                            if (topChanged)
                                LastLevel1 = Top();
                        }
                    }

                    if (Has(PoloniexSubscribeType.Level2))
                        NewOrderBook?.Invoke(change);
                    if (topChanged && Has(PoloniexSubscribeType.Quote) && LastLevel1 != null)
                        NewLevel1?.Invoke(LastLevel1);
                    break;
                }
                case "t":
                {
                    if (!Has(PoloniexSubscribeType.Trades))
                        return;
                    NewTrade?.Invoke(new PoloniexTrade
                    {
                        TradeId = update[1].Value<long>(),
                        Symbol = symbol,
                        Side = update[2].Value<int>() == 1 ? PoloniexOrderSide.Buy : PoloniexOrderSide.Sell,
                        Price = update[3].Value<double>(),
                        Amount = update[4].Value<double>(),
                        Date = DateTimeOffset.FromUnixTimeSeconds(update[5].Value<long>()).UtcDateTime,
                        Ticker = ticker,
                    });
                    break;
                }
            }
        }

        private PoloniexQuote Top() =>
            book.Asks == null || book.Bids == null || book.Asks.Count == 0 || book.Bids.Count == 0 ? null : book.ToQuote();
    }

    /// <summary>
    /// The push socket's subscribe request of a pair.
    /// </summary>
    internal sealed class PoloniexSubscribeCommand : PoloniexPushBase
    {
        public PoloniexSubscribeCommand()
            : base(SUBSCRIBE)
        {
        }
    }

    /// <summary>
    /// The push socket's unsubscribe request of a pair.
    /// </summary>
    internal sealed class PoloniexUnsubscribeCommand : PoloniexPushBase
    {
        public PoloniexUnsubscribeCommand()
            : base(UNSUBSCRIBE)
        {
        }
    }
}
