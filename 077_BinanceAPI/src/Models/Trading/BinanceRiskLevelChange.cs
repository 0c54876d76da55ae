using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// Portfolio-margin riskLevelChange event: the new risk level ("s") and the uniMMR ("u").
/// </summary>
[DataContract]
public class BinanceRiskLevelChange
{
    /// <summary>
    /// Kept apart from "E": Json.NET falls back to a case-insensitive match for a key it has no member for.
    /// </summary>
    [DataMember(Name = "e")]
    public string EventType { get; set; }

    [DataMember(Name = "E")]
    public long EventTime { get; set; }

    [DataMember(Name = "s")]
    public string RiskLevel { get; set; }

    [DataMember(Name = "u")]
    public decimal UniMmr { get; set; }

    public override string ToString() => $"{RiskLevel} | {UniMmr}";
}
