/*
 * Binding classes for stream messages and REST responses, mapped to short JSON keys by DataMember
 * names. The stream types form one chain: PolygonMessage gives the event code and
 * PolygonTimedMessage adds a timestamp. PolygonSymbolMessage (stock quote and trade) or
 * PolygonPairMessage (pair quote, trade and book) then add identifiers, with PolygonCurrencyQuote
 * and PolygonStatusMessage beside them. The same key carries different types in different classes,
 * so the concrete type must be chosen before binding. The REST classes hold aggregate bars, forex
 * ticks and lists of stock ticks.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Runtime.Serialization;
using PolygonVendor.RestApi;
namespace PolygonVendor
{
    #region QUOTES
    /// <summary>
    /// Order book snapshot: "b" and "a" each bind to an array of numeric arrays, one inner array
    /// per book entry. In PolygonCurrencyQuote the same letters are plain doubles.
    /// </summary>
    [DataContract]
    internal class PolygonPairBook : PolygonPairMessage
    {
        /// <summary>
        /// Bids and Asks stay null when their key is absent, and nothing here fixes the length of
        /// the inner arrays.
        /// </summary>
        private double[][] _bids;
        private double[][] _asks;
        [DataMember(Name = "b")]
        public double[][] Bids
        {
            get { return _bids; }
            set { _bids = value; }
        }
        [DataMember(Name = "a")]
        public double[][] Asks
        {
            get { return _asks; }
            set { _asks = value; }
        }
    }

    /// <summary>
    /// Pair quote whose sizes are doubles, unlike PolygonStockQuote, which binds "bs" and "as" to
    /// int.
    /// </summary>
    [DataContract]
    internal class PolygonPairQuote : PolygonPairMessage
    {
        private double _bidPrice;
        private double _bidSize;
        private double _askPrice;
        private double _askSize;
        [DataMember(Name = "bp")]
        public double BidPrice
        {
            get { return _bidPrice; }
            set { _bidPrice = value; }
        }
        [DataMember(Name = "bs")]
        public double BidSize
        {
            get { return _bidSize; }
            set { _bidSize = value; }
        }
        [DataMember(Name = "ap")]
        public double AskPrice
        {
            get { return _askPrice; }
            set { _askPrice = value; }
        }
        [DataMember(Name = "as")]
        public double AskSize
        {
            get { return _askSize; }
            set { _askSize = value; }
        }
    }
    /// <summary>
    /// Shared base for the pair messages. It adds the pair name, an exchange id and a second long
    /// timestamp under "r", kept beside the inherited "t".
    /// </summary>
    [DataContract]
    [KnownType(typeof(PolygonPairQuote))]
    [KnownType(typeof(PolygonPairTrade))]
    [KnownType(typeof(PolygonPairBook))]
    internal class PolygonPairMessage : PolygonTimedMessage
    {
        private string _pair;
        private string _exchangeId;
        private long _receivedPolygonTimestamp;
        [DataMember(Name = "pair")]
        public string Pair
        {
            get { return _pair; }
            set { _pair = value; }
        }
        /// <summary>
        /// The exchange id is a string for pair messages, whereas the stock and FX messages bind
        /// "x" to an int.
        /// </summary>
        [DataMember(Name = "x")]
        public string ExchangeId
        {
            get { return _exchangeId; }
            set { _exchangeId = value; }
        }
        [DataMember(Name = "r")]
        public long ReceivedPolygonTimestamp
        {
            get { return _receivedPolygonTimestamp; }
            set { _receivedPolygonTimestamp = value; }
        }
    }
    [DataContract]
    internal class PolygonPairTrade : PolygonPairMessage
    {
        private double _price;
        private double _size;
        private int[] _condition;
        /// <summary>
        /// The trade id under "i" is a string, as it is in PolygonStockTrade.
        /// </summary>
        private string _tradeId;
        [DataMember(Name = "p")]
        public double Price
        {
            get { return _price; }
            set { _price = value; }
        }
        [DataMember(Name = "s")]
        public double Size
        {
            get { return _size; }
            set { _size = value; }
        }
        [DataMember(Name = "c")]
        public int[] Condition
        {
            get { return _condition; }
            set { _condition = value; }
        }
        [DataMember(Name = "i")]
        public string TradeId
        {
            get { return _tradeId; }
            set { _tradeId = value; }
        }
    }
    #endregion
    #region FX QUOTES
    /// <summary>
    /// FX quote. Here "p" is the pair name as a string, whereas in the pair and stock trade classes
    /// "p" is a double price.
    /// </summary>
    [DataContract]
    internal class PolygonCurrencyQuote : PolygonTimedMessage
    {
        private string _currencyPair;
        private int _fxExchangeId;
        private double _askPrice;
        private double _bidPrice;
        [DataMember(Name = "p")]
        public string CurrencyPair
        {
            get { return _currencyPair; }
            set { _currencyPair = value; }
        }
        [DataMember(Name = "x")]
        public int FxExchangeID
        {
            get { return _fxExchangeId; }
            set { _fxExchangeId = value; }
        }
        [DataMember(Name = "a")]
        public double AskPrice
        {
            get { return _askPrice; }
            set { _askPrice = value; }
        }
        [DataMember(Name = "b")]
        public double BidPrice
        {
            get { return _bidPrice; }
            set { _bidPrice = value; }
        }
    }
    #endregion
    #region TRADES
    /// <summary>
    /// Adds the "t" timestamp shared by every timed message. As a long it keeps the raw integer
    /// from the JSON, with no conversion to a date here.
    /// </summary>
    [DataContract]
    [KnownType(typeof(PolygonSymbolMessage))]
    [KnownType(typeof(PolygonCurrencyQuote))]
    [KnownType(typeof(PolygonPairMessage))]
    internal class PolygonTimedMessage : PolygonMessage
    {
        private long _tradeTimestamp;
        [DataMember(Name = "t")]
        public long TradeTimestamp
        {
            get { return _tradeTimestamp; }
            set { _tradeTimestamp = value; }
        }
    }
    /// <summary>
    /// Base for the stock messages keyed by "sym". The converter reaches its two subclasses through
    /// single-character codes.
    /// </summary>
    [DataContract]
    [KnownType(typeof(PolygonStockTrade))]
    [KnownType(typeof(PolygonStockQuote))]
    internal class PolygonSymbolMessage : PolygonTimedMessage
    {
        private string _symbol;
        [DataMember(Name = "sym")]
        public string Symbol
        {
            get { return _symbol; }
            set { _symbol = value; }
        }
    }
    #endregion
    #region Status
    /// <summary>
    /// Status replies carry only status and message text besides the inherited event code, and no
    /// timestamp.
    /// </summary>
    [DataContract]
    internal class PolygonStatusMessage : PolygonMessage
    {
        private string _status;
        private string _message;
        [DataMember(Name = "status")]
        public string Status
        {
            get { return _status; }
            set { _status = value; }
        }
        [DataMember(Name = "message")]
        public string Message
        {
            get { return _message; }
            set { _message = value; }
        }
    }
    #endregion
    #region Stock/ETF/Other quotes/trades
    [DataContract]
    internal class PolygonStockQuote : PolygonSymbolMessage
    {
        /// <summary>
        /// Bid and ask each get an exchange id, a price and a size, so one object describes both
        /// sides of the quote.
        /// </summary>
        private int _bidExchangeId;
        private double _bidPrice;
        private int _bidSize;
        private int _askExchangeId;
        private double _askPrice;
        private int _askSize;
        private int _tradeConditions;
        [DataMember(Name = "bx")]
        public int BidExchangeId
        {
            get { return _bidExchangeId; }
            set { _bidExchangeId = value; }
        }
        [DataMember(Name = "bp")]
        public double BidPrice
        {
            get { return _bidPrice; }
            set { _bidPrice = value; }
        }
        [DataMember(Name = "bs")]
        public int BidSize
        {
            get { return _bidSize; }
            set { _bidSize = value; }
        }
        [DataMember(Name = "ax")]
        public int AskExchangeId
        {
            get { return _askExchangeId; }
            set { _askExchangeId = value; }
        }
        [DataMember(Name = "ap")]
        public double AskPrice
        {
            get { return _askPrice; }
            set { _askPrice = value; }
        }
        [DataMember(Name = "as")]
        public int AskSize
        {
            get { return _askSize; }
            set { _askSize = value; }
        }
        /// <summary>
        /// Here "c" is a single int, while PolygonStockTrade binds the same key to an int array, so
        /// the two cannot share one class.
        /// </summary>
        [DataMember(Name = "c")]
        public int TradeConditions
        {
            get { return _tradeConditions; }
            set { _tradeConditions = value; }
        }
    }
    /// <summary>
    /// Stock trade with the tape under "z"; the price is a double and the size an int.
    /// </summary>
    [DataContract]
    internal class PolygonStockTrade : PolygonSymbolMessage
    {
        private int _exchangeId;
        private string _tradeId;
        private int _tape;
        private double _price;
        private int _size;
        /// <summary>
        /// Trade conditions as an int array under "c"; this stays null when the key is absent.
        /// </summary>
        private int[] _tradeConditions;
        [DataMember(Name = "x")]
        public int ExchangeId
        {
            get { return _exchangeId; }
            set { _exchangeId = value; }
        }
        [DataMember(Name = "i")]
        public string TradeId
        {
            get { return _tradeId; }
            set { _tradeId = value; }
        }
        [DataMember(Name = "z")]
        public int Tape
        {
            get { return _tape; }
            set { _tape = value; }
        }
        [DataMember(Name = "p")]
        public double Price
        {
            get { return _price; }
            set { _price = value; }
        }
        [DataMember(Name = "s")]
        public int Size
        {
            get { return _size; }
            set { _size = value; }
        }
        [DataMember(Name = "c")]
        public int[] TradeConditions
        {
            get { return _tradeConditions; }
            set { _tradeConditions = value; }
        }
    }
    #endregion
    #region Auth
    /// <summary>
    /// Authentication reply reduced to its message text. It does not derive from PolygonMessage, so
    /// it carries no event code.
    /// </summary>
    [DataContract]
    internal class PolygonAuthResponse
    {
        private string _message;
        [DataMember(Name = "message")]
        public string Message
        {
            get { return _message; }
            set { _message = value; }
        }
    }
    #endregion

    /// <summary>
    /// One aggregate bar. The "T" (ticker) and "t" (time) keys differ only in case, so both
    /// spellings must stay exact when editing.
    /// </summary>
    [DataContract]
    internal class PolygonAggregate
    {
        private string _ticker;
        private double _volume;
        private double _volumeWeightedPrice;
        private double _open;
        private double _close;
        private double _high;
        private double _low;
        private long _time;
        private int _ticksCount;
        [DataMember(Name = "T")]
        public string Ticker
        {
            get { return _ticker; }
            set { _ticker = value; }
        }
        [DataMember(Name = "v")]
        public double Volume
        {
            get { return _volume; }
            set { _volume = value; }
        }
        [DataMember(Name = "vw")]
        public double VolumeWeightedPrice
        {
            get { return _volumeWeightedPrice; }
            set { _volumeWeightedPrice = value; }
        }
        [DataMember(Name = "o")]
        public double Open
        {
            get { return _open; }
            set { _open = value; }
        }
        [DataMember(Name = "c")]
        public double Close
        {
            get { return _close; }
            set { _close = value; }
        }
        [DataMember(Name = "h")]
        public double High
        {
            get { return _high; }
            set { _high = value; }
        }
        [DataMember(Name = "l")]
        public double Low
        {
            get { return _low; }
            set { _low = value; }
        }
        /// <summary>
        /// Bar time as a raw long under lowercase "t"; its units are whatever the JSON supplies.
        /// </summary>
        [DataMember(Name = "t")]
        public long Time
        {
            get { return _time; }
            set { _time = value; }
        }
        [DataMember(Name = "n")]
        public int TicksCount
        {
            get { return _ticksCount; }
            set { _ticksCount = value; }
        }
    }

    //STOCKS
    [DataContract]
    internal class PolygonAggregatesResponse : PolygonRestResponse
    {
        /// <summary>
        /// The counts under "queryCount" and "resultsCount" are held as strings, not numbers.
        /// Results holds one PolygonAggregate per bar and stays null if the key is absent.
        /// </summary>
        private string _ticker;
        private bool _adjusted;
        private string _queryCount;
        private string _resultsCount;
        private string _requestId;
        private PolygonAggregate[] _results;

        [DataMember(Name = "ticker")]
        public string Ticker
        {
            get { return _ticker; }
            set { _ticker = value; }
        }

        [DataMember(Name = "adjusted")]
        public bool Adjusted
        {
            get { return _adjusted; }
            set { _adjusted = value; }
        }

        [DataMember(Name = "queryCount")]
        public string QueryCount
        {
            get { return _queryCount; }
            set { _queryCount = value; }
        }

        [DataMember(Name = "resultsCount")]
        public string ResultsCount
        {
            get { return _resultsCount; }
            set { _resultsCount = value; }
        }

        /// <summary>
        /// The request id key uses snake case, unlike the camel-case keys above it.
        /// </summary>
        [DataMember(Name = "request_id")]
        public string RequestId
        {
            get { return _requestId; }
            set { _requestId = value; }
        }

        [DataMember(Name = "results")]
        public PolygonAggregate[] Results
        {
            get { return _results; }
            set { _results = value; }
        }
    }

    #region FOREX
    /// <summary>
    /// Forex ticks sit under "ticks", not "results" as in the stock tick responses. Day, latency
    /// and type are inherited from PolygonDayResponse.
    /// </summary>
    [DataContract]
    internal class PolygonForexTicksResponse : PolygonDayResponse
    {
        private string _pair;
        private PolygonForexQuote[] _ticks;
        [DataMember(Name = "pair")]
        public string Pair
        {
            get { return _pair; }
            set { _pair = value; }
        }
        [DataMember(Name = "ticks")]
        public PolygonForexQuote[] Ticks
        {
            get { return _ticks; }
            set { _ticks = value; }
        }
    }
    #endregion
    #region STOCKS
    /// <summary>
    /// Abstract generic list of stock ticks, with TTick restricted to PolygonTick. The KnownType
    /// attributes list PolygonStockTradesResponse and PolygonStockQuotesResponse, and being
    /// abstract, only a concrete derived type can be the deserialization target.
    /// </summary>
    [KnownType(typeof(PolygonStockTradesResponse))]
    [KnownType(typeof(PolygonStockQuotesResponse))]
    [DataContract]
    internal abstract class PolygonStockTicksResponse<TTick> : PolygonHistoricalResponse
        where TTick : PolygonTick
    {
        /// <summary>
        /// The result count comes from "results_count" as a long, independent of Ticks.Length, and
        /// nothing here checks that they agree.
        /// </summary>
        private long _resultsCount;
        private long _msLatency;
        private string _ticker;
        private TTick[] _ticks;
        [DataMember(Name = "results_count")]
        public long ResultsCount
        {
            get { return _resultsCount; }
            set { _resultsCount = value; }
        }
        /// <summary>
        /// Latency here is a long under "db_latency", while PolygonDayResponse has an int MsLatency
        /// under "msLatency". Each key must match its own response shape.
        /// </summary>
        [DataMember(Name = "db_latency")]
        public long MsLatency
        {
            get { return _msLatency; }
            set { _msLatency = value; }
        }
        [DataMember(Name = "ticker")]
        public string Ticker
        {
            get { return _ticker; }
            set { _ticker = value; }
        }
        /// <summary>
        /// Ticks is bound from "results" and typed by TTick, so each subclass decides what one
        /// element holds.
        /// </summary>
        [DataMember(Name = "results")]
        public TTick[] Ticks
        {
            get { return _ticks; }
            set { _ticks = value; }
        }
    }
    #endregion
    #region CONCRETE_RESPONSE
    /// <summary>
    /// Abstract base for day-scoped historical responses, adding the day as a string, a latency and
    /// a type. PolygonForexTicksResponse derives from it.
    /// </summary>
    [DataContract]
    internal abstract class PolygonDayResponse : PolygonHistoricalResponse
    {
        private string _day;
        private int _msLatency;
        private string _type;
        [DataMember(Name = "day")]
        public string Day
        {
            get { return _day; }
            set { _day = value; }
        }

        [DataMember(Name = "msLatency")]
        public int MsLatency
        {
            get { return _msLatency; }
            set { _msLatency = value; }
        }

        [DataMember(Name = "type")]
        public string Type
        {
            get { return _type; }
            set { _type = value; }
        }
    }
    #endregion
}
