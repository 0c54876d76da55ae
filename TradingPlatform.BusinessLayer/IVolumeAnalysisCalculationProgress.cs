namespace TradingPlatform.BusinessLayer;

/// <summary>The course of a volume analysis calculation over a history: its state, the bar it reached, its abort.</summary>
public interface IVolumeAnalysisCalculationProgress
{
    VolumeAnalysisCalculationState State { get; }

    /// <summary>The index of the bar the calculation has reached.</summary>
    int ProgressBarIndex { get; }

    bool IsAborted { get; }

    /// <summary>The settings the calculation runs with.</summary>
    VolumeAnalysisCalculationParameters CalculationParameters { get; }

    event EventHandler<VolumeAnalysisTaskEventArgs> StateChanged;

    event EventHandler<VolumeAnalysisTaskEventArgs> ProgressChanged;

    void AbortLoading();

    /// <summary>Waits until the calculation ends or the token is cancelled.</summary>
    void Wait(CancellationToken token);

    /// <summary>How far the calculation has come, 0 to 100 (046's price statistic panel).</summary>
    int ProgressPercent { get; }
}
