/*
 * Provides a reusable block with an active checkbox and a period drop-down, whose state lives in
 * the IsActive and PeriodValue properties. The owner sets those properties before OnPopulate
 * copies them into the controls. Later user edits write back to the properties and then raise
 * IsActiveChanged or PeriodChanged so the owner can react. The period list is enabled only while
 * the checkbox is checked, except when SetEnable overrides both.
 */
namespace RiskManagementPanel.RiskRuleSettingsScreen.ViewControllers
{
    using System;
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.RiskManagement;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal class SettingsBlockPeriodViewController : TemplateViewController
    {
        private readonly CheckBoxViewController isActiveViewController;
        private readonly DropDownViewController periodViewController;

        public bool IsActive { get; set; }

        public RiskRulesPlanBlockSettigsPeriod PeriodValue { get; set; }

        /// <summary>
        /// These are plain delegate fields rather than events, so an owner may assign or combine
        /// handlers; null means nobody is notified.
        /// </summary>
        public Action IsActiveChanged;

        public Action PeriodChanged;

        public SettingsBlockPeriodViewController(IHtmlBindable bindedObject, string templateName, string parentId = null) : base(bindedObject, templateName, parentId)
        {
            // Child ids append ':active' and ':period' to this block's ElementId, matching
            // elements in the chosen template.
            this.isActiveViewController = new CheckBoxViewController(this.BindedObject, this.ElementId + ":active");
            this.periodViewController = new DropDownViewController(this.BindedObject, this.ElementId + ":period");
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.isActiveViewController.Initialize();
            this.isActiveViewController.ValueChanged += this.IsActiveViewController_ValueChanged;

            this.periodViewController.Initialize();
            this.periodViewController.ValueChanged += this.PeriodViewController_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.isActiveViewController.Populate();
            this.isActiveViewController.Checked = this.IsActive;

            this.periodViewController.Populate();
            this.periodViewController.Items = this.CreateSidesItems();
            // The selection reuses PeriodValue's description and the enum value boxed as
            // IComparable, mirroring how the listed items are built. It is set after Items.
            this.periodViewController.SelectedItem = new ComboItem(this.PeriodValue.GetDescription(), (IComparable)this.PeriodValue);
            this.periodViewController.Enabled = this.isActiveViewController.Checked;
        }

        public void SetEnable(bool enable)
        {
            // Applies enable to both controls directly, regardless of the checkbox state.
            this.isActiveViewController.Enabled = enable;
            this.periodViewController.Enabled = enable;
        }

        private void IsActiveViewController_ValueChanged(ViewController viewController)
        {
            // IsActive is updated before IsActiveChanged fires, so a handler that reads it sees
            // the new state.
            this.IsActive = this.isActiveViewController.Checked;
            this.periodViewController.Enabled = this.isActiveViewController.Checked;
            this.IsActiveChanged?.Invoke();
        }

        private void PeriodViewController_ValueChanged(ViewController viewController)
        {
            // Items store boxed enum values, so unboxing to int relies on the enum's underlying
            // type being int before the cast restores RiskRulesPlanBlockSettigsPeriod. PeriodValue
            // is set before PeriodChanged fires.
            this.PeriodValue = (RiskRulesPlanBlockSettigsPeriod)(int)this.periodViewController.SelectedItem.Value;
            this.PeriodChanged?.Invoke();
        }

        public override void Dispose()
        {
            base.Dispose();

            if (this.isActiveViewController != null)
            {
                this.isActiveViewController.ValueChanged -= this.IsActiveViewController_ValueChanged;
            }

            if (this.periodViewController != null)
            {
                this.periodViewController.ValueChanged -= this.PeriodViewController_ValueChanged;
                this.periodViewController.Dispose();
            }
        }

        /// <summary>
        /// Lists the eight periods in a fixed order, each labelled by GetDescription and carrying
        /// the enum value itself.
        /// </summary>
        private List<ComboItem> CreateSidesItems()
        {
            return new List<ComboItem>()
            {
                new ComboItem(RiskRulesPlanBlockSettigsPeriod.TwoMhours.GetDescription(), RiskRulesPlanBlockSettigsPeriod.TwoMhours),
                new ComboItem(RiskRulesPlanBlockSettigsPeriod.Day.GetDescription(), RiskRulesPlanBlockSettigsPeriod.Day),
                new ComboItem(RiskRulesPlanBlockSettigsPeriod.Week.GetDescription(), RiskRulesPlanBlockSettigsPeriod.Week),
                new ComboItem(RiskRulesPlanBlockSettigsPeriod.Month.GetDescription(), RiskRulesPlanBlockSettigsPeriod.Month),
                new ComboItem(RiskRulesPlanBlockSettigsPeriod.Quarter.GetDescription(), RiskRulesPlanBlockSettigsPeriod.Quarter),
                new ComboItem(RiskRulesPlanBlockSettigsPeriod.Semiannual.GetDescription(), RiskRulesPlanBlockSettigsPeriod.Semiannual),
                new ComboItem(RiskRulesPlanBlockSettigsPeriod.Year.GetDescription(), RiskRulesPlanBlockSettigsPeriod.Year),
                new ComboItem(RiskRulesPlanBlockSettigsPeriod.once.GetDescription(), RiskRulesPlanBlockSettigsPeriod.once),
            };
        }

    }
}
