using TradingPlatform.BusinessLayer;

namespace LocalCopyTradingPanel.Misc;

/// <summary>
/// One entry of a copy-trading bot's log: the core's log entry (time, level, text) plus the connection it concerns and,
/// for a failed order, the request that failed (the logs table opens it in an order entry).
/// </summary>
public class LocalCopyTradingLoggerEvent : LoggerEvent
{
    public string ConnectionName { get; set; }
    public PlaceOrderRequestParameters OrderRequestParameters { get; set; }
}
