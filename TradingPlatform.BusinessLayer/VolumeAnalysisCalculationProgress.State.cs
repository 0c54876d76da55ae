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

    private readonly object stateLocker = new();
    private EventHandler<VolumeAnalysisTaskEventArgs> stateChanged;
    private bool ended;

    /// <summary>
    /// Raised as the state changes. The program's panels add their handlers once the calculation has been started, so
    /// a handler added after it ended is told its end at once.
    /// </summary>
    public event EventHandler<VolumeAnalysisTaskEventArgs> StateChanged
    {
        add
        {
            bool late;
            lock (this.stateLocker)
            {
                late = this.ended;
                if (!late)
                    this.stateChanged += value;
            }
            if (late)
                value?.Invoke(this, new VolumeAnalysisTaskEventArgs(this.state));
        }
        remove
        {
            lock (this.stateLocker)
                this.stateChanged -= value;
        }
    }

    public event EventHandler<VolumeAnalysisTaskEventArgs> ProgressChanged;

    internal void ReportBar(int index)
    {
        Volatile.Write(ref this.progressBarIndex, index);
        this.ProgressChanged?.Invoke(this, new VolumeAnalysisTaskEventArgs(this.state));
    }

    private void SetState(VolumeAnalysisCalculationState value)
    {
        EventHandler<VolumeAnalysisTaskEventArgs> handlers;
        lock (this.stateLocker)
        {
            this.state = value;
            this.ended = value != VolumeAnalysisCalculationState.Processing;
            handlers = this.stateChanged;
        }
        handlers?.Invoke(this, new VolumeAnalysisTaskEventArgs(value));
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
