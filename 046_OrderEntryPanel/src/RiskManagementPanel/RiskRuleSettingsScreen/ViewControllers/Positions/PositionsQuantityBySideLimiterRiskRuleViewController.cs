/*
 * Adds a side drop-down and a quantity box to the base risk-rule view and keeps them in step with
 * a PositionsQuantityBySideLimiterRiskRule. OnInitialize wires up the child controls, OnPopulate
 * copies the rule's Side and MaxQuantity into them, and the ValueChanged handlers write each edit
 * straight back to the rule. Both children are enabled only while the base's active checkbox is
 * checked; OnPopulate, SetEnable and the active-toggle override each keep that in force. Dispose
 * unhooks and releases the children after the base has been disposed.
 */
namespace RiskManagementPanel.RiskRuleSettingsScreen.ViewControllers.Positions
{
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.RiskManagement;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal class PositionsQuantityBySideLimiterRiskRuleViewController : RiskRuleViewController
    {
        private readonly PositionsQuantityBySideLimiterRiskRule rule;
        private readonly DropDownViewController sideViewController;
        private readonly NumericViewController quantityViewController;

        public PositionsQuantityBySideLimiterRiskRuleViewController(IHtmlBindable bindedObject, RiskRule riskRule, string parentId = null)
            : base(bindedObject, riskRule, "PositionQuantityLimitBySide", parentId)
        {
            // The as cast yields null for any other rule type, so riskRule must be this subclass
            // or OnPopulate and the handlers fail on the null rule.
            this.rule = riskRule as PositionsQuantityBySideLimiterRiskRule;
            // Child ids extend this controller's ElementId with ':side' and ':quantity', tying
            // each child to an element inside this view's template.
            this.sideViewController = new DropDownViewController(this.BindedObject, this.ElementId + ":side");
            this.quantityViewController = new NumericViewController(this.BindedObject, this.ElementId + ":quantity");
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.sideViewController.Initialize();
            this.sideViewController.ValueChanged += this.SideViewController_ValueChanged;
            this.quantityViewController.Initialize();
            // Quantities step by 0.001 from a floor of 0.001 with three decimals, so the smallest
            // value is 0.001 and the next is 0.002.
            this.quantityViewController.Minimum = 0.001M;
            this.quantityViewController.Increment = 0.001M;
            this.quantityViewController.DecimalPlaces = 3;
            this.quantityViewController.ValueChanged += this.QuantityViewController_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.sideViewController.Populate();
            // Items are set before SelectedItem. The selection is a new ComboItem with the same
            // name and int value as the matching entry, e.g. Side.Sell's text with (int)Side.Sell.
            this.sideViewController.Items = this.CreateSidesItems();
            this.sideViewController.SelectedItem = new ComboItem(this.rule.Side.ToString(), (int)this.rule.Side);
            this.sideViewController.Enabled = this.isActiveViewController.Checked;
            this.quantityViewController.Populate();
            // MaxQuantity is a double while the box works in decimal, so the value is cast here
            // and cast back in QuantityViewController_ValueChanged.
            this.quantityViewController.Value = (decimal)this.rule.MaxQuantity;
            this.quantityViewController.Enabled = this.isActiveViewController.Checked;
        }

        internal override void SetEnable(bool enable)
        {
            base.SetEnable(enable);
            this.sideViewController.Enabled = enable;
            this.quantityViewController.Enabled = enable;
        }

        protected override void IsActiveViewController_ValueChanged(ViewController viewController)
        {
            base.IsActiveViewController_ValueChanged(viewController);
            this.quantityViewController.Enabled = isActiveViewController.Checked;
            this.sideViewController.Enabled = this.isActiveViewController.Checked;
        }

        private void SideViewController_ValueChanged(ViewController viewController)
        {
            // Value holds the boxed int given to the ComboItem, so it is unboxed to int before the
            // cast to Side.
            this.rule.Side = (Side)(int)this.sideViewController.SelectedItem.Value;
        }

        private void QuantityViewController_ValueChanged(ViewController viewController)
        {
            this.rule.MaxQuantity = (double)this.quantityViewController.Value;
        }

        public override void Dispose()
        {
            base.Dispose();

            if (this.sideViewController != null)
            {
                // Unhooking before disposal stops late value changes from writing into the rule.
                this.sideViewController.ValueChanged -= SideViewController_ValueChanged;
                this.sideViewController.Dispose();
            }
            if (this.quantityViewController != null)
            {
                this.quantityViewController.ValueChanged -= QuantityViewController_ValueChanged;
                this.quantityViewController.Dispose();
            }
        }

        private List<ComboItem> CreateSidesItems()
        {
            return new List<ComboItem>()
            {
                new ComboItem(Side.Buy.ToString(), (int)Side.Buy),
                new ComboItem(Side.Sell.ToString(), (int)Side.Sell),
            };
        }
    }
}
