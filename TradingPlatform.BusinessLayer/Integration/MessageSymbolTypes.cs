namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>The kinds of instruments a vendor offers.</summary>
public partial class MessageSymbolTypes : Message
{
    public IList<SymbolType> SymbolTypes { get; set; } = new List<SymbolType>();
}
