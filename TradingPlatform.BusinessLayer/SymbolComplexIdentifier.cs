namespace TradingPlatform.BusinessLayer;

/// <summary>A symbol named by its id (and the connection it belongs to).</summary>
public partial class SymbolComplexIdentifier
{
    public string SymbolId { get; set; }
    public string ConnectionId { get; set; }
}
