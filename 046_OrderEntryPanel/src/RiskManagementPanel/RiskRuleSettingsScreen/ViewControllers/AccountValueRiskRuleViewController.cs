/*
 * Edits an account value rule. On top of what the base controller provides, it adds one numeric
 * field, bound to the element suffixed ":accountValue", that shows and writes rule.Value. The
 * field's step and precision are chosen from the runtime type of the rule's value, and every edit
 * is cast back to that same type. The field is enabled or disabled by both SetEnable and the
 * active checkbox.
 */
using System;
using TradingPlatform.BusinessLayer.RiskManagement;
using TradingPlatform.BusinessLayer.RiskManagement.Rules;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace RiskManagementPanel.RiskRuleSettingsScreen.ViewControllers
{
    internal class AccountValueRiskRuleViewController : WithActionRiskRuleViewController
    {
        private readonly AccountValueRiskRule rule;
        private readonly NumericViewController valueViewController;


        public AccountValueRiskRuleViewController(IHtmlBindable bindedObject, RiskRule riskRule, string templateName, string parentId = null) 
            : base(bindedObject, riskRule, "AccountValueLimit", parentId)
        {
            // Precondition: riskRule must be an AccountValueRiskRule. Otherwise the as-cast leaves
            // rule null, and OnInitialize throws when it reads rule.Value.
            rule = riskRule as AccountValueRiskRule;
            valueViewController = new NumericViewController(BindedObject, ElementId + ":accountValue");
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            valueViewController.Initialize();

            // An int value gets whole-number steps. A double value gets steps of 0.001 shown to
            // three places. Both are floored at zero, and any other type keeps the field's
            // defaults.
            if (rule.Value.GetType() == typeof(int))
            {
                valueViewController.Minimum = 0;
                valueViewController.Increment = 1;
            }
            else if (rule.Value.GetType() == typeof(double))
            {
                valueViewController.Minimum = 0;
                valueViewController.Increment = 0.001m;
                valueViewController.DecimalPlaces = 3;
            }

            valueViewController.ValueChanged += ValueViewController_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            valueViewController.Populate();
            // Convert.ToDecimal accepts both a boxed int and a boxed double, so one line covers
            // both branches above.
            valueViewController.Value = Convert.ToDecimal(rule.Value);
        }

        internal override void SetEnable(bool enable)
        {
            base.SetEnable(enable);

            valueViewController.Enabled = enable;
        }

        protected override void IsActiveViewController_ValueChanged(ViewController viewController)
        {
            base.IsActiveViewController_ValueChanged(viewController);

            // The field follows the checkbox, so the value of an inactive rule cannot be edited.
            valueViewController.Enabled = isActiveViewController.Checked;
        }

        /// <summary>
        /// The control's decimal is cast back to the value's existing type, so an int rule stays
        /// int. The cast truncates, so 7.9 would be stored as 7. A value of any other type is left
        /// untouched.
        /// </summary>
        private void ValueViewController_ValueChanged(ViewController viewController)
        {
            if (rule.Value.GetType() == typeof(int))
            {
                rule.Value = (int)valueViewController.Value;
                return;
            }
            else if (rule.Value.GetType() == typeof(double))
            {
                rule.Value = (double)valueViewController.Value;
                return;
            };
        }

        public override void Dispose()
        {
            base.Dispose();

            // The base is disposed first. The handler is then removed before the field itself is
            // disposed.
            if (valueViewController != null)
            {
                valueViewController.ValueChanged -= ValueViewController_ValueChanged;
                valueViewController.Dispose();
            }
        }


    }
}
