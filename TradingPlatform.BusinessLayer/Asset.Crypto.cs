namespace TradingPlatform.BusinessLayer;

public partial class Asset
{
    private string isoCode;

    /// <summary>The asset's ISO code as its vendor gives it (MessageAsset.IsoCode); its name where none is given.</summary>
    public string IsoCode
    {
        get => this.isoCode ?? this.Name;
        internal set => this.isoCode = value;
    }
}
