/*
 * Holds spot-pair market data: daily notional volume and three prices, each kept as the raw JSON
 * string and bound to its key by JsonProperty.
 */
namespace HyperliquidVendor.API.REST.Responses;

using Newtonsoft.Json;

public class HyperliquidSpotSymbolsMarketData
{
    #region Properties

    [JsonProperty(PropertyName = "dayNtlVlm")]
    public string DayNtlVlm { get; set; }

    [JsonProperty(PropertyName = "markPx")]
    public string MarkPx { get; set; }

    [JsonProperty(PropertyName = "midPx")]
    public string MidPx { get; set; }

    [JsonProperty(PropertyName = "prevDayPx")]
    public string PrevDayPx { get; set; }

    #endregion
}
