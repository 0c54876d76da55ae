namespace TradingPlatform.BusinessLayer.LocalOrders;

/// <summary>The rules of a local order: what the user may change (allowed unless set otherwise).</summary>
public class LocalOrderRules
{
    private readonly Dictionary<string, bool> rules = new();

    public void SetRule(string name, bool allowed)
    {
        lock (this.rules)
            this.rules[name] = allowed;
    }

    public bool IsAllowed(string name)
    {
        lock (this.rules)
            return !this.rules.TryGetValue(name, out bool allowed) || allowed;
    }
}
