/*
 * Drives one item of a grouped list of chart objects through an HTML binding. The constructor
 * stores the parent group id and the chart. OnInitialize inserts the item's template into the
 * group's children container and hides the search and active buttons when they are not allowed.
 * SubscribeEvents wires the button clicks. Remove, search and active clicks raise events for the
 * owner, while the settings click opens settings chosen by the type of Tag. Property setters push
 * text, tooltips, color and active state to the element, and Dispose removes the element.
 */
using System;
using System.Drawing;
using System.Text;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;

namespace ObjectManagerPlugin
{
    internal class ItemViewController : ViewController
    {
        /// <summary>
        /// Name of the template inserted once per item in OnInitialize.
        /// </summary>
        private const string EXTENDED_GROUP_TEMPLATE_NAME = "extendedgroup";
        private const string CHILDS = "childs";
        private const string SEARCH_BUTTON = "searchButton";
        private const string ACTIVE_BUTTON = "activeButton";
        private const string SETTINGS_BUTTON = "settingsButton";
        private const string REMOVE_BUTTON = "removeButton";
        private const string ICON = "icon";
        private const string INVISIBLE = "invisible";
        private const string WINDOW = "window";
        private const string RGBA = "rgba";
        private const string HIDDEN_CLASS = "hidden";

        /// <summary>
        /// Cached values let the setters skip HTML updates when the value is unchanged.
        /// </summary>
        private string text;
        private string settingToolTip;
        private string removeToolTip;
        private string searchToolTip;
        private string windowText;
        private Color color;
        private bool isActive;
        /// <summary>
        /// Element id of the parent group; the item is inserted into "{groupId}:childs".
        /// </summary>
        private readonly string groupId;
        private readonly Chart chart;

        /// <summary>
        /// The item only raises this event; the owner decides whether to remove it and dispose it.
        /// </summary>
        internal event Action<ItemViewController>? RemoveRequested;

        internal event Action<ItemViewController>? OnActiveStateChanged;

        internal event Action<object>? OnSearch;

        /// <summary>
        /// Writes into the base LabelId element, and only when the text changes.
        /// </summary>
        internal string Text
        {
            set
            {
                if (text == value) { return; }
                text = value;
                BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, text);
            }
            get => text;
        }

        /// <summary>
        /// Each tooltip setter updates the attribute of its button element "{ElementId}:{button}",
        /// and only on change.
        /// </summary>
        internal string SetttingTooltip
        {
            set
            {
                if (value == settingToolTip)
                {
                    return;
                }
                settingToolTip = value;
                BindedObject.UpdateHtml($"{ElementId}:{SETTINGS_BUTTON}", HtmlAction.UpdateAttribute, settingToolTip);
            }
            get => settingToolTip;
        }

        internal string RemoveTooltip
        {
            set
            {
                if (value == removeToolTip) { return; }
                removeToolTip = value;
                BindedObject.UpdateHtml($"{ElementId}:{REMOVE_BUTTON}", HtmlAction.UpdateAttribute, removeToolTip);
            }
            get => removeToolTip;
        }

        internal string SearchTooltip
        {
            set
            {
                if (value == searchToolTip) { return; }
                searchToolTip = value;
                BindedObject.UpdateHtml($"{ElementId}:{SEARCH_BUTTON}", HtmlAction.UpdateAttribute, searchToolTip);
            }
            get => searchToolTip;
        }

        internal string WindowText
        {
            set
            {
                if (value == windowText) { return; }
                windowText = value;
                BindedObject.UpdateHtml($"{ElementId}:{WINDOW}", HtmlAction.SetInnerHtml, windowText);
            }
            get => windowText;
        }

        /// <summary>
        /// Color.Empty hides the dot on every call, even when unchanged. If it also differs from
        /// the stored color, the background is still set to rgba(0,0,0,0).
        /// </summary>
        internal Color Color
        {
            set
            {
                if (value == System.Drawing.Color.Empty)
                {
                    BindedObject.UpdateHtml($"{ElementId}:dot", HtmlAction.SetVisibility, "false");
                }
                if (value == color) { return; }
                color = value;
                BindedObject.UpdateHtml($"{ElementId}:dot", HtmlAction.SetBackgroundColor, ToRGBA(color));
            }
            get => color;
        }

        /// <summary>
        /// No change check here, so every set pushes both updates. Active shows the icon and
        /// removes the hidden class from the item; inactive does the opposite.
        /// </summary>
        internal bool IsActive
        {
            set
            {
                isActive = value;
                BindedObject.UpdateHtml(
                        $"{ElementId}:{ACTIVE_BUTTON}:{ICON}",
                        HtmlAction.SetClass,
                        value ? "visible" : INVISIBLE
                );
                BindedObject.UpdateHtml(
                    ElementId,
                    value ? HtmlAction.RemoveClass : HtmlAction.AddClass,
                    HIDDEN_CLASS
                );
            }
            get => isActive;
        }

        /// <summary>
        /// Init-only, so it must be given in the object initializer before OnInitialize and
        /// SubscribeEvents read it. Subscribe and unsubscribe test the same flag, so handlers are
        /// added and removed in pairs.
        /// </summary>
        internal bool AllowSearch { get; init; }

        internal bool AllowChangeActiveState { get; init; }

        public ItemViewController(IHtmlBindable bindedObject, string elementId, string groupId, Chart chart)
            : base(bindedObject, elementId)
        {
            this.groupId = groupId;
            this.chart = chart;
            // Visibility handled by the base class targets the item's own element.
            VisibilityElementId = ElementId;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            // Inserted at the end of the group's children, so items appear in creation order.
            BindedObject.InsertTemplate(EXTENDED_GROUP_TEMPLATE_NAME, ElementId, $"{groupId}:{CHILDS}", HtmlInsertPosition.BeforeEnd);
            if (!AllowSearch)
            {
                BindedObject.UpdateHtml($"{ElementId}:{SEARCH_BUTTON}", HtmlAction.SetVisibility, "false");
            }
            if (!AllowChangeActiveState)
            {
                BindedObject.UpdateHtml($"{ElementId}:{ACTIVE_BUTTON}", HtmlAction.SetVisibility, "false");
            }
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            if (AllowSearch)
            {
                BindedObject.AddEventHandler($"{ElementId}:{SEARCH_BUTTON}", "onclick", OnSearchButtonClick, true, "value");
            }
            if (AllowChangeActiveState)
            {
                BindedObject.AddEventHandler($"{ElementId}:{ACTIVE_BUTTON}", "onclick", OnActiveButtonClick, true, "value");
            }
            // The settings and remove buttons are always wired, unlike search and active.
            BindedObject.AddEventHandler($"{ElementId}:{SETTINGS_BUTTON}", "onclick", OnSettingsButtonClick, true, "value");
            BindedObject.AddEventHandler($"{ElementId}:{REMOVE_BUTTON}", "onclick", OnDeleteButtonClick, true, "value");
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            if (AllowSearch)
            {
                BindedObject.RemoveEventHandler($"{ElementId}:{SEARCH_BUTTON}", "onclick", OnSearchButtonClick);
            }
            if (AllowChangeActiveState)
            {
                BindedObject.RemoveEventHandler($"{ElementId}:{ACTIVE_BUTTON}", "onclick", OnActiveButtonClick);
            }
            BindedObject.RemoveEventHandler($"{ElementId}:{SETTINGS_BUTTON}", "onclick", OnSettingsButtonClick);
            BindedObject.RemoveEventHandler($"{ElementId}:{REMOVE_BUTTON}", "onclick", OnDeleteButtonClick);
        }

        public override void Dispose()
        {
            // The element is removed from the page before base disposal.
            BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveElement, string.Empty);
            base.Dispose();
        }

        private void OnSettingsButtonClick(object sender, object args)
        {
            // Tag is tested in this order: an overlay opens the AddOverlayScreen plugin with
            // IsSettings set, an indicator renderer runs the indicator settings command, and
            // anything else is passed as a ToolView, which is null when Tag is not one.
            if (Tag is ChartOverlay)
            {
                var selected = new PluginParameters("PARAMETER", Tag)
                    .Add("IsSettings", true);

                Application.Instance.SendCommand(
                    new ApplicationCommandOpenPlugin
                    {
                        Name = "AddOverlayScreen",
                        Parameters = selected,
                    }
                );
                return;
            }

            if (Tag is ChartIndicatorRenderer indicator)
            {
                chart.CommandProcessor.ExecuteCommand(new ShowIndicatorSettingsChartCommand(indicator));
                return;
            }

            chart.CommandProcessor.ExecuteCommand(new ShowSelectedDrawingSettingsChartCommand(chart, Tag as ToolView));
        }

        private void OnDeleteButtonClick(object sender, object args)
        {
            RemoveRequested?.Invoke(this);
        }

        private void OnSearchButtonClick(object sender, object args)
        {
            // Passes Tag, not the item, so listeners get the chart object itself.
            OnSearch?.Invoke(Tag);
        }

        private void OnActiveButtonClick(object sender, object args)
        {
            OnActiveStateChanged?.Invoke(this);
        }

        /// <summary>
        /// Builds a CSS rgba string with alpha scaled to 0–1. For example, A=128 and red gives
        /// "rgba(255,0,0,0.50196…)", and A=255 gives 1. The invariant culture keeps '.' as the
        /// decimal separator in any locale.
        /// </summary>
        private static string ToRGBA(Color color) => new StringBuilder()
            .Append(RGBA)
            .Append('(')
            .Append(color.R)
            .Append(',')
            .Append(color.G)
            .Append(',')
            .Append(color.B)
            .Append(',')
            .Append((color.A / 255m).ToString(System.Globalization.CultureInfo.InvariantCulture))
            .Append(')')
            .ToString();
    }
}
