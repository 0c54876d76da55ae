// Stands in for: the model interfaces of the broker's C# SDK (Alpaca.Markets) that 039_AlpacaVendor reads, and their
// JSON forms as the broker's REST and stream messages carry them (decimals may come as strings).
using System.Text.Json;
using System.Text.Json.Serialization;

namespace Alpaca.Markets;

public interface IAsset
{
    Guid AssetId { get; }
    AssetClass Class { get; }
    Exchange Exchange { get; }
    string Symbol { get; }
    string Name { get; }
    AssetStatus Status { get; }
    bool IsTradable { get; }
    bool Marginable { get; }
    bool EasyToBorrow { get; }
    decimal? MinTradeIncrement { get; }
    decimal? PriceIncrement { get; }
}

public interface IAccount
{
    Guid AccountId { get; }
    string AccountNumber { get; }
    string Currency { get; }
    decimal TradableCash { get; }
    decimal? BuyingPower { get; }
    decimal? RegulationBuyingPower { get; }
    decimal InitialMargin { get; }
    decimal MaintenanceMargin { get; }
    decimal LastMaintenanceMargin { get; }
    decimal LastEquity { get; }
    bool ShortingEnabled { get; }
    bool IsTradingBlocked { get; }
    bool IsAccountBlocked { get; }
    bool TradeSuspendedByUser { get; }
}

public interface IClock
{
    bool IsOpen { get; }
    DateTime NextOpenUtc { get; }
    DateTime NextCloseUtc { get; }
}

public interface IPosition
{
    Guid AssetId { get; }
    string Symbol { get; }
    AssetClass AssetClass { get; }
    decimal AverageEntryPrice { get; }
    decimal Quantity { get; }
    PositionSide Side { get; }
    decimal? UnrealizedProfitLoss { get; }
    decimal? UnrealizedProfitLossPercent { get; }
}

public interface IOrder
{
    Guid OrderId { get; }
    string ClientOrderId { get; }
    Guid AssetId { get; }
    string Symbol { get; }
    AssetClass AssetClass { get; }
    decimal? Quantity { get; }
    decimal FilledQuantity { get; }
    OrderSide OrderSide { get; }
    OrderType OrderType { get; }
    TimeInForce TimeInForce { get; }
    decimal? LimitPrice { get; }
    decimal? StopPrice { get; }
    decimal? AverageFillPrice { get; }
    OrderStatus OrderStatus { get; }
    DateTime? CreatedAtUtc { get; }
    DateTime? UpdatedAtUtc { get; }
    DateTime? SubmittedAtUtc { get; }
    DateTime? FilledAtUtc { get; }
    DateTime? ExpiredAtUtc { get; }
    DateTime? CancelledAtUtc { get; }
    DateTime? FailedAtUtc { get; }
    DateTime? ReplacedAtUtc { get; }
    IReadOnlyList<IOrder> Legs { get; }
}

public interface ITradeUpdate
{
    Guid? ExecutionId { get; }
    TradeEvent Event { get; }
    decimal? Price { get; }
    IOrder Order { get; }
    decimal? PositionQuantity { get; }
    long? PositionIntegerQuantity { get; }
    decimal? TradeQuantity { get; }
    long? TradeIntegerQuantity { get; }
    DateTime? TimestampUtc { get; }
}

public interface IQuote
{
    string Symbol { get; }
    DateTime TimestampUtc { get; }
    decimal BidPrice { get; }
    decimal BidSize { get; }
    decimal AskPrice { get; }
    decimal AskSize { get; }
}

public interface ITrade
{
    string Symbol { get; }
    DateTime TimestampUtc { get; }
    decimal Price { get; }
    decimal Size { get; }
    IReadOnlyList<string> Conditions { get; }
}

public interface IBar
{
    string Symbol { get; }
    DateTime TimeUtc { get; }
    decimal Open { get; }
    decimal High { get; }
    decimal Low { get; }
    decimal Close { get; }
    decimal Volume { get; }
    ulong TradeCount { get; }
}

public interface IOrderBookEntry
{
    decimal Price { get; }
    decimal Size { get; }
}

public interface IOrderBook
{
    string Symbol { get; }
    DateTime TimestampUtc { get; }
    bool IsReset { get; }
    IReadOnlyList<IOrderBookEntry> Bids { get; }
    IReadOnlyList<IOrderBookEntry> Asks { get; }
}

public interface IOptionContract
{
    Guid ContractId { get; }
    string Symbol { get; }
    string Name { get; }
    Guid UnderlyingAssetId { get; }
    OptionType OptionType { get; }
    decimal StrikePrice { get; }
    DateOnly ExpirationDate { get; }
}

public interface IAccountActivity
{
    string ActivityId { get; }
    AccountActivityType ActivityType { get; }
    string Symbol { get; }
    OrderSide? Side { get; }
    FillType? Type { get; }
    decimal? Price { get; }
    decimal? Quantity { get; }
    decimal? LeavesQuantity { get; }
    decimal? CumulativeQuantity { get; }
    DateTime? TransactionTimeUtc { get; }
}

public interface IPage<out T>
{
    string NextPageToken { get; }
    IReadOnlyList<T> Items { get; }
}

public interface IMultiPage<T>
{
    string NextPageToken { get; }
    IReadOnlyDictionary<string, IReadOnlyList<T>> Items { get; }
}

internal static class Json
{
    public static readonly JsonSerializerOptions Options = new()
    {
        NumberHandling = JsonNumberHandling.AllowReadingFromString | JsonNumberHandling.WriteAsString,
        DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull,
        Converters = { new JsonStringEnumConverter(JsonNamingPolicy.SnakeCaseLower) }
    };

    public static T Read<T>(string text) => JsonSerializer.Deserialize<T>(text, Options);

    public static T Read<T>(JsonElement element) => element.Deserialize<T>(Options);

    public static string Write(object value) => JsonSerializer.Serialize(value, Options);
}

internal sealed class JsonAsset : IAsset
{
    [JsonPropertyName("id")] public Guid AssetId { get; set; }
    [JsonPropertyName("class")] public AssetClass Class { get; set; }
    [JsonPropertyName("exchange")] public Exchange Exchange { get; set; }
    [JsonPropertyName("symbol")] public string Symbol { get; set; }
    [JsonPropertyName("name")] public string Name { get; set; }
    [JsonPropertyName("status")] public AssetStatus Status { get; set; }
    [JsonPropertyName("tradable")] public bool IsTradable { get; set; }
    [JsonPropertyName("marginable")] public bool Marginable { get; set; }
    [JsonPropertyName("easy_to_borrow")] public bool EasyToBorrow { get; set; }
    [JsonPropertyName("min_trade_increment")] public decimal? MinTradeIncrement { get; set; }
    [JsonPropertyName("price_increment")] public decimal? PriceIncrement { get; set; }
}

internal sealed class JsonAccount : IAccount
{
    [JsonPropertyName("id")] public Guid AccountId { get; set; }
    [JsonPropertyName("account_number")] public string AccountNumber { get; set; }
    [JsonPropertyName("currency")] public string Currency { get; set; }
    [JsonPropertyName("cash")] public decimal TradableCash { get; set; }
    [JsonPropertyName("buying_power")] public decimal? BuyingPower { get; set; }
    [JsonPropertyName("regt_buying_power")] public decimal? RegulationBuyingPower { get; set; }
    [JsonPropertyName("initial_margin")] public decimal InitialMargin { get; set; }
    [JsonPropertyName("maintenance_margin")] public decimal MaintenanceMargin { get; set; }
    [JsonPropertyName("last_maintenance_margin")] public decimal LastMaintenanceMargin { get; set; }
    [JsonPropertyName("last_equity")] public decimal LastEquity { get; set; }
    [JsonPropertyName("shorting_enabled")] public bool ShortingEnabled { get; set; }
    [JsonPropertyName("trading_blocked")] public bool IsTradingBlocked { get; set; }
    [JsonPropertyName("account_blocked")] public bool IsAccountBlocked { get; set; }
    [JsonPropertyName("trade_suspended_by_user")] public bool TradeSuspendedByUser { get; set; }
}

internal sealed class JsonClock : IClock
{
    [JsonPropertyName("is_open")] public bool IsOpen { get; set; }
    [JsonPropertyName("next_open")] public DateTime NextOpenUtc { get; set; }
    [JsonPropertyName("next_close")] public DateTime NextCloseUtc { get; set; }
}

internal sealed class JsonPosition : IPosition
{
    [JsonPropertyName("asset_id")] public Guid AssetId { get; set; }
    [JsonPropertyName("symbol")] public string Symbol { get; set; }
    [JsonPropertyName("asset_class")] public AssetClass AssetClass { get; set; }
    [JsonPropertyName("avg_entry_price")] public decimal AverageEntryPrice { get; set; }
    [JsonPropertyName("qty")] public decimal Quantity { get; set; }
    [JsonPropertyName("side")] public PositionSide Side { get; set; }
    [JsonPropertyName("unrealized_pl")] public decimal? UnrealizedProfitLoss { get; set; }
    [JsonPropertyName("unrealized_plpc")] public decimal? UnrealizedProfitLossPercent { get; set; }
}

internal sealed class JsonOrder : IOrder
{
    [JsonPropertyName("id")] public Guid OrderId { get; set; }
    [JsonPropertyName("client_order_id")] public string ClientOrderId { get; set; }
    [JsonPropertyName("asset_id")] public Guid AssetId { get; set; }
    [JsonPropertyName("symbol")] public string Symbol { get; set; }
    [JsonPropertyName("asset_class")] public AssetClass AssetClass { get; set; }
    [JsonPropertyName("qty")] public decimal? Quantity { get; set; }
    [JsonPropertyName("filled_qty")] public decimal FilledQuantity { get; set; }
    [JsonPropertyName("side")] public OrderSide OrderSide { get; set; }
    [JsonPropertyName("type")] public OrderType OrderType { get; set; }
    [JsonPropertyName("time_in_force")] public TimeInForce TimeInForce { get; set; }
    [JsonPropertyName("limit_price")] public decimal? LimitPrice { get; set; }
    [JsonPropertyName("stop_price")] public decimal? StopPrice { get; set; }
    [JsonPropertyName("filled_avg_price")] public decimal? AverageFillPrice { get; set; }
    [JsonPropertyName("status")] public OrderStatus OrderStatus { get; set; }
    [JsonPropertyName("created_at")] public DateTime? CreatedAtUtc { get; set; }
    [JsonPropertyName("updated_at")] public DateTime? UpdatedAtUtc { get; set; }
    [JsonPropertyName("submitted_at")] public DateTime? SubmittedAtUtc { get; set; }
    [JsonPropertyName("filled_at")] public DateTime? FilledAtUtc { get; set; }
    [JsonPropertyName("expired_at")] public DateTime? ExpiredAtUtc { get; set; }
    [JsonPropertyName("canceled_at")] public DateTime? CancelledAtUtc { get; set; }
    [JsonPropertyName("failed_at")] public DateTime? FailedAtUtc { get; set; }
    [JsonPropertyName("replaced_at")] public DateTime? ReplacedAtUtc { get; set; }
    [JsonPropertyName("legs")] public List<JsonOrder> LegList { get; set; }
    [JsonIgnore] public IReadOnlyList<IOrder> Legs => LegList;
}

internal sealed class JsonTradeUpdate : ITradeUpdate
{
    [JsonPropertyName("execution_id")] public Guid? ExecutionId { get; set; }
    [JsonPropertyName("event")] public TradeEvent Event { get; set; }
    [JsonPropertyName("price")] public decimal? Price { get; set; }
    [JsonPropertyName("order")] public JsonOrder OrderData { get; set; }
    [JsonIgnore] public IOrder Order => OrderData;
    [JsonPropertyName("position_qty")] public decimal? PositionQuantity { get; set; }
    [JsonIgnore] public long? PositionIntegerQuantity => PositionQuantity.HasValue ? (long)PositionQuantity.Value : null;
    [JsonPropertyName("qty")] public decimal? TradeQuantity { get; set; }
    [JsonIgnore] public long? TradeIntegerQuantity => TradeQuantity.HasValue ? (long)TradeQuantity.Value : null;
    [JsonPropertyName("timestamp")] public DateTime? TimestampUtc { get; set; }
}

internal sealed class JsonQuote : IQuote
{
    [JsonPropertyName("S")] public string Symbol { get; set; }
    [JsonPropertyName("t")] public DateTime TimestampUtc { get; set; }
    [JsonPropertyName("bp")] public decimal BidPrice { get; set; }
    [JsonPropertyName("bs")] public decimal BidSize { get; set; }
    [JsonPropertyName("ap")] public decimal AskPrice { get; set; }
    [JsonPropertyName("as")] public decimal AskSize { get; set; }
}

internal sealed class JsonTrade : ITrade
{
    [JsonPropertyName("S")] public string Symbol { get; set; }
    [JsonPropertyName("t")] public DateTime TimestampUtc { get; set; }
    [JsonPropertyName("p")] public decimal Price { get; set; }
    [JsonPropertyName("s")] public decimal Size { get; set; }
    [JsonPropertyName("c")] public List<string> ConditionList { get; set; }
    [JsonIgnore] public IReadOnlyList<string> Conditions => ConditionList;
}

internal sealed class JsonBar : IBar
{
    [JsonPropertyName("S")] public string Symbol { get; set; }
    [JsonPropertyName("t")] public DateTime TimeUtc { get; set; }
    [JsonPropertyName("o")] public decimal Open { get; set; }
    [JsonPropertyName("h")] public decimal High { get; set; }
    [JsonPropertyName("l")] public decimal Low { get; set; }
    [JsonPropertyName("c")] public decimal Close { get; set; }
    [JsonPropertyName("v")] public decimal Volume { get; set; }
    [JsonPropertyName("n")] public ulong TradeCount { get; set; }
}

internal sealed class JsonOrderBookEntry : IOrderBookEntry
{
    [JsonPropertyName("p")] public decimal Price { get; set; }
    [JsonPropertyName("s")] public decimal Size { get; set; }
}

internal sealed class JsonOrderBook : IOrderBook
{
    [JsonPropertyName("S")] public string Symbol { get; set; }
    [JsonPropertyName("t")] public DateTime TimestampUtc { get; set; }
    [JsonPropertyName("r")] public bool IsReset { get; set; }
    [JsonPropertyName("b")] public List<JsonOrderBookEntry> BidList { get; set; } = new();
    [JsonPropertyName("a")] public List<JsonOrderBookEntry> AskList { get; set; } = new();
    [JsonIgnore] public IReadOnlyList<IOrderBookEntry> Bids => BidList;
    [JsonIgnore] public IReadOnlyList<IOrderBookEntry> Asks => AskList;
}

internal sealed class JsonOptionContract : IOptionContract
{
    [JsonPropertyName("id")] public Guid ContractId { get; set; }
    [JsonPropertyName("symbol")] public string Symbol { get; set; }
    [JsonPropertyName("name")] public string Name { get; set; }
    [JsonPropertyName("underlying_asset_id")] public Guid UnderlyingAssetId { get; set; }
    [JsonPropertyName("type")] public OptionType OptionType { get; set; }
    [JsonPropertyName("strike_price")] public decimal StrikePrice { get; set; }
    [JsonPropertyName("expiration_date")] public DateOnly ExpirationDate { get; set; }
}

internal sealed class JsonAccountActivity : IAccountActivity
{
    [JsonPropertyName("id")] public string ActivityId { get; set; }
    [JsonPropertyName("activity_type")] public AccountActivityType ActivityType { get; set; }
    [JsonPropertyName("symbol")] public string Symbol { get; set; }
    [JsonPropertyName("side")] public OrderSide? Side { get; set; }
    [JsonPropertyName("type")] public FillType? Type { get; set; }
    [JsonPropertyName("price")] public decimal? Price { get; set; }
    [JsonPropertyName("qty")] public decimal? Quantity { get; set; }
    [JsonPropertyName("leaves_qty")] public decimal? LeavesQuantity { get; set; }
    [JsonPropertyName("cum_qty")] public decimal? CumulativeQuantity { get; set; }
    [JsonPropertyName("transaction_time")] public DateTime? TransactionTimeUtc { get; set; }
}

internal sealed class Page<T> : IPage<T>
{
    public string NextPageToken { get; init; }
    public IReadOnlyList<T> Items { get; init; }
}

internal sealed class MultiPage<T> : IMultiPage<T>
{
    public string NextPageToken { get; init; }
    public IReadOnlyDictionary<string, IReadOnlyList<T>> Items { get; init; }
}
