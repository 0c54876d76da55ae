using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// Futures position mode: true for hedge mode (dual side), false for one-way.
/// </summary>
[DataContract]
public class BinancePositionMode
{
    [DataMember(Name = "dualSidePosition")]
    public bool IsDualSidePosition { get; set; }

    public override string ToString() => IsDualSidePosition ? "Hedge" : "One-way";
}
