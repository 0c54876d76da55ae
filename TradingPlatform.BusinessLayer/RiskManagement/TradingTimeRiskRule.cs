namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>Allows orders only inside a daily window of UTC times (one that ends before it starts spans midnight).</summary>
public class TradingTimeRiskRule : RiskRule
{
    public TimeSpan FromUTCTime { get; set; } = TimeSpan.Zero;

    public TimeSpan ToUTCTime { get; set; } = new(23, 59, 59);

    public TradingTimeRiskRule() : base(RiskRuleType.TradingTimeLimiter)
    {
    }

    public override string Check(RiskCheckContext context)
    {
        var time = context.UtcNow.TimeOfDay;
        bool inside = this.FromUTCTime <= this.ToUTCTime
            ? time >= this.FromUTCTime && time <= this.ToUTCTime
            : time >= this.FromUTCTime || time <= this.ToUTCTime;
        return inside ? null : $"Trading is allowed from {this.FromUTCTime:hh\\:mm} to {this.ToUTCTime:hh\\:mm} UTC";
    }
}
