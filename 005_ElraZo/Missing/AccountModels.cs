// The brokerage's account replies (balances, orders, account history, gain/loss) and the order and streaming-session
// replies that the part's REST wrappers read. Absent from the repository; written from what the vendor reads of them,
// under the JSON names of the brokerage's documented replies.
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Account.Balances
{
    public sealed class BalanceRootObject
    {
        [JsonPropertyName("balances")] public Balances Balances { get; set; }
    }

    /// <summary>An account's balances; the margin, cash and pattern-day-trader sections come by account type.</summary>
    public sealed class Balances
    {
        [JsonPropertyName("option_short_value")] public double OptionShortValue { get; set; }
        [JsonPropertyName("total_equity")] public double TotalEquity { get; set; }
        [JsonPropertyName("account_type")] public string AccountType { get; set; }
        [JsonPropertyName("close_pl")] public double ClosePL { get; set; }
        [JsonPropertyName("current_requirement")] public double CurrentRequirement { get; set; }
        [JsonPropertyName("equity")] public double Equity { get; set; }
        [JsonPropertyName("long_market_value")] public double LongMarketValue { get; set; }
        [JsonPropertyName("market_value")] public double MarketValue { get; set; }
        [JsonPropertyName("open_pl")] public double OpenPL { get; set; }
        [JsonPropertyName("option_long_value")] public double OptionLongValue { get; set; }
        [JsonPropertyName("option_requirement")] public double OptionRequirement { get; set; }
        [JsonPropertyName("pending_orders_count")] public int PendingOrdersCount { get; set; }
        [JsonPropertyName("short_market_value")] public double ShortMarketValue { get; set; }
        [JsonPropertyName("stock_long_value")] public double StockLongValue { get; set; }
        [JsonPropertyName("total_cash")] public double TotalCash { get; set; }
        [JsonPropertyName("uncleared_funds")] public double UnclearedFunds { get; set; }
        [JsonPropertyName("pending_cash")] public double PendingCash { get; set; }
        [JsonPropertyName("margin")] public Margin Margin { get; set; }
        [JsonPropertyName("cash")] public Cash Cash { get; set; }
        [JsonPropertyName("pdt")] public PatternDayTrader PatternDayTrader { get; set; }
    }

    public sealed class Margin
    {
        [JsonPropertyName("fed_call")] public double FedCall { get; set; }
        [JsonPropertyName("maintenance_call")] public double MaintenanceCall { get; set; }
        [JsonPropertyName("option_buying_power")] public double OptionBuyingPower { get; set; }
        [JsonPropertyName("stock_buying_power")] public double StockBuyingPower { get; set; }
        [JsonPropertyName("stock_short_value")] public double StockShortValue { get; set; }
        [JsonPropertyName("sweep")] public double Sweep { get; set; }
    }

    public sealed class Cash
    {
        [JsonPropertyName("cash_available")] public double CashAvailable { get; set; }
        [JsonPropertyName("sweep")] public double Sweep { get; set; }
        [JsonPropertyName("unsettled_funds")] public double UnsettledFunds { get; set; }
    }

    public sealed class PatternDayTrader
    {
        [JsonPropertyName("fed_call")] public double FedCall { get; set; }
        [JsonPropertyName("maintenance_call")] public double MaintenanceCall { get; set; }
        [JsonPropertyName("option_buying_power")] public double OptionBuyingPower { get; set; }
        [JsonPropertyName("stock_buying_power")] public double StockBuyingPower { get; set; }
        [JsonPropertyName("stock_short_value")] public double StockShortValue { get; set; }
    }
}

namespace ElraZo.RestApi.Models.Account.Orders
{
    public sealed class OrdersRootObject
    {
        [JsonPropertyName("orders")]
        [JsonConverter(typeof(StringNullToObjectConverter<Orders>))]
        public Orders Orders { get; set; }
    }

    /// <summary>The orders of an account; also the reply of one order (a list of one).</summary>
    public sealed class Orders
    {
        [JsonPropertyName("order")]
        [JsonConverter(typeof(NewtonJsonArrayToJsonArray<Order>))]
        public Order[] Order { get; set; }
    }

    public sealed class Order
    {
        [JsonPropertyName("id")] public int Id { get; set; }
        [JsonPropertyName("type")] public string Type { get; set; }
        [JsonPropertyName("symbol")] public string Symbol { get; set; }
        [JsonPropertyName("side")] public string Side { get; set; }
        [JsonPropertyName("quantity")] public double Quantity { get; set; }
        [JsonPropertyName("status")] public string Status { get; set; }
        [JsonPropertyName("duration")] public string Duration { get; set; }
        [JsonPropertyName("price")] public double Price { get; set; }
        [JsonPropertyName("stop_price")] public double StopPrice { get; set; }
        [JsonPropertyName("avg_fill_price")] public double AvgFillPrice { get; set; }
        [JsonPropertyName("exec_quantity")] public double ExecQuantity { get; set; }
        [JsonPropertyName("last_fill_price")] public double LastFillPrice { get; set; }
        [JsonPropertyName("last_fill_quantity")] public double LastFillQuantity { get; set; }
        [JsonPropertyName("remaining_quantity")] public double RemainingQuantity { get; set; }
        [JsonPropertyName("create_date")] public DateTime CreateDate { get; set; }
        [JsonPropertyName("transaction_date")] public DateTime TransactionDate { get; set; }
        [JsonPropertyName("class")] public string Class { get; set; }
        [JsonPropertyName("option_symbol")] public string OptionSymbol { get; set; }
        [JsonPropertyName("tag")] public string Tag { get; set; }
    }
}

namespace ElraZo.RestApi.Models.Account.History
{
    public sealed class HistoryRootObject
    {
        [JsonPropertyName("history")]
        [JsonConverter(typeof(StringNullToObjectConverter<Response>))]
        public Response History { get; set; }
    }

    /// <summary>One page of account history events.</summary>
    public sealed class Response
    {
        [JsonPropertyName("event")]
        [JsonConverter(typeof(NewtonJsonArrayToJsonArray<Event>))]
        public Event[] Event { get; set; }
    }

    public sealed class Event
    {
        [JsonPropertyName("amount")] public double Amount { get; set; }
        [JsonPropertyName("date")] public DateTime Date { get; set; }
        [JsonPropertyName("type")] public string Type { get; set; }
        [JsonPropertyName("trade")] public Trade Trade { get; set; }
    }

    public sealed class Trade
    {
        [JsonPropertyName("commission")] public double Commission { get; set; }
        [JsonPropertyName("description")] public string Description { get; set; }
        [JsonPropertyName("price")] public double Price { get; set; }
        [JsonPropertyName("quantity")] public double Quantity { get; set; }
        [JsonPropertyName("symbol")] public string Symbol { get; set; }
        [JsonPropertyName("trade_type")] public string TradeType { get; set; }
    }
}

namespace ElraZo.RestApi.Models.Account.GainLoss
{
    public sealed class GainLossRootObject
    {
        [JsonPropertyName("gainloss")]
        [JsonConverter(typeof(StringNullToObjectConverter<Response>))]
        public Response GainLoss { get; set; }
    }

    public sealed class Response
    {
        [JsonPropertyName("closed_position")]
        [JsonConverter(typeof(NewtonJsonArrayToJsonArray<ClosedPosition>))]
        public ClosedPosition[] ClosedPosition { get; set; }
    }

    public sealed class ClosedPosition
    {
        [JsonPropertyName("close_date")] public DateTime CloseDate { get; set; }
        [JsonPropertyName("cost")] public double Cost { get; set; }
        [JsonPropertyName("gain_loss")] public double GainLoss { get; set; }
        [JsonPropertyName("gain_loss_percent")] public double GainLossPercent { get; set; }
        [JsonPropertyName("open_date")] public DateTime OpenDate { get; set; }
        [JsonPropertyName("proceeds")] public double Proceeds { get; set; }
        [JsonPropertyName("quantity")] public double Quantity { get; set; }
        [JsonPropertyName("symbol")] public string Symbol { get; set; }
        [JsonPropertyName("term")] public int Term { get; set; }
    }
}

namespace ElraZo.RestApi.Models.Streaming
{
    /// <summary>
    /// A streaming session. 냛냒 is when this build received it (the vendor renews a session older than five minutes).
    /// </summary>
    public sealed class CreateStreamingSessionResponse
    {
        [JsonPropertyName("stream")] public StreamSession Stream { get; set; }

        [JsonIgnore] public DateTime 냛냒 { get; set; } = DateTime.UtcNow;
    }

    public sealed class StreamSession
    {
        [JsonPropertyName("url")] public string Url { get; set; }
        [JsonPropertyName("sessionid")] public string SessionId { get; set; }
    }
}

namespace ElraZo.RestApi.Models.Trading
{
    /// <summary>The reply to placing, changing or cancelling an order: the order's id and status, or errors.</summary>
    public sealed class OrderResponseRootObject
    {
        [JsonPropertyName("order")] public OrderResponse OrderResponse { get; set; }
        [JsonPropertyName("errors")] public OrderErrors Errors { get; set; }
    }

    public sealed class OrderResponse
    {
        [JsonPropertyName("id")] public int Id { get; set; }
        [JsonPropertyName("status")] public string Status { get; set; }
        [JsonPropertyName("partner_id")] public string PartnerId { get; set; }
    }

    public sealed class OrderErrors
    {
        [JsonPropertyName("error")]
        [JsonConverter(typeof(NewtonJsonArrayToJsonArray<string>))]
        public string[] Error { get; set; }
    }
}
