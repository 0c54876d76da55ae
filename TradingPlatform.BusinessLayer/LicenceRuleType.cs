namespace TradingPlatform.BusinessLayer;

/// <summary>Names of licence rules that parts look up with <see cref="Licence.LicencesManager.GetLicenceRuleItem"/> (each rule's key is its name).</summary>
public static class LicenceRuleType
{
    public const string Heiken_Ashi = nameof(Heiken_Ashi);
    public const string Heiken_Ashi_Free = nameof(Heiken_Ashi_Free);
    public const string Heiken_Ashi_Pro = nameof(Heiken_Ashi_Pro);
    public const string Heiken_Ashi_Free_Pro = nameof(Heiken_Ashi_Free_Pro);
}
