namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Keys of licence rules the plugins check. The licence server's key texts are not in the repository: each key is a
/// marker made from its name (the licence stand-in grants no rule, so every check is refused).
/// </summary>
public static class LicenceTypeRule
{
    public const string OneClickTrading = "{LicenceTypeRule.OneClickTrading}";
    public const string OneClickCharting = "{LicenceTypeRule.OneClickCharting}";
    public const string OneClickPortfolio = "{LicenceTypeRule.OneClickPortfolio}";
    public const string MarketByPrice = "{LicenceTypeRule.MarketByPrice}";
    public const string OtpAccountAuthentification = "{LicenceTypeRule.OtpAccountAuthentification}";
}
