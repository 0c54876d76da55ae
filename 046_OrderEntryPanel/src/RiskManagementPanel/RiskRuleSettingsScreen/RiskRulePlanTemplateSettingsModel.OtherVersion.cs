/*
 * Plain data holder that Populate in the plan settings view model reads: the plan, its blocking
 * start time, the set of names already taken, and whether editing is allowed.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.RiskManagement;

namespace RiskManagementPanel.RiskRuleSettingsScreen
{
    public class RiskRulePlanTemplateSettingsModel
    {
        public RiskRulesPlan Plan { get; set; }
        public DateTime StartBlockingTimeUTC { get; set; }
        public HashSet<string> ReservedPlansNames { get; set; }
        public bool CanModify { get; set; }
    }
}
