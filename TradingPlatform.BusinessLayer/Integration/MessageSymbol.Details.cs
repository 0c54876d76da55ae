namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageSymbol
{
    /// <summary>How the instrument's quantity is counted (lots, money...).</summary>
    public SymbolQuotingType QuotingType { get; set; }

    /// <summary>Extra facts shown with the instrument (identifiers, issuer, country...).</summary>
    public List<AdditionalInfoItem> SymbolAdditionalInfo { get; set; }
}
