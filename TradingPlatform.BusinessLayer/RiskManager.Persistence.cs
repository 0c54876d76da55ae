using System.Globalization;
using System.Reflection;
using TradingPlatform.BusinessLayer.RiskManagement;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The risk plans and assignments as the host saves them (<see cref="Settings"/>, 037's risk-manager file): a group per
/// plan (its id, name, lock settings and start, a group per rule with its values as invariant text) and a group per
/// assignment. Each change rewrites the settings; settings set by the host are read back on the next use, so a plan's
/// settings lock survives a restart.
/// </summary>
public sealed partial class RiskManager
{
    private const string PLAN_GROUP = "RiskRulesPlan";
    private const string ASSIGNMENT_GROUP = "RiskRulesAssignment";
    private List<SettingItem> parsedFrom;

    /// <summary>Reads the plans and assignments from settings the host set since the last read (under the lock).</summary>
    private void EnsureLoaded()
    {
        if (ReferenceEquals(this.plans, this.parsedFrom))
            return;
        this.riskRulesPlans.Clear();
        this.riskRulesAssignments.Clear();
        foreach (var group in this.plans.OfType<SettingItemGroup>())
        {
            if (group.Value is not IList<SettingItem> items)
                continue;
            if (group.Name == PLAN_GROUP && ReadPlan(items) is { } plan && this.riskRulesPlans.All(p => p.Id != plan.Id))
                this.riskRulesPlans.Add(plan);
            else if (group.Name == ASSIGNMENT_GROUP && ReadAssignment(items) is { } assignment)
                this.riskRulesAssignments.Add(assignment);
        }
        this.parsedFrom = this.plans;
    }

    /// <summary>Writes the plans and assignments as settings (under the lock).</summary>
    private void Store()
    {
        var items = new List<SettingItem>();
        foreach (var plan in this.riskRulesPlans)
        {
            var planItems = new List<SettingItem>
            {
                Text("Id", plan.Id), Text("Name", plan.Name), Text("BlockSettigs", plan.BlockSettigs),
                Text("BlockSettigsPeriod", plan.BlockSettigsPeriod), Text("StartBlockingTimeUTC", plan.StartBlockingTimeUTC.Ticks),
            };
            foreach (var rule in plan.Rules)
                planItems.Add(new SettingItemGroup("Rule", RuleProperties(rule).Select(p => Text(p.Name, p.GetValue(rule))).Append(Text("Type", rule.Type)).ToList()));
            items.Add(new SettingItemGroup(PLAN_GROUP, planItems));
        }
        foreach (var a in this.riskRulesAssignments)
            items.Add(new SettingItemGroup(ASSIGNMENT_GROUP, new List<SettingItem>
            {
                Text("UniqueId", a.UniqueId), Text("ContainerId", a.ContainerId), Text("ConnectionId", a.ConnectionId), Text("ExchangeId", a.ExchangeId),
                Text("SymbolId", a.SymbolId), Text("AccountId", a.AccountId), Text("IsActive", a.IsActive),
            }));
        this.plans = items;
        this.parsedFrom = items;
    }

    private static SettingItem Text(string name, object value)
        => new SettingItemString(name, value is TimeSpan span ? span.Ticks.ToString(CultureInfo.InvariantCulture) : Convert.ToString(value, CultureInfo.InvariantCulture));

    private static IEnumerable<PropertyInfo> RuleProperties(RiskRule rule)
        => rule.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance).Where(p => p.CanWrite && p.GetSetMethod() != null);

    private static string Get(IList<SettingItem> items, string name) => items.GetItemByName(name)?.Value as string;

    private static RiskRulesPlan ReadPlan(IList<SettingItem> items)
    {
        string id = Get(items, "Id");
        if (string.IsNullOrEmpty(id))
            return null;
        var plan = RiskRulesPlan.CreateDefault();
        var rules = plan.Rules.ToList();
        plan.Rules = new List<RiskRule>();
        plan.Id = id;
        plan.Name = Get(items, "Name");
        plan.BlockSettigs = Get(items, "BlockSettigs") == bool.TrueString;
        if (Enum.TryParse(Get(items, "BlockSettigsPeriod"), out RiskRulesPlanBlockSettigsPeriod period))
            plan.BlockSettigsPeriod = period;
        if (long.TryParse(Get(items, "StartBlockingTimeUTC"), NumberStyles.Integer, CultureInfo.InvariantCulture, out long ticks) && ticks > 0)
            plan.StartBlockingTimeUTC = new DateTime(ticks, DateTimeKind.Utc);
        foreach (var ruleItems in items.OfType<SettingItemGroup>().Where(g => g.Name == "Rule").Select(g => g.Value as IList<SettingItem>).Where(l => l != null))
        {
            if (!Enum.TryParse(Get(ruleItems, "Type"), out RiskRuleType type) || rules.FirstOrDefault(r => r.Type == type) is not { } rule)
                continue;
            foreach (var property in RuleProperties(rule))
                if (Get(ruleItems, property.Name) is { } text && Parse(text, property.PropertyType) is { } value)
                    property.SetValue(rule, value);
            plan.Rules.Add(rule);
        }
        return plan;
    }

    private static object Parse(string text, Type type)
    {
        var c = CultureInfo.InvariantCulture;
        if (type == typeof(bool)) return bool.TryParse(text, out bool b) ? b : null;
        if (type == typeof(int)) return int.TryParse(text, NumberStyles.Integer, c, out int i) ? i : null;
        if (type == typeof(double) || type == typeof(object)) return double.TryParse(text, NumberStyles.Float, c, out double d) ? d : null;
        if (type == typeof(TimeSpan)) return long.TryParse(text, NumberStyles.Integer, c, out long t) ? new TimeSpan(t) : null;
        if (type.IsEnum) return Enum.TryParse(type, text, out object e) ? e : null;
        return null;
    }

    private static RiskRulesAssignment ReadAssignment(IList<SettingItem> items)
    {
        string Or(string name) => string.IsNullOrEmpty(Get(items, name)) ? null : Get(items, name);
        string id = Or("UniqueId");
        if (id == null)
            return null;
        return new RiskRulesAssignment(Or("ContainerId"), Or("ConnectionId"), Or("ExchangeId"), Or("SymbolId"), Or("AccountId"))
        {
            UniqueId = id,
            IsActive = Get(items, "IsActive") != bool.FalseString,
        };
    }
}
