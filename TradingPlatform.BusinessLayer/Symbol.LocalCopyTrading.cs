namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>The symbol's id with its connection's.</summary>
    public SymbolComplexIdentifier ComplexId => new() { SymbolId = this.Id, ConnectionId = this.ConnectionId };
}
