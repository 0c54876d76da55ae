namespace TradingPlatform.BusinessLayer;

public partial class VolumeAnalysisByPeriodRequestParameters
{
    /// <summary>The sessions the bars are built for (null: all times).</summary>
    public ISessionsContainer SessionsContainer { get; set; }
}
