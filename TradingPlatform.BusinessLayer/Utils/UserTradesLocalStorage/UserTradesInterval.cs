using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer.Utils.UserTradesLocalStorage;

/// <summary>The user's trades of a time range, as saved to or loaded from a local storage.</summary>
public class UserTradesInterval
{
    public Interval<DateTime> Interval { get; set; }
    public List<MessageTrade> Trades { get; set; }
}
