namespace TradingPlatform.BusinessLayer;

/// <summary>How prices and quantities are shown in order forms and confirmations.</summary>
public class FormatSettings
{
    public bool ShowQuantityInLots { get; set; } = true;

    /// <summary>The order types' name of ShowQuantityInLots (one value).</summary>
    public bool DisplayQuantityInLots { get => this.ShowQuantityInLots; set => this.ShowQuantityInLots = value; }
}
