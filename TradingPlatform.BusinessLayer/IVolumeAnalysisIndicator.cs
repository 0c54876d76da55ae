namespace TradingPlatform.BusinessLayer;

/// <summary>An indicator calculated from the volume analysis of its history's bars.</summary>
public interface IVolumeAnalysisIndicator
{
    /// <summary>Whether it needs the volumes by price level, not only each bar's totals.</summary>
    bool IsRequirePriceLevelsCalculation { get; }

    /// <summary>Called when the history's volume analysis has been calculated.</summary>
    void VolumeAnalysisData_Loaded();
}
