namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// A queue processed by worker threads (ProcessTreadsCount, set before Start) in order of priority: the lowest number
/// first, and items of equal priority in the order pushed. Items sharing a key are never processed at the same time.
/// Items pushed before Start wait; Stop ends the workers and drops what is still queued.
/// </summary>
public abstract class BufferedProcessorWithPriority<T> : IDisposable
{
    private readonly object locker = new();
    private readonly SortedSet<(int Priority, long Sequence, string Key, T Item)> queue =
        new(Comparer<(int Priority, long Sequence, string Key, T Item)>.Create((a, b) =>
            a.Priority != b.Priority ? a.Priority.CompareTo(b.Priority) : a.Sequence.CompareTo(b.Sequence)));
    private readonly HashSet<string> busyKeys = new();
    private long sequence;
    private int generation;

    protected BufferedProcessorWithPriority(int processThreadsCount) => this.ProcessTreadsCount = processThreadsCount;

    public int ProcessTreadsCount { get; set; }

    public bool IsRunning { get; private set; }

    public int Count { get { lock (this.locker) return this.queue.Count; } }

    public void Push(T item, int priority, string key)
    {
        lock (this.locker)
        {
            this.queue.Add((priority, this.sequence++, key ?? string.Empty, item));
            Monitor.PulseAll(this.locker);
        }
    }

    public void Start()
    {
        lock (this.locker)
        {
            if (this.IsRunning)
                return;
            this.IsRunning = true;
            int currentGeneration = ++this.generation;
            for (int i = 0; i < Math.Max(1, this.ProcessTreadsCount); i++)
                new Thread(() => this.Run(currentGeneration)) { IsBackground = true, Name = this.GetType().Name }.Start();
        }
    }

    public void Stop()
    {
        lock (this.locker)
        {
            if (!this.IsRunning)
                return;
            this.IsRunning = false;
            this.generation++;
            this.queue.Clear();
            Monitor.PulseAll(this.locker);
        }
    }

    public void Dispose() => this.Stop();

    protected abstract void Process(T item);

    private void Run(int myGeneration)
    {
        while (true)
        {
            (int Priority, long Sequence, string Key, T Item) next;
            lock (this.locker)
            {
                while (true)
                {
                    if (this.generation != myGeneration)
                        return;
                    bool found = false;
                    next = default;
                    foreach (var entry in this.queue)
                    {
                        if (!this.busyKeys.Contains(entry.Key))
                        {
                            next = entry;
                            found = true;
                            break;
                        }
                    }
                    if (found)
                        break;
                    Monitor.Wait(this.locker);
                }
                this.queue.Remove(next);
                this.busyKeys.Add(next.Key);
            }

            try
            {
                this.Process(next.Item);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                lock (this.locker)
                {
                    this.busyKeys.Remove(next.Key);
                    Monitor.PulseAll(this.locker);
                }
            }
        }
    }
}
