/*
 * Edits the threshold of a profit-and-loss rule through a numeric field bound to the ":quantity"
 * element, with three decimals and a floor of zero. For day loss, open loss and single open loss
 * rules, the field shows the negated stored value, and each edit stores the negated field value.
 * Every other PNL rule shows and stores the value unchanged. Both the checkbox and SetEnable
 * control whether the field is enabled.
 */
using TradingPlatform.BusinessLayer.RiskManagement;
using TradingPlatform.BusinessLayer.RiskManagement.Rules;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace RiskManagementPanel.RiskRuleSettingsScreen.ViewControllers
{
    internal class PNLRiskRuleViewController : WithActionRiskRuleViewController
    {
        private readonly PNLRiskRule rule;
        private readonly NumericViewController pnlViewController;

        public PNLRiskRuleViewController(IHtmlBindable bindedObject, RiskRule riskRule, string templateName, string parentId = null) 
            : base(bindedObject, riskRule, "DayPNLlimit", parentId)
        {
            // Precondition: riskRule must be a PNLRiskRule. Otherwise rule is null, and OnPopulate
            // throws when it reads rule.Value.
            rule = riskRule as PNLRiskRule;
            pnlViewController = new NumericViewController(BindedObject, ElementId + ":quantity");
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            pnlViewController.Initialize();
            pnlViewController.Minimum = 0;
            pnlViewController.Increment = 0.001m;
            pnlViewController.DecimalPlaces = 3;

            pnlViewController.ValueChanged += PnlViewController_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            pnlViewController.Populate();
            // Example: a DayLossRiskRule with Value -250.5 shows 250.5, while a PNL rule of
            // another subtype with 100 shows 100.
            if (rule is DayLossRiskRule || rule is OpenLossRiskRule || rule is SingleOpenLossRiskRule)
                pnlViewController.Value = (decimal)rule.Value * -1;
            else
                pnlViewController.Value = (decimal)rule.Value;
        }

        internal override void SetEnable(bool enable)
        {
            base.SetEnable(enable);

            pnlViewController.Enabled = enable;
        }

        public override void Dispose()
        {
            base.Dispose();

            if (pnlViewController != null)
            {
                pnlViewController.ValueChanged -= PnlViewController_ValueChanged;
                pnlViewController.Dispose();
            }
        }

        protected override void IsActiveViewController_ValueChanged(ViewController viewController)
        {
            base.IsActiveViewController_ValueChanged(viewController);

            pnlViewController.Enabled = isActiveViewController.Checked;
        }

        private void PnlViewController_ValueChanged(ViewController viewController)
        {
            if (rule is DayLossRiskRule || rule is OpenLossRiskRule || rule is SingleOpenLossRiskRule)
            {
                // This is the inverse of the flip in OnPopulate: entering 250.5 on a loss rule
                // stores -250.5. The list of loss types must match in both places, or values would
                // change sign on each round trip.
                rule.Value = (double)pnlViewController.Value * -1;
                return;
            }

            // For non-loss rules, the double cast from decimal keeps the entered value as is.
            rule.Value = (double)pnlViewController.Value;
        }


    }
}
