namespace TradingPlatform.BusinessLayer;

public partial class AdditionalInfoItem
{
    /// <summary>How the value is shown (e.g. a time or an amount of an asset); none: as it is.</summary>
    public FormattingDescription FormattingDescription { get; set; }
}
