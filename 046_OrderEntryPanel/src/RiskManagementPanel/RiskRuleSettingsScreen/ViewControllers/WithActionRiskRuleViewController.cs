/*
 * Adds an action drop-down to the base risk-rule view for a WithActionRiskRule, offering the
 * rule's AvailableActionTypes and editing its ActionType. OnPopulate fills and selects the list,
 * and the ValueChanged handler writes the chosen action back. The list's enabled state follows the
 * base's active checkbox. The caller chooses the template name.
 */
namespace RiskManagementPanel.RiskRuleSettingsScreen.ViewControllers
{
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.RiskManagement;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal class WithActionRiskRuleViewController : RiskRuleViewController
    {
        private readonly WithActionRiskRule rule;
        private readonly DropDownViewController actionViewController;

        public WithActionRiskRuleViewController(IHtmlBindable bindedObject, RiskRule riskRule, string templateName, string parentId = null) : base(bindedObject, riskRule, templateName, parentId)
        {
            // Null unless riskRule is a WithActionRiskRule; otherwise populating fails.
            this.rule = riskRule as WithActionRiskRule;
            this.actionViewController = new DropDownViewController(this.BindedObject, this.ElementId + ":action");
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.actionViewController.Initialize();
            this.actionViewController.ValueChanged += this.ActionViewController_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.actionViewController.Populate();
            this.actionViewController.Items = this.CreateTytesItems();
            // Set after Items, with the same description and int value as the matching item that
            // CreateTytesItems produced.
            this.actionViewController.SelectedItem = new ComboItem(this.rule.ActionType.GetDescription(), (int)this.rule.ActionType);
            this.actionViewController.Enabled = this.isActiveViewController.Checked;
        }

        internal override void SetEnable(bool enable)
        {
            base.SetEnable(enable);
            this.actionViewController.Enabled = enable;
        }

        protected override void IsActiveViewController_ValueChanged(ViewController viewController)
        {
            base.IsActiveViewController_ValueChanged(viewController);
            this.actionViewController.Enabled = this.isActiveViewController.Checked;
        }

        private void ActionViewController_ValueChanged(ViewController viewController)
        {
            // Item values are boxed ints from CreateTytesItems, unboxed before the cast back to
            // RiskRuleActionType.
            this.rule.ActionType = (RiskRuleActionType)(int)this.actionViewController.SelectedItem.Value;
        }

        public override void Dispose()
        {
            base.Dispose();

            if (this.actionViewController != null)
            {
                this.actionViewController.ValueChanged -= this.ActionViewController_ValueChanged;
                this.actionViewController.Dispose();
            }
        }

        private List<ComboItem> CreateTytesItems()
        {
            // Creates one item per available action type, in the order the rule returns them; an
            // empty collection gives an empty list.
            return this.rule.AvailableActionTypes.Select(t => new ComboItem(t.GetDescription(), (int)t)).ToList();
        }
        
    }
}
