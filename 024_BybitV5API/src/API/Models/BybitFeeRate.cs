/*
 * Fee rates for a symbol or base coin; the two rates are non-nullable doubles, so a rate missing
 * from the JSON reads as 0.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Models;

public class BybitFeeRate {
    [JsonPropertyName("baseCoin")]
    public string? BaseCoin { get; set; }
    
    [JsonPropertyName("symbol")]
    public string? Symbol { get; set; }
    
    [JsonPropertyName("takerFeeRate")]
    public double TakerFeeRate { get; set; }
    
    [JsonPropertyName("makerFeeRate")]
    public double MakerFeeRate { get; set; }
}
