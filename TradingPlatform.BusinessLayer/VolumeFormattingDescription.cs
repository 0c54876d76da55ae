namespace TradingPlatform.BusinessLayer;

/// <summary>A quantity of a symbol.</summary>
public partial class VolumeFormattingDescription : FormattingDescription
{
    public VolumeFormattingDescription(double volume, string symbolId)
    {
        this.Volume = volume;
        this.SymbolId = symbolId;
    }

    public double Volume { get; }

    public string SymbolId { get; }

    public override string Format(object value) => (value is double d ? d : this.Volume).ToString("0.########", System.Globalization.CultureInfo.InvariantCulture);
}
