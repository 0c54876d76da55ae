namespace KuCoinVendor.Hub
{
    using Newtonsoft.Json;

    /// <summary>One row of /api/v1/symbols.</summary>
    internal class SpotSymbolInfo
    {
        [JsonProperty("symbol")] public string Symbol { get; set; }
        [JsonProperty("name")] public string Name { get; set; }
        [JsonProperty("baseCurrency")] public string BaseCurrency { get; set; }
        [JsonProperty("quoteCurrency")] public string QuoteCurrency { get; set; }
        [JsonProperty("baseMinSize")] public double BaseMinSize { get; set; }
        [JsonProperty("baseMaxSize")] public double BaseMaxSize { get; set; }
        [JsonProperty("baseIncrement")] public double BaseIncrement { get; set; }
        [JsonProperty("priceIncrement")] public double PriceIncrement { get; set; }
        [JsonProperty("enableTrading")] public bool EnableTrading { get; set; }
        [JsonProperty("isMarginEnabled")] public bool IsMarginEnabled { get; set; }
    }

    /// <summary>One row of /api/v1/market/histories (time in nanoseconds).</summary>
    internal class SpotTradeInfo
    {
        [JsonProperty("sequence")] public string Sequence { get; set; }
        [JsonProperty("price")] public double Price { get; set; }
        [JsonProperty("size")] public double Size { get; set; }
        [JsonProperty("side")] public string Side { get; set; }
        [JsonProperty("time")] public long Time { get; set; }
    }

    /// <summary>One order of /api/v1/orders (createdAt in milliseconds).</summary>
    internal class SpotOrderInfo
    {
        [JsonProperty("id")] public string Id { get; set; }
        [JsonProperty("symbol")] public string Symbol { get; set; }
        [JsonProperty("side")] public string Side { get; set; }
        [JsonProperty("type")] public string Type { get; set; }
        [JsonProperty("price")] public double Price { get; set; }
        [JsonProperty("size")] public double Size { get; set; }
        [JsonProperty("dealSize")] public double DealSize { get; set; }
        [JsonProperty("isActive")] public bool IsActive { get; set; }
        [JsonProperty("createdAt")] public long CreatedAt { get; set; }
    }

    internal class OrdersPage
    {
        [JsonProperty("items")] public SpotOrderInfo[] Items { get; set; } = [];
    }

    internal class PlacedOrder
    {
        [JsonProperty("orderId")] public string OrderId { get; set; }
    }

    internal class CancelledOrders
    {
        [JsonProperty("cancelledOrderIds")] public string[] CancelledOrderIds { get; set; } = [];
    }
}
