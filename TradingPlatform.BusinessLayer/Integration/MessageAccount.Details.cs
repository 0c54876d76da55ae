namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageAccount
{
    /// <summary>Extra facts shown with the account (contact data, options of the user...).</summary>
    public List<AdditionalInfoItem> AccountAdditionalInfo { get; set; }
}
