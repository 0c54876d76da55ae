namespace TradingPlatform.BusinessLayer.Licence;

/// <summary>The texts that describe licence rules. The licence server's descriptions are not in the repository, so a
/// rule is described by its key (itself a marker, see <see cref="LicenceTypeRule"/>).</summary>
public static class CoreLicenceKeys
{
    public static string GetRuleDescription(string licenceKey) => licenceKey;
}
