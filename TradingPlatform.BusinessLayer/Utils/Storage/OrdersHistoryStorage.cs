using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils.Storage;

namespace TradingPlatform.BusinessLayer.Utils.Storage;

/// <summary>
/// The orders history kept in a local storage file, by time range: what was saved for a range loads back, and the
/// ranges never saved are reported as missing.
/// </summary>
public sealed class OrdersHistoryStorage : IDisposable
{
    private readonly IOrdersHistoryLocalStorage localStorage;
    private readonly object sync = new();

    private OrdersHistoryStorage(IOrdersHistoryLocalStorage localStorage)
    {
        this.localStorage = localStorage;
    }

    /// <summary>Opens (or creates) the storage file; without a given local storage, the program's own is used.</summary>
    public static OrdersHistoryStorage Create(string filePath, IOrdersHistoryLocalStorage localStorage = null)
    {
        var directory = Path.GetDirectoryName(filePath);
        if (!string.IsNullOrEmpty(directory))
            Directory.CreateDirectory(directory);

        localStorage ??= LocalStorageFactory.Create<IOrdersHistoryLocalStorage>(() => new InMemory());
        localStorage.Connect(filePath);
        return new OrdersHistoryStorage(localStorage);
    }

    /// <summary>The orders history stored in the range, and the parts of the range nothing was saved for.</summary>
    public List<OrdersHistoryInterval> Load(Interval<DateTime> interval, out List<Interval<DateTime>> missingIntervals)
    {
        lock (this.sync)
        {
            var stored = this.localStorage.GetInfo()?.StoredIntervals ?? new List<Interval<DateTime>>();
            missingIntervals = interval.Subtract(stored).ToList();

            var loaded = this.localStorage.Load(interval);
            var result = new List<OrdersHistoryInterval>();
            if (loaded != null)
                result.Add(loaded);
            return result;
        }
    }

    public void Save(OrdersHistoryInterval interval)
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
    private sealed class InMemory : IOrdersHistoryLocalStorage
    {
        private readonly List<MessageOrderHistory> ordersHistory = new();
        private readonly List<Interval<DateTime>> intervals = new();

        public void Connect(string filePath)
        {
        }

        public void Disconnect()
        {
        }

        public OrdersHistoryInterval Load(Interval<DateTime> interval) => new()
        {
            Interval = interval,
            OrdersHistory = this.ordersHistory.Where(t => interval.Contains(t.LastUpdateTime)).OrderBy(t => t.LastUpdateTime).ToList()
        };

        public void Save(OrdersHistoryInterval interval)
        {
            if (interval.OrdersHistory != null)
                this.ordersHistory.AddRange(interval.OrdersHistory);
            this.intervals.Add(interval.Interval);
        }

        public void Delete(Interval<DateTime> interval)
        {
            this.ordersHistory.RemoveAll(t => interval.Contains(t.LastUpdateTime));
            var rest = this.intervals.SelectMany(i => i.Subtract(new[] { interval })).ToList();
            this.intervals.Clear();
            this.intervals.AddRange(rest);
        }

        public OrdersHistoryStorageInfo GetInfo() => new() { StoredIntervals = this.intervals.Optimize().ToList() };
    }
}
