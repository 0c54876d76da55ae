namespace TradingPlatform.BusinessLayer;

public static class TimeInForceExtensions
{
    /// <summary>A time in force as order confirmations show it: its name, with the expiration for good-till-date.</summary>
    public static string Format(this TimeInForce timeInForce, DateTime expirationTime)
        => timeInForce == TimeInForce.GTD
            ? $"GTD {expirationTime.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture)}"
            : timeInForce.ToString();
}
