/*
 * String keys for the risk rule settings screen: the plan, editing state, plan fields,
 * block-settings flags and periods, blocking times, and two commands. The values keep the
 * capitalized style shown.
 */
namespace RiskManagementPanel.RiskRuleSettingsScreen;

internal static class RiskManagerBinding
{
    public const string PLAN = "Plan";

    public const string IS_EDITING = "isEditing";
    public const string PLAN_NAME = "PlanName";
    public const string PLAN_NAME_CHANGED = "PlanNameChanged";
    public const string PLAN_RISK_RULES = "PlanRiskRules";
    public const string PLAN_BLOCK_SETTINGS_PERIOD = "PlanBlockSettingsPeriod";
    public const string PLAN_IS_BLOCK_SETTINGS = "PlanIsBlockSettings";
    public const string PLAN_CAN_MODIFY = "PlanCanModify";

    public const string BLOCK_SETTINGS_CHANGED = "BlockSettingsChanged";
    public const string BLOCK_SETTINGS_PERIOD_CHANGED = "BlockSettingsPeriodChanged";

    /// <summary>
    /// Holds PlanStartBlockingSettings, not a time-based wording, and the next value's word order
    /// also differs from its name, so keys typed by hand must copy the values.
    /// </summary>
    public const string PLAN_START_BLOCKING_TIME = "PlanStartBlockingSettings";
    public const string PLAN_BLOCKING_SETTINGS_DURATION = "PlanSettingsBlockingDuration";
    public const string PLAN_SETTINGS_BLOCKED_COMMAND = "PlanSettingsBlockedCommand";
    public const string DELETE_COMMAND = "DeleteCommand";
}
