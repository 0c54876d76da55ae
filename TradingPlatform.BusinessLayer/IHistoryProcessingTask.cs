namespace TradingPlatform.BusinessLayer;

/// <summary>A history task run in the background (import into a receiver, removal of stored history).</summary>
public interface IHistoryProcessingTask : IDisposable
{
    event Action<HistoryTaskStateEnum> TaskStateChanged;

    event Action<string> ProgressChanged;

    HistoryTaskStateEnum TaskState { get; }

    string Description { get; }

    string ProgressValue { get; }

    void Start();

    void Stop();
}
