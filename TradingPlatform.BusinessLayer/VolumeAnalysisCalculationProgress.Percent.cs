namespace TradingPlatform.BusinessLayer;

// The share of a range calculation's trades added up so far (046's price statistic panel).
public sealed partial class VolumeAnalysisCalculationProgress
{
    private int progressPercent;

    public int ProgressPercent => Volatile.Read(ref this.progressPercent);

    /// <summary>Tells the progress when its percentage changes.</summary>
    internal void ReportPercent(int percent)
    {
        if (percent == Volatile.Read(ref this.progressPercent))
            return;
        Volatile.Write(ref this.progressPercent, percent);
        this.ProgressChanged?.Invoke(this, new VolumeAnalysisTaskEventArgs(this.state));
    }
}
