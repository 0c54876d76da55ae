/*
 * Edits the maximum data latency of a rule, in milliseconds, through one whole-number field bound
 * to the ":maxValue" element. It derives directly from RiskRuleViewController, so its only control
 * beyond the base active checkbox is this field. Each edit is written back to the rule
 * immediately. The field is enabled while the rule is active, or as SetEnable sets it.
 */
using TradingPlatform.BusinessLayer.RiskManagement;
using TradingPlatform.BusinessLayer.RiskManagement.Rules;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace RiskManagementPanel.RiskRuleSettingsScreen.ViewControllers
{
    internal class DataLatencyRiskRuleViewController : RiskRuleViewController
    {
        private readonly DataLatencyRiskRule rule;
        private readonly NumericViewController quantityViewController;


        public DataLatencyRiskRuleViewController(IHtmlBindable bindedObject, RiskRule riskRule, string parentId = null) 
            : base(bindedObject, riskRule, "DataLatencyLimit", parentId)
        {
            // Precondition: riskRule must be a DataLatencyRiskRule. Otherwise rule is null, and
            // both populating and editing throw.
            rule = riskRule as DataLatencyRiskRule;
            quantityViewController = new NumericViewController(BindedObject, ElementId + ":maxValue");
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            quantityViewController.Initialize();
            // A minimum of 1, a step of 1 and no decimals keep the latency a positive whole
            // number, which matches the int cast in the handler.
            quantityViewController.Minimum = 1;
            quantityViewController.Increment = 1;
            quantityViewController.DecimalPlaces = 0;

            quantityViewController.ValueChanged += QuantityViewController_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            quantityViewController.Populate();
            quantityViewController.Value = rule.MaxDataLatencyMS;

            // Set after Value, so the field opens disabled when the rule is inactive.
            quantityViewController.Enabled = isActiveViewController.Checked;
        }

        internal override void SetEnable(bool enable)
        {
            base.SetEnable(enable);

            quantityViewController.Enabled = enable;
        }

        public override void Dispose()
        {
            base.Dispose();

            if (quantityViewController != null)
            {
                quantityViewController.ValueChanged -= QuantityViewController_ValueChanged;
                quantityViewController.Dispose();
            }
        }

        protected override void IsActiveViewController_ValueChanged(ViewController viewController)
        {
            base.IsActiveViewController_ValueChanged(viewController);

            quantityViewController.Enabled = isActiveViewController.Checked;
        }

        private void QuantityViewController_ValueChanged(ViewController viewController)
        {
            // The decimal-to-int cast truncates any fraction; for example, 250.7 becomes 250.
            rule.MaxDataLatencyMS = (int)quantityViewController.Value;
        }


    }
}
