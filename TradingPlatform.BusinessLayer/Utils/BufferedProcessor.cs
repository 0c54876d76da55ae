using System.Collections.Concurrent;

namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// A queue processed in order on one worker thread. Items pushed before Start wait in the queue; Stop ends the worker
/// (items still queued are dropped) and Start may run it again.
/// </summary>
public abstract partial class BufferedProcessor<T> : IDisposable
{
    private readonly object locker = new();
    private BlockingCollection<T> queue = new();
    private CancellationTokenSource cancellation;
    private Thread worker;

    public bool IsRunning { get; private set; }

    public BufferedProcessorState State => this.IsRunning ? BufferedProcessorState.Running : BufferedProcessorState.Stopped;

    public int Count => this.queue.Count;

    public virtual void Push(T item)
    {
        lock (this.locker)
            this.queue.Add(item);
    }

    public void Start()
    {
        lock (this.locker)
        {
            if (this.IsRunning)
                return;

            this.cancellation = new CancellationTokenSource();
            var token = this.cancellation.Token;
            var currentQueue = this.queue;
            this.IsRunning = true;
            for (int i = 0; i < Math.Max(1, this.ProcessTreadsCount); i++)
            {
                this.worker = new Thread(() => this.Run(currentQueue, token)) { IsBackground = true, Name = this.GetType().Name };
                this.worker.Start();
            }
        }
    }

    public void Stop()
    {
        lock (this.locker)
        {
            if (!this.IsRunning)
                return;

            this.IsRunning = false;
            this.cancellation.Cancel();
            this.queue = new BlockingCollection<T>();
        }
    }

    public void Dispose() => this.Stop();

    protected abstract void Process(T item);

    private void Run(BlockingCollection<T> items, CancellationToken token)
    {
        try
        {
            foreach (var item in items.GetConsumingEnumerable(token))
            {
                try
                {
                    this.Process(item);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }
        catch (OperationCanceledException)
        {
        }
    }
}
