/*
 * Gives this rule type its settings view entirely through the base RiskRuleViewController, which
 * receives the template name and parent id. It adds no controls or handlers of its own.
 */
namespace RiskManagementPanel.RiskRuleSettingsScreen.ViewControllers.Orders
{
    using TradingPlatform.BusinessLayer.RiskManagement;
    using TradingPlatform.PresentationLayer.Plugins;

    internal class OrdersCountBySideLimiterRiskRuleViewController : RiskRuleViewController
    {
        public OrdersCountBySideLimiterRiskRuleViewController(IHtmlBindable bindedObject, RiskRule riskRule, RiskRuleType[] availableRiskRuleTypes, string templateName, string parentId = null) : base(bindedObject, riskRule, templateName, parentId)
        {
        }
    }
}
