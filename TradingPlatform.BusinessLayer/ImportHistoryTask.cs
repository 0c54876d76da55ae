namespace TradingPlatform.BusinessLayer;

/// <summary>Reads history from a provider batch by batch on a background task and writes each batch to a receiver.
/// Start runs it (Loading), each batch is written while Processing, the end is Done; Stop cancels before the next batch.</summary>
public class ImportHistoryTask : IHistoryProcessingTask
{
    private readonly IHistoryDataProvider provider;
    private readonly IHistoryDataReceiver receiver;
    private readonly object locker = new();
    private CancellationTokenSource cancellation;
    private HistoryTaskStateEnum taskState;

    public ImportHistoryTask(IHistoryDataProvider provider, IHistoryDataReceiver receiver)
    {
        this.provider = provider;
        this.receiver = receiver;
        this.provider.ProgressChanged += this.Provider_ProgressChanged;
    }

    public event Action<HistoryTaskStateEnum> TaskStateChanged;

    public event Action<string> ProgressChanged;

    public string Description { get; set; }

    public string ProgressValue => this.provider.ProgressValue;

    public HistoryTaskStateEnum TaskState
    {
        get => this.taskState;
        private set
        {
            this.taskState = value;
            this.TaskStateChanged?.Invoke(value);
        }
    }

    /// <summary>Runs the task unless it runs already or is done.</summary>
    public void Start()
    {
        CancellationToken token;
        lock (this.locker)
        {
            if (this.taskState is HistoryTaskStateEnum.Loading or HistoryTaskStateEnum.Processing or HistoryTaskStateEnum.Done)
                return;
            this.cancellation = new CancellationTokenSource();
            token = this.cancellation.Token;
            this.TaskState = HistoryTaskStateEnum.Loading;
        }
        Task.Factory.StartNew(() => this.Run(token), token, TaskCreationOptions.LongRunning, TaskScheduler.Default);
    }

    /// <summary>Cancels a running task before its next batch.</summary>
    public void Stop()
    {
        lock (this.locker)
        {
            if (this.taskState is not (HistoryTaskStateEnum.Loading or HistoryTaskStateEnum.Processing))
                return;
            this.cancellation?.Cancel();
            this.TaskState = HistoryTaskStateEnum.Cancelled;
        }
    }

    private void Run(CancellationToken token)
    {
        try
        {
            while (!token.IsCancellationRequested)
            {
                var history = this.provider.GetHistory(token);
                if (history != null && !token.IsCancellationRequested)
                {
                    lock (this.locker)
                    {
                        if (token.IsCancellationRequested)
                            return;
                        this.TaskState = HistoryTaskStateEnum.Processing;
                    }
                    this.receiver.SaveHistory(history);
                }
                if (this.provider.AllDataAlreadyProvided)
                    break;
                lock (this.locker)
                {
                    if (token.IsCancellationRequested)
                        return;
                    if (this.taskState != HistoryTaskStateEnum.Loading)
                        this.TaskState = HistoryTaskStateEnum.Loading;
                }
            }
            lock (this.locker)
            {
                if (!token.IsCancellationRequested)
                    this.TaskState = HistoryTaskStateEnum.Done;
            }
        }
        catch (OperationCanceledException) when (token.IsCancellationRequested)
        {
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, $"History task '{this.Description}' failed");
            lock (this.locker)
                this.TaskState = HistoryTaskStateEnum.Cancelled;
        }
    }

    private void Provider_ProgressChanged(string progress) => this.ProgressChanged?.Invoke(progress);

    public void Dispose()
    {
        this.provider.ProgressChanged -= this.Provider_ProgressChanged;
        this.cancellation?.Cancel();
        (this.provider as IDisposable)?.Dispose();
    }
}
