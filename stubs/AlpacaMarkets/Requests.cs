// Stands in for: the request types of the broker's C# SDK (Alpaca.Markets) that 039_AlpacaVendor builds. Each one
// turns itself into the query (or JSON body) of its REST route.
using System.Globalization;
using System.Text.Json.Nodes;

namespace Alpaca.Markets;

internal static class Query
{
    public static string Build(params (string Name, object Value)[] parameters)
    {
        var parts = parameters
            .Where(p => p.Value != null)
            .Select(p => p.Name + "=" + Uri.EscapeDataString(Text(p.Value)));
        var query = string.Join("&", parts);
        return query.Length == 0 ? string.Empty : "?" + query;
    }

    public static string Text(object value) => value switch
    {
        DateTime time => Utc(time).ToString("yyyy-MM-dd'T'HH:mm:ss.fffffff'Z'", CultureInfo.InvariantCulture),
        bool flag => flag ? "true" : "false",
        decimal number => number.ToString(CultureInfo.InvariantCulture),
        Enum item => Json.Write(item).Trim('"'),
        IEnumerable<string> list => string.Join(",", list),
        _ => Convert.ToString(value, CultureInfo.InvariantCulture)
    };

    private static DateTime Utc(DateTime time) => time.Kind == DateTimeKind.Local ? time.ToUniversalTime() : DateTime.SpecifyKind(time, DateTimeKind.Utc);
}

public sealed class AssetsRequest
{
    public AssetStatus? AssetStatus { get; set; }
    public AssetClass? AssetClass { get; set; }

    internal string Route => "v2/assets" + Query.Build(("status", AssetStatus), ("asset_class", AssetClass));
}

public sealed class ListOrdersRequest
{
    public OrderStatusFilter? OrderStatusFilter { get; set; }
    public bool? RollUpNestedOrders { get; set; }

    internal string Route => "v2/orders" + Query.Build(("status", OrderStatusFilter), ("nested", RollUpNestedOrders));
}

public sealed class AccountActivitiesRequest
{
    public SortDirection? Direction { get; set; }

    internal string Route => "v2/account/activities" + Query.Build(("direction", Direction));
}

public sealed class OptionContractsRequest
{
    public OptionContractsRequest(string underlyingSymbol) => UnderlyingSymbol = underlyingSymbol;

    public string UnderlyingSymbol { get; }

    internal string Route => "v2/options/contracts" + Query.Build(("underlying_symbols", UnderlyingSymbol));
}

public sealed class LatestMarketDataRequest
{
    public LatestMarketDataRequest(string symbol) => Symbol = symbol;

    public string Symbol { get; }
    public MarketDataFeed? Feed { get; set; }

    internal string Route(string what) => $"v2/stocks/{Uri.EscapeDataString(Symbol)}/{what}/latest" + Query.Build(("feed", Feed));
}

public sealed class LatestDataListRequest
{
    public LatestDataListRequest(IEnumerable<string> symbols) => Symbols = symbols.ToList();

    public IReadOnlyList<string> Symbols { get; }

    internal string Route(string what) => "v1beta3/crypto/us/latest/" + what + Query.Build(("symbols", Symbols));
}

public sealed class LatestOrderBooksRequest
{
    public LatestOrderBooksRequest(IEnumerable<string> symbols) => Symbols = symbols.ToList();

    public IReadOnlyList<string> Symbols { get; }

    internal string Route => "v1beta3/crypto/us/latest/orderbooks" + Query.Build(("symbols", Symbols));
}

public sealed class BarTimeFrame
{
    public BarTimeFrame(int value, BarTimeFrameUnit unit)
    {
        Value = value;
        Unit = unit;
    }

    public int Value { get; }
    public BarTimeFrameUnit Unit { get; }

    public override string ToString() => Value + (Unit == BarTimeFrameUnit.Minute ? "Min" : Unit.ToString());
}

/// <summary>A page of one symbol's history between two times.</summary>
public abstract class HistoricalRequestBase
{
    protected HistoricalRequestBase(string symbol, DateTime from, DateTime into)
    {
        Symbol = symbol;
        From = from;
        Into = into;
    }

    public string Symbol { get; }
    public DateTime From { get; }
    public DateTime Into { get; }

    internal abstract string Route { get; }

    internal string Range => Query.Build(("symbols", Symbol), ("start", From), ("end", Into));
}

public sealed class HistoricalTradesRequest(string symbol, DateTime from, DateTime into) : HistoricalRequestBase(symbol, from, into)
{
    public MarketDataFeed? Feed { get; set; }

    internal override string Route => "v2/stocks/trades" + Range + (Feed == null ? string.Empty : "&feed=" + Query.Text(Feed));
}

public sealed class HistoricalCryptoTradesRequest(string symbol, DateTime from, DateTime into) : HistoricalRequestBase(symbol, from, into)
{
    internal override string Route => "v1beta3/crypto/us/trades" + Range;
}

public sealed class HistoricalBarsRequest(string symbol, DateTime from, DateTime into, BarTimeFrame timeFrame) : HistoricalRequestBase(symbol, from, into)
{
    public BarTimeFrame TimeFrame { get; } = timeFrame;
    public MarketDataFeed? Feed { get; set; }
    public Adjustment? Adjustment { get; set; }

    internal override string Route => "v2/stocks/bars" + Range + "&timeframe=" + TimeFrame
        + (Feed == null ? string.Empty : "&feed=" + Query.Text(Feed))
        + (Adjustment == null ? string.Empty : "&adjustment=" + Query.Text(Adjustment));
}

public sealed class HistoricalCryptoBarsRequest(string symbol, DateTime from, DateTime into, BarTimeFrame timeFrame) : HistoricalRequestBase(symbol, from, into)
{
    public BarTimeFrame TimeFrame { get; } = timeFrame;

    internal override string Route => "v1beta3/crypto/us/bars" + Range + "&timeframe=" + TimeFrame;
}

public sealed class OrderQuantity
{
    private OrderQuantity(decimal value) => Value = value;

    public decimal Value { get; }

    public static OrderQuantity Fractional(decimal value) => new(value);
}

public sealed class PositionQuantity
{
    private PositionQuantity(decimal value) => Value = value;

    public decimal Value { get; }

    public static PositionQuantity InShares(decimal value) => new(value);
}

public sealed class NewOrderRequest
{
    public NewOrderRequest(string symbol, OrderQuantity quantity, OrderSide side, OrderType type, TimeInForce duration)
    {
        Symbol = symbol;
        Quantity = quantity;
        Side = side;
        Type = type;
        Duration = duration;
    }

    public string Symbol { get; }
    public OrderQuantity Quantity { get; }
    public OrderSide Side { get; }
    public OrderType Type { get; }
    public TimeInForce Duration { get; }
    public decimal? LimitPrice { get; set; }
    public decimal? StopPrice { get; set; }
    public OrderClass? OrderClass { get; set; }
    public bool? ExtendedHours { get; set; }
    public decimal? StopLossStopPrice { get; set; }
    public decimal? TakeProfitLimitPrice { get; set; }
    public string ClientOrderId { get; set; }

    internal string Body()
    {
        var body = new JsonObject
        {
            ["symbol"] = Symbol,
            ["qty"] = Query.Text(Quantity.Value),
            ["side"] = Query.Text(Side),
            ["type"] = Query.Text(Type),
            ["time_in_force"] = Query.Text(Duration)
        };
        if (LimitPrice.HasValue) body["limit_price"] = Query.Text(LimitPrice.Value);
        if (StopPrice.HasValue) body["stop_price"] = Query.Text(StopPrice.Value);
        if (OrderClass.HasValue) body["order_class"] = Query.Text(OrderClass.Value);
        if (ExtendedHours.HasValue) body["extended_hours"] = ExtendedHours.Value;
        if (StopLossStopPrice.HasValue) body["stop_loss"] = new JsonObject { ["stop_price"] = Query.Text(StopLossStopPrice.Value) };
        if (TakeProfitLimitPrice.HasValue) body["take_profit"] = new JsonObject { ["limit_price"] = Query.Text(TakeProfitLimitPrice.Value) };
        if (!string.IsNullOrEmpty(ClientOrderId)) body["client_order_id"] = ClientOrderId;
        return body.ToJsonString();
    }
}

public sealed class DeletePositionRequest
{
    public DeletePositionRequest(string symbol) => Symbol = symbol;

    public string Symbol { get; }
    public PositionQuantity PositionQuantity { get; set; }

    internal string Route => "v2/positions/" + Uri.EscapeDataString(Symbol) + Query.Build(("qty", PositionQuantity?.Value));
}
