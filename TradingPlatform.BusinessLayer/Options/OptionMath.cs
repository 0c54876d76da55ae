namespace TradingPlatform.BusinessLayer.Options;

/// <summary>Option date arithmetic the option panels show.</summary>
public static class OptionMath
{
    /// <summary>Whole days left until the expiration (a part day counts as one; 0 once it has passed).</summary>
    public static int CalculateDaysToExpire(DateTime expirationDate)
    {
        double days = (expirationDate - Core.Instance.TimeUtils.DateTimeUtcNow).TotalDays;
        return days > 0 ? (int)Math.Ceiling(days) : 0;
    }
}
