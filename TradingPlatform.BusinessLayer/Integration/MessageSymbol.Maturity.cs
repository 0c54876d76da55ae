namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageSymbol
{
    /// <summary>The day the contract matures (025 sets it beside ExpirationDate).</summary>
    public DateTime MaturityDate { get; set; }
}
