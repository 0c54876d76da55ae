namespace TradingPlatform.BusinessLayer;

public partial class SymbolList : ICloneable
{
    /// <summary>A copy of the list (same id and name, its own list of the same symbols): 046's screener keeps the list
    /// an operand was set to.</summary>
    public object Clone() => new SymbolList(this.Name, this.Symbols, this.Id);
}
