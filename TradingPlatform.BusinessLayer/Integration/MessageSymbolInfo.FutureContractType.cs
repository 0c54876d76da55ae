namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageSymbolInfo
{
    /// <summary>Whether the future is a continuous contract or a definite one (set by vendors in search results too).</summary>
    public FutureContractType FutureContractType { get; set; }
}
