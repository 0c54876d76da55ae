/*
 * Reads one candle from JSON with single-letter keys into typed fields, and exposes its start as a
 * UTC DateTime.
 */
namespace HyperliquidVendor.API;

using Newtonsoft.Json;

internal class S_Candle
{
    #region Properties

    [JsonProperty(PropertyName = "t")]
    public long TimeMillisecond { get; set; }
    [JsonProperty(PropertyName = "c")]
    public double Close { get; set; }
    [JsonProperty(PropertyName = "h")]
    public double High { get; set; }
    [JsonProperty(PropertyName = "l")]
    public double Low { get; set; }
    [JsonProperty(PropertyName = "o")]
    public double Open { get; set; }
    [JsonProperty(PropertyName = "v")]
    public double Volume { get; set; }
    [JsonProperty(PropertyName = "i")]
    public string Interval { get; set; }
    [JsonProperty(PropertyName = "s")]
    public string Symbol { get; set; }

    /// <summary>
    /// The millisecond Unix stamp is converted on every read; for example 1,500 maps to 1.5 seconds
    /// after the Unix epoch. DateTimeOffset throws for values outside its range.
    /// </summary>
    public DateTime Time =>
        DateTimeOffset
            .FromUnixTimeMilliseconds(TimeMillisecond)
            .UtcDateTime;

    #endregion
}
