/*
 * Edits the trigger time of an auto action rule with a time-only picker bound to the ":time"
 * element. The rule stores a UTC time of day. Populate adds that time to today's UTC date and
 * converts the result to the user's selected time zone for display. Each picker change converts
 * back to UTC and keeps only the time of day. The picker follows both SetEnable and the active
 * checkbox.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.RiskManagement;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;

namespace RiskManagementPanel.RiskRuleSettingsScreen.ViewControllers
{
    internal class AutoActionRiskRuleViewController : WithActionRiskRuleViewController
    {
        private readonly AutoActionRiskRule rule;
        private readonly DateTimeViewController timeController;

        public AutoActionRiskRuleViewController(IHtmlBindable bindedObject, RiskRule riskRule, string parentId = null)
            : base(bindedObject, riskRule, "autoAction", parentId)
        {
            rule = riskRule as AutoActionRiskRule;

            timeController = new DateTimeViewController(bindedObject, ElementId + ":time")
            {
                Format = DatePickerFormat.Time
            };

            // Unlike the field handlers in the sibling controllers, this one is attached in the
            // constructor rather than in OnInitialize; Dispose removes it.
            timeController.ValueChanged += TimeController_ValueChanged;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            timeController.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            timeController.Populate();

            // Today's UTC date turns the stored time of day into a full timestamp that the
            // time-zone conversion can work on. Example: an ActionUTCTime of 14:30 with a selected
            // zone at UTC+2 shows 16:30.
            timeController.SelectedDate = ConvertToSelectedTimeZone(Core.Instance.TimeUtils.DateTimeUtcNow.Date + rule.ActionUTCTime);

            timeController.Enabled = isActiveViewController.Checked;
        }

        internal override void SetEnable(bool enable)
        {
            base.SetEnable(enable);

            timeController.Enabled = enable;
        }

        protected override void IsActiveViewController_ValueChanged(ViewController viewController)
        {
            base.IsActiveViewController_ValueChanged(viewController);

            timeController.Enabled = isActiveViewController.Checked;
        }


        private void TimeController_ValueChanged(ViewController viewController)
        {
            // Requires the picker to hold a value, since SelectedDate is read through Value. Only
            // TimeOfDay is kept, so a conversion that crosses midnight drops the date: 01:00 at
            // UTC+2 is stored as 23:00.
            rule.ActionUTCTime = ConvertToUTC(timeController.SelectedDate.Value).TimeOfDay;
        }

        private DateTime ConvertToSelectedTimeZone(DateTime dateTime)
        {
            return Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(dateTime);
        }

        private DateTime ConvertToUTC(DateTime dateTime)
        {
            return Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(dateTime);
        }

        /// <summary>
        /// The handler is removed and the picker disposed before the base controller is disposed.
        /// </summary>
        public override void Dispose()
        {
            timeController.ValueChanged -= TimeController_ValueChanged;
            timeController.Dispose();

            base.Dispose();
        }
    }
}
