using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// Futures MARGIN_CALL event: the positions at risk ("p").
/// </summary>
[DataContract]
public class BinanceMarginCall
{
    /// <summary>
    /// Kept apart from "E": Json.NET falls back to a case-insensitive match for a key it has no member for.
    /// </summary>
    [DataMember(Name = "e")]
    public string EventType { get; set; }

    [DataMember(Name = "E")]
    public long EventTime { get; set; }

    [DataMember(Name = "cw")]
    public decimal? CrossWalletBalance { get; set; }

    [DataMember(Name = "p")]
    public BinancePosition[] Positions { get; set; }

    public override string ToString() => $"margin call | {Positions?.Length} positions";
}
