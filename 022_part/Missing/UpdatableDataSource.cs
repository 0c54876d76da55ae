namespace 낙;

/// <summary>
/// Data loaded on demand and kept for a period: a read within the period gets the kept data, a later read loads anew
/// through the loader. A load that gives null keeps the former data.
/// </summary>
internal class UpdatableDataSource<T> where T : class
{
    private readonly Func<CancellationToken, T> loader;
    private readonly TimeSpan period;
    private readonly object locker = new();
    private T data;
    private DateTime loadedAt = DateTime.MinValue;

    public UpdatableDataSource(Func<CancellationToken, T> loader, TimeSpan period)
    {
        this.loader = loader;
        this.period = period;
    }

    public bool TryGetData(out T result, CancellationToken token = default)
    {
        lock (this.locker)
        {
            if (this.data == null || DateTime.UtcNow - this.loadedAt >= this.period)
            {
                var loaded = this.loader?.Invoke(token);
                if (loaded != null)
                {
                    this.data = loaded;
                    this.loadedAt = DateTime.UtcNow;
                }
            }

            result = this.data;
            return result != null;
        }
    }
}
