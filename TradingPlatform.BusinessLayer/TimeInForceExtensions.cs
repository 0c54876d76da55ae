namespace TradingPlatform.BusinessLayer;

public static class TimeInForceExtensions
{
    /// <summary>A time in force as order confirmations show it: its name, with the expiration for good-till-date.</summary>
    public static string Format(this TimeInForce timeInForce, DateTime expirationTime)
        => timeInForce == TimeInForce.GTD
            ? $"GTD {expirationTime.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture)}"
            : timeInForce switch
            {
                // the enum holds other names for these values too, and ToString may give any of them
                TimeInForce.Day => nameof(TimeInForce.Day),
                TimeInForce.GTC => nameof(TimeInForce.GTC),
                TimeInForce.IOC => nameof(TimeInForce.IOC),
                TimeInForce.FOK => nameof(TimeInForce.FOK),
                _ => timeInForce.ToString()
            };
}
