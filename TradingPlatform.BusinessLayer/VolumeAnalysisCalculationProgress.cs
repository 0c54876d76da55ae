namespace TradingPlatform.BusinessLayer;

/// <summary>A running volume analysis calculation: wait for it, or abort it.</summary>
public sealed partial class VolumeAnalysisCalculationProgress : IDisposable
{
    private readonly CancellationTokenSource abort = new();
    private Task task = Task.CompletedTask;

    internal CancellationToken Token => this.abort.Token;

    internal void Start(Action<CancellationToken> calculation)
        => this.task = this.Launch(calculation);

    public bool IsCompleted => this.task.IsCompleted;

    /// <summary>Waits until the calculation ends or the token is cancelled.</summary>
    public void Wait(CancellationToken token)
    {
        try
        {
            this.task.Wait(token);
        }
        catch (OperationCanceledException)
        {
        }
        catch (AggregateException)
        {
        }
    }

    /// <summary>Stops the calculation; the items calculated so far keep their data.</summary>
    public void AbortLoading() => this.abort.Cancel();

    public void Dispose()
    {
        this.abort.Cancel();
        this.abort.Dispose();
    }
}
