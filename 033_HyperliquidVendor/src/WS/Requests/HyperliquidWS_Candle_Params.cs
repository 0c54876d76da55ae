/*
 * Holds the coin, start and end times and interval for a candle query; each maps to its JSON key,
 * and the constructor sets all four together.
 */
namespace HyperliquidVendor.WS.Requests;

using Newtonsoft.Json;

internal class HyperliquidWS_Candle_Params
{
    #region Properties

    [JsonProperty(PropertyName = "coin")]
    public string SymbolName { get; set; }
    /// <summary>
    /// Start and end are passed through unchanged as 64-bit integers; nothing checks that start
    /// precedes end or converts units.
    /// </summary>
    [JsonProperty(PropertyName = "startTime")]
    public long StartTime { get; set; }
    [JsonProperty(PropertyName = "endTime")]
    public long EndTime { get; set; }
    [JsonProperty(PropertyName = "interval")]
    public string Period { get; set; }

    #endregion

    #region Constructors

    public HyperliquidWS_Candle_Params(string symbolName, long start, long end, string period)
    {
        SymbolName = symbolName;
        StartTime = start;
        EndTime = end;
        Period = period;
    }

    #endregion
}
