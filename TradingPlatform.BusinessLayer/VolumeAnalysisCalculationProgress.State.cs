namespace TradingPlatform.BusinessLayer;

/// <summary>The state and course of the calculation, as the chart and panels follow it.</summary>
public sealed partial class VolumeAnalysisCalculationProgress : IVolumeAnalysisCalculationProgress
{
    // A progress that was never started has nothing to calculate: it counts as finished.
    private VolumeAnalysisCalculationState state = VolumeAnalysisCalculationState.Finished;
    private int progressBarIndex;

    public VolumeAnalysisCalculationState State => this.state;

    public int ProgressBarIndex => Volatile.Read(ref this.progressBarIndex);

    public bool IsAborted => this.abort.IsCancellationRequested;

    /// <summary>The settings the calculation runs with.</summary>
    public VolumeAnalysisCalculationParameters CalculationParameters { get; internal set; }

    public event EventHandler<VolumeAnalysisTaskEventArgs> StateChanged;

    public event EventHandler<VolumeAnalysisTaskEventArgs> ProgressChanged;

    internal void ReportBar(int index)
    {
        Volatile.Write(ref this.progressBarIndex, index);
        this.ProgressChanged?.Invoke(this, new VolumeAnalysisTaskEventArgs(this.state));
    }

    private void SetState(VolumeAnalysisCalculationState value)
    {
        this.state = value;
        this.StateChanged?.Invoke(this, new VolumeAnalysisTaskEventArgs(value));
    }

    /// <summary>Waiting from the moment it is started (so no caller sees it finished before it ran).</summary>
    private Task Launch(Action<CancellationToken> calculation)
    {
        this.state = VolumeAnalysisCalculationState.Waiting;
        return Task.Run(() => this.Run(calculation));
    }

    private void Run(Action<CancellationToken> calculation)
    {
        this.SetState(VolumeAnalysisCalculationState.Processing);
        try
        {
            calculation(this.abort.Token);
            this.SetState(VolumeAnalysisCalculationState.Finished);
        }
        catch (OperationCanceledException)
        {
            // Aborted: what was calculated stays; IsAborted tells it apart.
            this.SetState(VolumeAnalysisCalculationState.Finished);
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, "Volume analysis calculation");
            this.SetState(VolumeAnalysisCalculationState.Error);
        }
    }
}
