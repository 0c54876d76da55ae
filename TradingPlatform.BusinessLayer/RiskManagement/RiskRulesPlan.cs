using TradingPlatform.BusinessLayer.Abstractions.Misc;
using TradingPlatform.BusinessLayer.RiskManagement.Rules;

namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>
/// A named set of risk rules, assigned to accounts by <see cref="RiskRulesAssignment"/>s. With <see cref="BlockSettigs"/>
/// on, the plan's settings lock for <see cref="BlockSettigsPeriod"/> from the moment one of its rules refuses an order:
/// while locked the risk manager refuses to change or remove the plan and its assignments.
/// </summary>
public class RiskRulesPlan : IContainer, ICloneable
{
    public string Id { get; internal set; } = Guid.NewGuid().ToString("N");

    public string Name { get; set; }

    public IList<RiskRule> Rules { get; set; } = new List<RiskRule>();

    public bool BlockSettigs { get; set; }

    public RiskRulesPlanBlockSettigsPeriod BlockSettigsPeriod { get; set; } = RiskRulesPlanBlockSettigsPeriod.Day;

    public int BlockDurationSecond => (int)this.BlockSettigsPeriod;

    /// <summary>When the lock started (default: never).</summary>
    public DateTime StartBlockingTimeUTC { get; internal set; }

    /// <summary>Whether the plan's settings are locked now.</summary>
    public bool IsBlocked => this.StartBlockingTimeUTC != default
        && Core.Instance.TimeUtils.DateTimeUtcNow < this.StartBlockingTimeUTC.AddSeconds(this.BlockDurationSecond);

    /// <summary>The lock started (its start time, UTC).</summary>
    public event Action<DateTime> SettingsBlocked;

    /// <summary>A new plan with one rule of each kind the settings screen edits, all switched off.</summary>
    public static RiskRulesPlan CreateDefault() => new()
    {
        Name = string.Empty,
        Rules = new List<RiskRule>
        {
            new SingleOrderQuantityLimiterRiskRule(RiskRuleType.OrderQuantityLimiter),
            new SingleOrderQuantityLimiterRiskRule(RiskRuleType.SymbolOrderQuantityLimiter),
            new PositionsQuantityLimiterRiskRule(RiskRuleType.PositionQuantityLimiter),
            new PositionsQuantityLimiterRiskRule(RiskRuleType.SymbolPositionQuantityLimiter),
            new PositionsQuantityBySideLimiterRiskRule(RiskRuleType.PositionQuantityBySideLimiter),
            new PositionsQuantityBySideLimiterRiskRule(RiskRuleType.SymbolPositionQuantityBySideLimiter),
            new DayLossRiskRule(),
            new OpenLossRiskRule(),
            new AccountValueRiskRule(),
            new TradingTimeRiskRule(),
            new AutoActionRiskRule(),
            new DataLatencyRiskRule(),
        }
    };

    /// <summary>The rule of that kind, or null.</summary>
    public RiskRule GetRule(RiskRuleType type) => this.Rules.FirstOrDefault(r => r.Type == type);

    /// <summary>Starts the lock where the plan locks its settings and isn't locked yet.</summary>
    internal void StartBlocking(DateTime utcNow)
    {
        if (!this.BlockSettigs || this.IsBlocked)
            return;
        this.StartBlockingTimeUTC = utcNow;
        this.SettingsBlocked?.Invoke(utcNow);
    }

    /// <summary>A copy of the plan (same id, copies of its rules, no listeners).</summary>
    public object Clone()
    {
        var copy = (RiskRulesPlan)this.MemberwiseClone();
        copy.SettingsBlocked = null;
        copy.Rules = this.Rules.Select(r => (RiskRule)r.Clone()).ToList();
        return copy;
    }

    public override string ToString() => this.Name;
}
