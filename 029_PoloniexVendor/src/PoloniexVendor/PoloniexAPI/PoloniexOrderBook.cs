/*
 * Models market data for one symbol: a shared base with id, symbol and time, a best bid/ask quote,
 * a last trade, and an order-book update. An update is either a single price-level change or a
 * full snapshot that keeps each side as a SortedDictionary from price to size. ApplyUpdate folds
 * level changes into a snapshot and reports whether that side's best price moved. ToQuote reads
 * the top of both sides, and Clone copies a snapshot so the original can keep changing.
 */
namespace PoloniexVendor.PoloniexAPI
{
    using Newtonsoft.Json;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;

    abstract class PoloniexMarketData
    {
        string id;
        public string Id
        {
            get
            {
                return id;
            }
            set
            {
                id = value;
            }
        }

        string symbol;
        public string Symbol
        {
            get
            {
                return symbol;
            }
            set
            {
                symbol = value;
            }
        }

        DateTime dateTime;
        public DateTime DateTime
        {
            get
            {
                return dateTime;
            }
            set
            {
                dateTime = value;
            }
        }
    }

    class PoloniexQuote : PoloniexMarketData
    {
        double bid;
        public double Bid
        {
            get
            {
                return bid;
            }
            set
            {
                bid = value;
            }
        }

        double bidSize;
        public double BidSize
        {
            get
            {
                return bidSize;
            }
            set
            {
                bidSize = value;
            }
        }

        double ask;
        public double Ask
        {
            get
            {
                return ask;
            }
            set
            {
                ask = value;
            }
        }

        double askSize;
        public double AskSize
        {
            get
            {
                return askSize;
            }
            set
            {
                askSize = value;
            }
        }
    }

    /// <summary>
    /// A level change uses Price, Size and Side; a snapshot fills Asks and Bids through
    /// PoloniexOrderBookConverter.
    /// </summary>
    class PoloniexOrderBookUpdate : PoloniexMarketData
    {
        double price;
        public double Price
        {
            get
            {
                return price;
            }
            set
            {
                price = value;
            }
        }

        double size;
        public double Size
        {
            get
            {
                return size;
            }
            set
            {
                size = value;
            }
        }

        PoloniexSide side;
        public PoloniexSide Side
        {
            get
            {
                return side;
            }
            set
            {
                side = value;
            }
        }

        /// <summary>
        /// Both sides sort ascending by price key, so the best ask is the first entry of Asks and
        /// the best bid is the last entry of Bids.
        /// </summary>
        SortedDictionary<double, double> asks;
        [JsonProperty(PropertyName = "asks")]
        [JsonConverter(typeof(PoloniexOrderBookConverter))]
        public SortedDictionary<double, double> Asks
        {
            get
            {
                return asks;
            }
            set
            {
                asks = value;
            }
        }

        SortedDictionary<double, double> bids;
        [JsonProperty(PropertyName = "bids")]
        [JsonConverter(typeof(PoloniexOrderBookConverter))]
        public SortedDictionary<double, double> Bids
        {
            get
            {
                return bids;
            }
            set
            {
                bids = value;
            }
        }

        /// <summary>
        /// True only when both sides are non-null, which marks a snapshot rather than a single
        /// level change.
        /// </summary>
        public bool IsFullUpdateQuote => Asks != null && Bids != null;

        /// <summary>
        /// Called on a snapshot with a level change. The chosen side must be non-empty both before
        /// and after the change, or First/Last throws InvalidOperationException. Example: with Asks
        /// {101:2, 102:1}, a Sell at 100 with size 3 moves the best ask from 101 to 100, so it
        /// returns true. A Sell at 102 with size 0 removes that level, the best stays 101, and it
        /// returns false.
        /// </summary>
        internal bool ApplyUpdate(PoloniexOrderBookUpdate update)
        {
            // Sell selects Asks; every other side value selects Bids.
            SortedDictionary<double, double> book = update.Side == PoloniexSide.Sell ? Asks : Bids;

            double bestBefore = update.Side == PoloniexSide.Sell ? book.First().Key : book.Last().Key;

            // A positive size replaces the level's size rather than adding to it; zero or a
            // negative size deletes the level.
            if (update.Size > 0)
            {
                book[update.Price] = update.Size;
            }
            else
            {
                if (book.ContainsKey(update.Price))
                {
                    book.Remove(update.Price);
                }
            }

            double bestAfter = update.Side == PoloniexSide.Sell ? book.First().Key : book.Last().Key;

            // Compares prices only, so a size change at the best level returns false.
            return bestBefore != bestAfter;
        }

        /// <summary>
        /// Needs both sides non-null and non-empty. The quote is stamped with the platform's
        /// current UTC time, not with this update's DateTime, and Id is not carried over.
        /// </summary>
        internal PoloniexQuote ToQuote()
        {
            KeyValuePair<double, double> bestAsk = Asks.First();
            KeyValuePair<double, double> bestBid = Bids.Last();
            return new PoloniexQuote
            {
                Symbol = Symbol,
                Ask = bestAsk.Key,
                AskSize = bestAsk.Value,
                Bid = bestBid.Key,
                BidSize = bestBid.Value,
                DateTime = Core.Instance.TimeUtils.DateTimeUtcNow
            };
        }

        internal PoloniexOrderBookUpdate Clone()
        {
            PoloniexOrderBookUpdate copy = new PoloniexOrderBookUpdate
            {
                Id = Id,
                Symbol = Symbol,
                DateTime = DateTime,
                Price = Price,
                Size = Size,
                Side = Side
            };

            if (IsFullUpdateQuote)
            {
                // The new dictionaries copy every entry, and keys and values are doubles, so later
                // ApplyUpdate calls on either object leave the other unchanged. If only one side
                // is set, neither is copied and the clone has null books.
                copy.Asks = new SortedDictionary<double, double>(Asks);
                copy.Bids = new SortedDictionary<double, double>(Bids);
            }

            return copy;
        }
    }

    class PoloniexLastTrade : PoloniexMarketData
    {
        double price;
        public double Price
        {
            get
            {
                return price;
            }
            set
            {
                price = value;
            }
        }

        double size;
        public double Size
        {
            get
            {
                return size;
            }
            set
            {
                size = value;
            }
        }

        PoloniexSide side;
        public PoloniexSide Side
        {
            get
            {
                return side;
            }
            set
            {
                side = value;
            }
        }
    }
}
