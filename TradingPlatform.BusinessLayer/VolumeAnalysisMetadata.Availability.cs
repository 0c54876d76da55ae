namespace TradingPlatform.BusinessLayer;

public partial class VolumeAnalysisMetadata
{
    /// <summary>When the vendor serves volume analysis (None: never).</summary>
    public VolumeAnalysisAvailability VolumeAnalysisAvailability { get; set; }

    /// <summary>How long a range one request may span, by bar period.</summary>
    public IDictionary<Period, TimeSpan> DownloadingStepByPeriod { get; set; }
}
