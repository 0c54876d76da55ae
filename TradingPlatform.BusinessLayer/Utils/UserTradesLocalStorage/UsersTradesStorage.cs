using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils.Storage;

namespace TradingPlatform.BusinessLayer.Utils.UserTradesLocalStorage;

/// <summary>
/// The user's trades kept in a local storage file, by time range: what was saved for a range loads back, and the
/// ranges never saved are reported as missing.
/// </summary>
public sealed class UsersTradesStorage : IDisposable
{
    private readonly IUserTradesLocalStorage localStorage;
    private readonly object sync = new();

    private UsersTradesStorage(IUserTradesLocalStorage localStorage)
    {
        this.localStorage = localStorage;
    }

    /// <summary>Opens (or creates) the storage file; without a given local storage, the program's own is used.</summary>
    public static UsersTradesStorage Create(string filePath, IUserTradesLocalStorage localStorage = null)
    {
        var directory = Path.GetDirectoryName(filePath);
        if (!string.IsNullOrEmpty(directory))
            Directory.CreateDirectory(directory);

        localStorage ??= LocalStorageFactory.Create<IUserTradesLocalStorage>(() => new InMemory());
        localStorage.Connect(filePath);
        return new UsersTradesStorage(localStorage);
    }

    /// <summary>The trades stored in the range, and the parts of the range nothing was saved for.</summary>
    public List<UserTradesInterval> Load(Interval<DateTime> interval, out List<Interval<DateTime>> missingIntervals)
    {
        lock (this.sync)
        {
            var stored = this.localStorage.GetInfo()?.StoredIntervals ?? new List<Interval<DateTime>>();
            missingIntervals = interval.Subtract(stored).ToList();

            var loaded = this.localStorage.Load(interval);
            var result = new List<UserTradesInterval>();
            if (loaded != null)
                result.Add(loaded);
            return result;
        }
    }

    public void Save(UserTradesInterval interval)
    {
        lock (this.sync)
            this.localStorage.Save(interval);
    }

    /// <summary>Saves are written at once, so nothing is left to wait for once a save has returned.</summary>
    public void WaitAllMessagesProcess()
    {
        lock (this.sync)
        {
        }
    }

    public void Dispose()
    {
        lock (this.sync)
            this.localStorage.Disconnect();
    }

    /// <summary>The local storage used where no part of the program provides one: kept in memory for the session.</summary>
    private sealed class InMemory : IUserTradesLocalStorage
    {
        private readonly List<MessageTrade> trades = new();
        private readonly List<Interval<DateTime>> intervals = new();

        public void Connect(string filePath)
        {
        }

        public void Disconnect()
        {
        }

        public UserTradesInterval Load(Interval<DateTime> interval) => new()
        {
            Interval = interval,
            Trades = this.trades.Where(t => interval.Contains(t.DateTime)).OrderBy(t => t.DateTime).ToList()
        };

        public void Save(UserTradesInterval interval)
        {
            if (interval.Trades != null)
                this.trades.AddRange(interval.Trades);
            this.intervals.Add(interval.Interval);
        }

        public void Delete(Interval<DateTime> interval)
        {
            this.trades.RemoveAll(t => interval.Contains(t.DateTime));
            var rest = this.intervals.SelectMany(i => i.Subtract(new[] { interval })).ToList();
            this.intervals.Clear();
            this.intervals.AddRange(rest);
        }

        public UsersTradesStorageInfo GetInfo() => new() { StoredIntervals = this.intervals.Optimize().ToList() };
    }
}
