namespace KuCoinVendor.Hub
{
    using Newtonsoft.Json;

    // The orders page (/api/v1/orders), the placed order's id and the cancelled ids are the part's 납냎<T>, 납낸 and 납낦.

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
}
