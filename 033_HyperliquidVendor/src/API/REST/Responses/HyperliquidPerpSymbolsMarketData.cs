/*
 * Holds one entry of perpetual-contract market data as read by Newtonsoft.Json, with each property
 * bound to its JSON key by JsonProperty. Every numeric value, including prices, funding, premium
 * and open interest, stays the raw JSON string, so callers must parse it themselves.
 */
using Newtonsoft.Json;

namespace HyperliquidVendor.API.REST.Responses;

public class HyperliquidPerpSymbolsMarketData
{
    #region Properties

    [JsonProperty(PropertyName = "dayNtlVlm")]
    public string DayNtlVlm { get; set; }
    [JsonProperty(PropertyName = "funding")]
    public string Funding { get; set; }
    /// <summary>
    /// Newtonsoft.Json leaves this list null when the key is missing from the reply.
    /// </summary>
    [JsonProperty(PropertyName = "impactPxs")]
    public List<string> ImpactPxs { get; set; }
    [JsonProperty(PropertyName = "markPx")]
    public string MarkPx { get; set; }
    [JsonProperty(PropertyName = "midPx")]
    public string MidPx { get; set; }
    [JsonProperty(PropertyName = "openInterest")]
    public string OpenInterest { get; set; }
    [JsonProperty(PropertyName = "oraclePx")]
    public string OraclePx { get; set; }
    [JsonProperty(PropertyName = "premium")]
    public string Premium { get; set; }
    [JsonProperty(PropertyName = "prevDayPx")]
    public string PrevDayPx { get; set; }

    #endregion
}
