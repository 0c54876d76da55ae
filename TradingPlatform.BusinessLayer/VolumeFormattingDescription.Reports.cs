namespace TradingPlatform.BusinessLayer;

public partial class VolumeFormattingDescription
{
    /// <summary>Shows large volumes shortened (K, M, B).</summary>
    public bool AbbreviateVolumes { get; set; }

    /// <summary>Shows the volume in lots of the symbol.</summary>
    public bool DisplayQuantityInLots { get; set; }

    /// <summary>The volume as the symbol formats quantities (in lots, shortened, as set); plainly where the symbol is unknown.</summary>
    public override string GetFormattedData()
    {
        var symbol = Core.Instance.Connections.Connected.Select(c => c.BusinessObjects.GetSymbol(this.SymbolId)).FirstOrDefault(s => s != null);
        return symbol != null ? symbol.FormatQuantity(this.Volume, this.DisplayQuantityInLots, this.AbbreviateVolumes) : this.Format(null);
    }
}
