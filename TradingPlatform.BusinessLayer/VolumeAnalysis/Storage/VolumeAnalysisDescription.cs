namespace TradingPlatform.BusinessLayer.VolumeAnalysis.Storage;

/// <summary>Which volume analysis a local storage entry holds: a symbol, a bar period, and with or without price levels.</summary>
public class VolumeAnalysisDescription
{
    public string SymbolId { get; set; }
    public Period Period { get; set; }
    public bool IncludePriceLevels { get; set; }

    public override string ToString() => $"{this.SymbolId} {this.Period}{(this.IncludePriceLevels ? " (price levels)" : string.Empty)}";
}
