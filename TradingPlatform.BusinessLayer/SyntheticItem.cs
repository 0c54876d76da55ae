namespace TradingPlatform.BusinessLayer;

/// <summary>A leg of a synthetic: a symbol with its coefficient (weight) and trade ratio (quantity of the leg per one
/// synthetic).</summary>
public partial class SyntheticItem : ICloneable
{
    public Symbol Symbol { get; set; }
    public double Coefficient { get; set; } = 1;
    public double TradeRatio { get; set; } = 1;

    /// <summary>The leg's part of the synthetic's price: coefficient × trade ratio × the leg's price.</summary>
    internal double Weight => this.Coefficient * this.TradeRatio;

    public object Clone() => this.MemberwiseClone();
}
