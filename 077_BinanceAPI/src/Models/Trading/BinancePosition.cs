namespace BinanceAPI.Models.Trading;

/// <summary>
/// A futures position (positionRisk reply, or the short "P"/"p" items of ACCOUNT_UPDATE and
/// MARGIN_CALL). Read by BinancePositionJsonConverter; fields a payload lacks stay null.
/// </summary>
public class BinancePosition
{
    public string Symbol { get; set; }
    public double? Amount { get; set; }
    public double? EntryPrice { get; set; }
    public int? Leverage { get; set; }
    public double? LiquidationPrice { get; set; }
    public string MarginType { get; set; }
    public double? MaxNotional { get; set; }
    public string PositionSide { get; set; }
    public double? UnrealizedProfit { get; set; }
    public long? UpdateTime { get; set; }

    public override string ToString() => $"{Symbol} | {PositionSide} | {Amount} @ {EntryPrice}";
}
