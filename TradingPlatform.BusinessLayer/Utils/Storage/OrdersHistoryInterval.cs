using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer.Utils.Storage;

/// <summary>The orders history of a time range, as saved to or loaded from a local storage.</summary>
public class OrdersHistoryInterval
{
    public Interval<DateTime> Interval { get; set; }
    public List<MessageOrderHistory> OrdersHistory { get; set; }
}
