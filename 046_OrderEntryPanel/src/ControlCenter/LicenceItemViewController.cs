/*
 * Shows one licence as a list item in the page: UpdateByItem writes its name, its due text, the
 * days left and a circular progress indicator whose percent and colour classes are swapped on each
 * call. The previous percent and colour classes are kept in fields so each update can remove
 * exactly what the last one added. A click on the item toggles an "active" class unless the
 * licence counts as lifetime. The inner button opens an add-to-basket page for this licence key in
 * the system's default handler. Initialize must run before Populate or Dispose, because it creates
 * that button.
 */
namespace ControlCenter
{
    using System;
    using System.Diagnostics;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Licence;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal sealed class LicenceItemViewController : TemplateViewController
    {
        #region Fields

        /// <summary>
        /// Mirrors whether the item's element carries the "active" class, so the setter can skip
        /// updates that would change nothing.
        /// </summary>
        private bool active = false;
        /// <summary>
        /// True when the licence spans more than ten calendar years; set by UpdateByItem and read
        /// by the click handler.
        /// </summary>
        private bool isLiftimeLicence = false;

        private string licenceKey;

        #region Html element

        private readonly string nameElementId;
        private readonly string dueElementId;

        private readonly string timeIndicatorElementId;
        private readonly string timeIndicatorProgressCircleElementId;
        private readonly string timeIndicatorValueElementId;

        #endregion

        /// <summary>
        /// Class names added by the last update; the constructor seeds them with "p95" and the
        /// colour for 95 ("high"), so the first update removes those just like any later value.
        /// </summary>
        private string previousPercentCSSClass;
        private string previousPercentColorCSSClass;

        #region UI Component

        private ButtonViewController buttonViewController;

        #endregion

        #endregion Fields

        #region Properties

        public bool Active
        {
            get
            {
                return this.active;
            }
            set
            {
                // Returning early keeps repeated assignments from sending duplicate add or remove
                // class calls to the page.
                if(this.active == value)
                    return;

                this.active = value;

                this.BindedObject.UpdateHtml(this.ElementId, this.active ? HtmlAction.AddClass : HtmlAction.RemoveClass, "active");
            }
        }

        protected override string MainElementId => this.ElementId;

        #endregion Properties

        #region Constructors

        public LicenceItemViewController(IHtmlBindable bindedObject)
            : base(bindedObject, "extension_item")
        {
            this.nameElementId = this.ElementId + ":name";
            this.dueElementId = this.ElementId + ":due";

            this.timeIndicatorElementId = this.ElementId + ":rest_time_indicator";
            this.timeIndicatorProgressCircleElementId = this.ElementId + ":rest_time_indicator:progress_circle";
            this.timeIndicatorValueElementId = this.ElementId + ":rest_time_indicator:value";

            // Seeding these values makes the first UpdateByItem take the same remove-then-add path
            // as every later call.
            this.previousPercentCSSClass = "p95";
            this.previousPercentColorCSSClass = GetCircleColor(95);
        }

        /// <summary>
        /// Expects OnInitialize to have created the button. After the base cleanup the item's outer
        /// HTML is replaced with an empty string, which removes the item's markup from the page.
        /// </summary>
        public override void Dispose()
        {
            this.buttonViewController.Click -= this.ButtonViewController_Click;
            this.buttonViewController.Dispose();

            base.Dispose();
            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.OuterHtml, string.Empty);
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// Meant to be called again with fresh data (the screen calls it on each timer tick), so
        /// every step replaces rather than appends.
        /// </summary>
        internal void UpdateByItem(LicenceItem licenceItem)
        {
            this.licenceKey = licenceItem.LicenceKey;
            // Only the year parts are compared: a licence from one year to a year eleven later
            // counts as lifetime, while one ending exactly ten years later does not.
            this.isLiftimeLicence = (licenceItem.EndDate.Year - licenceItem.StartDate.Year) > 10;

            this.BindedObject.UpdateHtml(this.nameElementId, HtmlAction.Text, CoreLicenceKeys.GetRuleDescription(licenceItem.LicenceKey));
            this.BindedObject.UpdateHtml(this.dueElementId, HtmlAction.Text, this.isLiftimeLicence ? "Lifetime" : "Till " + licenceItem.EndDate.ToShortDateString());
            // Rounds partial days up: 2.1 days remaining shows as 3, and "N0" formats the number
            // with no decimals and with group separators.
            var days = Math.Ceiling((licenceItem.EndDate - Core.Instance.TimeUtils.DateTimeUtcNow).TotalDays);
            this.BindedObject.UpdateHtml(this.timeIndicatorValueElementId, HtmlAction.Text, this.isLiftimeLicence ? "ꝏ" : days.ToString("N0"));

            var totalDays = (licenceItem.EndDate - licenceItem.StartDate).TotalDays;
            // Remaining share of the whole term in whole percent. Example: a 365-day licence with
            // 73 days left gives 73/365 = 0.20, so 20, which yields "p20" and the colour "low".
            var percent = (int)(Math.Round(days / totalDays, 2) * 100);

            if(!string.IsNullOrEmpty(this.previousPercentCSSClass))
            {
                this.BindedObject.UpdateHtml(this.timeIndicatorProgressCircleElementId, HtmlAction.RemoveClass, this.previousPercentCSSClass);
                // "over50" is always removed together with the old percent class, because it is
                // added again below only when the new percent is above 50.
                this.BindedObject.UpdateHtml(this.timeIndicatorProgressCircleElementId, HtmlAction.RemoveClass, "over50");
            }
            this.previousPercentCSSClass = $"p{percent}";
            this.BindedObject.UpdateHtml(this.timeIndicatorProgressCircleElementId, HtmlAction.AddClass, this.previousPercentCSSClass);
            if(percent > 50)
                this.BindedObject.UpdateHtml(this.timeIndicatorProgressCircleElementId, HtmlAction.AddClass, "over50");

            // The colour class sits on the outer indicator element, not on the progress circle, so
            // it is removed and added there.
            if(!string.IsNullOrEmpty(this.previousPercentColorCSSClass))
                this.BindedObject.UpdateHtml(this.timeIndicatorElementId, HtmlAction.RemoveClass, this.previousPercentColorCSSClass);
            this.previousPercentColorCSSClass = GetCircleColor(percent);
            this.BindedObject.UpdateHtml(this.timeIndicatorElementId, HtmlAction.AddClass, this.previousPercentColorCSSClass);
        }

        #region Overrides

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.buttonViewController = new(this.BindedObject, this.ElementId + ":add_licence");
            this.buttonViewController.Initialize();
            this.buttonViewController.Click += this.ButtonViewController_Click;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.buttonViewController.Populate();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            this.BindedObject.AddEventHandler(this.ElementId, "onclick", this.OnClick, true, "value");
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            this.BindedObject.RemoveEventHandler(this.ElementId, "onclick", this.OnClick);
        }

        #endregion

        /// <summary>
        /// A lifetime licence is always set inactive instead of toggled, so it can never become
        /// active through a click.
        /// </summary>
        private void OnClick(object sender, object args)
        {
            if(this.isLiftimeLicence)
                this.Active = false;
            else
                this.Active = !this.Active;
        }

        private void ButtonViewController_Click(object sender, EventArgs e)
        {
            // UseShellExecute lets the operating system open the URL with its registered handler.
            // The query gives the licence key followed by "|Month1" as the RuleId.
            var psi = new ProcessStartInfo
            {
                FileName = Application.Instance.BrandingInformation.AccountDashboardUrl + "/AddToBasket" + "?RuleId=" + this.licenceKey + "|Month1",
                UseShellExecute = true
            };
            Process.Start(psi);
        }

        #region Service

        /// <summary>
        /// Maps a percent to a colour class: above 70 is "high", 41 to 70 is "medium", and 40 or
        /// less (including negatives) is "low". For example, 70 gives "medium".
        /// </summary>
        private static string GetCircleColor(int percent)
        {
            if(percent > 70)
                return "high";

            if(percent > 40)
                return "medium";

            return "low";
        }

        #endregion

        #endregion
    }
}
