namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>The texts the risk screens show for the risk enums (their [Description]).</summary>
public static class RiskManagementEnumExtensions
{
    public static string GetDescription(this RiskRuleType value) => Utils.EnumExtensions.GetDescription(value);
    public static string GetDescription(this RiskRuleActionType value) => Utils.EnumExtensions.GetDescription(value);
    public static string GetDescription(this RiskRulesPlanBlockSettigsPeriod value) => Utils.EnumExtensions.GetDescription(value);
}
