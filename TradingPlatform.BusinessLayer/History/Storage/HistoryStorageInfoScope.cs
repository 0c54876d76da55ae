namespace TradingPlatform.BusinessLayer.History.Storage;

/// <summary>Which parts of a history storage's info to read.</summary>
[Flags]
public enum HistoryStorageInfoScope
{
    None = 0,
    StoredIntervals = 1,
    ItemsCount = 2,
    All = StoredIntervals | ItemsCount,
    /// <summary>Everything the storage holds (046's historical symbols screen).</summary>
    CachedAndLoaded = All,
}
