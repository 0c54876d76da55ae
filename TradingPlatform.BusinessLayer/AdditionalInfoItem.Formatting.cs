namespace TradingPlatform.BusinessLayer;

public partial class AdditionalInfoItem : ICloneable
{
    /// <summary>How the value is shown.</summary>
    public AdditionalInfoItemFormatingType FormatingType { get; set; }

    /// <summary>The asset a money or amount value is in, where it is not the account's.</summary>
    public string CustomAssetID { get; set; }

    public object Clone() => this.MemberwiseClone();
}
