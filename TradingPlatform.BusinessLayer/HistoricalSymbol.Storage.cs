using TradingPlatform.BusinessLayer.History.Storage;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A historical symbol keeps its history in its own storage (the file at <see cref="LocalStoragePath"/>): import and
/// recording tasks write into it, the historical symbols screen lists and removes what it holds.
/// </summary>
public partial class HistoricalSymbol : IHistoryDataReceiver
{
    private readonly object storageLock = new();
    private HistoryStorage historyStorage;

    internal HistoryStorage HistoryStorage
    {
        get
        {
            lock (this.storageLock)
                return this.historyStorage ??= HistoryStorage.Create(this.LocalStoragePath);
        }
    }

    /// <summary>Stores a batch under this symbol's id and the batch's aggregation, for the batch's requested range.</summary>
    public void SaveHistory(HistoryHolder history)
    {
        if (history?.RequestParameters == null)
            return;
        var parameters = history.RequestParameters;
        this.HistoryStorage.Save(new HistoryInterval
        {
            Description = new HistoryDescription(this.Id, parameters.Aggregation),
            Interval = new Interval<DateTime>(parameters.FromTime, parameters.ToTime),
            History = history.History?.ToList() ?? new List<IHistoryItem>()
        });
    }

    public HistoryStorageInfo GetInfo(HistoryDescription description, HistoryStorageInfoScope scope = HistoryStorageInfoScope.All)
        => this.HistoryStorage.GetInfo(description, scope);

    /// <summary>The aggregations this symbol has stored history of.</summary>
    public List<HistoryDescription> GetAllAvailableHistoryDescriptions()
        => this.HistoryStorage.GetAllAvailableHistoryDescriptions().Where(d => d.SymbolId == this.Id).ToList();
}
