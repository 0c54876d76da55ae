namespace TradingPlatform.BusinessLayer;

/// <summary>An item of a volume-analysis result was added or changed.</summary>
public class VolumeAnalysisDataEventArgs : EventArgs
{
    public VolumeAnalysisDataEventArgs(VolumeAnalysisData data) => this.Data = data;

    public VolumeAnalysisData Data { get; }
}
