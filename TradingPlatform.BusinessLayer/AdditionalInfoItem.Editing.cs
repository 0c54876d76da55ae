namespace TradingPlatform.BusinessLayer;

public partial class AdditionalInfoItem
{
    /// <summary>Where the user may change the value: its editor and the vendor's handler (null for a read-only item).</summary>
    public EditingInfo EditingInfo { get; set; }
}
