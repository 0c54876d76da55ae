using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

public partial class VendorVolumeAnalysisByPeriodResponse
{
    /// <summary>The volume analysis of each bar of the period.</summary>
    public IList<VolumeAnalysisData> Items { get; private set; }

    /// <summary>The time range the items cover.</summary>
    public Interval<DateTime> Interval { get; private set; }

    public static VendorVolumeAnalysisByPeriodResponse CreateSuccess(IList<VolumeAnalysisData> items, Interval<DateTime> interval)
        => new() { Items = items, Interval = interval };
}
