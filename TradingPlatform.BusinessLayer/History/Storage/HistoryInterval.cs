using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer.History.Storage;

/// <summary>The history items of one description over a time range, as saved to or loaded from a local storage.</summary>
public class HistoryInterval
{
    public HistoryDescription Description { get; set; }
    public Interval<DateTime> Interval { get; set; }
    public List<IHistoryItem> History { get; set; }
}
