using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// A symbol's futures settings for the account (/fapi/v1/symbolConfig). MaxNotionalValue is the
/// exchange's text ("1000000", or "INF" when unlimited).
/// </summary>
[DataContract]
public class BinanceSymbolConfiguration
{
    [DataMember(Name = "symbol")]
    public string Symbol { get; set; }

    [DataMember(Name = "marginType")]
    public string MarginType { get; set; }

    [DataMember(Name = "leverage")]
    public int Leverage { get; set; }

    [DataMember(Name = "maxNotionalValue")]
    public string MaxNotionalValue { get; set; }

    public override string ToString() => $"{Symbol} | x{Leverage} | {MarginType}";
}
