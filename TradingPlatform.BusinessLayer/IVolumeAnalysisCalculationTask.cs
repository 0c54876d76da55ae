namespace TradingPlatform.BusinessLayer;

/// <summary>A volume analysis calculation of one range: its result (when done) and its progress.</summary>
public interface IVolumeAnalysisCalculationTask : IDisposable
{
    VolumeAnalysisData Result { get; }

    IVolumeAnalysisCalculationProgress Progress { get; }
}
