namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    public virtual VolumeAnalysisMetadata GetVolumeAnalysisMetadata() => new();

    public virtual VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
        => VendorVolumeAnalysisByPeriodResponse.CreateError("The connection does not serve volume analysis");
}
