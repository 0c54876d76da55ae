using TradingPlatform.BusinessLayer.Licence;

namespace TradingPlatform.BusinessLayer;

public sealed partial class RulesManager
{
    /// <summary>
    /// Whether the licence grants the rule for this symbol: the licence holds the rule, for every symbol (no value) or
    /// for the symbols its value lists. The licence stand-in grants no rule, so this refuses.
    /// </summary>
    public bool IsAllowedBySymbol(Symbol symbol, string licenceRule)
    {
        LicenceItem item = Core.Instance.Licences.GetLicenceRuleItem(licenceRule);
        if (item == null || symbol == null)
            return false;
        if (string.IsNullOrEmpty(item.Value))
            return true;
        return item.Value.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
            .Any(s => string.Equals(s, symbol.Name, StringComparison.OrdinalIgnoreCase) || string.Equals(s, symbol.Id, StringComparison.OrdinalIgnoreCase));
    }
}
