namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>The part of a vendor that serves volume analysis (a sub-vendor of a <see cref="MultiVendor"/>).</summary>
public interface IVolumeAnalysisVendor
{
    VolumeAnalysisMetadata GetVolumeAnalysisMetadata();

    VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters);
}
