namespace TradingPlatform.BusinessLayer;

/// <summary>Something that answers a volume-analysis field's value (a bar's or profile level's accumulated item).</summary>
public interface IVolumeAnalysisItem
{
    double GetValue(VolumeAnalysisField field);
}
