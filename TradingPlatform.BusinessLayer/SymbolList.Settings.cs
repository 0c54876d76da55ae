namespace TradingPlatform.BusinessLayer;

public partial class SymbolList
{
    private const string NameKey = "Name";
    private const string IdKey = "Id";
    private const string SymbolsKey = "Symbols";

    /// <summary>Symbols of the saved list whose connection is not connected: kept so a save does not lose them.</summary>
    private readonly List<BusinessObjectInfo> pendingSymbols = new();

    /// <summary>Whether the user may change the list (only such lists are saved).</summary>
    public bool AllowToModify { get; set; } = true;

    /// <summary>
    /// The list as settings: its id, name and symbols (connection and symbol id each). Setting them back finds the
    /// symbols among the connected connections; the others are kept to be saved again.
    /// </summary>
    public IList<SettingItem> Settings
    {
        get
        {
            var symbols = this.Symbols.Where(s => s != null).Select(s => new BusinessObjectInfo { ConnectionId = s.ConnectionId, Id = s.Id })
                .Concat(this.pendingSymbols)
                .Select(i => (SettingItem)new SettingItemString(i.ConnectionId ?? string.Empty, i.Id))
                .ToList();
            return new List<SettingItem>
            {
                new SettingItemString(IdKey, this.Id),
                new SettingItemString(NameKey, this.Name),
                new SettingItemGroup(SymbolsKey, symbols),
            };
        }
        set
        {
            if (value == null)
                return;
            this.Id = value.GetValueOrDefault(this.Id, IdKey);
            this.Name = value.GetValueOrDefault(this.Name, NameKey);
            if (value.GetItemByName(SymbolsKey)?.Value is not IList<SettingItem> items)
                return;
            this.Symbols.Clear();
            this.pendingSymbols.Clear();
            foreach (var item in items)
            {
                var info = new BusinessObjectInfo { ConnectionId = string.IsNullOrEmpty(item.Name) ? null : item.Name, Id = item.Value as string };
                var symbol = Core.Instance.GetSymbol(info);
                if (symbol != null)
                    this.Symbols.Add(symbol);
                else if (info.Id != null)
                    this.pendingSymbols.Add(info);
            }
        }
    }
}
