/*
 * Binds a numeric input to the rule's maximum quantity per single order. The control is set up in
 * OnInitialize, filled from the rule in OnPopulate, and each value change is written straight back
 * to the rule. Its enabled state follows the base controller's active checkbox on populate and
 * whenever that checkbox changes, and SetEnable can also override it. Dispose unhooks the handler
 * before disposing the child control.
 */
using TradingPlatform.BusinessLayer.RiskManagement;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace RiskManagementPanel.RiskRuleSettingsScreen.ViewControllers.Orders
{
    /// <summary>
    /// A view controller of <see cref="SingleOrderQuantityLimiterRiskRule"/> risk rule.
    /// </summary>
    internal class OrdersQuantityLimiterRiskRuleViewController : RiskRuleViewController
    {
        private readonly SingleOrderQuantityLimiterRiskRule rule;
        private readonly NumericViewController quantityViewController;

        public OrdersQuantityLimiterRiskRuleViewController(IHtmlBindable bindedObject, RiskRule riskRule, string parentId = null)
            : base(bindedObject, riskRule, "OrdersQuantityLimit", parentId)
        {
            // Precondition: riskRule must be a SingleOrderQuantityLimiterRiskRule, since as yields
            // null for any other type and OnPopulate and the value handler both read this field.
            this.rule = riskRule as SingleOrderQuantityLimiterRiskRule;
            // The child element id is this controller's ElementId with ":quantity" appended, so
            // "abc" becomes "abc:quantity" on the same bound object.
            this.quantityViewController = new NumericViewController(this.BindedObject, this.ElementId + ":quantity");
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.quantityViewController.Initialize();
            // The minimum and the step both equal one unit of the eighth decimal place, which
            // matches DecimalPlaces 8 and keeps zero out of range.
            this.quantityViewController.Minimum = 0.00000001m;
            this.quantityViewController.Increment = 0.00000001m;
            this.quantityViewController.DecimalPlaces = 8;
            this.quantityViewController.ValueChanged += this.QuantityViewController_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.quantityViewController.Populate();
            // MaxQuantity is a double, and this cast to decimal throws OverflowException for NaN
            // or for values outside the decimal range.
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
            // The rule is updated on every change, with no separate commit step in this class; the
            // decimal is converted back to double.
            this.rule.MaxQuantity = (double)this.quantityViewController.Value;
        }
    }
}
