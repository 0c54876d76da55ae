namespace TradingPlatform.BusinessLayer;

/// <summary>A named list of symbols the user keeps (a watchlist).</summary>
public partial class SymbolList
{
    public string Id { get; private set; }
    public string Name { get; set; }
    public List<Symbol> Symbols { get; } = new();

    public SymbolList(string name, IEnumerable<Symbol> symbols = null, string id = null)
    {
        this.Id = id ?? Guid.NewGuid().ToString();
        this.Name = name;
        if (symbols != null)
            this.Symbols.AddRange(symbols);
    }

    public override string ToString() => this.Name;
}
