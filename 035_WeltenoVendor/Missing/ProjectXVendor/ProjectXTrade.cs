using System;
using Newtonsoft.Json;

namespace ProjectXVendor.API.REST.Models;

/// <summary>
/// A fill of the account (Trade/search and the user hub's GatewayUserTrade): side 0 buys, 1 sells; the P/L is null on
/// an opening fill. Written from ProjectXVendor's callers.
/// </summary>
internal class ProjectXTrade
{
    [JsonProperty("id")]
    public long Id { get; set; }

    [JsonProperty("accountId")]
    public int AccountId { get; set; }

    [JsonProperty("contractId")]
    public string ContractId { get; set; }

    [JsonProperty("creationTimestamp")]
    public DateTime Time { get; set; }

    [JsonProperty("price")]
    public double Price { get; set; }

    [JsonProperty("profitAndLoss")]
    public double? PNL { get; set; }

    [JsonProperty("fees")]
    public double Fee { get; set; }

    [JsonProperty("side")]
    public int Side { get; set; }

    [JsonProperty("size")]
    public double Size { get; set; }

    [JsonProperty("voided")]
    public bool Voided { get; set; }

    [JsonProperty("orderId")]
    public long OrderId { get; set; }
}
