/*
 * Defines the shared vocabulary of the internal layer: string-mapped enums for order, stop,
 * candle, side and margin fields, plain enums for connection and processing state, read-only data
 * interfaces, and callback delegates. Enums tagged with StringEnumConverter are read and written
 * by Newtonsoft.Json as their EnumMember text, not their integers. So a member's string, not its
 * number, is what has to match the JSON. A member with no EnumMember falls back to its C# name.
 * Most delegates pass a KuCoinSymbol together with one of these interfaces, so producers and
 * consumers share data through the interfaces rather than concrete classes.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
namespace KuCoinVendor.Internal
{
    /// <summary>
    /// An interface declared at namespace level without a modifier is internal. The four price and
    /// size values are nullable, so one side of the book can be absent, while Time is a plain
    /// DateTime and cannot be null.
    /// </summary>
    interface IBestQuote
    {
        System.Nullable<double> BestAsk { get; }
        System.Nullable<double> BestAskSize { get; }
        System.Nullable<double> BestBid { get; }
        System.Nullable<double> BestBidSize { get; }
        System.DateTime Time { get; }
    }
    [JsonConverter((typeof(StringEnumConverter)))]
    internal enum StopOrderKind
    {
        [EnumMember(Value = "loss")]
        Loss = 0,
        [EnumMember(Value = "entry")]
        Entry = 1,
    }
    internal delegate void MessageHandler(string message);
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum OrderTimeInForce
    {
        [EnumMember(Value = "GTC")]
        GoodTillCancelled = 0,
        [EnumMember(Value = "GTT")]
        GoodTillTime = 1,
        [EnumMember(Value = "IOC")]
        ImmediateOrCancel = 2,
        [EnumMember(Value = "FOK")]
        FillOrKill = 3,
    }
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum StopPriceType
    {
        [EnumMember(Value = "TP")]
        TradePrice = 0,
        [EnumMember(Value = "IP")]
        IndexPrice = 1,
        [EnumMember(Value = "MP")]
        MarkPrice = 2,
    }
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum TradeType
    {
        [EnumMember(Value = "TRADE")]
        Trade = 0,
        [EnumMember(Value = "MARGIN_TRADE")]
        MarginTrade = 1,
    }
    [JsonConverter((typeof(StringEnumConverter)))]
    internal enum OrderEventType
    {
        [EnumMember(Value = "open")]
        Open = 0,
        [EnumMember(Value = "match")]
        Match = 1,
        [EnumMember(Value = "filled")]
        Filled = 2,
        [EnumMember(Value = "canceled")]
        Canceled = 3,
        [EnumMember(Value = "update")]
        Update = 4,
    }
    [JsonConverter((typeof(StringEnumConverter)))]
    internal enum StopDirection
    {
        [EnumMember(Value = "down")]
        Down = 0,
        [EnumMember(Value = "up")]
        Up = 1,
    }
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum StopOrderStatus
    {
        [EnumMember(Value = "open")]
        Open = 0,
        [EnumMember(Value = "triggered")]
        Triggered = 1,
        [EnumMember(Value = "cancel")]
        Cancel = 2,
    }
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum SideCode
    {
        [EnumMember(Value = "buy")]
        Buy = 0,
        [EnumMember(Value = "sell")]
        Sell = 1,
    }
    /// <summary>
    /// Each member's integer equals its length in minutes: Hour4 is 4 × 60 = 240, Day1 is 24 × 60 =
    /// 1440, and Week1 is 7 × 1440 = 10080. Casting to int therefore yields minutes, while JSON
    /// carries the string tag. No member is 0, so default(KlineInterval) is not a named interval.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum KlineInterval
    {
        [EnumMember(Value = "1min")]
        Min1 = 1,
        [EnumMember(Value = "5min")]
        Min5 = 5,
        [EnumMember(Value = "15min")]
        Min15 = 15,
        [EnumMember(Value = "30min")]
        Min30 = 30,
        [EnumMember(Value = "1hour")]
        Hour1 = 60,
        [EnumMember(Value = "2hour")]
        Hour2 = 120,
        [EnumMember(Value = "4hour")]
        Hour4 = 240,
        [EnumMember(Value = "8hour")]
        Hour8 = 480,
        [EnumMember(Value = "12hour")]
        Hour12 = 720,
        [EnumMember(Value = "1day")]
        Day1 = 1440,
        [EnumMember(Value = "1week")]
        Week1 = 10080,
    }
    /// <summary>
    /// Covers market and limit only. OrderTypeCode below gives those two the same strings and the
    /// same numbers 0 and 1, so a numeric cast between the types keeps them aligned.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum OrderKind
    {
        [EnumMember(Value = "market")]
        Market = 0,
        [EnumMember(Value = "limit")]
        Limit = 1,
    }
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum OrderTypeCode
    {
        [EnumMember(Value = "market")]
        Market = 0,
        [EnumMember(Value = "limit")]
        Limit = 1,
        [EnumMember(Value = "stop")]
        Stop = 2,
        [EnumMember(Value = "stop_limit")]
        StopLimit = 3,
    }
    /// <summary>
    /// None has no EnumMember, so StringEnumConverter writes it as "None" rather than a lowercase
    /// code. As value 0 it is also what an unset field of this type holds.
    /// </summary>
    [JsonConverter((typeof(StringEnumConverter)))]
    internal enum MarginModeCode
    {
        None = 0,
        [EnumMember(Value = "cross")]
        Cross = 1,
        [EnumMember(Value = "isolated")]
        Isolated = 2
    }
    /// <summary>
    /// No member has an EnumMember, so the JSON text is the capitalized name, "Cross" or
    /// "Isolated". The numbers are shifted from MarginModeCode: casting FuturesMarginMode.Cross (0)
    /// to MarginModeCode gives None, not Cross.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum FuturesMarginMode
    {
        Cross = 0,
        Isolated = 1,
    }
    internal delegate void UserEventHandler(IUserEvent userEvent);
    internal delegate void OrderHandler(global::KuCoinVendor.OrderInfo order);
    internal delegate void OrderMarginHandler(IOrderMargin margin);
    /// <summary>
    /// Without StringEnumConverter, Newtonsoft.Json writes this enum and the two state enums below
    /// as integers by default.
    /// </summary>
    internal enum MarketKind
    {
        Spot = 0,
        Futures = 1
    }
    internal enum ConnectionState
    {
        Disconnected = 0,
        Connecting = 1,
        Connected = 2,
        Subscribing = 3,
        Subscribed = 4,
        Reconnecting = 5,
        Closed = 6,
    }
    internal delegate void TickerStatisticsHandler(global::KuCoinVendor.Futures.KuCoinSymbol symbol, ITickerStatistics statistics, bool isSnapshot);
    internal interface IMarginEnabled
    {
        bool IsMarginEnabled { get; }
    }
    internal interface IMarginTradingSupport
    {
        bool SupportMarginTrading { get; }
    }
    internal enum ProcessingStage
    {
        None = 0,
        Pending = 1,
        Running = 2,
        Completed = 3,
        Failed = 4,
    }
    internal delegate void IndexPriceHandler(global::KuCoinVendor.IndexSymbol symbol, IIndexPrice indexPrice);
    internal delegate void MarkPriceHandler(global::KuCoinVendor.Futures.KuCoinSymbol symbol, IMarkPrice markPrice);
    /// <summary>
    /// Name-based symbol lookup. Contains answers membership only. TryGetSymbol returns a bool and
    /// delivers the symbol through an out parameter, so callers check the result before using the
    /// symbol.
    /// </summary>
    internal interface ISymbolResolver
    {
        bool Contains(string symbolName);
        bool TryGetSymbol(string symbolName, out global::KuCoinVendor.Futures.KuCoinSymbol symbol);
    }
    internal delegate void SymbolLevelHandler(global::KuCoinVendor.Futures.KuCoinSymbol symbol, global::KuCoinVendor.BookLevel level);
    /// <summary>
    /// Loads details for one symbol and can be cancelled through ct. The out parameter named
    /// exception is a string, so error text comes back to the caller as a value alongside the
    /// returned details.
    /// </summary>
    internal interface ISymbolDetailsLoader
    {
        global::KuCoinVendor.SymbolDetails LoadDetails(global::KuCoinVendor.Futures.KuCoinSymbol symbol, System.Threading.CancellationToken ct, out string exception);
    }
    /// <summary>
    /// Pairs a symbol with its funding data, so a consumer gets both from one object.
    /// </summary>
    internal interface IFundingSource
    {
        global::KuCoinVendor.Futures.KuCoinSymbol FundingSymbol { get; }
        IFundingInfo FundingInfo { get; }
    }
    internal delegate void TradeHandler(global::KuCoinVendor.TradeInfo trade);
    internal interface IBalanceInfo
    {
        System.Nullable<double> AvailableBalance { get; }
        System.Nullable<double> HoldBalance { get; }
        string Currency { get;  }
    }
    /// <summary>
    /// Twenty-four hour statistics in which every figure is nullable. Time is a plain DateTime, so
    /// each snapshot carries a timestamp even when a value is missing.
    /// </summary>
    internal interface ITickerStatistics
    {
        System.Nullable<double> High24 { get; }
        System.Nullable<double> Low24 { get; }
        System.Nullable<double> ChangePerc { get; }
        System.Nullable<double> ChangePrice { get; }
        System.Nullable<double> Volume { get; }
        System.Nullable<double> VolumeVal { get; }
        System.Nullable<double> LastPrice { get; }
        System.DateTime Time { get; }
    }
    internal delegate void BalanceHandler(IBalanceInfo balance);
    /// <summary>
    /// Asks and bids arrive as separate BookLevel sequences for one symbol, so a handler can
    /// process each side on its own.
    /// </summary>
    internal delegate void OrderBookHandler(global::KuCoinVendor.Futures.KuCoinSymbol symbol, System.Collections.Generic.IEnumerable<global::KuCoinVendor.BookLevel> asks, System.Collections.Generic.IEnumerable<global::KuCoinVendor.BookLevel> bids);
    internal delegate void PositionHandler(global::KuCoinVendor.Futures.KuCoinSymbol symbol, global::KuCoinVendor.PositionInfo position);
    internal delegate void FillHandler(global::KuCoinVendor.FillInfo fill);
    internal delegate void FundingHandler(global::KuCoinVendor.Futures.KuCoinSymbol symbol, System.DateTime time, IFundingInfo funding);
    internal delegate void BestQuoteHandler(global::KuCoinVendor.Futures.KuCoinSymbol symbol, IBestQuote quote);
}
