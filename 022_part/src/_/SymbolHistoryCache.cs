/*
 * Caches history items per symbol and fills gaps by calling a loader backwards in time. GetItems
 * gets or creates the symbol's CacheEntry and shares one running load task per symbol, so a caller
 * that arrives while a load runs gets that load's result, which was computed for the first
 * caller's range and flags. Load fetches only the span older than the entry's FromTime, in chunks
 * taken newest first. It pages each chunk forward by time and commits finished chunks to the
 * entry. It then filters the whole cache to the requested range.
 */
using System.Collections.Concurrent;

namespace 낙;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using BinanceAPI.Models.Trading;
using Math = System.Math;

internal class SymbolHistoryCache<T> : IDisposable where T : IBinanceUniqueObject
{
    /// <summary>
    /// The loader receives the symbol, the start and end in milliseconds and the token, and
    /// BinanceResponseExtensions.GetResult unwraps its response.
    /// </summary>
    private readonly SymbolHistoryRequest<T> _loader;
    private readonly TimeSpan _chunkSpan;
    /// <summary>
    /// A page holding exactly this many items means more may follow, so paging goes on.
    /// </summary>
    private readonly int _pageLimit;
    private readonly ConcurrentDictionary<string, CacheEntry> _cacheEntries;
    /// <summary>
    /// Holds at most one in-flight load per symbol, and each one is removed once it finishes.
    /// </summary>
    private readonly ConcurrentDictionary<string, Task<T[]>> _runningTasks;

    public SymbolHistoryCache(SymbolHistoryRequest<T> loader, TimeSpan chunkSpan, int pageLimit)
    {
        _loader = loader;
        _chunkSpan = chunkSpan;
        _pageLimit = pageLimit;
        _cacheEntries = new ConcurrentDictionary<string, CacheEntry>();
        _runningTasks = new ConcurrentDictionary<string, Task<T[]>>();
    }

    public void Dispose()
    {
        // Clearing only forgets the tasks: they keep running, and the cached entries stay.
        _runningTasks.Clear();
    }

    /// <summary>
    /// 캐시에서 정보 가져오고 없는 부분은 다운로드 해서 캐시 업데이트
    /// </summary>
    public T[] GetItems(string symbol, DateTime from, DateTime to, bool forceReload, CancellationToken cancellation)
    {
        var entry = _cacheEntries.GetOrAdd(symbol, _ => new CacheEntry());
        var request = new Request(symbol, entry, from, to, forceReload, cancellation);

        // Under a race GetOrAdd may run this factory more than once, but all callers get the
        // single stored task.
        var task = _runningTasks.GetOrAdd(symbol, _ =>
        {
            var loadTask = Task.Run(() => Load(request), cancellation); // 이건 캐시 해당 심볼 업데이트 관련 일만 하는 특별한 작업이라서 
            return loadTask;
        });
        // Removes the pair only while the key still maps to this exact task, so a newer load for
        // the symbol is never dropped.
        task.ContinueWith(finished => _runningTasks.TryRemove(new KeyValuePair<string, Task<T[]>>(symbol, finished)), CancellationToken.None);

        // Blocks until the shared load ends, and the result is null when Load saw cancellation.
        return task.GetResultWithoutContextCapturing();
    }

    private T[] Load(Request request)
    {
        var cancellation = request.Cancellation; // 이게 GC 에게 Hang 발생 가능성이 있는 솔루션에서 도출된 캡쳐 된 변수긴 한데 그래도 이걸 안하면 안감 TPL 의 문제인듯....

        if (cancellation.IsCancellationRequested)
            return null;

        var entry = request.CacheItem;

        // A forced reload empties the entry so that the whole requested range is fetched again.
        if (request.ForceReload)
            entry.Reset();

        // The cache only grows backwards from FromTime, so data newer than what is already cached
        // is fetched only after a forced reset.
        if (entry.FromTime > request.From)
        {
            // An empty entry has FromTime set to DateTime.MaxValue, so clamping to request.To
            // makes a first request for From to To load exactly From to To.
            var loadedFrom = new DateTime(Math.Min(entry.FromTime.Ticks, request.To.Ticks), DateTimeKind.Utc);

            foreach (var chunk in new Interval<DateTime>(request.From, loadedFrom).Split(_chunkSpan, false).OrderByDescending(interval => interval.From).ToList()) // reverse 는 최신 먼저 가져오기
            {
                var chunkItems = new List<T>();

                T[] page = null;

                var fromMs = chunk.From.ToUnixMilliseconds();
                var toMs = chunk.To.ToUnixMilliseconds();

                // Tracks the highest Id seen per symbol in this chunk, so that repeats from
                // overlapping pages are dropped.
                var lastIds = new Dictionary<string, long>();

                var failed = false;

                do
                {
                    try
                    {
                        if (cancellation.IsCancellationRequested)
                            break;

                        // Resetting first means a loader that throws leaves page null, which ends
                        // the do-while instead of repeating the previous page.
                        page = null;

                        page = BinanceResponseExtensions.GetResult<T[]>(_loader(request.Symbol, fromMs, toMs, cancellation), out _);

                        if (cancellation.IsCancellationRequested)
                            break;

                        if (page is { Length: > 0 })
                        {
                            foreach (var item in page)
                            {
                                if (chunk.Contains(item.Time.AsUnixMillisecondsToDateTime())) // To.Ticks - from.Ticks 의 범위를 벗어나는 1개는 이전 덩어리서 가져온 것이니 스킵
                                {
                                    if (!lastIds.TryGetValue(item.Symbol, out var lastId) || lastId < item.Id)
                                    {
                                        lastIds[item.Symbol] = item.Id;
                                        chunkItems.Add(item);
                                    }
                                }
                            }

                            // Paging advances by time, not Id, so items sharing that millisecond
                            // come back on the next page and are filtered above; a page that ends
                            // at the time it started from moves one past it.
                            fromMs = page.Last().Time == fromMs ? fromMs + 1 : page.Last().Time;
                        }
                        else
                            break;

                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex, $"{nameof(Load)} : {typeof(T).Name}", LoggingLevel.System);
                        failed = true;
                    }
                } while (page?.Length == _pageLimit);

                // A failed or cancelled chunk stops the backfill without being committed, so
                // FromTime stays at the last complete chunk and a later call resumes from there.
                if (cancellation.IsCancellationRequested || failed)
                    break;

                entry.Add(chunkItems);
                // Committing newest first keeps the cached span contiguous from FromTime upward.
                entry.FromTime = chunk.From;
            }
        }

        if (cancellation.IsCancellationRequested)
            return null;

        var range = new Interval<long>(request.From.ToUnixMilliseconds(), request.To.ToUnixMilliseconds());

        // Results come from everything cached, not only from this call's downloads.
        return entry.GetAll().Where(item => range.Contains(item.Time)).ToArray();
    }

    /// <summary>
    /// Holds one symbol's items and the earliest time they cover, and accepts only items whose Ids
    /// are below every Id it already holds.
    /// </summary>
    class CacheEntry
    {
        private DateTime _fromTime;

        public DateTime FromTime
        {
            get => _fromTime;
            set => _fromTime = value;
        }

        private long _minId = long.MaxValue;

        private IEnumerable<T> _items;

        private readonly object _lock;

        public CacheEntry()
        {
            _lock = new object();
            Reset();
        }

        /// <summary>
        /// Returns the entry to empty, and a FromTime of MaxValue makes any request look uncovered.
        /// </summary>
        public void Reset()
        {
            FromTime = DateTime.MaxValue;
            _minId = long.MaxValue;
            _items = Enumerable.Empty<T>();
        }

        public T[] GetAll() => _items.ToArray();

        public void Add(IEnumerable<T> items)
        {
            lock (_lock)
            {
                // For example, with _minId at 500, incoming Ids 480, 510 and 490 give accepted
                // [480, 490], and _minId becomes 480.
                var accepted = items.Where(IsOlder).OrderBy(item => item.Id).ToList();
                var oldest = accepted.FirstOrDefault();

                if (oldest == null)
                    return;

                // Union also drops items equal to ones already held, using T's default equality.
                _items = accepted.Union(_items);
                _minId = oldest.Id;
            }
        }

        public override string ToString()
        {
            return $"{nameof(FromTime)} : {FromTime}, {nameof(_minId)} : {_minId}, {nameof(_items)} : {GetAll().Length}";
        }

        private bool IsOlder(T item) => item.Id < _minId;
    }

    /// <summary>
    /// Carries one call's arguments into Load on the thread pool.
    /// </summary>
    record Request(string Symbol, CacheEntry CacheItem, DateTime From, DateTime To, bool ForceReload, CancellationToken Cancellation);
}
