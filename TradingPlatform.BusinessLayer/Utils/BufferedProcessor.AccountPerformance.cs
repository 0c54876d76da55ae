namespace TradingPlatform.BusinessLayer.Utils;

public abstract partial class BufferedProcessor<T>
{
    /// <summary>
    /// Drops the items still waiting in the queue (not yet taken by a worker); the worker keeps running and processes
    /// what is pushed afterwards (046's account performance panel resets its trades buffer before a new load).
    /// </summary>
    protected void Clear()
    {
        lock (this.locker)
        {
            while (this.queue.TryTake(out _))
            {
            }
        }
    }
}
