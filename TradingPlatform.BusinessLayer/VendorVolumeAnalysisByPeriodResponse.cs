namespace TradingPlatform.BusinessLayer;

/// <summary>A vendor's answer to a volume-analysis request.</summary>
public partial class VendorVolumeAnalysisByPeriodResponse
{
    /// <summary>Why the request was refused (null where it was served).</summary>
    public string ErrorMessage { get; private set; }

    public static VendorVolumeAnalysisByPeriodResponse CreateError(string message) => new() { ErrorMessage = message };
}
