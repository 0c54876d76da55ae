namespace TradingPlatform.BusinessLayer;

public partial class Account
{
    /// <summary>How the account's fills make positions.</summary>
    public NettingType NettingType { get; internal set; } = NettingType.OnePosition;
}
