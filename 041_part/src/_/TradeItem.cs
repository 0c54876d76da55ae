#nullable disable
using HuobiGlobalFullVendor.API;
using Newtonsoft.Json;
using System;

// ReSharper disable once IdentifierTypo
namespace 낰;

internal class TradeItem
{
    private long timeStamp;
    /// <summary>
    /// Filled from "tradeId" in one format and "id" in the other; TradeId picks whichever is
    /// present.
    /// </summary>
    [JsonProperty("tradeId")] internal string tradeId;
    [JsonProperty("id")] internal string id;
    private double amount;
    private double? quantity;
    private double price;
    private HoubiGlobalSide? side;

    [JsonProperty("ts")]
    public long TimeStamp
    {
        get => timeStamp;
        set => timeStamp = value;
    }

    public DateTime Time { get => DateTimeOffset.FromUnixTimeMilliseconds(TimeStamp).UtcDateTime; }

    /// <summary>
    /// 거래 ID
    /// </summary>
    public string TradeId => tradeId ?? id;

    /// <summary>
    /// 거래 수량
    /// </summary>
    [JsonProperty("amount")]
    public double Amount
    {
        set => amount = value;
        get => amount;
    }

    /// <summary>
    /// 수량
    /// </summary>
    [JsonProperty("quantity")]
    public double? Quantity
    {
        set => quantity = value;
        get => quantity;
    }

    /// <summary>
    /// 거래 체결 가격
    /// </summary>
    [JsonProperty("price")]
    public double Price
    {
        set => price = value;
        get => price;
    }

    /// <summary>
    /// Whether the order is sell or buy
    /// "direction": "buy", // buy or sell
    /// </summary>
    [JsonProperty("direction")]
    public HoubiGlobalSide? Side
    {
        set => side = value;
        get => side;
    }
}
