namespace TradingPlatform.BusinessLayer;

/// <summary>An ordered list of symbols (a connection's symbols, a lookup's recent or favourite symbols).</summary>
public class SymbolsCollection : List<Symbol>
{
    public SymbolsCollection()
    { }

    /// <summary>A list of the given symbols; missing ones (null) are left out.</summary>
    public SymbolsCollection(IEnumerable<Symbol> symbols)
        : base((symbols ?? Enumerable.Empty<Symbol>()).Where(s => s != null))
    { }

    /// <summary>The symbols that fit the pattern, in order; stops early (with what it found) when the token is cancelled.</summary>
    public IList<Symbol> FindByPattern(Func<Symbol, bool> pattern, CancellationToken token = default)
    {
        var found = new List<Symbol>();
        foreach (var symbol in this)
        {
            if (token.IsCancellationRequested)
                break;
            if (pattern(symbol))
                found.Add(symbol);
        }
        return found;
    }
}
