#nullable disable

namespace HyperliquidVendor.API.Websocket.Models;

using Newtonsoft.Json;

/// <summary>
/// User liquidated. Non-empty if user was liquidated in this fill.
/// When null, indicates that user was not liquidated in this fill.
/// </summary>
public class HyperliquidUserFillLiquidation
{
    /// <summary>
    /// String
    /// </summary>
    [JsonProperty("liquidatedUser")]
    public string User { get; set; }
    
    /// <summary>
    /// Number
    /// </summary>
    [JsonProperty("markPx")]
    public double MarkPrice { get; set; }
    
    /// <summary>
    /// String
    /// </summary>
    [JsonProperty("method")]
    public string Method { get; set; }
}
