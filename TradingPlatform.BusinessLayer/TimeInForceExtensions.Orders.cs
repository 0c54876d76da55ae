namespace TradingPlatform.BusinessLayer;

public static class TimeInForceOrdersExtensions
{
    /// <summary>A time in force as the orders panel's confirmations show it (no expiration date).</summary>
    public static string Format(this TimeInForce timeInForce) => timeInForce.Format(default(DateTime));
}
