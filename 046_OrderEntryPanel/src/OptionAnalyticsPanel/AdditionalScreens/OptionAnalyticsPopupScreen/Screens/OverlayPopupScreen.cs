/*
 * Manages the overlay settings section of the option analytics popup, which is built from HTML
 * templates inside the browser control. Populate inserts an enable checkbox, a separator and a
 * scrollable list holding one radio button per localized chart type, with each control starting
 * from the renderer's current overlay state. User changes flow back through the two handlers into
 * the AnalyticsRenderer. PrepareAndClear undoes Populate by clearing the HTML, detaching handlers
 * and disposing the controllers, so the two calls are meant to alternate.
 */
using OptionAnalyticsPanel.Business;
using OptionAnalyticsPanel.InnerRenderers;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OptionAnalyticsPanel.AdditionalScreens.OptionAnalyticsPopupScreen.Screens
{
    public class OverlayPopupScreen : IOptionAnalyticsPopupScreen
    {
        private const string SEPARATOR_TEMPLATE_NAME = "separator";
        private const string SCROLLABLE_LIST_TEMPLATE_NAME = "scrollableList";
        private const string LABEL_TEMPLATE_NAME = "label_filtering";
        private const string OVERLAY_ENABLE_TEMPLATE_NAME = "overlay_enable";
        private const string RADIO_BUTTON_TEMPLATE_NAME = "radiobutton";

        private const string MAIN_ELEMENT_ID = "overlaySettings";
        private const string LABEL_ID = "label_filtering:overlaySettings";
        private const string SCROLLABLE_LIST_ID = "scrollableList:overlaySettings";
        private const string SEPARATOR_ID = "separator:overlaySettings";

        /// <summary>
        /// Created anew on every Populate; it stays null until the first Populate, which is why
        /// PrepareAndClear checks it.
        /// </summary>
        private CheckBoxViewController enabilityController;
        /// <summary>
        /// One controller per chart type in the order the types are listed. Selection exclusivity
        /// is enforced over this list in code.
        /// </summary>
        private List<RadioButtonViewController> radioButtons;

        private readonly AnalyticsRenderer analyticsRenderer;
        private readonly IHTMLNativeControl browser;

        public OverlayPopupScreen(AnalyticsRenderer renderer, IHTMLNativeControl browser)
        {
            this.analyticsRenderer = renderer;
            this.browser = browser;
            this.radioButtons = new List<RadioButtonViewController>();
        }

        public void Populate()
        {
            // The container is shown first because PrepareAndClear leaves it hidden.
            browser.UpdateHtml(MAIN_ELEMENT_ID, HtmlAction.Visible, "true");

            // The checkbox template is inserted with the template name as its element id, so the
            // controller below binds to that same id.
            browser.InsertTemplate(OVERLAY_ENABLE_TEMPLATE_NAME, OVERLAY_ENABLE_TEMPLATE_NAME, MAIN_ELEMENT_ID);

            enabilityController = new CheckBoxViewController(browser, OVERLAY_ENABLE_TEMPLATE_NAME);
            enabilityController.Initialize();
            enabilityController.Populate();
            // The initial state is assigned before the handler is attached, so this assignment
            // cannot reach EnabilityController_ValueChanged.
            enabilityController.Checked = analyticsRenderer.OverlayEnabled;
            enabilityController.ValueChanged += EnabilityController_ValueChanged;

            browser.InsertTemplate(SEPARATOR_TEMPLATE_NAME, SEPARATOR_ID, MAIN_ELEMENT_ID);

            browser.InsertTemplate(SCROLLABLE_LIST_TEMPLATE_NAME, SCROLLABLE_LIST_ID, MAIN_ELEMENT_ID);
            // The label sits inside the scrollable list, so it appears above the radio buttons
            // appended after it.
            browser.InsertTemplate(LABEL_TEMPLATE_NAME, LABEL_ID, SCROLLABLE_LIST_ID);

            foreach (ComboItem item in OptionAnalyticsUtils.GetLocalizedOptionChartTypes())
            {
                // The element id comes from the localized title, so for a title "Delta" the id is
                // "radiobutton:Delta".
                string radioId = $"{RADIO_BUTTON_TEMPLATE_NAME}:{item.Title}";
                browser.InsertTemplate(RADIO_BUTTON_TEMPLATE_NAME, radioId, SCROLLABLE_LIST_ID);

                // Every radio button gets the same Name, which groups them. Tag keeps the
                // ComboItem so the change handler can recover the chart type. A button starts
                // checked only when its item value, cast to OptionAnalyticsChartType, equals the
                // renderer's OverlayType.
                RadioButtonViewController radioButton = new RadioButtonViewController(browser, radioId)
                {
                    Tag = item,
                    Name = SCROLLABLE_LIST_ID,
                    Label = item.Title,
                    Checked = analyticsRenderer.OverlayType.Equals((OptionAnalyticsChartType)(int)item.Value),
                };

                radioButton.Initialize();
                radioButton.Populate();
                radioButton.ValueChanged += OverlayChartType_ValueChanged;
                radioButtons.Add(radioButton);
            }
        }

        public void Localize()
        {
            // Only the label needs localizing here, because the radio labels already use localized
            // titles from GetLocalizedOptionChartTypes.
            browser.UpdateHtml(LABEL_ID, HtmlAction.Text, loc._("Overlay type:"));
        }

        public void Dispose()
        {
            PrepareAndClear();
        }

        /// <summary>
        /// The radioButtons list is emptied, so a Populate after this starts from a clean list.
        /// </summary>
        public void PrepareAndClear()
        {
            // Clearing the container's text removes every inserted template before the controllers
            // bound to them are disposed.
            browser.UpdateHtml(MAIN_ELEMENT_ID, HtmlAction.Text, string.Empty);

            if (enabilityController != null)
            {
                enabilityController.ValueChanged -= this.EnabilityController_ValueChanged;
                enabilityController.Dispose();
            }

            foreach (var radioButton in radioButtons)
            {
                radioButton.ValueChanged -= OverlayChartType_ValueChanged;
                radioButton.Dispose();
            }

            radioButtons.Clear();

            browser.UpdateHtml(MAIN_ELEMENT_ID, HtmlAction.Visible, "false");
        }

        public void OnAsyncTimer()
        {
        }

        /// <summary>
        /// Unchecking also raises ValueChanged, so only the newly checked button updates the
        /// renderer. The others are then unchecked explicitly rather than relying on the browser's
        /// radio grouping.
        /// </summary>
        private void OverlayChartType_ValueChanged(ViewController viewController)
        {
            RadioButtonViewController radioButton = viewController as RadioButtonViewController;
            if (radioButton == null || radioButton.Checked == false)
                return;

            ComboItem item = viewController.Tag as ComboItem;
            if (item == null)
                return;

            analyticsRenderer.OverlayType = (OptionAnalyticsChartType)(int)item.Value;

            foreach (RadioButtonViewController button in this.radioButtons.Where(i => !i.Equals(radioButton)))
                button.Checked = false;
        }

        private void EnabilityController_ValueChanged(ViewController viewController)
        {
            // The value is read from the field, not the argument. Both refer to the same
            // controller because only that controller subscribes.
            analyticsRenderer.OverlayEnabled = enabilityController.Checked;
        }
    }
}
