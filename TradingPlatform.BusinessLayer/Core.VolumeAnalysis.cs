namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    private VolumeAnalysisManager volumeAnalysis;

    /// <summary>Volume analysis calculations of histories and of ranges of trades.</summary>
    public VolumeAnalysisManager VolumeAnalysis => this.volumeAnalysis ??= new VolumeAnalysisManager();
}
