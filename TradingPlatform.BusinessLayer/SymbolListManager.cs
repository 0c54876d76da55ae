namespace TradingPlatform.BusinessLayer;

/// <summary>The user's symbol lists held by the core (<see cref="Core.SymbolList"/>), as a whole.</summary>
public sealed class SymbolListManager
{
    private const string ListKey = "SymbolList";
    private readonly Core core;

    internal SymbolListManager(Core core) => this.core = core;

    public int Count => this.core.SymbolList.Length;

    /// <summary>
    /// Every list as a group of its settings. Setting them back updates the list of the same id or adds a new one.
    /// </summary>
    public IList<SettingItem> Settings
    {
        get => this.core.SymbolList.Select(l => (SettingItem)new SettingItemGroup(ListKey, l.Settings)).ToList();
        set
        {
            if (value == null)
                return;
            foreach (var group in value.OfType<SettingItemGroup>())
            {
                if (group.Value is not IList<SettingItem> items)
                    continue;
                var list = new SymbolList(string.Empty) { Settings = items };
                var existing = this.core.SymbolList.FirstOrDefault(l => l.Id == list.Id);
                if (existing != null)
                    existing.Settings = items;
                else
                    this.core.AddSymbolList(list);
            }
        }
    }
}
