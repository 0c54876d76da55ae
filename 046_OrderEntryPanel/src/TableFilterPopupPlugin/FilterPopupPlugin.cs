/*
 * Shows a popup window that builds the filter controls for one table column from a TableFilterMenu
 * passed in as the "PARAMETER" value. Populate empties the template area, adds a header with a
 * cancel button and a label, then adds a body chosen by the menu's type: a checkbox list for
 * strings, a pair of inputs for a number range, or two date pickers plus preset ranges for dates.
 * Each edit writes straight into the active menu and calls its callback, then refreshes which of
 * the cancel button and the label is visible. The menu is kept in a field that every handler
 * reads, so Populate must run before any handler does anything. Losing focus raises "PopupClose".
 */
using System;
using System.Drawing;
using TableFilterPopupPlugin.ViewControllers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;


namespace TableFilterPopupPlugin
{
    public sealed class FilterPopupPlugin : Plugin
    {
        /// <summary>
        /// The search field appears only when there are strictly more than this many items: 10
        /// items give no search box, 11 give one.
        /// </summary>
        private const int SHOW_SEARCH_WHEN_MORE_THAN = 10;

        private const string FILTER_MANAGER = "filter_manager";
        private const string SEPARATOR = "separator";
        private const string DATETIME_TEMPLATE = "datetime";
        private const string CANCEL_FILTER = "cancel_filtering";
        private const string LABEL = "label_filtering";

        /// <summary>
        /// Show and Hide updates take this as their content argument.
        /// </summary>
        private const string NONE = "none";
        /// <summary>
        /// Set only by Populate and read by every handler, which checks its subtype first because
        /// the same popup may be repopulated with a different kind of menu.
        /// </summary>
        private TableFilterMenu activeMenu;

        public override Size DefaultSize
        {
            get { return new Size(300, 400); }
        }

        public static new PluginInfo GetInfo()
        {
            PluginInfo info = new PluginInfo();
            info.Name = nameof(FilterPopupPlugin);
            info.WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                CachingBehavior = CachingBehavior.ReuseSingleInstance,
                WindowBehavior = NativeWindowBehavior.Closable,
                ResizeMode = NativeResizeMode.NotResizable,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.Manual,
                WindowDefaultSizeType = NativeWindowDefaultSizeType.Manual,
                ShowInTaskbar = false
            };
            // Only "PopupClose" is declared here, and it is the event that
            // Window_DeactivatedNative raises.
            info.SupportedEvents = new[] { "PopupClose" };
            return info;
        }

        public override void Initialize()
        {
            base.Initialize();
            // Subscribed once here, not in Populate, so repopulating the popup never adds a second
            // deactivation handler.
            Window.DeactivatedNative += Window_DeactivatedNative;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // With no args, or a parameter that is not a TableFilterMenu, it returns early and
            // keeps the previous menu and HTML.
            var menu = args?.GetParam("PARAMETER") as TableFilterMenu;
            if (menu == null)
            {
                return;
            }

            activeMenu = menu;
            // Handlers from an earlier Populate are removed before the HTML is rebuilt, and
            // SubscribeHandlers adds them back at the end, so each click is handled once.
            UnsubscribeHandlers();

            // Clears whatever an earlier Populate inserted before the new templates are added in
            // order: cancel button, label, separator, body, and then the optional filter manager.
            Window.Browser.UpdateHtml("template_area", HtmlAction.Set, string.Empty);
            Window.Browser.InsertTemplate(CANCEL_FILTER, CANCEL_FILTER, null, HtmlInsertPosition.Before);
            Window.Browser.InsertTemplate(LABEL, LABEL, null, HtmlInsertPosition.Before);

            Window.Browser.UpdateHtml(LABEL, HtmlAction.Set, string.Format(loc._("Filter {0} to:"), loc._(menu.ColumnName)));
            Window.Browser.UpdateHtml(CANCEL_FILTER + ":text", HtmlAction.Set, loc._("Cancel filtering"));
            InsertSeparator();

            // A menu of any other subtype gets only the header and the optional filter manager.
            switch (menu)
            {
                case TableStringFilterMenu sm:
                    PopulateStringMenu(sm);
                    break;
                case TableNumberFilterMenu nm:
                    PopulateNumberRangeMenu(nm);
                    break;
                case TableDateFilterMenu tdfm:
                    PopulateDateRangeMenu(tdfm);
                    break;
            }

            // The filter manager template is added only when the menu allows it, and
            // SubscribeHandlers checks the same flag before attaching its click handler.
            if (menu.AllowFiltrerManager)
            {
                InsertSeparator();
                Window.Browser.InsertTemplate(FILTER_MANAGER, FILTER_MANAGER, null, HtmlInsertPosition.Before);
            }

            SubscribeHandlers();
            // Runs after the body is built so that exactly one of the cancel button and the label
            // starts out visible.
            CheckCancelFilterVisibility();
        }

        private void Window_DeactivatedNative(INativeWindow obj)
        {
            RizeEvent("PopupClose");
        }

        private void SubscribeHandlers()
        {
            Window.Browser.AddEventHandler(CANCEL_FILTER, "onclick", OnClearFilterClick, true, "value");
            if (activeMenu.AllowFiltrerManager)
                Window.Browser.AddEventHandler(FILTER_MANAGER, "onclick", OnFilterManagerClick, true, "value");
        }

        private void UnsubscribeHandlers()
        {
            Window.Browser.RemoveEventHandler(CANCEL_FILTER, "onclick", OnClearFilterClick);
            Window.Browser.RemoveEventHandler(FILTER_MANAGER, "onclick", OnFilterManagerClick);
        }

        private void OnClearFilterClick(string elementId, object args)
        {
            // The menu's clear callback runs first, so the visibility check and the close that
            // follow both see the cleared state.
            activeMenu?.ClearRequested?.Invoke();
            CheckCancelFilterVisibility();
            Window.Close();
        }
        private void OnFilterManagerClick(string elementId, object args)
        {

        }

        /// <summary>
        /// Both pickers use the same template. Each one's initial date is set before its
        /// ValueChanged handler is attached, so a change event raised by that assignment reaches no
        /// handler here.
        /// </summary>
        private void PopulateDateRangeMenu(TableDateFilterMenu menu)
        {
            var dtStartVC = new DateTimeTemplateViewController(Window.Browser, DATETIME_TEMPLATE);
            dtStartVC.Initialize();
            dtStartVC.Populate();
            dtStartVC.SelectedDate = menu.StartDate;
            dtStartVC.ValueChanged += DateRangeOnStartValueChanged;
            dtStartVC.Text = loc._("From");

            var dtEndVC = new DateTimeTemplateViewController(Window.Browser, DATETIME_TEMPLATE);
            dtEndVC.Initialize();
            dtEndVC.Populate();
            dtEndVC.SelectedDate = menu.EndDate;
            dtEndVC.ValueChanged += DateRangeOnEndValueChanged;
            dtEndVC.Text = loc._("To");

            InsertSeparator();

            // Each preset keeps a start computed when the popup is built.
            // ControllerOnValueSelected sets the end when it is clicked: built at 09:00 and
            // clicked at 09:05, "Week to date" gives a start of 09:00 seven days earlier and an
            // end of 09:05 the next day.
            CreatePredefinedDateController(loc._("Day to date"), DateTime.Now.AddDays(-1));
            CreatePredefinedDateController(loc._("Week to date"), DateTime.Now.AddDays(-7));
            CreatePredefinedDateController(loc._("Month to date"), DateTime.Now.AddMonths(-1));
        }

        private void CreatePredefinedDateController(string text, DateTime from)
        {
            var predefinedDateRangeController = new PredefinedDateRangeViewController(Window.Browser, new SelectItem(text, from), "dateMenuItem");
            predefinedDateRangeController.Initialize();
            predefinedDateRangeController.Populate();
            predefinedDateRangeController.ValueSelected += ControllerOnValueSelected;
        }

        private void ControllerOnValueSelected(SelectItem selectItem)
        {
            if (!(activeMenu is TableDateFilterMenu dateMenu))
            {
                return;
            }

            // If the selected value is not a DateTime, the dates stay as they were, but the
            // callback still runs and the popup still closes.
            if (selectItem.Value is DateTime value)
            {
                dateMenu.StartDate = value;
                dateMenu.EndDate = DateTime.Now.AddDays(1);
            }

            dateMenu.ValueChanged?.Invoke();
            CheckCancelFilterVisibility();
            Window.Close();
        }

        private void PopulateNumberRangeMenu(TableNumberFilterMenu menu)
        {
            // The range inputs start from the menu's current bounds. Unlike the date pickers, the
            // handlers are attached before Initialize.
            var numberRangeController = new NumberRangeFilterItemViewController(Window.Browser, menu.MoreEqualThan, menu.LessThan);
            numberRangeController.StartValueChanged += NumericRangeOnStartValueChanged;
            numberRangeController.EndValueChanged += NumericRangeOnEndValueChanged;
            numberRangeController.Initialize();
            numberRangeController.Populate();
        }

        /// <summary>
        /// A null value means the input was emptied and clears that bound. The popup stays open, so
        /// several edits can be applied in turn.
        /// </summary>
        private void NumericRangeOnStartValueChanged(decimal? i)
        {
            if (!(activeMenu is TableNumberFilterMenu numberMenu))
            {
                return;
            }

            numberMenu.MoreEqualThan = i;
            numberMenu.ValueChanged?.Invoke();
            CheckCancelFilterVisibility();
        }

        private void NumericRangeOnEndValueChanged(decimal? i)
        {
            if (!(activeMenu is TableNumberFilterMenu numberMenu))
            {
                return;
            }

            numberMenu.LessThan = i;
            numberMenu.ValueChanged?.Invoke();
            CheckCancelFilterVisibility();
        }

        /// <summary>
        /// The argument is the inner date picker that the wrapper forwards, which is why it is cast
        /// to DateTimeViewController and not to the wrapper type.
        /// </summary>
        private void DateRangeOnStartValueChanged(ViewController viewController)
        {
            if (!(activeMenu is TableDateFilterMenu dateMenu))
            {
                return;
            }

            if (!(viewController is DateTimeViewController dateTimeViewController))
            {
                return;
            }

            dateMenu.StartDate = dateTimeViewController.SelectedDate;
            dateMenu.ValueChanged?.Invoke();
            CheckCancelFilterVisibility();
        }

        private void DateRangeOnEndValueChanged(ViewController viewController)
        {
            if (!(activeMenu is TableDateFilterMenu dateMenu))
            {
                return;
            }

            if (!(viewController is DateTimeViewController dateTimeViewController))
            {
                return;
            }

            dateMenu.EndDate = dateTimeViewController.SelectedDate;
            dateMenu.ValueChanged?.Invoke();
            CheckCancelFilterVisibility();

        }

        private void PopulateStringMenu(TableStringFilterMenu menu)
        {
            if (menu.Items.Count > SHOW_SEARCH_WHEN_MORE_THAN)
            {
                var searchViewController = new SearchFieldTemplateViewController(Window.Browser, "lookup");
                searchViewController.Initialize();
                searchViewController.Populate();
                // Puts a previously stored search string back into the box when the popup reopens.
                if (!string.IsNullOrEmpty(menu.FilterString))
                    searchViewController.viewController.Text = menu.FilterString;
                searchViewController.ValueChanged += TemplateLookupOnValueChanged;
                Window.Browser.InsertTemplate(SEPARATOR, SEPARATOR, null, HtmlInsertPosition.Before);
            }

            // Every item controller below uses this list as its parent, so the list must be
            // inserted first.
            Window.Browser.InsertTemplate("scrollableList", "scrollableList",null, HtmlInsertPosition.Before);

            foreach (var item in menu.Items)
            {
                var textViewController = new TextFilterItemViewController(Window.Browser, item, "scrollableList");
                textViewController.CheckedChanged += ControllerOnCheckedChanged;
                textViewController.Initialize();
                textViewController.Populate();
                textViewController.Tooltip = item.ToolTipText;
            }
        }

        private void TemplateLookupOnValueChanged(ViewController viewController)
        {
            if (!(viewController is SearchFieldTemplateViewController typedController))
            {
                return;
            }
            if (!(activeMenu is TableStringFilterMenu typeMenu))
            {
                return;
            }

            // The match ignores case by lowering both sides and looks for a substring. Filter "AB"
            // shows a key of "xAbc", and an empty filter shows every item because every string
            // contains "".
            var filter = typedController.viewController.Text.ToLower();

            foreach (var item in typeMenu.Items)
            {
                item.Visible = item.Key.ToLower().Contains(filter);
            }
        }

        private void ControllerOnCheckedChanged(TableStringFilterMenuItem item)
        {
            if (activeMenu is TableStringFilterMenu menu)
            {
                // The checkbox change reaches the menu only for a string menu, but the cancel
                // button visibility is refreshed either way.
                menu.ItemCheckedChanged?.Invoke(item);
            }
            CheckCancelFilterVisibility();
        }

        private void InsertSeparator()
        {
            Window.Browser.InsertTemplate(SEPARATOR, SEPARATOR, null, HtmlInsertPosition.Before);
        }

        private void CheckCancelFilterVisibility()
        {
            if (activeMenu == null)
            {
                return;
            }

            // The cancel button shows only when a filter is applied and the menu allows the
            // button, and the label takes its place in every other case.
            var isFilterApplied = activeMenu.IsFilterApplied && activeMenu.AllowCancelFilteringButton;
            Window.Browser.UpdateHtml(CANCEL_FILTER, isFilterApplied ? HtmlAction.Show : HtmlAction.Hide, NONE);
            Window.Browser.UpdateHtml(LABEL, isFilterApplied ? HtmlAction.Hide : HtmlAction.Show, NONE);
        }
    }
}
