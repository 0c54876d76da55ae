/*
 * Edits a TradingTimeRiskRule's FromUTCTime and ToUTCTime, stored as UTC times of day, through two
 * time pickers shown in the platform's selected time zone. OnPopulate attaches each time to
 * today's UTC date and converts it for display. Each picker change converts the chosen moment back
 * to UTC and keeps only its TimeOfDay. Both pickers follow the base's active checkbox for their
 * enabled state.
 */
namespace RiskManagementPanel.RiskRuleSettingsScreen.ViewControllers
{
    using System;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.RiskManagement;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;

    internal class TradingTimeRiskRuleViewController : RiskRuleViewController
    {
        private readonly TradingTimeRiskRule rule;
        private readonly DateTimeViewController fromController;
        private readonly DateTimeViewController toController;

        public TradingTimeRiskRuleViewController(IHtmlBindable bindedObject, RiskRule riskRule, string parentId = null)
            : base(bindedObject, riskRule, "tradingTime", parentId)
        {
            this.rule = riskRule as TradingTimeRiskRule;
            // Handlers are attached here at construction rather than in OnInitialize, and Dispose
            // detaches them.
            this.fromController = new DateTimeViewController(bindedObject, this.ElementId + ":from") { Format = DatePickerFormat.Time };
            this.fromController.ValueChanged += this.FromController_ValueChanged;
            this.toController = new DateTimeViewController(bindedObject, this.ElementId + ":to") { Format = DatePickerFormat.Time };
            this.toController.ValueChanged += this.ToController_ValueChanged;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.fromController.Initialize();
            this.toController.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.fromController.Populate();
            // Example: a FromUTCTime of 13:30 in a UTC+2 zone shows as today's 15:30, while 23:00
            // UTC shows as 01:00 on the next day.
            this.fromController.SelectedDate = this.ConvertToSelectedTimeZone(Core.Instance.TimeUtils.DateTimeUtcNow.Date.Add(this.rule.FromUTCTime));
            this.fromController.Enabled = this.isActiveViewController.Checked;
            this.toController.Populate();
            this.toController.SelectedDate = this.ConvertToSelectedTimeZone(Core.Instance.TimeUtils.DateTimeUtcNow.Date.Add(this.rule.ToUTCTime));
            this.toController.Enabled = this.isActiveViewController.Checked;
        }

        internal override void SetEnable(bool enable)
        {
            base.SetEnable(enable);
            this.fromController.Enabled = enable;
            this.toController.Enabled = enable;
        }

        protected override void IsActiveViewController_ValueChanged(ViewController viewController)
        {
            base.IsActiveViewController_ValueChanged(viewController);
            this.fromController.Enabled = this.isActiveViewController.Checked;
            this.toController.Enabled = this.isActiveViewController.Checked;
        }

        private void FromController_ValueChanged(ViewController viewController)
        {
            // Only the time of day is kept, so any date shift from conversion drops out: 01:00
            // picked in UTC+2 maps to 23:00 on the previous day and stores 23:00. SelectedDate is
            // nullable, so a date must be set when this runs.
            this.rule.FromUTCTime = this.ConvertToUTC(this.fromController.SelectedDate.Value).TimeOfDay;
        }

        private void ToController_ValueChanged(ViewController viewController)
        {
            this.rule.ToUTCTime = this.ConvertToUTC(this.toController.SelectedDate.Value).TimeOfDay;
        }

        /// <summary>
        /// Both conversions delegate to Core.Instance.TimeUtils, so they follow whichever time zone
        /// the platform has selected at that moment.
        /// </summary>
        private DateTime ConvertToSelectedTimeZone(DateTime dateTime)
        {
            return Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(dateTime);
        }

        private DateTime ConvertToUTC(DateTime dateTime)
        {
            return Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(dateTime);
        }

        public override void Dispose()
        {
            // Children are unhooked and released before base.Dispose runs.
            this.fromController.ValueChanged -= this.FromController_ValueChanged;
            this.toController.ValueChanged -= this.ToController_ValueChanged;
            this.fromController.Dispose();
            this.toController.Dispose();

            base.Dispose();
        }
    }
}
