namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    /// <summary>Puts these symbols in place of the symbols of the user's list of this name; no such list, or one the
    /// user may not change, is an ArgumentException.</summary>
    public SymbolList ReplaceSymbolList(string name, IEnumerable<Symbol> symbols)
    {
        lock (this.symbolLists)
        {
            var list = this.symbolLists.FirstOrDefault(l => l.Name == name) ?? throw new ArgumentException($"No symbol list '{name}'", nameof(name));
            if (!list.AllowToModify)
                throw new ArgumentException($"Symbol list '{name}' can't be modified", nameof(name));
            list.Symbols.Clear();
            if (symbols != null)
                list.Symbols.AddRange(symbols);
            return list;
        }
    }
}
