namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageSymbol
{
    public SymbolVolumeType VolumeType { get; set; }

    /// <summary>The step of an order's notional value (its quantity times price).</summary>
    public double NotionalValueStep { get; set; } = double.NaN;

    /// <summary>How the exchange nets the positions of this symbol.</summary>
    public NettingType NettingType { get; set; }
}
