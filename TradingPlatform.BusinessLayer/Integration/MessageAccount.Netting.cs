namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageAccount
{
    /// <summary>How the account nets positions.</summary>
    public NettingType NettingType { get; set; }
}
