using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// One leverage bracket: for a position value from PositionValueFrom up to PositionValueTo (notional
/// in USDT-M, quantity in COIN-M), the highest leverage and the maintenance margin ratio.
/// </summary>
[DataContract]
public class BinanceLeverageBracket
{
    [DataMember(Name = "bracket")]
    public int Bracket { get; set; }

    [DataMember(Name = "initialLeverage")]
    public int InitialLeverage { get; set; }

    [DataMember(Name = "notionalFloor")]
    public double PositionValueFrom { get; set; }

    [DataMember(Name = "notionalCap")]
    public double PositionValueTo { get; set; }

    [DataMember(Name = "qtyFloor")]
    private double QuantityFloor { set => PositionValueFrom = value; }

    [DataMember(Name = "qtyCap")]
    private double QuantityCap { set => PositionValueTo = value; }

    [DataMember(Name = "maintMarginRatio")]
    public double MaintMarginRatio { get; set; }

    [DataMember(Name = "cum")]
    public double Cum { get; set; }

    public override string ToString() => $"{Bracket} | {PositionValueFrom}..{PositionValueTo} | x{InitialLeverage}";
}
