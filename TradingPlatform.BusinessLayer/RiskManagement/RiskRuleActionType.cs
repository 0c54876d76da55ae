using System.ComponentModel;

namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>What a breached rule does.</summary>
public enum RiskRuleActionType
{
    /// <summary>New orders of the covered accounts are refused while the rule stays breached.</summary>
    [Description("Refuse new orders")] RefuseOrders,
}
