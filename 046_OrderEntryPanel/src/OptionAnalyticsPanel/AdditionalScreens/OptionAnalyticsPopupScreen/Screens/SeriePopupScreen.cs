/*
 * Builds the series and strike filter section of the option analytics popup from HTML templates.
 * Populate adds a strike count drop-down and one checkbox per option series, each reflecting the
 * current state of the IOptionAnalyticsData object. Every checkbox is a
 * TextFilterItemViewController bound to a TableStringFilterMenuItem kept in seriesMenu. When any
 * checkbox toggles, the whole selected series list is rebuilt from seriesMenu and written back.
 * PrepareAndClear undoes Populate and must run before Populate is repeated, otherwise items and
 * controllers would accumulate.
 */
using OptionAnalyticsPanel.Business;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OptionAnalyticsPanel.AdditionalScreens.OptionAnalyticsPopupScreen.Screens
{
    public class SeriePopupScreen : IOptionAnalyticsPopupScreen
    {
        private const string MAIN_ELEMENT_ID = "chainSettings";
        private const string SCROLLABLE_LIST_ID = "scrollableList";
        private const string SEPARATOR_ID = "separator";
        private const string STRIKE_SELECTOR_ID = "strike_select";

        /// <summary>
        /// Both the source of initial values and the target of every user change in this screen.
        /// </summary>
        private readonly IOptionAnalyticsData deskRenderer;

        private readonly List<TextFilterItemViewController> serieControllers;

        private readonly IHTMLNativeControl browser;

        /// <summary>
        /// Holds the menu items that back the checkboxes. The checked-changed handler reads
        /// selection state from here, not from the controllers.
        /// </summary>
        private readonly TableStringFilterMenu seriesMenu;

        private DropDownViewController strikeController;


        public SeriePopupScreen(IOptionAnalyticsData parameter, IHTMLNativeControl browser)
        {
            this.deskRenderer = parameter;
            this.browser = browser;

            this.serieControllers = new List<TextFilterItemViewController>();
            this.seriesMenu = new TableStringFilterMenu() { Items = new List<TableStringFilterMenuItem>() };
        }

        public void Populate()
        {
            this.browser.UpdateHtml(MAIN_ELEMENT_ID, HtmlAction.Visible, "true");

            // The templates in this screen are inserted with a null parent, unlike the overlay
            // screen, which nests them under its main element.
            this.browser.InsertTemplate(STRIKE_SELECTOR_ID, STRIKE_SELECTOR_ID, null);

            this.strikeController = new DropDownViewController(this.browser, STRIKE_SELECTOR_ID);
            this.strikeController.Initialize();
            this.strikeController.Populate();

            this.strikeController.Items = OptionAnalyticsUtils.GetLocalizedStrikeFilters();
            // The current count is applied before the handler is attached, so this assignment
            // cannot reach StrikeController_ValueChanged.
            this.strikeController.SetValue(deskRenderer.StrikesCount);
            this.strikeController.ValueChanged += this.StrikeController_ValueChanged;

            this.browser.InsertTemplate(SEPARATOR_ID, SEPARATOR_ID, null);

            this.browser.InsertTemplate(SCROLLABLE_LIST_ID, SCROLLABLE_LIST_ID, null);


            // With no series, only the strike selector, the separator and an empty list are shown.
            if (this.deskRenderer.Series != null)
            {
                foreach (var serie in this.deskRenderer.Series)
                {
                    // Days to expiration are computed only for future expirations. A past or
                    // current expiration shows as 0 rather than a negative count.
                    var daysToExpiration = serie.ExpirationDate > Core.Instance.TimeUtils.DateTimeUtcNow
                        ? OptionMath.CalculateDaysToExpire(serie.ExpirationDate)
                        : 0;

                    // The displayed key appends the day count, so a series named "MAR24" with 12
                    // days left reads "MAR24 (12)". Tag keeps the OptionSerie so the selection can
                    // be rebuilt later.
                    TableStringFilterMenuItem item = new TableStringFilterMenuItem()
                    {
                        Key = serie.VisualName + $" ({daysToExpiration})",
                        Tag = serie,
                        IsChecked = deskRenderer.SelectedSeries.Contains(serie),
                    };
                    this.seriesMenu.Items.Add(item);

                    TextFilterItemViewController controller = new TextFilterItemViewController(this.browser, item,
                        SCROLLABLE_LIST_ID);
                    // Here the handler is attached before Initialize and Populate, unlike the
                    // strike drop-down.
                    controller.CheckedChanged += this.OptionSerie_CheckedChanged;
                    controller.Initialize();
                    controller.Populate();
                    this.serieControllers.Add(controller);
                }
            }
        }

        public void Dispose()
        {
            PrepareAndClear();
        }

        public void PrepareAndClear()
        {
            // seriesMenu and serieControllers are emptied, so repopulating starts from a clean list.
            this.browser.UpdateHtml(MAIN_ELEMENT_ID, HtmlAction.Text, string.Empty);

            if (strikeController != null)
            {
                strikeController.ValueChanged -= this.StrikeController_ValueChanged;
                strikeController.Dispose();
            }

            foreach (var controller in this.serieControllers)
            {
                controller.CheckedChanged -= this.OptionSerie_CheckedChanged;
                controller.Dispose();
            }

            this.serieControllers.Clear();
            // Both collections are cleared together, because the selection is rebuilt from
            // seriesMenu and must match the controllers shown.
            this.seriesMenu.Items.Clear();

            this.browser.UpdateHtml(MAIN_ELEMENT_ID, HtmlAction.Visible, "false");
        }

        public void Localize()
        {
        }

        public void OnAsyncTimer()
        {
        }

        private void StrikeController_ValueChanged(ViewController viewController)
        {
            // The selected item's Value is cast straight to int, so strike filter items are
            // expected to carry integer values.
            this.deskRenderer.StrikesCount = (int) this.strikeController.SelectedItem.Value;
        }

        /// <summary>
        /// The argument is ignored. The full selection is recomputed from every checked item whose
        /// Tag is an OptionSerie, so the result is the same whichever checkbox changed.
        /// </summary>
        private void OptionSerie_CheckedChanged(TableStringFilterMenuItem obj)
        {
            this.deskRenderer.SelectedSeries =
                this.seriesMenu.Items.Where(i => i.IsChecked && i.Tag is OptionSerie)
                    .Select(i => i.Tag as OptionSerie).ToList();
        }
    }


    /// <summary>
    /// A checkbox row bound to one TableStringFilterMenuItem. It renders the item's key as its
    /// label and keeps the item's IsChecked and Visible in step with the HTML. Its child elements
    /// are addressed as the controller's ElementId followed by ":input" or ":label".
    /// </summary>
    internal class TextFilterItemViewController : TemplateViewController
    {
        private const string RADIO_INPUT = "input";
        private const string RADIO_INPUT_LABEL = "label";

        public TextFilterItemViewController(IHtmlBindable bindedObject, TableStringFilterMenuItem item,
            string parentId = null)
            : base(bindedObject, "checkbox", parentId)
        {
            Item = item;
            // The subscription is made in the constructor, so visibility changes are tracked even
            // before Populate.
            Item.VisibleChanged += this.Item_VisibleChanged;
        }

        public event Action<TableStringFilterMenuItem> CheckedChanged;

        private TableStringFilterMenuItem Item { get; set; }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            // Pointing the label's "for" at the input makes a click on the label toggle the
            // checkbox as well.
            this.BindedObject.UpdateHtml($"{this.ElementId}:{RADIO_INPUT_LABEL}", HtmlAction.For, $"{this.ElementId}:{RADIO_INPUT}");
            this.BindedObject.UpdateHtml($"{this.ElementId}:{RADIO_INPUT_LABEL}", HtmlAction.Text, Item.Key);

            SetChecked(Item.IsChecked);
        }

        /// <summary>
        /// The tooltip is also mirrored onto the label's title, so hovering the text shows it.
        /// </summary>
        public override string Tooltip
        {
            get { return base.Tooltip; }
            set
            {
                base.Tooltip = value;
                this.BindedObject.UpdateHtml($"{this.ElementId}:{RADIO_INPUT_LABEL}", HtmlAction.HtmlTitle, value);
            }
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            this.BindedObject.AddEventHandler($"{this.ElementId}:{RADIO_INPUT}", "onchange", OnCheckedChanged, true, "value");
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            this.BindedObject.RemoveEventHandler($"{this.ElementId}:{RADIO_INPUT}", "onchange",
                OnCheckedChanged);
        }

        /// <summary>
        /// The state is flipped from the item's own flag rather than read from the event's value.
        /// This relies on every onchange being a real toggle, and the HTML is re-synced right
        /// after.
        /// </summary>
        private void OnCheckedChanged(string elementId, object args)
        {
            Item.IsChecked = !Item.IsChecked;
            SetChecked(Item.IsChecked);
            CheckedChanged?.Invoke(Item);
        }

        private void SetChecked(bool isChecked)
        {
            this.BindedObject.UpdateHtml($"{this.ElementId}:{RADIO_INPUT}", HtmlAction.Checked, isChecked.ToString());
        }

        /// <summary>
        /// Visibility is switched on the whole row element, so the label and input hide together.
        /// </summary>
        private void Item_VisibleChanged()
        {
            this.BindedObject.UpdateHtml(
                this.ElementId,
                Item.Visible ? HtmlAction.Show : HtmlAction.Hide,
                "none");
        }
    }
}
