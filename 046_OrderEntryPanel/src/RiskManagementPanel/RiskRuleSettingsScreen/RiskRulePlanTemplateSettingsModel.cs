/*
 * Carries the values the settings view model is populated with: the plan, the UTC time blocking
 * starts, the names of existing plans, and a modify flag. The names and the flag are fixed at
 * construction, while Plan is set afterwards, usually by an object initializer.
 */
namespace RiskManagementPanel.RiskRuleSettingsScreen
{
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer.RiskManagement;

    public class RiskRulePlanTemplateSettingsModel
    {
        public RiskRulesPlan Plan { get; set;}

        public System.DateTime StartBlockingTimeUTC { get; set; }

        public List<string> ReservedPlansNames { get; private set; }

        public bool CanModify { get; private set; }

        public RiskRulePlanTemplateSettingsModel(List<string> reservedPlansNames, System.DateTime startBlockingTimeUTC, bool canModify)
        {
            ReservedPlansNames = reservedPlansNames;
            StartBlockingTimeUTC = startBlockingTimeUTC;
            CanModify = canModify;
        }
    }
}
