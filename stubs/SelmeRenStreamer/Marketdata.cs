// Stand-in for the SelmeRen streamer client library: the market-data message classes the stream delivers
// (read from JSON objects whose "type" names the class, fields in camelCase) and the subscription types.
namespace SelmeRen.Streamer.Message.Marketdata
{
    public enum MarketdataType
    {
        MSG_TYPE_QUOTE,
        MSG_TYPE_PRICE_DATA,
        MSG_TYPE_TRADE,
        MSG_TYPE_ORDER_BOOK,
        MSG_TYPE_LIMITS,
        MSG_TYPE_GREEKS
    }

    public enum Tick { UP, DOWN, UNCHANGED }

    public enum OrderSide { BID, ASK }

    public enum ChangeType { ADD, UPDATE, DELETE }

    public enum RangeIndicator { NotSet, None, Buy, Sell }

    public abstract class MarketdataMessage
    {
        public string Symbol { get; set; }
        public int? LocateCode { get; set; }

        public override string ToString() => $"{GetType().Name} {Symbol}";
    }

    public class Quote : MarketdataMessage
    {
        public long? Timestamp { get; set; }
        public char? AskCondition { get; set; }
        public string AskExcode { get; set; }
        public double? AskPrice { get; set; }
        public double? AskSize { get; set; }
        public char? BidCondition { get; set; }
        public string BidExcode { get; set; }
        public double? BidPrice { get; set; }
        public double? BidSize { get; set; }
        public char? Indicator { get; set; }
        public int? SharesPerSizeUnit { get; set; }
    }

    public class Trade : MarketdataMessage
    {
        public string Excode { get; set; }
        public long? Timestamp { get; set; }
        public long? AccumulatedVolume { get; set; }
        public string BuyerId { get; set; }
        public int? Flags { get; set; }
        public char? Indicator { get; set; }
        public long? MatchId { get; set; }
        public double? Price { get; set; }
        public string SellerId { get; set; }
        public int? SequenceNumber { get; set; }
        public double? Size { get; set; }
        public double? Vwap { get; set; }
        public RangeIndicator? RangeIndicator { get; set; }

        /// <summary>The trade flag bits of this stand-in's wire format, one bit per flag.</summary>
        public static class FLAGS
        {
            public const int A_TRADE = 1 << 0;
            public const int PARTICIPANT_ONLY = 1 << 1;
            public const int UPDATE_LAST = 1 << 2;
            public const int AFTER_HOURS_TRADE = 1 << 3;
            public const int TRADE_THROUGH_EXEMPT = 1 << 4;
            public const int INCREMENT_VOLUME = 1 << 5;
            public const int IGNORE_HIGH_LOW = 1 << 6;
            public const int IGNORE_OPEN = 1 << 7;
            public const int BLOCK_TRADE = 1 << 8;
            public const int CANCEL = 1 << 9;
            public const int CLOSE = 1 << 10;
            public const int FROM_BOOK = 1 << 11;
            public const int CORRECTION = 1 << 12;
            public const int HIGH = 1 << 13;
            public const int LOW = 1 << 14;
            public const int OPEN = 1 << 15;
            public const int UPDATE_AFTER_HOURS = 1 << 16;
            public const int UPDATE_VOLUME = 1 << 17;

            public static bool IsATrade(int flags) => (flags & A_TRADE) != 0;
            public static bool IsParticipantOnly(int flags) => (flags & PARTICIPANT_ONLY) != 0;
            public static bool IsUpdateLast(int flags) => (flags & UPDATE_LAST) != 0;
            public static bool IsAfterHoursTrade(int flags) => (flags & AFTER_HOURS_TRADE) != 0;
            public static bool IsTradeThroughExempt(int flags) => (flags & TRADE_THROUGH_EXEMPT) != 0;
            public static bool IsIncrementVolume(int flags) => (flags & INCREMENT_VOLUME) != 0;
            public static bool IgnoreHighLow(int flags) => (flags & IGNORE_HIGH_LOW) != 0;
            public static bool IgnoreOpen(int flags) => (flags & IGNORE_OPEN) != 0;
            public static bool IsBlockTrade(int flags) => (flags & BLOCK_TRADE) != 0;
            public static bool IsCancel(int flags) => (flags & CANCEL) != 0;
            public static bool IsClose(int flags) => (flags & CLOSE) != 0;
            public static bool IsFromBook(int flags) => (flags & FROM_BOOK) != 0;
            public static bool IsCorrection(int flags) => (flags & CORRECTION) != 0;
            public static bool IsHigh(int flags) => (flags & HIGH) != 0;
            public static bool IsLow(int flags) => (flags & LOW) != 0;
            public static bool IsOpen(int flags) => (flags & OPEN) != 0;
            public static bool IsUpdateAfterHours(int flags) => (flags & UPDATE_AFTER_HOURS) != 0;
            public static bool IsUpdateVolume(int flags) => (flags & UPDATE_VOLUME) != 0;
        }
    }

    public class PriceData : MarketdataMessage
    {
        public long? Timestamp { get; set; }
        public double? AccumulatedPrice { get; set; }
        public double? AccumulatedTradeValue { get; set; }
        public double? AccumulatedVolume { get; set; }
        public double? Change { get; set; }
        public double? Close { get; set; }
        public double? High { get; set; }
        public double? Last { get; set; }
        public double? LastTradeSize { get; set; }
        public long? LastTradeTime { get; set; }
        public double? Low { get; set; }
        public double? Open { get; set; }
        public float? PercentageChange { get; set; }
        public double? PreviousClose { get; set; }
        public Tick? Tick { get; set; }
        public long? TradeCount { get; set; }
        public double? Twap { get; set; }
        public double? Vwap { get; set; }
        public bool? IsAnnualHigh { get; set; }
        public bool? IsAnnualLow { get; set; }
        public long? PreMarketTradeTime { get; set; }
        public double? PreMarketLast { get; set; }
        public double? PreMarketVolume { get; set; }
        public double? PreMarketChange { get; set; }
        public float? PreMarketPercentChange { get; set; }
        public long? PostMarketLastTradeTime { get; set; }
        public double? PostMarketLast { get; set; }
        public double? PostMarketVolume { get; set; }
        public double? PostMarketChange { get; set; }
        public float? PostMarketPercentChange { get; set; }
    }

    public class BookOrder : MarketdataMessage
    {
        public long? Timestamp { get; set; }
        public int? Flags { get; set; }
        public long? LastUpdate { get; set; }
        public string MarketMakerId { get; set; }
        public string OrderId { get; set; }
        public string OrderReference { get; set; }
        public OrderSide? OrderSide { get; set; }
        public double? Price { get; set; }
        public int? Size { get; set; }
        public bool? IsDisplay { get; set; }
        public ChangeType? OrderChangeType { get; set; }
    }

    public class BookDelete : MarketdataMessage
    {
        public long? Timestamp { get; set; }
        public string OrderReference { get; set; }
    }

    public class PurgeBook : MarketdataMessage
    {
    }

    public class IVGreeks : MarketdataMessage
    {
        public double? Delta { get; set; }
        public double? Gamma { get; set; }
        public double? Vega { get; set; }
        public double? Rho { get; set; }
        public double? Theta { get; set; }
        public double? ImpliedVolatility { get; set; }
        public double? ImpliedVolatilityChange { get; set; }
        public double? BidImpliedVolatility { get; set; }
        public double? AskImpliedVolatility { get; set; }
    }
}
