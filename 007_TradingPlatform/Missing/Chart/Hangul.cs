// Absent from the repository: classes under obfuscated (Hangul) names that the chart's centre uses, written from
// their uses (the names are kept as the callers write them).
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;

namespace 너
{
    /// <summary>A clickable zone of the quick order entry panel: its area, hover flag and click action.</summary>
    internal sealed class QuickOrderEntryZone
    {
        /// <summary>The zone's area on the chart.</summary>
        public Rectangle Bounds;

        /// <summary>Whether the mouse is over it.</summary>
        public bool IsHovered;

        /// <summary>What a click on it does.</summary>
        public Action ClickAction;
    }

    /// <summary>Whether the quick order entry panel is being dragged.</summary>
    internal enum QuickOrderEntryDragState
    {
        None,
        Dragging,
    }

    /// <summary>Whether a scale (price or time) is being dragged.</summary>
    internal enum ScaleDragState
    {
        None,
        Dragging,
    }

    /// <summary>Whether the chart's scroller thumb is being dragged.</summary>
    internal enum ScrollerDragState
    {
        None,
        Dragging,
    }

    /// <summary>Extra data a bar's screen item carries (none of the callers reads it yet).</summary>
    internal sealed class 너넀
    {
    }
}

namespace 난
{
    /// <summary>The info window's value helpers: whether a bar index is outside the series, and a series value as the chart shows it.</summary>
    internal static class InfoWindowValues
    {
        /// <summary>True when the index is no bar of the series (the item then shows its empty value).</summary>
        public static bool 낿(int barIndex, ChartCashItemSeries series) => series == null || barIndex < 0 || barIndex >= series.Count;

        /// <summary>A series value as the price scale shows it: percent on a relative scale, else the symbol's price format (a log scale's value taken back to the price).</summary>
        public static string 낿(double value, ChartCashItemSeries series, Symbol symbol, ChartMvcModel model)
        {
            var settings = series?.settings;
            switch (settings?.DataType)
            {
                case ChartCashItemSeriesDataType.Relative:
                    return value.ToString("F2", System.Globalization.CultureInfo.CurrentCulture) + " %";
                case ChartCashItemSeriesDataType.Log:
                    value = settings.logDataConverter.Revert(value);
                    break;
            }
            return symbol != null ? symbol.FormatPrice(value) : value.ToString(System.Globalization.CultureInfo.CurrentCulture);
        }
    }

    /// <summary>Marks the info window's items that head it (the date and time items).</summary>
    internal interface RangesWithHeaderItem
    {
        /// <summary>Its place among the heads (the info box's head rows are sorted by it).</summary>
        int HeaderSortIndex { get; }

        /// <summary>Whether its label is drawn before its value in the head.</summary>
        bool DrawLabel { get; }
    }

    /// <summary>One price level of a volume profile: its price and its volume analysis.</summary>
    internal sealed class VolumeProfilePriceLevel
    {
        public VolumeProfilePriceLevel(double price, VolumeAnalysisItem item)
        {
            this.Price = price;
            this.Item = item;
        }

        public double Price { get; }
        public VolumeAnalysisItem Item { get; }
    }

    /// <summary>Places the info window as the mouse moves: the mouse positions and the move that gives the new bounds and docking.</summary>
    internal interface IInfoWindowPlacement
    {
        Point LastMouseMove { get; set; }
        Point CurrentMousePosition { get; set; }
        bool IsMouseIn { get; set; }
        bool IsMouseLeaveChart { get; set; }

        InfoWindowDockingType 낿(ref Rectangle bounds, InfoWindowDockingType dockingType, Rectangle designRect, Rectangle contentRect);
    }
}

namespace 냣
{
    /// <summary>
    /// A button a chart tool draws on the chart (start/stop, settings, toggles): its text, active state and area; the
    /// tool passes it the chart's mouse events and it calls its click handlers on a click inside it.
    /// </summary>
    internal class ChartToolButton
    {
        private const int Padding = 6;
        private const int ButtonHeight = 20;
        private readonly List<Action<ChartToolButton>> clickHandlers = new();
        private bool hovered;
        private bool pressed;
        private SolidBrush backBrush;
        private SolidBrush activeBrush;
        private SolidBrush hoverBrush;
        private SolidBrush textBrush;

        public ChartToolButton() => this.낿();

        public string Text { get; set; } = string.Empty;

        /// <summary>Shown as switched on (or enabled).</summary>
        public bool IsActive { get; set; }

        /// <summary>Where it was drawn last.</summary>
        public Rectangle ClientRectangle { get; private set; }

        /// <summary>The chart it is drawn on (for the screen position of what it opens).</summary>
        public Chart Chart { get; set; }

        public Font Font { get; set; } = SystemFonts.DefaultFont;

        /// <summary>Adds a click handler.</summary>
        public void 낿(Action<ChartToolButton> onClick) => this.clickHandlers.Add(onClick);

        /// <summary>Draws it with its left-top corner at (x, y), as wide as its text.</summary>
        public void 낿(Graphics gr, int x, int y)
        {
            var size = gr.MeasureString(this.Text ?? string.Empty, this.Font);
            this.ClientRectangle = new Rectangle(x, y, (int)Math.Ceiling(size.Width) + 2 * Padding, ButtonHeight);
            gr.FillRectangle(this.hovered ? this.hoverBrush : this.IsActive ? this.activeBrush : this.backBrush, this.ClientRectangle);
            gr.DrawString(this.Text ?? string.Empty, this.Font, this.textBrush, x + Padding, y + (ButtonHeight - size.Height) / 2);
        }

        /// <summary>Takes the theme's colours.</summary>
        public void 낿()
        {
            var theme = Application.Instance?.Themes?.SelectedTheme;
            this.backBrush = new SolidBrush(theme?.SecondaryBackColor ?? Color.DimGray);
            this.activeBrush = new SolidBrush(theme?.AccentTextColor ?? Color.SteelBlue);
            this.hoverBrush = new SolidBrush(theme?.SecondaryTextColor ?? Color.Gray);
            this.textBrush = new SolidBrush(Color.White);
        }

        /// <summary>Mouse move: hover when over it.</summary>
        public void 낿(ChartMouseNativeEventArgs e)
        {
            bool over = this.ClientRectangle.Contains(e.Location);
            if (over != this.hovered)
            {
                this.hovered = over;
                e.NeedRedraw = true;
            }
        }

        /// <summary>Mouse down: remembers a press inside it.</summary>
        public void 낭(ChartMouseNativeEventArgs e) => this.pressed = this.ClientRectangle.Contains(e.Location);

        /// <summary>Mouse click: a press and release inside it is a click.</summary>
        public void 낒(ChartMouseNativeEventArgs e)
        {
            if (!this.pressed || !this.ClientRectangle.Contains(e.Location))
                return;
            this.pressed = false;
            e.NeedRedraw = true;
            this.OnClick(e);
        }

        protected virtual void OnClick(ChartMouseNativeEventArgs e)
        {
            foreach (var handler in this.clickHandlers.ToArray())
                handler(this);
        }

        /// <summary>The screen point under the button, for a menu or editor it opens.</summary>
        protected Point ScreenPointBelow(ChartMouseNativeEventArgs e)
        {
            var renderer = this.Chart as TradingPlatform.PresentationLayer.Renderers.Renderer ?? e.Chart as TradingPlatform.PresentationLayer.Renderers.Renderer;
            return renderer?.PointToScreen(this.ClientRectangle.Left, this.ClientRectangle.Bottom) ?? new Point(this.ClientRectangle.Left, this.ClientRectangle.Bottom);
        }
    }

    /// <summary>A button whose click opens a menu of the items its factory makes (<see cref="MenuItemsFactory"/>).</summary>
    internal sealed class ChartToolMenuButton : ChartToolButton
    {
        /// <summary>Makes the menu's items when it opens.</summary>
        public Func<List<NativeMenuItem>> MenuItemsFactory;

        protected override void OnClick(ChartMouseNativeEventArgs e)
        {
            base.OnClick(e);
            var items = this.MenuItemsFactory?.Invoke();
            if (items == null || items.Count == 0)
                return;
            var menu = new NativeContextMenu { Items = items, Position = this.ScreenPointBelow(e) };
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = g.qf.낲(),
                Parameters = new PluginParameters(g.qf.낽(), menu)
            });
        }
    }

    /// <summary>A button whose click opens an editor of the one setting its factory makes (<see cref="SettingFactory"/>); the edited value goes to its value handlers.</summary>
    internal sealed class ChartToolSettingButton : ChartToolButton
    {
        private readonly List<Action<object>> valueHandlers = new();

        /// <summary>Makes the setting to edit when it opens.</summary>
        public Func<SettingItem> SettingFactory;

        /// <summary>Adds a handler of the edited value.</summary>
        public void 낿(Action<object> onValue) => this.valueHandlers.Add(onValue);

        protected override void OnClick(ChartMouseNativeEventArgs e)
        {
            base.OnClick(e);
            var setting = this.SettingFactory?.Invoke();
            if (setting == null)
                return;
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = PluginSettingsPredefinedKeys.SettingsScreenPluginName,
                Parameters = new PluginParameters(PluginSettingsPredefinedKeys.CustomizableParameter, new OneSetting(setting, this))
                    .Add(PluginSettingsPredefinedKeys.TitleParameter, this.Text)
            });
        }

        /// <summary>The one setting as the settings screen edits it; applying it hands the value to the button's handlers.</summary>
        private sealed class OneSetting : ICustomizable
        {
            private readonly SettingItem setting;
            private readonly ChartToolSettingButton owner;

            public OneSetting(SettingItem setting, ChartToolSettingButton owner)
            {
                this.setting = setting;
                this.owner = owner;
            }

            public IList<SettingItem> Settings
            {
                get => new List<SettingItem> { this.setting };
                set
                {
                    var item = value?.GetItemByName(this.setting.Name);
                    if (item == null)
                        return;
                    foreach (var handler in this.owner.valueHandlers.ToArray())
                        handler(item.Value);
                }
            }
        }
    }
}
