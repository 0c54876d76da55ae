namespace TradingPlatform.BusinessLayer;

public sealed partial class SymbolsMappingManager
{
    private const string MapKey = "SymbolMap";
    private const string IdKey = "Id";
    private const string ActiveKey = "IsActive";

    /// <summary>Saved maps whose tradable symbol is not connected now: kept so a save does not lose them.</summary>
    private readonly List<SettingItem> pendingMaps = new();

    private static readonly string[] SymbolKeys =
    {
        nameof(SymbolMap.TradableSymbol), nameof(SymbolMap.QuotesSymbol), nameof(SymbolMap.TickHistorySymbol),
        nameof(SymbolMap.MinuteHistorySymbol), nameof(SymbolMap.DayHistorySymbol), nameof(SymbolMap.VolumeAnalysisSymbol),
    };

    /// <summary>
    /// The maps as settings (one group each: id, active, and each symbol as its connection and id). Setting them back
    /// adds the maps whose tradable symbol is found among the connected connections; the others are kept to be saved again.
    /// </summary>
    public IList<SettingItem> Settings
    {
        get
        {
            var result = this.AllMaps.Select(map =>
            {
                var items = new List<SettingItem> { new SettingItemString(IdKey, map.Id), new SettingItemBoolean(ActiveKey, map.IsActive) };
                var symbols = new[] { map.TradableSymbol, map.QuotesSymbol, map.TickHistorySymbol, map.MinuteHistorySymbol, map.DayHistorySymbol, map.VolumeAnalysisSymbol };
                for (int i = 0; i < SymbolKeys.Length; i++)
                {
                    if (symbols[i] != null)
                        items.Add(new SettingItemGroup(SymbolKeys[i], new List<SettingItem> { new SettingItemString(symbols[i].ConnectionId ?? string.Empty, symbols[i].Id) }));
                }
                return (SettingItem)new SettingItemGroup(MapKey, items);
            }).ToList();
            lock (this.pendingMaps)
                result.AddRange(this.pendingMaps);
            return result;
        }
        set
        {
            if (value == null)
                return;
            lock (this.pendingMaps)
                this.pendingMaps.Clear();
            foreach (var group in value.OfType<SettingItemGroup>().Where(g => g.Name == MapKey))
            {
                if (group.Value is not IList<SettingItem> items)
                    continue;
                var symbols = SymbolKeys.Select(k => FindSymbol(items.GetItemByName(k)?.Value as IList<SettingItem>)).ToArray();
                if (symbols[0] == null)
                {
                    lock (this.pendingMaps)
                        this.pendingMaps.Add(group);
                    continue;
                }
                var map = new SymbolMap(symbols[0], items.GetValueOrDefault<string>(null, IdKey))
                {
                    IsActive = items.GetValueOrDefault(true, ActiveKey),
                    QuotesSymbol = symbols[1],
                    TickHistorySymbol = symbols[2],
                    MinuteHistorySymbol = symbols[3],
                    DayHistorySymbol = symbols[4],
                    VolumeAnalysisSymbol = symbols[5],
                };
                this.Add(map);
            }
        }
    }

    private static Symbol FindSymbol(IList<SettingItem> items)
    {
        var item = items?.FirstOrDefault();
        if (item?.Value is not string id)
            return null;
        return Core.Instance.GetSymbol(new BusinessObjectInfo { ConnectionId = string.IsNullOrEmpty(item.Name) ? null : item.Name, Id = id });
    }
}
