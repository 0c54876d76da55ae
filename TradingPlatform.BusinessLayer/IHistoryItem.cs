namespace TradingPlatform.BusinessLayer;

/// <summary>One item of a history: its time span (in DateTime ticks, UTC) and its values by PriceType.</summary>
public interface IHistoryItem
{
    long TicksLeft { get; set; }
    long TicksRight { get; set; }
    DateTime TimeLeft { get; }
    DateTime TimeRight { get; }
    double this[PriceType priceType] { get; }

    /// <summary>The item's volume analysis, where one was calculated for it.</summary>
    VolumeAnalysisData VolumeAnalysisData => null;
}
