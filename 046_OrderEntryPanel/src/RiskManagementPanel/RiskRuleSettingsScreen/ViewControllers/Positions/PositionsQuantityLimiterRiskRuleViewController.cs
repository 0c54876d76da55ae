/*
 * Binds the base risk-rule view plus one quantity box to a PositionsQuantityLimiterRiskRule's
 * MaxQuantity. OnPopulate pushes the rule's value into the box and the ValueChanged handler writes
 * edits straight back. The box's enabled state tracks the base's active checkbox through
 * OnPopulate, SetEnable and the active-toggle override.
 */
namespace RiskManagementPanel.RiskRuleSettingsScreen.ViewControllers.Positions
{
    using TradingPlatform.BusinessLayer.RiskManagement;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal class PositionsQuantityLimiterRiskRuleViewController : RiskRuleViewController
    {
        private readonly PositionsQuantityLimiterRiskRule rule;
        private readonly NumericViewController quantityViewController;

        public PositionsQuantityLimiterRiskRuleViewController(IHtmlBindable bindedObject, RiskRule riskRule, string parentId = null)
                : base(bindedObject, riskRule, "PositionQuantityLimit", parentId)
        {
            // Null unless riskRule is a PositionsQuantityLimiterRiskRule; populating or editing
            // then fails on the null rule.
            this.rule = riskRule as PositionsQuantityLimiterRiskRule;
            this.quantityViewController = new NumericViewController(this.BindedObject, this.ElementId + ":quantity");
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.quantityViewController.Initialize();
            // Minimum 0.001, step 0.001 and three decimals, so one step up from 2.5 gives 2.501.
            this.quantityViewController.Minimum = 0.001M;
            this.quantityViewController.Increment = 0.001M;
            this.quantityViewController.DecimalPlaces = 3;
            this.quantityViewController.ValueChanged += this.QuantityViewController_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.quantityViewController.Populate();
            // The double MaxQuantity is cast to decimal for the box, and the handler casts it back
            // to double.
            this.quantityViewController.Value = (decimal)this.rule.MaxQuantity;
            this.quantityViewController.Enabled = this.isActiveViewController.Checked;
        }

        internal override void SetEnable(bool enable)
        {
            base.SetEnable(enable);
            this.quantityViewController.Enabled = enable;
        }

        public override void Dispose()
        {
            // The base is disposed first. The box is then unhooked, so later edits no longer reach
            // the rule, and released.
            base.Dispose();

            if (this.quantityViewController != null)
            {
                this.quantityViewController.ValueChanged -= this.QuantityViewController_ValueChanged;
                this.quantityViewController.Dispose();
            }
        }

        protected override void IsActiveViewController_ValueChanged(ViewController viewController)
        {
            base.IsActiveViewController_ValueChanged(viewController);
            this.quantityViewController.Enabled = this.isActiveViewController.Checked;
        }

        private void QuantityViewController_ValueChanged(ViewController viewController)
        {
            this.rule.MaxQuantity = (double)this.quantityViewController.Value;
        }
    }
}
