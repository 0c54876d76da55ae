using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage;

namespace TradingPlatform.BusinessLayer.History.Storage;

/// <summary>
/// History items kept in a local storage file by symbol, aggregation and time range: what was saved for a range loads
/// back, and the ranges never saved are reported as missing.
/// </summary>
public sealed partial class HistoryStorage : IDisposable
{
    private readonly IHistoryLocalStorage localStorage;
    private readonly object sync = new();

    private HistoryStorage(IHistoryLocalStorage localStorage)
    {
        this.localStorage = localStorage;
    }

    /// <summary>Opens (or creates) the storage file; without a given local storage, the program's own is used.</summary>
    public static HistoryStorage Create(string filePath, IHistoryLocalStorage localStorage = null)
    {
        var directory = Path.GetDirectoryName(filePath);
        if (!string.IsNullOrEmpty(directory))
            Directory.CreateDirectory(directory);

        localStorage ??= LocalStorageFactory.Create<IHistoryLocalStorage>(() => new InMemory());
        localStorage.Connect(filePath);
        return new HistoryStorage(localStorage);
    }

    /// <summary>The items stored for the request's symbol, aggregation and range, and the parts of the range nothing was saved for.</summary>
    public List<HistoryInterval> Load(HistoryRequestParameters parameters, out List<Interval<DateTime>> missingIntervals)
    {
        var description = new HistoryDescription(parameters.SymbolId ?? parameters.Symbol?.Id, parameters.Aggregation);
        var interval = new Interval<DateTime>(parameters.FromTime, parameters.ToTime);
        lock (this.sync)
        {
            var stored = this.localStorage.GetInfo(description, HistoryStorageInfoScope.StoredIntervals)?.StoredIntervals ?? new List<Interval<DateTime>>();
            missingIntervals = interval.Subtract(stored).ToList();

            var loaded = this.localStorage.Load(description, interval);
            var result = new List<HistoryInterval>();
            if (loaded != null)
                result.Add(loaded);
            return result;
        }
    }

    public void Save(HistoryInterval historyInterval)
    {
        lock (this.sync)
            this.localStorage.Save(historyInterval);
    }

    /// <summary>Saves the interval; the flag asks to save it at once, and every save here is written at once.</summary>
    public void Save(HistoryInterval historyInterval, bool saveImmediately) => this.Save(historyInterval);

    public void Dispose()
    {
        lock (this.sync)
            this.localStorage.Disconnect();
    }

    /// <summary>The local storage used where no part of the program provides one: kept in memory for the session.</summary>
    private sealed class InMemory : IHistoryLocalStorage
    {
        private readonly Dictionary<string, (HistoryDescription Description, List<IHistoryItem> Items, List<Interval<DateTime>> Intervals)> entries = new();

        private static string Key(HistoryDescription description) => description.ToString();

        public void Connect(string filePath)
        {
        }

        public void Disconnect()
        {
        }

        public void Save(HistoryInterval historyInterval)
        {
            var key = Key(historyInterval.Description);
            if (!this.entries.TryGetValue(key, out var entry))
                this.entries[key] = entry = (historyInterval.Description, new List<IHistoryItem>(), new List<Interval<DateTime>>());

            if (historyInterval.History != null)
                entry.Items.AddRange(historyInterval.History);
            entry.Intervals.Add(historyInterval.Interval);
        }

        public HistoryInterval Load(HistoryDescription description, Interval<DateTime> interval)
        {
            var items = this.entries.TryGetValue(Key(description), out var entry)
                ? entry.Items.Where(i => interval.Contains(i.TimeLeft)).OrderBy(i => i.TimeLeft).ToList()
                : new List<IHistoryItem>();
            return new HistoryInterval { Description = description, Interval = interval, History = items };
        }

        public void Delete(HistoryDescription description, Interval<DateTime> interval)
        {
            if (!this.entries.TryGetValue(Key(description), out var entry))
                return;

            entry.Items.RemoveAll(i => interval.Contains(i.TimeLeft));
            var rest = entry.Intervals.SelectMany(i => i.Subtract(new[] { interval })).ToList();
            entry.Intervals.Clear();
            entry.Intervals.AddRange(rest);
        }

        public HistoryStorageInfo GetInfo(HistoryDescription description, HistoryStorageInfoScope scope)
        {
            if (!this.entries.TryGetValue(Key(description), out var entry))
                return new HistoryStorageInfo { StoredIntervals = new List<Interval<DateTime>>() };

            return new HistoryStorageInfo { StoredIntervals = entry.Intervals.Optimize().ToList(), ItemsCount = entry.Items.Count };
        }

        public List<HistoryDescription> GetAllAvailableHistoryDescriptions() => this.entries.Values.Select(e => e.Description).ToList();

        public void Vacuum()
        {
        }
    }
}
