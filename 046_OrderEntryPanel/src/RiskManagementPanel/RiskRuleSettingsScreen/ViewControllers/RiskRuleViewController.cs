/*
 * Common base for the settings block of one risk rule. It holds the rule and an active checkbox
 * bound to the ":active" element, and labels that checkbox with the rule type's description. On
 * populate it shows Rule.IsActive, and it writes each checkbox change back to the rule. The shown
 * subclasses override SetEnable and the checkbox handler to drive their own fields, calling these
 * base versions first.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.RiskManagement;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace RiskManagementPanel.RiskRuleSettingsScreen.ViewControllers
{
    internal abstract class RiskRuleViewController : TemplateViewController
    {
        protected readonly CheckBoxViewController isActiveViewController;
        public readonly RiskRule Rule;

        public RiskRuleViewController(IHtmlBindable bindedObject, RiskRule riskRule, string templateName, string parentId = null) 
            : base(bindedObject, templateName, parentId)
        {
            this.Rule = riskRule;

            isActiveViewController = new CheckBoxViewController(BindedObject, ElementId + ":active");
        }


        protected override void OnInitialize()
        {
            base.OnInitialize();

            isActiveViewController.Initialize();
            isActiveViewController.ValueChanged += IsActiveViewController_ValueChanged;

            isActiveViewController.Label = Rule.Type.GetDescription();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            isActiveViewController.Populate();
            isActiveViewController.Checked = Rule.IsActive;
        }

        internal virtual void SetEnable(bool enable)
        {
            isActiveViewController.Enabled = enable;
        }

        /// <summary>
        /// Only the checkbox is changed here. Rule.IsActive is written solely by
        /// IsActiveViewController_ValueChanged.
        /// </summary>
        internal void SetActive(bool isActive)
        {
            isActiveViewController.Checked = isActive;
        }

        /// <summary>
        /// Virtual so that subclasses can enable or disable their fields together with the
        /// checkbox. Overrides call this first to keep Rule.IsActive in step.
        /// </summary>
        protected virtual void IsActiveViewController_ValueChanged(ViewController viewController)
        {
            Rule.IsActive = isActiveViewController.Checked;
        }

        public override void Dispose()
        {
            // The handler is detached before the checkbox is disposed, and the base is disposed
            // last.
            if (isActiveViewController != null)
            {
                isActiveViewController.ValueChanged -= IsActiveViewController_ValueChanged;
                isActiveViewController.Dispose();
            }

            base.Dispose();
        }
    }
}
