namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    private readonly List<SymbolList> symbolLists = new();

    /// <summary>The user's symbol lists.</summary>
    public SymbolList[] SymbolList
    {
        get
        {
            lock (this.symbolLists)
                return this.symbolLists.ToArray();
        }
    }

    public void AddSymbolList(SymbolList list)
    {
        lock (this.symbolLists)
            this.symbolLists.Add(list);
    }

    /// <summary>Removes the user's symbol lists of this name.</summary>
    public void RemoveSymbolList(string name)
    {
        lock (this.symbolLists)
            this.symbolLists.RemoveAll(l => l.Name == name);
    }
}
