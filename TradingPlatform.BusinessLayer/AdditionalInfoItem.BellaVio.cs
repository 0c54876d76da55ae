namespace TradingPlatform.BusinessLayer;

public partial class AdditionalInfoItem
{
    /// <summary>The value is a link (an address the account screen opens); 051 sets it on the account's link item.</summary>
    public bool IsLink { get; set; }
}
